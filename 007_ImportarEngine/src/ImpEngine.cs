/*
 * Runs one import: GetXmlImport checks the input file, builds a dated processing folder, keeps a
 * copy of the input, loads the template from a local path or from the database by file prefix,
 * appends runtime PARAMETROS to it and dispatches on CONFIG/TipoArchivo to a text, JSON or query
 * migrator. When the answer carries RESPUESTA/IDPLANTILLADESTINO, the input may first be replaced
 * by data fetched over REST, is renamed after that id and the whole method runs again on it.
 * Otherwise the answer gets extra lM3PDinamicas entries and is saved in the processing folder and,
 * in non-local mode without ERROR, in the FTP folder. Most failures come back as XmlError
 * documents with codes 2 to 6.
 */
using Newtonsoft.Json;
using RestSharp;
using System;
using System.Configuration;
using System.Diagnostics;
using System.IO;
using System.Net;
using System.Xml;
using Trace;
using WE8Generales;
using WE8Persistencia;

namespace ImportarEngine
{
    /// <summary>
    /// Entry point for imports. One instance is bound to one IdLorrinix; the database connection is
    /// only set up when processing is not local.
    /// </summary>
    public class ImpEngine
    {
        //VARIABLES GLOBALES
        private readonly string gsIdLorrinix;
        /// <summary>
        /// Only created in non-local mode; GetXmlImport also uses it for the "query" token lookup.
        /// </summary>
        private conectBD goConectBD;
        /// <summary>
        /// Connection string used by getPlantillaProcesaArchivo; stays null in local mode.
        /// </summary>
        private readonly string gsConexion;
        private Clases.XmlError oXmlError = new Clases.XmlError();
        /// <summary>
        /// Selects the template source, the file-name prefix separator, the processing folder root
        /// and whether the FTP copy is written.
        /// </summary>
        private readonly bool gbProcesamientoLocal;

        /// <summary>
        /// Any failure here is only logged, so the instance keeps whatever fields were set before
        /// the exception.
        /// </summary>
        public ImpEngine(string sIdLorrinix, bool bProcesaLocal)
        {
            try
            {
                we7Trace.GetInstance.escribir(0, "ImpEngine", "Entra, instancia clase");
                // A null sIdLorrinix throws here and is swallowed by the catch, leaving
                // gsIdLorrinix null.
                gsIdLorrinix = sIdLorrinix.Trim();
                gbProcesamientoLocal = bProcesaLocal;
                if (!gbProcesamientoLocal)
                {
                    goConectBD = new conectBD(sIdLorrinix);
                    gsConexion = goConectBD.getEmpresaBDat();
                }
                we7Trace.GetInstance.escribir(0, "ImpEngine", "Sale OK");
            }
            catch (Exception ex)
            {
                we7Trace.GetInstance.escribir(0, "ImpEngine", "RTE Error: " + ex.Message);
            }
        }

        /// <summary>
        /// oProcesosEA is passed by ref because Data1 is rewritten to the renamed file when the
        /// answer redirects to another template. sPathPlantilla is used only in local mode, and
        /// sPathLocal is the processing root in local mode.
        /// </summary>
        public XmlDocument GetXmlImport(ref ProcesosEA oProcesosEA, string sPathPlantilla = "", string sPathLocal = "")
        {
            //TLS 1.2
            ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12;
            XmlDocument xRetorno = new XmlDocument();
            XmlDocument xDocArchivoPlantilla = new XmlDocument();
            XmlNode xNodeIdPlantillaDestino;
            Clases.MigrarTexto oMigrarTexto;
            Clases.MigrarJson oMigrarJson;
            Clases.MigrarQuery oMigrarQuery;

            RNGeneral oRNGeneral = new RNGeneral(oProcesosEA.IdLorrinix.Trim());

            string sNombreArchivo = string.Empty, sPrefijoArchivo = string.Empty;
            string sPathProcesamiento = string.Empty, sFechaHoraProcesamiento = string.Empty;
            // On a redirected pass this is the renamed file written by the previous pass.
            string sPathArchivo = oProcesosEA.Data1.Trim();
            try
            {
                we7Trace.GetInstance.escribir(0, "ImpEngine - GetXmlImport", "Entra");

                //comprobaciones de bases
                if (sPathPlantilla != "" && sPathLocal != "")
                {
                    if (!File.Exists(sPathPlantilla))
                    {
                        throw new Exception("No se ha encontrado el archivo de plantilla");
                    }
                }
                if (!File.Exists(sPathArchivo))
                {
                    throw new Exception("No se ha encontrado el archivo a procesar");
                }

                //Crear carpeta de procesamiento
                if (VerificaCarpetaProcesamiento(sPathArchivo, ref sNombreArchivo, ref sPrefijoArchivo, ref sPathProcesamiento, ref sFechaHoraProcesamiento, sPathLocal))
                {
                    //Copiar tal cual el archivo que llego para el procesamiento
                    File.Copy(sPathArchivo, sPathProcesamiento + sFechaHoraProcesamiento + "_ArchivoIn_" + sNombreArchivo, true);
                    // The timestamped copy of the input has already been kept; the template now
                    // comes from sPathPlantilla when local, or from the database by the file
                    // prefix.
                    if (gbProcesamientoLocal)
                    {
                        xDocArchivoPlantilla = new XmlDocument();
                        xDocArchivoPlantilla.Load(sPathPlantilla);
                    }
                    else
                    {//Obtener y cargar plantilla que procesa archivo
                        xDocArchivoPlantilla = getPlantillaProcesaArchivo(sPrefijoArchivo);
                    }
                    // Proceeds only if the template is not an error document and has both
                    // PROCESAMIENTO/CONFIG and PROCESAMIENTO/PLANTILLA.
                    if (xDocArchivoPlantilla.DocumentElement.SelectSingleNode("ERROR") == null && xDocArchivoPlantilla.DocumentElement.SelectSingleNode("CODREP/INFO/PROCESAMIENTO/CONFIG") != null && xDocArchivoPlantilla.DocumentElement.SelectSingleNode("CODREP/INFO/PROCESAMIENTO/PLANTILLA") != null)
                    {
                        //Adicionar información para el procesamiento
                        AdicionaInformacionProcesamiento(ref xDocArchivoPlantilla, sPathArchivo, sNombreArchivo, sPrefijoArchivo, sPathProcesamiento, sFechaHoraProcesamiento);

                        // Saved after PARAMETROS is appended, so the kept copy shows the exact
                        // runtime values the migrator received.
                        xDocArchivoPlantilla.Save(sPathProcesamiento + sFechaHoraProcesamiento + "_Plantilla_" + sNombreArchivo.Split('.')[0] + ".xml");
                        if (xDocArchivoPlantilla.DocumentElement.SelectSingleNode("CODREP/INFO/PROCESAMIENTO/CONFIG/TipoArchivo") != null)
                        {
                            // ToUpper makes the TipoArchivo value case-insensitive, e.g. "json"
                            // selects the JSON case.
                            string sTipoArch = xDocArchivoPlantilla.DocumentElement.SelectSingleNode("CODREP/INFO/PROCESAMIENTO/CONFIG/TipoArchivo").InnerText.ToUpper();
                            switch (sTipoArch)
                            {
                                case "TXT":
                                    oMigrarTexto = new Clases.MigrarTexto();
                                    xRetorno = oMigrarTexto.ProcesaArchivoTxt(xDocArchivoPlantilla);
                                    break;

                                case "JSON":
                                    oMigrarJson = new Clases.MigrarJson();
                                    xRetorno = oMigrarJson.ProcesaArchivoJson(xDocArchivoPlantilla);
                                    break;
                                // Returns at once, skipping redirect handling, the added dynamics
                                // and both output saves.
                                case "UPD-INS":
                                    oMigrarQuery = new Clases.MigrarQuery();
                                    xRetorno = oMigrarQuery.procesaArchivoInsUpd(xDocArchivoPlantilla);
                                    return xRetorno;
                                // Returns at once like UPD-INS, so no redirect or output saving
                                // follows.
                                case "QUERY":
                                    oMigrarQuery = new Clases.MigrarQuery();
                                    xRetorno = oMigrarQuery.ProcesaArchivoQuery(xDocArchivoPlantilla);
                                    return xRetorno;

                                default:
                                    we7Trace.GetInstance.escribir(0, "ImpEngine - GetXmlImport", "Sale con error: Tipo de archivo sin implementar, configuracion < TipoArchivo >= " + sTipoArch);
                                    xRetorno = oXmlError.GetXmlError("6", "Tipo de archivo sin implementar, configuracion <TipoArchivo>=" + sTipoArch);
                                    break;
                            }
                            we7Trace.GetInstance.escribir(0, "ImpEngine - GetXmlImport", "Sale OK");
                        }
                        else
                        {
                            we7Trace.GetInstance.escribir(0, "ImpEngine - GetXmlImport", "Sale con error: No se encuentra en plantilla configuracion de <TipoArchivo>");
                            xRetorno = oXmlError.GetXmlError("5", "No se encuentra en plantilla configuracion de <TipoArchivo>");
                        }
                    }
                    else
                    {
                        // The rejected template, possibly an error document, is still saved for
                        // inspection before error "4" is returned.
                        xDocArchivoPlantilla.Save(sPathProcesamiento + sFechaHoraProcesamiento + "Plantilla_" + sNombreArchivo.Split('.')[0] + ".xml");
                        we7Trace.GetInstance.escribir(0, "ImpEngine - GetXmlImport", "Sale con error: getPlantillaProcesaArchivo no carga xml de plantilla");
                        xRetorno = oXmlError.GetXmlError("4", "getPlantillaProcesaArchivo no carga xml de plantilla");
                    }
                }
                else
                {
                    we7Trace.GetInstance.escribir(0, "ImpEngine - GetXmlImport", "Sale con error: Error al llamar funcion VerificaCarpetaProcesamiento");
                    xRetorno = oXmlError.GetXmlError("3", "Error al llamar funcion VerificaCarpetaProcesamiento, verificar trace");
                }
            }
            catch (Exception e)
            {
                we7Trace.GetInstance.escribir(0, "ImpEngine - GetXmlImport", "RTE Error: " + e.Message);
                xRetorno = oXmlError.GetXmlError("2", "RTE Error: " + e.Message);
            }

            // This stage runs even after the first stage produced an error document, and works on
            // whatever xRetorno holds.
            try
            {
                //#DINAMICO
                xNodeIdPlantillaDestino = xRetorno.SelectSingleNode("RESPUESTA/IDPLANTILLADESTINO");
                // A redirect: the answer names another template that must process the same, or
                // freshly fetched, data.
                if (xNodeIdPlantillaDestino != null)
                {
                    we7Trace.GetInstance.escribir(0, "ImpEngine - GetXmlImport", "IDPLANTILLADESTINO: " + xNodeIdPlantillaDestino.InnerText);
                    string sPathArchivoNuevo = sPathProcesamiento + xNodeIdPlantillaDestino.InnerText + "@" + DateTime.Now.ToString("yyyyMMdd_HHmmss") + ".json";
                    // Only a present, non-empty GETDATA causes a download; otherwise the existing
                    // input file is just renamed.
                    if (xRetorno.SelectSingleNode("RESPUESTA/GETDATA") != null && xRetorno.SelectSingleNode("RESPUESTA/GETDATA").InnerText != "")
                    {
                        string sFormatoGetData = xRetorno.SelectSingleNode("RESPUESTA/GETDATA").InnerText;
                        we7Trace.GetInstance.escribir(1, "ImpEngine - GetXmlImport", "GETDATA antes: " + sFormatoGetData);

                        // {ID} in the URL is replaced by the PATHJSON attribute of GETDATA.
                        if (sFormatoGetData.Contains("{ID}"))
                            sFormatoGetData = sFormatoGetData.Replace("{ID}", xRetorno.SelectSingleNode("RESPUESTA/GETDATA").Attributes["PATHJSON"].Value);
                        we7Trace.GetInstance.escribir(1, "ImpEngine - GetXmlImport", "GETDATA despues: " + sFormatoGetData);

                        // The form of ACCESSTOKEN picks the authentication style: "http..." for a
                        // refresh-token exchange, "query..." for a database-stored token, anything
                        // else used verbatim.
                        string sAccessToken = xRetorno.SelectSingleNode("RESPUESTA/GETDATA").Attributes["ACCESSTOKEN"].Value;
                        we7Trace.GetInstance.escribir(1, "ImpEngine - GetXmlImport", "accessToken: [oculto]");

                        RestClient client;
                        RestRequest request;
                        IRestResponse irResponse;
                        if (sAccessToken.StartsWith("http"))
                        {
                            string[] arrayTokens = sAccessToken.Split('@');//url@client_id@client_secret@refresh_token
                            // The refresh grant body is built from parts 1 to 3; fewer than four
                            // '@'-separated parts throws and ends in the catch below.
                            string sAccessTokenInterno = "{\"grant_type\": \"refresh_token\",\"client_id\": \"" + arrayTokens[1] + "\",\"client_secret\": \"" + arrayTokens[2] + "\",\"refresh_token\": \"" + arrayTokens[3] + "\"}";
                            client = new RestClient(arrayTokens[0]);
                            request = new RestRequest(Method.POST);
                            request.AddHeader("content-type", "application/json");
                            request.AddParameter("application/json", sAccessTokenInterno, ParameterType.RequestBody);
                            irResponse = client.Execute(request);
                            // The access_token from the token endpoint's JSON reply becomes the
                            // Bearer header of the GET to the data URL.
                            var jsonResponse = Newtonsoft.Json.Linq.JObject.Parse(irResponse.Content);
                            client = new RestClient(sFormatoGetData);
                            request = new RestRequest(Method.GET);
                            request.AddHeader("Authorization", "Bearer " + jsonResponse["access_token"].ToString());
                            irResponse = client.Execute(request);
                            we7Trace.GetInstance.escribir(1, "ImpEngine - GetXmlImport", "response GETDATA: " + irResponse.Content);
                        }
                        else
                        {
                            // The "query" form is query@IdLorrinix@IDCONEXION@TRX. The stored
                            // RPTEMPLATEOUT value becomes the bearer token. It needs goConectBD,
                            // so it fails in local mode.
                            if (sAccessToken.StartsWith("query"))
                            {
                                string sInfoTrx = sAccessToken.Split('@')[1];
                                string idConexion = sAccessToken.Split('@')[2];
                                string idTrx = sAccessToken.Split('@')[3];
                                XmlDocument xDocLoadPerfil = new XmlDocument();
                                string sConexionToken = goConectBD.getEmpresaBDat();

                                long iNumeroCampos = 0;
                                string sMensajeError = "";

                                //Obtener info de la consulta V3
                                GSQL oGSQLQuery = new GSQL(sConexionToken);

                                // FOR XML PATH('RESPUESTA') shapes the result so that
                                // RPTEMPLATEOUT is read as RESPUESTA/RPTEMPLATEOUT below.
                                object oQuery = "SELECT RPTEMPLATEOUT FROM TRXINTEGRACIONES WITH(NOLOCK) WHERE IdLorrinix = '" + sInfoTrx.Replace("'", "''") + "' AND IDCONEXION = '" + idConexion.Replace("'", "''") + "' AND TRX = '" + idTrx.Replace("'", "''") + "' for xml PATH('RESPUESTA'), TYPE";

                                xDocLoadPerfil = oGSQLQuery.sql_SeleccionRegistrosXMLV2(oQuery.ToString(), ref iNumeroCampos, ref sMensajeError);
                                sAccessToken = "Bearer " + xDocLoadPerfil.SelectSingleNode("RESPUESTA/RPTEMPLATEOUT").InnerText;
                                we7Trace.GetInstance.escribir(1, "ImpEngine - GetXmlImport", "TOKEN: [oculto]");
                            }
                            // For a non-"query", non-"http" value, sAccessToken is sent exactly as
                            // configured.
                            client = new RestClient(sFormatoGetData);
                            request = new RestRequest(Method.GET);
                            request.AddHeader("content-type", "application/json");
                            we7Trace.GetInstance.escribir(1, "ImpEngine - GetXmlImport", "getdata: " + sFormatoGetData);
                            we7Trace.GetInstance.escribir(1, "ImpEngine - GetXmlImport", "response tokenname: " + xRetorno.SelectSingleNode("RESPUESTA/GETDATA").Attributes["ACCESSTOKENNAME"].Value);
                            we7Trace.GetInstance.escribir(1, "ImpEngine - GetXmlImport", "response apikeyname: " + xRetorno.SelectSingleNode("RESPUESTA/GETDATA").Attributes["APIKEYNAME"].Value);
                            we7Trace.GetInstance.escribir(1, "ImpEngine - GetXmlImport", "response apikey: [oculto]");
                            // Header names come from ACCESSTOKENNAME and APIKEYNAME; those
                            // attributes and APIKEY must exist, or .Value throws and the catch
                            // below only logs it.
                            request.AddHeader(xRetorno.SelectSingleNode("RESPUESTA/GETDATA").Attributes["ACCESSTOKENNAME"].Value, sAccessToken);
                            request.AddHeader(xRetorno.SelectSingleNode("RESPUESTA/GETDATA").Attributes["APIKEYNAME"].Value, xRetorno.SelectSingleNode("RESPUESTA/GETDATA").Attributes["APIKEY"].Value);
                            irResponse = client.Execute(request);
                            we7Trace.GetInstance.escribir(1, "ImpEngine - GetXmlImport", "response GETDATA: " + irResponse.ErrorMessage + ":" + irResponse.Content);
                        }
                        //Guardar la data que se obtuvo
                        File.Delete(sPathArchivo);
                        Trace.we7Trace.GetInstance.escribir(3, "GetXmlImport", "Borre el archivo  " + sPathArchivo);
                        File.WriteAllText(sPathArchivo, irResponse.Content);
                        Trace.we7Trace.GetInstance.escribir(3, "GetXmlImport", "Escribi: " + irResponse.Content);
                    }
                    //Mover archivo a preprocesamiento
                    oProcesosEA.Data1 = sPathArchivoNuevo;
                    sPrefijoArchivo = xNodeIdPlantillaDestino.InnerText;
                    File.Move(sPathArchivo, sPathArchivoNuevo);
                    Trace.we7Trace.GetInstance.escribir(3, "GetXmlImport", "Movi el archivo de " + sPathArchivo + " a " + sPathArchivoNuevo);
                    // Recursion continues while each answer carries IDPLANTILLADESTINO; the
                    // deepest pass's result replaces this one.
                    xRetorno = GetXmlImport(ref oProcesosEA, sPathPlantilla, sPathLocal);
                }
                else
                {

                    // Only non-redirected answers get the dynamics and are saved.
                    agregarDinamicasMigracionProcesos(xDocArchivoPlantilla, ref xRetorno);
                    //!#DINAMICO 

                    xRetorno.Save(sPathProcesamiento + sFechaHoraProcesamiento + "_RespImpEngine_" + sNombreArchivo.Split('.')[0] + ".xml");
                    // The FTP copy is written only in non-local mode and only for answers without
                    // ERROR at their root.
                    if (!gbProcesamientoLocal)
                    {
                        //Grabar el XML procesado en blanco en la carpeta FTP para que el querys se encarge de reemplazar variables
                        if (xRetorno.DocumentElement.SelectSingleNode("ERROR") == null)
                        {
                            // '@' in the pathFTP setting is replaced by the instance's IdLorrinix
                            // to form the target folder.
                            string sPathGrabaFTP = ConfigurationManager.AppSettings["pathFTP"].ToString().Replace("@", gsIdLorrinix) + @"\";
                            // The name is the upper-cased PrefijoGeneracion, a timestamp and
                            // IdLorrinix; a template without PrefijoGeneracion throws here and is
                            // only logged.
                            string sNombreSalida = xDocArchivoPlantilla.DocumentElement.SelectSingleNode("CODREP/INFO/PROCESAMIENTO/CONFIG/PrefijoGeneracion").InnerText.Trim().ToUpper() + "_" + DateTime.Now.ToString("yyyyMMdd_HHmmss") + "_" + gsIdLorrinix + ".xml";
                            xRetorno.Save(sPathGrabaFTP + sNombreSalida);
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                // Errors in the redirect or save stage are only logged; xRetorno is returned as it
                // stood when the exception occurred.
                we7Trace.GetInstance.escribir(0, "ImpEngine - GetXmlImport", "RTE Error catch: " + ex.Message);
                we7Trace.GetInstance.escribir(0, "ImpEngine - GetXmlImport", "RTE Error catch linea: " + new StackTrace(ex, true).GetFrame(0).GetFileLineNumber().ToString());
            }

            return xRetorno;
        }

        //#DINAMICO
        public void agregarDinamicasMigracionProcesos(XmlDocument xDocArchivoPlantilla, ref XmlDocument xDocRespImpEngine)
        {

            we7Trace.GetInstance.escribir(0, "ImpEngine - agregarDinamicasMigracionProcesos", "Entró");


            // Applies only when PrefijoGeneracion is exactly "MIGPROCESOSM3"; each RESPUESTA/M3P
            // then gets lM3PDinamicas children with Nombre/Valor attributes.
            if (preguntarValorInnerText(xDocArchivoPlantilla.DocumentElement.SelectSingleNode("CODREP/INFO/PROCESAMIENTO/CONFIG/PrefijoGeneracion"), "MIGPROCESOSM3", "="))
            {
                XmlAttribute xMiAtributo;
                XmlNode xMiDinamica;
                XmlNode xM3P;

                // The appended children are lM3PDinamicas, not M3P, so re-evaluating the node list
                // on each iteration keeps the same count.
                for (int i = 0; i < xDocRespImpEngine.SelectNodes("RESPUESTA/M3P").Count; i++)
                {
                    xM3P = xDocRespImpEngine.SelectNodes("RESPUESTA/M3P")[i];
                    // With comparison "" this is true whenever AccionesAdicionales exists, even if
                    // its text is empty, and that text is copied into Valor.
                    if (preguntarValorInnerText(xDocArchivoPlantilla.DocumentElement.SelectSingleNode("CODREP/INFO/PROCESAMIENTO/CONFIG/AccionesAdicionales"),""))
                    {
                        we7Trace.GetInstance.escribir(0, "ImpEngine - agregarDinamicasMigracionProcesos", "Agregar AccionesAdicionales");
                        xMiDinamica = xDocRespImpEngine.CreateElement("lM3PDinamicas");

                        xMiAtributo = xDocRespImpEngine.CreateAttribute("Nombre");
                        xMiAtributo.InnerText = "AccionesAdicionales";
                        xMiDinamica.Attributes.Append(xMiAtributo);

                        xMiAtributo = xDocRespImpEngine.CreateAttribute("Valor");
                        xMiAtributo.InnerText = xDocArchivoPlantilla.DocumentElement.SelectSingleNode("CODREP/INFO/PROCESAMIENTO/CONFIG/AccionesAdicionales").InnerText;
                        xMiDinamica.Attributes.Append(xMiAtributo);
                        
                        xM3P.AppendChild(xMiDinamica);
                    }
                    // Case-sensitive match: "true" or "True" adds nothing.
                    if (preguntarValorInnerText(xDocArchivoPlantilla.DocumentElement.SelectSingleNode("CODREP/INFO/PROCESAMIENTO/CONFIG/GetProcesoBD"), "TRUE", "="))
                    {
                        we7Trace.GetInstance.escribir(0, "ImpEngine - agregarDinamicasMigracionProcesos", "Agregar GetProcesoBD");
                        xMiDinamica = xDocRespImpEngine.CreateElement("lM3PDinamicas");

                        xMiAtributo = xDocRespImpEngine.CreateAttribute("Nombre");
                        xMiAtributo.InnerText = "GetProcesoBD";
                        xMiDinamica.Attributes.Append(xMiAtributo);

                        xMiAtributo = xDocRespImpEngine.CreateAttribute("Valor");
                        xMiAtributo.InnerText = "TRUE";
                        xMiDinamica.Attributes.Append(xMiAtributo);

                        xM3P.AppendChild(xMiDinamica);

                        // AccionesMerge is added only inside the GetProcesoBD branch; without
                        // GetProcesoBD = "TRUE" it is ignored.
                        if (preguntarValorInnerText(xDocArchivoPlantilla.DocumentElement.SelectSingleNode("CODREP/INFO/PROCESAMIENTO/CONFIG/AccionesMerge"), ""))
                        {
                            we7Trace.GetInstance.escribir(0, "ImpEngine - agregarDinamicasMigracionProcesos", "Agregar AccionesMerge");
                            xMiDinamica = xDocRespImpEngine.CreateElement("lM3PDinamicas");

                            xMiAtributo = xDocRespImpEngine.CreateAttribute("Nombre");
                            xMiAtributo.InnerText = "AccionesMerge";
                            xMiDinamica.Attributes.Append(xMiAtributo);

                            xMiAtributo = xDocRespImpEngine.CreateAttribute("Valor");
                            xMiAtributo.InnerText = xDocArchivoPlantilla.DocumentElement.SelectSingleNode("CODREP/INFO/PROCESAMIENTO/CONFIG/AccionesMerge").InnerText;
                            xMiDinamica.Attributes.Append(xMiAtributo);

                            xM3P.AppendChild(xMiDinamica);
                        }
                    }
                }
            }

            we7Trace.GetInstance.escribir(0, "ImpEngine - agregarDinamicasMigracionProcesos", "Salió");
        }

        /// <summary>
        /// A null node is always false. "=" and "!=" compare InnerText ordinally with valor, e.g.
        /// text "TRUE" against "true" with "=" gives false. "" returns true without looking at
        /// valor, and any other comparison string gives false.
        /// </summary>
        public bool preguntarValorInnerText(XmlNode xNode, string valor, string tipoComparacion="")
        {
            if(xNode != null)
            {
                switch (tipoComparacion)
                {
                    //Valor exacto
                    case "=":
                        if (xNode.InnerText == valor)
                            return true;
                        break;
                    //No accion o accion adicional vacia
                    case "!=":
                        if (xNode.InnerText != valor)
                            return true;
                        break;
                    //Indiferente ya sea accion adicional vacia o con valor
                    case "":
                        return true;
                    default:
                        break;
                }
            }
            return false;
        }
        //!#DINAMICO

        public XmlDocument getPlantillaProcesaArchivo(string PrefijoArchivo)
        {
            long iNumeroCampos;
            GSQL oGSQLQuery;
            string sQuery;
            string sMensajeError = "";
            XmlDocument xRetorno;
            try
            {
                we7Trace.GetInstance.escribir(0, "ImpEngine - getPlantillaProcesaArchivo", "Entra");
                // Only reached in non-local mode, where gsConexion was resolved by the
                // constructor.
                oGSQLQuery = new GSQL(gsConexion);
                //Obtener los datos del requerimiento
                sQuery = "SELECT CAST(CODREP.Codigo AS xml) AS INFO FROM CodReportes CODREP INNER JOIN RPTemplate rp ON rp.IdCodigo=CODREP.IdCodigo WHERE rp.IdLorrinix='" + gsIdLorrinix.Replace("'", "''") + "' AND rp.IdRep='" + PrefijoArchivo.Replace("'", "''") + "' FOR XML AUTO, ROOT ('RESPUESTA')";
                iNumeroCampos = 0;
                // The caller expects the template under CODREP/INFO/PROCESAMIENTO of the returned
                // root; a query with no match fails those checks and gives error "4".
                xRetorno = oGSQLQuery.sql_SeleccionRegistrosXMLV2(sQuery, ref iNumeroCampos, ref sMensajeError);
                // If the query throws, closeConnection is not reached and an error document with
                // code "2" is returned instead.
                oGSQLQuery.closeConnection();
                we7Trace.GetInstance.escribir(0, "ImpEngine - getPlantillaProcesaArchivo", "Sale OK");
            }
            catch (Exception e)
            {
                we7Trace.GetInstance.escribir(0, "ImpEngine - getPlantillaProcesaArchivo", "RTE Error: " + e.Message);
                xRetorno = oXmlError.GetXmlError("2", "RTE Error: " + e.Message);
            }

            return xRetorno;
        }

        /// <summary>
        /// Fills the ref outputs the caller needs for every later path: file name, prefix,
        /// processing folder and timestamp. It returns false after logging any exception, which
        /// GetXmlImport turns into error "3".
        /// </summary>
        private bool VerificaCarpetaProcesamiento(string sPathArchivo, ref string sNombreArchivo, ref string sPrefijoArchivo, ref string sPathProcesamiento, ref string sFechaHoraProcesamiento, string sPathLocal)
        {
            try
            {
                we7Trace.GetInstance.escribir(0, "ImpEngine - VerificaCarpetaProcesamiento", "Entra");
                sNombreArchivo = Path.GetFileName(sPathArchivo);
                if(gbProcesamientoLocal)
                {
                    // Local files use the text before the first '_', e.g. "VENTAS_0001.txt" gives
                    // "VENTAS".
                    sPrefijoArchivo = sNombreArchivo.Split('_')[0];
                }
                else
                {
                    sPrefijoArchivo = sNombreArchivo.Split('@')[0];
                }
                string sFolderProcesamiento;
                if (gbProcesamientoLocal)
                {
                    sFolderProcesamiento = sPathLocal;
                }
                else
                {
                    // Without a pathBase setting, non-local processing cannot start and returns
                    // false.
                    if (ConfigurationManager.AppSettings["pathBase"] == null)
                    {
                        throw new Exception("No esta configurado en App.config pathBase para manejar los documentos de procesamiento");
                    }
                    sFolderProcesamiento = ConfigurationManager.AppSettings["pathBase"].ToString() + @"\Docs";
                }

                // Result: root\ImportarEngine\<IdLorrinix>\yyyyMM\dd\<prefix>\, with a trailing
                // backslash so callers append file names directly.
                sPathProcesamiento = sFolderProcesamiento + @"\ImportarEngine\" + gsIdLorrinix + @"\" + DateTime.Now.ToString("yyyyMM") + @"\" + DateTime.Now.ToString("dd") + @"\" + sPrefijoArchivo + @"\";

                if (!Directory.Exists(sPathProcesamiento))
                {
                    Directory.CreateDirectory(sPathProcesamiento);
                }
                // One timestamp per pass prefixes all files this pass saves, which groups them in
                // the folder.
                sFechaHoraProcesamiento = DateTime.Now.ToString("yyyyMMdd_HHmmss");

                we7Trace.GetInstance.escribir(0, "ImpEngine - VerificaCarpetaProcesamiento", "Sale OK");
            }
            catch (Exception e)
            {
                we7Trace.GetInstance.escribir(0, "ImpEngine - VerificaCarpetaProcesamiento", "RTE Error: " + e.Message);
                return false;
            }
            return true;
        }

        /// <summary>
        /// Appends a new PARAMETROS element under the template root carrying this run's values;
        /// migrators such as MigrarJson read PathArchivo from it. Each pass loads a fresh template,
        /// so the element is added once per loaded document.
        /// </summary>
        public void AdicionaInformacionProcesamiento(ref XmlDocument xDocArchivoPlantilla, string sPathArchivo, string sNombreArchivo, string sPrefijoArchivo, string sPathProcesamiento, string sFechaHoraProcesamiento)
        {
            XmlNode xNodehijo;
            XmlNode xNodelista = xDocArchivoPlantilla.DocumentElement.AppendChild(xDocArchivoPlantilla.CreateElement("PARAMETROS"));

            xNodehijo = xNodelista.AppendChild(xDocArchivoPlantilla.CreateElement("IdLorrinix"));
            xNodehijo.InnerText = gsIdLorrinix;

            xNodehijo = xNodelista.AppendChild(xDocArchivoPlantilla.CreateElement("PathArchivo"));
            xNodehijo.InnerText = sPathArchivo;

            xNodehijo = xNodelista.AppendChild(xDocArchivoPlantilla.CreateElement("NombreArchivo"));
            xNodehijo.InnerText = sNombreArchivo;

            xNodehijo = xNodelista.AppendChild(xDocArchivoPlantilla.CreateElement("PrefijoArchivo"));
            xNodehijo.InnerText = sPrefijoArchivo;

            xNodehijo = xNodelista.AppendChild(xDocArchivoPlantilla.CreateElement("PathProcesamiento"));
            xNodehijo.InnerText = sPathProcesamiento;

            xNodehijo = xNodelista.AppendChild(xDocArchivoPlantilla.CreateElement("FechaHoraProcesamiento"));
            xNodehijo.InnerText = sFechaHoraProcesamiento;
        }
    }//class
}//nameSpace
