' Migrates one dynamic-capture value record. The XML fragment's fields go into a transactional
' stored-procedure call, and the method reports the outcome as a RESPUESTA XML document. wGsql
' owns the connection and transaction. procConsulta only runs the command already bound to that
' transaction. The single flag wID_Error decides whether the work is committed or rolled back.
' Once a transaction exists, every path closes the connection and returns code 0 on success or
' 10003 on failure.
Imports System.Data.SqlClient
Imports KTSObjetos
Imports System.Security.Cryptography
Imports System.Web
Imports wNvHtMLtoPDF

Imports System.Drawing.Imaging
Imports System.Web.HttpServerUtility
Imports System.Management
Imports MSXML2
Imports ElraZo
Imports PrisaDex
Imports System.Xml
Imports System.Xml.XPath
Imports System.Xml.Serialization
Imports System.IO.StringWriter

Partial Public Class FRNKatios

    ''' <summary>
    ''' noCapturaDinamica is only echoed in the closing log line; it does not affect what is
    ''' written.
    ''' </summary>
    Public Function capturaDinamicaMGR(ByVal xNodeCapturaDinamica As String, ByVal noCapturaDinamica As Integer) As XmlDocument


        Dim wID_Error As Long = 0, wMensaje As String, wmensajeError As String = ""
        Dim wTrans As SqlCommand
        Dim wGsql As New GSQL(gsConexion)
        Dim procConsulta As New GSQL(gsConexion)
        Dim param As New SqlParameter
        Dim resultado_xml As New XmlDocument


        Dim datosCap As New XmlDocument
        ' Parsing happens before the Try block, so malformed XML raises to the caller instead of
        ' producing a 10003 response.
        datosCap.LoadXml(xNodeCapturaDinamica)
        Dim rCapDin As XmlNode = datosCap.SelectSingleNode("/CAPTURADINAMICA")

        Trace.we7Trace.GetInstance.escribir(TraceLevel.Error, "Inicio Migración de: " + rCapDin.SelectSingleNode("NDocUsuario").InnerText, "ValoresCapturasDinamicas")
        ' A Nothing result means no transaction could be opened; the method then returns 10003 at
        ' once, without the extra error text used later.
        wTrans = wGsql.crearTransaccion(wID_Error, wMensaje)

        If wTrans Is Nothing Then
            wGsql.closeConnection()
            resultado_xml.LoadXml("<RESPUESTA><ERROR>10003</ERROR><DESCRIPCION>ERROR MIGRACIÓN DE ValoresCapturasDinamicas</DESCRIPCION></RESPUESTA>")
            Return resultado_xml
        End If
        Try
            ' A CAPTURADINAMICA root with no child elements is treated as missing data and routed
            ' to the rollback branch.
            If rCapDin.HasChildNodes Then

                ' Clearing first guarantees the command carries exactly the twelve parameters
                ' added below.
                wTrans.Parameters.Clear()
                wTrans.CommandType = CommandType.StoredProcedure
                wTrans.CommandText = "SP_AUValorCapturaDinamicaMGR"
                param = wTrans.Parameters.Add("@IdKatios", SqlDbType.VarChar)
                ' Unlike every other value, this one comes from the class member Idkatios, not
                ' from the XML.
                param.Value = Idkatios
                param = wTrans.Parameters.Add("@TDocUsuario", SqlDbType.VarChar)
                param.Value = rCapDin.SelectSingleNode("TDocUsuario").InnerText
                param = wTrans.Parameters.Add("@NDocUsuario", SqlDbType.VarChar)
                param.Value = rCapDin.SelectSingleNode("NDocUsuario").InnerText
                param = wTrans.Parameters.Add("@IdCaptura", SqlDbType.VarChar)
                param.Value = rCapDin.SelectSingleNode("IdCaptura").InnerText
                param = wTrans.Parameters.Add("@Valor", SqlDbType.VarChar)
                param.Value = rCapDin.SelectSingleNode("Valor").InnerText
                param = wTrans.Parameters.Add("@Descripcion", SqlDbType.VarChar)
                param.Value = rCapDin.SelectSingleNode("Descripcion").InnerText
                param = wTrans.Parameters.Add("@Valor2", SqlDbType.VarChar)
                param.Value = rCapDin.SelectSingleNode("Valor2").InnerText
                param = wTrans.Parameters.Add("@Observacion", SqlDbType.VarChar)
                param.Value = rCapDin.SelectSingleNode("Observacion").InnerText
                param = wTrans.Parameters.Add("@NoProducto", SqlDbType.VarChar)
                param.Value = rCapDin.SelectSingleNode("NoProducto").InnerText
                ' These two are sent as text into numeric types, so a non-numeric value fails when
                ' the command runs and ends in the Catch block.
                param = wTrans.Parameters.Add("@PCNoContrato", SqlDbType.Decimal)
                param.Value = rCapDin.SelectSingleNode("PCNoContrato").InnerText
                param = wTrans.Parameters.Add("@CodigoPag", SqlDbType.Int)
                param.Value = rCapDin.SelectSingleNode("CodigoPag").InnerText
                param = wTrans.Parameters.Add("@ValorXML", SqlDbType.VarChar)
                ' InnerXml keeps the child markup of ValorXML, whereas the other fields take only
                ' their text.
                param.Value = rCapDin.SelectSingleNode("ValorXML").InnerXml


                Dim XresultadoValCapt As New XmlDocument
                ' The returned document is not examined; success is judged solely by wID_Error as
                ' this call leaves it.
                XresultadoValCapt = procConsulta.sql_SeleccionRegistrosXMLExplicitCO(wTrans, wID_Error, wMensaje)
            Else
                ' Setting -1 forces the rollback branch below.
                wID_Error = -1
                wmensajeError = "Error al Grabar en tabla ValoresCapturasDinamicas, No tiene información Fundamental"
                Trace.we7Trace.GetInstance.escribir(TraceLevel.Error, "Error al Grabar en tabla ValoresCapturasDinamicas, No tiene información Fundamental", "ValoresCapturasDinamicas")
            End If
        Catch ex As Exception
            ' Any failure, including a missing child element whose SelectSingleNode result is
            ' Nothing, lands here and forces a rollback.
            wID_Error = -1
            wmensajeError = "Error al Grabar en tabla ValoresCapturasDinamicas"
            Trace.we7Trace.GetInstance.escribir(TraceLevel.Error, "Error al Grabar en tabla ValoresCapturasDinamicas, No tiene información Fundamental", "ValoresCapturasDinamicas")
        End Try

        ' Zero is the only value that commits; any other error code rolls back the
        ' stored-procedure work.
        If wID_Error = 0 Then
            wTrans.Transaction.Commit()
            wGsql.closeConnection()
            resultado_xml = New XmlDocument
            resultado_xml.LoadXml("<RESPUESTA><ERROR>0</ERROR><DESCRIPCION>TAREA EXITOSA</DESCRIPCION></RESPUESTA>")
            Trace.we7Trace.GetInstance.escribir(TraceLevel.Error, "Termino Migración de: " + rCapDin.SelectSingleNode("NDocUsuario").InnerText, "ValoresCapturasDinamicas")
            Trace.we7Trace.GetInstance.escribir(TraceLevel.Error, "No de ValoresCapturasDinamicas migradas: " + CStr(noCapturaDinamica), "ValoresCapturasDinamicas")
        Else
            wTrans.Transaction.Rollback()
            wGsql.closeConnection()
            resultado_xml = New XmlDocument
            ' wmensajeError is empty when the error came from the data call itself, leaving only
            ' the generic description.
            resultado_xml.LoadXml("<RESPUESTA><ERROR>10003</ERROR><DESCRIPCION>ERROR MIGRACIÓN DE ValoresCapturasDinamicas " + wmensajeError + "</DESCRIPCION></RESPUESTA>")
            Trace.we7Trace.GetInstance.escribir(TraceLevel.Error, "Termino con errores ERROR MIGRACIÓN DE ValoresCapturasDinamicas " + rCapDin.SelectSingleNode("NDocUsuario").InnerText, "ValoresCapturasDinamicas")
        End If
        Return resultado_xml
    End Function

End Class
