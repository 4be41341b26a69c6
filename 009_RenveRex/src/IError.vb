''' <summary>
''' Collects error entries in memory and writes them out as an XML report file. addError stores each
''' entry's header, description and response text as one joined string, and Save hands them to
''' getInforme, which builds the INFORME document and writes it to the given path. Save returns that
''' path on success, or an empty string when building or writing throws, because the exception is
''' swallowed.
''' </summary>
Public Class IError
    Private sError As New List(Of String)
    Private sSeparador As String = vbNullChar
    Private sNumeroTRX As String
    Private dFechaInicio As DateTime
    Private dFechaFin As DateTime
    Private sNumeroTotal As String

    Function isEmpty() As Boolean
        Return sError.Count = 0
    End Function

    Public Function Save(sPath As String, sNumeroTRX As String, sNumeroTotal As String, dFechaInicio As String, dFechaFin As String) As String
        Dim sRpta As String = ""
        Try

            getInforme(sNumeroTRX, sNumeroTotal, dFechaInicio, dFechaFin).Save(sPath)
            sRpta = sPath
        Catch ex As Exception

        End Try

        Return sRpta
    End Function

    Public Function addError(sEncabezado As String, sDescripcion As String, sRpta As String) As Boolean
        Dim bRpta As Boolean = False

        Try
            ' Fields are joined with a null character and split on it later; it is not
            ' allowed in XML text, so no valid field contains it.
            sError.Add(sEncabezado & sSeparador & sDescripcion & sSeparador & sRpta)
            bRpta = True
        Catch ex As Exception

        End Try
        Return bRpta
    End Function

    Private Function getInforme(sNumeroTRX As String, sNumeroTotal As String, dFechaInicio As String, dFechaFin As String) As Xml.XmlDocument
        Dim sInforme As String
        Dim oXml As New Xml.XmlDocument
        Dim sError2 As String

        ' INFORME values go unescaped into single-quoted attributes, so an apostrophe, "<" or "&" makes
        ' the final LoadXml throw.
        sInforme = "<INFORME TRX='" & sNumeroTRX & "' TOTAL='" & sNumeroTotal & "' FECHAINICIO='" & dFechaInicio & "' FECHAFIN='" & dFechaFin & "'>"

        For Each sError2 In sError
            ' Header and description are escaped, so quotes or ampersands in them cannot break
            ' their attributes.
            sInforme &= "<REPORTE ENCABEZADO='" & System.Security.SecurityElement.Escape(sError2.Split(sSeparador)(0)) & "' DESCRIPCION='" & System.Security.SecurityElement.Escape(sError2.Split(sSeparador)(1)) & "'>"
            Try
                ' The response text is inserted raw only if it parses on its own as a
                ' single-rooted XML document; otherwise it is dropped, leaving REPORTE with
                ' attributes only, e.g. "<A/><B/>" fails and is omitted.
                oXml.LoadXml(sError2.Split(sSeparador)(2))
                sInforme &= sError2.Split(sSeparador)(2)
            Catch ex As Exception

            End Try
            sInforme &= "</REPORTE>"
        Next

        sInforme &= "</INFORME>"

        oXml = New Xml.XmlDocument
        oXml.LoadXml(sInforme)

        Return oXml
    End Function

End Class
