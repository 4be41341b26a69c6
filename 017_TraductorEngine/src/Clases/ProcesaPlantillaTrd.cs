/*
 * Builds a new XML document by walking a template XML against a source XML document, then writes
 * the result to disk as XML, JSON or CSV. The constructor reads fixed settings from the template
 * and gets a connection string for database lookups. GeneraTraduccion creates the shared output
 * document gxDocGenerado and calls RecorrerPlantilla. RecorrerPlantilla sends CREARNODO nodes to
 * element creation and CICLO nodes to iteration, and both recurse back into it. Element values
 * come from getValorElemento, which chains FUNCION steps through EjecutarFuncion.
 * GeneraRespuestaFinal then serializes gxDocGenerado, so GeneraTraduccion must run before anything
 * reads that field.
 */
using System;
using System.IO;
using System.Xml;
using System.Xml.XPath;
using System.Xml.Xsl;
using System.Configuration;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;

namespace TraductorEngine.Clases
{
    class ProcesaPlantillaTrd
    {
        /// <summary>
        /// Template document kept for the instance's lifetime; DICCIONARIO lookups and the CSV
        /// XslPath setting are read from it again after construction.
        /// </summary>
        private readonly XmlDocument gxDocPlantilla;
        /// <summary>
        /// Output document being built. It is replaced on every GeneraTraduccion call and read by
        /// AdicionarNodo, NUMERACION and GeneraRespuestaFinal.
        /// </summary>
        private XmlDocument gxDocGenerado;
        /// <summary>
        /// Used in every output file name and to open the database connection.
        /// </summary>
        private readonly string gsIdLorrinix;
        private readonly string gsTipoArchivoOrigen;
        private readonly string gsTipoTraduccion;
        /// <summary>
        /// Upper-cased output type. "JSON" and "CSV" choose special serialization paths, and "JSON"
        /// also turns on the json namespace, the "null" placeholder and array marking. Any other
        /// value gives plain XML output.
        /// </summary>
        private readonly string gsTipoArchivoFinal;
        /// <summary>
        /// Prefix, timestamp and path are joined directly into output file names with no separator
        /// added, so PathProcesamiento must already end with one.
        /// </summary>
        private readonly string gsPrefijoGeneracion;
        private readonly string gsPathGeneracion;
        private readonly string gsFechaHoraProcesamiento;

        private WE8Persistencia.conectBD goConectBD;
        /// <summary>
        /// Connection string given to every GSQL instance created by the QUERY and QUERY2
        /// functions.
        /// </summary>
        private readonly string gsConexion;

        /// <summary>
        /// Namespace that Newtonsoft's XML-to-JSON converter recognizes. An attribute
        /// json:Array="true" in this namespace makes the element serialize as an array.
        /// </summary>
        const string gsNamespaceJson = "http://james.newtonking.com/projects/json";

        /// <summary>
        /// Builds the status documents (code "0" on success, "20" on failure) that are returned to
        /// the caller.
        /// </summary>
        private XmlError oXmlError = new XmlError();
        /// <summary>
        /// Each SelectSingleNode here has no null check, so a template missing any of these
        /// PARAMETROS or CONFIG nodes throws a NullReferenceException while the object is being
        /// constructed.
        /// </summary>
        public ProcesaPlantillaTrd(System.Xml.XmlDocument xDocArchivoPlantilla)
        {
            Trace.we7Trace.GetInstance.escribir(0, "TraEngine - ProcesaPlantillaTrd", "Entra, instancia clase");
            gxDocPlantilla = xDocArchivoPlantilla;
            gsIdLorrinix = xDocArchivoPlantilla.DocumentElement.SelectSingleNode("PARAMETROS/IdLorrinix").InnerText.Trim();
            gsTipoArchivoOrigen = xDocArchivoPlantilla.DocumentElement.SelectSingleNode("CODREP/INFO/TRADUCCION/CONFIG/TipoArchivoOrigen").InnerText.Trim().ToUpper();
            gsTipoTraduccion = xDocArchivoPlantilla.DocumentElement.SelectSingleNode("CODREP/INFO/TRADUCCION/CONFIG/TipoTraduccion").InnerText.Trim().ToUpper();
            gsTipoArchivoFinal = xDocArchivoPlantilla.DocumentElement.SelectSingleNode("CODREP/INFO/TRADUCCION/CONFIG/TipoArchivoFinal").InnerText.Trim().ToUpper();
            gsPrefijoGeneracion = xDocArchivoPlantilla.DocumentElement.SelectSingleNode("PARAMETROS/PrefijoArchivo").InnerText.Trim().ToUpper();
            gsPathGeneracion = xDocArchivoPlantilla.DocumentElement.SelectSingleNode("PARAMETROS/PathProcesamiento").InnerText.Trim();
            gsFechaHoraProcesamiento = xDocArchivoPlantilla.DocumentElement.SelectSingleNode("PARAMETROS/FechaHoraProcesamiento").InnerText.Trim();            
            goConectBD = new WE8Persistencia.conectBD(gsIdLorrinix);            
            gsConexion = goConectBD.getEmpresaBDat();
            Trace.we7Trace.GetInstance.escribir(0, "TraEngine - ProcesaPlantillaTrd", "Sale OK");
        }

        public System.Xml.XmlDocument GeneraTraduccion(System.Xml.XmlDocument xDocDatosOrigen,ref string sArchivoRespuesta, Newtonsoft.Json.Linq.JObject json = null)        
        {
            System.Xml.XmlDocument TrdEngineResponse = new System.Xml.XmlDocument();
            System.Xml.XmlNodeList xPltNodeNodosPlantilla;
            System.Xml.XmlNode xRootGenerado, xNodeOrigenEnProceso;
            System.Xml.XmlAttribute NsXmlOrigen;

            string sArchivoCompletoProcesado = string.Empty;
            
            try
            {
                Trace.we7Trace.GetInstance.escribir(0, "TraEngine - GeneraTraduccion", "Entra");
                gxDocGenerado = new System.Xml.XmlDocument();
                // Every template result is appended under this RESPUESTA root. The JSON serializer
                // later omits the root, so its children become the top-level JSON properties.
                gxDocGenerado.AppendChild(gxDocGenerado.CreateElement("RESPUESTA"));
                xRootGenerado = gxDocGenerado.DocumentElement;

                // Declares the json prefix on the root once. The json:Array attributes added later
                // by AdicionarNodo then share this declaration and are recognized by the
                // serializer.
                if (gsTipoArchivoFinal.Equals("JSON"))
                {
                    NsXmlOrigen = gxDocGenerado.CreateAttribute("xmlns", "json", "http://www.w3.org/2000/xmlns/");
                    NsXmlOrigen.InnerText = gsNamespaceJson;
                    gxDocGenerado.DocumentElement.Attributes.Append(NsXmlOrigen);
                }                

                xNodeOrigenEnProceso = xDocDatosOrigen.DocumentElement;
                // Only direct children of PLANTILLA are walked. The DICCIONARIO tables stored
                // there are passed over, because RecorrerPlantilla acts only on CREARNODO and
                // CICLO.
                xPltNodeNodosPlantilla = gxDocPlantilla.DocumentElement.SelectNodes("CODREP/INFO/TRADUCCION/PLANTILLA/*");
                // Walking starts with the source document element as the context, so relative
                // PATHXML expressions at the top level resolve from the source root.
                RecorrerPlantilla(xPltNodeNodosPlantilla, xRootGenerado, xDocDatosOrigen, xNodeOrigenEnProceso,json);
                // Runs only after the whole tree is built, because it saves and serializes
                // gxDocGenerado as it stands at that moment.
                GeneraRespuestaFinal(ref sArchivoRespuesta,ref TrdEngineResponse);

                Trace.we7Trace.GetInstance.escribir(0, "TraEngine - GeneraTraduccion", "Sale OK");
            }
            catch (Exception e)
            {
                Trace.we7Trace.GetInstance.escribir(0, "TraEngine - GeneraTraduccion", "RTE Error: " + e.Message);
                TrdEngineResponse = oXmlError.GetXmlError("20", "RTE Error: " + e.Message);
            }
            return TrdEngineResponse;
        }

        /// <summary>
        /// Always saves the raw generated XML as a "_TraduccionBase_" file first, then writes a
        /// "_TraduccionOK_" file in the chosen format. The final file path is recorded in the
        /// returned status document.
        /// </summary>
        private void GeneraRespuestaFinal(ref string sArchivoRespuesta, ref System.Xml.XmlDocument xDocRespTrdEngine)
        {
            System.Xml.XmlNode xRootXmlRespuesta;
            string sPathArchivo;
            string sArchivoCompletoProcesado = string.Empty;
            System.IO.StreamWriter archivo;

            try
            {
                Trace.we7Trace.GetInstance.escribir(0, "TraEngine - GeneraRespuestaFinal", "Entra");
                sArchivoRespuesta = string.Empty;

                // Example with path "out/", timestamp "T1", prefix "FAC" and id "7": the result is
                // "out/T1_TraduccionBase_FAC_7.xml".
                sPathArchivo = gsPathGeneracion + gsFechaHoraProcesamiento + "_TraduccionBase_" + gsPrefijoGeneracion + "_" + gsIdLorrinix + ".xml";
                gxDocGenerado.Save(sPathArchivo);
                
                switch (gsTipoArchivoFinal)
                {
                    case "JSON":                        
                        sPathArchivo = gsPathGeneracion + gsFechaHoraProcesamiento + "_TraduccionOK_" + gsPrefijoGeneracion + "_" + gsIdLorrinix + ".json";                                                

                        // The third argument omits the root object, so RESPUESTA does not appear
                        // in the JSON. Text nodes come out as JSON strings, and elements carrying
                        // json:Array become arrays even when there is only one.
                        sArchivoRespuesta = Newtonsoft.Json.JsonConvert.SerializeXmlNode(gxDocGenerado, Newtonsoft.Json.Formatting.Indented, true);
                        // These replacements turn quoted "null", "true" and "false" into JSON
                        // literals. This covers the "null" placeholder set by getValorElemento,
                        // and also any source value whose text is exactly one of these words.
                        sArchivoRespuesta = sArchivoRespuesta.Replace("\"null\"", "null");
                        sArchivoRespuesta = sArchivoRespuesta.Replace("\"true\"", "true");
                        sArchivoRespuesta = sArchivoRespuesta.Replace("\"false\"", "false");

                        archivo = System.IO.File.CreateText(sPathArchivo);
                        archivo.WriteLine(sArchivoRespuesta);
                        archivo.Close();
                        break;

                    case "CSV":
                        // For CSV, the generated XML is passed through the stylesheet named in
                        // CONFIG/XslPath, and the transform's text output becomes the response.
                        XPathDocument xpddocument = new XPathDocument(new XmlNodeReader(gxDocGenerado));
                        // A template with CSV output but no XslPath fails here. The exception is
                        // wrapped by the catch below and ends as error code "20".
                        if (gxDocPlantilla.DocumentElement.SelectSingleNode("CODREP/INFO/TRADUCCION/CONFIG/XslPath") == null)
                        {
                            Trace.we7Trace.GetInstance.escribir(1, "TraEngine - GeneraRespuestaFinal", "Parametro ../CONFIG/XslPath NO encontrado en la plantilla");
                            throw new Exception("ERROR GeneraRespuestaFinal(): Parametro ../CONFIG/XslPath NO encontrado en la plantilla");
                        }
                        string sXslPath = gxDocPlantilla.DocumentElement.SelectSingleNode("CODREP/INFO/TRADUCCION/CONFIG/XslPath").InnerText.Trim();
                        // A path starting with "PathBase" has that word replaced by the pathBase
                        // application setting. Replace acts on every occurrence in the string, not
                        // only the leading one.
                        if (sXslPath.StartsWith("PathBase"))
                            sXslPath = sXslPath.Replace("PathBase", ConfigurationManager.AppSettings["pathBase"].ToString());
                        XslCompiledTransform xslConvierte = new XslCompiledTransform();
                        xslConvierte.Load(sXslPath);
                        StringWriter resultado = new StringWriter();
                        xslConvierte.Transform(xpddocument, null, resultado);
                        sArchivoRespuesta = resultado.ToString();

                        sPathArchivo = gsPathGeneracion + gsFechaHoraProcesamiento + "_TraduccionOK_" + gsPrefijoGeneracion + "_" + gsIdLorrinix + ".csv";
                        archivo = System.IO.File.CreateText(sPathArchivo);
                        archivo.WriteLine(sArchivoRespuesta);
                        archivo.Close();
                        break;

                    // Any other output type, including XML, saves a second copy of the generated
                    // document and returns its markup.
                    default:
                        sPathArchivo = gsPathGeneracion + gsFechaHoraProcesamiento + "_TraduccionOK_" + gsPrefijoGeneracion + "_" + gsIdLorrinix + ".xml";
                        gxDocGenerado.Save(sPathArchivo);                        
                        sArchivoRespuesta = gxDocGenerado.OuterXml;
                        break;
                }

                // Success status with code "0", plus FORMATOSALIDA and PATHSALIDA elements so the
                // caller can find the written file.
                xDocRespTrdEngine = oXmlError.GetXmlError("0", "OK");
                xRootXmlRespuesta = xDocRespTrdEngine.DocumentElement.AppendChild(xDocRespTrdEngine.CreateElement("FORMATOSALIDA"));
                xRootXmlRespuesta.InnerText = gsTipoArchivoFinal;
                xRootXmlRespuesta = xDocRespTrdEngine.DocumentElement.AppendChild(xDocRespTrdEngine.CreateElement("PATHSALIDA"));
                xRootXmlRespuesta.InnerText = sPathArchivo;

                Trace.we7Trace.GetInstance.escribir(0, "TraEngine - GeneraRespuestaFinal", "Sale OK");
            }
            catch (Exception e)
            {
                Trace.we7Trace.GetInstance.escribir(0, "TraEngine - GeneraRespuestaFinal", "RTE Error: " + e.Message);
                // Each helper wraps the message with its own name as it rethrows, so a deep
                // failure reaches GeneraTraduccion with nested "RTE ERROR funcion ..." prefixes.
                throw new Exception("RTE ERROR funcion GeneraRespuestaFinal(): " + e.Message);
            }
        }

        /// <summary>
        /// Dispatches each template node by upper-cased name. Child nodes such as CONDICION,
        /// FUNCION and DICCIONARIO fall through the switch and are ignored here, because their
        /// owning CREARNODO reads them directly.
        /// </summary>
        private void RecorrerPlantilla(System.Xml.XmlNodeList xPtlNodeListNodosAProcesar, System.Xml.XmlNode xNodePadreActual, System.Xml.XmlDocument xDocDatosOrigen, System.Xml.XmlNode xNodeOrigenEnProceso, Newtonsoft.Json.Linq.JObject json = null)
        {
            System.Xml.XmlNode xPtlNodoCrearNodo;

            try
            {
                foreach (System.Xml.XmlNode xPtlNodoProcesar in xPtlNodeListNodosAProcesar)
                {
                    // The shallow clone is used only to trace the node's own tag and attributes
                    // without its subtree.
                    xPtlNodoCrearNodo = xPtlNodoProcesar.CloneNode(false);
                    Trace.we7Trace.GetInstance.escribir(1, "TraEngine - RecorrerPlantilla", "xPtlNodeAProcesar = " + xPtlNodoCrearNodo.OuterXml);

                    switch (xPtlNodoProcesar.Name.ToUpper())
                    {
                        case "CREARNODO":
                            ProcesaPlantillaCREARNODO(xPtlNodoProcesar, xNodePadreActual, xDocDatosOrigen, xNodeOrigenEnProceso,json);
                            break;
                        case "CICLO":
                            // The json object is not passed on here, so template nodes reached
                            // inside a CICLO see a null JSON source.
                            ProcesaPlantillaCICLO(xPtlNodoProcesar, xNodePadreActual, xDocDatosOrigen, xNodeOrigenEnProceso);
                            break;
                    }
                }
            }
            catch (Exception e)
            {
                Trace.we7Trace.GetInstance.escribir(0, "TraEngine - RecorrerPlantilla", "RTE Error: " + e.Message);
                throw new Exception("RTE ERROR funcion RecorrerPlantilla(): " + e.Message);
            }            
        }

        /// <summary>
        /// Any CONDICION children are checked first. If one fails, neither this element nor its
        /// subtree is created. With a SPLIT attribute, the element is instead created once per
        /// piece of a delimited source value.
        /// </summary>
        private void ProcesaPlantillaCREARNODO(System.Xml.XmlNode xPtlNodoCrearNodo, System.Xml.XmlNode xNodePadreActual, System.Xml.XmlDocument xDocDatosOrigen, System.Xml.XmlNode xNodeOrigenEnProceso, Newtonsoft.Json.Linq.JObject json = null)
        {
            System.Xml.XmlNodeList xPltNodeListCondiciones;
            string sPathBase="";
            
            try
            {
                xPltNodeListCondiciones = xPtlNodoCrearNodo.SelectNodes("CONDICION");
                if (xPltNodeListCondiciones.Count > 0)
                {
                    // The conditions are evaluated against the current source context node, which
                    // inside a CICLO is the item being iterated.
                    if (!ValidarCondiciones(xDocDatosOrigen, xNodeOrigenEnProceso, ref xPltNodeListCondiciones))
                        return;
                }
                /* Valida si el hijo esta split*/
                // propiedad SPLIT
                if (xPtlNodoCrearNodo.Attributes.GetNamedItem("SPLIT") != null)
                {
                    // SPLIT needs a nested CREARNODO carrying PATHXML. Without that child,
                    // SelectSingleNode returns null and the Attributes access throws. If the child
                    // has no PATHXML, or its path matches nothing, no element is created at all.
                    if (xPtlNodoCrearNodo.SelectSingleNode("CREARNODO").Attributes["PATHXML"] != null)
                    {
                        sPathBase = xPtlNodoCrearNodo.SelectSingleNode("CREARNODO").Attributes["PATHXML"].InnerText.Trim();
                        if (xNodeOrigenEnProceso.SelectSingleNode(sPathBase) != null)
                        {
                            string[] elementos;
                            // Only the first character of the SPLIT attribute is used as the
                            // delimiter.
                            char splitC = xPtlNodoCrearNodo.Attributes.GetNamedItem("SPLIT").InnerText.ToCharArray()[0];
                            elementos = xNodeOrigenEnProceso.SelectSingleNode(sPathBase).InnerText.Trim().Split(splitC);

                            // A FIJO attribute is written onto the nested template node itself and
                            // overwritten with each piece. getValorElemento gives FIJO priority
                            // over PATHXML, so the child takes the piece as its value. For
                            // example, SPLIT="," with source text "A,B,C" creates the parent
                            // element three times, each holding one child valued A, B and then C.
                            XmlAttribute xAtributo = xPtlNodoCrearNodo.OwnerDocument.CreateAttribute("FIJO");
                            xAtributo.Value = "A";
                            xPtlNodoCrearNodo.SelectSingleNode("CREARNODO").Attributes.SetNamedItem(xAtributo);
                            foreach (var item in elementos)
                            {
                                xPtlNodoCrearNodo.SelectSingleNode("CREARNODO").Attributes["FIJO"].InnerText = item;
                                finProcesaPlantillaCREARNODO(xPtlNodoCrearNodo, xNodePadreActual, xDocDatosOrigen, xNodeOrigenEnProceso,json);

                            } 
                        }
                    }
                }
                else
                {
                    finProcesaPlantillaCREARNODO(xPtlNodoCrearNodo, xNodePadreActual, xDocDatosOrigen, xNodeOrigenEnProceso,json);
                }

            }
            catch (Exception e)
            {
                Trace.we7Trace.GetInstance.escribir(0, "TraEngine - ProcesaPlantillaCREARNODO", "RTE Error: " + e.Message);
                throw new Exception("RTE ERROR funcion ProcesaPlantillaCREARNODO(): " + e.Message);
            }
        }

        /// <summary>
        /// Builds one output element: it computes the value, applies VALORUNICO, appends the
        /// element and then recurses into the template children under it. The source context stays
        /// the same for those children.
        /// </summary>
        private void finProcesaPlantillaCREARNODO(System.Xml.XmlNode xPtlNodoCrearNodo, System.Xml.XmlNode xNodePadreActual, System.Xml.XmlDocument xDocDatosOrigen, System.Xml.XmlNode xNodeOrigenEnProceso, Newtonsoft.Json.Linq.JObject json = null)
        {
            string sNombreElemento;
            string sValorElemento = getValorElemento(xPtlNodoCrearNodo, xNodePadreActual, xDocDatosOrigen, xNodeOrigenEnProceso,json);
            // A null value arises only from DICCIONARIO with its second parameter "TRUE" and an
            // unmatched code. It drops the element and its whole subtree.
            if (sValorElemento == null)
            {
                return;
            }
            // NOMBREELEMENTO is required; without it this line throws.
            sNombreElemento = xPtlNodoCrearNodo.Attributes.GetNamedItem("NOMBREELEMENTO").InnerText.Trim();
            #region ValorUnico
            if (xPtlNodoCrearNodo.Attributes["VALORUNICO"] != null)
            {
                if (xPtlNodoCrearNodo.Attributes["VALORUNICO"].InnerText.Trim().ToUpper().Equals("TRUE"))
                {
                    // With VALORUNICO="TRUE", the element is skipped when the parent already has a
                    // child of the same name whose text equals this value. For example, a second
                    // "<ID>5</ID>" under the same parent is not added.
                    if (xNodePadreActual.SelectSingleNode(sNombreElemento + "[.='" + sValorElemento + "']") != null)
                        return;
                }
            }
            #endregion
            System.Xml.XmlNode xPrdNodoNuevo = AdicionarNodo(sNombreElemento, sValorElemento, ref xNodePadreActual, xPtlNodoCrearNodo);

            System.Xml.XmlNodeList xPltNodeList;
            xPltNodeList = xPtlNodoCrearNodo.SelectNodes("*");
            if (xPltNodeList.Count > 0)
            {
                // CONDICION and FUNCION children are in this list too, but RecorrerPlantilla
                // ignores them, so only nested CREARNODO and CICLO nodes produce output.
                RecorrerPlantilla(xPltNodeList, xPrdNodoNuevo, xDocDatosOrigen, xNodeOrigenEnProceso,json);
            }




        }

        /// <summary>
        /// Runs the CICLO's children once for each source node matched by PATHXML, relative to the
        /// current context. Each match becomes the new context, and output goes straight into the
        /// same parent with no wrapper element. No matches means no output, and PATHXML is read
        /// only when the CICLO has children.
        /// </summary>
        private void ProcesaPlantillaCICLO(System.Xml.XmlNode xPtlNodoCiclo, System.Xml.XmlNode xNodePadreActual, System.Xml.XmlDocument xDocDatosOrigen, System.Xml.XmlNode xNodeOrigenEnProceso)
        {
            try
            {
                System.Xml.XmlNodeList xPltNodeListNodosCiclo, xNodeListIteradoresFille;
                string sPathBase = string.Empty;

                xPltNodeListNodosCiclo = xPtlNodoCiclo.SelectNodes("*");
                if (xPltNodeListNodosCiclo.Count > 0)
                {
                    sPathBase = xPtlNodoCiclo.Attributes["PATHXML"].InnerText.Trim();

                    xNodeListIteradoresFille = xNodeOrigenEnProceso.SelectNodes(sPathBase);

                    foreach (System.Xml.XmlNode xNodeOrigenNext in xNodeListIteradoresFille)
                        RecorrerPlantilla(xPltNodeListNodosCiclo, xNodePadreActual, xDocDatosOrigen, xNodeOrigenNext);
                }
            }
            catch (Exception e)
            {
                Trace.we7Trace.GetInstance.escribir(0, "TraEngine - ProcesaPlantillaCICLO", "RTE Error: " + e.Message);
                throw new Exception("RTE ERROR funcion ProcesaPlantillaCICLO(): " + e.Message);
            }
        }

        /// <summary>
        /// Returns true only if every condition passes, so the conditions are joined with AND. An
        /// unknown TIPO counts as passing. Each CONDICION needs PATHXML, TIPO and VALOR, and it
        /// also needs NULLABLE when the source text is empty.
        /// </summary>
        private bool ValidarCondiciones(System.Xml.XmlDocument xDocDatosOrigen, System.Xml.XmlNode xNodeOrigenEnProceso, ref System.Xml.XmlNodeList xPltNodeListCondiciones)
        {
            string sPathBase = string.Empty;            
            string sValorElemento = string.Empty;

            try
            {
                string sCondicion;
                double nValor;
                double dValor;

                foreach (System.Xml.XmlNode xNodeCondicion in xPltNodeListCondiciones)
                {
                    sValorElemento = string.Empty;
                    sPathBase = xNodeCondicion.Attributes["PATHXML"].InnerText.Trim();

                    // A path that matches nothing in the source fails the condition rather than
                    // being treated as empty.
                    if (xNodeOrigenEnProceso.SelectSingleNode(sPathBase) == null)
                    {
                        Trace.we7Trace.GetInstance.escribir(1, "TraEngine - ValidarCondiciones", "No se encontro PathXml para validar condicion | " + xNodeCondicion.OuterXml);
                        return false;
                    }
                    // This emptiness test uses the untrimmed text, so whitespace-only text passes
                    // here. It becomes empty at the trim below and then fails any numeric
                    // comparison.
                    if (xNodeOrigenEnProceso.SelectSingleNode(sPathBase).InnerText == "")
                    {
                        string Valor = xNodeCondicion.Attributes["NULLABLE"].InnerText.Trim();
                        if (Valor == "FALSE")
                        {
                            Trace.we7Trace.GetInstance.escribir(1, "TraEngine - ValidarCondiciones", "La etiqueta esta vacia | " + xNodeCondicion.OuterXml);
                            return false;
                        }
                    }
                    sValorElemento = xNodeOrigenEnProceso.SelectSingleNode(sPathBase).InnerText.Trim();

                    sCondicion = xNodeCondicion.Attributes["TIPO"].InnerText.Trim();
                    string sValor = xNodeCondicion.Attributes["VALOR"].InnerText.Trim();

                    // An empty value fails every numeric comparison even when NULLABLE allows it.
                    // Only CADENAIGUAL and CADENADIFERENTE can pass with an empty value.
                    if ((sCondicion == "MAYORQUE" || sCondicion == "MAYORIGUALQUE" || sCondicion == "MENORQUE" || sCondicion == "MENORIGUALQUE" || sCondicion == "IGUAL" || sCondicion == "DIFERENTE") && sValorElemento.Equals(string.Empty) )
                        return false;

                    switch (sCondicion)
                    {
                        case "MAYORQUE": // >
                            // Both sides must parse as doubles under the current culture, or the
                            // condition fails. For example, value "15" with VALOR "10" passes
                            // MAYORQUE, while "abc" fails it.
                            if (Double.TryParse(sValorElemento, out dValor) && Double.TryParse(sValor, out nValor))
                            {
                                if (dValor <= nValor)
                                    return false;
                            }
                            else
                            {
                                return false;
                            }
                            break;
                        case "MAYORIGUALQUE": // >=
                            if (Double.TryParse(sValorElemento, out dValor) && Double.TryParse(sValor, out nValor))
                            {
                                if (dValor < nValor)
                                    return false;
                            }
                            else
                            {
                                return false;
                            }
                            break;
                        case "MENORQUE": // <
                            if (Double.TryParse(sValorElemento, out dValor) && Double.TryParse(sValor, out nValor))
                            {
                                if (dValor >= nValor)
                                    return false;
                            }
                            else
                            {
                                return false;
                            }
                            break;
                        case "MENORIGUALQUE": // <=
                            if (Double.TryParse(sValorElemento, out dValor) && Double.TryParse(sValor, out nValor))
                            {
                                if (dValor > nValor)
                                    return false;
                            }
                            else
                            {
                                return false;
                            }
                            break;
                        case "IGUAL": // ==
                            if (Double.TryParse(sValorElemento, out dValor) && Double.TryParse(sValor, out nValor))
                            {
                                if (dValor != nValor)
                                    return false;
                            }
                            else
                            {
                                return false;
                            }
                            break;
                        case "DIFERENTE": // !=
                            if (Double.TryParse(sValorElemento, out dValor) && Double.TryParse(sValor, out nValor))
                            {
                                if (dValor == nValor)
                                    return false;
                            }
                            else
                            {
                                return false;
                            }
                            break;
                        // String comparisons are exact and case-sensitive, done after trimming the
                        // source value and VALOR.
                        case "CADENAIGUAL": // Compara cadena. ==
                            if (!sValorElemento.Equals(sValor))
                                return false;
                            break;
                        case "CADENADIFERENTE": // Compara cadena. !=
                            if (sValorElemento.Equals(sValor))
                                return false;
                            break;
                    }

                }
                return true;
            }

            catch (Exception e)
            {
                Trace.we7Trace.GetInstance.escribir(0, "TraEngine - ValidarCondiciones", "RTE Error: " + e.Message);
                throw new Exception("RTE ERROR funcion ValidarCondiciones(): " + e.Message);
            }
        }

        /// <summary>
        /// Starts from PATHXML or FIJO, then pipes the value through each FUNCION child in document
        /// order, so each function receives the previous result. The result can be an empty string,
        /// the text "null", "0", or null; a null result tells the caller to skip the element.
        /// </summary>
        private string getValorElemento(System.Xml.XmlNode  xPtlNodoCrearNodo, System.Xml.XmlNode xNodePadreActual, System.Xml.XmlDocument xDocDatosOrigen, System.Xml.XmlNode xNodeOrigenEnProceso, Newtonsoft.Json.Linq.JObject jToken)
        {
            System.Xml.XmlNodeList xPltNodeListFunciones;
            string sValorElemento = string.Empty;
            string sFuncion;
            string sPathXml=string.Empty;
            string sElementoFijo= string.Empty;
            string[] sParam = new string[10];

            try
            {
                if (xPtlNodoCrearNodo.Attributes["PATHXML"] != null)
                    sPathXml = xPtlNodoCrearNodo.Attributes["PATHXML"].InnerText.Trim();
                if (xPtlNodoCrearNodo.Attributes["FIJO"] != null)
                    sElementoFijo = xPtlNodoCrearNodo.Attributes["FIJO"].InnerText.Trim();
                if (!sPathXml.Equals(string.Empty) )
                {
                    // A "ROOT/" prefix (any case) drops its first five characters and evaluates
                    // the rest from the source document element rather than the current CICLO
                    // context. A path that matches nothing leaves the value empty.
                    if (sPathXml.ToUpper().StartsWith("ROOT/"))
                    {
                        sPathXml = sPathXml.Substring(5);
                        if (xDocDatosOrigen.DocumentElement.SelectSingleNode(sPathXml) != null)
                            sValorElemento = xDocDatosOrigen.DocumentElement.SelectSingleNode(sPathXml).InnerText.Trim();
                    }
                    else
                    {
                        if (xNodeOrigenEnProceso.SelectSingleNode(sPathXml) != null)
                            sValorElemento = xNodeOrigenEnProceso.SelectSingleNode(sPathXml).InnerText.Trim();
                    }
                }
                // A non-empty FIJO overrides whatever PATHXML produced.
                if (!sElementoFijo.Equals(string.Empty))
                    sValorElemento = sElementoFijo;

                if (xPtlNodoCrearNodo.Attributes["PATHXML"] != null || xPtlNodoCrearNodo.Attributes["FIJO"] != null)
                {
                    // For JSON output, an empty value from a path or fixed value becomes the text
                    // "null", which GeneraRespuestaFinal later turns into a JSON null literal.
                    if (sValorElemento.Equals(string.Empty) && gsTipoArchivoFinal == "JSON")
                        sValorElemento = "null";
                }

                xPltNodeListFunciones = xPtlNodoCrearNodo.SelectNodes("FUNCION");
                foreach (System.Xml.XmlNode xPltNodeFuncion in xPltNodeListFunciones)
                {
                    sFuncion = xPltNodeFuncion.Attributes["NOMBRE"].InnerText.Trim();

                    // Se inicializa array limpio
                    int iCount = 0;
                    // Parameters are the attributes whose names contain "PARAM", in attribute
                    // order. The array is sized to their count, or to 2 when there are none, so
                    // functions that read index 0 or 1 get null instead of an index error.
                    foreach (XmlAttribute atrparam in xPltNodeFuncion.Attributes)
                    {
                        if (atrparam.Name.Contains("PARAM"))
                            iCount++;
                    }
                    if (iCount > 0)
                        sParam = new string[iCount];
                    else
                        sParam = new string[2];

                    //se reinicia variable para que se llene en el siguiente foreach
                    iCount = 0;

                    foreach (XmlAttribute atrparam in xPltNodeFuncion.Attributes)
                    {
                        if (atrparam.Name.Contains("PARAM"))
                        {
                            if (atrparam.Name.Contains("JPARAM"))
                            {
                                // A JPARAM value keeps its first character as a literal and reads
                                // the rest as a JSON path. For example, "=a.b" gives "=" followed
                                // by the token at a.b. A null json object or a missing token
                                // throws here.
                                sParam[iCount] = atrparam.Value.Substring(0,1) + jToken.SelectToken(atrparam.Value.Substring(1)).ToString();
                            }
                            else if (atrparam.Name.Contains("QPARAM"))
                            {
                                // A QPARAM runs a QUERY immediately and uses the looked-up value
                                // as the parameter.
                                string[] querys = new string[] { atrparam.Value };
                                sParam[iCount] = EjecutarFuncion("QUERY", querys, sValorElemento, xPtlNodoCrearNodo, xPltNodeFuncion, xDocDatosOrigen,
                                                                    xNodeOrigenEnProceso, ref xNodePadreActual, iCount,jToken);
                            }
                            else
                            {
                                sParam[iCount] = atrparam.InnerText;
                            }

                            iCount++;
                        }
                    }

                    // After the parameter loop, iCount equals the number of PARAM attributes.
                    // DATENOW uses that count to decide whether an offset was given.
                    sValorElemento = EjecutarFuncion(sFuncion, sParam, sValorElemento, xPtlNodoCrearNodo, xPltNodeFuncion, xDocDatosOrigen, xNodeOrigenEnProceso, ref xNodePadreActual, iCount,jToken);
                }

                // Any TIPODATO attribute, whatever its value, turns an empty result into "0". A
                // null or "null" result is left as it is.
                if (xPtlNodoCrearNodo.Attributes["TIPODATO"] != null)
                {
                    if (sValorElemento == "")
                        sValorElemento = "0";
                }

                return sValorElemento;

            }
            catch (Exception e)
            {
                Trace.we7Trace.GetInstance.escribir(0, "TraEngine - getValorElementoTxt", "RTE Error: " + e.Message);
                throw new Exception("RTE ERROR funcion getValorElementoTxt(): " + e.Message);
            }
        }

        /// <summary>
        /// Transforms sValorElemento according to sNombreFuncion. An unrecognized name returns the
        /// value unchanged. Any exception, such as a bad index or failed parse, is wrapped and
        /// rethrown.
        /// </summary>
        private string EjecutarFuncion(string sNombreFuncion, string[] sParametros, string sValorElemento, System.Xml.XmlNode xPtlNodoCrearNodo, System.Xml.XmlNode xPltNodeFuncion, System.Xml.XmlDocument xDocDatosOrigen, System.Xml.XmlNode xNodeOrigenEnProceso, ref System.Xml.XmlNode xNodePadreActual, int iContAtr, Newtonsoft.Json.Linq.JObject jToken = null)
        {
            System.Xml.XmlNode xNodoPltTraduccionBuscado;
            string sXPathXml = string.Empty;
            int nParam;
            double nvalor1, nvalor2;
            DateTime Now;
            XmlDocument responseXml;
            string messageOut = "";
            long nError = 0;
            string queryComplete, query;
            string tablaDatobuscado = "";
            string DatoBuscado = "";
            string[] values;
            int sum = 0;

            try
            {               
                switch (sNombreFuncion)
                {
                    case "DICCIONARIO":
                        // Looks up DIC with ID equal to the first parameter, then the DATO inside
                        // it whose CODIGO equals the upper-cased value. DICCIONARIO must sit under
                        // PLANTILLA, and CODIGO entries must be upper-case to match.
                        string sNodePlantillaBuscado = "CODREP/INFO/TRADUCCION/PLANTILLA/DICCIONARIO/DIC[@ID='" + sParametros[0]
                                                    + "']/DATO[@CODIGO='" + sValorElemento.ToUpper() + "']";
                        xNodoPltTraduccionBuscado = gxDocPlantilla.DocumentElement.SelectSingleNode(sNodePlantillaBuscado);

                        if (xNodoPltTraduccionBuscado != null)
                        {
                            sValorElemento = xNodoPltTraduccionBuscado.Attributes["VALOR"].InnerText.Trim();
                        }
                        else
                        {
                            // An unmatched code normally keeps the original value. With second
                            // parameter "TRUE" it returns null, which removes the element.
                            if (sParametros.Length > 1 && sParametros[1] == "TRUE")
                            {
                                sValorElemento = null;
                            }
                        }
                        break;

                    case "SPLIT":
                        // The first parameter must be one character and the second a zero-based
                        // index. For example, "A-B-C" with "-" and "1" gives "B"; an index beyond
                        // the pieces throws.
                        sValorElemento = sValorElemento.Split(char.Parse(sParametros[0]))[int.Parse(sParametros[1])];
                        break;

                    case "REPLACE":
                        sValorElemento = sValorElemento.Replace(sParametros[0], sParametros[1]);
                        break;

                    case "DIV":
                        // Divides the value by the first parameter; if either side fails to parse,
                        // the result is "-1". Division by zero does not throw with doubles and
                        // yields infinity or NaN text.
                        if (Double.TryParse(sValorElemento, out nvalor1) && Double.TryParse(sParametros[0], out nvalor2))
                        {
                            sValorElemento = (nvalor1 / nvalor2).ToString();
                        }
                        else
                        {
                            sValorElemento = "-1";
                        }
                        break;

                    case "CONCAT":
                        // Ignores the incoming value and joins the parameters in order. "ROOT/"
                        // reads from the source root, "FIJO/" adds the literal text, and anything
                        // else is an XPath relative to the context. For example, "FIJO/ID-" plus a
                        // node "codigo" holding "42" gives "ID-42". Missing nodes add nothing.
                        sValorElemento = string.Empty;
                        foreach (var item in sParametros)
                        {
                            if (item == null || item.Equals(string.Empty))
                                continue;

                            if( item.ToUpper().StartsWith("ROOT/"))
                            {
                                sXPathXml = item.Substring(5);
                                if (xDocDatosOrigen.DocumentElement.SelectSingleNode(sXPathXml) != null)
                                    sValorElemento += xDocDatosOrigen.DocumentElement.SelectSingleNode(sXPathXml).InnerText.Trim();
                            }
                            else if( item.ToUpper().StartsWith("FIJO/"))
                            {
                                sValorElemento += item.Substring(5);
                            }
                            else
                            {
                                if (xNodeOrigenEnProceso.SelectSingleNode(item) != null)
                                    sValorElemento += xNodeOrigenEnProceso.SelectSingleNode(item).InnerText.Trim();
                            }

                        }

                        break;

                    case "NUMERACION":
                        // Result is the start value plus the number of nodes already in the output
                        // that match the second parameter's XPath. The element being valued is
                        // appended only afterwards, so it is not counted. For example, start 1
                        // with two matches gives "3".
                        sum = int.Parse(sParametros[0]);

                        if (!gxDocGenerado.DocumentElement.SelectNodes(sParametros[1]).Count.Equals(0))
                            sum += gxDocGenerado.DocumentElement.SelectNodes(sParametros[1]).Count;

                        sValorElemento = sum.ToString();

                        break;

                    case "DATENOW":
                        Now = DateTime.Now;
                        // An offset applies only when there are exactly two PARAM attributes and
                        // the second is an integer. Unit "D", "M" or "Y" adds days, months or
                        // years; any other unit leaves the current time unchanged.
                        if (iContAtr == 2 && Int32.TryParse( sParametros[1], out nParam))
                        {
                            switch (sParametros[0].ToUpper())
                            {
                                case "D":
                                    Now = Now.AddDays(nParam);
                                    break;

                                case "M":
                                    Now = Now.AddMonths(nParam);
                                    break;

                                case "Y":
                                    Now = Now.AddYears(nParam);
                                    break;
                            }
                        }

                        // Si el nodo traducido contiene un atributo Formato, se le asigna a la fecha y se setea en valor elemento                        
                        if (xPltNodeFuncion.Attributes["FORMATO"] != null)
                        {
                            sValorElemento = Now.ToString(xPltNodeFuncion.Attributes["FORMATO"].InnerText.Trim());
                        }
                        else
                        {
                            // se setea la fecha normal. Es un caso por si en un futuro, se quiera setear una fecha por default
                            sValorElemento = Now.ToString("yyyy-MM-dd");
                        }
                        break;
                    case "QUERY":
                        
                        WE8Persistencia.GSQL goSQL = new WE8Persistencia.GSQL(gsConexion);
                               
                        // The parameter is split on '/': entry 0 is the table, entry 1 the column
                        // to return, entry 2 the first WHERE condition, and any further entries
                        // are ANDed conditions. Fewer than three entries throws an index error.
                        string[] querys = sParametros[0].Split('/');
                        query = "SELECT * From " + querys[0] + " WHERE ";
                        // For a first condition such as "ID='@JPATH:a.b'", the text before '@' is
                        // kept, and the path after ':' minus its last character is read from the
                        // json object. The closing quote is added here, giving "ID='value'".
                        // Single quotes in the value are doubled.
                        if (querys[2].Contains("@JPATH"))
                        {
                            query +=  querys[2].Split('@')[0] 
                                    + jToken.SelectToken(querys[2].Split(':')[1].Substring(0, querys[2].Split(':')[1].Length - 1)).ToString().Replace("'", "''")
                                    + "'";
                        }
                        else if (querys[2].Contains("@XPATH"))
                        {
                        }
                        else
                        {
                            query += querys[2];
                        }
                        

                        foreach (var strparam in querys)
                        {
                            if (strparam == null || strparam.Equals(string.Empty))
                                continue;

                            // Extra entries are told apart from the first three by their text, so
                            // an extra entry identical to the table, column or first condition is
                            // skipped.
                            if (strparam != querys[0] && strparam != querys[1] && strparam != querys[2])
                            {
                                if (strparam.Contains("@JPATH"))
                                {
                                    string[] values2 = strparam.Split(':');
                                    string JPath = values2[1].Trim();
                                    JPath = jToken.SelectToken(JPath).ToString();
                                    // In extra @JPATH and @XPATH entries, the value follows the
                                    // text before '@' directly with no quote added, so any quoting
                                    // must come from the template text. @XPATH reads the node
                                    // relative to the current source context.
                                    query = query + " AND " + values2[0].Split('@')[0] + JPath.Replace("'", "''");

                                }
                                else if (strparam.Contains("@XPATH"))
                                {
                                    string[] values2 = strparam.Split(':');
                                    string JPath = values2[1].Trim();
                                    JPath = xNodeOrigenEnProceso.SelectSingleNode(JPath).InnerText;
                                    query = query + " AND " + values2[0].Split('@')[0] + JPath.Replace("'", "''");
                                }
                                else
                                {
                                    query = query + " AND " + strparam;
                                }


                            }
                        }
                        // FOR XML AUTO with a root returns each row as an element named after the
                        // table, with the columns as attributes, inside RESPUESTA.
                        query = query + " FOR XML AUTO, ROOT ('RESPUESTA')";
                        responseXml = goSQL.sql_SeleccionRegistrosXMLV2(query, ref nError, ref messageOut);
                        goSQL.closeConnection();

                        // Only the first returned row is used. The row element is matched by the
                        // table name as written, and the attribute by the upper-cased column name.
                        // A query error, no rows or a missing column gives an empty value, and
                        // errors are logged.
                        if (nError == 0 && responseXml.SelectSingleNode("RESPUESTA/" + querys[0]) != null
                            && responseXml.SelectSingleNode("RESPUESTA/" + querys[0]).Attributes[querys[1].ToUpper()] != null)
                            sValorElemento = (responseXml.SelectSingleNode("RESPUESTA/" + querys[0])).Attributes[querys[1].ToUpper()].InnerText;
                        else
                        {
                            if (nError != 0) Trace.we7Trace.GetInstance.escribir(0, "TraEngine - EjecutarFuncion", " Error ejecutar Query: " + messageOut);
                            sValorElemento = "";
                        }

                        break;
                    case "QUERY2":
                             WE8Persistencia.GSQL goSQL2 = new WE8Persistencia.GSQL(gsConexion);

                        // QUERY2 takes a complete query in the first parameter and upper-cases it,
                        // including any literals in it. Placeholders written in other parameters
                        // must therefore be upper-case to be found.
                        query = sParametros[0].ToUpper();
                         foreach (var strparam in sParametros)
                        {
                            if (strparam == null || strparam.Equals(string.Empty))
                                continue;

                            if (strparam != sParametros[0])
                            {
                                // A parameter "@VALOR" replaces that text in the query with the
                                // current value, with single quotes doubled.
                                if (strparam.Equals("@VALOR"))
                                {
                                    query = query.Replace(strparam, (sValorElemento ?? string.Empty).Replace("'", "''"));
                                }
                                else if (strparam.Contains("@JPATH"))
                                {
                                     // For a parameter such as "@JPATH1:a.b", the part before ':'
                                     // is the placeholder replaced in the query, and the part
                                     // after is the JSON path of the value.
                                     string[] values2 = strparam.Split(':');
                                    string JPath = values2[1].Trim();
                                    JPath = jToken.SelectToken(JPath).ToString();
                                    query = query.Replace(values2[0] , JPath.Replace("'", "''"));
                                }
                                else if (strparam.Contains( "DATOBUSCADO:"))
                                {
                                    // DATOBUSCADO and TABLA parameters do not change the query.
                                    // They name the result attribute and row element read below,
                                    // and both are upper-cased before the lookup.
                                    string[] values2 = strparam.Split(':');
                                    DatoBuscado = values2[1].Trim();
                                }
                                else if( strparam.Contains("TABLA:"))
                                {
                                    string[] values2 = strparam.Split(':');
                                    tablaDatobuscado = values2[1].Trim();
                                }
                            }
                        }
                        query = query + " FOR XML AUTO, ROOT ('RESPUESTA')";
                        responseXml = goSQL2.sql_SeleccionRegistrosXMLV2(query, ref nError, ref messageOut);
                        goSQL2.closeConnection();
                        // As in QUERY, the value comes from the first row. Without TABLA and
                        // DATOBUSCADO parameters the lookup paths are empty and the result is an
                        // empty string.
                        if (nError == 0 && responseXml.SelectSingleNode("RESPUESTA/" + tablaDatobuscado.ToUpper()) != null
                            && responseXml.SelectSingleNode("RESPUESTA/" + tablaDatobuscado.ToUpper()).Attributes[DatoBuscado.ToUpper()] != null)
                            sValorElemento = (responseXml.SelectSingleNode("RESPUESTA/" + tablaDatobuscado.ToUpper())).Attributes[DatoBuscado.ToUpper()].InnerText;
                        else
                        {
                            if (nError != 0) Trace.we7Trace.GetInstance.escribir(0, "ImpEngine - EjecutarFuncion", " Error ejecutar Query: " + messageOut);
                            sValorElemento = "";
                        }
                        break;
                }

                return sValorElemento;
            }

            catch (Exception e)
            {
                Trace.we7Trace.GetInstance.escribir(0, "TraEngine - EjecutarFuncion", "RTE Error: " + e.Message);
                throw new Exception("RTE ERROR funcion EjecutarFuncion(): " + e.Message);
            }
        }

        /// <summary>
        /// Appends a new element under the given parent and returns it, so the caller can use it as
        /// the parent of the template's children. A null or empty value leaves the element without
        /// text.
        /// </summary>
        private System.Xml.XmlNode AdicionarNodo(string sNombreNodo, string sValorElemento, ref System.Xml.XmlNode xPrdNodePadre, System.Xml.XmlNode xPtlNodoCrearNodo)
        {
            System.Xml.XmlNode xPrdNodeAdicionado=null;
            try
            {
                xPrdNodeAdicionado = xPrdNodePadre.AppendChild(gxDocGenerado.CreateElement(sNombreNodo));
                if (sValorElemento != null && sValorElemento!=string.Empty )
                    xPrdNodeAdicionado.InnerText = sValorElemento;

                #region JSONEXTERNAL
                // With JSON output and JSONARRAY="TRUE", the element gets json:Array="true". The
                // converter then emits it as an array even when only one such element exists.
                if (gsTipoArchivoFinal.Equals("JSON") && xPtlNodoCrearNodo.Attributes["JSONARRAY"] != null)
                {
                    if (xPtlNodoCrearNodo.Attributes["JSONARRAY"].InnerText.Trim().ToUpper().Equals("TRUE"))
                    {
                        XmlAttribute NsXmlJsonExternal = gxDocGenerado.CreateAttribute("json", "Array", gsNamespaceJson);
                        NsXmlJsonExternal.InnerText = "true";
                        xPrdNodeAdicionado.Attributes.Append(NsXmlJsonExternal);
                    }
                }
                #endregion JSONEXTERNAL

                return xPrdNodeAdicionado;
            }
            catch (Exception e)
            {
                Trace.we7Trace.GetInstance.escribir(0, "TraEngine - AdicionarNodo", "RTE Error: " + e.Message);
                throw new Exception("RTE ERROR funcion AdicionarNodo(): " + e.Message);
            }
        }

        /// <summary>
        /// Creates the attribute from gxDocGenerado, so the target node must belong to that
        /// document for the Append to succeed. Any failure is wrapped like the other helpers.
        /// </summary>
        private void AdicionarAtributo(string sNombreAtributo, string sValorAtributo, ref System.Xml.XmlNode xPrdNodePadre)
        {
            try
            {
                System.Xml.XmlAttribute xAtributoNuevo = gxDocGenerado.CreateAttribute(sNombreAtributo);
                xAtributoNuevo.InnerText = sValorAtributo;
                xPrdNodePadre.Attributes.Append(xAtributoNuevo);
            }
            catch (Exception e)
            {
                Trace.we7Trace.GetInstance.escribir(0, "TraEngine - AdicionarAtributo", "RTE Error: " + e.Message);
                throw new Exception("RTE ERROR funcion AdicionarAtributo(): " + e.Message);
            }
        }
    }
}
