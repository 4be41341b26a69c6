' Runs journal (Diario) queries and related lookups for the current IdLorrinix and returns each
' result as an XmlDocument. Some functions call stored procedures through a SqlCommand from
' GSQL.crearComando. The others build SQL text ending in FOR XML and run it through a GSQL select
' method. Every function creates its own GSQL on gsConexion and reads values such as gsIdLorrinix,
' gsUsuarioActual and Idkatios from outside the method. When llError is 0 the query result is
' returned; otherwise the reply is a RESPUESTA document carrying ERROR 10003, built inline or by
' Globales.ArmarRtaError. No function depends on another being called first.
Imports System.Xml
Imports System.Xml.XPath
Imports PrisaDex
Imports PrisaDex.FRNLorrinix
Imports System.Data.SqlClient
Imports ElraZo
Partial Public Class FRNKatios


    ''' <summary>
    ''' Lists journal entries between F1 and F2 through SP_GETDiarioContable. The "type-number"
    ''' strings for the active user, third party and commercial agent are each split into two
    ''' procedure parameters. The result XML from the procedure is returned unchanged.
    ''' </summary>
    Public Function empresa_ListaTrxs(ByVal F1 As Date, ByVal F2 As Date, Optional ByVal TP As String = "", Optional ByVal isEstado As String = "",
                                      Optional ByVal isCliente As String = "", Optional ByVal isCuenta As String = "",
                                      Optional ByVal isFlagFechaDia As String = "", Optional ByVal isDNombre_O_Consecutivos As String = "", Optional ByVal isSolicitud As String = "",
                                      Optional ByVal isCausal As String = "", Optional ByVal isUsuarioActivo As String = "", Optional ByVal isTercero As String = "", Optional ByVal isComercial As String = "", Optional ByVal isOficina As String = "") As XmlDocument
        Dim lxmlResp As New XmlDocument
        Dim lxmlTmp As New XmlDocument
        Dim lg As New GSQL(gsConexion)
        Dim lsTIPO, lsSQL As String
        Dim lsDoc_Cliente As String = ""
        Dim sqlComando As SqlCommand
        Dim sqlParameter As SqlParameter
        Dim lsMsgError As String
        Dim lsNumeroDocAgente As String = ""
        Dim lsTipoDocAgente As String = ""
        Dim lsNumeroDocTercero As String = ""
        Dim lsTipoDocTercero As String = ""
        Dim lsNumeroDocComercial As String = ""
        Dim lsTipoDocComercial As String = ""
        Dim lnSolicitud As Integer = 0
        Dim lnOficina As Integer
        Dim lnFlagFechaDia As Integer
        Dim llError As Long
        sqlParameter = New SqlParameter()
        Dim gl_ As Globales = Globales.GetInstance()
        Dim liCliente As String = isCliente
        Dim liDNombre_O_Consecutivos As String = isDNombre_O_Consecutivos
        Dim liSolicitud As String = isSolicitud
        ' When no command can be created, the connection is closed and Nothing is returned instead
        ' of an error document, so callers must test for Nothing before reading the reply.
        sqlComando = lg.crearComando(llError, lsMsgError)
        Dim liEstado As String = isEstado
        Dim liFlagFechaDia As String = isFlagFechaDia
        If sqlComando Is Nothing Then
            lg.closeConnection()
            Return Nothing
        End If
        ' Split("-") always yields at least one element, even for "", so the first test always
        ' passes and an empty input gives an empty type. "CC-12345" gives type "CC" and number
        ' "12345"; "CC" alone leaves the number ""; "CC-12-3" keeps "CC" and "12" and drops "3".
        ' Passing Nothing explicitly, instead of the "" default, throws a NullReferenceException
        ' here.
        If isUsuarioActivo.Split("-").Count > 0 Then
            lsTipoDocAgente = isUsuarioActivo.Split("-").GetValue(0).ToString
        End If
        If isUsuarioActivo.Split("-").Count > 1 Then
            lsDoc_Cliente = isUsuarioActivo.Split("-").GetValue(1).ToString
        End If
        ' The third party is sent to the procedure as @TdocCliente and @NdocCliente, not as the
        ' active user's fields.
        If isTercero.Split("-").Count > 0 Then
            lsTipoDocTercero = isTercero.Split("-").GetValue(0).ToString
        End If
        If isTercero.Split("-").Count > 1 Then
            lsNumeroDocTercero = isTercero.Split("-").GetValue(1).ToString
        End If
        If isComercial.Split("-").Count > 0 Then
            lsTipoDocComercial = isComercial.Split("-").GetValue(0).ToString
        End If
        If isComercial.Split("-").Count > 1 Then
            lsNumeroDocComercial = isComercial.Split("-").GetValue(1).ToString
        End If
        ' A non-numeric or empty office leaves lnOficina at 0. CInt rounds, so "3.7" becomes 4 and
        ' "2.5" becomes 2 (round half to even). A numeric text beyond the Integer range, such as
        ' "99999999999", passes IsNumeric but makes CInt throw an OverflowException.
        If IsNumeric(isOficina) Then
            lnOficina = CInt(isOficina)
        End If
        ' The command is cleared and set up as a stored procedure before any parameter is added,
        ' so only the parameters added below reach the procedure.
        sqlComando.Parameters.Clear()
        sqlComando.CommandType = CommandType.StoredProcedure
        sqlComando.CommandText = "SP_GETDiarioContable"

        sqlParameter = sqlComando.Parameters.Add("@IdLorrinix ", SqlDbType.VarChar)
        sqlParameter.Value = gsIdLorrinix
        sqlParameter = sqlComando.Parameters.Add("@Cuenta", SqlDbType.VarChar)
        If isCuenta = "" Then
            sqlParameter.Value = ""
        Else
            sqlParameter.Value = isCuenta
        End If
        sqlParameter = sqlComando.Parameters.Add("@FechaI", SqlDbType.Date)
        sqlParameter.Value = F1
        sqlParameter = sqlComando.Parameters.Add("@FechaF", SqlDbType.Date)
        sqlParameter.Value = F2
        sqlParameter = sqlComando.Parameters.Add("@TP", SqlDbType.VarChar)
        sqlParameter.Value = TP
        sqlParameter = sqlComando.Parameters.Add("@Estado", SqlDbType.VarChar)
        sqlParameter.Value = liEstado
        ' A Value of Nothing (not DBNull.Value) makes ADO.NET leave the parameter out of the call,
        ' so an empty loan consecutive lets the procedure use its own default. An empty account,
        ' by contrast, is sent as an empty string.
        sqlParameter = sqlComando.Parameters.Add("@CtivoPrestamo", SqlDbType.VarChar)
        If liDNombre_O_Consecutivos = "" Then
            sqlParameter.Value = Nothing
        Else
            sqlParameter.Value = liDNombre_O_Consecutivos
        End If
        sqlParameter = sqlComando.Parameters.Add("@NdocCliente", SqlDbType.VarChar)
        sqlParameter.Value = lsNumeroDocTercero

        sqlParameter = sqlComando.Parameters.Add("@TdocCliente", SqlDbType.VarChar)

        sqlParameter.Value = lsTipoDocTercero

        sqlParameter = sqlComando.Parameters.Add("@NdocUsuarioActivo", SqlDbType.VarChar)
        sqlParameter.Value = lsDoc_Cliente
        sqlParameter = sqlComando.Parameters.Add("@TdocUsuarioActivo", SqlDbType.VarChar)
        sqlParameter.Value = lsTipoDocAgente
        sqlParameter = sqlComando.Parameters.Add("@NdocComercial", SqlDbType.VarChar)
        sqlParameter.Value = lsNumeroDocComercial

        sqlParameter = sqlComando.Parameters.Add("@TdocComercial", SqlDbType.VarChar)
        sqlParameter.Value = lsTipoDocComercial
        ' The Integer office goes into a VarChar parameter and is sent as text, so 12 goes as "12"
        ' and an unparsable office goes as "0".
        sqlParameter = sqlComando.Parameters.Add("@Oficina", SqlDbType.VarChar)
        sqlParameter.Value = lnOficina
        Dim lxml1 As New XmlDocument
        ' Success is judged only by llError after this call. A nonzero value discards lxml1 and
        ' builds the error document instead.
        lxml1 = lg.sql_SeleccionRegistrosXMLExplicit(sqlComando, llError, lsMsgError, False)
        If llError = 0 Then
            Return lxml1
        Else
            ' The description is llError and lsMsgError joined with no separator, e.g. 547 and
            ' "Conflict" give "547Conflict". The text is escaped before it goes into the markup,
            ' so characters such as < or & in the message are kept as text.
            lxmlResp.LoadXml("<RESPUESTA>" & "<ERROR>10003</ERROR>" & "<DESCRIPCION>" & System.Security.SecurityElement.Escape(llError & lsMsgError) & "</DESCRIPCION></RESPUESTA>")
            Return lxmlResp
        End If
    End Function
    Public Function empresa_ListaTrxsV3(ByVal F1 As Date, ByVal F2 As Date, Optional ByVal TP As String = "", Optional ByVal isEstado As String = "",
                                      Optional ByVal isCliente As String = "", Optional ByVal isCuenta As String = "",
                                      Optional ByVal isFlagFechaDia As String = "", Optional ByVal isDNombre_O_Consecutivos As String = "", Optional ByVal isSolicitud As String = "",
                                      Optional ByVal isCausal As String = "", Optional ByVal isUsuarioActivo As String = "", Optional ByVal isTercero As String = "", Optional ByVal isComercial As String = "", Optional ByVal isOficina As String = "",
                                        Optional ByVal isCuentaGen As String = "", Optional ByVal isEsPadre As String = "") As XmlDocument
        Dim lxmlResp As New XmlDocument
        Dim lxmlTmp As New XmlDocument
        Dim lg As New GSQL(gsConexion)
        Dim lsTIPO, lsSQL As String
        Dim lsDoc_Cliente As String = ""
        Dim sqlComando As SqlCommand
        Dim xpathNav As XPathNavigator
        Dim xpathNodIter As XPathNodeIterator
        Dim xpathExp, xpathExp2 As XPathExpression
        Dim lsMsgError As String
        Dim sr As System.IO.StringReader
        Dim xpathDoc As XPathDocument
        Dim lsNumeroDocAgente As String = ""
        Dim lsTipoDocAgente As String = ""
        Dim lsNumeroDocTercero As String = ""
        Dim lsTipoDocTercero As String = ""
        Dim lsNumeroDocComercial As String = ""
        Dim lsTipoDocComercial As String = ""
        Dim lnSolicitud As Integer = 0
        Dim lnOficina As Integer
        Dim lnFlagFechaDia As Integer
        Dim llError As Long
        Dim lxml1, lxml2, lxml3 As New Xml.XmlDocument
        Dim lobject As Object
        lxml2 = New XmlDocument
        Dim sqlParameter = New SqlParameter()
        Dim gl_ As Globales = Globales.GetInstance()
        Dim liCliente As String = isCliente
        Dim liDNombre_O_Consecutivos As String = isDNombre_O_Consecutivos
        Dim liSolicitud As String = isSolicitud
        sqlComando = lg.crearComando(llError, lsMsgError)
        Dim liEstado As String = isEstado
        Dim liFlagFechaDia As String = isFlagFechaDia
        If sqlComando Is Nothing Then
            lg.closeConnection()
            Return Nothing
        End If
        If isUsuarioActivo.Split("-").Count > 0 Then
            lsTipoDocAgente = isUsuarioActivo.Split("-").GetValue(0).ToString
        End If
        If isUsuarioActivo.Split("-").Count > 1 Then
            lsDoc_Cliente = isUsuarioActivo.Split("-").GetValue(1).ToString
        End If
        If isTercero.Split("-").Count > 0 Then
            lsTipoDocTercero = isTercero.Split("-").GetValue(0).ToString
        End If
        If isTercero.Split("-").Count > 1 Then
            lsNumeroDocTercero = isTercero.Split("-").GetValue(1).ToString
        End If
        If isComercial.Split("-").Count > 0 Then
            lsTipoDocComercial = isComercial.Split("-").GetValue(0).ToString
        End If
        If isComercial.Split("-").Count > 1 Then
            lsNumeroDocComercial = isComercial.Split("-").GetValue(1).ToString
        End If
        ' As in empresa_ListaTrxs, a non-numeric office is sent as 0, and an out-of-range number
        ' throws during CInt.
        If IsNumeric(isOficina) Then
            lnOficina = CInt(isOficina)
        End If
        sqlComando.Parameters.Clear()
        sqlComando.CommandType = CommandType.StoredProcedure
        sqlComando.CommandText = "SP_GETDiarioContableV4"

        sqlParameter = sqlComando.Parameters.Add("@IdLorrinix ", SqlDbType.VarChar)
        sqlParameter.Value = gsIdLorrinix
        sqlParameter = sqlComando.Parameters.Add("@Cuenta", SqlDbType.VarChar)
        If isCuenta = "" Then
            sqlParameter.Value = ""
        Else
            sqlParameter.Value = isCuenta
        End If
        sqlParameter = sqlComando.Parameters.Add("@FechaI", SqlDbType.Date)
        sqlParameter.Value = F1
        sqlParameter = sqlComando.Parameters.Add("@FechaF", SqlDbType.Date)
        sqlParameter.Value = F2
        ' Here @CtivoPrestamo is added before @TP and @Estado. SqlCommand binds stored-procedure
        ' parameters by name, so this order does not change the call.
        sqlParameter = sqlComando.Parameters.Add("@CtivoPrestamo", SqlDbType.VarChar)
        If liDNombre_O_Consecutivos = "" Then
            sqlParameter.Value = Nothing
        Else
            sqlParameter.Value = liDNombre_O_Consecutivos
        End If
        sqlParameter = sqlComando.Parameters.Add("@TP", SqlDbType.VarChar)
        sqlParameter.Value = TP
        sqlParameter = sqlComando.Parameters.Add("@Estado", SqlDbType.VarChar)
        sqlParameter.Value = liEstado
        sqlParameter = sqlComando.Parameters.Add("@NdocCliente", SqlDbType.VarChar)
        sqlParameter.Value = lsNumeroDocTercero

        sqlParameter = sqlComando.Parameters.Add("@TdocCliente", SqlDbType.VarChar)

        sqlParameter.Value = lsTipoDocTercero

        sqlParameter = sqlComando.Parameters.Add("@NdocUsuarioActivo", SqlDbType.VarChar)
        sqlParameter.Value = lsDoc_Cliente
        sqlParameter = sqlComando.Parameters.Add("@TdocUsuarioActivo", SqlDbType.VarChar)
        sqlParameter.Value = lsTipoDocAgente
        sqlParameter = sqlComando.Parameters.Add("@NdocComercial", SqlDbType.VarChar)
        sqlParameter.Value = lsNumeroDocComercial

        sqlParameter = sqlComando.Parameters.Add("@TdocComercial", SqlDbType.VarChar)
        sqlParameter.Value = lsTipoDocComercial
        sqlParameter = sqlComando.Parameters.Add("@Oficina", SqlDbType.VarChar)
        sqlParameter.Value = lnOficina
        ' isCuentaGen and isEsPadre are passed through as given, including as empty strings, with
        ' no Nothing substitution.
        sqlParameter = sqlComando.Parameters.Add("@CuentaGen", SqlDbType.VarChar)
        sqlParameter.Value = isCuentaGen
        sqlParameter = sqlComando.Parameters.Add("@EsPadre", SqlDbType.VarChar)
        sqlParameter.Value = isEsPadre

        lxml2 = lg.sql_SeleccionRegistrosXMLExplicit(sqlComando, llError, lsMsgError, False)
        If llError = 0 Then
            If llError = 0 Then
                lxml3 = New Xml.XmlDocument
                ' The reply is serialised and re-read into an XPathDocument so that a compiled
                ' XPath expression with a sort key can be run over it.
                sr = New System.IO.StringReader(lxml2.OuterXml)
                xpathDoc = New XPathDocument(sr)
                xpathNav = xpathDoc.CreateNavigator
                ' The path starts at the document root, so only Diario elements that are direct
                ' children of a RESPUESTA root are kept. Any other child of RESPUESTA is not
                ' copied into the rebuilt reply, and a reply with a different root gives an empty
                ' RESPUESTA.
                xpathExp = xpathNav.Compile("RESPUESTA/Diario")
                xpathExp2 = xpathNav.Compile("@IdDiario")
                ' Diario nodes are ordered by their IdDiario attribute through KTSCompareVal.
                ' The order of the reply is therefore whatever that comparer defines, not the
                ' order the procedure returned.
                xpathExp.AddSort(xpathExp2, New KTSCompareVal)
                xpathNodIter = xpathNav.Select(xpathExp)
                xpathNodIter = xpathNav.Select(xpathExp)
                Dim xmlContabilizacion As String = "<RESPUESTA>"

                ' Cargamos en un XMLDocument, cada nodo del XPathNodeIterator
                lxml3 = New XmlDocument
                ' Each item is an XPathNavigator read through the late-bound Object, so OuterXML
                ' resolves to its OuterXml property at run time. Each item's markup is appended in
                ' the sorted order.
                For Each lobject In xpathNodIter
                    xmlContabilizacion = xmlContabilizacion + lobject.OuterXML
                Next
                xmlContabilizacion = xmlContabilizacion & "</RESPUESTA>"
                ' With no matching nodes the text is "<RESPUESTA></RESPUESTA>", which still loads
                ' as a valid, empty document.
                lxml3.LoadXml(xmlContabilizacion)
                Return lxml3
            End If
        Else
            ' The error document is only stored here. The method returns it through the final
            ' Return below, which is reached only on this path, since success returns inside the
            ' block.
            lxmlResp.LoadXml("<RESPUESTA>" & "<ERROR>10003</ERROR>" & "<DESCRIPCION>" & System.Security.SecurityElement.Escape(llError & lsMsgError) & "</DESCRIPCION></RESPUESTA>")
        End If
        Return lxmlResp

    End Function
    ''' <summary>
    ''' Free-text search over the journal through SP_GETBusquedaAvanzadaDiarioV3. The procedure
    ''' receives iTipoEjecucion as an integer and decides how sValorBusqueda is matched within F1 to
    ''' F2.
    ''' </summary>
    Public Function empresa_ListaTrxsBusquedaAvanzadaV3(iTipoEjecucion As Integer, ByVal F1 As Date, ByVal F2 As Date,
                                                        sValorBusqueda As String) As XmlDocument
        Dim lxmlResp As New XmlDocument
        Dim lxmlTmp As New XmlDocument
        Dim lg As New GSQL(gsConexion)
        Dim lsTIPO, lsSQL As String
        Dim sqlComando As SqlCommand
        Dim lsMsgError As String
        Dim llError As Long
        Dim lxml1 As New Xml.XmlDocument
        Dim sqlParameter = New SqlParameter()
        Dim gl_ As Globales = Globales.GetInstance()
        sqlComando = lg.crearComando(llError, lsMsgError)
        If sqlComando Is Nothing Then
            lg.closeConnection()
            Return Nothing
        End If
        ' Same order as the other procedure calls: clear, set the type and name, then add
        ' parameters. The parameter names must match the procedure's declared names, because
        ' binding is by name.
        sqlComando.Parameters.Clear()
        sqlComando.CommandType = CommandType.StoredProcedure
        sqlComando.CommandText = "SP_GETBusquedaAvanzadaDiarioV3"

        sqlParameter = sqlComando.Parameters.Add("@IdLorrinix ", SqlDbType.VarChar)
        sqlParameter.Value = gsIdLorrinix


        sqlParameter = sqlComando.Parameters.Add("@TipoEjecucion", SqlDbType.Int)
        sqlParameter.Value = iTipoEjecucion


        sqlParameter = sqlComando.Parameters.Add("@FechaI", SqlDbType.Date)
        sqlParameter.Value = F1

        sqlParameter = sqlComando.Parameters.Add("@FechaF", SqlDbType.Date)
        sqlParameter.Value = F2

        sqlParameter = sqlComando.Parameters.Add("@ValorBusqueda", SqlDbType.VarChar)
        sqlParameter.Value = sValorBusqueda

        lxml1 = New XmlDocument
        lxml1 = lg.sql_SeleccionRegistrosXMLExplicit(sqlComando, llError, lsMsgError, False)
        If llError = 0 Then
            Return lxml1
        Else
            lxmlResp.LoadXml("<RESPUESTA>" & "<ERROR>10003</ERROR>" & "<DESCRIPCION>" & System.Security.SecurityElement.Escape(llError & lsMsgError) & "</DESCRIPCION></RESPUESTA>")
            Return lxmlResp
        End If

    End Function

    ''' <summary>
    ''' Selects journal rows by a SQL text chosen from Indice. Case 0 covers the full history, case
    ''' 1 the current month, and case 2 the 20 newest rows for a transaction reference or for the
    ''' current user. Any other Indice leaves lsTerm unassigned before it is passed to
    ''' sql_SeleccionRegistrosXML.
    ''' </summary>
    Public Function empresa_Diario(ByVal Indice As Integer, Optional ByVal IdTrxs As String = "") As XmlDocument
        Dim fecha As Date
        Dim lsFecha As String
        Dim llError As Long
        Dim gl_ As Globales = Globales.GetInstance()
        Dim lsMsg, lsTerm As String
        Dim lxmlRes As XmlDocument = New XmlDocument
        Dim lxml1 As XmlDocument
        Dim lg As GSQL = New GSQL(gsConexion)
        fecha = Now
        ' Month and year come from the server's local clock, with no zero padding. For the third
        ' month this gives the year followed by "/3/01", which is then compared as a date literal
        ' in case 1.
        lsFecha = fecha.Year & "/" & fecha.Month & "/01"

        Select Case Indice
            Case 0
                lsTerm = ""
                lsTerm = lsTerm & " SELECT   Diario.IdDiario, Diario.FechaEfectiva, Diario.FechaDia, diario.IdUsuario, diario.Idtrx, TRX.Descripcion, Diario.Cuenta, " & _
                                        " Cuentas.Nombre AS NombreCuenta, Diario.Valor, Diario.Nombre, Diario.Memo, " & _
                                        " Diario.Dato1, diario.Dato2, TRX.IdTrx AS trxidtrx, Diario.IdTrxEstado   " & _
                                        " FROM         Diario INNER JOIN " & _
                       " TRX ON Diario.IdTrx = TRX.IdTrx  and Diario.IdLorrinix = TRX.IdLorrinix  INNER JOIN " & _
                                        " Cuentas ON Diario.Cuenta = Cuentas.IdCuenta and Diario.IdLorrinix = Cuentas.IdLorrinix "
                ' A fixed lower bound on FechaEfectiva, so this case returns the whole history of
                ' the IdLorrinix, newest IdDiario first.
                lsTerm = lsTerm & " WHERE     (Diario.FechaEfectiva >= '" & "2009/01/01" & "' AND Diario.IdLorrinix = '" & gsIdLorrinix & "')  "
                ' FOR XML RAW turns each row into a row element whose columns are attributes, and
                ' leaves out columns that are NULL. TYPE returns the result as the xml data type.
                lsTerm = lsTerm & " ORDER BY Diario.IdDiario DESC for xml raw, type "

            Case 1
                lsTerm = ""
                lsTerm = lsTerm & " SELECT Diario.IdDiario, Diario.FechaEfectiva, Diario.FechaDia, diario.IdUsuario, diario.Idtrx, TRX.Descripcion, Diario.Cuenta, " & _
                                        " Cuentas.Nombre AS NombreCuenta, Diario.Valor, Diario.Nombre, Diario.Memo, " & _
                                        " Diario.Dato1, diario.Dato2, TRX.IdTrx AS trxidtrx, Diario.IdTrxEstado, Diario.Categoria   " & _
                                        " FROM         Diario INNER JOIN " & _
                       " TRX ON Diario.IdTrx = TRX.IdTrx  and Diario.IdLorrinix = TRX.IdLorrinix  INNER JOIN " & _
                                        " Cuentas ON Diario.Cuenta = Cuentas.IdCuenta "
                ' Like case 0, this also requires the account row in Cuentas to belong to the
                ' same IdLorrinix. Only entries from the first of the current month onward are
                ' included.
                lsTerm = lsTerm & " WHERE     (Diario.FechaEfectiva >= '" & lsFecha & "' AND Diario.IdLorrinix = '" & gsIdLorrinix & "') AND (Cuentas.IdLorrinix = '" & gsIdLorrinix & "') "
                lsTerm = lsTerm & " ORDER BY Diario.IdDiario DESC for xml raw, type "
            ' TOP 20 is applied after ORDER BY IdDiario DESC, so both branches return the 20
            ' highest IdDiario values. This case also returns Diario.IdLorrinix and Diario.Tasa.
            Case 2
                If IdTrxs <> "" Then
                    lsTerm = ""
                    lsTerm = lsTerm & " SELECT top 20 Diario.IdLorrinix,Diario.IdDiario, Diario.FechaEfectiva, Diario.FechaDia, diario.IdUsuario, diario.Idtrx, TRX.Descripcion, Diario.Cuenta, " & _
                                                " Cuentas.Nombre AS NombreCuenta, Diario.Valor, Diario.Nombre, Diario.Memo, " & _
                                                " Diario.Dato1, diario.Dato2, TRX.IdTrx AS trxidtrx, Diario.IdTrxEstado, Diario.Categoria, Diario.Tasa   " & _
                                                " FROM         Diario INNER JOIN " & _
                                " TRX ON Diario.IdTrx = TRX.IdTrx  and Diario.IdLorrinix = TRX.IdLorrinix  INNER JOIN " & _
                                                " Cuentas ON Diario.Cuenta = Cuentas.IdCuenta and Diario.IdLorrinix = Cuentas.IdLorrinix "
                    ' Replace doubles each single quote so the reference stays inside its SQL
                    ' literal; "a'b" is written as 'a''b'. Rows are matched on Diario.ref2, not on
                    ' IdTrx.
                    lsTerm = lsTerm & " WHERE     (Diario.ref2 = '" & Replace(IdTrxs, "'", "''") & "' AND Diario.IdLorrinix = '" & gsIdLorrinix & "')  "
                    lsTerm = lsTerm & " ORDER BY Diario.IdDiario DESC for xml raw, type "
                Else
                    lsTerm = ""
                    lsTerm = lsTerm & " SELECT top 20 Diario.IdLorrinix,Diario.IdDiario, Diario.FechaEfectiva, Diario.FechaDia, diario.IdUsuario, diario.Idtrx, TRX.Descripcion, Diario.Cuenta, " & _
                                                " Cuentas.Nombre AS NombreCuenta, Diario.Valor, Diario.Nombre, Diario.Memo, " & _
                                                " Diario.Dato1, diario.Dato2, TRX.IdTrx AS trxidtrx, Diario.IdTrxEstado, Diario.Categoria, Diario.Tasa   " & _
                                                " FROM         Diario INNER JOIN " & _
                                " TRX ON Diario.IdTrx = TRX.IdTrx  and Diario.IdLorrinix = TRX.IdLorrinix  INNER JOIN " & _
                                                " Cuentas ON Diario.Cuenta = Cuentas.IdCuenta and Diario.IdLorrinix = Cuentas.IdLorrinix "
                    ' Without IdTrxs, rows are those whose Diario.Nombre equals gsUsuarioActual,
                    ' quoted the same way.
                    lsTerm = lsTerm & " WHERE     (Diario.Nombre = '" & Replace(gsUsuarioActual, "'", "''") & "' AND Diario.IdLorrinix = '" & gsIdLorrinix & "')  "
                    lsTerm = lsTerm & " ORDER BY Diario.IdDiario DESC for xml raw, type "

                End If
        End Select
        lxml1 = lg.sql_SeleccionRegistrosXML(lsTerm, llError, lsMsg)
        If llError = 0 Then
            Return lxml1
        Else
            ' Error text is the number and message joined with no separator.
            ' Globales.ArmarRtaError builds the document around it.
            Return gl_.ArmarRtaError("10003", llError & lsMsg)
        End If
    End Function
    ''' <summary>
    ''' Reads connection lines from cuentaslinea. With both arguments empty it returns every line of
    ''' the IdLorrinix. With only an account name it returns the template rows linked to that
    ''' account. Otherwise it returns the lines that match both connection and account name.
    ''' </summary>
    Public Function empresa_DetalleConexion(ByVal isConexion As String, ByVal isNomCuenta As String) As XmlDocument
        Dim fecha As Date
        Dim lsFecha As String
        Dim llError As Long
        Dim gl_ As Globales = Globales.GetInstance()
        Dim lsMsg, lsTerm As String
        Dim procesos As String = ""
        Dim lxmlRes As XmlDocument = New XmlDocument
        Dim lxml1 As XmlDocument
        Dim lg As GSQL = New GSQL(gsConexion)
        Dim caso As Integer
        ' Leaving only the account name empty still lands in the last branch, which then matches
        ' only rows whose NomCuenta is an empty string.
        If isConexion = "" And isNomCuenta = "" Then
            caso = 0
        Else
            caso = 1
        End If

        Select Case caso
            Case 0
                ' lsTerm starts as Nothing, and VB's & treats Nothing as "", so the text begins
                ' cleanly.
                lsTerm = lsTerm & " SELECT  *, cuentaslinea.Numero as Referencia  " & _
                                        " FROM cuentaslinea "
                lsTerm = lsTerm & " where IdLorrinix='" & gsIdLorrinix & "'  order by IdNomConexion,Tipo for xml raw "
            Case 1
                If isConexion = "" And isNomCuenta <> "" Then
                    'caso1
                    lsTerm = lsTerm & "DECLARE @IdPlantilla AS VARCHAR(10) "
                    ' If several CuentasLinea rows share the Numero, the variable keeps the value
                    ' of one of them; if none match, it stays NULL. Assigning to VARCHAR(10)
                    ' truncates silently, so a list "1,22,333,44" (11 characters) becomes
                    ' "1,22,333,4".
                    lsTerm = lsTerm & "SELECT @IdPlantilla=IdPlantilla FROM CuentasLinea cli WITH(NOLOCK) WHERE cli.IdLorrinix = '" & gsIdLorrinix & "' AND cli.Numero='" & Replace(isNomCuenta, "'", "''") & "' "
                    lsTerm = lsTerm & "SELECT * "
                    lsTerm = lsTerm & "FROM TBLPlantillasI tbi WITH(NOLOCK) "
                    ' The stored list is expanded by SPLIT(',', @IdPlantilla) and matched against
                    ' IdPlantilla, limited to rows of IdProceso 'CUENTAS'.
                    lsTerm = lsTerm & "WHERE tbi.IdLorrinix = '" & gsIdLorrinix & "' AND tbi.IdProceso='CUENTAS' AND tbi.IdPlantilla in (SELECT VALUE FROM SPLIT(',',@IdPlantilla)) for xml raw "
                Else
                    'caso 2
                    lsTerm = lsTerm & " SELECT  * , cuentaslinea.Numero as Referencia"
                    lsTerm = lsTerm & " FROM cuentaslinea "
                    ' Both arguments are quote-doubled and must match exactly. Results are ordered
                    ' by Tipo only, since the connection is fixed.
                    lsTerm = lsTerm & " where IdLorrinix='" & gsIdLorrinix & "' and IdNomConexion = '" & Replace(isConexion, "'", "''") & "' and NomCuenta = '" & Replace(isNomCuenta, "'", "''") & "' order by Tipo for xml raw "
                End If
        End Select
        ' Unlike the other text queries, this one runs through sql_SeleccionRegistros, and its
        ' statements use FOR XML RAW without TYPE.
        lxml1 = lg.sql_SeleccionRegistros(lsTerm, llError, lsMsg)
        If llError = 0 Then
            Return lxml1
        Else
            Return gl_.ArmarRtaError("10003", llError & lsMsg)
        End If
    End Function

    ''' <summary>
    ''' Lists the transactions tied to a category: each TRX element inside the Trxs xml column of
    ''' CuentasXTipo is joined to the Trx table, returning IdTrx and Descripcion.
    ''' </summary>
    Public Function empresa_CuentasLineaXml(ByVal isCategoria As String) As XmlDocument
        Dim llError As Long
        Dim gl_ As Globales = Globales.GetInstance()
        Dim lsMsg, lsTerm As String
        Dim lxmlRes As XmlDocument = New XmlDocument
        Dim lxml As XmlDocument
        Dim lg As GSQL = New GSQL(gsConexion)
        lsTerm = ""
        ' Each @IdTrx is read as VARCHAR(20) and matched on the same IdLorrinix. An id with no Trx
        ' row is dropped by the inner join, and an id listed twice is returned twice. Trimming,
        ' with NULL mapped to '', makes Descripcion always present in each AUD element.
        lsTerm = lsTerm & " SELECT LTRIM(RTRIM(tr.IdTrx)) AS IdTrx, LTRIM(RTRIM(ISNULL(tr.Descripcion,''))) AS Descripcion" & _
                          " FROM CuentasXTipo cxt WITH(NOLOCK)" & _
                          " CROSS APPLY Trxs.nodes('/TRXS/TRX') as m(c)" & _
                          " INNER JOIN Trx tr WITH(NOLOCK) ON tr.IdLorrinix = cxt.IdLorrinix AND tr.IdTrx = c.value('@IdTrx','VARCHAR(20)')" & _
                          " WHERE cxt.IdLorrinix = '" & Idkatios & "' AND cxt.Tipo = '" & Replace(isCategoria, "'", "''") & "'" & _
                          " FOR XML RAW('AUD'), TYPE"
        lxml = lg.sql_SeleccionRegistrosXML(lsTerm, llError, lsMsg)

        If llError = 0 Then
            Return lxml
        Else
            Return gl_.ArmarRtaError("10003", llError & lsMsg)
        End If
    End Function

    ''' <summary>
    ''' Fetches the processes for a profile and type through SP_GETProcesosEmpresaV2Tbl. Success and
    ''' error are handled like the other procedure calls.
    ''' </summary>
    Public Function empresa_ProcesosV3(ByVal sPerfil As String, ByVal tipo As String) As XmlDocument
        Dim lxmlResp As New XmlDocument
        Dim lxmlTmp As New XmlDocument
        Dim lg As New GSQL(gsConexion)
        Dim lsTIPO As String
        Dim sqlComando As SqlCommand
        Dim lsMsgError As String
        Dim llError As Long
        Dim lxml1 As New Xml.XmlDocument
        Dim sqlParameter = New SqlParameter()
        Dim gl_ As Globales = Globales.GetInstance()
        sqlComando = lg.crearComando(llError, lsMsgError)
        If sqlComando Is Nothing Then
            lg.closeConnection()
            Return Nothing
        End If

        ' Unlike the journal listings, the parameters are not cleared first, so the command is
        ' used as crearComando returns it.
        sqlComando.CommandType = CommandType.StoredProcedure
        sqlComando.CommandText = "SP_GETProcesosEmpresaV2Tbl"

        sqlParameter = sqlComando.Parameters.Add("@IdLorrinix ", SqlDbType.VarChar)
        sqlParameter.Value = gsIdLorrinix
        sqlParameter = sqlComando.Parameters.Add("@NomPerfil ", SqlDbType.VarChar)
        sqlParameter.Value = sPerfil
        sqlParameter = sqlComando.Parameters.Add("@Tipo ", SqlDbType.VarChar)
        sqlParameter.Value = tipo


        lxml1 = New XmlDocument
        lxml1 = lg.sql_SeleccionRegistrosXMLExplicit(sqlComando, llError, lsMsgError, False)
        If llError = 0 Then
            Return lxml1
        Else
            lxmlResp.LoadXml("<RESPUESTA>" & "<ERROR>10003</ERROR>" & "<DESCRIPCION>" & System.Security.SecurityElement.Escape(llError & lsMsgError) & "</DESCRIPCION></RESPUESTA>")
            Return lxmlResp
        End If

    End Function
    Public Function empresa_ProcesosV2(ByVal tipo As String) As XmlDocument
        Dim lxmlResp As New XmlDocument
        Dim lxmlTmp As New XmlDocument
        Dim lg As New GSQL(gsConexion)
        Dim lsTIPO As String
        Dim sqlComando As SqlCommand
        Dim lsMsgError As String
        Dim llError As Long
        Dim lxml1 As New Xml.XmlDocument
        Dim sqlParameter = New SqlParameter()
        Dim gl_ As Globales = Globales.GetInstance()
        sqlComando = lg.crearComando(llError, lsMsgError)
        If sqlComando Is Nothing Then
            lg.closeConnection()
            Return Nothing
        End If

        sqlComando.CommandType = CommandType.StoredProcedure
        sqlComando.CommandText = "SP_GETProcesosEmpresa"

        sqlParameter = sqlComando.Parameters.Add("@IdLorrinix ", SqlDbType.VarChar)
        sqlParameter.Value = gsIdLorrinix
        sqlParameter = sqlComando.Parameters.Add("@Tipo ", SqlDbType.VarChar)
        sqlParameter.Value = tipo


        lxml1 = New XmlDocument
        lxml1 = lg.sql_SeleccionRegistrosXMLExplicit(sqlComando, llError, lsMsgError, False)
        If llError = 0 Then
            Return lxml1
        Else
            lxmlResp.LoadXml("<RESPUESTA>" & "<ERROR>10003</ERROR>" & "<DESCRIPCION>" & System.Security.SecurityElement.Escape(llError & lsMsgError) & "</DESCRIPCION></RESPUESTA>")
            Return lxmlResp
        End If

    End Function
End Class
