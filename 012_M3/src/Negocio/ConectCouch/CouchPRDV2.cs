using System;
using System.Data;
using System.Data.SqlClient;
using System.Net;
using System.Net.Http;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using WE8Persistencia;
using M3.Models.Maestro;

namespace M3.Negocio.ConectCouch
{
    /// <summary>
    /// Product and people documents of one company in the document database: one database per
    /// price package ("prds" + package + "_" + company) holding one document per SKU, whose
    /// ListCods is the product family; the people list is the company's PERSONAS document in
    /// "maestro", the same one CouchPersonas writes.
    /// </summary>
    public class CouchPRDV2
    {
        private readonly RNM3Couch goRNM3Couch;
        private readonly string gsIdkatios;

        public CouchPRDV2(string isIdkatios, string sUrlCouch)
        {
            gsIdkatios = isIdkatios;
            goRNM3Couch = new RNM3Couch(sUrlCouch);
        }

        /// <summary>The document with that id in the database path ("/name"), or null when there is none.</summary>
        public JObject getDocument(string sDataBase, string sId)
        {
            HttpResponseMessage oResponse = goRNM3Couch.Client.GetAsync(sDataBase + "/" + Uri.EscapeDataString(sId)).Result;
            if (oResponse.StatusCode == HttpStatusCode.NotFound)
                return null;
            oResponse.EnsureSuccessStatusCode();
            return JObject.Parse(oResponse.Content.ReadAsStringAsync().Result);
        }

        /// <summary>Runs a Mango query (_find) on the database; the answer holds docs and bookmark.</summary>
        public JObject executeCouchQuery(string sDataBase, string sQuery, string sBookmark)
        {
            JObject jQuery = JObject.Parse(sQuery);
            if (!string.IsNullOrEmpty(sBookmark))
                jQuery["bookmark"] = sBookmark;
            else
                jQuery.Remove("bookmark");
            HttpResponseMessage oResponse = goRNM3Couch.Client.PostAsync(sDataBase + "/_find",
                new StringContent(jQuery.ToString(Formatting.None), System.Text.Encoding.UTF8, "application/json")).Result;
            JObject jResults = JObject.Parse(oResponse.Content.ReadAsStringAsync().Result);
            if (jResults["bookmark"] == null)
                jResults["bookmark"] = sBookmark ?? "";
            return jResults;
        }

        /// <summary>
        /// Stores the family under each of its SKUs in the package's database. An existing
        /// document is replaced only when bActualizar is set. Returns "" or the error text.
        /// </summary>
        public string guardarProducto(bool bActualizar, M3PrdGrp oM3PrdGrp, string sPaquete)
        {
            string sDataBase = "/prds" + sPaquete + "_" + gsIdkatios.ToLower();
            string sError = crearBaseDatos(sDataBase);
            foreach (M3PrdGeneral oGeneral in oM3PrdGrp.LoM3PrdGeneral)
            {
                JObject jDocumento = new JObject();
                jDocumento["ListCods"] = JObject.FromObject(oM3PrdGrp);
                sError += guardarDocumento(bActualizar, sDataBase, oGeneral.SKU, jDocumento);
            }
            return sError;
        }

        /// <summary>
        /// Reloads the company's people list into its PERSONAS document, reading the people through
        /// the given command, so rows written in its open transaction are included. Returns "" or
        /// the error text.
        /// </summary>
        public string CargarPersonas(bool bActualizar, GSQL loSQL, SqlCommand oCmdEjecutar)
        {
            long lError = 0;
            string sError = "";
            oCmdEjecutar.Parameters.Clear();
            oCmdEjecutar.CommandType = CommandType.Text;
            oCmdEjecutar.CommandText = "SELECT TDOC, NDOC, NOMBRES, ESTADO, TIPO FROM PERSONAS WHERE IDKATIOS = @IDKATIOS";
            oCmdEjecutar.Parameters.Add("@IDKATIOS", SqlDbType.VarChar).Value = gsIdkatios;
            DataSet dsPersonas = loSQL.sql_SeleccionRegistrosDataSet(oCmdEjecutar, ref lError, ref sError);
            if (lError != 0)
                return sError;

            JObject jDocumento = new JObject();
            jDocumento["Personas"] = dsPersonas.Tables.Count > 0 ? JArray.FromObject(dsPersonas.Tables[0]) : new JArray();
            return crearBaseDatos("/maestro") + guardarDocumento(bActualizar, "/maestro", gsIdkatios + "?PERSONAS", jDocumento);
        }

        /// <summary>
        /// The app notifications document of one location and hub ("ubicacion_hub") in the
        /// company's notifications database, or null when there is none.
        /// </summary>
        public JObject GetNotificaciones(string sIdUbicacionHub)
        {
            return getDocument(baseNotificaciones(), sIdUbicacionHub);
        }

        /// <summary>Stores the notifications list (ListCods) of a location and hub. Returns "" or the error text.</summary>
        public string guardarNotificacion(bool bActualizar, object oListNotificaciones, string sIdUbicacionHub)
        {
            JObject jDocumento = new JObject();
            jDocumento["ListCods"] = JObject.FromObject(oListNotificaciones);
            return crearBaseDatos(baseNotificaciones()) + guardarDocumento(bActualizar, baseNotificaciones(), sIdUbicacionHub, jDocumento);
        }

        /// <summary>Stores one location (ListCods) under its id in the company's locations database.</summary>
        public string GuardarUnaUbicacion(M3Ubicacion oM3Ubicacion)
        {
            string sDataBase = "/ubicaciones_" + gsIdkatios.ToLower();
            JObject jDocumento = new JObject();
            jDocumento["ListCods"] = JObject.FromObject(oM3Ubicacion);
            return crearBaseDatos(sDataBase) + guardarDocumento(true, sDataBase, oM3Ubicacion.IDUbicacion, jDocumento);
        }

        private string baseNotificaciones()
        {
            return "/notificaciones_" + gsIdkatios.ToLower();
        }

        private string crearBaseDatos(string sDataBase)
        {
            HttpResponseMessage oResponse = goRNM3Couch.Client.PutAsync(sDataBase, new StringContent("")).Result;
            // 412: the database already exists.
            if (oResponse.IsSuccessStatusCode || oResponse.StatusCode == HttpStatusCode.PreconditionFailed)
                return "";
            return sDataBase + ": " + oResponse.StatusCode.ToString() + " ";
        }

        private string guardarDocumento(bool bActualizar, string sDataBase, string sId, JObject jDocumento)
        {
            JObject jActual = getDocument(sDataBase, sId);
            if (jActual != null)
            {
                if (!bActualizar)
                    return "";
                jDocumento["_rev"] = jActual["_rev"];
            }
            HttpResponseMessage oResponse = goRNM3Couch.Client.PutAsync(sDataBase + "/" + Uri.EscapeDataString(sId),
                new StringContent(jDocumento.ToString(Formatting.None), System.Text.Encoding.UTF8, "application/json")).Result;
            return oResponse.IsSuccessStatusCode ? "" : sId + ": " + oResponse.StatusCode.ToString() + " ";
        }
    }
}
