' Maintains two kinds of company data through XML requests and replies: dated indicator periods,
' and account rows in the PUC1 table. Each public function opens a GSQL object on the database
' named by getEmpresaBDat and builds SQL text from values read out of the request XML, passed
' through TextoSQLSeguro where the code does so. The writing functions first run a COUNT(1) check
' through sql_SeleccionValor, and write with SQL_EjecutaSentencia only if that check passes.
' Results come back as a RESPUESTA document. Its ERROR is 0 on success, 1 when a rule the code
' enforces fails, or otherwise the storage layer's own code, with the text in DESCRIPCION. getPUC
' only reads, and returns the query's XML directly.
Imports System.Xml
Imports System.Math
Imports System.String
Imports System.Diagnostics.Process
Imports System.Web.HttpContext
Imports ElraZo

Partial Public Class FRNKatios



    ''' <summary>
    ''' Reads the new period (FechaI, FechaF), the stored period it replaces (FechaIA, FechaFA) and
    ''' Valor from sIndicador. Returns RESPUESTA with ERROR 0 on success and 1 when the new period
    ''' overlaps another stored period. Otherwise it returns the storage error code and text.
    ''' </summary>
    Public Function UPDIndicador(ByVal tipoIndicador As String, ByVal sIndicador As String) As Xml.XmlDocument
        Dim sError As String
        Dim iError As Long
        Dim oGSQL As GSQL
        Dim sSQL As String
        Dim sDetSQL As String
        Dim sBDAT As String
        Dim uVigenciaI, uVigenciaIA As DateTime
        Dim uVigenciaF, uVigenciaFA As DateTime
        Dim xmlIndicador As New Xml.XmlDocument
        ' LoadXml throws XmlException on malformed input, and nothing here catches it, so a bad
        ' request string reaches the caller as an exception rather than as a RESPUESTA.
        xmlIndicador.LoadXml(sIndicador)
        sBDAT = Me.getEmpresaBDat
        ' A new GSQL object is built on each call, so no connection state is shared between calls
        ' of these functions.
        oGSQL = New GSQL(sBDAT)

        'ELEJIR QUE TIPO DE INDICADOR ES Y QUE TABLA VA A ACTUALIZAR 
        Dim sTabla As String = ""
        ' Equals is case-sensitive and only surrounding spaces are trimmed, so "fscd" or "Dtf"
        ' fall to the last branch. FSCD maps to TBL_INDXVALOR itself, which is why the FSCD branch
        ' below touches that table only once. Any other text yields the literal table name NULL.
        ' That name still takes the non-FSCD branch, so its statements are sent with that name and
        ' any database error is returned as the reply.
        If tipoIndicador.Trim.Equals("FSCD") Then
            sTabla = "TBL_INDXVALOR"
        ElseIf tipoIndicador.Trim.Equals("USURA") Then
            sTabla = "Usura"
        ElseIf tipoIndicador.Trim.Equals("DTF") Then
            sTabla = "DTFHISTORICO"
        Else
            sTabla = "NULL"
        End If

        ' All four dates are parsed before the type is looked at, so FechaI, FechaIA, FechaF and
        ' FechaFA must be present and accepted by CDate even for FSCD. A missing node throws
        ' NullReferenceException at InnerText, and unparseable text throws InvalidCastException
        ' before any query runs.
        uVigenciaI = CDate(xmlIndicador.SelectSingleNode("//FechaI").InnerText)
        uVigenciaIA = CDate(xmlIndicador.SelectSingleNode("//FechaIA").InnerText)
        uVigenciaF = CDate(xmlIndicador.SelectSingleNode("//FechaF").InnerText)
        uVigenciaFA = CDate(xmlIndicador.SelectSingleNode("//FechaFA").InnerText)

        '1. validar cambio de fechas
        If Not tipoIndicador.Trim.Equals("FSCD") Then
            ' The change test compares trimmed text, not dates, so the same day written another
            ' way counts as a change and goes on to the range test. The range test then skips the
            ' queries when the new start still lies inside the old inclusive period. For example,
            ' with an old period of days 1 to 30, a new start on day 10 runs no query, while day
            ' 35 runs both overlap queries.
            If Not xmlIndicador.SelectSingleNode("//FechaI").InnerText.Trim.Equals(xmlIndicador.SelectSingleNode("//FechaIA").InnerText.Trim) Then
                'mirar en un rango si fue asi se genero el cambio

                If Not (uVigenciaI >= uVigenciaIA AndAlso uVigenciaI <= uVigenciaFA) Then

                    ' Counts stored periods whose inclusive bounds overlap the new period. Any
                    ' nonzero count rejects the change. The old row is excluded by its
                    ' original dates.
                    sSQL = "SELECT COUNT(1) AS Cantidad FROM " & sTabla & " WITH(NOLOCK) " & _
                           "WHERE IdKatios = '" & gsIdKatios & "' AND FechaI <= '" & TextoSQLSeguro(xmlIndicador.SelectSingleNode("//FechaF").InnerText) & _
                           "' AND FechaF >= '" & TextoSQLSeguro(xmlIndicador.SelectSingleNode("//FechaI").InnerText) & _
                           "' AND NOT (FechaI = '" & TextoSQLSeguro(xmlIndicador.SelectSingleNode("//FechaIA").InnerText) & _
                           "' AND FechaF = '" & TextoSQLSeguro(xmlIndicador.SelectSingleNode("//FechaFA").InnerText) & "') "


                    ' sql_SeleccionValor hands back the count as text. Only the exact text "0"
                    ' after trimming lets the change through; any other text rejects it. For
                    ' example, a stored period of days 10 to 20 against a new period of days 20 to
                    ' 25 gives 10 <= 25 and 20 >= 20, so a shared endpoint counts as overlap.
                    sDetSQL = oGSQL.sql_SeleccionValor(sSQL, iError, sError)
                    If iError = 0 Then
                        If Not sDetSQL.Trim.Equals("0") Then
                            Dim xmlError As New XmlDocument
                            xmlError.LoadXml("<RESPUESTA><ERROR>1</ERROR>" & "<DESCRIPCION>Fecha Inicial ya existe en BD</DESCRIPCION></RESPUESTA>")
                            Return xmlError
                        End If
                    Else
                        Dim xmlError As New Xml.XmlDocument
                        ' SecurityElement.Escape turns &, <, > and quotes into entities, so
                        ' storage error text cannot make this LoadXml fail.
                        xmlError.LoadXml("<RESPUESTA><ERROR>" & iError & "</ERROR>" & "<DESCRIPCION>" & System.Security.SecurityElement.Escape(sError) & "</DESCRIPCION></RESPUESTA>")
                        Return xmlError
                    End If
                    'sacar la consulta de a tabla de indivador 
                    sSQL = "SELECT COUNT(1) AS Cantidad FROM TBL_INDXVALOR WITH(NOLOCK) " & _
                           "WHERE IdKatios = '" & gsIdKatios & "' AND INDICADOR = '" & TextoSQLSeguro(tipoIndicador) & "' AND VigenciaI <= '" & TextoSQLSeguro(xmlIndicador.SelectSingleNode("//FechaF").InnerText) & _
                           "' AND VigenciaF >= '" & TextoSQLSeguro(xmlIndicador.SelectSingleNode("//FechaI").InnerText) & _
                           "' AND NOT (VigenciaI = '" & TextoSQLSeguro(xmlIndicador.SelectSingleNode("//FechaIA").InnerText) & _
                           "' AND VigenciaF = '" & TextoSQLSeguro(xmlIndicador.SelectSingleNode("//FechaFA").InnerText) & "') "

                    ' The same inclusive overlap test, run against the general table and limited
                    ' to rows of this indicator type. It is reached only when the type's own table
                    ' showed no conflict. The distinct DESCRIPCION tells the caller which table
                    ' held the clash.
                    sDetSQL = oGSQL.sql_SeleccionValor(sSQL, iError, sError)
                    If iError = 0 Then
                        If Not sDetSQL.Trim.Equals("0") Then
                            Dim xmlError As New XmlDocument
                            xmlError.LoadXml("<RESPUESTA><ERROR>1</ERROR>" & "<DESCRIPCION>Fecha Inicial ya existe en BD, Tabla general de Indicador</DESCRIPCION></RESPUESTA>")
                            Return xmlError
                        End If
                    Else
                        Dim xmlError As New Xml.XmlDocument
                        xmlError.LoadXml("<RESPUESTA><ERROR>" & iError & "</ERROR>" & "<DESCRIPCION>" & System.Security.SecurityElement.Escape(sError) & "</DESCRIPCION></RESPUESTA>")
                        Return xmlError
                    End If
                End If
            End If
            ' The end-date block is reached only when the start checks passed or were skipped. Its
            ' queries test the whole new period, not just the end. When both start and end moved
            ' outside the old period, the same overlap is queried twice and the second pass finds
            ' the same count.
            If Not xmlIndicador.SelectSingleNode("//FechaF").InnerText.Trim.Equals(xmlIndicador.SelectSingleNode("//FechaFA").InnerText.Trim) Then
                ' For example, with an old period of days 1 to 30, a new end on day 25 stays
                ' inside and skips the queries, while day 40 runs them.
                If Not (uVigenciaF >= uVigenciaIA AndAlso uVigenciaF <= uVigenciaFA) Then
                    sSQL = "SELECT COUNT(1) AS Cantidad FROM " & sTabla & " WITH(NOLOCK) " & _
                             "WHERE IdKatios = '" & gsIdKatios & "' AND FechaI <= '" & TextoSQLSeguro(xmlIndicador.SelectSingleNode("//FechaF").InnerText) & _
                             "' AND FechaF >= '" & TextoSQLSeguro(xmlIndicador.SelectSingleNode("//FechaI").InnerText) & _
                             "' AND NOT (FechaI = '" & TextoSQLSeguro(xmlIndicador.SelectSingleNode("//FechaIA").InnerText) & _
                             "' AND FechaF = '" & TextoSQLSeguro(xmlIndicador.SelectSingleNode("//FechaFA").InnerText) & "') "

                    ' A conflict in the type's own table returns here, before the general table is
                    ' queried.
                    sDetSQL = oGSQL.sql_SeleccionValor(sSQL, iError, sError)
                    If iError = 0 Then
                        If Not sDetSQL.Trim.Equals("0") Then
                            Dim xmlError As New XmlDocument
                            xmlError.LoadXml("<RESPUESTA><ERROR>1</ERROR>" & "<DESCRIPCION>Fecha Final ya existe en BD</DESCRIPCION></RESPUESTA>")
                            Return xmlError
                        End If
                    Else
                        Dim xmlError As New Xml.XmlDocument
                        xmlError.LoadXml("<RESPUESTA><ERROR>" & iError & "</ERROR>" & "<DESCRIPCION>" & System.Security.SecurityElement.Escape(sError) & "</DESCRIPCION></RESPUESTA>")
                        Return xmlError
                    End If
                    'sacar la consulta de a tabla de indivador 
                    sSQL = "SELECT COUNT(1) AS Cantidad FROM TBL_INDXVALOR WITH(NOLOCK) " & _
                           "WHERE IdKatios = '" & gsIdKatios & "' AND INDICADOR = '" & TextoSQLSeguro(tipoIndicador) & "' AND VigenciaI <= '" & TextoSQLSeguro(xmlIndicador.SelectSingleNode("//FechaF").InnerText) & _
                           "' AND VigenciaF >= '" & TextoSQLSeguro(xmlIndicador.SelectSingleNode("//FechaI").InnerText) & _
                           "' AND NOT (VigenciaI = '" & TextoSQLSeguro(xmlIndicador.SelectSingleNode("//FechaIA").InnerText) & _
                           "' AND VigenciaF = '" & TextoSQLSeguro(xmlIndicador.SelectSingleNode("//FechaFA").InnerText) & "') "

                    sDetSQL = oGSQL.sql_SeleccionValor(sSQL, iError, sError)
                    If iError = 0 Then
                        If Not sDetSQL.Trim.Equals("0") Then
                            Dim xmlError As New XmlDocument
                            xmlError.LoadXml("<RESPUESTA><ERROR>1</ERROR>" & "<DESCRIPCION>Fecha Final ya existe en BD, Tabla general de Indicador</DESCRIPCION></RESPUESTA>")
                            Return xmlError
                        End If
                    Else
                        Dim xmlError As New Xml.XmlDocument
                        xmlError.LoadXml("<RESPUESTA><ERROR>" & iError & "</ERROR>" & "<DESCRIPCION>" & System.Security.SecurityElement.Escape(sError) & "</DESCRIPCION></RESPUESTA>")
                        Return xmlError
                    End If
                End If
            End If
            'Actualizar el Indicador
            sSQL = "UPDATE " & sTabla & " SET FechaI ='" & TextoSQLSeguro(xmlIndicador.SelectSingleNode("//FechaI").InnerText) & "',  "
            ' The row is located by its old start and end, so FechaIA and FechaFA must match the
            ' stored values exactly. If no row matches, the statement can still succeed and the
            ' reply is ERROR 0. Valor is written as a quoted literal, leaving its conversion to
            ' the column type to the database.
            sSQL = sSQL & "FechaF='" & TextoSQLSeguro(xmlIndicador.SelectSingleNode("//FechaF").InnerText) & "', "
            sSQL = sSQL & "Valor='" & TextoSQLSeguro(xmlIndicador.SelectSingleNode("//Valor").InnerText) & "' "
            sSQL = sSQL & " WHERE IdKatios ='" & Me.Idkatios & "' AND FechaI ='" & TextoSQLSeguro(xmlIndicador.SelectSingleNode("//FechaIA").InnerText) & _
                    "' AND FechaF ='" & TextoSQLSeguro(xmlIndicador.SelectSingleNode("//FechaFA").InnerText) & "'"
            ' The two UPDATEs are separate calls, run in this order: the type's table first, then
            ' TBL_INDXVALOR. If the second fails, its error is returned after the first statement
            ' has already run. If the first fails, the general table is not touched.
            If oGSQL.SQL_EjecutaSentencia(sSQL, iError, sError) Then
                'Actualiza en la tabla de indicadores 
                sSQL = "UPDATE TBL_INDXVALOR SET VigenciaI ='" & TextoSQLSeguro(xmlIndicador.SelectSingleNode("//FechaI").InnerText) & "',  "
                sSQL = sSQL & "VigenciaF='" & TextoSQLSeguro(xmlIndicador.SelectSingleNode("//FechaF").InnerText) & "', "
                ' In the general table, the same Valor text goes into ValorN1, and the period
                ' columns are VigenciaI and VigenciaF.
                sSQL = sSQL & "ValorN1='" & TextoSQLSeguro(xmlIndicador.SelectSingleNode("//Valor").InnerText) & "'"
                sSQL = sSQL & " WHERE IdKatios ='" & Me.Idkatios & "' AND Indicador ='" & TextoSQLSeguro(tipoIndicador) & "' AND VigenciaI ='" & TextoSQLSeguro(xmlIndicador.SelectSingleNode("//FechaIA").InnerText) & _
                        "' AND VigenciaF ='" & TextoSQLSeguro(xmlIndicador.SelectSingleNode("//FechaFA").InnerText) & "' "

                If oGSQL.SQL_EjecutaSentencia(sSQL, iError, sError) Then
                    Dim xmlResp As New Xml.XmlDocument
                    ' The success reply has ERROR 0 and no DESCRIPCION element, so callers must
                    ' not expect one.
                    xmlResp.LoadXml("<RESPUESTA><ERROR>0</ERROR></RESPUESTA>")
                    Return xmlResp
                Else
                    Dim xmlError As New Xml.XmlDocument
                    xmlError.LoadXml("<RESPUESTA><ERROR>" & iError & "</ERROR>" & _
                                     "<DESCRIPCION>" & System.Security.SecurityElement.Escape(sError) & "</DESCRIPCION></RESPUESTA>")
                    Return xmlError
                End If
            Else
                Dim xmlError As New Xml.XmlDocument
                xmlError.LoadXml("<RESPUESTA><ERROR>" & iError & "</ERROR>" & _
                                 "<DESCRIPCION>" & System.Security.SecurityElement.Escape(sError) & "</DESCRIPCION></RESPUESTA>")
                Return xmlError
            End If
        Else
            '1. validar cambio de fechas
            If Not xmlIndicador.SelectSingleNode("//FechaI").InnerText.Trim.Equals(xmlIndicador.SelectSingleNode("//FechaIA").InnerText.Trim) Then
                ' FSCD rows exist only in TBL_INDXVALOR, so each changed date runs a single
                ' overlap query there. The range skip works as in the other branch: a new start
                ' inside the old inclusive period runs no query.
                If Not (uVigenciaI >= uVigenciaIA AndAlso uVigenciaI <= uVigenciaFA) Then
                    'sacar la consulta de a tabla de indivador 
                    sSQL = "SELECT COUNT(1) AS Cantidad FROM TBL_INDXVALOR WITH(NOLOCK) " & _
                           "WHERE IdKatios = '" & gsIdKatios & "' AND INDICADOR = '" & TextoSQLSeguro(tipoIndicador) & "' AND VigenciaI <= '" & TextoSQLSeguro(xmlIndicador.SelectSingleNode("//FechaF").InnerText) & _
                           "' AND VigenciaF >= '" & TextoSQLSeguro(xmlIndicador.SelectSingleNode("//FechaI").InnerText) & _
                           "' AND NOT (VigenciaI = '" & TextoSQLSeguro(xmlIndicador.SelectSingleNode("//FechaIA").InnerText) & _
                           "' AND VigenciaF = '" & TextoSQLSeguro(xmlIndicador.SelectSingleNode("//FechaFA").InnerText) & "') "

                    sDetSQL = oGSQL.sql_SeleccionValor(sSQL, iError, sError)
                    If iError = 0 Then
                        If Not sDetSQL.Trim.Equals("0") Then
                            Dim xmlError As New XmlDocument
                            xmlError.LoadXml("<RESPUESTA><ERROR>1</ERROR>" & "<DESCRIPCION>Fecha Inicial ya existe en BD, Tabla general de Indicador</DESCRIPCION></RESPUESTA>")
                            Return xmlError
                        End If
                    Else
                        Dim xmlError As New Xml.XmlDocument
                        xmlError.LoadXml("<RESPUESTA><ERROR>" & iError & "</ERROR>" & "<DESCRIPCION>" & System.Security.SecurityElement.Escape(sError) & "</DESCRIPCION></RESPUESTA>")
                        Return xmlError
                    End If
                End If
            End If
            ' The end check mirrors the start check. Its query also tests the whole new period
            ' against every other FSCD row.
            If Not xmlIndicador.SelectSingleNode("//FechaF").InnerText.Trim.Equals(xmlIndicador.SelectSingleNode("//FechaFA").InnerText.Trim) Then
                If Not (uVigenciaF >= uVigenciaIA AndAlso uVigenciaF <= uVigenciaFA) Then
                    'sacar la consulta de a tabla de indivador 
                    sSQL = "SELECT COUNT(1) AS Cantidad FROM TBL_INDXVALOR WITH(NOLOCK) " & _
                           "WHERE IdKatios = '" & gsIdKatios & "' AND INDICADOR = '" & TextoSQLSeguro(tipoIndicador) & "' AND VigenciaI <= '" & TextoSQLSeguro(xmlIndicador.SelectSingleNode("//FechaF").InnerText) & _
                           "' AND VigenciaF >= '" & TextoSQLSeguro(xmlIndicador.SelectSingleNode("//FechaI").InnerText) & _
                           "' AND NOT (VigenciaI = '" & TextoSQLSeguro(xmlIndicador.SelectSingleNode("//FechaIA").InnerText) & _
                           "' AND VigenciaF = '" & TextoSQLSeguro(xmlIndicador.SelectSingleNode("//FechaFA").InnerText) & "') "

                    sDetSQL = oGSQL.sql_SeleccionValor(sSQL, iError, sError)
                    If iError = 0 Then
                        If Not sDetSQL.Trim.Equals("0") Then
                            Dim xmlError As New Xml.XmlDocument
                            xmlError.LoadXml("<RESPUESTA><ERROR>1</ERROR>" & "<DESCRIPCION>Fecha Final ya existe en BD, Tabla general de Indicador</DESCRIPCION></RESPUESTA>")
                            Return xmlError
                        End If
                    Else
                        Dim xmlError As New Xml.XmlDocument
                        xmlError.LoadXml("<RESPUESTA><ERROR>" & iError & "</ERROR>" & "<DESCRIPCION>" & System.Security.SecurityElement.Escape(sError) & "</DESCRIPCION></RESPUESTA>")
                        Return xmlError
                    End If
                End If
            End If

            'Actualiza en la tabla de indicadores 
            sSQL = "UPDATE TBL_INDXVALOR SET VigenciaI ='" & TextoSQLSeguro(xmlIndicador.SelectSingleNode("//FechaI").InnerText) & "',  "
            sSQL = sSQL & "VigenciaF='" & TextoSQLSeguro(xmlIndicador.SelectSingleNode("//FechaF").InnerText) & "', "
            sSQL = sSQL & "ValorN1='" & TextoSQLSeguro(xmlIndicador.SelectSingleNode("//Valor").InnerText) & "'"
            ' One UPDATE covers FSCD, keyed by company, indicator type and the exact old period.
            ' There is no second table to keep in step.
            sSQL = sSQL & " WHERE IdKatios ='" & Me.Idkatios & "' AND Indicador ='" & TextoSQLSeguro(tipoIndicador) & "' AND VigenciaI ='" & TextoSQLSeguro(xmlIndicador.SelectSingleNode("//FechaIA").InnerText) & _
                    "' AND VigenciaF ='" & TextoSQLSeguro(xmlIndicador.SelectSingleNode("//FechaFA").InnerText) & "' "

            If oGSQL.SQL_EjecutaSentencia(sSQL, iError, sError) Then
                Dim xmlResp As New Xml.XmlDocument
                xmlResp.LoadXml("<RESPUESTA><ERROR>0</ERROR></RESPUESTA>")
                Return xmlResp
            Else
                Dim xmlError As New Xml.XmlDocument
                xmlError.LoadXml("<RESPUESTA><ERROR>" & iError & "</ERROR>" & _
                                 "<DESCRIPCION>" & System.Security.SecurityElement.Escape(sError) & "</DESCRIPCION></RESPUESTA>")
                Return xmlError
            End If
        End If
    End Function

    ''' <summary>
    ''' Adds one account row to PUC1 for the current company, after confirming that its key is not
    ''' already stored. The request must contain Nivel, Pre, Clase, Grupo, Cuenta, SubCuenta,
    ''' Descripcion, Nombre1 and Nombre2. A missing node throws NullReferenceException at InnerText.
    ''' </summary>
    Public Function addPUC(ByVal sPUC As String) As XmlDocument

        Dim iError As Long
        Dim oGSQL As GSQL
        Dim sSQL As String
        Dim sDetSQL As String = 0
        Dim sError As String
        Dim sBDAT As String
        Dim xmlPUC As New Xml.XmlDocument
        xmlPUC.LoadXml(sPUC)

        Dim sClase As String
        Dim sGrupo As String
        Dim sCuenta As String
        Dim sNivel As String
        Dim sPre As String
        Dim sSubCuenta As String
        Dim sDescripcion As String
        Dim sNombre1 As String
        Dim sNombre2 As String


        sBDAT = Me.getEmpresaBDat
        oGSQL = New GSQL(sBDAT)
        ' Each value is passed through TextoSQLSeguro once here. The duplicate check and the
        ' INSERT then reuse the same text, so both compare and store identical literals.
        sNivel = TextoSQLSeguro(xmlPUC.SelectSingleNode("//Nivel").InnerText)
        sPre = TextoSQLSeguro(xmlPUC.SelectSingleNode("//Pre").InnerText)
        sClase = TextoSQLSeguro(xmlPUC.SelectSingleNode("//Clase").InnerText)
        sGrupo = TextoSQLSeguro(xmlPUC.SelectSingleNode("//Grupo").InnerText)
        sCuenta = TextoSQLSeguro(xmlPUC.SelectSingleNode("//Cuenta").InnerText)
        sSubCuenta = TextoSQLSeguro(xmlPUC.SelectSingleNode("//SubCuenta").InnerText)
        sDescripcion = TextoSQLSeguro(xmlPUC.SelectSingleNode("//Descripcion").InnerText)
        sNombre1 = TextoSQLSeguro(xmlPUC.SelectSingleNode("//Nombre1").InnerText)
        sNombre2 = TextoSQLSeguro(xmlPUC.SelectSingleNode("//Nombre2").InnerText)


        ' The key is Nombre (holding Me.Idkatios) plus Nivel, Pre, Clase, Grupo, Cuenta and
        ' SubCuenta. Descripcion, Nombre1 and Nombre2 are not part of it, so a request that
        ' differs from a stored row only in those three is still reported as a duplicate.
        sSQL = "SELECT COUNT(1) AS Cantidad FROM PUC1 WITH(NOLOCK) " & _
            "WHERE Nombre = '" & Me.Idkatios & "' AND Nivel = '" & sNivel & "' AND " & _
            "Pre = '" & sPre & "' AND Clase = '" & sClase & "' AND Grupo = '" & sGrupo & "' AND " & _
            "Cuenta = '" & sCuenta & "' AND SubCuenta = '" & sSubCuenta & "' "

        sDetSQL = oGSQL.sql_SeleccionValor(sSQL, iError, sError)
        If iError = 0 Then
            ' Any count other than the exact text "0" stops the insert with ERROR 1.
            If Not sDetSQL.Trim.Equals("0") Then
                Dim xmlError As New XmlDocument
                xmlError.LoadXml("<RESPUESTA><ERROR>1</ERROR>" & _
                                 "<DESCRIPCION>El registro ya existe en BD</DESCRIPCION></RESPUESTA>")
                Return xmlError
            End If
        Else
            ' A failed count query returns the storage code and text without attempting the
            ' insert.
            Dim xmlError As New Xml.XmlDocument
            xmlError.LoadXml("<RESPUESTA><ERROR>" & iError & "</ERROR>" & _
                             "<DESCRIPCION>" & sError & "</DESCRIPCION></RESPUESTA>")
            Return xmlError
        End If

        '2. Insercion
        sSQL = "INSERT INTO PUC1 (Nombre, Nivel, Pre, Clase, Grupo, Cuenta, SubCuenta, Descripcion, Nombre1, Nombre2) VALUES ("
        ' The value order must follow the column list above. Nombre receives Me.Idkatios, the same
        ' value the duplicate check filtered on.
        sSQL = sSQL & "'" & Me.Idkatios & "',"
        sSQL = sSQL & "'" & sNivel & "',"
        sSQL = sSQL & "'" & sPre & "',"
        sSQL = sSQL & "'" & sClase & "',"
        sSQL = sSQL & "'" & sGrupo & "',"
        sSQL = sSQL & "'" & sCuenta & "',"
        sSQL = sSQL & "'" & sSubCuenta & "',"
        sSQL = sSQL & "'" & sDescripcion & "',"
        sSQL = sSQL & "'" & sNombre1 & "',"
        sSQL = sSQL & "'" & sNombre2 & "')"
        ' The reply is ERROR 0 only when SQL_EjecutaSentencia reports success. Otherwise its code
        ' and text are returned.
        If oGSQL.SQL_EjecutaSentencia(sSQL, iError, sError) Then
            Dim xmlResp As New Xml.XmlDocument
            xmlResp.LoadXml("<RESPUESTA><ERROR>0</ERROR></RESPUESTA>")
            Return xmlResp
        Else
            Dim xmlError As New Xml.XmlDocument
            xmlError.LoadXml("<RESPUESTA><ERROR>" & iError & "</ERROR>" & _
                             "<DESCRIPCION>" & sError & "</DESCRIPCION></RESPUESTA>")
            Return xmlError
        End If

    End Function

    ''' <summary>
    ''' Lists the company's PUC1 rows, with an optional filter on each key level. An empty string
    ''' means no filter on that level. Every argument must be a non-Nothing string, because Equals
    ''' is called on it directly.
    ''' </summary>
    Public Function getPUC(ByVal nivel1 As String, ByVal nivel2 As String, _
    ByVal clase As String, ByVal grupo As String, _
    ByVal cuenta As String, ByVal subCuenta As String) As Xml.XmlDocument

        '18-09-2015 getPUC SEGUN pre niveles y clases.

        Dim iError As Long
        Dim oGSQL As GSQL
        Dim sBDAT As String
        Dim sError As String

        Dim sSQL As String
        sBDAT = Me.getEmpresaBDat
        oGSQL = New GSQL(sBDAT)

        Dim xmlResp As New Xml.XmlDocument

        ' sSQL starts as Nothing, and VB's & treats that as an empty string, so the query begins
        ' cleanly here. ISNULL gives Nivel 1, Pre 0 and empty text for the rest, so each row
        ' carries every attribute even when the column is NULL.
        sSQL = sSQL & "select ISNULL(Nivel,1) AS Nivel, ISNULL(Pre,0) AS Pre, ISNULL(Clase,'') AS Clase, "
        sSQL = sSQL & "ISNULL(Grupo,'') AS Grupo, ISNULL(Cuenta,'') AS Cuenta, ISNULL(SubCuenta, '') AS SubCuenta, "
        sSQL = sSQL & "ISNULL(Descripcion, '') AS Descripcion, ISNULL(Nombre1, '') AS Nombre1, ISNULL(Nombre2, '') AS Nombre2 "
        ' Rows are selected by Nombre equal to gsIdKatios. The later filters only narrow this set.
        sSQL = sSQL & " from PUC1 WITH(NOLOCK) where Nombre = '" & gsIdKatios & "' "

        ' The filters are ANDed in order. For example, clase "1" and grupo "10" with the other
        ' arguments empty returns every row of the company in class 1, group 10, at any Nivel,
        ' Pre, Cuenta or SubCuenta.
        If Not nivel1.Equals(String.Empty) Then sSQL = sSQL & " AND Nivel = '" & TextoSQLSeguro(nivel1) & "' "
        If Not nivel2.Equals(String.Empty) Then sSQL = sSQL & " AND Pre = '" & TextoSQLSeguro(nivel2) & "' "
        If Not clase.Equals(String.Empty) Then sSQL = sSQL & " AND clase = '" & TextoSQLSeguro(clase) & "' "
        If Not grupo.Equals(String.Empty) Then sSQL = sSQL & " AND grupo = '" & TextoSQLSeguro(grupo) & "' "
        If Not cuenta.Equals(String.Empty) Then sSQL = sSQL & " AND cuenta = '" & TextoSQLSeguro(cuenta) & "' "
        If Not subCuenta.Equals(String.Empty) Then sSQL = sSQL & " AND subCuenta = '" & TextoSQLSeguro(subCuenta) & "' "

        ' FOR XML AUTO emits one element per row, named after PUC1, with the selected columns as
        ' attributes. TYPE returns the result as the xml type rather than as text.
        sSQL = sSQL & " FOR XML AUTO, TYPE "

        xmlResp = oGSQL.sql_SeleccionRegistrosXML(sSQL, iError, sError)
        ' Both 0 and 1 count as usable here, and the document from sql_SeleccionRegistrosXML is
        ' returned as it stands. Any other code replaces it with a RESPUESTA carrying that code
        ' and the escaped text.
        If iError <> 0 AndAlso iError <> 1 Then
            xmlResp = New Xml.XmlDocument
            xmlResp.LoadXml("<RESPUESTA><ERROR>" & iError & "</ERROR>" & _
                            "<DESCRIPCION>" & System.Security.SecurityElement.Escape(sError) & "</DESCRIPCION></RESPUESTA>")
        End If
        Return xmlResp
    End Function

    ''' <summary>
    ''' Edits one PUC1 row found by its old key (the values whose node names end in A), then applies
    ''' any change of class, group, account or subaccount to other rows still under the old codes.
    ''' All sixteen nodes listed below must be present, or InnerText throws.
    ''' </summary>
    Public Function UPDPUC(ByVal sPUC As String) As XmlDocument

        Dim iError As Long
        Dim oGSQL As GSQL
        Dim sSQL As String
        Dim sDetSQL As String
        Dim sError As String
        Dim sBDAT As String
        Dim xmlPUC As New Xml.XmlDocument
        xmlPUC.LoadXml(sPUC)

        Dim sClase As String
        Dim sGrupo As String
        Dim sCuenta As String
        Dim sSubCuenta As String

        Dim sNivel As String
        Dim sPre As String

        Dim sClaseA As String
        Dim sGrupoA As String
        Dim sCuentaA As String
        Dim sSubCuentaA As String

        Dim sNivelA As String
        Dim sPreA As String

        Dim sDescripcion As String
        Dim sNombre1 As String
        Dim sNombre2 As String
        Dim sCodigo As String

        sBDAT = Me.getEmpresaBDat
        oGSQL = New GSQL(sBDAT)

        sNivel = TextoSQLSeguro(xmlPUC.SelectSingleNode("//Nivel").InnerText)
        sPre = TextoSQLSeguro(xmlPUC.SelectSingleNode("//Pre").InnerText)
        sClase = TextoSQLSeguro(xmlPUC.SelectSingleNode("//Clase").InnerText)
        sGrupo = TextoSQLSeguro(xmlPUC.SelectSingleNode("//Grupo").InnerText)
        sCuenta = TextoSQLSeguro(xmlPUC.SelectSingleNode("//Cuenta").InnerText)
        sSubCuenta = TextoSQLSeguro(xmlPUC.SelectSingleNode("//SubCuenta").InnerText)

        ' The A values locate the existing row and its old hierarchy, and the plain values are
        ' what it becomes. They are escaped the same way, so both sets can go into WHERE and SET
        ' clauses.
        sNivelA = TextoSQLSeguro(xmlPUC.SelectSingleNode("//NivelA").InnerText)
        sPreA = TextoSQLSeguro(xmlPUC.SelectSingleNode("//PreA").InnerText)
        sClaseA = TextoSQLSeguro(xmlPUC.SelectSingleNode("//ClaseA").InnerText)
        sGrupoA = TextoSQLSeguro(xmlPUC.SelectSingleNode("//GrupoA").InnerText)
        sCuentaA = TextoSQLSeguro(xmlPUC.SelectSingleNode("//CuentaA").InnerText)
        sSubCuentaA = TextoSQLSeguro(xmlPUC.SelectSingleNode("//SubCuentaA").InnerText)


        sDescripcion = TextoSQLSeguro(xmlPUC.SelectSingleNode("//Descripcion").InnerText)
        sNombre1 = TextoSQLSeguro(xmlPUC.SelectSingleNode("//Nombre1").InnerText)
        sNombre2 = TextoSQLSeguro(xmlPUC.SelectSingleNode("//Nombre2").InnerText)
        sCodigo = xmlPUC.SelectSingleNode("//Codigo").InnerText

        sSQL = "SELECT COUNT(1) AS Cantidad FROM PUC1 WITH(NOLOCK) " & _
                "WHERE Nombre = '" & Me.Idkatios & "' AND Nivel = '" & sNivelA & "' AND " & _
                "Pre = '" & sPreA & "' AND Clase = '" & sClaseA & "' AND Grupo = '" & sGrupoA & "' AND " & _
                "Cuenta = '" & sCuentaA & "' AND SubCuenta = '" & sSubCuentaA & "' "

        ' The count must be exactly "1". Zero rows and more than one row both stop the edit with
        ' ERROR 1, so the full update below touches a single row.
        sDetSQL = oGSQL.sql_SeleccionValor(sSQL, iError, sError)
        If iError = 0 Then
            If Not sDetSQL.Trim.Equals("1") Then
                Dim xmlError As New XmlDocument
                xmlError.LoadXml("<RESPUESTA><ERROR>1</ERROR>" & _
                                 "<DESCRIPCION>El registro no se puede actualizar, no existe o hay mas de un registro</DESCRIPCION></RESPUESTA>")
                Return xmlError
            End If
        Else
            Dim xmlError As New Xml.XmlDocument
            xmlError.LoadXml("<RESPUESTA><ERROR>" & iError & "</ERROR>" & _
                             "<DESCRIPCION>" & sError & "</DESCRIPCION></RESPUESTA>")
            Return xmlError
        End If

        'MODIFICACION TOTAL
        sSQL = "UPDATE PUC1 SET Nivel ='" & sNivel & "',  "
        ' The first UPDATE rewrites all nine columns of the row matching the old key, including
        ' Nivel and Pre, which the structure step below never changes.
        sSQL = sSQL & "Pre='" & sPre & "', "
        sSQL = sSQL & "Clase='" & sClase & "',"
        sSQL = sSQL & "Grupo='" & sGrupo & "',"
        sSQL = sSQL & "Cuenta='" & sCuenta & "',"
        sSQL = sSQL & "SubCuenta='" & sSubCuenta & "',"
        sSQL = sSQL & "Descripcion='" & sDescripcion & "',"
        sSQL = sSQL & "Nombre1='" & sNombre1 & "',"
        sSQL = sSQL & "Nombre2='" & sNombre2 & "'"

        sSQL = sSQL & " WHERE Nombre = '" & Me.Idkatios & "' AND Nivel = '" & sNivelA & "' AND " & _
                "Pre = '" & sPreA & "' AND Clase = '" & sClaseA & "' AND Grupo = '" & sGrupoA & "' AND " & _
                "Cuenta = '" & sCuentaA & "' AND SubCuenta = '" & sSubCuentaA & "' "

        ' On success this block builds a reply but does not return it. Control moves on to the
        ' structure step, whose outcome becomes the reply. A failure returns the storage error,
        ' and no structure change is attempted.
        If oGSQL.SQL_EjecutaSentencia(sSQL, iError, sError) Then
            Dim xmlResp As New Xml.XmlDocument
            xmlResp.LoadXml("<RESPUESTA><ERROR>0</ERROR></RESPUESTA>")
        Else
            Dim xmlError As New Xml.XmlDocument
            xmlError.LoadXml("<RESPUESTA><ERROR>" & iError & "</ERROR>" & _
                             "<DESCRIPCION>" & sError & "</DESCRIPCION></RESPUESTA>")
            Return xmlError
        End If

        'MODIFICA GRUPO CUENTA SUBCUENTA
        Dim cambioEstructura As Boolean
        Dim sqlSet As String
        Dim sqlWhere As String
        sqlSet = String.Empty
        ' sqlWhere always starts with the company. cambioEstructura starts False, VB's default for
        ' Boolean, and becomes True only when some level below changed.
        sqlWhere = " WHERE Nombre = '" & Me.Idkatios & "' "
        sSQL = "UPDATE PUC1 SET "
        ' Each level with a non-empty old value adds that old value to the WHERE clause. If the
        ' new value differs, the level also appends its assignment to sqlSet. A level whose old
        ' value is empty adds neither, even when a new value was supplied.
        If Not sClaseA.Equals(String.Empty) Then
            If Not sClaseA.Equals(sClase) Then
                cambioEstructura = True
                sqlSet = sqlSet & " clase = '" & sClase & "' "
            End If
            sqlWhere = sqlWhere & " AND clase = '" & sClaseA & "' "
        End If
        If Not sGrupoA.Equals(String.Empty) Then
            If Not sGrupoA.Equals(sGrupo) Then
                cambioEstructura = True
                sqlSet = sqlSet & " grupo = '" & sGrupo & "' "
            End If
            sqlWhere = sqlWhere & " AND grupo = '" & sGrupoA & "' "
        End If
        If Not sCuentaA.Equals(String.Empty) Then
            If Not sCuentaA.Equals(sCuenta) Then
                cambioEstructura = True
                sqlSet = sqlSet & " cuenta = '" & sCuenta & "' "
            End If
            sqlWhere = sqlWhere & " AND cuenta = '" & sCuentaA & "' "
        End If
        If Not sSubCuentaA.Equals(String.Empty) Then
            If Not sSubCuentaA.Equals(sSubCuenta) Then
                cambioEstructura = True
                sqlSet = sqlSet & " subCuenta = '" & sSubCuenta & "' "
            End If
            sqlWhere = sqlWhere & " AND subCuenta = '" & sSubCuentaA & "' "
        End If

        ' For example, old Clase 1, Grupo 10, Cuenta and SubCuenta empty, and new Grupo 11 builds
        ' SET grupo = '11' WHERE Nombre = company AND clase = '1' AND grupo = '10'. The edited row
        ' already holds group 11, so this moves the remaining rows of class 1, group 10.
        If cambioEstructura Then
            sSQL = sSQL & sqlSet & sqlWhere

            If oGSQL.SQL_EjecutaSentencia(sSQL, iError, sError) Then
                Dim xmlResp As New Xml.XmlDocument
                xmlResp.LoadXml("<RESPUESTA><ERROR>0</ERROR></RESPUESTA>")
                Return xmlResp
            Else
                Dim xmlError As New Xml.XmlDocument
                xmlError.LoadXml("<RESPUESTA><ERROR>" & iError & "</ERROR>" & _
                                 "<DESCRIPCION>" & sError & "</DESCRIPCION></RESPUESTA>")
                Return xmlError
            End If
        Else
            ' With no level changed, only the full update above has run, and the reply is ERROR 0.
            Dim xmlResp As New Xml.XmlDocument
            xmlResp.LoadXml("<RESPUESTA><ERROR>0</ERROR></RESPUESTA>")
            Return xmlResp
        End If

    End Function

End Class
