' Reads and writes pagaduria records in SQL Server through a GSQL helper built on gsConexion, with
' one read method and two write methods. The methods share no state beyond that connection string
' and Idkatios, which the update uses and which is not a parameter. empresa_Pagadurias builds a
' joined SELECT as text, escaping quotes by hand, and returns the rows as XML elements named p,
' produced by FOR XML RAW. Pagaduria_upd sends one positional call to SP_UPDPagaduria as a plain
' SQL string. pagaduria_add instead puts typed SqlParameters on a transaction-bound command for
' SP_ADDPagaduria and reads most of its settings from a /PAGADURIA XML document. The add path
' itself commits or rolls back and closes the connection after the procedure runs.
Imports System.Xml
Imports PrisaDex
Imports System.Data.SqlClient

Partial Public Class FRNKatios


    ''' <summary>
    ''' Returns pagaduria rows for one idLorrinix, optionally narrowed to one document number (NDoc)
    ''' and one code (sCodigo); an empty string for either means no filter on it. sIDProducto
    ''' selects which Producto entry inside the productos column supplies the DIncorporacionLibranza
    ''' and Estado columns.
    ''' </summary>
    Public Function empresa_Pagadurias(ByVal idLorrinix As String, ByVal NDoc As String, ByVal sCodigo As String, ByVal sIDProducto As String) As XmlDocument
        Dim sSQL As String
        Dim SWhere_Codigo As String
        sSQL = ""
        Dim NRegistros As Long
        Dim xmlRespuesta As XmlDocument
        Dim oG As Globales
        Dim oGSQL As New GSQL(gsConexion)
        xmlRespuesta = New XmlDocument

        oG = Globales.GetInstance()

        SWhere_Codigo = ""

        If sCodigo <> "" Then
            ' The leading " and" lets this be appended straight after the idLorrinix condition.
            ' Single quotes are doubled so the code stays inside the T-SQL literal, e.g. O'Neil
            ' becomes O''Neil.
            SWhere_Codigo = " and pvf.CodigoPag='" & Replace(sCodigo, "'", "''") & "' "
        End If

        ' The two queries are identical except that this one also filters on pvf.NDoc, so any
        ' change to columns, joins or the product lookup has to be made in both branches.
        If NDoc <> "" Then
            ' The inner joins return a PagaduriaVF row only if it has matches in all four other
            ' tables; PagaduriaNovedades and PagaduriaIncorporaciones match on idkatios, the other
            ' two on idLorrinix. OpDescuentoVacaciones and NMaxCreditosAsociado are always 0 here,
            ' whatever is stored. On each row, productos is cast to xml: [1] takes the first
            ' Producto whose Nombre attribute equals sIDProducto, and value() yields NULL when
            ' none matches, so RAW mode then leaves that attribute off the p element.
            sSQL = "  select pvf.idLorrinix, pvf.TDoc, pvf.NDoc, pg.Periodicidad, pg.FechaNomina, pn.FechaNovedades , " & _
                   "  pin.DiasEntregaVisacion as 'DVisacionLibranza', " & _
                   " 0 as 'OpDescuentoVacaciones', pid.ProteccionSalarial as NominaProteccion, " & _
                   " 0 as NMaxCreditosAsociado, pvf.CodigoPag  as Codigo, pvf.Nombre, " & _
                   " CAST(pvf.productos AS xml).value('(/RESPUESTA/Producto[@Nombre=""" & Replace(sIDProducto, "'", "''") & """])[1]/@DIncorporacion', 'nvarchar(max)') DIncorporacionLibranza, " & _
                   " CAST(pvf.productos AS xml).value('(/RESPUESTA/Producto[@Nombre=""" & Replace(sIDProducto, "'", "''") & """])[1]/@Activo', 'nvarchar(max)') Estado  " & _
                   " from PagaduriaVF pvf " & _
                   " inner join PagaduriaPagos pg on pvf.CodigoPag = pg.CodigoPag and pvf.idLorrinix = pg.idLorrinix " & _
                   " inner join PagaduriaNovedades pn on pn.codigopag= pvf.codigopag and pn.idkatios= pvf.idkatios  " & _
                   " inner join PagaduriaIncorporaciones pin on pin.codigopag= pvf.codigopag and pin.idkatios= pvf.idkatios  " & _
                   " inner join PagaduriaIngresosDeducciones pid on pid.CodigoPag = pvf.CodigoPag and pid.idLorrinix = pvf.idLorrinix  " & _
                   " where  pvf.NDoc ='" & Replace(NDoc, "'", "''") & "' and pvf.idLorrinix ='" & Replace(idLorrinix, "'", "''") & "' " & SWhere_Codigo & _
                   "  for xml raw('p'), type "
        Else
            ' Without the NDoc filter, every pagaduria of idLorrinix that passes the joins and the
            ' optional code filter is returned.
            sSQL = "  select pvf.idLorrinix, pvf.TDoc, pvf.NDoc, pg.Periodicidad, pg.FechaNomina, pn.FechaNovedades , " & _
                   "  pin.DiasEntregaVisacion as 'DVisacionLibranza', " & _
                   " 0 as 'OpDescuentoVacaciones', pid.ProteccionSalarial as NominaProteccion, " & _
                   " 0 as NMaxCreditosAsociado, pvf.CodigoPag  as Codigo, pvf.Nombre, " & _
                   " CAST(pvf.productos AS xml).value('(/RESPUESTA/Producto[@Nombre=""" & Replace(sIDProducto, "'", "''") & """])[1]/@DIncorporacion', 'nvarchar(max)') DIncorporacionLibranza, " & _
                   " CAST(pvf.productos AS xml).value('(/RESPUESTA/Producto[@Nombre=""" & Replace(sIDProducto, "'", "''") & """])[1]/@Activo', 'nvarchar(max)') Estado  " & _
                   " from PagaduriaVF pvf " & _
                   " inner join PagaduriaPagos pg on pvf.CodigoPag = pg.CodigoPag and pvf.idLorrinix = pg.idLorrinix " & _
                   " inner join PagaduriaNovedades pn on pn.codigopag= pvf.codigopag and pn.idkatios= pvf.idkatios  " & _
                   " inner join PagaduriaIncorporaciones pin on pin.codigopag= pvf.codigopag and pin.idkatios= pvf.idkatios  " & _
                   " inner join PagaduriaIngresosDeducciones pid on pid.CodigoPag = pvf.CodigoPag and pid.idLorrinix = pvf.idLorrinix  " & _
                   " where  pvf.idLorrinix ='" & Replace(idLorrinix, "'", "''") & "' " & SWhere_Codigo & _
                   "  for xml raw('p'), type "
        End If

        ' FOR XML with TYPE makes the server return a single xml value, and the helper's result is
        ' returned as this method's XmlDocument; the row count and error arguments are not
        ' examined here.
        Return oGSQL.sql_SeleccionRegistrosXML(sSQL, NRegistros, "")

    End Function

    ''' <summary>
    ''' Updates one pagaduria by calling SP_UPDPagaduria with the trimmed text of each argument plus
    ''' Idkatios, and returns the text the SQL helper reports.
    ''' </summary>
    Public Function Pagaduria_upd(tdoc As String, Ndoc As String, tdoccontacto As String, ndoccontacto As String, periodicidad As String,
                                  fechanomina As String, fechanovedad As String, plantilla As String, proceso As String, nombre As String,
                                  nombrecontacto As String, sSector As String, sProducto As String) As String

        Dim oG As Globales
        Dim nRegistros As Long
        Dim sRespuesta As String
        Dim sError As String
        Dim xmlRespuesta As XmlDocument
        Dim xml As XmlDocument
        Dim oGSQL As New GSQL(gsConexion)
        Dim sSQL As String
        xml = New XmlDocument
        xmlRespuesta = New XmlDocument
        oG = Globales.GetInstance()
        ' T-SQL runs a procedure named without EXEC when it is first in the batch. Arguments are
        ' positional, so this order is what the procedure receives: Idkatios first, and
        ' nombrecontacto before nombre, the reverse of the parameter list. Each value is trimmed
        ' and has single quotes doubled, e.g. " ab'c " arrives as 'ab''c'.
        sSQL = "SP_UPDPagaduria '" & Replace(Trim(Idkatios), "'", "''") & "','" & Replace(Trim(tdoc), "'", "''") & "','" & Replace(Trim(Ndoc), "'", "''") & "','" & Replace(Trim(tdoccontacto), "'", "''") & "','" & Replace(Trim(ndoccontacto), "'", "''") & "','" & _
            Replace(Trim(periodicidad), "'", "''") & "','" & Replace(Trim(fechanomina), "'", "''") & "','" & Replace(Trim(fechanovedad), "'", "''") & "','" & Replace(Trim(plantilla), "'", "''") & "','" & Replace(Trim(proceso), "'", "''") & "','" & _
            Replace(Trim(nombrecontacto), "'", "''") & "','" & Replace(Trim(nombre), "'", "''") & "','" & Replace(Trim(sSector), "'", "''") & "','" & Replace(Trim(sProducto), "'", "''") & "'"

        ' Only sRespuesta reaches the caller; sError and nRegistros stay local to this method.
        sRespuesta = oGSQL.SQL_EjecutaSentencia(sSQL, nRegistros, sError)

        Return sRespuesta

    End Function

    ''' <summary>
    ''' Inserts a pagaduria through SP_ADDPagaduria inside a transaction. The positional arguments
    ''' fill the first group of procedure parameters. xParamtros must have a /PAGADURIA root with
    ''' one child element per further setting. Returns the procedure's text on success, the helper's
    ''' error text when it reports a nonzero count, or Nothing when no transaction could be opened.
    ''' </summary>
    Public Function pagaduria_add(ByVal IdLorrinix As String, _
                                 ByVal TDoc As String, _
                                 ByVal NDoc As String, _
                                 ByVal Periodicidad As String, _
                                 ByVal FechaNomina As Integer, _
                                 ByVal FechaNovedades As Integer, _
                                 ByVal Plantilla As String, _
                                 ByVal Proceso As String, _
                                 ByVal DIncorporacionLibranza As Integer, _
                                 ByVal ContactoPrincipal As String, _
                                 ByVal ContactoNomina As String, _
                                 ByVal ContactoTesoreria As String, _
                                 ByVal ContactoNovedades As String, _
                                 ByVal FechaPTercero As Integer, _
                                 ByVal FechaCNovedades As Integer, _
                                 ByVal FechaInconsistencias As Integer, _
                                 ByVal FechaListadoPagos As Integer, _
                                 ByVal DVisacionLibranza As String, _
                                 ByVal OpDescuentoVacaciones As String, _
                                 ByVal NominaProteccion As String, _
                                 ByVal NMaxCreditosAsociad As Integer, _
                                 ByVal PCompraCartera As String, _
                                 ByVal InfoVLCC As String, _
                                 ByVal InfoRNCC As String, _
                                 ByVal Observaciones As String, _
                                 ByVal NDoccContacto As String, _
                                 ByVal TDoccContacto As String, _
                                 ByVal TipoEjecucion As Integer, _
                                 ByVal Descripcion As String, _
                                 ByVal CodigoOficina As String, _
                                 ByVal EmpresasAsociadas As String, _
                                 ByVal PGContratos As String, _
                                 ByVal sSector As String, _
                                 ByVal sProducto As String, _
                                 xParamtros As XmlDocument, _
                                 Optional ByVal Codigo As String = "", _
                                 Optional ByVal PGVariables As String = "") As String

        Dim sRetorno As String
        Dim sError As String
        Dim oG As Globales

        Dim nRegistros As Long
        Dim xml As XmlDocument
        Dim xmlRespuesta As XmlDocument
        Dim oGsql As New GSQL(gsConexion)
        Dim parametro As New SqlParameter
        Dim sqlComando As SqlCommand

        xml = New XmlDocument
        xmlRespuesta = New XmlDocument
        oG = Globales.GetInstance()

        ' crearTransaccion hands back the command whose Transaction is later committed or rolled
        ' back, so this same command object must be the one executed.
        sqlComando = oGsql.crearTransaccion(nRegistros, sError)
        ' Nothing means the transaction could not be created: the connection is closed and the
        ' caller gets Nothing rather than an error string, so callers have to test for it.
        If sqlComando Is Nothing Then
            oGsql.closeConnection()
            Return Nothing
        End If
        ' With CommandType.StoredProcedure the text is a bare procedure name and parameters are
        ' bound by name, so the order of the Add calls does not matter, unlike the positional
        ' string in Pagaduria_upd.
        sqlComando.CommandType = CommandType.StoredProcedure
        sqlComando.CommandText = "SP_ADDPagaduria"

        ' Parameter names must match SP_ADDPagaduria exactly, e.g. @NMaxCreditosAsociado takes
        ' NMaxCreditosAsociad and @CodigoOfician takes CodigoOficina. Integer arguments such as
        ' FechaNomina go into VarChar parameters and are converted to text when the command runs.
        parametro = sqlComando.Parameters.Add("@IdLorrinix", SqlDbType.VarChar)
        parametro.Value = IdLorrinix
        parametro = sqlComando.Parameters.Add("@TDoc", SqlDbType.VarChar)
        parametro.Value = TDoc
        parametro = sqlComando.Parameters.Add("@NDoc", SqlDbType.VarChar)
        parametro.Value = NDoc
        parametro = sqlComando.Parameters.Add("@Periodicidad", SqlDbType.VarChar)
        parametro.Value = Periodicidad
        parametro = sqlComando.Parameters.Add("@FechaNomina", SqlDbType.VarChar)
        parametro.Value = FechaNomina
        parametro = sqlComando.Parameters.Add("@FechaNovedades", SqlDbType.VarChar)
        parametro.Value = FechaNovedades
        parametro = sqlComando.Parameters.Add("@Plantilla", SqlDbType.VarChar)
        parametro.Value = Plantilla
        parametro = sqlComando.Parameters.Add("@Proceso", SqlDbType.VarChar)
        parametro.Value = Proceso
        parametro = sqlComando.Parameters.Add("@DIncorporacionLibranza", SqlDbType.VarChar)
        parametro.Value = DIncorporacionLibranza
        parametro = sqlComando.Parameters.Add("@ContactoPrincipal", SqlDbType.VarChar)
        parametro.Value = ContactoPrincipal
        parametro = sqlComando.Parameters.Add("@ContactoNomina", SqlDbType.VarChar)
        parametro.Value = ContactoNomina
        parametro = sqlComando.Parameters.Add("@ContactoTesoreria", SqlDbType.VarChar)
        parametro.Value = ContactoTesoreria
        parametro = sqlComando.Parameters.Add("@ContactoNovedades", SqlDbType.VarChar)
        parametro.Value = ContactoNovedades
        parametro = sqlComando.Parameters.Add("@FechaPTercero", SqlDbType.VarChar)
        parametro.Value = FechaPTercero
        parametro = sqlComando.Parameters.Add("@FechaCNovedades", SqlDbType.VarChar)
        parametro.Value = FechaCNovedades
        parametro = sqlComando.Parameters.Add("@FechaInconsistencias", SqlDbType.VarChar)
        parametro.Value = FechaInconsistencias
        parametro = sqlComando.Parameters.Add("@FechaListadoPagos", SqlDbType.VarChar)
        parametro.Value = FechaListadoPagos
        parametro = sqlComando.Parameters.Add("@DVisacionLibranza", SqlDbType.VarChar)
        parametro.Value = DVisacionLibranza
        parametro = sqlComando.Parameters.Add("@OpDescuentoVacaciones", SqlDbType.VarChar)
        parametro.Value = OpDescuentoVacaciones
        parametro = sqlComando.Parameters.Add("@NominaProteccion", SqlDbType.VarChar)
        parametro.Value = NominaProteccion
        parametro = sqlComando.Parameters.Add("@NMaxCreditosAsociado", SqlDbType.VarChar)
        parametro.Value = NMaxCreditosAsociad
        parametro = sqlComando.Parameters.Add("@PCompraCartera", SqlDbType.VarChar)
        parametro.Value = PCompraCartera
        parametro = sqlComando.Parameters.Add("@InfoVLCC", SqlDbType.VarChar)
        parametro.Value = InfoVLCC
        parametro = sqlComando.Parameters.Add("@InfoRNCC", SqlDbType.VarChar)
        parametro.Value = InfoRNCC
        parametro = sqlComando.Parameters.Add("@Observaciones", SqlDbType.VarChar)
        parametro.Value = Observaciones
        parametro = sqlComando.Parameters.Add("@NDoccContacto", SqlDbType.VarChar)
        parametro.Value = NDoccContacto
        parametro = sqlComando.Parameters.Add("@TDoccContacto", SqlDbType.VarChar)
        parametro.Value = TDoccContacto
        parametro = sqlComando.Parameters.Add("@TipoEjecucion", SqlDbType.VarChar)
        parametro.Value = TipoEjecucion
        parametro = sqlComando.Parameters.Add("@Descripcion", SqlDbType.VarChar)
        parametro.Value = Descripcion
        parametro = sqlComando.Parameters.Add("@CodigoOfician", SqlDbType.VarChar)
        parametro.Value = CodigoOficina
        parametro = sqlComando.Parameters.Add("@EmpresasAsociadas", SqlDbType.VarChar)
        parametro.Value = EmpresasAsociadas
        parametro = sqlComando.Parameters.Add("@PGContratos", SqlDbType.VarChar)
        parametro.Value = PGContratos
        ' Codigo and PGVariables default to empty strings, so both parameters are always sent, as
        ' empty text when the caller omits them.
        parametro = sqlComando.Parameters.Add("@Codigo", SqlDbType.VarChar)
        parametro.Value = Codigo
        parametro = sqlComando.Parameters.Add("@PGVariables", SqlDbType.VarChar)
        parametro.Value = PGVariables
        parametro = sqlComando.Parameters.Add("@Sector", SqlDbType.VarChar)
        parametro.Value = sSector
        parametro = sqlComando.Parameters.Add("@Productos", SqlDbType.VarChar)
        parametro.Value = sProducto


        ' SelectSingleNode returns Nothing for an absent element, and reading InnerText then
        ' throws. Every element below except ESTADO must therefore exist, or the insert is
        ' abandoned through the Catch.
        Try
        parametro = sqlComando.Parameters.Add("@TIPOVINCULACION", SqlDbType.VarChar)
        parametro.Value = xParamtros.SelectSingleNode("/PAGADURIA/TIPOVINCULACION").InnerText

        parametro = sqlComando.Parameters.Add("@FECHACREACION", SqlDbType.VarChar)
        parametro.Value = xParamtros.SelectSingleNode("/PAGADURIA/FECHACREACION").InnerText

        parametro = sqlComando.Parameters.Add("@PAGINAWEB", SqlDbType.VarChar)
        parametro.Value = xParamtros.SelectSingleNode("/PAGADURIA/PAGINAWEB").InnerText

        parametro = sqlComando.Parameters.Add("@TOTALFUNCIONARIOS", SqlDbType.VarChar)
        parametro.Value = xParamtros.SelectSingleNode("/PAGADURIA/TOTALFUNCIONARIOS").InnerText

        parametro = sqlComando.Parameters.Add("@TIPOACTIVIDAD", SqlDbType.VarChar)
        parametro.Value = xParamtros.SelectSingleNode("/PAGADURIA/TIPOACTIVIDAD").InnerText

        ' Int parameters are given the element text as a string, and it is converted when the
        ' command runs. Text that is not a whole number, such as an empty element, fails during
        ' execution, which is also inside this Try.
        parametro = sqlComando.Parameters.Add("@ENTIDADESESTATALES", SqlDbType.Int)
        parametro.Value = xParamtros.SelectSingleNode("/PAGADURIA/ENTIDADESESTATALES").InnerText

        parametro = sqlComando.Parameters.Add("@NOMINADCTO", SqlDbType.Int)
        parametro.Value = xParamtros.SelectSingleNode("/PAGADURIA/NOMINADCTO").InnerText

        parametro = sqlComando.Parameters.Add("@DIASLIBINV", SqlDbType.Int)
        parametro.Value = xParamtros.SelectSingleNode("/PAGADURIA/DIASLIBINV").InnerText

        parametro = sqlComando.Parameters.Add("@DIASCOMPRACARTERA", SqlDbType.Int)
        parametro.Value = xParamtros.SelectSingleNode("/PAGADURIA/DIASCOMPRACARTERA").InnerText

        parametro = sqlComando.Parameters.Add("@FECHAPNOVEDADES", SqlDbType.Int)
        parametro.Value = xParamtros.SelectSingleNode("/PAGADURIA/FECHAPNOVEDADES").InnerText

        parametro = sqlComando.Parameters.Add("@TIPOAREPORTE", SqlDbType.Int)
        parametro.Value = xParamtros.SelectSingleNode("/PAGADURIA/TIPOAREPORTE").InnerText

        parametro = sqlComando.Parameters.Add("@MEDIOENVIO", SqlDbType.Int)
        parametro.Value = xParamtros.SelectSingleNode("/PAGADURIA/MEDIOENVIO").InnerText

        parametro = sqlComando.Parameters.Add("@RESPNOVEDADES", SqlDbType.VarChar)
        parametro.Value = xParamtros.SelectSingleNode("/PAGADURIA/RESPNOVEDADES").InnerText

        parametro = sqlComando.Parameters.Add("@CARGORESPNOVEDADES", SqlDbType.VarChar)
        parametro.Value = xParamtros.SelectSingleNode("/PAGADURIA/CARGORESPNOVEDADES").InnerText

        parametro = sqlComando.Parameters.Add("@ESTRUCTURNOVEDADES", SqlDbType.Int)
        parametro.Value = xParamtros.SelectSingleNode("/PAGADURIA/ESTRUCTURNOVEDADES").InnerText

        parametro = sqlComando.Parameters.Add("@MAILNOVEDADES", SqlDbType.VarChar)
        parametro.Value = xParamtros.SelectSingleNode("/PAGADURIA/MAILNOVEDADES").InnerText

        parametro = sqlComando.Parameters.Add("@REQUIEREVISACION", SqlDbType.Int)
        parametro.Value = xParamtros.SelectSingleNode("/PAGADURIA/REQUIEREVISACION").InnerText

        parametro = sqlComando.Parameters.Add("@DIASENTREGAVISACION", SqlDbType.VarChar)
        parametro.Value = xParamtros.SelectSingleNode("/PAGADURIA/DIASENTREGAVISACION").InnerText

        parametro = sqlComando.Parameters.Add("@RESPONSABLEVISACION", SqlDbType.VarChar)
        parametro.Value = xParamtros.SelectSingleNode("/PAGADURIA/RESPONSABLEVISACION").InnerText

        parametro = sqlComando.Parameters.Add("@DSCTOSCOLA", SqlDbType.Int)
        parametro.Value = xParamtros.SelectSingleNode("/PAGADURIA/DSCTOSCOLA").InnerText

        parametro = sqlComando.Parameters.Add("@PIGNORACUOTA", SqlDbType.Int)
        parametro.Value = xParamtros.SelectSingleNode("/PAGADURIA/PIGNORACUOTA").InnerText

        parametro = sqlComando.Parameters.Add("@MEDIOENVIOPAGO", SqlDbType.Int)
        parametro.Value = xParamtros.SelectSingleNode("/PAGADURIA/MEDIOENVIOPAGO").InnerText

        parametro = sqlComando.Parameters.Add("@FENTREGAPAGO", SqlDbType.Int)
        parametro.Value = xParamtros.SelectSingleNode("/PAGADURIA/FENTREGAPAGO").InnerText

        parametro = sqlComando.Parameters.Add("@PAGOTERCEROS", SqlDbType.Int)
        parametro.Value = xParamtros.SelectSingleNode("/PAGADURIA/PAGOTERCEROS").InnerText

        parametro = sqlComando.Parameters.Add("@RESPONSABLELISTADOS", SqlDbType.Int)
        parametro.Value = xParamtros.SelectSingleNode("/PAGADURIA/RESPONSABLELISTADOS").InnerText

        parametro = sqlComando.Parameters.Add("@RESPRECOLLISTADOSPAG", SqlDbType.VarChar)
        parametro.Value = xParamtros.SelectSingleNode("/PAGADURIA/RESPRECOLLISTADOSPAG").InnerText

        parametro = sqlComando.Parameters.Add("@SOPORTESENVIONOVEDAD", SqlDbType.VarChar)
        parametro.Value = xParamtros.SelectSingleNode("/PAGADURIA/SOPORTESENVIONOVEDAD").InnerText

        parametro = sqlComando.Parameters.Add("@DCTOVISACIONLIBRANZA", SqlDbType.VarChar)
        parametro.Value = xParamtros.SelectSingleNode("/PAGADURIA/DCTOVISACIONLIBRANZA").InnerText

        parametro = sqlComando.Parameters.Add("@PERMITECOMPCARTERA", SqlDbType.Int)
        parametro.Value = xParamtros.SelectSingleNode("/PAGADURIA/PERMITECOMPCARTERA").InnerText

        parametro = sqlComando.Parameters.Add("@DCTOVISACIOLIBCOMCARTERA", SqlDbType.Int)
        parametro.Value = xParamtros.SelectSingleNode("/PAGADURIA/DCTOVISACIOLIBCOMCARTERA").InnerText

        parametro = sqlComando.Parameters.Add("@FUNCIONARIOCERTLABORAL", SqlDbType.VarChar)
        parametro.Value = xParamtros.SelectSingleNode("/PAGADURIA/FUNCIONARIOCERTLABORAL").InnerText

        parametro = sqlComando.Parameters.Add("@ENTREGADESPRENDIBLENOMINA", SqlDbType.Int)
        parametro.Value = xParamtros.SelectSingleNode("/PAGADURIA/ENTREGADESPRENDIBLENOMINA").InnerText

        parametro = sqlComando.Parameters.Add("@INGRESOSVALIDOS", SqlDbType.VarChar)
        parametro.Value = xParamtros.SelectSingleNode("/PAGADURIA/INGRESOSVALIDOS").InnerText

        parametro = sqlComando.Parameters.Add("@PROTECCIONSALARIAL", SqlDbType.VarChar)
        parametro.Value = xParamtros.SelectSingleNode("/PAGADURIA/PROTECCIONSALARIAL").InnerText

        parametro = sqlComando.Parameters.Add("@NOVEDADESCOMPRACARTERA", SqlDbType.VarChar)
        parametro.Value = xParamtros.SelectSingleNode("/PAGADURIA/NOVEDADESCOMPRACARTERA").InnerText


        ' Both the parameter name and the XPath contain the accented Ó, so the procedure parameter
        ' and the XML element must be spelled with it as well.
        parametro = sqlComando.Parameters.Add("@APLICACIÓNDESCUENTOS", SqlDbType.VarChar)
        parametro.Value = xParamtros.SelectSingleNode("/PAGADURIA/APLICACIÓNDESCUENTOS").InnerText

        parametro = sqlComando.Parameters.Add("@RETIROFUNCIONARIOS", SqlDbType.VarChar)
        parametro.Value = xParamtros.SelectSingleNode("/PAGADURIA/RETIROFUNCIONARIOS").InnerText

        parametro = sqlComando.Parameters.Add("@LIQUIDACIONESCUBRIRCREDITO", SqlDbType.VarChar)
        parametro.Value = xParamtros.SelectSingleNode("/PAGADURIA/LIQUIDACIONESCUBRIRCREDITO").InnerText


        parametro = sqlComando.Parameters.Add("@TIEMPOLIQUIDACION", SqlDbType.VarChar)
        parametro.Value = xParamtros.SelectSingleNode("/PAGADURIA/TIEMPOLIQUIDACION").InnerText

        ' ESTADO is the only optional element, and the bit is 0 when it is absent. When present,
        ' CBool accepts True, False or a number (0 gives False, any other number True); any other
        ' text throws and goes to the Catch.
        parametro = sqlComando.Parameters.Add("@ESTADO", SqlDbType.Bit)
        If xParamtros.SelectSingleNode("/PAGADURIA/ESTADO") IsNot Nothing Then
            parametro.Value = CBool(xParamtros.SelectSingleNode("/PAGADURIA/ESTADO").InnerText)
        Else
            parametro.Value = 0
        End If

        ' The procedure runs inside the transaction; the helper sets nRegistros and sError, which
        ' decide below whether to commit.
        sRetorno = oGsql.sql_EjecutarProcedimientoXTransaccion(sqlComando, nRegistros, sError)
        Catch
            ' On any failure from here back to the first XML read, deshacerTransaccion receives
            ' the command, and Throw rethrows the original exception with its stack trace. The
            ' caller sees the exception, not an error string.
            deshacerTransaccion(sqlComando)
            Throw
        End Try

        ' An nRegistros of 0 is treated as success and committed; any other value, e.g. 3, leads
        ' to rollback.
        If nRegistros = 0 Then
            ' Commit has to come before closeConnection, because closing a SqlClient connection
            ' with a pending transaction rolls that transaction back.
            sqlComando.Transaction.Commit()
            oGsql.closeConnection()
            xml.LoadXml("<RESPUESTA><ERROR>0</ERROR></RESPUESTA>")
        Else
            sqlComando.Transaction.Rollback()
            oGsql.closeConnection()
            ' SecurityElement.Escape replaces XML-special characters so the count and message can
            ' sit inside DESCRIPCION; with nRegistros 2 and sError "a<b" the text becomes 2a&lt;b.
            xml.LoadXml("<RESPUESTA><ERROR>10004</ERROR><DESCRIPCION>" & System.Security.SecurityElement.Escape(nRegistros & sError) & "</DESCRIPCION></RESPUESTA>")
            ' On this path the caller receives sError, the helper's error text, rather than the
            ' procedure result.
            Return sError
        End If
        ' Reached only after a commit; returns the text produced by
        ' sql_EjecutarProcedimientoXTransaccion.
        Return sRetorno
    End Function

End Class
