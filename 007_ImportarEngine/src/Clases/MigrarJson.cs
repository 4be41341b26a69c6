/*
 * Turns a JSON input file into the import answer document by walking the template's nodes over the
 * JSON data. ProcesaArchivoJson reads the file named in the template's PARAMETROS/PathArchivo,
 * parses it and hands the token to generaXmlImportado. generaXmlImportado uses getObjetoRaiz to
 * descend to the configured starting object, then lets ProcesaPlantilla fill a new document rooted
 * at RESPUESTA. Any failure is logged and turned into an XmlError document with code "10" instead
 * of being thrown.
 */
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using System;
using System.Diagnostics;
using System.IO;
using System.Xml;
using Trace;
using WE8Generales;

namespace ImportarEngine.Clases
{
    public class MigrarJson
    {
        /// <summary>
        /// Builds the error documents returned in place of a result when a step fails.
        /// </summary>
        private readonly XmlError oXmlError = new XmlError();
        public MigrarJson()
        {
            we7Trace.GetInstance.escribir(0, "MigrarJson", "Entra, instancia clase");
            we7Trace.GetInstance.escribir(0, "MigrarJson", "Sale OK");
        }
        /// <summary>
        /// PARAMETROS/PathArchivo must already be in the template, as
        /// ImpEngine.AdicionaInformacionProcesamiento appends it; without it the lookup throws and
        /// the caller gets error "10".
        /// </summary>
        public XmlDocument ProcesaArchivoJson(XmlDocument xDocArchivoPlantilla)
        {
            XmlDocument xDocRetorno = new XmlDocument();
            try
            {
                we7Trace.GetInstance.escribir(0, "ImpEngine -  ProcesaArchivoJson", "Entra");

                ProcesaPlantilla oProceso = new ProcesaPlantilla(xDocArchivoPlantilla);
                string sDataJ = File.ReadAllText(xDocArchivoPlantilla.DocumentElement.SelectSingleNode("PARAMETROS/PathArchivo").InnerText.Trim());

                JToken jobjDataJson;
                using (StringReader textReader = new StringReader(sDataJ))
                {
                    // DateParseHandling.None keeps date-looking strings as plain strings, so their
                    // exact text reaches the template instead of being turned into DateTime
                    // values.
                    using (JsonTextReader jsonReader = new JsonTextReader(textReader) { DateParseHandling = DateParseHandling.None })
                    {
                        jobjDataJson = JToken.ReadFrom(jsonReader);
                    }
                }
                xDocRetorno = generaXmlImportado(jobjDataJson, xDocArchivoPlantilla);

                we7Trace.GetInstance.escribir(0, "ImpEngine - ProcesaArchivoJson", "Sale OK");
            }
            catch (Exception e)
            {
                we7Trace.GetInstance.escribir(0, "ImpEngine - ProcesaArchivoJson", "RTE Error: " + e.Message);
                xDocRetorno = oXmlError.GetXmlError("10", "RTE Error: " + e.Message);
            }
            return xDocRetorno;
        }

        public XmlDocument generaXmlImportado(JToken dataJson, XmlDocument xDocArchivoPlantilla)
        {
            ProcesaPlantilla oPlantilla;
            XmlDocument xRetorno = null;
            JToken jObjetoRaiz;
            XmlNodeList xNodeListPlantilla;
            XmlNode xDocPlantillaGenerada;
            string sNodoAvalidar = "";
            try
            {
                we7Trace.GetInstance.escribir(0, "ImpEngine -  generaXmlImportado", "Entra");
                we7Trace.GetInstance.escribir(1, "ImpEngine -  generaXmlImportado", "xDocArchivoPlantilla: " + xDocArchivoPlantilla.OuterXml);
                we7Trace.GetInstance.escribir(1, "ImpEngine -  generaXmlImportado", "dataJson: " + dataJson);

                oPlantilla = new ProcesaPlantilla(xDocArchivoPlantilla);

                // With no ObjetoRaiz configured this is the whole parsed token.
                jObjetoRaiz = getObjetoRaiz(dataJson, xDocArchivoPlantilla);

                we7Trace.GetInstance.escribir(1, "ImpEngine -  generaXmlImportado", "jObjetoRaiz: " + jObjetoRaiz);
                // ImpEngine reads RESPUESTA/IDPLANTILLADESTINO, RESPUESTA/GETDATA and
                // RESPUESTA/M3P from the result, so the root name must stay RESPUESTA.
                oPlantilla.GsNombreNodoRoot = "RESPUESTA";

                // Fills sNodoAvalidar by ref; it must run before the SelectNodes call, which uses
                // that value as an XPath under the template root.
                oPlantilla.getInfoPlanillaXTipoRecorrido(ref sNodoAvalidar);

                oPlantilla.GxDocPlantillaGenerada = new XmlDocument();
                oPlantilla.GxDocPlantillaGenerada.AppendChild(oPlantilla.GxDocPlantillaGenerada.CreateElement(oPlantilla.GsNombreNodoRoot));

                xNodeListPlantilla = xDocArchivoPlantilla.DocumentElement.SelectNodes(sNodoAvalidar);
                if (xNodeListPlantilla.Count > 0)
                {
                    // A top-level array runs the same template nodes once per element, all
                    // appended under the same RESPUESTA root, with the whole array passed as the
                    // second context.
                    if (jObjetoRaiz.Type == JTokenType.Array)
                    {
                        //SE EJECUTA CUANDO EL JOBJETO ES UN ARREGLO, TIPO [{}] (ESO INICIA CON CORCHETE UN JSON) SE ITERA RESPECTO AL INDICE DEL ARREGLO
                        foreach (JToken jobjAux in jObjetoRaiz)
                        {
                            // The node is passed by ref, so it is reset to the document element
                            // before each element is processed.
                            xDocPlantillaGenerada = oPlantilla.GxDocPlantillaGenerada.DocumentElement;
                            oPlantilla.PlantillaRecorreNodos(ref xNodeListPlantilla, ref xDocPlantillaGenerada, jobjAux, jObjetoRaiz);
                        }
                    }
                    else
                    {
                        xDocPlantillaGenerada = oPlantilla.GxDocPlantillaGenerada.DocumentElement;
                        oPlantilla.PlantillaRecorreNodos(ref xNodeListPlantilla, ref xDocPlantillaGenerada, jObjetoRaiz, jObjetoRaiz);
                    }
                    //El xml final se obtiene del document element de objeto plantilla
                    xRetorno = oPlantilla.GxDocPlantillaGenerada;
                }

                // If the XPath selects no template nodes, xRetorno stays null and this throw ends
                // in error "10".
                if (xRetorno == null)
                {
                    throw new Exception("No se puedo armar xmlImportado");
                }

            }
            catch (Exception e)
            {
                // The trace entry includes the position of the top stack frame; the returned error
                // carries only the message.
                int lineNumber = new StackTrace(e, true).GetFrame(0).GetFileLineNumber();
                string sErrorLine = "Linea: " + lineNumber.ToString() + " - Mensaje: " + e.Message;
                we7Trace.GetInstance.escribir(0, "ImpEngine - generaXmlImportado", "RTE Error: " + sErrorLine);
                xRetorno = oXmlError.GetXmlError("10", "RTE Error: " + e.Message);
            }
            return xRetorno;
        }
        
        /// <summary>
        /// Follows a dot-separated path from CONFIG/ObjetoRaiz, e.g. "data.items" gives
        /// dataJson["data"]["items"]. It stops at the first missing key and returns the deepest
        /// token found, so for {"data":{"x":1}} that path returns the "data" object.
        /// </summary>
        public JToken getObjetoRaiz(JToken dataJson, XmlDocument xDocArchivoPlantilla)
        {
            JToken jObjetoRaiz = dataJson;
            string[] arrRaiz = new string[] { };

            if (xDocArchivoPlantilla.DocumentElement.SelectSingleNode("CODREP/INFO/PROCESAMIENTO/CONFIG/ObjetoRaiz") != null)
            {
                arrRaiz = xDocArchivoPlantilla.DocumentElement.SelectSingleNode("CODREP/INFO/PROCESAMIENTO/CONFIG/ObjetoRaiz").InnerText.Trim().Split('.');
            }
            foreach (string NodoRaiz in arrRaiz)
            {
                if (jObjetoRaiz[NodoRaiz] != null)
                {
                    jObjetoRaiz = jObjetoRaiz[NodoRaiz];
                }
                else
                {
                    break;
                }
            }
            return jObjetoRaiz;
        }
    }
}
