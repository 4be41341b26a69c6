Imports PrisaDex
Imports System.Data.SqlClient
Imports System.Xml
Imports ElraZo.StorageFunctions
Imports WebObsatix
Imports System.Web.HttpContext
Imports Trace
Imports wnvhtmltopdf
Imports wnvpdfmerge
Imports System.Drawing.Printing
Imports System.Security.Cryptography
Imports mxparser
Imports System.Threading.Thread
Imports System.Web.Configuration
Imports System.Web
Imports System.DirectoryServices
Imports System.DirectoryServices.AccountManagement
Imports System.Net.Mail
Imports System.Object
Imports WE7EncCLV
Imports System.Web.UI
Imports IDAutomation.BarCode
Imports System.Drawing.Imaging
Imports EPPlus

Partial Public Class FRNKatios

    Public Function getDTFTasaUltimoAjuste(fecha As DateTime, idPrestamo As String, idCuenta As String, Tdoc As String, ndoc As String) As String
        Dim RecordsAffected As Long
        Dim ls_msgerr As String
        Dim sNomBD As String = getEmpresaBDat()
        Dim oGSQL As New GSQL(sNomBD)
        Dim sSQL As String
        Dim sCampo As String
        Dim dtf As String

        dtf = String.Empty
        sSQL = "select dtf from AjusteVenta "
        sSQL = sSQL & "where cast('" & Format(fecha, "yyyy/MM/dd") & "' as date) >= fecha and idPrestamo='" & Replace(idPrestamo, "'", "''") & "' and IdCuenta='" & Replace(idCuenta, "'", "''") & "' "
        sSQL = sSQL & "and TDOCFONDEADOR='" & Replace(Tdoc, "'", "''") & "' and NDOCFONDEADOR='" & Replace(ndoc, "'", "''") & "' order by fecha desc"
        dtf = oGSQL.sql_SeleccionValor(sSQL, RecordsAffected, ls_msgerr)

        Return dtf
    End Function
    Public Function getDevolucionesxVenta(Codigo As String, ixTotales As XmlDocument, iTipoArchivo As Integer, xNodePlantilla As XmlNode, sNombre As String) As XmlDocument
        Dim sCuenta As String = ""
        If ixTotales.SelectSingleNode("/RESPUESTA/CTIVO") IsNot Nothing Then
            sCuenta = ixTotales.SelectSingleNode("/RESPUESTA/CTIVO").InnerText
        End If

        Dim sFechaLimite As String
        Dim ocxVenta As XmlNodeList

        Dim xproyvtas As XmlDocument
        Dim xDevoluciones As XmlDocument
        Dim xdataDev As XmlNodeList

        Dim fecha As String
        Dim info As String
        Dim val1 As Decimal
        Dim scuota As String
        Dim result2 As XmlDocument
        Dim oComp As XmlNode
        Dim j As Integer
        Dim x As Integer
        Dim oAju As XmlNode

        Dim saldo As Decimal
        Dim proy As String

        Dim AjusteVenta As XmlDocument
        Dim sRes As String
        Dim AjustesDeVenta As XmlDocument

        Dim VentaDoc As XmlDocument
        Dim amort As XmlDocument
        Dim Resultado As XmlDocument

        Dim usaldo As Decimal
        Dim Spread As Decimal
        Dim usado As Decimal
        Dim ajust As String
        Dim sbActualVenta As String
        Dim sMes As String
        Dim idproy As String

        sbActualVenta = ""
        xproyvtas = New XmlDocument
        xproyvtas = get_ProYVentasXML(sCuenta)
        xDevoluciones = New XmlDocument
        xDevoluciones = get_Devoluciones(sCuenta)

        info = "<Row>"
        AjustesDeVenta = New XmlDocument
        AjusteVenta = New XmlDocument
        sRes = "<PARAMETROS><ATRIBUTO ID='FPG'>" & DateAndTime.Now.ToString("yyyy/MM/dd") & "</ATRIBUTO><ATRIBUTO ID='AMR'>1</ATRIBUTO><ATRIBUTO ID='AMRS'>1</ATRIBUTO></PARAMETROS>"
        VentaDoc = New XmlDocument
        amort = New XmlDocument
        Spread = 0
        sMes = ""
        scuota = ""
        val1 = 0
        usaldo = 0
        saldo = 0
        usado = 0
        ajust = ""
        For Each oven As XmlNode In xDevoluciones.SelectNodes("RESPUESTA/VentaXFondo")

            If oven.Attributes("VENTA").Value.Contains("-") Then
                oven.Attributes("VENTA").Value = oven.Attributes("VENTA").Value.Split("-")(1)
            End If

            info = info & oven.OuterXml.Replace("/>", " ")

            idproy = oven.Attributes("IDPRESTAMO").Value
            proy = oven.Attributes("PROYECTO").Value

            AjusteVenta = Venta_getAjuste(idproy, oven.Attributes("TDocF").Value, oven.Attributes("NDoc").Value)
            Spread = oven.Attributes("SPREAD").Value

            VentaDoc = get_VentaPrestamo(idproy, proy)
            amort = getAmortizacion(TDocUsuarioActual, gsUsuarioActual, URLBase, VentaDoc.OuterXml, True)

            val1 = VentaDoc.SelectSingleNode("RESPUESTA/VXF").Attributes("ValorNegociacion").Value
            usaldo = val1

            For Each ovtas As XmlNode In VentaDoc.SelectNodes("RESPUESTA/VXF/VND")

                usaldo = usaldo - ovtas.Attributes("CapitalAlVencimiento").Value
                fecha = ovtas.Attributes("Cuota").Value
                oComp = amort.SelectSingleNode("/AmortizacionInicial/Cuota[@NoCuota='" & fecha & "']")

                oAju = AjusteVenta.SelectSingleNode("RESPUESTA/AjusteVenta[@Cuota='" & fecha & "']")

                sMes = ovtas.Attributes("FechaVencimiento").Value.Substring(5, 2)
                scuota = ovtas.Attributes("FechaVencimiento").Value.Substring(2, 2)
                saldo = usaldo - oComp.Attributes("Saldo").Value
                val1 = val1 - CDec(ovtas.Attributes("CapitalAlVencimiento").Value)

                usado = Spread - saldo

                ajust = usado

                If oAju IsNot Nothing Then
                    ajust += (oAju.Attributes("VActual").Value - oAju.Attributes("VAnterior").Value)
                End If
                Spread = saldo
                Select Case sMes
                    Case "01"
                        info = info & "ENE-" & scuota & "='" & ajust & "' "
                    Case "02"
                        info = info & "FEB-" & scuota & "='" & ajust & "' "
                    Case "03"
                        info = info & "MAR-" & scuota & "='" & ajust & "' "
                    Case "04"
                        info = info & "ABR-" & scuota & "='" & ajust & "' "
                    Case "05"
                        info = info & "MAY-" & scuota & "='" & ajust & "' "
                    Case "06"
                        info = info & "JUN-" & scuota & "='" & ajust & "' "
                    Case "07"
                        info = info & "JUL-" & scuota & "='" & ajust & "' "
                    Case "08"
                        info = info & "AGO-" & scuota & "='" & ajust & "' "
                    Case "09"
                        info = info & "SEP-" & scuota & "='" & ajust & "' "
                    Case "10"
                        info = info & "OCT-" & scuota & "='" & ajust & "' "
                    Case "11"
                        info = info & "NOV-" & scuota & "='" & ajust & "' "
                    Case "12"
                        info = info & "DIC-" & scuota & "='" & ajust & "' "
                End Select
            Next
            Spread = 0
            info = info & " />"
        Next
        info = info & "</Row>"
        Dim p As XmlDocument
        p = New XmlDocument
        p.LoadXml(info)
        p.Save(sNombre & ".xml")

        Dim xDParam As New XmlDocument

        xDParam.LoadXml("<RESPUESTA><ERROR>0</ERROR><LISTA>" & sNombre & ".xml</LISTA></RESPUESTA>")
        Return (xDParam)
    End Function
    Public Function caja_AdminProyPagos(isIdKatios As String, isTDoc As String, isNDoc As String, isIPOrigen As String, idfecha As DateTime,
                                        isTDocBen As String, isNDocBen As String, isDescripcion As String, xCategoria As String,
                                        idTotal As Double, isCuentaOrigen As String, isDato1 As String, isDato2 As String, idTasa As Decimal,
                                        idtrx As String, isRef2 As String, Optional ioSolicitud As ProyPagos = Nothing, Optional idPrestamo As String = "", Optional estado As String = "", Optional subestado As String = "") As XmlDocument
        Dim RecordsAffected As Long
        Dim scampo As String
        Dim ls_msgerr As String
        Dim oGSQL As GSQL
        Dim pResultado As New XmlDocument
        Dim sSQL As String
        Dim oXML As XmlDocument
        Dim xParams As XmlNode
        Dim cmdTranCuentas As SqlCommand
        Dim sdiario As String
        Dim sNombre As String
        Dim sCorreo As String
        Dim ssubject As String
        Dim sbody As String
        Dim oXMBase As XmlNodeList, oXMCapital As XmlNodeList, oXMCriterios As XmlNodeList
        Dim oXMConsultas As XmlNodeList, oXMRedondeos As XmlNodeList, oXMParams As XmlNode, oXMFondos As XmlNodeList
        Dim oXMCalculos As XmlNodeList, oxmlcalculos1 As XmlNodeList, oXMLLiqui As XmlNodeList
        Dim lsError As Boolean
        Dim ent As SM1968
        Dim Res As Boolean
        Dim AjustesDeXML As XmlDocument
        Dim XMLmasivo As XmlDocument
        Dim oxmlRand As XmlDocument
        Dim ofila As XmlNode
        Dim random As Integer
        Dim icorreo As XmlDocument
        Dim irespuesta As XmlDocument
        Dim oRedondeos As XmlNodeList
        Dim xCategorias As XmlDocument
        irespuesta = New XmlDocument
        icorreo = New XmlDocument
        Dim sBDatos As String
        sBDatos = getEmpresaBDat()
        oGSQL = New GSQL(sBDatos)
        Dim cantidad As Integer
        lsError = True
        ent = New SM1968()

        xCategorias = New XmlDocument
        xCategorias.LoadXml(xCategoria)

        Select Case idtrx
            Case "0022"
                sSQL = "select * from solicitudes  where IdSolicitud = '" & Replace(isRef2, "'", "''") & "' for xml auto"
                irespuesta = oGSQL.sql_SeleccionRegistros(sSQL, RecordsAffected, ls_msgerr)
                oXMParams = irespuesta.SelectSingleNode("/RESPUESTA/solicitudes")
                If oXMParams Is Nothing Then
                    pResultado.LoadXml("<RESPUESTA><ERROR>1</ERROR><DESCRIPCION>Solicitud No Existe</DESCRIPCION></RESPUESTA>")
                    Return pResultado
                End If
                isTDocBen = Trim(oXMParams.Attributes("TDoc").InnerText)
                isNDocBen = Trim(oXMParams.Attributes("NDoc").InnerText)
                idTotal = CDec(oXMParams.Attributes("Valor").InnerText)
                isDescripcion = "P(" & oXMParams.Attributes("Plazo").InnerText & ") " & isRef2
            Case "0024", "0025"
                sSQL = "select * from diario  where IdDiario = '" & Replace(isDato2, "'", "''") & "' for xml auto"
                sNombre = isDato1
                irespuesta = oGSQL.sql_SeleccionRegistros(sSQL, RecordsAffected, ls_msgerr)
                oXMParams = irespuesta.SelectSingleNode("/RESPUESTA/diario")
                If oXMParams Is Nothing Then
                    pResultado.LoadXml("<RESPUESTA><ERROR>1</ERROR><DESCRIPCION>Diario No Existe</DESCRIPCION></RESPUESTA>")
                    Return pResultado
                End If
                sCorreo = Trim(oXMParams.Attributes("Nombre").InnerText)
                isDato1 = Trim(oXMParams.Attributes("Dato1").InnerText)
                isDato2 = Trim(oXMParams.Attributes("Dato2").InnerText)
                idTasa = oXMParams.Attributes("Tasa").InnerText
                idTotal = CDec(oXMParams.Attributes("Valor").InnerText)
                isTDocBen = Trim(oXMParams.Attributes("TDoc").InnerText)
                isNDocBen = Trim(oXMParams.Attributes("NDoc").InnerText)
                isDescripcion = "i(" & Str(idTasa) & ") Cuota(" & isDato1 & ") P(" & isDato2 & ") "
            Case Else

        End Select
        If gsIdKatios <> "" Then
            pResultado = crearTransaccionDiario(idtrx, ioSolicitud.ValorPago, ioSolicitud.TDocPagaduria & "-" & ioSolicitud.NDocPagaduria, ioSolicitud.Nombre,
                                                             isCuentaOrigen, String.Empty, String.Empty, cmdTranCuentas, "P", "0", "0", "", "", "", "", "", "")
            If pResultado.SelectSingleNode("//TRANSACCION/@IdDiario") Is Nothing Then
                Throw New Exception("Error al crear la transaccion principal de la venta")
            Else
                If pResultado.SelectSingleNode("/RESPUESTA/ERROR").InnerText = "0" Then
                    Select Case idtrx
                        Case "0025"
                            Dim asunto As String
                            Dim sdiarioadquiriente As String
                            Dim stextoemail As String

                            If isDato1 = "" Then
                                isDato1 = "0" 'Por ahora.
                            End If
                            sdiarioadquiriente = pResultado.SelectSingleNode("/RESPUESTA/TRANSACCION").Attributes("IdDiario").InnerText
                            ent.De = TraerCorreoAdministrador(gsIdKatios)
                            ent.Para = TraerColumnaCliente(sCorreo, "PEREmail")
                            ent.Asunto = "Propuesta RECHAZADA " & isNDocBen

                            stextoemail = TraerTexto("EmailRechazarCredito.txt")
                            stextoemail = stextoemail.Replace("@IDUSUARIO@", isNDocBen)
                            stextoemail = stextoemail.Replace("@IDSOLICITUD@", isRef2)
                            stextoemail = stextoemail.Replace("@FECHA@", Trim(Now.ToLongDateString))
                            stextoemail = stextoemail.Replace("@FONDO@", Trim(sNombre))
                            stextoemail = stextoemail.Replace("@VALOR@", Format(idTotal, "###,###,###"))
                            stextoemail = stextoemail.Replace("@PLAZO@", isDato2)
                            stextoemail = stextoemail.Replace("@INTERES@", Format(idTasa, "###.##"))
                            stextoemail = stextoemail.Replace("@CUOTA@", Format(CDbl(isDato1), "###,###,###"))
                            ent.Texto = stextoemail

                            ent.Send(False, "", "", False)
                        Case "0024"
                            Dim asunto As String
                            Dim sdiarioadquiriente As String
                            Dim stextoemail As String

                            If isDato1 = "" Then
                                isDato1 = "0" 'Por ahora.
                            End If
                            sdiarioadquiriente = pResultado.SelectSingleNode("/RESPUESTA/TRANSACCION").Attributes("IdDiario").InnerText
                            ent.De = TraerCorreoAdministrador(gsIdKatios)
                            ent.Para = TraerColumnaCliente(sCorreo, "PEREmail")
                            ent.CC = "copia@correo.example"
                            ent.Asunto = "Propuesta ACEPTADA " & isNDocBen

                            stextoemail = TraerTexto("EmailAceptarCredito.txt")
                            stextoemail = stextoemail.Replace("@IDUSUARIO@", isNDocBen)
                            stextoemail = stextoemail.Replace("@FECHA@", Trim(Now.ToLongDateString))
                            stextoemail = stextoemail.Replace("@FONDO@", Trim(sNombre))
                            stextoemail = stextoemail.Replace("@IDSOLICITUD@", isRef2)
                            stextoemail = stextoemail.Replace("@VALOR@", Format(idTotal, "###,###,###"))
                            stextoemail = stextoemail.Replace("@PLAZO@", isDato2)
                            stextoemail = stextoemail.Replace("@INTERES@", Format(idTasa, "###.##"))
                            stextoemail = stextoemail.Replace("@CUOTA@", Format(CDbl(isDato1), "###,###,###"))
                            ent.Texto = stextoemail

                            ent.Send(False, "", "", False)
                        Case "0023"
                            Dim asunto As String
                            Dim sdiarioadquiriente As String
                            Dim stextoemail As String

                            If isDato1 = "" Then
                                isDato1 = "0" 'Por ahora.
                            End If
                            sdiarioadquiriente = pResultado.SelectSingleNode("/RESPUESTA/TRANSACCION").Attributes("IdDiario").InnerText
                            ent.De = TraerCorreoAdministrador(gsIdKatios)
                            ent.Para = TraerColumnaPersona(isTDocBen, isNDocBen, "PEREmail")
                            ent.Asunto = "Estudio de Credito " & gsIdKatios

                            stextoemail = TraerTexto("EmailPropuestaCredito.txt")
                            stextoemail = stextoemail.Replace("@IDSOLICITUD@", isRef2)
                            stextoemail = stextoemail.Replace("@FECHA@", Trim(Now.ToLongDateString))
                            stextoemail = stextoemail.Replace("@FONDO@", Trim(gsIdKatios))
                            stextoemail = stextoemail.Replace("@VALOR@", Format(idTotal, "###,###,###"))
                            stextoemail = stextoemail.Replace("@PLAZO@", isDato2)
                            stextoemail = stextoemail.Replace("@INTERES@", Format(idTasa, "###.##"))
                            stextoemail = stextoemail.Replace("@CUOTA@", Format(CDbl(isDato1), "###,###,###"))
                            stextoemail = stextoemail.Replace("@LINKACEPTAR@", gsURLBase & "/WPE7/Certificacion.aspx?Id=APR&IdSolicitud=" & Trim(isRef2) & "&Folder=" & Trim(isIdKatios) & "&IdPropuesta=" & Trim(sdiarioadquiriente))
                            stextoemail = stextoemail.Replace("@LINKRECHAZAR@", gsURLBase & "/WPE7/Certificacion.aspx?Id=RPR&IdSolicitud=" & Trim(isRef2) & "&Folder=" & Trim(isIdKatios) & "&IdPropuesta=" & Trim(sdiarioadquiriente))
                            ent.Texto = stextoemail

                            ent.Send(False, "", "", False)
                        Case "0022"
                            Dim stextoemail As String

                            ent.De = TraerCorreoAdministrador(gsIdKatios)
                            ent.Para = TraerColumnaPersona(isTDoc, isNDoc, "Email")
                            ent.Asunto = "Estudio de Credito " & isDato1

                            stextoemail = TraerTexto("EmailEstudioCredito.txt")
                            stextoemail = stextoemail.Replace("@IDSOLICITUD@", isRef2)
                            stextoemail = stextoemail.Replace("@FECHA@", Trim(Now.ToLongDateString))
                            stextoemail = stextoemail.Replace("@FONDO@", Trim(isDato1))
                            stextoemail = stextoemail.Replace("@IDUSUARIO@", Trim(oXMParams.Attributes("NDoc").InnerText))
                            stextoemail = stextoemail.Replace("@VALOR@", Format(CDbl(Trim(oXMParams.Attributes("Valor").InnerText)), "###,###,###"))
                            stextoemail = stextoemail.Replace("@PLAZO@", Trim(oXMParams.Attributes("Plazo").InnerText))
                            ent.Texto = stextoemail

                            ent.Send(False, "", "", False)
                        Case "0021"
                            Dim stextoemail As String

                            If gsIdKatios = "CC" Then
                                sSQL = "select * from katios  where Tipo = 'Fondo' and recibir=1 for xml auto"
                                irespuesta = oGSQL.sql_SeleccionRegistros(sSQL, RecordsAffected, ls_msgerr)
                                oXMFondos = irespuesta.DocumentElement.SelectNodes("/RESPUESTA/katios")
                                For Each xpar As XmlNode In oXMFondos
                                    Res = True
                                    If Res = True And lsError = True Then
                                        sNombre = Trim(xpar.Attributes("IdKatios").InnerText)
                                        ent.De = TraerCorreoAdministrador(gsIdKatios)
                                        ent.Para = Trim(TraerCorreoAdministrador(sNombre))
                                        If ent.Para <> "" Then
                                            ent.Asunto = "Solicitud de Credito para " & sNombre

                                            stextoemail = TraerTexto("EmailSolCredito.txt")
                                            stextoemail = stextoemail.Replace("@IDSOLICITUD@", isRef2)
                                            stextoemail = stextoemail.Replace("@FECHA@", Trim(Now.ToLongDateString))
                                            stextoemail = stextoemail.Replace("@FONDO@", Trim(xpar.Attributes("IdKatios").InnerText))
                                            stextoemail = stextoemail.Replace("@IDUSUARIO@", isNDocBen)
                                            stextoemail = stextoemail.Replace("@VALOR@", Format(idTotal, "###,###,###"))
                                            stextoemail = stextoemail.Replace("@PLAZO@", isDato2)
                                            stextoemail = stextoemail.Replace("@DESTINO@", isDescripcion)
                                            stextoemail = stextoemail.Replace("@LINK@", gsURLBase & "/WPE7/Certificacion.aspx?Id=CRE&IdSolicitud=" & isRef2 & "&Folder=" & sNombre)
                                            ent.Texto = stextoemail

                                            ent.Send(False, "", "", False)
                                        End If

                                    End If
                                Next
                            Else
                                ent.De = TraerCorreoAdministrador(gsIdKatios)
                                ent.Para = Trim(TraerCorreoAdministrador(gsIdKatios))
                                ent.Asunto = "Solicitud de Credito para " & gsIdKatios

                                stextoemail = TraerTexto("EmailSolCredito.txt")
                                stextoemail = stextoemail.Replace("@IDSOLICITUD@", isRef2)
                                stextoemail = stextoemail.Replace("@FECHA@", Trim(Now.ToLongDateString))
                                stextoemail = stextoemail.Replace("@FONDO@", Trim(gsIdKatios))
                                stextoemail = stextoemail.Replace("@IDUSUARIO@", isNDocBen)
                                stextoemail = stextoemail.Replace("@VALOR@", Format(idTotal, "###,###,###"))
                                stextoemail = stextoemail.Replace("@PLAZO@", isDato2)
                                stextoemail = stextoemail.Replace("@DESTINO@", isDescripcion)
                                stextoemail = stextoemail.Replace("@LINK@", gsURLBase & "/WPE7/Certificacion.aspx?Id=CRE&IdSolicitud=" & isRef2 & "&Folder=" & gsIdKatios)
                                ent.Texto = stextoemail

                                ent.Send(False, "", "", False)
                            End If
                            pResultado.LoadXml("<RESPUESTA><ERROR>0</ERROR><DESCRIPCION>Referencia Solicitada Exitosamente</DESCRIPCION></RESPUESTA>")
                        Case Else

                    End Select
                End If
            End If
        Else
            pResultado.LoadXml("<RESPUESTA><ERROR>1</ERROR><DESCRIPCION>Idkatios No Existe</DESCRIPCION></RESPUESTA>")
        End If

        Return pResultado
    End Function
End Class
