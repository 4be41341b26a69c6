' Posts one month's interest accrual for a single loan described by an XML document, with every
' write made through one SQL transaction. The input is parsed into a PRSTSM and a transaction is
' opened through GSQL. The product configuration then supplies the transaction id for the diary
' entry and the accounting template to apply. The diary entry, causarV2 and
' AplicarContabilidadTotal all share the same SqlCommand, so their writes are committed or rolled
' back together. The result is a RESPUESTA document holding ERROR 0 and IDDIARIO on success, or
' ERROR 10004 with a description on failure; the function returns Nothing if the transaction
' cannot be opened.
Imports PrisaDex
Imports ElraZo
Imports System.Xml
Imports System.Xml.Serialization
Imports System.Runtime.Serialization.Formatters.Binary
Imports System.Runtime.Serialization.Formatters
Imports System.Web
Imports System.Web.Services
Imports System.Security.Cryptography
Imports System.Data.SqlClient
Imports wnvhtmltopdf
Imports System.Management
Imports System.Web.Script.Services
Imports System.Web.Script.Serialization
Imports mxparser
Imports Fachada.KATIOS
Imports IDAutomation.NET


Partial Public Class FRNKatios

#Region "PROCESO CAUSACION CREDITOS"
    ''' <summary>
    ''' A non-blank sIdDiarioPadre makes the new diary entry a child of that diary id;
    ''' sValorCausacion is passed only to the accounting step.
    ''' </summary>
    Function procesarCausacionMes(ByVal xDoc As String, Optional ByVal sValorCausacion As Double = 0, Optional ByVal sIdDiarioPadre As String = "") As XmlDocument
        Dim i As Integer = 0


        Dim causadoTodo As Integer = 0



        Dim resp2 As New XmlDocument
        Dim xCampos2 As New XmlDocument

        Dim eerror As String
        Dim idDiarioCausa As String
        Dim codCtivo As String
        Dim ctivo As String
        Dim xTrxs As XmlDocument


        Dim TipoD As String = "P"
        Dim IdPadre As String = "0"
        Dim strTrx As String
        Dim xParExt As New XmlDocument
        Dim msjError As String
        Dim xDocAplicacion As New XmlDocument
        Dim objGSQL As GSQL
        Dim TipoProceso As String
        Dim sIdTrx As String
        Dim sTrx As SqlClient.SqlCommand = Nothing
        ' Starts at 1 and is handed to crearTransaccion and causarV2; it is later reused to hold
        ' the ERROR value from the accounting result, where 0 means success.
        Dim VrValorAplicar As Double = 1
        ' Starts at 1 so that success requires the LACUM read back from the accounting result to
        ' be exactly 0.
        Dim lacum As Double = 1
        objGSQL = New GSQL(gsConexion)
        'INICIAMOS PARAMETROS GENERALES.
        Dim dcDocumentos As New XmlDocument

        Try

            Dim PRST As PRSTSM

            ' Diary type "H" with the given parent id replaces the default "P" with parent "0".
            If Not sIdDiarioPadre.Trim.Equals(String.Empty) Then
                TipoD = "H"
                IdPadre = sIdDiarioPadre
            End If

            Dim xmlC As New XmlDocument
            xmlC.LoadXml(xDoc)

            ' A missing TVenta attribute keeps the type PROPIO, and any other value becomes VENTA.
            ' For example, TVenta="cartera" gives VENTA.
            TipoProceso = "PROPIO"
            If Not xmlC.SelectSingleNode("//Cuota/@TVenta") Is Nothing Then
                TipoProceso = xmlC.SelectSingleNode("//Cuota/@TVenta").Value.Trim.ToUpper
            End If

            If Not TipoProceso.Trim.ToUpper.Equals("PROPIO") Then TipoProceso = "VENTA"

            PRST = New PRSTSM(xmlC)
            ' On failure the function returns Nothing instead of a RESPUESTA document, so callers
            ' must handle both.
            sTrx = objGSQL.crearTransaccion(VrValorAplicar, eerror)
            If sTrx Is Nothing Then
                objGSQL.closeConnection()
                Return Nothing
            End If

            'Consultamos Parametros extendidos de la transaccion 
            xCampos2 = empresa_DProductosxFondo(PRST.Producto)
            Dim CSB As XmlNode = xCampos2.SelectSingleNode("/RESPUESTA/row")

            xParExt.LoadXml(CSB.SelectSingleNode("//TrxsPPal").InnerXml)

            ' Three checks run in order: the CAUSACION node exists, it has IDTRX, and the value is
            ' not blank. Each throw ends in the Catch block, which rolls back and reports the
            ' message.
            If xParExt.SelectSingleNode("//TRX[@TRX='CAUSACION']") Is Nothing Then
                Throw New Exception("Error: No existe transaccion principal configurada en TrxsPPal")
            End If

            If xParExt.SelectSingleNode("//TRX[@TRX='CAUSACION' and @IDTRX]") Is Nothing Then
                Throw New Exception("Error: No existe IDTRX configurado en TrxsPPal")
            End If

            sIdTrx = xParExt.SelectSingleNode("//TRX[@TRX='CAUSACION']").Attributes.GetNamedItem("IDTRX").Value.Trim

            If sIdTrx.Trim.Equals(String.Empty) Then
                Throw New Exception("Error: IDTRX  es vacio en la configuracion de TrxsPPal")
            End If

            ' Uses sTrx so the diary row belongs to the same transaction; the document reference
            ' is built as TDoc-NDoc.
            xDocAplicacion = crearTransaccionDiario(sIdTrx, 0, PRST.TDoc.Trim & "-" & PRST.NDoc.Trim, "CAUSACION CREDITO No " & PRST.Ctivo, PRST.IdPrestamo, String.Empty, String.Empty, sTrx, TipoD, IdPadre, "0", "", "", "", "", "", "")
            If Not xDocAplicacion.SelectSingleNode("//ERROR").InnerText = "0" Then
                Throw New Exception("Error creando transaccion en el diario")
            End If

            ' IdDiario, CodCtivo and Ctivo must all be present because the code reads them right
            ' after these checks.
            If xDocAplicacion.SelectSingleNode("//TRANSACCION/@IdDiario") Is Nothing Then
                Throw New Exception("Error al crear la transaccion")
            End If

            If xDocAplicacion.SelectSingleNode("//TRANSACCION/@CodCtivo") Is Nothing Then
                Throw New Exception("Error al crear la transaccion")
            End If

            If xDocAplicacion.SelectSingleNode("//TRANSACCION/@Ctivo") Is Nothing Then
                Throw New Exception("Error al crear la transaccion")
            End If

            idDiarioCausa = xDocAplicacion.SelectSingleNode("//TRANSACCION/@IdDiario").InnerText
            codCtivo = xDocAplicacion.SelectSingleNode("//TRANSACCION/@CodCtivo").InnerText
            ctivo = xDocAplicacion.SelectSingleNode("//TRANSACCION/@Ctivo").InnerText


            Dim xTrx As New XmlDocument


            ' CType to Long throws on a non-numeric IdDiario, which is handled in the Catch block;
            ' the current time is used as the accrual date.
            Dim xDocTrx As XmlDocument = PRST.causarV2(CType(idDiarioCausa, Long), Now(), sTrx, VrValorAplicar)


            ' ERROR must both exist and parse to 0; anything else takes the rollback branch below.
            If Not xDocTrx.SelectSingleNode("RESPUESTA/ERROR") Is Nothing AndAlso CType(xDocTrx.SelectSingleNode("RESPUESTA/ERROR").InnerText, Double) = 0 Then
                xTrx.LoadXml(CSB.Attributes("Trxs").InnerText)

                ' The template chosen must match both CAUSACION and the process type; xTrx is then
                ' reloaded with only that TRX node.
                If Not xTrx.SelectSingleNode("/TRXS/TRX[@TRX='CAUSACION' and @TIPO='" & TipoProceso & "']") Is Nothing Then
                    Dim xDocAplicacionCausacion As New XmlDocument


                    ' Cleared so that the value read back afterwards reflects the accounting
                    ' result and not the earlier 1.
                    VrValorAplicar = 0
                    xTrx.LoadXml(xTrx.SelectSingleNode("/TRXS/TRX[@TRX='CAUSACION' and @TIPO='" & TipoProceso & "']").OuterXml)
                    xDocAplicacionCausacion = Me.AplicarContabilidadTotal(xTrx, strTrx, xmlC, sTrx, VrValorAplicar, sValorCausacion, PRST.Descripcion.Trim, "0", String.Empty, String.Empty, idDiarioCausa, PRST.IdPrestamo, PRST.TDoc & "-" & PRST.NDoc)

                    VrValorAplicar = CDec(xDocAplicacionCausacion.SelectSingleNode("RESPUESTA/ERROR").InnerText)
                    lacum = CDec(xDocAplicacionCausacion.SelectSingleNode("RESPUESTA/LACUM").InnerText)
                    ' Both values must be 0 to commit. For example, ERROR 0 with LACUM 5 rolls
                    ' back and reports 0 as the description.
                    If VrValorAplicar = 0 AndAlso lacum = 0 Then
                        'todo bien
                        If Not sTrx.Transaction Is Nothing Then sTrx.Transaction.Commit()
                        ' The connection is closed only after the commit or rollback has run on
                        ' it.
                        If sTrx.Connection.State = ConnectionState.Open Then sTrx.Connection.Close()
                        resp2.LoadXml("<RESPUESTA><ERROR>0</ERROR><DESCRIPCION>OK</DESCRIPCION><IDDIARIO>" & idDiarioCausa & "</IDDIARIO></RESPUESTA>")
                    Else
                        'regresamos malo
                        If Not sTrx.Transaction Is Nothing Then sTrx.Transaction.Rollback()
                        If sTrx.Connection.State = ConnectionState.Open Then sTrx.Connection.Close()
                        resp2.LoadXml("<RESPUESTA><ERROR>10004</ERROR><DESCRIPCION>" & VrValorAplicar & "</DESCRIPCION></RESPUESTA>")
                    End If
                Else
                    'regresamos malo
                    If Not sTrx.Transaction Is Nothing Then sTrx.Transaction.Rollback()
                    If sTrx.Connection.State = ConnectionState.Open Then sTrx.Connection.Close()
                    ' No accounting template is configured for this process type, so nothing is
                    ' posted.
                    resp2.LoadXml("<RESPUESTA><ERROR>10004</ERROR><DESCRIPCION>NO EXISTE TRANSACCION DE CAUSACION</DESCRIPCION></RESPUESTA>")

                End If
            Else
                'regresamos malo
                If Not sTrx.Transaction Is Nothing Then sTrx.Transaction.Rollback()
                If sTrx.Connection.State = ConnectionState.Open Then sTrx.Connection.Close()
                ' Passes on causarV2's own description when it gives one; otherwise a generic
                ' message is used.
                If Not xDocTrx.SelectSingleNode("RESPUESTA/DESCRIPCION") Is Nothing Then
                    resp2.LoadXml("<RESPUESTA><ERROR>10004</ERROR><DESCRIPCION>" & xDocTrx.SelectSingleNode("RESPUESTA/DESCRIPCION").InnerText & "</DESCRIPCION></RESPUESTA>")
                Else
                    resp2.LoadXml("<RESPUESTA><ERROR>10004</ERROR><DESCRIPCION>Se presentaron problemas en la causacion</DESCRIPCION></RESPUESTA>")
                End If

            End If

        Catch ex As Exception
            'regresamos malo
            If Not sTrx Is Nothing Then
                ' sTrx is still Nothing if the failure came before crearTransaccion, for example
                ' while loading malformed input XML.
                If Not sTrx.Transaction Is Nothing Then sTrx.Transaction.Rollback()
                If sTrx.Connection.State = ConnectionState.Open Then sTrx.Connection.Close()
            End If
            ' Escape keeps characters such as < or & in the message from breaking the response
            ' XML.
            resp2.LoadXml("<RESPUESTA><ERROR>10004</ERROR><DESCRIPCION>" & System.Security.SecurityElement.Escape(ex.Message) & "</DESCRIPCION></RESPUESTA>")

        End Try
        Return resp2

    End Function
#End Region

End Class
