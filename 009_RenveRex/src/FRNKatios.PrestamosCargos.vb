' Reads and writes loan-charge data and a few related tables for the company held in gsIdKatios,
' the key every query and procedure call is scoped by. The read methods build text SQL ending in
' FOR XML AUTO and return the XML from a GSQL helper. The get_PrestamosCargos overloads map that
' XML into PrestamosCargos objects and pass each charge's INTERVALO node to the loan object. The
' prestamosCargos_add overloads call SP_ADDPRESTAMOSCARGOS either on a caller's command, where the
' caller commits, or on a transaction they open, commit or roll back themselves. Results come back
' as a RESPUESTA document carrying an ERROR code.
Imports System.Xml
Imports System.IO
Imports KTSFuncionesLocales
Imports PrisaDex
Imports ElraZo
Imports Microsoft.SqlServer.Server
Imports System.Linq
Partial Public Class FRNKatios


#Region "Buscar"

    
    ''' <summary>
    ''' Returns the IPxFondo rows of the current company as XML; failures are reported only through
    ''' sError, which is discarded, so callers see only what the helper returns.
    ''' </summary>
    Public Function get_IPxEmpresa() As XmlDocument

            Dim oRespuesta As New XmlDocument ' Objeto que almacena los datos de la transacción
            Dim oGSQL As New GSQL(gsConexion)
            Dim lTiempoEjecucion As Long
            Dim strSQL As String
            Dim sError As String = String.Empty
            Dim xDatosActu As XmlDocument


            ' Every literal is built with single quotes doubled before concatenation, e.g. a value
            ' O'Neil is sent as 'O''Neil'; the same pattern is used by all text queries here.
            strSQL = "SELECT * FROM IPxFondo WITH(NOLOCK) WHERE IDKATIOS='" & Replace(gsIdKatios, "'", "''") & "' FOR XML AUTO,TYPE"

            xDatosActu = oGSQL.sql_SeleccionRegistrosXMLTrx(strSQL, lTiempoEjecucion, sError)
            Return xDatosActu

    End Function

    ''' <summary>
    ''' Returns the anticipated-value rows of one credit for the current company, with any matching
    ''' reintegro rows joined on Ctivo and IdKatios.
    ''' </summary>
    Public Function get_ValoresAnticipados(ByVal sCredito As String) As XmlDocument

            Dim oRespuesta As New XmlDocument ' Objeto que almacena los datos de la transacción
            Dim oGSQL As New GSQL(gsConexion)
            Dim lTiempoEjecucion As Long
            Dim strSQL As String
            Dim sError As String = String.Empty
            Dim xDatosActu As XmlDocument

            ' The LEFT JOIN keeps a credit with no reintegro rows; under FOR XML AUTO the
            ' REINTEGROS columns are nested as child elements of each GENERALES element instead of
            ' being flattened into one row.
            strSQL = "SELECT * FROM TVALORESIANTICIPADOS GENERALES WITH(NOLOCK) LEFT JOIN "
            strSQL &= " TVALORESREINTEGROS REINTEGROS WITH(NOLOCK) ON GENERALES.Ctivo = REINTEGROS.CTIVO  AND GENERALES.IdKatios = REINTEGROS.IdKatios "
            strSQL &= " WHERE GENERALES.CTIVO='" & Replace(sCredito, "'", "''") & "' AND GENERALES.IDKATIOS='" & Replace(gsIdKatios, "'", "''") & "' FOR XML AUTO,TYPE"

            xDatosActu = oGSQL.sql_SeleccionRegistrosXMLTrx(strSQL, lTiempoEjecucion, sError)
            Return xDatosActu

    End Function

    ''' <summary>
    ''' Lists FILESYSTEM product ids that also appear as another row's id with its first character
    ''' removed, pairing each with the id that has a leading '0' added.
    ''' </summary>
    Public Function get_FileSErrorxEmpresa() As XmlDocument

            Dim oRespuesta As New XmlDocument ' Objeto que almacena los datos de la transacción
            Dim oGSQL As New GSQL(gsConexion)
            Dim lTiempoEjecucion As Long
            Dim strSQL As String
            Dim sError As String = String.Empty
            Dim xDatosActu As XmlDocument

            ' Example: rows with IdProducto "0123" and "123" give substring "123" in the inner
            ' list, so "123" is returned as Error with Original "0123". The Original column always
            ' prefixes '0', whatever the first character was.
            strSQL = "select distinct(idproducto) as Error , '0' + IdProducto as Original from filesystem where idproducto in ( select distinct(substring(idproducto,2,len(idproducto))) "
            strSQL &= "from filesystem) and IDKATIOS='" & Replace(gsIdKatios, "'", "''") & "' FOR XML AUTO,TYPE"

            xDatosActu = oGSQL.sql_SeleccionRegistrosXMLTrx(strSQL, lTiempoEjecucion, sError)
            Return xDatosActu

    End Function

    ''' <summary>
    ''' Returns code, document number, description and total installment value of the current
    ''' company's loans from Prstms.
    ''' </summary>
    Public Function get_GeneralesPrestamos() As XmlDocument

            Dim oRespuesta As New XmlDocument ' Objeto que almacena los datos de la transacción
            Dim oGSQL As New GSQL(gsConexion)
            Dim lTiempoEjecucion As Long
            Dim strSQL As String
            Dim sError As String = String.Empty
            Dim xDatosActu As XmlDocument

            strSQL = "SELECT CTIVO, NDoc, Descripcion, ValorCuotaTotal  FROM Prstms with(nolock) where idkatios='" & Replace(gsIdKatios, "'", "''") & "'  FOR XML AUTO,TYPE"

            xDatosActu = oGSQL.sql_SeleccionRegistrosXMLTrx(strSQL, lTiempoEjecucion, sError)
            Return xDatosActu

    End Function

    ''' <summary>
    ''' Returns every FILESYSTEM row of the current company for one product id, typically one of the
    ''' ids reported as Error above.
    ''' </summary>
    Public Function get_FileSError(ByVal sIdProducto As String) As XmlDocument

            Dim oRespuesta As New XmlDocument ' Objeto que almacena los datos de la transacción
            Dim oGSQL As New GSQL(gsConexion)
            Dim lTiempoEjecucion As Long
            Dim strSQL As String
            Dim sError As String = String.Empty
            Dim xDatosActu As XmlDocument

            strSQL = "select  *  "
            strSQL &= "from filesystem WHERE  IDKATIOS='" & Replace(gsIdKatios, "'", "''") & "' AND IDPRODUCTO='" & Replace(sIdProducto, "'", "''") & "' FOR XML AUTO,TYPE"

            xDatosActu = oGSQL.sql_SeleccionRegistrosXMLTrx(strSQL, lTiempoEjecucion, sError)
            Return xDatosActu

    End Function

    ''' <summary>
    ''' Writes a new balance on one loan header row, identified by header id, diary id and company;
    ''' the result is whatever SQL_EjecutaSentencia reports.
    ''' </summary>
    Public Function update_PrstmsSaldoEnc(ByVal sIdEncabezado As String, ByVal sIdDiario As String, ByVal dSaldo As String) As Boolean

            Dim oRespuesta As New XmlDocument ' Objeto que almacena los datos de la transacción
            Dim oGSQL As New GSQL(gsConexion)
            Dim lTiempoEjecucion As Long
            Dim strSQL As String
            Dim sError As String = String.Empty
            Dim xDatosActu As XmlDocument


            ' The balance arrives as text and is sent as a quoted literal, so its conversion to
            ' the column's type is done by the server and depends on the string's format.
            strSQL = "UPDATE PRSTMSENC SET SALDO='" & Replace(dSaldo, "'", "''") & "' WHERE IDENCABEZADO='" & Replace(sIdEncabezado, "'", "''") & "' AND IDDIARIO='" & Replace(sIdDiario, "'", "''") & "' AND IDKATIOS='" & Replace(gsIdKatios, "'", "''") & "'"

            Return oGSQL.SQL_EjecutaSentencia(strSQL, lTiempoEjecucion, sError)

    End Function

    ''' <summary>
    ''' Renames a product id in FILESYSTEM and overwrites its PATH, pairing with
    ''' get_FileSErrorxEmpresa, whose Error and Original columns supply old and new ids.
    ''' </summary>
    Public Function update_FileSystemFix(ByVal sOldIdProducto As String, ByVal sNewIdProducto As String, ByVal sPath As String) As Boolean


        Dim oRespuesta As New XmlDocument ' Objeto que almacena los datos de la transacción
        Dim oGSQL As New GSQL(gsConexion)
        Dim lTiempoEjecucion As Long
        Dim strSQL As String
        Dim sError As String = String.Empty
        Dim xDatosActu As XmlDocument


        ' The match is on IDPRODUCTO within the current IDKATIOS. Every such row carrying the old
        ' id gets the new id and the same PATH.
        strSQL = "UPDATE FILESYSTEM SET IDPRODUCTO='" & Replace(sNewIdProducto, "'", "''") & "' , PATH='" & Replace(sPath, "'", "''") & "' WHERE IDPRODUCTO='" & Replace(sOldIdProducto, "'", "''") & "' AND IDKATIOS='" & Replace(gsIdKatios, "'", "''") & "'"

        Return oGSQL.SQL_EjecutaSentencia(strSQL, lTiempoEjecucion, sError)

    End Function


    ''' <summary>
    ''' Returns the loan-diary header row matching header id, loan id and company.
    ''' </summary>
    Public Function get_EncabezadoDiario(ByVal sIdEncabezado As String, ByVal sIdPrestamo As String) As XmlDocument

            Dim oRespuesta As New XmlDocument ' Objeto que almacena los datos de la transacción
            Dim oGSQL As New GSQL(gsConexion)
            Dim lTiempoEjecucion As Long
            Dim strSQL As String
            Dim sError As String = String.Empty
            Dim xDatosActu As XmlDocument

            strSQL = "SELECT * FROM ENCABEZADOPRSTMS WITH(NOLOCK) WHERE IDKATIOS='" & Replace(gsIdKatios, "'", "''") & "' AND IdEncabezado='" & Replace(sIdEncabezado, "'", "''") & "' and IdPrestamo='" & Replace(sIdPrestamo, "'", "''") & "' FOR XML AUTO,TYPE"

            xDatosActu = oGSQL.sql_SeleccionRegistrosXMLTrx(strSQL, lTiempoEjecucion, sError)
            Return xDatosActu

    End Function

    ''' <summary>
    ''' Returns the DIARIO rows of one diary id for the current company, using the helper's own
    ''' connection.
    ''' </summary>
    Public Function get_DetalleDiario(ByVal sIdDiario As String) As XmlDocument

            Dim oRespuesta As New XmlDocument ' Objeto que almacena los datos de la transacción
            Dim oGSQL As New GSQL(gsConexion)
            Dim lTiempoEjecucion As Long
            Dim strSQL As String
            Dim sError As String = String.Empty
            Dim xDatosActu As XmlDocument

            strSQL = "SELECT * FROM DIARIO WITH(NOLOCK) WHERE IDKATIOS='" & Replace(gsIdKatios, "'", "''") & "' AND IDDIARIO='" & Replace(sIdDiario, "'", "''") & "' FOR XML AUTO,TYPE"

            xDatosActu = oGSQL.sql_SeleccionRegistrosXMLTrx(strSQL, lTiempoEjecucion, sError)
            Return xDatosActu

    End Function

    ''' <summary>
    ''' Same query as the single-argument overload but run through the caller's command, so it reads
    ''' inside the caller's transaction.
    ''' </summary>
    Public Function get_DetalleDiario(ByVal sIdDiario As String, ByVal oCmdEjecutar As SqlClient.SqlCommand) As XmlDocument

            Dim oRespuesta As New XmlDocument ' Objeto que almacena los datos de la transacción
            Dim oGSQL As New GSQL(gsConexion)
            Dim lTiempoEjecucion As Long
            Dim strSQL As String
            Dim sError As String = String.Empty
            Dim xDatosActu As XmlDocument

            ' The shared command may still be set up as a stored procedure with parameters from an
            ' earlier call such as prestamosCargos_add; resetting both is required before running
            ' plain text.
            oCmdEjecutar.CommandType = CommandType.Text
            oCmdEjecutar.Parameters.Clear()

            strSQL = "SELECT * FROM DIARIO WITH(NOLOCK) WHERE IDKATIOS='" & Replace(gsIdKatios, "'", "''") & "' AND IDDIARIO='" & Replace(sIdDiario, "'", "''") & "' FOR XML AUTO,TYPE"

            xDatosActu = oGSQL.sql_SeleccionRegistrosXMLTrx(strSQL, oCmdEjecutar, lTiempoEjecucion, sError)
            Return xDatosActu

    End Function

    ''' <summary>
    ''' Loads the charges of one loan into PrestamosCargos objects, letting the loan object load
    ''' each charge's intervals, on the helper's own connection.
    ''' </summary>
    Public Function get_PrestamosCargos(ByVal sIdPrestamo As String, ByVal oPrestamo As PRSTSM) As List(Of PrestamosCargos)

        Dim lTiempoEjecucion As Long

        Dim oRespuesta As New XmlDocument ' Objeto que almacena los datos de la transacción
        Dim sSQL As String
        Dim xDatosActu As XmlDocument
        Dim oGSQL As New GSQL(gsConexion)
        Dim sError As String = String.Empty
        Dim xIntervalos As New XmlDocument
        Dim oCargos As New List(Of PrestamosCargos)

        ' FOR XML AUTO names each row element after the table, which is why rows are later
        ' selected as "PrestamosCargos", and omits attributes for NULL columns, which is why each
        ' attribute is checked before use.
        sSQL = "SELECT * FROM PrestamosCargos with (NOLOCK) WHERE IDKATIOS='" & Replace(gsIdKatios, "'", "''") & "' AND IDPRESTAMO='" & Replace(sIdPrestamo, "'", "''") & "' FOR XML AUTO,TYPE"

        xDatosActu = oGSQL.sql_SeleccionRegistrosXMLTrx(sSQL, lTiempoEjecucion, sError)

        ' The second argument of this helper call is tested as its result code: only 0 walks the
        ' rows, so any other code, including a query with no rows, returns an empty list.
        If lTiempoEjecucion = 0 Then
            For Each oNode As XmlNode In xDatosActu.DocumentElement.SelectNodes("PrestamosCargos")

                Dim oCargo As New PrestamosCargos

                ' Attribute values are text; assignments to non-string properties rely on Visual
                ' Basic's implicit conversion and throw if the text does not convert.
                If oNode.Attributes("IdPrestamo") IsNot Nothing Then oCargo.IdPrestamo = oNode.Attributes("IdPrestamo").InnerText
                If oNode.Attributes("Metodo") IsNot Nothing Then oCargo.Metodo = oNode.Attributes("Metodo").InnerText
                If oNode.Attributes("Valor") IsNot Nothing Then oCargo.Valor = oNode.Attributes("Valor").InnerText
                If oNode.Attributes("FinIncluido") IsNot Nothing Then oCargo.FinIncluido = oNode.Attributes("FinIncluido").InnerText
                If oNode.Attributes("Cuenta") IsNot Nothing Then oCargo.Cuenta = oNode.Attributes("Cuenta").InnerText
                If oNode.Attributes("Nombre") IsNot Nothing Then oCargo.Nombre = oNode.Attributes("Nombre").InnerText
                If oNode.Attributes("TipoCargo") IsNot Nothing Then oCargo.TipoCargo = oNode.Attributes("TipoCargo").InnerText
                If oNode.Attributes("Descripcion") IsNot Nothing Then oCargo.Descripcion = oNode.Attributes("Descripcion").InnerText
                ' A charge with NULL ValorCargo gets 0 here, so callers always receive a numeric
                ' charge value from this overload.
                If oNode.Attributes("ValorCargo") IsNot Nothing Then oCargo.ValorCargo = oNode.Attributes("ValorCargo").InnerText Else oCargo.ValorCargo = 0
                ' XMLConfig holds a serialized document; LoadXml throws on malformed text, and
                ' re-serializing through OuterXml stores a normalized copy on the charge.
                If oNode.Attributes("XMLConfig") IsNot Nothing Then
                    xIntervalos.LoadXml(oNode.Attributes("XMLConfig").InnerText)
                    oCargo.XMLConfig = xIntervalos.OuterXml
                Else
                    ' xIntervalos is shared across the loop, so loading an empty RESPUESTA is what
                    ' stops a charge without XMLConfig from inheriting the previous charge's
                    ' intervals.
                    xIntervalos.LoadXml("<RESPUESTA/>")
                End If
                ' Only the first INTERVALO under RESPUESTA is handed to cargarIntervalos; the loan
                ' object decides how it is applied to the charge.
                If xIntervalos.SelectSingleNode("/RESPUESTA/INTERVALO") IsNot Nothing Then
                    oPrestamo.cargarIntervalos(oCargo, xIntervalos.SelectSingleNode("/RESPUESTA/INTERVALO"))
                End If

                oCargos.Add(oCargo)

            Next

        End If
        ' Closing is attempted even when no rows were read; any error from closing is swallowed so
        ' the list is still returned.
        Try
            oGSQL.closeConnection()
            oGSQL = Nothing
        Catch ex As Exception

        End Try

        Return oCargos

    End Function
    ''' <summary>
    ''' Transactional version: runs on the caller's command, reports the result code through lError
    ''' and maps more columns (Sigla, Orden, Regla, Metodologia), but does not store XMLConfig on
    ''' the charge.
    ''' </summary>
    Public Function get_PrestamosCargos(ByVal sIdPrestamo As String, ByVal oCmdEjecutar As SqlClient.SqlCommand, ByRef lError As Long, ByVal oPrestamo As PRSTSM) As List(Of PrestamosCargos)

        Dim oRespuesta As New XmlDocument ' Objeto que almacena los datos de la transacción
        Dim sSQL As String
        Dim xDatosActu As XmlDocument
        Dim oGSQL As New GSQL(gsConexion)
        Dim sError As String = String.Empty
        Dim xIntervalos As New XmlDocument
        Dim oCargos As New List(Of PrestamosCargos)

        ' Reset the shared command for text execution, since prior calls may have left a
        ' stored-procedure setup on it.
        oCmdEjecutar.CommandType = CommandType.Text
        oCmdEjecutar.Parameters.Clear()

        sSQL = "SELECT * FROM PrestamosCargos with (NOLOCK) WHERE IDKATIOS='" & Replace(gsIdKatios, "'", "''") & "' AND IDPRESTAMO='" & Replace(sIdPrestamo, "'", "''") & "' FOR XML AUTO,TYPE"

        ' lError is cleared first so the value seen afterwards comes from this query alone.
        lError = 0
        xDatosActu = oGSQL.sql_SeleccionRegistrosXMLTrx(sSQL, oCmdEjecutar, lError, sError)
        ' A loan without charges answers "Consulta sin Registros" (1), which is no failure.
        If lError = 1 Then lError = 0
        ' On any code other than 0 or the remapped 1, an empty list is returned and lError carries
        ' the code for the caller to act on.
        If lError = 0 Then

            For Each oNode As XmlNode In xDatosActu.DocumentElement.SelectNodes("PrestamosCargos")

                Dim oCargo As New PrestamosCargos

                If oNode.Attributes("IdPrestamo") IsNot Nothing Then oCargo.IdPrestamo = oNode.Attributes("IdPrestamo").InnerText
                If oNode.Attributes("Metodo") IsNot Nothing Then oCargo.Metodo = oNode.Attributes("Metodo").InnerText
                If oNode.Attributes("Valor") IsNot Nothing Then oCargo.Valor = oNode.Attributes("Valor").InnerText
                If oNode.Attributes("FinIncluido") IsNot Nothing Then oCargo.FinIncluido = oNode.Attributes("FinIncluido").InnerText
                If oNode.Attributes("Cuenta") IsNot Nothing Then oCargo.Cuenta = oNode.Attributes("Cuenta").InnerText
                If oNode.Attributes("Nombre") IsNot Nothing Then oCargo.Nombre = oNode.Attributes("Nombre").InnerText
                If oNode.Attributes("Descripcion") IsNot Nothing Then oCargo.Descripcion = oNode.Attributes("Descripcion").InnerText
                If oNode.Attributes("Sigla") IsNot Nothing Then oCargo.Sigla = oNode.Attributes("Sigla").InnerText
                If oNode.Attributes("Orden") IsNot Nothing Then oCargo.Orden = oNode.Attributes("Orden").InnerText
                If oNode.Attributes("Regla") IsNot Nothing Then oCargo.Regla = oNode.Attributes("Regla").InnerText
                If oNode.Attributes("Metodologia") IsNot Nothing Then oCargo.Metodologia = oNode.Attributes("Metodologia").InnerText
                If oNode.Attributes("TipoCargo") IsNot Nothing Then oCargo.TipoCargo = oNode.Attributes("TipoCargo").InnerText

                ' Unlike the overload above, a NULL ValorCargo leaves the property as the new
                ' object holds it.
                If oNode.Attributes("ValorCargo") IsNot Nothing Then oCargo.ValorCargo = oNode.Attributes("ValorCargo").InnerText
                ' The shared document is reloaded for each row, from XMLConfig or an empty
                ' RESPUESTA, so intervals never carry over between charges.
                If oNode.Attributes("XMLConfig") IsNot Nothing Then
                    xIntervalos.LoadXml(oNode.Attributes("XMLConfig").InnerText)
                Else
                    xIntervalos.LoadXml("<RESPUESTA/>")
                End If
                If xIntervalos.SelectSingleNode("/RESPUESTA/INTERVALO") IsNot Nothing Then
                    oPrestamo.cargarIntervalos(oCargo, xIntervalos.SelectSingleNode("/RESPUESTA/INTERVALO"))
                End If

                oCargos.Add(oCargo)
            Next

        End If

        ' The connection is not closed here; the command and its transaction belong to the caller.
        Return oCargos

    End Function

#End Region

#Region "Adicionar"

    ''' <summary>
    ''' Adds one charge through SP_ADDPRESTAMOSCARGOS on the caller's command, including the
    ''' interval configuration; commit or rollback is left to the caller who owns the transaction.
    ''' </summary>
    Public Function prestamosCargos_add(ByVal sIdPrestamo As String, ByVal sTipoCargo As String, ByVal sNombre As String, ByVal dValor As Double, ByVal bFinIncluido As Integer, ByVal sMetodo As String,
            ByVal sCuenta As String, ByVal dValorCargo As Double, ByVal oCmdEjecutar As SqlClient.SqlCommand, ByRef lError As Long, ByVal xIntervalos As XmlDocument) As XmlDocument

        Dim sError As String

        Dim oRespuesta As New XmlDocument ' Objeto que almacena los datos de la transacción
        Dim oXML As New XmlDocument
        Dim oGSQL As New GSQL(gsConexion)
        Dim oGlobales As Globales = Globales.GetInstance

        Dim oParam As New SqlClient.SqlParameter
        Dim strError As String
        Dim xIntervalosXML As New XmlDocument
        ' The interval document is copied by re-parsing its text, and only that text is sent as
        ' @XMLConfig.
        xIntervalosXML.LoadXml(xIntervalos.OuterXml)

        oCmdEjecutar.Parameters.Clear()
        oCmdEjecutar.CommandType = Data.CommandType.StoredProcedure
        oCmdEjecutar.CommandText = "SP_ADDPRESTAMOSCARGOS"

        oParam = oCmdEjecutar.Parameters.Add("@IdKatios", SqlDbType.VarChar)
        oParam.Value = gsIdKatios

        oParam = oCmdEjecutar.Parameters.Add("@IdPrestamo", SqlDbType.VarChar)
        oParam.Value = sIdPrestamo

        oParam = oCmdEjecutar.Parameters.Add("@TipoCargo", SqlDbType.VarChar)
        oParam.Value = sTipoCargo

        oParam = oCmdEjecutar.Parameters.Add("@Nombre", SqlDbType.VarChar)
        oParam.Value = sNombre

        oParam = oCmdEjecutar.Parameters.Add("@Valor", SqlDbType.Decimal)
        oParam.Value = dValor

        oParam = oCmdEjecutar.Parameters.Add("@FinIncluido", SqlDbType.Int)
        oParam.Value = bFinIncluido

        oParam = oCmdEjecutar.Parameters.Add("@Metodo", SqlDbType.VarChar)
        oParam.Value = sMetodo

        oParam = oCmdEjecutar.Parameters.Add("@Cuenta", SqlDbType.VarChar)
        ' A missing account is sent as an empty string instead of a null parameter value.
        If sCuenta Is Nothing Then
            oParam.Value = ""
        Else
            oParam.Value = sCuenta
        End If

        oParam = oCmdEjecutar.Parameters.Add("@ValorCargo", SqlDbType.VarChar)
        oParam.Value = dValorCargo

        oParam = oCmdEjecutar.Parameters.Add("@XMLConfig", SqlDbType.VarChar)
        oParam.Value = xIntervalosXML.OuterXml

        ' lError receives the procedure's result code and sError its message; both feed the
        ' RESPUESTA built below.
        strError = oGSQL.sql_EjecutarProcedimientoXTransaccion(oCmdEjecutar, lError, sError)

        ' ERROR 0 means success; the caller must still commit on its own command for the row to
        ' persist.
        If lError = 0 Then

            oGSQL.closeConnection()
            oRespuesta.LoadXml("<RESPUESTA><ERROR>0</ERROR></RESPUESTA>")

        Else
            oGSQL.closeConnection()
            ' Error 10004 with the number and message run together: 547 and "conflict" give
            ' "547conflict". The message is escaped before it is inserted into the markup.
            oRespuesta.LoadXml("<RESPUESTA><ERROR>10004</ERROR><DESCRIPCION>" & lError & System.Security.SecurityElement.Escape(sError) & "</DESCRIPCION></RESPUESTA>")

        End If
        Return oRespuesta

    End Function
    Public Function prestamosCargos_add(ByVal oCargo As PrestamosCargos, ByVal oCmdEjecutar As SqlClient.SqlCommand, ByRef lError As Long) As XmlDocument


        Dim sError As String

        Dim oRespuesta As New XmlDocument ' Objeto que almacena los datos de la transacción
        Dim oXML As New XmlDocument
        Dim oGSQL As New GSQL(gsConexion)
        Dim oGlobales As Globales = Globales.GetInstance

        Dim oParam As New SqlClient.SqlParameter
        Dim strError As String
        ' Clearing parameters prevents values from an earlier call on the same command from being
        ' sent twice.
        oCmdEjecutar.Parameters.Clear()
        oCmdEjecutar.CommandType = Data.CommandType.StoredProcedure
        oCmdEjecutar.CommandText = "SP_ADDPRESTAMOSCARGOS"

        oParam = oCmdEjecutar.Parameters.Add("@IdKatios", SqlDbType.VarChar)
        oParam.Value = gsIdKatios

        oParam = oCmdEjecutar.Parameters.Add("@IdPrestamo", SqlDbType.VarChar)
        oParam.Value = oCargo.IdPrestamo

        oParam = oCmdEjecutar.Parameters.Add("@TipoCargo", SqlDbType.VarChar)
        oParam.Value = oCargo.TipoCargo

        oParam = oCmdEjecutar.Parameters.Add("@Nombre", SqlDbType.VarChar)
        oParam.Value = oCargo.Nombre

        oParam = oCmdEjecutar.Parameters.Add("@Valor", SqlDbType.Decimal)
        oParam.Value = oCargo.Valor

        oParam = oCmdEjecutar.Parameters.Add("@FinIncluido", SqlDbType.Int)
        oParam.Value = oCargo.FinIncluido

        oParam = oCmdEjecutar.Parameters.Add("@Metodo", SqlDbType.VarChar)
        oParam.Value = oCargo.Metodo

        oParam = oCmdEjecutar.Parameters.Add("@Cuenta", SqlDbType.VarChar)
        oParam.Value = oCargo.Cuenta

        oParam = oCmdEjecutar.Parameters.Add("@ValorCargo", SqlDbType.Decimal)
        oParam.Value = oCargo.ValorCargo
        Dim sErrorAdicional As String
        ' The procedure's message goes to sErrorAdicional, which is the text escaped into
        ' DESCRIPCION on failure.
        strError = oGSQL.sql_EjecutarProcedimientoXTransaccion(oCmdEjecutar, lError, sErrorAdicional)

        If lError = 0 Then

            oGSQL.closeConnection()
            oRespuesta.LoadXml("<RESPUESTA><ERROR>0</ERROR></RESPUESTA>")

        Else
            oGSQL.closeConnection()
            oRespuesta.LoadXml("<RESPUESTA><ERROR>10004</ERROR><DESCRIPCION>" & lError & System.Security.SecurityElement.Escape(sErrorAdicional) & "</DESCRIPCION></RESPUESTA>")

        End If
        Return oRespuesta
    End Function

    ''' <summary>
    ''' Adds a charge from an object inside a transaction this method opens, and commits or rolls
    ''' back before returning.
    ''' </summary>
    Public Function prestamosCargos_add(ByVal oCargo As PrestamosCargos, ByRef lError As Long) As XmlDocument


        Dim sError As String

        Dim oRespuesta As New XmlDocument ' Objeto que almacena los datos de la transacción
        Dim oXML As New XmlDocument
        Dim oGSQL As New GSQL(gsConexion)

        Dim strError As String

        Dim oCmdEjecutar As SqlClient.SqlCommand
        Dim sErrorAdicional As String
        ' crearTransaccion yields the command bound to a new transaction; on failure it returns
        ' Nothing with lError and sErrorAdicional set.
        oCmdEjecutar = oGSQL.crearTransaccion(lError, sErrorAdicional)
        ' When no transaction could be opened the method returns Nothing rather than a RESPUESTA
        ' document, so callers must test for Nothing before reading ERROR.
        If oCmdEjecutar Is Nothing Then
            oGSQL.closeConnection()
            Return Nothing
        End If

        Dim oGlobales As Globales = Globales.GetInstance

        Dim oParam As New SqlClient.SqlParameter

        oCmdEjecutar.Parameters.Clear()
        oCmdEjecutar.CommandType = Data.CommandType.StoredProcedure
        oCmdEjecutar.CommandText = "SP_ADDPRESTAMOSCARGOS"

        oParam = oCmdEjecutar.Parameters.Add("@IdKatios", SqlDbType.VarChar)
        oParam.Value = gsIdKatios

        oParam = oCmdEjecutar.Parameters.Add("@IdPrestamo", SqlDbType.VarChar)
        oParam.Value = oCargo.IdPrestamo

        oParam = oCmdEjecutar.Parameters.Add("@TipoCargo", SqlDbType.VarChar)
        oParam.Value = oCargo.TipoCargo

        oParam = oCmdEjecutar.Parameters.Add("@Nombre", SqlDbType.VarChar)
        oParam.Value = oCargo.Nombre

        oParam = oCmdEjecutar.Parameters.Add("@Valor", SqlDbType.Decimal)
        oParam.Value = oCargo.Valor

        oParam = oCmdEjecutar.Parameters.Add("@FinIncluido", SqlDbType.Int)
        oParam.Value = oCargo.FinIncluido

        oParam = oCmdEjecutar.Parameters.Add("@Metodo", SqlDbType.VarChar)
        oParam.Value = oCargo.Metodo

        oParam = oCmdEjecutar.Parameters.Add("@Cuenta", SqlDbType.VarChar)
        oParam.Value = oCargo.Cuenta

        oParam = oCmdEjecutar.Parameters.Add("@ValorCargo", SqlDbType.Decimal)
        oParam.Value = oCargo.ValorCargo

        ' Runs the procedure inside the transaction opened above; lError decides the branch below.
        strError = oGSQL.sql_EjecutarProcedimientoXTransaccion(oCmdEjecutar, lError, sErrorAdicional)

        ' Commit happens only on code 0, and the connection is closed after committing so the
        ' change is not lost with it.
        If lError = 0 Then
            oCmdEjecutar.Transaction.Commit()
            oGSQL.closeConnection()
            oRespuesta.LoadXml("<RESPUESTA><ERROR>0</ERROR></RESPUESTA>")

        Else
            ' Any nonzero code undoes the insert before the connection is closed, and the
            ' RESPUESTA carries 10004 with the code and escaped message.
            oCmdEjecutar.Transaction.Rollback()
            oGSQL.closeConnection()
            oRespuesta.LoadXml("<RESPUESTA><ERROR>10004</ERROR><DESCRIPCION>" & lError & System.Security.SecurityElement.Escape(sErrorAdicional) & "</DESCRIPCION></RESPUESTA>")

        End If
        Return oRespuesta
    End Function


    ''' <summary>
    ''' Adds a charge from loose values in its own transaction, without an account-type check or
    ''' interval configuration, and commits or rolls back before returning.
    ''' </summary>
    Public Function prestamosCargos_add(ByVal sIdPrestamo As String, ByVal sTipoCargo As String, ByVal sNombre As String, ByVal dValor As Double, ByVal bFinIncluido As Integer, ByVal sMetodo As String, ByVal sCuenta As String) As XmlDocument


        Dim lError As Long
        Dim sError As String

        Dim oRespuesta As New XmlDocument ' Objeto que almacena los datos de la transacción
        Dim oXML As New XmlDocument
        Dim oGSQL As New GSQL(gsConexion)
        Dim oGlobales As Globales = Globales.GetInstance

        Dim oParam As New SqlClient.SqlParameter
        Dim strError As String
        Dim oCmdEjecutar As SqlClient.SqlCommand
        ' Returns Nothing when the transaction cannot be created, leaving lError and strError as
        ' crearTransaccion set them.
        oCmdEjecutar = oGSQL.crearTransaccion(lError, strError)
        If oCmdEjecutar Is Nothing Then
            oGSQL.closeConnection()
            Return Nothing
        End If
        ' Parameters are added here without clearing first, so the command from crearTransaccion
        ' is taken to start empty.
        oCmdEjecutar.CommandType = Data.CommandType.StoredProcedure
        oCmdEjecutar.CommandText = "SP_ADDPRESTAMOSCARGOS"

        oParam = oCmdEjecutar.Parameters.Add("@IdKatios", SqlDbType.VarChar)
        oParam.Value = gsIdKatios

        oParam = oCmdEjecutar.Parameters.Add("@IdPrestamo", SqlDbType.VarChar)
        oParam.Value = sIdPrestamo

        oParam = oCmdEjecutar.Parameters.Add("@TipoCargo", SqlDbType.VarChar)
        oParam.Value = sTipoCargo

        oParam = oCmdEjecutar.Parameters.Add("@Nombre", SqlDbType.VarChar)
        oParam.Value = sNombre

        oParam = oCmdEjecutar.Parameters.Add("@Valor", SqlDbType.Decimal)
        oParam.Value = dValor

        oParam = oCmdEjecutar.Parameters.Add("@FinIncluido", SqlDbType.Int)
        oParam.Value = bFinIncluido

        oParam = oCmdEjecutar.Parameters.Add("@Metodo", SqlDbType.VarChar)
        oParam.Value = sMetodo

        oParam = oCmdEjecutar.Parameters.Add("@Cuenta", SqlDbType.VarChar)
        oParam.Value = sCuenta

        oParam = oCmdEjecutar.Parameters.Add("@ValorCargo", SqlDbType.Decimal)
        oParam.Value = dValor

        ' The procedure's message lands in strError, which is escaped into DESCRIPCION on failure.
        sError = oGSQL.sql_EjecutarProcedimientoXTransaccion(oCmdEjecutar, lError, strError)

        ' Same outcome as the object-based overload: code 0 commits and answers ERROR 0; any other
        ' code rolls back and answers 10004.
        If lError = 0 Then
            oCmdEjecutar.Transaction.Commit()
            oGSQL.closeConnection()
            oRespuesta.LoadXml("<RESPUESTA><ERROR>0</ERROR></RESPUESTA>")

        Else
            oCmdEjecutar.Transaction.Rollback()
            oGSQL.closeConnection()
            oRespuesta.LoadXml("<RESPUESTA><ERROR>10004</ERROR><DESCRIPCION>" & lError & System.Security.SecurityElement.Escape(strError) & "</DESCRIPCION></RESPUESTA>")

        End If
        Return oRespuesta
    End Function


#End Region


End Class
