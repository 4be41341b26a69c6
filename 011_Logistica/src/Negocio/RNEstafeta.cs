/*
 * Calls the Estafeta SOAP services for a single company to quote a shipment, create a label and
 * track a waybill. Quoting and labels read the company's stored request frame from the
 * Integraciones table and replace each @name placeholder with the matching field of the caller's
 * JSON. The filled frame is wrapped in a SOAP envelope and posted, and fields are picked out of
 * the XML reply; tracking hands these same steps to RNLogistica.EnviarTrama. Each public method
 * turns a failure inside its try block into a JSON answer carrying the exception message. Labels
 * are decoded from base64 and saved as PDF files under the company's guide folder.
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
    public class RNEstafeta
    {
        private readonly string gsIdkatios;
        private string gsConexion;
        private conectBD goConectBD;


        /// <summary>
        /// Keeps the company id that keys every Integraciones query and the guide folder.
        /// </summary>
        public RNEstafeta(string IdLorrinix)
        {
            this.gsIdkatios = IdLorrinix;
            goConectBD = new conectBD(gsIdkatios);
            this.gsConexion = goConectBD.getEmpresaBDat();
        }

        #region IMPLEMENTACION DE METODOS

        /// <summary>
        /// Sends the stored COTIZAR frame, filled with the caller's fields, to the quoting service
        /// and returns CostoTotal from the reply as VALOR in MXN. The database read runs before the
        /// try block, so anything it throws reaches the caller as an exception rather than as an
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

            // FOR XML AUTO, TYPE returns each row as an Integraciones element with its columns as
            // attributes, which is the shape the next lookup expects. Single quotes in the id are
            // doubled so the id stays one SQL string literal.
            sQuery = "SELECT TramaEntrada FROM Integraciones WITH(NOLOCK) WHERE IdLorrinix = '" + (this.gsIdkatios ?? "").Replace("'", "''") + "' AND Conexion ='ESTAFETA' AND TRX='COTIZAR' for xml auto, TYPE";

            xmlIntegraciones = goGSQL.sql_SeleccionRegistrosXMLV2(sQuery, ref lnRegistros, ref sError);

            try
            {
                // If the result has no Integraciones element, SelectSingleNode yields null and
                // this line throws; the catch turns that into an error answer.
                String TramaEntrada = xmlIntegraciones.SelectSingleNode("Integraciones").Attributes["TramaEntrada"].Value;
                foreach (KeyValuePair<String, JToken> oValores in jParams)
                {
                    if (oValores.Value.Type.ToString() != "Date")
                    {
                        // Replacement is plain text, applied in JSON property order, so no
                        // placeholder name may start with another field's name. Values are
                        // XML-escaped first, so "A&B" goes in as "A&amp;B".
                        TramaEntrada = TramaEntrada.Replace("@" + oValores.Key, System.Security.SecurityElement.Escape("" + oValores.Value));
                    }
                    else
                    {
                        // Only tokens the JSON reader typed as Date take this branch. They are
                        // parsed again, written as local date and time to the second, and given a
                        // fixed -06:00 offset whatever the server's zone.
                        TramaEntrada = TramaEntrada.Replace("@" + oValores.Key, "" + DateTime.Parse(oValores.Value.ToString()).ToString("yyyy-MM-ddTHH:mm:ss") + "-06:00");
                    }
                }

                String Header = "<soap:Envelope xmlns:xsi=\"http://www.w3.org/2001/XMLSchema-instance\" xmlns:xsd=\"http://www.w3.org/2001/XMLSchema\" xmlns:soap=\"http://schemas.xmlsoap.org/soap/envelope/\"> <soap:Body> ";
                String Footer = "</soap:Body> </soap:Envelope> ";
                // The quoting service's base address comes from the URLEstafetaCotizador app
                // setting, with /Service.asmx appended.
                var client = new RestClient(System.Configuration.ConfigurationManager.AppSettings["URLEstafetaCotizador"] + "/Service.asmx");
                var request = new RestRequest(Method.POST);
                request.AddHeader("cache-control", "no-cache");
                request.AddHeader("content-type", "text/xml");
                // SecurityProtocol is process-wide, so this setting, TLS 1.0 through 1.2, also
                // applies to every outgoing connection made after it.
                ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls | SecurityProtocolType.Tls11 | SecurityProtocolType.Tls12;
                request.AddParameter("text/xml", Header + TramaEntrada + Footer, ParameterType.RequestBody);
                IRestResponse response = client.Execute(request);
                // LoadXml throws on an empty or non-XML reply, such as the empty content of a
                // failed connection, and the catch reports that message.
                xmlRespuesta.LoadXml(response.Content);
                Trace.we7Trace.GetInstance.escribir(Trace.we7Trace.nivelTrace.INFO, "Cotizar", "XML RESPUESTA: " + xmlRespuesta.InnerText);

                var xnmManager = new XmlNamespaceManager(xmlRespuesta.NameTable);

                xnmManager.AddNamespace("soap", "http://schemas.xmlsoap.org/soap/envelope/");
                // XPath matches prefixes by namespace URI, so soap and si only need to name the
                // namespaces the reply uses, not the reply's own prefixes.
                xnmManager.AddNamespace("si", "http://www.estafeta.com/");


                // If any step of this path is missing, SelectSingleNode yields null and the
                // InnerText access throws, so a reply without a price becomes an error answer.
                String Costo = xmlRespuesta.SelectSingleNode("//soap:Envelope/soap:Body/si:FrecuenciaCotizadorResponse/si:FrecuenciaCotizadorResult/si:Respuesta/si:TipoServicio/si:TipoServicio/si:CostoTotal", xnmManager).InnerText;
                return JObject.Parse("{'OPERADOR': 'ESTAFETA', 'ACCION': 'COTIZAR', 'MENSAJE': 'OK', 'VALOR': '" + Costo + "', 'MONEDA': 'MXN'}");
            }
            catch (Exception ex)
            {
                // The error answer keeps the success keys, with VALOR set to ERROR and MONEDA to
                // 0, so callers can test VALOR.
                return new JObject { { "OPERADOR", "ESTAFETA" }, { "ACCION", "COTIZAR" }, { "MENSAJE", ex.Message }, { "VALOR", "ERROR" }, { "MONEDA", "0" } };
            }


        }

        /// <summary>
        /// Fills the stored OBTGUIA frame and posts it inside a createLabel envelope. The base64
        /// labelPDF from the reply is saved as a PDF in the company's guide folder, and
        /// resultDescription is returned as TRACKING.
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

            sQuery = "SELECT TramaEntrada FROM Integraciones WITH(NOLOCK) WHERE IdLorrinix = '" + (this.gsIdkatios ?? "").Replace("'", "''") + "' AND Conexion ='ESTAFETA' AND TRX='OBTGUIA' for xml auto, TYPE";

            xmlIntegraciones = goGSQL.sql_SeleccionRegistrosXMLV2(sQuery, ref lnRegistros, ref sError);

            try
            {
                String TramaEntrada = xmlIntegraciones.SelectSingleNode("Integraciones").Attributes["TramaEntrada"].Value;
                foreach (KeyValuePair<String, JToken> oValores in jParams)
                {
                    if (oValores.Value.Type.ToString() != "Date")
                    {
                        TramaEntrada = TramaEntrada.Replace("@" + oValores.Key, System.Security.SecurityElement.Escape("" + oValores.Value));
                    }
                    else
                    {
                        TramaEntrada = TramaEntrada.Replace("@" + oValores.Key, "" + DateTime.Parse(oValores.Value.ToString()).ToString("yyyy-MM-ddTHH:mm:ss") + "-06:00");
                    }
                }

                String Header = "<soapenv:Envelope xmlns:xsi=\"http://www.w3.org/2001/XMLSchema-instance\" xmlns:xsd=\"http://www.w3.org/2001/XMLSchema\" xmlns:soapenv=\"http://schemas.xmlsoap.org/soap/envelope/\" xmlns:est=\"http://estafetalabel.webservices.estafeta.com\"> <soapenv:Header/> <soapenv:Body> <est:createLabel soapenv:encodingStyle=\"http://schemas.xmlsoap.org/soap/encoding/\">";
                String Footer = "</est:createLabel> </soapenv:Body> </soapenv:Envelope> ";
                // The label service address is the URLEstafetaLabel setting plus a fixed service
                // path; the SOAPAction header is a fixed value.
                var client = new RestClient(System.Configuration.ConfigurationManager.AppSettings["URLEstafetaLabel"] + "/EstafetaLabel20/services/EstafetaLabelWS?wsdl");
                var request = new RestRequest(Method.POST);
                request.AddHeader("cache-control", "no-cache");
                request.AddHeader("SOAPAction", "https://labelqa.estafeta.com/EstafetaLabel20/services/EstafetaLabelWS");
                request.AddHeader("content-type", "text/xml");
                ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls | SecurityProtocolType.Tls11 | SecurityProtocolType.Tls12;
                request.AddParameter("text/xml", Header + TramaEntrada + Footer, ParameterType.RequestBody);
                IRestResponse response = client.Execute(request);
                xmlRespuesta.LoadXml(response.Content);
                Trace.we7Trace.GetInstance.escribir(Trace.we7Trace.nivelTrace.INFO, "ObtenerGuia", "XML RESPUESTA: " + xmlRespuesta.InnerText);

                var xnmManager = new XmlNamespaceManager(xmlRespuesta.NameTable);

                xnmManager.AddNamespace("soapenv", "http://schemas.xmlsoap.org/soap/envelope/");
                xnmManager.AddNamespace("NS1", "http://estafetalabel.webservices.estafeta.com");
                xnmManager.AddNamespace("NS2", "http://dto.estafetalabel.webservices.estafeta.com");

                // multiRef and labelPDF carry no prefix, so they match only elements in no
                // namespace in the reply.
                String Guia = xmlRespuesta.SelectSingleNode("//soapenv:Envelope/soapenv:Body/multiRef/labelPDF", xnmManager).InnerText;
                String Tracking = xmlRespuesta.SelectSingleNode("//soapenv:Envelope/soapenv:Body/multiRef/resultDescription", xnmManager).InnerText;

                // Throws FormatException if labelPDF is not valid base64; nothing has been written
                // to disk at that point.
                byte[] data = Convert.FromBase64String(Guia);

                // hh is the 12-hour clock, so the name alone does not tell morning from afternoon;
                // milliseconds keep names from the same second apart.
                String FilePath = CarpetaGuias(gsIdkatios) + "Estafeta" + DateTime.Now.ToString("dd-MM-yyyy-hh-mm-ss.fff") + ".pdf";
                // CreateNew throws IOException if a file with that name already exists. The catch
                // then answers with an error, even though the carrier has already replied.
                FileStream fs = new FileStream(FilePath, System.IO.FileMode.CreateNew);
                BinaryWriter bw = new BinaryWriter(fs);
                bw.Write(data, 0, data.Length);
                // Closing the writer also closes the underlying FileStream, which flushes the PDF
                // bytes to disk.
                bw.Close();

                Trace.we7Trace.GetInstance.escribir(Trace.we7Trace.nivelTrace.INFO, "ObtenerGuia", "FILE PATH: " + FilePath);

                // Here VALOR is the literal OK rather than a price; no cost is read from this
                // reply.
                return JObject.Parse("{'OPERADOR': 'ESTAFETA', 'ACCION': 'OBTGUIA', 'TRACKING': '"+ Tracking + "', 'MENSAJE': 'OK', 'VALOR': 'OK', 'MONEDA': 'MXN'}");
            }
            catch (Exception ex)
            {
                return new JObject { { "OPERADOR", "ESTAFETA" }, { "ACCION", "OBTGUIA" }, { "TRACKING", "ERROR" }, { "MENSAJE", ex.Message }, { "VALOR", "0" }, { "MONEDA", "0" } };
            }
        }

        public JObject Rastreo(JObject jParams)
        {
            try
            {
                // Tracking delegates the database read, the placeholder filling and the post to
                // EnviarTrama. The {0} in the envelope marks where string.Format inserts the
                // filled frame.
                XmlDocument xmlRespuesta = RNLogistica.EnviarTrama(gsIdkatios, "ESTAFETA", "RASTREO", jParams, System.Configuration.ConfigurationManager.AppSettings["URLEstafetaRastreo"] + "/Service.asmx",
                    "<soap:Envelope xmlns:xsi=\"http://www.w3.org/2001/XMLSchema-instance\" xmlns:xsd=\"http://www.w3.org/2001/XMLSchema\" xmlns:soap=\"http://schemas.xmlsoap.org/soap/envelope/\"> <soap:Body> {0}</soap:Body> </soap:Envelope> ");

                var xnmManager = new XmlNamespaceManager(xmlRespuesta.NameTable);
                xnmManager.AddNamespace("soap", "http://schemas.xmlsoap.org/soap/envelope/");
                xnmManager.AddNamespace("si", "http://www.estafeta.com/");

                // An unknown waybill comes back with the carrier's error description and no tracking data.
                XmlNode xResultado = xmlRespuesta.SelectSingleNode("//soap:Envelope/soap:Body/si:ExecuteQueryResponse/si:ExecuteQueryResult", xnmManager);
                // The error description must be present, because InnerText on a missing node
                // throws and the catch answers instead.
                String Mensaje = xResultado.SelectSingleNode("si:errorCodeDescriptionSPA", xnmManager).InnerText;
                XmlNode xDatos = xResultado.SelectSingleNode("si:trackingData/si:TrackingData", xnmManager);

                // The ?. chains fall back to ERROR only when TrackingData is absent. A
                // TrackingData without waybill or statusSPA still throws into the catch.
                return new JObject(new JProperty("OPERADOR", "ESTAFETA"), new JProperty("ACCION", "RASTREO"), new JProperty("MENSAJE", Mensaje),
                    new JProperty("TRACKING", xDatos?.SelectSingleNode("si:waybill", xnmManager).InnerText ?? "ERROR"), new JProperty("ESTATUS", xDatos?.SelectSingleNode("si:statusSPA", xnmManager).InnerText ?? "ERROR"));
            }
            catch (Exception ex)
            {
                return new JObject(new JProperty("OPERADOR", "ESTAFETA"), new JProperty("ACCION", "RASTREO"), new JProperty("MENSAJE", ex.Message), new JProperty("TRACKING", "ERROR"), new JProperty("ESTATUS", "ERROR"));
            }
        }

        /// <summary>
        /// Resolves the folder SYNC\Imagenes\company id\Guias, creating it if needed, and returns
        /// it with a trailing separator so callers can append a file name.
        /// </summary>
        private static string CarpetaGuias(string sIdEmpresa)
        {
            string sBase = Path.GetFullPath(Path.Combine(System.Configuration.ConfigurationManager.AppSettings["SYNC"], "Imagenes") + Path.DirectorySeparatorChar);
            string sEmpresa = Path.GetFullPath(Path.Combine(sBase, sIdEmpresa ?? ""));
            // The company folder's parent must be exactly the Imagenes base, so the id must be one
            // folder name. With SYNC set to D:\sync, id E01 gives D:\sync\Imagenes\E01 and passes,
            // while ..\E01 resolves to D:\sync\E01 and throws. A null or empty id also passes,
            // because GetDirectoryName of the base with its trailing separator is the base itself,
            // and the guides then go to Imagenes\Guias.
            if (!string.Equals(Path.GetDirectoryName(sEmpresa), sBase.TrimEnd(Path.DirectorySeparatorChar), StringComparison.OrdinalIgnoreCase))
            {
                throw new ArgumentException("Ruta de guias no valida");
            }
            // CreateDirectory does nothing if the folder already exists, and it returns the folder
            // either way.
            return Directory.CreateDirectory(Path.Combine(sEmpresa, "Guias")).FullName + Path.DirectorySeparatorChar;
        }

        #endregion
    }
}
