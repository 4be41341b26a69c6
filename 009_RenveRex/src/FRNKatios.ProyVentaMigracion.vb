' Builds and updates sale projects (ProyVentas of type "Venta") tied to a funder (Fondeador), and
' provides XML helpers for loan charges and variable amortization schedules. addProyVenta and
' addProyREVenta create a project from funder settings plus either an XML request or an explicit
' rate and date. Each assigns the project's Ctivo according to the funder's tipoCtivo, fetches the
' initial workflow state and registers the project, returning Nothing on any error.
' cargarPrestamoReVenta serializes a project and registers each listed loan as a detail, reporting
' through lerror, while modificarVenta re-sends an existing project with a per-installment Titulos
' parameter list. Lookups go through the class's shared services and the current-user globals
' gsTDocUsuarioActual, gsUsuarioActual and gsIdKatios.
Imports System.IO.Ports
Partial Public Class FRNKatios

    ''' <summary>
    ''' Overwrites the Valor of the loan's charges by name: SEGUROVEHICULO takes dSeguro and FIANZA
    ''' takes dFianza, and charges with any other name keep their value. Names are compared exactly,
    ''' so a difference in case or spacing leaves a charge untouched.
    ''' </summary>
    Public Sub cargarCargosMigracionP(ByRef oPrestamo As PRSTSM, ByVal dFianza As Double, ByVal dSeguro As Double)
        Dim cadenaPagare As String = "<RESPUESTA>"
        Dim cadenaDatosP As String = "<RESPUESTA>"
        For Each oCargo As PrisaDex.PrestamosCargos In oPrestamo.PrestamosCargos
            If oCargo.Nombre = "SEGUROVEHICULO" Then
                cadenaPagare = cadenaPagare & "<row Cuota='<Cuotas><Cuota Nombre='" & oCargo.Nombre & "' IncluidoC='" & oCargo.FinIncluido & "' Metodo='" & oCargo.Metodo & "' ValorCalculado='20000' Valor='20000' CUOTAI='1' CUOTAF='12' /></Cuotas>' /> "
                oCargo.Valor = dSeguro
            ElseIf oCargo.Nombre = "FIANZA" Then
                oCargo.Valor = dFianza
            End If
        Next
    End Sub

    ''' <summary>
    ''' Turns a variable-rate schedule into an AmortizacionVar document for the current Idkatios and
    ''' the given account. Each /AVARIABLES/AVARIABLE node yields two Cuota elements with the same
    ''' NoCuota and FechaVencimiento: one with Concepto CAPITAL taken from CAPITAL_CUOTA and one
    ''' with Concepto TASA taken from TASA_INTERES. For example, a node with NoCUOTA='3' produces
    ''' two Cuota entries numbered 3. Input with no AVARIABLE nodes gives an empty Amortizacion
    ''' element.
    ''' </summary>
    Public Function getXMLVar(ByVal xVar As String, ByVal sIDCuentas As String) As Xml.XmlDocument

        Dim xmlVariables As New Xml.XmlDocument
        Dim xmlReturn As String = "<AmortizacionVar>"
        Dim xmlAPL As New Xml.XmlDocument


        xmlVariables.LoadXml(xVar)
        xmlReturn += "<Amortizacion IdKatios='" & Me.Idkatios & "' idCuenta='" & sIDCuentas & "' Tablero='PRESTAMO'>"

        For Each nodoVar As Xml.XmlNode In xmlVariables.SelectNodes("/AVARIABLES/AVARIABLE")

            ' A node missing any of the four attributes read here raises a NullReferenceException.
            ' Attribute values are pasted into the markup as they are, so an apostrophe, < or & in
            ' them makes the LoadXml below throw.
            xmlReturn += "<Cuota NoCuota='" & nodoVar.Attributes("NoCUOTA").Value & "' FechaVencimiento='" & nodoVar.Attributes("FECHA_VENCIMIENTO").Value & "' Concepto='CAPITAL' Valor='" & nodoVar.Attributes("CAPITAL_CUOTA").Value & "' /> "
            xmlReturn += "<Cuota NoCuota='" & nodoVar.Attributes("NoCUOTA").Value & "' FechaVencimiento='" & nodoVar.Attributes("FECHA_VENCIMIENTO").Value & "' Concepto='TASA' Valor='" & nodoVar.Attributes("TASA_INTERES").Value & "' /> "

        Next

        xmlReturn += "</Amortizacion>"

        xmlReturn += "</AmortizacionVar>"
        ' Parsing the concatenated string checks that the built markup is well formed before it is
        ' returned as a document.
        xmlAPL.LoadXml(xmlReturn)


        Return xmlAPL

    End Function

    Public Sub modificarVenta(ByVal CuotasVendidas As Integer, ByVal oProyVenta As PrisaDex.ProyVentas, ByVal plazo As Integer)

        Dim xmlResult As New Xml.XmlDocument
        Dim serializer As Xml.Serialization.XmlSerializer
        Dim sParametros As String
        Dim xmlParametros As New Xml.XmlDocument
        sParametros = ""
        ' Only Proyecto is read from the argument. The project is reloaded from storage, so
        ' changes made to the passed object that were never saved are not sent.
        oProyVenta = get_ProYVentasC(oProyVenta.Proyecto, 0, -1)
        Dim listaFones As New List(Of PrisaDex.Fondeador)
        Dim oFondeador As New PrisaDex.Fondeador
        listaFones = get_Fondeadores()
        ' Funders are looked up by a 'TipoDoc-NoDoc' key built from the project's funder document
        ' fields. The other methods build the key the same way.
        oFondeador = get_FondeadoreXDocumento(oProyVenta.TDocFondeador & "-" & oProyVenta.NDocFondeador)

        ' Takes the payment date from the first detail row, so the reloaded project must have at
        ' least one detail or this line throws.
        oProyVenta.FPPago = oProyVenta.Detalle(0).FPPago

        Dim xmlProyVenta As New Xml.XmlDocument
        serializer = New Xml.Serialization.XmlSerializer(GetType(PrisaDex.ProyVentas))

        Using ms As New IO.MemoryStream
            serializer.Serialize(ms, oProyVenta)
            ms.Flush()
            ' Rewinding is needed because Serialize leaves the stream position at the end, and
            ' Load would otherwise start reading there.
            ms.Seek(0, IO.SeekOrigin.Begin)
            xmlProyVenta.Load(ms)
        End Using

        sParametros += "<Titulos>"
        ' Installments 1 to CuotasVendidas are marked Aplica='True' and the rest, up to plazo,
        ' Aplica='False'. For example, CuotasVendidas=3 and plazo=5 gives 1–3 True and 4–5 False.
        ' If CuotasVendidas is at least plazo, the second loop runs zero times.
        For i As Integer = 1 To CuotasVendidas
            sParametros += "<Titulo "
            sParametros += "Cuota ='" & i & "' "
            sParametros += "Aplica ='True' "
            sParametros += "NoCheque ='' "
            sParametros += "Banco ='' "
            sParametros += "CuentaB ='' "
            sParametros += "CodBanco ='' "
            sParametros += " />"
        Next
        For i As Integer = CuotasVendidas + 1 To plazo
            sParametros += "<Titulo "
            sParametros += "Cuota ='" & i & "' "
            sParametros += "Aplica ='False' "
            sParametros += "NoCheque ='' "
            sParametros += "Banco ='' "
            sParametros += "CuentaB ='' "
            sParametros += "CodBanco ='' "
            sParametros += " />"
        Next
        ' The Adicional element carries the funder's reserve process and reserve percentage plus
        ' the destination account, next to the Titulo entries.
        sParametros += "<Adicional ProcesoFR ='" & oFondeador.ProcesoFR & "' ValorFR='" & CStr(oFondeador.FReserva) & "' ctaDestino = '" & oProyVenta.idcuentaDestino & "' />"
        sParametros += "</Titulos>"
        xmlParametros.LoadXml(sParametros)

        ' Sends the serialized project and the parameters as a VENTA modification.
        xmlResult = ModificarProyecto(xmlProyVenta.OuterXml, xmlParametros.OuterXml, "VENTA", "1")

    End Sub

    ''' <summary>
    ''' Creates and registers a new sale project for the funder of proyectoVentaTEMP, taking the
    ''' rate and purchase date from the arguments and FPPago and Metodologia from the template. Any
    ''' exception in the body is caught and Nothing is returned, so callers must check for Nothing.
    ''' </summary>
    Private Function addProyREVenta(ByVal proyectoVentaTEMP As PrisaDex.ProyVentas, ByVal sTasa As String, ByVal dFechaCompra As Date) As PrisaDex.ProyVentas
        Try
            Dim XmlParamBlanco As New Xml.XmlDocument
            Dim ResultadoPcaja As Xml.XmlDocument
            Dim XmlParamCatTem As Xml.XmlDocument
            Dim xmlCaja As Xml.XmlDocument
            Dim oFondeador As New PrisaDex.Fondeador
            Dim responsexml As Xml.XmlDocument
            Dim oProyVenta As New PrisaDex.ProyVentas


            oFondeador = get_FondeadoreXDocumento(proyectoVentaTEMP.TDocFondeador & "-" & proyectoVentaTEMP.NDocFondeador)

            oProyVenta.TDocFondeador = oFondeador.TipoDoc
            oProyVenta.NDocFondeador = oFondeador.NoDoc
            oProyVenta.TDocF = gsTDocUsuarioActual
            oProyVenta.NDocF = gsUsuarioActual
            ' Creation and process dates are stored as text in yyyy/MM/dd form, taken from the
            ' current clock.
            oProyVenta.FCreacion = Format(Now, "yyyy/MM/dd")
            oProyVenta.FProceso = Format(Now, "yyyy/MM/dd")
            oProyVenta.NoOperaciones = 0
            oProyVenta.ValorFacial = 0
            oProyVenta.ValorNegociado = 0
            oProyVenta.Estado = ""


            oProyVenta.Anualidad = oFondeador.Anualidad
            oProyVenta.Fhabiles = oFondeador.Habiles
            oProyVenta.Fseguro = oFondeador.ISeguros
            oProyVenta.F4xmilCont = oFondeador.XMilContable
            oProyVenta.F4xmilNeg = oFondeador.AplicaIva
            oProyVenta.PFR1 = oFondeador.FReserva
            oProyVenta.PFR2 = oFondeador.FReserva2
            oProyVenta.PTasa = sTasa
            oProyVenta.Proceso = 1
            oProyVenta.FCompra = dFechaCompra
            oProyVenta.Tipo = "Venta"
            ' The annuity base is set to 365 whatever the funder's Anualidad value copied above.
            oProyVenta.ValorAnualidad = 365
            oProyVenta.CuentaFR = oFondeador.CuentaFR
            oProyVenta.CuentaFR2 = oFondeador.CuentaFR2
            oProyVenta.FPPago = proyectoVentaTEMP.FPPago
            oProyVenta.Metodologia = proyectoVentaTEMP.Metodologia

            'codigo del tipo de ctivo
            Dim nomProyecto As String
            nomProyecto = "VENTA Fondeador " & oFondeador.Nombre

            XmlParamCatTem = New Xml.XmlDocument
            XmlParamCatTem.LoadXml("<CATEGORIAS></CATEGORIAS>")

            responsexml = New Xml.XmlDocument

            ' tipoCtivo selects how the project's Ctivo is obtained. For a value other than 1, 2
            ' or 4 no branch runs, and Ctivo and CodCtivo keep their defaults.
            If oFondeador.tipoCtivo = "1" Then
                xmlCaja = caja_Administrativo(Now, gsTDocUsuarioActual, gsUsuarioActual, nomProyecto, XmlParamCatTem, 0, "6901", "0", "", 0, "0502", "", XmlParamBlanco, Nothing, "", "", "", "", "", -1)
                Dim admin As New AdminXml(xmlCaja)
                oProyVenta.Ctivo = CLng(admin.XmlTraerValor("/RESPUESTA/TRANSACCION/@Ctivo"))
                oProyVenta.CodCtivo = CLng(admin.XmlTraerValor("/RESPUESTA/TRANSACCION/@CodCtivo"))
                ' Type 1 takes Ctivo and CodCtivo from attributes of the caja_Administrativo
                ' response and left-pads Ctivo to five digits, so 42 becomes 00042. A missing or
                ' non-numeric attribute makes CLng throw, and the method returns Nothing.
                oProyVenta.Ctivo = Format(CLng(oProyVenta.Ctivo), "00000")
            ElseIf oFondeador.tipoCtivo = "2" Then
                oProyVenta.CodCtivo = 0
                ' Type 2 makes no cash transaction. Ctivo is '995', then tomorrow's date as six
                ' ddMMyy digits, then '77', then the funder's remittance value from
                ' getRemesaFondeador, and CodCtivo is 0.
                oProyVenta.Ctivo = "995" & (New DateTime(Now.AddDays(1).Year, Now.AddDays(1).Month, Now.AddDays(1).Day).ToString("ddMMyy")) & "77" & getRemesaFondeador(oFondeador.NoDoc, oFondeador.TipoDoc)

            ElseIf oFondeador.tipoCtivo = "4" Then
                xmlCaja = caja_Administrativo(Now, gsTDocUsuarioActual, gsUsuarioActual, nomProyecto, XmlParamCatTem, 0, "6901", "0", "", 0, "0502", "", XmlParamBlanco, Nothing, "", "", "", "", "", -1)
                Dim adminTemp As New AdminXml(xmlCaja)
                ' Type 4 derives Ctivo from the funder's own CodCtivo through
                ' get_CtivoFondondeador. That CodCtivo must convert to Int32.
                oProyVenta.Ctivo = get_CtivoFondondeador(oFondeador.CodCtivo, Nothing)
                oProyVenta.CodCtivo = Convert.ToInt32(oFondeador.CodCtivo)
            End If

            ' The project number is the part before the first hyphen of the value returned for
            ' code 0805.
            oProyVenta.Proyecto = get_CtivoFondo("0805", True).Split("-")(0)
            oProyVenta.Nombre = nomProyecto & " " & oProyVenta.Ctivo

            'Proceso
            responsexml = New Xml.XmlDocument
            responsexml = empresa_ProcesosV2("VENTA")

            If responsexml.InnerXml <> "" Then
                ' The initial state is the DESTINO of the SUBESTADO whose SubEstadoOri is empty,
                ' that is, the transition out of no state. If that node is absent, the property
                ' access throws and the method returns Nothing. An empty response leaves the
                ' states unset.
                oProyVenta.Estado = responsexml.SelectSingleNode("RESPUESTA/PRO/ESTADO/SUBESTADO[@SubEstadoOri='']/DESTINO").Attributes.GetNamedItem("SubEstadoDes").Value
                oProyVenta.EstadoP = responsexml.SelectSingleNode("RESPUESTA/PRO/ESTADO/SUBESTADO[@SubEstadoOri='']/DESTINO").Attributes.GetNamedItem("EstDestino").Value
                oProyVenta.EstadoGeneral = responsexml.SelectSingleNode("RESPUESTA/PRO/ESTADO/SUBESTADO[@SubEstadoOri='']/DESTINO").Attributes.GetNamedItem("EstadoGeneral").Value
            End If
            oProyVenta.EstadoA = String.Empty
            oProyVenta.EstadoPA = String.Empty
            oProyVenta.Observacion = nomProyecto & " " & oProyVenta.Ctivo
            ' Registers the finished project with the cash process under code CRVT, using the
            ' project number both in the description and as a parameter.
            ResultadoPcaja = caja_AdministrativoProyectos(Now.Date, gsTDocUsuarioActual, gsUsuarioActual, nomProyecto & " " & oProyVenta.Proyecto, XmlParamCatTem, 0, "6901", gsIdKatios, "CRVT", 0, "0502", oProyVenta.Proyecto, oProyVenta, "VENTA", "", "", "", "")
            Return oProyVenta
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Builds the project the same way as addProyREVenta, except that the funder document, Tasa,
    ''' FVenta and FechaPago come from attributes of the /VENTA root in sVentas, and Metodologia is
    ''' optional. A missing required attribute or malformed XML ends in the catch, and Nothing is
    ''' returned.
    ''' </summary>
    Private Function addProyVenta(ByVal sVentas As String) As PrisaDex.ProyVentas
        Try
            Dim XmlParamBlanco As New Xml.XmlDocument
            Dim resultadoC As New Xml.XmlDocument

            Dim ResultadoPcaja As Xml.XmlDocument
            Dim XmlParamCatTem As Xml.XmlDocument
            Dim xmlCaja As Xml.XmlDocument
            Dim oFondeador As New PrisaDex.Fondeador
            Dim responsexml As Xml.XmlDocument
            Dim oProyVenta As New PrisaDex.ProyVentas

            resultadoC.LoadXml(sVentas)
            oFondeador = get_FondeadoreXDocumento(resultadoC.SelectSingleNode("/VENTA/@TDocFondeador").InnerText & "-" & resultadoC.SelectSingleNode("/VENTA/@NDocFondeador").InnerText)

            oProyVenta.TDocFondeador = oFondeador.TipoDoc
            oProyVenta.NDocFondeador = oFondeador.NoDoc
            oProyVenta.TDocF = gsTDocUsuarioActual
            oProyVenta.NDocF = gsUsuarioActual
            oProyVenta.FCreacion = Format(Now, "yyyy/MM/dd")
            oProyVenta.FProceso = Format(Now, "yyyy/MM/dd")
            oProyVenta.NoOperaciones = 0
            oProyVenta.ValorFacial = 0
            oProyVenta.ValorNegociado = 0
            oProyVenta.Estado = ""


            oProyVenta.Anualidad = oFondeador.Anualidad
            oProyVenta.Fhabiles = oFondeador.Habiles
            oProyVenta.Fseguro = oFondeador.ISeguros
            oProyVenta.F4xmilCont = oFondeador.XMilContable
            oProyVenta.F4xmilNeg = oFondeador.AplicaIva
            oProyVenta.PFR1 = oFondeador.FReserva
            oProyVenta.PFR2 = oFondeador.FReserva2
            oProyVenta.PTasa = resultadoC.SelectSingleNode("/VENTA/@Tasa").InnerText
            oProyVenta.Proceso = 1
            ' The sale date in FVenta becomes the project's purchase date.
            oProyVenta.FCompra = resultadoC.SelectSingleNode("/VENTA/@FVenta").InnerText
            oProyVenta.Tipo = "Venta"
            oProyVenta.ValorAnualidad = 365
            oProyVenta.CuentaFR = oFondeador.CuentaFR
            oProyVenta.CuentaFR2 = oFondeador.CuentaFR2
            oProyVenta.FPPago = resultadoC.SelectSingleNode("/VENTA/@FechaPago").InnerText
            If resultadoC.SelectSingleNode("/VENTA/@Metodologia") IsNot Nothing Then
                oProyVenta.Metodologia = resultadoC.SelectSingleNode("/VENTA/@Metodologia").InnerText
            End If

            'codigo del tipo de ctivo
            Dim nomProyecto As String
            nomProyecto = "VENTA Fondeador " & oFondeador.Nombre

            XmlParamCatTem = New Xml.XmlDocument
            XmlParamCatTem.LoadXml("<CATEGORIAS></CATEGORIAS>")

            responsexml = New Xml.XmlDocument

            ' Ctivo selection follows the same three tipoCtivo cases as in addProyREVenta.
            If oFondeador.tipoCtivo = "1" Then
                xmlCaja = caja_Administrativo(Now, gsTDocUsuarioActual, gsUsuarioActual, nomProyecto, XmlParamCatTem, 0, "6901", "0", "", 0, "0502", "", XmlParamBlanco, Nothing, "", "", "", "", "", -1)
                Dim admin As New AdminXml(xmlCaja)
                oProyVenta.Ctivo = CLng(admin.XmlTraerValor("/RESPUESTA/TRANSACCION/@Ctivo"))
                oProyVenta.CodCtivo = CLng(admin.XmlTraerValor("/RESPUESTA/TRANSACCION/@CodCtivo"))
                oProyVenta.Ctivo = Format(CLng(oProyVenta.Ctivo), "00000")
            ElseIf oFondeador.tipoCtivo = "2" Then
                oProyVenta.CodCtivo = 0
                oProyVenta.Ctivo = "995" & (New DateTime(Now.AddDays(1).Year, Now.AddDays(1).Month, Now.AddDays(1).Day).ToString("ddMMyy")) & "77" & getRemesaFondeador(oFondeador.NoDoc, oFondeador.TipoDoc)

            ElseIf oFondeador.tipoCtivo = "4" Then
                xmlCaja = caja_Administrativo(Now, gsTDocUsuarioActual, gsUsuarioActual, nomProyecto, XmlParamCatTem, 0, "6901", "0", "", 0, "0502", "", XmlParamBlanco, Nothing, "", "", "", "", "", -1)
                Dim adminTemp As New AdminXml(xmlCaja)
                oProyVenta.Ctivo = get_CtivoFondondeador(oFondeador.CodCtivo, Nothing)
                oProyVenta.CodCtivo = Convert.ToInt32(oFondeador.CodCtivo)
            End If

            oProyVenta.Proyecto = get_CtivoFondo("0805", True).Split("-")(0)
            oProyVenta.Nombre = nomProyecto & " " & oProyVenta.Ctivo

            'Proceso
            responsexml = New Xml.XmlDocument
            responsexml = empresa_ProcesosV2("VENTA")

            If responsexml.InnerXml <> "" Then
                oProyVenta.Estado = responsexml.SelectSingleNode("RESPUESTA/PRO/ESTADO/SUBESTADO[@SubEstadoOri='']/DESTINO").Attributes.GetNamedItem("SubEstadoDes").Value
                oProyVenta.EstadoP = responsexml.SelectSingleNode("RESPUESTA/PRO/ESTADO/SUBESTADO[@SubEstadoOri='']/DESTINO").Attributes.GetNamedItem("EstDestino").Value
                oProyVenta.EstadoGeneral = responsexml.SelectSingleNode("RESPUESTA/PRO/ESTADO/SUBESTADO[@SubEstadoOri='']/DESTINO").Attributes.GetNamedItem("EstadoGeneral").Value
            End If
            oProyVenta.EstadoA = String.Empty
            oProyVenta.EstadoPA = String.Empty
            oProyVenta.Observacion = nomProyecto & " " & oProyVenta.Ctivo
            ResultadoPcaja = caja_AdministrativoProyectos(Now.Date, gsTDocUsuarioActual, gsUsuarioActual, nomProyecto & " " & oProyVenta.Proyecto, XmlParamCatTem, 0, "6901", gsIdKatios, "CRVT", 0, "0502", oProyVenta.Proyecto, oProyVenta, "VENTA", "", "", "", "")
            Return oProyVenta
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Fills oPV with the funder's settings, serializes it and registers each loan listed in
    ''' ctivoVenta as a VENTA detail. lerror is 0 only when all loans register. On the first failure
    ''' it is set to -1 and processing stops, and loans registered before that point stay
    ''' registered.
    ''' </summary>
    Private Sub cargarPrestamoReVenta(ByVal proyectoVentaTemp As PrisaDex.ProyVentas, ByVal oPV As PrisaDex.ProyVentas, ByRef lerror As Long, ByVal ctivoVenta As String, ByVal sXmlParametros As String)
        Try
            Dim listPvd As New List(Of PrisaDex.ProyVentasDetalle)
            Dim xmlProyVentas As Xml.XmlDocument
            Dim resultado As New Xml.XmlDocument
            Dim listaFestivos As New List(Of PrisaDex.Festivos)

            listaFestivos = get_Festivos()
            Dim oproy2 As New PrisaDex.ProyVentas
            oproy2 = oPV
            ' Errors while copying the funder settings are swallowed. A failed lookup or a
            ' template without details leaves oproy2 partly filled, and processing continues.
            Try
                Dim oFondeador As New PrisaDex.Fondeador
                oFondeador = get_FondeadoreXDocumento(oproy2.TDocFondeador & "-" & oproy2.NDocFondeador)

                oproy2.TDocFondeador = oFondeador.TipoDoc
                oproy2.NDocFondeador = oFondeador.NoDoc
                oproy2.TDocF = gsTDocUsuarioActual
                oproy2.NDocF = gsUsuarioActual
                oproy2.FCreacion = Format(Now, "yyyy/MM/dd")
                oproy2.FProceso = Format(Now, "yyyy/MM/dd")
                oproy2.NoOperaciones = 0
                oproy2.ValorFacial = 0
                oproy2.ValorNegociado = 0
                oproy2.Estado = ""


                oproy2.Anualidad = oFondeador.Anualidad
                oproy2.Fhabiles = oFondeador.Habiles
                oproy2.Fseguro = oFondeador.ISeguros
                oproy2.F4xmilCont = oFondeador.XMilContable
                oproy2.F4xmilNeg = oFondeador.AplicaIva
                oproy2.PFR1 = oFondeador.FReserva
                oproy2.PFR2 = oFondeador.FReserva2
                oproy2.Proceso = 1
                oproy2.FechaLimiteVTA = oFondeador.FechaLimiteVTA

                oproy2.Tipo = "Venta"
                ' The payment date comes from the template's first detail row, not from oPV.
                oproy2.FPPago = proyectoVentaTemp.Detalle(0).FPPago

                oproy2.CuentaFR = oFondeador.CuentaFR
                oproy2.CuentaFR2 = oFondeador.CuentaFR2

            Catch ex As Exception

            End Try

            ' Handles a Nothing oPV. The copy above fails silently in that case, so this check is
            ' where the problem is reported.
            If oproy2 Is Nothing Then
                lerror = -1
                Exit Sub
            End If

            xmlProyVentas = New Xml.XmlDocument
            Dim serializerEnviar As New Xml.Serialization.XmlSerializer(GetType(PrisaDex.ProyVentas))

            Using ms As New IO.MemoryStream
                serializerEnviar.Serialize(ms, oproy2)
                ms.Flush()
                ms.Seek(0, IO.SeekOrigin.Begin)
                xmlProyVentas.Load(ms)
            End Using
            Dim sCtivoDetalle As String
            ' ctivoVenta holds one loan identifier per line, split on vbNewLine (CR+LF). A
            ' trailing newline yields an empty last entry, which is looked up as 'C-'.
            For Each sPrestamo As String In ctivoVenta.Split(New String() {vbNewLine}, StringSplitOptions.None)

                resultado = New Xml.XmlDocument
                Dim sCtivoPrestamo As String = ""
                Try
                    sCtivoDetalle = "/RESPUESTA/Prstms/@IdPrestamo"
                    ' Each loan is looked up with a 'C-' prefix for the current Idkatios. A
                    ' missing IdPrestamo node raises an exception inside the Try and ends the run
                    ' with -1.
                    sCtivoPrestamo = get_PrestamoxPersona(gsIdKatios, "C-" & sPrestamo).SelectSingleNode(sCtivoDetalle).InnerText
                Catch ex As Exception
                    lerror = -1
                    Exit Sub
                End Try
                resultado = registrarDetalleProyecto(xmlProyVentas.OuterXml, sCtivoPrestamo, "VENTA", "15", sXmlParametros, 0)
                ' A loan counts as registered when the response has no ERROR element or its ERROR
                ' text equals 0.
                If resultado.DocumentElement.SelectSingleNode("ERROR") Is Nothing OrElse resultado.DocumentElement.SelectSingleNode("ERROR").InnerText = 0 Then
                Else
                    lerror = -1
                    Exit Sub
                End If

            Next
            ' Reached only after every line has registered.
            lerror = 0

        Catch ex As Exception
            lerror = -1
        End Try
    End Sub

End Class
