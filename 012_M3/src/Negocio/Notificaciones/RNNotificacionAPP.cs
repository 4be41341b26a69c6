/*
 * Produces in-app alerts and recipient lists for notifications, all for one company id.
 * RecorrerUbicacionYHubs loads every location with its hubs from SQL. For each hub whose JSON
 * Configuracion has EFECTIVOMAX, it compares the VALOR returned by RNM3.M3_GETVALORPAGADOBYFPAGO
 * for "efectivo" with that limit. When the value is higher, a NotificacionAPP is appended to a
 * CouchDB document keyed by location and hub. getNodeConfigFromDB loads a notification's XML
 * configuration by validation key, then putPerfilesenFijos, getDiarioAdicFromDiario and
 * getDatosFromPerfiles turn each channel's PERFILES into contact values appended to that channel's
 * FIJOS.
 */
using System;
using System.Web;
using WE8Generales;
using WE8Persistencia;
using System.Data;
using System.Data.SqlClient;
using Trace;
using System.Xml;
using Newtonsoft.Json.Linq;
using Newtonsoft.Json;
using System.Net.Http;
using System.Configuration;
using System.Linq;
//Modelos
using M3.Models.Notificaciones;
using M3.Models.Registro;
using M3.Models.Maestro;
// Negocios
using M3.Negocio.ConectCouch;

namespace M3.Negocio.Notificaciones
{
    public class RNNotificacionAPP
    {
        private readonly string gsIdkatios;
        /// <summary>
        /// The field is static, so it is shared by all instances; each constructor overwrites it,
        /// and the URL from the latest instance is the one every instance uses.
        /// </summary>
        private static string gsUrlCouchDB = ConfigurationManager.AppSettings["couchDB"];
        private conectBD goConectBD;
        private readonly string gsConexion;
        private ClassError oError = new ClassError();
        
        public RNNotificacionAPP(String sIdLorrinix, String sUrlCouchDB)
        {
            gsIdkatios = sIdLorrinix;
            goConectBD = new conectBD(sIdLorrinix);
            gsConexion = goConectBD.getEmpresaBDat();
            gsUrlCouchDB = sUrlCouchDB;
        }

        //logica del servicio
        public void RecorrerUbicacionYHubs()
        {
            // A null list (error reply or no locations) ends the run without checking anything.
            ListUbicaciones listUbicaciones = GetListUbicacionFromSQL();
            if (listUbicaciones == null) return;
            foreach (M3Ubicacion oM3Ubicacion in listUbicaciones.M3UBICACION)
            {
                foreach (M3Hubs oM3Hubs in oM3Ubicacion.M3HUBS)
                {
                    // ValidarEfectivoMaximo catches everything, so a failure on one hub does not
                    // stop the remaining hubs.
                    ValidarEfectivoMaximo(oM3Ubicacion, oM3Hubs);
                }
            }
        }
        

        private void ValidarEfectivoMaximo(M3Ubicacion oM3Ubicacion, M3Hubs oM3Hubs)
        {
            try
            {
                RNM3 oRNM3 = new RNM3(gsIdkatios,"","");
                XmlDocument docXML;
                // Invalid Configuracion JSON, or an EFECTIVOMAX that does not parse as a number,
                // throws into the empty catch and skips this hub.
                JObject jsonConfig = JObject.Parse(oM3Hubs.Configuracion);

                if (jsonConfig["EFECTIVOMAX"] != null)
                {
                    double dblValorMax = double.Parse(jsonConfig["EFECTIVOMAX"].ToString());

                    docXML = oRNM3.M3_GETVALORPAGADOBYFPAGO(oM3Ubicacion.IDUbicacion, oM3Hubs.IdHub, "efectivo");

                    // The alert is raised only when VALOR is strictly above the limit: with
                    // EFECTIVOMAX 500, a VALOR of 500 raises nothing and 500.01 raises one alert.
                    // A missing VALOR attribute means no alert.
                    if (docXML.SelectSingleNode("/RESPUESTA/m3d/@VALOR") != null && double.Parse(docXML.SelectSingleNode("/RESPUESTA/m3d/@VALOR").Value) > dblValorMax)
                    {
                        NotificacionAPP oNotificacion = new NotificacionAPP();
                        DateTime dtFechaHoy = DateTime.Now;
                        oNotificacion.Descripcion = "El valor del efectivo de la caja esta excedido.";
                        oNotificacion.Fecha = dtFechaHoy.ToString();
                        // The alert records the IDDIARIO attribute from the same m3d node; if that
                        // attribute is missing, this throws and no alert is stored.
                        oNotificacion.IdDiario = docXML.SelectSingleNode("/RESPUESTA/m3d/@IDDIARIO").Value;

                        //agregamos el objeto a la lista en couchdb
                        AddNotificacion(oM3Ubicacion.IDUbicacion, oM3Hubs.IdHub, oNotificacion);
                    }
                }
            }
            catch (Exception ex)
            {
            }
        }

        /// <summary>
        /// Stores a fixed sample alert for location "99" and hub "1" through the same
        /// AddNotificacion path.
        /// </summary>
        private void ejemploNotificacion(M3Ubicacion oM3Ubicacion, M3Hubs oM3Hubs)
        {
            try
            {
                NotificacionAPP oNotificacion = new NotificacionAPP();
                DateTime dtFechaHoy = DateTime.Now;
                oNotificacion.Descripcion = "El valor del efectivo de la caja esta excedido.";
                oNotificacion.Fecha = dtFechaHoy.ToString();
                oNotificacion.IdDiario = "1";

                //agregamos el objeto a la lista en couchdb
                AddNotificacion("99", "1", oNotificacion);
            }
            catch (Exception ex)
            {
            }
        }

        /// <summary>
        /// Reads, modifies and writes back one CouchDB document whose key is location and hub
        /// joined by an underscore, e.g. "3_7". Any existing ListCods is deserialized, the new
        /// alert is appended at the end, and the whole list is saved back. When GetNotificaciones
        /// returns null, a new list holding only this alert is saved.
        /// </summary>
        private void AddNotificacion(string ubicacion, string hub, NotificacionAPP oNotificacionAPP)
        {
            JObject jsonOBJECT;
            CouchPRDV2 serviceCouchPRDV2 = new CouchPRDV2(gsIdkatios, gsUrlCouchDB);
            jsonOBJECT = serviceCouchPRDV2.GetNotificaciones(ubicacion + "_" + hub);
            ListNotificacionAPP oListNotificacionAPP;

            if (jsonOBJECT != null)
            {
                oListNotificacionAPP = jsonOBJECT["ListCods"].ToObject<ListNotificacionAPP>();
            }
            else
            {
                oListNotificacionAPP = new ListNotificacionAPP();
            }

            oListNotificacionAPP.NotificacionAPP.Add(oNotificacionAPP);
            serviceCouchPRDV2.guardarNotificacion(true, oListNotificacionAPP,ubicacion + "_" + hub);
        }

        /// <summary>
        ///  Obtener el listado de Ubicaciones del DB Sql.
        /// </summary>
        /// <returns></returns>
        private ListUbicaciones GetListUbicacionFromSQL()
        {
            // Returns null rather than an empty list when the reply has an ERROR node or no
            // M3UBICACION nodes.
            ListUbicaciones listUbicaciones = new ListUbicaciones();
            RNM3Maestro oRNM3Maestro = new RNM3Maestro(gsIdkatios);

            XmlDocument xmlResultado = oRNM3Maestro.getUbicacionesYHub("-1","-1");

            if (xmlResultado.SelectSingleNode("/RESPUESTA/ERROR") == null && xmlResultado.SelectNodes("/RESPUESTA/M3UBICACION").Count > 0)
            {
                listUbicaciones = listUbicaciones.desSerializarM3Ubicacion(xmlResultado);

                return listUbicaciones;

            }
            else
            {
                return null;
            }
        }

        /// <summary>
        /// Obtiene el nodo de configuración de la notificación y agrega los contactos de los perfiles.
        /// </summary>
        /// <param name="claveValidacion"></param>
        /// <param name="idDiario"></param>
        /// <returns></returns>
        public XmlNode getNodeConfigFromDB(string claveValidacion, string idDiario)
        {
            // Returns the PROCESO node, or null when the reply is empty, has an ERROR node, or
            // anything throws. putPerfilesenFijos takes the node by ref and nulls it on its own
            // failure, so a failure while adding profile contacts also gives null rather than a
            // partly edited node.
            XmlDocument xDoc;
            XmlNode xNodeConfig = null;
            Trace.we7Trace.GetInstance.escribir(1, "getNodeConfigFromDB", "Entró: " + claveValidacion);

            try
            {
                xDoc = this.m3GetNotificacionConfig(claveValidacion);
                if (xDoc.SelectSingleNode("RESPUESTA").InnerXml != "" &&
                    xDoc.SelectSingleNode("RESPUESTA/ERROR") == null)
                {
                    xNodeConfig = xDoc.SelectSingleNode("RESPUESTA/XmlConfig/PROCESO");
                    putPerfilesenFijos(ref xNodeConfig, xDoc, idDiario);
                }
            }
            catch (Exception ex)
            {
                xNodeConfig = null;
                Trace.we7Trace.GetInstance.escribir(1, "getNodeConfigFromDB", "CatchError: "+ ex.Message);
            }
            
            return xNodeConfig;
        }

        public void putPerfilesenFijos(ref XmlNode xNodeConfig, XmlDocument xDoc,string idDiario)
        {
            Trace.we7Trace.GetInstance.escribir(1, "putPerfilesenFijos", "Entró");
            try
            {
                XmlNode xNode;
                string sConcatenarEmails;
                string sIdUbic, sIdHub;

                // Each CANAL is handled on its own; a channel without PERFILES is left unchanged.
                foreach (XmlNode xCanal in xNodeConfig.SelectNodes("CANAL"))
                {
                
                    xNode = xCanal.SelectSingleNode("PERFILES");
                    if (xNode != null)
                    {
                        // PERFILES without NOTIFICA aborts the whole method, so
                        // getNodeConfigFromDB returns null.
                        if (xNode.Attributes["NOTIFICA"] == null) throw new Exception("Falta atributo NOTIFICA en PEFILES");

                        // APLUBIC="1" narrows the profile lookup to the location stored for
                        // idDiario; otherwise "*" is sent. APLHUB does the same for the hub. An
                        // empty string returned by the lookup is passed through as is.
                        sIdUbic = xNode.Attributes["APLUBIC"] != null && xNode.Attributes["APLUBIC"].Value == "1" ? getDiarioAdicFromDiario(idDiario, "UBICACION") : "*";
                        sIdHub = xNode.Attributes["APLHUB"] != null && xNode.Attributes["APLHUB"].Value == "1" ? getDiarioAdicFromDiario(idDiario, "HUB") : "*";

                        // The channel's ID is sent as the contact type, so each channel gets
                        // contacts of its own kind.
                        sConcatenarEmails = getDatosFromPerfiles(xNode.Attributes["NOTIFICA"].Value, xCanal.Attributes["ID"].Value, sIdUbic, sIdHub);
                        if (sConcatenarEmails != "")
                        {
                            // For example, FIJOS NOTIFICA "a" plus contacts "b;c" becomes "a;b;c",
                            // and an empty or missing NOTIFICA simply becomes "b;c".
                            xNode = xCanal.SelectSingleNode("FIJOS");
                            // A channel without FIJOS gets a new empty element, appended after its
                            // existing children.
                            if (xNode == null) xNode = xCanal.AppendChild(xDoc.CreateElement("FIJOS"));

                            if (xNode.Attributes["NOTIFICA"] == null) xNode.Attributes.Append(xDoc.CreateAttribute("NOTIFICA"));
                            // The emails are appended to existing fixed addresses, with a ";"
                            // inserted when the existing text does not already end in one.
                            string sFijos = xNode.Attributes["NOTIFICA"].InnerText;
                            xNode.Attributes["NOTIFICA"].InnerText += (sFijos != "" && !sFijos.EndsWith(";") ? ";" : "") + sConcatenarEmails;
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                Trace.we7Trace.GetInstance.escribir(1, "putPerfilesenFijos", "CatchError: " + ex.Message);
                xNodeConfig = null;
            }
        }

        public string getDiarioAdicFromDiario(string idDiario, string atributo)
        {
            Trace.we7Trace.GetInstance.escribir(1, "putPerfilesenFijos", "Entró: "+ idDiario +"-"+ atributo);
            GSQL oConsulta = new GSQL(gsConexion);
            long lError = 0;
            string sSalDatos = string.Empty;
            XmlDocument docDatos = new XmlDocument();
            XmlDocument docResult;
            string consulta;
            string sResultDato = "";
     
            try
            {
                // The query text is built directly, with single quotes doubled in each value so
                // the value stays inside its string literal; a null argument becomes empty text.
                // FOR XML AUTO returns rows as DiarioAdicionales elements carrying a Valor
                // attribute.
                consulta = "SELECT Valor FROM DiarioAdicionales WITH(NOLOCK) WHERE IDKATIOS='" + (gsIdkatios ?? "").Replace("'", "''") + "' AND IDDIARIO='" + (idDiario ?? "").Replace("'", "''") + "' AND ATRIBUTO='" + (atributo ?? "").Replace("'", "''") + "' FOR XML AUTO,TYPE";
                docDatos = oConsulta.sql_SeleccionRegistrosXML(consulta, ref lError, ref sSalDatos);
                oConsulta.closeConnection();

                // Only the first matching row's Valor is used; no match returns an empty string.
                if (docDatos.SelectSingleNode("RESPUESTA/DiarioAdicionales") != null)
                {
                    sResultDato = docDatos.SelectSingleNode("RESPUESTA/DiarioAdicionales").Attributes["Valor"].Value;
                }

                return sResultDato;
            }
            catch (Exception ex)
            {
                Trace.we7Trace.GetInstance.escribir(1, "getDiarioAdicFromDiario", "CatchError: " + ex.Message);
                // Any failure is traced and returns an empty string, which putPerfilesenFijos
                // passes on as the filter value.
                return sResultDato = "";
            }
        }

        public string getDatosFromPerfiles(string sPerfiles, string tipoContacto, string idUbic, string idHub)
        {
            XmlDocument docResult;
            string sConcatenarEmails = "";
            XmlNodeList emails;
            long lError = 0;
            string sSalDatos = "";
            GSQL oConsulta = new GSQL(gsConexion);

            Trace.we7Trace.GetInstance.escribir(1, "getDatosFromPerfiles", "Entró sPerfiles: " + sPerfiles);
            Trace.we7Trace.GetInstance.escribir(2, "getDatosFromPerfiles", "tipoContacto: " + tipoContacto);
            Trace.we7Trace.GetInstance.escribir(2, "getDatosFromPerfiles", "idUbic: " + idUbic);
            Trace.we7Trace.GetInstance.escribir(2, "getDatosFromPerfiles", "idHub: " + idHub);

            try
            {
                SqlCommand comando = oConsulta.crearComando(ref lError, ref sSalDatos);
                SqlParameter param = new SqlParameter();

                comando.Parameters.Clear();
                comando.CommandType = CommandType.StoredProcedure;

                comando.CommandText = "getDatosFromPerfiles";

                param = comando.Parameters.Add("@IDKATIOS", SqlDbType.VarChar);
                param.Value = gsIdkatios;
                param = comando.Parameters.Add("@TIPOCONTACTO", SqlDbType.VarChar);
                param.Value = tipoContacto;
                param = comando.Parameters.Add("@PERFILES", SqlDbType.VarChar);
                param.Value = sPerfiles;
                param = comando.Parameters.Add("@IDUBICACION", SqlDbType.VarChar);
                param.Value = idUbic;
                param = comando.Parameters.Add("@IDHUB", SqlDbType.VarChar);
                param.Value = idHub;

                docResult = oConsulta.sql_SeleccionRegistrosXMLExplicitV2(comando, ref lError, ref sSalDatos, false, false);

                // The error documents built in these branches are not returned; in both cases the
                // method returns an empty string.
                if (lError != 0)
                {
                    docResult =oError.GetXmlError(lError.ToString(), sSalDatos);
                }
                else if (docResult.SelectSingleNode("RESPUESTA") == null)
                {
                    docResult = oError.GetXmlError("2", "No data");
                }
                else
                {
                    // Contact VALOR attributes are joined with ";" and no trailing separator, so
                    // three contacts a, b and c give "a;b;c".
                    int i = 0;
                    emails = docResult.SelectNodes("RESPUESTA/CONTACTO");
                    while (i < emails.Count)
                    {
                        sConcatenarEmails += emails.Item(i).Attributes["VALOR"].Value;
                        if (i != emails.Count - 1) sConcatenarEmails += ";";
                        i++;
                    }

                }

                
            }
            catch (Exception ex)
            {
                Trace.we7Trace.GetInstance.escribir(1, "getDatosFromPerfiles", "CatchError: " + ex.Message);
                sConcatenarEmails = "";
            }
            // The connection is closed after the try/catch, so it runs whether or not the query
            // threw.
            oConsulta.closeConnection();

            return sConcatenarEmails;
        }

        public XmlDocument m3GetNotificacionConfig(string claveValidacion)
        {
            XmlDocument xmlResultado;
            GSQL oConsulta;
            long lError = 0;
            string sSalDatos = "";

            Trace.we7Trace.GetInstance.escribir(1, "m3GetNotificacionConfig", "Entró: " + claveValidacion);

            try
            {
                oConsulta = new GSQL(gsConexion);
                SqlCommand comando = oConsulta.crearComando(ref lError, ref sSalDatos);
                SqlParameter param = new SqlParameter();

                comando.Parameters.Clear();
                comando.CommandType = CommandType.StoredProcedure;

                comando.CommandText = "m3GetNotificacionConfig";

                param = comando.Parameters.Add("@IDKATIOS", SqlDbType.VarChar);
                param.Value = gsIdkatios;
                param = comando.Parameters.Add("@CLAVEVALIDACION", SqlDbType.VarChar);
                param.Value = claveValidacion;

                xmlResultado = oConsulta.sql_SeleccionRegistrosXMLExplicitV2(comando, ref lError, ref sSalDatos, false, false);

                // A nonzero lError gives a ClassError document, a reply without a RESPUESTA root
                // gives code 2 "No data", and otherwise the raw reply is returned for
                // getNodeConfigFromDB to read XmlConfig/PROCESO from.
                if (lError != 0)
                {
                    xmlResultado = oError.GetXmlError(lError.ToString(), sSalDatos);
                }
                else if (xmlResultado.SelectSingleNode("RESPUESTA") == null)
                {
                    xmlResultado = oError.GetXmlError("2", "No data");
                }

                oConsulta.closeConnection();

                Trace.we7Trace.GetInstance.escribir(1, "m3GetNotificacionConfig", "Salió");

                return xmlResultado;
            }
            catch (Exception ex)
            {
                // Exceptions become a 9999 error document with the exception message, so the
                // caller always gets a document back.
                xmlResultado = oError.GetXmlError("9999", ex.Message);
                Trace.we7Trace.GetInstance.escribir(1, "m3GetNotificacionConfig", "CatchError: " + ex.Message);
                return xmlResultado;
            }
        }
    }
}
