/*
 * Calls the FedEx SOAP web services for a single company to rate a shipment, create a shipment
 * with its label and track a number. Rating and shipping read the company's stored frame from
 * Integraciones and swap each @name placeholder for the caller's matching JSON field. The filled
 * frame is wrapped in an envelope and posted with HTTP Basic credentials, and notifications,
 * amounts and currency are read from the reply; tracking goes through RNLogistica.EnviarTrama.
 * Shipping decodes the base64 label image, saves it as a PNG under the company's guide folder and
 * hands it to RNDocumentos for a PDF. Each public method returns a JSON error answer carrying the
 * exception message when its try block fails.
 */
using System;
using System.Collections.Generic;
using RenveRex;
using System.IO;
using WE8Persistencia;
using System.Xml;
using RestSharp;
using System.Net;
using Newtonsoft.Json.Linq;
using GSQL = WE8Persistencia.GSQL;

namespace Logistica.Negocio
{
    public class RNFedex
    {
        private readonly string gsIdkatios;
        private string gsConexion;
        private conectBD goConectBD;


        /// <summary>
        /// Keeps the company id that selects the Integraciones rows and the guide folder on every
        /// call.
        /// </summary>
        public RNFedex(string IdLorrinix)
        {
            this.gsIdkatios = IdLorrinix;
            goConectBD = new conectBD(gsIdkatios);
            this.gsConexion = goConectBD.getEmpresaBDat();
        }

        #region IMPLEMENTACION DE METODOS

        /// <summary>
        /// Returns the FedEx net charge for the stored COTIZAR frame filled with the caller's
        /// fields, together with the first notification message and the charge currency. The
        /// database read sits before the try block, so anything it throws is not turned into an
        /// error answer.
        /// </summary>
        public JObject Cotizar(JObject jParams)
        {
            conectBD goConectBD = new conectBD(gsIdkatios);
            string lsConexion = goConectBD.getEmpresaBDat();
            GSQL goGSQL = new GSQL(lsConexion);
            long lnRegistros = 0;
            string sError = "";

            string sQuery;

            XmlDocument xmlIntegraciones = new XmlDocument();

            XmlDocument xmlRespuesta = new XmlDocument();

            // FOR XML AUTO, TYPE shapes each row as an Integraciones element with TramaEntrada as
            // an attribute. The id's single quotes are doubled to keep it inside the SQL literal.
            sQuery = "SELECT TramaEntrada FROM Integraciones WITH(NOLOCK) WHERE IdLorrinix = '" + (this.gsIdkatios ?? "").Replace("'", "''") + "' AND Conexion ='FEDEX' AND TRX='COTIZAR' for xml auto, TYPE";

            xmlIntegraciones = goGSQL.sql_SeleccionRegistrosXMLV2(sQuery, ref lnRegistros, ref sError);

            try
            {
                String TramaEntrada = xmlIntegraciones.SelectSingleNode("Integraciones").Attributes["TramaEntrada"].Value;
                foreach (KeyValuePair<String, JToken> oValores in jParams)
                {
                    if (oValores.Value.Type.ToString() != "Date")
                    {
                        // Each non-date value is XML-escaped before it replaces @key; for example,
                        // {"Ref": "<A>"} puts &lt;A&gt; in place of @Ref. Keys are applied in JSON
                        // order and as plain text, so no placeholder name may begin with another
                        // field's name.
                        TramaEntrada = TramaEntrada.Replace("@" + oValores.Key, System.Security.SecurityElement.Escape("" + oValores.Value));
                    }
                    else
                    {
                        // Values the JSON reader typed as Date are rewritten as local date and
                        // time to the second, with a fixed -06:00 offset appended.
                        TramaEntrada = TramaEntrada.Replace("@" + oValores.Key, "" + DateTime.Parse(oValores.Value.ToString()).ToString("yyyy-MM-ddTHH:mm:ss") + "-06:00");
                    }
                }

                // The envelope makes the rate namespace the default, so unprefixed elements in the
                // stored frame belong to it without declaring it themselves.
                String Header = "<SOAP-ENV:Envelope xmlns:SOAP-ENV=\"http://schemas.xmlsoap.org/soap/envelope/\" xmlns:SOAPENC=\"http://schemas.xmlsoap.org/soap/encoding/\" xmlns:xsi=\"http://www.w3.org/2001/XMLSchemainstance\" xmlns:xsd=\"http://www.w3.org/2001/XMLSchema\" xmlns=\"http://fedex.com/ws/rate/v28\">  <SOAP-ENV:Body>";
                String Footer = "</SOAP-ENV:Body></SOAP-ENV:Envelope>";
                var client = new RestClient(System.Configuration.ConfigurationManager.AppSettings["URLFedex"] + "/web-services/");
                // The HTTP Basic credentials are set on the client, so they are added to each
                // request it executes.
                client.Authenticator = new RestSharp.Authenticators.HttpBasicAuthenticator("FEDEX_USER", "FEDEX_PASSWORD");
                var request = new RestRequest(Method.POST);
                request.AddHeader("cache-control", "no-cache");
                request.AddHeader("content-type", "application/xml");
                // Setting SecurityProtocol changes it for the whole process, allowing TLS 1.0 to
                // 1.2 for this and every later connection.
                ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls | SecurityProtocolType.Tls11 | SecurityProtocolType.Tls12;
                request.AddParameter("application/x-www-form-urlencoded", Header + TramaEntrada + Footer, ParameterType.RequestBody);
                IRestResponse response = client.Execute(request);
                // An empty or non-XML reply makes LoadXml throw, and the catch reports that
                // message.
                xmlRespuesta.LoadXml(response.Content);
                Trace.we7Trace.GetInstance.escribir(Trace.we7Trace.nivelTrace.INFO, "Cotizar", "XML RESPUESTA: " + xmlRespuesta.InnerText);

                var xnmManager = new XmlNamespaceManager(xmlRespuesta.NameTable);

                // XPath prefixes are matched by namespace URI, so SOAP-ENV here finds the envelope
                // whatever prefix the reply itself uses.
                xnmManager.AddNamespace("SOAP-ENV", "http://schemas.xmlsoap.org/soap/envelope/");
                xnmManager.AddNamespace("si", "http://fedex.com/ws/rate/v28");


                // Only the first matching Message is read. If any of the paths below is absent,
                // InnerText on null throws and the answer takes the error form.
                String Notifications = xmlRespuesta.SelectSingleNode("//SOAP-ENV:Envelope/SOAP-ENV:Body/si:RateReply/si:Notifications/si:Message", xnmManager).InnerText;
                String Amount = xmlRespuesta.SelectSingleNode("//SOAP-ENV:Envelope/SOAP-ENV:Body/si:RateReply/si:RateReplyDetails/si:RatedShipmentDetails/si:ShipmentRateDetail/si:TotalNetCharge/si:Amount", xnmManager).InnerText;
                String Currency = xmlRespuesta.SelectSingleNode("//SOAP-ENV:Envelope/SOAP-ENV:Body/si:RateReply/si:RateReplyDetails/si:RatedShipmentDetails/si:ShipmentRateDetail/si:TotalNetCharge/si:Currency", xnmManager).InnerText;

                // The charge and currency are passed through as the text the reply holds, with no
                // number parsing.
                return new JObject { { "OPERADOR", "FEDEX" }, { "ACCION", "COTIZAR" }, { "MENSAJE", Notifications }, { "VALOR", Amount }, { "MONEDA", Currency } };
            }
            catch (Exception ex)
            {
                // The error form keeps the success keys, with VALOR set to ERROR and MONEDA to 0.
                return new JObject { { "OPERADOR", "FEDEX" }, { "ACCION", "COTIZAR" }, { "MENSAJE", ex.Message }, { "VALOR", "ERROR" }, { "MONEDA", "0" } };
            }


        }

        /// <summary>
        /// Creates a FedEx shipment from the stored OBTGUIA frame and returns its notification,
        /// master tracking number, net charge and currency. The label image from the reply is saved
        /// as a PNG and then converted through RNDocumentos. The database read comes before the try
        /// block, so anything it throws is not caught here.
        /// </summary>
        public JObject ObtenerGuia(JObject jParams)
        {
            conectBD goConectBD = new conectBD(gsIdkatios);
            string lsConexion = goConectBD.getEmpresaBDat();
            GSQL goGSQL = new GSQL(lsConexion);
            long lnRegistros = 0;
            string sError = "";

            string sQuery;

            XmlDocument xmlIntegraciones = new XmlDocument();

            XmlDocument xmlRespuesta = new XmlDocument();

            // Built before the request is sent, but used only after the label image has been
            // saved.
            Documentos.Negocio.RNDocumentos objPDF = new Documentos.Negocio.RNDocumentos(gsIdkatios);

            sQuery = "SELECT TramaEntrada FROM Integraciones WITH(NOLOCK) WHERE IdLorrinix = '" + (this.gsIdkatios ?? "").Replace("'", "''") + "' AND Conexion ='FEDEX' AND TRX='OBTGUIA' for xml auto, TYPE";

            xmlIntegraciones = goGSQL.sql_SeleccionRegistrosXMLV2(sQuery, ref lnRegistros, ref sError);
            try
            {
                String TramaEntrada = xmlIntegraciones.SelectSingleNode("Integraciones").Attributes["TramaEntrada"].Value;
                foreach (KeyValuePair<String, JToken> oValores in jParams)
                {
                    if (oValores.Value.Type.ToString() != "Date")
                    {
                        TramaEntrada = TramaEntrada.Replace("@" + oValores.Key, "" + System.Security.SecurityElement.Escape("" + oValores.Value));
                    }
                    else
                    {
                        TramaEntrada = TramaEntrada.Replace("@" + oValores.Key, "" + DateTime.Parse(oValores.Value.ToString()).ToString("yyyy-MM-ddTHH:mm:ss") + "-06:00");
                    }
                }

                // This envelope only declares the v25 prefix, so the stored frame must put the
                // v25: prefix on its ship elements.
                String Header = "<soapenv:Envelope xmlns:soapenv=\"http://schemas.xmlsoap.org/soap/envelope/\" xmlns:v25=\"http://fedex.com/ws/ship/v25\"> <soapenv:Header/> <soapenv:Body>";
                String Footer = "</soapenv:Body> </soapenv:Envelope>";
                var client = new RestClient(System.Configuration.ConfigurationManager.AppSettings["URLFedex"] + "/web-services/");
                client.Authenticator = new RestSharp.Authenticators.HttpBasicAuthenticator("FEDEX_USER", "FEDEX_PASSWORD");
                var request = new RestRequest(Method.POST);
                request.AddHeader("cache-control", "no-cache");
                request.AddHeader("content-type", "application/xml");
                ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls | SecurityProtocolType.Tls11 | SecurityProtocolType.Tls12;
                request.AddParameter("application/x-www-form-urlencoded", Header + TramaEntrada + Footer, ParameterType.RequestBody);
                IRestResponse response = client.Execute(request);
                xmlRespuesta.LoadXml(response.Content);
                Trace.we7Trace.GetInstance.escribir(Trace.we7Trace.nivelTrace.INFO, "ObtenerGuia", "XML RESPUESTA: " + xmlRespuesta.InnerText);

                var xnmManager = new XmlNamespaceManager(xmlRespuesta.NameTable);

                xnmManager.AddNamespace("SOAP-ENV", "http://schemas.xmlsoap.org/soap/envelope/");
                // si names the ship namespace the reply elements must be in; SOAP-ENV matches the
                // envelope by URI whatever prefix the reply uses.
                xnmManager.AddNamespace("si", "http://fedex.com/ws/ship/v25");


                // Each of these five lookups must find its node. Otherwise InnerText on null
                // throws before any file is written, and the error answer is returned.
                String Notifications = xmlRespuesta.SelectSingleNode("//SOAP-ENV:Envelope/SOAP-ENV:Body/si:ProcessShipmentReply/si:Notifications/si:Message", xnmManager).InnerText;
                String Tracking = xmlRespuesta.SelectSingleNode("//SOAP-ENV:Envelope/SOAP-ENV:Body/si:ProcessShipmentReply/si:CompletedShipmentDetail/si:MasterTrackingId/si:TrackingNumber", xnmManager).InnerText;
                String Amount = xmlRespuesta.SelectSingleNode("//SOAP-ENV:Envelope/SOAP-ENV:Body/si:ProcessShipmentReply/si:CompletedShipmentDetail/si:ShipmentRating/si:ShipmentRateDetails/si:TotalNetCharge/si:Amount", xnmManager).InnerText;
                String Currency = xmlRespuesta.SelectSingleNode("//SOAP-ENV:Envelope/SOAP-ENV:Body/si:ProcessShipmentReply/si:CompletedShipmentDetail/si:ShipmentRating/si:ShipmentRateDetails/si:TotalNetCharge/si:Currency", xnmManager).InnerText;
                String Image = xmlRespuesta.SelectSingleNode("//SOAP-ENV:Envelope/SOAP-ENV:Body/si:ProcessShipmentReply/si:CompletedShipmentDetail/si:CompletedPackageDetails/si:Label/si:Parts/si:Image", xnmManager).InnerText;

                // A malformed base64 image throws FormatException, still before anything is
                // written.
                byte[] bytesFile = Convert.FromBase64String(Image);

                // One timestamp names both the PNG and the PDF base name, which keeps them paired;
                // hh is the 12-hour clock.
                string sFecha = DateTime.Now.ToString("dd-MM-yyyy-hh-mm-ss.fff");

                // CarpetaGuias throws ArgumentException for an id that is not a single folder
                // name, and the catch answers that as an error.
                string sCarpeta = CarpetaGuias(gsIdkatios);

                String FilePath = sCarpeta + "FedEx"+ sFecha + ".png";
                // FileMode.Create overwrites a file of the same name, and the using block closes
                // the stream before convertirAPDF is called.
                using (FileStream intStream = new FileStream(FilePath, FileMode.Create))
                {
                    intStream.Write(bytesFile, 0, bytesFile.Length);
                    intStream.Flush();
                }

                // Receives the saved PNG path, the guide folder and the base name without
                // extension.
                objPDF.convertirAPDF(FilePath, sCarpeta, "FedEx" + sFecha);

                Trace.we7Trace.GetInstance.escribir(Trace.we7Trace.nivelTrace.INFO, "ObtenerGuia", "FILE PATH: " + FilePath);

                // The success answer adds TRACKING to the rating keys; the error form sets
                // TRACKING to ERROR and sets VALOR and MONEDA to 0.
                return new JObject { { "OPERADOR", "FEDEX" }, { "ACCION", "OBTGUIA" }, { "MENSAJE", Notifications }, { "TRACKING", Tracking }, { "VALOR", Amount }, { "MONEDA", Currency } };
            }
            catch (Exception ex)
            {
                return new JObject { { "OPERADOR", "FEDEX" }, { "ACCION", "OBTGUIA" }, { "MENSAJE", ex.Message }, { "TRACKING", "ERROR" }, { "VALOR", "0" }, { "MONEDA", "0" } };
            }
        }

        public JObject Rastreo(JObject jParams)
        {
            try
            {
                // EnviarTrama fills the stored RASTREO frame and posts it; string.Format puts the
                // frame at {0}, between the Body tags.
                XmlDocument xmlRespuesta = RNLogistica.EnviarTrama(gsIdkatios, "FEDEX", "RASTREO", jParams, System.Configuration.ConfigurationManager.AppSettings["URLFedex"] + "/web-services/",
                    "<soapenv:Envelope xmlns:soapenv=\"http://schemas.xmlsoap.org/soap/envelope/\" xmlns:v19=\"http://fedex.com/ws/track/v19\"> <soapenv:Header/> <soapenv:Body>{0}</soapenv:Body> </soapenv:Envelope>");

                var xnmManager = new XmlNamespaceManager(xmlRespuesta.NameTable);
                xnmManager.AddNamespace("SOAP-ENV", "http://schemas.xmlsoap.org/soap/envelope/");
                xnmManager.AddNamespace("si", "http://fedex.com/ws/track/v19");

                // An unknown tracking number comes back with the carrier's notification and no status.
                XmlNode xDetalle = xmlRespuesta.SelectSingleNode("//SOAP-ENV:Envelope/SOAP-ENV:Body/si:TrackReply/si:CompletedTrackDetails/si:TrackDetails", xnmManager);
                // The notification message and TrackingNumber must both be present. A missing
                // TrackDetails, or a missing node under it, throws and the catch answers.
                String Notifications = xDetalle.SelectSingleNode("si:Notification/si:Message", xnmManager).InnerText;
                String Tracking = xDetalle.SelectSingleNode("si:TrackingNumber", xnmManager).InnerText;
                // The ?. here covers only a missing StatusDetail, giving ESTATUS ERROR while the
                // notification still explains why.
                String Estatus = xDetalle.SelectSingleNode("si:StatusDetail/si:Description", xnmManager)?.InnerText ?? "ERROR";

                return new JObject(new JProperty("OPERADOR", "FEDEX"), new JProperty("ACCION", "RASTREO"), new JProperty("MENSAJE", Notifications), new JProperty("TRACKING", Tracking), new JProperty("ESTATUS", Estatus));
            }
            catch (Exception ex)
            {
                return new JObject(new JProperty("OPERADOR", "FEDEX"), new JProperty("ACCION", "RASTREO"), new JProperty("MENSAJE", ex.Message), new JProperty("TRACKING", "ERROR"), new JProperty("ESTATUS", "ERROR"));
            }
        }

        /// <summary>
        /// Returns SYNC\Imagenes\company id\Guias with a trailing separator, creating the folder
        /// when it is missing.
        /// </summary>
        private static string CarpetaGuias(string sIdEmpresa)
        {
            string sBase = Path.GetFullPath(Path.Combine(System.Configuration.ConfigurationManager.AppSettings["SYNC"], "Imagenes") + Path.DirectorySeparatorChar);
            string sEmpresa = Path.GetFullPath(Path.Combine(sBase, sIdEmpresa ?? ""));
            // The resolved company folder must sit directly under Imagenes. Id E01 gives
            // Imagenes\E01 and passes, whereas a1\b2 or ..\x ends up under another parent and
            // throws. A null or empty id resolves to the base itself and also passes, since
            // GetDirectoryName strips only the trailing separator.
            if (!string.Equals(Path.GetDirectoryName(sEmpresa), sBase.TrimEnd(Path.DirectorySeparatorChar), StringComparison.OrdinalIgnoreCase))
            {
                throw new ArgumentException("Ruta de guias no valida");
            }
            // Directory.CreateDirectory does nothing for an existing folder and returns its info
            // in both cases.
            return Directory.CreateDirectory(Path.Combine(sEmpresa, "Guias")).FullName + Path.DirectorySeparatorChar;
        }

        #endregion
    }
}
