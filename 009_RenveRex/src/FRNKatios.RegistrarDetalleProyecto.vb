' Registers or modifies a project detail on a loan inside one database transaction, with the
' outcome decided by the error code in lnIdRtaTrx. registrarDetalleProyecto loads the loan object
' and the product's transaction configuration, deserializes the project and dispatches on the
' process id to a matching method on the loan object. The VENTA path first reads sale flags from
' sParametros and then picks a transaction node from the product configuration. When the code is
' non-zero the transaction is rolled back and an error document is returned; otherwise it commits
' and returns the loan method's response. modificarDetalleProyectoNovedad follows the same open,
' call, then commit-or-rollback pattern for a single novelty update.
Option Strict Off
Imports System.Data.SqlClient
Imports PrisaDex
Imports ElraZo
Imports System.Xml
Imports System.Web
Imports System.Management
Imports System.Net.Mail
Imports System.Math

Imports System.Web.HttpContext
Imports System.Web.HttpServerUtility
Imports System.Web.HttpApplication

Partial Public Class FRNKatios

#Region "PROYECTOS"

    ''' <summary>
    ''' Returns Nothing, not an error document, when no transaction can be opened, so callers must
    ''' handle both. sParametros may be replaced inside the CAUSAR and VENTA branches before it is
    ''' used, and TASA is passed only to the sale flow.
    ''' </summary>
    Function registrarDetalleProyecto(ByVal isProyecto As String,
                                      ByVal isIdPrestamo As String,
                                      ByVal isIdProceso As String,
                                      ByVal isCuentaDestino As String,
                                      Optional ByVal sParametros As String = "",
                                      Optional ByVal TASA As Decimal = 0) As XmlDocument


        Dim oPRestamo As PRSTSM
        Dim oListaCtas As ListaCuentas
        Dim otrx As XmlNode
        Dim oGerenciaDatos As GSQL
        Dim lsDescRtaProceso As String
        Dim ldoc As XmlDocument
        Dim ldocRta As XmlDocument
        Dim wrtan As XmlDocument
        Dim odoc As XmlDocument
        Dim oglobal As Globales


        Dim otran As SqlClient.SqlCommand
        Dim Proy As Proyecto
        ' Stays 0 unless crearTransaccion or a branch below sets it. Any non-zero value at the end
        ' makes the whole operation roll back.
        Dim lnIdRtaTrx As Long
        Dim lsDescTrx As String

        ' Both helpers use the shared connection string. The account list is built before the
        ' transaction and is handed to the loan methods that need accounts.
        oGerenciaDatos = New GSQL(gsConexion)
        oListaCtas = New ListaCuentas(gsConexion, gsIdKatios)



        Dim ldocConsultaPRST As XmlDocument = New System.Xml.XmlDocument

        ' The loan object is loaded and given a reference back to this instance before any branch
        ' runs. Every process below works through it.
        oPRestamo = get_OPrestamoObj(isIdPrestamo, "")
        oPRestamo.setFrnKatios(Me)
        wrtan = New XmlDocument

        ldoc = New XmlDocument

        ' lnIdRtaTrx and lsDescTrx are passed in here, so a failure to open the transaction can
        ' leave its code and text in them before the Nothing check.
        otran = oGerenciaDatos.crearTransaccion(lnIdRtaTrx, lsDescTrx)

        If otran Is Nothing Then
            oGerenciaDatos.closeConnection()
            registrarDetalleProyecto = Nothing
            Exit Function
        End If

        oglobal = Globales.GetInstance

        odoc = New XmlDocument

        Try


            ' Turns the serialized project into a Proyecto whose concrete type depends on
            ' isIdProceso. The CAUSAR and VENTA branches cast it to ProyCausar and ProyVentas, so
            ' a mismatch throws and ends in the rollback of the outer Catch.
            Proy = serializarProyecto(isProyecto, isIdProceso)

            ' The product's per-fund configuration is read through the open transaction, so it
            ' sees the same transactional state as the later writes.
            odoc = empresa_DProductosxFondoTrx(oPRestamo.Producto, otran)

            ' The TRX definitions are stored as XML text inside the Trxs attribute of the first
            ' row, so the attribute's text is parsed as a second document. If the attribute is
            ' missing, this throws and the outer Catch rolls back.
            ldocConsultaPRST.LoadXml(odoc.SelectSingleNode("/RESPUESTA/row/@Trxs").InnerText)

            Dim las As New XmlDocument

            ' No branch matches an unknown process id, and REINTEGRO has an empty body. In both
            ' cases lnIdRtaTrx stays 0, so the transaction commits and ldocRta is returned without
            ' having been assigned.
            Select Case isIdProceso

                Case "ENDOSO"
                    ' otrx has not been assigned yet on this path and is passed as Nothing. The
                    ' ENDOSO and CUSTODIO calls receive the connection string but not otran.
                    ldocRta = oPRestamo.registrarProYEndosos(Proy, oListaCtas, otrx, isCuentaDestino, sParametros, gsConexion)
                Case "CAUSAR"

                    Dim loxml As XmlDocument


                    loxml = New XmlDocument

                    ' Loads the loan as XML. The ENCABEZADO check below treats both a Nothing
                    ' result and a document without that node as a missing loan.
                    loxml = get_OPrestamoXML(isIdPrestamo.Trim(), String.Empty, "1", False, "", True)

                    Dim gsXmlAmortizacionA As XmlDocument
                    Dim existeCausar As Boolean

                    If Not loxml Is Nothing AndAlso Not loxml.SelectSingleNode("//ENCABEZADO") Is Nothing Then
                        Dim lxmlotrx As XmlNode

                        gsXmlAmortizacionA = New XmlDocument
                        ' Builds the amortization request, with FPG set to the causation date in
                        ' yyyy/MM/dd form and the flags EXTRACTO, AMR and AMRS set to TRUE.
                        sParametros = "<PARAMETROS><ATRIBUTO ID='EXTRACTO'>TRUE</ATRIBUTO><ATRIBUTO ID='FPG'>" + DirectCast(Proy, ProyCausar).FCausar.ToString("yyyy/MM/dd") + "</ATRIBUTO><ATRIBUTO ID='AMR'>TRUE</ATRIBUTO><ATRIBUTO ID='AMRS'>TRUE</ATRIBUTO></PARAMETROS>"

                        ' The payment simulation returns a document whose OuterXml is reloaded
                        ' here. Its AmortizacionAlDia/Cuota nodes are then searched for the
                        ' installment to accrue.
                        gsXmlAmortizacionA.LoadXml(get_OPrestamoPagoTrxWeb("1", "12345678", String.Empty, loxml.OuterXml, sParametros).OuterXml)

                        If Not gsXmlAmortizacionA Is Nothing AndAlso Not gsXmlAmortizacionA.SelectSingleNode("//ENCABEZADO") Is Nothing Then

                            ' Only the "yyyy/MM/" prefix of FCausar is matched against
                            ' FechaVencimiento. Any installment due in the same year and month
                            ' qualifies, whatever its day.
                            existeCausar = gsXmlAmortizacionA.SelectNodes("//AmortizacionAlDia/Cuota [contains(@FechaVencimiento,'" & DirectCast(Proy, ProyCausar).FCausar.ToString("yyyy/MM/") & "')]").Count > 0

                            If existeCausar Then

                                ' When several installments fall in that month, only the first in
                                ' document order is accrued.
                                lxmlotrx = gsXmlAmortizacionA.SelectNodes("//AmortizacionAlDia/Cuota [contains(@FechaVencimiento,'" & DirectCast(Proy, ProyCausar).FCausar.ToString("yyyy/MM/") & "')]")(0)

                                ' All four attributes must be present before accrual is
                                ' registered. If any is missing, no error code is set, so the
                                ' transaction still commits and ldocRta is returned without a
                                ' value.
                                If Not lxmlotrx Is Nothing AndAlso
                               Not lxmlotrx.Attributes Is Nothing AndAlso
                               Not lxmlotrx.Attributes.GetNamedItem("NoCuota") Is Nothing AndAlso
                               Not lxmlotrx.Attributes.GetNamedItem("CuotaCorriente") Is Nothing AndAlso
                                    Not lxmlotrx.Attributes.GetNamedItem("Capital") Is Nothing AndAlso
                               Not lxmlotrx.Attributes.GetNamedItem("Interes") Is Nothing Then

                                    ldocRta = oPRestamo.registrarProYCausar(Proy, lxmlotrx, gsConexion, otran)
                                End If

                            Else

                                ' Setting a non-zero code here is what forces the rollback at the
                                ' end. The text is joined to that code in the error response.
                                lnIdRtaTrx = 10001
                                lsDescTrx = "No existe ninguna cuota a asignar"

                            End If
                        Else

                            lnIdRtaTrx = 10001
                            lsDescTrx = "No existe prestamo a asignar"
                        End If

                    Else

                        lnIdRtaTrx = 10001
                        lsDescTrx = "No existe prestamo a asignar"

                    End If

                Case "COMPRA"
                    ' A purchase needs a TRX node with TRX='COMPRA' in the product configuration.
                    ' Without one, nothing is registered and the operation is rejected.
                    If Not ldocConsultaPRST.DocumentElement.SelectSingleNode("TRX[@TRX='COMPRA']") Is Nothing Then
                        otrx = ldocConsultaPRST.DocumentElement.SelectSingleNode("TRX[@TRX='COMPRA']")
                        ldocRta = oPRestamo.registrarProyCompra(Proy, oListaCtas, otrx, isCuentaDestino, sParametros, gsConexion)

                    Else
                        lnIdRtaTrx = 10001
                        lsDescTrx = "Configuración sin aplican en XML Producto"

                    End If

                Case "PAGO"

                    ' PAGO and AJUSTE are the branches of this Select that hand the open
                    ' transaction to the loan method, so their writes commit or roll back with it.
                    ldocRta = oPRestamo.registrarProYPago(Proy, oListaCtas, otrx, isCuentaDestino, sParametros, gsConexion, otran)
                Case "AJUSTE"

                    ldocRta = oPRestamo.registrarProYAjuste(Proy, oListaCtas, otrx, isCuentaDestino, sParametros, gsConexion, otran)
                Case "CUSTODIO"

                    ldocRta = oPRestamo.registrarProYCustodio(Proy, oListaCtas, otrx, isCuentaDestino, sParametros, gsConexion)
                Case "NOVEDAD"

                    ' NOVEDAD and PAGOF pass only the project, and their result is returned
                    ' unchanged when no error code is set.
                    ldocRta = oPRestamo.registrarProyNovedad(Proy)
                Case "PAGOF"

                    ldocRta = oPRestamo.registrarProYPagoF(Proy)
                Case "REINTEGRO"

                Case "VENTA"


                    Dim ofondeador As New PrisaDex.Fondeador
                    Dim odoctrx As XmlDocument = New System.Xml.XmlDocument
                    Dim lbpagos As Boolean = True
                    Dim lbMProyectos As Boolean = False
                    Dim lsexcluyentes As Boolean = False
                    Dim lbactualiza As Boolean
                    Dim lsFechaPago As String = "HEREDADA"

                    ' When the caller sends no parameters, the stored sale configuration is used
                    ' instead. If that is also empty, the defaults declared above apply.
                    If sParametros.Trim.Equals(String.Empty) Then
                        sParametros = cargarConfiguracionVenta()
                    End If

                    If Not sParametros.Trim.Equals(String.Empty) Then

                        Try

                            odoctrx.LoadXml(sParametros)

                            lbpagos = True

                            ' VPARCIALES only switches partial payments off when its text is
                            ' exactly FALSE, ignoring case and spaces. If it is absent or holds
                            ' any other text, lbpagos stays True.
                            If Not odoctrx.SelectSingleNode("//VPARCIALES") Is Nothing AndAlso odoctrx.SelectSingleNode("//VPARCIALES").InnerText.Trim.ToUpper.Equals("TRUE") Then
                                lbpagos = True
                            ElseIf Not odoctrx.SelectSingleNode("//VPARCIALES") Is Nothing AndAlso odoctrx.SelectSingleNode("//VPARCIALES").InnerText.Trim.ToUpper.Equals("FALSE") Then
                                lbpagos = False
                            End If


                            ' MPROYECTOS and ACTUALIZA count as True only when their text is TRUE.
                            ' An absent node or any other text leaves them False.
                            lbMProyectos = False
                            If Not odoctrx.SelectSingleNode("//MPROYECTOS") Is Nothing AndAlso odoctrx.SelectSingleNode("//MPROYECTOS").InnerText.Trim.ToUpper.Equals("TRUE") Then
                                lbMProyectos = True
                            End If

                            lbactualiza = False
                            If Not odoctrx.SelectSingleNode("//ACTUALIZA") Is Nothing AndAlso odoctrx.SelectSingleNode("//ACTUALIZA").InnerText.Trim.ToUpper.Equals("TRUE") Then
                                lbactualiza = True
                            End If

                            lsFechaPago = "HEREDADA"

                            ' A non-empty FECHAPAGO replaces the HEREDADA default with its
                            ' upper-cased text, which is passed as the last argument to
                            ' getXMLTrxVenta.
                            If Not odoctrx.SelectSingleNode("//FECHAPAGO") Is Nothing AndAlso Not odoctrx.SelectSingleNode("//FECHAPAGO").InnerText.Trim().Equals(String.Empty) Then
                                lsFechaPago = odoctrx.SelectSingleNode("//FECHAPAGO").InnerText.Trim().ToUpper()

                            End If

                        Catch ex As Exception
                            ' Malformed configuration XML falls back to partial payments on and
                            ' multi-project off. lbactualiza and lsFechaPago keep whatever value
                            ' they held before the exception.
                            lbpagos = True
                            lbMProyectos = False
                        End Try


                    End If

                    ' Partial payments and multi-project together are treated as conflicting
                    ' settings and end in the rejection at the bottom of this branch. Example:
                    ' VPARCIALES absent and MPROYECTOS TRUE gives True and True, so the sale is
                    ' rejected.
                    If lbpagos AndAlso lbMProyectos Then
                        lsexcluyentes = True
                    End If

                    If Not lsexcluyentes Then

                        Proy = DirectCast(Proy, ProyVentas)
                        Dim owrt As ProyVentas = DirectCast(Proy, ProyVentas)

                        ' Looks up the funder by document type and number, joined with a hyphen.
                        ' Its TipoFondeador drives which VENTA node is chosen below.
                        ofondeador = get_FondeadoreXDocumento(owrt.TDocFondeador & "-" & owrt.NDocFondeador)


                        If lbpagos AndAlso Not lbMProyectos Then


                            ' In partial-payment mode, a loan with an order account other than "0"
                            ' or empty takes the REVENTA node keyed by the loan state. Otherwise
                            ' it takes a VENTA node.
                            If Not (oPRestamo.IdCuentaOrden = "0" OrElse oPRestamo.IdCuentaOrden = "") Then

                                ' The TIPO attribute is compared with the loan state after
                                ' trimming trailing spaces and upper-casing it. The configuration
                                ' must therefore store TIPO in upper case to match.
                                If Not ldocConsultaPRST.DocumentElement.SelectSingleNode("TRX[@TRX='REVENTA' and @TIPO='" & oPRestamo.IdEstado.TrimEnd().ToUpper & "']") Is Nothing Then
                                    otrx = ldocConsultaPRST.DocumentElement.SelectSingleNode("TRX[@TRX='REVENTA' and @TIPO='" & oPRestamo.IdEstado.TrimEnd().ToUpper & "']")
                                    ldocRta = oPRestamo.getXMLTrxVenta(Conexion, Proy, isCuentaDestino, otrx, oListaCtas, lnIdRtaTrx, lsDescTrx, TASA, lbpagos, lbMProyectos, lbactualiza, lsFechaPago)

                                    ' getXMLTrxVenta can report failure through a non-zero ERROR
                                    ' node. Its DESCRIPCION is copied when not blank, and a
                                    ' generic message is used otherwise. CInt throws on
                                    ' non-numeric ERROR text, which the outer Catch turns into a
                                    ' rollback.
                                    If Not ldocRta.SelectSingleNode("//ERROR") Is Nothing AndAlso Not CInt(ldocRta.SelectSingleNode("//ERROR").InnerText) = 0 Then
                                        lnIdRtaTrx = 10001

                                        If Not ldocRta.SelectSingleNode("//DESCRIPCION") Is Nothing AndAlso Not ldocRta.SelectSingleNode("//DESCRIPCION").InnerText.Trim = String.Empty Then
                                            lsDescTrx = ldocRta.SelectSingleNode("//DESCRIPCION").InnerText.Trim

                                        Else
                                            lsDescTrx = "Ha ocurrido un error al procesar los flujos"
                                        End If

                                    End If
                                Else

                                    lnIdRtaTrx = 10001
                                    lsDescTrx = "Configuración sin aplican en XML Producto"
                                End If

                            Else

                                ' Cleared so that a missing match in both lookups can be detected.
                                ' The lookups try first the node matching the funder type and the
                                ' accounting method, then a node matching only the loan state.
                                otrx = Nothing

                                ' The funder-type lookup is skipped when TipoFondeador is Nothing,
                                ' so the loan-state fallback decides.
                                If Not ofondeador.TipoFondeador Is Nothing AndAlso Not ldocConsultaPRST.DocumentElement.SelectSingleNode("TRX[@TRX='VENTA' and @TIPO='" & ofondeador.TipoFondeador.Trim & "' and @METODO='" & owrt.MetodologiaCont & "']") Is Nothing Then

                                    otrx = ldocConsultaPRST.DocumentElement.SelectSingleNode("TRX[@TRX='VENTA' and @TIPO='" & ofondeador.TipoFondeador.Trim & "' and @METODO='" & owrt.MetodologiaCont & "']")

                                ElseIf Not ldocConsultaPRST.DocumentElement.SelectSingleNode("TRX[@TRX='VENTA' and @TIPO='" & oPRestamo.IdEstado.TrimEnd().ToUpper & "']") Is Nothing Then

                                    otrx = ldocConsultaPRST.DocumentElement.SelectSingleNode("TRX[@TRX='VENTA' and @TIPO='" & oPRestamo.IdEstado.TrimEnd().ToUpper & "']")

                                End If

                                ' With no matching node the sale is rejected as a configuration
                                ' error instead of calling getXMLTrxVenta.
                                If Not otrx Is Nothing Then

                                    ldocRta = oPRestamo.getXMLTrxVenta(Conexion, Proy, isCuentaDestino, otrx, oListaCtas, lnIdRtaTrx, lsDescTrx, TASA, lbpagos, lbMProyectos, lbactualiza, lsFechaPago)

                                    If Not ldocRta.SelectSingleNode("//ERROR") Is Nothing AndAlso Not CInt(ldocRta.SelectSingleNode("//ERROR").InnerText) = 0 Then
                                        lnIdRtaTrx = 10001

                                        If Not ldocRta.SelectSingleNode("//DESCRIPCION") Is Nothing AndAlso ldocRta.SelectSingleNode("//DESCRIPCION").InnerText.Trim <> String.Empty Then
                                            lsDescTrx = ldocRta.SelectSingleNode("//DESCRIPCION").InnerText.Trim

                                        Else
                                            lsDescTrx = "Ha ocurrido un error al procesar los flujos"
                                        End If

                                    End If

                                Else

                                    lnIdRtaTrx = 10001
                                    lsDescTrx = "Configuración sin aplican en XML Producto"
                                End If

                            End If

                        ElseIf Not lbpagos AndAlso lbMProyectos Then

                            'cambio 26 06 2017
                            If Not existeVentaXFondo(oPRestamo.IdPrestamo, DirectCast(Proy, ProyVentas).Proyecto) Then
                                'cambio 20012019 dif.. 561
                                otrx = Nothing

                                ' Reached only when partial payments are off, multi-project is on
                                ' and existeVentaXFondo finds no sale for this loan and project.
                                ' The node is chosen with the same two-step lookup as above.
                                If Not ofondeador.TipoFondeador Is Nothing AndAlso Not ldocConsultaPRST.DocumentElement.SelectSingleNode("TRX[@TRX='VENTA' and @TIPO='" & ofondeador.TipoFondeador.Trim & "' and @METODO='" & owrt.MetodologiaCont & "']") Is Nothing Then

                                    otrx = ldocConsultaPRST.DocumentElement.SelectSingleNode("TRX[@TRX='VENTA' and @TIPO='" & ofondeador.TipoFondeador.Trim & "' and @METODO='" & owrt.MetodologiaCont & "']")

                                ElseIf Not ldocConsultaPRST.DocumentElement.SelectSingleNode("TRX[@TRX='VENTA' and @TIPO='" & oPRestamo.IdEstado.TrimEnd().ToUpper & "']") Is Nothing Then

                                    otrx = ldocConsultaPRST.DocumentElement.SelectSingleNode("TRX[@TRX='VENTA' and @TIPO='" & oPRestamo.IdEstado.TrimEnd().ToUpper & "']")
                                End If

                                If Not otrx Is Nothing Then

                                    ldocRta = oPRestamo.getXMLTrxVenta(Conexion, Proy, isCuentaDestino, otrx, oListaCtas, lnIdRtaTrx, lsDescTrx, TASA, lbpagos, lbMProyectos, lbactualiza, lsFechaPago)

                                    If Not ldocRta.SelectSingleNode("//ERROR") Is Nothing AndAlso Not CInt(ldocRta.SelectSingleNode("//ERROR").InnerText) = 0 Then
                                        lnIdRtaTrx = 10001

                                        If Not ldocRta.SelectSingleNode("//DESCRIPCION") Is Nothing AndAlso ldocRta.SelectSingleNode("//DESCRIPCION").InnerText.Trim <> String.Empty Then
                                            lsDescTrx = ldocRta.SelectSingleNode("//DESCRIPCION").InnerText.Trim

                                        Else
                                            lsDescTrx = "Ha ocurrido un error al procesar los flujos"
                                        End If

                                    End If
                                Else
                                    lnIdRtaTrx = 10001
                                    lsDescTrx = "Configuración sin aplican en XML Producto"
                                End If


                            Else
                                ' A sale already recorded for this loan and project is rejected
                                ' before any node lookup.
                                lnIdRtaTrx = 10001
                                lsDescTrx = "Ya existe prestamo en ventasxfondo"
                            End If

                        ElseIf Not lbpagos AndAlso Not lbMProyectos Then
                            'cambio 26 06 2017
                            If Not existeVentaXFondo(oPRestamo.IdPrestamo, DirectCast(Proy, ProyVentas).Proyecto) Then
                                'cambio 20012019 dif.. 561
                                otrx = Nothing

                                ' Partial payments and multi-project are both off here. Apart from
                                ' the flags passed to getXMLTrxVenta, this branch repeats the
                                ' previous one: the duplicate check, the two-step node lookup and
                                ' the ERROR handling.
                                If Not ofondeador.TipoFondeador Is Nothing AndAlso Not ldocConsultaPRST.DocumentElement.SelectSingleNode("TRX[@TRX='VENTA' and @TIPO='" & ofondeador.TipoFondeador.Trim & "' and @METODO='" & owrt.MetodologiaCont & "']") Is Nothing Then
                                    otrx = ldocConsultaPRST.DocumentElement.SelectSingleNode("TRX[@TRX='VENTA' and @TIPO='" & ofondeador.TipoFondeador.Trim & "' and @METODO='" & owrt.MetodologiaCont & "']")
                                ElseIf Not ldocConsultaPRST.DocumentElement.SelectSingleNode("TRX[@TRX='VENTA' and @TIPO='" & oPRestamo.IdEstado.TrimEnd().ToUpper & "']") Is Nothing Then
                                    otrx = ldocConsultaPRST.DocumentElement.SelectSingleNode("TRX[@TRX='VENTA' and @TIPO='" & oPRestamo.IdEstado.TrimEnd().ToUpper & "']")
                                End If


                                If Not otrx Is Nothing Then

                                    ldocRta = oPRestamo.getXMLTrxVenta(Conexion, Proy, isCuentaDestino, otrx, oListaCtas, lnIdRtaTrx, lsDescTrx, TASA, lbpagos, lbMProyectos, lbactualiza, lsFechaPago)

                                    If Not ldocRta.SelectSingleNode("//ERROR") Is Nothing AndAlso Not CInt(ldocRta.SelectSingleNode("//ERROR").InnerText) = 0 Then
                                        lnIdRtaTrx = 10001

                                        If Not ldocRta.SelectSingleNode("//DESCRIPCION") Is Nothing AndAlso ldocRta.SelectSingleNode("//DESCRIPCION").InnerText.Trim <> String.Empty Then
                                            lsDescTrx = ldocRta.SelectSingleNode("//DESCRIPCION").InnerText.Trim

                                        Else
                                            lsDescTrx = "Ha ocurrido un error al procesar los flujos"
                                        End If

                                    End If
                                Else
                                    lnIdRtaTrx = 10001
                                    lsDescTrx = "Configuración sin aplican en XML Producto"
                                End If

                            Else
                                lnIdRtaTrx = 10001
                                lsDescTrx = "Ya existe prestamo en ventasxfondo"
                            End If

                        End If

                    Else
                        ' Reached only for the conflicting combination of partial payments and
                        ' multi-project.
                        lnIdRtaTrx = 10001
                        lsDescTrx = "Configuración de ventas excluyente"
                    End If

            End Select


            ' Any branch error, or a code left by crearTransaccion, rolls back all writes made
            ' through otran. The code and text are joined with no separator, e.g. 10001 and "Ya
            ' existe prestamo en ventasxfondo" give "10001Ya existe prestamo en ventasxfondo".
            If lnIdRtaTrx <> 0 Then

                otran.Transaction.Rollback()
                oGerenciaDatos.closeConnection()
                Return oglobal.ArmarRtaError("10003", lnIdRtaTrx & lsDescTrx)

            Else

                ' The connection is closed after the commit or rollback on every exit path,
                ' including the Catch.
                otran.Transaction.Commit()
                oGerenciaDatos.closeConnection()

                Return ldocRta

            End If

        Catch ex As Exception

            ' Any exception, including a failed cast, a failed XML parse or a missing
            ' configuration node, rolls back and returns the exception message in the error
            ' document.
            otran.Transaction.Rollback()
            oGerenciaDatos.closeConnection()

            Return oglobal.ArmarRtaError("10003", ex.Message)

        End Try

    End Function

    ''' <summary>
    ''' Uses the same transaction pattern as registrarDetalleProyecto for a novelty change, without
    ''' loading the product configuration or the account list.
    ''' </summary>
    Function modificarDetalleProyectoNovedad(ByVal isProyecto As String,
                                             ByVal isIdPrestamo As String,
                                             ByVal isIdProceso As String) As XmlDocument

        Dim oPRestamo As PRSTSM
        Dim oGerenciaDatos As GSQL
        Dim ldoc As XmlDocument
        Dim oglobal As Globales
        Dim lnIdRtaTrx As Long
        Dim lsDescTrx As String
        Dim otran As SqlClient.SqlCommand
        Dim Proy As Proyecto

        oGerenciaDatos = New GSQL(gsConexion)
        oPRestamo = get_OPrestamoObj(isIdPrestamo, "")
        ' As above, a transaction that cannot be opened returns Nothing instead of an error
        ' document.
        otran = oGerenciaDatos.crearTransaccion(lnIdRtaTrx, lsDescTrx)

        If otran Is Nothing Then
            oGerenciaDatos.closeConnection()
            modificarDetalleProyectoNovedad = Nothing
            Exit Function
        End If

        oglobal = Globales.GetInstance

        ldoc = New XmlDocument

        Try


            Proy = serializarProyecto(isProyecto, isIdProceso)

            ' modificarProyNovedad receives only the project and not otran. The commit below is
            ' decided solely by lnIdRtaTrx, which only crearTransaccion could have set.
            ldoc = oPRestamo.modificarProyNovedad(Proy)

            ' An exception from deserializing or from the modification skips this check and goes
            ' to the Catch, which rolls back and returns the exception message.
            If lnIdRtaTrx <> 0 Then

                otran.Transaction.Rollback()
                oGerenciaDatos.closeConnection()
                Return oglobal.ArmarRtaError("10003", lnIdRtaTrx & lsDescTrx)

            Else

                otran.Transaction.Commit()
                oGerenciaDatos.closeConnection()
                Return ldoc

            End If

        Catch ex As Exception

            otran.Transaction.Rollback()
            oGerenciaDatos.closeConnection()
            Return oglobal.ArmarRtaError("10003", ex.Message)

        End Try

    End Function

#End Region

End Class
