' Reads a payroll office's document data as XML and checks full-payment rules from an XML node
' against a loan. getDatosPagaduria runs a parameterised FOR XML query on the caller's command. It
' returns either the query's XML or a RESPUESTA error document with code 10003.
' validarReglasPagoTotal walks each CONDICION under each REGLAS element, resolves their values
' through retomarValor, and stops at the first condition that fails.
Imports System.Data.SqlClient
Imports System.Xml
Imports System.Web

Imports RenveRex.TransferMsg
Imports Fachada.Persistencia
Imports Fachada.Negocio

Partial Public Class FRNKatios


    Public Function getDatosPagaduria(ByVal Idkatios As String, ByVal codPagaduria As String, ByVal oCmdEjecutar As SqlCommand) As XmlDocument
        Dim xResultado As New XmlDocument
        Dim xResultado1 As New XmlDocument
        Dim oSQL As New GSQL(gsConexion)
        Dim oParam As New SqlParameter
        Dim oGlobales As Globales = Globales.GetInstance()
        Dim lErrorPA As Long
        Dim sMsgErrorPA As String

        ' Without a command nothing is queried, and the caller receives Nothing instead of an
        ' error document, so callers must handle both outcomes.
        If oCmdEjecutar Is Nothing Then
            oSQL.closeConnection()
            Return Nothing
        End If

        oCmdEjecutar.CommandType = CommandType.Text
        ' Parameters are cleared because the command belongs to the caller, so only @CODIGOPAG is
        ' sent with this statement.
        oCmdEjecutar.Parameters.Clear()
        oCmdEjecutar.CommandText = "select PGVF.TDOC,PGVF.NDOC " + _
                                    "from PAGADURIAVF PGVF with(nolock)" + _
                                    " WHERE PGVF.CODIGOPAG = @CODIGOPAG " + _
                                    " FOR XML AUTO, TYPE"
        ' A Nothing code is sent as an empty string, which matches rows whose CODIGOPAG is empty
        ' but not rows where it is NULL.
        oCmdEjecutar.Parameters.AddWithValue("@CODIGOPAG", If(codPagaduria, String.Empty))
        Dim xOut As New XmlDocument
        xOut = oSQL.sql_SeleccionRegistrosXMLExplicit(oCmdEjecutar, lErrorPA, sMsgErrorPA, False)
        ' A zero error code means success. Any other code becomes ERROR 10003 with a DESCRIPCION
        ' holding the code followed directly by the message, escaped so the XML stays well formed;
        ' for example, code 5 and message "x" give "5x".
        If lErrorPA = 0 Then
            Return xOut
        Else
            xResultado.LoadXml("<RESPUESTA><ERROR>10003</ERROR><DESCRIPCION>" & System.Security.SecurityElement.Escape(lErrorPA & sMsgErrorPA) & "</DESCRIPCION></RESPUESTA>")
            Return xResultado
        End If


    End Function


    ''' <summary>
    ''' Returns True only when at least one condition was checked and every checked condition
    ''' passed. With no REGLAS or CONDICION nodes it returns False, and it also returns False on any
    ''' exception.
    ''' </summary>
    Function validarReglasPagoTotal(ByRef xParametros As XmlDocument, ByVal oPrestamo As PRSTSM, ByVal oCmdEjecutar As SqlCommand, ByVal xNodePagoTotal As XmlNode) As Boolean

        Try

            Dim bResultado As Boolean = False
            Dim cValor1 As String
            Dim cValor2 As String
            Dim cRef As String
            Dim cOperador As String

            Dim sValorPivote As Decimal = -1

            Dim sRefPivote As String = ""
            If xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='REF']") IsNot Nothing Then
                sRefPivote = xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='REF']").InnerText
            End If

            ' The attribute variables are declared outside the loops, so a condition that lacks an
            ' attribute reuses the previous condition's value. On the first condition, a missing
            ' attribute leaves the variable Nothing, Trim throws, and the Catch returns False.
            For Each nodeRegla As XmlNode In xNodePagoTotal.SelectNodes("REGLAS") 'Para cada regla
                For Each nodeCondiciones As XmlNode In nodeRegla.SelectNodes("CONDICION") 'Para cada una de las condiciones
                    If nodeCondiciones.Attributes("VALOR1") IsNot Nothing Then
                        cValor1 = nodeCondiciones.Attributes("VALOR1").Value
                    End If

                    If nodeCondiciones.Attributes("VALOR2") IsNot Nothing Then
                        cValor2 = nodeCondiciones.Attributes("VALOR2").Value
                    End If

                    If nodeCondiciones.Attributes("REF") IsNot Nothing Then
                        cRef = nodeCondiciones.Attributes("REF").Value
                    End If

                    If nodeCondiciones.Attributes("OPERADOR") IsNot Nothing Then
                        cOperador = nodeCondiciones.Attributes("OPERADOR").Value
                    End If

                    'Comparamos la condicion
                    If Not (cValor2.Trim() <> "" OrElse cOperador.Trim() <> "" OrElse cValor1.Trim() = "") Then

                        ' A condition with only VALOR1, and no VALOR2 or OPERADOR, is a boolean
                        ' test: its resolved value must convert with CBool, such as "True". A
                        ' value CBool cannot convert throws and ends in False.
                        bResultado = CBool(retomarValor(cValor1.Trim(), oPrestamo, xParametros, oCmdEjecutar, False, False, Nothing))
                        If bResultado = False Then
                            Return False
                        End If
                    Else

                        Dim sValor1 As Decimal = -1
                        Dim sValor2 As Decimal = -1

                        Dim cadenaV1 As String = retomarValor(cValor1.Trim(), oPrestamo, xParametros, oCmdEjecutar, False, False, Nothing)
                        Dim cadenaV2 As String = retomarValor(cValor2.Trim(), oPrestamo, xParametros, oCmdEjecutar, False, False, Nothing)

                        ' These numeric conversions do not feed the comparison below, which
                        ' compares the resolved strings, so "1.0" and "1" are unequal under "=".
                        If IsNumeric(cadenaV1) Then
                            sValor1 = CDec(cadenaV1)
                        End If

                        If IsNumeric(cadenaV2) Then
                            sValor2 = CDec(cadenaV2)
                        End If

                        ' Only "=" and "DIFF" are recognised, in any case. Any other operator
                        ' leaves bResultado as the previous condition set it, so it fails on the
                        ' first condition but passes after an earlier condition has passed.
                        Select Case cOperador.Trim().ToUpper()

                            Case "="
                                If cadenaV1 = cadenaV2 Then
                                    bResultado = True
                                Else
                                    bResultado = False
                                End If
                            Case "DIFF"
                                If cadenaV1 <> cadenaV2 Then
                                    bResultado = True
                                Else
                                    bResultado = False
                                End If
                        End Select

                        If bResultado = False Then

                            Return False
                        End If

                    End If
                Next

            Next

            Return bResultado
        Catch ex As Exception
            Return False
        End Try
    End Function
End Class
