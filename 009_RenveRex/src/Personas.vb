Imports PrisaDex
Imports System.Security 'importa esta clase para poder usar  la encriptacion par el password
''' <summary>
''' Each instance is bound to one connection string and one IdKatios, and optionally to one person
''' (TDoc, NDoc), depending on which constructor built it; the listing, key-change and loan methods
''' all open their own GSQL from gsConexion.
''' </summary>
Public Class Personas

    Private gsNDoc As String
    Private gsTDoc As String
    ''' <summary>
    ''' Holds the key given to the login constructor or the Clave attribute read by the second
    ''' constructor; CambioClave compares against it, and the IdKatios-only constructor leaves it
    ''' Nothing.
    ''' </summary>
    Private gsClave As String
    Private gsIdKatios As String
    Private gsConexion As String

    ''' <summary>
    ''' Returns the account built by CrearPrestamo; it is Nothing until that method has run on this
    ''' instance.
    ''' </summary>
    Public ReadOnly Property Cuenta As Cuenta
        Get
            Return aoCuenta
        End Get
    End Property


    Private goGlobales As Globales
    Private aoCuenta As Cuenta


    ReadOnly Property NDoc As String
        Get
            Return gsNDoc
        End Get
    End Property
    ReadOnly Property TDoc As String
        Get
            Return gsTDoc
        End Get
    End Property
    'Constructor con validacion de Password
    Public Sub New(ByVal isConexion As String, ByVal isIdKatios As String, ByVal isTDoc As String, ByVal isNDoc As String, ByVal password As String)
        Dim loDatos As New Xml.XmlDocument
        Dim oComm As SqlClient.SqlCommand

        Dim osGsql As New GSQL(isConexion)
        Dim oPar As New SqlClient.SqlParameter
        Dim oEncripcion As New PrisaDex.Encripcion
        Dim lsClaveIn As String
        Dim lsClvIn As String
        Dim lsClaveEncIn As String
        Dim liRes As Long
        Dim lsDesc As String
        ' The login stored procedure runs inside this transaction, so the command comes back
        ' already attached to it and is committed or rolled back below.
        oComm = osGsql.crearTransaccion(liRes, lsDesc)

        ' Without a command the constructor returns early: no field is set and xRespuesta stays
        ' the empty document created by its field initializer.
        If oComm Is Nothing Then
            osGsql.closeConnection()
            Exit Sub
        End If

        lsClaveIn = password
        ' sIDClave is declared further down but, as an instance field initializer, it is assigned
        ' before this constructor body runs; for a value "X-Y" the key built here is "Y27X".
        lsClvIn = sIDClave.Split("-")(1) & "27" & sIDClave.Split("-")(0)
        lsClaveEncIn = PrisaDex.Encripcion.Encrypt(lsClaveIn, lsClvIn)

        ' The procedure receives both the key as typed and its encrypted form, so either
        ' comparison can be made in the database.
        oComm.CommandType = CommandType.StoredProcedure
        oComm.CommandText = "SP_LoginPersonaReglas"
        oComm.Parameters.Clear()
        oPar = oComm.Parameters.Add("@IdKatios", SqlDbType.VarChar)
        oPar.Value = isIdKatios
        oPar = oComm.Parameters.Add("@TDoc", SqlDbType.VarChar)
        oPar.Value = isTDoc
        oPar = oComm.Parameters.Add("@NDoc", SqlDbType.VarChar)
        oPar.Value = isNDoc
        oPar = oComm.Parameters.Add("@ClaveIn", SqlDbType.VarChar)
        oPar.Value = password
        oPar = oComm.Parameters.Add("@ClaveEncIn", SqlDbType.VarChar)
        oPar.Value = lsClaveEncIn

        loDatos = osGsql.sql_SeleccionRegistrosXMLExplicit(oComm, liRes, lsDesc, True)


        ' liRes = 0 only means the call itself ran; whether the login was accepted is carried by
        ' the RES node's Codigo read below.
        If liRes = 0 Then
            gsConexion = isConexion
            gsNDoc = isNDoc
            gsTDoc = isTDoc
            gsClave = password
            gsIdKatios = isIdKatios
            ' The person fields are stored and the transaction committed before the result is
            ' inspected, so they are set even when Codigo reports a rejection.
            oComm.Transaction.Commit()
            osGsql.closeConnection()

            ' Defaults used when the result has no RES node or lacks the attribute, giving
            ' <ERROR>-1</ERROR><DESCRIPCION>Error</DESCRIPCION>.
            Dim lsErrorCodigo As String = "-1"
            Dim lsErrorDes As String = "Error"

            If Not loDatos.DocumentElement.SelectSingleNode("//RES") Is Nothing AndAlso Not loDatos.DocumentElement.SelectSingleNode("//RES").Attributes.GetNamedItem("Codigo") Is Nothing Then
                lsErrorCodigo = loDatos.DocumentElement.SelectSingleNode("//RES").Attributes.GetNamedItem("Codigo").Value.Trim()
            End If
            If Not loDatos.DocumentElement.SelectSingleNode("//RES") Is Nothing AndAlso Not loDatos.DocumentElement.SelectSingleNode("//RES").Attributes.GetNamedItem("Descripcion") Is Nothing Then
                lsErrorDes = loDatos.DocumentElement.SelectSingleNode("//RES").Attributes.GetNamedItem("Descripcion").Value.Trim()
            End If
            ' loDatos is reused to build the caller-facing answer; only TDoc goes through
            ' SecurityElement.Escape, so characters such as & or < in it become entities.
            loDatos.LoadXml("<RESPUESTA><ERROR>" & lsErrorCodigo & "</ERROR><DESCRIPCION>" & lsErrorDes & "</DESCRIPCION><TDOC>" & SecurityElement.Escape(isTDoc) & "</TDOC></RESPUESTA>")
            xRespuesta = loDatos

        Else
            ' On a failed call only NDoc and TDoc are blanked; the key, connection and IdKatios
            ' fields keep their default Nothing.
            gsNDoc = ""
            gsTDoc = ""
            oComm.Transaction.Rollback()
            osGsql.closeConnection()
            ' liRes and lsDesc are concatenated with no separator, so liRes 5 and lsDesc "x" give
            ' a description of "5x" under error 10004.
            loDatos.LoadXml("<RESPUESTA><ERROR>10004</ERROR><DESCRIPCION>" & liRes & lsDesc & "</DESCRIPCION></RESPUESTA>")
            xRespuesta = loDatos

        End If




    End Sub
    'Constructor sin validacion de Password
    Public Sub New(ByVal isConexion As String, ByVal isIdKatios As String, ByVal isTDoc As String, ByVal isNDoc As String)

        Dim liRes As Long
        Dim lioSql As New GSQL(isConexion)
        Dim lsSql As String
        Dim lsAdoXml As AdminXml
        Dim lsDesc As String
        Dim loDatos As New Xml.XmlDocument

        ' Each value has its single quotes doubled, so O'Neil is sent as 'O''Neil'; FOR XML AUTO
        ' returns the matching row as an XML element.
        lsSql = "SELECT * FROM PERSONAS WITH(NOLOCK) WHERE NDOC='" & Replace(isNDoc, "'", "''") & "'" & "and TDOC='" & Replace(isTDoc, "'", "''") & "' and IDKatios='" & Replace(isIdKatios, "'", "''") & "' " & " for xml auto"
        loDatos = lioSql.sql_SeleccionRegistros(lsSql, liRes, lsDesc)
        If liRes = 0 Then
            lsAdoXml = New AdminXml(loDatos)
            If liRes = 0 Then
                gsConexion = isConexion
                gsNDoc = isNDoc
                gsTDoc = isTDoc
                gsIdKatios = isIdKatios
                ' Only when the query succeeds is the stored key taken from the Clave attribute,
                ' trimmed, and kept for CambioClave.
                gsClave = Trim(lsAdoXml.XmlTraerValorAtributo("/RESPUESTA/USUARIOS", "Clave", False))
            End If
        Else
            ' On failure gsConexion and gsIdKatios are not set either, so later methods on this
            ' instance build GSQL from Nothing.
            gsNDoc = ""
            gsTDoc = ""
        End If

    End Sub
    'Constructor idkatios

    Public Sub New(ByVal isConexion As String, ByVal isIdKatios As String)
        ' Person fields stay unset here, so only the listing methods that take document values as
        ' arguments are meaningful on such an instance.
        gsConexion = isConexion
        gsIdKatios = isIdKatios
    End Sub
    Private sIDClave As String = "CLAVE_A-CLAVE_B"
    Private des As New Security.Cryptography.TripleDESCryptoServiceProvider
    Private hashmd5 As New Security.Cryptography.MD5CryptoServiceProvider
    Private Cl3 As String = "CLAVE_3"
    ''' <summary>
    ''' Public result of the login constructor: a RESPUESTA document with ERROR and DESCRIPCION
    ''' (plus TDOC on success), or empty if no transaction could be opened.
    ''' </summary>
    Public xRespuesta As New System.Xml.XmlDocument
    Private Cl4 As String = "CLAVE_4"

    'Listado de personas de un tipo de documento
    Function Lista(ByVal tdoc As String, ByVal ndoc As String) As System.Xml.XmlDocument

        Dim liRes As Long = 0
        Dim lsDesc As String
        Dim osGsql As New GSQL(gsConexion)
        Dim lsSql As String

        ' Uses gsIdKatios from the constructor, not an argument; the LEFT JOINs keep a person with
        ' no UsuariosSistema or PERFILES row, and ISNULL turns their Perfil and PaginaHome into
        ' empty strings.
        lsSql = "SELECT PERSONAS.* FROM"
        lsSql &= " (SELECT PERSONAS.TDoc,PERSONAS.NDoc,PERSONAS.Nombres,PERSONAS.Clave,PERSONAS.Email,PERSONAS.Estado,"
        lsSql &= " PERSONAS.PERIdUsuarioValidado,PERSONAS.RecibirInformacion,PERSONAS.FechaInscripcion,PERSONAS.IdKey,PERSONAS.PERDocDane,"
        lsSql &= " PERSONAS.PERFechaExpedicion,PERSONAS.TipoPersona,PERSONAS.Celular,PERSONAS.Tipo,PERSONAS.IdTercero,ISNULL(US.NomPerfil,'') AS Perfil,"
        lsSql &= " ISNULL(PRF.PaginaHome,'') as PaginaHome"
        lsSql &= " FROM PERSONAS PERSONAS WITH(NOLOCK) LEFT JOIN UsuariosSistema us WITH(NOLOCK) ON "
        lsSql &= " Personas.IdKatios = us.idKatios And Personas.TDoc = us.TDoc And Personas.NDoc = us.NDoc"
        lsSql &= " LEFT JOIN PERFILES PRF WITH(NOLOCK) ON "
        lsSql &= " PRF.IdKatios = us.idKatios And PRF.NomPerfil = us.NomPerfil "
        lsSql &= " WHERE PERSONAS.IDKATIOS ='" & Replace(gsIdKatios, "'", "''") & "' AND PERSONAS.TDOC ='" & Replace(tdoc, "'", "''") & "'"
        ' Wrapping the select in a derived table aliased PERSONAS makes FOR XML AUTO name every
        ' element PERSONAS with all listed columns as attributes.
        lsSql &= " AND PERSONAS.NDOC =" & "'" & Replace(ndoc, "'", "''") & "') AS PERSONAS FOR XML AUTO"

        Dim loDatos As System.Xml.XmlDocument
        ' liRes and lsDesc are not inspected; the caller receives whatever document
        ' sql_SeleccionRegistros returns.
        loDatos = osGsql.sql_SeleccionRegistros(lsSql, liRes, lsDesc)
        Return loDatos
    End Function
    'listadao de perosonas con su ID propio
    Function Lista(ByVal isTDoc As String, ByVal isNDoc As String, ByVal isIdkatios As String) As System.Xml.XmlDocument
        Dim liRes As Long = 0
        Dim lsDesc As String
        Dim osGsql As New GSQL(gsConexion)
        Dim lsSql As String

        ' The INNER JOIN means a person without a UsuariosSistema row returns nothing; FOR XML
        ' AUTO names elements after the aliases, nesting us under p.
        lsSql = "SELECT p.*, us.NomPerfil,us.PerfilProcesos " & " FROM PERSONAS p WITH(NOLOCK) INNER JOIN UsuariosSistema us WITH(NOLOCK)  "

        ' IdKatios comes from the argument here rather than from gsIdKatios, so this overload
        ' works on any tenant regardless of how the instance was built.
        lsSql += "ON p.IdKatios = us.idKatios and p.TDoc = us.TDoc and p.NDoc = us.NDoc WHERE p.IDKATIOS ='" & Replace(isIdkatios, "'", "''") & "' AND p.TDOC ='" & Replace(isTDoc, "'", "''") & "' AND p.NDOC ='" & Replace(isNDoc, "'", "''") & "'  FOR XML AUTO "
        Dim loDatos As System.Xml.XmlDocument
        loDatos = osGsql.sql_SeleccionRegistros(lsSql, liRes, lsDesc)
        Return loDatos
    End Function
    Function Grupos(ByVal isIdkatios As String) As System.Xml.XmlDocument

        Dim liRes As Long = 0
        Dim lsDesc As String
        Dim osGsql As New GSQL(gsConexion)
        Dim lsSql As String
        ' Returns every GRUPOS row for the given IdKatios; the connection is the instance's, the
        ' tenant is the argument.
        lsSql = "SELECT * FROM GRUPOS WHERE IDKATIOS ='" & Replace(isIdkatios, "'", "''") & "' FOR XML AUTO"
        Dim loDatos As System.Xml.XmlDocument
        loDatos = osGsql.sql_SeleccionRegistros(lsSql, liRes, lsDesc)
        Return loDatos
    End Function

    Public Function CambioClave(ByVal isClaveActual As String, ByVal isClaveNueva As String) As Xml.XmlDocument
        Dim lsSql As String
        Dim liRes As Long
        Dim lsDesc As String
        Dim lioSql As New GSQL(gsConexion)
        Dim lrMov As Movimiento
        Dim loXmlD As Xml.XmlDocument
        Dim loRetCuentas As Xml.XmlDocument = New Xml.XmlDocument

        goGlobales = Globales.GetInstance()

        ' The current key is checked against gsClave only, with no database read; gsClave is not
        ' refreshed after a successful change, so a later call on the same instance still expects
        ' the key loaded at construction.
        If isClaveActual = gsClave Then
            ' The UPDATE is filtered by TDOC and NDOC from the instance fields, with quotes
            ' doubled in all three values.
            lsSql = "UPDATE PERSONAS set Clave = '" & Replace(isClaveNueva, "'", "''") & "' where TDOC = '" & Replace(gsTDoc, "'", "''") & "' and NDOC = '" & Replace(gsNDoc, "'", "''") & "'"
            ' Result codes: 00000 when the statement runs, 10004 with liRes and lsDesc joined when
            ' it fails, 10005 when the current key does not match.
            If lioSql.SQL_EjecutaSentencia(lsSql, liRes, lsDesc) Then
                loXmlD = goGlobales.ArmarRtaError("00000", "Cambio Clave")
            Else
                loXmlD = goGlobales.ArmarRtaError("10004", liRes & lsDesc)
            End If
        Else
            loXmlD = goGlobales.ArmarRtaError("10005", "Cambio de clave")
        End If

        ' A Movimiento with code "0007" is constructed after every call, whichever of the three
        ' outcomes occurred.
        lrMov = New Movimiento(gsConexion, Nothing, gsIdKatios, Now(), TDoc, NDoc, "0007", "", 0, "", "", Nothing)

        Return loXmlD

    End Function
    Public Function CrearPrestamo(ByVal isPrestarDinero As Boolean, ByVal isClasificacion As String, ByVal isTDoc As String, ByVal isNDoc As String, ByVal isDescripcion As String, ByVal ifFechaEfectiva As Date, ByVal idCapital As Double,
                  ByVal idInteres As Decimal, ByVal idInteresMora As Decimal, ByVal iiCuotas As Integer, ByVal isTipoPrestamo As String, ByVal isClaIntereses As Long, ByVal idFechaSaldo As Date, ByVal isCuotasPagadas As Integer, ByVal isCapitalActual As Decimal, ByVal ixSolidarios As Xml.XmlDocument,
                  ByVal ixCExtras As Xml.XmlDocument, ByVal isProducto As String, ByVal isLinea As String, ByVal idCtivo As Decimal, ByVal idSEGFactor As Decimal, ByVal isSEGTApl As String, ByVal iiAprox As Integer, ByVal isEmpresa As String, ByVal idValorAdmin As Decimal, ByVal iiFAdminIncluido As Integer,
                  ByVal idHVPTotal As Decimal, ByVal idHVPParcial As Decimal, ByVal idHVAdmin As Decimal, ByVal idHVPLazo As Decimal, ByVal saldoSfd As String, Optional ByVal isAsociado1 As String = "", Optional ByVal isAsociado2 As String = "", Optional ByVal isAsociado3 As String = "",
                 Optional ByVal isSolicitud As String = "", Optional ByVal isPGCodigo As String = "", Optional ByVal isOFCodigo As String = "", Optional ByVal isComercial As String = "", Optional ByVal isKAsociada As String = "", Optional ByVal isAdicionales As String = "") As Xml.XmlDocument


        Dim loPres As Prestamo
        Dim lsCtaRes As String
        Dim gxTablas As New Xml.XmlDocument

        ' The Prestamo is created from the instance's connection and IdKatios; the person passed
        ' in isTDoc and isNDoc may differ from the instance's own.
        loPres = New Prestamo(gsConexion, gsIdKatios)

        ' PrestarDinero is read before isPrestarDinero is assigned to it below, so this test sees
        ' the value the Prestamo constructor left.
        If loPres.PrestarDinero Then
            lsCtaRes = ""
            ' Str adds a leading space for non-negative numbers, so an IdPrestamo of 0 is passed
            ' as " 0"; the new account is kept in aoCuenta and exposed through Cuenta.
            aoCuenta = New Cuenta(gsConexion, gsIdKatios, lsCtaRes, isDescripcion, isClasificacion, saldoSfd, ifFechaEfectiva, isCapitalActual, isTipoPrestamo, "", Str(loPres.IdPrestamo), "COPESO", "", isTipoPrestamo, 1, "", "", "", isTDoc, isNDoc, True, "", "", "-1")
        Else

            lsCtaRes = ""
            aoCuenta = New Cuenta(gsConexion, gsIdKatios, lsCtaRes, isDescripcion, isClasificacion, saldoSfd, ifFechaEfectiva, isCapitalActual, isTipoPrestamo, "", Str(loPres.IdPrestamo), "COPESO", "", isTipoPrestamo, 1, "", "", "", isTDoc, isNDoc, True, "", "", "-1")

        End If

        ' The loan takes the id of the account just created, so the saved loan and its account
        ' share one identifier.
        loPres.IdPrestamo = aoCuenta.IdCuenta
        loPres.PrestarDinero = isPrestarDinero
        loPres.TDoc = isTDoc
        loPres.NDoc = isNDoc
        loPres.Descripcion = isDescripcion
        loPres.FechaEfectiva = ifFechaEfectiva
        loPres.Capital = idCapital
        loPres.ValorSaldoPrestamo = isCapitalActual
        loPres.Interes = idInteres
        loPres.InteresMora = idInteresMora

        loPres.Soliadarios = ixSolidarios
        loPres.CExtras = ixCExtras
        loPres.Producto = isProducto
        loPres.Linea = isLinea
        loPres.ctivo = idCtivo
        loPres.SEGFactor = idSEGFactor
        loPres.SEGTApl = isSEGTApl
        loPres.Empresa = isEmpresa
        loPres.ValorAdmin = idValorAdmin
        loPres.FAdmonIncluido = iiFAdminIncluido
        loPres.HVPTotal = idHVPTotal
        loPres.HVPParcial = idHVPParcial
        loPres.HVAdmin = idHVAdmin
        loPres.HVPLazo = idHVPLazo
        loPres.Aproximacion = iiAprox
        loPres.Asociado1 = isAsociado1
        loPres.Asociado2 = isAsociado2
        loPres.Asociado3 = isAsociado3
        loPres.Solicitud = isSolicitud
        loPres.PGCodigo = isPGCodigo
        loPres.OFCodigo = isOFCodigo
        loPres.KAsociada = isKAsociada
        loPres.Comercial = isComercial
        loPres.Adicionales = isAdicionales

        ' Plazo is always the requested count, while Cuotas is fixed for the two interest types:
        ' with iiCuotas 12, "Int Anticipado" gives Cuotas 2, "Int Vencido" gives 1, and any other
        ' type gives 12.
        Select Case isTipoPrestamo
            Case "Int Anticipado"
                loPres.Cuotas = 2
                loPres.Plazo = iiCuotas

            Case "Int Vencido"
                loPres.Cuotas = 1
                loPres.Plazo = iiCuotas
            Case Else
                loPres.Cuotas = iiCuotas
                loPres.Plazo = iiCuotas
        End Select

        loPres.TipoPrestamo = isTipoPrestamo
        loPres.ClasificacionIntereses = isClaIntereses
        ' For an existing loan the next instalment follows those already paid: 3 paid sets
        ' NumeroCuota to 4; zero or negative leaves the Prestamo default.
        If isCuotasPagadas > 0 Then loPres.NumeroCuota = isCuotasPagadas + 1

        ' A positive current capital marks the loan as already running, with its balance date and
        ' ACTIVO state; otherwise FechaSaldo and Estado keep their defaults.
        If isCapitalActual > 0 Then
            loPres.FechaSaldo = idFechaSaldo
            loPres.ValorSaldoPrestamo = isCapitalActual
            loPres.Estado = "ACTIVO"
        End If
        ' Salvar persists the loan after every property above has been set; its document is stored
        ' in gxTablas.
        gxTablas = loPres.Salvar()

    End Function
    Public Function ModPrestamo(ByVal isPrestarDinero As Boolean, ByVal isClasificacion As String, ByVal isTDoc As String, ByVal isNDoc As String, ByVal isDescripcion As String, ByVal ifFechaEfectiva As Date, ByVal idCapital As Double,
                 ByVal idInteres As Decimal, ByVal idInteresMora As Decimal, ByVal iiCuotas As Integer, ByVal isTipoPrestamo As String, ByVal isClaIntereses As Long, ByVal idFechaSaldo As Date, ByVal isCuotasPagadas As Integer, ByVal isCapitalActual As Decimal, ByVal ixSolidarios As Xml.XmlDocument,
                 ByVal ixCExtras As Xml.XmlDocument, ByVal isProducto As String, ByVal isLinea As String, ByVal idCtivo As Decimal, ByVal idSEGFactor As Decimal, ByVal isSEGTApl As String, ByVal isEmpresa As String, ByVal idIdPrestamo As Long, ByVal idValorAdmin As Decimal, ByVal iiFAdminIncluido As Integer,
                 ByVal idHVPTotal As Decimal, ByVal idHVPParcial As Decimal, ByVal idHVAdmin As Decimal, ByVal idHVPLazo As Decimal, Optional ByVal isAsociado1 As String = "", Optional ByVal isAsociado2 As String = "", Optional ByVal isAsociado3 As String = "",
                Optional ByVal isSolicitud As String = "", Optional ByVal isPGCodigo As String = "", Optional ByVal isOFCodigo As String = "", Optional ByVal isComercial As String = "", Optional ByVal isKAsociada As String = "", Optional ByVal isAdicionales As String = "") As Xml.XmlDocument

        Dim loPres As Prestamo
        Dim lsCtaRes As String
        Dim gxTablas As New Xml.XmlDocument

        ' Unlike CrearPrestamo, no Cuenta is created here; the loan is identified by idIdPrestamo
        ' set just below.
        loPres = New Prestamo(gsConexion, gsIdKatios)


        If loPres.PrestarDinero Then
            lsCtaRes = ""
        Else

            lsCtaRes = ""

        End If

        loPres.IdPrestamo = idIdPrestamo
        loPres.PrestarDinero = isPrestarDinero
        loPres.TDoc = isTDoc
        loPres.NDoc = isNDoc
        ' Trailing spaces are removed from the description before the update, which CrearPrestamo
        ' does not do.
        loPres.Descripcion = isDescripcion.TrimEnd()
        loPres.FechaEfectiva = ifFechaEfectiva
        loPres.Capital = idCapital
        loPres.ValorSaldoPrestamo = isCapitalActual
        loPres.Interes = idInteres
        loPres.InteresMora = idInteresMora
        loPres.Soliadarios = ixSolidarios
        loPres.CExtras = ixCExtras
        loPres.Producto = isProducto
        loPres.Linea = isLinea
        loPres.ctivo = idCtivo
        loPres.SEGFactor = idSEGFactor
        loPres.SEGTApl = isSEGTApl
        loPres.Empresa = isEmpresa
        loPres.ValorAdmin = idValorAdmin
        loPres.FAdmonIncluido = iiFAdminIncluido
        loPres.HVPTotal = idHVPTotal
        loPres.HVPParcial = idHVPParcial
        loPres.HVAdmin = idHVAdmin
        loPres.HVPLazo = idHVPLazo
        loPres.Asociado1 = isAsociado1
        loPres.Asociado2 = isAsociado2
        loPres.Asociado3 = isAsociado3
        loPres.Solicitud = isSolicitud
        loPres.PGCodigo = isPGCodigo
        loPres.OFCodigo = isOFCodigo
        loPres.KAsociada = isKAsociada
        loPres.Comercial = isComercial
        loPres.Adicionales = isAdicionales

        ' Same mapping as in CrearPrestamo: fixed Cuotas of 2 or 1 for the two interest types,
        ' otherwise the requested count, with Plazo always iiCuotas.
        Select Case isTipoPrestamo
            Case "Int Anticipado"
                loPres.Cuotas = 2
                loPres.Plazo = iiCuotas

            Case "Int Vencido"
                loPres.Cuotas = 1
                loPres.Plazo = iiCuotas
            Case Else
                loPres.Cuotas = iiCuotas
                loPres.Plazo = iiCuotas
        End Select

        loPres.TipoPrestamo = isTipoPrestamo
        loPres.ClasificacionIntereses = isClaIntereses
        If isCuotasPagadas > 0 Then loPres.NumeroCuota = isCuotasPagadas + 1

        If isCapitalActual > 0 Then
            loPres.FechaSaldo = idFechaSaldo
            loPres.ValorSaldoPrestamo = isCapitalActual
            loPres.Estado = "ACTIVO"
        End If

        ' Actualizar writes the changes for the existing loan, and its document is returned to the
        ' caller unchanged.
        gxTablas = loPres.Actualizar()
        Return gxTablas

    End Function
    Public Function CrearPrestamo2(ByVal xTransaccion As Object) As Xml.XmlDocument
        Return Nothing
    End Function
End Class
