Imports System.Data.SqlClient
Imports System.Math
Imports System.Security.Cryptography
Imports KTS
Imports KTS.KFramework
Imports PrisaDex
Imports ElraZo
Imports System.Xml
Imports System.Web.Services

Partial Public Class FRNKatios

#Region " Prestamos"
    Public Function get_PRSTSMDetallle(ByVal isDescripcion As String, ByVal isEstado As String, ByVal isEstadoA As String, Optional ByVal sProducto As String = "", Optional ByVal sEdadMora As String = "") As XmlDocument
        Dim oGsql As New GSQL(gsConexion)
        Dim lRes As Long
        Dim sError As String
        Dim sSQL As String


        Dim oXML As New XmlDocument
        Dim oGlobales As Globales = Globales.GetInstance
        isDescripcion = Replace(isDescripcion, "'", "''")
        isEstado = isEstado.Replace("'", "''").Replace(",", "','")
        isEstadoA = isEstadoA.Replace("'", "''").Replace(",", "','")
        sProducto = sProducto.Replace("'", "''").Replace(",", "','")

        sSQL = "SELECT TOP(100)*, (SELECT * FROM PERSONAS AS TITULAR with(nolock) WHERE NDOC=PER.NDoc AND TDOC=PER.TDoc AND IdKatios=PER.IdKatios  FOR XML AUTO, TYPE ), (SELECT * FROM PrstmsSaldos AS PERSALDOS with(nolock) WHERE PER.IdKatios = IdKatios AND PER.IdPrestamo = IdPrestamo  FOR XML AUTO, TYPE   ) FROM Prstms PER with(nolock)"
        If isDescripcion = "" Then
            sSQL = sSQL + " WHERE PER.IDKATIOS='" & gsIdKatios & "' AND estadopago in('" & isEstado & "') "

            If isEstadoA <> "" Then
                sSQL = sSQL + "and idEstado in('" & isEstadoA & "')"
            End If

            If sProducto <> "" Then
                sSQL = sSQL + "and Producto in('" & sProducto & "')"
            End If
            Dim sSqlEdadMor As String = ""
            Try
                If sEdadMora <> "" Then
                    sSqlEdadMor += "and ("
                    Dim aaEdadMora As String() = sEdadMora.Trim("/").Split("/")
                    For Each itemp In aaEdadMora
                        Dim scon As Integer = 1
                        sSqlEdadMor += "("

                        For Each aa In itemp.TrimEnd(";").Split(";")
                            If scon = itemp.TrimEnd(";").Split(";").Count Then

                                If aa.TrimEnd(",").Split(",").Count = 2 Then
                                    sSqlEdadMor &= condicionEdadMora(aa)
                                End If
                            Else
                                If aa.TrimEnd(",").Split(",").Count = 2 Then
                                    sSqlEdadMor &= condicionEdadMora(aa) & " AND "
                                End If
                            End If
                            scon += 1
                        Next
                        sSqlEdadMor += ") OR"
                    Next

                    sSqlEdadMor = sSqlEdadMor.TrimEnd("R").TrimEnd("O")
                    sSqlEdadMor += ")"
                End If

            Catch ex As Exception
                sSqlEdadMor = ""
            End Try

            sSQL = sSQL + sSqlEdadMor

            sSQL = sSQL + "for xml auto "

        Else
            If IsNumeric(isDescripcion) AndAlso CDbl(isDescripcion) < 1000000 Then
                sSQL = sSQL + " WHERE PER.IDKATIOS='" & gsIdKatios & "' AND (PER.CTIVO='" & isDescripcion & "' OR PER.SOLICITUD='" & isDescripcion & "') "
            Else
                If IsNumeric(isDescripcion) AndAlso CDbl(isDescripcion) > 999999 Then
                    sSQL = sSQL + " WHERE PER.IDKATIOS='" & gsIdKatios & "' AND (PER.NDOC =  '" & isDescripcion & "' OR PER.CTIVO='" & isDescripcion & "' OR PER.SOLICITUD='" & isDescripcion & "') "
                Else
                    If isDescripcion.EndsWith("*") Then
                        sSQL = sSQL + " WHERE PER.IDKATIOS='" & gsIdKatios & "' AND (descripcion like   '%" & isDescripcion.TrimEnd("*"c) & "%' OR  PER.NDOC LIKE  '%" & isDescripcion.TrimEnd("*"c) & "%' OR PER.SOLICITUD='" & isDescripcion & "') "
                    Else
                        sSQL = sSQL + " WHERE PER.IDKATIOS='" & gsIdKatios & "' AND (descripcion like   '%" & isDescripcion & "%' OR PER.SOLICITUD='" & isDescripcion & "') "
                    End If
                End If
            End If


            If isEstadoA <> "" Then
                sSQL = sSQL + "and idEstado in('" & isEstadoA & "')"
            End If

            If sProducto <> "" Then
                sSQL = sSQL + "and Producto in('" & sProducto & "')"
            End If

            Dim sSqlEdadMor As String = ""
            Try
                If sEdadMora <> "" Then
                    sSqlEdadMor += "and ("
                    Dim aaEdadMora As String() = sEdadMora.Trim("/").Split("/")
                    For Each itemp In aaEdadMora
                        Dim scon As Integer = 1
                        sSqlEdadMor += "("

                        For Each aa In itemp.TrimEnd(";").Split(";")
                            If scon = itemp.TrimEnd(";").Split(";").Count Then

                                If aa.TrimEnd(",").Split(",").Count = 2 Then
                                    sSqlEdadMor &= condicionEdadMora(aa)
                                End If
                            Else
                                If aa.TrimEnd(",").Split(",").Count = 2 Then
                                    sSqlEdadMor &= condicionEdadMora(aa) & " AND "
                                End If
                            End If
                            scon += 1
                        Next
                        sSqlEdadMor += ") OR"
                    Next

                    sSqlEdadMor = sSqlEdadMor.TrimEnd("R").TrimEnd("O")
                    sSqlEdadMor += ")"
                End If

            Catch ex As Exception
                sSqlEdadMor = ""
            End Try

            sSQL = sSQL + sSqlEdadMor

            If IsNumeric(isDescripcion) Then
                sSQL = sSQL + " ORDER BY CASE WHEN PER.CTIVO = '" & isDescripcion & "' THEN 1 else 2 END, PER.CTIVO "
            End If
            sSQL = sSQL + "for xml auto "
        End If


        oXML = oGsql.sql_SeleccionRegistrosXMLExplicit(sSQL, lRes, sError)
        If lRes = 0 Then
            Return oXML
        Else
            '---------------------------------------------    ERROR   ---------------------------------------
            oXML.LoadXml("<RESPUESTA><ERROR>10003</ERROR><DESCRIPCION>" & lRes & System.Security.SecurityElement.Escape(sError) & "</DESCRIPCION></RESPUESTA>")
            Return oXML
        End If

    End Function

    Private Shared Function condicionEdadMora(ByVal sCondicion As String) As String
        Dim aPartes As String() = sCondicion.TrimEnd(",").Split(",")
        Dim sOperador As String = aPartes(1).Trim()
        Dim lDias As Long
        If Array.IndexOf(New String() {"=", "<", ">", "<=", ">=", "<>", "!="}, sOperador) < 0 OrElse Not Long.TryParse(aPartes(0).Trim(), lDias) Then
            Throw New ArgumentException("sEdadMora")
        End If
        Return " PER.diasvencidos " & sOperador & " " & lDias.ToString(System.Globalization.CultureInfo.InvariantCulture)
    End Function

    Public Function get_PrestamosDetalle(ByVal isDescripcion As String, ByVal isEstado As String, ByVal isEstadoA As String) As XmlDocument
        Dim oGsql As New GSQL(gsConexion)
        Dim lRes As Long
        Dim sError As String
        Dim sSQL As String


        Dim oXML As New XmlDocument
        Dim oGlobales As Globales = Globales.GetInstance
        isEstado = isEstado.Replace("'", "''").Replace(",", "','")
        isEstadoA = isEstadoA.Replace("'", "''").Replace(",", "','")
        If isDescripcion = "" Then
            sSQL = " SELECT * FROM Prestamos with(nolock) WHERE IDKATIOS='" & gsIdKatios & "' AND estadopago in('" & isEstado & "')  and idEstado in('" & isEstadoA & "') for xml auto "
        Else
            sSQL = " SELECT * FROM Prestamos with(nolock) WHERE IDKATIOS='" & gsIdKatios & "' AND descripcion like   '%" & Replace(isDescripcion, "'", "''") & "%'  and idEstado in('" & isEstadoA & "') for xml auto "
        End If

        oXML = oGsql.sql_SeleccionRegistrosXMLExplicit(sSQL, lRes, sError)
        If lRes = 0 Then
            Return oXML
        Else
            '---------------------------------------------    ERROR   ---------------------------------------
            oXML.LoadXml("<RESPUESTA><ERROR>10003</ERROR><DESCRIPCION>" & lRes & System.Security.SecurityElement.Escape(sError) & "</DESCRIPCION></RESPUESTA>")
            Return oXML
        End If

    End Function
#End Region

#Region " Persona"

    Public Function empresa_getPersonaNGeneralTrx(ByVal isIdUsuario As String, ByVal isIdKatios As String, ByVal oCmdEjecutar As SqlCommand) As PNatural
        Dim oGsql As New GSQL(gsConexion)

        Dim loPNat As New NPersona(gsConexion, isIdKatios)
        Return loPNat.get_PersonaxIDGeneralNTrx(isIdUsuario.Split("-").ToArray.ElementAt(0), isIdUsuario.Split("-").ToArray.ElementAt(1), oCmdEjecutar)


    End Function
    Public Function empresa_getPersonaNGeneral(ByVal isIdUsuario As String, ByVal isIdKatios As String) As PNatural
        Dim oGsql As New GSQL(gsConexion)

        Dim loPNat As New NPersona(gsConexion, isIdKatios)
        Return loPNat.get_PersonaxIDGeneralN(isIdUsuario.Split("-").ToArray.ElementAt(0), isIdUsuario.Split("-").ToArray.ElementAt(1))


    End Function

    Public Function empresa_getPersonaNGeneralXml(isIdUsuario As String, isIdKatios As String) As XmlDocument
        Dim oGsql As New GSQL(gsConexion)

        Dim loPNat As New NPersona(gsConexion, isIdKatios)
        Return loPNat.get_PersonaxIDGeneralNXml(isIdUsuario.Split("-").ToArray.ElementAt(0), isIdUsuario.Split("-").ToArray.ElementAt(1))

    End Function

    Public Function empresa_get_PersonaxIDNTrx(ByVal isIdUsuario As String, ByVal isIdKatios As String, ByVal oCmdEjecutar As SqlCommand) As PNatural
        Dim oGsql As New GSQL(gsConexion)

        Dim loPNat As New NPersona(gsConexion, isIdKatios)
        Return loPNat.get_PersonaxIDNTrx(isIdUsuario.Split("-").ToArray.ElementAt(0), isIdUsuario.Split("-").ToArray.ElementAt(1), oCmdEjecutar)


    End Function

    Public Function empresa_get_PersonaxIDN(ByVal isIdUsuario As String, ByVal isIdKatios As String) As PNatural
        Dim oGsql As New GSQL(gsConexion)

        Dim loPNat As New NPersona(gsConexion, isIdKatios)
        Return loPNat.get_PersonaxIDN(isIdUsuario.Split("-").ToArray.ElementAt(0), isIdUsuario.Split("-").ToArray.ElementAt(1))


    End Function
    Public Function empresa_get_PersonaxSol(ByVal isIdSolicitud As String, ByVal isIdKatios As String) As XmlDocument
        Dim oGsql As New GSQL(gsConexion)

        Dim loPNat As New NPersona(gsConexion, isIdKatios)
        Return loPNat.empresa_get_PersonaxSol(isIdSolicitud)


    End Function
    Public Function empresa_getPersonaJGeneralTrx(ByVal isIdUsuario As String, ByVal isIdKatios As String, ByVal oCmdEjecutar As SqlCommand) As PJuridica
        Dim oGsql As New GSQL(gsConexion)

        Dim loPNat As New NPersona(gsConexion, isIdKatios)
        Return loPNat.get_PersonaxIDGeneralJTrx(isIdUsuario.Split("-").ToArray.ElementAt(0), isIdUsuario.Split("-").ToArray.ElementAt(1), oCmdEjecutar)


    End Function
    Public Function empresa_getPersonaJGeneral(ByVal isIdUsuario As String, ByVal isIdKatios As String) As PJuridica
        Dim oGsql As New GSQL(gsConexion)

        Dim loPNat As New NPersona(gsConexion, isIdKatios)
        Return loPNat.get_PersonaxIDGeneralJ(isIdUsuario.Split("-").ToArray.ElementAt(0), isIdUsuario.Split("-").ToArray.ElementAt(1))


    End Function
    Public Function get_PersonaxCDID(ByVal isIdUsuario As String, ByVal isIdKatios As String) As XmlDocument
        Dim oGsql As New GSQL(gsConexion)

        Dim loPNat As New NPersona(gsConexion, isIdKatios)
        Return loPNat.get_PersonaxCDID(isIdUsuario.Split("-").ToArray.ElementAt(0), isIdUsuario.Split("-").ToArray.ElementAt(1))


    End Function
    Public Function empresa_get_PersonaxIDJ(ByVal isIdUsuario As String, ByVal isIdKatios As String) As PJuridica
        Dim oGsql As New GSQL(gsConexion)
        Dim loPNat As New NPersona(gsConexion, isIdKatios)
        Return loPNat.get_PersonaxIDJ(isIdUsuario.Split("-").ToArray.ElementAt(0), isIdUsuario.Split("-").ToArray.ElementAt(1))
    End Function

    Public Function empresa_getTipoPersona(ByVal isIdUsuario As String, ByVal isIdKatios As String) As String
        Dim oGsql As New GSQL(gsConexion)

        Dim sSQL As String = ""

        sSQL = "SELECT TIPOPERSONA FROM PERSONAS WITH(NOLOCK) WHERE TDOC='" & Replace(isIdUsuario.Split("-").ToArray.ElementAt(0), "'", "''") & "' AND NDOC='" & Replace(isIdUsuario.Split("-").ToArray.ElementAt(1), "'", "''") & "' AND IDKATIOS='" & Replace(isIdKatios, "'", "''") & "'"
        Return oGsql.sql_SeleccionValor(sSQL, 0, "")


    End Function
    Public Function persona_Solicitud(ByVal isTDoc As String, ByVal isNDoc As String) As Boolean
        Dim lRes As Long
        Dim slRes As String
        Dim sError As String
        Dim sSQL As String


        Dim sIdKatios As String
        sIdKatios = getEmpresaBDat()
        Dim oGsql As New GSQL(sIdKatios)

        If gsIdKatios = "" Then
            Return False
        End If

        sSQL = "SELECT NDOC FROM PERSONAS WITH(NOLOCK) where TDOC='" & Replace(isTDoc, "'", "''") & "' and NDOC='" & Replace(isNDoc, "'", "''") & "'"
        slRes = oGsql.sql_SeleccionValor(sSQL, lRes, sError)
        If slRes.Equals(isNDoc) Then
            Return True
        Else
            Return False
        End If

    End Function
#End Region


End Class
