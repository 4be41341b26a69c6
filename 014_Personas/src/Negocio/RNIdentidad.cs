/*
 * Drives identity checks for people stored in the Personas table against an external validation
 * service reached through a configurable gateway URL. EvidenteStep1 reads the person's data and
 * posts a first validation. When the service answers result 01, it also requests a questionnaire
 * and returns both answers merged. EvidenteStep2 then posts the user's answers, records the
 * outcome with a stored procedure and, on approval, renders and registers a PDF. Each service
 * answer is also written as a text file under pathIdentidad/<IdKatios>/Evidente, with the target
 * path checked by RutaDentroDeCarpeta. Other methods look up names and contact data, send a
 * validation link by SMS or email, report validation status for a list of documents and collect
 * manual-review files.
 */
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using System;
using System.Configuration;
using System.Data;
using System.Data.SqlClient;
using System.Linq;
using System.Web;
using System.IO;
using System.Xml;
using WE8Persistencia;
using WE8Generales;
using ServGenerales.Negocio.RNStimulsoft;
using Documentos.Negocio;
using Trace;

namespace Personas.Negocio
{
    /// <summary>
    /// An instance is bound to one IdKatios value at construction, and the SQL queries and
    /// pathIdentidad folders below are scoped by it.
    /// </summary>
    public class RNIdentidad
    {
        /// <summary>
        /// Key given to the constructor; it filters the SQL queries by IdKatios and is one segment
        /// of each folder built from pathIdentidad.
        /// </summary>
        private string gsIdKatios;
        /// <summary>
        /// Connection string resolved once in the constructor; only EvidenteStep2 uses it, while
        /// the other querying methods resolve their own through a fresh conectBD.
        /// </summary>
        private string gsConexion;
        private conectBD goConectBD;
        private string sIdkatios;
        private string gsIpAddress;


        /// <summary>
        /// Result shape of ValNombres; Json.NET writes the property names as they are, so renaming
        /// one changes the JSON keys callers receive.
        /// </summary>
        public class jNombres
        {
            public string nombre { get; set; }
            public string celular { get; set; }
            public jNombres() { }
        }

        /// <summary>
        /// clase que agrupa los datos a enviar en STEP1 validación Evidente
        /// </summary>
        public class JsonStep1
        {
            /// <summary>
            /// Serialized with the member names as JSON keys, so these names form the body the
            /// gateway receives; EvidenteStep1 fills them with fixed product and channel codes plus
            /// the configured ParamProducto.
            /// </summary>
            public string idUsuarioEntidad { get; set; }
            public string paramProducto { get; set; }
            public string producto { get; set; }
            public string canal { get; set; }
            public DValidacion datosValidacion { get; set; }

            public JsonStep1()
            {



            }

        }

        public class DValidacion
        {
            /// <summary>
            /// Expedition date as milliseconds since the Unix epoch, carried as text; EvidenteStep1
            /// computes it from PERFechaExpedicion.
            /// </summary>
            public string fechaExp { get; set; }
            public iden iden { get; set; }
            public string nombres { get; set; }
            public string primerApellido { get; set; }




        }

        /// <summary>
        /// Document type and number of the person, sent inside the step 1 validation data.
        /// </summary>
        public class iden
        {
            public string tipo { get; set; }
            public string numero { get; set; }
        }

        /// <summary>
        /// Request body for the questionnaire call in EvidenteStep1; it repeats the step 1 header
        /// fields and carries the regValidacion returned by step 1.
        /// </summary>
        public class JsonPreguntas
        {
            public string idUsuarioEntidad { get; set; }
            public string paramProducto { get; set; }
            public string producto { get; set; }
            public string canal { get; set; }
            public sCuestionario solicitudCuestionario { get; set; }


        }
        public class sCuestionario
        {

            public string tipoId { get; set; }
            public string identificacion { get; set; }
            /// <summary>
            /// Registration id copied from RespValidacion.regValidacion in the step 1 answer,
            /// linking the questionnaire to that validation.
            /// </summary>
            public string regValidacion { get; set; }
        }

        /// <summary>
        /// Request body for the answers call in EvidenteStep2; only respuestas differs from the
        /// header fields of the other two requests.
        /// </summary>
        public class JVPreguntas
        {
            public string idUsuarioEntidad { get; set; }
            public string paramProducto { get; set; }
            public string producto { get; set; }
            public string canal { get; set; }
            public respuestas respuestas { get; set; }
        }
        /// <summary>
        /// Filled in EvidenteStep2 by deserializing the whole incoming parameter object, so the
        /// caller's JSON must use these property names (Json.NET matches them case-insensitively)
        /// for the values to arrive.
        /// </summary>
        public class respuestas
        {

            public string idCuestionario { get; set; }
            public string regCuestionario { get; set; }
            /// <summary>
            /// One entry per answered question, pairing a question id with the chosen answer id.
            /// </summary>
            public respuesta[] respuesta { get; set; }
            public identificacion identificacion { get; set; }
        }
        public class identificacion
        {
            public string tipo { get; set; }
            public string numero { get; set; }

        }

        public class respuesta
        {
            public string idPregunta { get; set; }
            public string idRespuesta { get; set; }


        }
        /// <summary>
        /// Binds the instance to one IdKatios value and resolves its database connection string up
        /// front; the IP address is stored as given.
        /// </summary>
        public RNIdentidad(string isIdKatios, string isIpAddress)
        {
            this.gsIdKatios = isIdKatios;
            this.goConectBD = new conectBD(this.gsIdKatios);
            this.gsConexion = goConectBD.getEmpresaBDat();
            this.gsIpAddress = isIpAddress;

        }

        /// <summary>
        /// obtiene nombres y celular de una persona segun el tipo y numero de identificacion
        /// </summary>
        /// <param name="jParams"></param>
        /// <returns></returns>
        public string ValNombres(JObject jParams)
        {
            // Looks up Nombres and Celular for one person by TDoc, NDoc and the instance IdKatios
            // and returns them as JSON; when no row matches, both values are empty strings, giving
            // {"nombre":"","celular":""}.
            string snDoc;
            string stDoc;

            string jOut = "";
            long lError = 0;
            string sError = "";

            conectBD goConectBD = new conectBD(this.gsIdKatios);
            string sConexion = goConectBD.getEmpresaBDat();

            GSQL goSql = new GSQL(sConexion);

            System.Xml.XmlDocument goXML = new System.Xml.XmlDocument();

            stDoc = (jParams["TDoc"]).ToString();
            snDoc = (jParams["NDoc"]).ToString();


            // Single quotes in the caller's values are doubled before being placed inside the SQL
            // literals; FOR XML RAW returns each row as a row element with one attribute per
            // non-null column.
            object soSqlW = "select Nombres, Celular from Personas " +
                            " where TDoc = '" + stDoc.Replace("'", "''") + "' and IdKatios = '" + this.gsIdKatios + "' and NDoc = '" + snDoc.Replace("'", "''") + "' " +
                            "FOR XML RAW,TYPE";

            goXML = goSql.sql_SeleccionRegistrosXMLV2(soSqlW.ToString(), ref lError, ref sError);

            // Only the first matching row is read; further rows for the same document are ignored.
            System.Xml.XmlNode goRow = goXML.SelectSingleNode("row");

            // A NULL column produces no attribute under FOR XML RAW, so the null-conditional chain
            // turns a missing row or a missing column into an empty string instead of throwing.
            string snombres = goRow?.Attributes["Nombres"]?.InnerText.Trim() ?? "";
            string Celular = goRow?.Attributes["Celular"]?.InnerText.Trim() ?? "";


            jNombres jn = new jNombres
            {
                nombre = snombres,
                celular = Celular

            };

            jOut = JsonConvert.SerializeObject(jn);
            return jOut;
        }
        

        /// <summary>
        /// valida informacion para validacion de indentidad en Step1 segun parametrizacion de evidente
        /// </summary>
        /// <param name="jParams"></param>
        /// <returns></returns>
        public string EvidenteStep1(JObject jParams)
        {
            // Returns an empty JSON object when the person has no expedition date or the service
            // does not answer 01. Otherwise it returns the step 1 answer merged with the
            // questionnaire, plus Nombres and Celular from Personas.
            string sTDoc;
            string sNDoc;
            string sFecha;
            string sNombres;
            string sApellido;
            string sRespuesta = "";
            Int64 lError = 0;
            string sError = "";
            JObject jValind = new JObject();
            string sFexpedicion;

            string schnombres;
            string scCelular;

            conectBD goConectBD = new conectBD(this.gsIdKatios);
            string sConexion = goConectBD.getEmpresaBDat();
            GSQL goSql = new GSQL(sConexion);
            XmlDocument goXML = new XmlDocument();
            // Default product parameter, replaced by the ParamProducto app setting when that
            // setting exists.
            string sParamProducto = "3235";

            sTDoc = (jParams["TDoc"]).ToString();
            sNDoc = (jParams["NDoc"]).ToString();

            we7Trace.GetInstance.escribir(0, "EvidenteStep1", "tDoc: " + sTDoc);
            we7Trace.GetInstance.escribir(0, "EvidenteStep1", "nDoc: " + sNDoc);



            // The inner join means a person without a PNGeneral row under the same IdKatios, NDoc
            // and TDoc yields no row and therefore an empty result.
            object soSqlW = "select pn.perNombres, pn.PERApellido1, p.Celular, p.Nombres, p.PERFechaExpedicion " +
                " from Personas P WITH(NOLOCK)inner join PNGeneral PN WITH(NOLOCK) on P.IDKATIOS=PN.IDKATIOS AND p.NDoc = pn.NDoc and p.TDoc = pn.TDoc " +
                " where p.TDoc = '" + sTDoc.Replace("'", "''") + "' and p.IdKatios = '" + this.gsIdKatios + "' and p.NDoc = '" + sNDoc.Replace("'", "''") + "' " +
                "FOR XML RAW,TYPE";

            goXML = goSql.sql_SeleccionRegistrosXMLV2(soSqlW.ToString(), ref lError, ref sError);

            System.Xml.XmlNode goRow = goXML.SelectSingleNode("row");

            // Without an expedition date the request cannot be built, so the method stops here and
            // returns {}.
            if (goRow == null || goRow.Attributes["PERFechaExpedicion"] == null)
            {
                return jValind.ToString();
            }

            sFecha = goRow.Attributes["PERFechaExpedicion"].InnerText.Trim();
            sNombres = goRow.Attributes["perNombres"]?.InnerText.Trim() ?? "";
            sApellido = goRow.Attributes["PERApellido1"]?.InnerText.Trim() ?? "";
            schnombres = goRow.Attributes["Nombres"]?.InnerText.Trim() ?? "";
            scCelular = goRow.Attributes["Celular"]?.InnerText.Trim() ?? "";

            we7Trace.GetInstance.escribir(0, "EvidenteStep1", "fExpedicion: " + sFecha);
            we7Trace.GetInstance.escribir(0, "EvidenteStep1", "nombres: " + sNombres);
            we7Trace.GetInstance.escribir(0, "EvidenteStep1", "apellido: " + sApellido);
            we7Trace.GetInstance.escribir(0, "EvidenteStep1", "nombresTodos: " + schnombres);
            we7Trace.GetInstance.escribir(0, "EvidenteStep1", "celular: " + scCelular);

            // Convert.ToDateTime parses with the current culture and gives a value of unspecified
            // kind, so ToUniversalTime treats it as server local time before the difference to the
            // epoch is taken.
            DateTime dfecha = Convert.ToDateTime(sFecha);
            DateTime foCorte = new DateTime(1970, 01, 01, 0, 0, 0, 0);
            TimeSpan tspDias = dfecha.ToUniversalTime() - foCorte;

            // Whole seconds since the epoch become milliseconds by appending three zeros: a value
            // one day after the epoch in UTC yields 86400 seconds, sent as 86400000.
            var fechasol = Convert.ToInt64(tspDias.TotalSeconds);


            sFexpedicion = fechasol.ToString();
            sFexpedicion = sFexpedicion + "000";

            we7Trace.GetInstance.escribir(0, "EvidenteStep1", "fExpedicion ToUniversalTime: " + fechasol);



            if (ConfigurationManager.AppSettings["ParamProducto"] != null)
            {
                sParamProducto = ConfigurationManager.AppSettings["ParamProducto"].ToString();
            }
            we7Trace.GetInstance.escribir(0, "EvidenteStep1", "sParamProducto: " + sParamProducto);
            JsonStep1 jVIdentidad = new JsonStep1
            {
                idUsuarioEntidad = "<ENTITY_USER_ID>",
                paramProducto = sParamProducto,
                producto = "010",
                canal = "001",
                datosValidacion = new DValidacion
                {
                    fechaExp = sFexpedicion,
                    iden = new iden
                    {
                        numero = sNDoc,
                        tipo = sTDoc
                    },
                    nombres = sNombres,
                    primerApellido = sApellido



                }


            };

            string jToValIdentidad = JsonConvert.SerializeObject(jVIdentidad, Newtonsoft.Json.Formatting.Indented);

            // Fallback gateway address, replaced by urlGatewayTCF when configured; its @CodSRV
            // placeholder is set to 1 here, 2 for the questionnaire and 3 for the answers call in
            // EvidenteStep2.
            string sUrlValIdentidad = "https://gateway.example/Gateway/Gateway/EjecutarPost";

            if (ConfigurationManager.AppSettings["urlGatewayTCF"] != null)
            {
                sUrlValIdentidad = ConfigurationManager.AppSettings["urlGatewayTCF"].ToString();
            }
            sUrlValIdentidad = sUrlValIdentidad.Replace("@CodSRV", "1");
            we7Trace.GetInstance.escribir(0, "EvidenteStep1", "Validar Evidente Step1 Url: " + sUrlValIdentidad);
            we7Trace.GetInstance.escribir(0, "EvidenteStep1", "Validar Evidente Step1 Parametros: " + jToValIdentidad.ToString());
            RestSharp.RestClient oClientRest = new RestSharp.RestClient(sUrlValIdentidad);
            RestSharp.RestRequest oRequest = new RestSharp.RestRequest(RestSharp.Method.POST);

            oRequest.AddHeader("cache-control", "no-cache");
            oRequest.AddHeader("Accept", "application/json");
            oRequest.AddParameter("application/json", jToValIdentidad, RestSharp.ParameterType.RequestBody);
            // The content is parsed without looking at the HTTP status; JObject.Parse throws on an
            // empty or non-JSON body, and that exception reaches the caller.
            var oRspV = oClientRest.Execute(oRequest);

            sRespuesta = oRspV.Content;
            JObject jValIdentidad = JObject.Parse(sRespuesta);

            we7Trace.GetInstance.escribir(0, "EvidenteStep1", "Validar Evidente Step1 Respuesta : " + jValIdentidad.ToString());

            string snombre = "";
            // The file name is VI-<NDoc>-<yyyyMMddHHmmss>; two calls for the same document within
            // one second produce the same name, and the later write replaces the earlier file.
            snombre = "VI" + "-" + sNDoc + "-" + DateTime.Now.ToString("yyyyMMddHHmmss");

            // The Evidente folder is created on demand; Path.Combine throws if the pathIdentidad
            // setting is missing.
            if (!System.IO.Directory.Exists(Path.Combine(ConfigurationManager.AppSettings["pathIdentidad"], this.gsIdKatios, "Evidente")))
            {
                System.IO.Directory.CreateDirectory(Path.Combine(ConfigurationManager.AppSettings["pathIdentidad"], this.gsIdKatios, "Evidente"));
            }

            // RutaDentroDeCarpeta checks that the file path, which contains the caller-supplied
            // NDoc, resolves inside the Evidente folder before anything is written.
            System.IO.File.WriteAllText(RutaDentroDeCarpeta(Path.Combine(ConfigurationManager.AppSettings["pathIdentidad"], this.gsIdKatios, "Evidente"), Path.Combine(ConfigurationManager.AppSettings["pathIdentidad"], this.gsIdKatios, "Evidente", snombre + ".txt")), jValIdentidad.ToString());
            //***********************PARA RESPUESTAS SIMULADAS********************************
            if (System.IO.File.Exists(@"g:\Desarrollo\BD\" + "Simulacion Validacion 2" + ".JSON"))
                jValIdentidad = JObject.Parse(System.IO.File.ReadAllText(@"g:\Desarrollo\BD\" + "Simulacion Validacion 2" + ".JSON"));

            //***********************PARA RESPUESTAS SIMULADAS********************************
            if (jValIdentidad["RespValidacion"]["resultado"].ToString() == "01")
            {
                // Reached only when RespValidacion.resultado is 01; an answer without
                // RespValidacion throws at that check. When the simulation file at the fixed local
                // path exists, its content has already replaced the service answer before the
                // check.
                string sRegVal = jValIdentidad["RespValidacion"]["regValidacion"].ToString();

                //obtiene preguntas segun Identidad
                JsonPreguntas jToPreguntas = new JsonPreguntas
                {
                    idUsuarioEntidad = "<ENTITY_USER_ID>",
                    paramProducto = sParamProducto,
                    producto = "010",
                    canal = "001",
                    solicitudCuestionario = new sCuestionario
                    {
                        tipoId = sTDoc,
                        identificacion = sNDoc,
                        regValidacion = sRegVal
                    }

                };

               

                // The questionnaire request goes to the same gateway base URL as step 1, with
                // @CodSRV set to 2.
                string jstrTo = JsonConvert.SerializeObject(jToPreguntas, Newtonsoft.Json.Formatting.Indented);

                string surlPreguntas = "https://gateway.example/Gateway/Gateway/EjecutarPost";
                if (ConfigurationManager.AppSettings["urlGatewayTCF"] != null)
                {
                    surlPreguntas = ConfigurationManager.AppSettings["urlGatewayTCF"].ToString();
                }
                surlPreguntas = surlPreguntas.Replace("@CodSRV", "2");
                we7Trace.GetInstance.escribir(0, "EvidenteStep2", "surlPreguntas: " + surlPreguntas);

                RestSharp.RestClient oClient = new RestSharp.RestClient(surlPreguntas);
                RestSharp.RestRequest oRequestP = new RestSharp.RestRequest(RestSharp.Method.POST);

                oRequestP.AddHeader("cache-control", "no-cache");
                oRequestP.AddHeader("Accept", "application/json");
                oRequestP.AddParameter("application/json", jstrTo, RestSharp.ParameterType.RequestBody);
                var oRsp = oClient.Execute(oRequestP);

                // As in step 1, the content is parsed without checking the HTTP status, and a
                // simulation file, when present, replaces it before it is saved.
                JObject jpreguntas = JObject.Parse(oRsp.Content);
                we7Trace.GetInstance.escribir(0, "EvidenteStep1", "Validar Evidente Step2 Url: " + surlPreguntas);
                we7Trace.GetInstance.escribir(0, "EvidenteStep1", "Validar Evidente Step2 Parametros: " + jstrTo.ToString());
                we7Trace.GetInstance.escribir(0, "EvidenteStep1", "Validar Evidente Step2 Respuesta: " + jpreguntas.ToString());
                //***********************PARA RESPUESTAS SIMULADAS********************************
                if (System.IO.File.Exists(@"g:\Desarrollo\BD\" + "Simulacion Identidad 3" + ".JSON"))
                    jpreguntas = JObject.Parse(System.IO.File.ReadAllText(@"g:\Desarrollo\BD\" + "Simulacion Identidad 3" + ".JSON"));
                //***********************PARA RESPUESTAS SIMULADAS********************************
                string snombre1 = "";
                snombre1 = "P" + "-" + sNDoc + "-" + DateTime.Now.ToString("yyyyMMddHHmmss");
                // An empty Documento object is added before saving; JObject.Add throws if the
                // answer already has a Documento property.
                jpreguntas.Add(new JProperty("Documento", new JObject()));

                if (!System.IO.Directory.Exists(Path.Combine(ConfigurationManager.AppSettings["pathIdentidad"], this.gsIdKatios, "Evidente")))
                {
                    System.IO.Directory.CreateDirectory(Path.Combine(ConfigurationManager.AppSettings["pathIdentidad"], this.gsIdKatios, "Evidente"));
                }



                // Saves the questionnaire as P-<NDoc>-<timestamp>.txt in the same checked folder.
                System.IO.File.WriteAllText(RutaDentroDeCarpeta(Path.Combine(ConfigurationManager.AppSettings["pathIdentidad"], this.gsIdKatios, "Evidente"), Path.Combine(ConfigurationManager.AppSettings["pathIdentidad"], this.gsIdKatios, "Evidente", snombre1 + ".txt")), jpreguntas.ToString());

                if (System.IO.File.Exists(@"g:\Desarrollo\BD\" + "Simulacion Identidad" + ".JSON"))
                    jpreguntas = JObject.Parse(System.IO.File.ReadAllText(@"g:\Desarrollo\BD\" + "Simulacion Identidad" + ".JSON"));
                // The empty object is only a placeholder replaced by the string value. Add throws
                // if the answer already contains Nombres or Celular. If the later simulation file
                // exists, jpreguntas is replaced after saving, so the returned object lacks the
                // Documento property added above.
                jpreguntas.Add(new JProperty("Nombres", new JObject()));
                jpreguntas["Nombres"] = schnombres;

                jpreguntas.Add(new JProperty("Celular", new JObject()));
                jpreguntas["Celular"] = scCelular;


                ((JContainer)jValind).Merge(jValIdentidad);
                ((JContainer)jValind).Merge(jpreguntas);
            }

            // jValind stays {} unless the 01 branch ran. There, Merge copies the step 1 answer and
            // then the questionnaire into it, and with Json.NET's default settings a property
            // present in both takes the questionnaire's value while nested objects are combined.
            sRespuesta = jValind.ToString();

            return sRespuesta;
        }

        /// <summary>
        /// Continua el proceso de validacion de identidad en Step 2 segun parametrizacion de evidente
        /// </summary>
        /// <param name="jParams"></param>
        /// <returns></returns>
        public string EvidenteStep2(JObject jParams)
        {

            // Posts the user's questionnaire answers and stores the enriched answer through
            // Upd_ValIdentidad. When Evaluacion.aprobacion is true, it also renders a PDF from
            // report template 3 and registers it as a document of the person. jParams must carry
            // identificacion.tipo and identificacion.numero plus the fields of respuestas.
            ServGenerales.Negocio.RNStimulsoft.RNStimulsoft cStimulsoftRN = new ServGenerales.Negocio.RNStimulsoft.RNStimulsoft(this.gsIdKatios);
            RNDocumentos oRNDoc = new RNDocumentos(this.gsIdKatios);


            string jout;
            GSQL goSql = new GSQL(this.gsConexion);
            Int64 lError = 0;
            string sError = string.Empty;
            string sTDoc;
            string sNDoc;
            string sParamProducto = "3235";

            // Same gateway base URL as the other calls, with @CodSRV set to 3 for the answers
            // request.
            string surlPreguntas = "https://gateway.example/Gateway/Gateway/EjecutarPost";
            if (ConfigurationManager.AppSettings["urlGatewayTCF"] != null)
            {
                surlPreguntas = ConfigurationManager.AppSettings["urlGatewayTCF"].ToString();
            }
            surlPreguntas = surlPreguntas.Replace("@CodSRV", "3");
            we7Trace.GetInstance.escribir(0, "EvidenteStep3", "urlValVerificar: " + surlPreguntas);

            we7Trace.GetInstance.escribir(0, "EvidenteStep3", "urlValVerificar: " + surlPreguntas);
            if (ConfigurationManager.AppSettings["ParamProducto"] != null)
            {
                sParamProducto = ConfigurationManager.AppSettings["ParamProducto"].ToString();
            }
            we7Trace.GetInstance.escribir(0, "EvidenteStep3", "sParamProducto: " + sParamProducto);
            JVPreguntas jToPreguntas = new JVPreguntas
            {
                idUsuarioEntidad = "<ENTITY_USER_ID>",
                paramProducto = sParamProducto,
                producto = "010",
                canal = "001"
            };




            sTDoc = (jParams["identificacion"]["tipo"]).ToString();
            sNDoc = (jParams["identificacion"]["numero"]).ToString();
            we7Trace.GetInstance.escribir(0, "EvidenteStep3", "tDoc: " + sTDoc);
            we7Trace.GetInstance.escribir(0, "EvidenteStep3", "nDoc: " + sNDoc);
            // The whole parameter object is deserialized, so properties not defined on respuestas
            // are ignored and only the answer fields travel to the gateway.
            jToPreguntas.respuestas = JsonConvert.DeserializeObject<respuestas>((jParams).ToString());


            string jstrTo = JsonConvert.SerializeObject(jToPreguntas, Newtonsoft.Json.Formatting.Indented);

            RestSharp.RestClient oClient = new RestSharp.RestClient(surlPreguntas);
            RestSharp.RestRequest oRequestP = new RestSharp.RestRequest(RestSharp.Method.POST);

            oRequestP.AddHeader("cache-control", "no-cache");
            oRequestP.AddHeader("Accept", "application/json");
            oRequestP.AddParameter("application/json", jstrTo, RestSharp.ParameterType.RequestBody);
            var oRsp = oClient.Execute(oRequestP);

            jout = oRsp.Content;

            we7Trace.GetInstance.escribir(0, "EvidenteStep3", "Validar Evidente Step3 Url: " + surlPreguntas);
            we7Trace.GetInstance.escribir(0, "EvidenteStep3", "Validar Evidente Step3 Parametros: " + jstrTo.ToString());
            we7Trace.GetInstance.escribir(0, "EvidenteStep3", "Validar Evidente Step3 Respuesta: " + jout.ToString());

            // The gateway content is parsed as JSON; a simulation file, when present, replaces it
            // before anything is stored or evaluated.
            JObject joutv = JObject.Parse(jout);
            //***********************PARA RESPUESTAS SIMULADAS********************************
            if (System.IO.File.Exists(@"g:\Desarrollo\BD\" + "Simulacion Identidad 3" + ".JSON"))
                joutv = JObject.Parse(System.IO.File.ReadAllText(@"g:\Desarrollo\BD\" + "Simulacion Identidad 3" + ".JSON"));
            //***********************PARA RESPUESTAS SIMULADAS********************************

            joutv.Add(new JProperty("Documento", new JObject()));
            // Documento and FechaValidacion are added as placeholders, then set to the document
            // number and a yyyyMMddHHmmss timestamp; Add throws if the answer already has either
            // name.
            joutv["Documento"] = sNDoc;

            joutv.Add(new JProperty("FechaValidacion", new JObject()));
            joutv["FechaValidacion"] = DateTime.Now.ToString("yyyyMMddHHmmss");

            string snombre = "";
            // The file name is VP-<NDoc>-<timestamp>, checked to stay inside the Evidente folder
            // like the step 1 files.
            snombre = "VP" + "-" + sNDoc + "-" + DateTime.Now.ToString("yyyyMMddHHmmss");

            if (!System.IO.Directory.Exists(Path.Combine(ConfigurationManager.AppSettings["pathIdentidad"], this.gsIdKatios, "Evidente")))
            {
                System.IO.Directory.CreateDirectory(Path.Combine(ConfigurationManager.AppSettings["pathIdentidad"], this.gsIdKatios, "Evidente"));
            }

            System.IO.File.WriteAllText(RutaDentroDeCarpeta(Path.Combine(ConfigurationManager.AppSettings["pathIdentidad"], this.gsIdKatios, "Evidente"), Path.Combine(ConfigurationManager.AppSettings["pathIdentidad"], this.gsIdKatios, "Evidente", snombre + ".txt")), joutv.ToString());


            // Upd_ValIdentidad receives IdKatios, TDoc, NDoc and the full enriched answer as text;
            // TDoc and NDoc come from the incoming identificacion, so they match the values in the
            // saved file.
            var goSqlCmd = goSql.crearComando(ref lError, ref sError);
            SqlParameter oCampo = new SqlParameter();
            goSqlCmd.CommandType = CommandType.StoredProcedure;
            goSqlCmd.CommandText = "Upd_ValIdentidad";
            oCampo = goSqlCmd.Parameters.Add("@IDKATIOS", SqlDbType.VarChar);
            oCampo.Value = gsIdKatios;
            oCampo = goSqlCmd.Parameters.Add("@TDOC", SqlDbType.VarChar);
            oCampo.Value = sTDoc;
            oCampo = goSqlCmd.Parameters.Add("@NDOC", SqlDbType.VarChar);
            oCampo.Value = sNDoc;
            oCampo = goSqlCmd.Parameters.Add("@RESPUESTA", SqlDbType.Text);
            oCampo.Value = joutv.ToString();



            XmlDocument goXML = goSql.sql_SeleccionRegistrosXMLExplicit(goSqlCmd, ref lError, ref sError, false, false);


            string sRutaTemp = "";
            string sruDoc = "";
            // Uppercasing before comparing with TRUE accepts true in any letter case; an answer
            // without Evaluacion throws here, after the database call has already run.
            if (joutv["Evaluacion"]["aprobacion"].ToString().ToUpper() == "TRUE")
            {

                // PDFs are rendered in a Temp folder under the same pathIdentidad/<IdKatios> root,
                // and the name NDoc_timestamp.PDF is checked with RutaDentroDeCarpeta.
                sRutaTemp = Path.Combine(ConfigurationManager.AppSettings["pathIdentidad"], this.gsIdKatios, "Temp");

                if (!System.IO.Directory.Exists(sRutaTemp))
                {
                    System.IO.Directory.CreateDirectory(sRutaTemp);
                }

                sruDoc = RutaDentroDeCarpeta(sRutaTemp, Path.Combine(sRutaTemp, sNDoc + "_" + DateTime.Now.ToString("yyyyMMddHHmmss") + ".PDF"));

                // cargarMrt returns an empty string or an ERROR-prefixed message when it cannot
                // load the template, and that value is handed to the report generator unchanged.
                string scodeHTML = cargarMrt("3");

                XmlDocument RespXML = cStimulsoftRN.generateReportFromSources(joutv.ToString(), scodeHTML, sruDoc, true);

                // Registers the generated file for the person under a
                // Persona\<TDoc>\<NDoc>\Cliente\ID\ path, with names built from NDoc and TDoc; the
                // remaining arguments are fixed values.
                oRNDoc.insertUpdateArchivoLocalv2(sNDoc, "Persona", "ID" + sNDoc, DateTime.Now.ToString("yyyy/MM/dd"), "Persona\\" + sTDoc + "\\" + sNDoc + "\\Cliente\\ID\\", sruDoc, "Imagenes", "NINTERNO", ".pdf", sTDoc, DateTime.Now.ToString("yyyy/MM/dd"), "ID_" + sNDoc + "_" + sTDoc, "PDF ID", "Cliente", string.Empty, "WEB", "1", this.gsIdKatios, null, null);
                we7Trace.GetInstance.escribir(0, "EvidenteStep2", "Inicia Delete En : " + sRutaTemp);
                try
                {
                    // Directory.Delete without the recursive flag removes only an empty folder, so
                    // a Temp folder still holding the PDF makes it throw; the exception is traced
                    // and the method continues.
                    System.IO.Directory.Delete(sRutaTemp);
                }
                catch (Exception ex)
                {
                    we7Trace.GetInstance.escribir(1, "EvidenteStep2 Error: ", ex.Message);
                }

            }


            we7Trace.GetInstance.escribir(0, "EvidenteStep2", "jValPreguntas: " + joutv.ToString());


            // The enriched answer is returned whether or not it was approved.
            return joutv.ToString();
        }

        /// <summary>
        /// Fetches the template text stored in the CodeHTML attribute of RESPUESTA/RPTemplate for
        /// the given id. It returns an empty string when that attribute is missing and ERROR: plus
        /// the message when the lookup throws, so a caller tells them apart by the prefix.
        /// </summary>
        public string cargarMrt(string idMRT)
        {
            string _sMrt = "";
            we7Trace.GetInstance.escribir(1, "cargarMrt: ", "Entro");
            ServGenerales.Negocio.RNReporteBI _RnBIReporte = new ServGenerales.Negocio.RNReporteBI(gsIdKatios, "", "");
            try
            {
                XmlDocument resp = new XmlDocument();



                we7Trace.GetInstance.escribir(1, "cargarMrt", "IdMrt:" + idMRT);

                resp = _RnBIReporte.get_template_reporte(idMRT);
                if (resp.SelectSingleNode("RESPUESTA/RPTemplate/@CodeHTML") != null)
                {
                    _sMrt = resp.SelectSingleNode("RESPUESTA/RPTemplate/@CodeHTML").InnerText;
                }
                else
                {
                    we7Trace.GetInstance.escribir(1, "cargarMrt: ", "No hay reporte(mrt) configurado para el IdMrt: " + idMRT);
                }
            }
            catch (Exception ex)
            {
                _sMrt = "ERROR:" + ex.Message;
                we7Trace.GetInstance.escribir(1, "cargarMrt", _sMrt);
            }
            we7Trace.GetInstance.escribir(1, "cargarMrt", "Salio");
            return _sMrt;
        }

        /// <summary>
        /// envia notificaiones Correro/SMS con el link de Identidad
        /// </summary>
        /// <param name="jParams"></param>
        /// <returns></returns>
        public XmlDocument linkValIdent(JObject jParams)
        {
            // Sends a link to validate identity by SMS when TipoEnvio is SMS in any case, and by
            // email for any other value. It uses the Celular and Email stored in Personas rather
            // than those in jParams. It returns a RESPUESTA XML with ERROR 0 and the counts, or
            // ERROR 10004 and the exception message.
            Int64 lError = 0;
            string sError = "";
            string sCelular = "";
            string sEmail = "";
            string sTDoc;
            string sNDoc;

            string sProveedor;
            string sTipoEnvio;
            string sceCelular;
            string sceEmail;
            string sSolicitud;

            string sLink;
            string sLinkHtml = "";
            int iSMS = 0;
            int iEMAIL = 0;

            conectBD goConectBD = new conectBD(this.gsIdKatios);
            string sConexion = goConectBD.getEmpresaBDat();
            GSQL goSql = new GSQL(sConexion);
            XmlDocument goXML = new XmlDocument();
            XmlDocument jValidacion = new XmlDocument();
            XmlDocument jRta = new XmlDocument();
            RNDiario oDiario = new RNDiario(this.gsIdKatios);

            // These reads happen before the try block, so a missing key throws to the caller
            // instead of producing error 10004.
            sTDoc = (jParams["TDoc"]).ToString();
            sNDoc = (jParams["NDoc"]).ToString();

            sProveedor = (jParams["Proveedor"]).ToString();
            sTipoEnvio = (jParams["TipoEnvio"]).ToString().ToUpper();
            sceCelular = (jParams["Celular"]).ToString();
            sceEmail = (jParams["Email"]).ToString();
            sSolicitud = (jParams["Solicitud"]).ToString();

            /////ingresa id referente a celular y mail registrador por el usuario

            object soSqlW = "select Celular, Email from Personas " +
                      " where TDoc = '" + sTDoc.Replace("'", "''") + "' and IdKatios = '" + this.gsIdKatios + "' and NDoc = '" + sNDoc.Replace("'", "''") + "' " +
                      "FOR XML RAW,TYPE";

            goXML = goSql.sql_SeleccionRegistrosXMLV2(soSqlW.ToString(), ref lError, ref sError);

            System.Xml.XmlNode goRow = goXML.SelectSingleNode("row");

            ////fin ingresa

            try
            {
                // A missing person row, or a NULL Celular or Email column (no attribute under FOR
                // XML RAW), throws here and ends in the 10004 response before anything is sent.
                sCelular = goRow.Attributes["Celular"].InnerText.Trim();
                sEmail = goRow.Attributes["Email"].InnerText.Trim();
                we7Trace.GetInstance.escribir(0, "linkSignDoc", "Entro IdDoc:" + sTDoc + " sNoDoc: " + sNDoc);

                // The link appends G/vident/<IdKatios>/<TDoc>/<NDoc>/<Proveedor> to urlPortal,
                // which therefore needs its own trailing slash.
                sLink = ConfigurationManager.AppSettings["urlPortal"] + "G/vident/" + this.gsIdKatios + "/" + sTDoc + "/" + sNDoc + "/" + sProveedor;

                // The HTML body is built even when the message goes out by SMS, where it is not
                // passed on.
                sLinkHtml = armarHtmlLinkDoc("Validar", sLink);

                


                we7Trace.GetInstance.escribir(0, "linkSignDoc", "Datos: sCelular:" + sCelular + " sEmail: " + sEmail + " sTdoc: " + sTDoc + " sNdoc: " + sNDoc);
                if (sTipoEnvio == "SMS")
                {
                    jValidacion = oDiario.AddDiarioNotificacion(sTDoc, sNDoc, "6901", sCelular, "Pulse " + sLink + " para Validar su identidad", "SMSXFIRMAR", null, null, "1", "", "");
                    iSMS = iSMS + 1;
                }
                else
                {
                    jValidacion = oDiario.AddDiarioNotificacion(sTDoc, sNDoc, "6901", sEmail, false, "Validar identidad", "", "MAILXFIRMAR", sLinkHtml, null, null, "", "", "1", "", "0");
                    iEMAIL = iEMAIL + 1;
                }

                // Only one message is sent per call, so the description reads either SMS:1
                // EMAILS:0 or SMS:0 EMAILS:1.
                jRta.LoadXml("<RESPUESTA><ERROR>0</ERROR><DESCRIPCION> SMS:" + iSMS.ToString() + " EMAILS:" + iEMAIL.ToString() + "</DESCRIPCION></RESPUESTA>");
            }
            catch (Exception ex)
            {
                jRta.LoadXml("<RESPUESTA><ERROR>10004</ERROR><DESCRIPCION>" + ex.Message + "</DESCRIPCION></RESPUESTA>");
            }
            we7Trace.GetInstance.escribir(2, "valOTP", "salio lsRta:" + jRta.OuterXml);

            return jRta;




        }


        /// <summary>
        /// Wraps the link in a DATOS element with a LINK child and transforms it with an XSL
        /// stylesheet chosen by sTipo. Edit and Sign use files under pathBase/Docs/xFirmar, and
        /// MailOTP uses a per-IdKatios file, while other values match none of the three branches.
        /// Any error returns ERROR: plus the message.
        /// </summary>
        public string armarHtmlLinkDoc(string sTipo, string sLink)
        {

            string sRta = "";
            string sPath;
            string strData = "<DATOS>";
            XmlDocument oData = new XmlDocument();
            RNGeneral cGnl = new RNGeneral(this.gsIdKatios);
            try
            {
                we7Trace.GetInstance.escribir(0, "armarHtmlLinkEditDoc", "Entro sLink:" + sLink);
                sPath = "";

                if (sTipo == "Edit")
                {
                    sPath = System.Configuration.ConfigurationManager.AppSettings["pathBase"].ToString() + "/Docs/xFirmar/LinkEditDoc.xsl";
                }

                if (sTipo == "Sign")
                {
                    sPath = ConfigurationManager.AppSettings["pathBase"].ToString() + "/Docs/xFirmar/LinksignDoc.xsl";
                }
                if (sTipo == "MailOTP")
                {
                    sPath = ConfigurationManager.AppSettings["pathBase"].ToString() + "/Docs/" + gsIdKatios + "/MailOTP.xsl";
                }

                // The link is concatenated without escaping, so an ampersand or angle bracket in
                // it makes LoadXml throw and the method return the ERROR text.
                strData = strData + "<LINK>" + sLink + "</LINK>";
                strData += "</DATOS>";
                oData.LoadXml(strData);
                sRta = cGnl.transformXMLToHtml(oData, sPath);

            }
            catch (Exception oErr)
            {
                sRta = "ERROR:" + oErr.Message;
                we7Trace.GetInstance.escribir(0, "armarHtmlLinkEditDoc", sRta);
            }
            we7Trace.GetInstance.escribir(0, "armarHtmlLinkEditDoc", "Salio");
            return sRta;
        }

        /// <summary>
        /// obtiene resultado /validacion de Identidad
        /// </summary>
        /// <param name="jParams"></param>
        /// <returns></returns>
        public XmlDocument StatusValidacion(JObject jParams)
        {
            // Returns Identidad and NDoc for every document listed under oDataSend as Documento,
            // using a single query.
            Int64 lError = 0;
            string sError = "";
            string sNdoc = "";
            conectBD goConectBD = new conectBD(this.gsIdKatios);
            string sConexion = goConectBD.getEmpresaBDat();
            GSQL goSql = new GSQL(sConexion);
            XmlDocument goXML = new XmlDocument();

            string sNoDocs = "";
            Int64 icount = 0;


            ConvertJson cHJ = new ConvertJson();
            JObject jList = new JObject();

            foreach (JObject row in jParams["oDataSend"].Children<JObject>())
            {
                // Each document becomes an ndoc='...' term with doubled quotes, joined by or: two
                // entries A and B give ndoc='A' or ndoc='B' inside the parentheses.
                sNdoc = row["Documento"].ToString().Replace("'", "''");
                if (sNoDocs == "")
                {
                    sNoDocs += "  ndoc='" + sNdoc + "'";
                }
                else
                {
                    sNoDocs += " or  ndoc='" + sNdoc + "'";
                }
                icount++;

            }


            // FOR XML AUTO names each result element after the Personas table, with Identidad and
            // NDoc as attributes. Documents with no row do not appear, and a NULL Identidad leaves
            // that attribute out.
            object soSqlW = "select Identidad, NDoc " +
                            "from Personas  " +
                            "where IdKatios = '" + this.gsIdKatios + "' and ( " + sNoDocs + ") " +
                            " FOR XML AUTO, TYPE";

            goXML = goSql.sql_SeleccionRegistrosXML(soSqlW.ToString(), ref lError, ref sError);

            return goXML;
        }

        /// <summary>
        /// Captura identidades manualmente de personas solicitadas
        /// </summary>
        /// <returns>Json con la informacion para la Identidad Manual</returns>
        public JObject GetIdentidadManual()
        {
            // Builds one entry per .json file in the ERROR folder for this IdKatios. Each entry
            // holds the parsed form, its full path, three configured ids and, when found, the
            // matching recognition XML converted to JSON. Any exception replaces the whole result
            // with an Error property.
            JObject jInformacion = new JObject();
            try
            {
                if (ConfigurationManager.AppSettings["pathIdentidad"] != null)
                {
                    // The setting is concatenated directly with IdKatios, so it must end with a
                    // path separator for the ERROR folder to be found; GetFiles throws when the
                    // folder does not exist.
                    DirectoryInfo oDiretorioPath = new DirectoryInfo(ConfigurationManager.AppSettings["pathIdentidad"] + this.gsIdKatios + "\\ERROR");
                    JArray ljDatosIdentidad = new JArray();
                    foreach (var oFileJson in oDiretorioPath.GetFiles("*.json"))
                    {
                        JObject jInformacionAPI = new JObject();
                        jInformacionAPI["Formulario"] =  JObject.Parse(File.ReadAllText(oFileJson.FullName));
                        jInformacionAPI["Path"] = oFileJson.FullName;
                        
                        // The identidad array holds the idCorreo, idCelular and idCiudad settings
                        // in that order, with null where a setting is missing.
                        jInformacionAPI.Add("identidad", JToken.FromObject(new string[] { ConfigurationManager.AppSettings["idCorreo"], ConfigurationManager.AppSettings["idCelular"], ConfigurationManager.AppSettings["idCiudad"] }));
                        // The part of the file name before the first underscore selects the XML
                        // files: a file named 123_x.json matches any *_123*.xml in the recognition
                        // ERROR folder.
                        string[] sValues = oFileJson.Name.Split('_');
                        if (ConfigurationManager.AppSettings["pathReconocer"] != null)
                        {
                            DirectoryInfo oDiretorioReconocerPath = new DirectoryInfo(ConfigurationManager.AppSettings["pathReconocer"] + "\\ERROR");
                            foreach (var oFileXml in oDiretorioReconocerPath.GetFiles("*_" + sValues[0] + "*.xml"))
                            {
                                XmlDocument oReconocer = new XmlDocument();
                                oReconocer.LoadXml(File.ReadAllText(oFileXml.FullName));
                                // With several matching XML files, each one overwrites Reconocer,
                                // so only the last one returned by GetFiles remains.
                                jInformacionAPI["Reconocer"] = JObject.Parse(JsonConvert.SerializeXmlNode(oReconocer));
                            }
                        }
                        else
                            throw new Exception("pathReconocer No configurado en el config");

                        ljDatosIdentidad.Add(jInformacionAPI);
                        
                    }
                    // Respuesta is set only after the loop finishes, so a failure on any file
                    // leaves just the Error property.
                    jInformacion["Respuesta"] = ljDatosIdentidad;
                    
                }
                else
                    throw new Exception("pathReconocer No configurado en el config");
            }
            catch (Exception oEx)
            {
                jInformacion["Error"] = oEx.Message;
            }
            return jInformacion;

        }


        /// <summary>
        /// Returns sRuta unchanged when its full path lies inside sCarpeta, and otherwise throws
        /// ArgumentException. The folder is normalized to end with exactly one separator, so a
        /// sibling such as C:\d\Evidente2\x.txt does not pass for C:\d\Evidente, and the comparison
        /// ignores case. A name containing ..\ that resolves to C:\d\x.txt is rejected.
        /// </summary>
        private static string RutaDentroDeCarpeta(string sCarpeta, string sRuta)
        {
            string sBase = Path.GetFullPath(sCarpeta).TrimEnd('\\', '/') + Path.DirectorySeparatorChar;
            if (!Path.GetFullPath(sRuta).StartsWith(sBase, StringComparison.OrdinalIgnoreCase))
                throw new ArgumentException("Ruta de archivo fuera de la carpeta: " + sRuta);
            return sRuta;
        }

        /// <summary>
        /// Returns the last comma-separated entry of the X-Forwarded-For header, trimmed, so a
        /// header with two entries yields the second one. It falls back to REMOTE_ADDR when that
        /// header is empty or absent. It needs a current HTTP request, since HttpContext.Current is
        /// dereferenced directly.
        /// </summary>
        public string getIp()
        {
            string result = null;
            result = HttpContext.Current.Request.ServerVariables["HTTP_X_FORWARDED_FOR"];
            if (string.IsNullOrEmpty(result)) { result = HttpContext.Current.Request.ServerVariables["REMOTE_ADDR"]; }
            else { result = result.Split(',').Last().Trim(); }
            return result;

        }

    }
}
