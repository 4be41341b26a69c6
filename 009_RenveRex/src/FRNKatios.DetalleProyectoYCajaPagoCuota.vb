' Adds to FRNKatios the operations that delete a loan's project detail by process, query two
' stored procedures for control-board and own-request listings, and post cash movements through
' Caja. Every member works from the instance fields gsConexion and gsIdKatios. The Caja wrappers
' also pass gsIPOrigen plus either gsUsuarioActual or a caller document. caja_CRCFPagoCuota is the
' involved path: it walks each installment in a CUOTAAPAGAR document, picks a matching PAGO
' template, and expands its entries into CATEGORIAS rows through addXMLOperacion. It hands those
' rows to a new Caja per installment and collects each TRANSACCION node into a single RESPUESTA.
Imports PrisaDex
Imports System
Imports System.Data
Imports System.Xml
Imports System.Data.SqlClient
Imports System.Security.Cryptography
Imports WE7EncCLV
Imports IDAutomation.LinearBarCode
Imports System.IO.Compression

Partial Public Class FRNKatios

    ''' <summary>
    ''' Removes the project detail of loan isIdPrestamo for the process named in isIdProceso,
    ''' wrapped in a transaction from GSQL. The loan object is loaded before the transaction exists.
    ''' isProyecto is turned into a Proyecto by serializarProyecto using the same process name. The
    ''' delete call on PRSTSM receives gsConexion rather than loTrans, and iID is passed on only for
    ''' the PAGO process.
    ''' </summary>
    Public Function eliminarDetalleProyecto(isProyecto As String, isIdPrestamo As String, isIdProceso As String, Optional iID As Integer = 0) As XmlDocument

        Dim tnNumError As Long
        Dim tsNumError As String
        Dim loTrans As SqlCommand
        Dim loResp As XmlDocument
        Dim oGsql As New GSQL(gsConexion)
        Dim oProyecto As Proyecto
        Dim oGlobales As Globales
        Dim oPrestamo As PRSTSM
        Dim oXMLRta As New XmlDocument()
        oPrestamo = get_OPrestamoObj(isIdPrestamo, "")
        Dim oXRta As New XmlDocument()
        Dim oXDoc As New XmlDocument
        ' tnNumError and tsNumError are filled here. A Nothing result means no transaction, so the
        ' connection is closed and Nothing is returned instead of an error document.
        loTrans = oGsql.crearTransaccion(tnNumError, tsNumError)
        ''''Trx transaccion
        If (IsNothing(loTrans)) Then
            oGsql.closeConnection()
            Return Nothing
        Else
            oGlobales = Globales.GetInstance
            Dim oVRTA As New XmlDocument
            Try
                oProyecto = serializarProyecto(isProyecto, isIdProceso)
                ' Process names are matched exactly and case-sensitively. REINTEGRO and any
                ' unlisted name run no delete, which leaves loResp as Nothing; that Nothing is
                ' returned after the commit.
                Select Case isIdProceso
                    Case "ENDOSO"
                        loResp = oPrestamo.eliminarProyEndosoDetalle(oProyecto, gsConexion)
                    Case "COMPRA"
                        loResp = oPrestamo.eliminarProyCompra(oProyecto, gsConexion)
                    Case "CAUSAR"
                        loResp = oPrestamo.eliminarProyCausar(oProyecto, gsConexion)
                    Case "PAGO"
                        loResp = oPrestamo.eliminarProyPago(oProyecto, gsConexion, iID)
                    Case "CUSTODIO"
                        loResp = oPrestamo.eliminarProyCustodio(oProyecto, gsConexion)
                    Case "PAGOF"
                        loResp = oPrestamo.eliminarProYPagoF(oProyecto, gsConexion)
                    Case "NOVEDAD"
                        loResp = oPrestamo.eliminarProyNovedad(oProyecto, gsConexion)
                    Case "VENTA"
                        loResp = oPrestamo.eliminarProyVenta(oProyecto, gsConexion)
                    Case "REINTEGRO"
                End Select

                ' Within this method tnNumError is written only by crearTransaccion, so this test
                ' reflects the result of opening the transaction. A non-zero value rolls back and
                ' returns error 10003 with the code and text joined.
                If (tnNumError <> 0) Then
                    '' Se advierte error. Procede a hacer rolback y retornar el error
                    loTrans.Transaction.Rollback()
                    oGsql.closeConnection()
                    Return oGlobales.ArmarRtaError("10003", tnNumError & tsNumError)
                Else
                    loTrans.Transaction.Commit()
                End If

                oGsql.closeConnection()
                Return loResp

            Catch ex As Exception
                ' Any exception, including one from serializarProyecto or a delete call, rolls
                ' back and reports error 10003 with the exception message.
                loTrans.Transaction.Rollback()
                oGsql.closeConnection()
                Return oGlobales.ArmarRtaError("10003", ex.Message)
            End Try
        End If
    End Function

    ''' <summary>
    ''' Builds a Caja keyed by the caller's document type and number (isTDoc, isNDoc), where other
    ''' wrappers use gsUsuarioActual, then forwards to AdministrativoProyVentas. Argument order
    ''' changes on the way: isDato1 and isDato2 move after idTrx and isRef2, so editing either
    ''' signature means checking the positions.
    ''' </summary>
    Public Function caja_AdministrativoProyVentas(idfecha As DateTime, isTDoc As String, isNDoc As String, _
                                                isDescripcion As String, ixCategoria As XmlDocument, _
                                                idTotal As Double, isCuentaOrigen As String, isDato1 As String, isDato2 As String, _
                                                idTasa As Decimal, _
                                                idTrx As String, _
                                                isRef2 As String, _
                                                Optional ioSolicitud As PrisaDex.ProyVentas = Nothing, Optional idPrestamo As String = "", Optional estado As String = "", Optional subestado As String = "") As XmlDocument
        Dim moCaja As Caja
        Dim loLista As New ListaCuentas(gsConexion, gsIdKatios)
        moCaja = New Caja(loLista, gsConexion, gsIdKatios, isTDoc, isNDoc, gsIPOrigen)
        Dim loResp As XmlDocument

        loResp = moCaja.AdministrativoProyVentas(idfecha, isTDoc, isNDoc, isDescripcion, _
                                          ixCategoria, _
                                          idTotal, isCuentaOrigen, _
                                          idTasa, _
                                          idTrx, isRef2, _
                                          isDato1, isDato2, ioSolicitud, idPrestamo, estado, subestado)

        Return loResp
    End Function

    ''' <summary>
    ''' Same construction and forwarding as caja_AdministrativoProyVentas, but for a ProyPagosF
    ''' request routed to AdministrativoProyPagosF. The same reordering of isDato1 and isDato2
    ''' applies.
    ''' </summary>
    Public Function caja_AdministrativoProyPagosF(idfecha As DateTime, isTDoc As String, isNDoc As String, _
                                                    isDescripcion As String, ixCategoria As XmlDocument, _
                                                    idTotal As Double, isCuentaOrigen As String, isDato1 As String, isDato2 As String, _
                                                    idTasa As Decimal, _
                                                    idTrx As String, _
                                                    isRef2 As String, _
                                                    Optional ioSolicitud As PrisaDex.ProyPagosF = Nothing, Optional idPrestamo As String = "", Optional estado As String = "", Optional subestado As String = "") As XmlDocument
        Dim moCaja As Caja
        Dim loLista As New ListaCuentas(gsConexion, gsIdKatios)
        moCaja = New Caja(loLista, gsConexion, gsIdKatios, isTDoc, isNDoc, gsIPOrigen)
        Dim loResp As XmlDocument

        loResp = moCaja.AdministrativoProyPagosF(idfecha, isTDoc, isNDoc, isDescripcion, _
                                          ixCategoria, _
                                          idTotal, isCuentaOrigen, _
                                          idTasa, _
                                          idTrx, isRef2, _
                                          isDato1, isDato2, ioSolicitud, idPrestamo, estado, subestado)

        Return loResp
    End Function


    ''' <summary>
    ''' Runs SP_GETTABLEROCONTROL and returns its rows as XML via sql_SeleccionRegistrosXMLExplicit.
    ''' All eight parameters are always sent, and omitted optional filters go as empty strings, not
    ''' NULL, so the procedure sees '' for them. Returns Nothing if the command cannot be created.
    ''' </summary>
    Public Function get_tableroControlProcesos(iTipo As Integer, sProcesos As String,
                                            sTablero As String, Optional Tdoc As String = "",
                                            Optional ndoc As String = "", Optional sBusqueda As String = "", Optional NoCausal As String = "") As XmlDocument

        Dim tnNumError As Long
        Dim tsNumError As String
        Dim loCmd As SqlCommand
        Dim loResp As XmlDocument
        Dim oGsql As New GSQL(gsConexion)
        Dim loParam As New SqlParameter
        loResp = New XmlDocument

        loCmd = oGsql.crearComando(tnNumError, tsNumError)

        ''''Trx de comando
        If (IsNothing(loCmd)) Then
            ''errror creando trx
            oGsql.closeConnection()
            Return Nothing
        End If

        loCmd.CommandType = CommandType.StoredProcedure
        loCmd.CommandText = "SP_GETTABLEROCONTROL"

        loParam = loCmd.Parameters.Add("@IDKatios", SqlDbType.VarChar)
        loParam.Value = Me.gsIdKatios

        loParam = loCmd.Parameters.Add("@Procesos", SqlDbType.VarChar)
        loParam.Value = sProcesos

        loParam = loCmd.Parameters.Add("@Tipo", SqlDbType.Int)
        loParam.Value = iTipo

        loParam = loCmd.Parameters.Add("@Tablero", SqlDbType.VarChar)
        loParam.Value = sTablero


        loParam = loCmd.Parameters.Add("@TDoc", SqlDbType.VarChar)
        loParam.Value = Tdoc

        loParam = loCmd.Parameters.Add("@NDoc", SqlDbType.VarChar)
        loParam.Value = ndoc

        loParam = loCmd.Parameters.Add("@Busqueda", SqlDbType.VarChar)
        loParam.Value = sBusqueda


        loParam = loCmd.Parameters.Add("@NCausal", SqlDbType.VarChar)
        loParam.Value = NoCausal


        loResp = oGsql.sql_SeleccionRegistrosXMLExplicit(loCmd, tnNumError, tsNumError, False)

        Return loResp

    End Function


    ''' <summary>
    ''' Runs SP_GETSOLICITUDESPROPIAS for the current gsIdKatios, filtered by the document number
    ''' and the isEstados string, both passed unchanged. Returns the XML result, or Nothing if no
    ''' command could be created.
    ''' </summary>
    Public Function get_solicitudesPropias(isEstados As String, ndoc As String) As XmlDocument

        Dim tnNumError As Long
        Dim tsNumError As String
        Dim loCmd As SqlCommand
        Dim loResp As XmlDocument
        Dim oGsql As New GSQL(gsConexion)
        Dim loParam As New SqlParameter
        loResp = New XmlDocument

        loCmd = oGsql.crearComando(tnNumError, tsNumError)

        ''''Trx de comando
        If (IsNothing(loCmd)) Then
            ''errror creando trx
            oGsql.closeConnection()
            Return Nothing
        End If

        loCmd.CommandType = CommandType.StoredProcedure
        loCmd.CommandText = "SP_GETSOLICITUDESPROPIAS"

        loParam = loCmd.Parameters.Add("@IDKatios", SqlDbType.VarChar)
        loParam.Value = Me.gsIdKatios

        loParam = loCmd.Parameters.Add("@ISNDOC", SqlDbType.VarChar)
        loParam.Value = ndoc

        loParam = loCmd.Parameters.Add("@ISESTADOS", SqlDbType.VarChar)
        loParam.Value = isEstados


        loResp = oGsql.sql_SeleccionRegistrosXMLExplicit(loCmd, tnNumError, tsNumError, False)

        Return loResp

    End Function


    ''' <summary>
    ''' Forwards a transfer to Caja.TransferenciaM1 with a Caja built on gsUsuarioActual. isDato1
    ''' and isDato2 move to the end of the argument list.
    ''' </summary>
    Public Function caja_TransferenciaM1(idfecha As DateTime, isBeneficiario As String, _
                                            isDescripcion As String, ixCategoria As XmlDocument, _
                                            idTotal As Double, isCuentaDestino As String, _
                                            isDato1 As String, isDato2 As String, _
                                            idTasa As Decimal, _
                                            idTrx As String) As XmlDocument
        Dim moCaja As Caja
        Dim loLista As New ListaCuentas(gsConexion, gsIdKatios)
        moCaja = New Caja(loLista, gsConexion, gsIdKatios, gsUsuarioActual, gsIPOrigen)

        Return moCaja.TransferenciaM1(idfecha, isBeneficiario, isDescripcion, ixCategoria, _
                                            idTotal, isCuentaDestino, _
                                            idTasa, idTrx, _
                                            isDato1, isDato2)
    End Function


    ''' <summary>
    ''' Renders one CATEGORIAS element as text for the operation lists assembled in
    ''' caja_CRCFPagoCuota. Valor takes Debito when it is positive, otherwise Credito: Debito 0 and
    ''' Credito 150 give Valor 150, while Debito 80 and Credito 20 give 80. Values are concatenated
    ''' as they are, with numbers formatted by the default string conversion.
    ''' </summary>
    Public Function addXMLOperacion(I As Integer, isOperacion As String, IdCuenta As Int64, Debito As Decimal, Credito As Decimal, sNDocT As String, sTDocT As String, sIDProducto As String, Optional Memo As String = "") As String

        Dim Valor As Decimal
        If Debito > 0 Then Valor = Debito Else Valor = Credito

        Return "<CATEGORIAS Id=""" & I & """ Operacion=""" & isOperacion & """ Categoria=""" & IdCuenta & """ Memo=""" & Memo & """ Debito=""" & Debito & """ Credito=""" & Credito & """ Valor=""" & Valor & """ NDocT=""" & sNDocT & """ TDocT=""" & sTDocT & """ IDProducto=""" & sIDProducto & """ ></CATEGORIAS>"

    End Function

    ''' <summary>
    ''' Posts one cash movement per installment of a CUOTAAPAGAR document, in document order. isTipo
    ''' PAGO produces an egress from isCuentaOrigen, while RECAUDO produces an income tied to the
    ''' loan and the template's IDTRX. The result starts as success and gains one TRANSACCION node
    ''' per posted installment. The first failure returns at once with what was already collected,
    ''' without undoing earlier postings.
    ''' </summary>
    Public Function caja_CRCFPagoCuota(idfecha As DateTime, isBeneficiario As String,
                                            isDescripcion As String, ixCategoria As XmlDocument,
                                            idTotal As Double, isCuentaOrigen As String,
                                            isDato1 As String, isDato2 As String, isTipo As String) As XmlDocument

        Dim moCaja As Caja
        Dim sCuentaF As String
        Dim xOpCaja As New XmlDocument
        Dim loLista As New ListaCuentas(gsConexion, gsIdKatios)
        ' Each of the five Categoria lookups needs its node and Codigo attribute to exist. A
        ' missing one throws before anything is posted.
        Dim iOpCli As String = ixCategoria.SelectSingleNode("/CUOTAAPAGAR/Categorias/Categoria[@Id='Capital']").Attributes("Codigo").InnerText
        Dim iOpInt As String = ixCategoria.SelectSingleNode("/CUOTAAPAGAR/Categorias/Categoria[@Id='Interes']").Attributes("Codigo").InnerText
        Dim iOpMor As String = ixCategoria.SelectSingleNode("/CUOTAAPAGAR/Categorias/Categoria[@Id='Mora']").Attributes("Codigo").InnerText
        Dim iOpSeg As String = ixCategoria.SelectSingleNode("/CUOTAAPAGAR/Categorias/Categoria[@Id='Seguro']").Attributes("Codigo").InnerText
        Dim iOpOtr As String = ixCategoria.SelectSingleNode("/CUOTAAPAGAR/Categorias/Categoria[@Id='Otros']").Attributes("Codigo").InnerText

        ' The root's IdPrestamo is reused as the product id on every row and as the account for
        ' @IdPrestamo.
        Dim iNumDocT As String = ixCategoria.DocumentElement.Attributes.GetNamedItem("IdPrestamo").Value
        Dim ledger As XmlNodeList = ixCategoria.SelectNodes("/CUOTAAPAGAR/Cuota")


        Dim xRespuesta As XmlDocument = New XmlDocument
        Dim xtrans As XmlDocument
        xRespuesta.LoadXml("<RESPUESTA><ERROR>0</ERROR><DESCRIPCION>TRANSACCION EXITOSA</DESCRIPCION></RESPUESTA>")
        Dim xNodoNew As XmlNode
        ' Declared outside the loop, so an installment without TIPO or METODO reuses the previous
        ' installment's value. If the first installment lacks them, it is matched using empty
        ' strings.
        Dim sTOFRecaudo As String = ""
        Dim sMetodoPago As String = ""

        For Each oNode As XmlNode In ledger
            ' idTotal is overwritten with each installment's Total, so the caller's idTotal value
            ' is not used. Total must parse as a number.
            idTotal = CDec(oNode.Attributes("Total").InnerText)

            '' TIPO RECAUDO
            If Not oNode.Attributes("TIPO") Is Nothing Then
                sTOFRecaudo = oNode.Attributes("TIPO").InnerText
            End If
            ''' Modelo de negocio
            If Not oNode.Attributes("METODO") Is Nothing Then
                sMetodoPago = oNode.Attributes("METODO").InnerText
            End If
            ' Installments with a Total of zero or less are skipped without error.
            If idTotal > 0 Then
                ' The TIPO and METODO values are inserted into the XPath inside single quotes. The
                ' first TRX under TRXS with TRX='PAGO' and both values matching becomes the
                ' template.
                Dim n As XmlNode = ixCategoria.DocumentElement.SelectSingleNode("TRXS/TRX[@TRX='PAGO' and @TIPO='" & sTOFRecaudo & "' and @METODO='" & sMetodoPago & "' ]")
                If Not n Is Nothing Then
                    If Not n.Attributes.GetNamedItem("IDTRX") Is Nothing Then
                        Dim idTRX As String = n.Attributes.GetNamedItem("IDTRX").Value
                        Dim oXTransaccion = "<RESPUESTA>"

                        Dim iValor As Decimal = 0
                        Dim sCR As String = String.Empty
                        Dim sCuentaFondo As String = String.Empty
                        Dim sCategoria As String = String.Empty
                        Dim sNDocRef As String = String.Empty
                        Dim sNDocT As String = String.Empty
                        Dim sTDocT As String = String.Empty

                        Dim sIdproducto = iNumDocT

                        ' Each child of the template becomes one row. OP gives the side, TERCERO
                        ' picks whose document goes on the row, IDCTA picks the account and IDREF
                        ' picks which installment amount is moved.
                        For Each nTrx As XmlNode In n.ChildNodes
                            iValor = 0
                            sCR = nTrx.Attributes.GetNamedItem("OP").Value
                            sCuentaFondo = String.Empty
                            sCategoria = String.Empty
                            sNDocRef = nTrx.Attributes.GetNamedItem("IDREF").Value


                            '' ASIGNAR CUENTAS POR CADA FONDEADOR
                            Select Case nTrx.Attributes.GetNamedItem("TERCERO").Value
                                ' @Fondeador takes the funder document from the installment,
                                ' @IDEmpresa takes the company document from the root, and any
                                ' other TERCERO value takes the client document from the root.
                                Case "@Fondeador"
                                    sNDocT = oNode.Attributes("NDOCFON").InnerText
                                    sTDocT = oNode.Attributes("TDOCFON").InnerText
                                Case "@IDEmpresa"
                                    sNDocT = ixCategoria.DocumentElement.Attributes.GetNamedItem("IUEmpresa").Value
                                    sTDocT = ixCategoria.DocumentElement.Attributes.GetNamedItem("TDocIUEmpresa").Value
                                Case Else
                                    sNDocT = ixCategoria.DocumentElement.Attributes.GetNamedItem("NDocCliente").Value
                                    sTDocT = ixCategoria.DocumentElement.Attributes.GetNamedItem("TDocCliente").Value
                            End Select


                            ' @IdPrtOrden also records the account in sCuentaF, which later
                            ' becomes the CuentaFondo attribute. sCuentaF keeps its value across
                            ' installments, so a template without @IdPrtOrden reports the last one
                            ' seen. @IdCRecaudo looks up the funder by the key TDOC-NDOC and uses
                            ' its collection account. Any other value is taken as a literal
                            ' account.
                            Select Case nTrx.Attributes.GetNamedItem("IDCTA").Value
                                Case "@IdPrestamo"
                                    sCategoria = iNumDocT
                                Case "@IdDestino"
                                    sCategoria = isCuentaOrigen
                                Case "@IdPrtOrden"
                                    sCategoria = oNode.Attributes.GetNamedItem("CUENTAF").Value
                                    sCuentaF = sCategoria
                                Case "@IdCRecaudo"
                                    Dim sNDocT2 As String = ""
                                    Dim sTDocT2 As String = ""
                                    sNDocT2 = oNode.Attributes("NDOCFON").InnerText
                                    sTDocT2 = oNode.Attributes("TDOCFON").InnerText

                                    Dim oFdr As New Fondeador
                                    oFdr = get_FondeadoreXDocumento(sTDocT2 & "-" & sNDocT2)
                                    sCategoria = oFdr.FDCuentaRecaudo
                                Case Else
                                    sCategoria = nTrx.Attributes.GetNamedItem("IDCTA").Value
                            End Select
                            ' IDREF chooses the amount, and MORA reads ValorMora. An IDREF outside
                            ' these six leaves iValor at 0, but the row is still written.
                            Select Case nTrx.Attributes.GetNamedItem("IDREF").Value
                                Case "VCUOTA"
                                    iValor = oNode.Attributes("Total").InnerText
                                Case "CAPITAL"
                                    iValor = oNode.Attributes("Capital").InnerText
                                Case "INTERES"
                                    iValor = oNode.Attributes("Interes").InnerText
                                Case "MORA"
                                    iValor = oNode.Attributes("ValorMora").InnerText
                                Case "SEGURO"
                                    iValor = oNode.Attributes("Seguro").InnerText
                                Case "CAPFONDO"
                                    iValor = oNode.Attributes("CAPFONDO").InnerText
                            End Select

                            ' CR rows carry the amount as credit with Id 1, and every other OP as
                            ' debit with Id 2. Example: with Total 500 and Capital 400, a DB row
                            ' on @IdDestino with VCUOTA becomes Debito 500, Valor 500, and a CR
                            ' row on @IdPrestamo with CAPITAL becomes Credito 400, Valor 400.
                            ' sCategoria is converted to the Int64 IdCuenta, so the resolved
                            ' account must be numeric text. IDREF goes into Memo.
                            If sCR.Equals("CR") Then
                                oXTransaccion &= addXMLOperacion(1, sCR, sCategoria, 0, iValor, sNDocT, sTDocT, sIdproducto, sNDocRef)
                            Else
                                oXTransaccion &= addXMLOperacion(2, sCR, sCategoria, iValor, 0, sNDocT, sTDocT, sIdproducto, sNDocRef)
                            End If
                        Next
                        oXTransaccion &= "</RESPUESTA>"
                        ' xOpCaja is reloaded for each installment, so each Caja call sees only
                        ' that installment's rows plus the three root attributes added next.
                        xOpCaja.LoadXml(oXTransaccion)

                        Dim attrib As XmlAttribute = xOpCaja.CreateAttribute("CuentaFondo")
                        attrib.Value = sCuentaF
                        xOpCaja.DocumentElement.Attributes.Append(attrib)

                        attrib = xOpCaja.CreateAttribute("ModeloVenta")
                        attrib.Value = sMetodoPago
                        xOpCaja.DocumentElement.Attributes.Append(attrib)

                        attrib = xOpCaja.CreateAttribute("Tipo")
                        attrib.Value = sTOFRecaudo
                        xOpCaja.DocumentElement.Attributes.Append(attrib)

                        isDescripcion = Trim(oNode.Attributes("Descripcion").InnerText)


                        ' A fresh Caja is built per installment. Only PAGO and RECAUDO post
                        ' anything.
                        Select Case isTipo
                            Case "PAGO"
                                moCaja = New Caja(loLista, gsConexion, gsIdKatios, gsUsuarioActual, gsIPOrigen)
                                xtrans = moCaja.CREgresoPagoCuota(idfecha, isBeneficiario, isDescripcion, xOpCaja, idTotal, isCuentaOrigen, isDato1, isDato2)

                            Case "RECAUDO"
                                moCaja = New Caja(loLista, gsConexion, gsIdKatios, gsUsuarioActual, gsIPOrigen)
                                xtrans = moCaja.CRIngresoPagoCuota(idfecha, isBeneficiario, isDescripcion, xOpCaja, idTotal, iNumDocT, isDato1, isDato2, idTRX)


                        End Select

                        ' A successful posting must return a TRANSACCION node under RESPUESTA, and
                        ' it is copied into xRespuesta. On failure the caller gets the Caja error
                        ' code and its description, or No hay Mensaje when none is present.
                        If xtrans.SelectSingleNode("/RESPUESTA/ERROR").InnerText = "0" Then
                            Dim xrtaTRANS As XmlNode
                            xrtaTRANS = xtrans.SelectSingleNode("/RESPUESTA/TRANSACCION")
                            xNodoNew = xRespuesta.ImportNode(xrtaTRANS.CloneNode(True), True)
                            xRespuesta.DocumentElement.AppendChild(xNodoNew)

                        Else
                            xRespuesta.SelectSingleNode("/RESPUESTA/ERROR").InnerText = xtrans.SelectSingleNode("/RESPUESTA/ERROR").InnerText
                            If xtrans.SelectSingleNode("/RESPUESTA/DESCRIPCION") Is Nothing Then
                                xRespuesta.SelectSingleNode("/RESPUESTA/DESCRIPCION").InnerText = "No hay Mensaje"
                            Else
                                xRespuesta.SelectSingleNode("/RESPUESTA/DESCRIPCION").InnerText = xtrans.SelectSingleNode("/RESPUESTA/DESCRIPCION").InnerText
                            End If
                            Return xRespuesta
                        End If
                    Else
                        ' A template without IDTRX, or no template for this TIPO and METODO, sets
                        ' error 10003 and stops the loop, keeping the transactions already posted.
                        xRespuesta.SelectSingleNode("/RESPUESTA/ERROR").InnerText = "10003"
                        xRespuesta.SelectSingleNode("/RESPUESTA/DESCRIPCION").InnerText = "DOC sin referenciar"
                        Return xRespuesta
                    End If
                Else
                    ' Reached when no TRX template matches this installment's TIPO and METODO.
                    ' Sets error 10003 with its own description and keeps the transactions already
                    ' collected.
                    xRespuesta.SelectSingleNode("/RESPUESTA/ERROR").InnerText = "10003"
                    xRespuesta.SelectSingleNode("/RESPUESTA/DESCRIPCION").InnerText = "No existe pagos propios configurados"
                    Return xRespuesta
                End If
            End If
        Next

        ' Reached when every installment was skipped or posted. An empty ledger returns the
        ' initial success answer with no TRANSACCION nodes.
        Return xRespuesta

    End Function

End Class
