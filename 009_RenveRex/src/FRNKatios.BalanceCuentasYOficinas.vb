' Builds balance-sheet XML and reads and writes office records. A chart-of-accounts tree
' (Clase/Grupo/Cuenta/SubCuenta) comes from PUC1 via FOR XML EXPLICIT. Per-category rows from
' Cuentas, or from the SPGETCuentas/SPGETCuentasExc procedures, are merged into the SubCuenta
' whose CodCompleto equals the row's Categoria. The merged tree is then passed to
' recorrer_Sumar_Cuentas or recorrer_Sumar_CuentasV2. The tree must be loaded first, because both
' merge passes look up its nodes and overwrite attributes that only the PUC query creates. Account
' queries are scoped by gsIdKatios, while account detail and office records are scoped by
' Idkatios, and the office methods connect through getEmpresaBDat instead of gsConexion.
Imports PrisaDex
Imports ElraZo
Imports System.Xml
Imports wnvhtmltopdf

Imports vb = Microsoft.VisualBasic
Partial Public Class FRNKatios
    ''' <summary>
    ''' Returns the merged and processed PUC tree for the class range chosen by sTipoClase, using
    ''' the stored-procedure results for sCatExcluidas. Any exception inside the Try, such as a row
    ''' lacking one of the expected attributes, makes the function return Nothing instead of a
    ''' partial document.
    ''' </summary>
    Public Function getBalanceCuentasV2(ByVal sCatExcluidas As String, ByVal sTipoClase As String) As XmlDocument
        Try
            Dim oXMLPuc As New XmlDocument
            Dim oXMLCatExcluidas As New XmlDocument
            Dim oXMLCuentas As New XmlDocument
            Dim oXMLsoloExcluidas As New XmlDocument
            Dim oRetorno As New XmlDocument
            Dim Node As XmlNode
            Dim sSQL As String
            Dim sCatego As String = ""


            ' Every SubCuenta in this tree starts with Saldo and SaldoM0 to SaldoM11 set to 0, so
            ' subaccounts that receive no matching row keep zeros.
            oXMLPuc = get_Cuentas_PUCBalance(sTipoClase) 'Trajo El pUC
            oXMLCatExcluidas = get_Cuentas_CategoriasBalanceV2(sCatExcluidas)

            ' Each CCuenta row is copied under the SubCuenta whose CodCompleto equals its trimmed
            ' Categoria. ImportNode is required because the row belongs to another XmlDocument.
            ' Rows whose category matches no subaccount are silently dropped.
            For Each Node In oXMLCatExcluidas.SelectNodes("/RESPUESTA/CCuenta")
                sCatego = Trim(Node.Attributes("Categoria").InnerText)
                ' The category is placed inside a single-quoted XPath literal, so a category
                ' containing an apostrophe makes the expression invalid and sends control to the
                ' Catch. SelectSingleNode takes only the first SubCuenta with that CodCompleto.
                If oXMLPuc.SelectSingleNode("/RESPUESTA/Clase/Grupo/Cuenta/SubCuenta[@CodCompleto = '" & sCatego & "']") IsNot Nothing Then
                    oXMLPuc.SelectSingleNode("/RESPUESTA/Clase/Grupo/Cuenta/SubCuenta[@CodCompleto = '" & sCatego & "']").AppendChild(oXMLPuc.ImportNode(Node, True))
                    Dim nuevoAtributo As XmlAttribute
                    nuevoAtributo = oXMLPuc.CreateAttribute("Excluida")
                    nuevoAtributo.Value = "False"
                    ' Attributes.Append replaces an existing attribute of the same name, so
                    ' several rows for one subaccount still leave a single Excluida attribute.
                    oXMLPuc.SelectSingleNode("/RESPUESTA/Clase/Grupo/Cuenta/SubCuenta[@CodCompleto = '" & sCatego & "']").Attributes.Append(nuevoAtributo)
                End If
            Next

            sCatego = ""

            ' The second pass works on a fresh copy of the excluded-category result, which it
            ' parses from its OuterXml.
            oXMLsoloExcluidas.LoadXml(get_Cuentas_CategoriasExcluidasV2(sCatExcluidas).OuterXml)

            ' For each excluded row, Saldo is overwritten and Excluida is replaced with "True"
            ' only when Saldo is numeric. The monthly values below are tested separately, so a
            ' subaccount can get month figures without being marked Excluida.
            For Each Node In oXMLsoloExcluidas.SelectNodes("/RESPUESTA/CCuenta")
                sCatego = Trim(Node.Attributes("Categoria").InnerText)
                If (oXMLPuc.SelectSingleNode("/RESPUESTA/Clase/Grupo/Cuenta/SubCuenta[@CodCompleto = '" & sCatego & "']") IsNot Nothing) AndAlso (IsNumeric(Node.Attributes("Saldo").InnerText)) Then
                    ' Assigning .Value works only because the PUC query created a Saldo attribute
                    ' on every SubCuenta. If the row itself lacks Saldo, Node.Attributes("Saldo")
                    ' is Nothing, and reading it throws into the Catch.
                    oXMLPuc.SelectSingleNode("/RESPUESTA/Clase/Grupo/Cuenta/SubCuenta[@CodCompleto = '" & sCatego & "']").Attributes("Saldo").Value = Node.Attributes("Saldo").InnerText
                    Dim nuevoAtributo2 As XmlAttribute
                    nuevoAtributo2 = oXMLPuc.CreateAttribute("Excluida")
                    nuevoAtributo2.Value = "True"
                    oXMLPuc.SelectSingleNode("/RESPUESTA/Clase/Grupo/Cuenta/SubCuenta[@CodCompleto = '" & sCatego & "']").Attributes.Append(nuevoAtributo2)
                End If
                ' SaldoM0 through SaldoM11 are copied one by one. A non-numeric or empty month
                ' value leaves that month at the 0 the PUC query put there.
                If (oXMLPuc.SelectSingleNode("/RESPUESTA/Clase/Grupo/Cuenta/SubCuenta[@CodCompleto = '" & sCatego & "']") IsNot Nothing) AndAlso (IsNumeric(Node.Attributes("SaldoM0").InnerText)) Then
                    oXMLPuc.SelectSingleNode("/RESPUESTA/Clase/Grupo/Cuenta/SubCuenta[@CodCompleto = '" & sCatego & "']").Attributes("SaldoM0").Value = Node.Attributes("SaldoM0").InnerText
                End If

                If (oXMLPuc.SelectSingleNode("/RESPUESTA/Clase/Grupo/Cuenta/SubCuenta[@CodCompleto = '" & sCatego & "']") IsNot Nothing) AndAlso (IsNumeric(Node.Attributes("SaldoM1").InnerText)) Then
                    oXMLPuc.SelectSingleNode("/RESPUESTA/Clase/Grupo/Cuenta/SubCuenta[@CodCompleto = '" & sCatego & "']").Attributes("SaldoM1").Value = Node.Attributes("SaldoM1").InnerText
                End If

                If (oXMLPuc.SelectSingleNode("/RESPUESTA/Clase/Grupo/Cuenta/SubCuenta[@CodCompleto = '" & sCatego & "']") IsNot Nothing) AndAlso (IsNumeric(Node.Attributes("SaldoM2").InnerText)) Then
                    oXMLPuc.SelectSingleNode("/RESPUESTA/Clase/Grupo/Cuenta/SubCuenta[@CodCompleto = '" & sCatego & "']").Attributes("SaldoM2").Value = Node.Attributes("SaldoM2").InnerText
                End If

                If (oXMLPuc.SelectSingleNode("/RESPUESTA/Clase/Grupo/Cuenta/SubCuenta[@CodCompleto = '" & sCatego & "']") IsNot Nothing) AndAlso (IsNumeric(Node.Attributes("SaldoM3").InnerText)) Then
                    oXMLPuc.SelectSingleNode("/RESPUESTA/Clase/Grupo/Cuenta/SubCuenta[@CodCompleto = '" & sCatego & "']").Attributes("SaldoM3").Value = Node.Attributes("SaldoM3").InnerText
                End If

                If (oXMLPuc.SelectSingleNode("/RESPUESTA/Clase/Grupo/Cuenta/SubCuenta[@CodCompleto = '" & sCatego & "']") IsNot Nothing) AndAlso (IsNumeric(Node.Attributes("SaldoM4").InnerText)) Then
                    oXMLPuc.SelectSingleNode("/RESPUESTA/Clase/Grupo/Cuenta/SubCuenta[@CodCompleto = '" & sCatego & "']").Attributes("SaldoM4").Value = Node.Attributes("SaldoM4").InnerText
                End If

                If (oXMLPuc.SelectSingleNode("/RESPUESTA/Clase/Grupo/Cuenta/SubCuenta[@CodCompleto = '" & sCatego & "']") IsNot Nothing) AndAlso (IsNumeric(Node.Attributes("SaldoM5").InnerText)) Then
                    oXMLPuc.SelectSingleNode("/RESPUESTA/Clase/Grupo/Cuenta/SubCuenta[@CodCompleto = '" & sCatego & "']").Attributes("SaldoM5").Value = Node.Attributes("SaldoM5").InnerText
                End If

                If (oXMLPuc.SelectSingleNode("/RESPUESTA/Clase/Grupo/Cuenta/SubCuenta[@CodCompleto = '" & sCatego & "']") IsNot Nothing) AndAlso (IsNumeric(Node.Attributes("SaldoM6").InnerText)) Then
                    oXMLPuc.SelectSingleNode("/RESPUESTA/Clase/Grupo/Cuenta/SubCuenta[@CodCompleto = '" & sCatego & "']").Attributes("SaldoM6").Value = Node.Attributes("SaldoM6").InnerText
                End If

                If (oXMLPuc.SelectSingleNode("/RESPUESTA/Clase/Grupo/Cuenta/SubCuenta[@CodCompleto = '" & sCatego & "']") IsNot Nothing) AndAlso (IsNumeric(Node.Attributes("SaldoM7").InnerText)) Then
                    oXMLPuc.SelectSingleNode("/RESPUESTA/Clase/Grupo/Cuenta/SubCuenta[@CodCompleto = '" & sCatego & "']").Attributes("SaldoM7").Value = Node.Attributes("SaldoM7").InnerText
                End If

                If (oXMLPuc.SelectSingleNode("/RESPUESTA/Clase/Grupo/Cuenta/SubCuenta[@CodCompleto = '" & sCatego & "']") IsNot Nothing) AndAlso (IsNumeric(Node.Attributes("SaldoM8").InnerText)) Then
                    oXMLPuc.SelectSingleNode("/RESPUESTA/Clase/Grupo/Cuenta/SubCuenta[@CodCompleto = '" & sCatego & "']").Attributes("SaldoM8").Value = Node.Attributes("SaldoM8").InnerText
                End If

                If (oXMLPuc.SelectSingleNode("/RESPUESTA/Clase/Grupo/Cuenta/SubCuenta[@CodCompleto = '" & sCatego & "']") IsNot Nothing) AndAlso (IsNumeric(Node.Attributes("SaldoM9").InnerText)) Then
                    oXMLPuc.SelectSingleNode("/RESPUESTA/Clase/Grupo/Cuenta/SubCuenta[@CodCompleto = '" & sCatego & "']").Attributes("SaldoM9").Value = Node.Attributes("SaldoM9").InnerText
                End If

                If (oXMLPuc.SelectSingleNode("/RESPUESTA/Clase/Grupo/Cuenta/SubCuenta[@CodCompleto = '" & sCatego & "']") IsNot Nothing) AndAlso (IsNumeric(Node.Attributes("SaldoM10").InnerText)) Then
                    oXMLPuc.SelectSingleNode("/RESPUESTA/Clase/Grupo/Cuenta/SubCuenta[@CodCompleto = '" & sCatego & "']").Attributes("SaldoM10").Value = Node.Attributes("SaldoM10").InnerText
                End If

                If (oXMLPuc.SelectSingleNode("/RESPUESTA/Clase/Grupo/Cuenta/SubCuenta[@CodCompleto = '" & sCatego & "']") IsNot Nothing) AndAlso (IsNumeric(Node.Attributes("SaldoM11").InnerText)) Then
                    oXMLPuc.SelectSingleNode("/RESPUESTA/Clase/Grupo/Cuenta/SubCuenta[@CodCompleto = '" & sCatego & "']").Attributes("SaldoM11").Value = Node.Attributes("SaldoM11").InnerText
                End If

            Next

            ' The same oXMLPuc object is handed on with Idkatios and then returned, so whatever
            ' that call changes in the tree is what the caller receives.
            recorrer_Sumar_CuentasV2(Idkatios, oXMLPuc)
            getBalanceCuentasV2 = oXMLPuc
        Catch ex As Exception
            ' The caller gets Nothing for every failure and cannot tell a query error from
            ' malformed row data.
            getBalanceCuentasV2 = Nothing
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Builds the same kind of tree from inline queries on Cuentas, with one summed SALDO per
    ''' excluded category and no monthly values.
    ''' </summary>
    Public Function getBalanceCuentas(ByVal sCatExcluidas As String, ByVal sTipoClase As String) As XmlDocument
        Try
            Dim oXMLPuc As New XmlDocument
            Dim oXMLCatExcluidas As New XmlDocument
            Dim oXMLCuentas As New XmlDocument
            Dim oXMLsoloExcluidas As New XmlDocument
            Dim oRetorno As New XmlDocument
            Dim Node As XmlNode
            Dim sSQL As String
            Dim sCatego As String = ""


            oXMLPuc = get_Cuentas_PUCBalance(sTipoClase) 'Trajo El pUC

            ' FOR XML AUTO names elements after the Cuentas table. Plain text replacement renames
            ' them so the merge loop's /RESPUESTA/CCuenta path matches. For example, <Cuentas
            ' IdCuenta="7" FechaInicial="x"/> becomes <CCuenta Codigo="7" FechaActual="x"/>.
            ' Because this is substring replacement over the whole markup, attribute values
            ' containing these words change as well.
            oXMLCatExcluidas.LoadXml(get_Cuentas_CategoriasBalance(sCatExcluidas).InnerXml.Replace("Cuentas", "CCuenta").Replace("IdCuenta", "Codigo").Replace("FechaInicial", "FechaActual").Replace("CuentaConversion", "Conver"))

            ' Same merge as the first pass of getBalanceCuentasV2: matching rows are imported
            ' under their subaccount and Excluida is set to "False".
            For Each Node In oXMLCatExcluidas.SelectNodes("/RESPUESTA/CCuenta")
                sCatego = Trim(Node.Attributes("Categoria").InnerText)
                If oXMLPuc.SelectSingleNode("/RESPUESTA/Clase/Grupo/Cuenta/SubCuenta[@CodCompleto = '" & sCatego & "']") IsNot Nothing Then
                    oXMLPuc.SelectSingleNode("/RESPUESTA/Clase/Grupo/Cuenta/SubCuenta[@CodCompleto = '" & sCatego & "']").AppendChild(oXMLPuc.ImportNode(Node, True))
                    Dim nuevoAtributo As XmlAttribute
                    nuevoAtributo = oXMLPuc.CreateAttribute("Excluida")
                    nuevoAtributo.Value = "False"
                    oXMLPuc.SelectSingleNode("/RESPUESTA/Clase/Grupo/Cuenta/SubCuenta[@CodCompleto = '" & sCatego & "']").Attributes.Append(nuevoAtributo)
                End If
            Next

            sCatego = ""

            oXMLsoloExcluidas.LoadXml(get_Cuentas_CategoriasExcluidas(sCatExcluidas).OuterXml)

            ' These elements are still named Cuentas, because no renaming was applied to this
            ' result, and the summed column arrives as the upper-case SALDO alias.
            For Each Node In oXMLsoloExcluidas.SelectNodes("/RESPUESTA/Cuentas")
                sCatego = Trim(Node.Attributes("Categoria").InnerText)
                ' Only Saldo is updated here, and Excluida "True" replaces the earlier "False";
                ' SaldoM0 to SaldoM11 stay at 0.
                If (oXMLPuc.SelectSingleNode("/RESPUESTA/Clase/Grupo/Cuenta/SubCuenta[@CodCompleto = '" & sCatego & "']") IsNot Nothing) AndAlso (IsNumeric(Node.Attributes("SALDO").InnerText)) Then
                    oXMLPuc.SelectSingleNode("/RESPUESTA/Clase/Grupo/Cuenta/SubCuenta[@CodCompleto = '" & sCatego & "']").Attributes("Saldo").Value = Node.Attributes("SALDO").InnerText
                    Dim nuevoAtributo2 As XmlAttribute
                    nuevoAtributo2 = oXMLPuc.CreateAttribute("Excluida")
                    nuevoAtributo2.Value = "True"
                    oXMLPuc.SelectSingleNode("/RESPUESTA/Clase/Grupo/Cuenta/SubCuenta[@CodCompleto = '" & sCatego & "']").Attributes.Append(nuevoAtributo2)

                End If
            Next

            recorrer_Sumar_Cuentas(Idkatios, oXMLPuc)
            getBalanceCuentas = oXMLPuc
        Catch ex As Exception
            getBalanceCuentas = Nothing
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Runs SPGETCuentas as an ad-hoc statement with both arguments embedded as string literals,
    ''' and returns whatever document sql_SeleccionRegistrosXML yields.
    ''' </summary>
    Public Function get_Cuentas_CategoriasBalanceV2(ByVal sCatExcluidas As String) As XmlDocument
        Dim lError As Long
        Dim oSQL As New GSQL(gsConexion)
        Dim sSQL As String
        Dim oXML As New XmlDocument
        Dim sError As String
        Dim oNode As XmlNode
        ' Doubling single quotes keeps each value inside its T-SQL literal; for example, ab'c is
        ' sent as 'ab''c'.
        sSQL = "SPGETCuentas '" & gsIdKatios.Replace("'", "''") & "','" & sCatExcluidas.Trim.Replace("'", "''") & "'"
        oXML = oSQL.sql_SeleccionRegistrosXML(sSQL, lError, sError)
        Return oXML
    End Function



    ''' <summary>
    ''' Same call pattern as get_Cuentas_CategoriasBalanceV2, but for SPGETCuentasExc. Its rows feed
    ''' the Saldo and monthly overwrite pass.
    ''' </summary>
    Public Function get_Cuentas_CategoriasExcluidasV2(ByVal sCatExcluidas As String) As XmlDocument
        Dim lError As Long
        Dim oSQL As New GSQL(gsConexion)
        Dim sSQL As String
        Dim oXML As New XmlDocument
        Dim sError As String
        Dim sWhere As String = ""
        Dim oNode As XmlNode

        sSQL = "SPGETCuentasExc '" & gsIdKatios.Replace("'", "''") & "','" & sCatExcluidas.Trim.Replace("'", "''") & "'"
        oXML = oSQL.sql_SeleccionRegistrosXML(sSQL, lError, sError)


        Return oXML
    End Function

    ''' <summary>
    ''' Returns the Cuentas rows for gsIdKatios as XML; getBalanceCuentas renames them before
    ''' merging.
    ''' </summary>
    Public Function get_Cuentas_CategoriasBalance(ByVal sCatExcluidas As String) As XmlDocument
        Dim lError As Long
        Dim oSQL As New GSQL(gsConexion)
        Dim sSQL As String
        Dim oXML As New XmlDocument
        Dim sError As String
        Dim sWhere As String = String.Empty
        Dim oNode As XmlNode

        ' Only the value "1" adds a filter, which removes two fixed category codes. Any other
        ' value, including empty, keeps every category.
        Select Case sCatExcluidas.Trim
            Case "1"
                sWhere = " AND Categoria <> '130505' AND Categoria <>'949505' "
        End Select

        ' Rows with an empty Categoria are always excluded, since they could never match a
        ' CodCompleto.
        sWhere = sWhere & " AND Categoria <>''"
        sSQL = "SELECT -1 as band, * FROM Cuentas WHERE IdKatios= '" & gsIdKatios.Replace("'", "''") & "' " & sWhere & " FOR XML AUTO"
        oXML = oSQL.sql_SeleccionRegistros(sSQL, lError, sError)

        Return oXML
    End Function

    ''' <summary>
    ''' Returns one element per category with its saldo total; isnull turns a group whose saldo
    ''' values are all null into 0.
    ''' </summary>
    Public Function get_Cuentas_CategoriasExcluidas(ByVal sCatExcluidas As String) As XmlDocument
        Dim lError As Long
        Dim oSQL As New GSQL(gsConexion)
        Dim sSQL As String
        Dim oXML As New XmlDocument
        Dim sError As String
        Dim sWhere As String = ""
        Dim oNode As XmlNode

        ' With "1", this is the exact complement of the filter in get_Cuentas_CategoriasBalance,
        ' so the two fixed codes are handled only by the excluded pass. With any other value,
        ' every category is summed here.
        Select Case sCatExcluidas.Trim
            Case "1"
                sWhere = "AND (Categoria = '130505' OR Categoria ='949505') "
        End Select

        sSQL = "SELECT Categoria, isnull(sum(saldo),0) AS SALDO  FROM Cuentas WHERE IdKatios= '" & gsIdKatios.Replace("'", "''") & "' " & sWhere & " group by Categoria FOR XML AUTO"

        oXML = oSQL.sql_SeleccionRegistros(sSQL, lError, sError)

        Return oXML
    End Function

    ''' <summary>
    ''' Returns the chart of accounts for gsIdKatios as a four-level tree. The attributes it creates
    ''' define the shape that both merge passes rely on.
    ''' </summary>
    Public Function get_Cuentas_PUCBalance(ByVal sTipoClase As String) As XmlDocument
        Dim lerror As Long
        Dim oSQL As New GSQL(gsConexion)
        Dim sSQL As String
        Dim oXML As New XmlDocument
        Dim sError As String
        Dim sWhere As String = ""


        ' Maps "1" to classes 1–3, "2" to classes 4–5 and "3" to classes 8–9. Any other value
        ' leaves the class unfiltered and returns the whole chart.
        Select Case sTipoClase.Trim
            Case "1"
                sWhere = "AND Clase IN ('1','2','3') "
            Case "2"
                sWhere = "AND Clase IN ('4','5') "
            Case "3"
                sWhere = "AND Clase IN ('8','9') "

        End Select

        ' In FOR XML EXPLICIT, Nivel is the tag and pre is the parent tag. Column names like
        ' [Grupo!2!Codigo] set the element, level and attribute. CodCompleto joins the trimmed
        ' codes; for example, clase "1", grupo "2", cuenta "34" and subcuenta "56" give "123456".
        sSQL = "Select Nivel as tag, pre as parent, Clase as [Clase!1!Codigo], Descripcion as [Clase!1!Nombre], "
        sSQL = sSQL & " rtrim(clase)  as [Clase!1!CodCompleto], Nombre1  as [Clase!1!Nombre1] , Nombre2  as [Clase!1!Nombre2] ,Grupo as [Grupo!2!Codigo], Descripcion as [Grupo!2!Nombre], "
        sSQL = sSQL & " rtrim(clase) +rtrim(grupo) as [Grupo!2!CodCompleto], Nombre1 as [Grupo!2!Nombre1], Nombre2 as [Grupo!2!Nombre2], Cuenta as [Cuenta!3!Codigo], "
        sSQL = sSQL & " rtrim(clase) +rtrim(grupo) + rtrim(cuenta) as [Cuenta!3!CodCompleto], Nombre1 as [Cuenta!3!Nombre1], Nombre2 as [Cuenta!3!Nombre2],"
        sSQL = sSQL & " Descripcion as [Cuenta!3!Nombre], '-1' as [SubCuenta!4!band],SubCuenta as [SubCuenta!4!Codigo], "
        sSQL = sSQL & " rtrim(clase) +rtrim(grupo) + rtrim(cuenta) + + "
        sSQL = sSQL & " rtrim(subcuenta) as [SubCuenta!4!CodCompleto],Nombre1 as [SubCuenta!4!Nombre1], Nombre2 as [SubCuenta!4!Nombre2], Descripcion as [SubCuenta!4!Nombre], "
        ' These zero-valued attributes must exist on every SubCuenta, because the merge code
        ' assigns .Value on them rather than creating them.
        sSQL = sSQL & " 0 AS [SubCuenta!4!Saldo], 0 AS [SubCuenta!4!SaldoM0], 0 AS [SubCuenta!4!SaldoM1], 0 AS [SubCuenta!4!SaldoM2], 0 AS [SubCuenta!4!SaldoM3], 0 AS [SubCuenta!4!SaldoM4], 0 AS [SubCuenta!4!SaldoM5], 0 AS [SubCuenta!4!SaldoM6], 0 AS [SubCuenta!4!SaldoM7], 0 AS [SubCuenta!4!SaldoM8], 0 AS [SubCuenta!4!SaldoM9], 0 AS [SubCuenta!4!SaldoM10], 0 AS [SubCuenta!4!SaldoM11] "
        ' The ORDER BY places each row directly after its parent, which EXPLICIT mode needs to
        ' nest elements correctly.
        sSQL = sSQL & " from PUC1 where Nombre = '" & gsIdKatios.Replace("'", "''") & "' " & sWhere & " order by clase, grupo, cuenta, Nivel for xml EXPLICIT"


        oXML = oSQL.sql_SeleccionRegistros(sSQL, lerror, sError)

        Return oXML
    End Function

    ''' <summary>
    ''' Calls SP_GETDETCUENTAS through a parameterised command, using Idkatios and the search text.
    ''' </summary>
    Public Function getDetalleCuenta(ByVal sBusqueda As String) As XmlDocument
        Dim lError As Long
        Dim oSQL As New GSQL(gsConexion)

        Dim oCMD As SqlClient.SqlCommand
        Dim prmParametro As New SqlClient.SqlParameter
        Dim oXMLClase As XmlDocument
        Dim sError As String
        Dim lNumLineas As Long

        oCMD = oSQL.crearComando(lError, sError)
        ' If no command can be created, the connection is closed and Nothing is returned before
        ' any parameter is added.
        If oCMD Is Nothing Then
            oSQL.closeConnection()
            getDetalleCuenta = Nothing
            Exit Function
        End If

        oCMD.CommandType = CommandType.StoredProcedure
        oCMD.CommandText = "SP_GETDETCUENTAS"

        prmParametro = oCMD.Parameters.Add("@IDKatios", SqlDbType.VarChar)
        prmParametro.Value = Idkatios


        ' @Nombre receives sBusqueda unchanged in both branches.
        prmParametro = oCMD.Parameters.Add("@Nombre", SqlDbType.VarChar)
        If IsNumeric(sBusqueda) Then
            prmParametro.Value = sBusqueda
        Else
            prmParametro.Value = sBusqueda
        End If

        ' A numeric search is also sent as @Cuenta, while text sends -1. For example, "4105" gives
        ' @Cuenta 4105, and "caja" gives -1.
        prmParametro = oCMD.Parameters.Add("@Cuenta", SqlDbType.Int)
        If IsNumeric(sBusqueda) Then
            prmParametro.Value = sBusqueda
        Else
            prmParametro.Value = -1
        End If

        oXMLClase = New XmlDocument()

        oXMLClase = oSQL.sql_SeleccionRegistrosXMLExplicit(oCMD, lError, sError, False)

        Return oXMLClase

    End Function

    ''' <summary>
    ''' Inserts one office row from an XML fragment whose RESPUESTA root has one child element per
    ''' column. It reports the outcome as a RESPUESTA/ERROR document.
    ''' </summary>
    Function addOficinas(ByVal sOficinas As String) As XmlDocument
        Dim lerror As Long
        Dim sSQL As String
        Dim sError As String
        Dim oXML2 As XmlDocument = New XmlDocument()
        Dim sEmp As String
        Dim oSQL As GSQL
        Dim oXML As New XmlDocument
        ' No Try surrounds this method, so malformed XML, or a missing child element that makes
        ' SelectSingleNode return Nothing, throws to the caller.
        oXML.LoadXml(sOficinas)

        sEmp = getEmpresaBDat()
        oSQL = New GSQL(sEmp)
        sSQL = "INSERT INTO oficinas (ofcodigo, IdKatios, OFUbicacion, OFNDocGerente, OFTDocGerente,OFTelefono,OFNombre,OFDireccion,Nivel1, Nivel2, Nivel3,OFEstado) VALUES ("
        sSQL = sSQL & "'" & oXML.SelectSingleNode("/RESPUESTA/OFCodigo").InnerText.Replace("'", "''") & "',"
        ' The office is always tied to the Idkatios held by the class, not to a value taken from
        ' the input XML.
        sSQL = sSQL & "'" & Idkatios.Replace("'", "''") & "',"
        sSQL = sSQL & "'" & oXML.SelectSingleNode("/RESPUESTA/OFUbicacion").InnerText.Replace("'", "''") & "',"
        sSQL = sSQL & "'" & oXML.SelectSingleNode("/RESPUESTA/OFNDocGerente").InnerText.Replace("'", "''") & "',"
        sSQL = sSQL & "'" & oXML.SelectSingleNode("/RESPUESTA/OFTDocGerente").InnerText.Replace("'", "''") & "',"
        sSQL = sSQL & "'" & oXML.SelectSingleNode("/RESPUESTA/OFTelefono").InnerText.Replace("'", "''") & "',"
        sSQL = sSQL & "'" & oXML.SelectSingleNode("/RESPUESTA/OFNombre").InnerText.Replace("'", "''") & "',"
        sSQL = sSQL & "'" & oXML.SelectSingleNode("/RESPUESTA/OFDireccion").InnerText.Replace("'", "''") & "',"
        sSQL = sSQL & "'" & oXML.SelectSingleNode("/RESPUESTA/Nivel1").InnerText.Replace("'", "''") & "',"
        sSQL = sSQL & "'" & oXML.SelectSingleNode("/RESPUESTA/Nivel2").InnerText.Replace("'", "''") & "',"
        sSQL = sSQL & "'" & oXML.SelectSingleNode("/RESPUESTA/Nivel3").InnerText.Replace("'", "''") & "',"
        sSQL = sSQL & "'" & oXML.SelectSingleNode("/RESPUESTA/OFEstado").InnerText.Replace("'", "''") & "')"
        ' On success, ERROR is 0. Otherwise it carries lerror and the message that the insert
        ' returned.
        If oSQL.SQL_EjecutaSentencia(sSQL, lerror, sError) = True Then
            Dim oXMLResp As XmlDocument = New XmlDocument()
            oXMLResp.LoadXml("<RESPUESTA><ERROR>0</ERROR></RESPUESTA>")
            Return oXMLResp
        Else
            Dim xml As XmlDocument = New XmlDocument()
            ' SecurityElement.Escape turns characters such as < and & in the message into
            ' entities, so LoadXml can parse the reply.
            xml.LoadXml("<RESPUESTA><ERROR>" & lerror & "</ERROR><DESCRIPCION>" & System.Security.SecurityElement.Escape(sError) & "</DESCRIPCION></RESPUESTA>")
            Return xml
        End If
    End Function

    ''' <summary>
    ''' Lists the offices of Idkatios ordered by name, returning raw level codes as codNivel1–3 and
    ''' their ClaEmpresas descriptions as Nivel1–3. addOficinas, by contrast, expects codes under
    ''' Nivel1–3.
    ''' </summary>
    Function getOficinas() As XmlDocument
        Dim lerror As Long
        Dim sSQL As String
        Dim sError As String
        Dim oSQL As GSQL
        Dim sEmp As String = getEmpresaBDat()
        oSQL = New GSQL(sEmp)
        Dim xml As New XmlDocument()
        ' ISNULL gives every column a value, so each attribute appears even when the stored value
        ' is null; OFEstado defaults to 1.
        sSQL = "SELECT ISNULL(OFCodigo,'') as OFCodigo, ISNULL(Oficinas.IdKatios ,'') as IdKatios ,ISNULL(OFUbicacion ,'') as OFUbicacion, "
        sSQL = sSQL & " ISNULL(OFTDocGerente  ,'') as OFTDocGerente, "
        sSQL = sSQL & " ISNULL(OFNDocGerente ,'') as OFNDocGerente,ISNULL(OFTelefono ,'') as OFTelefono, "
        sSQL = sSQL & " ISNULL(OFNombre ,'') as OFNombre,ISNULL(OFDireccion ,'') as OFDireccion, "
        sSQL = sSQL & " ISNULL(Personas.Nombres, '') as NombresGerente, "
        sSQL = sSQL & " ISNULL(Oficinas.Nivel1, '') as codNivel1, "
        sSQL = sSQL & " ISNULL(Oficinas.Nivel2, '') as codNivel2, "
        sSQL = sSQL & " ISNULL(Oficinas.Nivel3, '') as codNivel3, "
        ' A level-1 description is the ClaEmpresas row whose Nivel2 and Nivel3 cast to 0. Level 2
        ' requires Nivel3 to be 0, and level 3 requires Nivel3 to be non-zero.
        sSQL = sSQL & " ISNULL((SELECT Descripcion FROM ClaEmpresas WHERE Nivel1 = Oficinas.Nivel1 AND IdKatios= Oficinas.IdKatios AND CAST(Nivel2 AS INT)='0' AND CAST(Nivel3 AS INT) ='0' ), '')AS Nivel1, "
        sSQL = sSQL & " ISNULL((SELECT Descripcion FROM ClaEmpresas WHERE Nivel1 = Oficinas.Nivel1 AND IdKatios= Oficinas.IdKatios AND Nivel2=Oficinas.Nivel2  AND CAST(Nivel3 AS INT) ='0' ),'') AS Nivel2,"
        sSQL = sSQL & " ISNULL((SELECT Descripcion FROM ClaEmpresas WHERE Nivel1 = Oficinas.Nivel1 AND IdKatios= Oficinas.IdKatios AND Nivel2=Oficinas.Nivel2 AND Nivel3 =Oficinas.Nivel3  AND CAST(Nivel3 AS INT) <> '0' ),'')AS Nivel3,"
        sSQL = sSQL & " ISNULL(OFEstado, 1) as OFEstado "
        sSQL = sSQL & " FROM Oficinas "
        ' The LEFT JOIN keeps offices with no matching manager in Personas; their NombresGerente
        ' becomes an empty string.
        sSQL = sSQL & " LEFT JOIN Personas ON Oficinas.OFNDocGerente = Personas.NDoc  AND Oficinas.OFTDocGerente = Personas.TDoc AND Oficinas.IdKatios = Personas.IdKatios  "
        sSQL = sSQL & " WHERE Oficinas.idKatios = '" & Idkatios.Replace("'", "''") & "' ORDER BY OFNombre ASC "
        sSQL = sSQL & " FOR XML AUTO, TYPE "
        xml = oSQL.sql_SeleccionRegistrosXML(sSQL, lerror, sError)

        Return xml
    End Function
End Class
