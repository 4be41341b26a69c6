Imports PrisaDex
Imports ElraZo
Imports System.Web
Imports System.Web.Services
Imports System.Xml
Imports WnVeAPI
Imports Trace
Imports EnvatoPM
Imports mxCore
Imports RenveRex.Colocacion
Imports RenveRex.WebservicesPagare
Imports System.Math
Imports InfoPagosIntegracion.ServicioPagos

Partial Public Class FRNKatios

    Public Function empresa_UpdPersona(ByVal ixUsuario As XmlDocument, Optional ByVal oContratos As List(Of PContrato) = Nothing, Optional ByVal oDirecciones As List(Of Direccion) = Nothing) As XmlDocument
        Dim CodError As Long
        Dim MsgError As String
        Dim ixSalida As New XmlDocument
        Dim ixEntrada As New XmlDocument
        Dim oData As New GSQL(gsConexion)
        Dim DOC As String = ""
        Dim NDOC As String = ""
        Dim sSQL As String
        Dim chIndica As Boolean = True
        Dim Nombres As String = ""
        Dim newPass As String
        Dim rsRegistro As New XmlDocument
        Dim oGlobales As Globales
        oGlobales = Globales.GetInstance

        If Not (ixUsuario.SelectSingleNode("/Personas/Persona/@Email") Is Nothing) Then

            If isCambioCorreo(ixUsuario.SelectSingleNode("/Personas/Persona/@Email").InnerText, ixUsuario.SelectSingleNode("/Personas/Persona/@NDoc").InnerText, ixUsuario.SelectSingleNode("/Personas/Persona/@TDoc").InnerText) Then
                validarCorreo(ixUsuario.SelectSingleNode("/Personas/Persona/@Email").InnerText, ixUsuario.SelectSingleNode("/Personas/Persona/@TDoc").InnerText, ixUsuario.SelectSingleNode("/Personas/Persona/@NDoc").InnerText, Nothing, True)

            End If
        End If

        sSQL = "UPDATE PERSONAS set "
        Dim xNodo As XmlNode = ixUsuario.SelectSingleNode("/Personas/Persona")
        For i = 0 To xNodo.Attributes.Count - 1
            If xNodo.Attributes(i).Name = "TDoc" Then
                DOC = Trim(xNodo.Attributes(i).InnerText)
            ElseIf xNodo.Attributes(i).Name = "NDoc" Then
                NDOC = Trim(xNodo.Attributes(i).InnerText)
            Else
                If xNodo.Attributes(i).Name = "Nombres" Then
                    Nombres = Trim(xNodo.Attributes(i).InnerText)
                End If
                If xNodo.Attributes(i).Name <> "xmlns" Then
                    If xNodo.Attributes(i).Name <> "Clave" Then
                        If chIndica Then
                            chIndica = False
                        Else
                            sSQL = sSQL & ","
                        End If
                        sSQL = sSQL & NombreColumnaSQL(xNodo.Attributes(i).Name) & " = '" & Replace(Trim(xNodo.Attributes(i).InnerText), "'", "''") & "'"
                    Else
                        If xNodo.Attributes(i).Name = "Clave" AndAlso Trim(xNodo.Attributes(i).InnerText) <> String.Empty Then
                            If chIndica Then
                                chIndica = False
                            Else
                                sSQL = sSQL & ","
                            End If
                            sSQL = sSQL & NombreColumnaSQL(xNodo.Attributes(i).Name) & " = '" & Replace(Trim(xNodo.Attributes(i).InnerText), "'", "''") & "'"
                        End If
                    End If
                End If
            End If
        Next

        sSQL = sSQL & " where  TDoc = '" & Replace(DOC, "'", "''") & "' and NDoc='" & Replace(NDOC, "'", "''") & "' and idLorrinix='" & gsIdLorrinix.ToUpper & "'"
        chIndica = True
        If Nombres <> String.Empty Then actPrstmsSolicitudxNombre(Nombres, NDOC, DOC)
        If oData.SQL_EjecutaSentencia(sSQL, CodError, MsgError) Then

            Try


                ' Actualizar Datos Generales
                sSQL = "UPDATE PNGeneral set "
                xNodo = ixUsuario.SelectSingleNode("/Personas/PNatural")
                If Not xNodo Is Nothing Then

                    For i = 0 To xNodo.Attributes.Count - 1
                        If xNodo.Attributes(i).Name.ToString.Trim.ToUpper = "PERAPELLIDO1" OrElse xNodo.Attributes(i).Name.ToString.Trim.ToUpper = "PERAPELLIDO2" Then
                        Else
                            If xNodo.Attributes(i).Name <> "xmlns" Then
                                If chIndica Then
                                    chIndica = False
                                Else
                                    sSQL = sSQL & ","
                                End If
                                sSQL = sSQL & NombreColumnaSQL(xNodo.Attributes(i).Name) & " = '" & Replace(Trim(xNodo.Attributes(i).InnerText), "'", "''") & "'"
                            End If
                        End If

                    Next
                    sSQL = sSQL & " where  TDoc = '" & Replace(DOC, "'", "''") & "' and NDoc='" & Replace(NDOC, "'", "''") & "' and idLorrinix='" & gsIdLorrinix & "'"
                Else
                    chIndica = True
                    sSQL = "UPDATE PJGeneral set "
                    xNodo = ixUsuario.SelectSingleNode("/Personas/PJGeneral")
                    For i = 0 To xNodo.Attributes.Count - 1
                        If xNodo.Attributes(i).Name <> "xmlns" Then
                            If chIndica Then
                                chIndica = False
                            Else
                                sSQL = sSQL & ","
                            End If
                            sSQL = sSQL & NombreColumnaSQL(xNodo.Attributes(i).Name) & " = '" & Replace(Trim(xNodo.Attributes(i).InnerText), "'", "''") & "'"
                        End If
                    Next
                    sSQL = sSQL & " where  TDoc = '" & Replace(DOC, "'", "''") & "' and NDoc='" & Replace(NDOC, "'", "''") & "' and idLorrinix='" & gsIdLorrinix & "'"

                End If
            Catch ex As Exception
                ixEntrada.LoadXml("<RESPUESTA><ERROR>1</ERROR><DESCRIPCION>PROBLEMA EN ACTUALIZAR LOS DATOS GENERALES</DESCRIPCION></RESPUESTA>")
                Return ixEntrada
            End Try


            chIndica = True
            If Not oData.SQL_EjecutaSentencia(sSQL, CodError, MsgError) Then
                ixEntrada.LoadXml("<RESPUESTA><ERROR>1</ERROR><DESCRIPCION>PROBLEMA EN ACTUALIZAR LOS DATOS GENERALES</DESCRIPCION></RESPUESTA>")
                Return ixEntrada
            End If


            ' actualizar ocupación (no es obligatorio)
            sSQL = "select TDoc from POcupacion  where  TDoc = '" & Replace(DOC, "'", "''") & "' and NDoc='" & Replace(NDOC, "'", "''") & "' and idLorrinix='" & gsIdLorrinix & "'"
            Dim sDoc As String = oData.sql_SeleccionValor(sSQL, CodError, MsgError)
            If sDoc <> String.Empty Then

                sSQL = "UPDATE POcupacion set "
                'recorrer el arbol
                xNodo = ixUsuario.SelectSingleNode("/Personas/Ocupacion")
                If Not xNodo Is Nothing Then
                    For i = 0 To xNodo.Attributes.Count - 1
                        If xNodo.Attributes(i).Name <> "xmlns" Then
                            If chIndica Then
                                chIndica = False
                            Else
                                sSQL = sSQL & ","
                            End If
                            sSQL = sSQL & NombreColumnaSQL(xNodo.Attributes(i).Name) & " = '" & Replace(Trim(xNodo.Attributes(i).InnerText), "'", "''") & "'"
                        End If
                    Next
                    sSQL = sSQL & " where  TDoc = '" & Replace(DOC, "'", "''") & "' and NDoc='" & Replace(NDOC, "'", "''") & "' and idLorrinix='" & gsIdLorrinix & "'"
                    chIndica = True
                    If Not oData.SQL_EjecutaSentencia(sSQL, CodError, MsgError) Then
                        ixEntrada.LoadXml("<RESPUESTA><ERROR>1</ERROR><DESCRIPCION>PROBLEMA EN ACTUALIZAR LA OCUPACION</DESCRIPCION></RESPUESTA>")
                        Return ixEntrada
                    End If
                End If

            Else
                'ingresar
                sSQL = "insert into POcupacion ( idkatios, tdoc, ndoc, "
                'recorrer el arbol
                xNodo = ixUsuario.SelectSingleNode("/Personas/Ocupacion")
                If Not xNodo Is Nothing Then

                    For i = 0 To xNodo.Attributes.Count - 1
                        If xNodo.Attributes(i).Name <> "xmlns" Then
                            If chIndica Then
                                chIndica = False
                            Else
                                sSQL = sSQL & ","
                            End If
                            sSQL = sSQL & NombreColumnaSQL(xNodo.Attributes(i).Name)
                        End If
                    Next

                    sSQL = sSQL & ") values('" & gsIdLorrinix & "','" & Replace(DOC, "'", "''") & "','" & Replace(NDOC, "'", "''") & "',"
                    chIndica = True
                    For i = 0 To xNodo.Attributes.Count - 1
                        If xNodo.Attributes(i).Name <> "xmlns" Then
                            If chIndica Then
                                chIndica = False
                            Else
                                sSQL = sSQL & ","
                            End If
                            If xNodo.Attributes(i).InnerText = String.Empty Then
                                sSQL = sSQL & "'" & Replace(xNodo.Attributes(i).InnerText, "'", "''") & "'"
                            Else
                                sSQL = sSQL & "'" & Replace(Trim(xNodo.Attributes(i).InnerText), "'", "''") & "'"
                            End If

                        End If
                    Next
                    sSQL = sSQL & ") "

                    chIndica = True
                    If Not oData.SQL_EjecutaSentencia(sSQL, CodError, MsgError) Then
                        ixEntrada.LoadXml("<RESPUESTA><ERROR>1</ERROR><DESCRIPCION>PROBLEMA EN ACTUALIZAR LA OCUPACION</DESCRIPCION></RESPUESTA>")
                        Return ixEntrada
                    End If

                End If
            End If

            ' actualizar financiero
            sSQL = "UPDATE PFinancieros set "
            xNodo = ixUsuario.SelectSingleNode("/Personas/Financiero")
            For i = 0 To xNodo.Attributes.Count - 1
                If xNodo.Attributes(i).Name <> "xmlns" Then
                    If chIndica Then
                        chIndica = False
                    Else
                        sSQL = sSQL & ","
                    End If
                    sSQL = sSQL & NombreColumnaSQL(xNodo.Attributes(i).Name) & " = '" & Replace(Trim(xNodo.Attributes(i).InnerText), "'", "''") & "'"
                End If
            Next
            sSQL = sSQL & " where  TDoc = '" & Replace(DOC, "'", "''") & "' and NDoc='" & Replace(NDOC, "'", "''") & "' and idLorrinix='" & gsIdLorrinix & "'"
            chIndica = True
            If Not oData.SQL_EjecutaSentencia(sSQL, CodError, MsgError) Then
                ixEntrada.LoadXml("<RESPUESTA><ERROR>1</ERROR><DESCRIPCION>PROBLEMA EN ACTUALIZAR LOS DATOS FINANCIEROS</DESCRIPCION></RESPUESTA>")
                Return ixEntrada
            End If
        End If

        If Not oDirecciones Is Nothing Then
            If oDirecciones.Count > 0 Then
                sSQL = "DELETE PDirecciones WHERE TDOC='" & Replace(DOC, "'", "''") & "' AND NDoc='" & Replace(NDOC, "'", "''") & "' AND IDKATIOS='" & Idkatios & "' and PCNoContrato is not null"
                Dim Rta As String = oData.SQL_EjecutaSentencia(sSQL, CodError, MsgError)
                If Rta Then

                    For Each oDireccion As Direccion In oDirecciones
                        CodError = 0
                        Dim oparam As New SqlClient.SqlParameter
                        Dim oCmd As SqlClient.SqlCommand
                        Dim ldRta As XmlDocument
                        oCmd = oData.crearTransaccion(CodError, MsgError)
                        If oCmd Is Nothing Then
                            oData.closeConnection()
                            Return Nothing
                        End If
                        oCmd.CommandType = CommandType.StoredProcedure
                        oCmd.CommandText = "SP_AUDirecciones"

                        oparam = oCmd.Parameters.Add("@idLorrinix", SqlDbType.VarChar)
                        oparam.Value = Idkatios

                        oparam = oCmd.Parameters.Add("@TDoc", SqlDbType.VarChar)
                        oparam.Value = DOC

                        oparam = oCmd.Parameters.Add("@NDoc", SqlDbType.VarChar)
                        oparam.Value = NDOC

                        oparam = oCmd.Parameters.Add("@TDIRECCION", SqlDbType.VarChar)
                        oparam.Value = oDireccion.Tipo

                        oparam = oCmd.Parameters.Add("@LINEA1", SqlDbType.VarChar)
                        oparam.Value = oDireccion.Linea1

                        oparam = oCmd.Parameters.Add("@LINEA2", SqlDbType.VarChar)
                        oparam.Value = oDireccion.Linea2

                        oparam = oCmd.Parameters.Add("@CODPAIS", SqlDbType.VarChar)
                        oparam.Value = oDireccion.Pais


                        oparam = oCmd.Parameters.Add("@CODCIUDAD", SqlDbType.VarChar)
                        oparam.Value = oDireccion.CodCiudad

                        oparam = oCmd.Parameters.Add("@CODDANE", SqlDbType.VarChar)
                        oparam.Value = oDireccion.DocDane

                        oparam = oCmd.Parameters.Add("@CODESTADO", SqlDbType.VarChar)
                        oparam.Value = oDireccion.CodEstado


                        oparam = oCmd.Parameters.Add("@TELEFONO", SqlDbType.VarChar)
                        oparam.Value = oDireccion.Telefono

                        oparam = oCmd.Parameters.Add("@CONTRATO", SqlDbType.VarChar)
                        oparam.Value = oDireccion.contrato

                        ldRta = New XmlDocument

                        ldRta = oData.sql_SeleccionRegistrosXMLExplicitCO(oCmd, CodError, MsgError)
                        If Not (CodError = 0) Then
                            oCmd.Transaction.Rollback()
                            oData.closeConnection()
                            ixEntrada.LoadXml("<RESPUESTA><ERROR>1</ERROR><DESCRIPCION>PROBLEMA EN ACTUALIZAR LAS DIRECCIONES</DESCRIPCION></RESPUESTA>")
                            Return ixEntrada
                        Else
                            oCmd.Transaction.Commit()
                            oData.closeConnection()
                        End If

                    Next
                End If
            End If
        End If

        If Not oContratos Is Nothing Then
            If oContratos.Count > 0 Then
                sSQL = "DELETE PContratos WHERE TDOC='" & Replace(DOC, "'", "''") & "' AND NDoc='" & Replace(NDOC, "'", "''") & "' AND IDKATIOS='" & Idkatios & "'"
                Dim Rta As String = oData.SQL_EjecutaSentencia(sSQL, CodError, MsgError)
                If Rta Then

                    For Each oContrato As PContrato In oContratos
                        CodError = 0
                        Dim oparam As New SqlClient.SqlParameter
                        Dim oCmd As SqlClient.SqlCommand
                        Dim ldRta As XmlDocument
                        oCmd = oData.crearTransaccion(CodError, MsgError)
                        If oCmd Is Nothing Then
                            oData.closeConnection()
                            Return Nothing
                        End If
                        oCmd.CommandType = CommandType.StoredProcedure
                        oCmd.CommandText = "SP_AUcontratos"

                        oparam = oCmd.Parameters.Add("@idLorrinix", SqlDbType.VarChar)
                        oparam.Value = Idkatios

                        oparam = oCmd.Parameters.Add("@TDoc", SqlDbType.VarChar)
                        oparam.Value = DOC

                        oparam = oCmd.Parameters.Add("@NDoc", SqlDbType.VarChar)
                        oparam.Value = NDOC

                        oparam = oCmd.Parameters.Add("@PCmAIL", SqlDbType.VarChar)
                        oparam.Value = oContrato.Email

                        oparam = oCmd.Parameters.Add("@PCNoContrato", SqlDbType.Int)
                        oparam.Value = oContrato.IdKey

                        oparam = oCmd.Parameters.Add("@PCTDocEmpresa", SqlDbType.VarChar)
                        oparam.Value = oContrato.DocEmpresa


                        oparam = oCmd.Parameters.Add("@PCNDocEmpresa", SqlDbType.VarChar)
                        oparam.Value = oContrato.NDocEmpresa

                        oparam = oCmd.Parameters.Add("@PCNombreEmpresa", SqlDbType.VarChar)
                        oparam.Value = oContrato.Empresa

                        oparam = oCmd.Parameters.Add("@PCTipoContrato", SqlDbType.Int)
                        If oContrato.TipoContrato = "" Then oContrato.TipoContrato = Nothing
                        oparam.Value = oContrato.TipoContrato


                        oparam = oCmd.Parameters.Add("@PCCargo", SqlDbType.VarChar)
                        oparam.Value = oContrato.Cargo

                        oparam = oCmd.Parameters.Add("@PCFechaIngreso", SqlDbType.Date)
                        oparam.Value = Format(oContrato.FechaIngreso, "yyyy/MM/dd")

                        oparam = oCmd.Parameters.Add("@PCEscalafonNivel1", SqlDbType.VarChar)
                        oparam.Value = oContrato.EscalafonNivel1

                        oparam = oCmd.Parameters.Add("@PCEscalafonNivel2", SqlDbType.VarChar)
                        oparam.Value = oContrato.EscalafonNivel2

                        oparam = oCmd.Parameters.Add("@PCTotalIngresos", SqlDbType.Decimal)
                        oparam.Value = oContrato.TotalIngresos

                        oparam = oCmd.Parameters.Add("@PCTotalDeducciones", SqlDbType.Decimal)
                        oparam.Value = oContrato.TotalDeducciones


                        ldRta = New XmlDocument

                        ldRta = oData.sql_SeleccionRegistrosXMLExplicitCO(oCmd, CodError, MsgError)
                        If Not (CodError = 0) Then
                            oCmd.Transaction.Rollback()
                            oData.closeConnection()
                            ixEntrada.LoadXml("<RESPUESTA><ERROR>1</ERROR><DESCRIPCION>PROBLEMA EN ACTUALIZAR LOS CONTRATOS</DESCRIPCION></RESPUESTA>")
                            Return ixEntrada
                        Else
                            oCmd.Transaction.Commit()
                            oData.closeConnection()
                        End If

                    Next
                End If
            End If
        End If
        ixEntrada.LoadXml("<RESPUESTA><ERROR>0</ERROR></RESPUESTA>")
        Return ixEntrada

    End Function

    Function actPrstmsSolicitudxNombre(ByVal sNombre As String, ByVal sNoDoc As String, ByVal sTDoc As String) As Long
        Dim oData As New GSQL(gsConexion)
        Dim DescrPrstms As String = ""
        Dim DescrPrstmsRP As String = ""
        Dim DescrSolicitudesxFo As String = ""
        Dim ReemplazoNombre As String = ""
        Dim SQL As String
        Dim Rta As Long
        Dim msgError As String = ""
        Dim SolidariosPrSt As String = ""
        Dim SolidariosSoFo As String = ""
        Dim IdPrestamo As String = ""
        Dim IdNuevaNota As String = ""
        Dim SolicitudReposicion As String = ""
        Dim doc As New XmlDocument
        Dim idPrestamos As String = ""
        Dim IdSolicitud As String = ""
        Dim sNombreBD As String = ""
        Dim NotaAnt As String = ""
        Dim padre As XmlNode


        SQL = "select Nombres  from Personas WITH(NOLOCK) where NDoc ='" & Replace(sNoDoc, "'", "''") & "' and TDoc ='" & Replace(sTDoc, "'", "''") & "' "
        sNombreBD = oData.sql_SeleccionValor(SQL, Rta, msgError)

        If Rta = 0 AndAlso sNombreBD.Trim <> String.Empty Then
            SQL = "SELECT descripcion, Solidarios, IdPrestamo  FROM Prstms WHERE Descripcion LIKE '%" & Replace(sNombreBD, "'", "''") & "%' FOR XML AUTO , TYPE"
            doc = oData.sql_SeleccionRegistrosXML(SQL, Rta, msgError)

            If Rta = 0 Then
                For Each padre In doc.SelectNodes("/RESPUESTA/Prstms")

                    DescrPrstms = padre.Attributes("descripcion").InnerText
                    SolidariosPrSt = padre.Attributes("Solidarios").InnerText
                    IdPrestamo = padre.Attributes("IdPrestamo").InnerText
                    ReemplazoNombre = DescrPrstms.Replace(sNombreBD, sNombre)
                    SolidariosPrSt = SolidariosPrSt.Replace(sNombreBD, sNombre)
                    SQL = " UPDATE Prstms SET Descripcion ='" & Replace(ReemplazoNombre, "'", "''") & "', Solidarios ='" & Replace(SolidariosPrSt, "'", "''") & "' WHERE  IdPrestamo='" & Replace(IdPrestamo, "'", "''") & "'"
                    If oData.SQL_EjecutaSentencia(SQL, Rta, msgError) Then

                        If aoStorage.existe("Notas\" & gsIdLorrinix & "\" & DescrPrstms & ".xml", NotaAnt) Then
                            Dim doc2 As New XmlDocument
                            doc2 = aoStorage.getXML("Notas\" & gsIdLorrinix & "\" & DescrPrstms & ".xml", NotaAnt)
                            aoStorage.DelFile("Notas\" & gsIdLorrinix & "\" & DescrPrstms & ".xml", NotaAnt)
                            aoStorage.putXML(doc2, "Notas\" & gsIdLorrinix & "\" & Trim(ReemplazoNombre) & ".xml", NotaAnt)

                        End If
                    End If

                Next
            End If

            DescrPrstms = ""
            ReemplazoNombre = ""
            SolidariosPrSt = ""
            SQL = " SELECT descripcion, Solidarios, IdSolicitud  FROM SolicitudesxFondo  WHERE Descripcion LIKE '%" & Replace(sNombreBD, "'", "''") & "%' FOR XML AUTO, TYPE"
            doc = oData.sql_SeleccionRegistrosXML(SQL, Rta, msgError)

            If Rta = 0 Then
                For Each padre In doc.SelectNodes("/RESPUESTA/SolicitudesxFondo")

                    DescrPrstms = padre.Attributes("descripcion").InnerText
                    SolidariosPrSt = padre.Attributes("Solidarios").InnerText
                    IdSolicitud = padre.Attributes("IdSolicitud").InnerText
                    ReemplazoNombre = DescrPrstms.Replace(sNombreBD, sNombre)
                    SolidariosPrSt = SolidariosPrSt.Replace(sNombreBD, sNombre)
                    SQL = " UPDATE SolicitudesxFondo SET Descripcion ='" & Replace(ReemplazoNombre, "'", "''") & "', Solidarios ='" & Replace(SolidariosPrSt, "'", "''") & "' WHERE  IdSolicitud='" & Replace(IdSolicitud, "'", "''") & "'"
                    If oData.SQL_EjecutaSentencia(SQL, Rta, msgError) Then


                    End If

                Next
            End If

        End If

        Return Rta
    End Function



End Class
