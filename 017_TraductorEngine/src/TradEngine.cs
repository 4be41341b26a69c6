/*
 * Translates an XML data file with a template and records each stage on disk. GetTraduccion first
 * fixes the base folder through SetPathArchivosEngine, either the caller's local path or the
 * pathBase app setting. It then saves or finds the input and moves it into a per-id, per-day,
 * per-prefix processing folder built by VerificaCarpetaProcesamiento. Next it loads the template
 * from a file (local mode) or from the database (getPlantillaProcesaTraduccion), appends
 * processing parameters and hands XML work to Clases.TraducirXml. Input, template and response
 * files share one timestamp prefix. Failures come back as numbered error documents from oXmlError
 * rather than as exceptions.
 */
using System;
using System.Reflection;
using System.Xml;
using System.Diagnostics;
using System.IO;
using WE8Persistencia;
using System.Configuration;
using Trace;

using Newtonsoft.Json.Linq;
using System.Xml.XPath;
using Newtonsoft.Json;

namespace TraductorEngine
{
    /// <summary>
    /// Each instance is bound to one id and one mode, fixed at construction; folder paths are
    /// recomputed on every GetTraduccion call.
    /// </summary>
    public class TradEngine
    {
        /// <summary>
        /// Trimmed id; it appears in every generated file name and folder path and filters the
        /// template query.
        /// </summary>
        private readonly string gsIdLorrinix;
        /// <summary>
        /// Created only when not in local mode.
        /// </summary>
        private conectBD goConectBD;
        /// <summary>
        /// Connection value for GSQL; it stays null in local mode, where no database lookup
        /// happens.
        /// </summary>
        private readonly string gsConexion;
        /// <summary>
        /// True means the template comes from a file path given per call and the working folder is
        /// the caller's sPathLocal; false means database templates and the pathBase setting.
        /// </summary>
        private readonly bool gbTraduccionLocal;
        /// <summary>
        /// Base working folder, reassigned by SetPathArchivosEngine at the start of each
        /// translation.
        /// </summary>
        private string gsPathArchivosEngine;
        private string gsPathArchivosOrigen;//Salvo el xml que se ha enviado para procesar

        /// <summary>
        /// Shared builder for every error response; callers tell outcomes apart by the code passed
        /// in (2 to 6).
        /// </summary>
        Clases.XmlError oXmlError = new Clases.XmlError();


        /// <summary>
        /// Never throws: any failure is only traced, so the instance may be left with default field
        /// values.
        /// </summary>
        public TradEngine(string sIdLorrinix, bool bTraduceLocal = false)
        {
            try
            {


                we7Trace.GetInstance.escribir(0, "TraEngine", "Entra, instancia TraductorEngine dll");
                var Assembly = System.Reflection.Assembly.GetExecutingAssembly();
                Version systemVersion = System.Reflection.Assembly.GetExecutingAssembly().GetName().Version;
                // The minor version is padded to two digits, so version 3.5 is written as
                // "v.3.05".
                string sVersion = "fenvaLio ® TraductorEngine - " + String.Format("v.{0}.{1:00}", systemVersion.Major, systemVersion.Minor) + " - " +
                                  ((AssemblyCopyrightAttribute)Attribute.GetCustomAttribute(Assembly, typeof(AssemblyCopyrightAttribute))).Copyright;
                we7Trace.GetInstance.escribir(0, "TraEngine", "Versión: " + sVersion);

                // A null sIdLorrinix throws here and is swallowed by the catch, leaving the id
                // unset.
                gsIdLorrinix = sIdLorrinix.Trim();
                gbTraduccionLocal = bTraduceLocal;
                if (!gbTraduccionLocal)
                {
                    // The connection lookup receives the untrimmed id, while gsIdLorrinix holds
                    // the trimmed one.
                    goConectBD = new conectBD(sIdLorrinix);
                    gsConexion = goConectBD.getEmpresaBDat();
                }
                we7Trace.GetInstance.escribir(0, "TraEngine", "Sale OK");
            }
            catch (Exception ex)
            {
                we7Trace.GetInstance.escribir(0, "TraEngine", "RTE Error: " + ex.Message);
            }

        }



        /// <summary>
        /// Returns the TraducirXml result on success, otherwise an error document. In every case it
        /// also tries to save the returned document to the processing folder.
        /// </summary>
        public XmlDocument GetTraduccion(ref string sArchivoRespuesta, XmlDocument xDocDataOrigen = null
                                        , string sIdRep = "", string sPathArchivo = ""
                                        , string sPathPlantilla = "", string sPathLocal = ""
                                        , JObject json = null)
        {
            XmlDocument xDocRespTrdEngine = new XmlDocument();
            XmlDocument xDocPlantilla = new XmlDocument();

            Clases.TraducirXml oTraducirXml;
            string sNombreArchivo = string.Empty;
            string sPrefijoArchivo = string.Empty;
            string sPathProcesamiento = string.Empty;
            string sFechaHoraProcesamiento = string.Empty;

            try
            {

                we7Trace.GetInstance.escribir(0, "TraEngine - GetTraduccion", "Entra");


                // The template file is checked up front only when both paths are given; otherwise
                // a missing local template surfaces later at Load and ends in the catch with code
                // 2.
                if (sPathPlantilla != "" && sPathLocal != "")
                {
                    if (!File.Exists(sPathPlantilla))
                    {
                        throw new Exception("No se ha encontrado el archivo de plantilla");
                    }
                }

                SetPathArchivosEngine(sPathLocal);

                // A document passed in replaces sPathArchivo: it is saved as
                // sIdRep_id_timestamp.xml, so sIdRep becomes the prefix. For example, sIdRep "FAC"
                // gives prefix "FAC" in VerificaCarpetaProcesamiento.
                if (xDocDataOrigen != null)
                {
                    sPathArchivo = gsPathArchivosOrigen + "\\" + sIdRep + "_" + gsIdLorrinix + "_" + System.DateTime.Now.ToString("yyyyMMdd_HHmmssfff") + ".xml";
                    xDocDataOrigen.Save(sPathArchivo);
                }

                if (!File.Exists(sPathArchivo))
                {
                    throw new Exception("No se ha encontrado el archivo con la información a traducir");
                }

                if (VerificaCarpetaProcesamiento(sPathArchivo, ref sNombreArchivo, ref sPrefijoArchivo
                                                              , ref sPathProcesamiento, ref sFechaHoraProcesamiento
                                                              , sPathLocal))
                {

                    // The new name keeps the original prefix and id but gains the shared
                    // timestamp, so all artifacts of one run sort together.
                    string sPathArchivoInput = sPathProcesamiento + sFechaHoraProcesamiento + "_ArchivoIn_" + sPrefijoArchivo + "_" + gsIdLorrinix + ".xml";

                    // A move, not a copy: the file no longer exists at sPathArchivo afterwards. If
                    // the target name already exists the move throws and the catch returns code 2.
                    File.Move(sPathArchivo, sPathArchivoInput);

                    if (gbTraduccionLocal)
                    {
                        xDocPlantilla = new XmlDocument();
                        xDocPlantilla.Load(sPathPlantilla);
                    }
                    else
                    {
                        // Remote mode selects the template by the file-name prefix, which ties
                        // input file naming to database entries.
                        xDocPlantilla = getPlantillaProcesaTraduccion(sPrefijoArchivo);
                    }

                    // The template is accepted only with no ERROR child and both CONFIG and
                    // PLANTILLA under CODREP/INFO/TRADUCCION, relative to the root. A template
                    // with no root element makes this throw, which ends in the catch.
                    if (xDocPlantilla.DocumentElement.SelectSingleNode("ERROR") == null
                        && xDocPlantilla.DocumentElement.SelectSingleNode("CODREP/INFO/TRADUCCION/CONFIG") != null
                        && xDocPlantilla.DocumentElement.SelectSingleNode("CODREP/INFO/TRADUCCION/PLANTILLA") != null)
                    {
                        // Parameters are appended only after validation, so the saved template
                        // below is exactly what the translator receives.
                        AdicionaInformacionProcesamiento(ref xDocPlantilla, sPathArchivoInput, sNombreArchivo
                                                        , sPrefijoArchivo, sPathProcesamiento, sFechaHoraProcesamiento);

                        xDocPlantilla.Save(sPathProcesamiento + sFechaHoraProcesamiento + "_Plantilla_" + sPrefijoArchivo + "_" + gsIdLorrinix + ".xml");


                        if (xDocPlantilla.DocumentElement.SelectSingleNode("CODREP/INFO/TRADUCCION/CONFIG/TipoArchivoOrigen") != null)
                        {
                            // Upper-casing lets "xml" or "Xml" in the template select the XML
                            // branch.
                            string sTipoArchivoOrigen = xDocPlantilla.DocumentElement.SelectSingleNode("CODREP/INFO/TRADUCCION/CONFIG/TipoArchivoOrigen").InnerText.ToUpper();

                            switch (sTipoArchivoOrigen)
                            {
                                case "XML":
                                    oTraducirXml = new Clases.TraducirXml();
                                    xDocRespTrdEngine = oTraducirXml.ProcesaArchivoXml(xDocPlantilla, ref sArchivoRespuesta, json);
                                    break;
                                case "TXT":                                            
                                    break;
                                case "JSON":
                                    break;
                                default:
                                    we7Trace.GetInstance.escribir(0, "TraEngine - GetTraduccion", "Sale con error: Tipo de archivo sin implementar, configuracion <TipoArchivo>=" + sTipoArchivoOrigen);
                                    // Any unrecognised type yields error code 6 and no
                                    // translation.
                                    xDocRespTrdEngine = oXmlError.GetXmlError("6","Tipo de archivo sin implementar, configuracion <TipoArchivo>=" + sTipoArchivoOrigen);    
                                    break;
                            }                                    
                            we7Trace.GetInstance.escribir(0, "TraEngine - GetTraduccion", "Sale OK");
                        }
                        else
                        {
                            we7Trace.GetInstance.escribir(0, "TraEngine - GetTraduccion", "Sale con error: No se encuentra en plantilla configuracion de <TipoArchivo>");
                            // Code 5: the template passed validation but lacks TipoArchivoOrigen.
                            xDocRespTrdEngine = oXmlError.GetXmlError("5", "No se encuentra en plantilla configuracion de <TipoArchivo>");                                    
                        }
                    }
                    else
                    {
                        // The rejected template is still saved so the database or file content can
                        // be inspected beside the input.
                        xDocPlantilla.Save(sPathProcesamiento + sFechaHoraProcesamiento + "_Plantilla_" + sPrefijoArchivo + "_" + gsIdLorrinix + ".xml");
                        we7Trace.GetInstance.escribir(0, "TraEngine - GetTraduccion", "Sale con error: getPlantillaProcesaTraduccion no carga xml de plantilla");                        
                        xDocRespTrdEngine = oXmlError.GetXmlError("4", "getPlantillaProcesaTraduccion no carga xml de plantilla");
                    }
                    
                }
                else
                {
                    we7Trace.GetInstance.escribir(0, "TraEngine - GetTraduccion", "Sale con error: Error al llamar funcion VerificaCarpetaProcesamiento");                    
                    // Code 3: the folder step failed; its cause is only in the trace.
                    xDocRespTrdEngine = oXmlError.GetXmlError("3", "Error al llamar funcion VerificaCarpetaProcesamiento, verificar trace");                    
                }
                
            }
            catch (Exception ex)
            {
                // The line number reads 0 when debug symbols are unavailable.
                we7Trace.GetInstance.escribir(0, "TraEngine - GetTraduccion", "Linea error: " + new StackTrace(ex, true).GetFrame(0).GetFileLineNumber());
                we7Trace.GetInstance.escribir(0, "TraEngine - GetTraduccion", "RTE Error: " + ex.Message);                
                xDocRespTrdEngine = oXmlError.GetXmlError("2", "RTE Error: " + ex.Message);                
            }

            try
            {
                // A separate try keeps a failed save from replacing the response. If the failure
                // happened before the folder step, the path pieces are still empty, so the name
                // has no folder or prefix and resolves against the current directory.
                xDocRespTrdEngine.Save(sPathProcesamiento + sFechaHoraProcesamiento + "_RespTrdEngine_" + sPrefijoArchivo + "_" + gsIdLorrinix + ".xml");
            }
            catch (Exception ex)
            {
                we7Trace.GetInstance.escribir(0, "TraEngine - GetTraduccion", "RTE Error: (xDocRespTrdEngine.Save) " + ex.Message);
            }

            return xDocRespTrdEngine;
        }


        /// <summary>
        /// Public, but GetTraduccion calls it only in remote mode, the only mode where the
        /// constructor sets gsConexion.
        /// </summary>
        public XmlDocument getPlantillaProcesaTraduccion(string PrefijoArchivo)
        {
            XmlDocument xDocPlantilla;

            try
            {
                we7Trace.GetInstance.escribir(0, "TraEngine - getPlantillaProcesaTraduccion", "Entra");

                string sError = "";

                long nErr = 0;
                var gsql = new GSQL(gsConexion);

                // Single quotes in both values are doubled before being embedded in the literal.
                // The CODREP alias, the INFO column and the RESPUESTA root produce the node names
                // that GetTraduccion checks.
                string sSQL = "SELECT CAST(CODREP.Codigo AS xml) AS INFO FROM CodReportes CODREP " +
                              "INNER JOIN RPTemplate rp ON rp.IdCodigo=CODREP.IdCodigo " +
                              "WHERE rp.IdLorrinix='" + (gsIdLorrinix ?? "").Replace("'", "''") + "' AND rp.IdRep='" + (PrefijoArchivo ?? "").Replace("'", "''") + "' " +
                              "FOR XML AUTO, ROOT ('RESPUESTA')";

                xDocPlantilla = gsql.sql_SeleccionRegistrosXMLV2(sSQL, ref nErr, ref sError);
                gsql.closeConnection();


                we7Trace.GetInstance.escribir(0, "TraEngine - getPlantillaProcesaTraduccion", "Sale OK");
            }
            catch (Exception ex)
            {
                we7Trace.GetInstance.escribir(0, "TraEngine - getPlantillaProcesaTraduccion", "RTE Error: " + ex.Message);

                // Code 2 here becomes GetTraduccion's template, so its check on ERROR and CONFIG
                // nodes decides what the caller sees.
                xDocPlantilla = oXmlError.GetXmlError("2", "RTE Error: " + ex.Message);                
            }
            return xDocPlantilla;
        }

        /// <summary>
        /// Throws when pathBase is missing in remote mode; inside GetTraduccion this becomes error
        /// code 2.
        /// </summary>
        private void SetPathArchivosEngine(string sPathLocal)
        {
            we7Trace.GetInstance.escribir(0, "TraEngine - GetPathArchivosEngine", "Entra");

            if (gbTraduccionLocal)
            {
                // The local path is used as-is, with no Docs suffix.
                gsPathArchivosEngine = sPathLocal;
            }
            else
            {
                if (ConfigurationManager.AppSettings["pathBase"] == null)
                {
                    throw new Exception("No esta configurado en App.config pathBase para manejar los documentos de procesamiento");

                }
                else
                {
                    // For example, pathBase D:\App gives D:\App\Docs as the base, and
                    // D:\App\Docs\TraductorEngine\OrigenTraduccion for incoming documents.
                    gsPathArchivosEngine = ConfigurationManager.AppSettings["pathBase"].ToString() + "\\" + "Docs";
                }
            }
            // OrigenTraduccion is created here, together with the base folder, so an incoming
            // document can be saved there.
            gsPathArchivosOrigen = gsPathArchivosEngine + "\\" + @"TraductorEngine\OrigenTraduccion";
            if (!Directory.Exists(gsPathArchivosOrigen))
            {
                Directory.CreateDirectory(gsPathArchivosOrigen);
            }
            we7Trace.GetInstance.escribir(0, "TraEngine - GetPathArchivosEngine", "Sale OK");
        }

        /// <summary>
        /// Reports failure as false instead of throwing. Must run after SetPathArchivosEngine,
        /// since it builds on gsPathArchivosEngine.
        /// </summary>
        private bool VerificaCarpetaProcesamiento(string sPathArchivo, ref string sNombreArchivo, ref string sPrefijoArchivo
                                                , ref string sPathProcesamiento, ref string sFechaHoraProcesamiento
                                                , string sPathLocal)
        {
            try
            {
                we7Trace.GetInstance.escribir(0, "TraEngine - VerificaCarpetaProcesamiento", "Entra");

                sNombreArchivo = Path.GetFileName(sPathArchivo);
                // The prefix is the text before the first underscore; a name without one makes the
                // whole file name, extension included, the prefix.
                sPrefijoArchivo = sNombreArchivo.Split('_')[0];

                // For example, base B, id L1 and prefix FAC give
                // B\TraductorEngine\L1\yyyyMM\dd\FAC\. The trailing backslash lets callers append
                // a timestamped file name directly.
                sPathProcesamiento = gsPathArchivosEngine + "\\" + @"TraductorEngine\" + gsIdLorrinix + "\\" + DateTime.Now.ToString("yyyyMM") + "\\" + DateTime.Now.ToString("dd") + "\\" + sPrefijoArchivo + "\\";
                if (!Directory.Exists(sPathProcesamiento))
                {
                    Directory.CreateDirectory(sPathProcesamiento);
                }

                // This timestamp is the shared prefix for the moved input, the saved template and
                // the response file.
                sFechaHoraProcesamiento = System.DateTime.Now.ToString("yyyyMMdd_HHmmssfff");

                we7Trace.GetInstance.escribir(0, "TraEngine - VerificaCarpetaProcesamiento", "Sale OK");
            }
            catch (Exception ex)
            {
                we7Trace.GetInstance.escribir(0, "TraEngine - VerificaCarpetaProcesamiento", "RTE Error: " + ex.Message);
                return false;
            }
            return true;
        }

        /// <summary>
        /// Each call appends another PARAMETROS block under the root, so calling it twice on one
        /// template leaves two blocks.
        /// </summary>
        public void AdicionaInformacionProcesamiento(ref XmlDocument xDocArchivoPlantilla
                                                    , string sPathArchivo, string sNombreArchivo
                                                    , string sPrefijoArchivo, string sPathProcesamiento
                                                    , string sFechaHoraProcesamiento)
        {
            // parametros de procesamiento
            XmlNode xNodelista = xDocArchivoPlantilla.DocumentElement.AppendChild(xDocArchivoPlantilla.CreateElement("PARAMETROS"));

            //Id Lorrinix
            XmlNode newElem = xNodelista.AppendChild(xDocArchivoPlantilla.CreateElement("IdLorrinix"));
            newElem.InnerText = gsIdLorrinix;

            // path Archivo origen con los datos
            newElem = xNodelista.AppendChild(xDocArchivoPlantilla.CreateElement("PathArchivoDataOrigen"));
            // GetTraduccion passes the moved input path here, so this points into the processing
            // folder, while NombreArchivo keeps the name from before the move.
            newElem.InnerText = sPathArchivo;

            // nombre archivo origen con los datos
            newElem = xNodelista.AppendChild(xDocArchivoPlantilla.CreateElement("NombreArchivo"));
            newElem.InnerText = sNombreArchivo;

            // prefijo del archivo
            newElem = xNodelista.AppendChild(xDocArchivoPlantilla.CreateElement("PrefijoArchivo"));
            newElem.InnerText = sPrefijoArchivo;

            // path de procesamiento
            newElem = xNodelista.AppendChild(xDocArchivoPlantilla.CreateElement("PathProcesamiento"));
            newElem.InnerText = sPathProcesamiento;

            // fecha y hora de procesamiento.
            newElem = xNodelista.AppendChild(xDocArchivoPlantilla.CreateElement("FechaHoraProcesamiento"));
            newElem.InnerText = sFechaHoraProcesamiento;

        }


    }
}
