' Builds sales projects of loans ("PROYECTOS DE VENTAS") and books them. Books procedures as well,
' and answers lookups about loans already placed with a Fondeador. caja_AdmininProyVentasMGR fills
' a ProyVentas object from the Fondeador's conditions and from the XML node's attributes. It then
' books the object through caja_AdministrativoProyVentasMGR, which hands it to a new Caja, and on
' a zero ERROR it advances the VENTA process through RNProceso. caja_AdministrativoTramiteMGR
' follows the same booking-then-state pattern for TRAMITE processes via caja_Admin. All booking
' paths exchange XML responses shaped as RESPUESTA with ERROR and DESCRIPCION, where only ERROR
' "0" lets the state change run.
Imports RenveRex.Comunes.EstadoMsj
Imports PrisaDex
Imports Trace
Imports KTSAccesoDatos
Imports System.Data.SqlClient
Imports RenveRex.Comunes
Imports ElraZo

Imports RenveRex.Metodologia


Imports RenveRex.Fachada
Imports System.Xml

Imports System.Security.Cryptography


Partial Public Class FRNKatios


    '**************************************************************************************************************************************
    '*************************************              PROYECTOS DE VENTAS                   *********************************************
    '*************************************************************************************************************************************


    Public Function caja_AdmininProyVentasMGR(ByVal isIdKatios As String, ByVal isTDocUsu As String, ByVal isNDocUsu As String, ByVal isIPOrigen As String, _
                                         ByVal idfecha As Date, ByVal isDato1 As String, ByVal isDato2 As String, isRef2 As String, oProyVenta As ProyVentas, ByVal ibAplicaProceso As Boolean, nodo As XmlNode, oCmdEjecutar As SqlCommand) As XmlElement

        ' Mutates the caller's oProyVenta in place. It fills it from the Fondeador record and from
        ' the node, books it with fixed arguments, and, only when ibAplicaProceso is True and
        ' booking returns ERROR "0", changes the VENTA process state. It returns the root of the
        ' booking response, or of an error response that replaced it. isIPOrigen, idfecha, isDato1
        ' and isRef2 are accepted but not read here.
        we7Trace.GetInstance.escribir(we7Trace.TraceLevel.INFO, "prestamo_AddVentaMGR  caja_AdmininProyVentasMGR ", "Entro")

        Dim ocargo As ventaCargos
        Dim ssegDescripcion As String
        Dim soxml_respuesta As New XmlDocument
        Dim soxmlaux As New XmlDocument
        Dim xmlCATEGORIAS As New XmlDocument
        Dim oMon As Fondeador
        Dim xmlAdicionFondo As New XmlDocument

        ocargo = New ventaCargos

        'INICIA TRAER CONDICIONES DEL FONDO
        we7Trace.GetInstance.escribir(we7Trace.TraceLevel.INFO, "prestamo_AddVentaMGR  caja_AdmininProyVentasMGR Inicia traer Fondeador", "TDocFondeador:" + Trim(nodo.Attributes("TDocFondeador").Value) + " NDocFondeador:" + Trim(nodo.Attributes("NDocFondeador").Value))
        oMon = New Fondeador

        ' The lookup key joins the trimmed type and number with a hyphen, so TDocFondeador "NIT"
        ' and NDocFondeador "900" give "NIT-900". The node must carry both attributes.
        oMon = get_FondeadoreXDocumento(Trim(nodo.Attributes("TDocFondeador").Value) + "-" + Trim(nodo.Attributes("NDocFondeador").Value))

        we7Trace.GetInstance.escribir(we7Trace.TraceLevel.INFO, "prestamo_AddVentaMGR  caja_AdmininProyVentasMGR Fin traer Fondeador", "TDocFondeador:" + Trim(nodo.Attributes("TDocFondeador").Value) + " NDocFondeador:" + Trim(nodo.Attributes("NDocFondeador").Value))

        ' The Fondeador identity on the project comes from the looked-up record rather than from
        ' the node, while TDocF/NDocF record the acting user's document.
        oProyVenta.TDocFondeador = oMon.TipoDoc
        oProyVenta.NDocFondeador = oMon.NoDoc
        oProyVenta.TDocF = isTDocUsu
        oProyVenta.NDocF = isNDocUsu

        ' Formatting to "yyyy/MM/dd" and parsing back with CDate drops the time, so FCreacion is
        ' today at midnight.
        oProyVenta.FCreacion = CDate(Format(Now, "yyyy/MM/dd"))
        oProyVenta.FProceso = Format(Now, "yyyy/MM/dd")

        we7Trace.GetInstance.escribir(we7Trace.TraceLevel.INFO, "prestamo_AddVentaMGR  caja_AdmininProyVentasMGR Anualidad", "Anualidad: " & oMon.Anualidad)
        oProyVenta.Anualidad = oMon.Anualidad

        we7Trace.GetInstance.escribir(we7Trace.TraceLevel.INFO, "prestamo_AddVentaMGR  caja_AdmininProyVentasMGR Habiles", "Habiles: " & oMon.Habiles)
        oProyVenta.Fhabiles = oMon.Habiles

        we7Trace.GetInstance.escribir(we7Trace.TraceLevel.INFO, "prestamo_AddVentaMGR  caja_AdmininProyVentasMGR ISeguros", "ISeguros: " & oMon.ISeguros)
        oProyVenta.Fseguro = oMon.ISeguros

        we7Trace.GetInstance.escribir(we7Trace.TraceLevel.INFO, "prestamo_AddVentaMGR  caja_AdmininProyVentasMGR XMilContable", "XMilContable: " & oMon.XMilContable)
        oProyVenta.F4xmilCont = oMon.XMilContable

        we7Trace.GetInstance.escribir(we7Trace.TraceLevel.INFO, "prestamo_AddVentaMGR  caja_AdmininProyVentasMGR AplicaIva", "AplicaIva: " & oMon.AplicaIva)
        ' F4xmilNeg receives the Fondeador's AplicaIva value, as written.
        oProyVenta.F4xmilNeg = oMon.AplicaIva

        we7Trace.GetInstance.escribir(we7Trace.TraceLevel.INFO, "prestamo_AddVentaMGR  caja_AdmininProyVentasMGR FReserva", "FReserva: " & oMon.FReserva)
        oProyVenta.PFR1 = oMon.FReserva

        we7Trace.GetInstance.escribir(we7Trace.TraceLevel.INFO, "prestamo_AddVentaMGR  caja_AdmininProyVentasMGR FReserva2", "FReserva2: " & oMon.FReserva2)
        oProyVenta.PFR2 = oMon.FReserva2

        'FIN TRAER CONDICIONES DEL FONDO

        ' *TASA *
        If Not nodo.Attributes("Tasa") Is Nothing Then
            we7Trace.GetInstance.escribir(we7Trace.TraceLevel.INFO, "prestamo_AddVentaMGR  caja_AdmininProyVentasMGR Tasa", "Tasa: " & nodo.Attributes("Tasa").Value)
        Else
            we7Trace.GetInstance.escribir(we7Trace.TraceLevel.INFO, "prestamo_AddVentaMGR  caja_AdmininProyVentasMGR Tasa", "No tiene tasa")
        End If
        ' The If above only chooses the trace message; Tasa is read either way, so the node is
        ' expected to carry it.
        oProyVenta.PTasa = nodo.Attributes("Tasa").Value

        ' *NO OPERACIONES* - Parqueo
        oProyVenta.NoOperaciones = 0
        ' Counters and amounts start at zero and Proceso at 1 before booking; nothing in this
        ' method recomputes them.
        oProyVenta.ValorFacial = 0
        oProyVenta.ValorNegociado = 0
        oProyVenta.Proceso = 1

        ' *FECHA COMPRA
        If Not nodo.Attributes("FVenta") Is Nothing Then
            we7Trace.GetInstance.escribir(we7Trace.TraceLevel.INFO, "prestamo_AddVentaMGR  caja_AdmininProyVentasMGR FVenta", "FVenta: " & nodo.Attributes("FVenta").Value)
        Else
            we7Trace.GetInstance.escribir(we7Trace.TraceLevel.INFO, "prestamo_AddVentaMGR  caja_AdmininProyVentasMGR FVenta", "No tiene FVenta")
        End If
        ' Like Tasa, FVenta is read whatever branch was traced, and it becomes the project's
        ' FCompra.
        oProyVenta.FCompra = nodo.Attributes("FVenta").Value

        ' CodCtivo is converted with CInt, so the Fondeador's value must be an integer string. It
        ' is later part of the process key.
        oProyVenta.CodCtivo = CInt(oMon.CodCtivo)

        ' Only presence of PRESERVA is logged here; its value is validated and parsed in the
        ' retenidos block below.
        If Not nodo.Attributes("PRESERVA") Is Nothing Then
            we7Trace.GetInstance.escribir(we7Trace.TraceLevel.INFO, "prestamo_AddVentaMGR  caja_AdmininProyVentasMGR PRESERVA", "PRESERVA: " & nodo.Attributes("PRESERVA").Value)
        Else
            we7Trace.GetInstance.escribir(we7Trace.TraceLevel.INFO, "prestamo_AddVentaMGR  caja_AdmininProyVentasMGR PRESERVA", "No tiene PRESERVA")
        End If

        ' When Metodologia is absent, whatever value oProyVenta already held is kept.
        If Not nodo.Attributes("Metodologia") Is Nothing Then
            oProyVenta.Metodologia = nodo.Attributes("Metodologia").Value
            we7Trace.GetInstance.escribir(we7Trace.TraceLevel.INFO, "prestamo_AddVentaMGR  caja_AdmininProyVentasMGR Metodologia", "Metodologia: " & oProyVenta.Metodologia)
        Else
            we7Trace.GetInstance.escribir(we7Trace.TraceLevel.INFO, "prestamo_AddVentaMGR  caja_AdmininProyVentasMGR Metodologia", "No tiene Metodologia")

        End If

        'retenidos
        If Not (nodo.Attributes("PRESERVA") Is Nothing OrElse
                nodo.Attributes("PRESERVA").Value.Trim = "" OrElse
                Not IsNumeric(nodo.Attributes("PRESERVA").Value.Trim)) Then
            ' PRetenida is set from PRESERVA only if the attribute exists, is not blank after
            ' trimming and passes IsNumeric (current culture); otherwise it is 0. For example
            ' "2.5" gives 2.5, while "" or "abc" give 0.
            oProyVenta.PRetenida = CType(nodo.Attributes("PRESERVA").Value, Decimal)
        Else
            we7Trace.GetInstance.escribir(we7Trace.TraceLevel.INFO, "prestamo_AddVentaMGR  caja_AdmininProyVentasMGR PRESERVA", "PRESERVA se retoma 0 debido a que el valor viene vacío")
            oProyVenta.PRetenida = 0
        End If

        ' This description, built from the Fondeador's name, is reused for Nombre, Observacion and
        ' the booking description, each followed by a space and the Ctivo.
        ssegDescripcion = "VENTA Fondeador " & oMon.Nombre
        'SOBRECOLATERAL
        If Not nodo.Attributes("SOBRECOLATERAL") Is Nothing Then
            ' Each optional charge is appended only when its attribute exists, is numeric and is
            ' greater than zero. SOBRECOLATERAL="1.5" adds a NUMERIC charge of 1.5, while "0" or
            ' "-1" adds nothing. Charges go onto the existing CargosLista, which is not cleared
            ' first.
            If Not nodo.Attributes("SOBRECOLATERAL").Value Is Nothing AndAlso
                    IsNumeric(nodo.Attributes("SOBRECOLATERAL").Value) AndAlso
                    CDbl(nodo.Attributes("SOBRECOLATERAL").Value) > 0 Then
                ocargo = New ventaCargos
                ocargo.ID = "SOBRECOLATERAL"
                ocargo.Descripcion = "SOBRECOLATERAL"
                ocargo.ValorNumeric = CType(nodo.Attributes("SOBRECOLATERAL").Value, Decimal)
                ocargo.Tipo = "NUMERIC"
                oProyVenta.CargosLista.Add(ocargo)

            End If
        End If
        'TASA DESCUENTO
        If Not nodo.Attributes("TDESCUENTO") Is Nothing Then
            ' Same rule as SOBRECOLATERAL; the charge keeps ID "TDESCUENTO" but carries the longer
            ' description.
            If Not nodo.Attributes("TDESCUENTO").Value Is Nothing AndAlso
                    IsNumeric(nodo.Attributes("TDESCUENTO").Value) AndAlso
                    CDbl(nodo.Attributes("TDESCUENTO").Value) > 0 Then
                ocargo = New ventaCargos
                ocargo.ID = "TDESCUENTO"
                ocargo.Descripcion = "TASA DESCUENTO"
                ocargo.ValorNumeric = CType(nodo.Attributes("TDESCUENTO").Value, Decimal)
                ocargo.Tipo = "NUMERIC"
                oProyVenta.CargosLista.Add(ocargo)
            End If
        End If
        'SINIESTRALIDAD
        If Not nodo.Attributes("SINIESTRALIDAD") Is Nothing Then
            ' Same positive-numeric rule; this is the third charge in list order when present.
            If Not nodo.Attributes("SINIESTRALIDAD").Value Is Nothing AndAlso
                    IsNumeric(nodo.Attributes("SINIESTRALIDAD").Value) AndAlso
                    CDbl(nodo.Attributes("SINIESTRALIDAD").Value) > 0 Then
                ocargo = New ventaCargos
                ocargo.ID = "SINIESTRALIDAD"
                ocargo.Descripcion = "SINIESTRALIDAD ESPERADA"
                ocargo.ValorNumeric = CType(nodo.Attributes("SINIESTRALIDAD").Value, Decimal)
                ocargo.Tipo = "NUMERIC"
                oProyVenta.CargosLista.Add(ocargo)
            End If
        End If
        'PREPAGOS
        If Not nodo.Attributes("PREPAGOS") Is Nothing Then
            ' Same rule; PREPAGOS is always appended last among the four optional charges.
            If Not nodo.Attributes("PREPAGOS").Value Is Nothing AndAlso
                    IsNumeric(nodo.Attributes("PREPAGOS").Value) AndAlso
                    CDbl(nodo.Attributes("PREPAGOS").Value) > 0 Then
                ocargo = New ventaCargos
                ocargo.ID = "PREPAGOS"
                ocargo.Descripcion = "PREPAGOS ESPERADO"
                ocargo.ValorNumeric = CType(nodo.Attributes("PREPAGOS").Value, Decimal)
                ocargo.Tipo = "NUMERIC"
                oProyVenta.CargosLista.Add(ocargo)
            End If
        End If

        xmlCATEGORIAS = New XmlDocument
        ' An empty CATEGORIAS root is passed as the category document to the booking call.
        xmlCATEGORIAS.LoadXml("<CATEGORIAS></CATEGORIAS>")

        ' Ctivo always comes from the node's Proyecto attribute, while Proyecto comes from
        ' IdProyecto or, when that is absent, from a newly drawn number.
        oProyVenta.Ctivo = nodo.Attributes("Proyecto").Value
        If nodo.Attributes("IdProyecto") Is Nothing Then
            ' Only the text before the first hyphen is kept, so a result of "123-X" gives Proyecto
            ' "123"; a value without a hyphen is used whole.
            oProyVenta.Proyecto = get_CtivoFondo("0805", True).Split("-")(0)
        Else
            oProyVenta.Proyecto = nodo.Attributes("IdProyecto").Value
        End If

        soxmlaux = New XmlDocument

        oProyVenta.Nombre = ssegDescripcion & " " & oProyVenta.Ctivo
        oProyVenta.Observacion = ssegDescripcion & " " & oProyVenta.Ctivo
        ' The booking receives total 0, cuenta "6901", the class's Idkatios as isDato1, isDato2
        ' unchanged, tasa 0, trx "0506" and the project number as isRef2. It also receives
        ' oCmdEjecutar, so the caller's command is carried through. The returned document is
        ' copied through OuterXml.
        soxml_respuesta.LoadXml(Me.caja_AdministrativoProyVentasMGR(Now.Date, isTDocUsu, isNDocUsu, ssegDescripcion & " " & oProyVenta.Ctivo, xmlCATEGORIAS, 0, "6901",
                                                                    Me.Idkatios, isDato2, 0, "0506", oProyVenta.Proyecto, oProyVenta, "", "", "", oCmdEjecutar).OuterXml)

        ' With ibAplicaProceso False, the booking response is returned as is and no process state
        ' changes.
        If ibAplicaProceso Then
            ' The booking response must contain /RESPUESTA/ERROR; any value other than "0" skips
            ' the state change and that response is returned.
            If soxml_respuesta.SelectSingleNode("/RESPUESTA/ERROR").InnerText = "0" Then   'si la contabilizacion fue exitosa

                ' "PROCESO" is a default only: a non-empty EstadoGeneral already set by the caller
                ' is kept.
                If Not (oProyVenta.EstadoGeneral IsNot Nothing AndAlso oProyVenta.EstadoGeneral <> String.Empty) Then
                    oProyVenta.EstadoGeneral = "PROCESO"
                End If

                ' IdDiario is read from the TRANSACCION child of the response root, linking the
                ' state change to the booked entry.
                Dim ssIdDiarioVP As String = soxml_respuesta.DocumentElement.SelectSingleNode("TRANSACCION").Attributes.GetNamedItem("IdDiario").Value
                ' The process object uses the class's current user, while the state change below
                ' passes the project's TDocF/NDocF, which hold the isTDocUsu/isNDocUsu pair.
                Dim oProceso As RNProceso = New RNProceso(isIdKatios, Me.TDocUsuarioActual, Me.gsUsuarioActual)
                Dim iResultado As Integer = 0
                ' isDato2 selects the flags: "RAPV" sets the first boolean and "CEPV" the second,
                ' and any other value sets neither. The key joins project and CodCtivo with "*",
                ' so project "45" and CodCtivo 7 give "45*7".
                If isDato2 = "RAPV" Then
                    iResultado = oProceso.cambiarEstado(isIdKatios, "VENTA", oProyVenta.Proyecto & "*" & oProyVenta.CodCtivo, oProyVenta.EstadoP, oProyVenta.Estado,
                                                oProyVenta.EstadoPA, oProyVenta.EstadoA, oProyVenta.EstadoGeneral, oProyVenta.TDocF, oProyVenta.NDocF,
                                                ssIdDiarioVP, True, False, False, "", "", Nothing, "")
                ElseIf isDato2 = "CEPV" Then
                    iResultado = oProceso.cambiarEstado(isIdKatios, "VENTA", oProyVenta.Proyecto & "*" & oProyVenta.CodCtivo, oProyVenta.EstadoP, oProyVenta.Estado,
                                                oProyVenta.EstadoPA, oProyVenta.EstadoA, oProyVenta.EstadoGeneral, oProyVenta.TDocF, oProyVenta.NDocF,
                                                ssIdDiarioVP, False, True, False, "", "", Nothing, "")
                Else
                    iResultado = oProceso.cambiarEstado(isIdKatios, "VENTA", oProyVenta.Proyecto & "*" & oProyVenta.CodCtivo, oProyVenta.EstadoP, oProyVenta.Estado,
                                                oProyVenta.EstadoPA, oProyVenta.EstadoA, oProyVenta.EstadoGeneral, oProyVenta.TDocF, oProyVenta.NDocF,
                                                ssIdDiarioVP, False, False, False, "", "", Nothing, "")
                End If
                ' 0 is success and NOHAYPROCESO is tolerated with the booking response kept. Any
                ' other code replaces the whole response, TRANSACCION included, with an error
                ' whose ERROR is that code.
                If iResultado <> 0 Then
                    If iResultado = RNProceso.Resul.NOHAYPROCESO Then
                        'es aceptable que no regrese un proceso de VENTA
                    Else
                        soxml_respuesta.LoadXml("<RESPUESTA><ERROR>" & iResultado & "</ERROR><DESCRIPCION>Error no Esperado Caja Admin ProyVentas</DESCRIPCION></RESPUESTA>")
                    End If
                End If
            End If
        End If
        Return soxml_respuesta.DocumentElement

    End Function

    Public Function caja_AdministrativoTramiteMGR(ByVal isIdKatios As String, ByVal isTDocUsu As String, ByVal isNDocUsu As String, ByVal isIPOrigen As String, _
                                         ByVal idfecha As Date, ByVal isTDocBen As String, ByVal isNDocBen As String, ByVal isDescripcion As String, ByVal ixCategoria As String, _
                                         ByVal idTotal As Double, ByVal isCuentaOrigen As String, _
                                         ByVal isDato1 As String, ByVal isDato2 As String, ByVal idTasa As Decimal, ByVal idtrx As String, isRef2 As String, _
                                         ByVal idPrestamo As String, ByVal estado As String, ByVal subestado As String, ByVal xParametros As XmlDocument, Optional subestadoAnt As String = "", Optional estadoAnt As String = "") As XmlElement

        ' Books through caja_Admin with the caller's arguments, plus Nothing and -1 in the fixed
        ' positions. On ERROR "0" it changes the TRAMITE process keyed by idPrestamo. Unlike the
        ' sales path, there is no switch to skip the state change, and any non-zero result,
        ' NOHAYPROCESO included, replaces the response.
        Dim sorespuesta As New XmlDocument
        sorespuesta.LoadXml(Me.caja_Admin(isIdKatios, isTDocUsu, isNDocUsu, isIPOrigen, idfecha, isTDocBen, isNDocBen, isDescripcion, ixCategoria, idTotal, isCuentaOrigen, isDato1, isDato2, idTasa, idtrx, isRef2, xParametros, Nothing, idPrestamo, estado, subestado, -1).OuterXml)

        If sorespuesta.SelectSingleNode("/RESPUESTA/ERROR").InnerText = "0" Then   'si la contabilizacion fue exitosa

            ' The process key is the loan id itself, and the general state is always "PROCESO".
            Dim estadoTramite As String = idPrestamo
            Dim estadoGeneral As String = "PROCESO"

            Dim ssIdDiarioVP As String = sorespuesta.DocumentElement.SelectSingleNode("TRANSACCION").Attributes.GetNamedItem("IdDiario").Value
            Dim oProceso As RNProceso = New RNProceso(isIdKatios, Me.TDocUsuarioActual, Me.gsUsuarioActual)
            Dim iResultado As Integer = 0
            ' "RASL" and "CESL" set the first and second flags respectively, mirroring RAPV/CEPV.
            ' The previous state and substate default to "" when the caller omits them.
            If isDato2 = "RASL" Then
                iResultado = oProceso.cambiarEstado(isIdKatios, "TRAMITE", estadoTramite, estado, subestado, estadoAnt, subestadoAnt, estadoGeneral,
                                                isTDocUsu, isNDocUsu, ssIdDiarioVP, True, False, False, "", "", Nothing, "")
            ElseIf isDato2 = "CESL" Then
                iResultado = oProceso.cambiarEstado(isIdKatios, "TRAMITE", estadoTramite, estado, subestado, estadoAnt, subestadoAnt, estadoGeneral,
                                           isTDocUsu, isNDocUsu, ssIdDiarioVP, False, True, False, "", "", Nothing, "")
            Else
                iResultado = oProceso.cambiarEstado(isIdKatios, "TRAMITE", estadoTramite, estado, subestado, estadoAnt, subestadoAnt, estadoGeneral,
                                               isTDocUsu, isNDocUsu, ssIdDiarioVP, False, False, False, "", "", Nothing, "")
            End If

            If iResultado <> 0 Then
                sorespuesta.LoadXml("<RESPUESTA><ERROR>" & iResultado & "</ERROR><DESCRIPCION>Error no Esperado</DESCRIPCION></RESPUESTA>")
            End If
        End If
        Return sorespuesta.DocumentElement
    End Function

    Public Function cargarCuentas(ByVal isTDoc As String, ByVal isNDoc As String) As String

        Dim soxml As New XmlDocument
        ' The profile call sits outside the Try, so its exceptions reach the caller; only the
        ' XPath navigation below is guarded.
        soxml = Me.empresa_getPersonaProfile(isTDoc, isNDoc, "", "")
        Dim ssCadena As String = String.Empty
        Dim oXMLNODEPersona As XmlNode
        Dim osCuentanodo As XmlNode
        Try

            ' Picks the PERT node of the PER whose NDoc and TDoc match the arguments, inserted as
            ' quoted XPath literals. If no PER matches, the navigation throws and the Catch
            ' returns "".
            oXMLNODEPersona = soxml.SelectSingleNode("/RESPUESTA/PER[@NDoc='" & isNDoc & "' and @TDoc='" & isTDoc & "']/PERT")
            If oXMLNODEPersona.SelectNodes("PCuentas").Count > 0 Then
                ' Only the first PCuentas is used. The string is built as
                ' description/number/bank/NDoc, for example "A/123/B/900". A missing description
                ' makes it start with "/", and a missing part is skipped without its separator.
                osCuentanodo = oXMLNODEPersona.SelectNodes("PCuentas").Item(0)
                If Not osCuentanodo.Attributes.GetNamedItem("PCDescTipoCuenta") Is Nothing Then
                    ssCadena = ssCadena & osCuentanodo.Attributes.GetNamedItem("PCDescTipoCuenta").Value
                End If
                If Not osCuentanodo.Attributes.GetNamedItem("PCNoCuenta") Is Nothing Then
                    ssCadena = ssCadena & "/" & osCuentanodo.Attributes.GetNamedItem("PCNoCuenta").Value
                End If
                If Not osCuentanodo.Attributes.GetNamedItem("PCNombreBanco") Is Nothing Then
                    ssCadena = ssCadena & "/" & osCuentanodo.Attributes.GetNamedItem("PCNombreBanco").Value
                End If
                ssCadena = ssCadena & "/" & isNDoc
            End If

            ' With no PCuentas the result is "", since the string is only built inside the If.
            cargarCuentas = ssCadena
        Catch ex As Exception
            cargarCuentas = String.Empty
        End Try

    End Function
    Public Function caja_AdministrativoProyVentasMGR(ByVal idfecha As Date, ByVal isTDoc As String, ByVal isNDoc As String, ByVal isDescripcion As String, _
                ByVal ixCategoria As XmlDocument, _
               ByVal idTotal As Double, ByVal isCuentaOrigen As String, _
               ByVal isDato1 As String, ByVal isDato2 As String, ByVal idTasa As Decimal, ByVal idTrx As String, isRef2 As String, Optional ByVal ioSolicitud As ProyVentas = Nothing, Optional ByVal idPrestamo As String = "", Optional ByVal estado As String = "", Optional ByVal subestado As String = "", Optional ByVal oCmdEjecutar As SqlCommand = Nothing) As XmlDocument
        ' Each call builds a new ListaCuentas and Caja on the class's connection, IdKatios and
        ' origin IP, with the given document as user. isDato1 and isDato2 move after isRef2 in the
        ' Caja call, so argument order differs between the two signatures.
        Dim oCaja As Caja

        '********VENTA PROYECTOS
        Dim oCuentas As New ListaCuentas(gsConexion, gsIdKatios)

        oCaja = New Caja(oCuentas, gsConexion, gsIdKatios, isTDoc, isNDoc, gsIPOrigen)


        Return oCaja.AdministrativoProyVentasMGR(idfecha, isTDoc, isNDoc, isDescripcion, ixCategoria, idTotal, isCuentaOrigen, idTasa, idTrx, isRef2, isDato1, isDato2, ioSolicitud, idPrestamo, estado, subestado, oCmdEjecutar)

    End Function
    ''' <summary>
    ''' The DataSet's data is written without schema to a string and parsed into a new XmlDocument,
    ''' so later edits to the document do not reach the DataSet.
    ''' </summary>
    Public Function ToStringAsXml(ByVal ds As DataSet) As XmlDocument
        Dim writer As New System.IO.StringWriter
        ds.WriteXml(writer, XmlWriteMode.IgnoreSchema)

        Dim xmlDoc As New XmlDocument
        xmlDoc.LoadXml(writer.ToString)

        Return xmlDoc
    End Function

    ''' <summary>
    ''' Returns the IdCuenta held in VentaXFondo for the loan, or "" when GSQL reports a non-zero
    ''' result or anything throws. Quotes are doubled to fit the SQL literal, so O'X becomes O''X.
    ''' NOLOCK reads without shared locks, so uncommitted rows can be seen.
    ''' </summary>
    Public Function ExisteCuentaOrden(ByVal sIdPrestamo As String) As String
        Try
            Dim oGsql As GSQL
            Dim soxml As String, ssSQL As String
            Dim iresultado As Long = 0

            oGsql = New GSQL(gsConexion)

            iresultado = 0
            ssSQL = " SELECT IdCuenta FROM VentaXFondo WITH(NOLOCK) WHERE IdPrestamo ='" & Replace(sIdPrestamo, "'", "''") & "'"
            soxml = oGsql.sql_SeleccionValor(ssSQL, iresultado, Nothing)
            If iresultado = 0 Then Return soxml

            Return String.Empty
        Catch ex As Exception
            Return String.Empty
        End Try
    End Function

    ''' <summary>
    ''' Returns the Proyecto stored in VentaXFondo for the loan, with no IdKatios or Estado filter
    ''' and without NOLOCK. Failure or a non-zero GSQL result yields "".
    ''' </summary>
    Public Function getVentaxIdprestamo(ByVal idPrestamo As String) As String
        Try
            Dim oGsql As GSQL
            Dim soxml As String = ""
            Dim ssSQL As String
            Dim iresultado As Long = 0

            oGsql = New GSQL(gsConexion)
            iresultado = 0

            ssSQL = " select Proyecto  from VentaXFondo where IdPrestamo ='" & Replace(idPrestamo, "'", "''") & "' "
            soxml = oGsql.sql_SeleccionValor(ssSQL, iresultado, Nothing)
            If iresultado = 0 Then Return soxml
            Return ""
        Catch ex As Exception
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' True only when the loan has an ACTIVO VentaXFondo row in this Idkatios under a project other
    ''' than sIdProyecto. FOR XML AUTO, TYPE returns the matching rows as one XML value, so a
    ''' non-empty string means at least one row. A failed query yields False, the same as no match.
    ''' </summary>
    Public Function existeVentaXFondo(ByVal idPrestamo As String, ByVal sIdProyecto As String) As Boolean
        Try
            Dim soxml As String = ""
            Dim oGsql As GSQL
            Dim ssSQL As String
            Dim iresultado As Long = 0

            oGsql = New GSQL(gsConexion)
            iresultado = 0

            ssSQL = " SELECT * FROM VentaXFondo VXF WITH(NOLOCK) WHERE VXF.IdPrestamo ='" & Replace(idPrestamo, "'", "''") & "' AND VXF.IdKatios ='" & Me.Idkatios & "' " _
                     & "AND VXF.Proyecto<> '" & Replace(sIdProyecto, "'", "''") & "' AND VXF.Estado ='ACTIVO' FOR XML AUTO, TYPE "
            soxml = oGsql.sql_SeleccionValor(ssSQL, iresultado, Nothing)
            If iresultado = 0 AndAlso soxml <> "" Then
                Return True
            Else
                Return False
            End If
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' True when the loan appears in ProyVentasDetalle under another project of this Idkatios whose
    ''' TProcesos row is an ACTIVO VENTA process, joined on IDKatios and Ctivo = Proyecto. A
    ''' non-empty first value counts as found, and exceptions yield False.
    ''' </summary>
    Public Function esReventa(ByVal idPrestamo As String, ByVal sIdProyecto As String) As Boolean
        Try
            Dim soxml As String = ""
            Dim oGsql As GSQL
            Dim ssSQL As String
            Dim iresultado As Long = 0

            oGsql = New GSQL(gsConexion)
            iresultado = 0

            ssSQL = " SELECT  PVD.Proyecto  FROM ProyVentasDetalle PVD INNER JOIN TProcesos TP ON TP.IDKatios = PVD.IdKatios AND TP.Ctivo = PVD.Proyecto " _
                        & "  WHERE PVD.IdKatios ='" & Me.Idkatios & "' AND PVD.IdPrestamo ='" & Replace(idPrestamo, "'", "''") & "' AND TP.Estado ='ACTIVO' " _
                        & "   AND TP.IDProceso ='VENTA' AND PVD.Proyecto <> '" & Replace(sIdProyecto, "'", "''") & "' "

            soxml = oGsql.sql_SeleccionValor(ssSQL, iresultado, Nothing)
            If iresultado = 0 AndAlso soxml <> "" Then
                Return True
            Else
                Return False
            End If
        Catch ex As Exception
            Return False
        End Try
    End Function
End Class
