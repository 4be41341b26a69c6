' Lists, reads and saves one security profile of one IdLorrinix in a SQL database through
' WE8Persistencia.GSQL, building each statement as text with values quoted through SQLTexto.
' Callers set the properties and XMLPerfil, then call UpdPerfil, which updates the Perfiles row
' and, only when that statement succeeds, runs ActSecxPerfil to delete the profile's permission
' rows and reinsert them from the XML sections. Lista and getPerfil only read, returning FOR XML
' RAW results: one for all profiles of the IdLorrinix, the other for every secured item joined to
' one profile's settings. The connection string and IdLorrinix given to the constructor scope
' every query.
Imports System
Imports System.Xml
Imports System.Data.SqlClient

Imports WE8Persistencia


''' <summary>
''' This holds one security profile for one IdLorrinix. The properties are set first and then
''' UpdPerfil is called; Lista and getPerfil return the profiles and one profile's permissions as
''' XML.
''' </summary>
Public Class Perfil
    ''' <summary>
    ''' Handed to each GSQL the methods create; every method builds its own GSQL from it instead of
    ''' sharing one.
    ''' </summary>
    Private gsConexion As String
    ''' <summary>
    ''' Fixed at construction. Writes match or store it in the idLorrinix column, while Lista,
    ''' getPerfil and the SECKATIOS lookup in ActSecxPerfil compare it with an IDKATIOS column.
    ''' </summary>
    Private gsIdLorrinix As String

    ''' <summary>
    ''' The three level values are written by UpdPerfil as quoted text, whatever they contain.
    ''' </summary>
    Private asNivel As String
    Private asNivelAutorizacion1 As String
    Private asNivelAutorizacion2 As String
    Private asTipoPerfil As String
    Private sPathHome As String
    ''' <summary>
    ''' Together with gsIdLorrinix this is the key of every statement. ActSecxPerfil calls Trim on
    ''' it, so a Nothing value raises an exception there.
    ''' </summary>
    Private asNomPerfil As String
    ''' <summary>
    ''' Starts as an empty document so XMLPerfil always has an object to return until a caller
    ''' replaces it. With no PERFIL root, every SelectNodes in ActSecxPerfil finds nothing, so the
    ''' rebuild then only deletes.
    ''' </summary>
    Private axPerfil As New XmlDocument


    Public Property NomPerfil As String
        Get
            NomPerfil = asNomPerfil
        End Get
        Set(value As String)
            asNomPerfil = value
        End Set
    End Property


    Public Property Nivel As String
        Get
            Nivel = asNivel
        End Get
        Set(value As String)
            asNivel = value
        End Set
    End Property

    Public Property NivelAutorizacion1 As String
        Get
            NivelAutorizacion1 = asNivelAutorizacion1
        End Get
        Set(value As String)
            asNivelAutorizacion1 = value
        End Set
    End Property

    Public Property NivelAutorizacion2 As String
        Get
            NivelAutorizacion2 = asNivelAutorizacion2
        End Get
        Set(value As String)
            asNivelAutorizacion2 = value
        End Set
    End Property

    ''' <summary>
    ''' Lista reads a NULL TipoPerfil back as '-1'.
    ''' </summary>
    Public Property TipoPerfil() As String
        Get
            TipoPerfil = asTipoPerfil
        End Get
        Set(value As String)
            asTipoPerfil = value
        End Set
    End Property

    ''' <summary>
    ''' Stored in the Perfiles column PaginaHome.
    ''' </summary>
    Public Property PathHome() As String
        Get
            PathHome = sPathHome
        End Get
        Set(value As String)
            sPathHome = value
        End Set
    End Property

    ''' <summary>
    ''' The document ActSecxPerfil reads, rooted at PERFIL with ELEMENTO children and the sections
    ''' MENU, MENUBTN, MENUGEN, MENUFIN, MENCAU, MENFIL, ARCHIVOS, PROCS, PROCSEXP, ACTVDS, EXP and
    ''' IMP holding OPCION entries. The setter keeps the reference it is given, so changes the
    ''' caller makes afterwards are what UpdPerfil saves.
    ''' </summary>
    Public Property XMLPerfil As XmlDocument
        Get
            XMLPerfil = axPerfil
        End Get
        Set(value As XmlDocument)
            axPerfil = value
        End Set
    End Property

    ''' <summary>
    ''' Only stores both strings; nothing touches the database until a method runs.
    ''' </summary>
    Public Sub New(isConexion As String, isIdLorrinix As String)
        gsConexion = isConexion
        gsIdLorrinix = isIdLorrinix
    End Sub


    ''' <summary>
    ''' Doubles each single quote so a value can sit inside a '...' literal, e.g. a'b becomes a''b.
    ''' Nothing is returned unchanged, and the callers' &amp; concatenation then turns it into an
    ''' empty literal ''.
    ''' </summary>
    Private Shared Function SQLTexto(isValor As String) As String
        If isValor Is Nothing Then Return isValor
        Return isValor.Replace("'", "''")
    End Function


    ''' <summary>
    ''' This rebuilds all permission rows of asNomPerfil from axPerfil. Every table is cleared for
    ''' this profile and IdLorrinix before any insert, so afterwards the rows match the XML: an
    ''' entry left out of the XML loses its permission. llRet is overwritten by each statement and
    ''' never read. The function always returns Nothing.
    ''' </summary>
    Private Function ActSecxPerfil()

        Dim ln_XMLNODO, ln_XMLATRIB, ln_XMLNODE3, ln_nodo3 As XmlNode
        Dim lnNodes As XmlNodeList
        Dim lsSQL As String
        ' Statement results are never checked, so a failed DELETE or INSERT does not stop the
        ' steps after it.
        Dim gSQL As New WE8Persistencia.GSQL(gsConexion)
        Dim lnRESULT, lnError As Long
        Dim lsMsgError As String = ""
        Dim llRet As Boolean

        Dim lsIdSec, lsXPath, lsInicio, lsFinal As String
        Dim lnSeleccion, lnAutoriza1, lnAutoriza2 As Integer
        Dim lnAutoriza, lnValor As Decimal
        Dim lsIdAplicacion, lsIdForma, lsEstado, lsSubEstado As String
        Dim lsIdProceso, lsEstOrigen, lsSubEstadoOri, lsEstDestino, lsSubEstadoDes As String
        Dim lsIdActividad, lsActividad, lscodigo, lsdescripcion, lsEntidad, lsTipoEntidad As String
        Dim lsIdPlantilla, lsTipo, lsIdImportar, lsIdExportar As String

        Dim lnTipo As Integer
        Dim lnOpcion As Integer
        Dim lnPer As Decimal
        Dim lsHosmit, lsTipoEnt As String
        Dim lnfactor As Decimal
        Dim lsRuta As String

        'Desactivar secxPerfil
        lsSQL = "DELETE SECXPERFIL "
        lsSQL = lsSQL + " where  NomPerfil = '" & SQLTexto(asNomPerfil) & "' and idLorrinix='" & SQLTexto(gsIdLorrinix) & "' "
        llRet = gSQL.SQL_EjecutaSentencia(lsSQL, lnError, lsMsgError)

        'Desactivar SECOpcionesxPerfil
        If Not asNomPerfil.Trim.Equals(String.Empty) Then
            lsSQL = "DELETE SECOpcionesxPerfil "
            lsSQL = lsSQL + " where  NomPerfil = '" & SQLTexto(asNomPerfil) & "' and idLorrinix='" & SQLTexto(gsIdLorrinix) & "' "
        End If
        llRet = gSQL.SQL_EjecutaSentencia(lsSQL, lnError, lsMsgError)

        If Not asNomPerfil.Trim.Equals(String.Empty) Then
            'Desactivar SECDocxPerfil
            lsSQL = "DELETE SECDocPerfil "
            ' Only rows with empty estado and subestado are removed. These are the rows the
            ' ARCHIVOS section inserts, so SECDocPerfil rows with a state set are kept across
            ' saves.
            lsSQL = lsSQL + " where  NomPerfil = '" & SQLTexto(asNomPerfil) & "' and idLorrinix='" & SQLTexto(gsIdLorrinix) & "' and estado='' and subestado='' "
        End If
        llRet = gSQL.SQL_EjecutaSentencia(lsSQL, lnError, lsMsgError)

        If Not asNomPerfil.Trim.Equals(String.Empty) Then
            'Desactiva SECProcesosxPerfil
            lsSQL = "DELETE SECProcesosXPerfil "
            lsSQL = lsSQL + " WHERE  NomPerfil = '" & SQLTexto(asNomPerfil) & "' and idLorrinix='" & SQLTexto(gsIdLorrinix) & "' "
        End If
        llRet = gSQL.SQL_EjecutaSentencia(lsSQL, lnError, lsMsgError)

        'Desactiva SECProcesosExpxPerfil
        If Not asNomPerfil.Trim.Equals(String.Empty) Then
            lsSQL = "DELETE SECProcesosExpXPerfil "
            lsSQL = lsSQL + " WHERE  NomPerfil = '" & SQLTexto(asNomPerfil) & "' and idLorrinix='" & SQLTexto(gsIdLorrinix) & "' "
        End If
        llRet = gSQL.SQL_EjecutaSentencia(lsSQL, lnError, lsMsgError)

        'Desactiva SECFinancierosxPerfil
        If Not asNomPerfil.Trim.Equals(String.Empty) Then
            lsSQL = "DELETE SECFinancierosXPerfil "
            lsSQL = lsSQL + " WHERE  NomPerfil = '" & SQLTexto(asNomPerfil) & "' and idLorrinix='" & SQLTexto(gsIdLorrinix) & "' "
        End If
        llRet = gSQL.SQL_EjecutaSentencia(lsSQL, lnError, lsMsgError)

        'Desactiva SECCauxPerfil
        If Not asNomPerfil.Trim.Equals(String.Empty) Then
            lsSQL = "DELETE SECCauPerfil "
            lsSQL = lsSQL + " WHERE  NomPerfil = '" & SQLTexto(asNomPerfil) & "' and idLorrinix='" & SQLTexto(gsIdLorrinix) & "' "
        End If
        llRet = gSQL.SQL_EjecutaSentencia(lsSQL, lnError, lsMsgError)

        'Desactivar SECFiltrosxPerfil
        If Not asNomPerfil.Trim.Equals(String.Empty) Then
            lsSQL = "DELETE SECFiltrosXPerfil "
            lsSQL = lsSQL + " WHERE  NomPerfil = '" & SQLTexto(asNomPerfil) & "' and idLorrinix='" & SQLTexto(gsIdLorrinix) & "' "
        End If
        llRet = gSQL.SQL_EjecutaSentencia(lsSQL, lnError, lsMsgError)

        'Desactivar SECActividadesxPerfil
        If Not asNomPerfil.Trim.Equals(String.Empty) Then
            lsSQL = "DELETE SECActividadesXPerfil "
            lsSQL = lsSQL + " WHERE  NomPerfil = '" & SQLTexto(asNomPerfil) & "' and idLorrinix='" & SQLTexto(gsIdLorrinix) & "' "
        End If
        llRet = gSQL.SQL_EjecutaSentencia(lsSQL, lnError, lsMsgError)

        'SELECCIONAR NODOS SEC EN PERFIL
        'SECXPERFIL
        lnNodes = axPerfil.SelectNodes("/PERFIL/ELEMENTO")

        For Each ln_XMLNODO In lnNodes
            ' IdSec starts empty, so an ELEMENTO with no IdSec attribute fails the check below
            ' and is skipped.
            lsIdSec = String.Empty
            ' Resetting per entry keeps an absent attribute from inheriting the previous entry's
            ' value.
            lnSeleccion = 0
            lnAutoriza1 = 0
            lnAutoriza2 = 0
            lnValor = 0

            ' One Try wraps every attribute read, so the first conversion failure leaves the later
            ' fields at their defaults. E.g. IdSec="A" with Seleccion="x" still inserts A with
            ' Seleccion, Autoriza1, Autoriza2 and Valor all 0.
            Try

                If ln_XMLNODO.Attributes("IdSec") IsNot Nothing Then
                    lsIdSec = ln_XMLNODO.Attributes("IdSec").InnerText
                End If
                If ln_XMLNODO.Attributes("Seleccion") IsNot Nothing Then
                    ' Seleccion has no empty-string guard, unlike the fields below, so
                    ' Seleccion="" throws and ends the reads as described above.
                    lnSeleccion = CType(ln_XMLNODO.Attributes("Seleccion").InnerText, Integer)
                End If
                If ln_XMLNODO.Attributes("Autoriza1") IsNot Nothing Then
                    If Not ln_XMLNODO.Attributes("Autoriza1").InnerText = "" Then
                        lnAutoriza1 = CType(ln_XMLNODO.Attributes("Autoriza1").InnerText, Integer)
                    End If
                End If
                If ln_XMLNODO.Attributes("Autoriza2") IsNot Nothing Then
                    If Not ln_XMLNODO.Attributes("Autoriza2").InnerText = "" Then
                        lnAutoriza2 = CType(ln_XMLNODO.Attributes("Autoriza2").InnerText, Integer)
                    End If
                End If
                If ln_XMLNODO.Attributes("Valor") IsNot Nothing Then
                    If Not ln_XMLNODO.Attributes("Valor").InnerText = "" Then
                        ' CType on a String follows the current thread culture, so the decimal
                        ' separator in Valor has to match that culture.
                        lnValor = CType(ln_XMLNODO.Attributes("Valor").InnerText, Decimal)
                    End If
                End If
                If ln_XMLNODO.Attributes("Home") IsNot Nothing Then
                    If Not ln_XMLNODO.Attributes("Home").InnerText = "" Then
                        lsRuta = CType(CType(ln_XMLNODO.Attributes("Home").InnerText, Decimal), String)
                    End If
                End If
            Catch ex As Exception

            End Try

            If lsIdSec <> String.Empty Then

                lsSQL = "INSERT INTO secxperfil ( IdLorrinix, NomPerfil, IdSec, Seleccion, Autoriza1, Autoriza2, Valor) values ("
                lsSQL = lsSQL + "'" & SQLTexto(gsIdLorrinix) & "',"
                lsSQL = lsSQL + "'" & SQLTexto(asNomPerfil) & "',"
                lsSQL = lsSQL + "'" & SQLTexto(lsIdSec) & "',"
                ' Numbers go in as quoted literals. Valor is parsed from the XML and written back
                ' using the invariant culture's decimal separator.
                lsSQL = lsSQL + "'" & lnSeleccion & "',"
                lsSQL = lsSQL + "'" & lnAutoriza1 & "',"
                lsSQL = lsSQL + "'" & lnAutoriza2 & "',"
                lsSQL = lsSQL + "'" & lnValor.ToString(System.Globalization.CultureInfo.InvariantCulture) & "')"
                llRet = gSQL.SQL_EjecutaSentencia(lsSQL, lnError, lsMsgError)
            End If
        Next


        '********************************************
        'SECOpcionesxPerfil
        If Not asNomPerfil.Trim.Equals(String.Empty) Then
            'SECMENU
            lnNodes = axPerfil.SelectNodes("/PERFIL/MENU/OPCION")
            If Not lnNodes Is Nothing Then
                For Each ln_XMLNODO In lnNodes
                    lsIdSec = String.Empty
                    lnSeleccion = 0

                    ' Attributes returns Nothing for an absent attribute, so reading InnerText
                    ' throws and the catch leaves lsIdSec empty and the entry skipped. A missing
                    ' Seleccion alone keeps IdSec and inserts Seleccion 0. MENUBTN, MENUGEN and
                    ' MENUFIN read their entries the same way.
                    Try
                        lsIdSec = ln_XMLNODO.Attributes("IdSec").InnerText
                        lnSeleccion = CType(ln_XMLNODO.Attributes("Seleccion").InnerText, Integer)
                    Catch ex As Exception

                    End Try

                    If lsIdSec <> String.Empty Then
                        lsSQL = "INSERT INTO SECOpcionesxPerfil (IdLorrinix, NomPerfil, IdSec, Tipo, Seleccion) VALUES ("
                        lsSQL = lsSQL + "'" & SQLTexto(gsIdLorrinix) & "',"
                        lsSQL = lsSQL + "'" & SQLTexto(asNomPerfil) & "',"
                        lsSQL = lsSQL + "'" & SQLTexto(lsIdSec) & "',"
                        ' MENU, MENUBTN and MENUGEN share SECOpcionesxPerfil and are told apart by
                        ' Tipo: PROPIO, PROPIOBTN and GENERAL.
                        lsSQL = lsSQL + "'" & "PROPIO" & "',"
                        lsSQL = lsSQL + "'" & lnSeleccion & "')"
                        llRet = gSQL.SQL_EjecutaSentencia(lsSQL, lnError, lsMsgError)
                    End If
                Next
            End If

            'SECMENUBTN
            lnNodes = axPerfil.SelectNodes("/PERFIL/MENUBTN/OPCION")
            If Not lnNodes Is Nothing Then
                For Each ln_XMLNODO In lnNodes
                    lsIdSec = String.Empty
                    lnSeleccion = 0

                    Try
                        lsIdSec = ln_XMLNODO.Attributes("IdSec").InnerText
                        lnSeleccion = CType(ln_XMLNODO.Attributes("Seleccion").InnerText, Integer)
                    Catch ex As Exception

                    End Try

                    If lsIdSec <> String.Empty Then
                        lsSQL = "INSERT INTO SECOpcionesxPerfil (IdLorrinix, NomPerfil, IdSec, Tipo, Seleccion) VALUES ("
                        lsSQL = lsSQL + "'" & SQLTexto(gsIdLorrinix) & "',"
                        lsSQL = lsSQL + "'" & SQLTexto(asNomPerfil) & "',"
                        lsSQL = lsSQL + "'" & SQLTexto(lsIdSec) & "',"
                        lsSQL = lsSQL + "'" & "PROPIOBTN" & "',"
                        lsSQL = lsSQL + "'" & lnSeleccion & "')"
                        llRet = gSQL.SQL_EjecutaSentencia(lsSQL, lnError, lsMsgError)

                        ' Resolves the button's companion id. The SECOPCIONES row whose five
                        ' categories concatenate to this IdSec, with IDELEMENTO WCTIPO, gives a
                        ' LLAVE, and the SECKATIOS WCTIPO control for that element gives the
                        ' IdSec. The subquery is compared with =, so SQL Server needs it to yield
                        ' at most one LLAVE.
                        lsSQL = "SELECT (ISNULL(SK.IDSEC, '-1')) "
                        lsSQL = lsSQL + "FROM SECKATIOS SK WITH(NOLOCK) "
                        lsSQL = lsSQL + "WHERE IDELEMENTO = (SELECT (SO.LLAVE) "
                        lsSQL = lsSQL + "FROM SECOPCIONES SO WITH(NOLOCK) "
                        lsSQL = lsSQL + "WHERE (SO.CATEGORIA1 + SO.CATEGORIA2 + SO.CATEGORIA3 + SO.CATEGORIA4 + SO.CATEGORIA5) = '" & SQLTexto(lsIdSec) & "' AND IDELEMENTO = 'WCTIPO' AND IDKATIOS = '" & SQLTexto(gsIdLorrinix) & "') AND CONTROL = 'WCTIPO'"

                        lsIdImportar = gSQL.sql_SeleccionValor(lsSQL, lnError, lsMsgError)
                        ' The extra row is written only when sql_SeleccionValor reports
                        ' lnError as 0 and the id is neither the ISNULL default '-1' nor
                        ' empty.
                        If lnError = 0 And Not lsIdImportar.Equals("-1") And Not lsIdImportar.Equals("") Then
                            ' The companion id gets its own SECXPERFIL row with Autoriza1,
                            ' Autoriza2 and Valor 0 and the button's Seleccion. The SECXPERFIL
                            ' DELETE at the start already removed any copy from an earlier save.
                            lsSQL = "INSERT INTO SECXPERFIL (IdLorrinix, NomPerfil, IdSec, Autoriza1, Autoriza2, Valor, Seleccion) VALUES ("
                            lsSQL = lsSQL + "'" & SQLTexto(gsIdLorrinix) & "',"
                            lsSQL = lsSQL + "'" & SQLTexto(asNomPerfil) & "',"
                            lsSQL = lsSQL + "'" & SQLTexto(lsIdImportar) & "',"
                            lsSQL = lsSQL + "'" & "0" & "',"
                            lsSQL = lsSQL + "'" & "0" & "',"
                            lsSQL = lsSQL + "'" & "0" & "',"
                            lsSQL = lsSQL + "'" & lnSeleccion & "')"

                            llRet = gSQL.SQL_EjecutaSentencia(lsSQL, lnError, lsMsgError)
                        End If
                    End If
                Next
            End If

            'SECMENUGEN
            lnNodes = axPerfil.SelectNodes("/PERFIL/MENUGEN/OPCION")
            If Not lnNodes Is Nothing Then
                For Each ln_XMLNODO In lnNodes
                    lsIdSec = String.Empty
                    lnSeleccion = 0

                    Try
                        lsIdSec = ln_XMLNODO.Attributes("IdSec").InnerText
                        lnSeleccion = CType(ln_XMLNODO.Attributes("Seleccion").InnerText, Integer)
                    Catch ex As Exception

                    End Try

                    If lsIdSec <> String.Empty Then
                        lsSQL = "INSERT INTO SECOpcionesxPerfil (IdLorrinix, NomPerfil, IdSec, Tipo, Seleccion) VALUES ("
                        lsSQL = lsSQL + "'" & SQLTexto(gsIdLorrinix) & "',"
                        lsSQL = lsSQL + "'" & SQLTexto(asNomPerfil) & "',"
                        lsSQL = lsSQL + "'" & SQLTexto(lsIdSec) & "',"
                        lsSQL = lsSQL + "'" & "GENERAL" & "',"
                        lsSQL = lsSQL + "'" & lnSeleccion & "')"

                        llRet = gSQL.SQL_EjecutaSentencia(lsSQL, lnError, lsMsgError)

                    End If
                Next
            End If

            'SECMENUFIN
            lnNodes = axPerfil.SelectNodes("/PERFIL/MENUFIN/OPCION")
            If Not lnNodes Is Nothing Then
                For Each ln_XMLNODO In lnNodes
                    lsIdSec = String.Empty
                    lnSeleccion = 0

                    Try
                        lsIdSec = ln_XMLNODO.Attributes("IdSec").InnerText
                        lnSeleccion = CType(ln_XMLNODO.Attributes("Seleccion").InnerText, Integer)
                    Catch ex As Exception

                    End Try

                    If lsIdSec <> String.Empty Then
                        ' MENUFIN entries go to SECFinancierosxPerfil with Tipo PROPIO, the same
                        ' label MENU uses in SECOpcionesxPerfil.
                        lsSQL = "INSERT INTO SECFinancierosxPerfil (IdLorrinix, NomPerfil, IdSec, Tipo, Seleccion) VALUES ("
                        lsSQL = lsSQL + "'" & SQLTexto(gsIdLorrinix) & "',"
                        lsSQL = lsSQL + "'" & SQLTexto(asNomPerfil) & "',"
                        lsSQL = lsSQL + "'" & SQLTexto(lsIdSec) & "',"
                        lsSQL = lsSQL + "'" & "PROPIO" & "',"
                        lsSQL = lsSQL + "'" & lnSeleccion & "')"

                        llRet = gSQL.SQL_EjecutaSentencia(lsSQL, lnError, lsMsgError)

                    End If
                Next
            End If

            'SECMENCAU
            lnNodes = axPerfil.SelectNodes("/PERFIL/MENCAU/OPCION")
            ' MENCAU here and MENFIL below store only an XPath string per entry, into SECCauPerfil
            ' and SECFiltrosXPerfil. Entries without XPath are skipped.
            If Not lnNodes Is Nothing Then
                For Each ln_XMLNODO In lnNodes
                    lsXPath = String.Empty
                    lsInicio = String.Empty
                    lsFinal = String.Empty

                    Try
                        lsXPath = ln_XMLNODO.Attributes("XPath").InnerText

                    Catch ex As Exception

                    End Try

                    If lsXPath <> String.Empty Then
                        lsSQL = "INSERT INTO SECCauPerfil (IdLorrinix, NomPerfil, XPath) VALUES ("
                        lsSQL = lsSQL + "'" & SQLTexto(gsIdLorrinix) & "',"
                        lsSQL = lsSQL + "'" & SQLTexto(asNomPerfil) & "',"
                        lsSQL = lsSQL + "'" & SQLTexto(lsXPath) & "')"

                        llRet = gSQL.SQL_EjecutaSentencia(lsSQL, lnError, lsMsgError)

                    End If
                Next
            End If

            'SECMENFIL
            lnNodes = axPerfil.SelectNodes("/PERFIL/MENFIL/OPCION")
            If Not lnNodes Is Nothing Then
                For Each ln_XMLNODO In lnNodes
                    lsXPath = String.Empty
                    lsInicio = String.Empty
                    lsFinal = String.Empty

                    Try
                        lsXPath = ln_XMLNODO.Attributes("XPath").InnerText

                    Catch ex As Exception

                    End Try

                    If lsXPath <> String.Empty Then
                        lsSQL = "INSERT INTO SECFiltrosXPerfil (IdLorrinix, NomPerfil, XPath) VALUES ("
                        lsSQL = lsSQL + "'" & SQLTexto(gsIdLorrinix) & "',"
                        lsSQL = lsSQL + "'" & SQLTexto(asNomPerfil) & "',"
                        lsSQL = lsSQL + "'" & SQLTexto(lsXPath) & "')"

                        llRet = gSQL.SQL_EjecutaSentencia(lsSQL, lnError, lsMsgError)

                    End If
                Next
            End If

            'SECDocPerfil
            lnNodes = axPerfil.SelectNodes("/PERFIL/ARCHIVOS/OPCION")
            If Not lnNodes Is Nothing Then
                For Each ln_XMLNODO In lnNodes
                    lsXPath = String.Empty
                    lsEntidad = String.Empty
                    lsTipoEntidad = String.Empty

                    Try
                        lsXPath = ln_XMLNODO.Attributes("XPath").InnerText
                        lsEntidad = ln_XMLNODO.Attributes("Entidad").InnerText
                        lsTipoEntidad = ln_XMLNODO.Attributes("TipoEntidad").InnerText
                    Catch ex As Exception

                    End Try

                    ' All three attributes are required. The reads stop at the first missing one,
                    ' so e.g. an entry with XPath and TipoEntidad but no Entidad is skipped.
                    If lsEntidad <> String.Empty AndAlso lsTipoEntidad <> String.Empty AndAlso lsXPath <> String.Empty Then
                        lsSQL = "INSERT INTO SECDocPerfil (IdLorrinix, NomPerfil, Entidad, TipoEntidad, XPath, Estado, SubEstado) VALUES ("
                        lsSQL = lsSQL + "'" & SQLTexto(gsIdLorrinix) & "',"
                        lsSQL = lsSQL + "'" & SQLTexto(asNomPerfil) & "',"
                        lsSQL = lsSQL + "'" & SQLTexto(lsEntidad) & "',"
                        lsSQL = lsSQL + "'" & SQLTexto(lsTipoEntidad) & "',"
                        lsSQL = lsSQL + "'" & SQLTexto(lsXPath) & "',"
                        ' Empty Estado and SubEstado make these exactly the rows the SECDocPerfil
                        ' DELETE at the start clears on the next save.
                        lsSQL = lsSQL + "'" & "" & "',"
                        lsSQL = lsSQL + "'" & "" & "')"

                        llRet = gSQL.SQL_EjecutaSentencia(lsSQL, lnError, lsMsgError)

                    End If
                Next
            End If

            'SECProcesosxPerfil
            lnNodes = axPerfil.SelectNodes("/PERFIL/PROCS/OPCION")
            If Not lnNodes Is Nothing Then
                For Each ln_XMLNODO In lnNodes
                    lsIdProceso = String.Empty
                    lsEstOrigen = String.Empty
                    lsSubEstadoOri = String.Empty
                    lsEstDestino = String.Empty
                    lsSubEstadoDes = String.Empty

                    Try
                        lsIdProceso = ln_XMLNODO.Attributes("IDProceso").InnerText
                        lsEstOrigen = ln_XMLNODO.Attributes("EstOrigen").InnerText
                        lsSubEstadoOri = ln_XMLNODO.Attributes("SubEstadoOri").InnerText
                        lsEstDestino = ln_XMLNODO.Attributes("EstDestino").InnerText
                        lsSubEstadoDes = ln_XMLNODO.Attributes("SubEstadoDes").InnerText
                    Catch ex As Exception

                    End Try

                    ' Only IDProceso is required. The reads stop at the first missing attribute,
                    ' so IDProceso="P1" with no EstOrigen is still inserted, with all four state
                    ' columns empty.
                    If lsIdProceso <> String.Empty Then
                        lsSQL = "INSERT INTO SECProcesosXPerfil (IdLorrinix, IDProceso, NomPerfil, EstOrigen, SubEstadoOri, EstDestino, SubEstadoDes) VALUES ("
                        lsSQL = lsSQL + "'" & SQLTexto(gsIdLorrinix) & "',"
                        lsSQL = lsSQL + "'" & SQLTexto(lsIdProceso) & "',"
                        lsSQL = lsSQL + "'" & SQLTexto(asNomPerfil) & "',"
                        lsSQL = lsSQL + "'" & SQLTexto(lsEstOrigen) & "',"
                        lsSQL = lsSQL + "'" & SQLTexto(lsSubEstadoOri) & "',"
                        lsSQL = lsSQL + "'" & SQLTexto(lsEstDestino) & "',"
                        lsSQL = lsSQL + "'" & SQLTexto(lsSubEstadoDes) & "')"

                        llRet = gSQL.SQL_EjecutaSentencia(lsSQL, lnError, lsMsgError)

                    End If
                Next
            End If

            'SECProcesosExpPerfil
            lnNodes = axPerfil.SelectNodes("/PERFIL/PROCSEXP/OPCION")
            If Not lnNodes Is Nothing Then
                For Each ln_XMLNODO In lnNodes
                    lsIdExportar = String.Empty
                    lsIdProceso = String.Empty

                    Try
                        lsIdProceso = ln_XMLNODO.Attributes("IDProceso").InnerText
                        lsIdExportar = ln_XMLNODO.Attributes("IDExportar").InnerText
                    Catch ex As Exception

                    End Try

                    ' Both ids are required, here and in ACTVDS below; an entry missing either is
                    ' skipped.
                    If lsIdProceso <> String.Empty AndAlso lsIdExportar <> String.Empty Then
                        lsSQL = "INSERT INTO SECProcesosExpXPerfil (IdLorrinix, IdProceso, NomPerfil, IdExportar) VALUES ("
                        lsSQL = lsSQL + "'" & SQLTexto(gsIdLorrinix) & "',"
                        lsSQL = lsSQL + "'" & SQLTexto(lsIdProceso) & "',"
                        lsSQL = lsSQL + "'" & SQLTexto(asNomPerfil) & "',"
                        lsSQL = lsSQL + "'" & SQLTexto(lsIdExportar) & "')"

                        llRet = gSQL.SQL_EjecutaSentencia(lsSQL, lnError, lsMsgError)

                    End If
                Next
            End If

            'SECActividadesPerfil
            lnNodes = axPerfil.SelectNodes("/PERFIL/ACTVDS/OPCION")
            If Not lnNodes Is Nothing Then
                For Each ln_XMLNODO In lnNodes
                    lsActividad = String.Empty
                    lsIdProceso = String.Empty

                    Try
                        lsIdProceso = ln_XMLNODO.Attributes("IDProceso").InnerText
                        lsActividad = ln_XMLNODO.Attributes("Actividad").InnerText

                    Catch ex As Exception

                    End Try

                    If lsIdProceso <> String.Empty AndAlso lsActividad <> String.Empty Then
                        lsSQL = "INSERT INTO SECActividadesXPerfil (IdLorrinix, IdProceso, NomPerfil, Actividad) VALUES ("
                        lsSQL = lsSQL + "'" & SQLTexto(gsIdLorrinix) & "',"
                        lsSQL = lsSQL + "'" & SQLTexto(lsIdProceso) & "',"
                        lsSQL = lsSQL + "'" & SQLTexto(asNomPerfil) & "',"
                        lsSQL = lsSQL + "'" & SQLTexto(lsActividad) & "')"

                        llRet = gSQL.SQL_EjecutaSentencia(lsSQL, lnError, lsMsgError)

                    End If
                Next
            End If

            'SECExportarXPerfil
            If Not asNomPerfil.Trim.Equals(String.Empty) Then
                ' SECExportarXPerfil is not cleared at the start. Only its rows for the IDProceso
                ' on the EXP element are deleted, so exports saved for other processes stay.
                ' Without that attribute the whole section is left untouched.
                If axPerfil.SelectSingleNode("/PERFIL/EXP/@IDProceso") IsNot Nothing Then

                    lsSQL = "DELETE SECExportarXPerfil "
                    lsSQL = lsSQL + " WHERE  NomPerfil = '" & SQLTexto(asNomPerfil) & "' and idLorrinix='" & SQLTexto(gsIdLorrinix) & "' AND IdProceso='" & SQLTexto(axPerfil.SelectSingleNode("/PERFIL/EXP").Attributes.GetNamedItem("IDProceso").Value) & "' "
                    llRet = gSQL.SQL_EjecutaSentencia(lsSQL, lnError, lsMsgError)

                    'Save Entity Node by Node
                    lnNodes = axPerfil.SelectNodes("/PERFIL/EXP/OPCION")
                    If Not lnNodes Is Nothing Then
                        For Each ln_XMLNODO In lnNodes
                            lsIdProceso = String.Empty
                            lsIdPlantilla = String.Empty
                            lsTipo = String.Empty
                            lscodigo = String.Empty

                            Try
                                lsIdProceso = ln_XMLNODO.Attributes("IDProceso").InnerText
                                lsIdPlantilla = ln_XMLNODO.Attributes("IDPlantilla").InnerText
                                lsTipo = ln_XMLNODO.Attributes("Tipo").InnerText
                                lscodigo = ln_XMLNODO.Attributes("Codigo").InnerText
                            Catch ex As Exception
                            End Try

                            ' Each OPCION supplies its own IDProceso, which is inserted as it
                            ' stands; the DELETE above covered only the EXP element's IDProceso.
                            ' IDPlantilla, Tipo and Codigo default to empty when absent.
                            If lsIdProceso <> String.Empty Then
                                lsSQL = "INSERT INTO SECExportarXPerfil (IdLorrinix, IdProceso, NomPerfil, IdPlatilla, Tipo, Codigo) VALUES ("
                                lsSQL = lsSQL + "'" & SQLTexto(gsIdLorrinix) & "',"
                                lsSQL = lsSQL + "'" & SQLTexto(lsIdProceso) & "',"
                                lsSQL = lsSQL + "'" & SQLTexto(asNomPerfil) & "',"
                                lsSQL = lsSQL + "'" & SQLTexto(lsIdPlantilla) & "',"
                                lsSQL = lsSQL + "'" & SQLTexto(lsTipo) & "',"
                                lsSQL = lsSQL + "'" & SQLTexto(lscodigo) & "')"
                                llRet = gSQL.SQL_EjecutaSentencia(lsSQL, lnError, lsMsgError)
                            End If
                        Next
                    End If
                End If

            End If

            'SECImportarXPerfil
            If Not asNomPerfil.Trim.Equals(String.Empty) Then
                ' Same scheme as EXP: only rows for the IMP element's IDProceso are replaced, and
                ' other processes' import rows stay.
                If axPerfil.SelectSingleNode("/PERFIL/IMP/@IDProceso") IsNot Nothing Then

                    lsSQL = "DELETE SECImportarXPerfil "
                    lsSQL = lsSQL + " WHERE  NomPerfil = '" & SQLTexto(asNomPerfil) & "' and idLorrinix='" & SQLTexto(gsIdLorrinix) & "' AND IdProceso='" & SQLTexto(axPerfil.SelectSingleNode("/PERFIL/IMP").Attributes.GetNamedItem("IDProceso").Value) & "' "
                    llRet = gSQL.SQL_EjecutaSentencia(lsSQL, lnError, lsMsgError)

                    'Save Entity Node by Node
                    lnNodes = axPerfil.SelectNodes("/PERFIL/IMP/OPCION")
                    If Not lnNodes Is Nothing Then
                        For Each ln_XMLNODO In lnNodes
                            lsIdProceso = String.Empty
                            lsIdPlantilla = String.Empty
                            lsTipo = String.Empty
                            lscodigo = String.Empty

                            Try
                                lsIdProceso = ln_XMLNODO.Attributes("IDProceso").InnerText
                                lsIdPlantilla = ln_XMLNODO.Attributes("IDPlantilla").InnerText
                                lsTipo = ln_XMLNODO.Attributes("Tipo").InnerText
                                lscodigo = ln_XMLNODO.Attributes("Codigo").InnerText
                            Catch ex As Exception
                            End Try

                            If lsIdProceso <> String.Empty Then
                                lsSQL = "INSERT INTO SECImportarXPerfil (IdLorrinix, IdProceso, NomPerfil, IdPlatilla, Tipo, Codigo) VALUES ("
                                lsSQL = lsSQL + "'" & SQLTexto(gsIdLorrinix) & "',"
                                lsSQL = lsSQL + "'" & SQLTexto(lsIdProceso) & "',"
                                lsSQL = lsSQL + "'" & SQLTexto(asNomPerfil) & "',"
                                lsSQL = lsSQL + "'" & SQLTexto(lsIdPlantilla) & "',"
                                lsSQL = lsSQL + "'" & SQLTexto(lsTipo) & "',"
                                lsSQL = lsSQL + "'" & SQLTexto(lscodigo) & "')"
                                llRet = gSQL.SQL_EjecutaSentencia(lsSQL, lnError, lsMsgError)
                            End If
                        Next
                    End If
                End If

            End If

        End If

        Return Nothing
    End Function


    ''' <summary>
    ''' Saves the profile by updating its Perfiles row from the properties, then rebuilding its
    ''' permissions, and reports the outcome as a RESPUESTA document whose ERROR is 0 or 10003.
    ''' </summary>
    Public Function UpdPerfil() As XmlDocument

        Dim lxError As New XmlDocument

        Dim lsSQL As String
        Dim xmlRESP As New XmlDocument

        Dim gSQL As New WE8Persistencia.GSQL(gsConexion)

        Dim xmlNODO As XmlNode
        Dim llRet As Boolean

        'Actualiza Perfiles

        lsSQL = "UPDATE Perfiles set "
        ' Unset level fields are written as '', since SQLTexto(Nothing) & text gives plain text
        ' with nothing in the quotes.
        lsSQL = lsSQL + "Nivel = '" & SQLTexto(asNivel) & "', "
        lsSQL = lsSQL + "NivelAutorizacion1 = '" & SQLTexto(asNivelAutorizacion1) & "', "
        lsSQL = lsSQL + "NivelAutorizacion2 = '" & SQLTexto(asNivelAutorizacion2) & "', "
        ' Nothing and empty differ here: TipoPerfil Nothing writes NULL, while TipoPerfil ""
        ' writes ''. PathHome below follows the same rule.
        If asTipoPerfil IsNot Nothing Then
            lsSQL = lsSQL + "TipoPerfil = '" & SQLTexto(asTipoPerfil) & "', "
        Else
            lsSQL = lsSQL + "TipoPerfil = NULL, "
        End If
        If sPathHome IsNot Nothing Then
            lsSQL = lsSQL + "PaginaHome = '" & SQLTexto(sPathHome) & "' "
        Else
            lsSQL = lsSQL + "PaginaHome = NULL "
        End If
        ' The row is matched on NomPerfil and IdLorrinix only, so the profile's type can be
        ' changed, including from or to NULL.
        lsSQL = lsSQL + " where  NomPerfil = '" & SQLTexto(asNomPerfil) & "' and idLorrinix='" & SQLTexto(gsIdLorrinix) & "' "

        Dim lnError As Long
        Dim lsMsgError As String

        llRet = gSQL.SQL_EjecutaSentencia(lsSQL, lnError, lsMsgError)

        ' SQL_EjecutaSentencia answers False when the UPDATE matched no Perfiles row, so llRet is
        ' enough; lnError holds its error code (0 on success).
        If llRet Then

            ' Permissions are rebuilt only after the UPDATE succeeds, so a profile whose row is
            ' not updated keeps its old permission rows. ActSecxPerfil's own statement outcomes
            ' are not reported, so the answer below is ERROR 0 whatever they did.
            ActSecxPerfil()

            xmlRESP.LoadXml("<RESPUESTA><ERROR>" & "0" & "</ERROR></RESPUESTA>")
            UpdPerfil = xmlRESP
        Else

            ' The error code and lsMsgError are joined with no separator, e.g. 0 and "Timeout" give
            ' "0Timeout". The message is escaped so it can sit inside the XML text.
            xmlRESP.LoadXml("<RESPUESTA><ERROR>10003</ERROR><DESCRIPCION>" & lnError & System.Security.SecurityElement.Escape(lsMsgError) & "</DESCRIPCION></RESPUESTA>")

            UpdPerfil = xmlRESP

        End If


    End Function


    ''' <summary>
    ''' Returns every profile of the IdLorrinix as FOR XML RAW rows, one row element per profile,
    ''' with its columns as attributes.
    ''' </summary>
    Public Function Lista() As XmlDocument

        Dim gSQL As New WE8Persistencia.GSQL(gsConexion)
        Dim lsSQL As String

        ' The LEFT JOIN keeps profiles that have no matching group-54 parameter. E.g. a NULL
        ' TipoPerfil comes out as '-1' and, since NULL never equals Nivel, gets DescripcionPerfil
        ' 'Otros'. A TipoPerfil with no group-54 row keeps its own value, also with 'Otros'.
        lsSQL = "SELECT per.IdLorrinix, per.NomPerfil, per.Nivel, per.NivelAutorizacion1, " & _
                " per.NivelAutorizacion2, per.PaginaHome, ISNULL(per.TipoPerfil,'-1') AS TipoPerfil, ISNULL(tbl.Descripcion, 'Otros') as DescripcionPerfil " & _
                " from perfiles per WITH(NOLOCK) LEFT JOIN TBLParametros TBL WITH(NOLOCK) " & _
                " ON PER.TipoPerfil = TBL.Nivel and tbl.Grupo = '54' " & _
                " WHERE per.IDKATIOS ='" & SQLTexto(gsIdLorrinix) & "'" & _
                " FOR XML RAW, type "

        Dim lnRESULT As Long
        Dim lsMsgError As String
        ' lnRESULT and lsMsgError are passed to the call but never read afterwards, so callers see
        ' only the returned document.
        Return gSQL.sql_SeleccionRegistrosXML(lsSQL, lnRESULT, lsMsgError)

    End Function

    ''' <summary>
    ''' The RIGHT JOIN lists every SecLorrinix row. The profile filters sit in ON rather than WHERE,
    ''' so items the profile has no row for still appear, with NULL Seleccion, Autoriza1, Autoriza2
    ''' and Valor. isPerfil is only read.
    ''' </summary>
    Public Function getPerfil(ByRef isPerfil As String) As XmlDocument

        Dim gSQL As New WE8Persistencia.GSQL(gsConexion)
        Dim lsSQL As String

        ' secLorrinix.* brings every catalog column, and the SecxPerfil columns carry this
        ' profile's settings wherever a row exists.
        lsSQL = " SELECT   secLorrinix.*, SecxPerfil.idkatios, SecxPerfil.NomPerfil, SecxPerfil.Seleccion " & _
                "  , SecxPerfil.Autoriza1, SecxPerfil.Autoriza2, SecxPerfil.Valor  "
        lsSQL = lsSQL + " FROM SecxPerfil  right JOIN "

        lsSQL = lsSQL + " SecLorrinix ON secLorrinix.IdSec = SecxPerfil.IdSec and secxperfil.idkatios='" & SQLTexto(gsIdLorrinix) & "'  and secxperfil.NomPerfil = '" & SQLTexto(isPerfil) & "' "
        ' Sorting by Aplicacion, Forma and control groups the items by application and form. RAW
        ' mode leaves NULL columns out of the attributes, so an item the profile has no row for
        ' carries no Seleccion, Autoriza1, Autoriza2 or Valor attribute.
        lsSQL = lsSQL + "  order by secLorrinix.Aplicacion, secLorrinix.Forma, secLorrinix.control for xml raw,type "

        Dim lnRESULT As Long
        Dim lsMsgError As String
        ' Unlike Lista, this calls sql_SeleccionRegistros. lnRESULT and lsMsgError are not read
        ' afterwards.
        Return gSQL.sql_SeleccionRegistros(lsSQL, lnRESULT, lsMsgError)

    End Function


End Class
