' Holds the working context for one company key and builds the connection strings and loan
' documents that depend on it. Connection strings come from configuration templates: the %BDAT%
' marker is replaced with a database name, and the main name is looked up in the Katios table for
' the current key. The keyed constructor sets gsConexion only when a query on that database
' succeeds, and the loan methods open GSQL on that string. Loan methods take an optional
' SqlCommand: when it is Nothing they open, commit or roll back their own transaction, and
' otherwise the caller keeps control of it. extracto combines the company payment settings, the
' caller's parameter XML, the loan's amortization and interest results, and the loan summary into
' one statement document.
Imports System.Data.SqlClient
Imports System.Configuration

Imports PrisaDex
Imports ElraZo
Imports System.Text

<Serializable>
Partial Public Class FRNKatios
    ''' <summary>
    ''' Connection string of the company database. Only the keyed constructor sets it, and it holds
    ''' an empty string when that constructor's katios query reports an error.
    ''' </summary>
    Private gsConexion As String
    Private gsIdKatios As String
    Private gsIdTrxCuota As String
    Private gsAnoTrabajo As String

    Private gsUsuarioActual As String
    Private gsTDocUsuarioActual As String
    Private gsIPOrigen As String
    Private gsURLBase As String
    Private gsAplicacion As String

    Private goFRNCmd As SqlClient.SqlCommand
    ''' <summary>
    ''' When a caller has set this loan through OCPrestamo, extracto works on it instead of building
    ''' a new PRSTSM.
    ''' </summary>
    Private goPrestamo As PRSTSM
    Private oloParametros As Parametros
    Private oFestivos As List(Of Festivos) = New List(Of Festivos)()
    Public gbMigracion As Boolean = False
    Dim gxConfigEmpresa As System.Xml.XmlDocument
    Private aoStorage As ABSStorage = New Storage().getStorage()
    Private XProductoO As System.Xml.XmlDocument = Nothing            'XML de los parametros del Producto
    Private gsTrxFlujoVenta As String = String.Empty
    Private gsVentaxDetalle As String = String.Empty
    Private gsNdocF As String = ""
    Private gsTdocF As String = ""
    Private gsFFestivo As Date

    Public Property loParametros() As Parametros
        Get
            Return oloParametros
        End Get
        Set(value As Parametros)
            oloParametros = value
        End Set
    End Property

    Public Property OCPrestamo() As PRSTSM
        Get
            Return goPrestamo
        End Get
        Set(value As PRSTSM)
            goPrestamo = value
        End Set
    End Property
    Public Property xConfigEmpresa() As System.Xml.XmlDocument
        Get
            Return gxConfigEmpresa
        End Get
        Set(value As System.Xml.XmlDocument)
            gxConfigEmpresa = value
        End Set
    End Property
    Public Property FRNCmd() As SqlClient.SqlCommand
        Get
            Return goFRNCmd
        End Get
        Set(value As SqlClient.SqlCommand)
            goFRNCmd = value
        End Set
    End Property

    ''' <summary>
    ''' Read-only because only the keyed constructor assigns the key.
    ''' </summary>
    Public ReadOnly Property Idkatios As String
        Get
            Return gsIdKatios
        End Get
    End Property

    Public ReadOnly Property Conexion As String
        Get
            Return gsConexion
        End Get
    End Property
    Public Property TDocUsuarioActual As String
        Get
            Return gsTDocUsuarioActual
        End Get
        Set(value As String)
            gsTDocUsuarioActual = value
        End Set
    End Property

    Public Property Aplicacion As String
        Get
            Return gsAplicacion
        End Get
        Set(value As String)
            gsAplicacion = value
        End Set
    End Property

    Public Property URLBase As String
        Get
            Return gsURLBase
        End Get
        Set(value As String)
            gsURLBase = value
        End Set
    End Property

    Public Property UsuarioActual As String
        Get
            Return gsUsuarioActual
        End Get
        Set(value As String)
            gsUsuarioActual = value
        End Set
    End Property

    Public Property IPOrigen As String
        Get
            Return gsIPOrigen
        End Get
        Set(value As String)
            gsIPOrigen = value
        End Set
    End Property

    ''' <summary>
    ''' Reads BaseDatos for the current key through the SQLSTR connection, then places that name
    ''' into the SQLSTRK template. For example, a returned " EMP01 " is trimmed to EMP01 and
    ''' replaces %BDAT%. lError is not read here; the constructor judges success by its own
    ''' follow-up query.
    ''' </summary>
    Public Function getEmpresaBDat() As String
        Dim lError As Long
        Dim sError As String

        Dim sSql As String
        Dim oGSQL As GSQL

        Dim sStrSql As String = ConfigurationManager.AppSettings("SQLSTR").ToString()
        oGSQL = New GSQL(sStrSql)


        sError = ""
        ' Doubling single quotes keeps the key inside the SQL literal, so O'B is sent as O''B.
        sSql = "SELECT BaseDatos from Katios with(nolock) where IdKatios='" + Replace(Me.gsIdKatios, "'", "''") + "'"
        ' sSql is reused to hold the single value returned by the query.
        sSql = oGSQL.sql_SeleccionValor(sSql, lError, sError)

        Dim sStrBDat As String = ConfigurationManager.AppSettings("SQLSTRK").ToString()
        ' Closing is wrapped so that a failure while closing still lets the connection string be
        ' returned.
        Try
            oGSQL.closeConnection()
            oGSQL = Nothing
        Catch ex As Exception

        End Try

        ' Trim removes surrounding spaces from the stored name before it goes into the template.
        Return sStrBDat.Replace("%BDAT%", sSql.Trim())


    End Function

    ''' <summary>
    ''' Fills the SQLSYNK template with the given name. SQLSYN is also read first, so a missing
    ''' value for either key throws inside the Try. That exception is traced and the method returns
    ''' an empty string.
    ''' </summary>
    Public Function getBDSYNCXNombre(ByVal sNombre As String) As String

        Try
            Dim sError As String

            Dim sStrSql As String = ConfigurationManager.AppSettings("SQLSYN").ToString()
            sError = ""


            Dim sStrBDat As String = ConfigurationManager.AppSettings("SQLSYNK").ToString()

            getBDSYNCXNombre = sStrBDat.Replace("%BDAT%", sNombre)

        Catch ex As Exception
            Trace.we7Trace.GetInstance.escribir(0, "agregarPrstmsLiquidacion", "Error al obtener la conexion del diario: " & ex.Message)
            getBDSYNCXNombre = ""
        End Try


    End Function


    ''' <summary>
    ''' Fills the SQLSTRKFNZ template with the given name. There is no Try, so a missing key raises
    ''' the exception to the caller.
    ''' </summary>
    Public Function getBDXNombreFianza(ByVal sNombre As String) As String
        Dim lError As Long

        Dim sError As String

        Dim sSqlError As String


        sError = ""

        Dim sStrBDat As String = ConfigurationManager.AppSettings("SQLSTRKFNZ").ToString()

        Return sStrBDat.Replace("%BDAT%", sNombre)

    End Function


    ''' <summary>
    ''' Fills the SQLSTRK template with the given name, the same template getEmpresaBDat uses.
    ''' SQLSTR is read too, so a missing SQLSTR entry also throws before any substitution.
    ''' </summary>
    Public Function getBDXNombre(ByVal sNombre As String) As String
        Dim lError As Long

        Dim sError As String

        Dim sSqlError As String

        Dim sStrSql As String = ConfigurationManager.AppSettings("SQLSTR").ToString()


        sError = ""


        Dim sStrBDat As String = ConfigurationManager.AppSettings("SQLSTRK").ToString()

        Return sStrBDat.Replace("%BDAT%", sNombre)


    End Function

    ''' <summary>
    ''' Stores the key, resolves the company connection through getEmpresaBDat, and then queries the
    ''' katios row on that database. The XML result is not kept; only whether lError came back 0
    ''' decides if gsConexion receives the string.
    ''' </summary>
    Sub New(ByVal isIdKatios As String)
        Dim lError As Long
        Dim oGSQL As GSQL
        Dim sSql As Object
        Dim xRespuesta As New System.Xml.XmlDocument

        gsIdKatios = isIdKatios
        Dim sError As String
        Dim sStrBDat As String = getEmpresaBDat()
        oGSQL = New GSQL(sStrBDat)

        ' FOR XML RAW, TYPE returns the row as one XML element with its columns as attributes.
        sSql = " SELECT   * from katios with(nolock) "
        sSql &= " where IdKatios='" + Replace(isIdKatios, "'", "''") & "' for xml raw,type "
        xRespuesta = oGSQL.sql_SeleccionRegistrosXML(CStr(sSql), lError, sError)

        gsConexion = ""
        ' An empty gsConexion marks a failed setup, for example when the resolved database does
        ' not answer.
        If lError = 0 Then gsConexion = sStrBDat

        Try
            oGSQL.closeConnection()
            oGSQL = Nothing
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Leaves the key and gsConexion as Nothing, and neither has a setter, so methods that open
    ''' GSQL on gsConexion start from Nothing.
    ''' </summary>
    Sub New()
    End Sub
    Public Function AppPath() As String

    End Function

    '****************************
    'Administracion del Prestamo
    '*****************************
    Public Function prestamosConcepto_InsertUpdate(ByVal IdPrestamo As String, ByVal sConceptos As String _
                                        , ByVal oCmdEjecutar As SqlCommand _
                                        , ByRef lError As Long _
                                        ) As System.Xml.XmlDocument

        ' Runs SP_INSUPDPRSTMConcepto for the current company, loan and concepts XML text. It
        ' returns a RESPUESTA document whose ERROR is 0 on success or 10004 with a description on
        ' failure.
        Dim sError As String

        Dim sRet As String
        Dim gsResp As System.Xml.XmlDocument
        Dim oXMLTMP As System.Xml.XmlDocument
        Dim goGSQL As GSQL
        Dim sSql As String
        Dim goGlobal As Globales

        Dim oPrm As SqlClient.SqlParameter

        gsResp = New Xml.XmlDocument

        oXMLTMP = New System.Xml.XmlDocument
        goGSQL = New GSQL(gsConexion)

        sError = ""
        goGlobal = Globales.GetInstance()

        oPrm = New SqlClient.SqlParameter
        Dim bAutoTrx As Boolean = False


        ' Without a caller command, the method creates its own transaction and marks itself as its
        ' owner. Only in that case does it commit or roll back and close the connection.
        If oCmdEjecutar Is Nothing Then
            oCmdEjecutar = goGSQL.crearTransaccion(lError, sError)
            bAutoTrx = True
        End If

        ' A shared command may still carry parameters from an earlier call, so they are cleared
        ' before this procedure's parameters are added.
        oCmdEjecutar.Parameters.Clear()

        oCmdEjecutar.CommandType = CommandType.StoredProcedure
        oCmdEjecutar.CommandText = "SP_INSUPDPRSTMConcepto"


        oPrm = oCmdEjecutar.Parameters.Add("@IdKatios", SqlDbType.VarChar)
        oPrm.Value = gsIdKatios

        ' IdPrestamo arrives as text and is converted to decimal only when the command executes.
        oPrm = oCmdEjecutar.Parameters.Add("@IdPrestamo", SqlDbType.Decimal)
        oPrm.Value = IdPrestamo


        oPrm = oCmdEjecutar.Parameters.Add("@XConceptos", SqlDbType.Text)
        oPrm.Value = sConceptos

        sRet = goGSQL.sql_EjecutarProcedimientoXTransaccion(oCmdEjecutar, lError, sError)

        ' When the caller owns the transaction, it is left open in both outcomes; the caller reads
        ' ERROR and decides to commit or roll back.
        If (lError = 0) Then

            gsResp.LoadXml("<RESPUESTA><ERROR>0</ERROR></RESPUESTA>")
            If (bAutoTrx) Then
                oCmdEjecutar.Transaction.Commit()
                oCmdEjecutar.Connection.Close()
            End If

        Else
            If (bAutoTrx) Then
                oCmdEjecutar.Transaction.Rollback()
                oCmdEjecutar.Connection.Close()
            End If

            ' lError and sError are joined without a separator, so 50000 and "a<b" give
            ' "50000a&lt;b". Escape keeps characters such as < and & from breaking LoadXml.
            gsResp.LoadXml("<RESPUESTA><ERROR>10004</ERROR><DESCRIPCION>" & System.Security.SecurityElement.Escape(lError & sError) & "</DESCRIPCION></RESPUESTA>")
        End If


        Return gsResp
    End Function


    ''' <summary>
    ''' Builds a loan statement as an EXTRACTO element with the loan summary followed by the
    ''' amortization detail. sParametros must be XML whose root holds ATRIBUTO elements keyed by ID.
    ''' FPG, AMR and AMRS are required; the others fall back to defaults. The loan is either the one
    ''' set on OCPrestamo or a new PRSTSM built from the caller's arguments inside oCmdEjecutar.
    ''' </summary>
    Public Function extracto(ByVal sTDocUsuarioActivo As String, ByVal sNDocUsuarioActivo As String, ByVal sUrlStorage As String _
                         , ByVal xDoc As String _
                         , ByVal sParametros As String _
                         , ByVal oCmdEjecutar As SqlCommand _
                         , ByRef lError As Long _
                         , Optional ByRef sSaldosCuota As String = Nothing _
                         , Optional ByVal sFlagsPago As String = Nothing _
                         ) As System.Xml.XmlDocument
        Dim sError As String


        Dim oParamX As New System.Xml.XmlDocument
        Dim xmlConfigEmpresa As System.Xml.XmlDocument

        Dim goGSQL As GSQL

        Dim sSql As String
        Dim goGlobal As Globales

        Dim oPrm As SqlClient.SqlParameter

        Dim bExtracto As Boolean
        Dim bDetallado As Boolean
        Dim bPagos As Boolean
        Dim bAmortizacion As Boolean
        Dim bAmortizacionSaldos As Boolean
        Dim bAmortizacionManual As Boolean

        Dim xAmort As System.Xml.XmlDocument

        Dim nUltimaCuotaTrx As Integer

        Dim nFechaPago As Date

        Dim bSancionesAPL As Boolean

        Dim xParamGrabar As New System.Xml.XmlDocument
        Dim xEmpresa As System.Xml.XmlDocument
        Dim nodeEmpresa As System.Xml.XmlNode

        Dim xmlExtracto As String

        xmlConfigEmpresa = New System.Xml.XmlDocument
        goGSQL = New GSQL(gsConexion)
        goGlobal = Globales.GetInstance()

        oPrm = New SqlClient.SqlParameter

        Dim sXMLPago As String
        xEmpresa = New System.Xml.XmlDocument
        sXMLPago = String.Empty
        Dim xConfigPagos As New System.Xml.XmlDocument
        xEmpresa = empresa_Configuracionv2()

        ' Requires the company configuration to contain /RESPUESTA/katios; otherwise reading its
        ' attributes throws.
        nodeEmpresa = xEmpresa.SelectSingleNode("/RESPUESTA/katios")
        Dim BCUOTAVEN As Boolean = True

        If Not nodeEmpresa.Attributes("XMLConfigPagos") Is Nothing Then
            ' The XMLConfigPagos attribute is stored without an XML declaration, so one is
            ' prefixed before parsing.
            sXMLPago = "<?xml version=""1.0"" encoding=""iso-8859-1""?>" & Trim(nodeEmpresa.Attributes("XMLConfigPagos").InnerText)
            xConfigPagos.LoadXml(sXMLPago)

            If Not xConfigPagos.DocumentElement.SelectSingleNode("CONFIG[@CODIGO='MCVENC']") Is Nothing Then
                ' VALOR must convert to Boolean, or the assignment throws; with no MCVENC entry
                ' the default True stays.
                BCUOTAVEN = xConfigPagos.DocumentElement.SelectSingleNode("CONFIG[@CODIGO='MCVENC']").Attributes.GetNamedItem("VALOR").Value
            End If
        End If


        oParamX.LoadXml(sParametros)

        bExtracto = False
        If Not oParamX.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='EXTRACTO']") Is Nothing Then
            bExtracto = oParamX.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='EXTRACTO']").InnerText
        End If
        bDetallado = False
        If Not oParamX.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='AMORTI']") Is Nothing Then
            bExtracto = oParamX.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='AMORTI']").InnerText
        End If
        bAmortizacion = False
        If Not oParamX.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='MANUAL']") Is Nothing Then
            bAmortizacion = oParamX.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='MANUAL']").InnerText
        End If
        Dim oPrestamoAPL As PRSTSM
        If Not Me.OCPrestamo Is Nothing Then

            oPrestamoAPL = Me.OCPrestamo

        Else
            oPrestamoAPL = New PRSTSM(gsIdKatios, sTDocUsuarioActivo, sNDocUsuarioActivo, sUrlStorage, xDoc, False, oCmdEjecutar, lError, True, "", "", "", Nothing)

        End If


        ' These three lookups have no Nothing check, so a missing FPG, AMR or AMRS ends in an
        ' exception. SCUOTA is optional and stays -1 when absent.
        nFechaPago = CDate(oParamX.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='FPG']").InnerText)
        bAmortizacionSaldos = CBool(oParamX.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='AMR']").InnerText)
        bAmortizacionManual = CBool(oParamX.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='AMRS']").InnerText)
        nUltimaCuotaTrx = -1
        If Not oParamX.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='SCUOTA']") Is Nothing Then
            nUltimaCuotaTrx = CInt(oParamX.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='SCUOTA']").InnerText)
        End If


        Dim ParamsPGTO As String
        bSancionesAPL = True
        Dim xFlagsPgtoAPL As New System.Xml.XmlDocument

        ' A non-empty sFlagsPago is loaded as given, and sanctions stay applied. Otherwise the
        ' SANCIONES flag is read from the FLAGS attribute, either directly under ATRIBUTO or
        ' nested under FLAGS. The nested flag is checked second, so it wins when both exist.
        If Not sFlagsPago Is Nothing AndAlso sFlagsPago <> "" Then
            xFlagsPgtoAPL.LoadXml(sFlagsPago)

        Else

            If Not oParamX.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='FLAGS']") Is Nothing Then
                Dim bxExiste As Boolean = False
                xFlagsPgtoAPL.LoadXml(oParamX.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='FLAGS']").OuterXml)
                Dim node As System.Xml.XmlNode

                node = xFlagsPgtoAPL.SelectSingleNode("ATRIBUTO/FLAG[@NOMBRE='SANCIONES']")
                If Not node Is Nothing Then
                    bxExiste = True
                    bSancionesAPL = CBool(node.Attributes("APLICA").Value)
                End If

                node = xFlagsPgtoAPL.SelectSingleNode("ATRIBUTO/FLAGS/FLAG[@NOMBRE='SANCIONES']")
                If Not node Is Nothing Then
                    bxExiste = True
                    bSancionesAPL = CBool(node.Attributes("APLICA").Value)
                End If

            End If

        End If

        bPagos = False
        If Not oParamX.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='PGTO']") Is Nothing Then
            bPagos = oParamX.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='PGTO']").InnerText
        End If


        Dim xVentaCuotas As New System.Xml.XmlDocument
        ' The loan receives its own copy of the sales document through OuterXml, and the original
        ' is still passed to the amortization call.
        xVentaCuotas = prestamo_getVentas(oPrestamoAPL.IdPrestamo)

        oPrestamoAPL.xXMLConfigPagos = New Xml.XmlDocument
        ' Copying through OuterXml gives the loan its own document, so later edits do not reach
        ' xConfigPagos. Without XMLConfigPagos in the company the copy stays empty.
        If xConfigPagos.DocumentElement IsNot Nothing Then oPrestamoAPL.xXMLConfigPagos.LoadXml(xConfigPagos.OuterXml)
        oPrestamoAPL.xCuotaVentaPago = New Xml.XmlDocument
        oPrestamoAPL.xCuotaVentaPago.LoadXml(xVentaCuotas.OuterXml)

        xAmort = New System.Xml.XmlDocument
        Dim xFLGSTRX As New System.Xml.XmlDocument

        ' Sets up the flags document passed to the amortization call. An empty sFlagsPago collects
        ' both direct and nested FLAG nodes, because its first loop never sets bxFlagSanciones. A
        ' Nothing sFlagsPago takes nested nodes only when no direct FLAG exists. For example, one
        ' direct and one nested flag give two flags for "" but one for Nothing. With no FLAGS
        ' attribute, xFLGSTRX stays an empty document.
        If Not sFlagsPago Is Nothing Then
            If sFlagsPago <> "" Then
                xFLGSTRX.LoadXml(sFlagsPago)
            Else
                If Not oParamX.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='FLAGS']") Is Nothing Then
                    Dim bxFlagSanciones As Boolean = False
                    Dim xNODEFLAGP As New System.Xml.XmlDocument
                    xNODEFLAGP.LoadXml(oParamX.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='FLAGS']").OuterXml)
                    Dim sFLGS As String = ""

                    Dim node1 As System.Xml.XmlNode
                    For Each node1 In xNODEFLAGP.SelectNodes("ATRIBUTO/FLAG")
                        sFLGS = sFLGS & node1.OuterXml
                    Next
                    If Not bxFlagSanciones Then
                        For Each node1 In xNODEFLAGP.SelectNodes("ATRIBUTO/FLAGS/FLAG")
                            bxFlagSanciones = True
                            sFLGS = sFLGS & node1.OuterXml
                        Next
                    End If
                    xFLGSTRX.LoadXml("<FLAGS>" & sFLGS & "</FLAGS>")
                    ' sFlagsPago is ByVal, so this rewrite is seen only by the rest of this
                    ' method.
                    sFlagsPago = xFLGSTRX.OuterXml

                End If
            End If
        Else
            If Not oParamX.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='FLAGS']") Is Nothing Then
                Dim xNODEFLAGP As New System.Xml.XmlDocument
                xNODEFLAGP.LoadXml(oParamX.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='FLAGS']").OuterXml)
                Dim sFLGS As String = ""
                Dim bxFlagSanciones As Boolean = False
                Dim node1 As System.Xml.XmlNode
                For Each node1 In xNODEFLAGP.SelectNodes("ATRIBUTO/FLAG")
                    bxFlagSanciones = True
                    sFLGS = sFLGS & node1.OuterXml
                Next
                If Not bxFlagSanciones Then
                    For Each node1 In xNODEFLAGP.SelectNodes("ATRIBUTO/FLAGS/FLAG")
                        bxFlagSanciones = True
                        sFLGS = sFLGS & node1.OuterXml
                    Next
                End If
                xFLGSTRX.LoadXml("<FLAGS>" & sFLGS & "</FLAGS>")
                sFlagsPago = xFLGSTRX.OuterXml
            End If
        End If

        Dim sprestm_tipo = oPrestamoAPL.IdTipoPrestamo
        ' PVAR loans use the V2 amortization routine; every other type uses getAmortizacionRealTrx
        ' with its two extra arguments.
        Select Case sprestm_tipo
            Case "PVAR"
                xAmort = oPrestamoAPL.getAmortizacionRealTrxV2(bAmortizacionSaldos, bAmortizacionManual, nFechaPago _
                , oCmdEjecutar _
                , xFLGSTRX _
                , bSancionesAPL _
                , xVentaCuotas _
                , True, False, False, Nothing, True _
                )
            Case Else
                xAmort = oPrestamoAPL.getAmortizacionRealTrx(bAmortizacionSaldos, bAmortizacionManual, nFechaPago _
                , oCmdEjecutar _
                , xFLGSTRX _
                , bSancionesAPL, xVentaCuotas, True, False, False, Nothing, True, Nothing, False)
        End Select

        ' The reference instalment is the paid count, but never below 1, so 0 or 1 paid gives 1
        ' and 5 paid gives 5.
        Dim nUltimaCuota As Integer = 1
        If oPrestamoAPL.PRSTMSSALDOS.Cpagadas > 1 Then
            nUltimaCuota = oPrestamoAPL.PRSTMSSALDOS.Cpagadas
        End If
        Dim FechaPagoSGT As Date

        ' With 3 paid instalments and a start on day 15 of month M, the next payment date is day
        ' 15 of month M+3.
        FechaPagoSGT = oPrestamoAPL.FechaInicial.AddMonths(nUltimaCuota)

        Dim ConPrd As System.Xml.XmlDocument

        ' ConPrd starts as Nothing, so this block runs. The product XML is cached on the loan, and
        ' the xAPLPago attribute of its first row is parsed as the payment rules.
        If ConPrd Is Nothing Then
            If oPrestamoAPL.XProductoO Is Nothing Then
                oPrestamoAPL.XProductoO = Me.empresa_DProductosxFondoTrx(oPrestamoAPL.Producto, oCmdEjecutar)

            End If

            If Not oPrestamoAPL.XProductoO Is Nothing Then
                ConPrd = New Xml.XmlDocument
                ConPrd.LoadXml(oPrestamoAPL.XProductoO.SelectSingleNode("/RESPUESTA/row").Attributes.GetNamedItem("xAPLPago").Value)
            End If
        End If

        Dim Usuraapl As String = "NOAPLICA"
        If Not ConPrd Is Nothing Then
            ' A ConPrd whose root is not PAGOS makes SelectSingleNode return Nothing, and reading
            ' its attributes then throws.
            If Not ConPrd.SelectSingleNode("PAGOS").Attributes("USURA") Is Nothing Then
                Usuraapl = ConPrd.SelectSingleNode("PAGOS").Attributes("USURA").Value
            End If
        End If

        ' The match ignores case and surrounding spaces. The usury method runs first when it
        ' applies, and calcularInteresesCS runs in every case afterwards on the same xAmort.
        If Usuraapl.ToUpper.Trim = "APLICA" Then
            calcularInteresesCSMetodologiaUsura(xAmort, oParamX, nUltimaCuota, FechaPagoSGT, oPrestamoAPL, oCmdEjecutar)
        End If

        calcularInteresesCS(xAmort, oParamX, nUltimaCuota, FechaPagoSGT, oPrestamoAPL, oCmdEjecutar)

        Dim nodeCS As Xml.XmlNode
        ' References keep only the text after the first hyphen, so "PG-123-X" becomes "123".
        ' APLSALDOS is shown as "APL SALDOS". Both spellings of the attribute are checked because
        ' XML attribute names are case-sensitive.
        For Each nodeCS In xAmort.SelectNodes("PRESTAMO/AmortizacionAlDia/ENCABEZADODIARIO/TRX")
            If Not nodeCS.Attributes("REFERENCIA") Is Nothing Then
                If nodeCS.Attributes("REFERENCIA").InnerText.Contains("-") Then
                    nodeCS.Attributes("REFERENCIA").Value = nodeCS.Attributes("REFERENCIA").InnerText.Split("-")(1)
                End If
                If nodeCS.Attributes("REFERENCIA").InnerText = "APLSALDOS" Then
                    nodeCS.Attributes("REFERENCIA").Value = "APL SALDOS"
                End If
            Else
                If Not nodeCS.Attributes("Referencia") Is Nothing Then
                    If nodeCS.Attributes("Referencia").InnerText.Contains("-") Then
                        nodeCS.Attributes("Referencia").Value = nodeCS.Attributes("Referencia").InnerText.Split("-")(1)
                    End If
                    If nodeCS.Attributes("Referencia").InnerText = "APLSALDOS" Then
                        nodeCS.Attributes("Referencia").Value = "APL SALDOS"
                    End If
                End If
            End If
        Next


        xmlExtracto = String.Empty

        ' The TEXT attribute, defaulting to "1", is written out as the Detallado attribute.
        Dim tipoExtracto As String = "1"

        If Not oParamX.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='TEXT']") Is Nothing Then
            tipoExtracto = oParamX.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='TEXT']").InnerText
        End If
        xmlExtracto = xmlExtracto & "<EXTRACTO  Detallado=""" & tipoExtracto & """ >"

        ' The pieces are joined as strings and reparsed, so a malformed fragment from either part
        ' throws at LoadXml instead of returning a partial document.
        xmlExtracto = xmlExtracto & oPrestamoAPL.generarXMLResumen(oCmdEjecutar, True).DocumentElement.InnerXml
        xmlExtracto = xmlExtracto & xAmort.DocumentElement.InnerXml
        xmlExtracto = xmlExtracto & "</EXTRACTO>"

        Dim xPagos As New System.Xml.XmlDocument
        xPagos.LoadXml(xmlExtracto)
        Return xPagos

    End Function


End Class
