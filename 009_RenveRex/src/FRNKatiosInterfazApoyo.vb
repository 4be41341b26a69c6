' Runs four report stored procedures and writes each result set to a CSV file, writes rows to two
' log tables, and routes a template request to a builder chosen by a type code. The four report
' functions repeat the same steps with a different procedure name. They build a command from a
' fresh GSQL on gsConexion and bind gsIdKatios plus four values read from ixTotales. They read the
' XML result, turn the first row's attribute names into a header and each row's attribute values
' into a line, then pass the lines to ga_pt_escribirLineaExcelCVS. The log functions build INSERT
' text and return the Boolean from SQL_EjecutaSentencia. CargarPlantillaV7 only dispatches on
' tipo.
Imports System.Xml
Imports PrisaDex
Imports System.Data.SqlClient
Imports ElraZo

Partial Public Class FRNKatios

    ''' <summary>
    ''' Runs SP_INTERFAZCAUSALES and writes its rows to sNombre as CSV. Returns Nothing when no
    ''' command can be created or when lError is not 0 after the query, so callers cannot tell those two
    ''' cases apart.
    ''' </summary>
    Public Function interfazCausales(Codigo As String, ixTotales As XmlDocument, iTipoArchivo As Integer, xNodePlantilla As XmlNode, sNombre As String) As XmlDocument
        Dim xRespuesta As New XmlDocument
        Dim iLogError As Integer
        Dim oGSQL As GSQL = New GSQL(gsConexion)
        Dim xResultado As XmlDocument
        Dim oComando As SqlCommand
        Dim param As New SqlParameter
        Dim lError As Long
        Dim sError As String
        xResultado = New XmlDocument
        iLogError = 0

        ' If the command comes back as Nothing, the call ends here: the connection is closed and
        ' Nothing is returned, and lError and sError are never read.
        oComando = oGSQL.crearComando(lError, sError)
        If oComando Is Nothing Then
            oGSQL.closeConnection()
            Return Nothing
        Else
            oComando.Parameters.Clear()
            oComando.CommandType = CommandType.StoredProcedure
            oComando.CommandText = "SP_INTERFAZCAUSALES"
            ' Five VarChar parameters are bound in this order. ixTotales must contain
            ' /DATOS/FECHAI, FECHAF, CTIVOPRESTAMO and TIPOREPORTE; if one is missing,
            ' SelectSingleNode returns Nothing and reading InnerText throws a
            ' NullReferenceException that this method does not catch. The dates are passed as the
            ' text found there, with no parsing or format check.
            param = oComando.Parameters.Add("@IDKATIOS", SqlDbType.VarChar)
            param.Value = gsIdKatios

            param = oComando.Parameters.Add("@FECHAI", SqlDbType.VarChar)
            param.Value = ixTotales.SelectSingleNode("/DATOS/FECHAI").InnerText

            param = oComando.Parameters.Add("@FECHAF", SqlDbType.VarChar)
            param.Value = ixTotales.SelectSingleNode("/DATOS/FECHAF").InnerText

            param = oComando.Parameters.Add("@CTIVO", SqlDbType.VarChar)
            param.Value = ixTotales.SelectSingleNode("/DATOS/CTIVOPRESTAMO").InnerText

            param = oComando.Parameters.Add("@TIPO", SqlDbType.VarChar)
            param.Value = ixTotales.SelectSingleNode("/DATOS/TIPOREPORTE").InnerText

            ' The parsing below expects a RESPUESTA root with one C1 element per row and each
            ' column held as an attribute. The value of lError after this call decides between
            ' writing the CSV and returning Nothing.
            xResultado = oGSQL.sql_SeleccionRegistrosXMLExplicit(oComando, lError, sError, False)

            ' The code treats only lError = 0 as success. Any other value skips the CSV and returns
            ' Nothing.
            If lError = 0 Then
                Dim oEstruct As New List(Of String)
                Dim oListString As New List(Of [Object])
                Dim oListCabeceras As New List(Of [Object])
                Dim resultado As String = String.Empty
                Dim oNodo As XmlNode
                Dim oAttribute As XmlAttribute
                ' The header comes only from the attribute names of the first C1, so columns that
                ' appear only in later rows do not change it. _x0020_ is turned into a space
                ' before the remaining underscores are, so Fecha_x0020_Alta becomes Fecha Alta
                ' rather than Fecha x0020 Alta, and Saldo_Total becomes Saldo Total.
                If xResultado.SelectSingleNode("/RESPUESTA/C1[1]") IsNot Nothing Then
                    For Each oNodoAtributo As XmlAttribute In xResultado.SelectSingleNode("/RESPUESTA/C1[1]").Attributes
                        resultado += oNodoAtributo.Name.Replace("_x0020_", " ").Replace("_", " ") + ","
                        oEstruct.Add(oNodoAtributo.Name.Replace("_x0020_", " ").Replace("_", " "))
                    Next
                    resultado = resultado.TrimEnd(",")
                End If
                ' The header entry is added even when there is no C1 row. An empty result
                ' therefore still sends a list whose only entry is an empty string to the writer,
                ' and the success document is still returned.
                oListCabeceras.Add(resultado)
                oListString.Add(oEstruct)
                ' Each C1 row becomes one line, with its attribute values in document order.
                ' Commas inside a value are removed rather than quoted, so 1,234.50 is written as
                ' 1234.50, while oEstruct keeps the unaltered text.
                For Each oNodo In xResultado.SelectNodes("/RESPUESTA/C1")
                    resultado = String.Empty
                    If oNodo IsNot Nothing Then
                        oEstruct = New List(Of String)
                        For Each oAttribute In oNodo.Attributes
                            resultado += oAttribute.InnerText.Replace(",", "") + ","
                            oEstruct.Add(oAttribute.InnerText)
                        Next
                        ' Only the last separator goes, so values "a", "", "" come out as "a,,".
                        If resultado.EndsWith(",") Then resultado = resultado.Substring(0, resultado.Length - 1)
                        oListCabeceras.Add(resultado)
                        oListString.Add(oEstruct)
                    End If
                Next
                ' The lines, header first, go to ga_pt_escribirLineaExcelCVS under sNombre. The
                ' reply carries ERROR 0 and a LISTA whose text is a space, then sNombre, then
                ' .csv, so a caller reading LISTA gets that leading space unless it trims it.
                ga_pt_escribirLineaExcelCVS(oListCabeceras, sNombre)
                xRespuesta.LoadXml("<RESPUESTA><ERROR>0</ERROR><LISTA> " & sNombre & ".csv</LISTA></RESPUESTA>")
                Return xRespuesta
            Else
                Return Nothing
            End If
        End If
    End Function

    ''' <summary>
    ''' Follows the same steps as interfazCausales with SP_CONSULTADETALLADA: the same five
    ''' parameters from gsIdKatios and ixTotales, the same header and row layout, and the same
    ''' reply. It returns Nothing when no command is created or when lError is not 0.
    ''' </summary>
    Public Function consultaDetallada(Codigo As String, ixTotales As XmlDocument, iTipoArchivo As Integer, xNodePlantilla As XmlNode, sNombre As String) As XmlDocument
        Dim xRespuesta As New XmlDocument
        Dim iLogError As Integer
        Dim oGSQL As GSQL = New GSQL(gsConexion)
        Dim xResultado As XmlDocument
        Dim oComando As SqlCommand
        Dim param As New SqlParameter
        Dim lError As Long
        Dim sError As String
        xResultado = New XmlDocument
        iLogError = 0

        oComando = oGSQL.crearComando(lError, sError)
        If oComando Is Nothing Then
            oGSQL.closeConnection()
            Return Nothing
        Else
            oComando.Parameters.Clear()
            oComando.CommandType = CommandType.StoredProcedure
            oComando.CommandText = "SP_CONSULTADETALLADA"
            param = oComando.Parameters.Add("@IDKATIOS", SqlDbType.VarChar)
            param.Value = gsIdKatios

            param = oComando.Parameters.Add("@FECHAI", SqlDbType.VarChar)
            param.Value = ixTotales.SelectSingleNode("/DATOS/FECHAI").InnerText

            param = oComando.Parameters.Add("@FECHAF", SqlDbType.VarChar)
            param.Value = ixTotales.SelectSingleNode("/DATOS/FECHAF").InnerText

            param = oComando.Parameters.Add("@CTIVO", SqlDbType.VarChar)
            param.Value = ixTotales.SelectSingleNode("/DATOS/CTIVOPRESTAMO").InnerText

            param = oComando.Parameters.Add("@TIPO", SqlDbType.VarChar)
            param.Value = ixTotales.SelectSingleNode("/DATOS/TIPOREPORTE").InnerText

            xResultado = oGSQL.sql_SeleccionRegistrosXMLExplicit(oComando, lError, sError, False)

            If lError = 0 Then
                Dim oEstruct As New List(Of String)
                Dim oListString As New List(Of [Object])
                Dim oListCabeceras As New List(Of [Object])
                Dim resultado As String = String.Empty
                Dim oNodo As XmlNode
                Dim oAttribute As XmlAttribute
                If xResultado.SelectSingleNode("/RESPUESTA/C1[1]") IsNot Nothing Then
                    For Each oNodoAtributo As XmlAttribute In xResultado.SelectSingleNode("/RESPUESTA/C1[1]").Attributes
                        resultado += oNodoAtributo.Name.Replace("_x0020_", " ").Replace("_", " ") + ","
                        oEstruct.Add(oNodoAtributo.Name.Replace("_x0020_", " ").Replace("_", " "))
                    Next
                    resultado = resultado.TrimEnd(",")
                End If
                oListCabeceras.Add(resultado)
                oListString.Add(oEstruct)
                ' Rows are written in the document order of the C1 elements. No sorting or
                ' filtering happens here, so the line order is whatever the procedure returns.
                For Each oNodo In xResultado.SelectNodes("/RESPUESTA/C1")
                    resultado = String.Empty
                    If oNodo IsNot Nothing Then
                        oEstruct = New List(Of String)
                        For Each oAttribute In oNodo.Attributes
                            resultado += oAttribute.InnerText.Replace(",", "") + ","
                            oEstruct.Add(oAttribute.InnerText)
                        Next
                        ' Only one trailing comma is removed. A C1 with no attributes leaves
                        ' resultado empty, so EndsWith is false and an empty line is still added
                        ' for that row.
                        If resultado.EndsWith(",") Then resultado = resultado.Substring(0, resultado.Length - 1)
                        oListCabeceras.Add(resultado)
                        oListString.Add(oEstruct)
                    End If
                Next
                ga_pt_escribirLineaExcelCVS(oListCabeceras, sNombre)
                xRespuesta.LoadXml("<RESPUESTA><ERROR>0</ERROR><LISTA> " & sNombre & ".csv</LISTA></RESPUESTA>")
                Return xRespuesta
            Else
                Return Nothing
            End If
        End If
    End Function

    ''' <summary>
    ''' Follows the same steps as interfazCausales with SP_CONSULTAVTO, with identical parameter
    ''' binding, CSV layout and reply. It returns Nothing on a missing command or a nonzero lError.
    ''' </summary>
    Public Function consultaVto(Codigo As String, ixTotales As XmlDocument, iTipoArchivo As Integer, xNodePlantilla As XmlNode, sNombre As String) As XmlDocument
        Dim xRespuesta As New XmlDocument
        Dim iLogError As Integer
        Dim oGSQL As GSQL = New GSQL(gsConexion)
        Dim xResultado As XmlDocument
        Dim oComando As SqlCommand
        Dim param As New SqlParameter
        Dim lError As Long
        Dim sError As String
        xResultado = New XmlDocument
        iLogError = 0

        oComando = oGSQL.crearComando(lError, sError)
        If oComando Is Nothing Then
            oGSQL.closeConnection()
            Return Nothing
        Else
            oComando.Parameters.Clear()
            oComando.CommandType = CommandType.StoredProcedure
            oComando.CommandText = "SP_CONSULTAVTO"
            param = oComando.Parameters.Add("@IDKATIOS", SqlDbType.VarChar)
            param.Value = gsIdKatios

            param = oComando.Parameters.Add("@FECHAI", SqlDbType.VarChar)
            param.Value = ixTotales.SelectSingleNode("/DATOS/FECHAI").InnerText

            param = oComando.Parameters.Add("@FECHAF", SqlDbType.VarChar)
            param.Value = ixTotales.SelectSingleNode("/DATOS/FECHAF").InnerText

            param = oComando.Parameters.Add("@CTIVO", SqlDbType.VarChar)
            param.Value = ixTotales.SelectSingleNode("/DATOS/CTIVOPRESTAMO").InnerText

            param = oComando.Parameters.Add("@TIPO", SqlDbType.VarChar)
            param.Value = ixTotales.SelectSingleNode("/DATOS/TIPOREPORTE").InnerText

            xResultado = oGSQL.sql_SeleccionRegistrosXMLExplicit(oComando, lError, sError, False)

            If lError = 0 Then
                Dim oEstruct As New List(Of String)
                Dim oListString As New List(Of [Object])
                Dim oListCabeceras As New List(Of [Object])
                Dim resultado As String = String.Empty
                Dim oNodo As XmlNode
                Dim oAttribute As XmlAttribute
                If xResultado.SelectSingleNode("/RESPUESTA/C1[1]") IsNot Nothing Then
                    For Each oNodoAtributo As XmlAttribute In xResultado.SelectSingleNode("/RESPUESTA/C1[1]").Attributes
                        resultado += oNodoAtributo.Name.Replace("_x0020_", " ").Replace("_", " ") + ","
                        oEstruct.Add(oNodoAtributo.Name.Replace("_x0020_", " ").Replace("_", " "))
                    Next
                    ' TrimEnd drops every trailing comma, while the data rows use Substring to
                    ' drop just one. XML attribute names cannot be empty, so the header never ends
                    ' in more than one comma and both give the same result.
                    resultado = resultado.TrimEnd(",")
                End If
                oListCabeceras.Add(resultado)
                oListString.Add(oEstruct)
                For Each oNodo In xResultado.SelectNodes("/RESPUESTA/C1")
                    resultado = String.Empty
                    If oNodo IsNot Nothing Then
                        oEstruct = New List(Of String)
                        For Each oAttribute In oNodo.Attributes
                            resultado += oAttribute.InnerText.Replace(",", "") + ","
                            oEstruct.Add(oAttribute.InnerText)
                        Next
                        If resultado.EndsWith(",") Then resultado = resultado.Substring(0, resultado.Length - 1)
                        oListCabeceras.Add(resultado)
                        oListString.Add(oEstruct)
                    End If
                Next
                ga_pt_escribirLineaExcelCVS(oListCabeceras, sNombre)
                xRespuesta.LoadXml("<RESPUESTA><ERROR>0</ERROR><LISTA> " & sNombre & ".csv</LISTA></RESPUESTA>")
                Return xRespuesta
            Else
                Return Nothing
            End If
        End If
    End Function

    ''' <summary>
    ''' Follows the same steps as interfazCausales with SP_ANALISISCONTABILIDAD. The parameters come
    ''' from the same ixTotales nodes, the output has the same header and row layout, and it returns
    ''' Nothing under the same two conditions.
    ''' </summary>
    Public Function analisisContabilidad(Codigo As String, ixTotales As XmlDocument, iTipoArchivo As Integer, xNodePlantilla As XmlNode, sNombre As String) As XmlDocument
        Dim xRespuesta As New XmlDocument
        Dim iLogError As Integer
        Dim oGSQL As GSQL = New GSQL(gsConexion)
        Dim xResultado As XmlDocument
        Dim oComando As SqlCommand
        Dim param As New SqlParameter
        Dim lError As Long
        Dim sError As String
        xResultado = New XmlDocument
        iLogError = 0

        oComando = oGSQL.crearComando(lError, sError)
        If oComando Is Nothing Then
            oGSQL.closeConnection()
            Return Nothing
        Else
            oComando.Parameters.Clear()
            oComando.CommandType = CommandType.StoredProcedure
            oComando.CommandText = "SP_ANALISISCONTABILIDAD"
            param = oComando.Parameters.Add("@IDKATIOS", SqlDbType.VarChar)
            param.Value = gsIdKatios

            param = oComando.Parameters.Add("@FECHAI", SqlDbType.VarChar)
            param.Value = ixTotales.SelectSingleNode("/DATOS/FECHAI").InnerText

            param = oComando.Parameters.Add("@FECHAF", SqlDbType.VarChar)
            param.Value = ixTotales.SelectSingleNode("/DATOS/FECHAF").InnerText

            param = oComando.Parameters.Add("@CTIVO", SqlDbType.VarChar)
            param.Value = ixTotales.SelectSingleNode("/DATOS/CTIVOPRESTAMO").InnerText

            param = oComando.Parameters.Add("@TIPO", SqlDbType.VarChar)
            param.Value = ixTotales.SelectSingleNode("/DATOS/TIPOREPORTE").InnerText

            ' Any value of lError other than 0 discards xResultado, even if it holds rows.
            xResultado = oGSQL.sql_SeleccionRegistrosXMLExplicit(oComando, lError, sError, False)

            If lError = 0 Then
                Dim oEstruct As New List(Of String)
                Dim oListString As New List(Of [Object])
                Dim oListCabeceras As New List(Of [Object])
                Dim resultado As String = String.Empty
                Dim oNodo As XmlNode
                Dim oAttribute As XmlAttribute
                If xResultado.SelectSingleNode("/RESPUESTA/C1[1]") IsNot Nothing Then
                    For Each oNodoAtributo As XmlAttribute In xResultado.SelectSingleNode("/RESPUESTA/C1[1]").Attributes
                        resultado += oNodoAtributo.Name.Replace("_x0020_", " ").Replace("_", " ") + ","
                        oEstruct.Add(oNodoAtributo.Name.Replace("_x0020_", " ").Replace("_", " "))
                    Next
                    resultado = resultado.TrimEnd(",")
                End If
                oListCabeceras.Add(resultado)
                oListString.Add(oEstruct)
                For Each oNodo In xResultado.SelectNodes("/RESPUESTA/C1")
                    resultado = String.Empty
                    If oNodo IsNot Nothing Then
                        oEstruct = New List(Of String)
                        For Each oAttribute In oNodo.Attributes
                            ' Only commas are stripped; quotes and line breaks inside a value are
                            ' written to the line unchanged and can shift columns for a reader of
                            ' the file.
                            resultado += oAttribute.InnerText.Replace(",", "") + ","
                            oEstruct.Add(oAttribute.InnerText)
                        Next
                        If resultado.EndsWith(",") Then resultado = resultado.Substring(0, resultado.Length - 1)
                        oListCabeceras.Add(resultado)
                        oListString.Add(oEstruct)
                    End If
                Next
                ga_pt_escribirLineaExcelCVS(oListCabeceras, sNombre)
                xRespuesta.LoadXml("<RESPUESTA><ERROR>0</ERROR><LISTA> " & sNombre & ".csv</LISTA></RESPUESTA>")
                Return xRespuesta
            Else
                Return Nothing
            End If
        End If
    End Function

    ''' <summary>
    ''' Adds one row to LogProcesosEA. Single quotes in both values are doubled before going into
    ''' the SQL text, so it's becomes it''s. The closing literal puts a space after xmlLog, so the
    ''' stored text ends with one extra space. The result is the Boolean from SQL_EjecutaSentencia.
    ''' Any exception, including one from building GSQL, gives False, and lError and sErrores are
    ''' discarded.
    ''' </summary>
    Public Function insertLogProcesosEa(xmlLog As String, idProceso As String) As Boolean
        Try
            Dim lError As Long
            Dim sSQL As String
            Dim oGSQL As GSQL = New GSQL(gsConexion)
            Dim sErrores As String = ""

            sSQL = " insert into LogProcesosEA(Idproceso, xmlLog)"
            sSQL += "values('" & Replace(idProceso, "'", "''") & "', '" & Replace(xmlLog, "'", "''") & " ')"

            Return (oGSQL.SQL_EjecutaSentencia(sSQL, lError, sErrores))
        Catch ex As Exception
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Adds one row to LogProcesosAuto holding Idkatios, today's date, sDescripcion and isDatos. As
    ''' in insertLogProcesosEa, any exception becomes False and the error details are not passed
    ''' back.
    ''' </summary>
    Public Function insertLogProcesosAuto(isDatos As Integer, sDescripcion As String) As Boolean
        Try
            Dim lError As Long
            Dim sSQL As String
            Dim oGSQL As GSQL = New GSQL(gsConexion)
            Dim sErrores As String = ""

            sSQL = " INSERT INTO LogProcesosAuto(IdKatios, Fecha, Descripcion, Datos) "
            ' Now.Date is written as a yyyyMMdd literal, which the database reads the same way
            ' under any date settings. isDatos is also sent as a quoted
            ' string.
            sSQL += "VALUES('" & Idkatios & "', '" & Now.Date.ToString("yyyyMMdd", System.Globalization.CultureInfo.InvariantCulture) & "', '" & Replace(sDescripcion, "'", "''") & "', '" & isDatos & "') "

            Return (oGSQL.SQL_EjecutaSentencia(sSQL, lError, sErrores))
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Picks a report builder from tipo and returns its result without further checks. COMPRA and
    ''' DEVSEM both go to getDevolucionesCompras and differ only in the mode string passed. XVENTA
    ''' is the one branch that does not receive iProceso. A tipo outside the six cases returns the
    ''' empty XmlDocument created at the start, which has no root element, rather than Nothing.
    ''' </summary>
    Public Function CargarPlantillaV7(Codigo As String, ixTotales As XmlDocument, iTipoArchivo As Integer, xNodePlantilla As XmlNode, sNombre As String, tipo As String, iProceso As String) As XmlDocument
        Dim oxmlDoc As New XmlDocument()
        Dim sTotal As String
        Select Case tipo
            Case "XVENTA"
                oxmlDoc = getDevolucionesxVenta(Codigo, ixTotales, iTipoArchivo, xNodePlantilla, sNombre)
            Case "COMPRA"
                oxmlDoc = getDevolucionesCompras(Codigo, ixTotales, iTipoArchivo, xNodePlantilla, sNombre, "COMPRA", iProceso)
            Case "TVENTA"
                ' For TVENTA the mode comes from /RESPUESTA/TIPO in ixTotales, not from tipo. When
                ' that node is absent, the string TOTAL is passed instead. The report functions
                ' above read a /DATOS root, while this check reads /RESPUESTA.
                If ixTotales.SelectSingleNode("/RESPUESTA/TIPO") IsNot Nothing Then
                    sTotal = ixTotales.SelectSingleNode("/RESPUESTA/TIPO").InnerText
                Else
                    sTotal = "TOTAL"
                End If
                oxmlDoc = getDevolucionesTVenta(Codigo, ixTotales, iTipoArchivo, xNodePlantilla, sNombre, sTotal, iProceso)
            Case "CONTABLE"
                oxmlDoc = getDevolucionesContable(Codigo, ixTotales, iTipoArchivo, xNodePlantilla, sNombre, "CONTABLE", iProceso)
            Case "FINAL"
                oxmlDoc = getDevolucionesFVenta(Codigo, ixTotales, iTipoArchivo, xNodePlantilla, sNombre, "FINAL", iProceso)
            Case "DEVSEM"
                oxmlDoc = getDevolucionesCompras(Codigo, ixTotales, iTipoArchivo, xNodePlantilla, sNombre, "DEVSEM", iProceso)
        End Select
        Return oxmlDoc
    End Function

End Class
