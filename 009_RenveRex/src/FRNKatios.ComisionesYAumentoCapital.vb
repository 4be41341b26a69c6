' Reads loan-related data and applies a capital increase to an existing loan, all through SQL
' built from the module's connection string and the active IdKatios. The lookup functions each run
' one query filtered by IdKatios and return either an XML result or a single commission value,
' with -1 meaning no value came back. prestamos_AumentoCapital opens its own SQL transaction, or
' joins the shared FRNCmd command when it is set. It creates a journal entry, raises the loan's
' capital, books the configured accounting, records the amortization and commits. Any failure
' rolls back and returns a RESPUESTA document with a nonzero ERROR code.
Imports PrisaDex
Imports System.Data.SqlClient
Imports System.Xml
Imports System.Xml.XPath
Imports System.Xml.Xsl
Imports WebServices
Imports System.IO.Compression
Imports WE7EncCLV
Imports IDAutomation.Windows.Forms.LinearBarCode
Imports WNV_PDF_Merge


Imports PrisaDex.PrisaDex
Imports RenveRex.FuncionesCalculoFinaciero

Partial Public Class FRNKatios

    ''' <summary>
    ''' Returns the dynamic capture values whose IdCaptura contains EST_ followed by the given
    ''' structure name, for one product number, as a FOR XML AUTO document. Slashes in Valor are
    ''' turned into dashes, so a stored 10/05 comes back as 10-05. Single quotes in the inputs are
    ''' doubled so each value stays inside its SQL string literal.
    ''' </summary>
    Public Function getEstructuraxCapturasD(ByVal sEstructura As String, sNoProducto As String) As XmlDocument
        Dim sError As Long
        Dim sXMl As New XmlDocument
        Dim FRNs As New GSQL(gsConexion)
        Dim xMsgError As String
        Dim FRNXml As XmlDocument
        Dim sSql As String

        sSql = " select IdKatios,IdCaptura, REPLACE(Valor,'/','-') as Valor,Descripcion,NoProducto from ValoresCapturasDinamicas where IdCaptura like '%EST_" & Replace(sEstructura, "'", "''") & "%' AND NoProducto ='" & Replace(sNoProducto, "'", "''") & "' AND IdKatios ='" & gsIdKatios & "'"
        sSql = sSql + " FOR XML AUTO,TYPE"

        FRNXml = FRNs.sql_SeleccionRegistrosXML(sSql, sError, xMsgError)

        ' A zero error number returns the query document as it is. Any other number replaces its
        ' content with a RESPUESTA holding code 10003, with the error number and message joined in
        ' DESCRIPCION.
        If sError = 0 Then
            Return FRNXml
        Else
            FRNXml.LoadXml("<RESPUESTA><ERROR>10003</ERROR><DESCRIPCION>" & sError & xMsgError & "</DESCRIPCION></RESPUESTA>")
            Return FRNXml
        End If
    End Function

    ''' <summary>
    ''' Returns the commission percentage of the commercial agent identified by document type and
    ''' number. ISNULL turns a stored null into 0, so -1 appears only when no row matches and the
    ''' single-value query yields an empty string.
    ''' </summary>
    Public Function cargarComisionComercial(ByVal sTDoc As String, ByVal sNDoc As String) As Double
        Dim sXMl As New XmlDocument
        Dim FRNs As New GSQL(gsConexion)
        Dim xMsgError As String
        Dim FRNXml As XmlDocument
        Dim sSql As String = " SELECT ISNULL(PComision,0) AS Comision FROM COMERCIALES WHERE TDOC='" & Replace(sTDoc, "'", "''") & "' AND NDOC='" & Replace(sNDoc, "'", "''") & "' AND IdKatios ='" & gsIdKatios & "'"

        ' Despite its name, sError holds the selected value, and it is converted with CDbl when it
        ' is not empty.
        Dim sError As String = FRNs.sql_SeleccionValor(sSql, 0, "")

        If sError <> "" Then
            Return CDbl(sError)
        Else
            Return -1
        End If
    End Function

    ''' <summary>
    ''' Reads column DN2 of the associate row with TIPOASOCIADO 0002 for the given document. Both a
    ''' null column and a missing row end as -1, so callers cannot tell these cases apart.
    ''' </summary>
    Public Function cargarComisionVendedor(ByVal sTDoc As String, ByVal sNDoc As String) As Double
        Dim sXMl As New XmlDocument
        Dim FRNs As New GSQL(gsConexion)
        Dim xMsgError As String
        Dim FRNXml As XmlDocument
        Dim sSql As String = " SELECT ISNULL(DN2,-1) AS Comision FROM DetalleAsociados WHERE TIPOASOCIADO='0002' AND TDOC='" & Replace(sTDoc, "'", "''") & "' AND NDOC='" & Replace(sNDoc, "'", "''") & "' AND IdKatios ='" & gsIdKatios & "'"

        Dim sError As String = FRNs.sql_SeleccionValor(sSql, 0, "")

        If sError <> "" Then
            Return CDbl(sError)
        Else
            Return -1
        End If
    End Function

    ''' <summary>
    ''' Reads DN2 for associates of type 0001. cargarComisionConcesionario reads DN1 from the same
    ''' row, so one DetalleAsociados row supplies both values.
    ''' </summary>
    Public Function cargarComisionVitrina(ByVal sTDoc As String, ByVal sNDoc As String) As Double
        Dim sXMl As New XmlDocument
        Dim FRNs As New GSQL(gsConexion)
        Dim xMsgError As String
        Dim FRNXml As XmlDocument
        Dim sSql As String = " SELECT ISNULL(DN2,-1) AS Comision FROM DetalleAsociados WHERE TIPOASOCIADO='0001' AND TDOC='" & Replace(sTDoc, "'", "''") & "' AND NDOC='" & Replace(sNDoc, "'", "''") & "' AND IdKatios ='" & gsIdKatios & "'"

        Dim sError As String = FRNs.sql_SeleccionValor(sSql, 0, "")

        If sError <> "" Then
            Return CDbl(sError)
        Else
            Return -1
        End If
    End Function

    ''' <summary>
    ''' Same query shape as cargarComisionVitrina but on column DN1. A null column or a missing row
    ''' both give -1.
    ''' </summary>
    Public Function cargarComisionConcesionario(ByVal sTDoc As String, ByVal sNDoc As String) As Double
        Dim sXMl As New XmlDocument
        Dim FRNs As New GSQL(gsConexion)
        Dim xMsgError As String
        Dim FRNXml As XmlDocument
        Dim sSql As String = " SELECT ISNULL(DN1,-1) AS Comision FROM DetalleAsociados WHERE TIPOASOCIADO='0001' AND TDOC='" & Replace(sTDoc, "'", "''") & "' AND NDOC='" & Replace(sNDoc, "'", "''") & "' AND IdKatios ='" & gsIdKatios & "'"

        Dim sError As String = FRNs.sql_SeleccionValor(sSql, 0, "")

        If sError <> "" Then
            Return CDbl(sError)
        Else
            Return -1
        End If
    End Function
    ''' <summary>
    ''' Returns every PRSTMCC row of one loan as FOR XML AUTO output, or a RESPUESTA with code 10003
    ''' when the query reports an error number other than zero.
    ''' </summary>
    Public Function getprestamo_DesembolsoCartera(ByVal idPrestamo As String) As XmlDocument
        Dim sError As Long
        Dim xCapCart As New XmlDocument
        Dim FRNs As New GSQL(gsConexion)
        Dim sSql As String

        sSql = " SELECT * FROM PRSTMCC where IdPrestamo ='" & Replace(idPrestamo, "'", "''") & "' "
        sSql = sSql + " FOR XML AUTO,TYPE"
        Dim xMsgError As String

        Dim xCaptura As XmlDocument = FRNs.sql_SeleccionRegistrosXML(sSql, sError, xMsgError)

        If sError = 0 Then
            Return xCaptura
        Else
            xCaptura.LoadXml("<RESPUESTA><ERROR>10003</ERROR><DESCRIPCION>" & sError & xMsgError & "</DESCRIPCION></RESPUESTA>")
            Return xCaptura
        End If
    End Function
    ''' <summary>
    ''' Applies a capital increase of dvalor to loan IdPrestamo, dated dFecha, and returns the
    ''' accounting result or a RESPUESTA with an ERROR code. sXMLCategorias is optional category XML
    ''' that is added to the plan. sXMLGiro may carry the source account in an IDCUENTA attribute on
    ''' its root. tHerencia, idSeguimiento and sXMLGiro are passed on to the journal entry. The
    ''' method returns Nothing, not XML, when it cannot open its own transaction.
    ''' </summary>
    Public Function prestamos_AumentoCapital(ByVal sTDocUsuarioActivo As String, _
                                               ByVal sNDocUsuarioActivo As String, _
                                               ByVal sUrlStorage As String, _
                                               ByVal IdPrestamo As String, _
                                               ByVal dvalor As Double, _
                                               ByVal dFecha As DateTime, _
                                               ByVal sMemo As String, _
                                       Optional ByVal sXMLCategorias As String = "", _
                                       Optional ByVal tHerencia As String = "P", _
                                       Optional ByVal idSeguimiento As String = "0", _
                                       Optional ByVal sXMLGiro As String = "") As XmlDocument

        'Declaracion de variables del metodo
        '******************************************************************************************************************************
        Dim FRNs As New GSQL(gsConexion)
        Dim GG As Globales = (Globales.GetInstance)
        Dim sCmd As SqlCommand
        Dim xXML As New XmlDocument
        Dim prstm As PRSTSM
        Dim script As String
        Dim gParam As New SqlClient.SqlParameter
        Dim xmlDiario As XmlDocument
        Dim xMsgError As String
        Dim xRSp As New XmlDocument
        Dim sIdDiario As String
        Dim sCodCtivo As String
        Dim sCtivo As String
        Dim sIdTRX As String
        Dim xFacInfo As XmlDocument
        Dim xMsg As String
        Dim sAreA As String
        Dim xTRXs As XmlDocument
        Dim xRTA As XmlDocument
        ' The transaction key AUMENTOK selects both the main journal transaction in TrxsPPal and
        ' the accounting rules in Trxs. It is trimmed and upper-cased at each lookup.
        Dim xTRX As String = "AUMENTOK"
        Dim xParam As New XmlDocument
        Dim xRespuesta As New XmlDocument
        Dim xEstructura As XmlNode
        Dim xProductos As XmlDocument
        Dim sCtaXML As New XmlDocument
        Dim sCodTBasexml As New XmlDocument
        Dim sRta As Long
        Dim GiroXML As XmlDocument
        Dim sErR As Long = 0
        Dim sRtaCATS As New XmlDocument
        Dim xRtaAccion As New XmlDocument
        Dim PRstmXml_1 As New XmlDocument
        Dim PRStmXMl_2 As New XmlDocument
        Dim xParam2 As New XmlDocument
        Dim xTrxs2 As New XmlDocument
        Dim xPrstmXml As New XmlDocument
        Dim oRsp As New XmlDocument
        Dim xcomis As New XmlDocument
        Dim xRtaContable As New XmlDocument
        Dim xTrxHijo As XmlDocument
        Dim sDatosNotas As String

        Dim ScatsXd As String
        'END:*************************************************************************************************************************

        'BEGIN:**************************************************************************************************************************
        'Carga la configuracion de categorias si existe
        '********************************************************************************************************************************
        Try
            ' Wrapping the fragment in a RESPUESTA root lets several top-level elements load, and
            ' an empty argument loads an empty root. Malformed XML is ignored and leaves sRtaCATS
            ' empty, so no categories are added to the plan later.
            sRtaCATS.LoadXml("<RESPUESTA>" & sXMLCategorias & "</RESPUESTA>")
        Catch ex As Exception

        End Try
        'END:*****************************************************************************************************************************

        'BEGIN:**************************************************************************************************************************
        'BEGIN:Creacion de la variable transaccion sql
        'create sql transaction
        '********************************************************************************************************************************
        If FRNCmd Is Nothing Then
            ' When FRNCmd is Nothing, the method owns the transaction and is the one that commits
            ' or rolls it back. When FRNCmd is set, every commit and rollback below is skipped and
            ' the caller decides the outcome.
            sCmd = FRNs.crearTransaccion(sErR, xMsgError)

            If sCmd Is Nothing Then
                FRNs.closeConnection()
                Return Nothing
            End If
        Else
            ' Reusing the shared command lets this increase run inside a larger transaction that
            ' the caller already opened.
            sCmd = FRNCmd
        End If
        'END:Creacion de la variable transaccion

        Try
            'carga el servicio financiero del prestamo
            '********************************************************************************************************************************
            prstm = get_OPrestamo(IdPrestamo, sCmd, sErR, "1")

            'Carga el xml de parametrizacion de activacion del servicio
            '********************************************************************************************************************************
            xProductos = empresa_DProductosxFondo(prstm.Producto)
            ' The first row of the product configuration supplies both the TrxsPPal child used for
            ' the journal entry and the Trxs attribute used for accounting.
            xEstructura = xProductos.SelectSingleNode("/RESPUESTA/row")

            xParam.LoadXml(xEstructura.SelectSingleNode("//TrxsPPal").InnerXml)

            ' Each missing piece of configuration throws an exception, which the catch block turns
            ' into a rollback and error 10004 with the message text.
            If xParam.SelectSingleNode("//TRX[@TRX='" & xTRX.Trim.ToUpper & "']") Is Nothing Then
                Throw New Exception("Error: No existe transaccion principal configurada en TrxsPPal")
            End If

            If xParam.SelectSingleNode("//TRX[@TRX='" & xTRX.Trim.ToUpper & "' and @IDTRX]") Is Nothing Then
                Throw New Exception("Error: No existe IDTRX configurado en TrxsPPal")
            End If

            ' The IDTRX attribute of the AUMENTOK entry identifies the journal transaction type
            ' passed to crearTransaccionDiario.
            sIdTRX = xParam.SelectSingleNode("//TRX[@TRX='" & xTRX.Trim.ToUpper & "']").Attributes.GetNamedItem("IDTRX").Value.Trim

            If sIdTRX.Trim.Equals(String.Empty) Then
                Throw New Exception("Error: IDTRX  es vacio en la configuracion de TrxsPPal")
            End If
            'END:Fin  carga el servicio financiero del prestamoEND:

            'BEGIN Creacion de la transaccion en el diario generico
            '********************************************************************************************************************************
            xRTA = crearTransaccionDiario(sIdTRX, dvalor, prstm.TDoc.Trim & "-" & prstm.NDoc.Trim, prstm.Descripcion, prstm.IdPrestamo, _
                                        String.Empty, String.Empty, sCmd, tHerencia, idSeguimiento, "0", sXMLGiro, "", "", "", "", "")

            ' The journal call must return an ERROR of exactly 0. A missing ERROR node also fails
            ' here and ends in the catch block.
            If Not xRTA.SelectSingleNode("//ERROR").InnerText = "0" Then
                Throw New Exception("Error creando transaccion en el diario")
            End If

            If xRTA.SelectSingleNode("//TRANSACCION/@IdDiario") Is Nothing Then
                Throw New Exception("Error al crear la transaccion")
            End If

            If xRTA.SelectSingleNode("//TRANSACCION/@CodCtivo") Is Nothing Then
                Throw New Exception("Error al crear la transaccion")
            End If

            If xRTA.SelectSingleNode("//TRANSACCION/@Ctivo") Is Nothing Then
                Throw New Exception("Error al crear la transaccion")
            End If

            ' sIdDiario links the increase, the accounting entries and the amortization record to
            ' this one journal transaction.
            sIdDiario = xRTA.SelectSingleNode("//TRANSACCION/@IdDiario").InnerText
            sCodCtivo = xRTA.SelectSingleNode("//TRANSACCION/@CodCtivo").InnerText
            sCtivo = xRTA.SelectSingleNode("//TRANSACCION/@Ctivo").InnerText
            'END creacion de transaccion en el diario generico

            'Si el prestamo Existe
            If Not prstm.PRSTMSSALDOS Is Nothing Then

                'carga los pagos realizados al prestamo
                '********************************************************************************************************************************
                prstm.Pagos = getPagos(IdPrestamo)

                'registra la fecha del desembolso como la fecha en el dia
                '********************************************************************************************************************************
                prstm.FechaDesembolso = dFecha

                ' This first plan snapshot carries the categories. It is replaced by the reload
                ' that follows the capital increase.
                xPrstmXml.LoadXml(prstm.TraerPlanXML(False).OuterXml)

                Try
                    ' Any failure while adding the categories, such as no Categorias element, is
                    ' ignored, and the plan continues without them.
                    xPrstmXml.DocumentElement.AppendChild(xPrstmXml.ImportNode(sRtaCATS.SelectSingleNode("/RESPUESTA/Categorias"), True))
                Catch ex As Exception

                End Try

                'Carga la cuenta donde debe salir la plata
                '******************************************************************************************************************************
                Dim sIdcuenta As String = 0

                ' Without giro XML, or without an IDCUENTA attribute on its RESPUESTA root, the
                ' account id stays "0".
                If Not (Trim(sXMLGiro) = String.Empty) Then
                    Dim sCtasG As New XmlDocument
                    sCtasG.LoadXml(sXMLGiro)

                    If Not sCtasG.SelectSingleNode("RESPUESTA").Attributes("IDCUENTA") Is Nothing Then
                        sIdcuenta = sCtasG.SelectSingleNode("RESPUESTA").Attributes("IDCUENTA").Value
                    End If
                End If


                Dim sAportes As New XmlDocument

                'Load aportes
                '*****************************************************************************************************************************
                sAportes.LoadXml("<PARAMETROS><ATR ID='Valor'>" & dvalor & " </ATR><ATR ID='IDCUENTA'>" & sIdcuenta & " </ATR></PARAMETROS>")

                ' The increase runs on the same command, so its writes commit or roll back
                ' together with the journal entry.
                PRstmXml_1 = prstm.AumentoCapital(sAportes, sCmd, sIdDiario, sErR, sTDocUsuarioActivo, sNDocUsuarioActivo)

                ' A result without an ERROR node counts as success. A nonzero code rolls back an
                ' owned transaction and returns code 10004 with the current sErR value right away,
                ' before any accounting runs.
                If Not PRstmXml_1.SelectSingleNode("/RESPUESTA/ERROR") Is Nothing Then
                    If CDbl(PRstmXml_1.SelectSingleNode("/RESPUESTA/ERROR").InnerText) <> 0 Then
                        If FRNCmd Is Nothing Then
                            If Not sCmd.Transaction Is Nothing Then
                                sCmd.Transaction.Rollback()
                                FRNs.closeConnection()
                            End If
                        End If
                        xRespuesta.LoadXml("<RESPUESTA><ERROR>10004</ERROR><DESCRIPCION>" & sErR & "</DESCRIPCION></RESPUESTA>")
                        Return xRespuesta
                    End If
                End If

                ' The plan is reloaded after AumentoCapital so the accounting sees the increased
                ' capital. This load replaces the earlier document, so the categories and the DIARIO
                ' node of the increase result are attached to it again.
                xPrstmXml.LoadXml(prstm.TraerPlanXML(False).OuterXml)

                Try
                    ' Categories are attached again because the reload dropped those added
                    ' earlier.
                    xPrstmXml.DocumentElement.AppendChild(xPrstmXml.ImportNode(sRtaCATS.SelectSingleNode("/RESPUESTA/Categorias"), True))
                Catch ex As Exception

                End Try

                Try
                    ' The DIARIO node returned by AumentoCapital is copied into the plan so the
                    ' accounting step can read it. If that node is missing, the failure is
                    ' ignored.
                    xPrstmXml.DocumentElement.AppendChild(xPrstmXml.ImportNode(PRstmXml_1.SelectSingleNode("/RESPUESTA/DIARIO"), True))
                Catch ex As Exception

                End Try


                ' The Trxs attribute holds the accounting rules as text whose root is TRXS.
                xParam2.LoadXml(xEstructura.Attributes("Trxs").InnerText)

                If Not xParam2.SelectSingleNode("/TRXS/TRX[@TRX='" & xTRX.Trim.ToUpper() & "']") Is Nothing Then
                    ' The rules document is narrowed to the single AUMENTOK TRX element, which
                    ' becomes its root, so AplicarContabilidadTotal sees only the rules for this
                    ' transaction.
                    xParam2.LoadXml(xParam2.SelectSingleNode("/TRXS/TRX[@TRX='" & xTRX.Trim.ToUpper() & "']").OuterXml)

                    'Actualiza el saldo contable
                    xRtaContable = AplicarContabilidadTotal(xParam2, xTRX, xPrstmXml, sCmd, sErR, dvalor, prstm.Descripcion.Trim, "0", String.Empty, String.Empty, sIdDiario, prstm.IdPrestamo, prstm.TDoc.Trim & "-" & prstm.NDoc.Trim)

                    ' Both values go through CDec before the Int64 conversion, so decimal text
                    ' such as "0.00" is accepted and read as 0.
                    sErR = Convert.ToInt64(CDec(xRtaContable.SelectSingleNode("RESPUESTA/ERROR").InnerText))
                    sRta = Convert.ToInt64(CDec(xRtaContable.SelectSingleNode("RESPUESTA/LACUM").InnerText))
                    xRtaAccion.LoadXml(xRtaContable.OuterXml)

                    ' The method commits only when ERROR and LACUM are both 0. For example, ERROR
                    ' 0 with LACUM 15 rolls back and returns 10004 with description 0.
                    If (sRta = 0 AndAlso sErR = 0) Then
                        Dim sDatosAmort As String
                        ' The text from getInfoNotas must be well-formed XML, because a load
                        ' failure throws and triggers the rollback in the catch block.
                        sDatosAmort = getInfoNotas(prstm)
                        Dim xAttrAmort As New XmlDocument
                        Dim xPago As New XmlDocument
                        xAttrAmort.LoadXml(sDatosAmort)
                        ' An empty payment document is passed, so the amortization entry comes
                        ' only from the loan, the note data and the journal id.
                        insertAmortizacion(prstm, xPago, xAttrAmort, sIdDiario, sCmd)


                        ' This runs inside the transaction before the commit, so the state update
                        ' is kept only when the whole increase succeeds.
                        updEstadoTRX(sCmd, Idkatios, prstm.IdPrestamo, sErR, xMsgError)

                        If FRNCmd Is Nothing Then
                            If Not sCmd.Transaction Is Nothing Then
                                sCmd.Transaction.Commit()
                                FRNs.closeConnection()
                            End If
                        End If

                        ' On success, the caller receives a copy of the accounting response.
                        xRespuesta.LoadXml(xRtaAccion.OuterXml)
                    Else
                        If FRNCmd Is Nothing Then
                            If Not sCmd.Transaction Is Nothing Then
                                sCmd.Transaction.Rollback()
                                FRNs.closeConnection()
                            End If
                        End If
                        xRespuesta.LoadXml("<RESPUESTA><ERROR>10004</ERROR><DESCRIPCION>" & sErR & "</DESCRIPCION></RESPUESTA>")
                    End If

                    oRsp.LoadXml(xRtaContable.OuterXml)
                Else
                    ' If the product has no AUMENTOK accounting rule, the capital increase is
                    ' committed without accounting entries and the method returns code 00000.
                    If FRNCmd Is Nothing Then
                        If Not sCmd.Transaction Is Nothing Then
                            sCmd.Transaction.Commit()
                            FRNs.closeConnection()
                        End If
                    End If
                    xRespuesta.LoadXml("<RESPUESTA><ERROR>00000</ERROR><DESCRIPCION></DESCRIPCION></RESPUESTA>")
                End If


            Else
                ' A loan without balance data is rejected before any capital change, and the catch
                ' block rolls back the journal entry already created.
                Throw New Exception("Error: No existen saldos del prestamo")
            End If
        Catch ex As Exception
            ' For an owned transaction, every exception ends with a rollback and a closed
            ' connection. With a shared FRNCmd, the caller must handle the rollback.
            If FRNCmd Is Nothing Then
                sCmd.Transaction.Rollback()
                FRNs.closeConnection()
            End If
            ' The message is escaped so characters such as < or & keep the RESPUESTA document
            ' well-formed.
            xRespuesta.LoadXml("<RESPUESTA><ERROR>10004</ERROR><DESCRIPCION>" & System.Security.SecurityElement.Escape(ex.Message) & "</DESCRIPCION></RESPUESTA>")

        End Try

        ' This return is reached on success, on accounting failure and after exceptions. The early
        ' AumentoCapital error and a failed transaction start return from inside the method
        ' instead.
        Return xRespuesta
    End Function
End Class
