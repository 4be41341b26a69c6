' Migrates sale loans from a stored XML document into the loan module, one VENTA element at a
' time, and reports the result as a RESPUESTA document with ERROR 0 on success or 10004 on
' failure. For each sale whose client has no loan yet, it works out the charge and administrative
' strings, creates a sale project when the sale names a funder, builds a PRESTAMO header by string
' concatenation, and saves it through a PRSTSM object on a shared SQL transaction. What happens
' next depends on Idkatios: ALTA keeps one transaction across all loans, FYN adds variable
' amortization, a disbursement and a DSMB process step, and any other value commits each loan and
' then disburses it or loads the sale detail. Attribute values are escaped by textoXmlMigracion
' before they enter the header XML.
Imports ElraZo
Imports System.Data.SqlClient
Imports System.Xml

Partial Public Class FRNKatios

#Region "Ultima Migración"
    ''' <summary>
    ''' Migración de préstamos de ventas a partir del XML de migración
    ''' </summary>
    Public Function prestamo_AddVentaMGRV2(xMigracion As String, sTDocUsuarioActivo As String, sNDocUsuarioActivo As String, sUrlStorage As String) As XmlDocument
        ' Error code filled by crearTransaccion, prestamos_add and cargarPrestamo. It is declared
        ' at function scope so the outer Catch can put it, with TransaccionErrDesc, into the 10004
        ' description.
        Dim TransaccionErr As Long
        ' Single command whose transaction is shared by every loan in the run. It is created
        ' lazily inside the PRESTAMO loop, committed per loan or at the end, and rolled back by
        ' the outer Catch.
        Dim Transaccion As SqlClient.SqlCommand
        Dim TransaccionErrDesc As String
        Dim saltEnc As String
        culture()
        Dim xmlResultado As New XmlDocument
        Dim xmlRespuesta As New XmlDocument
        Dim db As New GSQL(gsConexion)
        Dim Traza As Globales = Globales.GetInstance()
        Dim Migracion As New XmlDocument
        Dim xdParam As New SqlParameter
        Dim lCargos As New List(Of PrisaDex.PrestamosCargos)
        Dim Salida As String
        Dim DesmBolso As String
        Dim TxApl As String
        Dim sRta As String
        Dim NomFondeador As String
        Dim iTxAsociada As Integer = 0
        Dim sTemp As String = String.Empty
        Dim Cargos As String
        Dim Admin As String
        Dim aXMLEquival As AdminXml
        Dim xAplParam As Integer

        ' Any exception that reaches this level rolls back whatever is still uncommitted on
        ' Transaccion and ends the whole migration with a 10004 response.
        Try
            ' The migration XML is fetched from storage by the key xMigracion; when it is not
            ' there, the thrown exception becomes a 10004 response in the outer Catch.
            If aoStorage.existeFisico(xMigracion, saltEnc) Then
                Migracion = aoStorage.getXML(xMigracion, saltEnc)
            Else
                Throw New Exception("No existe XML")
            End If
            Dim DPrestamos As New XmlDocument
            Dim xmlSalida As New XmlDocument
            Dim xbPROP As New XmlDocument
            Dim TraerFondoJ As New PrisaDex.Fondeador
            Dim sTDocBase As String = String.Empty
            Dim sNDocBase As String = String.Empty
            Dim sCategoriasFondo As New XmlDocument
            Dim sTPersonasPN As String
            Dim oWr As New IO.StringWriter
            Dim xTDoc As New XmlDocument
            Dim CreaMixtaRequest As New XmlDocument
            Dim CreaMixtaPaq As String = String.Empty
            Dim CreaMixtaPaqTemp As String = String.Empty
            Dim CreaMixtaResp As New XmlDocument
            Dim usuariofondo As String = ""
            Dim NPrestamo As New PRSTSM
            Dim EquivDataPrestamo As New XmlDocument
            Dim NuevoAttrib As XmlAttribute
            Dim ValidServ As Boolean
            Dim TieneReventa As Boolean
            Dim Fianza As Double = 0.0
            Dim Seguro As Double = 0.0
            Trace.we7Trace.GetInstance.escribir(1, "Inicio Migración Ventas ", "Migracion Prestamos" & Idkatios)

            ' Reads two company flags from the Katios row for Idkatios and converts each with
            ' CBool. If either query throws, both fall back to their defaults, so a successful
            ' first read is also replaced with True when the second read fails.
            Try
                TieneReventa = True
                ValidServ = False
                Dim TR_Param As String = "SELECT VParciales FROM Katios WHERE IDKATIOS='" & Idkatios & "'"
                TieneReventa = CBool(ejecutarQueryGenerico(TR_Param, "2", "0"))
                TR_Param = "SELECT MProyectos FROM Katios WHERE IDKATIOS='" & Idkatios & "'"
                ValidServ = CBool(ejecutarQueryGenerico(TR_Param, "2", "0"))

            Catch ex As Exception
                TieneReventa = True
                ValidServ = False
            End Try

            ' Builds the PARAMETROS block passed to cargarPrestamo; ACTUALIZA is FALSE on every
            ' path. With TieneReventa True and ValidServ False it yields
            ' <PARAMETROS><VPARCIALES>TRUE</VPARCIALES><MPROYECTOS>FALSE</MPROYECTOS><ACTUALIZA>FALSE</ACTUALIZA></PARAMETROS>.
            sTPersonasPN = "<PARAMETROS>"
            If TieneReventa = True Then
                sTPersonasPN = sTPersonasPN & "<VPARCIALES>TRUE</VPARCIALES>"
            Else
                sTPersonasPN = sTPersonasPN & "<VPARCIALES>FALSE</VPARCIALES>"
            End If
            If ValidServ = True Then
                sTPersonasPN = sTPersonasPN & "<MPROYECTOS>TRUE</MPROYECTOS>"
            Else
                sTPersonasPN = sTPersonasPN & "<MPROYECTOS>FALSE</MPROYECTOS>"
            End If
            sTPersonasPN = sTPersonasPN & "<ACTUALIZA>FALSE</ACTUALIZA>"
            sTPersonasPN = sTPersonasPN & "</PARAMETROS>"
            ' Each VENTA must have a PRESTAMO child with Ctivo and Producto attributes; if one is
            ' missing, the null access throws and the outer Catch stops the whole run, not just
            ' this sale.
            For Each xmlNodo As XmlNode In Migracion.SelectNodes("/VENTAS/VENTA")
                Dim DocCliente As String = ""
                Dim iQuery As Integer
                Dim NProducto As New PrisaDex.ProyVentas
                Dim Existe As Boolean = False
                DocCliente = xmlNodo.SelectSingleNode("PRESTAMO").Attributes.GetNamedItem("Ctivo").Value
                Dim xmlprestamo As New XmlDocument
                Try
                    ' The client is looked up with the "C-" prefix on the Ctivo value. A lookup
                    ' that throws counts as "no loan", so the sale is migrated. When the client
                    ' already has a loan, the whole VENTA is skipped, including its sale project.
                    xmlprestamo = get_PrestamoxPersona(gsIdKatios, "C-" & DocCliente)

                    ' At least one Prstms node under RESPUESTA marks the client as already
                    ' migrated.
                    If xmlprestamo.SelectNodes("/RESPUESTA/Prstms") IsNot Nothing AndAlso xmlprestamo.SelectNodes("/RESPUESTA/Prstms").Count > 0 Then
                        Existe = True
                        Trace.we7Trace.GetInstance.escribir(1, "Ya Creada", "Prestamo ya creado" & DocCliente)
                    End If
                Catch ex As Exception
                    Existe = False
                End Try

                ' Seguro and Fianza are declared outside the sale loop and are reset for
                ' each sale, then overwritten only when the attribute is numeric. A sale
                ' without them passes 0 to getCargos.
                Seguro = 0.0
                Fianza = 0.0
                If xmlNodo.SelectSingleNode("PRESTAMO/@SEGUROVEHICULO") IsNot Nothing AndAlso IsNumeric(xmlNodo.SelectSingleNode("PRESTAMO/@SEGUROVEHICULO").InnerText) Then
                    Seguro = CDbl(xmlNodo.SelectSingleNode("PRESTAMO/@SEGUROVEHICULO").InnerText)
                End If
                If xmlNodo.SelectSingleNode("PRESTAMO/@FIANZA") IsNot Nothing AndAlso IsNumeric(xmlNodo.SelectSingleNode("PRESTAMO/@FIANZA").InnerText) Then
                    Fianza = CDbl(xmlNodo.SelectSingleNode("PRESTAMO/@FIANZA").InnerText)
                End If

                If Not Existe Then
                    ' Cargos and Admin are computed once per sale from the first PRESTAMO's
                    ' Producto, and the same strings are reused for every PRESTAMO inside that
                    ' VENTA.
                    Cargos = getCargos(xmlNodo.SelectSingleNode("PRESTAMO").Attributes.GetNamedItem("Producto").Value, "Cuota", "Cuotas/Cuota", Seguro, Fianza)
                    Admin = getCargos(xmlNodo.SelectSingleNode("PRESTAMO").Attributes.GetNamedItem("Producto").Value, "Administrativos", "Adms/Adm", Seguro, Fianza)

                    ' A sale project is created only when the VENTA carries a non-empty
                    ' NDocFondeador. Its result NProducto is later handed to cargarPrestamo,
                    ' modificarVenta and procesarVenta.
                    If xmlNodo.Attributes.GetNamedItem("NDocFondeador") IsNot Nothing AndAlso xmlNodo.Attributes.GetNamedItem("NDocFondeador").InnerText <> "" Then
                        NProducto = addProyVenta(xmlNodo.OuterXml)
                        ' When addProyVenta returns Nothing, the run returns 10004 at once, except
                        ' for ALTA, which goes on with NProducto left as Nothing.
                        If NProducto Is Nothing Then
                            Trace.we7Trace.GetInstance.escribir(1, "Error al crear el proyecto de venta ", "Migracion Prestamos" & Idkatios)
                            xmlResultado = New XmlDocument
                            xmlResultado.LoadXml("<RESPUESTA><ERROR>10004</ERROR><DESCRIPCION>Error al crear el proyecto de venta</DESCRIPCION></RESPUESTA>")
                            If Idkatios.ToUpper() <> "ALTA" Then
                                Return xmlResultado
                            End If
                        Else
                            Trace.we7Trace.GetInstance.escribir(1, "Creación del Proyecto de Venta =" & NProducto.Ctivo, "Migracion Prestamos" & Idkatios)
                        End If
                    End If

                    For Each xmlNodoPrestamo As XmlNode In xmlNodo.SelectNodes("PRESTAMO")
                        ' Keeps using the current command while it still carries a transaction.
                        ' When there is no command yet, or it no longer reports one (as after a
                        ' commit in the non-ALTA branch), any open connection is closed and a
                        ' fresh transaction is opened for this loan.
                        If Transaccion Is Nothing OrElse Transaccion.Transaction Is Nothing Then
                            If Not Transaccion Is Nothing AndAlso Transaccion.Connection.State = ConnectionState.Open Then
                                Transaccion.Connection.Close()
                            End If
                            Transaccion = db.crearTransaccion(TransaccionErr, TransaccionErrDesc)
                        End If

                        ' FREP and FechaCreacion take the current time, not a value from the
                        ' migration file.
                        sTemp = "<PRESTAMO><ENCABEZADO>"
                        sTemp = sTemp & "<Site>" & gsURLBase & "/</Site>"
                        sTemp = sTemp & "<Carpeta>" & gsIdKatios & "</Carpeta>"
                        sTemp = sTemp & "<FREP>" & Format(Now, "yyyy/MM/dd HH:mmm:ss") & "</FREP>"
                        sTemp = sTemp & "<Producto>" & textoXmlMigracion(xmlNodoPrestamo.Attributes.GetNamedItem("Producto").Value) & "</Producto>"
                        sTemp = sTemp & "<Ctivo>" & textoXmlMigracion(xmlNodoPrestamo.Attributes.GetNamedItem("Ctivo").Value) & "</Ctivo>"
                        ' The header always sends IdPrestamo as 0; every step after prestamos_add
                        ' reads NPrestamo.IdPrestamo instead.
                        sTemp = sTemp & "<IdPrestamo>0</IdPrestamo>"
                        sTemp = sTemp & "<CapitalSolicitado>" & textoXmlMigracion(xmlNodoPrestamo.Attributes.GetNamedItem("Valor").Value) & "</CapitalSolicitado>"
                        sTemp = sTemp & "<IdEstado>CREADO</IdEstado>"
                        sTemp = sTemp & "<FechaCreacion>" & Format(Now, "yyyy/MM/dd") & "</FechaCreacion>"
                        ' A PRESTAMO without a Tipo attribute is created as PFIJA.
                        If Not xmlNodoPrestamo.Attributes.GetNamedItem("Tipo") Is Nothing Then
                            sTemp = sTemp & "<Tipo>" & textoXmlMigracion(xmlNodoPrestamo.Attributes.GetNamedItem("Tipo").Value) & "</Tipo>"
                        Else
                            sTemp = sTemp & "<Tipo>PFIJA</Tipo>"
                        End If

                        ' TDoc and NDoc are required; a missing attribute throws on .Value and
                        ' ends the run through the outer Catch.
                        sTDocBase = xmlNodoPrestamo.Attributes.GetNamedItem("TDoc").Value
                        sNDocBase = xmlNodoPrestamo.Attributes.GetNamedItem("NDoc").Value

                        Dim xmlDProducto As New XmlDocument

                        ' The debtor name is looked up by "TDoc-NDoc", upper-cased, and stripped
                        ' of apostrophes, so ab'c becomes ABC.
                        Dim NombreTercero As String = empresa_getNombrePersona(sTDocBase & "-" & sNDocBase, gsIdKatios).ToUpper
                        NombreTercero = NombreTercero.Replace("'", "")

                        xmlDProducto = empresa_DProductosxFondo(xmlNodoPrestamo.Attributes.GetNamedItem("Producto").Value)
                        ' Takes IdSiglaPrd from the product's first row; a product with no row
                        ' throws here and ends the run.
                        Dim SiglaPrducto As String = xmlDProducto.SelectSingleNode("/RESPUESTA/row/@IdSiglaPrd").InnerText

                        ' For "Vehiculos Publicos" the description is "<Ctivo> TX <name>"; for
                        ' other products it is "<Ctivo> <sigla> <name>". For example, Ctivo 15,
                        ' sigla VH and name NOMBRE give "15 VH NOMBRE".
                        If xmlNodoPrestamo.Attributes.GetNamedItem("Producto").Value = "Vehiculos Publicos" Then
                            sTemp = sTemp & "<Descripcion>" & textoXmlMigracion(xmlNodoPrestamo.Attributes.GetNamedItem("Ctivo").Value & " TX " & NombreTercero) & "</Descripcion>"
                        Else
                            sTemp = sTemp & "<Descripcion>" & textoXmlMigracion(xmlNodoPrestamo.Attributes.GetNamedItem("Ctivo").Value & " " & SiglaPrducto & " " & NombreTercero) & "</Descripcion>"
                        End If
                        Try
                            If Not sTDocBase Is Nothing Then
                                sTemp = sTemp & "<DEUDOR>"
                                ' Document type 3 gets only TDoc and NDoc in DEUDOR. Any other
                                ' numeric type also gets Nombre, Documento and DocTipo.
                                If CDbl(sTDocBase) <> 3 Then
                                    Try
                                        Try
                                            sTemp = sTemp & "<TDoc>" & textoXmlMigracion(sTDocBase) & "</TDoc>"
                                            sTemp = sTemp & "<NDoc>" & textoXmlMigracion(sNDocBase) & "</NDoc>"
                                            sTemp = sTemp & "<Nombre>" & textoXmlMigracion(NombreTercero) & "</Nombre>"
                                            sTemp = sTemp & "<Documento>" & textoXmlMigracion(sNDocBase) & "</Documento>"
                                            sTemp = sTemp & "<DocTipo>" & textoXmlMigracion(sTDocBase) & "</DocTipo>"
                                        Catch ex As Exception
                                        End Try
                                    Catch ex As Exception
                                        sTemp = sTemp & "<TDoc>" & textoXmlMigracion(sTDocBase) & "</TDoc>"
                                        sTemp = sTemp & "<NDoc>" & textoXmlMigracion(sNDocBase) & "</NDoc>"
                                    End Try
                                Else
                                    Try
                                        sTemp = sTemp & "<TDoc>" & textoXmlMigracion(sTDocBase) & "</TDoc>"
                                        sTemp = sTemp & "<NDoc>" & textoXmlMigracion(sNDocBase) & "</NDoc>"
                                    Catch ex As Exception
                                        sTemp = sTemp & "<TDoc>" & textoXmlMigracion(sTDocBase) & "</TDoc>"
                                        sTemp = sTemp & "<NDoc>" & textoXmlMigracion(sNDocBase) & "</NDoc>"
                                    End Try
                                End If

                                sTemp = sTemp & "</DEUDOR>"
                            End If
                        Catch ex As Exception
                        End Try

                        ' Plazo, Interes and Valor are required. Interes passes through CDec and
                        ' is written back as text, so its decimal separator follows the current
                        ' culture.
                        sTemp = sTemp & "<Plazo>" & textoXmlMigracion(xmlNodoPrestamo.Attributes.GetNamedItem("Plazo").Value) & "</Plazo>"
                        sTemp = sTemp & "<Intereses>" & CDec(xmlNodoPrestamo.Attributes.GetNamedItem("Interes").Value) & "</Intereses>"
                        sTemp = sTemp & "<Valor>" & textoXmlMigracion(xmlNodoPrestamo.Attributes.GetNamedItem("Valor").Value) & "</Valor>"
                        sTemp = sTemp & "</ENCABEZADO> <ADICIONALESGRUPO><ADICIONALES/></ADICIONALESGRUPO></PRESTAMO>"
                        NPrestamo = New PRSTSM(gsIdKatios, sTDocUsuarioActivo, sNDocUsuarioActivo, sUrlStorage, sTemp, True, True, Cargos, Admin, "", Nothing, False, "")
                        NPrestamo.CrearCuenta = 1
                        xmlSalida = New XmlDocument
                        ' Both variables are new XmlDocument instances. The empty CATEGORIAS
                        ' document is sent with each process call, and xmlRtasProcesos collects
                        ' their responses.
                        Dim xmlRelacionCats, xmlRtasProcesos As New XmlDocument
                        xmlRelacionCats.LoadXml("<CATEGORIAS></CATEGORIAS>")

                        ' Each optional attribute is copied onto NPrestamo only when present;
                        ' absent ones keep whatever value PRSTSM built from the header XML.
                        If Not xmlNodoPrestamo.SelectSingleNode("@DiasIncorporacion") Is Nothing Then
                            NPrestamo.DiasIncorporacion = xmlNodoPrestamo.SelectSingleNode("@DiasIncorporacion").InnerText
                        End If
                        If Not xmlNodoPrestamo.SelectSingleNode("@FechaInicio") Is Nothing Then

                            NPrestamo.FechaInicial = CDate(xmlNodoPrestamo.SelectSingleNode("@FechaInicio").InnerText)
                        End If

                        If Not xmlNodoPrestamo.SelectSingleNode("@Comercial") Is Nothing Then
                            NPrestamo.Comercial = xmlNodoPrestamo.SelectSingleNode("@Comercial").InnerText
                        End If
                        If Not xmlNodoPrestamo.SelectSingleNode("@Oficina") Is Nothing Then
                            NPrestamo.OFCodigo = xmlNodoPrestamo.SelectSingleNode("@Oficina").InnerText
                        End If
                        If Not xmlNodoPrestamo.SelectSingleNode("@CPagadas") Is Nothing Then
                            NPrestamo.PRSTMSSALDOS.Cpagadas = xmlNodoPrestamo.SelectSingleNode("@CPagadas").InnerText
                        End If
                        If Not xmlNodoPrestamo.SelectSingleNode("@CPagadasF") Is Nothing Then
                            NPrestamo.PRSTMSSALDOS.CPagadasF = xmlNodoPrestamo.SelectSingleNode("@CPagadasF").InnerText
                        End If
                        If Not xmlNodoPrestamo.SelectSingleNode("@SaldoCapital") Is Nothing Then
                            NPrestamo.PRSTMSSALDOS.SaldoCapital = xmlNodoPrestamo.SelectSingleNode("@SaldoCapital").InnerText
                        End If
                        If Not xmlNodoPrestamo.SelectSingleNode("@SaldoCapitalF") Is Nothing Then
                            NPrestamo.PRSTMSSALDOS.SKFondeador = xmlNodoPrestamo.SelectSingleNode("@SaldoCapitalF").InnerText
                        End If

                        If Not xmlNodoPrestamo.SelectSingleNode("@Solicitud") Is Nothing Then
                            NPrestamo.Solicitud = xmlNodoPrestamo.SelectSingleNode("@Solicitud").InnerText
                        End If

                        If Not xmlNodoPrestamo.SelectSingleNode("@IdEstado") Is Nothing Then
                            NPrestamo.IdEstado = xmlNodoPrestamo.SelectSingleNode("@IdEstado").InnerText
                        End If

                        ' The disbursement date is the start date moved back by DiasIncorporacion
                        ' days. A start on the 20th with 5 incorporation days gives the 15th.
                        NPrestamo.FechaDesembolso = NPrestamo.FechaInicial.AddDays(NPrestamo.DiasIncorporacion * -1)

                        Dim sSolidarios As String = ""

                        ' Lists the borrower as the Titular in SOLIDARIOS. Any failure here is
                        ' ignored, and the loan is saved without Solidarios.
                        Try
                            'Creacion de Solidario
                            Dim strFechaNac As String = ""
                            Dim iEdadSolidario As Integer = 0

                            strFechaNac = TraerColumnaPNGeneral(sTDocBase, sNDocBase, "PERFechaNacimiento")
                            ' Age is whole months divided by 12, assigned to an Integer, so VB
                            ' rounds half to even: 414 months gives 34.5, which becomes 34, and
                            ' 402 months gives 33.5, which becomes 34. A birth date that is not a
                            ' valid date leaves the age at 0.
                            If IsDate(strFechaNac) Then iEdadSolidario = DateDiff("m", CDate(strFechaNac), Now.Date()) / 12
                            sSolidarios = "<SOLIDARIOS><Row><TipoDoc>" & textoXmlMigracion(sTDocBase) & "</TipoDoc><Nombre>" & textoXmlMigracion(NombreTercero) & "</Nombre><Documento>" & textoXmlMigracion(sNDocBase) & "</Documento>"
                            sSolidarios = sSolidarios & "<IdUsuario>" & textoXmlMigracion(sNDocBase) & "</IdUsuario><Tipo>Titular</Tipo><CiuDocumento></CiuDocumento><Edad>" & iEdadSolidario & "</Edad></Row></SOLIDARIOS>"

                            NPrestamo.Solidarios = sSolidarios
                        Catch ex As Exception
                        End Try
                        ' The loan is added on the shared transaction. A non-zero error throws
                        ' into the outer Catch, which rolls back everything still uncommitted; for
                        ' ALTA that includes the loans of earlier sales.
                        xmlSalida = prestamos_add(NPrestamo, Transaccion, TransaccionErr, "", "P", "0")
                        If TransaccionErr <> 0 Then Throw New Exception("Error al crear el prestamo")

                        xmlRtasProcesos.LoadXml("<RESPUESTA></RESPUESTA>")
                        ' The TRAMITE process definition supplies the initial transition, the
                        ' DESTINO whose SORIGEN is empty. That node is read three times for TRX,
                        ' EstDestino and SubEstadoDes, and if it is missing the null access ends
                        ' the run.
                        xbPROP = empresa_ProcesosV2("TRAMITE")


                        caja_AdministrativoTramiteMGR(Idkatios, sTDocUsuarioActivo, sNDocUsuarioActivo, gsIPOrigen, Now(), NPrestamo.NDoc, NPrestamo.TDoc, "", xmlRelacionCats.OuterXml, 0, NPrestamo.IdPrestamo, Idkatios, "AEPR", 0, xbPROP.SelectSingleNode("RESPUESTA/PRO/ESTADO/SUBESTADO/DESTINO[@SORIGEN='']").Attributes.GetNamedItem("TRX").Value, "", NPrestamo.IdPrestamo, xbPROP.SelectSingleNode("RESPUESTA/PRO/ESTADO/SUBESTADO/DESTINO[@SORIGEN='']").Attributes.GetNamedItem("EstDestino").Value, xbPROP.SelectSingleNode("RESPUESTA/PRO/ESTADO/SUBESTADO/DESTINO[@SORIGEN='']").Attributes.GetNamedItem("SubEstadoDes").Value, xmlRtasProcesos, "", "")
                        NPrestamo.IdProyectoVenta = ""

                        ' The fund consecutive for "0801" must contain a dash. The part after the
                        ' first dash is parsed with CLng, so "X-00042" gives 42.
                        Dim CtivoFondoConectado As String = get_CtivoFondo("0801", Transaccion, TransaccionErr)
                        usuariofondo = CLng(CtivoFondoConectado.Split("-"c)(1))
                        ' For ALTA no commit happens here and no disbursement is recorded.
                        ' The transaction opened above stays open, and the check at the top of
                        ' the PRESTAMO loop carries it on to the next loan. It is committed
                        ' after the last sale.
                        If Idkatios.ToUpper() = "ALTA" Then

                        Else
                            ' For FYN the commit in this block is skipped and left to the FYN
                            ' block below. Any other company commits and closes here, so each loan
                            ' stands on its own before its disbursement or sale detail.
                            If TransaccionErr = 0 Then
                                If Idkatios.ToUpper() = "FYN" Then
                                Else
                                    Trace.we7Trace.GetInstance.escribir(1, "Creación exitosa del prestamo =" & NPrestamo.Descripcion.TrimEnd(), "Migracion Prestamos" & Idkatios)
                                    If Not Transaccion.Transaction Is Nothing Then
                                        Transaccion.Transaction.Commit()
                                    End If

                                    If Transaccion.Connection.State = ConnectionState.Open Then Transaccion.Connection.Close()

                                End If

                                ' FYN needs an AVARIABLES child on the PRESTAMO, or .OuterXml
                                ' throws. The variable amortization is written on the still-open
                                ' transaction and committed with the loan, and only then is the
                                ' disbursement recorded.
                                If Idkatios.ToUpper = "FYN" Then
                                    EquivDataPrestamo = getXMLVar(xmlNodoPrestamo.SelectSingleNode("AVARIABLES").OuterXml, NPrestamo.IdPrestamo)
                                    NPrestamo.addAmortizacionVar(EquivDataPrestamo.OuterXml, Transaccion, "PRESTAMO")
                                    If Not Transaccion.Transaction Is Nothing Then
                                        Transaccion.Transaction.Commit()
                                    End If
                                    Dim DPrestamoDesembolso As New XmlDocument
                                    Dim DPrestamos2 As New XmlDocument
                                    DPrestamoDesembolso = prestamos_Desembolso(TDocUsuarioActual, gsUsuarioActual, URLBase, NPrestamo.IdPrestamo, NPrestamo.CapitalSolicitado, Date.Now, "Desembolso" & NPrestamo.Nombre, "", "P", "0", "", True, Date.MinValue, "")
                                    Dim DProcesos As New XmlDocument
                                    Dim NProceso As New PrisaDex.PProyecto
                                    DProcesos = get_TprocesosxPrestamo(NPrestamo.IdPrestamo, "")
                                    DPrestamos2 = empresa_ProcesosV2("TRAMITE")
                                    ' The loan's current state and substate select the DESTINO
                                    ' with Accion DSMB. When no such transition exists, no process
                                    ' step is recorded and the loan stays disbursed without one.
                                    If Not DProcesos.SelectSingleNode("/RESPUESTA/TProcesos/@Estado") Is Nothing Then
                                        NProceso.EstadoPA = DProcesos.SelectSingleNode("/RESPUESTA/TProcesos/@Estado").InnerText
                                    End If
                                    If Not DProcesos.SelectSingleNode("/RESPUESTA/TProcesos/@SubEstado") Is Nothing Then
                                        NProceso.EstadoA = DProcesos.SelectSingleNode("/RESPUESTA/TProcesos/@SubEstado").InnerText
                                    End If
                                    Dim NodeDataEstructura As XmlNode
                                    If Not DPrestamos2.SelectSingleNode("/RESPUESTA/PRO/ESTADO[@EstOrigen = '" & NProceso.EstadoPA & "']/SUBESTADO[@SubEstadoOri = '" & NProceso.EstadoA & "']/DESTINO[@Accion = 'DSMB']") Is Nothing Then
                                        NodeDataEstructura = DPrestamos2.SelectSingleNode("/RESPUESTA/PRO/ESTADO[@EstOrigen = '" & NProceso.EstadoPA & "']/SUBESTADO[@SubEstadoOri = '" & NProceso.EstadoA & "']/DESTINO[@Accion = 'DSMB']")
                                        If Not NodeDataEstructura.Attributes("SubEstadoDes") Is Nothing Then
                                            NProceso.Estado = NodeDataEstructura.Attributes("SubEstadoDes").InnerText
                                        End If
                                        If Not NodeDataEstructura.Attributes("EstDestino") Is Nothing Then
                                            NProceso.EstadoP = NodeDataEstructura.Attributes("EstDestino").InnerText
                                        End If

                                        If Not NodeDataEstructura.Attributes("TRX") Is Nothing Then
                                            NProceso.TRX = NodeDataEstructura.Attributes("TRX").InnerText
                                        End If
                                        NProceso.IdSolicitud = NPrestamo.IdPrestamo
                                        caja_AdministrativoTramiteMGR(Idkatios, sTDocUsuarioActivo, sNDocUsuarioActivo, gsIPOrigen, Now(), NPrestamo.NDoc, NPrestamo.TDoc, "", xmlRelacionCats.OuterXml, 0, NPrestamo.IdPrestamo, Idkatios, "AEPR", 0, NProceso.TRX, "", NPrestamo.IdPrestamo, NProceso.EstadoP, NProceso.Estado, xmlRtasProcesos, NProceso.EstadoA, NProceso.EstadoPA)
                                    End If

                                    If Transaccion.Connection.State = ConnectionState.Open Then Transaccion.Connection.Close()

                                Else
                                End If
                            End If

                            ' Outside FYN, a sale with no funder is disbursed directly only when
                            ' IdEstado is ACTIVO. Because the header sends CREADO, this needs an
                            ' IdEstado attribute in the file.
                            If Idkatios.ToUpper <> "FYN" Then
                                If ((xmlNodo.Attributes.GetNamedItem("NDocFondeador") Is Nothing OrElse xmlNodo.Attributes.GetNamedItem("NDocFondeador").InnerText = "") And NPrestamo.IdEstado.ToUpper() = "ACTIVO") Then
                                    Dim DPrestamos2 As New XmlDocument
                                    DPrestamos2 = prestamos_Desembolso(TDocUsuarioActual, gsUsuarioActual, URLBase, NPrestamo.IdPrestamo, NPrestamo.CapitalSolicitado, Date.Now, "Desembolso" & NPrestamo.Nombre, "", "P", "0", "", True, Date.MinValue, "")
                                    Trace.we7Trace.GetInstance.escribir(1, "Desembolso exitoso =" & NPrestamo.Nombre, "Migracion Prestamos" & Idkatios)
                                ElseIf xmlNodo.Attributes.GetNamedItem("NDocFondeador") IsNot Nothing AndAlso xmlNodo.Attributes.GetNamedItem("NDocFondeador").InnerText <> "" Then
                                    ' A sale with a funder loads its detail through
                                    ' cargarPrestamo, which receives the whole VENTA, the sale
                                    ' project and the PARAMETROS block, and reports failure
                                    ' through TransaccionErr.
                                    cargarPrestamo(xmlNodo.OuterXml, NProducto, TransaccionErr, sTPersonasPN)

                                    'REVISAR EL NÚMERO DE CUOTAS DE MERCADO REVENTA
                                    If Not xmlNodo.Attributes.GetNamedItem("TieneReventa") Is Nothing AndAlso xmlNodo.Attributes.GetNamedItem("TieneReventa").InnerText = "1" AndAlso Not xmlNodo.Attributes.GetNamedItem("CantVendidas") Is Nothing Then
                                        modificarVenta(CInt(xmlNodo.Attributes.GetNamedItem("CantVendidas").InnerText), NProducto, CInt(xmlNodo.SelectSingleNode("PRESTAMO/@Plazo").InnerText))
                                    End If
                                    If TransaccionErr = 0 Then
                                        Trace.we7Trace.GetInstance.escribir(1, "Detalle Proyecto de venta exitoso =" & NPrestamo.Descripcion.TrimEnd(), "Migracion Prestamos" & Idkatios)
                                        'Procesamiento de detalle de prestamos
                                        Try
                                            ' Before saving again, the loan is reset to CREADO and
                                            ' SaldoCapital is set to -1. It is then saved on its
                                            ' own connection and transaction (db2), separate from
                                            ' Transaccion, and committed alone.
                                            NPrestamo.IdEstado = "CREADO"
                                            NPrestamo.PRSTMSSALDOS.SaldoCapital = -1
                                            Dim db2 As New GSQL(gsConexion)
                                            Dim Transaccion2 As SqlClient.SqlCommand
                                            Transaccion2 = db2.crearTransaccion(TransaccionErr, TransaccionErrDesc)
                                            If Transaccion2 Is Nothing Then
                                                db2.closeConnection()
                                            End If
                                            Try
                                                NPrestamo.SalvarV2(Transaccion2)
                                                Transaccion2.Transaction.Commit()
                                            Catch
                                                If Transaccion2 IsNot Nothing AndAlso Transaccion2.Transaction IsNot Nothing Then Transaccion2.Transaction.Rollback()
                                                db2.closeConnection()
                                                Throw
                                            End Try
                                            db2.closeConnection()

                                            Dim xmlProcesarVenta As New XmlDocument
                                            ' The outcome of procesarVenta is only logged and does
                                            ' not stop the run. A response without RESPUESTA/ERROR
                                            ' throws on InnerText and does end the run through the
                                            ' Catch below.
                                            xmlProcesarVenta = procesarVenta(NProducto)
                                            If Not xmlProcesarVenta Is Nothing AndAlso xmlProcesarVenta.SelectSingleNode("/RESPUESTA/ERROR").InnerText = "0" Then
                                                Trace.we7Trace.GetInstance.escribir(1, "Procesada con exito =" & NPrestamo.Descripcion.TrimEnd(), "Migracion Prestamos" & Idkatios)
                                            Else
                                                Trace.we7Trace.GetInstance.escribir(1, "Error al procesar =" & NPrestamo.Descripcion.TrimEnd(), "Migracion Prestamos" & Idkatios)
                                            End If

                                        Catch ex As Exception
                                            Trace.we7Trace.GetInstance.escribir(1, "Error Detalle Proyecto de venta =" & NPrestamo.Descripcion.TrimEnd, "Migracion Prestamos" & Idkatios)
                                            xmlResultado = New XmlDocument
                                            xmlResultado.LoadXml("<RESPUESTA><ERROR>10004</ERROR><DESCRIPCION>" & ex.Message & "</DESCRIPCION></RESPUESTA>")
                                            Return xmlResultado
                                        End Try
                                    Else
                                        ' A non-zero error from cargarPrestamo stops the whole
                                        ' migration with 10004 and an empty description.
                                        Trace.we7Trace.GetInstance.escribir(1, "Error Detalle Proyecto de venta =" & NPrestamo.Descripcion.TrimEnd(), "Migracion Prestamos" & Idkatios)
                                        xmlResultado = New XmlDocument
                                        xmlResultado.LoadXml("<RESPUESTA><ERROR>10004</ERROR><DESCRIPCION></DESCRIPCION></RESPUESTA>")
                                        Return xmlResultado
                                    End If
                                End If
                            End If
                        End If
                    Next
                End If
            Next
            ' Commits whatever is still open. For ALTA this is the single commit for the loans of
            ' every sale.
            If Transaccion IsNot Nothing AndAlso Transaccion.Transaction IsNot Nothing Then
                Transaccion.Transaction.Commit()
            End If
            If Transaccion IsNot Nothing AndAlso Transaccion.Connection.State = ConnectionState.Open Then Transaccion.Connection.Close()

        Catch ex As Exception
            ' Only uncommitted work is rolled back; loans already committed one by one outside
            ' ALTA remain. The response carries the transaction error code and text, while
            ' ex.Message goes only to the trace.
            If Transaccion IsNot Nothing Then
                If Transaccion.Transaction IsNot Nothing Then Transaccion.Transaction.Rollback()
                Transaccion.Connection.Close()
            End If
            xmlResultado.LoadXml("<RESPUESTA><ERROR>10004</ERROR><DESCRIPCION>" & TransaccionErr & TransaccionErrDesc & "</DESCRIPCION></RESPUESTA>")
            Trace.we7Trace.GetInstance.escribir(1, "ERROR", "Migracion Prestamos" & ex.Message)
            Return xmlResultado
        End Try
        Trace.we7Trace.GetInstance.escribir(1, "Tarea Exitosa ", "Migracion Prestamos" & Idkatios)
        xmlResultado = New XmlDocument
        ' Also reached when VENTAS has no VENTA elements or every client was already migrated.
        xmlResultado.LoadXml("<RESPUESTA><ERROR>0</ERROR></RESPUESTA>")
        Return xmlResultado
    End Function

    ''' <summary>
    ''' Escapes &lt;, &gt;, &amp;, quotes and apostrophes into XML entities, so "A&amp;B" becomes
    ''' "A&amp;amp;B". Nothing is returned unchanged.
    ''' </summary>
    Private Shared Function textoXmlMigracion(sValor As String) As String
        If sValor Is Nothing Then Return sValor
        Return System.Security.SecurityElement.Escape(sValor)
    End Function

#End Region

End Class
