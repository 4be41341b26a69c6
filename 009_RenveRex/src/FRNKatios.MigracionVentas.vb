' Migrates loan sales from an XML file in storage. Each VENTA node becomes a sales project. For
' each PRESTAMO under it, the loan is found or created, its journal entries are recorded and its
' sale detail is registered. prestamo_AddVentaMGR drives the whole run on one SqlCommand, oCmd.
' Its transaction is committed and reopened between sales and between the steps of each loan, so
' earlier work stays committed when a later step fails. An optional ProcesosEA record receives
' names, progress, the result file and any error state, and the outcome comes back as a RESPUESTA
' document.
Imports PrisaDex
Imports ElraZo
Imports Fachada
Imports System.IO
Imports Trace
Imports System.Xml
Imports System.Math
Partial Public Class FRNKatios

    ''' <summary>
    ''' Reads the migration XML named by xMigracion from aoStorage and loads it one sale at a time.
    ''' The active user's document type and number go to every journal and project action, and
    ''' sUrlStorage is used when building loans. Returns RESPUESTA with ERROR 0 and a success text,
    ''' or ERROR 10004 with the code and message joined without a separator (code 5 and message "x"
    ''' give "5x"). It returns Nothing when a sale's first transaction cannot be opened.
    ''' </summary>
    Public Function prestamo_AddVentaMGR(ByVal xMigracion As String, ByVal sTDocUsuarioActivo As String, ByVal sNDocUsuarioActivo As String, ByVal sUrlStorage As String, Optional ByVal oProceso As PrisaDex.ProcesosEA = Nothing) As XmlDocument
        ' culture() runs before any of the CDbl, CDec and CDate conversions of attribute text
        ' below.
        culture()
        we7Trace.GetInstance.escribir(1, "prestamo_AddVentaMGR", "ENTRO")
        Dim oxmlout As XmlDocument = New XmlDocument
        Dim oxml As XmlDocument = New XmlDocument
        ' ogsql opens each transaction of the run through crearTransaccion, and oCmd is replaced
        ' by the new command every time.
        Dim ogsql As GSQL = New GSQL(gsConexion)
        Dim oGlobales As Globales = Globales.GetInstance
        Dim smRuta As String
        Dim sMensaje As String
        Dim oAdminXml As AdminXml
        Dim oxmlVenta As New XmlDocument
        Dim oParam As SqlClient.SqlParameter = New System.Data.SqlClient.SqlParameter()
        Dim iFin As Integer
        Dim olPrestamosCargos As List(Of PrestamosCargos) = New List(Of PrestamosCargos)
        Dim iCont As Integer = 0
        Dim sXmlPres As String = String.Empty
        Dim iProceso As Integer = 0
        Dim iAvance As Integer = 0
        Dim iPos As Integer
        Dim sSql, sError As String
        Dim sErrorStorage As String
        Dim lError As Long
        Dim oCmd As SqlClient.SqlCommand

        Try
            ' A missing file raises an exception. The outer Catch turns it into an ERROR 10004
            ' response and marks oProceso as failed.
            If aoStorage.existeFisico(xMigracion, sErrorStorage) Then
                oxmlVenta = aoStorage.getXML(xMigracion, sErrorStorage)
            Else
                Throw New Exception("No existe XML")
            End If

            Dim lcError As String
            Dim lcErrDesc As String
            Dim lcPrestamo As String
            Dim sIdCaja As String
            Dim lxmlLoTodo As XmlNode
            Dim loAtributo As XmlAttribute
            Dim xmlEncabezado As XmlDocument = New XmlDocument
            Dim xmlOPrestamo As XmlDocument = New XmlDocument
            Dim xmlPrestamo As XmlDocument = New XmlDocument
            Dim oFondeador As New PrisaDex.Fondeador()
            Dim sTDocDeudor As String = String.Empty
            Dim sNDocDeudor As String = String.Empty
            Dim xmlcontrol As XmlDocument = New XmlDocument
            Dim oPrestamos As New PrisaDex.Prestamos()
            Dim oWriter As New StringWriter()
            Dim xmlCuentas As XmlDocument = New XmlDocument
            Dim xmlFondeador As XmlDocument = New XmlDocument
            Dim sTDocS As String = String.Empty
            Dim sTDoc As String = String.Empty
            Dim xmlPersona As XmlDocument = New XmlDocument
            Dim oPrestamo As PRSTSM = New PRSTSM
            Dim lnVPN As Double = 0
            Dim llActualizacion As Boolean = False
            Dim llActualizacionArchivo As Boolean = False
            Dim xmlLoTodo As XmlDocument
            Dim xmlPolizas As XmlDocument
            Dim loPresVenta As XmlNode
            Dim oPersona As PrisaDex.Persona
            Dim oPersonaS As PrisaDex.Persona
            Dim oProyVenta As PrisaDex.ProyVentas
            Dim lcIdProceso As String
            Dim llCrear As Boolean
            Dim oProyVentaDet As PrisaDex.ProyVentasDetalle
            Dim lnPuntosV As Decimal
            Dim llTipoPuntos As Boolean
            Dim lcTasaFija As String
            Dim llRedondear As Boolean
            Dim cCrcn As String
            Dim cEstadoGeneral As String
            Dim cSubEstado As String
            Dim cProceso As String
            'Validadcion de Actuzacion de Titulares

            If oxmlVenta.SelectSingleNode("VENTAS") IsNot Nothing AndAlso oxmlVenta.SelectSingleNode("VENTAS").Attributes("TIMPORTACION") IsNot Nothing AndAlso oxmlVenta.SelectSingleNode("VENTAS").Attributes("TIMPORTACION").Value.Trim().ToUpper() = "ACTUALIZACION" Then
                llActualizacion = True
                llActualizacionArchivo = True
            End If

            we7Trace.GetInstance.escribir(1, "Empezo Migracion ", "ENTRO")


            ' Each VENTA becomes its own project with its own loans. An exception in any sale ends
            ' the whole run in the outer Catch, not just that sale.
            For Each loPresVenta In oxmlVenta.SelectNodes("/VENTAS/VENTA")

                we7Trace.GetInstance.escribir(1, "Empezo Venta ", "ENTRO")
                oProyVenta = New PrisaDex.ProyVentas
                'Iniciar transacciones en BD


                If oCmd Is Nothing OrElse oCmd.Transaction Is Nothing Then

                Else
                    oCmd.Transaction.Commit()

                    If oCmd.Connection.State = ConnectionState.Open Then
                        oCmd.Connection.Close()
                    End If
                End If

                ' The sale gets a new transaction. crearTransaccion is handed lError and sError,
                ' which the checks at the end of the method read.
                oCmd = ogsql.crearTransaccion(lError, sError)

                ' When no command comes back, the method returns Nothing instead of a RESPUESTA
                ' document, and oProceso gets no error state.
                If oCmd Is Nothing Then
                    ogsql.closeConnection()
                    Return Nothing
                End If

                'Traer matriz de procesos
                xmlPrestamo = New XmlDocument
                we7Trace.GetInstance.escribir(1, "prestamo_AddVentaMGR  Traer matriz proceso venta ", "Entro")
                xmlPrestamo = empresa_ProcesosV2("VENTA")
                we7Trace.GetInstance.escribir(1, "prestamo_AddVentaMGR  Traer matriz proceso venta ", "Salio")

                ' With an empty matrix, the state fields keep whatever a new ProyVentas holds.
                ' Otherwise the starting state is the DESTINO under the SUBESTADO whose
                ' SubEstadoOri is empty.
                If xmlPrestamo.InnerXml <> "" Then
                    we7Trace.GetInstance.escribir(1, "prestamo_AddVentaMGR  Retomar estados de destino ", "Entro")
                    ' SubEstadoDes, EstDestino and EstadoGeneral of that DESTINO fill Estado,
                    ' EstadoP and EstadoGeneral. If the node is missing, the member access throws
                    ' and the outer Catch reports the failure.
                    oProyVenta.Estado = xmlPrestamo.SelectSingleNode("RESPUESTA/PRO/ESTADO/SUBESTADO[@SubEstadoOri='']/DESTINO").Attributes.GetNamedItem("SubEstadoDes").Value
                    oProyVenta.EstadoP = xmlPrestamo.SelectSingleNode("RESPUESTA/PRO/ESTADO/SUBESTADO[@SubEstadoOri='']/DESTINO").Attributes.GetNamedItem("EstDestino").Value
                    oProyVenta.EstadoGeneral = xmlPrestamo.SelectSingleNode("RESPUESTA/PRO/ESTADO/SUBESTADO[@SubEstadoOri='']/DESTINO").Attributes.GetNamedItem("EstadoGeneral").Value
                    ' A new project has no previous state, so the "A" fields start empty and are
                    ' only filled when the state later changes.
                    oProyVenta.EstadoA = String.Empty
                    oProyVenta.EstadoPA = String.Empty

                    If oProyVenta.Estado Is Nothing Then
                        oProyVenta.Estado = String.Empty
                    End If
                    If oProyVenta.EstadoP Is Nothing Then
                        oProyVenta.EstadoP = String.Empty
                    End If
                    If oProyVenta.EstadoGeneral Is Nothing Then
                        oProyVenta.EstadoGeneral = String.Empty
                    End If

                    we7Trace.GetInstance.escribir(1, "prestamo_AddVentaMGR  Retomar estados de destino ", "Estado:" & oProyVenta.Estado & " EstadoP:" & oProyVenta.EstadoP & " EstadoGeneral:" & oProyVenta.EstadoGeneral)
                    we7Trace.GetInstance.escribir(1, "prestamo_AddVentaMGR  Retomar estados de destino ", "Salio")
                End If

                ' Project-level points come from the VXF of the first PRESTAMO in the sale,
                ' because SelectSingleNode returns the first match. Each loan later reads its own
                ' Puntos for its detail. A sale without PRESTAMO/VXF makes this throw.
                oProyVenta.PuntosDTF = loPresVenta.SelectSingleNode("PRESTAMO/VXF").Attributes("Puntos").Value

                we7Trace.GetInstance.escribir(1, "prestamo_AddVentaMGR  DTF ", "Puntos  DTF :" & oProyVenta.PuntosDTF)

                ' Adjustment is off only when TasaFija is present and numerically zero. "0" or
                ' "0.00" give False, while a missing attribute or "1.5" give True. The same rule
                ' later sets tasaFija on each detail.
                If loPresVenta.SelectSingleNode("PRESTAMO/VXF").Attributes("TasaFija") IsNot Nothing AndAlso CDbl(loPresVenta.SelectSingleNode("PRESTAMO/VXF").Attributes("TasaFija").Value) = 0 Then
                    We7Trace.GetInstance.escribir(1, "prestamo_AddVentaMGR  Ajuste ", "No aplica Ajuste")
                    oProyVenta.AplicaAjuste = False
                Else
                    We7Trace.GetInstance.escribir(1, "prestamo_AddVentaMGR  Ajuste ", "Aplica Ajuste")
                    oProyVenta.AplicaAjuste = True
                End If

                we7Trace.GetInstance.escribir(1, "prestamo_AddVentaMGR  caja_AdmininProyVentasMGR ", "Entro Tipo CRVT creación venta")
                ' Creates the sales project with action CRVT and code 0506 inside the sale's
                ' transaction, passing the whole VENTA node. The returned document is copied into
                ' xmlOPrestamo by re-parsing its OuterXml, and oProyVenta supplies the Nombre and
                ' Proyecto used afterwards.
                xmlOPrestamo.LoadXml(caja_AdmininProyVentasMGR(gsIdKatios, sTDocUsuarioActivo, sNDocUsuarioActivo, gsIPOrigen, Now, Idkatios, "CRVT", "0506", oProyVenta, True, loPresVenta, oCmd).OuterXml)
                we7Trace.GetInstance.escribir(1, "prestamo_AddVentaMGR  caja_AdmininProyVentasMGR ", "Salio Tipo CRVT creación venta")

                ' NombreArchivoE grows by each project's name plus a space, so a file with two
                ' sales ends up listing both names.
                If Not oProceso Is Nothing Then
                    oProceso.NombreArchivoE &= oProyVenta.Nombre & " "
                    updateProceso(oProceso)
                End If
                we7Trace.GetInstance.escribir(1, "Creo Proyecto, empieza detalle", "ENTRO")

                ' Loans are processed only when project creation reports ERROR 0. Otherwise the
                ' sale goes straight to the state step further down, which checks only lError. The
                ' IdDiario of the creation becomes sIdCaja, the parent journal entry of each
                ' loan's main transaction.
                If CDbl(xmlOPrestamo.SelectSingleNode("RESPUESTA/ERROR").InnerText) = 0 Then
                    sIdCaja = xmlOPrestamo.SelectSingleNode("RESPUESTA/TRANSACCION/@IdDiario").InnerText()

                    ' iFin is the loan count of this sale only, and iProceso restarts for each
                    ' sale.
                    iFin = loPresVenta.SelectNodes("PRESTAMO").Count
                    iProceso = 0
                    Dim lPresPrestamo As XmlNode

                    ' Each loan runs as separate committed steps: load or build the loan, write
                    ' its journal entries and the loan itself, then register its sale detail.
                    For Each lPresPrestamo In loPresVenta.SelectNodes("PRESTAMO")

                        ' Ctivo is the key for finding an existing loan and also appears in the
                        ' loan description and in the trace lines.
                        cCrcn = lPresPrestamo.Attributes("Ctivo").Value

                        oPrestamo = New PRSTSM
                        'Iniciar transacciones en BD

                        If oCmd.Transaction Is Nothing Then
                            If oCmd.Connection.State = ConnectionState.Open Then
                                oCmd.Connection.Close()
                            End If
                            oCmd = ogsql.crearTransaccion(lError, sError)
                        Else
                            oCmd.Transaction.Commit()
                        End If

                        ' llCrear ends True when get_OPrestamo finds the loan and False when it
                        ' does not. lcIdProceso then holds the found IdPrestamo or "0".
                        llCrear = False

                        llActualizacion = llActualizacionArchivo

                        ' The lookup by Ctivo runs in the current transaction and is handed
                        ' lError.
                        oPrestamo = get_OPrestamo(cCrcn, oCmd, lError, "2")

                        If oPrestamo Is Nothing Then
                            lcIdProceso = 0
                            llCrear = False
                            ' Cleared here for this loan only. It is restored from the file
                            ' setting at the start of each loan.
                            llActualizacion = False
                        Else
                            llCrear = True
                            lcIdProceso = oPrestamo.IdPrestamo
                        End If

                        ' A loan is rebuilt from the file when it is new, or when the file is not
                        ' in update mode. In update mode an existing loan keeps the object loaded
                        ' from the database. The header is built by string concatenation, so file
                        ' values go through SecurityElement.Escape to keep characters such as <
                        ' and & from breaking the XML.
                        If llActualizacion = False Then
                            sXmlPres = "<PRESTAMO><ENCABEZADO>"
                            sXmlPres += "<Site>" & gsURLBase & "/</Site>"

                            ' Only a loan that already exists carries its IdPrestamo in the
                            ' header.
                            If llCrear Then
                                sXmlPres += "<IdPrestamo>" & oPrestamo.IdPrestamo & "</IdPrestamo>"
                            End If

                            sXmlPres += "<Carpeta>" & gsIdKatios & "</Carpeta>"
                            sXmlPres += "<FREP>" & Format(Now, "yyyy/MM/dd HH:mmm:ss") & "</FREP>"
                            sXmlPres += "<Producto>" & System.Security.SecurityElement.Escape(lPresPrestamo.Attributes("Producto").Value) & "</Producto>"
                            sXmlPres += "<Ctivo>" & System.Security.SecurityElement.Escape(lPresPrestamo.Attributes("Ctivo").Value) & "</Ctivo>"
                            ' Math.Round on a Decimal rounds halves to even: a Valor of 1500000.6
                            ' gives 1500001, and 1500000.5 gives 1500000. The unrounded text still
                            ' goes into Valor below.
                            sXmlPres += "<CapitalSolicitado>" & Math.Round(CDec(lPresPrestamo.Attributes("Valor").Value), 0) & "</CapitalSolicitado>"
                            sXmlPres += "<IdEstado>CREADO</IdEstado>"
                            sXmlPres += "<FechaCreacion>" & Format(Now, "yyyy/MM/dd") & "</FechaCreacion>"
                            sXmlPres += "<Tipo>PFIJA</Tipo>"


                            ' Debtor type and number come from the PRESTAMO's TDoc and NDoc and
                            ' are joined as "TDoc-NDoc" for the person lookups.
                            sTDocDeudor = lPresPrestamo.Attributes("TDoc").Value

                            sNDocDeudor = lPresPrestamo.Attributes("NDoc").Value

                            Dim loPersonaPrestamo As XmlDocument = New XmlDocument

                            ' An unknown debtor (Nombre is Nothing) is first added as a
                            ' placeholder person named PENDIENTE, so the name lookup that follows
                            ' finds a record.
                            oPersonaS = empresa_getPersonaNGeneral(sTDocDeudor & "-" & sNDocDeudor, Idkatios)

                            If oPersonaS.Nombre Is Nothing Then
                                empresa_AddPersona(Idkatios, sTDocDeudor, sNDocDeudor, "PENDIENTE", "", "", "", "", "", "", "", "")
                            End If

                            ' The name is upper-cased and stripped of apostrophes before escaping.
                            ' It is then used in Descripcion ("<Ctivo> LI <name>") and, for
                            ' document type 1, inside DEUDOR.
                            Dim nombre As String = empresa_getNombrePersona(sTDocDeudor & "-" & sNDocDeudor, gsIdKatios).ToUpper()

                            nombre = System.Security.SecurityElement.Escape(nombre.Replace("'", ""))

                            sXmlPres += "<Descripcion>" & System.Security.SecurityElement.Escape(lPresPrestamo.Attributes("Ctivo").Value) & " LI " & nombre & "</Descripcion>"

                            Try

                                If Not sTDocDeudor Is Nothing Then

                                    sXmlPres += "<DEUDOR>"
                                    ' Document type "1" also gets Nombre, Documento and DocTipo;
                                    ' any other type gets only TDoc and NDoc.
                                    If sTDocDeudor.Equals("1") Then
                                        Try
                                            Try

                                                sXmlPres += "<TDoc>" & System.Security.SecurityElement.Escape(sTDocDeudor) & "</TDoc>"
                                                sXmlPres += "<NDoc>" & System.Security.SecurityElement.Escape(sNDocDeudor) & "</NDoc>"
                                                sXmlPres += "<Nombre>" & nombre & "</Nombre>"
                                                sXmlPres += "<Documento>" & System.Security.SecurityElement.Escape(sNDocDeudor) & "</Documento>"
                                                sXmlPres += "<DocTipo>" & System.Security.SecurityElement.Escape(sTDocDeudor) & "</DocTipo>"

                                            Catch ex As Exception

                                            End Try
                                        Catch ex As Exception
                                            sXmlPres += "<TDoc>" & System.Security.SecurityElement.Escape(sTDocDeudor) & "</TDoc>"
                                            sXmlPres += "<NDoc>" & System.Security.SecurityElement.Escape(sNDocDeudor) & "</NDoc>"
                                        End Try
                                    Else
                                        Try
                                            sXmlPres += "<TDoc>" & System.Security.SecurityElement.Escape(sTDocDeudor) & "</TDoc>"
                                            sXmlPres += "<NDoc>" & System.Security.SecurityElement.Escape(sNDocDeudor) & "</NDoc>"

                                        Catch ex As Exception
                                            sXmlPres += "<TDoc>" & System.Security.SecurityElement.Escape(sTDocDeudor) & "</TDoc>"
                                            sXmlPres += "<NDoc>" & System.Security.SecurityElement.Escape(sNDocDeudor) & "</NDoc>"
                                        End Try
                                    End If
                                    sXmlPres += "</DEUDOR>"
                                End If
                            Catch ex As Exception

                            End Try


                            sXmlPres += "<Plazo>" & System.Security.SecurityElement.Escape(lPresPrestamo.Attributes("Plazo").Value) & "</Plazo>"
                            ' Intereses holds the Decimal parsed from Interes rather than the raw
                            ' attribute text.
                            sXmlPres += "<Intereses>" & CDec(lPresPrestamo.Attributes("Interes").Value) & "</Intereses>"
                            sXmlPres += "<Valor>" & System.Security.SecurityElement.Escape(lPresPrestamo.Attributes("Valor").Value) & "</Valor>"

                            sXmlPres += "</ENCABEZADO> <ADICIONALESGRUPO><ADICIONALES/></ADICIONALESGRUPO></PRESTAMO>"

                            ' PRSTSM parses the assembled XML into the loan object used by the
                            ' journal and detail steps below.
                            oPrestamo = New PRSTSM(gsIdKatios, sTDocUsuarioActivo, sNDocUsuarioActivo, sUrlStorage, sXmlPres, True, True, "", "", "", Nothing, False, "")
                        End If

                        ' The journal steps need an active transaction, so one is created here if
                        ' the command has none.
                        If oCmd.Transaction Is Nothing Then
                            If oCmd.Connection.State = ConnectionState.Open Then
                                oCmd.Connection.Close()
                            End If
                            oCmd = ogsql.crearTransaccion(lError, sError)
                        End If

                        xmlOPrestamo = New XmlDocument
                        xmlLoTodo = New XmlDocument
                        xmlPolizas = New XmlDocument
                        xmlPolizas.LoadXml("<RESPUESTA></RESPUESTA>")
                        xmlLoTodo.LoadXml("<CATEGORIAS></CATEGORIAS>")

                        ' lError is cleared before this loan's database calls, so a code left by
                        ' earlier calls is not carried into them.
                        lError = 0

                        ' A new loan needs its product configuration. The TrxsPPal XML returned by
                        ' empresa_DProductosxFondo must contain a TRX named VENTA with a non-blank
                        ' IDTRX. Any gap throws, and the outer Catch rolls back and reports 10004.
                        If llCrear = False Then 'Si no existe el prestamo se crea
                            Dim xmlRetproducto As XmlDocument = New XmlDocument
                            Dim xmlCreacionPrestamos As XmlDocument = New XmlDocument
                            Dim xmlCreacionPrestamos2 As XmlDocument = New XmlDocument
                            Dim lxmlCreacionPrestamos As XmlNode
                            xmlRetproducto = empresa_DProductosxFondo(oPrestamo.Producto)
                            lxmlCreacionPrestamos = xmlRetproducto.SelectSingleNode("/RESPUESTA/row")
                            xmlCreacionPrestamos2.LoadXml(lxmlCreacionPrestamos.SelectSingleNode("//TrxsPPal").InnerXml)

                            If xmlCreacionPrestamos2.SelectSingleNode("//TRX[@TRX='VENTA']") Is Nothing Then
                                Throw New Exception("Error: No existe transaccion principal configurada en TrxsPPal")
                            End If
                            If xmlCreacionPrestamos2.SelectSingleNode("//TRX[@TRX='VENTA' and @IDTRX]") Is Nothing Then
                                Throw New Exception("Error: No existe IDTRX configurado en TrxsPPal")
                            End If

                            Dim sIdTrx As String = xmlCreacionPrestamos2.SelectSingleNode("//TRX[@TRX='VENTA']").Attributes.GetNamedItem("IDTRX").Value.Trim()

                            If sIdTrx.Trim.Equals(String.Empty) Then
                                Throw New Exception("Error: IDTRX  es vacio en la configuracion de TrxsPPal")
                            End If

                            ' The main journal entry uses the configured IDTRX and the loan's
                            ' initial capital. It names the debtor as "TDoc-NDoc" (for example
                            ' "1-12345"), takes "<project name> del <loan description>" as its
                            ' text, and sits under the project's entry sIdCaja.
                            xmlCreacionPrestamos = crearTransaccionDiario(sIdTrx, oPrestamo.CapitalInicial, oPrestamo.TDoc.Trim & "-" & oPrestamo.NDoc.Trim, oProyVenta.Nombre & " del " & oPrestamo.Descripcion, "6901", String.Empty, String.Empty, oCmd, "H", sIdCaja, "0", "", sTDocUsuarioActivo, sNDocUsuarioActivo, "", "", "")
                            oPrestamo.IdPrestamo = lcIdProceso

                            ' The result must report ERROR "0" and carry IdDiario, CodCtivo and
                            ' Ctivo on TRANSACCION; otherwise the run stops with an exception.
                            If xmlCreacionPrestamos.SelectSingleNode("//ERROR").InnerText <> "0" Then
                                Throw New Exception("Error creando transaccion en el diario")
                            End If

                            If xmlCreacionPrestamos.SelectSingleNode("//TRANSACCION/@IdDiario") Is Nothing Then
                                Throw New Exception("Error al crear la transaccion")
                            End If

                            If xmlCreacionPrestamos.SelectSingleNode("//TRANSACCION/@CodCtivo") Is Nothing Then
                                Throw New Exception("Error al crear la transaccion")
                            End If

                            If xmlCreacionPrestamos.SelectSingleNode("//TRANSACCION/@Ctivo") Is Nothing Then
                                Throw New Exception("Error al crear la transaccion")
                            End If

                            Dim lcIdDiario1 = xmlCreacionPrestamos.SelectSingleNode("//TRANSACCION/@IdDiario").InnerText()

                            ' The loan is then added with IdPrestamo 0 and CrearCuenta 1. It is
                            ' tied to the journal entry just created through glIdDiario and
                            ' through the last argument of prestamos_add.
                            oPrestamo.IdPrestamo = 0
                            oPrestamo.CrearCuenta = 1
                            oPrestamo.glIdDiario = lcIdDiario1

                            xmlOPrestamo = prestamos_add(oPrestamo, oCmd, lError, "", "H", lcIdDiario1)
                        Else
                            ''Si existe el prestamo Se carga en el diario la creacion y se procesa la actualizacion
                            If llActualizacion = False Then

                                Dim xmlRetproducto As XmlDocument = New XmlDocument
                                Dim xmlCreacionPrestamos As XmlDocument = New XmlDocument
                                Dim xmlCreacionPrestamos2 As XmlDocument = New XmlDocument
                                Dim lxmlCreacionPrestamos As XmlNode
                                xmlRetproducto = empresa_DProductosxFondo(oPrestamo.Producto)
                                lxmlCreacionPrestamos = xmlRetproducto.SelectSingleNode("/RESPUESTA/row")
                                xmlCreacionPrestamos2.LoadXml(lxmlCreacionPrestamos.SelectSingleNode("//TrxsPPal").InnerXml)

                                If xmlCreacionPrestamos2.SelectSingleNode("//TRX[@TRX='VENTA']") Is Nothing Then
                                    Throw New Exception("Error: No existe transaccion principal configurada en TrxsPPal")
                                End If
                                If xmlCreacionPrestamos2.SelectSingleNode("//TRX[@TRX='VENTA' and @IDTRX]") Is Nothing Then
                                    Throw New Exception("Error: No existe IDTRX configurado en TrxsPPal")
                                End If

                                Dim sIdTrx As String = xmlCreacionPrestamos2.SelectSingleNode("//TRX[@TRX='VENTA']").Attributes.GetNamedItem("IDTRX").Value.Trim()

                                If sIdTrx.Trim.Equals(String.Empty) Then
                                    Throw New Exception("Error: IDTRX  es vacio en la configuracion de TrxsPPal")
                                End If

                                xmlCreacionPrestamos = crearTransaccionDiario(sIdTrx, oPrestamo.CapitalInicial, oPrestamo.TDoc.Trim & "-" & oPrestamo.NDoc.Trim, oProyVenta.Nombre & " del " & oPrestamo.Descripcion, "6901", String.Empty, String.Empty, oCmd, "H", sIdCaja, "0", "", sTDocUsuarioActivo, sNDocUsuarioActivo, "", "", "")
                                oPrestamo.IdPrestamo = lcIdProceso

                                If xmlCreacionPrestamos.SelectSingleNode("//ERROR").InnerText <> "0" Then
                                    Throw New Exception("Error creando transaccion en el diario")
                                End If

                                If xmlCreacionPrestamos.SelectSingleNode("//TRANSACCION/@IdDiario") Is Nothing Then
                                    Throw New Exception("Error al crear la transaccion")
                                End If

                                If xmlCreacionPrestamos.SelectSingleNode("//TRANSACCION/@CodCtivo") Is Nothing Then
                                    Throw New Exception("Error al crear la transaccion")
                                End If

                                If xmlCreacionPrestamos.SelectSingleNode("//TRANSACCION/@Ctivo") Is Nothing Then
                                    Throw New Exception("Error al crear la transaccion")
                                End If

                                Dim lcIdDiario1 = xmlCreacionPrestamos.SelectSingleNode("//TRANSACCION/@IdDiario").InnerText()

                                ' The 0801 entry hangs under lcIdDiario1, the loan's own VENTA
                                ' entry, not under sIdCaja.
                                xmlCreacionPrestamos = crearTransaccionDiario("0801", oPrestamo.CapitalInicial, oPrestamo.TDoc.Trim & "-" & oPrestamo.NDoc.Trim, "Actualizacion Datos " & oPrestamo.Descripcion, "6901", String.Empty, String.Empty, oCmd, "H", lcIdDiario1, "0", "", sTDocUsuarioActivo, sNDocUsuarioActivo, "", "", "")

                                oPrestamo.procesar("0801", lcIdDiario1, oCmd, lError, True, True, "", "", Nothing, False)

                            End If
                        End If

                        xmlPrestamo = empresa_ProcesosV2("SOLICITUDES")

                        ' Commits the journal and loan work, closes the connection and opens a
                        ' fresh transaction for the sale detail, so a failure in the detail no
                        ' longer undoes the loan.
                        If Not oCmd.Transaction Is Nothing Then
                            oCmd.Transaction.Commit()
                        End If

                        If oCmd.Connection.State = ConnectionState.Open Then
                            oCmd.Connection.Close()
                        End If

                        oCmd = ogsql.crearTransaccion(lError, sError)

                        oPrestamo.IdProyectoVenta = ""
                        oProyVentaDet = New PrisaDex.ProyVentasDetalle()
                        ' iPos is the loan's term minus the term in its VXF node: Plazo 60 with a
                        ' VXF Plazo of 48 gives 12. Both must be integer text, or CInt throws.
                        iPos = CInt(lPresPrestamo.Attributes("Plazo").Value) - CInt(lPresPrestamo.SelectSingleNode("VXF").Attributes("Plazo").Value)

                        ' Any non-empty Redondear value turns rounding on, even "0" or "N". Only a
                        ' missing or empty attribute leaves it off.
                        If lPresPrestamo.Attributes("Redondear") Is Nothing OrElse lPresPrestamo.Attributes("Redondear").Value = "" Then
                            llRedondear = False

                        Else
                            llRedondear = True
                        End If

                        ' The detail's points come from this loan's own VXF and default to 0 when
                        ' absent.
                        If Not lPresPrestamo.SelectSingleNode("VXF").Attributes("Puntos") Is Nothing Then
                            lnPuntosV = lPresPrestamo.SelectSingleNode("VXF").Attributes("Puntos").Value
                        Else
                            lnPuntosV = 0
                        End If

                        oProyVentaDet.PuntosDTF = lnPuntosV

                        If lPresPrestamo.SelectSingleNode("VXF").Attributes("TasaFija") IsNot Nothing AndAlso CDbl(lPresPrestamo.SelectSingleNode("VXF").Attributes("TasaFija").Value) = 0 Then
                            llTipoPuntos = False
                        Else
                            llTipoPuntos = True
                        End If
                        Dim loDTF As Decimal
                        ' The DTF rate is looked up for the sale's FVenta date. A non-numeric
                        ' answer leaves it at 0 instead of failing.
                        lcTasaFija = getDTFxFecha(CDate(loPresVenta.Attributes("FVenta").Value))
                        loDTF = 0
                        If IsNumeric(lcTasaFija) Then
                            loDTF = CDec(lcTasaFija)
                        End If

                        ' The project is reloaded by its Proyecto key for every loan, so the
                        ' detail works with stored values such as PTasa. The funder document
                        ' fields are then set on this fresh copy.
                        oProyVenta = get_ProYVentas(oProyVenta.Proyecto)

                        oProyVentaDet.Proyecto = oProyVenta.Proyecto

                        ' The detail's rate is TasaVenta from the loan's VXF when given, and the
                        ' project's PTasa otherwise.
                        If Not lPresPrestamo.SelectSingleNode("VXF").Attributes("TasaVenta") Is Nothing Then
                            oProyVentaDet.Tasa = lPresPrestamo.SelectSingleNode("VXF").Attributes("TasaVenta").Value
                        Else
                            oProyVentaDet.Tasa = oProyVenta.PTasa
                        End If

                        ' VPN defaults to 0 when missing or not numeric, so bad text here does not
                        ' stop the loan.
                        If lPresPrestamo.SelectSingleNode("VXF").Attributes("VPN") Is Nothing OrElse Not IsNumeric(lPresPrestamo.SelectSingleNode("VXF").Attributes("VPN").Value) Then
                            lnVPN = 0
                        Else
                            lnVPN = lPresPrestamo.SelectSingleNode("VXF").Attributes("VPN").Value
                        End If

                        oProyVenta.TDocFondeador = loPresVenta.Attributes("TDocFondeador").Value
                        oProyVenta.NDocFondeador = loPresVenta.Attributes("NDocFondeador").Value

                        oProyVentaDet.tasaFija = llTipoPuntos
                        oProyVentaDet.Estado = "ACTIVA"

                        ' A loan without parameters gets a Parametros object with Decimales 0
                        ' before the detail is computed.
                        If oPrestamo.loParametros Is Nothing Then
                            oPrestamo.loParametros = New Parametros()
                            oPrestamo.loParametros.Decimales = 0
                        End If

                        ' registrarDetalleVenta receives the sale's FechaPago and FVenta, the
                        ' offset iPos, the rounding flag, DTF, points, VPN and this loan's update
                        ' flag. It returns the detail that replaces oProyVentaDet.
                        oProyVentaDet = oPrestamo.registrarDetalleVenta(oProyVentaDet.Tasa, oProyVenta, loPresVenta.Attributes("FechaPago").Value, loPresVenta.Attributes("FVenta").Value, "", "", oCmd, iPos, llRedondear, loDTF, lnPuntosV, CDec(lnVPN), llActualizacion)

                        ' Each loan's detail is committed and its connection closed before the
                        ' next loan starts. If no transaction was active, a new one is opened
                        ' instead.
                        If oCmd.Transaction Is Nothing Then
                            If oCmd.Connection.State = ConnectionState.Open Then
                                oCmd.Connection.Close()
                            End If
                            oCmd = ogsql.crearTransaccion(lError, sError)
                        Else
                            oCmd.Transaction.Commit()
                            oCmd.Connection.Close()

                        End If

                        ' The outcome only goes to the trace; a nonzero lError here does not stop
                        ' the following loans.
                        If lError <> 0 Then
                            we7Trace.GetInstance.escribir(1, "ERROR LIBRANZA " & cCrcn & " Descripcion: " & sError, "SALIO")
                        Else
                            we7Trace.GetInstance.escribir(1, "OK LIBRANZA " & cCrcn, "OK")
                        End If

                        ' Progress is reported only when a process record was passed in.
                        If Not oProceso Is Nothing Then
                            iProceso += 1
                            ' Percentage of loans done, for example 3 of 8 gives 37.5, stored as
                            ' 38. iProceso restarts at each sale, so the percentage is per sale.
                            iAvance = (iProceso / iFin) * 100
                            oProceso.Avance = iAvance
                            updateProceso(oProceso)
                        End If

                    Next

                    ' After the loans, SP_GETVALIDACIONPROYECTO runs for the project with TIPO1
                    ' set to 1. It is given a path under the pathBase setting in Docs/PlantillaDC,
                    ' named MigracionVenta_ plus a timestamp, and Archivo then points at that path
                    ' plus .csv. A missing pathBase setting makes ToString throw.
                    Dim loParametro As New XmlDocument
                    Dim oPath As String = System.Configuration.ConfigurationManager.AppSettings("pathBase").ToString()

                    loParametro.LoadXml("<DATOS><PROYECTO>" & oProyVenta.Proyecto & "</PROYECTO><TIPO1>1</TIPO1></DATOS>")
                    Dim lcRuta As String = oPath & "/Docs/PlantillaDC/MigracionVenta_" & Format(Now, "yyyyMMddHHmmsss")
                    Me.ejecutarStoredGen("SP_GETVALIDACIONPROYECTO", loParametro, lcRuta, oProceso, 0)

                    If Not oProceso Is Nothing Then
                        oProceso.Archivo = lcRuta & ".csv"
                        updateProceso(oProceso)
                    End If


                    ' PROCESAR is compared with the number 1, so its text is converted to a
                    ' number: "1" and "1.0" both match, and non-numeric text throws. Only then is
                    ' the project reloaded with get_ProYVentasC and handed to procesarProyecto as
                    ' XML.
                    If loPresVenta.Attributes("PROCESAR") IsNot Nothing AndAlso loPresVenta.Attributes("PROCESAR").Value = 1 Then
                        cProceso = oProyVenta.Proyecto
                        oProyVenta = New PrisaDex.ProyVentas()
                        oProyVenta = get_ProYVentasC(cProceso, 0, -1)

                        Dim lcXmlProyecto As New XmlDocument
                        Dim loSerializer As New Xml.Serialization.XmlSerializer(GetType(PrisaDex.ProyVentas))
                        ' XmlSerializer writes the project into a memory stream, which has to be
                        ' rewound to its start before XmlDocument.Load can read it back.
                        Using Stream As New MemoryStream
                            loSerializer.Serialize(Stream, oProyVenta)
                            Stream.Flush()
                            Stream.Seek(0, SeekOrigin.Begin)

                            lcXmlProyecto.Load(Stream)
                        End Using
                        Me.procesarProyecto(lcXmlProyecto.OuterXml, "VENTA", Nothing)
                    End If
                End If

                ' The state change runs only when no error code is pending and PROCESAR is 1, even
                ' if project creation returned an error earlier.
                If lError = 0 Then
                    If Not loPresVenta.Attributes("PROCESAR") Is Nothing AndAlso loPresVenta.Attributes("PROCESAR").Value = 1 Then
                        oProyVenta.Observacion = "Termina Venta " & oProyVenta.Ctivo

                        Dim xmlProceso, xmlProTras As XmlDocument
                        xmlProceso = New XmlDocument
                        xmlProTras = New XmlDocument

                        ' The project's current Estado and SubEstado come from its process record;
                        ' attributes that are absent leave them empty.
                        xmlProceso = get_TprocesosxPrestamo(oProyVenta.Proyecto, "")

                        xmlProTras = empresa_ProcesosV2("VENTA")

                        cEstadoGeneral = String.Empty
                        cSubEstado = String.Empty

                        If Not xmlProceso.SelectSingleNode("/RESPUESTA/TProcesos/@Estado") Is Nothing Then
                            cEstadoGeneral = xmlProceso.SelectSingleNode("/RESPUESTA/TProcesos/@Estado").InnerText()
                        End If

                        If Not xmlProceso.SelectSingleNode("/RESPUESTA/TProcesos/@SubEstado") Is Nothing Then
                            cSubEstado = xmlProceso.SelectSingleNode("/RESPUESTA/TProcesos/@SubEstado").InnerText()
                        End If


                        ' The VENTA matrix is searched for a DESTINO with action PRVT from that
                        ' state pair, and when none exists the project stays as it is. For
                        ' example, Estado "A" with SubEstado "B" selects ESTADO[@EstOrigen =
                        ' 'A']/SUBESTADO[@SubEstadoOri = 'B']/DESTINO[@Accion = 'PRVT'].
                        If Not xmlProTras.SelectSingleNode("/RESPUESTA/PRO/ESTADO[@EstOrigen = '" & cEstadoGeneral.Trim & "']/SUBESTADO[@SubEstadoOri = '" & cSubEstado.Trim & "']/DESTINO[@Accion = 'PRVT']") Is Nothing Then
                            Dim loResult As XmlNode = xmlProTras.SelectSingleNode("/RESPUESTA/PRO/ESTADO[@EstOrigen = '" & cEstadoGeneral.Trim & "']/SUBESTADO[@SubEstadoOri = '" & cSubEstado.Trim & "']/DESTINO[@Accion = 'PRVT']")

                            oxmlout.LoadXml("<RESPUESTA><ERROR>0</ERROR></RESPUESTA>")

                            ' The current states are saved in EstadoA and EstadoPA before
                            ' SubEstadoDes and EstDestino replace them. The change is then
                            ' recorded with action AEPV and code 0503.
                            oProyVenta.EstadoA = oProyVenta.Estado
                            oProyVenta.EstadoPA = oProyVenta.EstadoP

                            oProyVenta.Estado = loResult.Attributes("SubEstadoDes").InnerText
                            oProyVenta.EstadoP = loResult.Attributes("EstDestino").InnerText
                            xmlOPrestamo.LoadXml(caja_AdmininProyVentasMGR(gsIdKatios, sTDocUsuarioActivo, sNDocUsuarioActivo, gsIPOrigen, Now, Idkatios, "AEPV", "0503", oProyVenta, True, loPresVenta, oCmd).OuterXml)
                        Else

                        End If

                    End If
                End If
            Next


            ' After all sales, a run with no pending error code commits what is open, closes the
            ' connection and reports success, replacing any earlier content of oxmlout.
            If lError = 0 Then
                If oCmd IsNot Nothing AndAlso oCmd.Transaction IsNot Nothing Then
                    oCmd.Transaction.Commit()
                End If
                If oCmd IsNot Nothing AndAlso oCmd.Connection.State = ConnectionState.Open Then
                    oCmd.Connection.Close()
                End If
                oxmlout.LoadXml("<RESPUESTA><ERROR>0</ERROR><DESCRIPCION>Transaccion exitosa</DESCRIPCION></RESPUESTA>")
            End If

            ' A nonzero lError marks the process as failed with the code and sError, rolls back
            ' the open transaction and reports 10004. Work committed earlier for other sales and
            ' loans remains.
            If lError <> 0 Then
                If Not oProceso Is Nothing Then
                    oProceso.Estado = "Error"
                    oProceso.TipoProceso = "MIGRACION ERROR"
                    oProceso.ErrDesc = lError & " " & sError
                    updateProceso(oProceso)
                End If
                If Not oCmd.Transaction Is Nothing Then
                    oCmd.Transaction.Rollback()
                End If
                oCmd.Connection.Close()

                we7Trace.GetInstance.escribir(1, "Fallo ", "SALIO")
                oxmlout.LoadXml("<RESPUESTA><ERROR>10004</ERROR><DESCRIPCION>" & lError & sError & "</DESCRIPCION></RESPUESTA>")
            End If

        Catch ex As Exception
            ' Any exception ends the run here, including those thrown by the configuration and
            ' journal checks above. The process is marked with lError and the message, the open
            ' transaction is rolled back, and ERROR 10004 is returned. Commits made before the
            ' failure stay.
            If oProceso IsNot Nothing Then
                oProceso.Estado = "Error"
                oProceso.TipoProceso = "MIGRACION ERROR"
                oProceso.ErrDesc = lError & " " & ex.Message
                updateProceso(oProceso)
            End If
            If oCmd IsNot Nothing Then
                If Not oCmd.Transaction Is Nothing Then
                    oCmd.Transaction.Rollback()
                End If

                oCmd.Connection.Close()
            End If
            we7Trace.GetInstance.escribir(1, "Fallo " & ex.Message, "SALIO")
            oxmlout.LoadXml("<RESPUESTA><ERROR>10004</ERROR><DESCRIPCION>" & lError & ex.Message & "</DESCRIPCION></RESPUESTA>")
        End Try
        ' These trace lines are written after both success and failure; the early return of
        ' Nothing skips them.
        we7Trace.GetInstance.escribir(1, "Termino Migracion ", "SALIO")
        we7Trace.GetInstance.escribir(1, "prestamo_AddVentaMGR", "SALIO")
        Return oxmlout
    End Function


End Class
