Imports System.Configuration
Imports System.Xml
Imports RenveRex.Globales
Imports WE8Persistencia.conectBD
Imports WE8Persistencia.GSQL

''' <summary>
''' Runs account queries against the database selected for one identifier given at construction and
''' returns the results as XML documents. Failures are reported as XML error responses, and
''' exportarDetalleCuenta reuses getDetalleCuenta to write a CSV file.
''' </summary>
Public Class Cuentas
    Private gsIDLorrinix As String
    Private goConectBD As WE8Persistencia.conectBD
    Private gsConexion As String
    ''' <summary>
    ''' The identifier is kept both to scope every query and to build the conectBD whose
    ''' getEmpresaBDat value is handed to each GSQL.
    ''' </summary>
    Public Sub New(ByVal sIdkatios As String)
        Me.gsIDLorrinix = sIdkatios
        goConectBD = New WE8Persistencia.conectBD(gsIDLorrinix)
        gsConexion = goConectBD.getEmpresaBDat()
    End Sub
    Public Function getSaldosCuentas() As Xml.XmlDocument
        Dim lError As Long
        Dim gInst = RenveRex.Globales.GetInstance()
        Try
            Dim oSql As New WE8Persistencia.GSQL(gsConexion)
            Dim sSQL As String
            Dim sDesError As String = ""
            Dim oXML As New Xml.XmlDocument
            ' Single quotes in the identifier are doubled so it stays one SQL string literal. FOR
            ' XML AUTO, TYPE makes the server return the rows as XML elements named after the
            ' table, ordered by the account number read as a number.
            sSQL = " SELECT idCuenta,CtaContable,Nombre,Saldo FROM Cuentas WHERE IdLorrinix='" & Replace(gsIDLorrinix, "'", "''") & "' ORDER BY CAST(CTACONTABLE AS numeric)  FOR xml auto, type "
            oXML = oSql.sql_SeleccionRegistrosXML(sSQL, lError, sDesError)
            If lError = 0 Then
                Return oXML
            Else
                ' A non-zero lError and any exception both yield the shared error response with
                ' code -1.
                Return gInst.ArmarRtaError("-1", sDesError)
            End If
        Catch ex As Exception
            Return gInst.ArmarRtaError("-1", ex.Message)
        End Try
    End Function
    Public Function getDetalleCuenta(ByVal idCuenta As String) As Xml.XmlDocument
        Dim oSql As New WE8Persistencia.GSQL(gsConexion)
        Dim lError As Long
        Dim sSQL As String
        Dim sDesError As String = String.Empty
        Dim oXML As New Xml.XmlDocument
        Dim gInst = RenveRex.Globales.GetInstance()
        ' Calls a stored procedure with the identifier and the account id as quoted arguments,
        ' each with its single quotes doubled.
        sSQL = "GET_DETALLECUENTA '" & Replace(gsIDLorrinix, "'", "''") & "','" & Replace(idCuenta, "'", "''") & "'"
        oXML = oSql.sql_SeleccionRegistrosXMLExplicit(sSQL, lError, sDesError)
        If lError = 0 Then
            Return oXML
        Else
            ' The error code and message are escaped before being embedded, so characters such as
            ' < or & cannot make LoadXml fail.
            oXML.LoadXml("<RESPUESTA><ERROR>10003</ERROR><DESCRIPCION>" & System.Security.SecurityElement.Escape(lError & sDesError) & "</DESCRIPCION></RESPUESTA>")
            Return oXML
        End If
    End Function
    Public Function getInfoCuenta(ByVal idCuenta As String) As Xml.XmlDocument
        Dim oSql As New WE8Persistencia.GSQL(gsConexion)
        Dim lError As Long
        Dim sSQL As String
        Dim sDesError As String = String.Empty
        Dim oXML As New Xml.XmlDocument
        Dim gInst = RenveRex.Globales.GetInstance()
        sSQL = "GET_INFOCUENTA '" & Replace(gsIDLorrinix, "'", "''") & "','" & Replace(idCuenta, "'", "''") & "'"
        oXML = oSql.sql_SeleccionRegistrosXMLExplicit(sSQL, lError, sDesError)
        If lError = 0 Then
            Return oXML
        Else
            oXML.LoadXml("<RESPUESTA><ERROR>10003</ERROR><DESCRIPCION>" & System.Security.SecurityElement.Escape(lError & sDesError) & "</DESCRIPCION></RESPUESTA>")
            Return oXML
        End If
    End Function
    ''' <summary>
    ''' Writes one CSV line per C1 element of the account detail and returns a RESPUESTA with ERROR
    ''' 0 and the file path in LISTA. An error response from getDetalleCuenta is returned unchanged.
    ''' </summary>
    Function exportarDetalleCuenta(ByVal sCuenta As String) As XmlDocument
        Dim xResp As New XmlDocument
        Dim xDetalle As New XmlDocument
        Dim lstHeader As New List(Of String)
        Dim lstRow As New List(Of Object)
        Dim sRegistro As String

        Dim lstDatos As New List(Of Object)
        ' The file base name sits under Docs\PlantillaDC of the configured pathBase and ends with
        ' a timestamp to the second; ".csv" is added when writing.
        Dim sNombreArchivo As String = ConfigurationManager.AppSettings("pathBase").ToString & "\Docs\PlantillaDC\DETCUENTA_" & Format(Now, "yyyyMMddhhmmss")
        xDetalle = Me.getDetalleCuenta(sCuenta)
        If xDetalle.SelectSingleNode("/RESPUESTA/ERROR") IsNot Nothing AndAlso xDetalle.SelectSingleNode("/RESPUESTA/ERROR").InnerText <> "0" Then
            Return xDetalle
        End If
        For Each xNodo As XmlNode In xDetalle.SelectNodes("/RESPUESTA/C1")
            sRegistro = String.Empty
            If xNodo IsNot Nothing Then
                lstHeader = New List(Of String)
                For Each xAtt As XmlAttribute In xNodo.Attributes
                    ' Commas inside attribute values are removed so each value stays in one
                    ' column. Values are taken in attribute order, so the columns follow the order
                    ' in which the query emits them.
                    sRegistro &= xAtt.InnerText.Replace(",", "") & ","
                    lstHeader.Add(xAtt.InnerText)
                Next
                If sRegistro.EndsWith(",") Then sRegistro = sRegistro.Substring(0, sRegistro.Length - 1)
                lstDatos.Add(sRegistro)
                lstRow.Add(lstHeader)
            End If
        Next
        ga_pt_escribirLineaExcelCVS(lstDatos, sNombreArchivo)
        xResp.LoadXml("<RESPUESTA><ERROR>0</ERROR><LISTA>" & sNombreArchivo & ".csv</LISTA></RESPUESTA>")
        Return xResp
    End Function
    ''' <summary>
    ''' Appends each item as a line to the file name plus ".csv". It stops with an IOException
    ''' naming the file at the first line that cannot be written.
    ''' </summary>
    Public Sub ga_pt_escribirLineaExcelCVS(ByVal isListaExcelCVS As List(Of Object), ByVal isNombreArchivo As String)
        Try
            Dim sLinea As String
            For indx As Integer = 0 To isListaExcelCVS.Count - 1
                sLinea = String.Empty
                sLinea = isListaExcelCVS(indx)
                If Not ga_pt_escribirLineaArch(sLinea, isNombreArchivo & ".csv") Then Throw New System.IO.IOException(isNombreArchivo & ".csv")
            Next
        Catch ex As Exception
            Throw
        End Try
    End Sub
    ''' <summary>
    ''' Opens the file for appending through FileSystemObject, creating it if it is missing and
    ''' writing ASCII (TristateFalse). It writes one line and closes the file again, so every line
    ''' costs a full open and close. Returns False instead of throwing when the write fails.
    ''' </summary>
    Private Function ga_pt_escribirLineaArch(ByVal pi_sCadena As String, ByVal pi_sNombreArch As String) As Boolean
        trace.we7Trace.GetInstance.escribir(1, "Escribir lienas ", "Entro")
        Dim fso As Scripting.FileSystemObject
        Dim oArchivo As Object
        fso = New Scripting.FileSystemObject
        If (pi_sNombreArch <> "") Then
            oArchivo = fso.OpenTextFile(pi_sNombreArch, Scripting.IOMode.ForAppending, True, Scripting.Tristate.TristateFalse)
        End If
        Try
            oArchivo.WriteLine(pi_sCadena)
            oArchivo.Close()
            trace.we7Trace.GetInstance.escribir(1, "Escribir lienas ", "Salio")
            ga_pt_escribirLineaArch = True
        Catch exError As Exception
            trace.we7Trace.GetInstance.escribir(1, "Escribir lienas ", "Error ex: " & exError.Message)
            oArchivo.Close()
            ga_pt_escribirLineaArch = False
        End Try
    End Function
End Class
