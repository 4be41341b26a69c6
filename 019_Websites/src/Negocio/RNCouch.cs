/*
 * Synchronises product documents in CouchDB with product data read from the business database, and
 * lists the price lists stored there for auditing. For each requested SKU, actualizarProductos
 * reads the current Couch document and rebuilds the product through getM3prdBySKU. It normalises
 * image dates on both sides and trims price lists to the requested package. It saves the product
 * only when the two serialised forms differ. auditPrds pages through a package database with Mango
 * queries and bookmarks. Both methods use the Couch client and the tenant id set up by the
 * constructor.
 */
using System;
using System.Data.SqlClient;
using System.Linq;
using WE8Persistencia;
using Trace;
using System.Xml;
using System.Globalization;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using System.Security;
using System.Security.Cryptography;
using System.Diagnostics;
using M3.Models.Maestro;
using M3.Negocio.ConectCouch;
using M3.Negocio;
using System.Dynamic;

namespace Websites.Negocio
{
    public class RNCouch
    {

        /// <summary>
        /// Client for the CouchDB store, built from the Couch connection string that conectBD
        /// returns for this tenant; both public methods address a per-package database through it.
        /// </summary>
        private CouchPRDV2 oPRDCouch;
        private String gsIdkatios;
        conectBD goConectBD;
        RNM3Maestro goRNM3Maestro;

        public RNCouch(String gsIdkatios, String sIdConexion)
        {
            this.gsIdkatios = gsIdkatios;
            this.goConectBD = new conectBD(gsIdkatios);
            this.goRNM3Maestro = new RNM3Maestro(gsIdkatios);

            this.oPRDCouch = new CouchPRDV2(gsIdkatios, goConectBD.getSTRCouchDB());
        }

        /// <summary>
        /// Doubles each single quote so the value can sit inside a quoted SQL literal; a null input
        /// is returned as null.
        /// </summary>
        private static String escaparSQL(String sValor)
        {
            return sValor == null ? null : sValor.Replace("'", "''");
        }

        /// <summary>
        /// Expects jParams["PRDS"] as an array of items with SKU, PAQUETE and optionally TIPO. It
        /// returns {"error":0,...} or {"error":999,...}, plus a PRDS array with one entry per
        /// processed item, holding ACTUALIZO, NO ACTUALIZO or null.
        /// </summary>
        public JObject actualizarProductos(JObject jParams)
        {
            we7Trace.GetInstance.escribir(1, "actualizarProductos", "Entro");
            String sGSQL = goConectBD.getEmpresaBDat();
            GSQL goSQL = new GSQL(sGSQL);
            long RowSeleccionados = 0;
            String sError = "";
            String sRespJson = "";
            int cantidadPrds = 0;
            int actualizadoConExito = 0;
            bool bTienePaquete = false;
            JArray jListaPrds = new JArray();

            IFormatProvider culture = new System.Globalization.CultureInfo("en-US", true);

            try
            {
                we7Trace.GetInstance.escribir(4, "Actualizar PRDS Couch", "SKUS: " + jParams.ToString());
                // A missing PRDS key throws here, and the catch below turns that into an error 999
                // response with an empty PRDS list.
                cantidadPrds = cantidadPrds + jParams["PRDS"].Count();
                we7Trace.GetInstance.escribir(1, "Actualizar PRDS Couch", "count: " + cantidadPrds.ToString());

                foreach (JToken prd in jParams["PRDS"])
                {
                    JObject jPrdResp = null;
                    String sPrdResp = "";
                    we7Trace.GetInstance.escribir(3, "ENTRO CICLO", "PRD: " + prd["SKU"].ToString());

                    // The database name joins the package and the lowercased tenant id; for
                    // PAQUETE "A1" and tenant "XYZ" the path is "/prdsA1_xyz", and the SKU is the
                    // document id.
                    JObject jPrdCouch = oPRDCouch.getDocument("/prds" + prd["PAQUETE"].ToString() + "_" + gsIdkatios.ToLower(), prd["SKU"].ToString());
                    M3PrdGrp oPrdCouch;
                    if (jPrdCouch != null)
                    {
                        // Couch stores image dates as "MM/dd/yyyy HH:mm:ss"; they are rewritten to
                        // "yyyy-MM-ddTHH:mm:ss" so they serialise the same way as the database
                        // copy when the two are compared below.
                        oPrdCouch = jPrdCouch["ListCods"].ToObject<M3PrdGrp>();
                        if (oPrdCouch.Imagenes != null)
                        {
                            foreach (M3PrdImagen oImagen in oPrdCouch.Imagenes.Imagen)
                            {
                                DateTime dFecha;
                                // If parsing fails, dFecha keeps DateTime's default value and the
                                // date becomes "0001-01-01T00:00:00".
                                DateTime.TryParseExact(oImagen.Fecha, "MM/dd/yyyy HH:mm:ss", null, DateTimeStyles.None, out dFecha);
                                oImagen.Fecha = dFecha.ToString("yyyy-MM-ddTHH:mm:ss");
                            }
                        }
                        foreach (M3PrdGeneral oGeneral in oPrdCouch.LoM3PrdGeneral)
                        {
                            if (oGeneral.Imagenes != null)
                            {
                                foreach (M3PrdImagen oImagen in oGeneral.Imagenes.Imagen)
                                {
                                    DateTime dFecha;
                                    DateTime.TryParseExact(oImagen.Fecha, "MM/dd/yyyy HH:mm:ss", null, DateTimeStyles.None, out dFecha);
                                    oImagen.Fecha = dFecha.ToString("yyyy-MM-ddTHH:mm:ss");
                                }
                            }
                        }
                    }
                    else
                    {
                        oPrdCouch = null;
                    }

                    M3PrdGrp oPrdBD;
                    // With TIPO given, the product is loaded with package "-1"; without it, TIPO
                    // is looked up first and the item's own package is passed.
                    if (prd["TIPO"] != null && prd["TIPO"].ToString() != "")
                    {
                        oPrdBD = getM3prdBySKU(prd["SKU"].ToString(), prd["TIPO"].ToString(), "-1");
                    }
                    else
                    {
                        // FOR JSON PATH with WITHOUT_ARRAY_WRAPPER returns a single object such as
                        // {"TIPO":"..."} rather than an array, which is what JObject.Parse below
                        // expects.
                        String sSQLTipo = "SELECT \r\n                                        TIPO FROM M3PRDGENERAL WITH(NOLOCK) \r\n                                   WHERE \r\n                                        SKU = '"
                                          + escaparSQL(prd["SKU"].ToString()) + "' AND IDKATIOS = '" + escaparSQL(gsIdkatios)
                                          + "' \r\n                                   FOR JSON PATH, WITHOUT_ARRAY_WRAPPER";
                        String sTipo = goSQL.sql_SeleccionValor(sSQLTipo, ref RowSeleccionados, ref sError);
                        // The connection is closed after each lookup, so every item without TIPO
                        // opens and closes its own connection.
                        goSQL.closeConnection();
                        JObject jTipo = JObject.Parse(sTipo);
                        // If getM3prdBySKU returns null, the loop below throws, and the outer
                        // catch ends the whole batch.
                        oPrdBD = getM3prdBySKU(prd["SKU"].ToString(), jTipo["TIPO"].ToString(), prd["PAQUETE"].ToString());
                    }

                    // For each general entry, the one price list whose IDPAQUETE matches the
                    // uppercased package becomes LoM3PrdLista, and all other lists are removed;
                    // IDPAQUETE is compared case-sensitively.
                    foreach (M3PrdGeneral oGeneral in oPrdBD.LoM3PrdGeneral)
                    {
                        // The flag is reset for each general entry, so after the loop it reflects
                        // only the last entry.
                        bTienePaquete = false;
                        if (oGeneral.LoM3ListaPrecio.Exists(x => x.IDPAQUETE.Equals(prd["PAQUETE"].ToString().ToUpper())))
                        {
                            oGeneral.LoM3PrdLista = oGeneral.LoM3ListaPrecio.Find(x => x.IDPAQUETE.Equals(prd["PAQUETE"].ToString().ToUpper()));
                            oGeneral.LoM3ListaPrecio.RemoveAll(x => !x.IDPAQUETE.Equals(prd["PAQUETE"].ToString().ToUpper()));
                            bTienePaquete = true;
                        }
                        if (oGeneral.Imagenes != null)
                        {
                            foreach (M3PrdImagen oImagen in oGeneral.Imagenes.Imagen)
                            {
                                // Unlike the Couch side, DateTime.Parse uses the current culture
                                // and throws on an unreadable date, which aborts the remaining
                                // items.
                                DateTime dFecha = DateTime.Parse(oImagen.Fecha);
                                oImagen.Fecha = dFecha.ToString("yyyy-MM-ddTHH:mm:ss");
                            }
                        }
                    }
                    if (oPrdBD.Imagenes != null)
                    {
                        foreach (M3PrdImagen oImagen in oPrdBD.Imagenes.Imagen)
                        {
                            DateTime dFecha = DateTime.Parse(oImagen.Fecha);
                            oImagen.Fecha = dFecha.ToString("yyyy-MM-ddTHH:mm:ss");
                        }
                    }

                    // When the last general entry had no list for the package, nothing is saved
                    // and jPrdResp stays null.
                    if (bTienePaquete)
                    {
                        // The comparison uses the full serialised JSON text, so any difference in
                        // values, property order or date format counts as a change; a missing
                        // Couch document serialises as "null" and always differs.
                        if (JsonConvert.SerializeObject(oPrdBD) != JsonConvert.SerializeObject(oPrdCouch))
                        {
                            we7Trace.GetInstance.escribir(3, "Actualizar PRDS Couch", "ENCONTRE PRD EN LA COUCH Y ENCONTRE DIFERENCIA: " + prd["SKU"].ToString());
                            we7Trace.GetInstance.escribir(4, "Actualizar PRDS Couch", "PRD COUCH: " + JsonConvert.SerializeObject(oPrdCouch));
                            we7Trace.GetInstance.escribir(4, "Actualizar PRDS Couch", "PRD NHBX: " + JsonConvert.SerializeObject(oPrdBD));
                            // The return value of guardarProducto is kept in sError and only
                            // appears in the trace if a later exception occurs.
                            sError = oPRDCouch.guardarProducto(true, oPrdBD, prd["PAQUETE"].ToString());
                            actualizadoConExito++;
                            sPrdResp = "{\"SKU\": \"" + prd["SKU"].ToString() + "\",\"RESP\":\"ACTUALIZO\"}";
                        }
                        else
                        {
                            we7Trace.GetInstance.escribir(3, "Actualizar PRDS Couch", "ENCONTRE PRD EN LA COUCH SIN DIFERENCIA: " + prd["SKU"].ToString());
                            sPrdResp = "{\"SKU\": \"" + prd["SKU"].ToString() + "\",\"RESP\":\"NO ACTUALIZO\"}";
                        }
                        jPrdResp = JObject.Parse(sPrdResp);
                    }
                    // Items skipped by the package check add a null entry, so PRDS keeps one entry
                    // per input item until an exception stops the loop.
                    jListaPrds.Add(jPrdResp);
                }

                sRespJson = "{\"error\":0, \"RESPUESTA\":\"OK\"}";
            }
            catch (Exception exc)
            {
                // Takes the line number of the frame that threw; it is 0 when no debug symbols are
                // available.
                int iLineaInicio = new StackTrace(exc, true).GetFrame(0).GetFileLineNumber();
                sError = sError + " - Linea: " + Convert.ToString(iLineaInicio) +  " - Mensaje: " + exc.Message;
                we7Trace.GetInstance.escribir(0, "CargarProductosV3", "ERROR CATCH: " + sError);
                sRespJson = "{\"error\":999,\"descripcion\":\"" + exc.Message + "\"}";

            }

            // The PRDS array is attached on both success and error, so a failed batch still
            // reports the items handled before the failure.
            JObject jResultsDoc = JObject.Parse(sRespJson);

            jResultsDoc["PRDS"] = jListaPrds;
            we7Trace.GetInstance.escribir(1, "TERMINO ACT COUCH", "RESP: " + jResultsDoc);

            return jResultsDoc;
        }

        /// <summary>
        /// Collects _id and the first general entry's price lists for every document in the package
        /// database named by jParams["PAQUETE"], following bookmarks until the results stop
        /// advancing; any failure returns {"error":999,...} instead.
        /// </summary>
        public JObject auditPrds(JObject jParams)
        {
            try
            {
                we7Trace.GetInstance.escribir(1, "ENTRO AUDIT COUCH", jParams["PAQUETE"].ToString());
                String sBookmark = null;
                JArray aProduct = new JArray();
                do
                {
                    // The $gt null selector on _id matches every document; on the first pass
                    // sBookmark is null, which the concatenation inserts as nothing.
                    String query = "{\r\n                                   \"selector\": {\r\n                                      \"_id\": {\r\n                                                \"$gt\": null\r\n                                      }\r\n                                        },\r\n                                   \"fields\": [\r\n                                      \"ListCods.LoM3PrdGeneral.0.LoM3ListaPrecio\",\r\n                                      \"_id\"\r\n                                   ],\r\n                                   \"bookmark\": \"" + sBookmark + "\"\r\n                                  }";
                    
                    we7Trace.GetInstance.escribir(4, "AUDIT COUCH MANGO QUERY:", query);

                    String queryEncode = Uri.EscapeUriString(query);

                    // Deserialising and reserialising compacts the query, dropping the line breaks
                    // and indentation of the literal before it is sent.
                    String queryNormalizado = JsonConvert.SerializeObject(JsonConvert.DeserializeObject(query));

                    JObject jQueryResults = oPRDCouch.executeCouchQuery("/prds" + jParams["PAQUETE"].ToString() + "_" + gsIdkatios.ToLower(), queryNormalizado, sBookmark);
                    if (jQueryResults["docs"] != null)
                    {
                        foreach (JToken jDoc in jQueryResults["docs"])
                        {
                            aProduct.Add(jDoc);
                        }
                    }
                    we7Trace.GetInstance.escribir(4, "AUDIT COUCH TRAIDOS:", aProduct.Count.ToString());
                    // The loop stops when Couch returns the same bookmark that was sent, or an
                    // empty one; a missing bookmark key throws and goes to the catch.
                    if (jQueryResults["bookmark"].ToString() == sBookmark)
                    {
                        sBookmark = null;
                    }
                    else
                    {
                        sBookmark = jQueryResults["bookmark"].ToString();
                    }
                } while (!String.IsNullOrEmpty(sBookmark));
                
                JObject jRetorno = new JObject();
                jRetorno["Respuesta"] = aProduct;
                we7Trace.GetInstance.escribir(1, "AUDIT COUCH TERMINO:", aProduct.Count.ToString());
                return jRetorno;
            }

            catch (Exception exe)
            {
                String sRtorno = "{\"error\":999,\"descripcion\":\"" + exe.Message + "\"}";
                JObject retornoE = JObject.Parse(sRtorno);

                we7Trace.GetInstance.escribir(1, "AUDIT COUCH ERROR:", sRtorno);

                return retornoE;
            } 
        }
        
        /// <summary>
        /// Returns the product group for a SKU from the master-data layer, or null when the
        /// response has an ERROR node, lacks M3GRP, or anything throws; sTipo is not used in the
        /// lookup.
        /// </summary>
        private M3PrdGrp getM3prdBySKU(String sSKU, String sTipo, String sIdPaquete = "-1")
        {
            try
            {
                we7Trace.GetInstance.escribir(3, "getM3prdBySKU", "ENTRO: " + sSKU);

                M3PrdGrp oM3PrdGrop = new M3PrdGrp();
                XmlDocument loXmlConsult = goRNM3Maestro.M3GetProductoBySKU(sSKU, "-1", "0", sIdPaquete, "");
                if(loXmlConsult.SelectSingleNode("/RESPUESTA/ERROR") == null && loXmlConsult.SelectSingleNode("/RESPUESTA/M3GRP") != null) {					
                    // Replaces the document with the contents of RESPUESTA, so the element inside
                    // it becomes the root before serializarFromXML reads it.
                    loXmlConsult.LoadXml(loXmlConsult.SelectSingleNode("RESPUESTA").InnerXml);

                    oM3PrdGrop = oM3PrdGrop.serializarFromXML(loXmlConsult);
                    we7Trace.GetInstance.escribir(3, "getM3prdBySKU", " OK");

                    return oM3PrdGrop;
                }else{
                    we7Trace.GetInstance.escribir(1, "getM3prdBySKU", "No encontro prd: " + loXmlConsult.InnerText);

                    return null;
                }                

            }catch(Exception e){
                // Errors are only traced; callers receive null and must check for it.
                we7Trace.GetInstance.escribir(1, "getM3prdBySKU", "Salio ERROR: " + e.Message);

                return null;
            }

            
        }
    }
}
