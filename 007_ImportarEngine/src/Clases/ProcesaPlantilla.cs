/*
 * Turns each data line of a delimited text file into XML elements and attributes, guided by a
 * template XML whose NODO, ATR, CONDICION and FUNCION elements say what to build and how to
 * compute each value. A JSON variant walks a JToken with the same kind of template. A separate
 * path turns each line into T-SQL INSERT/UPDATE statements, writes them to .sql files in batches
 * and runs them through GSQL. The constructor reads every setting from the template, so it must
 * run before anything else. The output document is shared through gxDocPlantillaGenerada:
 * AdicionarNodo and AdicionarAtributo write into it, and the part-saving and merging methods
 * replace it. Failures reach callers either as exceptions with an "RTE ERROR" prefix or as
 * XmlError documents with a numeric code, where "0" means success.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using System.Xml;
using System.IO;
using System.Diagnostics;
using WE8Persistencia;
using RestSharp;
using Newtonsoft.Json.Linq;
using System.Configuration;

namespace ImportarEngine.Clases
{
    /// <summary>
    /// Holds the input template, the output document being built and the settings read from the
    /// template. It is meant for one import run: fields such as the root name, the output file name
    /// and the output document change while a run is in progress.
    /// </summary>
    class ProcesaPlantilla
    {
        /// <summary>
        /// Root folder for the generated SQL script folders, read from the pathBase app setting.
        /// Field initializers run before the constructor body, so the setting is read each time an
        /// instance is created.
        /// </summary>
        private readonly string gsPathBase = System.Configuration.ConfigurationManager.AppSettings["pathBase"].ToString();

        /// <summary>
        /// The template passed to the constructor. RecorrerFilas selects its node list from it, and
        /// the DICCIONARIO function looks up codes in it.
        /// </summary>
        private readonly XmlDocument gxDocPlantilla;
        /// <summary>
        /// The XML being produced. It is recreated at the start of RecorrerFilas, replaced after
        /// each saved part and rebuilt again by UnirPartesGeneradas. New nodes and attributes must
        /// be created from this current instance.
        /// </summary>
        private XmlDocument gxDocPlantillaGenerada;
        /// <summary>
        /// Output file name built by getInfoPlanillaXTipoRecorrido. Part files take their names
        /// from it.
        /// </summary>
        private string gsNombrePlantillaGenerada;
        /// <summary>
        /// Name of the output root element. RecorrerFilas sets it to RESPUESTA before
        /// getInfoPlanillaXTipoRecorrido runs, because that method may change it to Precios.
        /// </summary>
        private string gsNombreNodoRoot = string.Empty;

        /// <summary>
        /// Folder for part files, taken from PARAMETROS/PathProcesamiento. File names are joined to
        /// it without a separator, so the value must end with one.
        /// </summary>
        private readonly string gsPathGeneracionPlantillas;
        private readonly string gsPrefijoGeneracion;
        private readonly string gsFechaHoraProcesamiento;
        private readonly string gsIdLorrinix;
        private readonly string gsTipoEjecucion;
        public readonly string gsTipoRecorrido;
        public readonly string gsTipoArchivo;

        /// <summary>
        /// Field delimiter for Split. Convert.ToChar of a string throws unless the configured text
        /// is exactly one character long.
        /// </summary>
        private readonly char gsSeparador;
        /// <summary>
        /// First physical line, counted from 1, that holds data. Any line whose counter is lower is
        /// skipped. For example, 2 skips a single header line.
        /// </summary>
        private readonly int giLineaEmpieza;

        /// <summary>
        /// Built from the IdLorrinix value. It is used only to get the database target stored in
        /// gsConexion.
        /// </summary>
        private conectBD goConectBD;
        /// <summary>
        /// Connection target handed to each GSQL instance, both for the script runs and for the
        /// IDBYCODIGO and QUERY functions.
        /// </summary>
        private readonly string gsConexion;

        /// <summary>
        /// Builds the response documents (RESPUESTA/ERROR plus a message) that the public methods
        /// return instead of throwing.
        /// </summary>
        private XmlError oXmlError = new XmlError();

        public string GsNombreNodoRoot
        {
            get { return gsNombreNodoRoot; }
            set { gsNombreNodoRoot = value; }
        }
        public XmlDocument GxDocPlantillaGenerada
        {
            get { return gxDocPlantillaGenerada; }
            set { gxDocPlantillaGenerada = value; }
        }

        /// <summary>
        /// Reads all settings from fixed paths in the template. Each path must exist, because
        /// InnerText is read straight from SelectSingleNode, which returns null when a node is
        /// absent. TipoArchivo is upper-cased but, unlike the other values, not trimmed. The
        /// database target is also resolved here, so a template with a bad IdLorrinix fails at
        /// construction.
        /// </summary>
        public ProcesaPlantilla(XmlDocument xDocArchivoPlantilla)
        {
            Trace.we7Trace.GetInstance.escribir(0, "ImpEngine - ProcesaPlantilla", "Entra, instancia clase");

            gsIdLorrinix = xDocArchivoPlantilla.DocumentElement.SelectSingleNode("PARAMETROS/IdLorrinix").InnerText.Trim();
            gsTipoEjecucion = xDocArchivoPlantilla.DocumentElement.SelectSingleNode("CODREP/INFO/PROCESAMIENTO/CONFIG/TipoEjecucion").InnerText.Trim();

            gsSeparador = Convert.ToChar(xDocArchivoPlantilla.DocumentElement.SelectSingleNode("CODREP/INFO/PROCESAMIENTO/CONFIG/Separador").InnerText.Trim());
            giLineaEmpieza = Convert.ToInt32(xDocArchivoPlantilla.DocumentElement.SelectSingleNode("CODREP/INFO/PROCESAMIENTO/CONFIG/LineaInicialInformacion").InnerText.Trim());

            gsPathGeneracionPlantillas = xDocArchivoPlantilla.DocumentElement.SelectSingleNode("PARAMETROS/PathProcesamiento").InnerText.Trim();

            gxDocPlantilla = xDocArchivoPlantilla;

            gsTipoArchivo = xDocArchivoPlantilla.DocumentElement.SelectSingleNode("CODREP/INFO/PROCESAMIENTO/CONFIG/TipoArchivo").InnerText.ToUpper();

            gsTipoRecorrido = xDocArchivoPlantilla.DocumentElement.SelectSingleNode("CODREP/INFO/PROCESAMIENTO/CONFIG/TipoProcesoaRealizar").InnerText.Trim();

            gsPrefijoGeneracion = xDocArchivoPlantilla.DocumentElement.SelectSingleNode("CODREP/INFO/PROCESAMIENTO/CONFIG/PrefijoGeneracion").InnerText.Trim();
            gsFechaHoraProcesamiento = xDocArchivoPlantilla.DocumentElement.SelectSingleNode("PARAMETROS/FechaHoraProcesamiento").InnerText.Trim();

            // Opens the link to the database configuration now, so later SQL work only needs
            // gsConexion.
            goConectBD = new conectBD(gsIdLorrinix);
            gsConexion = goConectBD.getEmpresaBDat();

            Trace.we7Trace.GetInstance.escribir(0, "ImpEngine - ProcesaPlantilla", "Sale OK");
        }

        /// Método que genera el Document de la plantilla de salida
        public XmlDocument GeneraXmlImportado(StreamReader oFileData)
        {
            // Returns the generated document, or an error document with code 20 if anything in
            // RecorrerFilas throws.
            XmlDocument vRet = new XmlDocument();
            try
            {
                Trace.we7Trace.GetInstance.escribir(0, "ImpEngine - ProcesaPlantilla", "Entra");

                // Reads the whole stream. In PORPARTES mode this also writes part files to disk
                // and then merges them.
                vRet = RecorrerFilas(oFileData);

                // Closes the reader passed in by the caller once every line has been consumed.
                oFileData.Close();

                Trace.we7Trace.GetInstance.escribir(0, "ImpEngine - ProcesaPlantilla", "Sale OK");
            }
            catch (Exception exc)
            {
                Trace.we7Trace.GetInstance.escribir(0, "ImpEngine - ProcesaPlantilla", "RTE Error: " + exc.Message);
                // The partial output is dropped. The caller only gets the code and the message
                // wrapped by RecorrerFilas.
                vRet = oXmlError.GetXmlError("20", "RTE Error: " + exc.Message);
            }
            return vRet;
        }

        /// Función encargada de recorrer plantilla y archivo fuente para generar plantilla resultado
        private XmlDocument RecorrerFilas(StreamReader oFileData)
        {
            List<string> ltArchivos = new List<string>();
            XmlNodeList xPltNodeListNodos;

            XmlNode xPrdNodePadre;

            XmlDeclaration xmldecl;
            XmlElement root;

            string sLinea;
            string[] sDataProducto;

            string sPathNodoFuncionalidad = string.Empty;

            // icontlineas counts physical lines from 1, including skipped header lines. That is
            // why the every-10000 split points fall on file line numbers, not on data-row counts.
            // icontArchivos numbers the part files from 1.
            int icontlineas = 1;
            int icontArchivos = 1;
            try
            {
                Trace.we7Trace.GetInstance.escribir(0, "ImpEngine - RecorrerFilas", "Entra");

                // Must be set before getInfoPlanillaXTipoRecorrido, which may change it, and
                // before the root element is created from it.
                gsNombreNodoRoot = "RESPUESTA";
                
                /// obtenemos los parametros de la plantilla según tipo de archivo procesado
                getInfoPlanillaXTipoRecorrido(ref sPathNodoFuncionalidad);

                // A fresh document for each call, so an instance can process another stream
                // without keeping earlier output.
                gxDocPlantillaGenerada = new XmlDocument();

                gxDocPlantillaGenerada.AppendChild(gxDocPlantillaGenerada.CreateElement(gsNombreNodoRoot));
                // The declaration is inserted before the root so the XML starts with an ISO-8859-1
                // encoding header. Documents created later by GrabarPartePlantillaSalida and
                // UnirPartesGeneradas are built without one.
                xmldecl = gxDocPlantillaGenerada.CreateXmlDeclaration("1.0", null, null);
                xmldecl.Encoding = "ISO-8859-1";
                root = gxDocPlantillaGenerada.DocumentElement;
                gxDocPlantillaGenerada.InsertBefore(xmldecl, root);

                /// RECORRER EL NODO DE LA PLANTILLA Y RETORNAR EL XML
                xPltNodeListNodos = gxDocPlantilla.DocumentElement.SelectNodes(sPathNodoFuncionalidad);

                // If the template has no NODO at the selected path, the stream is not read and
                // only the empty root (with its declaration) is returned.
                if (xPltNodeListNodos.Count > 0) 
                { 
                    // Peek returns -1 at end of stream, so every remaining line is read, including
                    // a last line that has no line break.
                    while (oFileData.Peek() >= 0)
                    {
                        sLinea = oFileData.ReadLine();

                        // Writes a progress trace every 1000 physical lines, skipped lines
                        // included.
                        if (icontlineas % 1000 == 0) Trace.we7Trace.GetInstance.escribir(0, "ImpEngine - RecorrerFilas", icontlineas.ToString() + " /// " + sLinea);

                        if (icontlineas < giLineaEmpieza)
                        {
                            icontlineas++;
                        }
                        else 
                        { 
                            // Fields are addressed by 0-based index through NOCOLUMNA, TXTPARAM
                            // and COLUMNA@ in the template. An index past the last field throws
                            // and stops the whole run.
                            sDataProducto = sLinea.Split(gsSeparador);

                            // Re-read for each line because GrabarPartePlantillaSalida may have
                            // replaced the document. A parent taken from the old document could
                            // not receive nodes created by the new one.
                            xPrdNodePadre = gxDocPlantillaGenerada.DocumentElement;

                            PlantillaRecorreNodos(ref xPltNodeListNodos, ref xPrdNodePadre, sDataProducto);

                            if (gsTipoEjecucion.Equals("PORPARTES"))
                            {
                                if (icontlineas % 10000 == 0)
                                {
                                    GrabarPartePlantillaSalida(icontArchivos, ref ltArchivos);
                                    icontArchivos++;
                                }
                            }
                            icontlineas++;
                        }
                    }
                    if (gsTipoEjecucion.Equals("PORPARTES"))
                    {
                        // After the loop the counter is one past the last line, so it is stepped
                        // back to that line's number. With 25000 lines, parts were saved at 10000
                        // and 20000, and 25000 % 10000 = 5000 triggers a third part. With 20000
                        // lines no extra part is written. With an empty stream the counter becomes
                        // 0, nothing is saved and the merge yields an empty root.
                        icontlineas--;
                        if (icontlineas % 10000 != 0)
                            GrabarPartePlantillaSalida(icontArchivos, ref ltArchivos);

                        // Rebuilds gxDocPlantillaGenerada from the saved parts in the order they
                        // were written, and deletes each part file once it has been merged.
                        UnirPartesGeneradas(ltArchivos);
                    }

                    Trace.we7Trace.GetInstance.escribir(0, "ImpEngine - RecorrerFilas", "Se graba archivo generado - "+ gsNombrePlantillaGenerada);
                }
                Trace.we7Trace.GetInstance.escribir(0, "ImpEngine - RecorrerFilas", "Sale OK");
            }
            catch (Exception ex)
            {
                Trace.we7Trace.GetInstance.escribir(0, "ImpEngine - RecorrerFilas", "RTE Error: " + ex.Message);
                // Wraps the message so GeneraXmlImportado can report it as code 20.
                throw new Exception("RTE ERROR funcion RecorrerFilas(): " + ex.Message);
            }

            // In single-pass mode this is the document filled line by line. In PORPARTES mode it
            // is the merged document.
            return gxDocPlantillaGenerada;
        }

        /// <summary>
        /// Sets the output file name as prefix_timestamp_IdLorrinix.xml and returns, through the
        /// ref argument, the template path (relative to the template root) of the top-level NODO
        /// list. With prefix P, timestamp F and id 7, the name is P_F_7.xml. Only PROMOCIONES uses
        /// a different node path, and only LISTAPRECIOS renames the root. Every other value,
        /// unknown ones included, uses the default path.
        /// </summary>
        public void getInfoPlanillaXTipoRecorrido(ref string sXmlPath)
        {
            switch (gsTipoRecorrido)
            {
                case "CATALOGO":
                    gsNombrePlantillaGenerada = gsPrefijoGeneracion + "_" + this.gsFechaHoraProcesamiento + "_" + gsIdLorrinix + ".xml";
                    sXmlPath = "CODREP/INFO/PROCESAMIENTO/PLANTILLA/NODOS/NODO";
                    break;
                case "CODIGOSDEBARRAS":
                    gsNombrePlantillaGenerada = gsPrefijoGeneracion + "_" + this.gsFechaHoraProcesamiento + "_" + gsIdLorrinix + ".xml";
                    sXmlPath = "CODREP/INFO/PROCESAMIENTO/PLANTILLA/NODOS/NODO";
                    break;
                case "LISTAPRECIOS":
                    gsNombrePlantillaGenerada = gsPrefijoGeneracion + "_" + this.gsFechaHoraProcesamiento + "_" + gsIdLorrinix + ".xml";
                    sXmlPath = "CODREP/INFO/PROCESAMIENTO/PLANTILLA/NODOS/NODO";
                    // Overrides the RESPUESTA root name that RecorrerFilas set just before calling
                    // this method.
                    gsNombreNodoRoot = "Precios";
                    break;
                case "PERSONAS":
                    gsNombrePlantillaGenerada = gsPrefijoGeneracion + "_" + this.gsFechaHoraProcesamiento + "_" + gsIdLorrinix + ".xml";
                    sXmlPath = "CODREP/INFO/PROCESAMIENTO/PLANTILLA/NODOS/NODO";
                    break;
                case "PROMOCIONES":
                    gsNombrePlantillaGenerada = gsPrefijoGeneracion + "_" + this.gsFechaHoraProcesamiento + "_" + gsIdLorrinix + ".xml";
                    sXmlPath = "CODREP/INFO/PROCESAMIENTO/PLANTILLA/PROMOCIONES/NODOS/NODO";
                    break;
                default:
                    gsNombrePlantillaGenerada = gsPrefijoGeneracion + "_" + this.gsFechaHoraProcesamiento + "_" + gsIdLorrinix + ".xml";
                    sXmlPath = "CODREP/INFO/PROCESAMIENTO/PLANTILLA/NODOS/NODO";
                    break;
            }
        }

        /// <summary>
        /// Opens the source file as Windows-1252 text. The caller owns the returned reader and must
        /// close it. Open errors are logged and rethrown with the method name.
        /// </summary>
        private StreamReader CargarArchivo(string sRutaArchivo)
        {
            StreamReader SRarchivo;

            try
            {
                Trace.we7Trace.GetInstance.escribir(0, "ImpEngine - CargarArchivo", "Entra");

                SRarchivo = new StreamReader(sRutaArchivo, Encoding.GetEncoding(1252));

                Trace.we7Trace.GetInstance.escribir(0, "ImpEngine - CargarArchivo", "Sale OK");
            }
            catch (Exception ex)
            {
                Trace.we7Trace.GetInstance.escribir(0, "ImpEngine - CargarArchivo", "RTE Error: " + ex.Message);
                throw new Exception("RTE ERROR funcion CargarArchivo(): " + ex.Message);
            }

            return SRarchivo;
        }
        /// <summary>
        /// Builds insert/update SQL for every data line of the file named in
        /// PARAMETROS/PathArchivo, using the document passed in rather than the one given to the
        /// constructor. Scripts are flushed every 1000 physical lines into numbered .sql files
        /// inside a per-run folder, and then all of them are run. Per-line build errors do not stop
        /// the run: their line numbers are returned, for example "5, 9, ", as the message of a code
        /// 0 response when the database step succeeds.
        /// </summary>
        public XmlDocument generarScriptInsUpd(XmlDocument xDocArchivoPlantilla)
        {
            XmlDocument xResp;

            string sLinea;
            string[] sDataProducto;
            // Second-resolution timestamp that names both the run folder and the file prefix.
            string timestamp = DateTime.Now.ToString("yyyyMMddHHmmss");
            string fileName = timestamp + "_"+ gsIdLorrinix;
            int icontlineas = 1;
            int icontArchivos = 1;
            string errores = "";
            // Scripts go into pathBase\UPD-INS\timestamp\. ejecutarScriptsFromFile later runs
            // every .sql file in this folder.
            string PathArchivoScript = this.gsPathBase+ "\\UPD-INS\\" + timestamp + "\\";
            string script = "";
            try
            {
                Trace.we7Trace.GetInstance.escribir(0, "ImpEngine - generarScriptInsUpd", "Entra");
                
                if (!Directory.Exists(PathArchivoScript))
                {
                    Directory.CreateDirectory(PathArchivoScript);
                }

                // The file is opened with the same Windows-1252 reader used elsewhere and closed
                // after the loop.
                StreamReader SrFileData = CargarArchivo(xDocArchivoPlantilla.DocumentElement.SelectSingleNode("PARAMETROS/PathArchivo").InnerText.Trim());

                while (SrFileData.Peek() >= 0)
                {
                    sLinea = SrFileData.ReadLine();

                    if (icontlineas % 1000 == 0) Trace.we7Trace.GetInstance.escribir(0, "ImpEngine - generarScriptInsUpd", icontlineas.ToString() + " /// " + sLinea);

                    // Header lines are skipped with the same 1-based rule as RecorrerFilas.
                    if (icontlineas < giLineaEmpieza)
                    {
                        icontlineas++;
                    }
                    else
                    {
                        sDataProducto = sLinea.Split(gsSeparador);

                        // script is passed by ref and grows by one statement group per line. A
                        // line whose SQL could not be built adds nothing.
                        xResp = generarScriptInsUpdxLinea(sDataProducto, xDocArchivoPlantilla, ref script);

                        // The response is checked per line. A non-zero code only records the line
                        // number, and later lines are still processed.
                        if (xResp.SelectSingleNode("RESPUESTA/ERROR").InnerText != "0")
                        {
                            Trace.we7Trace.GetInstance.escribir(0, "ImpEngine - generarScriptInsUpd", "Error linea: " + icontlineas.ToString());
                            errores = errores + icontlineas.ToString() + ", ";
                        }

                        // At every 1000th physical line the text so far goes to file number
                        // icontArchivos. For 2500 lines, files 1 and 2 are written here and file 3
                        // after the loop.
                        if (icontlineas % 1000 == 0)
                        {
                            File.AppendAllText(PathArchivoScript + fileName + icontArchivos.ToString() + ".sql", script + Environment.NewLine);
                            icontArchivos++;
                            // Clearing script makes the next insert-or-update line add DECLARE
                            // @EXISTE again, so each file declares the variable that its SELECT
                            // and IF statements use.
                            script = "";
                        }
                        icontlineas++;
                    }
                }
                // Writes the lines collected since the last flush as the final numbered file.
                File.AppendAllText(PathArchivoScript + fileName + icontArchivos.ToString() + ".sql", script + Environment.NewLine);

                SrFileData.Close();

                // Runs all generated files. Its response decides whether the error-line list is
                // returned.
                xResp = ejecutarScriptsFromFile(PathArchivoScript);

                Trace.we7Trace.GetInstance.escribir(0, "ImpEngine - generarScriptInsUpd", "Sale OK");
                // When the database run succeeds, the response is rebuilt with code 0 and the list
                // of failed lines. Otherwise the database error is returned and the list is not
                // included.
                if (xResp.SelectSingleNode("RESPUESTA/ERROR").InnerText == "0")
                    xResp = oXmlError.GetXmlError("0", errores);
            }
            catch (Exception ex)
            {
                Trace.we7Trace.GetInstance.escribir(0, "ImpEngine - generarScriptInsUpd", "RTE Error: " + ex.Message);
                // Any exception, such as a missing PathArchivo node or an unwritable folder,
                // becomes code 999 with the exception text.
                xResp = oXmlError.GetXmlError("999", ex.Message);
            }

            return xResp;
        }

        /// <summary>
        /// Runs each .sql file in the folder as one batch through a single GSQL instance, in the
        /// order the file system lists them. The first failure stops the loop. If the failure comes
        /// with error number 0, the number is set to 2 so the response still shows a non-zero code.
        /// </summary>
        private XmlDocument ejecutarScriptsFromFile(string pathDirectory)
        {
            XmlDocument xResp;
            GSQL PersistenciaSQL = new GSQL(gsConexion);
            long lNroError = 0;
            string lMensajeError = "";

            try
            {
                foreach (string file in Directory.EnumerateFiles(pathDirectory, "*.sql"))
                {
                    string contents = File.ReadAllText(file);
                    if (!PersistenciaSQL.SQL_EjecutaSentencia(contents, ref lNroError, ref lMensajeError))
                    {
                        // Keeps the code reported by GSQL when there is one. Otherwise uses 2, so
                        // a failed call with no number is not read as success.
                        lNroError = lNroError != 0 ? lNroError : 2;
                        break;
                    }
                }
                if (lNroError != 0)
                {
                    xResp = oXmlError.GetXmlError(lNroError.ToString(), lMensajeError);
                }
                else { 
                    xResp = oXmlError.GetXmlError("0", "");
                }

                Trace.we7Trace.GetInstance.escribir(0, "ImpEngine - generarScriptInsUpd", "Sale OK");
            }
            catch (Exception ex)
            {
                Trace.we7Trace.GetInstance.escribir(0, "ImpEngine - ejecutarScriptsFromFile", "RTE Error: " + ex.Message);
                xResp = oXmlError.GetXmlError("999", ex.Message);
            }
            return xResp;
        }
        /// <summary>
        /// Chooses the statement shape for one line. When CONFIG/AplInsert exists and is "1", the
        /// line gets an existence check followed by INSERT or UPDATE. Otherwise it gets a plain
        /// UPDATE. The statement text is appended to script, and the response from the builder is
        /// returned.
        /// </summary>
        private XmlDocument generarScriptInsUpdxLinea(string[] dataLinea, XmlDocument xDocArchivoPlantilla, ref string script)
        {
            XmlDocument xResp = oXmlError.GetXmlError("0", "");

            try
            {
                Trace.we7Trace.GetInstance.escribir(3, "ImpEngine - generarScriptInsUpdxLinea", "Entró");
                if (xDocArchivoPlantilla.DocumentElement.SelectSingleNode("CODREP/INFO/PROCESAMIENTO/CONFIG/AplInsert") != null
                    && xDocArchivoPlantilla.DocumentElement.SelectSingleNode("CODREP/INFO/PROCESAMIENTO/CONFIG/AplInsert").InnerText.Trim() == "1")
                {
                    // An empty script means the start of a new file, so the variable used by the
                    // existence check is declared first.
                    if (script == "") script = "DECLARE @EXISTE INT;";

                    script += generarInsUpdxLinea(dataLinea, xDocArchivoPlantilla, ref xResp);
                }
                else
                {
                    script += generarUpdatexLinea(dataLinea, xDocArchivoPlantilla, ref xResp);
                }

                Trace.we7Trace.GetInstance.escribir(3, "ImpEngine - generarScriptInsUpdxLinea", "Sale OK");
            }
            catch (Exception ex)
            {
                Trace.we7Trace.GetInstance.escribir(0, "ImpEngine - generarScriptInsUpdxLinea", "RTE Error: " + ex.Message);
                Trace.we7Trace.GetInstance.escribir(0, "ImpEngine - generarScriptInsUpdxLinea", "RTE Linea: " + dataLinea.ToString());
                xResp = oXmlError.GetXmlError("999", ex.Message);
            }

            return xResp;
        }
        private string generarInsUpdxLinea(string[] dataLinea, XmlDocument xDocArchivoPlantilla, ref XmlDocument xResp)
        {
            string vScript = "";
            // These three reads are outside the try. A missing Llave, Insert or Columnas node
            // throws to generarScriptInsUpdxLinea, which reports code 999.
            string[] vLlave = xDocArchivoPlantilla.DocumentElement.SelectSingleNode("CODREP/INFO/PROCESAMIENTO/CONFIG/Llave").InnerText.Trim().Split(',');
            string[] vInsert = xDocArchivoPlantilla.DocumentElement.SelectSingleNode("CODREP/INFO/PROCESAMIENTO/CONFIG/Insert").InnerText.Trim().Split(',');
            List<string> vArrayCampos = xDocArchivoPlantilla.DocumentElement.SelectSingleNode("CODREP/INFO/PROCESAMIENTO/CONFIG/Columnas").InnerText.Trim().Split(',').ToList();

            try
            {
                /// Query verificación de existencia 
                vScript = "SELECT @EXISTE = COUNT(IdLorrinix) FROM " + xDocArchivoPlantilla.DocumentElement.SelectSingleNode("CODREP/INFO/PROCESAMIENTO/CONFIG/Tabla").InnerText.Trim();
                vScript += " WHERE IDKATIOS='"+ gsIdLorrinix + "'";

                for (int i = 0; i < vLlave.Length; i++)
                {
                    vScript += " AND " + vLlave[i] + "='" + getValorFromPlantillaQuery(xDocArchivoPlantilla, vLlave[i], dataLinea, vArrayCampos) + "'";
                }
                vScript += ";";

                /// Query para insert    
                vScript += "IF @EXISTE=0 BEGIN ";
                
                // The Insert text is copied as the column list, and vInsert, split from the same
                // text, supplies the values. Columns and values therefore line up by position.
                vScript += "INSERT INTO " + xDocArchivoPlantilla.DocumentElement.SelectSingleNode("CODREP/INFO/PROCESAMIENTO/CONFIG/Tabla").InnerText.Trim()+"(idkatios,"+ xDocArchivoPlantilla.DocumentElement.SelectSingleNode("CODREP/INFO/PROCESAMIENTO/CONFIG/Insert").InnerText.Trim() + ") ";
                
                vScript += "VALUES ('"+gsIdLorrinix+"'";

                for (int i = 0; i < vInsert.Length; i++)
                {
                    vScript += ",'" + getValorFromPlantillaQuery(xDocArchivoPlantilla, vInsert[i], dataLinea, vArrayCampos) + "'";
                }
                vScript += "); END ELSE BEGIN ";

                vScript += generarUpdatexLinea(dataLinea, xDocArchivoPlantilla, ref xResp);
                // If the UPDATE part failed, nothing is returned for the line and xResp keeps the
                // error code, so no partial IF/BEGIN block reaches the script.
                if (xResp.SelectSingleNode("RESPUESTA/ERROR").InnerText != "0") return "";

                vScript += "END;";

                xResp = oXmlError.GetXmlError("0", "");
            }
            catch (Exception ex)
            {
                Trace.we7Trace.GetInstance.escribir(0, "ImpEngine - generarUpdatexLinea", "RTE Error: " + ex.Message);
                xResp = oXmlError.GetXmlError("999", ex.Message);
                vScript = "";
            }
            return vScript;
        }
        /// <summary>
        /// Produces UPDATE Tabla SET c1='v1', c2='v2' WHERE IDKATIOS='&lt;id&gt;' AND k1='k'; with
        /// the columns from Set and the key columns from Llave. Each value comes from
        /// getValorFromPlantillaQuery. On an exception it returns an empty string and code 999 in
        /// xResp.
        /// </summary>
        private string generarUpdatexLinea(string[] dataLinea, XmlDocument xDocArchivoPlantilla, ref XmlDocument xResp)
        {
            string vScript = "";
            string[] vSeteo = xDocArchivoPlantilla.DocumentElement.SelectSingleNode("CODREP/INFO/PROCESAMIENTO/CONFIG/Set").InnerText.Trim().Split(',');
            string[] vLlave = xDocArchivoPlantilla.DocumentElement.SelectSingleNode("CODREP/INFO/PROCESAMIENTO/CONFIG/Llave").InnerText.Trim().Split(',');
            List<string> vArrayCampos = xDocArchivoPlantilla.DocumentElement.SelectSingleNode("CODREP/INFO/PROCESAMIENTO/CONFIG/Columnas").InnerText.Trim().Split(',').ToList();

            try
            {
                vScript = "UPDATE " + xDocArchivoPlantilla.DocumentElement.SelectSingleNode("CODREP/INFO/PROCESAMIENTO/CONFIG/Tabla").InnerText.Trim();
                vScript += " SET ";

                for (int i = 0; i < vSeteo.Length; i++)
                {
                    // A comma goes before every column except the first, so Set "A,B" gives
                    // "A='x', B='y'".
                    if (i>0) vScript += ", ";

                    vScript += vSeteo[i] + "='" + getValorFromPlantillaQuery(xDocArchivoPlantilla, vSeteo[i], dataLinea, vArrayCampos) + "'";
                }

                vScript += " WHERE IDKATIOS='"+gsIdLorrinix+"'";

                for (int i = 0; i < vLlave.Length; i++)
                {
                    vScript += " AND " + vLlave[i] + "='" + getValorFromPlantillaQuery(xDocArchivoPlantilla, vLlave[i], dataLinea, vArrayCampos) + "'";
                }

                vScript += ";";
                xResp = oXmlError.GetXmlError("0", "");
            }
            catch (Exception ex)
            {
                Trace.we7Trace.GetInstance.escribir(0, "ImpEngine - generarUpdatexLinea", "RTE Error: " + ex.Message);
                xResp = oXmlError.GetXmlError("999", ex.Message);
                vScript = "";
            }
            return vScript;
        }

        private string getValorFromPlantillaQuery(XmlDocument xDocArchivoPlantilla, string nombreColumna, string[] dataLinea, List<string> columnsInFile)
        {
            string lRetValor = "";
            XmlNode lNode, lFuncionNode, lNodeAuxiliar;
            String[] lParametros;
            int iContAtr = 0;

            int index = columnsInFile.IndexOf(nombreColumna);
            if (index != -1)
            {
                // The position in Columnas is used as the field index, so the line must have at
                // least that many fields plus one, or indexing throws.
                lRetValor = dataLinea[index];
            }

            lNode= xDocArchivoPlantilla.DocumentElement.SelectSingleNode("CODREP/INFO/PROCESAMIENTO/CONFIG/Fijos/" + nombreColumna);
            if (lNode != null)
            {
                if (lNode.InnerText != "")
                {
                    lRetValor = lNode.InnerText;
                }

                lFuncionNode = lNode.SelectSingleNode("FUNCION");
                if (lFuncionNode != null)
                {
                    // Ten slots. Unused slots stay null, which MULT and DIV use to tell their
                    // one-parameter form from the two-parameter form. More than ten PARAM
                    // attributes would throw.
                    lParametros = new string[10];
                    
                    lNodeAuxiliar = lNode;

                    foreach (XmlAttribute atrparam in lFuncionNode.Attributes)
                    {
                        if (atrparam.Name.Contains("PARAM"))
                        {
                            lParametros[iContAtr] = (atrparam.Value.Trim() == "@VALOR") ? lRetValor : atrparam.Value.Trim();
                            iContAtr++;
                        }
                    }

                    // Called with no data line and no template node, so only functions that work
                    // on the value and parameters alone apply here.
                    lRetValor = EjecutarFuncion(lFuncionNode.Attributes["NOMBRE"].Value, lParametros, lRetValor, null, null, ref lNodeAuxiliar, iContAtr, null);
                }
            }

            return EscaparSql(lRetValor);
        }

        /// <summary>
        /// Doubles each single quote so the value can sit inside a quoted SQL literal: O'Brien
        /// becomes O''Brien. Null is returned unchanged.
        /// </summary>
        private static string EscaparSql(string valor)
        {
            return valor == null ? null : valor.Replace("'", "''");
        }

        /// <summary>
        /// For each template NODO it computes the element text from the current token, may add
        /// index properties, and then decides how many output elements to create. ARRAYROOT walks a
        /// dotted path from the current token and makes one element per array item. JSONPATH
        /// selects from the whole input (jTokenInicial) and makes one element per match, or none if
        /// there are no matches. Without either, it makes one element from the current token. Each
        /// element gets its ATR attributes, and sub-NODO lists recurse with the token for that
        /// element.
        /// </summary>
        public void PlantillaRecorreNodos(ref XmlNodeList xPltNodeListNodos, ref XmlNode xPrdNodePadreActual, JToken jToken, JToken jTokenInicial)
        {
            XmlNodeList xPltNodeListAtributos, xPltNodeListSubNodos;

            XmlNode xPrdNodePadreNuevo = null;

            JToken  jTokenSubIteracion = null, jTokenSubIteracionAux;

            string nombreElemento, nombreAtributo, ValorNodo, ValorAtributo, sPath;

            string[] arrayAux;

            // -1 means a single pass over the current token. 0 or more is the index of the array
            // item for the current pass. -2 ends the loop.
            int indiceArray = -1;

            Boolean grabarAtr;
            
            try
            {
                foreach (XmlNode xPltNodeNodoHijo in xPltNodeListNodos)
                {
                    indiceArray = -1;
                    grabarAtr = true;

                    nombreElemento = xPltNodeNodoHijo.Attributes["NOMBREELEMENTO"].InnerText.Trim();

                    // Computed once from the parent token before any array handling, so every
                    // repeated element gets the same text.
                    ValorNodo = getValorElementoJson(xPltNodeNodoHijo, xPltNodeNodoHijo, jToken, ref xPrdNodePadreActual, jTokenInicial);

                    // Reset for each template node so one sibling's ARRAYROOT or JSONPATH
                    // selection does not carry over to the next.
                    jTokenSubIteracion = jToken;

                    /// si posee atributos auxiliares los agregamos antes de iterar
                    if (xPltNodeNodoHijo.Attributes["ADDPARAM"]!=null && (xPltNodeNodoHijo.Attributes["ADDPARAM"].InnerText.Trim()!=""))
                    {
                        // The indexing properties are written into the token objects themselves.
                        // They stay on those objects for later template nodes and are visible
                        // through jTokenInicial when it holds the same tokens.
                        addNewParamChilds(ref jTokenSubIteracion, xPltNodeNodoHijo);
                    }

                    /// se verifica si nodo presenta caracteristicas de ARRAY
                    if (xPltNodeNodoHijo.Attributes["ARRAYROOT"] != null && (xPltNodeNodoHijo.Attributes["ARRAYROOT"].InnerText.Trim() != ""))
                    {
                        sPath = xPltNodeNodoHijo.Attributes["ARRAYROOT"].InnerText.Trim();
                        // "pedido.lineas" steps through jToken["pedido"]["lineas"]. A missing step
                        // throws, naming that step.
                        arrayAux = (sPath == "") ? new string[0] : sPath.Trim().Split('.');

                        foreach (string valor in arrayAux)
                        {
                            if (jTokenSubIteracion[valor] != null)
                            {
                                jTokenSubIteracion = jTokenSubIteracion[valor];
                            }
                            else
                            {
                                throw new Exception("No se encontro elemento " + valor);
                            }
                        }

                        // The ARRAYROOT target is then indexed by position, so it has to be an
                        // array.
                        indiceArray = 0;
                    }
                    else
                    {
                        if (xPltNodeNodoHijo.Attributes["JSONPATH"] != null && (xPltNodeNodoHijo.Attributes["JSONPATH"].InnerText.Trim() != ""))
                        {
                            sPath= xPltNodeNodoHijo.Attributes["JSONPATH"].InnerText.Trim();

                            // JSONPATH is evaluated from the whole input, not from the current
                            // token. The matches are collected into one array to iterate.
                            IEnumerable<JToken> tokens = jTokenInicial.SelectTokens(sPath);
                            jTokenSubIteracion = new JArray(tokens);

                            if (jTokenSubIteracion.Count() > 0)
                            {
                                indiceArray = 0;
                            }
                            else
                            {
                                // No matches: the loop never runs, so this node and its whole
                                // subtree produce no output.
                                indiceArray = -2;
                            }                            
                        }
                    }

                    while (indiceArray!=-2) {

                        // One new element per pass, all appended under the same parent.
                        xPrdNodePadreNuevo = AdicionarNodo(nombreElemento, ValorNodo, ref xPrdNodePadreActual);

                        if (indiceArray >= 0)
                        {
                            // Array mode uses the item at the current index. Single-pass mode uses
                            // the token as it is.
                            jTokenSubIteracionAux = jTokenSubIteracion[indiceArray];
                        }
                        else
                        {
                            jTokenSubIteracionAux = jTokenSubIteracion;
                        }

                        // Set to true for every template node in this method, so attributes are
                        // written on each pass.
                        if (grabarAtr)
                        {
                            xPltNodeListAtributos = xPltNodeNodoHijo.SelectNodes("ATRIBUTOS/ATR");
                            foreach (XmlNode xPltNodeAtributoHijo in xPltNodeListAtributos)
                            {
                                nombreAtributo = xPltNodeAtributoHijo.Attributes["NOMBREELEMENTO"].InnerText.Trim();

                                // Attributes read from the token of this pass. Those marked
                                // NOARRAY read from jTokenInicial instead.
                                ValorAtributo = getValorElementoJson(xPltNodeNodoHijo, xPltNodeAtributoHijo, jTokenSubIteracionAux, ref xPrdNodePadreNuevo, jTokenInicial, nombreAtributo);

                                AdicionarAtributo(nombreAtributo, ValorAtributo, ref xPrdNodePadreNuevo);

                            }
                        }

                        xPltNodeListSubNodos = xPltNodeNodoHijo.SelectNodes("NODOS/NODO");

                        if (xPltNodeListSubNodos.Count > 0)
                        {
                            // The new element becomes the parent and the token of this pass
                            // becomes the current token for the sub-nodes.
                            PlantillaRecorreNodos(ref xPltNodeListSubNodos, ref xPrdNodePadreNuevo, jTokenSubIteracionAux, jTokenInicial);
                        }

                        // The increment happens inside the test. With 3 items, passes run with
                        // index 0, 1 and 2. After the last pass the index becomes 3, 3 > 3 is
                        // false, and the index is set to -2. In single-pass mode (-1) the first
                        // test is false, so the loop ends after one pass.
                        if(indiceArray != -1 && jTokenSubIteracion.Count() > (indiceArray += 1))
                        {
                           
                        } else   indiceArray= -2;

                    }
                }
            }
            catch (Exception ex)
            {
                // Takes the line number from the frame where the exception was raised. It is 0
                // when no symbol information is available.
                string lineMessage = new StackTrace(ex, true).GetFrame(0).GetFileLineNumber().ToString();
                string errorMsg = "Linea: " + lineMessage + " - Mensaje: " + ex.Message;
                Trace.we7Trace.GetInstance.escribir(0, "ImpEngine.PlantillaRecorreNodos", "RTE Error: " + errorMsg);
                Trace.we7Trace.GetInstance.escribir(0, "ImpEngine.PlantillaRecorreNodos", "jToken: " + (jToken == null ? null : jToken.ToString()));
                Trace.we7Trace.GetInstance.escribir(0, "ImpEngine.PlantillaRecorreNodos", "jTokenInicial: " + (jTokenInicial == null ? null : jTokenInicial.ToString()));
                Trace.we7Trace.GetInstance.escribir(0, "ImpEngine.PlantillaRecorreNodos", "xPrdNodePadreNuevo: " + (xPrdNodePadreNuevo == null ? null : xPrdNodePadreNuevo.OuterXml));
                Trace.we7Trace.GetInstance.escribir(0, "ImpEngine.PlantillaRecorreNodos", "xPrdNodePadreActual: " + xPrdNodePadreActual.OuterXml);
                Trace.we7Trace.GetInstance.escribir(0, "ImpEngine.PlantillaRecorreNodos", "indiceArray: " + indiceArray.ToString());
                Trace.we7Trace.GetInstance.escribir(0, "ImpEngine.PlantillaRecorreNodos", "jTokenAuxiliar: " + (jTokenSubIteracion == null ? null : jTokenSubIteracion.ToString()));
                // Each recursive level wraps the message again, so nested failures carry repeated
                // prefixes.
                throw new Exception("RTE ERROR funcion PlantillaRecorreNodos(): " + errorMsg);
            }

        }

        /// <summary>
        /// ADDPARAM has the form name|selectPath|mode|propagatePath. Only mode INDEX does anything.
        /// Each token matched by selectPath gets property name set to its 1-based position as text,
        /// and that value is copied onto every token that propagatePath matches inside it. With
        /// "Linea|$.items[*]|INDEX|$.sub[*]", the items get "1", "2", and so on, and their sub
        /// entries get the same numbers. Other modes change nothing.
        /// </summary>
        private void addNewParamChilds(ref JToken json,XmlNode xPltNodeNodo)
        {
            Trace.we7Trace.GetInstance.escribir(0, "ImpEngine.addNewParamChilds", "Entra");

            try
            {
                string[] auxValores = xPltNodeNodo.Attributes["ADDPARAM"].InnerText.Trim().Split('|');

                // At least three parts are needed to read the mode, and INDEX also reads the
                // fourth part. A shorter value throws.
                switch (auxValores[2].Trim().ToUpper())
                {
                    case "INDEX":
                        string sNameAtr= auxValores[0].Trim();
                        string lPathPropagar = auxValores[3].Trim();

                        int indice = 0;

                        foreach (JToken item in json.SelectTokens(auxValores[1]))
                        {
                            JToken _place = item;

                            // Setting a property by name needs each matched token to be a JSON
                            // object.
                            _place[sNameAtr] = (indice + 1).ToString();

                            propagateValue(ref _place, sNameAtr, _place[sNameAtr].ToString(), lPathPropagar);

                            indice++;
                        }

                        break;
                    default:
                        break;
                }       
            }
            catch (Exception ex)
            {
                throw new Exception("RTE ERROR funcion addNewParamChilds(): " + ex.Message);
            }
            Trace.we7Trace.GetInstance.escribir(0, "ImpEngine.addNewParamChilds", "Sale");
        }

        /// <summary>
        /// Writes the same property value onto every token that the path matches under json. It is
        /// used to give child entries the index of their parent item.
        /// </summary>
        private void propagateValue(ref JToken json, string sNameAtr, string value, string lPathPropagate)
        {
            try {

                Trace.we7Trace.GetInstance.escribir(0, "ImpEngine.propagateValue", "Entra");

                foreach (JToken jtkInterno in json.SelectTokens(lPathPropagate))
                {
                    jtkInterno[sNameAtr] = value;
                }
            }
            catch (Exception ex)
            {
                throw new Exception("RTE ERROR funcion addNewParamChilds(): " + ex.Message);
            }

            Trace.we7Trace.GetInstance.escribir(0, "ImpEngine.propagateValue", "Sale");

        }

        /// <summary>
        /// For each template NODO on one text line: CONDICION children must all pass, or the node
        /// and its subtree are skipped for this line. The KEY attribute, slash-separated, names ATR
        /// children whose computed values identify the element. If a child of the current parent
        /// already has the same name and the same key values, it is reused, which groups lines that
        /// share a key. Otherwise a new element is created. Attributes and sub-nodes are then added
        /// to the chosen element.
        /// </summary>
        private void PlantillaRecorreNodos(ref XmlNodeList xPltNodeListNodos, ref XmlNode xPrdNodePadreActual, string[] sDataProducto)
        {
            XmlNode xPltNodeNodo = null;
            XmlNode xAuxNodo;

            XmlNodeList xPltNodeListAtributos, xPltNodeListSubNodos, xPltNodeListCondiciones;
            XmlAttribute xPltNodeVisibleAttr;

            string nombreElemento, nombreAtributo, sValorAtributo, sKeyInfo;

            List<Tuple<string, string>> listKeysInfo = new List<Tuple<string, string>>();

            try
            {
                foreach (XmlNode xPltNodeNodoHijo in xPltNodeListNodos)
                {
                    // KEY is read without a null check, so every NODO in a text template needs a
                    // KEY attribute.
                    sKeyInfo = xPltNodeNodoHijo.Attributes["KEY"].InnerText.Trim();
                    nombreElemento = xPltNodeNodoHijo.Attributes["NOMBREELEMENTO"].InnerText.Trim();
                    sValorAtributo = string.Empty;
                    nombreAtributo = string.Empty;

                    bool grabarAtr = true;

                    xPltNodeListCondiciones = xPltNodeNodoHijo.SelectNodes("CONDICION");
                    if (xPltNodeListCondiciones.Count > 0)
                    {
                        if (!ValidarCondiciones(sDataProducto, ref xPltNodeListCondiciones))
                            continue;
                    }

                    listKeysInfo.Clear();
                    foreach (string sKeyWord in sKeyInfo.Split('/'))
                    {
                        // Each key name is looked up as an ATR of this template node and evaluated
                        // against the current line, giving pairs such as (SKU, A1).
                        xPltNodeNodo = xPltNodeNodoHijo.SelectSingleNode("ATRIBUTOS/ATR[@NOMBREELEMENTO='" + sKeyWord + "']");
                        sValorAtributo = getValorElementoTxt(xPltNodeNodoHijo, xPltNodeNodo, sDataProducto, ref xPrdNodePadreActual);
                        listKeysInfo.Add(new Tuple<string, string>(sKeyWord, sValorAtributo));
                    }

                    // BuscarNodoPadre returns true whenever this variable is non-null and only
                    // assigns it when it builds a search. Without this reset, the element from the
                    // previous template node would count as found when no key is usable.
                    xPltNodeNodo = null;

                    //Se verifica si debemos generar el nodo nuevo o si seguimos dentro de uno que ya existe
                    if (!BuscarNodoPadre(nombreElemento, listKeysInfo, ref xPrdNodePadreActual, ref xPltNodeNodo))
                    {
                        // Only new elements get text. A reused element keeps the text from the
                        // line that created it.
                        sValorAtributo = getValorElementoTxt(xPltNodeNodoHijo, xPltNodeNodoHijo, sDataProducto, ref xPrdNodePadreActual);
                        xPltNodeNodo = AdicionarNodo(nombreElemento, sValorAtributo, ref xPrdNodePadreActual);
                    }
                    else
                    {
                        // UNICO="TRUE" means a reused element keeps the attributes it got from its
                        // first line.
                        xAuxNodo = xPltNodeNodoHijo.SelectSingleNode("@UNICO");
                        if (xAuxNodo != null)
                        {
                            if (xAuxNodo.InnerText.Trim().ToUpper().Equals("TRUE"))
                                grabarAtr = false;
                        }
                    }

                    //Se agregan los atributos del nodo en caso que corresponda
                    if (grabarAtr)
                    {
                        xPltNodeListAtributos = xPltNodeNodoHijo.SelectNodes("ATRIBUTOS/ATR");
                        foreach (XmlNode xPltNodeAtributoHijo in xPltNodeListAtributos)
                        {
                            // Each attribute can have its own CONDICION list. A failing attribute
                            // is left out, and the rest are still written.
                            xPltNodeListCondiciones = xPltNodeAtributoHijo.SelectNodes("CONDICION");
                            if (xPltNodeListCondiciones.Count > 0)
                            {
                                if (!ValidarCondiciones(sDataProducto, ref xPltNodeListCondiciones))
                                    continue;
                            }

                            xPltNodeVisibleAttr = xPltNodeAtributoHijo.Attributes["VISIBLE"];
                            if (xPltNodeVisibleAttr != null)
                            {
                                // VISIBLE="FALSE" (case-sensitive after trimming) keeps an
                                // attribute out of the output. Such an ATR can still serve as a
                                // key, since the key values were computed above.
                                if (xPltNodeVisibleAttr.InnerText.Trim().Equals("FALSE"))
                                    continue;
                            }

                            nombreAtributo = xPltNodeAtributoHijo.Attributes["NOMBREELEMENTO"].InnerText.Trim();

                            // The key pairs are passed so that a FIJO attribute with CREARINDICE
                            // can number itself among siblings that share the same keys.
                            sValorAtributo = getValorElementoTxt(xPltNodeNodoHijo, xPltNodeAtributoHijo,
                                    sDataProducto, ref xPltNodeNodo, nombreAtributo, listKeysInfo);

                            // On a reused element, appending an attribute with an existing name
                            // replaces the old one, so the later line's value wins.
                            AdicionarAtributo(nombreAtributo, sValorAtributo, ref xPltNodeNodo);
                        }
                    }
                    xPltNodeListSubNodos = xPltNodeNodoHijo.SelectNodes("NODOS/NODO");

                    if (xPltNodeListSubNodos.Count > 0)
                    {
                        // Sub-nodes go under the element chosen above, so grouped lines collect
                        // their children in one place.
                        PlantillaRecorreNodos(ref xPltNodeListSubNodos, ref xPltNodeNodo, sDataProducto);
                    }
                }
            }
            catch (Exception ex)
            {
                Trace.we7Trace.GetInstance.escribir(0, "ImpEngine - PlantillaRecorreNodos", "RTE Error: " + ex.Message);
                throw new Exception("RTE ERROR funcion PlantillaRecorreNodos(): " + ex.Message);
            }
        }

        /// <summary>
        /// Returns true only when every CONDICION passes. Each builds a source text from its
        /// NOCOLUMNA fields ("N/A" means none) and compares it with VALOR. Numeric types parse both
        /// sides as doubles with the current culture; an empty source or a value that does not
        /// parse fails. CADENAIGUAL and CADENADIFERENTE compare exact text. An unrecognised TIPO
        /// passes.
        /// </summary>
        private bool ValidarCondiciones(string[] sDataProducto, ref XmlNodeList xPltNodeListCondiciones)
        {
            string sDatoOrigen = string.Empty;
            string sSeparador = string.Empty;
            try
            {
                foreach (XmlNode xPltNodeCondicionHijo in xPltNodeListCondiciones)
                {
                    sDatoOrigen = string.Empty;
                    string sNoColumna = xPltNodeCondicionHijo.Attributes["NOCOLUMNA"].InnerText.Trim();
                    if (sNoColumna != "N/A")
                    {

                        if (xPltNodeCondicionHijo.Attributes["SEPARADOR"] != null)
                            sSeparador = xPltNodeCondicionHijo.Attributes["SEPARADOR"].InnerText.Trim();

                        foreach (string iColumna in sNoColumna.Split(','))
                        {
                            int iNoColumna;
                            if (int.TryParse(iColumna, out iNoColumna))
                            {
                                // With NOCOLUMNA "1,2", SEPARADOR "-" and fields A and B, the
                                // source text is "A-B". Entries that are not numbers are ignored.
                                if (sDatoOrigen == string.Empty)
                                    sDatoOrigen += sDataProducto[iNoColumna].Trim();
                                else
                                    sDatoOrigen += sSeparador + sDataProducto[iNoColumna].Trim();
                            }
                        }
                    }
                    string sTipo = xPltNodeCondicionHijo.Attributes["TIPO"].InnerText.Trim();
                    string sValor = xPltNodeCondicionHijo.Attributes["VALOR"].InnerText.Trim();

                    // Numeric checks fail on an empty source before any parsing, so a blank field
                    // never passes a comparison such as MAYORQUE 0.
                    if ((sTipo == "MAYORQUE" || sTipo == "MAYORIGUALQUE" || sTipo == "MENORQUE" ||
                        sTipo == "MENORIGUALQUE" || sTipo == "IGUAL" || sTipo == "DIFERENTE") && sDatoOrigen.Equals(string.Empty))
                        return false;

                    switch (sTipo)
                    {
                        // With VALOR "0", a field "5" passes (5 > 0), while "0" and "abc" fail.
                        case "MAYORQUE":
                            double iDatoOrigen1, iValorComparacion1;
                            if (double.TryParse(sDatoOrigen, out iDatoOrigen1) &&
                                    double.TryParse(sValor, out iValorComparacion1))
                            {
                                if (iDatoOrigen1 <= iValorComparacion1)
                                    return false;
                            }
                            else
                            {
                                return false;
                            }
                            break;
                        case "MAYORIGUALQUE":
                            double iDatoOrigen2, iValorComparacion2;
                            if (double.TryParse(sDatoOrigen, out iDatoOrigen2) &&
                                    double.TryParse(sValor, out iValorComparacion2))
                            {
                                if (iDatoOrigen2 < iValorComparacion2)
                                    return false;
                            }
                            else
                            {
                                return false;
                            }
                            break;
                        case "MENORQUE":
                            double iDatoOrigen3, iValorComparacion3;
                            if (double.TryParse(sDatoOrigen, out iDatoOrigen3) &&
                                    double.TryParse(sValor, out iValorComparacion3))
                            {
                                if (iDatoOrigen3 >= iValorComparacion3)
                                    return false;
                            }
                            else
                            {
                                return false;
                            }
                            break;
                        case "MENORIGUALQUE":
                            double iDatoOrigen4, iValorComparacion4;
                            if (double.TryParse(sDatoOrigen, out iDatoOrigen4) &&
                                    double.TryParse(sValor, out iValorComparacion4))
                            {
                                if (iDatoOrigen4 > iValorComparacion4)
                                    return false;
                            }
                            else
                            {
                                return false;
                            }
                            break;
                        case "IGUAL":
                            double iDatoOrigen5, iValorComparacion5;
                            if (double.TryParse(sDatoOrigen, out iDatoOrigen5) &&
                                    double.TryParse(sValor, out iValorComparacion5))
                            {
                                if (iDatoOrigen5 != iValorComparacion5)
                                    return false;
                            }
                            else
                            {
                                return false;
                            }
                            break;
                        case "DIFERENTE":
                            double iDatoOrigen6, iValorComparacion6;
                            if (double.TryParse(sDatoOrigen, out iDatoOrigen6) &&
                                    double.TryParse(sValor, out iValorComparacion6))
                            {
                                if (iDatoOrigen6 == iValorComparacion6)
                                    return false;
                            }
                            else
                            {
                                return false;
                            }
                            break;
                        // Exact, case-sensitive text comparison of the trimmed source with the
                        // trimmed VALOR.
                        case "CADENAIGUAL":
                            if (!sDatoOrigen.Equals(sValor))
                                return false;
                            break;
                        case "CADENADIFERENTE":
                            if (sDatoOrigen.Equals(sValor))
                                return false;
                            break;
                    }
                }
                return true;
            }
            catch (Exception ex)
            {
                Trace.we7Trace.GetInstance.escribir(0, "ImpEngine - ValidarCondiciones", "RTE Error: " + ex.Message);
                throw new Exception("RTE ERROR funcion ValidarCondiciones(): " + ex.Message);
            }
        }

        /// <summary>
        /// Follows a dotted property path such as cliente.nombre by indexing by name at each step.
        /// Any missing step returns null. An empty path returns the starting token's text. A string
        /// value comes back as its plain text, while an object or array comes back as JSON text.
        /// </summary>
        public string getValorElementoFromJToken(JToken dataJson, string jsonPath)
        {
            JToken _jObj = dataJson;
            string[] arrayAux = (jsonPath == "") ? new string[0] : jsonPath.Trim().Split('.');

            try
            {
                foreach (string valor in arrayAux)
                {
                    if (_jObj[valor] != null)
                    {
                        _jObj = _jObj[valor];
                    }
                    else
                    {
                        return null;
                    }
                }
            }
            catch (Exception ex)
            {
                Trace.we7Trace.GetInstance.escribir(0, "ImpEngine - getValorElementoFromJToken", jsonPath + "RTE Error: " + ex.Message);
                throw new Exception("RTE ERROR funcion getValorElementoFromJToken(): " + ex.Message);
            }
            
            return _jObj.ToString();
        }

        /// <summary>
        /// Uses SelectToken, so the path may include JSONPath parts such as array indexes, for
        /// example $.lineas[0].sku. The result is returned as text and traced.
        /// </summary>
        public string getValorElementoFromJTokenWithArrays(JToken dataJson, string  jsonPath)
        {
            JToken _jObj = dataJson;
            string info;

            try
            {
                _jObj = _jObj.SelectToken(jsonPath);
            }
            catch (Exception ex)
            {
                Trace.we7Trace.GetInstance.escribir(0, "ImpEngine - getValorElementoFromJTokenWithArrays", jsonPath + " - RTE Error: " + ex.Message);
                throw new Exception("RTE ERROR funcion getValorElementoFromJTokenWithArrays(): " + ex.Message);
            }

            info = _jObj.ToString();
            Trace.we7Trace.GetInstance.escribir(1, "ImpEngine - getValorElementoFromJTokenWithArrays", jsonPath + " - RESULTADO: " + info);
            return info;
        }

        private string getValorElementoJson(XmlNode xPltNodeNodo, XmlNode xPltNodeElemento, JToken jToken, ref XmlNode xPrdNodePadre, JToken jTokenInicial, string sNombreElemento = "")
        {
            XmlAttribute xPltAtrFijo, xPltAtrValorJson;
            string sValorElemento = "";

            XmlNodeList xPltNodeListFunciones;

            string funcionName;

            string[] funcParams,funAux;

            string sSigno;
            int iNumeroParametros;

            try
            {
                xPltAtrFijo = xPltNodeElemento.Attributes["FIJO"];
                if (xPltAtrFijo != null)
                {
                    return getValorElementoFijo(xPltAtrFijo, xPltNodeElemento, ref xPrdNodePadre, sNombreElemento);
                }

                xPltAtrValorJson = xPltNodeElemento.Attributes["VALOR"];
                if (xPltAtrValorJson != null)
                {
                    // "N/A" means no source path, so the value stays empty until a function sets
                    // it.
                    if(xPltAtrValorJson.Value != "N/A"){
                        if (xPltNodeElemento.Attributes["NOARRAY"] !=null)
                        {
                            sValorElemento = getValorElementoFromJToken(jTokenInicial, xPltAtrValorJson.Value);
                        }
                        else
                        {
                            sValorElemento = getValorElementoFromJToken(jToken, xPltAtrValorJson.Value);
                        }
                    } 
                }

                xPltAtrValorJson = xPltNodeElemento.Attributes["JVALOR"];
                if (xPltAtrValorJson != null)
                {
                    if (xPltAtrValorJson.Value != "N/A")
                    {
                        sValorElemento = getValorElementoFromJTokenWithArrays(jToken, xPltAtrValorJson.Value);
                    }
                }

                xPltNodeListFunciones = xPltNodeElemento.SelectNodes("FUNCION");
                foreach (XmlNode xPltNodeFuncionHijo in xPltNodeListFunciones)
                {
                    funcionName = xPltNodeFuncionHijo.Attributes["NOMBRE"].InnerText.Trim();

                    iNumeroParametros = 0;

                    funcParams = new string[10];

                    foreach (XmlAttribute atrparam in xPltNodeFuncionHijo.Attributes)
                    {
                        if (atrparam.Name.Contains("PARAM"))
                        {
                            if (atrparam.Name.Contains("JPARAM"))
                            {
                                if (funcionName == "SUM")
                                {
                                    // For SUM, the first character is a sign kept in front of the
                                    // JSON value. JPARAM1="+$.precio" with precio 10 gives "+10",
                                    // and "-$.desc" with desc 2 gives "-2". SUM then parses both,
                                    // so the total is 8.
                                    funcParams[iNumeroParametros] = atrparam.Value.Substring(0, 1) + jToken.SelectToken(atrparam.Value.Substring(1)).ToString();
                                }
                                else
                                {
                                    funcParams[iNumeroParametros] = jToken.SelectToken(atrparam.Value).ToString();
                                }
                            }
                            else if (atrparam.Name.Contains("QPARAM"))
                            {
                                // QPARAM is a slash-separated list handed to QUERY as its
                                // parameters. For SUM, the first part is the sign, and the rest is
                                // the query spec.
                                funAux = atrparam.Value.Split('/');
                                if (funcionName == "SUM")
                                {
                                    sSigno = funAux[0];
                                    funAux = funAux.Skip(1).ToArray();
                                    funcParams[iNumeroParametros] = sSigno + EjecutarFuncion("QUERY", funAux, null, funAux, xPltNodeNodo, ref xPrdNodePadre, 0, jToken);
                                }
                                else {
                                    funcParams[iNumeroParametros] = EjecutarFuncion("QUERY", funAux, null, funAux, xPltNodeNodo, ref xPrdNodePadre, 0, jToken);
                                }
                            }
                            else
                            {
                                funcParams[iNumeroParametros] = (atrparam.InnerText.Trim() == "@VALOR") ? sValorElemento : atrparam.InnerText.Trim();
                            }
                            iNumeroParametros++;
                        }
                    }

                    // CONDICIONJ: the function runs only if that JSONPath finds a token in the
                    // current JSON.
                    if (xPltNodeFuncionHijo.Attributes["CONDICIONJ"] != null && xPltNodeFuncionHijo.Attributes["CONDICIONJ"].InnerText!="")
                    {
                        if (jToken.SelectToken(xPltNodeFuncionHijo.Attributes["CONDICIONJ"].InnerText) != null)
                        {
                            sValorElemento = EjecutarFuncion(funcionName, funcParams, sValorElemento, null, xPltNodeNodo, ref xPrdNodePadre, iNumeroParametros, jToken);
                        }
                    }
                    else if (xPltNodeFuncionHijo.Attributes["CONTAINS"] != null && xPltNodeFuncionHijo.Attributes["CONTAINS"].InnerText.Contains("/"))
                    {
                        // CONTAINS "path/text": the function runs only if the token at path exists
                        // and its text contains text.
                        funAux = xPltNodeFuncionHijo.Attributes["CONTAINS"].InnerText.Split('/');
                        if (jToken.SelectToken(funAux[0].Trim()) != null && jToken.SelectToken(funAux[0].Trim()).ToString().Contains(funAux[1].Trim()))
                        {
                            Trace.we7Trace.GetInstance.escribir(3, "ImpEngine - getValorElementoJson", "funcion: CONTAINS " + string.Join(",", funAux));
                            sValorElemento = EjecutarFuncion(funcionName, funcParams, sValorElemento, null, xPltNodeNodo, ref xPrdNodePadre, iNumeroParametros, jToken);
                        }
                    }
                    else if (xPltNodeFuncionHijo.Attributes["EQUALS"] != null && xPltNodeFuncionHijo.Attributes["EQUALS"].InnerText.Contains("/"))
                    {
                        funAux = xPltNodeFuncionHijo.Attributes["EQUALS"].InnerText.Split('/');

                        // In EQUALS, the word null on the right stands for empty text, so
                        // "estado/null" compares the token text with "".
                        if (funAux[1].Trim() == "null")
                            funAux[1] = "";

                        if (jToken.SelectToken(funAux[0].Trim()) != null && jToken.SelectToken(funAux[0].Trim()).ToString() == funAux[1].Trim())
                        {
                            Trace.we7Trace.GetInstance.escribir(3, "ImpEngine - getValorElementoJson", "funcion: EQUALS " + string.Join(",", funAux));
                            sValorElemento = EjecutarFuncion(funcionName, funcParams, sValorElemento, null, xPltNodeNodo, ref xPrdNodePadre, iNumeroParametros, jToken);
                        }
                    }
                    else
                    {
                        sValorElemento = EjecutarFuncion(funcionName, funcParams, sValorElemento, null, xPltNodeNodo, ref xPrdNodePadre, iNumeroParametros, jToken);
                    }
                }

                // The value after the last function. It may be null when a VALOR path was not
                // found, and then AdicionarNodo writes no text.
                return sValorElemento;
            }
            catch (Exception ex)
            {
                string lineMessage = new StackTrace(ex, true).GetFrame(0).GetFileLineNumber().ToString();
                string errorMsg = "Linea: " + lineMessage + " - Mensaje: " + ex.Message;
                Trace.we7Trace.GetInstance.escribir(0, "ImpEngine - getValorElementoJson", "RTE Error: " + errorMsg);
                throw new Exception("RTE ERROR funcion getValorElementoJson(): " + errorMsg);
            }
        }

        /// <summary>
        /// Returns the FIJO text. When CREARINDICE is "TRUE" and key pairs are supplied (text path
        /// only), it appends a 1-based number. That number is one more than the count of elements
        /// under the current element's parent that have the same name and matching keys. With FIJO
        /// "L" and two matching siblings the result is "L3". With none it is "L1".
        /// </summary>
        private string getValorElementoFijo(XmlAttribute xPltAtrFijo, XmlNode xPltNodeElemento, ref XmlNode xPrdNodePadre, string sNombreElemento = "", List<Tuple<string, string>> listKeysInfo = null)
        {
            XmlNode xUltimoNodo;
            string sValorElemento;
            int iIndice = 1;

            sValorElemento = xPltAtrFijo.InnerText.Trim();
            if (xPltNodeElemento.Attributes["CREARINDICE"] != null && listKeysInfo != null)
            {
                if (xPltNodeElemento.Attributes["CREARINDICE"].InnerText.Trim().ToUpper().Equals("TRUE"))
                {
                    // The search starts from the parent of the element being built, so its
                    // siblings are counted.
                    xUltimoNodo = xPrdNodePadre.ParentNode;
                    if (BuscarUltimoNodoxIndice(xPrdNodePadre.Name, sNombreElemento, listKeysInfo, ref xUltimoNodo, ref iIndice))
                    {

                    }
                    sValorElemento += iIndice.ToString();
                }
            }
            return sValorElemento;
        }

        /// <summary>
        /// Value for a text-based element or attribute. FIJO returns its literal, with optional
        /// indexing. Otherwise NOCOLUMNA, which is required, lists 0-based fields that are trimmed
        /// and joined with SEPARADOR ("N/A" means none). Each FUNCION child then transforms the
        /// value in turn. If TIPODATO is present and the result is empty, "0" is returned.
        /// </summary>
        private string getValorElementoTxt(XmlNode xPltNodeNodo,XmlNode xPltNodeElemento, string[] sDataProducto , ref XmlNode xPrdNodePadre, string sNombreElemento = "", List<Tuple<string, string>> listKeysInfo = null)
        {
            XmlAttribute xPltAtrFijo;
            string sValorElemento = string.Empty;
            string sNoColumnas = string.Empty;
            string[] sParametros = new string[10];
            string sSeparador = string.Empty;
            int colPosSalida = -1;
            int iNumeroParametros = 1;

            XmlNodeList xPltNodeListFunciones;

            string sNombreFuncion;

            try
            {
                xPltAtrFijo = xPltNodeElemento.Attributes["FIJO"];
                if (xPltAtrFijo != null)
                {
                    return getValorElementoFijo(xPltAtrFijo, xPltNodeElemento, ref xPrdNodePadre,sNombreElemento, listKeysInfo);
                }



                sValorElemento = string.Empty;
                sSeparador = string.Empty;
                sNoColumnas = xPltNodeElemento.Attributes["NOCOLUMNA"].InnerText.Trim();
                if (sNoColumnas != "N/A")
                {

                    if (xPltNodeElemento.Attributes["SEPARADOR"] != null) sSeparador = xPltNodeElemento.Attributes["SEPARADOR"].InnerText.Trim();

                    // NOCOLUMNA "0,2" with SEPARADOR " " and fields Ana, x, Gil gives "Ana Gil".
                    foreach (string iColumna in sNoColumnas.Split(','))
                    {
                        if (int.TryParse(iColumna, out colPosSalida))
                        {
                            if (sValorElemento == string.Empty)
                                sValorElemento += sDataProducto[colPosSalida].Trim();
                            else
                                sValorElemento += sSeparador + sDataProducto[colPosSalida].Trim();
                        }
                    }
                }

                xPltNodeListFunciones = xPltNodeElemento.SelectNodes("FUNCION");

                foreach (XmlNode xPltNodeFuncionHijo in xPltNodeListFunciones)
                {
                    sNombreFuncion = xPltNodeFuncionHijo.Attributes["NOMBRE"].InnerText.Trim();

                    iNumeroParametros = 0;

                    sParametros = new string[10];

                    foreach (XmlAttribute atrparam in xPltNodeFuncionHijo.Attributes)
                    {
                        if (atrparam.Name.Contains("TXTPARAM"))
                        {
                            // TXTPARAM takes its parameter from the field at the given index of
                            // the line, not from a literal.
                            sParametros[iNumeroParametros] = sDataProducto[int.Parse(atrparam.InnerText.Trim())];
                        }
                        else if (atrparam.Name.Contains("PARAM"))
                        {
                            // A plain PARAM is a literal, except @VALOR, which passes the value
                            // built so far.
                            sParametros[iNumeroParametros] = (atrparam.InnerText.Trim() == "@VALOR") ? sValorElemento : atrparam.InnerText.Trim();
                            iNumeroParametros++;
                        }
                    }

                    sValorElemento = EjecutarFuncion(sNombreFuncion, sParametros, sValorElemento, sDataProducto, xPltNodeNodo, ref xPrdNodePadre, iNumeroParametros);
                }

                // TIPODATO marks numeric output, so an empty value becomes "0".
                if (xPltNodeElemento.Attributes["TIPODATO"] != null && sValorElemento == "")
                    sValorElemento = "0";

                return sValorElemento;
            }
            catch (Exception ex)
            {
                Trace.we7Trace.GetInstance.escribir(0, "ImpEngine - getValorElementoTxt", "RTE Error: " + ex.Message);
                throw new Exception("RTE ERROR funcion getValorElementoTxt(): " + ex.Message);
            }
        }

        /// <summary>
        /// Runs one named transformation and returns its text. An unrecognised name returns "".
        /// sValorElemento is the current value, and sParametros holds up to ten parameters, with
        /// null in unused slots. sDataProducto, xPltNodeNodo, xPrdNodePadre and jToken give access
        /// to the line, the template node, the output node and the JSON for functions that need
        /// them. Any exception is logged with its line number and rethrown.
        /// </summary>
        private string EjecutarFuncion(string sNombreFuncion, string[] sParametros, string sValorElemento, string[] sDataProducto, XmlNode xPltNodeNodo, ref XmlNode xPrdNodePadre, int iContAtr, JToken jToken = null)
        {
            string lRetorno = "", datoBuscado="", tabla="";
            long lNroError=0;
            string lMensajeError = "";
            XmlNode xPrdAtributoPadre;
            XmlDocument xDocResponse;
            string[] funAux1;

            string sValorParametro;
            try
            {
                switch (sNombreFuncion)
                {
                    // Adds the first iContAtr parameters that parse as doubles and skips the rest.
                    // Parameters "+10", "-2" and "x" give 8.
                    case "SUM":
                        double iSumaElementos = 0;
                        for (int i = 0; i < iContAtr; i++)
                        {
                            double iSumandoElemento;
                            if (double.TryParse(sParametros[i], out iSumandoElemento))
                            {
                                iSumaElementos += iSumandoElemento;
                            }
                        }
                        lRetorno = iSumaElementos.ToString();
                        break;
                    case "SUMARRAY":
                        JObject _jObj = new JObject();
                        // sParametros[0] is a JSON array as text, wrapped as {"items": ...}. [1]
                        // names the field to add. Optional [2] names a multiplier field, and
                        // optional [3] names a sub-array. For [{"q":2,"p":5},{"q":1,"p":3}] with
                        // [1]=q and [2]=p the result is 2*5 + 1*3 = 13. Without [2] it is 2 + 1 =
                        // 3.
                        _jObj = JObject.Parse("{ \"items\": " + sParametros[0] + "}");
                        iSumaElementos = 0;

                        if (sParametros[2] == null || sParametros[2] == "")
                        {
                            foreach (JToken pRecord in _jObj["items"])
                            {
                                iSumaElementos += (double)pRecord[sParametros[1]];
                            }
                        }
                        else
                        {
                            foreach (JToken pRecord in _jObj["items"])
                            {
                                if (sParametros[3] != null && sParametros[3] != "")
                                {
                                    foreach (JToken pSubrecord in pRecord[sParametros[3]])
                                    {
                                        // Each sub-entry adds its own [1]*[2] times the parent
                                        // item's [2], on top of the parent's own product added
                                        // after this loop.
                                        iSumaElementos += (double)pSubrecord[sParametros[1]] * (double)pSubrecord[sParametros[2]] * (double)pRecord[sParametros[2]];
                                    }
                                }
                                iSumaElementos += (double)pRecord[sParametros[1]] * (double)pRecord[sParametros[2]];
                            }
                        }

                        lRetorno = iSumaElementos.ToString();
                        break;
                    case "MULT":
                        // "-1" signals input that does not parse. With two parameters it returns
                        // their product. With one (slot 1 null) it returns the current value times
                        // that parameter, so "4" with "2.5" gives "10".
                        lRetorno = "-1";
                        if (sParametros[1] != null)
                        {
                            if (double.TryParse(sParametros[0], out double p1) &&
                                double.TryParse(sParametros[1], out double p2))
                            {
                                lRetorno = (p1 * p2).ToString();
                            }
                        }
                        else
                        {
                            if (double.TryParse(sValorElemento, out double p1) &&
                                double.TryParse(sParametros[0], out double p2))
                            {
                                lRetorno = (p1 * p2).ToString();
                            }
                        }
                        break;
                    case "DIV":
                        // Same forms as MULT, with division. A divisor of 0 gives infinity or NaN
                        // as text, since the values are doubles.
                        lRetorno = "-1";
                        if (sParametros[1] != null)
                        {
                            if (double.TryParse(sParametros[0], out double p1) &&
                                double.TryParse(sParametros[1], out double p2))
                            {
                                lRetorno = (p1 / p2).ToString();
                            }
                        }
                        else
                        {
                            if (double.TryParse(sValorElemento, out double p1) &&
                                double.TryParse(sParametros[0], out double p2))
                            {
                                lRetorno = (p1 / p2).ToString();
                            }
                        }
                        break;
                    case "ROUND":
                        double doubleToRound;
                        if (double.TryParse(sParametros[0], out doubleToRound))
                        {
                            // Rounds to the number of decimals in sParametros[1], with
                            // Math.Round's default rounding of midpoints to the even neighbour:
                            // 2.5 with 0 decimals gives 2. A value that does not parse returns "".
                            lRetorno = Math.Round(doubleToRound, int.Parse(sParametros[1])).ToString();
                        }
                        break;
                    case "DATENOW":
                        DateTime dt = DateTime.Now;

                        // Exactly two parameters shift today's date by unit M, D or Y and a signed
                        // count: "D" with "-1" gives yesterday. Any other input returns today in
                        // yyyy-MM-dd format.
                        if (iContAtr == 2 && int.TryParse(sParametros[1], out int dtCnt))
                        {
                            switch (sParametros[0].ToUpper())
                            {
                                case "M": dt = dt.AddMonths(dtCnt); break;
                                case "D": dt = dt.AddDays(dtCnt); break;
                                case "Y": dt = dt.AddYears(dtCnt); break;
                            }
                        }
                        lRetorno = dt.ToString("yyyy-MM-dd");
                        break;
                    case "SPLIT":
                        // Splits on the one-character sParametros[0] and takes the 0-based piece
                        // [1]: "A-B-C" with "-" and "1" gives "B".
                        lRetorno = sValorElemento.Split(char.Parse(sParametros[0]))[int.Parse(sParametros[1])];
                        break;
                    case "SUBSTRING":
                        // Start and length come from the parameters. "ABCDEF" with 1 and 3 gives
                        // "BCD". If the value is shorter than start plus length, as with "ABC", it
                        // is returned unchanged.
                        lRetorno = (sValorElemento.Length >= short.Parse(sParametros[0]) + short.Parse(sParametros[1])) ? sValorElemento.Substring(short.Parse(sParametros[0]), short.Parse(sParametros[1])) : sValorElemento;
                        break;
                    case "REPLACE":
                        lRetorno = sValorElemento.Replace(sParametros[0], sParametros[1]);
                        break;
                    case "DICCIONARIO":
                        XmlNode xPltAtrCodigo;
                        // Looks up the upper-cased value as a CODIGO in the template dictionary
                        // with ID sParametros[0] and returns its VALOR. Unknown codes pass through
                        // unchanged. The absolute path expects the template root to be RESPUESTA.
                        xPltAtrCodigo = gxDocPlantilla.DocumentElement.SelectSingleNode("/RESPUESTA/CODREP/INFO/PROCESAMIENTO/PLANTILLA/DICCIONARIO/DIC[@ID='" + sParametros[0] + "']/DATO[@CODIGO='" + sValorElemento.ToUpper() + "']");
                        if (xPltAtrCodigo != null)
                        {
                            lRetorno = xPltAtrCodigo.Attributes["VALOR"].InnerText.Trim();
                        }
                        else
                        {
                            lRetorno = sValorElemento;
                        }
                        break;
                    case "CONCAT":
                        XmlNode xPrdAtributo;
                        // Joins parameters in order and stops at the first null or empty slot.
                        // PADRE@attr reads an attribute from the current output element, or from
                        // its parent if the element lacks it. COLUMNA@n adds field n, FIJO@text
                        // adds text, and any other name is evaluated as an ATR of the template
                        // node. "FIJO@P-" then "COLUMNA@0" with field 7 gives "P-7".
                        foreach (string strparam in sParametros)
                        {
                            if (!string.IsNullOrEmpty(strparam))
                            {
                                if (strparam.Contains("PADRE@"))
                                {
                                    xPrdAtributoPadre = xPrdNodePadre.Attributes[strparam.Split('@')[1]];
                                    if (xPrdAtributoPadre == null)
                                    {
                                        xPrdAtributoPadre = xPrdNodePadre.ParentNode.Attributes[strparam.Split('@')[1]];
                                    }
                                    if (xPrdAtributoPadre != null)
                                        lRetorno += xPrdAtributoPadre.InnerText.Trim();

                                }
                                else if (strparam.Contains("COLUMNA@"))
                                {
                                    lRetorno += sDataProducto[int.Parse(strparam.Split('@')[1])].ToString();
                                }
                                else if (strparam.Contains("FIJO@"))
                                {
                                    lRetorno += strparam.Split('@')[1];
                                }
                                else
                                {
                                    xPrdAtributo = xPltNodeNodo.SelectSingleNode("ATRIBUTOS/ATR[@NOMBREELEMENTO='" + strparam + "']");
                                    lRetorno += getValorElementoTxt(xPltNodeNodo, xPrdAtributo, sDataProducto, ref xPrdNodePadre);
                                }
                            }
                            else break;
                        }
                        break;
                    case "IDBYCODIGO":
                        GSQL PersistenciaSQL1 = new GSQL(gsConexion);
                        // Looks up the SKU in M3CodsXPRD for this IdLorrinix, code type
                        // sParametros[0] and the current value, and returns the first row's SKU.
                        // The result stays "" when there is no row or the query fails.
                        string lSQL1 = "SELECT SKU FROM M3CodsXPRD WHERE IdLorrinix='" + gsIdLorrinix + "' AND IdCodigo='" + EscaparSql(sParametros[0]) + "' AND Valor='" + EscaparSql(sValorElemento) + "' FOR XML AUTO, ROOT ('RESPUESTA')";
                        XmlDocument respuesta1 = PersistenciaSQL1.sql_SeleccionRegistrosXMLV2(lSQL1, ref lNroError, ref lMensajeError);
                        PersistenciaSQL1.closeConnection();

                        if (lNroError == 0 && respuesta1 != null)
                        {
                            if (respuesta1.SelectSingleNode("RESPUESTA/M3CodsXPRD") != null)
                            {
                                lRetorno = respuesta1.SelectSingleNode("RESPUESTA/M3CodsXPRD").Attributes["SKU"].InnerText;
                            }
                        }
                            
                        break;
                    case "CONCATJSON":
                        // Like CONCAT, but for JSON. "FIJO/text" adds text, and "FIJO/" alone adds
                        // a single space. Any other parameter is a JSONPath read from jToken.
                        foreach (string strparam in sParametros)
                        {
                            if (!string.IsNullOrEmpty(strparam))
                            {
                                if (strparam.Contains("FIJO/"))
                                {
                                    sValorParametro = strparam.Split('/')[1];
                                    if (sValorParametro == "")
                                    {
                                        lRetorno += " ";
                                    }
                                    else
                                    {
                                        lRetorno += sValorParametro;
                                    }
                                }
                                else
                                {
                                    lRetorno += jToken.SelectToken(strparam).ToString();
                                }
                            }
                            else break;
                        }
                        break;
                    case "QUERY":
                        GSQL PersistenciaSQL = new GSQL(gsConexion);
                        // sParametros[0] is the SQL, upper-cased first. Placeholders are replaced
                        // afterwards, so they must be written in upper case to be found, while the
                        // substituted values keep their case. With "select id from t where
                        // c='@VALOR'", "@VALOR", "TABLA:t", "DATOBUSCADO:id" and value x, the SQL
                        // runs as SELECT ID FROM T WHERE C='x' and the ID attribute of RESPUESTA/T
                        // is returned.
                        string lSQL = sParametros[0].ToUpper();
                        foreach (string strparam in sParametros)
                        {
                            if (!string.IsNullOrEmpty(strparam))
                            {
                                if (!strparam.Equals(sParametros[0]))
                                {
                                    // "@JPATH1:$.codigo" replaces @JPATH1 in the SQL with the
                                    // quote-doubled text of that JSONPath in jToken.
                                    if (strparam.Contains("@JPATH"))
                                    {
                                        funAux1 = strparam.Split(':');
                                        sValorParametro = funAux1[1].Trim();
                                        sValorParametro = EscaparSql(jToken.SelectToken(sValorParametro).ToString());
                                        lSQL = lSQL.Replace(funAux1[0], sValorParametro);
                                    }
                                    else if (strparam.Contains("DATOBUSCADO:"))
                                    {
                                        funAux1 = strparam.Split(':');
                                        datoBuscado = funAux1[1].Trim();
                                    }
                                    else if (strparam.Contains("TABLA:"))
                                    {
                                        funAux1 = strparam.Split(':');
                                        tabla = funAux1[1].Trim();
                                    }
                                    else if (strparam.Equals("@VALOR")) 
                                    {
                                        lSQL = lSQL.Replace("@VALOR", EscaparSql(sValorElemento));
                                    }
                                }
                            }
                            else break;
                        }
                        // FOR XML AUTO with root RESPUESTA makes each row an element named after
                        // the table, with columns as attributes. That is why TABLA and DATOBUSCADO
                        // pick the element and the attribute.
                        lSQL += " FOR XML AUTO, ROOT ('RESPUESTA')";
                        xDocResponse = PersistenciaSQL.sql_SeleccionRegistrosXMLV2(lSQL, ref lNroError, ref lMensajeError);
                        PersistenciaSQL.closeConnection();

                        if (lNroError == 0 && xDocResponse.SelectSingleNode("RESPUESTA/" + tabla.ToUpper()) != null && xDocResponse.SelectSingleNode("RESPUESTA/" + tabla.ToUpper()).Attributes[datoBuscado.ToUpper()] != null)
                            lRetorno = xDocResponse.SelectSingleNode("RESPUESTA/" + tabla.ToUpper()).Attributes[datoBuscado.ToUpper()].InnerText;
                        else {
                            if(lNroError!=0) Trace.we7Trace.GetInstance.escribir(0, "ImpEngine - EjecutarFuncion", " Error ejecutar Query: " + lMensajeError);
                            // No matching row, a missing attribute or a database error all give
                            // "". Only the database error is traced.
                            lRetorno = "";
                        }
                            
                        break;
                    case "RANDOMNUMBER":
                        // Multiplies the current millisecond (0 to 999) by a random six-digit
                        // number, pads with random digits up to the length in sParametros[0], then
                        // cuts to that length. For length 4 with millisecond 123 and random
                        // 456789, the product is 56185047, which gives "5618".
                        Random random = new Random();
                        string currentMilliseconds = DateTime.Now.ToString("fff");

                        short iCurrentMilliseconds = short.Parse(currentMilliseconds);
                        int iRandomValue = random.Next(100000, 999999);
                        int iResultado = iCurrentMilliseconds * iRandomValue;

                        string sResultado = iResultado.ToString();
                        while (sResultado.Length < short.Parse(sParametros[0])) sResultado += random.Next(0, 10).ToString();
                        lRetorno = sResultado.Substring(0, short.Parse(sParametros[0]));
                        Trace.we7Trace.GetInstance.escribir(0, "ImpEngine - EjecutarFuncion", " Número aleatorio generado: " + lRetorno);
                        break;
                    default:
                        break;
                }
                return lRetorno;
            }
            catch (Exception ex)
            {
                string lineMessage = new StackTrace(ex, true).GetFrame(0).GetFileLineNumber().ToString();
                string errorMsg = "Linea: " + lineMessage + " - Mensaje: " + ex.Message;
                Trace.we7Trace.GetInstance.escribir(0, "ImpEngine - EjecutarFuncion", sNombreFuncion + " - RTE Error: " + errorMsg);
                throw new Exception("RTE ERROR funcion EjecutarFuncion(): " + errorMsg);
            }
        }

        private bool BuscarUltimoNodoxIndice(string sNombreNodo, string sNombreElementoIndice, List<Tuple<string, string>> listKeysInfo, ref XmlNode xPrdNodePadreRoot, ref int iIndice)
        {
            XmlNodeList xNodeList;
            string sSentenciaBusqueda = string.Empty;
            try
            {
                foreach (Tuple<string, string> sKeyInfo in listKeysInfo)
                {
                    if (sKeyInfo.Item1 != string.Empty && sKeyInfo.Item1 != "N/A")
                    {
                        if (sKeyInfo.Item1.Equals(sNombreElementoIndice))
                        {
                            if (sSentenciaBusqueda == string.Empty)
                                sSentenciaBusqueda = sNombreNodo + "[starts-with(@" + sKeyInfo.Item1 + ",'" + sKeyInfo.Item2 + "')";
                            else
                                sSentenciaBusqueda = sSentenciaBusqueda + " and starts-with(@" + sKeyInfo.Item1 + ",'" + sKeyInfo.Item2 + "')";
                        }
                        else
                        {

                            if (sSentenciaBusqueda == string.Empty)
                                sSentenciaBusqueda = sNombreNodo + "[@" + sKeyInfo.Item1 + "='" + sKeyInfo.Item2 + "'";
                            else
                                sSentenciaBusqueda = sSentenciaBusqueda + " and @" + sKeyInfo.Item1 + "='" + sKeyInfo.Item2 + "'";
                        }
                    }
                }

                if (sSentenciaBusqueda != string.Empty)
                {
                    sSentenciaBusqueda += "]";

                    xNodeList = xPrdNodePadreRoot.SelectNodes(sSentenciaBusqueda);
                    if (xNodeList.Count > 0)
                        iIndice = xNodeList.Count + 1;
                }

                return true;
            }
            catch (Exception ex)
            {
                Trace.we7Trace.GetInstance.escribir(0, "ImpEngine - BuscarUltimoNodoxIndice", "RTE Error: " + ex.Message);
                throw new Exception("RTE ERROR funcion BuscarUltimoNodoxIndice(): " + ex.Message);
            }
        }

        private bool BuscarNodoPadre(string sNombreNodo, List<Tuple<string, string>> listKeysInfo, ref XmlNode xPrdNodePadre, ref XmlNode xPrdNodePadreNuevo)
        {
            string sSentenciaBusqueda = string.Empty;
            try
            {
                foreach (Tuple<string, string> sKeyInfo in listKeysInfo)
                {
                    if (sKeyInfo.Item1 != string.Empty && sKeyInfo.Item1 != "N/A")
                    {
                        if (sSentenciaBusqueda == string.Empty)
                            sSentenciaBusqueda = sNombreNodo + "[@" + sKeyInfo.Item1 + "='" + sKeyInfo.Item2 + "'";
                        else
                            sSentenciaBusqueda = sSentenciaBusqueda + " and @" + sKeyInfo.Item1 + "='" + sKeyInfo.Item2 + "'";
                    }
                }

                if (sSentenciaBusqueda != string.Empty)
                {
                    sSentenciaBusqueda += "]";
                    xPrdNodePadreNuevo = xPrdNodePadre.SelectSingleNode(sSentenciaBusqueda);
                }

                if (xPrdNodePadreNuevo != null)
                    return true;

                return false;
            }
            catch (Exception ex)
            {
                Trace.we7Trace.GetInstance.escribir(0, "ImpEngine - BuscarNodoPadre", "RTE Error: " + ex.Message);
                throw new Exception("RTE ERROR funcion BuscarNodoPadre(): " + ex.Message);
            }
        }

        /// <summary>
        /// Creates the element in the current output document and appends it to the given parent.
        /// That parent must come from the same document instance. Null or empty text leaves the
        /// element empty.
        /// </summary>
        private XmlNode AdicionarNodo(string sNombreNodo, string sValorElemento, ref XmlNode xPrdNodePadre)
        {
            XmlNode xPrdNodo = null;
            try
            {
                xPrdNodo = xPrdNodePadre.AppendChild(gxDocPlantillaGenerada.CreateElement(sNombreNodo));
                if (sValorElemento != null && sValorElemento != string.Empty)
                    xPrdNodo.InnerText = sValorElemento;

                return xPrdNodo;
            }
            catch (Exception ex)
            {
                Trace.we7Trace.GetInstance.escribir(0, "ImpEngine - AdicionarNodo", "RTE Error: " + ex.Message);
                throw new Exception("RTE ERROR funcion AdicionarNodo(): " + ex.Message);
            }
        }

        /// <summary>
        /// Creates the attribute in the current output document. If the element already has an
        /// attribute with that name, appending replaces it.
        /// </summary>
        private void AdicionarAtributo(string sNombreAtributo, string sValorAtributo, ref XmlNode xPrdNodePadre)
        {
            try
            {
                XmlAttribute xPrdAtributo = gxDocPlantillaGenerada.CreateAttribute(sNombreAtributo);
                xPrdAtributo.InnerText = sValorAtributo;
                xPrdNodePadre.Attributes.Append(xPrdAtributo);
            }
            catch (Exception ex)
            {
                Trace.we7Trace.GetInstance.escribir(0, "ImpEngine - AdicionarAtributo", "RTE Error: " + ex.Message);
                throw new Exception("RTE ERROR funcion AdicionarAtributo(): " + ex.Message);
            }
        }

        /// <summary>
        /// Saves the current output as &lt;name&gt;_NN.xml in the processing folder, such as
        /// P_F_7_01.xml, and records the name for merging. It then starts a new document with only
        /// the root element, so later lines build on a fresh parent. From 100 parts on, the counter
        /// has three digits.
        /// </summary>
        private void GrabarPartePlantillaSalida(int iContArchivos, ref List<string> ltArchivos)
        {
            try
            {
                string sNombrePlantilla = gsNombrePlantillaGenerada.Replace(".xml", "") + "_" + iContArchivos.ToString("00") + ".xml";
                gxDocPlantillaGenerada.Save(gsPathGeneracionPlantillas + sNombrePlantilla);
                Trace.we7Trace.GetInstance.escribir(0, "ImpEngine - MigracionPrds", "Salva parte xml /// " + gsPathGeneracionPlantillas + sNombrePlantilla);
                ltArchivos.Add(sNombrePlantilla);

                gxDocPlantillaGenerada = new XmlDocument();
                gxDocPlantillaGenerada.AppendChild(gxDocPlantillaGenerada.CreateElement(gsNombreNodoRoot));
            }
            catch (Exception ex)
            {
                Trace.we7Trace.GetInstance.escribir(0, "ImpEngine - GrabarPartePlantillaSalida", "RTE Error: " + ex.Message);
                throw new Exception("RTE ERROR funcion GrabarPartePlantillaSalida(): " + ex.Message);
            }
        }

        /// <summary>
        /// Starts a new root and appends deep copies of the root's children from each part, in the
        /// order the parts were saved. Each part file is deleted right after it is merged, so the
        /// merged document is the only copy left.
        /// </summary>
        private void UnirPartesGeneradas(List<string> ltArchivos)
        {
            try
            {
                gxDocPlantillaGenerada = new XmlDocument();
                gxDocPlantillaGenerada.AppendChild(gxDocPlantillaGenerada.CreateElement(gsNombreNodoRoot));

                XmlDocument xmldocParcial;
                foreach (string sNombreArchivo in ltArchivos)
                {
                    xmldocParcial = new XmlDocument();
                    xmldocParcial.Load(gsPathGeneracionPlantillas + sNombreArchivo);

                    foreach (XmlNode node in xmldocParcial.DocumentElement.ChildNodes)
                    {
                        gxDocPlantillaGenerada.DocumentElement.AppendChild(gxDocPlantillaGenerada.ImportNode(node, true));
                    }

                    File.Delete(gsPathGeneracionPlantillas + sNombreArchivo);
                }
            }
            catch (Exception ex)
            {
                Trace.we7Trace.GetInstance.escribir(0, "ImpEngine - UnirPartesGeneradas", "RTE Error: " + ex.Message);
                throw new Exception("RTE ERROR funcion UnirPartesGeneradas(): " + ex.Message);
            }
        }
    }
}
