Imports System.Data.SqlClient
Imports System.Web.Services

Partial Public Class FRNKatios


#Region "4. METODOS PRESTAMOS"


#Region "4.2 PUTS"
    ''' <summary>
    ''' Actualizar un prestamos
    ''' </summary>
    ''' <param name="xDoc">Xml de entrada xDoc</param>
    ''' <returns>xml con la definicion del prestamos "Xml"</returns>
    Public Function prestamos_upd(ByVal sTDocUsuarioActivo As String, ByVal sNDocUsuarioActivo As String, ByVal sUrlStorage As String, ByVal xDoc As String, Optional ByVal bIncorporacion As Boolean = True, Optional ByVal sCuotas As String = "", Optional ByVal sAdministrativos As String = "", Optional ByVal sXmlDiasIncorporacion As String = "") As Xml.XmlDocument

        Dim lError As Long
        Dim sError As String
        Dim RtaXML As New Xml.XmlDocument
        Dim xmlActualizacion As Xml.XmlDocument = New Xml.XmlDocument
        Dim loCmd As SqlCommand
        Dim loADetalle As ADetalle
        Dim loGSQL As New GSQL(gsConexion)
        Dim lGlobales As Globales = Globales.GetInstance()
        Dim loParameter As New SqlClient.SqlParameter
        Dim sConsulta As String
        Dim sValor As String
        Dim valorPrestamosf As String
        Dim sTRXdefault As String = "CAMBIODECONDICIONES"
        Dim idctivo As String
        Dim sRespuesta As String


        Dim xRta As New Xml.XmlDocument
        Dim xDocCondiciones, xDocTrxsPPal As Xml.XmlDocument
        Dim xmlTrasaccion As Xml.XmlDocument = New Xml.XmlDocument

        Dim xmlCrearTrasaccion As Xml.XmlDocument = New Xml.XmlDocument

        Dim xmlTrasaccionCtivo As Xml.XmlDocument = New Xml.XmlDocument
        Dim xmlConsultaCtivo As Xml.XmlDocument = New Xml.XmlDocument
        Dim xmlConsultaRta As Xml.XmlDocument = New Xml.XmlDocument

        Dim xmlCondiciones As Xml.XmlNode

        Dim xDocRta As New Xml.XmlDocument
        Dim xmlDocTrx, xmlDocActualizacion As Xml.XmlDocument


        loADetalle = New ADetalle
        xDocCondiciones = New Xml.XmlDocument
        xDocTrxsPPal = New Xml.XmlDocument

        loCmd = loGSQL.crearTransaccion(lError, sError)

        If loCmd Is Nothing Then
            loGSQL.closeConnection()
            Return Nothing

        End If


        Dim l_Accion As String
        Dim l_NCtivo As String
        Dim l_IdDiario As String
        Dim lIdCtivo0 As Long
        Dim lIdCtivo As Long
        Dim dIdEncabezado As Decimal
        Dim dSaldoCapitalAJ As Double = 0
        Dim bCambioCondiciones As Boolean = False

            Try

                Dim prestamos As PRSTSM = New PRSTSM(gsIdLorrinix, sTDocUsuarioActivo, sNDocUsuarioActivo, sUrlStorage, xDoc,
                                                     True, bIncorporacion, sCuotas, sAdministrativos, sXmlDiasIncorporacion, loParametros, False, "")

                Try
                    xDocCondiciones.LoadXml(prestamos.Condiciones)

                    If Not xDocCondiciones.SelectSingleNode("CONDICIONES").Attributes("CAMBIO") Is Nothing Then

                        If CBool(xDocCondiciones.SelectSingleNode("CONDICIONES").Attributes("CAMBIO").Value) = True Then
                            bCambioCondiciones = True

                            xRta = Me.empresa_DProductosxFondo(prestamos.Producto)
                            xmlCondiciones = xRta.SelectSingleNode("/RESPUESTA/row")
                            xmlTrasaccion.LoadXml(xmlCondiciones.SelectSingleNode("//TrxsPPal").InnerXml)

                            If xmlTrasaccion.SelectSingleNode("//TRX[@TRX='" & sTRXdefault.Trim().ToUpper() & "']") Is Nothing Then
                                Throw New Exception("Error: No existe transaccion principal configurada en TrxsPPal")

                            End If

                            If xmlTrasaccion.SelectSingleNode("//TRX[@TRX='" & sTRXdefault.Trim().ToUpper() & "' and @IDTRX]") Is Nothing Then
                                Throw New Exception("Error: No existe IDTRX configurado en TrxsPPal")
                            End If

                            sValor = xmlTrasaccion.SelectSingleNode("//TRX[@TRX='" & sTRXdefault.Trim().ToUpper() & "']").Attributes.GetNamedItem("IDTRX").Value.Trim()

                            If sValor.Trim().Equals(String.Empty) Then
                                Throw New Exception("Error: IDTRX  es vacio en la configuracion de TrxsPPal")
                            End If

                            'consulta el Ctivo fondo para  la transaccion diario
                            idctivo = Me.get_CtivoFondo("0804", loCmd, -1).Split("-")(0)

                            xmlCrearTrasaccion = Me.crearTransaccionDiario(sValor, 0, prestamos.TDoc.Trim + "-" + prestamos.NDoc.Trim, prestamos.Descripcion, prestamos.IdPrestamo, String.Empty,
                                                                 String.Empty, loCmd, "P", "0", "0", "", "", "", "", "", "")

                            If xmlCrearTrasaccion.SelectSingleNode("//ERROR").InnerText <> "0" Then
                                Throw New Exception("Error creando transaccion en el diario")
                            End If

                            'Verifica que el documento este formado de manera correcta
                            If xmlCrearTrasaccion.SelectSingleNode("//TRANSACCION/@IdDiario") Is Nothing Then
                                Throw New Exception("Error al crear la transaccion")
                            End If
                            If xmlCrearTrasaccion.SelectSingleNode("//TRANSACCION/@CodCtivo") Is Nothing Then
                                Throw New Exception("Error al crear la transaccion")
                            End If
                            If xmlCrearTrasaccion.SelectSingleNode("//TRANSACCION/@Ctivo") Is Nothing Then
                                Throw New Exception("Error al crear la transaccion")
                            End If

                            l_IdDiario = xmlCrearTrasaccion.SelectSingleNode("//TRANSACCION/@IdDiario").InnerText
                            l_Accion = xmlCrearTrasaccion.SelectSingleNode("//TRANSACCION/@CodCtivo").InnerText
                            l_NCtivo = xmlCrearTrasaccion.SelectSingleNode("//TRANSACCION/@Ctivo").InnerText

                            Dim l_NCtivo0 As String
                            l_NCtivo0 = get_CtivoFondo("5008", loCmd, lError)
                            lIdCtivo0 = l_NCtivo0.Split("-")(0)
                            lIdCtivo = l_NCtivo0.Split("-")(1)

                            'actualizacion de salrdo de capital
                            loADetalle.addEValor(1, "5008", "0", "0", prestamos.PRSTMSSALDOS.Cpagadas, "CAMBIOCONDICIONES", l_IdDiario, prestamos.IdPrestamo, lIdCtivo, lIdCtivo0)


                            For Each ldNodo As Xml.XmlNode In xDocCondiciones.SelectNodes("CONDICIONES/CONDICION[@CAMBIO='1']")
                                loADetalle.addValor(ldNodo.Attributes("NOMBRE").Value(), "ACTUALIZACION", ldNodo.Attributes("VALORACTUAL").Value, ldNodo.Attributes("VALORINICIAL").Value(), ldNodo.Attributes("VALORACTUAL").Value, prestamos.IdPrestamo, prestamos.NDoc, prestamos.TDoc, 0, "")
                            Next

                            prestamos.oDetalle = loADetalle

                            If Not prestamos.oDetalle.isEmpty("ENCABEZADO") Then

                                xmlDocTrx = prestamos.oDetalle.getXMLEncabezado()

                                If Not xmlDocTrx.SelectSingleNode("ENCABEZADOS/ENCABEZADO").Attributes("IdEncabezado") Is Nothing Then
                                    dIdEncabezado = xmlDocTrx.SelectSingleNode("ENCABEZADOS/ENCABEZADO").Attributes("IdEncabezado").Value()
                                End If

                                EncabezadoPrstms_add(xmlDocTrx.OuterXml, prestamos.IdPrestamo, loCmd, lError)

                            End If

                            Dim sMensaje As String
                            If lError <> 0 Then
                                sMensaje = ""
                                Throw New Exception("Error al registrar el encabezado")

                            End If

                            xmlDocActualizacion = prestamos.oDetalle.getXMLActualizacion()


                            loCmd.Parameters.Clear()
                            loCmd.CommandType = CommandType.Text

                            sConsulta = " select SaldoCapital from PrstmsSaldos WITH(NOLOCK) where IdPrestamo ='" & Replace(prestamos.IdPrestamo, "'", "''") & "' "
                            dSaldoCapitalAJ = loGSQL.sql_SeleccionValor(sConsulta, loCmd, lError, sError)
                            If dSaldoCapitalAJ <> 0 Then
                                prestamos.PRSTMSSALDOS.SaldoCapital = dSaldoCapitalAJ
                            End If

                            prestamos.procesar("5008", l_IdDiario, loCmd, lError, True, True, "", "", Nothing, False)

                            xDocCondiciones.SelectSingleNode("CONDICIONES").Attributes("CAMBIO").Value = 0
                            prestamos.Condiciones = xDocCondiciones.OuterXml()


                            sConsulta = " UPDATE Prstms SET Condiciones ='" & Replace(xDocCondiciones.OuterXml(), "'", "''") & "'  WHERE  IdPrestamo='" & Replace(prestamos.IdPrestamo, "'", "''") & "'"
                            loGSQL.SQL_EjecutaSentencia(sConsulta, loCmd, lError, sError)

                        End If
                    End If

                Catch ex As Exception
                    If bCambioCondiciones Then Throw
                End Try

                loCmd.CommandType = CommandType.StoredProcedure
                loCmd.CommandText = "SP_UPDPRESTAMO"

                loParameter = loCmd.Parameters.Add("@IdLorrinix", SqlDbType.VarChar)
                loParameter.Value = gsIdLorrinix

                loParameter = loCmd.Parameters.Add("@NDoc", SqlDbType.VarChar)
                loParameter.Value = prestamos.NDoc

                loParameter = loCmd.Parameters.Add("@TDoc", SqlDbType.VarChar)
                loParameter.Value = prestamos.TDoc

                loParameter = loCmd.Parameters.Add("@IdPrestamo", SqlDbType.BigInt)
                loParameter.Value = prestamos.IdPrestamo

                loParameter = loCmd.Parameters.Add("@Descripcion", SqlDbType.VarChar)
                loParameter.Value = prestamos.Descripcion.TrimEnd

                loParameter = loCmd.Parameters.Add("@IdTipoPrestamo", SqlDbType.VarChar)
                loParameter.Value = prestamos.IdTipoPrestamo

                loParameter = loCmd.Parameters.Add("@PIncoporacion", SqlDbType.Decimal)
                loParameter.Value = prestamos.PIncorporacion

                loParameter = loCmd.Parameters.Add("@FechaCreacion", SqlDbType.Date)
                loParameter.Value = prestamos.FechaCreacion

                loParameter = loCmd.Parameters.Add("@FechaInicial", SqlDbType.Date)
                loParameter.Value = prestamos.FechaInicial

                loParameter = loCmd.Parameters.Add("@FechaDesembolso", SqlDbType.Date)
                loParameter.Value = prestamos.FechaDesembolso

                loParameter = loCmd.Parameters.Add("@CapitalSolicitado", SqlDbType.Decimal)
                loParameter.Value = prestamos.CapitalSolicitado

                loParameter = loCmd.Parameters.Add("@CapitalInicial", SqlDbType.Decimal)
                loParameter.Value = prestamos.CapitalInicial

                loParameter = loCmd.Parameters.Add("@Interes", SqlDbType.Decimal)
                loParameter.Value = prestamos.Interes

                loParameter = loCmd.Parameters.Add("@Plazo", SqlDbType.Int)
                loParameter.Value = prestamos.Plazo

                loParameter = loCmd.Parameters.Add("@ValorCuotaCorriente", SqlDbType.Decimal)
                loParameter.Value = prestamos.ValorCuotaCorriente

                loParameter = loCmd.Parameters.Add("@ValorCuotaTotal", SqlDbType.Decimal)
                loParameter.Value = prestamos.ValorCuotaTotal

                loParameter = loCmd.Parameters.Add("@IdEstado", SqlDbType.VarChar)
                loParameter.Value = prestamos.IdEstado

                loParameter = loCmd.Parameters.Add("@Solidarios", SqlDbType.Text)
                loParameter.Value = prestamos.Solidarios

                loParameter = loCmd.Parameters.Add("@Producto", SqlDbType.Text)
                loParameter.Value = prestamos.Producto

                loParameter = loCmd.Parameters.Add("@Ctivo", SqlDbType.Decimal)
                loParameter.Value = prestamos.Ctivo

                loParameter = loCmd.Parameters.Add("@TDocEmpresa", SqlDbType.VarChar)
                loParameter.Value = prestamos.TDocEmpresa

                loParameter = loCmd.Parameters.Add("@NDocEmpresa", SqlDbType.VarChar)
                loParameter.Value = prestamos.NDocEmpresa

                loParameter = loCmd.Parameters.Add("@Linea", SqlDbType.VarChar)
                loParameter.Value = ""

                loParameter = loCmd.Parameters.Add("@CExtras", SqlDbType.Text)
                loParameter.Value = "<RESPUESTA />"

                loParameter = loCmd.Parameters.Add("@Empresa", SqlDbType.VarChar)
                If prestamos.Empresa Is Nothing Then
                    loParameter.Value = ""
                Else
                    loParameter.Value = prestamos.Empresa
                End If

                loParameter = loCmd.Parameters.Add("@Asociado1", SqlDbType.VarChar)
                If prestamos.Asociado1 Is Nothing Then
                    loParameter.Value = ""
                Else
                    loParameter.Value = prestamos.Asociado1
                End If

                loParameter = loCmd.Parameters.Add("@Asociado2", SqlDbType.VarChar)
                If prestamos.Asociado2 Is Nothing Then
                    loParameter.Value = ""
                Else
                    loParameter.Value = prestamos.Asociado2
                End If

                loParameter = loCmd.Parameters.Add("@Asociado3", SqlDbType.VarChar)
                If prestamos.Asociado3 Is Nothing Then
                    loParameter.Value = ""
                Else
                    loParameter.Value = prestamos.Asociado3
                End If

                loParameter = loCmd.Parameters.Add("@TDocPagaduria", SqlDbType.VarChar)
                If prestamos.TDocPagaduria Is Nothing Then
                    loParameter.Value = ""
                Else
                    loParameter.Value = prestamos.TDocPagaduria
                End If

                loParameter = loCmd.Parameters.Add("@NDocPagaduria", SqlDbType.VarChar)
                If prestamos.NDocPagaduria Is Nothing Then
                    loParameter.Value = ""
                Else
                    loParameter.Value = prestamos.NDocPagaduria
                End If

                loParameter = loCmd.Parameters.Add("@TDocFondeador", SqlDbType.VarChar)
                If prestamos.TDocFondeador Is Nothing Then
                    loParameter.Value = ""
                Else
                    loParameter.Value = prestamos.TDocFondeador
                End If

                loParameter = loCmd.Parameters.Add("@NDocForndedador", SqlDbType.VarChar)
                If prestamos.NDocFondeador Is Nothing Then
                    loParameter.Value = ""
                Else
                    loParameter.Value = prestamos.NDocFondeador
                End If

                loParameter = loCmd.Parameters.Add("@Solicitud", SqlDbType.VarChar)
                If prestamos.Solicitud Is Nothing Then
                    loParameter.Value = ""
                Else
                    loParameter.Value = prestamos.Solicitud
                End If

                loParameter = loCmd.Parameters.Add("@SubEstado", SqlDbType.VarChar)
                If prestamos.SubEstadoPR Is Nothing Then
                    loParameter.Value = ""
                Else
                    loParameter.Value = prestamos.SubEstadoPR
                End If


                loParameter = loCmd.Parameters.Add("@PGCodigo", SqlDbType.VarChar)
                If prestamos.PGCodigo Is Nothing Then
                    loParameter.Value = ""
                Else
                    loParameter.Value = prestamos.PGCodigo
                End If

                loParameter = loCmd.Parameters.Add("@OFCodigo", SqlDbType.Decimal)
                loParameter.Value = prestamos.OFCodigo

                loParameter.Value = prestamos.OFCodigo

                loParameter = loCmd.Parameters.Add("@KAsociada", SqlDbType.VarChar)
                If prestamos.KAsociada Is Nothing Then
                    loParameter.Value = ""
                Else
                    loParameter.Value = prestamos.KAsociada
                End If

                loParameter = loCmd.Parameters.Add("@Comercial", SqlDbType.VarChar)
                If prestamos.Comercial Is Nothing Then
                    loParameter.Value = ""
                Else
                    loParameter.Value = prestamos.Comercial
                End If

                loParameter = loCmd.Parameters.Add("@Parametros", SqlDbType.Text)
                loParameter.Value = prestamos.Parametros
                If prestamos.Parametros Is Nothing Then
                    loParameter.Value = ""
                Else
                    loParameter.Value = prestamos.Parametros
                End If

                loParameter = loCmd.Parameters.Add("@DiasIncorporacion", SqlDbType.Int)
                If prestamos.DiasIncorporacion <= 0 Then
                    loParameter.Value = 0
                Else
                    loParameter.Value = prestamos.DiasIncorporacion
                End If

                loParameter = loCmd.Parameters.Add("@MetodoIncorporacion", SqlDbType.Text)
                loParameter.Value = prestamos.MetodoIncorporacion

                loParameter = loCmd.Parameters.Add("@IdProyectoVenta", SqlDbType.VarChar)
                loParameter.Value = prestamos.IdProyectoVenta

                loParameter = loCmd.Parameters.Add("@CodCtivoCompra", SqlDbType.Decimal)
                If prestamos.CodCtivoCompra Is Nothing Then
                    loParameter.Value = 0
                Else
                    loParameter.Value = prestamos.CodCtivoCompra
                End If

                loParameter = loCmd.Parameters.Add("@CtivoCompra", SqlDbType.VarChar)
                If prestamos.CtivoCompra Is Nothing Then
                    loParameter.Value = ""
                Else
                    loParameter.Value = prestamos.CtivoCompra
                End If

                loParameter = loCmd.Parameters.Add("@IdCuentaOrden", SqlDbType.Decimal)
                If prestamos.IdCuentaOrden Is Nothing Then
                    loParameter.Value = 0
                Else
                    loParameter.Value = prestamos.IdCuentaOrden
                End If

                loParameter = loCmd.Parameters.Add("@FDMetodologiaPagoFond", SqlDbType.Int)
                loParameter.Value = prestamos.MetodologiaPagoFond

                loParameter = loCmd.Parameters.Add("@FDCuentaRecaudoFond", SqlDbType.VarChar)
                loParameter.Value = prestamos.CuentaRecaudoFond

                loParameter = loCmd.Parameters.Add("@SaldoDesembolsado", SqlDbType.VarChar)
                loParameter.Value = prestamos.SaldoDesembolsado

                sRespuesta = loGSQL.sql_EjecutarProcedimientoXTransaccion(loCmd, lError, sError)

                If lError = 0 Then
                'SE ACTUALIZAN LOS CARGOS, SE BORRAN LOS EXISTENTES Y SE AGREGAN LOS QUE VAN
                If prestamos.PrestamosCargos.Count > 0 Then

                    Dim sConsultaCargos As String
                    sConsultaCargos = "DELETE FROM PrestamosCargos where IdPrestamo ='" & Replace(prestamos.IdPrestamo, "'", "''") & "'"
                    sRespuesta = loGSQL.SQL_EjecutaSentencia(sConsultaCargos, loCmd, lError, sError)

                    If lError = 0 OrElse (lError = -707070707) Then

                        'AGREGAR VOLVER AGREGAR LOS CARGOS
                        Dim cargos As PrisaDex.PrestamosCargos
                        For Each cargos In prestamos.PrestamosCargos
                            Dim p_xmlDocRespuesta As Xml.XmlDocument
                            p_xmlDocRespuesta = New Xml.XmlDocument()

                            Dim sLoadXML As String = "<RESPUESTA>" + prestamos.getXMLPrstmsIntervalo(cargos) + "</RESPUESTA>"
                            p_xmlDocRespuesta.LoadXml(sLoadXML)

                            prestamosCargos_add((cargos.IdPrestamo), (cargos.TipoCargo), (cargos.Nombre), (cargos.Valor), (cargos.FinIncluido), (cargos.Metodo), (cargos.Cuenta), cargos.ValorCargo, loCmd, lError, p_xmlDocRespuesta)
                        Next

                        registrarAdicionales(loCmd, lError, sError, prestamos.ADDinamicos, prestamos.Solicitud, prestamos.IdPrestamo, prestamos.Producto)
                        loCmd.Transaction.Commit()
                        loGSQL.closeConnection()
                        RtaXML.LoadXml("<RESPUESTA><ERROR>0</ERROR></RESPUESTA>")
                    Else
                        loCmd.Transaction.Rollback()
                        loGSQL.closeConnection()
                        RtaXML.LoadXml("<RESPUESTA><ERROR>10004</ERROR><DESCRIPCION>" & lError & sError & "</DESCRIPCION></RESPUESTA>")
                    End If

                Else
                    'FIN SE ACTUALIZAN LOS CARGOS
                    loCmd.Transaction.Commit()
                    loGSQL.closeConnection()
                    RtaXML.LoadXml("<RESPUESTA><ERROR>0</ERROR></RESPUESTA>")
                End If
                Else
                    loCmd.Transaction.Rollback()
                    loGSQL.closeConnection()
                    RtaXML.LoadXml("<RESPUESTA><ERROR>10004</ERROR><DESCRIPCION>" & lError & sError & "</DESCRIPCION></RESPUESTA>")

                End If
            Catch ex As Exception
                If loCmd.Transaction IsNot Nothing AndAlso loCmd.Transaction.Connection IsNot Nothing Then
                    loCmd.Transaction.Rollback()
                End If
                loGSQL.closeConnection()
                RtaXML.LoadXml("<RESPUESTA><ERROR>10004</ERROR><DESCRIPCION>" & lError & System.Security.SecurityElement.Escape(ex.Message) & "</DESCRIPCION></RESPUESTA>")
            End Try

            Return RtaXML

    End Function

    Public Function prestamosDetalle_add(ByVal sNombre As String, ByVal sAccion As String, ByVal sValor As String, ByVal sValorA As String, ByVal sNoCuota As String, ByVal sFechaPago As String, ByVal sIdPrestamo As String, ByVal IIdtrx As String, ByVal iIdDiario As String, ByVal oCmdEjecutar As SqlCommand, ByRef lError As Long) As Xml.XmlDocument

        Dim lDebito As Double
        Dim lCredito As Double
        Dim sValors As String
        Dim sValorAs As String
        Dim RtaXML As New Xml.XmlDocument
        Dim XMLDoc As New Xml.XmlDocument
        Dim loGSQL As New GSQL(gsConexion)
        Dim lGlobales As Globales = Globales.GetInstance()
        Dim loParameter As New SqlClient.SqlParameter
        Dim sError As String

        Select Case sAccion.ToUpper
            Case "DB"
                lDebito = sValor
                lCredito = 0
                sValors = Nothing
                sValorAs = Nothing
            Case "CR"
                lDebito = 0
                lCredito = sValor
                sValors = Nothing
                sValorAs = Nothing
            Case "ACTUALIZACION"
                lDebito = 0
                lCredito = 0
                sValors = sValor
                sValorAs = sValorA
        End Select

        Dim sConsulta As String
        sConsulta = "INSERT INTO PrstmsDetalle ( IdLorrinix, IdPrestamo, Nombre, Debito , Credito , Estado , EAnterior , IdTRX,NoCuota,IDDiario) values ("

        sConsulta &= "'" & gsIdLorrinix & "',"
        sConsulta &= "'" & Replace(sIdPrestamo, "'", "''") & "',"
        sConsulta &= "'" & Replace(sNombre, "'", "''") & "',"
        sConsulta &= "" & lDebito.ToString(System.Globalization.CultureInfo.InvariantCulture) & ","
        sConsulta &= "" & lCredito.ToString(System.Globalization.CultureInfo.InvariantCulture) & ","
        sConsulta &= "'" & Replace(sValors, "'", "''") & "',"
        sConsulta &= "'" & Replace(sValorAs, "'", "''") & "',"
        sConsulta &= "'" & Replace(IIdtrx, "'", "''") & "',"
        sConsulta &= "'" & Replace(sNoCuota, "'", "''") & "',"
        sConsulta &= "'" & Replace(iIdDiario, "'", "''") & "')"

        If loGSQL.SQL_EjecutaSentencia(sConsulta, oCmdEjecutar, lError, sError) = True Then
            RtaXML.LoadXml("<RESPUESTA><ERROR>" & "0" & "</ERROR></RESPUESTA>")
            Return RtaXML
        Else
            Return lGlobales.ArmarRtaError("10003", lError & sError)
        End If

    End Function

#End Region

#End Region

End Class
