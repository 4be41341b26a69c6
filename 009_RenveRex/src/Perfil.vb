' Saves and reads the security setup of one named profile inside one tenant. UpdPerfil writes the
' profile's level columns and, only if that UPDATE reports success, calls ActSecxPerfil, which
' deletes the profile's rows from the permission tables and re-inserts them from the XML document
' held in XMLPerfil. Callers set NomPerfil, the level properties and XMLPerfil before calling
' UpdPerfil, and the constructor fixes the connection and tenant for the object's lifetime. Lista
' and getPerfil are separate reads that return query results as XML. Every statement is built as
' text, with the text values from properties and XML passed through SQLTexto.
Imports System.Xml
Imports PrisaDex
Imports ElraZo

Public Class Perfil

    ''' <summary>
    ''' gsIdLorrinix scopes every statement. The writes compare it with IdLorrinix, and the reads
    ''' with the IdLorrinix column.
    ''' </summary>
    Private gsConexion As String, gsIdLorrinix As String

    ''' <summary>
    ''' Level fields written as quoted text by UpdPerfil. TipoPerfil is the only one of them sent as
    ''' NULL when it is left Nothing.
    ''' </summary>
    Private asNivel As String
    Private asNivelAutorizacion1 As String
    Private asNivelAutorizacion2 As String
    Private asTipoPerfil As String
    Private asNomPerfil As String
    ''' <summary>
    ''' Starts as an empty document, so calling UpdPerfil without setting XMLPerfil runs only the
    ''' deletes in ActSecxPerfil. SelectNodes then finds no nodes and SelectSingleNode returns
    ''' Nothing, so no rows are inserted.
    ''' </summary>
    Private axPerfil As New XmlDocument
    Public Property NomPerfil() As String
        Get
            Return asNomPerfil
        End Get
        Set(ByVal value As String)
            asNomPerfil = value
        End Set
    End Property
    Public Property Nivel() As String
        Get
            Return asNivel
        End Get
        Set(ByVal Value As String)
            asNivel = Value
        End Set
    End Property
    Public Property NivelAutorizacion1() As String
        Get
            Return asNivelAutorizacion1
        End Get
        Set(ByVal Value As String)
            asNivelAutorizacion1 = Value
        End Set
    End Property
    Public Property NivelAutorizacion2() As String
        Get
            Return asNivelAutorizacion2
        End Get
        Set(ByVal Value As String)
            asNivelAutorizacion2 = Value
        End Set
    End Property
    Public Property TipoPerfil() As String
        Get
            Return asTipoPerfil
        End Get
        Set(ByVal Value As String)
            asTipoPerfil = Value
        End Set
    End Property
    ''' <summary>
    ''' ActSecxPerfil reads a root PERFIL element from this document, with children such as
    ''' ELEMENTO, MENU, MENUBTN, MENUGEN, MENUFIN, MENCAU, MENFIL, ARCHIVOS, PROCS, PROCSEXP,
    ''' ACTVDS, EXP and IMP, each holding OPCION entries except ELEMENTO.
    ''' </summary>
    Public Property XMLPerfil() As XmlDocument
        Get
            Return axPerfil
        End Get
        Set(ByVal Value As XmlDocument)
            axPerfil = Value
        End Set
    End Property

    ''' <summary>
    ''' Only stores the two values. Each method then opens its own GSQL on the stored connection
    ''' string.
    ''' </summary>
    Public Sub New(ByVal isConexion As String, ByVal isIdLorrinix As String)
        gsConexion = isConexion
        gsIdLorrinix = isIdLorrinix
    End Sub

    ''' <summary>
    ''' Doubles every single quote so a value stays inside one quoted SQL literal, for example a'b
    ''' becomes a''b. Numbers appended directly to the statements do not go through here.
    ''' </summary>
    Private Shared Function SQLTexto(ByVal isValor As String) As String
        Return Replace(isValor, "'", "''")
    End Function

    ''' <summary>
    ''' Replaces the profile's permission rows. It deletes first and inserts from axPerfil
    ''' afterwards, so the tables end up holding only what the current XML lists. Reversing the
    ''' order would wipe the rows just inserted. NomPerfil must hold a value, since its Trim is
    ''' called.
    ''' </summary>
    Private Function ActSecxPerfil()
    
        Dim lSQL As New GSQL(gsConexion)
        Dim lNumFilAfectadas As Int64 = 0
        Dim lSQLerr As String = ""
        Dim lSQLCmd As String


        ' This first delete is not wrapped in the empty-name check that guards the later deletes
        ' and inserts.
        lSQLCmd = "DELETE SECXPERFIL "
        lSQLCmd &= " where  NomPerfil = '" & SQLTexto(asNomPerfil) & "' and idLorrinix='" & SQLTexto(gsIdLorrinix) & "' "
        ' The result of each statement is ignored here and below. A failed delete or insert does
        ' not stop the statements after it, and nothing is reported back to UpdPerfil.
        If lSQL.SQL_EjecutaSentencia(lSQLCmd, lNumFilAfectadas, lSQLerr) Then
        End If

        If Not asNomPerfil.Trim.Equals(String.Empty) Then
            lSQLCmd = "DELETE SECOpcionesxPerfil "
            lSQLCmd &= " where  NomPerfil = '" & SQLTexto(asNomPerfil) & "' and idLorrinix='" & SQLTexto(gsIdLorrinix) & "' "
        End If
        If lSQL.SQL_EjecutaSentencia(lSQLCmd, lNumFilAfectadas, lSQLerr) Then
        End If

        If Not asNomPerfil.Trim.Equals(String.Empty) Then
            lSQLCmd = "DELETE SECDocPerfil "
            ' Only rows whose estado and subestado are both empty strings are cleared. Rows with
            ' any other estado or subestado survive, while ARCHIVOS entries are added alongside
            ' them.
            lSQLCmd &= " where  NomPerfil = '" & SQLTexto(asNomPerfil) & "' and idLorrinix='" & SQLTexto(gsIdLorrinix) & "' and estado='' and subestado='' "
        End If
        If lSQL.SQL_EjecutaSentencia(lSQLCmd, lNumFilAfectadas, lSQLerr) Then
        End If

        If Not asNomPerfil.Trim.Equals(String.Empty) Then
            lSQLCmd = "DELETE SECProcesosXPerfil "
            lSQLCmd &= " WHERE  NomPerfil = '" & SQLTexto(asNomPerfil) & "' and idLorrinix='" & SQLTexto(gsIdLorrinix) & "' "
        End If
        If lSQL.SQL_EjecutaSentencia(lSQLCmd, lNumFilAfectadas, lSQLerr) Then
        End If

        If Not asNomPerfil.Trim.Equals(String.Empty) Then
            lSQLCmd = "DELETE SECProcesosExpXPerfil "
            lSQLCmd &= " WHERE  NomPerfil = '" & SQLTexto(asNomPerfil) & "' and idLorrinix='" & SQLTexto(gsIdLorrinix) & "' "
        End If

        If lSQL.SQL_EjecutaSentencia(lSQLCmd, lNumFilAfectadas, lSQLerr) Then
        End If

        If Not asNomPerfil.Trim.Equals(String.Empty) Then
            lSQLCmd = "DELETE SECFinancierosXPerfil "
            lSQLCmd &= " WHERE  NomPerfil = '" & SQLTexto(asNomPerfil) & "' and idLorrinix='" & SQLTexto(gsIdLorrinix) & "' "
        End If

        If lSQL.SQL_EjecutaSentencia(lSQLCmd, lNumFilAfectadas, lSQLerr) Then
        End If

        If Not asNomPerfil.Trim.Equals(String.Empty) Then
            lSQLCmd = "DELETE SECCauPerfil "
            lSQLCmd &= " WHERE  NomPerfil = '" & SQLTexto(asNomPerfil) & "' and idLorrinix='" & SQLTexto(gsIdLorrinix) & "' "
        End If
        If lSQL.SQL_EjecutaSentencia(lSQLCmd, lNumFilAfectadas, lSQLerr) Then
        End If
        If Not asNomPerfil.Trim.Equals(String.Empty) Then
            lSQLCmd = "DELETE SECFiltrosXPerfil "
            lSQLCmd &= " WHERE  NomPerfil = '" & SQLTexto(asNomPerfil) & "' and idLorrinix='" & SQLTexto(gsIdLorrinix) & "' "
        End If
        If lSQL.SQL_EjecutaSentencia(lSQLCmd, lNumFilAfectadas, lSQLerr) Then
        End If

        If Not asNomPerfil.Trim.Equals(String.Empty) Then
            lSQLCmd = "DELETE SECActividadesXPerfil "
            lSQLCmd &= " WHERE  NomPerfil = '" & SQLTexto(asNomPerfil) & "' and idLorrinix='" & SQLTexto(gsIdLorrinix) & "' "
        End If

        If lSQL.SQL_EjecutaSentencia(lSQLCmd, lNumFilAfectadas, lSQLerr) Then
        End If

        ' Each ELEMENTO becomes one secxperfil row. Missing numeric attributes default to 0.
        Dim xNodo As XmlNodeList = axPerfil.SelectNodes("/PERFIL/ELEMENTO")
        Dim xNode As XmlNode

        For Each xNode In xNodo
            ' IdSec starts empty, so an ELEMENTO without an IdSec attribute, or with a blank one,
            ' skips the row.
            Dim lsIdSec As String = String.Empty
            Dim lnSeleccion As Integer = 0
            Dim lnAutoriza1, lnAutoriza2 As Integer
            Dim lnValor As Decimal

            lnAutoriza1 = 0
            lnAutoriza2 = 0
            lnValor = 0D

            ' The attributes are read in a fixed order inside one Try. A conversion failure stops
            ' the reading, so later fields keep their defaults. For example, IdSec="A1"
            ' Seleccion="x" Autoriza1="5" inserts A1 with Seleccion, Autoriza1, Autoriza2 and
            ' Valor all 0.
            Try
                If Not xNode.Attributes("IdSec") Is Nothing Then
                    lsIdSec = xNode.Attributes("IdSec").InnerText
                End If
                If Not xNode.Attributes("Seleccion") Is Nothing Then
                    lnSeleccion = CInt(xNode.Attributes("Seleccion").InnerText)
                End If
                If Not xNode.Attributes("Autoriza1") Is Nothing Then
                    ' An empty Autoriza1, Autoriza2 or Valor is treated like a missing one and
                    ' keeps 0, instead of reaching CInt or CDec.
                    If Not xNode.Attributes("Autoriza1").InnerText = "" Then
                        lnAutoriza1 = CInt(xNode.Attributes("Autoriza1").InnerText)
                    End If
                End If
                If Not xNode.Attributes("Autoriza2") Is Nothing Then
                    If Not xNode.Attributes("Autoriza2").InnerText = "" Then
                        lnAutoriza2 = CInt(xNode.Attributes("Autoriza2").InnerText)
                    End If
                End If
                If Not xNode.Attributes("Valor") Is Nothing Then
                    If Not xNode.Attributes("Valor").InnerText = "" Then
                        ' CDec parses with the current culture. The insert below always writes
                        ' the amount with a period as the decimal separator.
                        lnValor = CDec(xNode.Attributes("Valor").InnerText)
                    End If
                End If
            Catch ex As Exception
            End Try

            If Not lsIdSec = String.Empty Then
                lSQLCmd = "INSERT INTO secxperfil ( IdLorrinix, NomPerfil, IdSec, Seleccion, Autoriza1, Autoriza2, Valor) values ("
                lSQLCmd &= "'" & SQLTexto(gsIdLorrinix) & "',"
                lSQLCmd &= "'" & SQLTexto(asNomPerfil) & "',"
                lSQLCmd &= "'" & SQLTexto(lsIdSec) & "',"
                ' The integers are concatenated and written as quoted literals, such as '1', so
                ' the database converts them on insert.
                lSQLCmd &= "'" & lnSeleccion & "',"
                lSQLCmd &= "'" & lnAutoriza1 & "',"
                lSQLCmd &= "'" & lnAutoriza2 & "',"
                lSQLCmd &= "'" & lnValor.ToString(System.Globalization.CultureInfo.InvariantCulture) & "')"
                If lSQL.SQL_EjecutaSentencia(lSQLCmd, lNumFilAfectadas, lSQLerr) Then
                End If
            End If
        Next

        ' MENU, MENUBTN and MENUGEN entries all go to SECOpcionesxPerfil and are told apart only
        ' by the Tipo literal written with each row: PROPIO, PROPIOBTN or GENERAL.
        If Not asNomPerfil.Trim.Equals(String.Empty) Then
            xNodo = axPerfil.SelectNodes("/PERFIL/MENU/OPCION")
            If Not xNodo Is Nothing Then
                For Each xNode In xNodo
                    Dim lsIdSec As String = String.Empty
                    Dim lnSeleccion As Integer = 0

                    Try
                        ' A missing IdSec attribute throws when it is read, the exception is
                        ' swallowed and the row is skipped. If IdSec is present but Seleccion is
                        ' missing or not an integer, IdSec is already set, so the row is still
                        ' inserted with Seleccion 0.
                        lsIdSec = xNode.Attributes("IdSec").InnerText
                        lnSeleccion = CInt(xNode.Attributes("Seleccion").InnerText)
                    Catch ex As Exception
                    End Try

                    If Not lsIdSec = String.Empty Then
                        lSQLCmd = "INSERT INTO SECOpcionesxPerfil (IdLorrinix, NomPerfil, IdSec, Tipo, Seleccion) VALUES ("
                        lSQLCmd &= "'" & SQLTexto(gsIdLorrinix) & "',"
                        lSQLCmd &= "'" & SQLTexto(asNomPerfil) & "',"
                        lSQLCmd &= "'" & SQLTexto(lsIdSec) & "',"
                        lSQLCmd &= "'PROPIO',"
                        lSQLCmd &= "'" & lnSeleccion & "')"
                        If lSQL.SQL_EjecutaSentencia(lSQLCmd, lNumFilAfectadas, lSQLerr) Then
                        End If
                    End If
                Next
            End If
        End If

        If Not asNomPerfil.Trim.Equals(String.Empty) Then
            xNodo = axPerfil.SelectNodes("/PERFIL/MENUBTN/OPCION")
            If Not xNodo Is Nothing Then
                For Each xNode In xNodo
                    Dim lsIdSec As String = String.Empty
                    Dim lnSeleccion As Integer = 0

                    Try
                        lsIdSec = xNode.Attributes("IdSec").InnerText
                        ' Unlike the MENU loop, the attribute text is assigned straight to the
                        ' Integer through implicit conversion. Text that does not convert throws,
                        ' and the row keeps Seleccion 0 as described above.
                        lnSeleccion = xNode.Attributes("Seleccion").InnerText
                    Catch ex As Exception
                    End Try

                    If Not lsIdSec = String.Empty Then
                        lSQLCmd = "INSERT INTO SECOpcionesxPerfil (IdLorrinix, NomPerfil, IdSec, Tipo, Seleccion) VALUES ("
                        lSQLCmd &= "'" & SQLTexto(gsIdLorrinix) & "',"
                        lSQLCmd &= "'" & SQLTexto(asNomPerfil) & "',"
                        lSQLCmd &= "'" & SQLTexto(lsIdSec) & "',"
                        lSQLCmd &= "'PROPIOBTN',"
                        lSQLCmd &= "'" & lnSeleccion & "')"
                        If lSQL.SQL_EjecutaSentencia(lSQLCmd, lNumFilAfectadas, lSQLerr) Then
                        End If
                    End If
                Next
            End If
        End If

        If Not asNomPerfil.Trim.Equals(String.Empty) Then
            xNodo = axPerfil.SelectNodes("/PERFIL/MENUGEN/OPCION")
            If Not xNodo Is Nothing Then
                For Each xNode In xNodo
                    Dim lsIdSec As String = String.Empty
                    Dim lnSeleccion As Integer = 0

                    Try
                        lsIdSec = xNode.Attributes("IdSec").InnerText
                        lnSeleccion = xNode.Attributes("Seleccion").InnerText
                    Catch ex As Exception
                    End Try

                    If Not lsIdSec = String.Empty Then
                        lSQLCmd = "INSERT INTO SECOpcionesxPerfil (IdLorrinix, NomPerfil, IdSec, Tipo, Seleccion) VALUES ("
                        lSQLCmd &= "'" & SQLTexto(gsIdLorrinix) & "',"
                        lSQLCmd &= "'" & SQLTexto(asNomPerfil) & "',"
                        lSQLCmd &= "'" & SQLTexto(lsIdSec) & "',"
                        lSQLCmd &= "'GENERAL',"
                        lSQLCmd &= "'" & lnSeleccion & "')"
                        If lSQL.SQL_EjecutaSentencia(lSQLCmd, lNumFilAfectadas, lSQLerr) Then
                        End If
                    End If
                Next
            End If
        End If

        If Not asNomPerfil.Trim.Equals(String.Empty) Then
            ' MENUFIN entries go to SECFinancierosXPerfil with Tipo PROPIO, a separate table from
            ' the MENU options even though the Tipo literal is the same.
            xNodo = axPerfil.SelectNodes("/PERFIL/MENUFIN/OPCION")
            If Not xNodo Is Nothing Then
                For Each xNode In xNodo
                    Dim lsIdSec As String = String.Empty
                    Dim lnSeleccion As Integer = 0

                    Try
                        lsIdSec = xNode.Attributes("IdSec").InnerText
                        lnSeleccion = xNode.Attributes("Seleccion").InnerText
                    Catch ex As Exception
                    End Try

                    If Not lsIdSec = String.Empty Then
                        lSQLCmd = "INSERT INTO SECFinancierosxPerfil (IdLorrinix, NomPerfil, IdSec, Tipo, Seleccion) VALUES ("
                        lSQLCmd &= "'" & SQLTexto(gsIdLorrinix) & "',"
                        lSQLCmd &= "'" & SQLTexto(asNomPerfil) & "',"
                        lSQLCmd &= "'" & SQLTexto(lsIdSec) & "',"
                        lSQLCmd &= "'PROPIO',"
                        lSQLCmd &= "'" & lnSeleccion & "')"
                        If lSQL.SQL_EjecutaSentencia(lSQLCmd, lNumFilAfectadas, lSQLerr) Then
                        End If
                    End If
                Next
            End If
        End If

        If Not asNomPerfil.Trim.Equals(String.Empty) Then
            ' MENCAU and MENFIL entries store only their XPath attribute, in SECCauPerfil and
            ' SECFiltrosXPerfil respectively. An entry without XPath is skipped.
            xNodo = axPerfil.SelectNodes("/PERFIL/MENCAU/OPCION")
            If Not xNodo Is Nothing Then
                For Each xNode In xNodo
                    Dim lsXPath As String = String.Empty
                    Dim lsEntidad As String = String.Empty
                    Dim lsTipoEntidad As String = String.Empty

                    Try
                        lsXPath = xNode.Attributes("XPath").InnerText
                    Catch ex As Exception
                    End Try

                    If Not lsXPath = String.Empty Then
                        lSQLCmd = "INSERT INTO SECCauPerfil (IdLorrinix, NomPerfil, XPath) VALUES ("
                        lSQLCmd &= "'" & SQLTexto(gsIdLorrinix) & "',"
                        lSQLCmd &= "'" & SQLTexto(asNomPerfil) & "',"
                        lSQLCmd &= "'" & SQLTexto(lsXPath) & "')"
                        If lSQL.SQL_EjecutaSentencia(lSQLCmd, lNumFilAfectadas, lSQLerr) Then
                        End If
                    End If
                Next
            End If
        End If

        If Not asNomPerfil.Trim.Equals(String.Empty) Then
            xNodo = axPerfil.SelectNodes("/PERFIL/MENFIL/OPCION")
            If Not xNodo Is Nothing Then
                For Each xNode In xNodo
                    Dim lsXPath As String = String.Empty
                    Dim lsEntidad As String = String.Empty
                    Dim lsTipoEntidad As String = String.Empty

                    Try
                        lsXPath = xNode.Attributes("XPath").InnerText
                    Catch ex As Exception
                    End Try

                    If Not lsXPath = String.Empty Then
                        lSQLCmd = "INSERT INTO SECFiltrosXPerfil (IdLorrinix, NomPerfil, XPath) VALUES ("
                        lSQLCmd &= "'" & SQLTexto(gsIdLorrinix) & "',"
                        lSQLCmd &= "'" & SQLTexto(asNomPerfil) & "',"
                        lSQLCmd &= "'" & SQLTexto(lsXPath) & "')"
                        If lSQL.SQL_EjecutaSentencia(lSQLCmd, lNumFilAfectadas, lSQLerr) Then
                        End If
                    End If
                Next
            End If
        End If

        If Not asNomPerfil.Trim.Equals(String.Empty) Then
            ' A document entry needs all three of XPath, Entidad and TipoEntidad. If any one is
            ' missing or empty, the check below skips the row.
            xNodo = axPerfil.SelectNodes("/PERFIL/ARCHIVOS/OPCION")
            If Not xNodo Is Nothing Then
                For Each xNode In xNodo
                    Dim lsXPath As String = String.Empty
                    Dim lsEntidad As String = String.Empty
                    Dim lsTipoEntidad As String = String.Empty

                    Try
                        lsXPath = xNode.Attributes("XPath").InnerText
                        lsEntidad = xNode.Attributes("Entidad").InnerText
                        lsTipoEntidad = xNode.Attributes("TipoEntidad").InnerText
                    Catch ex As Exception
                    End Try

                    If Not lsEntidad = String.Empty AndAlso Not lsTipoEntidad = String.Empty AndAlso Not lsXPath = String.Empty Then
                        lSQLCmd = "INSERT INTO SECDocPerfil (IdLorrinix, NomPerfil, Entidad, TipoEntidad, XPath) VALUES ("
                        lSQLCmd &= "'" & SQLTexto(gsIdLorrinix) & "',"
                        lSQLCmd &= "'" & SQLTexto(asNomPerfil) & "',"
                        lSQLCmd &= "'" & SQLTexto(lsEntidad) & "',"
                        lSQLCmd &= "'" & SQLTexto(lsTipoEntidad) & "',"
                        lSQLCmd &= "'" & SQLTexto(lsXPath) & "')"
                        If lSQL.SQL_EjecutaSentencia(lSQLCmd, lNumFilAfectadas, lSQLerr) Then
                        End If
                    End If
                Next
            End If
        End If

        If Not asNomPerfil.Trim.Equals(String.Empty) Then
            ' Only IDProceso is required. The other attributes are read in order, and a missing
            ' one stops the reading. For example, an entry with IDProceso, EstOrigen and
            ' SubEstadoOri but no EstDestino inserts EstDestino and SubEstadoDes as ''.
            xNodo = axPerfil.SelectNodes("/PERFIL/PROCS/OPCION")
            If Not xNodo Is Nothing Then
                For Each xNode In xNodo
                    Dim lsIDProceso As String = String.Empty
                    Dim lnEstOrigen As String = String.Empty
                    Dim lnSubEstadoOri As String = String.Empty
                    Dim lnEstDestino As String = String.Empty
                    Dim lnSubEstadoDes As String = String.Empty

                    Try
                        lsIDProceso = xNode.Attributes("IDProceso").InnerText
                        lnEstOrigen = xNode.Attributes("EstOrigen").InnerText
                        lnSubEstadoOri = xNode.Attributes("SubEstadoOri").InnerText
                        lnEstDestino = xNode.Attributes("EstDestino").InnerText
                        lnSubEstadoDes = xNode.Attributes("SubEstadoDes").InnerText

                    Catch ex As Exception
                    End Try

                    If Not lsIDProceso = String.Empty Then
                        lSQLCmd = "INSERT INTO SECProcesosXPerfil (IdLorrinix, IDProceso, NomPerfil, EstOrigen, SubEstadoOri, EstDestino, SubEstadoDes) VALUES ("
                        lSQLCmd &= "'" & SQLTexto(gsIdLorrinix) & "',"
                        lSQLCmd &= "'" & SQLTexto(lsIDProceso) & "',"
                        lSQLCmd &= "'" & SQLTexto(asNomPerfil) & "',"
                        lSQLCmd &= "'" & SQLTexto(lnEstOrigen) & "',"
                        lSQLCmd &= "'" & SQLTexto(lnSubEstadoOri) & "',"
                        lSQLCmd &= "'" & SQLTexto(lnEstDestino) & "',"
                        lSQLCmd &= "'" & SQLTexto(lnSubEstadoDes) & "')"
                        If lSQL.SQL_EjecutaSentencia(lSQLCmd, lNumFilAfectadas, lSQLerr) Then
                        End If
                    End If
                Next
            End If
        End If

        If Not asNomPerfil.Trim.Equals(String.Empty) Then
            ' An export entry is inserted only when both IDProceso and IDExportar are present and
            ' non-empty.
            xNodo = axPerfil.SelectNodes("/PERFIL/PROCSEXP/OPCION")
            If Not xNodo Is Nothing Then
                For Each xNode In xNodo
                    Dim lsIDExportar As String = String.Empty
                    Dim lsIDProceso As String = String.Empty

                    Try
                        lsIDProceso = xNode.Attributes("IDProceso").InnerText
                        lsIDExportar = xNode.Attributes("IDExportar").InnerText
                    Catch ex As Exception
                    End Try

                    If Not lsIDProceso = String.Empty AndAlso Not lsIDExportar = String.Empty Then
                        lSQLCmd = "INSERT INTO SECProcesosExpXPerfil (IdLorrinix, IdProceso, NomPerfil, IdExportar) VALUES ("
                        lSQLCmd &= "'" & SQLTexto(gsIdLorrinix) & "',"
                        lSQLCmd &= "'" & SQLTexto(lsIDProceso) & "',"
                        lSQLCmd &= "'" & SQLTexto(asNomPerfil) & "',"
                        lSQLCmd &= "'" & SQLTexto(lsIDExportar) & "')"
                        If lSQL.SQL_EjecutaSentencia(lSQLCmd, lNumFilAfectadas, lSQLerr) Then
                        End If
                    End If
                Next
            End If
        End If

        If Not asNomPerfil.Trim.Equals(String.Empty) Then
            ' An activity entry reuses the IDExportar variable to carry the Actividad attribute.
            ' It is inserted only when IDProceso and Actividad are both non-empty.
            xNodo = axPerfil.SelectNodes("/PERFIL/ACTVDS/OPCION")
            If Not xNodo Is Nothing Then
                For Each xNode In xNodo
                    Dim lsIDExportar As String = String.Empty
                    Dim lsIDProceso As String = String.Empty

                    Try
                        lsIDProceso = xNode.Attributes("IDProceso").InnerText
                        lsIDExportar = xNode.Attributes("Actividad").InnerText
                    Catch ex As Exception
                    End Try

                    If Not lsIDProceso = String.Empty AndAlso Not lsIDExportar = String.Empty Then
                        lSQLCmd = "INSERT INTO SECActividadesXPerfil (IdLorrinix, IdProceso, NomPerfil, Actividad) VALUES ("
                        lSQLCmd &= "'" & SQLTexto(gsIdLorrinix) & "',"
                        lSQLCmd &= "'" & SQLTexto(lsIDProceso) & "',"
                        lSQLCmd &= "'" & SQLTexto(asNomPerfil) & "',"
                        lSQLCmd &= "'" & SQLTexto(lsIDExportar) & "')"
                        If lSQL.SQL_EjecutaSentencia(lSQLCmd, lNumFilAfectadas, lSQLerr) Then
                        End If
                    End If
                Next
            End If
        End If

        If Not asNomPerfil.Trim.Equals(String.Empty) Then
            ' Export rows are replaced for a single process only. The delete is limited to the
            ' IDProceso on the EXP element itself, so rows for other processes remain. Without
            ' that attribute nothing is deleted or inserted for EXP.
            If Not axPerfil.SelectSingleNode("/PERFIL/EXP/@IDProceso") Is Nothing Then
                lSQLCmd = "DELETE SECExportarXPerfil "
                ' The check above guarantees the IDProceso attribute exists, so GetNamedItem does
                ' not return Nothing here.
                lSQLCmd &= " WHERE  NomPerfil = '" & SQLTexto(asNomPerfil) & "' and idLorrinix='" & SQLTexto(gsIdLorrinix) & "' AND IdProceso='" & SQLTexto(axPerfil.SelectSingleNode("/PERFIL/EXP").Attributes.GetNamedItem("IDProceso").Value) & "' "
                If lSQL.SQL_EjecutaSentencia(lSQLCmd, lNumFilAfectadas, lSQLerr) Then
                End If

                xNodo = axPerfil.SelectNodes("/PERFIL/EXP/OPCION")
                If Not xNodo Is Nothing Then
                    For Each xNode In xNodo
                        Dim lsidproceso As String = String.Empty
                        Dim lsidplantilla As String = String.Empty
                        Dim lstipo As String = String.Empty
                        Dim lscodigo As String = String.Empty

                        Try
                            lsidproceso = xNode.Attributes("IDProceso").InnerText
                            lsidplantilla = xNode.Attributes("IDPlantilla").InnerText
                            lstipo = xNode.Attributes("Tipo").InnerText
                            lscodigo = xNode.Attributes("Codigo").InnerText
                        Catch ex As Exception
                        End Try

                        ' Each inserted row takes IDProceso from its own OPCION, not from the EXP
                        ' element used by the delete. IDPlantilla, Tipo and Codigo are written as
                        ' '' when missing, or when an earlier attribute in the read order was
                        ' missing.
                        If Not lsidproceso = String.Empty Then
                            lSQLCmd = "INSERT INTO SECExportarXPerfil (IdLorrinix, IdProceso, NomPerfil, IdPlatilla, Tipo, Codigo) VALUES ("
                            lSQLCmd &= "'" & SQLTexto(gsIdLorrinix) & "',"
                            lSQLCmd &= "'" & SQLTexto(lsidproceso) & "',"
                            lSQLCmd &= "'" & SQLTexto(asNomPerfil) & "',"
                            lSQLCmd &= "'" & SQLTexto(lsidplantilla) & "',"
                            lSQLCmd &= "'" & SQLTexto(lstipo) & "',"
                            lSQLCmd &= "'" & SQLTexto(lscodigo) & "')"
                            If lSQL.SQL_EjecutaSentencia(lSQLCmd, lNumFilAfectadas, lSQLerr) Then
                            End If
                        End If
                    Next
                End If
            End If
        End If

        If Not asNomPerfil.Trim.Equals(String.Empty) Then
            ' Same scheme as EXP above, applied to IMP entries and SECImportarXPerfil. Only rows
            ' for the IMP element's IDProceso are cleared before the OPCION rows are inserted.
            If Not axPerfil.SelectSingleNode("/PERFIL/IMP/@IDProceso") Is Nothing Then
                lSQLCmd = "DELETE SECImportarXPerfil "
                lSQLCmd &= " WHERE  NomPerfil = '" & SQLTexto(asNomPerfil) & "' and idLorrinix='" & SQLTexto(gsIdLorrinix) & "' AND IdProceso='" & SQLTexto(axPerfil.SelectSingleNode("/PERFIL/IMP").Attributes.GetNamedItem("IDProceso").Value) & "' "
                If lSQL.SQL_EjecutaSentencia(lSQLCmd, lNumFilAfectadas, lSQLerr) Then
                End If

                xNodo = axPerfil.SelectNodes("/PERFIL/IMP/OPCION")
                If Not xNodo Is Nothing Then
                    For Each xNode In xNodo
                        Dim lsidproceso As String = String.Empty
                        Dim lsidplantilla As String = String.Empty
                        Dim lstipo As String = String.Empty
                        Dim lscodigo As String = String.Empty

                        Try
                            lsidproceso = xNode.Attributes("IDProceso").InnerText
                            lsidplantilla = xNode.Attributes("IDPlantilla").InnerText
                            lstipo = xNode.Attributes("Tipo").InnerText
                            lscodigo = xNode.Attributes("Codigo").InnerText

                        Catch ex As Exception
                        End Try

                        If Not lsidproceso = String.Empty Then
                            lSQLCmd = "INSERT INTO SECImportarXPerfil (IdLorrinix, IdProceso, NomPerfil, IdPlatilla, Tipo, Codigo) VALUES ("
                            lSQLCmd &= "'" & SQLTexto(gsIdLorrinix) & "',"
                            lSQLCmd &= "'" & SQLTexto(lsidproceso) & "',"
                            lSQLCmd &= "'" & SQLTexto(asNomPerfil) & "',"
                            lSQLCmd &= "'" & SQLTexto(lsidplantilla) & "',"
                            lSQLCmd &= "'" & SQLTexto(lstipo) & "',"
                            lSQLCmd &= "'" & SQLTexto(lscodigo) & "')"
                            If lSQL.SQL_EjecutaSentencia(lSQLCmd, lNumFilAfectadas, lSQLerr) Then
                            End If
                        End If
                    Next
                End If
            End If
        End If
    End Function

    ''' <summary>
    ''' Returns a RESPUESTA document with ERROR 0 when the profile UPDATE succeeds. Otherwise it
    ''' returns the error document built by Globales for code 10003. The permission tables are
    ''' rewritten only on the success path.
    ''' </summary>
    Public Function UpdPerfil() As XmlDocument
        Dim lnFilasAfectadas As Int64
        Dim lsSQLCmd As String
        Dim lsSQLErr As String
        Dim lXMLResp As New XmlDocument
        Dim lXMLUpd As New XmlDocument


        Dim lSQL As New GSQL(gsConexion)
        Dim lgsql As Globales
        lgsql = Globales.GetInstance

        lsSQLCmd = "UPDATE Perfiles set "
        lsSQLCmd &= "Nivel = '" & SQLTexto(asNivel) & "',"
        lsSQLCmd &= "NivelAutorizacion1 = '" & SQLTexto(asNivelAutorizacion1) & "',"
        lsSQLCmd &= "NivelAutorizacion2 = '" & SQLTexto(asNivelAutorizacion2) & "', "
        ' A Nothing TipoPerfil writes SQL NULL, while an empty string writes ''. Lista later shows
        ' NULL as -1.
        If Not asTipoPerfil Is Nothing Then
            lsSQLCmd &= "TipoPerfil = '" & SQLTexto(asTipoPerfil) & "' "
        Else
            lsSQLCmd &= "TipoPerfil = NULL "
        End If
        lsSQLCmd &= " where  NomPerfil = '" & SQLTexto(asNomPerfil) & "' and idLorrinix='" & SQLTexto(gsIdLorrinix) & "' "

        ' ActSecxPerfil runs only after the UPDATE succeeds, and its statement outcomes do not
        ' change the ERROR 0 reply.
        If lSQL.SQL_EjecutaSentencia(lsSQLCmd, lnFilasAfectadas, lsSQLErr) Then
            Call ActSecxPerfil()
            lXMLResp.LoadXml("<RESPUESTA><ERROR>0</ERROR></RESPUESTA>")
            Return lXMLResp
        Else
            ' The error detail is the affected-row count followed directly by the SQL error text,
            ' with no separator, for example 0 followed by the message.
            Return lgsql.ArmarRtaError("10003", lnFilasAfectadas & lsSQLErr)
        End If
    End Function
    ''' <summary>
    ''' Lists the tenant's profiles as one XML document, one row element per profile through FOR XML
    ''' RAW, TYPE.
    ''' </summary>
    Public Function Lista() As XmlDocument
        Dim lSQL As New GSQL(gsConexion)
        Dim lXMLResp As XmlDocument
        Dim lSQLCmd As String
        Dim lnCant As Int64
        Dim lsSQLError As String

        ' The LEFT JOIN keeps profiles with no matching parameter. Those get DescripcionPerfil
        ' 'Otros', and a NULL TipoPerfil comes back as '-1'. NOLOCK reads without taking shared
        ' locks, so uncommitted rows may appear.
        lSQLCmd = "SELECT per.IdLorrinix, per.NomPerfil, per.Nivel, per.NivelAutorizacion1, " & _
                   " per.NivelAutorizacion2, per.PaginaHome, ISNULL(per.TipoPerfil,'-1') AS TipoPerfil, ISNULL(tbl.Descripcion, 'Otros') as DescripcionPerfil " & _
                   " from perfiles per WITH(NOLOCK) LEFT JOIN TBLParametros TBL WITH(NOLOCK) " & _
                   " ON PER.TipoPerfil = TBL.Nivel and tbl.Grupo = '54' " & _
                   " WHERE per.IDKATIOS ='" & SQLTexto(gsIdLorrinix) & "' FOR XML RAW, type "
        lXMLResp = lSQL.sql_SeleccionRegistrosXML(lSQLCmd, lnCant, lsSQLError)
        Return lXMLResp
    End Function

    ''' <summary>
    ''' Returns every security option with this profile's selection and authorization values joined
    ''' in. isPerfil is passed ByRef but is not changed here.
    ''' </summary>
    Public Function getPerfil(ByRef isPerfil As String) As XmlDocument
        Dim lnCant As Int64
        Dim lsError As String, lsSQLCmd As String

        Dim lSQL As New GSQL(gsConexion)
        Dim XMLResp As XmlDocument

        lsSQLCmd = " SELECT   secLorrinix.*, SecxPerfil.idkatios, SecxPerfil.NomPerfil, SecxPerfil.Seleccion   " & _
                   ", SecxPerfil.Autoriza1, SecxPerfil.Autoriza2, SecxPerfil.Valor  "
        lsSQLCmd = lsSQLCmd & " FROM SecxPerfil  right JOIN "
        ' The profile and tenant filters sit in the ON clause, not in WHERE, so the right join
        ' still returns every SecLorrinix row. Options this profile has no row for come back with
        ' null Seleccion, Autoriza1, Autoriza2 and Valor. Moving these filters to WHERE would drop
        ' those options from the result.
        lsSQLCmd = lsSQLCmd & " SecLorrinix ON secLorrinix.IdSec = SecxPerfil.IdSec and secxperfil.idkatios='" & SQLTexto(gsIdLorrinix) & "'  and secxperfil.NomPerfil = '" & SQLTexto(isPerfil) & "' "
        ' Sorting by Aplicacion, Forma and control groups the options by application and form in
        ' the returned XML.
        lsSQLCmd = lsSQLCmd & "  order by secLorrinix.Aplicacion, secLorrinix.Forma, secLorrinix.control for xml raw,type "
        XMLResp = lSQL.sql_SeleccionRegistros(lsSQLCmd, lnCant, lsError)
        Return XMLResp
    End Function
End Class
