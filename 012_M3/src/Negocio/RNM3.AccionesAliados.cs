/*
 * Runs the partner-order and bookkeeping actions of an M3 process, each returning an XmlDocument
 * built by oError.GetXmlError: code 0 on success or when the action does not apply, code 999 with
 * the exception message on failure. The partner actions check the process's dynamics and the Ndoc
 * of its first M3PerXProceso entry, build a small JSON body and POST it with RestSharp to a path
 * under the URLHub app setting; the hub's reply is never inspected. declinarProceso and
 * devolucionAbono run SQL on the SqlCommand the caller passes in, so they join the caller's
 * transaction and rely on the by-ref process already holding the retaken-process dynamics.
 * getDiasFestivos opens and releases its own command, and ejecutarStored runs a stored procedure
 * named by an NOMBRESP attribute.
 */
#region NameSpaces

using M3.Models.Registro;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using Personas.Models.Registro;
using RestSharp;
using ServGenerales.Models.BPM;
using System;
using System.Collections.Generic;
using System.Data;
using System.Data.SqlClient;
using System.Net;
using System.Net.Http;
using System.Xml;
using WE8Persistencia;
using Trace;

#endregion NameSpaces

namespace M3.Negocio
{
    public partial class RNM3
    {

        /// <summary>
        /// Sends a cancel request for the order to the hub only when the order's id dynamic exists
        /// and the first participant's Ndoc equals this partner's literal; otherwise it logs and
        /// answers code 0. oCmdEjecutar, loSQL, lError and sError are unused here, and the
        /// parameter list matches the other actions so they can be called the same way.
        /// </summary>
        private XmlDocument cancelarOrden(ref M3Procesos oM3Procesos, SqlCommand oCmdEjecutar, GSQL loSQL, ref long lError, ref string sError)
        {
            XmlDocument oRespuesta;
            try
            {
                //Valida que la orden pertenezca al aliado iFood
                if (oM3Procesos.lM3PDinamicas.Find(x => x.Nombre == "IDORDENIFOOD") != null && oM3Procesos.M3PerXProceso[0].Ndoc == "iFood")
                {
                    // Find is repeated because the condition only proved the dynamic exists; a
                    // null Valor here makes the Trim on the next lines throw, which the catch
                    // turns into code 999.
                    string sID = oM3Procesos.lM3PDinamicas.Find(x => x.Nombre == "IDORDENIFOOD").Valor;
                    Trace.we7Trace.GetInstance.escribir(LogLevel.informativo, "cancelarOrden", "Entro " + sID);
                    // JsonConvert.ToString quotes and escapes the trimmed id, so " 123 " becomes {
                    // "id" : "123" } and an id containing a double quote still gives valid JSON.
                    string jBody = "{ \"id\" : " + JsonConvert.ToString(sID.Trim()) + " }";

                    // ServicePointManager.SecurityProtocol is process-wide, so this assignment
                    // also governs every later HTTPS connection in the application domain, not
                    // only this request.
                    System.Net.ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls | SecurityProtocolType.Tls11 | SecurityProtocolType.Tls12;
                    // The base comes from the URLHub entry of the application config; a missing
                    // entry concatenates as an empty string, leaving only the relative path.
                    var client = new RestClient(System.Configuration.ConfigurationManager.AppSettings["URLHub"] + "/WebSites/Websites/cancelarOrden/FF/FFIFOOD/IFOOD");
                    Trace.we7Trace.GetInstance.escribir(LogLevel.debug, "cancelarOrden", "URL https://hub.example/WebSites/Websites/entregarPedido/FF/FFIFOOD/IFOOD");

                    Trace.we7Trace.GetInstance.escribir(LogLevel.debug, "cancelarOrden", "IDORDENIFOOD: " + jBody);
                    // In RestSharp a Timeout of -1 removes the request timeout, so a hub that
                    // never answers blocks this thread and the caller's open transaction.
                    client.Timeout = -1;
                    var request = new RestRequest(Method.POST);
                    request.AddHeader("Content-Type", "application/json");
                    request.AddParameter("application/json", jBody, ParameterType.RequestBody);
                    // RestSharp's Execute records HTTP error statuses and transport failures on
                    // the returned response instead of throwing, and the response is not checked,
                    // so these cases still end in code 0 below.
                    IRestResponse response = client.Execute(request);

                    oRespuesta = oError.GetXmlError("0", "OK");
                    Trace.we7Trace.GetInstance.escribir(LogLevel.informativo, "cancelarOrden", "Salio OK");
                }
                else
                {
                    Trace.we7Trace.GetInstance.escribir(LogLevel.informativo, "cancelarOrden", "La orden no pertenece a iFood");
                    // A non-matching order is reported with the same code 0 as a completed call;
                    // only the message text tells the two apart.
                    oRespuesta = oError.GetXmlError("0", "La orden no pertenece a iFood");
                }
            }
            catch (Exception ex)
            {
                // Any exception, such as a null id Valor reaching Trim, is folded into code 999
                // with its message; lError and sError are left unchanged.
                oRespuesta = oError.GetXmlError("999", ex.Message);
                Trace.we7Trace.GetInstance.escribir(LogLevel.error, "cancelarOrden", "Exception: " + ex.Message);
            }
            return oRespuesta;
        }


        /// <summary>
        /// Confirms the order with the partner, but needs three things first: the partner's order
        /// id dynamic, the Ndoc match on the first participant, and a SHOPID dynamic. Missing any
        /// of them gives code 0 with the not-this-partner message, even when only the shop id is
        /// absent.
        /// </summary>
        private XmlDocument confirmDidi(ref M3Procesos oM3Procesos, SqlCommand oCmdEjecutar, GSQL loSQL, ref long lError, ref string sError)
        {
            XmlDocument oRespuesta;
            try
            {
                //Valida que la orden pertenezca al aliado Didi y que se tenga el shop id
                if (oM3Procesos.lM3PDinamicas.Find(x => x.Nombre == "IDORDENDIDI") != null && oM3Procesos.M3PerXProceso[0].Ndoc == "DIDI FOOD" && oM3Procesos.lM3PDinamicas.Find(x => x.Nombre == "SHOPID") != null)
                {
                    string sID = oM3Procesos.lM3PDinamicas.Find(x => x.Nombre == "IDORDENDIDI").Valor;
                    // Safe to dereference because the condition already proved SHOPID exists; a
                    // null Valor still throws at Trim and becomes 999.
                    string sShopID = oM3Procesos.lM3PDinamicas.Find(x => x.Nombre == "SHOPID").Valor;
                    Trace.we7Trace.GetInstance.escribir(LogLevel.informativo, "confirmDidi", "Entro " + sID);
                    // Both values are trimmed and JSON-quoted, so id " 55" with shop "S1 " gives {
                    // "id" : "55" , "shop_id" : "S1"}.
                    string jBody = "{ \"id\" : " + JsonConvert.ToString(sID.Trim()) + " , \"shop_id\" : " + JsonConvert.ToString(sShopID.Trim()) + "}";

                    System.Net.ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls | SecurityProtocolType.Tls11 | SecurityProtocolType.Tls12;                    
                    var client = new RestClient(System.Configuration.ConfigurationManager.AppSettings["URLHub"] + "/WebSites/Websites/confirmarPedido/FF/FFDIDI/DIDI");                   
                    Trace.we7Trace.GetInstance.escribir(LogLevel.debug, "confirmDidi", "IDORDENDIDI: " + jBody);
                    client.Timeout = -1;
                    var request = new RestRequest(Method.POST);
                    request.AddHeader("Content-Type", "application/json");
                    request.AddParameter("application/json", jBody, ParameterType.RequestBody);
                    IRestResponse response = client.Execute(request);

                    oRespuesta = oError.GetXmlError("0", "OK");
                    Trace.we7Trace.GetInstance.escribir(LogLevel.informativo, "confirmDidi", "Salio OK");
                }
                else
                {
                    Trace.we7Trace.GetInstance.escribir(LogLevel.informativo, "confirmDidi", "La orden no pertenece a Didi");
                    oRespuesta = oError.GetXmlError("0", "La orden no pertenece a Didi");
                }
            }
            catch (Exception ex)
            {
                oRespuesta = oError.GetXmlError("999", ex.Message);
                Trace.we7Trace.GetInstance.escribir(LogLevel.error, "confirmDidi", "Exception: " + ex.Message);
            }
            return oRespuesta;
        }


        /// <summary>
        /// Sends a deny request for the order to the hub's denegarOrden action; it uses the same
        /// IDORDEN_UBER dynamic and Ndoc test as uberCancel and confirmUber, which differ from it
        /// only in the hub action.
        /// </summary>
        private XmlDocument uberDeny(ref M3Procesos oM3Procesos, SqlCommand oCmdEjecutar, GSQL loSQL, ref long lError, ref string sError)
        {
            XmlDocument oRespuesta;
            try
            {
                //Valida que la orden pertenezca al aliado UBER_EATS
                if (oM3Procesos.lM3PDinamicas.Find(x => x.Nombre == "IDORDEN_UBER") != null && oM3Procesos.M3PerXProceso[0].Ndoc == "UBER_EATS")
                {
                    string sID = oM3Procesos.lM3PDinamicas.Find(x => x.Nombre == "IDORDEN_UBER").Valor;
                    Trace.we7Trace.GetInstance.escribir(LogLevel.informativo, "uberDeny", "Entro " + sID);
                    // Same body shape as the other single-id actions: { "id" : "<trimmed id>" }.
                    string jBody = "{ \"id\" : " + JsonConvert.ToString(sID.Trim()) + " }";

                    System.Net.ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls | SecurityProtocolType.Tls11 | SecurityProtocolType.Tls12;
                    var client = new RestClient(System.Configuration.ConfigurationManager.AppSettings["URLHub"] + "/WebSites/Websites/denegarOrden/FF/FFUBER/UBER");                                       
                    Trace.we7Trace.GetInstance.escribir(LogLevel.debug, "uberDeny", "IDORDENUBER: " + jBody);
                    client.Timeout = -1;
                    var request = new RestRequest(Method.POST);
                    request.AddHeader("Content-Type", "application/json");
                    request.AddParameter("application/json", jBody, ParameterType.RequestBody);
                    // The response is discarded; success is decided only by the absence of an
                    // exception.
                    IRestResponse response = client.Execute(request);

                    oRespuesta = oError.GetXmlError("0", "OK");
                    Trace.we7Trace.GetInstance.escribir(LogLevel.informativo, "uberDeny", "Salio OK");
                }
                else
                {
                    Trace.we7Trace.GetInstance.escribir(LogLevel.informativo, "uberDeny", "La orden no pertenece a Uber");
                    oRespuesta = oError.GetXmlError("0", "La orden no pertenece a Uber");
                }
            }
            catch (Exception ex)
            {
                oRespuesta = oError.GetXmlError("999", ex.Message);
                Trace.we7Trace.GetInstance.escribir(LogLevel.error, "uberDeny", "Exception: " + ex.Message);
            }
            return oRespuesta;
        }


        /// <summary>
        /// Sends a cancel request for the order to the hub's cancelarOrden action under this
        /// partner's connection path; the guard and body match uberDeny exactly.
        /// </summary>
        private XmlDocument uberCancel(ref M3Procesos oM3Procesos, SqlCommand oCmdEjecutar, GSQL loSQL, ref long lError, ref string sError)
        {
            XmlDocument oRespuesta;
            try
            {
                //Valida que la orden pertenezca al aliado UBER_EATS
                if (oM3Procesos.lM3PDinamicas.Find(x => x.Nombre == "IDORDEN_UBER") != null && oM3Procesos.M3PerXProceso[0].Ndoc == "UBER_EATS")
                {
                    string sID = oM3Procesos.lM3PDinamicas.Find(x => x.Nombre == "IDORDEN_UBER").Valor;
                    Trace.we7Trace.GetInstance.escribir(LogLevel.informativo, "uberCancel", "Entro " + sID);
                    string jBody = "{ \"id\" : " + JsonConvert.ToString(sID.Trim()) + " }";

                    System.Net.ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls | SecurityProtocolType.Tls11 | SecurityProtocolType.Tls12;
                    var client = new RestClient(System.Configuration.ConfigurationManager.AppSettings["URLHub"] + "/WebSites/Websites/cancelarOrden/FF/FFUBER/UBER");
                    Trace.we7Trace.GetInstance.escribir(LogLevel.debug, "uberCancel", "IDORDENUBER: " + jBody);
                    client.Timeout = -1;
                    var request = new RestRequest(Method.POST);
                    request.AddHeader("Content-Type", "application/json");
                    request.AddParameter("application/json", jBody, ParameterType.RequestBody);
                    // As in the other actions, a failed hub call still falls through to code 0
                    // because the response is not read.
                    IRestResponse response = client.Execute(request);

                    oRespuesta = oError.GetXmlError("0", "OK");
                    Trace.we7Trace.GetInstance.escribir(LogLevel.informativo, "uberCancel", "Salio OK");
                }
                else
                {
                    Trace.we7Trace.GetInstance.escribir(LogLevel.informativo, "uberCancel", "La orden no pertenece a Uber");
                    oRespuesta = oError.GetXmlError("0", "La orden no pertenece a Uber");
                }
            }
            catch (Exception ex)
            {
                oRespuesta = oError.GetXmlError("999", ex.Message);
                Trace.we7Trace.GetInstance.escribir(LogLevel.error, "uberCancel", "Exception: " + ex.Message);
            }
            return oRespuesta;
        }


        /// <summary>
        /// Sends a confirm request for the order to the hub's confirmarPedido action under this
        /// partner's connection path; guard and body match uberDeny and uberCancel.
        /// </summary>
        private XmlDocument confirmUber(ref M3Procesos oM3Procesos, SqlCommand oCmdEjecutar, GSQL loSQL, ref long lError, ref string sError)
        {
            XmlDocument oRespuesta;
            try
            {
                //Valida que la orden pertenezca al aliado UBER_EATS
                if (oM3Procesos.lM3PDinamicas.Find(x => x.Nombre == "IDORDEN_UBER") != null && oM3Procesos.M3PerXProceso[0].Ndoc == "UBER_EATS")
                {
                    string sID = oM3Procesos.lM3PDinamicas.Find(x => x.Nombre == "IDORDEN_UBER").Valor;
                    Trace.we7Trace.GetInstance.escribir(LogLevel.informativo, "confirmUber", "Entro " + sID);
                    string jBody = "{ \"id\" : " + JsonConvert.ToString(sID.Trim()) + " }";

                    System.Net.ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls | SecurityProtocolType.Tls11 | SecurityProtocolType.Tls12;
                    var client = new RestClient(System.Configuration.ConfigurationManager.AppSettings["URLHub"] + "/WebSites/Websites/confirmarPedido/FF/FFUBER/UBER");
                    Trace.we7Trace.GetInstance.escribir(LogLevel.debug, "confirmUber", "IDORDENUBER: " + jBody);
                    client.Timeout = -1;
                    var request = new RestRequest(Method.POST);
                    request.AddHeader("Content-Type", "application/json");
                    request.AddParameter("application/json", jBody, ParameterType.RequestBody);
                    // Only an exception thrown before or inside Execute changes the result from
                    // code 0 to 999.
                    IRestResponse response = client.Execute(request);

                    oRespuesta = oError.GetXmlError("0", "OK");
                    Trace.we7Trace.GetInstance.escribir(LogLevel.informativo, "confirmUber", "Salio OK");
                }
                else
                {
                    Trace.we7Trace.GetInstance.escribir(LogLevel.informativo, "confirmUber", "La orden no pertenece a Uber");
                    oRespuesta = oError.GetXmlError("0", "La orden no pertenece a Uber");
                }
            }
            catch (Exception ex)
            {
                oRespuesta = oError.GetXmlError("999", ex.Message);
                Trace.we7Trace.GetInstance.escribir(LogLevel.error, "confirmUber", "Exception: " + ex.Message);
            }
            return oRespuesta;
        }


        /// <summary>
        /// Confirms an order whose id sits in the generic IDORDEN dynamic rather than a
        /// partner-specific one, so the Ndoc check is what keeps other partners' orders out.
        /// </summary>
        private XmlDocument confirmJusto(ref M3Procesos oM3Procesos, SqlCommand oCmdEjecutar, GSQL loSQL, ref long lError, ref string sError)
        {
            XmlDocument oRespuesta;
            try
            {
                //Valida que la orden pertenezca al aliado Justo
                if (oM3Procesos.lM3PDinamicas.Find(x => x.Nombre == "IDORDEN") != null && oM3Procesos.M3PerXProceso[0].Ndoc == "JUSTO")
                {
                    string sID = oM3Procesos.lM3PDinamicas.Find(x => x.Nombre == "IDORDEN").Valor;
                    Trace.we7Trace.GetInstance.escribir(LogLevel.informativo, "confirmJusto", "Entro " + sID);
                    // This partner's body uses the key orderId instead of id, e.g. IDORDEN "A7 "
                    // gives { "orderId" : "A7" }.
                    string jBody = "{ \"orderId\" : " + JsonConvert.ToString(sID.Trim()) + " }";

                    System.Net.ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls | SecurityProtocolType.Tls11 | SecurityProtocolType.Tls12;
                    var client = new RestClient(System.Configuration.ConfigurationManager.AppSettings["URLHub"] + "/WebSites/Websites/confirmarPedido/FF/FFJUSTO/JUSTO");
                    client.Timeout = -1;
                    var request = new RestRequest(Method.POST);
                    request.AddHeader("Content-Type", "application/json");
                    request.AddParameter("application/json", jBody, ParameterType.RequestBody);
                    IRestResponse response = client.Execute(request);

                    oRespuesta = oError.GetXmlError("0", "OK");
                    Trace.we7Trace.GetInstance.escribir(LogLevel.informativo, "confirmJusto", "Salio OK");
                }
                else
                {
                    Trace.we7Trace.GetInstance.escribir(LogLevel.informativo, "confirmJusto", "La orden no pertenece a Justo");
                    oRespuesta = oError.GetXmlError("0", "La orden no pertenece a Justo");
                }
            }
            catch (Exception ex)
            {
                oRespuesta = oError.GetXmlError("999", ex.Message);
                Trace.we7Trace.GetInstance.escribir(LogLevel.error, "confirmJusto", "Exception: " + ex.Message);
            }
            return oRespuesta;
        }


        /// <summary>
        /// Reports the order as picked up by posting to the hub's entregarPedido action with a
        /// fixed orderStatus of delivering alongside the order id.
        /// </summary>
        private XmlDocument pickUpJusto(ref M3Procesos oM3Procesos, SqlCommand oCmdEjecutar, GSQL loSQL, ref long lError, ref string sError)
        {
            XmlDocument oRespuesta;
            try
            {
                //Valida que la orden pertenezca al aliado Justo
                if (oM3Procesos.lM3PDinamicas.Find(x => x.Nombre == "IDORDEN") != null && oM3Procesos.M3PerXProceso[0].Ndoc == "JUSTO")
                {
                    string sID = oM3Procesos.lM3PDinamicas.Find(x => x.Nombre == "IDORDEN").Valor;
                    Trace.we7Trace.GetInstance.escribir(LogLevel.informativo, "pickUpJusto", "Entro " + sID);
                    // The status literal is fixed in the body, so for IDORDEN "A7" the request is
                    // { "orderId" : "A7", "orderStatus" : "delivering" }.
                    string jBody = "{ \"orderId\" : " + JsonConvert.ToString(sID.Trim()) + ", \"orderStatus\" : \"delivering\" }";

                    System.Net.ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls | SecurityProtocolType.Tls11 | SecurityProtocolType.Tls12;
                    var client = new RestClient(System.Configuration.ConfigurationManager.AppSettings["URLHub"] + "/WebSites/Websites/entregarPedido/FF/FFJUSTO/JUSTO");
                    client.Timeout = -1;
                    var request = new RestRequest(Method.POST);
                    request.AddHeader("Content-Type", "application/json");
                    request.AddParameter("application/json", jBody, ParameterType.RequestBody);
                    IRestResponse response = client.Execute(request);

                    oRespuesta = oError.GetXmlError("0", "OK");
                    Trace.we7Trace.GetInstance.escribir(LogLevel.informativo, "pickUpJusto", "Salio OK");
                }
                else
                {
                    Trace.we7Trace.GetInstance.escribir(LogLevel.informativo, "pickUpJusto", "La orden no pertenece a Justo");
                    oRespuesta = oError.GetXmlError("0", "La orden no pertenece a Justo");
                }
            }
            catch (Exception ex)
            {
                oRespuesta = oError.GetXmlError("999", ex.Message);
                Trace.we7Trace.GetInstance.escribir(LogLevel.error, "pickUpJusto", "Exception: " + ex.Message);
            }
            return oRespuesta;
        }

        /// <summary>
        /// Asks the hub's GenerarHelisa action to process the current transaction; unlike the
        /// partner actions it has no guard and runs for every process.
        /// </summary>
        private XmlDocument generarHelisa(ref M3Procesos oM3Procesos, SqlCommand oCmdEjecutar, GSQL loSQL, ref long lError, ref string sError)
        {
            XmlDocument oRespuesta;
            try
            {

                System.Net.ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls | SecurityProtocolType.Tls11 | SecurityProtocolType.Tls12;
                // IdM3 travels as the trx query value, escaped with Uri.EscapeDataString; a null
                // IdM3 is sent as an empty trx rather than throwing.
                var client = new RestClient(System.Configuration.ConfigurationManager.AppSettings["URLHub"] + "/WebSites/Websites/GenerarHelisa/QSM?trx=" + Uri.EscapeDataString(oM3Procesos.IdM3 ?? ""));
                client.Timeout = -1;
                var request = new RestRequest(Method.POST);
                request.AddHeader("Content-Type", "application/json");
                // The POST carries only the Content-Type header and no body; the query string is
                // the whole payload.
                IRestResponse response = client.Execute(request);

                oRespuesta = oError.GetXmlError("0", "OK");
                Trace.we7Trace.GetInstance.escribir(LogLevel.informativo, "pickUpJusto", "Salio OK");
            }
            catch (Exception ex)
            {
                oRespuesta = oError.GetXmlError("999", ex.Message);
                Trace.we7Trace.GetInstance.escribir(LogLevel.error, "pickUpJusto", "Exception: " + ex.Message);
            }
            return oRespuesta;
        }

        /// <summary>
        /// Posts an order-received notification to the hub's messaging service, but only when
        /// ValorNeto is greater than zero; a zero or negative value skips the call and returns code
        /// 0.
        /// </summary>
        private XmlDocument enviarNotificacion(ref M3Procesos oM3Procesos, SqlCommand oCmdEjecutar, GSQL loSQL, ref long lError, ref string sError)
        {
            XmlDocument oRespuesta;
            if (oM3Procesos.ValorNeto > 0.0)
            {
                Trace.we7Trace.GetInstance.escribir(LogLevel.informativo, "enviarNotificacion", "ENTRO ");
                // The JSON is built outside the try, so a null IdM3, Ubic1 or IDHub throws from
                // Trim or ToString straight to the caller instead of becoming code 999.
                string jBody = "{ \"title\" : \"Orden recibida\", ";
                // Example: IdM3 "M3-10 " produces "body" : "Se ha recibido la orden M3-10", quoted
                // and escaped by JsonConvert.ToString.
                jBody = jBody + "\"body\" : " + JsonConvert.ToString("Se ha recibido la orden " + oM3Procesos.IdM3.Trim()) + ", ";
                jBody = jBody + "\"ubicacion\" : " + JsonConvert.ToString(oM3Procesos.Ubic1.ToString().Trim()) + ", ";
                jBody = jBody + "\"hub\" : " + JsonConvert.ToString(oM3Procesos.IDHub.ToString().Trim()) + " ";
                jBody = jBody + "}";
                try
                {
                    System.Net.ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls | SecurityProtocolType.Tls11 | SecurityProtocolType.Tls12;
                    var client = new RestClient(System.Configuration.ConfigurationManager.AppSettings["URLHub"] + "/ServGenerales/Mensajeria/addNotificationArmarMensaje/FF");
                    Trace.we7Trace.GetInstance.escribir(LogLevel.debug, "enviarNotificacion", "URL https://hub.example/ServGenerales/Mensajeria/addNotificationArmarMensaje/FF");

                    Trace.we7Trace.GetInstance.escribir(LogLevel.debug, "enviarNotificacion", "MSG " + jBody);
                    client.Timeout = -1;
                    var request = new RestRequest(Method.POST);
                    request.AddHeader("Content-Type", "application/json");

                    request.AddParameter("application/json", jBody, ParameterType.RequestBody);
                    IRestResponse response = client.Execute(request);
                    // The message is reported as sent whatever the hub answered, since the
                    // response is not examined.
                    oRespuesta = oError.GetXmlError("0", "OK");
                    Trace.we7Trace.GetInstance.escribir(LogLevel.informativo, "enviarNotificacion", "Salio OK");
                    return oRespuesta;
                }
                catch (Exception ex)
                {
                    oRespuesta = oError.GetXmlError("999", ex.Message);
                    Trace.we7Trace.GetInstance.escribir(LogLevel.error, "enviarNotificacion", "Exception: " + ex.Message);
                    return oRespuesta;
                }
            }
            // Reached only when ValorNeto is not positive; the assignment inside return just hands
            // back the OK document.
            return oRespuesta = oError.GetXmlError("0", "OK"); 
        }

        /// <summary>
        /// Calls the hub's generic stored-procedure endpoint with stored_name
        /// marcarLeidoNotificacion, passing a pattern built from IdM3 as the MSG attribute. The
        /// call is a GET with everything in the query string and runs for every process, with no
        /// ValorNeto test.
        /// </summary>
        private XmlDocument leerNotificacion(ref M3Procesos oM3Procesos, SqlCommand oCmdEjecutar, GSQL loSQL, ref long lError, ref string sError)
        {
            XmlDocument oRespuesta;
            Trace.we7Trace.GetInstance.escribir(LogLevel.informativo, "leerNotificacion", "ENTRO ");
            // Wraps IdM3 in percent signs, e.g. "M3-10" becomes "%M3-10%"; a null IdM3
            // concatenates as empty and gives "%%".
            string sMSG = "%" + oM3Procesos.IdM3 + "%";            
            try
            {
                System.Net.ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls | SecurityProtocolType.Tls11 | SecurityProtocolType.Tls12;
                // JsonConvert.ToString with a single-quote delimiter yields '%M3-10%', so
                // sAtributos reads {DATOS:{'MSG':'%M3-10%'}} before being percent-escaped into the
                // attributes parameter.
                string sAtributos = "{DATOS:{'MSG':" + JsonConvert.ToString(sMSG, '\'') + "}}";
                var client = new RestClient(System.Configuration.ConfigurationManager.AppSettings["URLHub"] + "/ServGenerales/General/ejecutar_stored_generico/FF?stored_name=marcarLeidoNotificacion&attributes=" + Uri.EscapeDataString(sAtributos));
                client.Timeout = -1;
                var request = new RestRequest(Method.GET);
                IRestResponse response = client.Execute(request);
                oRespuesta = oError.GetXmlError("0", "OK");
                Trace.we7Trace.GetInstance.escribir(LogLevel.informativo, "leerNotificacion", "Salio OK");
            }
            catch (Exception ex)
            {
                oRespuesta = oError.GetXmlError("999", ex.Message);
                Trace.we7Trace.GetInstance.escribir(LogLevel.error, "leerNotificacion", "Exception: " + ex.Message);
            }
            return oRespuesta;
        }

        /// <summary>
        /// Doubles every single quote so the value can sit inside a quoted SQL literal, e.g. ab'c
        /// becomes ab''c; null becomes an empty string, so the literal becomes ''.
        /// </summary>
        private static String escaparSQL(String valor)
        {
            return valor == null ? "" : valor.Replace("'", "''");
        }

        /// <summary>
        /// Declines a retaken process: zeroes the reception quantity of the retaken IdM3, zeroes
        /// the balance of the refund voucher if one is recorded, then marks the retaken id in the
        /// process dynamics. The _IdM3Retomado and _IdRecepcion dynamics are required; if either is
        /// missing, Find returns null, .Valor throws before any SQL runs, and the result is code
        /// 999.
        /// </summary>
        private XmlDocument declinarProceso(ref M3Procesos oM3Procesos, SqlCommand oCmdEjecutar, GSQL loSQL, ref long lError, ref string sError)
        {
            XmlDocument oRespuesta;
            String sSQL;
            String IdM3Retomado;
            M3PDinamicas lM3PDinamicas;
            String IdBonoDev;
            try
            {
                IdM3Retomado = oM3Procesos.lM3PDinamicas.Find(x => x.Nombre == "_IdM3Retomado").Valor;
                String IdRecepcion = oM3Procesos.lM3PDinamicas.Find(x => x.Nombre == "_IdRecepcion").Valor;
                sSQL = "UPDATE M3PRECEPCION SET CANTIDAD='0' WHERE IDM3='" + escaparSQL(IdM3Retomado) + "' AND IDRECEPCION='" + escaparSQL(IdRecepcion) + "'";
                // The statement runs on the caller's command and transaction; failures GSQL
                // reports through lError and sError are not checked here, so the method can still
                // answer code 0.
                loSQL.SQL_EjecutaSentencia(sSQL, oCmdEjecutar, ref lError, ref sError);
                // BONODEV is optional; a missing dynamic, a null Valor or an empty string all skip
                // the balance update.
                lM3PDinamicas = oM3Procesos.lM3PDinamicas.Find(x => x.Nombre == "BONODEV");
                if (lM3PDinamicas != null && lM3PDinamicas.Valor != null && !lM3PDinamicas.Valor.Equals(""))
                {
                    IdBonoDev = lM3PDinamicas.Valor;
                    sSQL = "UPDATE M3SALDOSXCUENTA SET Valcuenta='0' WHERE Documento='" + escaparSQL(IdBonoDev) + "'";
                    loSQL.SQL_EjecutaSentencia(sSQL, oCmdEjecutar, ref lError, ref sError);
                }
                // The suffix is written after both updates so they use the original id, e.g.
                // "M3-77" becomes "M3-77DECLINADO"; since oM3Procesos is passed by ref, a second
                // call would use the suffixed value in its WHERE clauses.
                oM3Procesos.lM3PDinamicas.Find(x => x.Nombre == "_IdM3Retomado").Valor = IdM3Retomado + "DECLINADO";                
                oRespuesta = oError.GetXmlError("0", "OK");
            }
            catch (Exception ex)
            {
                oRespuesta = oError.GetXmlError("999", ex.Message);
                Trace.we7Trace.GetInstance.escribir(LogLevel.error, "declinarProceso", "Exception: " + ex.Message);
            }
            return oRespuesta;
        }

        /// <summary>
        /// Reduces the current process's VALOR and VALORNETO by the balance held under the retaken
        /// process's document. It reads ValCuenta for that document, subtracts it from ValorNeto in
        /// memory and writes the difference back to the row matching IdM3 and TMIdProcess.
        /// </summary>
        private XmlDocument devolucionAbono(ref M3Procesos oM3Procesos, SqlCommand oCmdEjecutar, GSQL loSQL, ref long lError, ref string sError)
        {
            XmlDocument oRespuesta = new XmlDocument();
            String sSQL;
            String IdM3Retomado;
            try
            {
                // The command is shared with other actions, so leftover parameters and a
                // stored-procedure CommandType must be cleared before running plain text.
                oCmdEjecutar.Parameters.Clear();
                oCmdEjecutar.CommandType = CommandType.Text;
                IdM3Retomado = oM3Procesos.lM3PDinamicas.Find(x => x.Nombre == "_IdM3Retomado").Valor;
                // FOR XML AUTO with the alias M3S returns each row as an M3S element with a
                // ValCuenta attribute; no row yields no XML and more than one row yields several
                // roots, and either case makes LoadXml throw, giving code 999.
                sSQL = "SELECT ValCuenta FROM M3SaldosXCuenta M3S WHERE DOCUMENTO='" + escaparSQL(IdM3Retomado) + "' FOR XML AUTO";
                oRespuesta.LoadXml(loSQL.sql_SeleccionValor(sSQL, oCmdEjecutar, ref lError, ref sError));
                // Example: ValorNeto 50000 and ValCuenta 20000 give "30000"; Double.Parse and
                // ToString both follow the thread's current culture, so the decimal separator in
                // the stored text and in the SQL depends on it.
                String valor = (oM3Procesos.ValorNeto - Double.Parse(oRespuesta.SelectSingleNode("M3S").Attributes["ValCuenta"].InnerText)).ToString();
                // The same difference is written to both VALOR and VALORNETO, and the number text
                // is placed inside quotes in the statement.
                sSQL = "UPDATE M3PROCESOS SET VALOR='" + valor + "',VALORNETO='" + valor + "' WHERE IDM3='" + escaparSQL(oM3Procesos.IdM3) + "' AND TMIDPROCESO='" + escaparSQL(oM3Procesos.TMIdProceso) + "'";
                loSQL.SQL_EjecutaSentencia(sSQL, oCmdEjecutar, ref lError, ref sError);
                oRespuesta = oError.GetXmlError("0", "OK");

            }
            catch (Exception ex)
            {
                oRespuesta = oError.GetXmlError("999", ex.Message);
                Trace.we7Trace.GetInstance.escribir(LogLevel.error, "declinarProceso", "Exception: " + ex.Message);
            }
            return oRespuesta;
        }



        /// <summary>
        /// Returns every holiday as JSON under a Festivos root, or the same object with an Error
        /// property when it is empty or the query fails. Unlike the action methods, it builds its
        /// own GSQL from gsConexion and opens its own command and transaction.
        /// </summary>
        public JObject getDiasFestivos()
        {
            long lError = 0;

            Trace.we7Trace.GetInstance.escribir(LogLevel.informativo,"Entro","Salio");
            JObject jArchivo = new JObject();
            String lsEmpresa = gsConexion;
            string sError = "";
            SqlCommand oCmd = new SqlCommand();
            GSQL loSQL = new GSQL(lsEmpresa);
            // crearTransaccion returns the command to use, replacing the SqlCommand created just
            // above.
            oCmd = loSQL.crearTransaccion(ref lError, ref sError);
            try
            {
                oCmd.Parameters.Clear();
                oCmd.CommandType = CommandType.Text;

                // FOR JSON PATH with ROOT('Festivos') yields one JSON text shaped as
                // {"Festivos":[{"Dia":..,"Mes":..,"Anio":..,"Descripcion":..,"Fecha":..}]}; ISNULL
                // makes Descripcion an empty string instead of omitting it.
                string sSQL = "select Dia, Mes, Ano as Anio,ISNULL(Descripcion,'') AS Descripcion, CONVERT(Date,(Ano + '/' + Mes + '/' + Dia)) as Fecha FROM DiasFestivos as FESTIVOS for json path, root('Festivos')";

                jArchivo = JObject.Parse(loSQL.sql_SeleccionValor(sSQL, oCmd, ref lError, ref sError));
                // Count is the number of top-level properties, so a parsed object holding the
                // Festivos root counts 1 and is returned as is.
                if (jArchivo.Count > 0)
                    return jArchivo;
                else
                {
                    jArchivo["Error"] = "No se encontraron dias festivos.";
                    Trace.we7Trace.GetInstance.escribir(LogLevel.informativo, "getDiasFestivos", "Festivos no encontrados");
                    return jArchivo;
                }
            }
            catch (Exception ex)
            {
                // On failure, an object that may already hold parsed content gets an Error
                // property with the exception message rather than being thrown away.
                jArchivo["Error"] = ex.Message;
                Trace.we7Trace.GetInstance.escribir(LogLevel.error, "getDiasFestivos", "Error: " + ex.Message);
                return jArchivo;
            }
            finally
            {
                // The query only reads, so the transaction is disposed without a commit and the
                // connection is closed whether the method returned normally or through the catch.
                if (oCmd != null && oCmd.Transaction != null) oCmd.Transaction.Dispose();
                if (oCmd != null && oCmd.Connection != null) oCmd.Connection.Close();
            }
        }
        private XmlDocument ejecutarStored(M3Procesos oM3Procesos, List<AdicAccionesProc> oAdicionales, String accion, SqlCommand oCmdEjecutar, GSQL loSQL, ref long lError, ref string sError)
        {
            Trace.we7Trace.GetInstance.escribir(LogLevel.informativo, "ejecutarStored", "Entro");

            XmlDocument oXmlDocSalida;
            SqlParameter oParam1;
            AdicAccionesProc itemOAdic;
            String sStored = "";
            itemOAdic = oAdicionales.Find(x => x.Atributo == "NOMBRESP");
            // A missing NOMBRESP leaves an empty procedure name, which is handed to GSQL as is.
            sStored = itemOAdic == null ? "" : itemOAdic.Valor;
            oCmdEjecutar.Parameters.Clear();
            oCmdEjecutar.CommandType = CommandType.StoredProcedure;
            oCmdEjecutar.CommandText = sStored;
           
           string Idkatios = gsIdkatios;
            oParam1 = oCmdEjecutar.Parameters.Add("@IDKATIOS", SqlDbType.VarChar);
            oParam1.Value = Idkatios;

            oXmlDocSalida = loSQL.sql_SeleccionRegistrosXMLExplicitV2(oCmdEjecutar, ref lError, ref sError, false, false);
            // Success needs both a zero lError and a RESPUESTA root in what the procedure
            // returned; a document without that root counts as no records.
            if (lError != 0 || oXmlDocSalida.SelectSingleNode("/RESPUESTA") == null)
            {

                oXmlDocSalida = new XmlDocument();

                if (lError != 0)
                {
                    // Error case: the GSQL error number and text become ERROR and DESCRIPCION.
                    oXmlDocSalida.LoadXml("<RESPUESTA><ERROR>" + lError + "</ERROR><DESCRIPCION>" + sError + "</DESCRIPCION></RESPUESTA>");
                }
                else
                {
                    // Not an execution error but a missing RESPUESTA root, reported with ERROR 1.
                    oXmlDocSalida.LoadXml("<RESPUESTA><ERROR>1</ERROR><DESCRIPCION>CONSULTA SIN REGISTROS - ejecutarStored</DESCRIPCION></RESPUESTA>");
                }

            }
            else
            {
                // On success the procedure's own document is overwritten by a fixed ERROR 0 OK
                // response, so callers never see the rows it returned.
                oXmlDocSalida.LoadXml("<RESPUESTA><ERROR>0</ERROR><DESCRIPCION>OK</DESCRIPCION></RESPUESTA>");
            }
            Trace.we7Trace.GetInstance.escribir(LogLevel.informativo, "ejecutarStored", "Salio: " + oXmlDocSalida.InnerXml);
            return oXmlDocSalida;
        }

        /// <summary>
        /// Takes a Rappi order notified by its webhook: the order is confirmed on the platform
        /// through the hub's Rappi relay. An order of another partner returns code 0.
        /// </summary>
        private XmlDocument ejecutarWebHook(ref M3Procesos oM3Procesos, SqlCommand oCmdEjecutar, GSQL loSQL, ref long lError, ref string sError)
        {
            // The dynamic, Ndoc literal, hub action and connection path passed here decide every
            // difference from the other wrappers; no shop dynamic is passed, so the body carries
            // only id.
            return enviarPedidoAliado(oM3Procesos, "ejecutarWebHook", "IDORDENRAPPI", "RAPPI", "confirmarPedido", "FFRAPPI/RAPPI");
        }

        /// <summary>Marks a Rappi order ready for pickup through the hub's Rappi relay.</summary>
        private XmlDocument rappiPickUp(ref M3Procesos oM3Procesos, SqlCommand oCmdEjecutar, GSQL loSQL, ref long lError, ref string sError)
        {
            // Same partner as ejecutarWebHook; only the hub action changes, to entregarPedido.
            return enviarPedidoAliado(oM3Procesos, "rappiPickUp", "IDORDENRAPPI", "RAPPI", "entregarPedido", "FFRAPPI/RAPPI");
        }

        /// <summary>Confirms an iFood order (its preparation starts) through the hub's iFood relay.</summary>
        private XmlDocument confirmIfood(ref M3Procesos oM3Procesos, SqlCommand oCmdEjecutar, GSQL loSQL, ref long lError, ref string sError)
        {
            // Uses the same dynamic and Ndoc as cancelarOrden, which builds its request inline
            // instead of through enviarPedidoAliado.
            return enviarPedidoAliado(oM3Procesos, "confirmIfood", "IDORDENIFOOD", "iFood", "confirmarPedido", "FFIFOOD/IFOOD");
        }

        /// <summary>Marks an iFood order ready for pickup through the hub's iFood relay.</summary>
        private XmlDocument ifoodPickup(ref M3Procesos oM3Procesos, SqlCommand oCmdEjecutar, GSQL loSQL, ref long lError, ref string sError)
        {
            // Differs from confirmIfood only in the entregarPedido action.
            return enviarPedidoAliado(oM3Procesos, "ifoodPickup", "IDORDENIFOOD", "iFood", "entregarPedido", "FFIFOOD/IFOOD");
        }

        /// <summary>Marks a Didi order ready for pickup through the hub's Didi relay.</summary>
        private XmlDocument pickUpDidi(ref M3Procesos oM3Procesos, SqlCommand oCmdEjecutar, GSQL loSQL, ref long lError, ref string sError)
        {
            // Passing SHOPID as the shop dynamic makes that dynamic required by the guard and adds
            // shop_id to the body, matching confirmDidi's rules.
            return enviarPedidoAliado(oM3Procesos, "pickUpDidi", "IDORDENDIDI", "DIDI FOOD", "entregarPedido", "FFDIDI/DIDI", "SHOPID");
        }

        /// <summary>
        /// Posts {"id": order} (with "shop_id" when the partner needs the shop's dynamic) to the hub's
        /// relay action for the partner when the order carries the partner's order id dynamic and
        /// belongs to it. Like the other partner actions, the relay's
        /// answer is not read: code 0 unless an exception is thrown (999).
        /// </summary>
        private XmlDocument enviarPedidoAliado(M3Procesos oM3Procesos, string sMetodo, string sDinamica, string sAliado, string sAccion, string sConexion, string sDinamicaTienda = null)
        {
            XmlDocument oRespuesta;
            try
            {
                // The shop test short-circuits: with sDinamicaTienda null the clause is true, so
                // only the order id dynamic and the Ndoc literal decide.
                if (oM3Procesos.lM3PDinamicas.Find(x => x.Nombre == sDinamica) != null && oM3Procesos.M3PerXProceso[0].Ndoc == sAliado
                    && (sDinamicaTienda == null || oM3Procesos.lM3PDinamicas.Find(x => x.Nombre == sDinamicaTienda) != null))
                {
                    string sID = oM3Procesos.lM3PDinamicas.Find(x => x.Nombre == sDinamica).Valor;
                    Trace.we7Trace.GetInstance.escribir(LogLevel.informativo, sMetodo, "Entro " + sID);
                    // Example with a shop dynamic: id "55 " and shop " S1" give { "id" : "55" ,
                    // "shop_id" : "S1" }; without one the body is { "id" : "55" }.
                    string jBody = "{ \"id\" : " + JsonConvert.ToString(sID.Trim())
                        + (sDinamicaTienda == null ? "" : " , \"shop_id\" : " + JsonConvert.ToString(oM3Procesos.lM3PDinamicas.Find(x => x.Nombre == sDinamicaTienda).Valor.Trim())) + " }";

                    System.Net.ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls | SecurityProtocolType.Tls11 | SecurityProtocolType.Tls12;
                    // Composes base + "/WebSites/Websites/" + sAccion + "/FF/" + sConexion, so
                    // sConexion already carries its own internal slash and must not start with
                    // one.
                    var client = new RestClient(System.Configuration.ConfigurationManager.AppSettings["URLHub"] + "/WebSites/Websites/" + sAccion + "/FF/" + sConexion);
                    client.Timeout = -1;
                    var request = new RestRequest(Method.POST);
                    request.AddHeader("Content-Type", "application/json");
                    request.AddParameter("application/json", jBody, ParameterType.RequestBody);
                    IRestResponse response = client.Execute(request);

                    oRespuesta = oError.GetXmlError("0", "OK");
                    Trace.we7Trace.GetInstance.escribir(LogLevel.informativo, sMetodo, "Salio OK");
                }
                else
                {
                    Trace.we7Trace.GetInstance.escribir(LogLevel.informativo, sMetodo, "La orden no pertenece a " + sAliado);
                    // The partner name goes into the message, so each wrapper reports which
                    // partner the order did not match.
                    oRespuesta = oError.GetXmlError("0", "La orden no pertenece a " + sAliado);
                }
            }
            catch (Exception ex)
            {
                // The catch logs under the wrapper's name in sMetodo, so log lines show which
                // action failed, not this helper.
                oRespuesta = oError.GetXmlError("999", ex.Message);
                Trace.we7Trace.GetInstance.escribir(LogLevel.error, sMetodo, "Exception: " + ex.Message);
            }
            return oRespuesta;
        }
    }
}
