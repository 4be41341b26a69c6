Imports System.Xml
Imports System.Data
Imports System.Data.SqlClient
Imports System.Security.Cryptography

Imports WelcomeEncrypter

Imports PrisaDex.Validaciones
Imports PrisaDex.PlanEntrenamiento
Imports PrisaDex.GestionAnalistas
Imports PrisaDex.ConsReferenciados
Imports PrisaDex.ConstMarketing
Imports PrisaDex.GestSIAV
Imports PrisaDex.NivelKatios
Imports PrisaDex.IngresoTitulos
Imports PrisaDex.rptAdminProductividad
Imports PrisaDex.Parqueadero
Imports PrisaDex.ReportePagos
Imports PrisaDex.Encuestas
Imports PrisaDex.Solicitudes
Imports PrisaDex.Consultas.Equifax
Imports PrisaDex.TablaAmortizacion
Imports PrisaDex.Dinero
Imports PrisaDex.Integraciones
Imports PrisaDex.Integraciones.Facturar
Imports PrisaDex.Consultas.iCredit
Imports PrisaDex.Liquidaciones
Imports PrisaDex.Consultas.Marketing
Imports PrisaDex.Calificaciones
Imports PrisaDex.Formulario
Imports PrisaDex.Procesos
Imports PrisaDex.Consultas.Ciudades
Imports PrisaDex.Consultas.Incentivos
Imports PrisaDex.Creditos
Imports PrisaDex.MovCuentas
Imports PrisaDex.Pagaduria
Imports PrisaDex.Empresa
Imports PrisaDex.Debitos
Imports PrisaDex.Herramientas
Imports PrisaDex.Consulta
Imports PrisaDex.Cuentas
Imports PrisaDex.Cargos
Imports PrisaDex.Facturacion
Imports PrisaDex.Transferencias
Imports PrisaDex.TituloValor
Imports PrisaDex.Solicitud
Imports PrisaDex.Afiliacion
Imports PrisaDex.Documentos
Imports PrisaDex.Reportes
Imports PrisaDex.Katios
Imports PrisaDex.Proyecto
Imports PrisaDex.ValidadorSmart

Partial Public Class FRNKatios

#Region "proyVentas_add"

    'PROYVENTAS
    Public Function proyVentas_add(proyVentas As PrisaDex.ProyVentas) As XmlDocument

        Dim lsResultado As String
        Dim lxmlResultado As New XmlDocument
        Dim lxmlError As New XmlDocument
        Dim lngErrNumber As Int64
        Dim xtrx As SqlClient.SqlCommand
        Dim GSQL As New GSQL(gsConexion)
        Dim oGlobales As Globales = Globales.GetInstance()
        Dim sqlParameter As New SqlParameter
        Dim strErrMsg As String

        xtrx = GSQL.crearTransaccion(lngErrNumber, strErrMsg)
        If IsNothing(xtrx) Then
            GSQL.closeConnection()
            Return Nothing
        End If

        xtrx.Parameters.Clear()

        xtrx.CommandType = CommandType.StoredProcedure
        xtrx.CommandText = "SP_ADDProYVentas"

        'Parametros
        sqlParameter = xtrx.Parameters.Add("@IdKatios", SqlDbType.VarChar)
        sqlParameter.Value = gsIdKatios

        sqlParameter = xtrx.Parameters.Add("@TDocF", SqlDbType.VarChar)
        sqlParameter.Value = proyVentas.TDocFondeador

        sqlParameter = xtrx.Parameters.Add("@NDocF", SqlDbType.VarChar)
        sqlParameter.Value = proyVentas.NDocFondeador

        sqlParameter = xtrx.Parameters.Add("@Ctivo", SqlDbType.VarChar)
        sqlParameter.Value = proyVentas.Ctivo

        sqlParameter = xtrx.Parameters.Add("@FProceso", SqlDbType.Date)
        sqlParameter.Value = proyVentas.FProceso

        sqlParameter = xtrx.Parameters.Add("@FCreacion", SqlDbType.Date)
        sqlParameter.Value = proyVentas.FCreacion
        sqlParameter = xtrx.Parameters.Add("@NoOperaciones", SqlDbType.Int)
        sqlParameter.Value = proyVentas.NoOperaciones

        sqlParameter = xtrx.Parameters.Add("@ValorFacial", SqlDbType.Decimal)
        sqlParameter.Value = proyVentas.ValorFacial

        sqlParameter = xtrx.Parameters.Add("@ValorNegociado", SqlDbType.Decimal)
        sqlParameter.Value = proyVentas.ValorNegociado

        sqlParameter = xtrx.Parameters.Add("@Anualidad", SqlDbType.Int)
        sqlParameter.Value = proyVentas.Anualidad

        sqlParameter = xtrx.Parameters.Add("@Estado", SqlDbType.VarChar)
        sqlParameter.Value = proyVentas.Estado

        sqlParameter = xtrx.Parameters.Add("@Fhabiles", SqlDbType.Bit)
        sqlParameter.Value = proyVentas.Fhabiles

        sqlParameter = xtrx.Parameters.Add("@Fseguro", SqlDbType.Bit)
        sqlParameter.Value = proyVentas.Fseguro

        sqlParameter = xtrx.Parameters.Add("@F4xmilNeg", SqlDbType.Bit)
        sqlParameter.Value = proyVentas.F4xmilNeg

        sqlParameter = xtrx.Parameters.Add("@F4xmilCont", SqlDbType.Bit)
        sqlParameter.Value = proyVentas.F4xmilCont

        sqlParameter = xtrx.Parameters.Add("@PFR1", SqlDbType.Decimal)
        sqlParameter.Value = proyVentas.PFR1
        sqlParameter = xtrx.Parameters.Add("@PFR2", SqlDbType.Decimal)
        sqlParameter.Value = proyVentas.PFR2

        sqlParameter = xtrx.Parameters.Add("@PTasa", SqlDbType.Decimal)
        sqlParameter.Value = proyVentas.PTasa

        sqlParameter = xtrx.Parameters.Add("@Proceso", SqlDbType.Int)
        sqlParameter.Value = proyVentas.Proceso

        sqlParameter = xtrx.Parameters.Add("@FCompra", SqlDbType.Date)
        sqlParameter.Value = proyVentas.FCompra

        sqlParameter = xtrx.Parameters.Add("@TipoEjecucion", SqlDbType.Int)
        sqlParameter.Value = 1

        sqlParameter = xtrx.Parameters.Add("@Nombre", SqlDbType.VarChar)
        sqlParameter.Value = proyVentas.Nombre

        sqlParameter = xtrx.Parameters.Add("@CodCtivo", SqlDbType.Decimal)
        sqlParameter.Value = proyVentas.CodCtivo

        sqlParameter = xtrx.Parameters.Add("@Tipo", SqlDbType.VarChar)
        sqlParameter.Value = proyVentas.Tipo

        sqlParameter = xtrx.Parameters.Add("@AplicaAjustes", SqlDbType.Bit)
        sqlParameter.Value = proyVentas.AplicaAjuste

        sqlParameter = xtrx.Parameters.Add("@PuntosDTF", SqlDbType.Decimal)
        sqlParameter.Value = proyVentas.PuntosDTF

        sqlParameter = xtrx.Parameters.Add("@idCuentaDes", SqlDbType.Decimal)
        sqlParameter.Value = proyVentas.idcuentaDestino

        sqlParameter = xtrx.Parameters.Add("@Proyecto", SqlDbType.VarChar)
        sqlParameter.Value = proyVentas.Proyecto

        sqlParameter = xtrx.Parameters.Add("@PRetenida", SqlDbType.Decimal)
        sqlParameter.Value = proyVentas.PRetenida

        sqlParameter = xtrx.Parameters.Add("@xCargos", SqlDbType.VarChar)
        sqlParameter.Value = proyVentas.Cargos

        sqlParameter = xtrx.Parameters.Add("@Metodologia", SqlDbType.VarChar)
        sqlParameter.Value = proyVentas.Metodologia

        sqlParameter = xtrx.Parameters.Add("@Heredada", SqlDbType.VarChar)
        If proyVentas.Heredada Is Nothing OrElse proyVentas.Heredada.Trim.Equals(String.Empty) Then
            proyVentas.Heredada = "FALSE"
        End If
        sqlParameter.Value = proyVentas.Heredada

        sqlParameter = xtrx.Parameters.Add("@MetodologiaCont", SqlDbType.VarChar)
        If proyVentas.MetodologiaCont Is Nothing OrElse proyVentas.MetodologiaCont.Trim.Equals(String.Empty) Then
            proyVentas.MetodologiaCont = "0"
        End If
        sqlParameter.Value = proyVentas.MetodologiaCont

        sqlParameter = xtrx.Parameters.Add("@MetodologiaPago", SqlDbType.VarChar)
        If proyVentas.MetodologiaPago Is Nothing OrElse proyVentas.MetodologiaPago.Trim.Equals(String.Empty) Then
            proyVentas.MetodologiaPago = "0"
        End If
        sqlParameter.Value = proyVentas.MetodologiaPago

        sqlParameter = xtrx.Parameters.Add("@CuentaIndemn", SqlDbType.VarChar)
        If proyVentas.CuentaIndemn Is Nothing OrElse proyVentas.CuentaIndemn.Trim.Equals(String.Empty) Then
            proyVentas.CuentaIndemn = "0"
        End If
        sqlParameter.Value = proyVentas.CuentaIndemn

        sqlParameter = xtrx.Parameters.Add("@CuotaTotal", SqlDbType.VarChar)
        If proyVentas.CuotaTotal Is Nothing OrElse proyVentas.CuotaTotal.Trim.Equals(String.Empty) Then
            proyVentas.CuotaTotal = "NULL"
        End If
        sqlParameter.Value = proyVentas.CuotaTotal

        lsResultado = GSQL.sql_EjecutarProcedimientoXTransaccion(xtrx, lngErrNumber, strErrMsg)


        If lngErrNumber = 0 Then
            'Se confirma la transaccion
            xtrx.Transaction.Commit()
            GSQL.closeConnection()
            lxmlResultado.LoadXml("<RESPUESTA><ERROR>0</ERROR></RESPUESTA>")
        Else
            'Se retorna la transaccion
            xtrx.Transaction.Rollback()
            GSQL.closeConnection()
            lxmlResultado.LoadXml("<RESPUESTA><ERROR>10004</ERROR><DESCRIPCION>" & lngErrNumber & strErrMsg _
                                  & "</DESCRIPCION></RESPUESTA>")
        End If

        Return lxmlResultado

    End Function

#End Region


#Region "proyVentasDetalle_add"

    'PROYVENTAS
    Public Function proyVentasDetalle_add(proyVentas As PrisaDex.ProyVentasDetalle) As XmlDocument

        Dim lsResultado As String
        Dim lxmlResultado As New XmlDocument
        Dim lxmlError As New XmlDocument
        Dim lngErrNumber As Int64
        Dim xtrx As SqlClient.SqlCommand
        Dim GSQL As New GSQL(gsConexion)
        Dim oGlobales As Globales = Globales.GetInstance()
        Dim sqlParameter As New SqlParameter
        Dim strErrMsg As String

        xtrx = GSQL.crearTransaccion(lngErrNumber, strErrMsg)
        If IsNothing(xtrx) Then
            GSQL.closeConnection()
            Return Nothing
        End If

        xtrx.CommandType = CommandType.StoredProcedure
        xtrx.CommandText = "SP_ADDProYVentasDetalle"

        'Parametros
        sqlParameter = xtrx.Parameters.Add("@IdKatios", SqlDbType.VarChar)
        sqlParameter.Value = gsIdKatios

        sqlParameter = xtrx.Parameters.Add("@TDocF", SqlDbType.VarChar)
        sqlParameter.Value = proyVentas.TDocF

        sqlParameter = xtrx.Parameters.Add("@NDocF", SqlDbType.VarChar)
        sqlParameter.Value = proyVentas.NDocF

        sqlParameter = xtrx.Parameters.Add("@Ctivo", SqlDbType.VarChar)
        sqlParameter.Value = proyVentas.Ctivo

        sqlParameter = xtrx.Parameters.Add("@IdPrestamo", SqlDbType.BigInt)
        sqlParameter.Value = proyVentas.IdPrestamo
        sqlParameter = xtrx.Parameters.Add("@XMLFlujos", SqlDbType.VarChar)
        sqlParameter.Value = proyVentas.XMLFlujos

        sqlParameter = xtrx.Parameters.Add("@XMLTrx", SqlDbType.VarChar)
        sqlParameter.Value = proyVentas.XMLTrx

        sqlParameter = xtrx.Parameters.Add("@TipoEjecucion", SqlDbType.Int)
        sqlParameter.Value = 1

        sqlParameter = xtrx.Parameters.Add("@FPPago", SqlDbType.Date)
        sqlParameter.Value = proyVentas.FPPago

        sqlParameter = xtrx.Parameters.Add("@IdCuentaDestino", SqlDbType.BigInt)
        sqlParameter.Value = proyVentas.IdCuentaDestino

        sqlParameter = xtrx.Parameters.Add("@Cantidad", SqlDbType.BigInt)
        sqlParameter.Value = proyVentas.CantidadVendidos

        sqlParameter = xtrx.Parameters.Add("@Desembolso", SqlDbType.BigInt)
        sqlParameter.Value = proyVentas.Desembolso

        sqlParameter = xtrx.Parameters.Add("@VendidoXMil", SqlDbType.BigInt)
        sqlParameter.Value = proyVentas.VendidoXMil

        sqlParameter = xtrx.Parameters.Add("@FReserva", SqlDbType.BigInt)
        sqlParameter.Value = proyVentas.FReserva

        sqlParameter = xtrx.Parameters.Add("@VNegociadoV", SqlDbType.BigInt)
        sqlParameter.Value = proyVentas.VNegociadoV

        sqlParameter = xtrx.Parameters.Add("@CodCtivo", SqlDbType.BigInt)
        sqlParameter.Value = proyVentas.CodCtivo

        sqlParameter = xtrx.Parameters.Add("@Estado", SqlDbType.VarChar)
        sqlParameter.Value = proyVentas.Estado
        sqlParameter = xtrx.Parameters.Add("@Proyecto", SqlDbType.VarChar)
        sqlParameter.Value = proyVentas.Proyecto
        sqlParameter = xtrx.Parameters.Add("@Tasa", SqlDbType.Decimal)
        sqlParameter.Value = proyVentas.Tasa
        sqlParameter = xtrx.Parameters.Add("@PRetenida", SqlDbType.Decimal)
        sqlParameter.Value = proyVentas.PRetenida
        sqlParameter = xtrx.Parameters.Add("@CapitalVendido", SqlDbType.Decimal)
        sqlParameter.Value = proyVentas.CapitalVendido
        sqlParameter = xtrx.Parameters.Add("@Spread", SqlDbType.Decimal)
        sqlParameter.Value = proyVentas.Spread
        sqlParameter = xtrx.Parameters.Add("@SpreadRet", SqlDbType.Text)
        sqlParameter.Value = proyVentas.SpreadRet
        sqlParameter = xtrx.Parameters.Add("@PuntosDTF", SqlDbType.Decimal)
        sqlParameter.Value = proyVentas.PuntosDTF


        lsResultado = GSQL.sql_EjecutarProcedimientoXTransaccion(xtrx, lngErrNumber, strErrMsg)


        If lngErrNumber = 0 Then
            'Se confirma la transaccion
            xtrx.Transaction.Commit()
            GSQL.closeConnection()
            lxmlResultado.LoadXml("<RESPUESTA><ERROR>0</ERROR></RESPUESTA>")
        Else
            'Se retorna la transaccion
            xtrx.Transaction.Rollback()
            GSQL.closeConnection()
            lxmlResultado.LoadXml("<RESPUESTA><ERROR>10004</ERROR><DESCRIPCION>" & lngErrNumber & strErrMsg _
                                  & "</DESCRIPCION></RESPUESTA>")
        End If

        Return lxmlResultado

    End Function

#End Region

    Public Function get_PlantillasPagaduria(isIdKatios As String, Optional isCondicion As String = "") As DataSet

        Dim lngErrNumber As Int64
        Dim GSQL As New GSQL(gsConexion)
        Dim xtrx As SqlClient.SqlCommand
        Dim sqlParameter As New SqlParameter
        Dim dsRespuesta As New DataSet
        Dim strErrMsg As String

        xtrx = GSQL.crearTransaccion(lngErrNumber, strErrMsg)
        If IsNothing(xtrx) Then
            GSQL.closeConnection()
            Return dsRespuesta
        End If
        If isCondicion <> "" Then
            xtrx.CommandText = "SELECT Descripcion,codPlantilla,  XSL,TipoEjecucion FROM Plantilla " & isCondicion
        Else
            xtrx.CommandText = "SELECT Descripcion FROM Plantilla"
        End If

        dsRespuesta = GSQL.sql_SeleccionRegistrosDataSet(xtrx, lngErrNumber, strErrMsg)

        If lngErrNumber = 0 Then
            xtrx.Transaction.Commit()
            GSQL.closeConnection()
        Else
            xtrx.Transaction.Rollback()
            GSQL.closeConnection()
        End If
        Return dsRespuesta
    End Function

    Public Function pagaduria_listaV2(Busqueda As String) As XmlDocument

        Dim lngErrNumber As Int64
        Dim GSQL As New GSQL(gsConexion)
        Dim lxmlResultado As New XmlDocument
        Dim xtrx As SqlClient.SqlCommand
        Dim oGlobales As Globales = Globales.GetInstance()
        Dim sqlParameter As New SqlParameter
        Dim strErrMsg As String

        xtrx = GSQL.crearTransaccion(lngErrNumber, strErrMsg)
        If IsNothing(xtrx) Then
            GSQL.closeConnection()
            lxmlResultado.LoadXml("<RESPUESTA><ERROR>10003</ERROR><DESCRIPCION>" & lngErrNumber & strErrMsg & "</DESCRIPCION></RESPUESTA>")
            Return lxmlResultado
        End If

        xtrx.CommandType = CommandType.StoredProcedure
        xtrx.CommandText = "SP_PagaduriaListaV2"

        sqlParameter = xtrx.Parameters.Add("@IdKatios", SqlDbType.VarChar)
        sqlParameter.Value = Idkatios

        sqlParameter = xtrx.Parameters.Add("@Busqueda", SqlDbType.VarChar)
        sqlParameter.Value = Busqueda

        'Realizamos la busqueda en la BD
        lxmlResultado = GSQL.sql_SeleccionRegistrosXMLExplicit(xtrx, lngErrNumber, strErrMsg, True)

        If lngErrNumber = 0 Then
            xtrx.Transaction.Commit()
            GSQL.closeConnection()
            Return lxmlResultado
        Else
            xtrx.Transaction.Rollback()
            GSQL.closeConnection()
            lxmlResultado.LoadXml("<RESPUESTA><ERROR>10003</ERROR><DESCRIPCION>" & lngErrNumber & strErrMsg & "</DESCRIPCION></RESPUESTA>")
            Return lxmlResultado
        End If

    End Function

    Public Function pagaduria_lista(Optional Busqueda As String = "") As XmlDocument

        Dim lngErrNumber As Int64
        Dim GSQL As New GSQL(gsConexion)
        Dim lxmlResultado As New XmlDocument
        Dim xtrx As SqlClient.SqlCommand
        Dim oGlobales As Globales = Globales.GetInstance()
        Dim sqlParameter As New SqlParameter
        Dim strErrMsg As String

        xtrx = GSQL.crearTransaccion(lngErrNumber, strErrMsg)
        If IsNothing(xtrx) Then
            GSQL.closeConnection()
            lxmlResultado.LoadXml("<RESPUESTA><ERROR>10003</ERROR><DESCRIPCION>" & lngErrNumber & strErrMsg & "</DESCRIPCION></RESPUESTA>")
            Return lxmlResultado
        End If

        xtrx.CommandType = CommandType.StoredProcedure
        xtrx.CommandText = "SP_PagaduriaListaV2"

        sqlParameter = xtrx.Parameters.Add("@IdKatios", SqlDbType.VarChar)
        sqlParameter.Value = Idkatios

        sqlParameter = xtrx.Parameters.Add("@Busqueda", SqlDbType.VarChar)
        sqlParameter.Value = Busqueda

        'Realizamos la busqueda en la BD
        lxmlResultado = GSQL.sql_SeleccionRegistrosXMLExplicit(xtrx, lngErrNumber, strErrMsg, True)

        If lngErrNumber = 0 Then
            xtrx.Transaction.Commit()
            GSQL.closeConnection()
            Return lxmlResultado
        Else
            xtrx.Transaction.Rollback()
            GSQL.closeConnection()
            lxmlResultado.LoadXml("<RESPUESTA><ERROR>10003</ERROR><DESCRIPCION>" & lngErrNumber & strErrMsg & "</DESCRIPCION></RESPUESTA>")
            Return lxmlResultado
        End If

    End Function
    Public Function get_EmpresasAsociadasPag(isIdKatios As String) As DataSet

        Dim lngErrNumber As Int64
        Dim GSQL As New GSQL(gsConexion)
        Dim xtrx As SqlClient.SqlCommand
        Dim sqlParameter As New SqlParameter
        Dim dsRespuesta As New DataSet
        Dim strErrMsg As String

        xtrx = GSQL.crearTransaccion(lngErrNumber, strErrMsg)
        If IsNothing(xtrx) Then
            GSQL.closeConnection()
            Return dsRespuesta
        End If
        xtrx.CommandText = " SELECT LTRIM(RTRIM(DESTINO)) as Empresa FROM KatiosAsociados KA WHERE ORIGEN = @Origen"
        sqlParameter = xtrx.Parameters.Add("@Origen", SqlDbType.VarChar)
        sqlParameter.Value = If(isIdKatios, String.Empty)

        dsRespuesta = GSQL.sql_SeleccionRegistrosDataSet(xtrx, lngErrNumber, strErrMsg)
        If lngErrNumber = 0 Then
            xtrx.Transaction.Commit()
            GSQL.closeConnection()
        Else
            xtrx.Transaction.Rollback()
            GSQL.closeConnection()
        End If
        Return dsRespuesta
    End Function
    Public Function get_EmpresasAsociadasPagV2(isIdKatios As String) As DataSet

        Dim lngErrNumber As Int64
        Dim GSQL As New GSQL(gsConexion)
        Dim xtrx As SqlClient.SqlCommand
        Dim sqlParameter As New SqlParameter
        Dim dsRespuesta As New DataSet
        Dim strErrMsg As String

        xtrx = GSQL.crearTransaccion(lngErrNumber, strErrMsg)
        If IsNothing(xtrx) Then
            GSQL.closeConnection()
            Return dsRespuesta
        End If
        xtrx.CommandText = "SELECT LTRIM(RTRIM(Empresa)) as Empresa, KA.DESTINO as Destino FROM KatiosAsociados KA inner join Katios K on ka.DESTINO = k.IdKatios " &
            " WHERE ORIGEN = @Origen"
        sqlParameter = xtrx.Parameters.Add("@Origen", SqlDbType.VarChar)
        sqlParameter.Value = If(isIdKatios, String.Empty)

        dsRespuesta = GSQL.sql_SeleccionRegistrosDataSet(xtrx, lngErrNumber, strErrMsg)
        If lngErrNumber = 0 Then
            xtrx.Transaction.Commit()
            GSQL.closeConnection()
        Else
            xtrx.Transaction.Rollback()
            GSQL.closeConnection()
        End If
        Return dsRespuesta
    End Function


    Public Function validarConfClienteProducto(isProducto As String) As XmlDocument

        Dim lngErrNumber As Int64
        Dim GSQL As New GSQL(gsConexion)
        Dim strErrMsg As String = ""
        Dim strConsulta As String
        Dim lxmlResultado As XmlDocument

        strConsulta = "SELECT cxe.TipoEntidad " & _
                       "FROM CarpetasXEntidad cxe WITH(NOLOCK) " & _
                       "WHERE cxe.IdKatios = '" & _
                       gsIdKatios & _
                       "' AND cxe.Entidad='PERSONA' " & _
                       "AND cxe.TipoEntidad = '" & _
                       Replace(isProducto, "'", "''") & "' " & _
                       "FOR XML RAW('AUD'), TYPE "

        lxmlResultado = GSQL.sql_SeleccionRegistrosXML(strConsulta, lngErrNumber, strErrMsg)


        If lngErrNumber = 0 Then
        Else
            lxmlResultado.LoadXml("<RESPUESTA><ERROR>10003</ERROR><DESCRIPCION>" & lngErrNumber & strErrMsg & "</DESCRIPCION></RESPUESTA>")
        End If

        Return lxmlResultado

    End Function

    Public Function getPrimDesembolso(isIdPrestamo As String) As XmlDocument

        Dim lngErrNumber As Int64
        Dim GSQL As GSQL
        Dim strErrMsg As String

        Dim lxmlResultado As XmlDocument
        Dim strConsulta As String

        Dim strBdEmpresa As String = getEmpresaBDat()
        GSQL = New GSQL(strBdEmpresa)
        lxmlResultado = New XmlDocument()

        strConsulta = "SELECT COUNT(1) AS Existe " & _
                      "FROM Diario dia WITH(NOLOCK) " & _
                      "INNER JOIN PrstmsEnc pre WITH(NOLOCK) ON pre.IdKatios = dia.IdKatios " & _
                      " AND pre.IdDiario = dia.IdDiario " & _
                      "AND pre.REFERENCIA = 'DESEMBOLSO' " & _
                      "INNER JOIN PrstmsDetalle prd WITH(NOLOCK) ON prd.Idkatios = dia.IdKatios " & _
                      " AND prd.IdDiario = dia.IdDiario " & _
                      "AND prd.NombreCuenta = 'IdEstado'  " & _
                      "AND prd.Estado = 'ACTIVO' " & _
                      "AND prd.EAnterior = 'CREADO' " & _
                      "WHERE dia.IdKatios = '" & _
                      gsIdKatios & _
                      "' AND dia.Cuenta='" & _
                      Replace(isIdPrestamo, "'", "''") & "' " & _
                     "AND ISNULL(LTRIM(RTRIM(dia.TipoTrx)),'PR') = 'PR' " & _
                     "FOR XML RAW('DIA'), TYPE"

        lxmlResultado = GSQL.sql_SeleccionRegistrosXML(strConsulta, lngErrNumber, strErrMsg)


        If lngErrNumber = 0 Then
        Else
            lxmlResultado.LoadXml("<RESPUESTA><DIA Existe='0' /></RESPUESTA>")
        End If

        Return lxmlResultado

    End Function


    Public Function get_PagaduriaBusquedaV2(isPagaduria As String, isIdKatios As String) As XmlDocument


        Dim lngErrNumber As Int64
        Dim GSQL As New GSQL(gsConexion)
        Dim strErrMsg As String = ""
        Dim strConsulta As String
        Dim lxmlResultado As XmlDocument

        If isPagaduria <> "" Then
            Dim lsPagaduria As String = Replace(isPagaduria, "'", "''")

            If IsNumeric(isPagaduria) Then
                strConsulta = "SELECT * " +
                     "FROM PagaduriaVF WITH(NOLOCK) " +
                     "WHERE IdKatios = '" + Idkatios +
                     "' AND (CodigoPag='" + lsPagaduria + "' or CodigoAlterno='" + lsPagaduria + "' or NDoc like '%" + lsPagaduria + "%' or Nombre like '%" + lsPagaduria + "%')" +
                     " FOR XML AUTO,TYPE"
            ElseIf isPagaduria.Contains("-") AndAlso isPagaduria.Split(CChar("-")).Length = 2 Then
                strConsulta = "SELECT * " +
                     "FROM PagaduriaVF WITH(NOLOCK) " +
                     "WHERE IdKatios = '" + Idkatios +
                     "' AND (NDoc like '%" + lsPagaduria.Split(CChar("-"))(1) + "%' or Nombre like '%" + lsPagaduria + "%')" +
                     " FOR XML AUTO,TYPE"
            Else
                strConsulta = "SELECT * " +
                             "FROM PagaduriaVF WITH(NOLOCK) " +
                             "WHERE IdKatios = '" + Idkatios +
                             "' AND (NDoc like '%" + lsPagaduria + "%' or Nombre like '%" + lsPagaduria + "%')" +
                             " FOR XML AUTO,TYPE"
            End If

        Else
            lxmlResultado = New XmlDocument
            lxmlResultado.LoadXml("<RESPUESTA><ERROR>10003</ERROR><DESCRIPCION></DESCRIPCION></RESPUESTA>")
            Return lxmlResultado
        End If


        lxmlResultado = GSQL.sql_SeleccionRegistrosXML(strConsulta, lngErrNumber, strErrMsg)

        Return lxmlResultado

    End Function

    Public Function get_PagaduriaBusqueda(isPagaduria As String, isIdKatios As String) As XmlDocument


        Dim lngErrNumber As Int64
        Dim GSQL As New GSQL(gsConexion)
        Dim strErrMsg As String = ""
        Dim strConsulta As String
        Dim lxmlResultado As XmlDocument

        If isPagaduria <> "" Then
            Dim lsPagaduria As String = Replace(isPagaduria, "'", "''")

            If IsNumeric(isPagaduria) Then
                strConsulta = "SELECT Pagaduria.CodigoPag as Codigo , Pagaduria.Nombre as Descripcion,(select PagaduriaInc.PGContratos from  PAGADURIAINGRESOSDEDUCCIONES PagaduriaInc WITH(NOLOCK) where PagaduriaInc.idKatios = Pagaduria.idKatios and PagaduriaInc.CodigoPag = Pagaduria.CodigoPag ) as PGContratos , '' PGVariables , Pagaduria.* " +
                              "FROM PagaduriaVF Pagaduria  WITH(NOLOCK) " +
                              "WHERE Pagaduria.IdKatios = '" + Idkatios +
                              "' AND (Pagaduria.CodigoPag='" + lsPagaduria + "' or Pagaduria.CodigoAlterno='" + lsPagaduria + "' or Pagaduria.NDoc like '%" + lsPagaduria + "%' or Pagaduria. Nombre like '%" + lsPagaduria + "%')" +
                              " FOR XML AUTO,TYPE"
            ElseIf isPagaduria.Contains("-") AndAlso isPagaduria.Split(CChar("-")).Length = 2 Then
                strConsulta = "SELECT Pagaduria.CodigoPag as Codigo , Pagaduria.Nombre as Descripcion,(select PagaduriaInc.PGContratos from  PAGADURIAINGRESOSDEDUCCIONES PagaduriaInc WITH(NOLOCK) where PagaduriaInc.idKatios = Pagaduria.idKatios and PagaduriaInc.CodigoPag = Pagaduria.CodigoPag ) as PGContratos , '' PGVariables , Pagaduria.* " +
                      "FROM PagaduriaVF Pagaduria  WITH(NOLOCK) " +
                      "WHERE Pagaduria.IdKatios = '" + Idkatios +
                      "' AND (Pagaduria.NDoc like '%" + lsPagaduria.Split(CChar("-"))(1) + "%' or Pagaduria.Nombre like '%" + lsPagaduria + "%')" +
                      " FOR XML AUTO,TYPE"
            Else
                strConsulta = "SELECT Pagaduria.CodigoPag as Codigo , Pagaduria.Nombre as Descripcion,(select PagaduriaInc.PGContratos from  PAGADURIAINGRESOSDEDUCCIONES PagaduriaInc WITH(NOLOCK) where PagaduriaInc.idKatios = Pagaduria.idKatios and PagaduriaInc.CodigoPag = Pagaduria.CodigoPag ) as PGContratos , '' PGVariables , Pagaduria.* " +
                             "FROM PagaduriaVF Pagaduria  WITH(NOLOCK) " +
                             "WHERE Pagaduria.IdKatios = '" + Idkatios +
                             "' AND (Pagaduria.NDoc like '%" + lsPagaduria + "%' or Pagaduria.Nombre like '%" + lsPagaduria + "%')" +
                             " FOR XML AUTO,TYPE"
            End If

        Else
            lxmlResultado = New XmlDocument
            lxmlResultado.LoadXml("<RESPUESTA><ERROR>10003</ERROR><DESCRIPCION></DESCRIPCION></RESPUESTA>")
            Return lxmlResultado
        End If


        lxmlResultado = GSQL.sql_SeleccionRegistrosXML(strConsulta, lngErrNumber, strErrMsg)

        Return lxmlResultado

    End Function

    Public Function get_RadicacionFabInicial(isSolicitud As String, isIdKatios As String) As XmlDocument
        Dim lngErrNumber As Int64
        Dim GSQL As New GSQL(gsConexion)

        Dim strConsulta As String
        Dim lxmlResultado As XmlDocument
        Dim strErrMsg As String = ""
        If isSolicitud <> "" Then
            strConsulta = "SELECT TOP 1 LTrim(RTrim(IDKatios)) AS IDKatios, LTrim(RTrim(Ctivo)) AS Ctivo, Estado, SubEstado, EstadoPre, SubEstadoPre, FechaHoraIni FROM TDetalleProcesos WHERE IDKatios='" + Replace(isIdKatios, "'", "''") + "' AND SubEstado='RadicacionFab' AND Ctivo='" + Replace(isSolicitud, "'", "''") + "' ORDER BY FechaHoraIni ASC FOR XML AUTO,TYPE"
        Else
            lxmlResultado = New XmlDocument
            lxmlResultado.LoadXml("<RESPUESTA><ERROR>10003</ERROR><DESCRIPCION></DESCRIPCION></RESPUESTA>")
            Return lxmlResultado
        End If


        lxmlResultado = GSQL.sql_SeleccionRegistrosXML(strConsulta, lngErrNumber, strErrMsg)

        Return lxmlResultado
    End Function

    Public Function getEmpresasPagaduria(idKatios As String, codPagaduria As String) As XmlDocument
        Dim lngErrNumber As Int64
        Dim GSQL As GSQL

        Dim strConsulta As String
        Dim lxmlResultado As XmlDocument

        Dim strErrMsg As String

        Dim strBdEmpresa As String = getEmpresaBDat()

        GSQL = New GSQL(strBdEmpresa)

        lxmlResultado = New XmlDocument()

        strConsulta = "SELECT CAST(KaAsociada AS VARCHAR(MAX)) AS  EmpresasAsociada FROM PagaduriaVF AS Pagaduria "
        strConsulta = strConsulta & "WHERE idKatios = '" & Replace(idKatios, "'", "''") & "'"
        strConsulta = strConsulta & " AND codigopag = '" & Replace(codPagaduria, "'", "''") & "'"


        strConsulta = strConsulta & " FOR XML AUTO, TYPE"

        lxmlResultado = GSQL.sql_SeleccionRegistrosXML(strConsulta, lngErrNumber, strErrMsg)

        Return lxmlResultado
    End Function


End Class
