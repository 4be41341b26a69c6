Imports System.Data.SqlClient
Imports System.Drawing
Imports System.Xml
Imports System.Configuration
Imports Microsoft.VisualBasic
Imports System.Security.Cryptography.RSA
Imports System.Security.Cryptography.X509Certificates
Imports System.Security.Cryptography

Partial Public Class FRNKatios

#Region "Atributos"

#End Region

#Region "Metodos"

    Public Sub leerSaldosCortes(ByVal xRpta As XmlDocument, ByVal sXPathBuscarXML As String, ByVal sIdPrestamo As String, ByVal sCredito As String, ByVal dFecha As Date, ByRef sXMLConceptoXDia As String, ByVal sAdd As String, ByVal xAdd As XmlDocument, ByVal oSQL As GSQL, ByVal oCmdEjecutar As SqlClient.SqlCommand, ByRef lError As Long, ByRef sError As String, Optional bAplicaConceptosDia As Boolean = False)
        Dim FilePath As String
        Dim ValuesGeneric As String = "CuotaMes,SaldoCapitalCuotaMes,CuotaMesCapital,CuotaMesInteres,CuotaMesAporte,CuotaMesSeguro,CuotaMesAval,ValorMoraCapital,ValorMoraIntereses,ValorMoraAval,ValorMoraSeguro,ValorMoraAporte"
        Trace.we7Trace.GetInstance.escribir(0, "leerSaldosCortes()", "Entro")
        If ConfigurationManager.AppSettings("PathFileFTPSaldos") IsNot Nothing Then
            FilePath = ConfigurationManager.AppSettings("PathFileFTPSaldos").ToString() & "\ReporteSaldos_" & DateTime.Now.ToString("ddMMyyyy_HHmmss") & ".csv"
        Else
            FilePath = "C:\Desarrollo\BD\Docs\ReporteSaldos_" & DateTime.Now.ToString("ddMMyyyy_HHmmss") & ".csv"
        End If
        For Each xNode As XmlNode In xRpta.SelectNodes(sXPathBuscarXML)
            If bAplicaConceptosDia Then
                If Not xNode.Attributes("SaldoCapital") Is Nothing Then Call crearNodoConceptosXDia(sXMLConceptoXDia, sIdPrestamo, sCredito, dFecha, "SALDOCAPITAL", xNode.Attributes("SaldoCapital").Value)
                If Not xNode.Attributes("CXC") Is Nothing Then Call crearNodoConceptosXDia(sXMLConceptoXDia, sIdPrestamo, sCredito, dFecha, "CXC", xNode.Attributes("CXC").Value)
                If Not xNode.Attributes("CuotaMes") Is Nothing Then Call crearNodoConceptosXDia(sXMLConceptoXDia, sIdPrestamo, sCredito, dFecha, "CuotaMes", xNode.Attributes("CuotaMes").Value)
                If Not xNode.Attributes("SaldoMora") Is Nothing Then Call crearNodoConceptosXDia(sXMLConceptoXDia, sIdPrestamo, sCredito, dFecha, "SaldoMora", xNode.Attributes("SaldoMora").Value)
                If Not xNode.Attributes("IntFinales") Is Nothing Then Call crearNodoConceptosXDia(sXMLConceptoXDia, sIdPrestamo, sCredito, dFecha, "IntFinales", xNode.Attributes("IntFinales").Value)
                If Not xNode.Attributes("SegFinales") Is Nothing Then Call crearNodoConceptosXDia(sXMLConceptoXDia, sIdPrestamo, sCredito, dFecha, "SegFinales", xNode.Attributes("SegFinales").Value)
                If Not xNode.Attributes("AVAL") Is Nothing Then Call crearNodoConceptosXDia(sXMLConceptoXDia, sIdPrestamo, sCredito, dFecha, "AVAL", xNode.Attributes("AVAL").Value)
                If Not xNode.Attributes("SComplementarios") Is Nothing Then Call crearNodoConceptosXDia(sXMLConceptoXDia, sIdPrestamo, sCredito, dFecha, "SComplementarios", xNode.Attributes("SComplementarios").Value)
                If Not xNode.Attributes("GCobranza") Is Nothing Then Call crearNodoConceptosXDia(sXMLConceptoXDia, sIdPrestamo, sCredito, dFecha, "GCobranza", xNode.Attributes("GCobranza").Value)
                If Not xNode.Attributes("SaldoFavor") Is Nothing Then Call crearNodoConceptosXDia(sXMLConceptoXDia, sIdPrestamo, sCredito, dFecha, "SaldoFavor", xNode.Attributes("SaldoFavor").Value)
                If Not xNode.Attributes("OtrosDescuentos") Is Nothing Then Call crearNodoConceptosXDia(sXMLConceptoXDia, sIdPrestamo, sCredito, dFecha, "OtrosDescuentos", xNode.Attributes("OtrosDescuentos").Value)
                If Not xNode.Attributes("Subtotal") Is Nothing Then Call crearNodoConceptosXDia(sXMLConceptoXDia, sIdPrestamo, sCredito, dFecha, "Subtotal", xNode.Attributes("Subtotal").Value)
                If Not xNode.Attributes("SaldoCorriente") Is Nothing Then Call crearNodoConceptosXDia(sXMLConceptoXDia, sIdPrestamo, sCredito, dFecha, "SaldoCorriente", xNode.Attributes("SaldoCorriente").Value)
                If Not xNode.Attributes("ValorTotal") Is Nothing Then Call crearNodoConceptosXDia(sXMLConceptoXDia, sIdPrestamo, sCredito, dFecha, "ValorTotal", xNode.Attributes("ValorTotal").Value)
                If Not xNode.Attributes("ValorMoraCapital") Is Nothing Then Call crearNodoConceptosXDia(sXMLConceptoXDia, sIdPrestamo, sCredito, dFecha, "ValorMoraCapital", xNode.Attributes("ValorMoraCapital").Value)
                If Not xNode.Attributes("ValorMoraIntereses") Is Nothing Then Call crearNodoConceptosXDia(sXMLConceptoXDia, sIdPrestamo, sCredito, dFecha, "ValorMoraIntereses", xNode.Attributes("ValorMoraIntereses").Value)
                If Not xNode.Attributes("ValorMoraAval") Is Nothing Then Call crearNodoConceptosXDia(sXMLConceptoXDia, sIdPrestamo, sCredito, dFecha, "ValorMoraAval", xNode.Attributes("ValorMoraAval").Value)
                If Not xNode.Attributes("ValorMoraSeguro") Is Nothing Then Call crearNodoConceptosXDia(sXMLConceptoXDia, sIdPrestamo, sCredito, dFecha, "ValorMoraSeguro", xNode.Attributes("ValorMoraSeguro").Value)
                If Not xNode.Attributes("ValorMoraAporte") Is Nothing Then Call crearNodoConceptosXDia(sXMLConceptoXDia, sIdPrestamo, sCredito, dFecha, "ValorMoraAporte", xNode.Attributes("ValorMoraAporte").Value)

                If Not xNode.Attributes("SaldoCapitalCuotaMes") Is Nothing Then Call crearNodoConceptosXDia(sXMLConceptoXDia, sIdPrestamo, sCredito, dFecha, "SaldoCapitalCuotaMes", xNode.Attributes("SaldoCapitalCuotaMes").Value)
                If Not xNode.Attributes("CuotaMesCapital") Is Nothing Then Call crearNodoConceptosXDia(sXMLConceptoXDia, sIdPrestamo, sCredito, dFecha, "CuotaMesCapital", xNode.Attributes("CuotaMesCapital").Value)
                If Not xNode.Attributes("CuotaMesInteres") Is Nothing Then Call crearNodoConceptosXDia(sXMLConceptoXDia, sIdPrestamo, sCredito, dFecha, "CuotaMesInteres", xNode.Attributes("CuotaMesInteres").Value)
                If Not xNode.Attributes("CuotaMesAporte") Is Nothing Then Call crearNodoConceptosXDia(sXMLConceptoXDia, sIdPrestamo, sCredito, dFecha, "CuotaMesAporte", xNode.Attributes("CuotaMesAporte").Value)
                If Not xNode.Attributes("CuotaMesSeguro") Is Nothing Then Call crearNodoConceptosXDia(sXMLConceptoXDia, sIdPrestamo, sCredito, dFecha, "CuotaMesSeguro", xNode.Attributes("CuotaMesSeguro").Value)
                If Not xNode.Attributes("CuotaMesAval") Is Nothing Then Call crearNodoConceptosXDia(sXMLConceptoXDia, sIdPrestamo, sCredito, dFecha, "CuotaMesAval", xNode.Attributes("CuotaMesAval").Value)
                If Not xNode.Attributes("IntAnticipados") Is Nothing Then Call crearNodoConceptosXDia(sXMLConceptoXDia, sIdPrestamo, sCredito, dFecha, "IntAnticipados", xNode.Attributes("IntAnticipados").Value)
                If Not xNode.Attributes("InteresTotal") Is Nothing Then Call crearNodoConceptosXDia(sXMLConceptoXDia, sIdPrestamo, sCredito, dFecha, "InteresTotal", xNode.Attributes("InteresTotal").Value)
                For Each attribute As XmlAttribute In xNode.Attributes
                    If (attribute.Name.Contains("CuotaMes") Or attribute.Name.Contains("ValorMora")) AndAlso Not ValuesGeneric.Split(","c).Contains(attribute.Name) Then Call crearNodoConceptosXDia(sXMLConceptoXDia, sIdPrestamo, sCredito, dFecha, attribute.Name, attribute.Value)
                Next
            End If

            sAdd = "<SALDOS>"
            sAdd = sAdd & "<SALDO "
            sAdd = sAdd & " IDPRESTAMO='" & sIdPrestamo & "'"
            sAdd = sAdd & " CTIVO='" & sCredito & "'"
            sAdd = sAdd & " FECHAGENERACION='" & dFecha & "'"
            If Not xNode.Attributes("SaldoCapital") Is Nothing Then sAdd = sAdd & " SALDOCAPITAL='" & xNode.Attributes("SaldoCapital").Value & "'"
            If Not xNode.Attributes("CXC") Is Nothing Then sAdd = sAdd & " CXC='" & xNode.Attributes("CXC").Value & "'"
            If Not xNode.Attributes("CuotaMes") Is Nothing Then sAdd = sAdd & " CUOTAMES='" & xNode.Attributes("CuotaMes").Value & "'"
            If Not xNode.Attributes("SaldoMora") Is Nothing Then sAdd = sAdd & " SALDOMORA='" & xNode.Attributes("SaldoMora").Value & "'"
            If Not xNode.Attributes("IntFinales") Is Nothing Then sAdd = sAdd & " INTFINALES='" & xNode.Attributes("IntFinales").Value & "'"
            If Not xNode.Attributes("SegFinales") Is Nothing Then sAdd = sAdd & " SEGFINALES='" & xNode.Attributes("SegFinales").Value & "'"
            If Not xNode.Attributes("Aval") Is Nothing Then sAdd = sAdd & " AVAL='" & xNode.Attributes("Aval").Value & "'"
            If Not xNode.Attributes("SComplementarios") Is Nothing Then sAdd = sAdd & " SCOMPLEMENTARIOS='" & xNode.Attributes("SComplementarios").Value & "'"
            If Not xNode.Attributes("GCobranza") Is Nothing Then sAdd = sAdd & " GCOBRANZA='" & xNode.Attributes("GCobranza").Value & "'"
            If Not xNode.Attributes("SaldoFavor") Is Nothing Then sAdd = sAdd & " SALDOFAVOR='" & xNode.Attributes("SaldoFavor").Value & "'"
            If Not xNode.Attributes("OtrosDescuentos") Is Nothing Then sAdd = sAdd & " OTROSDESCUENTOS='" & xNode.Attributes("OtrosDescuentos").Value & "'"
            If Not xNode.Attributes("Subtotal") Is Nothing Then sAdd = sAdd & " SUBTOTAL='" & xNode.Attributes("Subtotal").Value & "'"
            If Not xNode.Attributes("SaldoCorriente") Is Nothing Then sAdd = sAdd & " SALDOCORRIENTE='" & xNode.Attributes("SaldoCorriente").Value & "'"
            If Not xNode.Attributes("ValorTotal") Is Nothing Then sAdd = sAdd & " VALORTOTAL='" & xNode.Attributes("ValorTotal").Value & "'"
            If Not xNode.Attributes("ValorMoraCapital") Is Nothing Then sAdd = sAdd & " VALORMORACAPITAL='" & xNode.Attributes("ValorMoraCapital").Value & "'"
            If Not xNode.Attributes("ValorMoraIntereses") Is Nothing Then sAdd = sAdd & " VALORMORAINTERESES='" & xNode.Attributes("ValorMoraIntereses").Value & "'"
            If Not xNode.Attributes("ValorMoraAval") Is Nothing Then sAdd = sAdd & " VALORMORAAVAL='" & xNode.Attributes("ValorMoraAval").Value & "'"
            If Not xNode.Attributes("ValorMoraSeguro") Is Nothing Then sAdd = sAdd & " VALORMORASEGURO='" & xNode.Attributes("ValorMoraSeguro").Value & "'"
            If Not xNode.Attributes("ValorMoraAporte") Is Nothing Then sAdd = sAdd & " VALORMORAAPORTE='" & xNode.Attributes("ValorMoraAporte").Value & "'"
            If Not xNode.Attributes("SaldoCapitalCuotaMes") Is Nothing Then sAdd = sAdd & " SALDOCAPITALCUOTAMES='" & xNode.Attributes("SaldoCapitalCuotaMes").Value & "'"
            If Not xNode.Attributes("CuotaMesCapital") Is Nothing Then sAdd = sAdd & " CUOTAMESCAPITAL='" & xNode.Attributes("CuotaMesCapital").Value & "'"
            If Not xNode.Attributes("CuotaMesInteres") Is Nothing Then sAdd = sAdd & " CUOTAMESINTERES='" & xNode.Attributes("CuotaMesInteres").Value & "'"
            If Not xNode.Attributes("CuotaMesAporte") Is Nothing Then sAdd = sAdd & " CUOTAMESAPORTE='" & xNode.Attributes("CuotaMesAporte").Value & "'"
            If Not xNode.Attributes("CuotaMesSeguro") Is Nothing Then sAdd = sAdd & " CUOTAMESSEGURO='" & xNode.Attributes("CuotaMesSeguro").Value & "'"
            If Not xNode.Attributes("CuotaMesAval") Is Nothing Then sAdd = sAdd & " CUOTAMESAVAL='" & xNode.Attributes("CuotaMesAval").Value & "'"
            If Not xNode.Attributes("IntAnticipados") Is Nothing Then sAdd = sAdd & " INTANTICIPADOS='" & xNode.Attributes("IntAnticipados").Value & "'"
            If Not xNode.Attributes("InteresTotal") Is Nothing Then sAdd = sAdd & " INTERESTOTAL='" & xNode.Attributes("InteresTotal").Value & "'"


            sAdd = sAdd & "/>"
            sAdd = sAdd & "</SALDOS>"

            xAdd.LoadXml(sAdd)

            oSQL = New GSQL(Me.Conexion)
            oCmdEjecutar = oSQL.crearTransaccion(lError, sError)

            If oCmdEjecutar Is Nothing Then
                oSQL.closeConnection()
                Exit Sub
            End If

            Call prestamosSaldosFecha_add(sAdd, oCmdEjecutar, lError)

            If lError <> 0 Then
                Trace.we7Trace.GetInstance.escribir(0, "leerSaldosCortes()", "Erro agregar saldo prestamo " & sCredito & " Error:" & lError)
                sError = sError & "Error agregar saldo prestamo " & sCredito & " Error:" & lError
            End If

            If lError = 0 Then

                oCmdEjecutar.Transaction.Commit()
                WriteFile(FilePath, xAdd)
            Else
                oCmdEjecutar.Transaction.Rollback()
                lError = 0
            End If

            oSQL.closeConnection()
            oSQL = Nothing
        Next
        Trace.we7Trace.GetInstance.escribir(0, "leerSaldosCortes()", "Salio")
    End Sub
    Private Function WriteFile(FilePath As String, xAdd As XmlDocument) As Boolean
        Try
            Trace.we7Trace.GetInstance.escribir(0, "WriteFile()", "Entro")
            Dim totalAtributesSaldos As Integer = xAdd.DocumentElement.SelectSingleNode("SALDO").Attributes.Count
            Using writer As New CsvFile.CsvFileWriter(FilePath)
                Dim row As New List(Of String)
                For Each attributeSaldo As XmlAttribute In xAdd.DocumentElement.SelectSingleNode("SALDO").Attributes
                    If ConfigurationManager.AppSettings("ValuesInFTP") IsNot Nothing Then
                        For Each valuesInFtp As String In ConfigurationManager.AppSettings("ValuesInFTP").Split(";"c)
                            If valuesInFtp.ToUpper = attributeSaldo.Name.ToUpper Then
                                row.Add(If(attributeSaldo.Value, String.Empty))
                                Exit For
                            End If
                        Next
                    Else
                        If attributeSaldo.Name.ToUpper <> "IDPRESTAMO" Then
                            row.Add(If(attributeSaldo.Value, String.Empty))
                        End If
                    End If
                Next
                writer.WriteRow(row)
            End Using
            Trace.we7Trace.GetInstance.escribir(0, "WriteFile()", "Salio")
            Return True
        Catch ex As Exception
            Trace.we7Trace.GetInstance.escribir(0, "WriteFile()", "App Local, Generacion Saldos - Error al escribir archivo " & FilePath & ":" & ex.Message)
            Trace.we7Trace.GetInstance.escribir(0, "WriteFile()", "Salio")
            Return False
        End Try
    End Function
    Public Sub crearNodoConceptosXDia(ByRef sXMLConceptoDia As String, ByVal sIDPrestamo As String, ByVal sCtivo As String, ByVal dFechaG As Date, ByVal sConcepto As String, ByVal sValor As String)
        sXMLConceptoDia = sXMLConceptoDia & "<SALDO "
        sXMLConceptoDia = sXMLConceptoDia & " IDPRESTAMO='" & sIDPrestamo & "' "
        sXMLConceptoDia = sXMLConceptoDia & " CTIVO='" & sCtivo & "' "
        sXMLConceptoDia = sXMLConceptoDia & " FECHAGENERACION='" & Format(dFechaG, "yyyy/MM/dd") & "' "
        sXMLConceptoDia = sXMLConceptoDia & " CONCEPTO='" & sConcepto & "' "
        sXMLConceptoDia = sXMLConceptoDia & " VALOR='" & sValor & "' "
        sXMLConceptoDia = sXMLConceptoDia & " />"
    End Sub

    Public Function get_IFRSAnticipado(ByVal sIdkatios As String, ByVal sCreditos As String, ByVal dFechaGeneracion As Date) As XmlDocument

        Dim xRpta As New XmlDocument
        Dim lError As Long
        Dim oSQL As New GSQL(Me.gsConexion)
        Dim sError As String
        Dim oCmdEjecutar As SqlClient.SqlCommand = oSQL.crearTransaccion(lError, sError)
        Dim oParameter As SqlClient.SqlParameter
        If oCmdEjecutar Is Nothing Then
            oSQL.closeConnection()
            xRpta.LoadXml("<RESPUESTA><ERROR>1</ERROR><DESCRIPCION>" & sError & "</DESCRIPCION></RESPUESTA>")
            Return xRpta
        End If
        oCmdEjecutar.Parameters.Clear()
        oCmdEjecutar.CommandType = CommandType.StoredProcedure
        oCmdEjecutar.CommandText = "SP_GETIFRSANTICIPADOS"
        oParameter = oCmdEjecutar.Parameters.Add("@Fechageneracion", SqlDbType.Date) : oParameter.Value = dFechaGeneracion.Date
        oParameter = oCmdEjecutar.Parameters.Add("@IDKATIOS", SqlDbType.VarChar) : oParameter.Value = sIdkatios
        oParameter = oCmdEjecutar.Parameters.Add("@CREDITOS", SqlDbType.VarChar) : oParameter.Value = sCreditos
        xRpta = oSQL.sql_SeleccionRegistrosXMLExplicit(oCmdEjecutar, lError, sError, False)
        If lError = 0 Then
            oCmdEjecutar.Transaction.Commit()
        Else
            oCmdEjecutar.Transaction.Rollback()
            xRpta.LoadXml("<RESPUESTA><ERROR>1</ERROR><DESCRIPCION>" & sError & "</DESCRIPCION></RESPUESTA>")
        End If

        oSQL.closeConnection()
        Return xRpta
    End Function

    Public Function get_ConceptosDetalleXIDDiario(ByVal sIDDiario As String) As XmlDocument

        Dim xRpta As New XmlDocument
        Dim lError As Long
        Dim oSQL As New GSQL(gsConexion)
        Dim sError As String
        Dim oCmdEjecutar As SqlClient.SqlCommand = oSQL.crearTransaccion(lError, sError)
        Dim oParameter As SqlClient.SqlParameter
        If oCmdEjecutar Is Nothing Then
            oSQL.closeConnection()
            xRpta.LoadXml("<RESPUESTA><ERROR>1</ERROR><DESCRIPCION>" & sError & "</DESCRIPCION></RESPUESTA>")
            Return xRpta
        End If
        oCmdEjecutar.Parameters.Clear()
        oCmdEjecutar.CommandType = CommandType.StoredProcedure
        oCmdEjecutar.CommandText = "SP_ConceptosDetalleXIDDiario"
        oParameter = oCmdEjecutar.Parameters.Add("@IdKatios", SqlDbType.VarChar) : oParameter.Value = gsIdKatios
        oParameter = oCmdEjecutar.Parameters.Add("@IdDiario", SqlDbType.VarChar) : oParameter.Value = sIDDiario
        xRpta = oSQL.sql_SeleccionRegistrosXMLExplicit(oCmdEjecutar, lError, sError, False)
        If lError = 0 Then
            oCmdEjecutar.Transaction.Commit()
        Else
            oCmdEjecutar.Transaction.Rollback()
            xRpta.LoadXml("<RESPUESTA><ERROR>1</ERROR><DESCRIPCION>" & sError & "</DESCRIPCION></RESPUESTA>")
        End If

        oSQL.closeConnection()
        Return xRpta
    End Function

    Public Function cambioCondicionesGenerales(IdKatios As String, xCambios As String, xplan As String, sTDocUsuarioActivo As String, sNDocUsuarioActivo As String, sUrlStorage As String) As XmlDocument
        Trace.we7Trace.GetInstance.escribir(0, "cambioCondicionesGenerales()", "Inicio")
        Dim fechaCambio As Date
        Dim lError As Long
        Dim respuesta As XmlDocument
        Dim oCmdEjecutar As SqlClient.SqlCommand
        Dim oPrestamo As PRSTSM
        Dim oSQL As GSQL
        Dim sError As String
        Dim CodCtivo As String = ""
        Dim Ctivo As String
        Dim IdDiario As String = ""
        Dim IdTrx As String
        Dim nodoTrxs As String = "CCGENERAL"
        Dim trx As String = "CCGENERAL"
        Dim xDoc As XmlDocument
        Dim xML As New XmlDocument
        Dim xCM, cambios As XmlDocument
        Dim xNodoReglas As New XmlDocument
        cambios = New XmlDocument
        Dim transDiario As New XmlDocument
        xCM = New XmlDocument
        Dim xCambiosM As XmlDocument
        Dim _xnodo As XmlNode
        Dim rta As New XmlDocument
        xDoc = New XmlDocument
        xCambiosM = New XmlDocument
        respuesta = New XmlDocument
        oSQL = New GSQL(gsConexion)
        lError = 0
        sError = ""

        'INICIO: Serialización de cambios generales        

        xCambiosM.LoadXml(xCambios)
        fechaCambio = xCambiosM.SelectSingleNode("cambiosGenerales/cambio").Attributes("fechaCambio").Value

        oCmdEjecutar = oSQL.crearTransaccion(lError, sError)
        Try
        If OCPrestamo Is Nothing Then
            oPrestamo = New PRSTSM(IdKatios, sTDocUsuarioActivo, sNDocUsuarioActivo, sUrlStorage, xplan, False, oCmdEjecutar, lError, True, "", "", "", Nothing)
        Else
            oPrestamo = Me.OCPrestamo
        End If
        'FIN: Serialización de cambios generales  

        ' Obtener el id de la transaccion principal del xml de reglas.
        xNodoReglas.LoadXml(empresa_DProductosxFondo(oPrestamo.Producto).SelectSingleNode("/RESPUESTA/row/TrxsPPal").InnerXml)
        If xNodoReglas.SelectSingleNode("//TRX[@TRX='" + nodoTrxs.Trim().ToUpper() + "']") Is Nothing Then
            Throw New Exception("Error: No existe transaccion principal configurada en TrxsPPal")
        End If
        If xNodoReglas.SelectSingleNode("//TRX[@TRX='" + nodoTrxs.Trim().ToUpper() + "'" + " and @IDTRX]") Is Nothing Then
            Throw New Exception("Error: No existe IDTRX configurado en TrxsPPal")
        End If
        IdTrx = xNodoReglas.SelectSingleNode("//TRX[@TRX='" + nodoTrxs.Trim().ToUpper() + "']").Attributes.GetNamedItem("IDTRX").Value.Trim()
        If IdTrx.Trim().Equals(String.Empty) Then
            Throw New Exception("Error: IDTRX  es vacio en la configuracion de TrxsPPal")
        End If

        Trace.we7Trace.GetInstance.escribir(0, "generarCausacion()", "Crear trx diario")

        transDiario = crearTransaccionDiario(IdTrx, 0.0, oPrestamo.TDoc.Trim() & "-" & oPrestamo.NDoc.Trim(), oPrestamo.Descripcion, oPrestamo.IdPrestamo, "CCGENERAL", fechaCambio, oCmdEjecutar, "P", 0, "0", "", "1", "12345678", "", "", "")
        If Not transDiario.SelectSingleNode("//ERROR").InnerText = "0" Then
            Throw New Exception("Error creando transaccion en el diario")
        End If

        If transDiario.SelectSingleNode("//TRANSACCION/@IdDiario") Is Nothing Then
            Throw New Exception("Error al crear la transaccion")
        End If
        If transDiario.SelectSingleNode("//TRANSACCION/@CodCtivo") Is Nothing Then
            Throw New Exception("Error al crear la transaccion")
        End If
        If transDiario.SelectSingleNode("//TRANSACCION/@Ctivo") Is Nothing Then
            Throw New Exception("Error al crear la transaccion")
        End If

        IdDiario = transDiario.SelectSingleNode("//TRANSACCION/@IdDiario").InnerText
        CodCtivo = transDiario.SelectSingleNode("//TRANSACCION/@CodCtivo").InnerText
        Ctivo = transDiario.SelectSingleNode("//TRANSACCION/@Ctivo").InnerText

        Trace.we7Trace.GetInstance.escribir(0, "generarCausacion()", "IdDiario = " + IdDiario)

        Trace.we7Trace.GetInstance.escribir(0, "cambioCondicionesGenerales()", "Fin")

        respuesta = oPrestamo.cambiosGenerales(xCambiosM, IdDiario, oCmdEjecutar, lError, sError)

        If lError = 0 Then
            oCmdEjecutar.Transaction.Commit()
        Else
            oCmdEjecutar.Transaction.Rollback()
        End If
        Catch ex As Exception
            If oCmdEjecutar IsNot Nothing AndAlso oCmdEjecutar.Transaction IsNot Nothing Then oCmdEjecutar.Transaction.Rollback()
            Throw
        Finally
            oSQL.closeConnection()
        End Try

        Return respuesta

    End Function
    Public Function InsertarEndosos(IdKatios As String, IdPrestamo As String, TdocCustodio As String, NdocCuostodio As String _
                                                    , fechaIngreso As Date, tipo As String, codEndosos As String, ByRef lError As Long _
                                                    , ByRef sError As String) As XmlDocument
        Dim ConexionFrn As String
        Dim xRta As New XmlDocument
        Dim xRespuesta As New XmlDocument
        Dim oPar As SqlClient.SqlParameter
        Dim sSQL As String
        Dim x As Globales
        Dim SQL As GSQL
        Try
            ConexionFrn = getBDXNombreFianza("TBL_ORG") ' se requiere saber el nombre de la fran para traer la conexión
            SQL = New GSQL(ConexionFrn)
            oPar = New SqlClient.SqlParameter()
            x = Globales.GetInstance
            sSQL = "INSERT INTO prstmsendosos (IDKATIOS, IDPRESTAMO, TDOCCUSTODIO, NDOCCUSTODIO, FECHAINGRESO,FECHASALIDA,TIPO,Iddiario,CodigoEndosos) VALUES(" &
                    "'" & Replace(IdKatios, "'", "''") & "','" & Replace(IdPrestamo, "'", "''") & "','" & Replace(TdocCustodio, "'", "''") & "','" & Replace(NdocCuostodio, "'", "''") & "','" &
                     fechaIngreso & "', NULL, '" & Replace(tipo, "'", "''") & "', NULL, '" & Replace(codEndosos, "'", "''") & "' ) "
            If Not SQL.SQL_EjecutaSentencia(sSQL, lError, sError) Then
                Return x.ArmarRtaError("10003", lError & sError)
            End If
            xRespuesta.LoadXml("<RESPUESTA><ERROR>0</ERROR></RESPUESTA>")
        Catch ex As Exception
            lError = 1
            sError = ex.Message
            xRespuesta.LoadXml("<RESPUESTA><ERROR>1</ERROR></RESPUESTA>")
        End Try

        Return xRespuesta
    End Function

#End Region

End Class
