/*
 * Turns a process's payment line into a hosted payment link from one of several gateways, and
 * later applies a gateway confirmation back onto the stored process. ProcesamientoPago reads the
 * payment's integration settings through goRNM3 and picks a builder by the INTEGRACION value. Each
 * builder answers with a RESPUESTA document whose ERROR is "0" on success and whose URL carries
 * the link. ProcesarPagoConfirmadoMIT takes a decrypted CENTEROFPAYMENTS document, reloads the
 * process named by its reference and IDPROCESO data, updates the payment line and records an event
 * through goRNM3.RegistroEventoM3. Request and reply documents are also copied to files under the
 * PathXmls app setting.
 */
using System;
using System.Linq;
using System.Xml;
using M3.Models.Registro;
using Trace;
using System.Data.SqlClient;
using WE8Persistencia;
using M3.Negocio.Notificaciones;
using WE8Generales;

namespace M3.Negocio.Integraciones
{
    /// <summary>
    /// Its only state is the two fields set by the constructor, and every method reads them, so an
    /// instance is tied to one RNM3 and one tenant id.
    /// </summary>
    public class PagoIntegraciones
    {
        /// <summary>
        /// Business object that supplies integration settings (getInfoIntegracion), reloads
        /// processes (GetProcesoM3ByIdM3) and records state events (RegistroEventoM3).
        /// </summary>
        public RNM3 goRNM3;
        /// <summary>
        /// Tenant id given to every gateway client and notifier this class creates. It is sent to
        /// MIT as the IDKATIOS entry and joined into the Tipo2 reference, and the mark methods
        /// compare it, ignoring case and spaces, to choose alternate sub-states.
        /// </summary>
        public string gsIdLorrinix;

        /// <summary>
        /// Stores both values as given without checks, so a null isIdLorrinix only fails later
        /// where Trim or ToUpper is called on it.
        /// </summary>
        public PagoIntegraciones(RNM3 oRNM3, string isIdLorrinix)
        {
            goRNM3 = oRNM3;
            gsIdLorrinix = isIdLorrinix;
        }


        /// <summary>
        /// Entry point for starting an online payment. It answers ERROR 100 when the process has no
        /// payment lines and ERROR 1 when no integration configuration is found; otherwise it
        /// returns whatever the chosen builder returns. lError and sError are only passed through
        /// to getInfoIntegracion, and oM3Procesos goes by ref to the builders, which may add
        /// dynamic values to it.
        /// </summary>
        public XmlDocument ProcesamientoPago(ref M3Procesos oM3Procesos, ref long lError, ref string sError, SqlCommand oCmdEjecutar, GSQL loSQL)
        {
            string sParamIntProceso;
            string sIntegracion = "";
            XmlDocument xResp;
            XmlDocument xDocIntProceso = new XmlDocument();
            ConvertJson oConvertJson = new ConvertJson();

            // Needed because the fallback below and the builders index lM3PEncFP[0]; without it an
            // empty list would throw instead of producing an answer.
            if (oM3Procesos.lM3PEncFP.Count == 0)
            {
                xResp = new XmlDocument();
                xResp.LoadXml("<RESPUESTA><ERROR>100</ERROR><DESCRIPCION>PAGO NO ENCONTRADO EN oM3Procesos.lM3PEncFP</DESCRIPCION></RESPUESTA>");
                return xResp;
            }

            // The pending ("PD") line decides which payment type's settings are read, and the
            // first line is used when none is pending. For example, lines in states OK and PD
            // resolve to the second line, while OK and OK resolve to the first.
            var oM3PEncFP = oM3Procesos.lM3PEncFP.Find(x => x.Estado == "PD");
            if (oM3PEncFP != null)
            {
                // "TramaEntrada" selects the configuration entry holding the gateway template as a
                // JSON string.
                sParamIntProceso = goRNM3.getInfoIntegracion(oM3PEncFP.IdTipoPago.ToString().Trim(), "TramaEntrada", ref lError, ref sError, oCmdEjecutar, loSQL);
            }
            else
            {
                sParamIntProceso = goRNM3.getInfoIntegracion(oM3Procesos.lM3PEncFP[0].IdTipoPago.ToString().Trim(), "TramaEntrada", ref lError, ref sError, oCmdEjecutar, loSQL);
            }

            // An empty string means no configuration was found, and it leads straight to the ERROR
            // 1 answer without contacting any gateway.
            if (sParamIntProceso != "")
            {
                // The JSON becomes XML with root Respuesta. The builders read their settings as
                // direct children of that root, so the JSON keys must match the element names they
                // select.
                xDocIntProceso = oConvertJson.convertJsonToXML(sParamIntProceso, "Respuesta");

                //Con el activo que viene se identifica la integracion a realizar
                if (xDocIntProceso.DocumentElement.SelectSingleNode("INTEGRACION") != null)
                {
                    // Without an INTEGRACION node sIntegracion stays empty and the switch falls to
                    // the default builder.
                    sIntegracion = xDocIntProceso.DocumentElement.SelectSingleNode("INTEGRACION").InnerText.Trim();
                }

                //Debo realizar acciones diferenciadas de creacion de pago segun entidad (MIT,MP,TIPO2,BBVA)
                switch (sIntegracion.Trim().ToUpper())
                {
                    // The value is trimmed and upper-cased before matching, so "mit" or " Mit "
                    // also selects this case.
                    case "MIT":
                        xResp = ProcesarPagoOnLineMIT(ref oM3Procesos, ref lError, ref sError, oCmdEjecutar, loSQL, xDocIntProceso);
                        // The mail step's return value is discarded, so the caller always gets the
                        // gateway answer. enviarCorreo itself skips sending when that answer's
                        // ERROR is not "0".
                        enviarCorreo(oM3Procesos, xResp);
                        break;
                    case "MP":
                        xResp = ProcesarPagoOnLineMP(ref oM3Procesos, ref lError, ref sError, oCmdEjecutar, loSQL, xDocIntProceso);
                        enviarCorreo(oM3Procesos, xResp);
                        break;
                    case "TIPO2":
                        xResp = ProcesarPagoOnLineTipo2(ref oM3Procesos, ref lError, ref sError, oCmdEjecutar, loSQL, xDocIntProceso);
                        enviarCorreo(oM3Procesos, xResp);
                        break;
                    // Simulation path: no gateway call and no mail. A URL child in the
                    // configuration replaces the built-in link.
                    case "SIMULACION":
                        string Url = "https://pagos.example/ecc/PagoOnline/TEST?&success=true&nbResponse=Rechazado&cdResponse=Transaccion+declinada&nb_error=La+tarjeta+no+pudo+ser+autenticada+en+3DS.&sucursal=0005&empresa=EMPRESA+DEMO&importe=2%2C299.00&referencia=M3E99900110&referenciaPayment=M3E99900110&nbMoneda=MXN&mssCR=Tu+tarjeta+con+terminaci%C3%B3n+2424+ha+sido+guardada+de+manera+segura+y+domiciliada&cdEmpresa=XXXX&urlTokenId=CWBZ30JR&idLiga=CWBZ30JR&email=cliente%40correo.example";
                        if (xDocIntProceso.DocumentElement.SelectSingleNode("URL") != null)
                        {
                            Url = xDocIntProceso.DocumentElement.SelectSingleNode("URL").InnerText;
                        }

                        xResp = new XmlDocument();
                        // The fixed template is parsed first and the URL is then set through
                        // InnerText, so characters such as & in the link are escaped instead of
                        // breaking LoadXml.
                        xResp.LoadXml("<RESPUESTA><ERROR>0</ERROR><DESCRIPCION>OK</DESCRIPCION><ID>1</ID><URL></URL></RESPUESTA>");
                        // The process ids are appended as query parameters. For example, a link
                        // ending "?a=1" with IdM3 "A1" and TMIdProceso "7" becomes
                        // "?a=1&idm3=A1&idproceso=7".
                        xResp.SelectSingleNode("/RESPUESTA/URL").InnerText = Url + "&idm3=" + oM3Procesos.IdM3 + "&idproceso=" + oM3Procesos.TMIdProceso;
                        break;
                    // Any other value lands here, including an empty or missing INTEGRACION, and
                    // this path sends no mail.
                    default:
                        xResp = ProcesarPagoOnLineBBVA(ref oM3Procesos, ref lError, ref sError, oCmdEjecutar, loSQL, xDocIntProceso);
                        break;
                }
            }
            else
            {
                xResp = new XmlDocument();
                xResp.LoadXml("<RESPUESTA><ERROR>1</ERROR><DESCRIPCION>NO HAY CONFIGURACION ENCONTRADA [TRAMA]</DESCRIPCION></RESPUESTA>");
            }

            return xResp;

        }

        #region Envio Correo
        /// <summary>
        /// Sends the process notification only when the given response has ERROR "0", and then
        /// returns the notifier's response in place of the one passed in. Otherwise it traces the
        /// error code and returns xResp unchanged. The /RESPUESTA/ERROR node is read without a null
        /// check, so a response lacking it throws to the caller.
        /// </summary>
        public XmlDocument enviarCorreo(M3Procesos oM3Procesos, XmlDocument xResp)
        {
            //Enviar notificacion de correo si existe data paara envio y no hubo error en la rutina anterior
            //17/11/2021: Forzado a enviar para todas oportunidades de pago (tipo 2 , etc)
            if (xResp.SelectSingleNode("/RESPUESTA/ERROR").InnerText == "0")
            {
                RNM3NotificacionesXHub goRNM3Notificaciones;
                // A new notifier is created on each call, bound to the current tenant id.
                goRNM3Notificaciones = new RNM3NotificacionesXHub(gsIdLorrinix);
                xResp = goRNM3Notificaciones.enviarCorreo(oM3Procesos);
            }
            else
            {
                we7Trace.GetInstance.escribir(1, "enviarCorreo", "Error " + xResp.SelectSingleNode("/RESPUESTA/ERROR").InnerText);
            }

            return xResp;
        }
        #endregion
        
        /// <summary>
        /// Applies a decrypted confirmation to the stored process and returns a status text. The
        /// response value picks the handler: "approved" goes to MarcarPagoOK, "pending" to
        /// MarcarPagoPENDING, and any other value to MarcarPagoError. subEstado is passed only to
        /// MarcarPagoOK. Exceptions raised here rather than inside a handler give "Error no
        /// controlado ".
        /// </summary>
        public string ProcesarPagoConfirmadoMIT(XmlDocument xDescifrado, string subEstado = "Entrega")
        {
            string salida = "OK";

            try
            {
                string sResponse = "";

                // reference carries the process IdM3, which the MIT builder sends as reference, so
                // nothing can be looked up without it.
                if (xDescifrado.SelectSingleNode("/CENTEROFPAYMENTS/reference") != null)
                {
                    //Guardar y validar si llega con respuesta
                    xDescifrado.Save(System.Configuration.ConfigurationManager.AppSettings["PathXmls"] + "Procesado " + DateTime.Now.ToString("yyyyMMddHHmmss") + ".xml");

                    // The file save just above is inside the try, so a failed write to PathXmls
                    // ends the confirmation in the catch before any marking. File names have
                    // one-second resolution, so two confirmations in the same second share a name.
                    we7Trace.GetInstance.escribir(1, "reference", xDescifrado.SelectSingleNode("/CENTEROFPAYMENTS/reference").InnerText);//the payment merchant reference id
                    // response is read without a null check; if it is missing, this line throws
                    // and the catch below returns the error text.
                    we7Trace.GetInstance.escribir(1, "response", xDescifrado.SelectSingleNode("/CENTEROFPAYMENTS/response").InnerText);//the payment response

                    sResponse = xDescifrado.SelectSingleNode("/CENTEROFPAYMENTS/response").InnerText;

                    // The match is case-sensitive, so "Approved" or "APPROVED" takes the default
                    // branch and is handled as an error.
                    switch (sResponse)
                    {
                        case "approved":
                            //Marcar el pago pendiente como OK en xml del proceso
                            var okStatus = MarcarPagoOK(xDescifrado, subEstado);
                            if (okStatus)
                            {
                                salida = "OK";
                            }
                            else
                            {
                                salida = "Problemas en marcacion de pago";
                            }
                            break;
                        case "pending":
                            //Marcar el pago como pendiente en xml del proceso
                            var pendStatus = MarcarPagoPENDING(xDescifrado);
                            if (pendStatus)
                            {
                                salida = "OK";
                            }
                            else
                            {
                                salida = "Problemas en marcacion de pago";
                            }
                            break;
                        default:
                            // The bool result is not used, and the returned text is the same
                            // whether the process update worked or not.
                            MarcarPagoError(xDescifrado);
                            salida = "Reference, no encontro parametro ";
                            we7Trace.GetInstance.escribir(1, "reference", " No encontro parametro ");
                            break;
                    }
                }
                else
                {
                    we7Trace.GetInstance.escribir(1, "reference", " No encontro parametro ");
                }
            }
            catch (Exception ex)
            {
                // The mark methods catch their own exceptions, so this handler only sees failures
                // from the save and the node reads above.
                salida = "Error no controlado ";
                we7Trace.GetInstance.escribir(1, "descifrarRespuestaMIT", "Salio Error: " + ex.Message);
            }

            return salida;
        }

        /// <summary>
        /// Reloads the process named in the confirmation and sets its first pending line to "OK",
        /// attaching the gateway authorization number. It then restores the previous hub and
        /// location and records an "Activo" event. Returns true only when RegistroEventoM3 answers
        /// ERROR "0". A missing IDPROCESO entry, no pending line, a missing auth node or any
        /// exception gives false.
        /// </summary>
        private bool MarcarPagoOK(XmlDocument xDescifrado, string subEstado = "Entrega")
        {
            M3Procesos oM3Procesos = new M3Procesos();
            XmlDocument xResp;

            try
            {
                we7Trace.GetInstance.escribir(1, "MarcarPagoOK", "Entro");

                //Encontrar el atributo con el idproceso del sistema
                if (xDescifrado.SelectSingleNode("/CENTEROFPAYMENTS/datos_adicionales/data[label = 'IDPROCESO']/value") != null)
                {
                    // getM3ProcesoFromXMLPago reads the IDPROCESO node without checking it, which
                    // is why the test above must come first. The node is the entry
                    // ProcesarPagoOnLineMIT writes into datos_adicionales.
                    oM3Procesos = getM3ProcesoFromXMLPago(xDescifrado);

                    we7Trace.GetInstance.escribir(1, "MarcarPagoOK", "Marcar los pagos pendientes en OK");
                    // Only the first "PD" line is handled; any other pending lines keep their
                    // state.
                    var oM3PEncFP = oM3Procesos.lM3PEncFP.Find(x => x.Estado == "PD");
                    if (oM3PEncFP != null)
                    {
                        we7Trace.GetInstance.escribir(1, "MarcarPagoOK", "Agregar dinamica con numero de aprobacion");

                        //Esta en lista un pago pendiente
                        var oM3PDinamByActividad = new M3PDinamByActividad();
                        oM3PDinamByActividad.IdDinamica = "Num_apr";
                        oM3PDinamByActividad.Nombre = "Numero de Aprobacion online";
                        // auth is read without a check, so a confirmation without it throws and
                        // the catch returns false before anything is recorded.
                        oM3PDinamByActividad.Valor = xDescifrado.SelectSingleNode("/CENTEROFPAYMENTS/auth").InnerText;
                        // The dynamic must be added before the next line changes Estado. Both
                        // lines look the payment up by "PD", and once it is "OK" that lookup would
                        // return another pending line or null.
                        oM3Procesos.lM3PEncFP.Find(x => x.Estado == "PD").M3PDinamByActividad.Add(oM3PDinamByActividad);
                        oM3Procesos.lM3PEncFP.Find(x => x.Estado == "PD").Estado = "OK";

                        // The previous hub and location become the current ones, so the work item
                        // moves back to where it was before the payment step.
                        oM3Procesos.M3FTrabajo.IdHub = oM3Procesos.M3FTrabajo.IdHubPre;
                        oM3Procesos.M3FTrabajo.IdUbic = oM3Procesos.M3FTrabajo.IdUbicPre;
                        oM3Procesos.EstadoDes = "Activo";
                        oM3Procesos.SubEstadoDes = subEstado;
                        // For one hard-coded tenant id the sub-state is "Espera" whatever
                        // subEstado says.
                        if (gsIdLorrinix.ToUpper().Trim() == "NIETO") oM3Procesos.SubEstadoDes = "Espera";

                        //Invocar evento
                        xResp = goRNM3.RegistroEventoM3(oM3Procesos, null, false, 0, "");

                        // A reply without an ERROR node throws here and the catch returns false.
                        if (xResp.SelectSingleNode("/RESPUESTA/ERROR").InnerText != "0")
                        {
                            if (xResp.SelectSingleNode("/RESPUESTA/DESCRIPCION") != null)
                            {
                                we7Trace.GetInstance.escribir(1, "MarcarPagoOK. Error1:", xResp.SelectSingleNode("/RESPUESTA/DESCRIPCION").InnerText);
                                return false;
                            }
                            else
                            {
                                we7Trace.GetInstance.escribir(1, "MarcarPagoOK", "Error2: Error sin especficar");
                                return false;
                            }
                        }
                        return true;
                    }
                    else
                    {
                        we7Trace.GetInstance.escribir(1, "MarcarPagoOK", "No se encontro pagos pendientes");
                        return false;
                    }
                }

                // Reached only when the confirmation has no IDPROCESO data entry.
                return false;
            }
            catch (Exception ex)
            {
                we7Trace.GetInstance.escribir(1, "MarcarPagoOK", "Salio Error: " + ex.Message);
                return false;
            }
        }

        /// <summary>
        /// Same reload and lookup as MarcarPagoOK, but the pending line keeps Estado "PD" and gets
        /// a Num_pending dynamic holding the auth value, so a later approved confirmation can still
        /// find it. The process is recorded as "Activo" with sub-state "Espera", or "NoPagado" for
        /// the hard-coded tenant id. A missing IDPROCESO entry, no pending line, a missing auth
        /// node or a failed event gives false.
        /// </summary>
        private bool MarcarPagoPENDING(XmlDocument xDescifrado)
        {
            M3Procesos oM3Procesos = new M3Procesos();
            XmlDocument xResp;

            try
            {
                we7Trace.GetInstance.escribir(1, "MarcarPagoPENDING", "Entro");

                //Encontrar el atributo con el idproceso del sistema
                if (xDescifrado.SelectSingleNode("/CENTEROFPAYMENTS/datos_adicionales/data[label = 'IDPROCESO']/value") != null)
                {
                    oM3Procesos = getM3ProcesoFromXMLPago(xDescifrado);

                    we7Trace.GetInstance.escribir(1, "MarcarPagoPENDING", "Marcar los pagos pendientes en OK");
                    var oM3PEncFP = oM3Procesos.lM3PEncFP.Find(x => x.Estado == "PD");
                    if (oM3PEncFP != null)
                    {
                        we7Trace.GetInstance.escribir(1, "MarcarPagoPENDING", "Agregar dinamica con numero de aprobacion");

                        //Esta en lista un pago pendiente
                        var oM3PDinamByActividad = new M3PDinamByActividad();
                        oM3PDinamByActividad.IdDinamica = "Num_pending";
                        oM3PDinamByActividad.Nombre = "Numero pending";
                        oM3PDinamByActividad.Valor = xDescifrado.SelectSingleNode("/CENTEROFPAYMENTS/auth").InnerText;
                        // Estado is deliberately left as "PD" here, unlike in MarcarPagoOK.
                        oM3Procesos.lM3PEncFP.Find(x => x.Estado == "PD").M3PDinamByActividad.Add(oM3PDinamByActividad);

                        oM3Procesos.M3FTrabajo.IdHub = oM3Procesos.M3FTrabajo.IdHubPre;
                        oM3Procesos.M3FTrabajo.IdUbic = oM3Procesos.M3FTrabajo.IdUbicPre;
                        oM3Procesos.EstadoDes = "Activo";
                        oM3Procesos.SubEstadoDes = "Espera";
                        if (gsIdLorrinix.ToUpper().Trim() == "NIETO") oM3Procesos.SubEstadoDes = "NoPagado";

                        //Invocar evento de cambio en SubEstado
                        xResp = goRNM3.RegistroEventoM3(oM3Procesos, null, false, 0, "");

                        if (xResp.SelectSingleNode("/RESPUESTA/ERROR").InnerText != "0")
                        {
                            if (xResp.SelectSingleNode("/RESPUESTA/DESCRIPCION") != null)
                            {
                                we7Trace.GetInstance.escribir(1, "MarcarPagoPENDING. Error1:", xResp.SelectSingleNode("/RESPUESTA/DESCRIPCION").InnerText);
                                return false;
                            }
                            else
                            {
                                we7Trace.GetInstance.escribir(1, "MarcarPagoPENDING", "Error2: Error sin especficar");
                                return false;
                            }
                        }

                        //Invocar evento para enviar notificacion a server
                        xResp = enviarNotificacionServer(oM3Procesos);
                        if (xResp.SelectSingleNode("/RESPUESTA/ERROR").InnerText != "0")
                        {
                            if (xResp.SelectSingleNode("/RESPUESTA/DESCRIPCION") != null)
                            {
                                we7Trace.GetInstance.escribir(1, "MarcarPagoPENDING. Error3:", xResp.SelectSingleNode("/RESPUESTA/DESCRIPCION").InnerText);
                                return false;
                            }
                            else
                            {
                                we7Trace.GetInstance.escribir(1, "MarcarPagoPENDING", "Error4: Error sin especficar");
                                return false;
                            }
                        }

                        return true;
                    }
                    else
                    {
                        we7Trace.GetInstance.escribir(1, "MarcarPagoPENDING", "No se encontro pagos pendientes");
                        return false;
                    }
                }

                return false;
            }
            catch (Exception ex)
            {
                we7Trace.GetInstance.escribir(1, "MarcarPagoPENDING", "Salio Error: " + ex.Message);
                return false;
            }
        }

        private XmlDocument enviarNotificacionServer(M3Procesos oM3Proceso)
        {
            RNM3NotificacionesXHub goRNM3Notificaciones;
            goRNM3Notificaciones = new RNM3NotificacionesXHub(gsIdLorrinix);
            Notificacion oNotif = goRNM3Notificaciones.completeInfoNotifyServer(oM3Proceso);

            XmlDocument xResp = new XmlDocument();

            return xResp;
        }

        /// <summary>
        /// Rebuilds the process from storage, using the confirmation's reference as the IdM3 and
        /// the IDPROCESO data value as the process id. Callers must have checked that IDPROCESO
        /// exists; ProcesarPagoConfirmadoMIT checks reference. The M3Procesos created first only
        /// serves to call cargarDesdeXML, and the object that call returns is the one given back.
        /// </summary>
        private M3Procesos getM3ProcesoFromXMLPago(XmlDocument xDescifrado)
        {
            M3Procesos oM3Procesos = new M3Procesos();
            string sIdProceso = xDescifrado.SelectSingleNode("/CENTEROFPAYMENTS/datos_adicionales/data[label = 'IDPROCESO']/value").InnerText;
            string sM3 = xDescifrado.SelectSingleNode("/CENTEROFPAYMENTS/reference").InnerText;
            we7Trace.GetInstance.escribir(1, "sIdProceso", sIdProceso);
            XmlDocument xDocProceso = goRNM3.GetProcesoM3ByIdM3(sM3, sIdProceso, true);//Con el documento encontrado debo volver a crear el objeto oM3Proceso
            we7Trace.GetInstance.escribir(1, "GetProcesoM3ByIdM3", "OK");
            oM3Procesos = oM3Procesos.cargarDesdeXML(xDocProceso);
            we7Trace.GetInstance.escribir(1, "cargarDesdeXML", "OK");
            return oM3Procesos;
        }

        /// <summary>
        /// Handles any response other than approved or pending. Like the other mark methods it
        /// needs a pending line, but it neither changes that line nor adds a dynamic. It records
        /// the process as "Activo" with sub-state "Pago" and, unlike MarcarPagoOK, keeps the hub
        /// and location as loaded. Returns true only on ERROR "0" from RegistroEventoM3.
        /// </summary>
        private bool MarcarPagoError(XmlDocument xDescifrado)
        {
            M3Procesos oM3Procesos = new M3Procesos();
            XmlDocument xResp;

            try
            {
                we7Trace.GetInstance.escribir(1, "MarcarPagoOK", "Entro");

                //Encontrar el atributo con el idproceso del sistema
                if (xDescifrado.SelectSingleNode("/CENTEROFPAYMENTS/datos_adicionales/data[label = 'IDPROCESO']/value") != null)
                {
                    oM3Procesos = getM3ProcesoFromXMLPago(xDescifrado);

                    we7Trace.GetInstance.escribir(1, "MarcarPagoOK", "Marcar los pagos pendientes en OK");
                    // The pending line serves only as a presence check; a process without one is
                    // not recorded.
                    var oM3PEncFP = oM3Procesos.lM3PEncFP.Find(x => x.Estado == "PD");
                    if (oM3PEncFP != null)
                    {
                        we7Trace.GetInstance.escribir(1, "MarcarPagoOK", "Agregar dinamica con numero de aprobacion");
                        oM3Procesos.EstadoDes = "Activo";
                        oM3Procesos.SubEstadoDes = "Pago";

                        //Invocar evento
                        xResp = goRNM3.RegistroEventoM3(oM3Procesos, null, false, 0, "");

                        if (xResp.SelectSingleNode("/RESPUESTA/ERROR").InnerText != "0")
                        {
                            if (xResp.SelectSingleNode("/RESPUESTA/DESCRIPCION") != null)
                            {
                                we7Trace.GetInstance.escribir(1, "MarcarPagoOK. Error1:", xResp.SelectSingleNode("/RESPUESTA/DESCRIPCION").InnerText);
                                return false;
                            }
                            else
                            {
                                we7Trace.GetInstance.escribir(1, "MarcarPagoOK", "Error2: Error sin especficar");
                                return false;
                            }
                        }
                        return true;
                    }
                    else
                    {
                        we7Trace.GetInstance.escribir(1, "MarcarPagoOK", "No se encontro pagos pendientes");
                        return false;
                    }
                }

                return false;
            }
            catch (Exception ex)
            {
                we7Trace.GetInstance.escribir(1, "MarcarPagoOK", "Salio Error: " + ex.Message);
                return false;
            }
        }

        /// <summary>
        /// Builds the MIT request from the configuration template and the process, then calls
        /// IMIT.MITIntegracion.CrearPagoTarjeta. cd_response "success" gives ERROR 0 with nb_url as
        /// the link. A missing cd_response gives ERROR 1, any other value 9998, and a missing
        /// template or any exception 9999. lError, sError, oCmdEjecutar and loSQL are not read
        /// here.
        /// </summary>
        private XmlDocument ProcesarPagoOnLineMIT(ref M3Procesos oM3Procesos, ref long lError, ref string sError, SqlCommand oCmdEjecutar, GSQL loSQL, XmlDocument xDocIntProceso)
        {
            XmlDocument xResp = new XmlDocument();
            XmlDocument xReqParam = new XmlDocument();
            XmlDocument xRespParam = new XmlDocument();

            we7Trace.GetInstance.escribir(0, "ProcesarPagoOnLineMIT", "Entro");

            try
            {
                if (xDocIntProceso == null)
                {
                    xResp = new XmlDocument();
                    xResp.LoadXml("<RESPUESTA><ERROR>9999</ERROR><DESCRIPCION>FALTA CONFIGURACION INTEGRACION PAGO ProcesarPagoOnLine</DESCRIPCION></RESPUESTA>");
                    return xResp;
                }

                // The request has P/business with credentials, then P/url with the payment data
                // and datos_adicionales. Every template value is read with
                // SelectSingleNode(...).InnerText, so any missing key throws and the method
                // answers 9999 with the exception message.
                XmlNode xnRaizReqParam = xReqParam.AppendChild(xReqParam.CreateElement("P"));
                XmlNode xnDatosReqParam = xnRaizReqParam.AppendChild(xReqParam.CreateElement("business"));

                XmlNode xnRequestParam = xnDatosReqParam.AppendChild(xReqParam.CreateElement("id_company"));
                xnRequestParam.InnerText = xDocIntProceso.DocumentElement.SelectSingleNode("id_company").InnerText.Trim();
                we7Trace.GetInstance.escribir(1, "id_company", xDocIntProceso.DocumentElement.SelectSingleNode("id_company").InnerText.Trim());


                xnRequestParam = xnDatosReqParam.AppendChild(xReqParam.CreateElement("id_branch"));
                xnRequestParam.InnerText = xDocIntProceso.DocumentElement.SelectSingleNode("id_branch").InnerText.Trim();
                we7Trace.GetInstance.escribir(1, "id_branch", xDocIntProceso.DocumentElement.SelectSingleNode("id_branch").InnerText.Trim());


                xnRequestParam = xnDatosReqParam.AppendChild(xReqParam.CreateElement("user"));
                xnRequestParam.InnerText = xDocIntProceso.DocumentElement.SelectSingleNode("user").InnerText.Trim();
                we7Trace.GetInstance.escribir(1, "user", xDocIntProceso.DocumentElement.SelectSingleNode("user").InnerText.Trim());

                xnRequestParam = xnDatosReqParam.AppendChild(xReqParam.CreateElement("pwd"));
                xnRequestParam.InnerText = xDocIntProceso.DocumentElement.SelectSingleNode("pwd").InnerText.Trim();
                // The password value is kept out of the trace; only a mask is written.
                we7Trace.GetInstance.escribir(1, "pwd", "****");


                //Debe aplicar a todos
                xnDatosReqParam = xnRaizReqParam.AppendChild(xReqParam.CreateElement("url"));
                xnRequestParam = xnDatosReqParam.AppendChild(xReqParam.CreateElement("reference"));
                // reference carries IdM3, and ProcesarPagoConfirmadoMIT later reads it back from
                // the confirmation to reload the process.
                xnRequestParam.InnerText = oM3Procesos.IdM3;

                xnRequestParam = xnDatosReqParam.AppendChild(xReqParam.CreateElement("amount"));
                // No format string is given, so the amount text follows the current culture,
                // unlike the "0.00" format used by the Tipo2 builder.
                xnRequestParam.InnerText = oM3Procesos.ValorNeto.ToString();

                xnRequestParam = xnDatosReqParam.AppendChild(xReqParam.CreateElement("moneda"));
                xnRequestParam.InnerText = xDocIntProceso.DocumentElement.SelectSingleNode("moneda").InnerText.Trim();
                xnRequestParam = xnDatosReqParam.AppendChild(xReqParam.CreateElement("canal"));
                xnRequestParam.InnerText = xDocIntProceso.DocumentElement.SelectSingleNode("canal").InnerText.Trim();
                xnRequestParam = xnDatosReqParam.AppendChild(xReqParam.CreateElement("omitir_notif_default"));
                xnRequestParam.InnerText = xDocIntProceso.DocumentElement.SelectSingleNode("omitir_notif_default").InnerText.Trim();
                xnRequestParam = xnDatosReqParam.AppendChild(xReqParam.CreateElement("promociones"));
                xnRequestParam.InnerText = xDocIntProceso.DocumentElement.SelectSingleNode("promociones").InnerText.Trim();
                xnRequestParam = xnDatosReqParam.AppendChild(xReqParam.CreateElement("st_correo"));
                xnRequestParam.InnerText = xDocIntProceso.DocumentElement.SelectSingleNode("st_correo").InnerText.Trim();
                xnRequestParam = xnDatosReqParam.AppendChild(xReqParam.CreateElement("fh_vigencia"));
                // The validity date is the current local date in dd/MM/yyyy, so the link is dated
                // the day it is created.
                xnRequestParam.InnerText = DateTime.Now.ToString("dd/MM/yyyy");
                xnRequestParam = xnDatosReqParam.AppendChild(xReqParam.CreateElement("mail_cliente"));
                // The customer email comes from the ENV_EMAIL process dynamic; the ?. makes a
                // missing entry null instead of throwing.
                xnRequestParam.InnerText = oM3Procesos.lM3PDinamicas.Find(x => x.Nombre == "ENV_EMAIL")?.Valor.Trim();

                xnRequestParam = xnDatosReqParam.AppendChild(xReqParam.CreateElement("st_cr"));
                xnRequestParam.InnerText = xDocIntProceso.DocumentElement.SelectSingleNode("st_cr").InnerText.Trim();

                //Datos adicionales
                //Enviar los datos del negocio a traves de los datos adicionales.
                XmlNode xnDocIntProceso2 = xnDatosReqParam.AppendChild(xReqParam.CreateElement("datos_adicionales"));
                // Both entries carry id "1". The helper has already appended the data node, so
                // this AppendChild moves that same node to the end of datos_adicionales and each
                // entry appears once. IDPROCESO is the label the mark methods later look for in
                // the confirmation.
                xnDocIntProceso2.AppendChild(generarAdicionalIdkatiosMIT(xReqParam, xnDocIntProceso2, "1", "IDKATIOS", gsIdLorrinix));
                xnDocIntProceso2.AppendChild(generarAdicionalIdkatiosMIT(xReqParam, xnDocIntProceso2, "1", "IDPROCESO", oM3Procesos.TMIdProceso));

                // Diagnostic copy of the request. The empty catch keeps a failed write from
                // stopping the payment, and copies written in the same second share a file name.
                try { xReqParam.Save(System.Configuration.ConfigurationManager.AppSettings["PathXmls"] + "xMITRQ " + DateTime.Now.ToString("yyyyMMddHHmmss") + ".xml"); } catch { }


                IMIT.MITIntegracion oMITIntegracion;
                oMITIntegracion = new IMIT.MITIntegracion(gsIdLorrinix);
                xRespParam = oMITIntegracion.CrearPagoTarjeta(xReqParam);

                try { xRespParam.Save(System.Configuration.ConfigurationManager.AppSettings["PathXmls"] + "xMITRT " + DateTime.Now.ToString("yyyyMMddHHmmss") + ".xml"); } catch { }


                // A reply without a root element throws at this check and ends as 9999.
                if (xRespParam.DocumentElement.SelectSingleNode("cd_response") == null)
                {
                    xResp = new XmlDocument();
                    xResp.LoadXml("<RESPUESTA><ERROR>1</ERROR><DESCRIPCION>ERROR NO DESCRITO</DESCRIPCION></RESPUESTA>");
                }
                else if (xRespParam.DocumentElement.SelectSingleNode("cd_response") != null && xRespParam.DocumentElement.SelectSingleNode("cd_response").InnerText == "success")
                {
                    xResp = new XmlDocument();
                    xResp.LoadXml("<RESPUESTA><ERROR>0</ERROR><DESCRIPCION>OK</DESCRIPCION><ID>1</ID><URL>" +
                        xRespParam.DocumentElement.SelectSingleNode("nb_url").InnerText + "</URL></RESPUESTA>");

                    M3PDinamByActividad oM3PDinamicas = new M3PDinamByActividad();
                    oM3PDinamicas.IdDinamica = "IDTRXONLINE";
                    oM3PDinamicas.Nombre = "Identificador Trx Online";
                    oM3PDinamicas.Valor = "N/A";

                    // The marker goes on the first payment line, which ProcesamientoPago
                    // guarantees exists; when the pending line is a later one, it is not the one
                    // marked.
                    oM3Procesos.lM3PEncFP[0].M3PDinamByActividad.Add(oM3PDinamicas);
                }
                else
                {
                    xResp = new XmlDocument();
                    xResp.LoadXml("<RESPUESTA><ERROR>9998</ERROR><DESCRIPCION>ERROR AL PROCESAR PAGO ONLINE</DESCRIPCION></RESPUESTA>");
                }
            }
            catch (Exception ex)
            {
                xResp = new XmlDocument();
                xResp.LoadXml("<RESPUESTA><ERROR>9999</ERROR><DESCRIPCION>ERROR NO CONTROLADO ProcesarPagoOnLine: " + ex.Message + "</DESCRIPCION></RESPUESTA>");
            }

            return xResp;
        }

        public XmlDocument ProcesarPagoOnLineTipo2(ref M3Procesos oM3Procesos, ref long lError, ref string sError, SqlCommand oCmdEjecutar, GSQL loSQL, XmlDocument xDocIntProceso)
        {
            XmlDocument xResp = new XmlDocument();

            try
            {
                // The trace reads xDocIntProceso.OuterXml, so a null template ends in the catch as
                // 9999.
                we7Trace.GetInstance.escribir(0, "ProcesarPagoOnLineTipo", "Entro " + xDocIntProceso.OuterXml);

                //Aqui se reemplazan los marcadores en la trama del url
                XmlNodeList nodos = xDocIntProceso.DocumentElement.SelectNodes("*[starts-with(.,'@')]");
                // Only direct children of the root whose text starts with '@' were selected above.
                // sIdM3 joins tenant, process and M3 ids with hyphens; for example, tenant "T1",
                // process "7" and M3 "A1" give "T1-7-A1".
                string sIdM3 = gsIdLorrinix.Trim() + "-" + oM3Procesos.TMIdProceso.Trim() + "-" + oM3Procesos.IdM3.Trim();
                foreach (XmlNode nodo in nodos)
                {
                    // Every '@' is removed before upper-casing, so "@idm3" and "@IdM3" both match
                    // IDM3, while markers with other names keep their text.
                    switch (nodo.InnerText.Trim().Replace("@", string.Empty).ToUpper())
                    {
                        case "IDM3":
                            nodo.InnerText = sIdM3;
                            break;
                        case "VALOR":
                            // Always two decimals, so 1234.5 becomes "1234.50"; the decimal
                            // separator still follows the current culture.
                            nodo.InnerText = oM3Procesos.ValorNeto.ToString("0.00");
                            break;
                        case "UBIC1":
                            nodo.InnerText = oM3Procesos.Ubic1.ToString().Trim();
                            break;
                    }
                }

                // Picks the IDREF child whose Ubicacion equals the process Ubic1 and copies its
                // Terminal and MerchantName into T2Terminal and T2MerchantName. When there is no
                // match or a target node is missing, the exception is swallowed and the template
                // keeps its own values.
                try
                {
                    XmlNode nodo = xDocIntProceso.DocumentElement.SelectSingleNode("IDREF[Ubicacion='" + oM3Procesos.Ubic1.ToString().Trim() + "']");
                    we7Trace.GetInstance.escribir(2, "ProcesarPagoOnLineTipo", "Encontro " + nodo.OuterXml);
                    xDocIntProceso.DocumentElement.SelectSingleNode("T2Terminal").InnerText = nodo["Terminal"].InnerText;
                    xDocIntProceso.DocumentElement.SelectSingleNode("T2MerchantName").InnerText = nodo["MerchantName"].InnerText;
                }
                catch { }

                //Actualizar nodo urlok
                string sUrlOk = xDocIntProceso.DocumentElement.SelectSingleNode("URLOk").InnerText;
                // Only the exact literal "@IdLorrinix-@TMIdProceso-@IdM3" is replaced. Those three
                // markers written separately or in another order stay in the URL.
                sUrlOk = sUrlOk.Replace("@IdLorrinix-@TMIdProceso-@IdM3", sIdM3);
                // URLOk, URLErr, URLPending, URLConfirm and URLGateway must all exist in the
                // template; any missing one throws and the method answers 9999.
                xDocIntProceso.DocumentElement.SelectSingleNode("URLOk").InnerText = sUrlOk;

                //Actualizar nodo Failure
                string sUrlErr = xDocIntProceso.DocumentElement.SelectSingleNode("URLErr").InnerText;
                sUrlErr = sUrlErr.Replace("@IdLorrinix-@TMIdProceso-@IdM3", sIdM3);
                xDocIntProceso.DocumentElement.SelectSingleNode("URLErr").InnerText = sUrlErr;

                //Actualizar nodo Pending
                string sUrlPending = xDocIntProceso.DocumentElement.SelectSingleNode("URLPending").InnerText;
                sUrlPending = sUrlPending.Replace("@IdLorrinix-@TMIdProceso-@IdM3", sIdM3);
                xDocIntProceso.DocumentElement.SelectSingleNode("URLPending").InnerText = sUrlPending;

                //Actualizar nodo Confirm
                string sUrlConfirm = xDocIntProceso.DocumentElement.SelectSingleNode("URLConfirm").InnerText;
                sUrlConfirm = sUrlConfirm.Replace("@IdLorrinix-@TMIdProceso-@IdM3", sIdM3);
                xDocIntProceso.DocumentElement.SelectSingleNode("URLConfirm").InnerText = sUrlConfirm;

                //Actualizar nodo gateway
                string sid = DateTime.Now.ToString("yyyyMMddHHmmss").ToString() + "_" + sIdM3;

                // sid, built just above, is a 14-digit local timestamp, an underscore and sIdM3,
                // such as a timestamp followed by "_T1-7-A1". It becomes the transaction id in
                // URLGateway, in the saved file name and in the IdTrxIntegracion dynamic.
                string sUrlGateway = xDocIntProceso.DocumentElement.SelectSingleNode("URLGateway").InnerText;
                sUrlGateway = sUrlGateway.Replace("@IdTransaccion", sid);
                we7Trace.GetInstance.escribir(1, "ProcesarPagoOnLineTipo", "URLGateway = " + sUrlGateway);

                xDocIntProceso.DocumentElement.SelectSingleNode("URLGateway").InnerText = sUrlGateway;

                try
                {
                    we7Trace.GetInstance.escribir(1, "ProcesarPagoOnLineTipo", "Save xml = " + System.Configuration.ConfigurationManager.AppSettings["PathXmls"] + "xT2RQ_" + sid + ".xml");
                    // Write failures are swallowed, so they never change the answer.
                    xDocIntProceso.Save(System.Configuration.ConfigurationManager.AppSettings["PathXmls"] + "xT2RQ_" + sid + ".xml");
                }
                catch { }


                xResp = new XmlDocument();
                // ID is always 1 on this path, and the link is URLGateway after substitution.
                xResp.LoadXml("<RESPUESTA><ERROR>0</ERROR><DESCRIPCION>OK</DESCRIPCION><ID>1</ID><URL>" + sUrlGateway + "</URL></RESPUESTA>");

                //Agregar un identificador de la transaccion
                oM3Procesos.lM3PDinamicas.Add(new M3PDinamicas("IdTrxIntegracion", sid));
                we7Trace.GetInstance.escribir(0, "ProcesarPagoOnLineTipo", "Sale OK");
            }
            catch (Exception ex)
            {
                xResp = new XmlDocument();
                xResp.LoadXml("<RESPUESTA><ERROR>9999</ERROR><DESCRIPCION>ERROR NO CONTROLADO ProcesarPagoOnLineTipo2: " + ex.Message + "</DESCRIPCION></RESPUESTA>");
            }

            return xResp;
        }


        /// <summary>
        /// Creates a data element with attributes id (sid) and display ("false") and child elements
        /// label and value. It appends the element under datos_adicionales and returns it, storing
        /// sid, slabel and svalor as given.
        /// </summary>
        private XmlNode generarAdicionalIdkatiosMIT(XmlDocument xDocReqParam, XmlNode datos_adicionales, string sid, string slabel, string svalor)
        {
            XmlNode xnDocIntProceso21 = datos_adicionales.AppendChild(xDocReqParam.CreateElement("data"));
            XmlAttribute xaAtt1 = xnDocIntProceso21.Attributes.Append(xDocReqParam.CreateAttribute("id"));
            xaAtt1.Value = sid;
            XmlAttribute xaAtt2 = xnDocIntProceso21.Attributes.Append(xDocReqParam.CreateAttribute("display"));
            xaAtt2.Value = "false";
            XmlNode xnDocIntProceso212 = xnDocIntProceso21.AppendChild(xDocReqParam.CreateElement("label"));
            xnDocIntProceso212.InnerText = slabel;
            XmlNode xnDocIntProceso213 = xnDocIntProceso21.AppendChild(xDocReqParam.CreateElement("value"));
            xnDocIntProceso213.InnerText = svalor;

            return xnDocIntProceso21;
        }

        /// <summary>
        /// Default builder, used for any INTEGRACION value not matched by name. It copies the
        /// template's credentials and options, plus the customer data held in the process dynamics,
        /// into a flat request. It then calls the client's CrearPagoTarjeta and maps the reply to
        /// RESPUESTA, answering 9999 for a missing template or any exception.
        /// </summary>
        private XmlDocument ProcesarPagoOnLineBBVA(ref M3Procesos oM3Procesos, ref long lError, ref string sError, SqlCommand oCmdEjecutar, GSQL loSQL, XmlDocument xDocIntProceso)
        {
            XmlDocument xResp = new XmlDocument();
            XmlDocument xReqParam = new XmlDocument();
            XmlDocument xRespParam = new XmlDocument();

            try
            {
                if (xDocIntProceso == null)
                {
                    xResp = new XmlDocument();
                    xResp.LoadXml("<RESPUESTA><ERROR>9999</ERROR><DESCRIPCION>FALTA CONFIGURACION INTEGRACION PAGO ProcesarPagoOnLine</DESCRIPCION></RESPUESTA>");
                    return xResp;
                }

                XmlNode xnRaizReqParam = xReqParam.AppendChild(xReqParam.CreateElement("BBVARequestParams"));
                XmlNode xnDatosReqParam = xnRaizReqParam.AppendChild(xReqParam.CreateElement("Produccion"));
                xnDatosReqParam.InnerText = "false";
                // Produccion becomes "true" only when the trimmed value is exactly "1"; "true" or
                // "0" give "false", and a missing node throws into the 9999 answer.
                if (xDocIntProceso.DocumentElement.SelectSingleNode("Produccion").InnerText.Trim().Equals("1"))
                    xnDatosReqParam.InnerText = "true";

                xnDatosReqParam = xnRaizReqParam.AppendChild(xReqParam.CreateElement("ApiKey"));
                xnDatosReqParam.InnerText = xDocIntProceso.DocumentElement.SelectSingleNode("ApiKey").InnerText.Trim();

                xnDatosReqParam = xnRaizReqParam.AppendChild(xReqParam.CreateElement("MerchantId"));
                xnDatosReqParam.InnerText = xDocIntProceso.DocumentElement.SelectSingleNode("MerchantId").InnerText.Trim();

                xnDatosReqParam = xnRaizReqParam.AppendChild(xReqParam.CreateElement("affiliation_bbva"));
                xnDatosReqParam.InnerText = xDocIntProceso.DocumentElement.SelectSingleNode("affiliation_bbva").InnerText.Trim();

                xnDatosReqParam = xnRaizReqParam.AppendChild(xReqParam.CreateElement("currency"));
                xnDatosReqParam.InnerText = xDocIntProceso.DocumentElement.SelectSingleNode("currency").InnerText.Trim();

                xnDatosReqParam = xnRaizReqParam.AppendChild(xReqParam.CreateElement("use_3d_secure"));
                xnDatosReqParam.InnerText = xDocIntProceso.DocumentElement.SelectSingleNode("use_3d_secure").InnerText.Trim();

                xnDatosReqParam = xnRaizReqParam.AppendChild(xReqParam.CreateElement("amount"));
                // No format string is given, so the amount text follows the current culture.
                xnDatosReqParam.InnerText = oM3Procesos.ValorNeto.ToString();

                xnDatosReqParam = xnRaizReqParam.AppendChild(xReqParam.CreateElement("description"));
                // The process id is sent as description and IdM3 as order_id.
                xnDatosReqParam.InnerText = oM3Procesos.TMIdProceso.Trim();

                xnDatosReqParam = xnRaizReqParam.AppendChild(xReqParam.CreateElement("order_id"));
                xnDatosReqParam.InnerText = oM3Procesos.IdM3.Trim();

                xnDatosReqParam = xnRaizReqParam.AppendChild(xReqParam.CreateElement("redirect_url"));
                xnDatosReqParam.InnerText = xDocIntProceso.DocumentElement.SelectSingleNode("RedirectUrl").InnerText.Trim();

                xnDatosReqParam = xnRaizReqParam.AppendChild(xReqParam.CreateElement("name"));
                // The customer fields come from ENV_* process dynamics; the ?. makes a missing
                // entry null instead of throwing.
                xnDatosReqParam.InnerText = oM3Procesos.lM3PDinamicas.Find(x => x.Nombre == "ENV_FIRSTNAME")?.Valor.Trim();

                xnDatosReqParam = xnRaizReqParam.AppendChild(xReqParam.CreateElement("last_name"));
                xnDatosReqParam.InnerText = oM3Procesos.lM3PDinamicas.Find(x => x.Nombre == "ENV_LASTNAME")?.Valor.Trim();

                xnDatosReqParam = xnRaizReqParam.AppendChild(xReqParam.CreateElement("email"));
                xnDatosReqParam.InnerText = oM3Procesos.lM3PDinamicas.Find(x => x.Nombre == "ENV_EMAIL")?.Valor.Trim();

                xnDatosReqParam = xnRaizReqParam.AppendChild(xReqParam.CreateElement("phone_number"));
                xnDatosReqParam.InnerText = oM3Procesos.lM3PDinamicas.Find(x => x.Nombre == "ENV_TELEFONO")?.Valor.Trim();

                // ENV_DIRECCION is split on '|' and must have at least three parts. For example,
                // "Main|12|Centro|Apt 3" gives line1 "Main # 12 Centro" and line2 "Apt 3". Fewer
                // parts, or no ENV_DIRECCION at all, throws and the method answers 9999.
                var direccion = oM3Procesos.lM3PDinamicas.Find(x => x.Nombre == "ENV_DIRECCION")?.Valor.Trim().Split('|');
                xnDatosReqParam = xnRaizReqParam.AppendChild(xReqParam.CreateElement("line1"));
                xnDatosReqParam.InnerText = direccion[0].Trim() + " # " + direccion[1].Trim() + " " + direccion[2].Trim();

                // The index is read before the element is created, so a missing fourth or fifth
                // part throws inside the try and no empty line2 or line3 is added.
                try { if (direccion[3] != null) { xnDatosReqParam = xnRaizReqParam.AppendChild(xReqParam.CreateElement("line2")); xnDatosReqParam.InnerText = direccion[3].Trim(); } } catch { }
                try { if (direccion[4] != null) { xnDatosReqParam = xnRaizReqParam.AppendChild(xReqParam.CreateElement("line3")); xnDatosReqParam.InnerText = direccion[4].Trim(); } } catch { }

                xnDatosReqParam = xnRaizReqParam.AppendChild(xReqParam.CreateElement("city"));
                xnDatosReqParam.InnerText = oM3Procesos.lM3PDinamicas.Find(x => x.Nombre == "ENV_CIUDAD")?.Valor.Trim();

                xnDatosReqParam = xnRaizReqParam.AppendChild(xReqParam.CreateElement("postal_code"));
                xnDatosReqParam.InnerText = oM3Procesos.lM3PDinamicas.Find(x => x.Nombre == "ENV_COD_POSTAL")?.Valor.Trim();

                xnDatosReqParam = xnRaizReqParam.AppendChild(xReqParam.CreateElement("state"));
                xnDatosReqParam.InnerText = oM3Procesos.lM3PDinamicas.Find(x => x.Nombre == "ENV_ESTADO")?.Valor.Trim();

                xnDatosReqParam = xnRaizReqParam.AppendChild(xReqParam.CreateElement("country_code"));
                xnDatosReqParam.InnerText = oM3Procesos.lM3PDinamicas.Find(x => x.Nombre == "ENV_PAIS")?.Valor.Trim();

                // The file names are fixed, so each call overwrites the previous request and reply
                // copies; write failures are ignored.
                try { xReqParam.Save(System.Configuration.ConfigurationManager.AppSettings["PathXmls"] + "xDocReqParamBbva.xml"); } catch { }
                Bbva.BbvaIntegracion oBbvaIntegracion;
                oBbvaIntegracion = new Bbva.BbvaIntegracion(gsIdLorrinix);
                xRespParam = oBbvaIntegracion.CrearPagoTarjeta(xReqParam);

                try { xRespParam.Save(System.Configuration.ConfigurationManager.AppSettings["PathXmls"] + "xDocRespCrearPagoM3.xml"); } catch { }

                // Checked in this order. First, http_code, error_code and description together
                // give ERROR=error_code and DESCRIPCION http-error-description, so 400, E1 and
                // "bad" give "400-E1-bad". Next comes error_code with error_message, then a reply
                // already carrying ERROR. Last is id plus payment_method/url with no error_code,
                // which is success; anything else answers 9998.
                if (xRespParam.DocumentElement.SelectSingleNode("http_code") != null
                    && xRespParam.DocumentElement.SelectSingleNode("error_code") != null
                    && xRespParam.DocumentElement.SelectSingleNode("description") != null)
                {
                    xResp = new XmlDocument();
                    xResp.LoadXml("<RESPUESTA><ERROR>" + xRespParam.DocumentElement.SelectSingleNode("error_code").InnerText + "</ERROR><DESCRIPCION>" +
                        xRespParam.DocumentElement.SelectSingleNode("http_code").InnerText + "-" +
                        xRespParam.DocumentElement.SelectSingleNode("error_code").InnerText + "-" +
                        xRespParam.DocumentElement.SelectSingleNode("description").InnerText + "</DESCRIPCION></RESPUESTA>");
                }
                else if (xRespParam.DocumentElement.SelectSingleNode("error_code") != null && xRespParam.DocumentElement.SelectSingleNode("error_message") != null)
                {
                    xResp = new XmlDocument();
                    xResp.LoadXml("<RESPUESTA><ERROR>" + xRespParam.DocumentElement.SelectSingleNode("error_code").InnerText + "</ERROR><DESCRIPCION>" +
                        xRespParam.DocumentElement.SelectSingleNode("error_code").InnerText + "-" +
                        xRespParam.DocumentElement.SelectSingleNode("error_message").InnerText + "</DESCRIPCION></RESPUESTA>");
                }
                else if (xRespParam.DocumentElement.SelectSingleNode("ERROR") != null)
                {
                    // The client's document is returned as is, so callers get whatever root and
                    // codes the client produced.
                    xResp = xRespParam;
                }
                else if (xRespParam.DocumentElement.SelectSingleNode("id") != null && xRespParam.DocumentElement.SelectSingleNode("payment_method/url") != null
                    && xRespParam.DocumentElement.SelectSingleNode("error_code") == null)
                {
                    xResp = new XmlDocument();
                    xResp.LoadXml("<RESPUESTA><ERROR>0</ERROR><DESCRIPCION>OK</DESCRIPCION><ID>" + xRespParam.DocumentElement.SelectSingleNode("id").InnerText + "</ID><URL>" +
                        xRespParam.DocumentElement.SelectSingleNode("payment_method/url").InnerText + "</URL></RESPUESTA>");

                    M3PDinamByActividad oM3PDinamicas = new M3PDinamByActividad();
                    oM3PDinamicas.IdDinamica = "IDTRXONLINE";
                    oM3PDinamicas.Nombre = "Identificador Trx Online";
                    oM3PDinamicas.Valor = xRespParam.DocumentElement.SelectSingleNode("id").InnerText;

                    // The gateway id is stored as IDTRXONLINE on the first payment line, where the
                    // MIT and MP builders store "N/A".
                    oM3Procesos.lM3PEncFP[0].M3PDinamByActividad.Add(oM3PDinamicas);
                }
                else
                {
                    xResp = new XmlDocument();
                    xResp.LoadXml("<RESPUESTA><ERROR>9998</ERROR><DESCRIPCION>ERROR AL PROCESAR PAGO ONLINE</DESCRIPCION></RESPUESTA>");
                }
            }
            catch (Exception ex)
            {
                xResp = new XmlDocument();
                xResp.LoadXml("<RESPUESTA><ERROR>9999</ERROR><DESCRIPCION>ERROR NO CONTROLADO ProcesarPagoOnLine: " + ex.Message + "</DESCRIPCION></RESPUESTA>");
            }

            return xResp;
        }

        /// <summary>
        /// Builds the MP request under P/business: the tenant, process and M3 ids, the credentials,
        /// a one-item cart and the result URLs. It then calls the IMP client's CrearPagoTarjeta. A
        /// reply with RESPUESTA/ERROR "0" gives ERROR 0 with the reply's DESCRIPCION as the link. A
        /// missing ERROR gives 1, other codes 9998, and exceptions 9999.
        /// </summary>
        private XmlDocument ProcesarPagoOnLineMP(ref M3Procesos oM3Procesos, ref long lError, ref string sError, SqlCommand oCmdEjecutar, GSQL loSQL, XmlDocument xDocIntProceso)
        {
            XmlDocument xResp = new XmlDocument();
            XmlDocument xReqParam = new XmlDocument();
            XmlDocument xRespParam = new XmlDocument();

            
            we7Trace.GetInstance.escribir(0, "ProcesarPagoOnLineMP", "Entro");

            try
            {
                if (xDocIntProceso == null)
                {
                    xResp = new XmlDocument();
                    xResp.LoadXml("<RESPUESTA><ERROR>9999</ERROR><DESCRIPCION>FALTA CONFIGURACION INTEGRACION PAGO ProcesarPagoOnLine</DESCRIPCION></RESPUESTA>");
                    return xResp;
                }

                XmlNode xnRaizReqParam = xReqParam.AppendChild(xReqParam.CreateElement("P"));
                XmlNode xnDatosReqParam = xnRaizReqParam.AppendChild(xReqParam.CreateElement("business"));

                //Agregar datos de M3
                XmlNode xnDatosReqParam2 = xnDatosReqParam.AppendChild(xReqParam.CreateElement("IdLorrinix"));
                xnDatosReqParam2.InnerText = gsIdLorrinix;
                xnDatosReqParam2 = xnDatosReqParam.AppendChild(xReqParam.CreateElement("IdProceso"));
                xnDatosReqParam2.InnerText = oM3Procesos.TMIdProceso;
                xnDatosReqParam2 = xnDatosReqParam.AppendChild(xReqParam.CreateElement("IdM3"));
                xnDatosReqParam2.InnerText = oM3Procesos.IdM3;

                xnDatosReqParam2 = xnDatosReqParam.AppendChild(xReqParam.CreateElement("PuclicKey"));
                // Unlike the MIT builder, optional template keys here become empty strings instead
                // of throwing. The template key read is PublicKey, and its value is written under
                // the element name PuclicKey.
                if (xDocIntProceso.DocumentElement.SelectSingleNode("PublicKey") != null) { xnDatosReqParam2.InnerText = xDocIntProceso.DocumentElement.SelectSingleNode("PublicKey").InnerText.Trim(); } else { xnDatosReqParam2.InnerText = ""; }
                
                xnDatosReqParam2 = xnDatosReqParam.AppendChild(xReqParam.CreateElement("AccessToken"));
                if (xDocIntProceso.DocumentElement.SelectSingleNode("AccessToken") != null) { xnDatosReqParam2.InnerText = xDocIntProceso.DocumentElement.SelectSingleNode("AccessToken").InnerText.Trim(); } else { xnDatosReqParam2.InnerText = ""; }

                string sAppId = "";
                xnDatosReqParam2 = xnDatosReqParam.AppendChild(xReqParam.CreateElement("AppId"));
                if (xDocIntProceso.DocumentElement.SelectSingleNode("AppId") != null) { sAppId = xDocIntProceso.DocumentElement.SelectSingleNode("AppId").InnerText.Trim(); xnDatosReqParam2.InnerText = sAppId; } else { xnDatosReqParam2.InnerText = ""; }

                xnDatosReqParam2 = xnDatosReqParam.AppendChild(xReqParam.CreateElement("ClientId"));
                if (xDocIntProceso.DocumentElement.SelectSingleNode("ClientId") != null) { xnDatosReqParam2.InnerText = xDocIntProceso.DocumentElement.SelectSingleNode("ClientId").InnerText.Trim(); } else { xnDatosReqParam2.InnerText = ""; }

                xnDatosReqParam2 = xnDatosReqParam.AppendChild(xReqParam.CreateElement("ClientSecret"));
                if (xDocIntProceso.DocumentElement.SelectSingleNode("ClientSecret") != null) { xnDatosReqParam2.InnerText = xDocIntProceso.DocumentElement.SelectSingleNode("ClientSecret").InnerText.Trim(); } else { xnDatosReqParam2.InnerText = ""; }


                //Datos ID item del carrito de compras
                xnDatosReqParam2 = xnDatosReqParam.AppendChild(xReqParam.CreateElement("IdItem"));
                // The cart item uses IdM3 as its id and "Ticket Venta " plus IdM3 as its title,
                // with quantity 1.
                xnDatosReqParam2.InnerText = oM3Procesos.IdM3;

                xnDatosReqParam2 = xnDatosReqParam.AppendChild(xReqParam.CreateElement("Title"));
                xnDatosReqParam2.InnerText = "Ticket Venta "+ oM3Procesos.IdM3;

                xnDatosReqParam2 = xnDatosReqParam.AppendChild(xReqParam.CreateElement("Valor"));
                xnDatosReqParam2.InnerText = oM3Procesos.ValorNeto.ToString();

                xnDatosReqParam2 = xnDatosReqParam.AppendChild(xReqParam.CreateElement("Moneda"));
                if (xDocIntProceso.DocumentElement.SelectSingleNode("Moneda") != null) { xnDatosReqParam2.InnerText = xDocIntProceso.DocumentElement.SelectSingleNode("Moneda").InnerText.Trim(); } else { xnDatosReqParam2.InnerText = ""; }

                xnDatosReqParam2 = xnDatosReqParam.AppendChild(xReqParam.CreateElement("Cantidad"));
                xnDatosReqParam2.InnerText ="1";
                
                xnDatosReqParam2 = xnDatosReqParam.AppendChild(xReqParam.CreateElement("Tax"));
                // Tax is the constant text "16" and does not come from the template.
                xnDatosReqParam2.InnerText = "16";

                xnDatosReqParam2 = xnDatosReqParam.AppendChild(xReqParam.CreateElement("Email"));
                xnDatosReqParam2.InnerText = oM3Procesos.lM3PDinamicas.Find(x => x.Nombre == "ENV_EMAIL")?.Valor.Trim();

                xnDatosReqParam2 = xnDatosReqParam.AppendChild(xReqParam.CreateElement("Success"));
                if (xDocIntProceso.DocumentElement.SelectSingleNode("Success") != null) { xnDatosReqParam2.InnerText = xDocIntProceso.DocumentElement.SelectSingleNode("Success").InnerText.Trim(); } else { xnDatosReqParam2.InnerText = ""; }

                xnDatosReqParam2 = xnDatosReqParam.AppendChild(xReqParam.CreateElement("Failure"));
                if (xDocIntProceso.DocumentElement.SelectSingleNode("Failure") != null) { xnDatosReqParam2.InnerText = xDocIntProceso.DocumentElement.SelectSingleNode("Failure").InnerText.Trim(); } else { xnDatosReqParam2.InnerText = ""; }

                xnDatosReqParam2 = xnDatosReqParam.AppendChild(xReqParam.CreateElement("Pending"));
                if (xDocIntProceso.DocumentElement.SelectSingleNode("Pending") != null) { xnDatosReqParam2.InnerText = xDocIntProceso.DocumentElement.SelectSingleNode("Pending").InnerText.Trim(); } else { xnDatosReqParam2.InnerText = ""; }

                // The copies use the same one-second file naming as the MIT builder, and write
                // failures are ignored.
                try { xReqParam.Save(System.Configuration.ConfigurationManager.AppSettings["PathXmls"] + "xMPRQ " + DateTime.Now.ToString("yyyyMMddHHmmss") + ".xml"); } catch { }
                IMP.IMercadoPago oMercadoPago;
                oMercadoPago = new IMP.IMercadoPago(gsIdLorrinix);
                xRespParam = oMercadoPago.CrearPagoTarjeta(xReqParam);

                try { xRespParam.Save(System.Configuration.ConfigurationManager.AppSettings["PathXmls"] + "xMPRT " + DateTime.Now.ToString("yyyyMMddHHmmss") + ".xml"); } catch { }

                // The path is relative to the document, so the reply's root must be RESPUESTA; any
                // other root counts as missing and answers 1.
                if (xRespParam.SelectSingleNode("RESPUESTA/ERROR")==null)
                {
                    xResp = new XmlDocument();
                    xResp.LoadXml("<RESPUESTA><ERROR>1</ERROR><DESCRIPCION>ERROR NO DESCRITO</DESCRIPCION></RESPUESTA>");
                }
                else if (xRespParam.SelectSingleNode("RESPUESTA/ERROR").InnerText == "0")
                {
                    xResp = new XmlDocument();
                    // The link is the reply's DESCRIPCION text, and ID is always 1.
                    xResp.LoadXml("<RESPUESTA><ERROR>0</ERROR><DESCRIPCION>OK</DESCRIPCION><ID>1</ID><URL>" +
                        xRespParam.SelectSingleNode("RESPUESTA/DESCRIPCION").InnerText + "</URL></RESPUESTA>");

                    M3PDinamByActividad oM3PDinamicas = new M3PDinamByActividad();
                    oM3PDinamicas.IdDinamica = "IDTRXONLINE";
                    oM3PDinamicas.Nombre = "Identificador Trx Online";
                    oM3PDinamicas.Valor = "N/A";

                    oM3Procesos.lM3PEncFP[0].M3PDinamByActividad.Add(oM3PDinamicas);
                }
                else
                {
                    xResp = new XmlDocument();
                    xResp.LoadXml("<RESPUESTA><ERROR>9998</ERROR><DESCRIPCION>ERROR AL PROCESAR PAGO ONLINE</DESCRIPCION></RESPUESTA>");
                }
            }
            catch (Exception ex)
            {
                xResp = new XmlDocument();
                xResp.LoadXml("<RESPUESTA><ERROR>9999</ERROR><DESCRIPCION>ERROR NO CONTROLADO ProcesarPagoOnLine: " + ex.Message + "</DESCRIPCION></RESPUESTA>");
            }

            // The final response is traced in full, whether it reports success or an error.
            we7Trace.GetInstance.escribir(0, "ProcesarPagoOnLineMP", "SALIO" + xResp.OuterXml);
            return xResp;
        }
    }
}
