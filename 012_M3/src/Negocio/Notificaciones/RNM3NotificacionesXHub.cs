/*
 * Reads and saves notification settings for each location and hub through stored procedures, and
 * sends report e-mails when a process changes state. The query methods build a SqlCommand on a
 * GSQL connection, run it, close the connection and return XML rooted at RESPUESTA. When a query
 * fails, that XML is replaced by an ERROR/DESCRIPCION document. The *Object variants parse the XML
 * into model objects and return null when an ERROR node is present or no M3NotificacionesXHub rows
 * came back. For e-mail, enviarCorreo goes through getAplAccionesServer and the two filtrar*
 * methods to keep only settings whose JSON conditions match the process's previous and destination
 * states. aplicarReporteEmail then renders an attachment and a subject for each kept setting and
 * passes them to RNGeneral.enviarNotificacion.
 */
using System;
using System.Collections.Generic;
using System.Xml;
using System.Data;
using System.Data.SqlClient;
using Trace;
using Newtonsoft.Json.Linq;
using WE8Persistencia;
//Modelos
using M3.Models.Notificaciones;
using M3.Models.Registro;
using M3.Models.Maestro;
//Negocios
using M3.Negocio.Proceso;
using WE8Generales;
using ServGenerales.Negocio.RNStimulsoft;
using System.Web.Script.Serialization;

namespace M3.Negocio.Notificaciones
{
    /// <summary>
    /// Instances hold one company id and the connection string resolved from it; every stored
    /// procedure call in the class passes that id as its first parameter.
    /// </summary>
    public class RNM3NotificacionesXHub
    {
        private readonly string gsIdkatios;
        private conectBD goConectBD;
        private readonly string gsConexion;

        /// <summary>
        /// The connection string is resolved once, here; each query method then opens its own GSQL
        /// on it.
        /// </summary>
        public RNM3NotificacionesXHub(String sIdLorrinix)
        {
            gsIdkatios = sIdLorrinix;
            goConectBD = new conectBD(sIdLorrinix);
            gsConexion = goConectBD.getEmpresaBDat();
        }

        /// <summary>
        /// Busca la configuración de Impresión de una Ubicación-Hub
        /// </summary>
        /// <param name="sIDHub">Identificador Unico de Hub</param>
        /// <param name="sUbicacion">Identificador Unico de la Ubicación</param>
        /// <returns></returns>
        public XmlDocument M3GetM3NotificacionesXHub(string sIDHub,string sUbicacion)
        {
            XmlDocument xmlResultado;
            GSQL oConsulta;
            long lError = 0;
            string sSalDatos = "";
            SqlCommand comando;
            SqlParameter param = new SqlParameter();

            try
            {
                oConsulta = new GSQL(gsConexion);
                comando = oConsulta.crearComando(ref lError, ref sSalDatos);

                comando.Parameters.Clear();
                comando.CommandType = CommandType.StoredProcedure;

                //Creacion del procedimiento almacenado.
                comando.CommandText = "M3GetM3NotificacionesXHub";

                param = comando.Parameters.Add("@IDKATIOS", SqlDbType.VarChar);
                param.Value = gsIdkatios;
                param = comando.Parameters.Add("@IdHub", SqlDbType.VarChar);
                param.Value = sIDHub;
                param = comando.Parameters.Add("@IdUbicacion", SqlDbType.VarChar);
                param.Value = sUbicacion;

                xmlResultado = oConsulta.sql_SeleccionRegistrosXMLExplicitV2(comando, ref lError, ref sSalDatos, false, false);

                // A nonzero lError replaces the result with an error document: code 50 with
                // message X gives
                // <RESPUESTA><ERROR>50</ERROR><DESCRIPCION>X</DESCRIPCION></RESPUESTA>. If the
                // message holds characters such as '<' or '&', LoadXml throws and the catch
                // returns the 9999 document instead.
                if(lError != 0)
                {
                    xmlResultado = new XmlDocument();
                    xmlResultado.LoadXml("<RESPUESTA><ERROR>" + lError + "</ERROR><DESCRIPCION>" + sSalDatos + "</DESCRIPCION></RESPUESTA>");
                }
                oConsulta.closeConnection();

                return xmlResultado;
            }
            catch (Exception ex)
            {
                xmlResultado = new XmlDocument();
                xmlResultado.LoadXml("<RESPUESTA><ERROR>9999</ERROR><DESCRIPCION>ERROR NO CONTROLADO M3GetM3NotificacionesXHub</DESCRIPCION></RESPUESTA>");
                return xmlResultado;
            }
        }
        /// <summary>
        /// Follows the same flow as M3GetM3NotificacionesXHub, but selects the setting for one
        /// report, location and hub, and reads the result with sql_SeleccionRegistrosXMLExplicit
        /// rather than the V2 reader.
        /// </summary>
        public XmlDocument m3_get_notificacion_x_hub(int id_rep,int id_ubicacion, int id_hub)
        {
            XmlDocument xmlResultado;
            GSQL oConsulta;
            long lError = 0;
            string sSalDatos = "";
            SqlCommand comando;
            SqlParameter param = new SqlParameter();

            try
            {
                oConsulta = new GSQL(gsConexion);
                comando = oConsulta.crearComando(ref lError, ref sSalDatos);

                comando.Parameters.Clear();
                comando.CommandType = CommandType.StoredProcedure;

                //Creacion del procedimiento almacenado.
                comando.CommandText = "m3_get_notificacion_x_hub";

                param = comando.Parameters.Add("@idLorrinix", SqlDbType.VarChar);
                param.Value = gsIdkatios;
                param = comando.Parameters.Add("@idRep", SqlDbType.VarChar);
                param.Value = id_rep;
                param = comando.Parameters.Add("@idUbicacion", SqlDbType.VarChar);
                param.Value = id_ubicacion;
                param = comando.Parameters.Add("@idHub", SqlDbType.VarChar);
                param.Value = id_hub;

                xmlResultado = oConsulta.sql_SeleccionRegistrosXMLExplicit(comando, ref lError, ref sSalDatos, false, false);

                if (lError != 0)
                {
                    xmlResultado = new XmlDocument();
                    xmlResultado.LoadXml("<RESPUESTA><ERROR>" + lError + "</ERROR><DESCRIPCION>" + sSalDatos + "</DESCRIPCION></RESPUESTA>");
                }
                oConsulta.closeConnection();

                return xmlResultado;
            }
            catch
            {
                xmlResultado = new XmlDocument();
                xmlResultado.LoadXml("<RESPUESTA><ERROR>9999</ERROR><DESCRIPCION>ERROR NO CONTROLADO m3_get_notificacion_x_hub</DESCRIPCION></RESPUESTA>");
                return xmlResultado;
            }
        }
        /// <summary>
        /// Returns null when the reply has an ERROR node or no M3NotificacionesXHub node; otherwise
        /// cargarDesdeXML fills the object from the reparsed rows.
        /// </summary>
        public M3NotificacionesXHub m3_get_notificacion_x_hub_object(int id_rep, int id_ubicacion, int id_hub)
        {
            XmlDocument xmlResultado;
            XmlDocument xmlAuxiliar;
            M3NotificacionesXHub oM3NotificacionesXHub = new M3NotificacionesXHub();

            xmlResultado = m3_get_notificacion_x_hub(id_rep, id_ubicacion, id_hub);

            if (xmlResultado.SelectSingleNode("/RESPUESTA/ERROR") == null && xmlResultado.SelectNodes("/RESPUESTA/M3NotificacionesXHub").Count > 0)
            {
                xmlAuxiliar = new XmlDocument();
                // The inner XML of RESPUESTA becomes its own document, so the row element is the
                // root of xmlAuxiliar. LoadXml needs a single root, so two rows would throw here,
                // and the exception reaches the caller because this method has no catch.
                xmlAuxiliar.LoadXml(xmlResultado.SelectSingleNode("/RESPUESTA").InnerXml);

                oM3NotificacionesXHub = oM3NotificacionesXHub.cargarDesdeXML(xmlAuxiliar);
            }
            else
            {
                return null;
            }

            return oM3NotificacionesXHub;
        }
        /// <summary>
        /// Unlike the single-object variant, this passes the whole RESPUESTA document to
        /// ListM3NotificacionesXHub.cargarDesdeXML. A null return signals an error or no rows;
        /// getAplAccionesServer turns that null into an empty list.
        /// </summary>
        public List<M3NotificacionesXHub> M3GetM3NotificacionesXHubObject(string sIDHub, string sUbicacion)
        {
            XmlDocument xmlResultado;
            ListM3NotificacionesXHub listM3NotificacionesXHub = new ListM3NotificacionesXHub();

            xmlResultado = M3GetM3NotificacionesXHub(sIDHub, sUbicacion);

            if (xmlResultado.SelectSingleNode("/RESPUESTA/ERROR") == null && xmlResultado.SelectNodes("/RESPUESTA/M3NotificacionesXHub").Count > 0)
            {
                listM3NotificacionesXHub = listM3NotificacionesXHub.cargarDesdeXML(xmlResultado);
            }
            else
            {
                return null;
            }

            return listM3NotificacionesXHub.M3NotificacionesXHub;
        }

        /// <summary>
        /// Stores each entry's ConfImp, for its IdRep, under one location and hub inside a single
        /// transaction. The first nonzero lError throws and stops the loop, and the final lError
        /// alone decides whether all the writes are committed or rolled back together.
        /// </summary>
        public XmlDocument guardarCambiosConfiguracionImpresion(string ubicacion, string hub, List<M3NotificacionesXHub> listM3NotificacionesXHubs)
        {
            XmlDocument xmlResultado;
            GSQL oConsulta = new GSQL(gsConexion);
            long lError = 0;
            string sSalDatos = "";
            // The transaction is created outside the try, so an exception here reaches the caller
            // instead of becoming an error document.
            SqlCommand comando = oConsulta.crearTransaccion(ref lError, ref sSalDatos);
            try
            {
                SqlParameter param = new SqlParameter();
                //recorremos la lista recibida del M3NotificacionesXHub
                for ( int i = 0; i < listM3NotificacionesXHubs.Count; i++  )
                {   
                    // The same command object is reused for every row, so the previous row's
                    // parameters must be removed first.
                    comando.Parameters.Clear();
                    comando.CommandType = CommandType.StoredProcedure;

                    //Creacion del procedimiento almacenado.
                    comando.CommandText = "guardarCambiosConfiguracionImpresion";

                    param = comando.Parameters.Add("@IDKATIOS", SqlDbType.VarChar);
                    param.Value = gsIdkatios;
                    param = comando.Parameters.Add("@IDREP", SqlDbType.VarChar);
                    param.Value = listM3NotificacionesXHubs[i].IdRep;
                    param = comando.Parameters.Add("@IDUBICACION", SqlDbType.VarChar);
                    param.Value = ubicacion;
                    param = comando.Parameters.Add("@IDHUB", SqlDbType.VarChar);
                    param.Value = hub;
                    param = comando.Parameters.Add("@CONFIMP", SqlDbType.VarChar);
                    param.Value = listM3NotificacionesXHubs[i].ConfImp;

                    // The returned XML is discarded; only lError and sSalDatos are read after this
                    // call.
                    xmlResultado = oConsulta.sql_SeleccionRegistrosXMLExplicit(comando, ref lError, ref sSalDatos, false, false);

                    if (lError != 0)
                    {
                        throw new Exception(sSalDatos);
                    }
                }  
            }
            catch (Exception ex)
            {
                // A database code set before the throw is kept. An exception from elsewhere, such
                // as a null list entry, leaves lError at 0 and is reported as 9999. Either way the
                // exception message becomes the description.
                lError = lError == 0 ? 9999 : lError;
                sSalDatos = ex.Message;
            }

            // Commit or rollback depends only on lError and runs after the catch, so every path
            // through the loop ends the transaction before the connection is closed.
            if (lError == 0)
            {
                comando.Transaction.Commit();
            }
            else
            {
                comando.Transaction.Rollback();
            }

            oConsulta.closeConnection();

            // This reply always contains ERROR, with 0 on success, so callers must test its value
            // rather than the node's presence, unlike the *Object readers above.
            xmlResultado = new XmlDocument();
            xmlResultado.LoadXml("<RESPUESTA><ERROR>" + lError + "</ERROR><DESCRIPCION>" + sSalDatos + "</DESCRIPCION></RESPUESTA>");

            return xmlResultado;
        }

        /// <summary>
        /// Terminar de llenar la notificación en el Server.
        /// </summary>
        /// <param name="oM3Procesos"></param>
        /// <returns></returns>
        public Notificacion completeInfoNotifyServer(M3Procesos oM3Procesos)
        {
            // Copies the document type, document number, M3 id and process id from the process,
            // and sets Motor to "M3" and a fixed placeholder subject.
            Notificacion notificacion = new Notificacion();
            notificacion.Tdoc = oM3Procesos.TDoc;
            notificacion.Ndoc = oM3Procesos.NDoc;
            notificacion.IDProducto = oM3Procesos.IdM3;
            notificacion.HtmlAsunto = "<div>Informacion </div>";
            notificacion.Motor = "M3";
            notificacion.IDProceso = oM3Procesos.TMIdProceso;
            return notificacion;
        }

        /// <summary>
        /// Obtener listado de Configuracion de Funciones en el server. (Con Eventos en APL_ACCIONES)
        /// </summary>
        /// <param name="oM3Procesos"></param>
        /// <returns></returns>
        public List<M3NotificacionesXHub> getAplAccionesServer(M3Procesos oM3Procesos)
        {
            // The hub and first location ids are converted to strings for the lookup; a null
            // result becomes an empty list, so enviarCorreo only needs to test Count.
            List<M3NotificacionesXHub> listNotificacion = M3GetM3NotificacionesXHubObject(oM3Procesos.IDHub.ToString(), oM3Procesos.Ubic1.ToString());                     
            if (listNotificacion == null) return new List<M3NotificacionesXHub>();
            listNotificacion = filtrarNotificacionByEstadosFut(listNotificacion, oM3Procesos);    
            return listNotificacion;
        }

        /// <summary>
        /// Filtrar los correos segun los estados de anterior - destino.
        /// </summary>
        /// <param name="listNotificacionesXHubs"></param>
        /// <param name="oM3Procesos"></param>
        /// <returns></returns>
        private List<M3NotificacionesXHub> filtrarNotificacionByEstadosFut( List<M3NotificacionesXHub> listNotificacionesXHubs, M3Procesos oM3Procesos)
        {
            // This instance is overwritten on every pass, so it is never what ends up in the list.
            M3NotificacionesXHub oM3NotificacionesXHub = new M3NotificacionesXHub();
            List<M3NotificacionesXHub> listNotificaFiltradas = new List<M3NotificacionesXHub>();

            // Only entries with Correr "F" and Tipo 2 are examined; those that pass
            // filtrarNotificacionUnaxUna are kept in their original order.
            listNotificacionesXHubs.FindAll(x => x.Correr == "F" && x.Tipo == 2).ForEach(delegate(M3NotificacionesXHub notif) 
            {
                oM3NotificacionesXHub = filtrarNotificacionUnaxUna(notif, oM3Procesos);
                if (oM3NotificacionesXHub != null) listNotificaFiltradas.Add(oM3NotificacionesXHub);
            }); 

            return listNotificaFiltradas;
        }

        /// <summary>
        ///  Filtrar el Estado Fut de la Configuracion obtenida en APL_ACCIONES
        /// </summary>
        /// <param name="notif"></param>
        /// <param name="oM3Procesos"></param>
        /// <returns></returns>
        private M3NotificacionesXHub filtrarNotificacionUnaxUna(M3NotificacionesXHub notif, M3Procesos oM3Procesos)
        {
            // Condiciones must be a JSON object with an EstadosServer array. An entry matches when
            // any element's Estado, SubEstado, EstadoDest and SubEstadoDest all equal, as text,
            // the process's EstadoAnt, SubEstadoAnt, EstadoDes and SubEstadoDes. For example,
            // {"EstadosServer":[{"Estado":"1","SubEstado":"0","EstadoDest":"2","SubEstadoDest":"0"}]}
            // matches a move from 1/0 to 2/0. Invalid JSON, or an element missing one of the four
            // keys, throws through to enviarCorreo's catch.
            JToken jsonNotificacion = JObject.Parse(notif.Condiciones);
            JArray jArraycondiciones = jsonNotificacion["EstadosServer"] as JArray;
            JToken jstoken = JObject.Parse(notif.Condiciones);

            if (jArraycondiciones != null)
            {
                for (int i = 0; i < jArraycondiciones.Count; i++)
                {
                    jstoken = jArraycondiciones[i];
                    if (jstoken["Estado"].ToString() == oM3Procesos.EstadoAnt && jstoken["SubEstado"].ToString() == oM3Procesos.SubEstadoAnt && jstoken["EstadoDest"].ToString() == oM3Procesos.EstadoDes && jstoken["SubEstadoDest"].ToString() == oM3Procesos.SubEstadoDes)
                    {
                        return notif;
                    }
                }
            }

            // A missing EstadosServer array, or no matching element, drops the setting.
            return null;
        }

        /// <summary>
        /// Enviar Correo por Hubs Generacion del Tipo de Reporte.
        /// </summary>
        /// <param name="oM3Procesos"></param>
        /// <returns></returns>
        public XmlDocument enviarCorreo(M3Procesos oM3Procesos)
        {
            // Each matching setting sends one e-mail, but docResult keeps only the reply for the
            // last one. With no matches the reply is ERROR 0; any exception is traced and returned
            // as ERROR 3 with its message.
            XmlDocument docResult = new XmlDocument();
            try
            {
                List<M3NotificacionesXHub> listNotificacionesXHubs = this.getAplAccionesServer(oM3Procesos);
                if (listNotificacionesXHubs.Count > 0)
                {
                    foreach (var itemNotificacion in listNotificacionesXHubs)
                    {
                        docResult = aplicarReporteEmail(oM3Procesos, itemNotificacion);                    
                    }
                }
                else
                {
                    docResult.LoadXml("<RESPUESTA><ERROR>0</ERROR></RESPUESTA>");
                }
            }
            catch (Exception ex)
            {
                Trace.we7Trace.GetInstance.escribir(1, "enviarCorreo", "Error " + ex.Message);
                docResult.LoadXml("<RESPUESTA><ERROR>3</ERROR><DESCRIPCION>ERROR EN enviarCorreo: " + ex.Message + "</DESCRIPCION></RESPUESTA>");
            }
            return docResult;
        }

        /// <summary>
        /// Envio de Correo, Generación del Reporte y Envio de Correo al Server.
        /// </summary>
        /// <param name="oM3Procesos"></param>
        /// <param name="oM3NotificacionesXHub"></param>
        /// <returns></returns>
        public XmlDocument aplicarReporteEmail(M3Procesos oM3Procesos, M3NotificacionesXHub oM3NotificacionesXHub)
        {
            XmlDocument result = new XmlDocument();

            RNProcesoM3 oRNProcesoM3 = new RNProcesoM3(gsIdkatios, "", "");
            RNStimulsoft oRNStimulsoft = new RNStimulsoft(gsIdkatios);
            Notificacion notificacion = new Notificacion();
            RNGeneral oRNGeneral = new RNGeneral();
            // fechaCurrent is taken once, so the attachment and subject files share the same time
            // suffix.
            DateTime fechaCurrent = DateTime.Now;
            try
            {
                XmlDocument xmlDoc = new XmlDocument();
                string mrt = "";
                string htmlAdjunto = "";
                string htmlAsunto  = "";
                string htmlTemplate = "";
                // The template is looked up by the setting's IdRep. Its RPTemplate node supplies
                // CodeHTML (the attachment template), Adicionales (JSON holding the subject
                // template) and ClaveValid (the validation key).
                xmlDoc = oRNProcesoM3.get_template_reporte(oM3NotificacionesXHub.IdRep);
                JavaScriptSerializer serializer = new JavaScriptSerializer();
                // The whole process object, serialized to JSON, is the data source for both
                // renders.
                var json = serializer.Serialize(oM3Procesos);
                htmlTemplate = xmlDoc.SelectSingleNode("/RESPUESTA/RPTemplate").Attributes["CodeHTML"].Value.Trim();
                //generateReportFromSources
                htmlAdjunto = oRNStimulsoft.generateReportFromSources(json, htmlTemplate, @"G:\desarrollo\BD\Docs\" + gsIdkatios + @"\EnvioCorreo\Adjunto-" + oM3Procesos.IdM3 + "-" + fechaCurrent.ToString("yyyyMMdd mmssfff") + ".html",false).OuterXml;

                // A missing Adicionales attribute makes this lookup throw, and the catch below
                // reports it as 9999 with the exception message.
                if (xmlDoc.SelectSingleNode("/RESPUESTA/RPTemplate").Attributes["Adicionales"].Value == null)
                {
                    result.LoadXml("<RESPUESTA><ERROR>9999</ERROR><DESCRIPCION>No hay configurado un asunto</DESCRIPCION></RESPUESTA>");
                    return result;
                }
                mrt = xmlDoc.SelectSingleNode("/RESPUESTA/RPTemplate").Attributes["Adicionales"].Value;
                // From {"Adicionales":{"Asunto":{"MRT":"..."}}} this takes the inner MRT string; a
                // missing level yields null and the next index throws.
                mrt = JObject.Parse(mrt)["Adicionales"]["Asunto"]["MRT"].ToString();

                //generateReportFromSources
                htmlAsunto = oRNStimulsoft.generateReportFromSources(json, mrt, @"G:\desarrollo\BD\Docs\" + gsIdkatios + @"\EnvioCorreo\Asunto-" + oM3Procesos.IdM3 + "-" + fechaCurrent.ToString("yyyyMMdd mmssfff") + ".html",  false).OuterXml;
                notificacion.ClaveValidacion = xmlDoc.SelectSingleNode("/RESPUESTA/RPTemplate").Attributes["ClaveValid"].Value;
                notificacion.HtmlAdjunto = htmlAdjunto;
                notificacion.HtmlAsunto = htmlAsunto;
                // Only the key, attachment and subject are set on a new Notificacion;
                // enviarNotificacion's reply is returned unchanged.
                result = oRNGeneral.enviarNotificacion(notificacion, "", "");
                return result;
            }
            catch (Exception ex)
            {
                // Any failure while loading the template, rendering or sending is returned as 9999
                // carrying the exception message.
                result.LoadXml("<RESPUESTA><ERROR>9999</ERROR><DESCRIPCION>" + ex.Message + "</DESCRIPCION></RESPUESTA>");
                return result;
            }
        }
 
    }
}
