Imports System.Data.SqlClient

Imports KTSServicios.KTSWebServices
Imports PrisaDex

Imports ElraZo
Imports System.Text
Imports System.Xml


Partial Public Class FRNKatios
    
    Public Function empresa_AddCuenta(ByVal idKatios As String, ByVal Plantilla As String, _
                                      ByVal DescGeneral As String, ByVal Tipo As String, _
                                      ByVal NombreCu As String, ByVal Numero As String, _
                                      ByVal Banco As String, ByVal FechaActual As String, _
                                      ByVal FechaPago As String, _
                                      ByVal Disponible As Decimal, ByVal Canje As Decimal, _
                                      ByVal Total As Decimal, _
                                      ByVal variable1 As Decimal, _
                                      ByVal moneda As String, ByVal idConexion As Decimal) As XmlDocument


        Dim oSQL As GSQL
        Dim lRet As Long
        Dim sSQL As String
        Dim sRet As String

        Dim sError As String = ""
        Dim sqlc As String = ""

        Dim oXMLRta As New Xml.XmlDocument

        Dim oGlobal As Globales = Globales.GetInstance

        oSQL = New GSQL(Me.gsConexion)


        sSQL = "INSERT INTO CuentasLinea ( IdKatios, IdNomConexion , DescGeneral, Tipo , Nombre , Numero , Banco , FechaActual , FechaPago , Disponible , Canje , Total , variable1 , Moneda , idConexion ) values ("
        sSQL = sSQL & "'" & Replace(idKatios, "'", "''") & "',"
        sSQL = sSQL & "'" & Replace(Plantilla, "'", "''") & "',"
        sSQL = sSQL & "'" & Replace(DescGeneral, "'", "''") & "',"
        sSQL = sSQL & "'" & Replace(Tipo, "'", "''") & "',"
        sSQL = sSQL & "'" & Replace(NombreCu, "'", "''") & "',"
        sSQL = sSQL & "'" & Replace(Numero, "'", "''") & "',"
        sSQL = sSQL & "'" & Replace(Banco, "'", "''") & "',"
        sSQL = sSQL & "'" & Replace(FechaActual, "'", "''") & "',"
        sSQL = sSQL & "'" & Replace(FechaPago, "'", "''") & "',"
        sSQL = sSQL & "'" & Disponible & "',"
        sSQL = sSQL & "'" & Canje & "',"
        sSQL = sSQL & "'" & Total & "',"
        sSQL = sSQL & "'" & variable1 & "',"
        sSQL = sSQL & "'" & Replace(moneda, "'", "''") & "',"
        sSQL = sSQL & "'" & idConexion & "')"


        If oSQL.SQL_EjecutaSentencia(sSQL, lRet, sError) Then

            oXMLRta.LoadXml("<RESPUESTA><ERROR>0</ERROR></RESPUESTA>")
            Return oXMLRta

        Else
            Return oGlobal.ArmarRtaError("10003", lRet & sError)
        End If

    End Function

    Public Function getCuentaxNombre(ByVal idKatios As String, ByVal nombre As String) As String


        Dim oSQL As GSQL
        Dim lRet As Long
        Dim sSQL As String
        Dim sRet As String

        Dim sError As String = ""
        Dim sqlc As String = ""

        Dim oGlobal As Globales = Globales.GetInstance

        oSQL = New GSQL(Me.gsConexion)


        sSQL = "select idCuenta from cuentas where idkatios='" & Replace(idKatios, "'", "''") & "' and nombre='" & Replace(nombre, "'", "''") & "' "

        sRet = oSQL.sql_SeleccionValor(sSQL, lRet, sError)

        Return sRet

    End Function

    Public Function empresa_UpdateCuenta(ByVal idKatios As String, ByVal Plantilla As String, _
                                         ByVal DescGeneral As String, ByVal Tipo As String, _
                                         ByVal NombreCu As String, ByVal Numero As String, _
                                         ByVal Banco As String, ByVal FechaActual As String, _
                                         ByVal FechaPago As String, _
                                         ByVal Disponible As Decimal, ByVal Canje As Decimal, _
                                         ByVal Total As Decimal, _
                                         ByVal variable1 As Decimal, _
                                         ByVal moneda As String, ByVal idConexion As Decimal) As XmlDocument

        Dim oSQL As GSQL
        Dim lRet As Long
        Dim sSQL As String
        Dim sRet As String

        Dim sError As String = ""
        Dim sqlc As String = ""

        Dim oXMLRta As New Xml.XmlDocument

        Dim oGlobal As Globales = Globales.GetInstance

        oSQL = New GSQL(Me.gsConexion)

        sSQL = "UPDATE CuentasLinea set "
        sSQL = sSQL & " IdNomConexion = '" & Replace(Plantilla, "'", "''") & "',"
        sSQL = sSQL & " DescGeneral = '" & Replace(DescGeneral, "'", "''") & "',"
        sSQL = sSQL & " Tipo = '" & Replace(Tipo, "'", "''") & "',"
        sSQL = sSQL & " Nombre = '" & Replace(NombreCu, "'", "''") & "',"
        sSQL = sSQL & " Banco = '" & Replace(Banco, "'", "''") & "',"
        sSQL = sSQL & " FechaActual = '" & Replace(FechaActual, "'", "''") & "',"
        sSQL = sSQL & " FechaPago = '" & Replace(FechaPago, "'", "''") & "',"
        sSQL = sSQL & " Disponible = '" & Disponible & "',"
        sSQL = sSQL & " Canje = '" & Canje & "',"
        sSQL = sSQL & " Total = '" & Total & "', "
        sSQL = sSQL & " variable1 = '" & variable1 & "', "
        sSQL = sSQL & " Moneda = '" & Replace(moneda, "'", "''") & "', "
        sSQL = sSQL & " idConexion = '" & idConexion & "' "

        sSQL = sSQL & " where  IdKatios+Numero = '" & Replace(idKatios, "'", "''") & Replace(Numero, "'", "''") & "'"


        If oSQL.SQL_EjecutaSentencia(sSQL, lRet, sError) Then

            oXMLRta.LoadXml("<RESPUESTA><ERROR>0</ERROR></RESPUESTA>")
            Return oXMLRta

        Else
            Return oGlobal.ArmarRtaError("10003", lRet & sError)
        End If
    End Function

    Public Function get_tableroControl(ByVal iTipo As Integer, ByVal sProcesos As String) As Xml.XmlDocument

        Dim lRet As Long
        Dim oSql As GSQL = New GSQL(Me.gsConexion)
        Dim oXMLRta As Xml.XmlDocument
        Dim oCmd As SqlCommand
        Dim oParam As New SqlParameter

        oXMLRta = New Xml.XmlDocument
        Dim sError As String

        oCmd = oSql.crearComando(lRet, sError)

        If oCmd Is Nothing Then
            oSql.closeConnection()
            Return Nothing
        Else
            oCmd.CommandType = CommandType.StoredProcedure
            oCmd.CommandText = "SP_TCSolicitudes"

            oParam = oCmd.Parameters.Add("@IDKatios", SqlDbType.VarChar)
            oParam.Value = gsIdKatios
            oParam = oCmd.Parameters.Add("@Procesos", SqlDbType.VarChar)
            oParam.Value = sProcesos
            oParam = oCmd.Parameters.Add("@Tipo", SqlDbType.Int)
            oParam.Value = iTipo

            oXMLRta = oSql.sql_SeleccionRegistrosXMLExplicit(oCmd, lRet, sError, False)
            Return oXMLRta
        End If

    End Function

    Public Function empresa_DelCuenta(ByVal idKatios As String, ByVal Numero As String) As XmlDocument
        Dim oSQL As GSQL
        Dim lRet As Long
        Dim sSQL As String
        Dim sRet As String

        Dim sError As String = ""
        Dim sqlc As String = ""

        Dim oXMLRta As New Xml.XmlDocument

        Dim oGlobal As Globales = Globales.GetInstance

        oSQL = New GSQL(Me.gsConexion)


        sSQL = "DELETE  FROM CuentasLinea WHERE IdKatios+Numero="
        sSQL = sSQL & "'" & Replace(idKatios, "'", "''") & Replace(Numero, "'", "''") & "'"


        If oSQL.SQL_EjecutaSentencia(sSQL, lRet, sError) Then

            oXMLRta.LoadXml("<RESPUESTA><ERROR>0</ERROR></RESPUESTA>")
            Return oXMLRta

        Else
            Return oGlobal.ArmarRtaError("10003", lRet & sError)
        End If
    End Function

    Public Function empresa_CuentasLineaDetalles(ByVal isIdKatios As String) As Xml.XmlDocument


        Dim oSql As GSQL
        Dim lRet As Long
        Dim sSQL As String
        Dim sError As String = ""
        oSql = New GSQL(Me.gsConexion)

        sSQL = "SELECT * FROM CUENTASLINEA WHERE IDKATIOS='" & Replace(isIdKatios, "'", "''") & "' FOR xml auto, type"

        Return oSql.sql_SeleccionRegistrosXML(sSQL, lRet, sError)


    End Function
    Public Function TraerCorreoAdministrador(ByVal isIdKatios As String) As String


        Dim oSql As GSQL
        Dim lRet As Long
        Dim sSQL As String
        Dim sError As String
        Dim sRta As String

        Dim sKatiosEmpresaBD As String = getEmpresaBDat()
        oSql = New GSQL(sKatiosEmpresaBD)

        sSQL = " SELECT Email from katios kts inner join personas per on kts.iuAdministrativo=per.NDoc and per.Idkatios='" & Replace(isIdKatios, "'", "''") & "' where kts.Idkatios='" & Replace(isIdKatios, "'", "''") & "'  "

        sRta = oSql.sql_SeleccionValor(sSQL, lRet, sError)

        Return sRta


    End Function

    Public Function validarProcesamiento(ByVal idProyecto As String) As String

        Dim oSql As GSQL
        Dim lRet As Long
        Dim sSQL As String
        Dim sError As String
        Dim sRta As String

        Dim sKatiosEmpresaBD As String = getEmpresaBDat()
        oSql = New GSQL(sKatiosEmpresaBD)

        sSQL = "select count(IdProceso) from ProcesosEA with(nolock) " & _
        "where Data1 like '" & Replace(idProyecto, "'", "''") & "' and idkatios='" & Me.gsIdKatios & "' and estado in('PROCESO','PROCESANDO')  "
        sRta = oSql.sql_SeleccionValor(sSQL, lRet, sError)

        Return sRta

    End Function

    Public Function traerUsuariosNomApeCC(ByVal valorBusqueda As String) As XmlDocument

        Dim sSQL As String
        Dim lRet As Long
        Dim oXMLRta As Xml.XmlDocument
        Dim sError As String
        Dim sKatiosEmpresaBD As String = getEmpresaBDat()
        Dim oSql As GSQL = New GSQL(sKatiosEmpresaBD)

        oXMLRta = New Xml.XmlDocument
        sError = ""

        If IsNumeric(valorBusqueda) Then
            sSQL = "select nombre, IdUsuario from Usuarios where IdUsuario like '%" & Replace(valorBusqueda, "'", "''") & "%'"
        Else
            sSQL = "select nombre, IdUsuario from Usuarios where Nombre like '%" & Replace(valorBusqueda, "'", "''") & "%'"
        End If
        oXMLRta = oSql.sql_SeleccionRegistrosXML(sSQL, lRet, sError)
        Return oXMLRta

    End Function

    Public Function TraerTexto(ByVal Archivo As String) As String

        Dim sContenido As String
        Dim sRuta As String
        Dim sError As String = ""

        sRuta = ""
        sContenido = ""

        sRuta = "Notas/" & Me.gsIdKatios & "/" & Archivo

        If Me.aoStorage.existe(sRuta, sError) Then
            'existe'
            sContenido = Me.aoStorage.getString(sRuta, sError)
        Else
            sRuta = "Notas/TXTCorreo/" & Archivo
            If Me.aoStorage.existe(sRuta, sError) Then
                'existe'
                sContenido = Me.aoStorage.getString(sRuta, sError)
            Else
                'No existe'
                sContenido = ""
            End If
        End If

        Return sContenido

    End Function
    Public Function test() As String
        Return Environment.GetEnvironmentVariable("RoleRoot")
    End Function

#Region "Adminsitracion del negocio"
    Public Function get_CuentaId(ByVal idCuenta As String) As Xml.XmlDocument
        Dim sSQL As String
        Dim lRet As Long
        Dim oSql As GSQL
        Dim oXMLRta As Xml.XmlDocument
        Dim sError As String
        Dim sKatiosEmpresaBD As String = getEmpresaBDat()

        oSql = New GSQL(sKatiosEmpresaBD)
        oXMLRta = New Xml.XmlDocument

        If idCuenta = String.Empty Then

            sSQL = "SELECT IDCuenta as Codigo,Nombre FROM Cuentas with(nolock)" & _
            " WHERE IdKatios='" & gsIdKatios & "' FOR XML AUTO,TYPE"
        Else
            sSQL = "SELECT * FROM Cuentas with(nolock) WHERE " & _
             "IdCuenta='" & Replace(idCuenta, "'", "''") & _
             "' AND IdKatios='" & gsIdKatios & _
             "' FOR XML AUTO,TYPE"
        End If


        oXMLRta = oSql.sql_SeleccionRegistrosXML(sSQL, lRet, sError)
        Return oXMLRta

    End Function

    Public Function getMetodologiaCuota(ByVal oPrstms As PRSTSM) As Xml.XmlDocument

        Dim sSQL As String
        Dim lRet As Long
        Dim oSql As GSQL
        Dim oXMLRta As Xml.XmlDocument
        Dim sError As String
        Dim sKatiosEmpresaBD As String = getEmpresaBDat()

        oSql = New GSQL(sKatiosEmpresaBD)
        oXMLRta = New Xml.XmlDocument

        
            sSQL = "SELECT " & _
                    "CASE WHEN (SELECT ISNULL(VXF.MetodologiaCont,'0') AS MetodologiaCont " & _
                    "FROM " & _
                    "VentaDetalle VD WITH(NOLOCK) " & _
                    "INNER JOIN VentaXFondo VXF WITH(NOLOCK) " & _
                    "ON  VD.Proyecto = VXF.Proyecto AND VD.IdPrestamo = VXF.IdPrestamo" & _
                    " AND VD.IdKatios = VXF.IdKatios" & _
                    " WHERE VD.Cuota = '" & oPrstms.PRSTMSSALDOS.Cpagadas & "'" & _
                    " AND VD.IdPrestamo = '" & Replace(oPrstms.IdPrestamo, "'", "''") & "'" & _
                    " AND VD.IdKatios = '" & Replace(oPrstms.IdKatios, "'", "''") & "'" & _
                    " AND VXF.Estado ='ACTIVO' AND VD.TipoF ='F' FOR XML AUTO, TYPE)  IS NULL THEN CAST ('<VD MetodologiaCont=""0"" />' AS XML)" & _
                    "ELSE (SELECT ISNULL(VXF.MetodologiaCont,'0') AS MetodologiaCont " & _
                    "FROM " & _
                    "VentaDetalle VD WITH(NOLOCK) " & _
                    "INNER JOIN VentaXFondo VXF WITH(NOLOCK) " & _
                    "ON  VD.Proyecto = VXF.Proyecto AND VD.IdPrestamo = VXF.IdPrestamo" & _
                    " AND VD.IdKatios = VXF.IdKatios" & _
                    " WHERE VD.Cuota = '" & oPrstms.PRSTMSSALDOS.Cpagadas & "'" & _
                    " AND VD.IdPrestamo = '" & Replace(oPrstms.IdPrestamo, "'", "''") & "'" & _
                    " AND VD.IdKatios = '" & Replace(oPrstms.IdKatios, "'", "''") & "'" & _
                    " AND VXF.Estado ='ACTIVO' AND VD.TipoF ='F' FOR XML AUTO, TYPE) END"

        oXMLRta = oSql.sql_SeleccionRegistrosXML(sSQL, lRet, sError)
        Return oXMLRta

    End Function

    ''' <summary>
    ''' Se utiliza hoy en el webService del 14 06 2017
    ''' </summary>
    Public Function get_CuentaIdV2(ByVal sCategoria As String, ByVal paramBusqueda As String) As Xml.XmlDocument

        Dim sSQL As String
        Dim lRet As Long
        Dim oSql As GSQL
        Dim oXMLRta As Xml.XmlDocument
        Dim sError As String
        Dim sKatiosEmpresaBD As String = getEmpresaBDat()

        oSql = New GSQL(sKatiosEmpresaBD)
        oXMLRta = New Xml.XmlDocument

        If (sCategoria <> String.Empty Or sCategoria = "0") And paramBusqueda = String.Empty Then

            sSQL = "SELECT IDCuenta as Codigo,Nombre FROM Cuentas with(nolock)" & _
            " WHERE IdKatios='" & gsIdKatios & "' AND Categoria LIKE '" & Replace(sCategoria, "'", "''") & "%' FOR XML AUTO,TYPE"
        ElseIf sCategoria = String.Empty And paramBusqueda <> String.Empty Then
            sSQL = "SELECT IDCuenta as Codigo,Nombre FROM Cuentas with(nolock)" & _
            " WHERE Nombre LIKE '%" & Replace(paramBusqueda, "'", "''") & "%' AND IdKatios='" & gsIdKatios & "' FOR XML AUTO,TYPE"

        ElseIf (sCategoria <> String.Empty Or sCategoria = "0") And paramBusqueda <> String.Empty Then
            sSQL = "SELECT IDCuenta as Codigo,Nombre FROM Cuentas with(nolock)" & _
            " WHERE IdKatios='" & gsIdKatios & "' AND Categoria like '" & Replace(sCategoria, "'", "''") & "%'" & " AND Nombre LIKE '%" & Replace(paramBusqueda, "'", "''") & "%' FOR XML AUTO,TYPE"

        Else
            sSQL = "SELECT IDCuenta as Codigo,Nombre FROM Cuentas with(nolock) WHERE IdKatios='" & gsIdKatios & "' FOR XML AUTO,TYPE"
        End If
        oXMLRta = oSql.sql_SeleccionRegistrosXML(sSQL, lRet, sError)
        Return oXMLRta

    End Function

    Public Function get_IdCuentasV2(ByVal idCuenta As String) As Xml.XmlDocument

        Dim sSQL As String
        Dim lRet As Long
        Dim oSql As GSQL
        Dim oXMLRta As Xml.XmlDocument
        Dim sError As String
        Dim sKatiosEmpresaBD As String = getEmpresaBDat()

        oSql = New GSQL(sKatiosEmpresaBD)
        oXMLRta = New Xml.XmlDocument

        sSQL = "SELECT IdPrestamo,LTRIM(RTRIM(TDoc)) + '-' + LTRIM(RTRIM(NDoc)) as IdCliente FROM PRSTMS WHERE Ctivo='" & Replace(idCuenta, "'", "''") & _
            "' AND IdKatios='" & gsIdKatios & "' FOR XML AUTO,TYPE"
        oXMLRta = oSql.sql_SeleccionRegistrosXML(sSQL, lRet, sError)
        Return oXMLRta
    End Function

    Public Function get_IdCuentas(ByVal idCuenta As String) As Xml.XmlDocument

        Dim sSQL As String
        Dim lRet As Long
        Dim oSql As GSQL
        Dim oXMLRta As Xml.XmlDocument
        Dim sError As String
        Dim sKatiosEmpresaBD As String = getEmpresaBDat()

        oSql = New GSQL(sKatiosEmpresaBD)
        oXMLRta = New Xml.XmlDocument

        sSQL = "SELECT IdPrestamo,LTRIM(RTRIM(TDoc)) + '-' + LTRIM(RTRIM(NDoc)) as IdCliente FROM Prestamos WHERE Ctivo='" & Replace(idCuenta, "'", "''") & _
            "' AND IdKatios='" & gsIdKatios & "' FOR XML AUTO,TYPE"
        oXMLRta = oSql.sql_SeleccionRegistrosXML(sSQL, lRet, sError)
        Return oXMLRta
    End Function

    Public Function existeCuentaContable(ByVal ctaContable As String) As Boolean
        Dim ls As String
        Dim err As Long
        Dim sSQL As String
        Dim oSql As GSQL = New GSQL(gsConexion)
        sSQL = "select count(CtaContable) from Cuentas with(nolock) where CtaContable ='" & Replace(ctaContable, "'", "''") & "' AND IdKatios='" & Replace(gsIdKatios, "'", "''") & "'"
        Dim sError As String
        ls = oSql.sql_SeleccionValor(sSQL, err, sError)
        If IsNumeric(ls) AndAlso ls > 0 Then
            Return 1
        Else
            Return 0
        End If
    End Function

    Public Function cuenta_Ingreso(ByVal isIdCuenta As String, _
                                   ByVal isCategoria As String, ByVal isNombre As String, _
                                   ByVal isRef1 As String, ByVal isRef2 As String, _
                                   ByVal idFechaInicial As Date, ByVal idSaldoinicial As String, _
                                   ByVal isMoneda As String, _
                                   ByVal isConversion As String, ByVal isTipo As String, _
                                   ByVal idTasa As Decimal, _
                                   ByVal isRef3 As String, ByVal isRef4 As String, ByVal isRef5 As String, _
                                   ByVal isNumero As String, ByVal isTDoc As String, ByVal isNDoc As String, _
                                   sKasociadas As String, sCtaContable As String) As Xml.XmlDocument

        Dim License As Boolean = False
        Dim oCuenta As Cuenta
        Dim oCuentas As ListaCuentas
        Dim oGlobal As Globales
        Dim oSql As GSQL
        Dim oXMLRta As New Xml.XmlDocument
        Dim sIdCuentamcp As String
        Dim sRta As String
        Dim origin() As Char = {"-"}

        oSql = New GSQL(Me.gsConexion)

        License = existeCuentaContable(sCtaContable)
        If License Then
            Dim oResp As New Xml.XmlDocument
            oResp.LoadXml("<RESPUESTA> " & _
                              "<ERROR>1003</ERROR> " & _
                              "<DESCRIPCION>Ya existe Cuenta Contable con el numero:" & sCtaContable & " </DESCRIPCION> " & _
                            "</RESPUESTA>")
            Return oResp
        Else
            oGlobal = Globales.GetInstance

            oCuentas = New ListaCuentas(Me.gsConexion, Me.gsIdKatios)


            sRta = get_CtivoFondo("0812", True)

            If CDbl(sRta.Split(origin)(0)) = 0 Then
                Dim oResp As New Xml.XmlDocument
                oResp.LoadXml("<RESPUESTA> " & _
                                  "<ERROR>1003</ERROR> " & _
                                  "<DESCRIPCION>Admon. Sistema: Error al obtener los concecutivos </DESCRIPCION> " & _
                                "</RESPUESTA>")
                Return oResp
            End If

            sIdCuentamcp = sRta.Split(origin)(0)

            oCuenta = New Cuenta(Me.gsConexion, Me.gsIdKatios, isIdCuenta, isNombre, isCategoria, 0, _
                                        idFechaInicial, idSaldoinicial, isRef2, isRef1, _
                                        isNumero, isMoneda, isConversion, isTipo, idTasa, _
                                        isRef3, isRef4, isRef5, isTDoc, isNDoc, True, sCtaContable, sKasociadas, sIdCuentamcp)

            oCuentas.AdicionarCuenta(oCuenta)

            If oCuenta.IdCuenta > 0 Then

                Dim Respuesta As New Xml.XmlDocument
                Dim oCaja As Caja


                oCaja = New Caja(oCuentas, Me.gsConexion, Me.gsIdKatios, isTDoc, isNDoc, Me.gsIPOrigen)
                Respuesta.LoadXml("<RESPUESTA></RESPUESTA>")

                Return oCaja.SaldoInicial(idFechaInicial, "", "Saldo Inicial", Respuesta, idSaldoinicial, oCuenta.IdCuenta, idTasa)

            Else
                Return oGlobal.ArmarRtaError("10003", "Fallo Adicionar Cuenta")
            End If

        End If

    End Function

    Public Function cuenta_CategoriasxNegocio() As Xml.XmlDocument
        Dim oCatas As ListaCuentas
        oCatas = New ListaCuentas(Me.gsConexion, Me.gsIdKatios)
        Return oCatas.CategoriasxNegocio()
    End Function

    Public Function cuenta_ListadeCuentas(ByVal idFI As Date, ByVal abInactivas As Boolean, ByVal isUsuario As String) As Xml.XmlDocument
        Dim oCuentas As ListaCuentas
        Dim sEstado As String = "1"

        If abInactivas Then
            sEstado = "2"
        End If
        oCuentas = New ListaCuentas(Me.gsConexion, Me.gsIdKatios, isUsuario)
        Me.gsAnoTrabajo = Format(idFI, "yyyy")
        Return oCuentas.ResumenPeriodo(sEstado, "1", idFI, CDate("2004/01/12"))

    End Function

    Public Function cuenta_ModificarDatos(ByVal isIdCuenta As String, ByVal isCategoria As String, ByVal isNombre As String, _
                                        ByVal isMoneda As String, ByVal isConversion As String, _
                                        ByVal isRef1 As String, ByVal isRef2 As String, _
                                        ByVal isRef3 As String, ByVal isRef4 As String, ByVal isRef5 As String, _
                                        ByVal isNumero As String, ByVal isTDoc As String, ByVal isNDoc As String, _
                                        ByVal isEstado As String, ByVal iiR1 As Integer, ByVal iiR2 As Integer) As Xml.XmlDocument

        Dim oSql As GSQL
        Dim lRet As Long
        Dim sSQL As String
        Dim sError As String
        Dim oCuenta As Cuenta
        Dim oCuentas As ListaCuentas
        Dim oGlobal As Globales
        Dim sRet As String
        Dim sEstadoPrest As String

        sError = ""
        oSql = New GSQL(Me.gsConexion)
        oCuentas = New ListaCuentas(Me.gsConexion, Me.gsIdKatios)
        oGlobal = Globales.GetInstance

        sSQL = "UPDATE Cuentas set "
        sSQL = sSQL & " Categoria = '" & Replace(isCategoria, "'", "''") & "',"
        sSQL = sSQL & " Nombre = '" & Replace(isNombre, "'", "''") & "',"
        sSQL = sSQL & " Moneda = '" & Replace(isMoneda, "'", "''") & "',"
        sSQL = sSQL & " CuentaConversion = '" & Replace(isConversion, "'", "''") & "',"
        sSQL = sSQL & " Ref1 = '" & Replace(isRef1, "'", "''") & "',"
        sSQL = sSQL & " Ref2 = '" & Replace(isRef2, "'", "''") & "',"
        sSQL = sSQL & " Ref3 = '" & Replace(isRef3, "'", "''") & "',"
        sSQL = sSQL & " Ref4 = '" & Replace(isRef4, "'", "''") & "',"
        sSQL = sSQL & " Ref5 = '" & Replace(isRef5, "'", "''") & "',"
        sSQL = sSQL & " Numero = '" & Replace(isNumero, "'", "''") & "', "
        sSQL = sSQL & " TDoc = '" & Replace(isTDoc, "'", "''") & "', "
        sSQL = sSQL & " NDoc = '" & Replace(isNDoc, "'", "''") & "', "
        sSQL = sSQL & " Estado = '" & Replace(isEstado, "'", "''") & "', "
        sSQL = sSQL & " R1 = '" & iiR1 & "', "
        sSQL = sSQL & " R2 = '" & iiR2 & "' "
        sSQL = sSQL & " where  IdCuenta = '" & Replace(isIdCuenta, "'", "''") & "'"
        sSQL = sSQL & " AND IdKatios = '" & Replace(Me.gsIdKatios, "'", "''") & "'"


        oCuenta = oCuentas(isIdCuenta, "")
        oCuenta.Categoria = isCategoria
        oCuenta.Nombre = isNombre
        oCuenta.Moneda = isMoneda
        oCuenta.Conversion = isConversion
        oCuenta.Numero = isNumero

        If oSql.SQL_EjecutaSentencia(sSQL, lRet, sError) Then

            ''Activa Prestamos si pasa a activa'''
            If UCase(oCuenta.Tipo) = "PRESTAMO" Or UCase(oCuenta.Tipo) = "CREDITO" Or UCase(oCuenta.Tipo) = "CVTV" _
                Or UCase(oCuenta.Tipo) = "DTF" Or UCase(oCuenta.Tipo) = "PCVTF" _
                Or UCase(oCuenta.Tipo) = "CFIN" Or UCase(oCuenta.Tipo) = "CFIJA" _
                Or UCase(oCuenta.Tipo) = "PFIJA" Or UCase(oCuenta.Tipo) = "PFIJASEG" Or UCase(oCuenta.Tipo) = "PSIN" Then
                If UCase(isEstado) = "CERRADA" Then
                    sSQL = "UPDATE Prestamos set "
                    sSQL = sSQL & " idEstado = 'TERMINADO' where idPrestamo ='" & Replace(isIdCuenta, "'", "''") & "'"
                    sSQL = sSQL & " AND IdKatios = '" & Replace(Me.gsIdKatios, "'", "''") & "'"

                    If Not oSql.SQL_EjecutaSentencia(sSQL, lRet, sError) Then
                        Return oGlobal.ArmarRtaError("10003", lRet & sError)
                    End If
                Else
                    sSQL = "SELECT IdEstado FROM Prestamos WHERE idPrestamo ='" & Replace(isIdCuenta, "'", "''") & "' "
                    sSQL = sSQL & " AND IdKatios = '" & Replace(Me.gsIdKatios, "'", "''") & "' "
                    sEstadoPrest = oSql.sql_SeleccionValor(sSQL, lRet, sError)

                    If lRet = 0 And UCase(Trim(sEstadoPrest)) = "CREADO" Then
                    Else
                        sSQL = "UPDATE Prestamos set "
                        sSQL = sSQL & " idEstado = 'ACTIVO' where idPrestamo ='" & Replace(isIdCuenta, "'", "''") & "'"
                        sSQL = sSQL & " AND IdKatios = '" & Replace(Me.gsIdKatios, "'", "''") & "'"

                        If Not oSql.SQL_EjecutaSentencia(sSQL, lRet, sError) Then
                            Return oGlobal.ArmarRtaError("10003", lRet & sError)
                        End If
                    End If
                End If

            End If

            Return oGlobal.ArmarRtaError("00000", lRet & sError)

        Else
            Return oGlobal.ArmarRtaError("10003", lRet & sError)
        End If

    End Function

#End Region

End Class
