' Resolves values for report templates from an XML data document, and queries loan, journal and
' product-per-fund data from SQL Server as XML. traerValor takes a template attribute holding a
' plain XPath, a "sum*"-marked attribute path or a +/- expression of paths, and returns the
' resulting text. The query methods build SQL text from the shared gsIdKatios and gsConexion and
' run it through GSQL. When GSQL reports a nonzero error code, they return a RESPUESTA document
' with ERROR and DESCRIPCION. Methods that take a SqlCommand run on that caller-owned command; the
' others let GSQL use its own connection.
Imports System.Xml
Imports System.Xml.Serialization
Imports System.Data.SqlClient
Imports PrisaDex
Imports ElraZo

Imports System.Net.Mail
Imports org.mariuszgromada.math.mxparser

Partial Public Class FRNKatios

#Region "Funciones Reporte"

    ''' <summary>
    ''' Returns the value that the XPath in att points to within xmlValores, as text. Numeric reads
    ''' from the non-expression paths are rounded to whole numbers.
    ''' </summary>
    Public Function traerValor(ByVal att As XmlAttribute, ByVal xmlValores As XmlDocument) As String
        '/DocumentTR/Pago/Cliente/@Nombre
        '/DocumentTR/Pago/AdicMontoTotal
        '/DocumentTR/Pago/@MontoTotal

        If att Is Nothing Then Return ""
        Dim ValorAtributo As String
        If att.InnerText IsNot Nothing Then
            Dim xmlNodes As XmlNodeList

            'aqui buscamos si se debe hacer una sumatoria

            Dim sumarLista As Boolean
            Dim operacion As String
            Dim xPath As String
            Dim simbolos As String = "+,-"
            Dim simboloEncontrado As String = ""
            Dim PosicionSimbolo As Decimal = 0
            Dim debeSumar As Boolean = False
            Dim listSplit As Integer = 0
            Dim pasaDelSigno As Boolean = False
            If att.InnerText.Split("/").Count > 0 Then


                ' Only the first symbol found is kept, with "+" checked before "-". Any hyphen in
                ' the text, including one inside an element name, sends the value down the
                ' expression branch.
                For Each simbolo In simbolos.Split(",")
                    If att.InnerText.Contains(simbolo) Then
                        pasaDelSigno = True
                        simboloEncontrado = simbolo
                        Exit For
                    End If
                Next


                If Not pasaDelSigno Then
                    ' Attribute form is a path whose last segment has "@" and no predicate, such
                    ' as "/DocumentTR/Pago/@MontoTotal". Paths with "[" or no "@" go to the plain
                    ' SelectSingleNode branch.
                    If att.InnerText.Split("/")(att.InnerText.Split("/").Count - 1).Contains("@") AndAlso Not att.InnerText.Split("/")(att.InnerText.Split("/").Count - 1).Contains("[") Then
                        If att.InnerText.Contains("sum*") Then
                            debeSumar = True
                            ' The marker is stripped by writing back into att itself, so the
                            ' caller's template attribute no longer carries "sum*" after this
                            ' call.
                            att.InnerText = att.InnerText.Replace("sum*", "").Trim()
                        End If

                        ' Rebuilds the parent path from every segment except the last.
                        ' "/DocumentTR/Pago/@MontoTotal" splits into "", "DocumentTR", "Pago",
                        ' "@MontoTotal" and gives "/DocumentTR/Pago/", which is then trimmed to
                        ' "/DocumentTR/Pago".
                        For i As Integer = 0 To (att.InnerText.Split("/").Count - 2)
                            xPath = xPath & att.InnerText.Split("/")(i) & "/"
                        Next
                        xPath = xPath.Substring(0, xPath.Length - 1)

                        If debeSumar Then

                            ' Adds the attribute over every node matching the parent path,
                            ' skipping nodes without it. For example, three Pago nodes with
                            ' MontoTotal 10, 20.5 and 4 give 34.5 before rounding.
                            For Each xNodo As XmlNode In xmlValores.SelectNodes(xPath)
                                If Not xNodo.Attributes(att.InnerText.Split("/")(att.InnerText.Split("/").Count - 1).Replace("@", "")) Is Nothing Then
                                    ValorAtributo = CDec(If(String.IsNullOrEmpty(ValorAtributo), "0", ValorAtributo)) + CDec(xNodo.Attributes(att.InnerText.Split("/")(att.InnerText.Split("/").Count - 1).Replace("@", "")).InnerText)
                                End If

                            Next
                        Else

                            ValorAtributo = xmlValores.SelectSingleNode(xPath).Attributes(att.InnerText.Split("/")(att.InnerText.Split("/").Count - 1).Replace("@", "")).InnerText
                        End If
                        ' Math.Round on a Decimal with 0 digits rounds halves to even, so 34.5
                        ' becomes 34 and 35.5 becomes 36. Text that cannot be converted is kept
                        ' unchanged.
                        Try
                            ValorAtributo = Math.Round(CDec(ValorAtributo), 0)
                        Catch ex As Exception

                        End Try

                    Else
                        ' Handles element paths such as "/DocumentTR/Pago/AdicMontoTotal" and
                        ' paths with predicates.
                        Try
                            ValorAtributo = xmlValores.SelectSingleNode(att.InnerText).InnerText
                            If IsNumeric(ValorAtributo) Then
                                ValorAtributo = Math.Round(CDec(ValorAtributo), 0)
                            End If
                        Catch ex As Exception
                            ' If the XPath is invalid or matches nothing, the template text itself
                            ' is returned as a literal value.
                            ValorAtributo = att.InnerText
                        End Try
                    End If

                Else
                    Dim expresionMath As String
                    Dim expresion As String
                    Dim posExpr As Integer = 0

                    expresion = att.InnerText
                    expresionMath = att.InnerText
                    ' Turns both operators into the found symbol so that one split separates every
                    ' operand. "a+b-c" with "+" found becomes "a+b+c" and yields a, b and c, while
                    ' expresionMath keeps the original operators.
                    expresion = expresion.Replace("+", simboloEncontrado).Replace("-", simboloEncontrado)
                    For Each simb In expresion.Split(simboloEncontrado)
                        listSplit = listSplit + 1
                        ' Each operand is resolved like the single-path cases, but a failed lookup
                        ' becomes 0 and the value is not rounded.
                        If simb.Split("/")(simb.Split("/").Count - 1).Contains("@") AndAlso Not simb.Split("/")(simb.Split("/").Count - 1).Contains("[") Then

                            xPath = ""
                            For i As Integer = 0 To (simb.Split("/").Count - 2)
                                xPath = xPath & simb.Split("/")(i) & "/"
                            Next
                            xPath = xPath.Substring(0, xPath.Length - 1)
                            Try

                                ValorAtributo = xmlValores.SelectSingleNode(xPath).Attributes(simb.Split("/")(simb.Split("/").Count - 1).Replace("@", "")).InnerText
                            Catch ex As Exception
                                ValorAtributo = 0

                            End Try
                        Else
                            Try
                                Try
                                    ValorAtributo = xmlValores.SelectSingleNode(simb).InnerText
                                Catch ex As Exception
                                    ValorAtributo = 0
                                End Try

                            Catch ex As Exception
                                ValorAtributo = 0
                            End Try
                        End If

                        ' Searches from posExpr so that each operand replaces its own occurrence
                        ' in order, even when two operands have the same text.
                        Dim posSimb As Integer = expresionMath.IndexOf(simb, posExpr, StringComparison.Ordinal)
                        expresionMath = expresionMath.Remove(posSimb, simb.Length).Insert(posSimb, ValorAtributo)
                        ' Moves past the inserted value, so digits of a substituted number are
                        ' never matched as a later operand. With "/A/@X+/A/@Y", X=10 and Y=5, the
                        ' text becomes "10+/A/@Y" and then "10+5".
                        posExpr = posSimb + ValorAtributo.Length

                    Next


                    ' mXparser evaluates the substituted text, so "10+5" gives 15.
                    Dim E As Expression = New Expression(expresionMath)
                    Dim result As Object = E.calculate()

                    ' A non-numeric result becomes 0, so the expression branch always returns a
                    ' number as text.
                    If IsNumeric(result) Then
                        ValorAtributo = Double.Parse(result.ToString().Trim())
                    Else
                        ValorAtributo = 0
                    End If

                End If
            Else
                Try
                    ValorAtributo = xmlValores.SelectSingleNode(att.InnerText).InnerText
                Catch ex As Exception
                    ValorAtributo = att.InnerText

                End Try
            End If

        End If

        Return ValorAtributo


    End Function

#End Region



    ''' <summary>
    ''' Runs SPObtenerCtivo on the caller's command and reports failure through the ByRef lError.
    ''' The result is "fondo-codigo" from the first row, and "0-0" when there is an error or no row.
    ''' </summary>
    Public Function get_CtivoFondo(ByVal gsIdTrx As String, ByVal oCmdEjecutar As System.Data.SqlClient.SqlCommand, ByRef lError As Long) As String
        Dim gsql As New GSQL(gsConexion)
        Dim sSQL As String
        Dim sError As String = ""
        Dim xmlRespuesta As New XmlDocument
        Dim xNodoPais As XmlNode

        Dim iCodigo As Integer = 0
        Dim iFondo As Long = 0

        ' gsIdTrx has its single quotes doubled so it stays inside its SQL string literal.
        sSQL = "SPObtenerCtivo '" & gsIdKatios & "' ,'" & Replace(gsIdTrx, "'", "''") & "'"
        xmlRespuesta = gsql.sql_SP(sSQL, oCmdEjecutar, lError, sError)
        If lError = 0 Then
            xNodoPais = xmlRespuesta.SelectSingleNode("/RESPUESTA/row")
            If Not xNodoPais Is Nothing Then
                ' Col0 is the code and Col1 is the fund, but the return order is fund first.
                ' Col0=7 and Col1=120 give "120-7".
                iCodigo = CInt(xNodoPais.Attributes("Col0").InnerText)
                iFondo = CInt(xNodoPais.Attributes("Col1").InnerText)
            End If
        End If

        Return iFondo & "-" & iCodigo
    End Function

    ''' <summary>
    ''' Same lookup and "fondo-codigo" result as the overload above, but it runs on GSQL's own
    ''' connection, and its error code stays local.
    ''' </summary>
    Public Function get_CtivoFondo(ByVal gsIdTrx As String, ByVal traeCtivoYCod As Boolean) As String
        Dim gsql As New GSQL(gsConexion)
        Dim sSQL As String
        Dim sError As String = ""
        Dim xmlRespuesta As New XmlDocument
        Dim xNodoPais As XmlNode
        Dim lError As Long
        Dim iCodigo As Integer = 0
        Dim iFondo As Long = 0

        sSQL = "SPObtenerCtivo '" & gsIdKatios & "' ,'" & Replace(gsIdTrx, "'", "''") & "'"
        xmlRespuesta = gsql.sql_SP(sSQL, lError, sError)
        If lError = 0 Then
            xNodoPais = xmlRespuesta.SelectSingleNode("/RESPUESTA/row")
            If Not xNodoPais Is Nothing Then
                iCodigo = CInt(xNodoPais.Attributes("Col0").InnerText)
                iFondo = CInt(xNodoPais.Attributes("Col1").InnerText)
            End If
        End If

        Return iFondo & "-" & iCodigo

    End Function

    ''' <summary>
    ''' Returns one row per payment date of the given installment, with four totals: APAGADO,
    ''' SPAGADO, IPAGADO and KPAGADO.
    ''' </summary>
    Public Function prestamo_getTRXCuota(ByVal iNoCuota As Integer, ByVal sPrestamo As String) As XmlDocument
        Dim gsql As New GSQL(gsConexion)
        Dim gXML As New XmlDocument
        Dim sError As String
        Dim sSQL As String

        ' Pivot built by UNION ALL and SUM. Each inner select moves CREDITO of one NOMBRE kind
        ' into its own column and puts zeros in the others. Grouping then merges them, so an
        ' APAGADO row of 100 and an IPAGADO row of 20 on one date become APAGADO=100, IPAGADO=20,
        ' SPAGADO=0, KPAGADO=0.
        sSQL = " SELECT NOCUOTA,FECHAPAGO,SUM(APAGADO) AS APAGADO,SUM(SPAGADO) AS SPAGADO,SUM(IPAGADO) AS IPAGADO,SUM(KAPAGADO) AS KPAGADO"
        sSQL = sSQL & " FROM("
        sSQL = sSQL & " SELECT NOCUOTA,FECHAPAGO,CREDITO AS APAGADO,0 AS SPAGADO,0 AS IPAGADO,0 AS KAPAGADO"
        sSQL = sSQL & " FROM PRSTMSDetalle WHERE IDKATIOS='" & gsIdKatios & "' AND IdPrestamo='" & Replace(sPrestamo, "'", "''") & "' AND NOCUOTA='" & iNoCuota & "' AND NOMBRE='APAGADO'"
        sSQL = sSQL & " UNION ALL"
        sSQL = sSQL & " SELECT NOCUOTA,FECHAPAGO,0 AS APAGADO,CREDITO AS SPAGADO,0 AS IPAGADO,0 AS KAPAGADO"
        sSQL = sSQL & " FROM PRSTMSDetalle WHERE IDKATIOS='" & gsIdKatios & "' AND IdPrestamo='" & Replace(sPrestamo, "'", "''") & "' AND NOCUOTA='" & iNoCuota & "' AND NOMBRE='SPAGADO'"
        sSQL = sSQL & " UNION ALL"
        sSQL = sSQL & " SELECT NOCUOTA,FECHAPAGO,0 AS APAGADO,0 AS SPAGADO,CREDITO AS IPAGADO,0 AS KAPAGADO"
        sSQL = sSQL & " FROM PRSTMSDetalle WHERE IDKATIOS='" & gsIdKatios & "' AND IdPrestamo='" & Replace(sPrestamo, "'", "''") & "' AND NOCUOTA='" & iNoCuota & "' AND NOMBRE='IPAGADO' "
        sSQL = sSQL & " UNION ALL"
        sSQL = sSQL & " SELECT NOCUOTA,FECHAPAGO,0 AS APAGADO,0 AS SPAGADO,0 AS IPAGADO,CREDITO AS KAPAGADO"
        sSQL = sSQL & " FROM PRSTMSDetalle WHERE IDKATIOS='" & gsIdKatios & "' AND IdPrestamo='" & Replace(sPrestamo, "'", "''") & "' AND NOCUOTA='" & iNoCuota & "' AND NOMBRE='KPAGADO' "
        sSQL = sSQL & " ) AS TRXCUOTAS"
        sSQL = sSQL & " GROUP BY NOCUOTA,FECHAPAGO"
        sSQL = sSQL & " FOR XML AUTO,TYPE"

        Dim lError As Long
        gXML = gsql.sql_SeleccionRegistrosXML(sSQL, lError, sError)

        If lError = 0 Then
            Return gXML
        Else
            ' On failure the document holds the fixed code 10003, with the numeric error and its
            ' message joined in DESCRIPCION.
            gXML.LoadXml("<RESPUESTA><ERROR>10003</ERROR><DESCRIPCION>" & lError & sError & "</DESCRIPCION></RESPUESTA>")
            Return gXML
        End If

    End Function

    ''' <summary>
    ''' Returns every PRSTMSDETALLE row for one journal id as XML.
    ''' </summary>
    Public Function diario_Detalle(ByVal sIDDiario As String) As XmlDocument
        Dim gsql As New GSQL(gsConexion)
        Dim gXML As New XmlDocument
        Dim sError As String
        Dim sSQL As String

        sSQL = " SELECT * FROM PRSTMSDETALLE WITH(NOLOCK) WHERE IdDiario='" & Replace(sIDDiario, "'", "''") & "'ORDER BY IDDIARIO DESC FOR XML AUTO , TYPE"

        Dim lError As Long
        gXML = gsql.sql_SeleccionRegistrosXML(sSQL, lError, sError)

        If lError = 0 Then
            Return gXML
        Else
            ' Unlike the other queries, ERROR carries the actual GSQL error code rather than
            ' 10003.
            gXML.LoadXml("<RESPUESTA><ERROR>" & lError & "</ERROR><DESCRIPCION>" & lError & sError & "</DESCRIPCION></RESPUESTA>")
            Return gXML
        End If


    End Function

    ''' <summary>
    ''' Returns every detail row for the loan, newest journal id first. It filters by IdPrestamo
    ''' only.
    ''' </summary>
    Public Function prestamo_Detalle(ByVal sPrestamo As String) As XmlDocument
        Dim gsql As New GSQL(gsConexion)
        Dim gXML As New XmlDocument
        Dim sError As String
        Dim sSQL As String
        'obtiene todos los datos del prestamo con el IdPRestamo
        sSQL = " SELECT * FROM PRSTMSDETALLE WITH(NOLOCK) WHERE IDPRESTAMO='" & Replace(sPrestamo, "'", "''") & "'ORDER BY IDDIARIO DESC FOR XML AUTO , TYPE"

        Dim lError As Long
        gXML = gsql.sql_SeleccionRegistrosXML(sSQL, lError, sError)

        If lError = 0 Then
            Return gXML
        Else
            gXML.LoadXml("<RESPUESTA><ERROR>10003</ERROR><DESCRIPCION>" & lError & sError & "</DESCRIPCION></RESPUESTA>")
            Return gXML
        End If

    End Function

    ''' <summary>
    ''' Product-per-fund rows for one name, read inside the caller's command so they belong to its
    ''' ongoing work.
    ''' </summary>
    Public Function empresa_DProductosxFondoTrx(ByVal sTipo As String, ByVal oCmdEjecutar As SqlClient.SqlCommand) As XmlDocument
        Dim gsql As New GSQL(gsConexion)
        Dim gXML As New XmlDocument
        Dim sError As String
        Dim sSQL As String

        sSQL = " SELECT * from ProductosxFondo WITH(NOLOCK) "
        sSQL = sSQL & " where IdKatios='" & gsIdKatios & "' and Nombre='" & Replace(sTipo, "'", "''") & "' for xml raw,type "

        Dim lError As Long
        ' The shared command may have been used for a stored procedure with parameters, so it is
        ' reset to plain text with no parameters before this query.
        oCmdEjecutar.CommandType = CommandType.Text
        oCmdEjecutar.Parameters.Clear()
        gXML = gsql.sql_SeleccionRegistrosXMLTrx(sSQL, oCmdEjecutar, lError, sError)

        If lError = 0 Then
            Return gXML
        Else
            gXML.LoadXml("<RESPUESTA><ERROR>10003</ERROR><DESCRIPCION>" & lError & sError & "</DESCRIPCION></RESPUESTA>")
            Return gXML
        End If

    End Function

    ''' <summary>
    ''' Same query on its own connection, which is closed afterwards.
    ''' </summary>
    Public Function empresa_DProductosxFondo(ByVal sTipo As String) As XmlDocument
        Dim gsql As New GSQL(gsConexion)
        Dim gXML As New XmlDocument
        Dim sError As String
        Dim sSQL As String

        sSQL = " SELECT * from ProductosxFondo WITH(NOLOCK) "
        sSQL = sSQL & " where IdKatios='" & gsIdKatios & "' and Nombre='" & Replace(sTipo, "'", "''") & "' for xml raw,type "

        Dim lError As Long
        gXML = gsql.sql_SeleccionRegistrosXML(sSQL, lError, sError)

        If lError <> 0 Then
            gXML.LoadXml("<RESPUESTA><ERROR>10003</ERROR><DESCRIPCION>" & lError & sError & "</DESCRIPCION></RESPUESTA>")
        End If

        ' Errors while closing are ignored so that the query result is still returned.
        Try
            gsql.closeConnection()
            gsql = Nothing
        Catch ex As Exception

        End Try

        Return gXML
    End Function

End Class
