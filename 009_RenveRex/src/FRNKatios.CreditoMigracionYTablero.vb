' Provides a tenant's loan operations: it posts a principal transaction to the journal, clears a
' journal flag, and runs a full credit adjustment inside one SQL transaction. It also wraps stored
' procedures for migration loads, indicators and dashboard data, and offers holiday lookup, SHA-1
' hex hashing and SMS sending. procesarAjusteCreditoTRX drives the main path. It opens a
' transaction, calls armarTXRDIario for the journal entry and lets the loan object apply the
' adjustment. It then applies accounting from the product configuration, and commits or rolls
' back. Most methods answer with a RESPUESTA document whose ERROR is "0" on success, or a code
' such as 10003 or 10004 on failure.
#Region "Imports"
Imports System
Imports System.IO
Imports System.Data
Imports System.Data.DataSet
Imports System.Data.SqlClient
Imports System.Configuration
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Text
Imports System.Xml
Imports System.Security.Cryptography
Imports ElraZo
Imports PrisaDex

#End Region

Partial Public Class FRNKatios

#Region " ... Declaraciones "
#End Region


#Region " ....  Propiedades "
#End Region

#Region "PROCESAR CREDITO"
    'PRESTAMOS
    Public Function armarTXRDIario(oPrstsm As PRSTSM, sOperacion As String, dvalor As Double, oCmdEjecutar As SqlCommand, Optional tHerencia As String = "P", Optional idSeguimiento As String = "0", Optional sXMLGiro As String = "", Optional sMemo As String = "", Optional sFechaEfectiva As String = "") As XmlDocument
        ' Looks up the product's configuration and finds the TrxsPPal entry whose TRX attribute
        ' equals the trimmed, uppercased operation. It creates a journal transaction with that
        ' entry's IDTRX. The result is a compact RESPUESTA with DIARIO, CODCTIVO and CTIVO. Every
        ' exception is caught, including the ones raised on purpose below, and returned as ERROR
        ' 10004 with the message as DESCRIPCION. Callers must therefore test ERROR rather than
        ' catch. Example: sOperacion " ajuste " becomes the XPath //TRX[@TRX='AJUSTE'].
        Dim oXmlTransaccion As XmlDocument = New XmlDocument()
        Try


            Dim xRtaProductosxFondo As XmlDocument = New XmlDocument()
            Dim xRtaTRXPPalProducto As XmlDocument = New XmlDocument()
            Dim xRtadiario As XmlDocument = New XmlDocument()
            Dim xRtaDiarioFinal As XmlDocument = New XmlDocument()
            xRtaProductosxFondo = empresa_DProductosxFondo(oPrstsm.Producto)
            ' If the product has no RESPUESTA/row, nodoRespuesta is Nothing and the next line
            ' fails, which ends in the 10004 response.
            Dim nodoRespuesta As XmlNode = xRtaProductosxFondo.SelectSingleNode("/RESPUESTA/row")

            ' The inner XML of TrxsPPal is loaded as a document of its own, so it must contain
            ' exactly one root element or LoadXml throws.
            xRtaTRXPPalProducto.LoadXml(nodoRespuesta.SelectSingleNode("//TrxsPPal").InnerXml)

            ' The two separate checks let the error text tell "operation not configured" apart
            ' from "configured without IDTRX".
            If xRtaTRXPPalProducto.SelectSingleNode("//TRX[@TRX='" & sOperacion.Trim().ToUpper() & "']") Is Nothing Then
                Throw New Exception("Error: No existe transaccion principal configurada en TrxsPPal")
            End If
            If xRtaTRXPPalProducto.SelectSingleNode("//TRX[@TRX='" & sOperacion.Trim().ToUpper() & "' and @IDTRX]") Is Nothing Then
                Throw New Exception("Error: No existe IDTRX configurado en TrxsPPal")
            End If
            Dim sIDTRX As String = xRtaTRXPPalProducto.SelectSingleNode("//TRX[@TRX='" & sOperacion.Trim().ToUpper() & "']").Attributes.GetNamedItem("IDTRX").Value.Trim()
            If sIDTRX.Trim.Equals(String.Empty) Then
                Throw New Exception("Error: IDTRX  es vacio en la configuracion de TrxsPPal")
            End If
            ' An empty memo falls back to the loan description. procesarAjusteCreditoTRX passes
            ' "", so its journal memo is the description as it stands before
            ' setDescripcionPrestamo runs.
            If sMemo = "" Then
                sMemo = oPrstsm.Descripcion
            End If
            ' The document reference is built from the trimmed type and number, so "CC" and " 123
            ' " give "CC-123". The loan id is also passed. The effective date goes through as the
            ' caller's string.
            xRtadiario = crearTransaccionDiario(sIDTRX, dvalor, oPrstsm.TDoc.Trim & "-" & oPrstsm.NDoc.Trim, sMemo, oPrstsm.IdPrestamo, String.Empty, sFechaEfectiva, oCmdEjecutar, tHerencia, idSeguimiento, "0", sXMLGiro, "", "", "", "", "")

            ' ERROR must be "0", and the three attribute checks guarantee that the reads below
            ' find IdDiario, CodCtivo and Ctivo.
            If xRtadiario.SelectSingleNode("//ERROR").InnerText <> "0" Then
                Throw New Exception("Error creando transaccion en el diario")
            End If
            If xRtadiario.SelectSingleNode("//TRANSACCION/@IdDiario") Is Nothing Then
                Throw New Exception("Error al crear la transaccion")
            End If
            If xRtadiario.SelectSingleNode("//TRANSACCION/@CodCtivo") Is Nothing Then
                Throw New Exception("Error al crear la transaccion")
            End If
            If xRtadiario.SelectSingleNode("//TRANSACCION/@Ctivo") Is Nothing Then
                Throw New Exception("Error al crear la transaccion")
            End If

            Dim nTRNDiario As String = xRtadiario.SelectSingleNode("//TRANSACCION/@IdDiario").InnerText
            Dim sCodCtivo As String = xRtadiario.SelectSingleNode("//TRANSACCION/@CodCtivo").InnerText
            Dim scTivo As String = xRtadiario.SelectSingleNode("//TRANSACCION/@Ctivo").InnerText
            ' Callers read this result by the paths /RESPUESTA/DIARIO, /RESPUESTA/CODCTIVO and
            ' /RESPUESTA/CTIVO.
            xRtaDiarioFinal.LoadXml("<RESPUESTA><ERROR>0</ERROR> <DIARIO>" & nTRNDiario & "</DIARIO>" & "<CODCTIVO>" & sCodCtivo & "</CODCTIVO>" & "<CTIVO>" & scTivo & "</CTIVO> </RESPUESTA>")
            Return xRtaDiarioFinal
        Catch ex As Exception
            oXmlTransaccion.LoadXml("<RESPUESTA><ERROR>10004</ERROR><DESCRIPCION>" & ex.Message & "</DESCRIPCION></RESPUESTA>")

            Return oXmlTransaccion
        End Try

    End Function

    ''' <summary>
    ''' Works on the caller's command and its open transaction, and never commits. The Boolean is
    ''' whatever SQL_EjecutaSentencia reports for the update.
    ''' </summary>
    Public Function desmarcarDiario(ByVal sIDPrestamo As String, oCmdEjecutar As SqlCommand) As Boolean

        Dim oXmlTransaccion As New XmlDocument

        Dim oXmlPrestamo As XmlDocument

        Dim sqlGsql As New GSQL(Me.gsConexion)
        Dim LError As Long
        Dim sError As String = String.Empty
        ' Clears the flag on every row of the current tenant and loan that has it set, inside the caller's
        ' transaction on oCmdEjecutar. Quotes in the tenant id are doubled so it stays one
        ' literal.
        Dim sSQL As String = " UPDATE Diario SET APLPagoAnterior=0 WHERE APLPagoAnterior =1 AND Idkatios='" & Replace(Idkatios, "'", "''") & "' AND Cuenta=@Cuenta "
        ' The command is shared with the caller, so parameters left from earlier statements are
        ' cleared before @Cuenta is added.
        oCmdEjecutar.Parameters.Clear()
        oCmdEjecutar.CommandText = sSQL
        oCmdEjecutar.Parameters.Add("@Cuenta", SqlDbType.VarChar, 30).Value = sIDPrestamo

        Return sqlGsql.SQL_EjecutaSentencia(oCmdEjecutar, LError, sError)


    End Function

#End Region

#Region "CARGUE DE MIGRACION"
    ''' <summary>
    ''' Delegates to FRNMigracion, built for the current tenant, and returns whatever migrarTRX
    ''' returns. Exceptions are rethrown to the caller.
    ''' </summary>
    Public Function MGR_migrar(path As String, proceso As ProcesosEA)

        Try

            Dim migracion As New FRNMigracion(Me.Idkatios)
            Return migracion.migrarTRX(path, proceso)

        Catch ex As Exception
            Throw ex
        End Try

    End Function
    ''' <summary>
    ''' Runs one credit adjustment inside a transaction it opens itself. Possible results are: the
    ''' armarTXRDIario error document unchanged (10004); a 10003 built by ArmarRtaError when the
    ''' transaction cannot start, or when the adjustment or accounting fails; or ERROR 0 with
    ''' IDDIARIO. Every failure after the journal entry rolls back the whole unit, journal entry
    ''' included.
    ''' </summary>
    Public Function procesarAjusteCreditoTRX(dFecha As DateTime, sMemo As String, sTipo As String, xConceptos As XmlDocument, xPrestamo As XmlDocument) As XmlDocument
        Trace.we7Trace.GetInstance.escribir(0, "procesarAjusteCreditoTRX ", "procesarAjusteCreditoTRX Entro")
        Dim sqlGsql As New GSQL(gsConexion)
        Dim LError As Long
        Dim sError As String
        Dim oCmdEjecutar As SqlCommand


        Dim oPrstsm As PRSTSM
        Dim xRtadiario As XmlDocument

        Dim xRtaAplContabilidad As XmlDocument
        Dim xXMLTRXS As New XmlDocument
        Dim nTRNDiario As Long
        Dim sCodCtivo As String
        Dim sCtivo As String
        Dim nTotCpto As Double = 0
        Dim xRtaProductosxFondo As XmlDocument = New XmlDocument()
        Dim xTXRSAjustes As New XmlDocument
        Dim xRtaTRX As New XmlDocument
        Dim lacum As Decimal
        Dim oRetorno As New XmlDocument
        Dim oGlobales As Globales = Globales.GetInstance

        ' The loan object is built from the loan XML together with the current tenant, user and
        ' base URL. Its product, document and description feed every later step.
        oPrstsm = New PRSTSM(Me.Idkatios, Me.TDocUsuarioActual, gsUsuarioActual, Me.URLBase, xPrestamo.OuterXml, False, True, "", "", "", Nothing, False, "")

        'AJUSTES

        If oCmdEjecutar Is Nothing Then
            ' oCmdEjecutar is declared without a value, so the transaction is always created here.
            ' If that fails, the error number and text are joined into the 10003 description.
            oCmdEjecutar = sqlGsql.crearTransaccion(LError, sError)
            If oCmdEjecutar Is Nothing Then
                sqlGsql.closeConnection()
                Return oGlobales.ArmarRtaError("10003", LError & sError)
            End If
        End If
        ' The adjustment total comes from the VALORTRX attribute on the TRXS root. A missing or
        ' non-numeric value leaves it at 0, while "1500.50" gives 1500.5.
        If xConceptos.SelectSingleNode("/TRXS/@VALORTRX") IsNot Nothing AndAlso IsNumeric(xConceptos.SelectSingleNode("/TRXS/@VALORTRX").InnerText) Then
            nTotCpto = xConceptos.SelectSingleNode("/TRXS/@VALORTRX").InnerText
        End If
        ' Posts the "AJUSTE" principal transaction with the default inheritance "P" and dFecha as
        ' the effective date. The memo falls back to the loan description.
        xRtadiario = armarTXRDIario(oPrstsm, "AJUSTE", nTotCpto, oCmdEjecutar,, "0", "", "", dFecha)
        ' On a journal failure the transaction is rolled back and the caller gets armarTXRDIario's
        ' own error document.
        If xRtadiario.SelectSingleNode("/RESPUESTA/ERROR").InnerText <> "0" Then
            If Not oCmdEjecutar.Transaction Is Nothing Then
                oCmdEjecutar.Transaction.Rollback()
                sqlGsql.closeConnection()
            End If
            Return xRtadiario
        End If
        ' The journal number is kept as a Long. It is handed to accounting and returned as
        ' IDDIARIO.
        nTRNDiario = CType(xRtadiario.SelectSingleNode("/RESPUESTA/DIARIO").InnerText, Long)

        sCodCtivo = xRtadiario.SelectSingleNode("/RESPUESTA/CODCTIVO").InnerText
        sCtivo = xRtadiario.SelectSingleNode("/RESPUESTA/CTIVO").InnerText

        ' The configuration is read again to get XMLAJUSTES. Loading its OuterXml makes XMLAJUSTES
        ' the root, which matches the XMLAJUSTES/AJUSTES/AJUSTE paths used by
        ' setDescripcionPrestamo.
        xRtaProductosxFondo = empresa_DProductosxFondo(oPrstsm.Producto)
        If Not xRtaProductosxFondo.SelectSingleNode("/RESPUESTA/row/XMLAJUSTES") Is Nothing Then
            xTXRSAjustes.LoadXml(xRtaProductosxFondo.SelectSingleNode("/RESPUESTA/row/XMLAJUSTES").OuterXml)
        End If
        ' The description is changed before AjusteCredito and before the "AJUSTE " accounting memo
        ' below, so both see the new text.
        setDescripcionPrestamo(oPrstsm, sTipo, xTXRSAjustes)
        ' AjusteCredito receives the journal response and the same command, so its writes belong
        ' to the same transaction. It also receives LError, which is checked after accounting.
        Dim xXMLResp As XmlDocument = oPrstsm.AjusteCredito(dFecha, sMemo, sTipo, xConceptos, xPrestamo, xRtadiario, oCmdEjecutar, LError)
        ' The product's Trxs attribute holds the accounting rules as XML text, which is parsed
        ' below.
        Dim stxrs As String = xRtaProductosxFondo.SelectSingleNode("/RESPUESTA/row/@Trxs").InnerText

        Try
            ' The concepts and the journal DIARIO node are appended to the loan XML so that
            ' accounting can read them. Each append has its own empty Catch, so a missing node
            ' leaves xPrestamo unchanged instead of aborting.
            xPrestamo.DocumentElement.AppendChild(xPrestamo.ImportNode(xConceptos.SelectSingleNode("/TRXS"), True))
        Catch ex As Exception
        End Try

        Try
            xPrestamo.DocumentElement.AppendChild(xPrestamo.ImportNode(xXMLResp.SelectSingleNode("RESPUESTA/DIARIO"), True))
        Catch ex As Exception
        End Try

        xXMLTRXS.LoadXml(stxrs)
        ' Accounting runs only when a TRX with TRX='AJUSTE' and METODO equal to sTipo exists. For
        ' example, sTipo "NORMALIZACION" needs <TRX TRX="AJUSTE" METODO="NORMALIZACION">.
        ' Otherwise only a trace is written and LError keeps its current value.
        If xXMLTRXS.SelectSingleNode("/TRXS/TRX[@TRX='AJUSTE' and @METODO='" & sTipo & "']") IsNot Nothing Then
            Try
                Trace.we7Trace.GetInstance.escribir(0, "procesarAjusteCreditoTRX ", "procesarAjusteCreditoTRX Inicia aplicación contabilidad")
                ' The document is reduced to that single TRX element, so AplicarContabilidadTotal
                ' sees only the matching rule.
                xXMLTRXS.LoadXml(xXMLTRXS.SelectSingleNode("/TRXS/TRX[@TRX='AJUSTE' and @METODO='" & sTipo & "']").OuterXml)
                xRtaAplContabilidad = AplicarContabilidadTotal(xXMLTRXS, "AJUSTE", xPrestamo, oCmdEjecutar, LError, nTotCpto, "AJUSTE " & oPrstsm.Descripcion.Trim(), CInt("0"), String.Empty, String.Empty, nTRNDiario, oPrstsm.IdPrestamo, oPrstsm.TDoc & "-" & oPrstsm.NDoc)
                ' ERROR is parsed as Decimal and then converted to Int64, so "0" and "0.0" both
                ' count as success. Any exception in this block sets LError to 1000.
                LError = Convert.ToInt64(CType(xRtaAplContabilidad.SelectSingleNode("RESPUESTA/ERROR").InnerText, Decimal))
                lacum = CType(xRtaAplContabilidad.SelectSingleNode("RESPUESTA/LACUM").InnerText, Decimal)
                Trace.we7Trace.GetInstance.escribir(0, "procesarAjusteCreditoTRX ", "procesarAjusteCreditoTRX Termina aplicación contabilidad")
            Catch ex As Exception
                Trace.we7Trace.GetInstance.escribir(0, "procesarAjusteCreditoTRX ", "procesarAjusteCreditoTRX Error " & ex.Message)
                LError = 1000
                sError = "Error en aplicación de contabilidad"
            End Try
        Else
            Trace.we7Trace.GetInstance.escribir(0, "procesarAjusteCreditoTRX ", "procesarAjusteCreditoTRX No hay configuración de contabilidad para Ajuste tipo " & sTipo & " en TRXS de Productosxfondo")
        End If
        ' Any non-zero LError, whether from AjusteCredito or from accounting, rolls back the
        ' journal entry and everything else.
        If LError <> 0 Then
            Trace.we7Trace.GetInstance.escribir(0, "procesarAjusteCreditoTRX ", "procesarAjusteCreditoTRX Error " & LError & sError)
            ' Commit, rollback and closing always happen here, since this method opened the
            ' transaction.
            If Not oCmdEjecutar.Transaction Is Nothing Then
                oCmdEjecutar.Transaction.Rollback()
                sqlGsql.closeConnection()
            End If
            Return oGlobales.ArmarRtaError("10003", LError & sError)
        Else
            Trace.we7Trace.GetInstance.escribir(0, "procesarAjusteCreditoTRX ", "procesarAjusteCreditoTRX OK ")
            If Not oCmdEjecutar.Transaction Is Nothing Then
                oCmdEjecutar.Transaction.Commit()
                sqlGsql.closeConnection()
            End If
            Dim xRetorno As New XmlDocument
            ' A successful answer carries only the journal number created at the start of this
            ' method.
            xRetorno.LoadXml("<RESPUESTA><ERROR>0</ERROR><IDDIARIO>" & nTRNDiario & "</IDDIARIO></RESPUESTA>")

            Return xRetorno

        End If
    End Function
    ''' <summary>
    ''' SE HACE PARA PONER LA DESCRIPCION PARA CADA CASO
    ''' </summary>
    Public Sub setDescripcionPrestamo(ByRef oPrestamo As PRSTSM, ByVal sTipo As String, Optional xConfiguracion As XmlDocument = Nothing)
        ' Only the type NORMALIZACION, trimmed and case-insensitive, changes the description. The
        ' new text is Ctivo zero-padded to six digits, then the configured SIGLA or "RF", then the
        ' person's name. Example: Ctivo "42" with SIGLA "NR" gives "000042 NR " followed by the
        ' name. Exceptions are swallowed, so a non-numeric Ctivo throws before the assignment and
        ' leaves the description unchanged.
        Try
            Trace.we7Trace.GetInstance.escribir(1, "setDescripcionPrestamo", "Inicio")
            If sTipo.Trim.ToUpper() = "NORMALIZACION" Then
                Dim sNombre As String = empresa_getNombrePersona(oPrestamo.TDoc & "-" & oPrestamo.NDoc, Me.Idkatios)
                If Not xConfiguracion Is Nothing AndAlso Not xConfiguracion.SelectSingleNode("XMLAJUSTES/AJUSTES/AJUSTE[@METODO='NORMALIZACION']") Is Nothing AndAlso Not xConfiguracion.SelectSingleNode("XMLAJUSTES/AJUSTES/AJUSTE[@METODO='NORMALIZACION']").Attributes("SIGLA") Is Nothing Then
                    oPrestamo.Descripcion = Format(Convert.ToInt64(oPrestamo.Ctivo), "000000") & " " & xConfiguracion.SelectSingleNode("XMLAJUSTES/AJUSTES/AJUSTE[@METODO='NORMALIZACION']").Attributes("SIGLA").Value + " " & sNombre
                Else
                    oPrestamo.Descripcion = Format(Convert.ToInt64(oPrestamo.Ctivo), "000000") & " RF " & sNombre
                End If
                Trace.we7Trace.GetInstance.escribir(1, "setDescripcionPrestamo", "Cambio de descripcion a " + oPrestamo.Descripcion)
            Else
                Trace.we7Trace.GetInstance.escribir(1, "setDescripcionPrestamo", "No cambio de descripción el tipo es:" + sTipo)
            End If
            Trace.we7Trace.GetInstance.escribir(1, "setDescripcionPrestamo", "Fin")
        Catch ex As Exception

        End Try
    End Sub

#End Region

#Region "GETS"
    ''' <summary>
    ''' sTipos is a comma-separated list split in SQL by the SPLIT function. For example, "A,B"
    ''' returns the tenant's dictionary rows of types A and B as FOR XML AUTO output.
    ''' </summary>
    Public Function getDiccionarioDatos(ByVal sTipos As String) As XmlDocument
        Dim sqlGsql As New GSQL(gsConexion)
        Dim LError As Long
        Dim sError As String = ""
        Dim oRetorno As New XmlDocument
        Dim sSQL As String = " SELECT * FROM  DiccionarioDatos where idkatios='" & Replace(Idkatios, "'", "''") & "' AND Tipo in(select value from SPLIT(',', '" & Replace(sTipos, "'", "''") & "') ) FOR XML AUTO, TYPE "
        oRetorno = sqlGsql.sql_SeleccionRegistrosXMLExplicit(sSQL, LError, sError)

        Return oRetorno

    End Function
    ''' <summary>
    ''' Calls SP_GETINDICADORES for the tenant, month, year and funder, and returns its XML. It
    ''' returns Nothing when no command can be created. On a reported error the document is reloaded
    ''' as ERROR 10003 with the code and text.
    ''' </summary>
    Public Function get_TableroIndicadores(ByVal iMes As Integer, ByVal iAnio As Integer, ByVal isIdFondeador As String) As XmlDocument
        Dim sqlGsql As New GSQL(gsConexion)
        Dim LError As Long
        Dim sError As String
        Dim xRetorno As New XmlDocument
        Dim oCmdEjecutar As SqlCommand
        Dim oParameter As New SqlParameter


        oCmdEjecutar = sqlGsql.crearComando(LError, sError)
        If oCmdEjecutar Is Nothing Then
            sqlGsql.closeConnection()
            Return Nothing
        End If

        oCmdEjecutar.CommandType = CommandType.StoredProcedure
        oCmdEjecutar.CommandText = "SP_GETINDICADORES"

        oParameter = oCmdEjecutar.Parameters.Add("@idKatios", SqlDbType.VarChar)
        oParameter.Value = gsIdKatios

        oParameter = oCmdEjecutar.Parameters.Add("@MES", SqlDbType.Int)
        oParameter.Value = iMes

        oParameter = oCmdEjecutar.Parameters.Add("@ANIO", SqlDbType.Int)
        oParameter.Value = iAnio

        oParameter = oCmdEjecutar.Parameters.Add("@IDFONDEADOR", SqlDbType.VarChar)
        oParameter.Value = isIdFondeador

        xRetorno = New XmlDocument
        xRetorno = sqlGsql.sql_SeleccionRegistrosXMLExplicit(oCmdEjecutar, LError, sError, False)
        If LError <> 0 Then
            xRetorno.LoadXml("<RESPUESTA><ERROR>10003</ERROR><DESCRIPCION>" & CStr(LError) & sError & "</DESCRIPCION></RESPUESTA>")
        End If

        Return xRetorno


    End Function
#End Region

#Region "AGREGAR RC"

    ''' <summary>
    ''' Passes a file path to SP_ADDRC with an overwrite flag. When the procedure's RESPUESTA is
    ''' empty, the answer becomes ERROR 0 or 10003 depending on LError. Non-empty procedure output
    ''' is returned as it is.
    ''' </summary>
    Public Function agregarRC(sPath As String, bSobreescribir As Boolean) As xmlDocument
        Dim sqlGsql As New GSQL(gsConexion)
        Dim LError As Long
        Dim xRespuesta As New XmlDocument
        Dim oParameter As New SqlParameter
        Dim oCmdEjecutar As SqlCommand

        Dim sError As String

        oCmdEjecutar = sqlGsql.crearComando(LError, sError)
        If oCmdEjecutar Is Nothing Then
            sqlGsql.closeConnection()
            Return Nothing
        End If

        oCmdEjecutar.CommandType = CommandType.StoredProcedure
        oCmdEjecutar.CommandText = "SP_ADDRC"

        oParameter = oCmdEjecutar.Parameters.Add("@IDKATIOS", SqlDbType.VarChar)
        oParameter.Value = gsIdKatios
        oParameter = oCmdEjecutar.Parameters.Add("@PATHARCHIVO", SqlDbType.VarChar)
        oParameter.Value = sPath
        oParameter = oCmdEjecutar.Parameters.Add("@SOBREESCRIBIR", SqlDbType.Bit)
        oParameter.Value = bSobreescribir

        xRespuesta = sqlGsql.sql_SeleccionRegistrosXMLExplicit(oCmdEjecutar, LError, sError, False)

        ' Only an empty RESPUESTA body is replaced; any content the procedure wrote, error or not,
        ' reaches the caller untouched.
        If xRespuesta.SelectSingleNode("RESPUESTA").InnerXml = "" Or xRespuesta Is Nothing Then
            If LError = 0 Then
                xRespuesta.LoadXml("<RESPUESTA><ERROR>0</ERROR></RESPUESTA>")
            Else
                xRespuesta.LoadXml("<RESPUESTA><ERROR>10003</ERROR><DESCRIPCION>" & CStr(LError) & sError & "</DESCRIPCION></RESPUESTA>")
            End If
        End If
        Return xRespuesta
    End Function
#End Region

#Region "AGREGAR CERTIFICACION"

    ''' <summary>
    ''' Same path-and-overwrite pattern as agregarRC, but for SP_ADDCERTIFICACION. It has the same
    ''' handling of an empty RESPUESTA.
    ''' </summary>
    Public Function agregarCERTIFICACION(sPath As String, bSobreescribir As Boolean) As xmlDocument
        Dim sqlGsql As New GSQL(gsConexion)
        Dim LError As Long
        Dim xRespuesta As New XmlDocument
        Dim oParameter As New SqlParameter
        Dim oCmdEjecutar As SqlCommand
        Dim sError As String

        oCmdEjecutar = sqlGsql.crearComando(LError, sError)
        If oCmdEjecutar Is Nothing Then
            sqlGsql.closeConnection()
            Return Nothing
        End If

        oCmdEjecutar.CommandType = CommandType.StoredProcedure
        oCmdEjecutar.Parameters.Clear()
        oCmdEjecutar.CommandText = "SP_ADDCERTIFICACION"

        oParameter = oCmdEjecutar.Parameters.Add("@IDKATIOS", SqlDbType.VarChar)
        oParameter.Value = gsIdKatios
        oParameter = oCmdEjecutar.Parameters.Add("@PATHARCHIVO", SqlDbType.VarChar)
        oParameter.Value = sPath
        oParameter = oCmdEjecutar.Parameters.Add("@SOBREESCRIBIR", SqlDbType.Bit)
        oParameter.Value = bSobreescribir

        xRespuesta = sqlGsql.sql_SeleccionRegistrosXMLExplicit(oCmdEjecutar, LError, sError, False)

        If xRespuesta.SelectSingleNode("RESPUESTA").InnerXml = "" Or xRespuesta Is Nothing Then
            If LError = 0 Then
                xRespuesta.LoadXml("<RESPUESTA><ERROR>0</ERROR></RESPUESTA>")
            Else
                xRespuesta.LoadXml("<RESPUESTA><ERROR>10003</ERROR><DESCRIPCION>" & CStr(LError) & sError & "</DESCRIPCION></RESPUESTA>")
            End If
        End If
        Return xRespuesta
    End Function
#End Region

#Region "AGREGA PAGOS MIGRANDOS"


    ''' <summary>
    ''' flag chooses the loader procedure: 4 for SP_ADDGirosHistorico, 5 for
    ''' SP_ADDPrestamosCargosMigr and 6 for SP_ADDValCapDinamicas. Each gets the tenant and the file
    ''' path, and empty results are normalized as in agregarRC.
    ''' </summary>
    Public Function agregarDATOS(sPath As String, flag As Byte) As XmlDocument
        Dim sqlGsql As New GSQL(gsConexion)
        Dim LError As Long
        Dim xRespuesta As New XmlDocument
        Dim oParameter As New SqlParameter
        Dim oCmdEjecutar As SqlCommand
        Dim sError As String

        oCmdEjecutar = sqlGsql.crearComando(LError, sError)
        If oCmdEjecutar Is Nothing Then
            sqlGsql.closeConnection()
            Return Nothing
        End If

        oCmdEjecutar.CommandType = CommandType.StoredProcedure
        oCmdEjecutar.Parameters.Clear()
        Select Case flag
            Case 4
                oCmdEjecutar.CommandText = "SP_ADDGirosHistorico"
            Case 5
                oCmdEjecutar.CommandText = "SP_ADDPrestamosCargosMigr"
            Case 6
                oCmdEjecutar.CommandText = "SP_ADDValCapDinamicas"
        End Select

        oParameter = oCmdEjecutar.Parameters.Add("@IDKATIOS", SqlDbType.VarChar)
        oParameter.Value = gsIdKatios
        oParameter = oCmdEjecutar.Parameters.Add("@PATHARCHIVO", SqlDbType.VarChar)
        oParameter.Value = sPath


        xRespuesta = sqlGsql.sql_SeleccionRegistrosXMLExplicit(oCmdEjecutar, LError, sError, False)

        If xRespuesta.SelectSingleNode("RESPUESTA").InnerXml = "" Or xRespuesta Is Nothing Then
            If LError = 0 Then
                xRespuesta.LoadXml("<RESPUESTA><ERROR>0</ERROR></RESPUESTA>")
            Else
                xRespuesta.LoadXml("<RESPUESTA><ERROR>10003</ERROR><DESCRIPCION>" & CStr(LError) & sError & "</DESCRIPCION></RESPUESTA>")
            End If
        End If
        Return xRespuesta
    End Function
#End Region

#Region "TABLERO"
    ''' <summary>
    ''' Uses the Conexion property and takes the tenant as an argument instead of reading it from
    ''' the instance. It returns the procedure's result sets as a DataSet and closes the connection
    ''' after reading. It returns Nothing when no command can be created.
    ''' </summary>
    Public Function GetInfoTablero(iTipoEjecucion As Integer, sIdKatios As String, sIdProceso As String, sCategoria As String, sEstadoGeneral As String, sNivel1 As String, sNivel2 As String, sNivel3 As String) As DataSet

        Dim sqlGsql As New GSQL(Me.Conexion)
        Dim LError As Long
        Dim sError As String = ""
        Dim oCmdEjecutar As SqlCommand
        Dim oParameter As New SqlParameter
        Dim oRetorno As DataSet

        oCmdEjecutar = sqlGsql.crearComando(LError, sError)
        If oCmdEjecutar Is Nothing Then
            sqlGsql.closeConnection()
            Return Nothing
        End If

        oCmdEjecutar.CommandType = CommandType.StoredProcedure
        oCmdEjecutar.CommandText = "SP_GetInfoTablero"

        oParameter = oCmdEjecutar.Parameters.Add("@TipoEjecucion", SqlDbType.Int)
        oParameter.Value = iTipoEjecucion
        oParameter = oCmdEjecutar.Parameters.Add("@IdKatios", SqlDbType.VarChar)
        oParameter.Value = sIdKatios
        oParameter = oCmdEjecutar.Parameters.Add("@IDProceso", SqlDbType.VarChar)
        oParameter.Value = sIdProceso
        oParameter = oCmdEjecutar.Parameters.Add("@Categoria", SqlDbType.VarChar)
        oParameter.Value = sCategoria
        oParameter = oCmdEjecutar.Parameters.Add("@EstadoGeneral", SqlDbType.VarChar)
        oParameter.Value = sEstadoGeneral
        oParameter = oCmdEjecutar.Parameters.Add("@Nivel1", SqlDbType.VarChar)
        oParameter.Value = sNivel1
        oParameter = oCmdEjecutar.Parameters.Add("@Nivel2", SqlDbType.VarChar)
        oParameter.Value = sNivel2
        oParameter = oCmdEjecutar.Parameters.Add("@Nivel3", SqlDbType.VarChar)
        oParameter.Value = sNivel3

        oRetorno = sqlGsql.sql_SeleccionRegistrosDataSet(oCmdEjecutar, LError, sError)
        sqlGsql.closeConnection()

        Return oRetorno
    End Function
#End Region

    ''' <summary>
    ''' Reads the connection string from the SQLSTR application setting and returns the current
    ''' month's holiday days wrapped in RESPUESTA.
    ''' </summary>
    Public Function empresa_festivos() As XmlDocument

        Dim sqlstr As String = ConfigurationManager.AppSettings("SQLSTR").ToString()
        Dim sqlGsql As New GSQL(sqlstr)
        Dim LError As Long
        Dim sMes As String
        Dim sAno As String
        Dim sSQL
        Dim sError As String

        sMes = Now.Month
        sAno = Now.Year
        ' The month is zero-padded to match the stored Mes text, so March becomes "03".
        If sMes.Length < 2 Then sMes = "0" & sMes
        Dim xRetorno As New XmlDocument

        Dim RTAFINAL As String = ""
        sSQL = " SELECT dia from  DiasFestivos where Mes ='" & sMes & "' and Ano ='" & sAno & "'for xml auto"
        RTAFINAL = "<RESPUESTA>"
        RTAFINAL += sqlGsql.sql_SeleccionValor(sSQL, LError, sError)
        RTAFINAL += "</RESPUESTA>"

        xRetorno.LoadXml(RTAFINAL.ToString)
        Return xRetorno
    End Function

    ''' <summary>
    ''' Hashes the ASCII bytes of the text with SHA-1 and returns 40 lowercase hex characters, two
    ''' per byte. Under ASCII encoding, characters outside ASCII become "?" before hashing.
    ''' </summary>
    Public Function passwordEncryptSHA(ByVal password As String) As String
        Dim ssha As System.Security.Cryptography.SHA1CryptoServiceProvider
        Dim barSHADatos() As Byte
        Dim bSHADatosRes As String
        Dim bDatoBruto As Byte
        ssha = New System.Security.Cryptography.SHA1CryptoServiceProvider
        bSHADatosRes = ""
        barSHADatos = System.Text.Encoding.ASCII.GetBytes(password)
        barSHADatos = ssha.ComputeHash(barSHADatos)

        For Each bDatoBruto In barSHADatos
            bSHADatosRes += bDatoBruto.ToString("x2")
        Next

        Return bSHADatosRes
    End Function

    ''' <summary>
    ''' Reads the user, password and both service URLs from Configuracion.xml, keeping the defaults
    ''' for any element that is missing. It hashes the password to obtain a token and sends the
    ''' message once per non-blank comma-separated number. Per-number responses are not inspected,
    ''' so success means only that no exception occurred. Any exception yields ERROR 10003 with
    ''' fixed text.
    ''' </summary>
    Public Function enviarMensajeTexto(sAsunto As String, sMensaje As String, sCelulares As String) As XmlDocument
        Dim xConfiguracion As XmlDocument
        Dim xParametros As XmlDocument
        Dim xRta As New XmlDocument
        Dim sMensajeRta As String
        Dim sURLMail As String = ""
        Dim sURLToken As String = ""
        Dim sToken As String
        Dim sUser As String = "usuario_sms"
        Dim sPass As String = "SMS_PASSWORD"
        Dim bTrackingEmail As Boolean
        Dim sHash As String
        Dim sPasswordHash As String
        Dim xdApp As XmlDocument = New XmlDocument()

        Dim oFuncionMSG As CsSmppWebService
        Dim oFuncionToken As csSmppWebServiceToken

        Try
            Trace.we7Trace.GetInstance.escribir(0, "enviarMensajeTexto", "ENTRO")
            Trace.we7Trace.GetInstance.escribir(0, "enviarMensajeTexto", "CELULARES: " & sCelulares & " MENSAJE: " & sMensaje)
            xdApp.LoadXml("<RESPUESTA><ERROR>0</ERROR></RESPUESTA>")

            xConfiguracion = aoStorage.getXML("Configuracion.xml", "")

            'obtener configuración del webservice sms
            If Not xConfiguracion.SelectSingleNode("/CONFIGURACION/USER") Is Nothing Then sUser = xConfiguracion.SelectSingleNode("/CONFIGURACION/USER").InnerText
            If Not xConfiguracion.SelectSingleNode("/CONFIGURACION/PASS") Is Nothing Then sPass = xConfiguracion.SelectSingleNode("/CONFIGURACION/PASS").InnerText
            If Not xConfiguracion.SelectSingleNode("/CONFIGURACION/URLTOKEN") Is Nothing Then sURLToken = xConfiguracion.SelectSingleNode("/CONFIGURACION/URLTOKEN").InnerText
            If Not xConfiguracion.SelectSingleNode("/CONFIGURACION/URLMAIL") Is Nothing Then sURLMail = xConfiguracion.SelectSingleNode("/CONFIGURACION/URLMAIL").InnerText


            oFuncionToken = New csSmppWebServiceToken(sURLToken)
            oFuncionMSG = New CsSmppWebService(sURLMail)

            'generamos el token
            sPasswordHash = passwordEncryptSHA(sPass)
            ' The token service receives the SHA-1 hex of the password, not the password itself,
            ' and the token is reused for every number.
            sToken = oFuncionToken.generateToken(sUser, sPasswordHash)

            xParametros = New XmlDocument
            xParametros.LoadXml("<PARAMETROS><ENVIAMSG>FALSE</ENVIAMSG></PARAMETROS>")
            ' Blank entries are skipped, so "3001, ,3002" sends two messages.
            For Each sCelular In sCelulares.Split(",")
                If Not sCelular.Trim.Equals(String.Empty) Then
                    sMensajeRta = oFuncionMSG.sendMessageOnline(sUser, sToken, sCelular, "CODIGO CORTO", sMensaje)
                End If
            Next
            xRta.LoadXml("<RESPUESTA><ERROR>0</ERROR><DESCRIPCION>MENSAJES ENVIADOS EXITOSAMENTE</DESCRIPCION></RESPUESTA>")
            Trace.we7Trace.GetInstance.escribir(0, "enviarMensajeTexto", "ENTRO")
            Return xRta
        Catch ex As Exception
            Trace.we7Trace.GetInstance.escribir(0, "enviarMensajeTexto", "ERROR " & ex.Message)
            xRta.LoadXml("<RESPUESTA><ERROR>10003</ERROR><DESCRIPCION>ERROR ENVIANDO MENSAJE</DESCRIPCION></RESPUESTA>")
            Return xRta
        End Try
    End Function
#Region "LISTADO"
    ''' <summary>
    ''' Returns the tenant's ConfiguracionPoryectosXFondo rows as FOR XML RAW. The connection is
    ''' closed in both branches, and errors during the close are ignored. A query error becomes
    ''' ERROR 10003 with the code and text.
    ''' </summary>
    Public Function empresa_RepresentantesProyecto() As XmlDocument
        Dim sSQL As String
        Dim LError As Long
        Dim xRetorno As New XmlDocument
        Dim sqlGsql As New GSQL(gsConexion)
        Dim sError As String

        sSQL = " SELECT * FROM ConfiguracionPoryectosXFondo "
        sSQL = sSQL + " WHERE IdKatios='" & Replace(gsIdKatios, "'", "''") & "' FOR XML RAW,TYPE"

        xRetorno = sqlGsql.sql_SeleccionRegistrosXML(sSQL, LError, sError)
        If LError = 0 Then
            Try
                sqlGsql.closeConnection()
                sqlGsql = Nothing
            Catch ex As Exception

            End Try
            Return xRetorno
        Else
            Try
                sqlGsql.closeConnection()
                sqlGsql = Nothing
            Catch ex As Exception

            End Try
            xRetorno.LoadXml("<RESPUESTA><ERROR>10003</ERROR><DESCRIPCION>" & CStr(LError) & sError & "</DESCRIPCION></RESPUESTA>")
            Return xRetorno
        End If
    End Function
#End Region

End Class
