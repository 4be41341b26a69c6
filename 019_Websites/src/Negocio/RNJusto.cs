/*
 * Sends order actions to the JUSTO partner's REST API. The connection settings come from
 * integration tables in the business database, and a bearer token is read once when the object is
 * built. ConfirmarPedido and EntregarPedido read the same ACTOFER integration row to get the base
 * URL, then POST the given order JSON to the accept or status-update endpoint. Both return
 * {"RESPUESTA": ...}, holding OK, ERROR with the HTTP status, or an exception message.
 */
using System;
using RestSharp;
using System.Xml;
using Trace;
using M3.Models.Maestro;
using M3.Negocio;
using Newtonsoft.Json;
using System.Net;

using System.Data.SqlClient;
using System.Threading;
using WE8Persistencia;
using Newtonsoft.Json.Linq;
using System.Xml.Serialization;

namespace Websites.Negocio
{
    public class RNJusto
    {
        private readonly string gsIdkatios;
        private string gsConexion;
        private string prdsOmitidos;
        /// <summary>
        /// Read once in the constructor, so every request made by this instance uses the same
        /// token.
        /// </summary>
        private readonly string token;
        conectBD goConectBD;

        /// <summary>
        /// The token query runs here, so building the object needs database access; if it fails,
        /// the token stays empty.
        /// </summary>
        public RNJusto(string IdLorrinix)
        {
            gsIdkatios = IdLorrinix;
            goConectBD = new conectBD(gsIdkatios);

            gsConexion = goConectBD.getEmpresaBDat();
            prdsOmitidos = "";
            token = llamarToken();
        }

        /// <summary>
        /// Doubles single quotes for use inside quoted SQL literals; null passes through as null.
        /// </summary>
        private static String escaparSQL(String sValor)
        {
            return sValor == null ? null : sValor.Replace("'", "''");
        }

        /// <summary>
        /// The caller supplies the GSQL instance used for the configuration query; the request body
        /// is the idOrden JSON.
        /// </summary>
        public JObject ConfirmarPedido(string sIdConexion,  JObject idOrden, WE8Persistencia.GSQL loSQL) {                      
            conectBD goConectBD = new conectBD(gsIdkatios);
            long RowSeleccionados = 0;
            String sError = "";
            String sRespJson = "{\"RESPUESTA\": \"NO HICE NADA\"}";
            we7Trace.GetInstance.escribir(1, "ConfirmarPedido", "Entro");

            object sSQLFac;
            XmlDocument oXMLFac = new XmlDocument();
            XmlDocument oXMLCli = new XmlDocument();
            XmlDocument oXMLUsu = new XmlDocument();
            XmlDocument oXMLCmp = new XmlDocument();
            XmlDocument oXMLPrd = new XmlDocument();

            // The row is selected by tenant, connection id, JUSTO connection, WS channel and the
            // ACTOFER transaction, and returned as XML with rows named Integraciones under a
            // RESPUESTA root.
            sSQLFac = "SELECT TramaEntrada,RPTEMPLATEIN "
                      + "FROM Integraciones I WITH(NOLOCK) "
                      + "INNER JOIN TrxIntegraciones TI WITH(NOLOCK) ON I.IDKATIOS = TI.IDKATIOS AND I.IDCONEXION = TI.IDCONEXION "
                      + "WHERE I.IdLorrinix = '" + escaparSQL(gsIdkatios) + "' AND I.Conexion = 'JUSTO' AND I.CANAL = 'WS' AND TI.TRX = 'ACTOFER' "
                      + "AND I.IDCONEXION='" + escaparSQL(sIdConexion) + "' "
                      + "for xml RAW('Integraciones'), ROOT('RESPUESTA'), TYPE";
            we7Trace.GetInstance.escribir(1, "ConfirmarPedido", sSQLFac.ToString());
            oXMLFac = loSQL.sql_SeleccionRegistrosXMLV2(sSQLFac.ToString(), ref RowSeleccionados, ref sError);

            try {
                // When no row matches, SelectSingleNode returns null and this line throws; the
                // catch then returns the exception message as RESPUESTA.
                String tramaEntrada = oXMLFac.SelectSingleNode("RESPUESTA/Integraciones").Attributes["TramaEntrada"].Value;
                // TramaEntrada must be a JSON object with a URL property holding the partner's
                // base URL.
                JObject jConfJsonRq = JObject.Parse(tramaEntrada);

                // ServicePointManager.SecurityProtocol is process-wide, so this setting also
                // applies to every later HTTPS connection in the process.
                System.Net.ServicePointManager.SecurityProtocol = System.Net.SecurityProtocolType.Tls | System.Net.SecurityProtocolType.Tls11 | System.Net.SecurityProtocolType.Tls12;

                we7Trace.GetInstance.escribir(3, "ConfirmarPedido", jConfJsonRq["URL"].ToString() + "/api/dev/acceptOrder");
                var client = new RestSharp.RestClient(jConfJsonRq["URL"].ToString() + "/api/dev/acceptOrder");
                client.Timeout = -1;
                var request = new RestSharp.RestRequest(RestSharp.Method.POST);
                request.AddHeader("Content-Type", "application/json");
                request.AddHeader("Authorization", "Bearer " + token);
                request.AddParameter("application/json", idOrden, ParameterType.RequestBody);

                IRestResponse response = client.Execute(request);
                
                we7Trace.GetInstance.escribir(1, "ConfirmarPedido", response.ErrorMessage + "-" + response.StatusCode + "-" + response.Content);
                // The result is OK only when the partner accepts the request; otherwise the
                // HTTP status is returned.
                sRespJson = response.IsSuccessful ? "{\"RESPUESTA\": \"OK\"}" : "{\"RESPUESTA\": \"ERROR " + (int)response.StatusCode + "\"}";
            } catch(Exception e) {
                we7Trace.GetInstance.escribir(1, "ConfirmarPedido", "Error" + e.Message);
                sRespJson = "{\"RESPUESTA\": \"" + e.Message+ "\"}";
            }
            we7Trace.GetInstance.escribir(1, "ConfirmarPedido", "Salio");
            return JObject.Parse(sRespJson);                
        }
        

        /// <summary>
        /// Same flow as ConfirmarPedido, aimed at the order status endpoint; the status to set must
        /// already be in idOrden.
        /// </summary>
        public JObject EntregarPedido(string sIdConexion, JObject idOrden, WE8Persistencia.GSQL loSQL)
        {            
            conectBD goConectBD = new conectBD(gsIdkatios);
            long RowSeleccionados = 0;
            String sError = "";
            String sRespJson = "{\"RESPUESTA\": \"NO HICE NADA\"}";
            we7Trace.GetInstance.escribir(1, "EntregarPedido", "Entro");

            object sSQLFac;
            XmlDocument oXMLFac = new XmlDocument();
            XmlDocument oXMLCli = new XmlDocument();
            XmlDocument oXMLUsu = new XmlDocument();
            XmlDocument oXMLCmp = new XmlDocument();
            XmlDocument oXMLPrd = new XmlDocument();

            // Reads the same ACTOFER row as ConfirmarPedido, so both actions share one base URL.
            sSQLFac = "SELECT TramaEntrada,RPTEMPLATEIN "
                      + "FROM Integraciones I WITH(NOLOCK) "
                      + "INNER JOIN TrxIntegraciones TI WITH(NOLOCK) ON I.IDKATIOS = TI.IDKATIOS AND I.IDCONEXION = TI.IDCONEXION "
                      + "WHERE I.IdLorrinix = '" + escaparSQL(gsIdkatios) + "' AND I.Conexion = 'JUSTO' AND I.CANAL = 'WS' AND TI.TRX = 'ACTOFER' "
                      + "AND I.IDCONEXION='" + escaparSQL(sIdConexion) + "' "
                      + "for xml RAW('Integraciones'), ROOT('RESPUESTA'), TYPE";
            we7Trace.GetInstance.escribir(3, "EntregarPedido", sSQLFac.ToString());
            oXMLFac =  loSQL.sql_SeleccionRegistrosXMLV2(sSQLFac.ToString(), ref RowSeleccionados, ref sError);

            try {
                String tramaEntrada = oXMLFac.SelectSingleNode("RESPUESTA/Integraciones").Attributes["TramaEntrada"].Value;
                JObject jConfJsonRq = JObject.Parse(tramaEntrada);

                System.Net.ServicePointManager.SecurityProtocol = System.Net.SecurityProtocolType.Tls | System.Net.SecurityProtocolType.Tls11 | System.Net.SecurityProtocolType.Tls12;

                var client = new RestSharp.RestClient(jConfJsonRq["URL"].ToString()+"/api/dev/updateOrderStatus");
                client.Timeout = -1;
                var request = new RestSharp.RestRequest(RestSharp.Method.POST);
                request.AddHeader("Content-Type", "application/json");
                request.AddHeader("Authorization", "Bearer " + token);
                request.AddParameter("application/json", idOrden, ParameterType.RequestBody);
                IRestResponse response = client.Execute(request);
                // As in ConfirmarPedido, OK is returned only when the request succeeds; here the
                // response is not traced.
                sRespJson = response.IsSuccessful ? "{\"RESPUESTA\": \"OK\"}" : "{\"RESPUESTA\": \"ERROR " + (int)response.StatusCode + "\"}";
            } catch(Exception e) {
                we7Trace.GetInstance.escribir(1, "EntregarPedido", "Error" + e.Message);
                sRespJson = "{\"RESPUESTA\": \"" + e.Message+ "\"}";
            }
            we7Trace.GetInstance.escribir(1, "EntregarPedido", "Salio");
            return JObject.Parse(sRespJson);                
        }

        /// <summary>
        /// Reads the stored token from the RPTEMPLATEOUT column of the TOKEN transaction for
        /// connection FFJUSTO; any failure is traced and the initial empty value is returned.
        /// </summary>
        private String llamarToken() {
            long RowSeleccionados = 0;
            String sError = "";
            //Se inicializará el conectDB y de aplí se tomará el string de conexion para el SQL.
            String sBDatSG1 = goConectBD.getEmpresaBDat();
            string sRespJson = "";
            object sSQLToken;
            WE8Persistencia.GSQL goSQL = new WE8Persistencia.GSQL(sBDatSG1);
            XmlDocument oXMLToken = new XmlDocument();

            we7Trace.GetInstance.escribir(1, "llamarToken", "Entro");
            sSQLToken = "SELECT RPTEMPLATEOUT FROM TRXINTEGRACIONES WITH(NOLOCK) WHERE IdLorrinix='" + escaparSQL(gsIdkatios) + "' AND IdConexion='FFJUSTO' AND TRX='TOKEN' for xml RAW('Token'), ROOT('RESPUESTA'), TYPE";
            we7Trace.GetInstance.escribir(3, "llamarToken", sSQLToken.ToString());
            try
            {
                oXMLToken = goSQL.sql_SeleccionRegistrosXMLV2(sSQLToken.ToString(), ref RowSeleccionados, ref sError);

                // Throws when no row exists, because SelectSingleNode returns null; the catch
                // below handles that case.
                sRespJson = oXMLToken.SelectSingleNode("RESPUESTA/Token").Attributes["RPTEMPLATEOUT"].Value;
                we7Trace.GetInstance.escribir(3, "llamarToken", "Token obtenido");
            }
            catch (Exception es) {
                we7Trace.GetInstance.escribir(1, "getToken", "Error" + es.Message);
            }
            return sRespJson;
           
        }



    }
}
