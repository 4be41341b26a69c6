/*
 * Exports documents for the company whose id the instance holds, and returns results as RESPUESTA
 * XML with an ERROR code and a DESCRIPCION. exportarArchivo finds a loan's latest diary and
 * fetches its XML through SP_EXPORTARDIARIO. exportarCarpetaxSolicitud builds a request's document
 * folder from the company's configDoc JSON. Each SubCarpetas entry renders a report, copies the
 * newest file, merges PDFs or copies every file that the FileSystem table marks ACT. The result is
 * then zipped. For a sales project, each loan's folder is first copied into a project folder, and
 * that folder is zipped afterwards.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Xml;
using System.Data;
using System.Data.SqlClient;
using System.Configuration;
using Newtonsoft.Json.Linq;
using iTextSharp.text.pdf;
using System.IO.Compression;
using iTextSharp.text;
using ServGenerales.Negocio;
using WE8Generales;

using Trace;




namespace Documentos.Negocio
{
    /// <summary>
    /// Exports a loan request's document folder according to the per-company configDoc JSON, and
    /// exports ledger diaries as XML. Every instance is bound to one company through gsIdLorrinix.
    /// </summary>
    public class RNExportar
    {
        /// <summary>
        /// Company id sent to every query and stored procedure; generarDcoumentos also builds the
        /// config file name from it, trimmed and upper-cased.
        /// </summary>
        private string gsIdLorrinix;
        /// <summary>
        /// Connection string read once at construction and given to each new GSQL in
        /// procesarUltimaFacturacion, listarProyectos and CargaDocJson.
        /// </summary>
        private string gsConexion;
        /// <summary>
        /// Kept so that generarDcoumentos, LlenarVector, ultimo_archivo and tipo_todos can read the
        /// company connection string again with getEmpresaBDat.
        /// </summary>
        private WE8Persistencia.conectBD goConectBD;
        #region constructor
        /// <summary>
		/// Constructor de la clase RNExportar
		/// </summary>
		/// <param name="isIdLorrinix">Identificador de la empresa</param>
		public RNExportar( string isIdLorrinix )
        {
            gsIdLorrinix = isIdLorrinix;
            // The conectBD must be built from the id before the connection string can be read from
            // it on the next line.
            goConectBD = new WE8Persistencia.conectBD(gsIdLorrinix);
            gsConexion = goConectBD.getEmpresaBDat();
        }
        #endregion
        /// <summary>
		/// Exportación de archivos según el tipo solicitado.
		/// </summary>
		/// <param name="jParams">Objeto de solicitud de exportación</param>
		/// <returns></returns>
        public XmlDocument exportarArchivo(JObject jParams)
        {
            // A request without TIPOXML gives a null token, so ToString throws
            // NullReferenceException; no catch here stops it from reaching the caller.
            switch (jParams["TIPOXML"].ToString())
            {
                // "UF" is the only type handled.
                case "UF":
                    return this.procesarUltimaFacturacion(jParams);
                
                // Any other type gets an XmlDocument with no root element, not a RESPUESTA error
                // document.
                default:
                    return new XmlDocument();
            }
        }
        /// <summary>
        /// Looks up the highest IdDiario recorded for the loan, then reuses the same command and
        /// connection to fetch that diary's XML.
        /// </summary>
        private XmlDocument procesarUltimaFacturacion(JObject jParams)
        {
            string sqlCommand;
            string Observacion = "";
            long error = 0;
            WE8Persistencia.GSQL loSQL = new WE8Persistencia.GSQL(gsConexion);
            // The text query must run on this command before getXMLDiario turns it into a
            // stored-procedure call.
            SqlCommand oCmdEjecutar = loSQL.crearComando(ref error, ref Observacion);
            // Both values pass through escaparSql, which doubles each apostrophe, so "ab'c" is
            // sent as 'ab''c' and stays inside the literal.
            sqlCommand = "select top 1 IdDiario from proycausardetalle with(nolock) where IdLorrinix='" + escaparSql(this.gsIdLorrinix) + "' and IdPrestamo='" + escaparSql(jParams["idPrestamo"].ToString()) + "' order by IdDiario desc";
            string idDiario = loSQL.sql_SeleccionValor(sqlCommand, oCmdEjecutar, ref error, ref Observacion);
            // getXMLDiario closes loSQL itself and returns null when the procedure reports an
            // error, so exportarArchivo can return null.
            XmlDocument docXMLData = this.getXMLDiario(idDiario, oCmdEjecutar, loSQL);
            loSQL.closeConnection();
            return docXMLData;
        }
        /// <summary>
		/// Obtiene el XML del diario indicado mediante el procedimiento SP_EXPORTARDIARIO
		/// </summary>
		/// <param name="idDiario">Identificador del diario</param>
		/// <param name="oCmdEjecutar">Comando a utilizar</param>
		/// <param name="loSQL">Conexión a utilizar</param>
		/// <returns></returns>
        public XmlDocument getXMLDiario(string idDiario, SqlCommand oCmdEjecutar, WE8Persistencia.GSQL loSQL)
        {
            long error = 0;
            string observacion = string.Empty;
            // getXMLDiario reconfigures the caller's command as SP_EXPORTARDIARIO and adds its two
            // parameters without clearing the collection, unlike listarProyectos and CargaDocJson.
            // The command should therefore carry no parameters beforehand.
            XmlDocument xmlData;
            {
                SqlParameter oSPr = new SqlParameter();

                oCmdEjecutar.CommandType = CommandType.StoredProcedure;
                oCmdEjecutar.CommandText = "SP_EXPORTARDIARIO";

                oSPr = oCmdEjecutar.Parameters.Add("@IDKATIOS", SqlDbType.VarChar);
                oSPr.Value = this.gsIdLorrinix;
                oSPr = oCmdEjecutar.Parameters.Add("@IDDIARIO", SqlDbType.VarChar);
                oSPr.Value = idDiario;

                // The explicit-XML result of the procedure becomes the returned document; error
                // and observacion come back by reference.
                xmlData = loSQL.sql_SeleccionRegistrosXMLExplicit(oCmdEjecutar, ref error, ref observacion);

                // The connection is closed before the result is checked, so the caller's command
                // cannot run again on it.
                loSQL.closeConnection();

                // On failure the result is null, with no error document; the observacion text is
                // dropped.
                if (error != 0)
                {
                    return null;
                }

                return xmlData;
            }
        }

        /// <summary>
        /// Exportar carpeta de documentos de la solicitud o del proyecto de ventas
        /// POST: Solicitud
        /// </summary>
        /// <param name="jParamsBody">Objeto con los 2 parámetros IdSolicitud (string) e IdProceso (string)</param>
        /// <returns>Objeto json</returns>
        public XmlDocument exportarCarpetaxSolicitud(JObject jParamsBody)
        {
            Trace.we7Trace.GetInstance.escribir(1, "exportarCarpetaxSolicitud", "Entro: " + JObject.FromObject(jParamsBody).ToString());
            XmlDocument docOut = new XmlDocument();

            string sIdSolicitud = "";
            string sIdProceso = "";

            try
            {
                // A missing IdSolicitud or IdProceso key makes ToString throw, which the catch
                // below reports as error 1000.
                sIdSolicitud = jParamsBody["IdSolicitud"].ToString();
                sIdProceso = jParamsBody["IdProceso"].ToString();


                // SOLICITUDES and SOLICITUD take the same path and end in a zip of the request
                // folder. VENTAS treats IdSolicitud as a sales project id. Any other value returns
                // a document with no root.
                switch (sIdProceso)
                {
                    case "SOLICITUDES":
                        // The empty project name makes generarDcoumentos zip the request folder
                        // instead of copying it into a project folder.
                        docOut = generarDcoumentos(sIdSolicitud,sIdProceso, "");
                        break;
                    case "SOLICITUD":
                        docOut = generarDcoumentos(sIdSolicitud, sIdProceso, "");
                        break;
                    case "VENTAS":
                        docOut = generateCarpetaVentas(sIdSolicitud);
                        break;
                }
            }
            catch (Exception exp)
            {
                Trace.we7Trace.GetInstance.escribir(1, "exportarCarpetaxSolicitud", "Error: " + exp.Message);
                // Error 1000 marks failures caught at this level, including exceptions that leave
                // generateCarpetaVentas before its own try, such as the project file read in
                // obtenerProyecto.
                docOut.LoadXml("<RESPUESTA><ERROR>1000</ERROR><DESCRIPCION>" + exp.Message + "</DESCRIPCION></RESPUESTA>");
                return docOut;
            }
            Trace.we7Trace.GetInstance.escribir(1, "exportarCarpetaxSolicitud", "Salio");
            return docOut;
        }

        /// <summary>
        /// Exports every loan request of a sales project into one folder named after the project,
        /// zips it, and reports progress through a ProcesosEA record.
        /// </summary>
        private XmlDocument generateCarpetaVentas(string sCtivoProceso)
        {
            XmlDocument docOut = new XmlDocument();
            // obtenerProyecto runs outside the try, so its exceptions go to
            // exportarCarpetaxSolicitud. When no project is found it returns {}, and the
            // EncabezadoProyecto lookups below then throw and are reported as 1001.
            JObject jDataInfo = obtenerProyecto("VENTAS", sCtivoProceso);
            RNGeneral loRN = new RNGeneral(this.gsIdLorrinix);
            ProcesosEA loProc = new ProcesosEA(this.gsIdLorrinix);
            try
            {
                // The project id becomes a folder and zip name, so path separators, "." and ".."
                // are rejected here.
                validarNombreArchivo(sCtivoProceso);
                loProc.Data1 = "";
                loProc.TDoc = jDataInfo["EncabezadoProyecto"]["TDocUsuario"].ToString();
                loProc.NDoc = jDataInfo["EncabezadoProyecto"]["NDocUsuario"].ToString();
                loProc.Estado = "PROCESO";
                loProc.TipoArchivo = 1;
                loProc.Avance = 0;
                loProc.IdPlantilla = "1";
                loProc.TipoProceso = "EXPORTAR";
                loProc.TipoServicio = "EXPORTAR";
                loProc.NombreArchivoE = "Documentos solicitud " + jDataInfo["EncabezadoProyecto"]["CtivoVenta"].ToString();
                // The record returned by addProcesosEa replaces loProc and is the one that
                // updateProceso changes after each loan.
                loProc = loProc.addProcesosEa(loProc);

                if (jDataInfo != null)
                {
                    if (jDataInfo != null)
                    {
                        JToken jlstPrestamos = jDataInfo["DetalleProyecto"];
                        if (jlstPrestamos != null && jlstPrestamos is JArray)
                        {
                            foreach (JToken jPrest in jlstPrestamos)
                            {
                                // Each loan's Solicitud is exported with VENTAS, which copies its
                                // folder into PathDestino\project. docOut keeps only the last
                                // loan's result.
                                docOut = generarDcoumentos(jPrest["PrestamoOferta"]["Solicitud"].ToString(), "VENTAS", sCtivoProceso);
                                // Integer division: with 3 loans each step adds 100/3 = 33,
                                // reaching 99 until the final update sets 100; with more than 100
                                // loans the step is 0.
                                loProc.Avance = loProc.Avance + (100 / jlstPrestamos.Count());
                                loRN.updateProceso(loProc);
                            }
                            // After a VENTAS call succeeds, DESCRIPCION holds PathDestino\project.
                            // Appending ".zip" and taking its directory gives PathDestino, so
                            // "D:\out\P1" becomes a zip at "D:\out\P1.zip" built from "D:\out\P1".
                            string oPath = docOut.SelectSingleNode("RESPUESTA/DESCRIPCION").InnerText + ".zip";
                            string sPathZip = Path.GetDirectoryName(oPath) + "\\" + sCtivoProceso + ".zip";
                            // ZipFile.CreateFromDirectory throws IOException if the archive
                            // already exists, so an earlier zip is removed first.
                            if (File.Exists(sPathZip))
                            {
                                File.Delete(sPathZip);
                            }
                            // DESCRIPCION is set to the zip path before zipping; the ERROR value
                            // from the last loan is kept.
                            docOut.SelectSingleNode("RESPUESTA/DESCRIPCION").InnerText  = sPathZip;
                            ZipFile.CreateFromDirectory(Path.GetDirectoryName(oPath) + "\\" + sCtivoProceso, sPathZip);
                            loProc.Estado = "TERMINADO";
                            loProc.Avance = 100;
                            loRN.updateProceso(loProc);

                        }
                        else
                        {
                            // A missing or non-array DetalleProyecto is reported as error 1001.
                            throw new Exception("No hay creditos para exportar");
                        }
                    }
                }
                else
                {
                    throw new Exception("El archivo del proyecto no es válido.");
                }
            }
            catch (Exception exp)
            {
                Trace.we7Trace.GetInstance.escribir(1, "generateCarpetaVentas", "Error: " + exp.Message);
                docOut.LoadXml("<RESPUESTA><ERROR>1001</ERROR><DESCRIPCION>" + exp.Message + "</DESCRIPCION></RESPUESTA>");
            }

            return docOut;
        }

        /// <summary>
        /// Resolves a project through Proyectos_Listar to the path of a JSON file on disk and
        /// parses that file.
        /// </summary>
        public JObject obtenerProyecto(String idProceso, String proyecto)
        {
            XmlDocument docProy = new XmlDocument();
            docProy = listarProyectos(idProceso, proyecto);

            // Both conditions are needed: no ERROR node, and a PATH node. If several projects come
            // back, SelectSingleNode takes the first PATH.
            if (docProy.SelectSingleNode("/RESPUESTA/ERROR") == null && docProy.SelectSingleNode("/RESPUESTA/PROYECTOS/PATH") != null)
            {
                string scodigo = docProy.SelectSingleNode("/RESPUESTA/PROYECTOS/PATH").InnerText.Trim();
                string text = System.IO.File.ReadAllText(scodigo);
                Trace.we7Trace.GetInstance.escribir(0, "obtenerProyecto: Controller", "Salio OK");
                return JObject.Parse(text);
            }
            // The empty object means "not found"; callers must check for keys before reading them.
            return JObject.Parse("{}");
        }

        /// <summary>
        /// Calls Proyectos_Listar for the company and returns its explicit-XML output. Failures
        /// come back as a RESPUESTA error document, never as an exception.
        /// </summary>
        public XmlDocument listarProyectos(String idProceso, string proyecto = null, string Procesos = "")
        {
            XmlDocument docXml = new XmlDocument();
            string Observacion = "";
            long error = 0;
            WE8Persistencia.GSQL loSQL = new WE8Persistencia.GSQL(gsConexion);
            SqlCommand oCmdEjecutar = loSQL.crearComando(ref error, ref Observacion);
            try
            {
                SqlParameter oSPr = new SqlParameter();

                // Clearing makes the parameter list depend only on the four parameters added
                // below.
                oCmdEjecutar.Parameters.Clear();
                oCmdEjecutar.CommandType = CommandType.StoredProcedure;
                oCmdEjecutar.CommandText = "Proyectos_Listar";

                oSPr = oCmdEjecutar.Parameters.Add("@idLorrinix", SqlDbType.VarChar);
                oSPr.Value = this.gsIdLorrinix;
                oSPr = oCmdEjecutar.Parameters.Add("@idProceso", SqlDbType.VarChar);
                oSPr.Value = idProceso;
                oSPr = oCmdEjecutar.Parameters.Add("@proyecto", SqlDbType.VarChar);
                oSPr.Value = proyecto;
                oSPr = oCmdEjecutar.Parameters.Add("@Procesos", SqlDbType.VarChar);
                oSPr.Value = Procesos;

                docXml = loSQL.sql_SeleccionRegistrosXMLExplicitV2(oCmdEjecutar, ref error, ref Observacion);
                // An error reported by GSQL replaces any partial result with the GSQL code and its
                // Observacion text.
                if (error != 0)
                {
                    docXml = new XmlDocument();
                    docXml.LoadXml("<RESPUESTA><ERROR>" + error + "</ERROR><DESCRIPCION>" + Observacion + "</DESCRIPCION></RESPUESTA>");
                }
            }
            catch (Exception exp)
            {
                // 9999 stands for an exception raised without a prior GSQL error code.
                error = (error != 0 ? error : 9999);
                docXml.LoadXml("<RESPUESTA><ERROR>" + error + "</ERROR><DESCRIPCION>" + exp.Message + "</DESCRIPCION></RESPUESTA>");
            }
            // Placed after the try/catch, so the connection is closed on both success and failure.
            loSQL.closeConnection();
            return docXml;
        }
        /// <summary>
        /// Builds one request's export folder under PathDestino\norigen from the configDoc JSON. It
        /// then zips that folder, or, for VENTAS, copies it into PathDestino\sProyecto. Success
        /// returns ERROR 0 with that path.
        /// </summary>
        public XmlDocument generarDcoumentos(string sCtivoProceso, string sIdProceso, string sProyecto)
        {
            WE8Persistencia.conectBD conexionBD = new WE8Persistencia.conectBD(this.gsIdLorrinix);
            string _conexion = goConectBD.getEmpresaBDat();
            WE8Persistencia.GSQL loSQL = new WE8Persistencia.GSQL(_conexion);
            long error = 0;
            string Observacion = "";
            string sTdoc;
            string sNdoc;
            string sProducto;
            string norigen;
            string destinoCarpeta = "";
            string carpetaSolicitud = "";
            XmlDocument docXml = new XmlDocument();
            XmlDocument docOut = new XmlDocument();
            string subCarpetaStr = "";
            string subDestinoStr = "";
            string sdestino = "";
            RNReporteBI loReporte;
            JObject jobjDocument = new JObject();

            try
            {
                JObject configObjt = new JObject();

                // Both ids become path segments. A null or empty sProyecto passes the check.
                validarNombreArchivo(sCtivoProceso);
                validarNombreArchivo(sProyecto);

                loReporte = new RNReporteBI(this.gsIdLorrinix, "","");
                
                string BaseDirectory;
                string configOrigenCarp;
                string configDestinoCarp;
                string carpetaFinalDoc;
                string pathDoc;

                
                // pathBase holds the config files and the TEMP folder used for generated and
                // merged PDFs. Without it the export stops with error 9999.
                if (System.Configuration.ConfigurationManager.AppSettings["pathBase"] != null)
                {
                    BaseDirectory = System.Configuration.ConfigurationManager.AppSettings["pathBase"].ToString();
                }
                else
                {
                    String strException = "Falta configurar path base en config documentos";
                    throw new Exception(strException);
                }
                // An id of " ab " reads pathBase\configDocAB.json.
                pathDoc = BaseDirectory + "\\configDoc" + this.gsIdLorrinix.Trim().ToUpper() + ".json";

                string text = File.ReadAllText(pathDoc);
                configObjt = JObject.Parse(text);

                // NombreCarpeta, PathOrigen, PathDestino and nOrigen are all required; a missing
                // key throws and is reported as 9999.
                carpetaFinalDoc = configObjt["NombreCarpeta"].ToString().Trim();
                configOrigenCarp = configObjt["PathOrigen"].ToString().Trim();
                configDestinoCarp = configObjt["PathDestino"].ToString().Trim();
                norigen = configObjt["nOrigen"].ToString().Trim();


                Trace.we7Trace.GetInstance.escribir(1, "exportarCarpetaxSolicitud", "idLorrinix: " + gsIdLorrinix);
                Trace.we7Trace.GetInstance.escribir(1, "exportarCarpetaxSolicitud", "IdSolicitud: " + sCtivoProceso);
                Trace.we7Trace.GetInstance.escribir(1, "exportarCarpetaxSolicitud", "NombreCarpeta: " + carpetaFinalDoc);
                Trace.we7Trace.GetInstance.escribir(1, "exportarCarpetaxSolicitud", "PathOrigen: " + configOrigenCarp);
                Trace.we7Trace.GetInstance.escribir(1, "exportarCarpetaxSolicitud", "PathDestino: " + configDestinoCarp);
                Trace.we7Trace.GetInstance.escribir(1, "exportarCarpetaxSolicitud", "nOrigen: " + norigen);

                // The request's row supplies the values that fill the @TDOC, @NDOC, @PRODUCTO and
                // @NOMBRES tokens. If no row comes back, rowNode is null and the next lines throw.
                object oQuery = "select NDoc, TDoc, Producto, Descripcion from SolicitudesxFondo WITH(NOLOCK) where IdSolicitud = '" + escaparSql(sCtivoProceso) + "' and IdLorrinix = '" + escaparSql(this.gsIdLorrinix) + "' FOR XML RAW,TYPE";
                docXml = loSQL.sql_SeleccionRegistrosXMLV2(oQuery.ToString(), ref error, ref Observacion);

                XmlNode rowNode = docXml.SelectSingleNode("row");

                sTdoc = rowNode.Attributes["TDoc"].InnerText.Trim();
                sNdoc = rowNode.Attributes["NDoc"].InnerText.Trim();
                sProducto = rowNode.Attributes["Producto"].InnerText.Trim();
                string sDescripcion = rowNode.Attributes["Descripcion"].InnerText.Trim();

                Trace.we7Trace.GetInstance.escribir(1, "exportarCarpetaxSolicitud", "TDoc: " + sTdoc);
                Trace.we7Trace.GetInstance.escribir(1, "exportarCarpetaxSolicitud", "NDoc: " + sNdoc);
                Trace.we7Trace.GetInstance.escribir(1, "exportarCarpetaxSolicitud", "Producto: " + sProducto);
                Trace.we7Trace.GetInstance.escribir(1, "exportarCarpetaxSolicitud", "Descripcion: " + sDescripcion);
                // The date is written day-month-year with dashes and fills @FECHA.
                string sfecha1 = DateTime.Today.ToString("dd-MM-yyyy");
                Trace.we7Trace.GetInstance.escribir(1, "exportarCarpetaxSolicitud", "fecha1: " + sfecha1);

                // Resolves the request folder name with a space separator. With TDoc "CC" and NDoc
                // "123", "@TDOC @NDOC" becomes "CC 123" after Trim removes the leading space.
                norigen = reemplazar(' ', sTdoc, sNdoc, sProducto, norigen, sCtivoProceso, sfecha1, sDescripcion);

                // Each entry names a Tipo, Origen, Destino and NombreArchivo; GENERADO entries
                // also need Codigo.
                foreach (JObject jObjDoc in configObjt["SubCarpetas"].Children<JObject>())
                {
                    string[] vector;
                    subCarpetaStr = "";
                    sdestino = "";
                    string destinoSubCarpeta = "";


                    string subOrigenStr = "";
                    string nombreArchivo = "";
                    string sFecha = DateTime.Today.ToString("dd-MM-yyyy");

                    string carpetaTotal = BaseDirectory + "\\TEMP\\";

                    // Tipo is upper-cased, so it matches regardless of case. An unknown Tipo
                    // leaves sdestino empty and copies nothing.
                    string tipo = jObjDoc["Tipo"].ToString().ToUpper();
                    Trace.we7Trace.GetInstance.escribir(1, "exportarCarpetaxSolicitud", "tipo: " + tipo);

                    // With a backslash separator the result keeps a leading backslash.
                    // "Docs\@NDOC" becomes "\Docs\123", which is why nothing is inserted when it
                    // is appended to PathOrigen below.
                    subOrigenStr = reemplazar('\\', sTdoc, sNdoc, sProducto, jObjDoc["Origen"].ToString(), sCtivoProceso, sFecha, sDescripcion);
                    subDestinoStr = reemplazar('\\', sTdoc, sNdoc, sProducto, jObjDoc["Destino"].ToString(), sCtivoProceso, sFecha, sDescripcion);
                    nombreArchivo = reemplazar(' ', sTdoc, sNdoc, sProducto, jObjDoc["NombreArchivo"].ToString(), sCtivoProceso, sFecha, sDescripcion);

                    subCarpetaStr = configOrigenCarp + subOrigenStr;
                    Trace.we7Trace.GetInstance.escribir(1, "exportarCarpetaxSolicitud", "porigen: " + configOrigenCarp);
                    Trace.we7Trace.GetInstance.escribir(1, "exportarCarpetaxSolicitud", "suborigen: " + subOrigenStr);
                    Trace.we7Trace.GetInstance.escribir(1, "exportarCarpetaxSolicitud", "origencarpeta: " + subCarpetaStr);

                    // norigen was built with spaces and has no leading backslash, so one is added
                    // between PathDestino and it.
                    destinoSubCarpeta = configDestinoCarp + "\\" + norigen + subDestinoStr;
                    Trace.we7Trace.GetInstance.escribir(1, "exportarCarpetaxSolicitud", "norigen: " + norigen);
                    Trace.we7Trace.GetInstance.escribir(1, "exportarCarpetaxSolicitud", "subdestino: " + subDestinoStr);
                    Trace.we7Trace.GetInstance.escribir(1, "exportarCarpetaxSolicitud", "destinocarpeta: " + destinoSubCarpeta);

                    // GENERADO uses the raw Origen as a stored procedure name for the report data.
                    // It renders report Codigo into TEMP\Temporal.pdf, which every GENERADO entry
                    // overwrites, then copies the file into the destination with overwrite.
                    if (tipo == "GENERADO")
                    {
                        if (!Directory.Exists(destinoSubCarpeta))
                        {
                            Directory.CreateDirectory(destinoSubCarpeta);
                        }
                        sdestino = BaseDirectory + "\\TEMP\\Temporal.pdf";
                        jobjDocument = CargaDocJson(jObjDoc["Origen"].ToString(), sCtivoProceso);
                        loReporte.RepFromJson(jObjDoc["Codigo"].ToString(), jobjDocument, sdestino);
                        destinoSubCarpeta = destinoSubCarpeta + "\\" + nombreArchivo + ".pdf".Trim();
                        File.Copy(sdestino, destinoSubCarpeta ?? "", true);
                    }
                    if (tipo == "ULTIMO")
                    {
                        // ultimo_archivo returns only a file name, or "" when none is active, so
                        // the folder is prefixed here.
                        sdestino = ultimo_archivo(configOrigenCarp, subCarpetaStr);
                        if (sdestino != "")
                            sdestino = subCarpetaStr + "\\" + sdestino;
                    }
                    // MERGE joins the folder's active PDFs into TEMP\<request>.pdf. A null first
                    // slot from LlenarVector means no active file, and nothing is copied.
                    if (tipo == "MERGE")
                    {
                        if (Directory.Exists(subCarpetaStr))
                        {
                            vector = LlenarVector(configOrigenCarp, subCarpetaStr);

                            // MergeFiles opens the first slot before its loop, so it must only be
                            // called when that slot is filled.
                            if (vector[0] != null)
                            {
                                sdestino = carpetaTotal + sCtivoProceso + ".pdf";
                                if (File.Exists(sdestino))
                                {
                                    File.Delete(sdestino);
                                }
                                MergeFiles(sdestino, vector);
                            }
                            else 
                            {
                                sdestino = "";
                            }

                        }
                        else
                        {
                            sdestino = "";
                        }
                    }
                    if (tipo == "TODOS")
                        sdestino = tipo_todos(configOrigenCarp, subCarpetaStr, destinoSubCarpeta);

                    // GENERADO is excluded because its copy already happened above.
                    if (sdestino != "" && tipo != "GENERADO")
                    {
                        if (!Directory.Exists(destinoSubCarpeta))
                        {
                            Directory.CreateDirectory(destinoSubCarpeta);
                        }
                        destinoSubCarpeta = destinoSubCarpeta + "\\" + nombreArchivo + ".pdf".Trim();

                        // File.Copy without overwrite throws if the target exists, so an earlier
                        // file is deleted first.
                        if (File.Exists(destinoSubCarpeta))
                        {
                            File.Delete(destinoSubCarpeta);
                        }
                        File.Copy(sdestino, destinoSubCarpeta);
                    }
                }

                //Copiar a la carpeta del proyecto o generar archivo comprimido
                switch (sIdProceso)
                {
                    // CopyDirectory appends the source folder's own name, so PathDestino\CC 123
                    // lands as PathDestino\P1\CC 123. generateCarpetaVentas later zips
                    // PathDestino\P1.
                    case "VENTAS":
                        destinoCarpeta = configDestinoCarp + "\\" + sProyecto;
                        carpetaSolicitud = configDestinoCarp + "\\" + norigen;
                        if (!Directory.Exists(destinoCarpeta))
                        {
                            Directory.CreateDirectory(destinoCarpeta);
                        }
                        CopyDirectory(carpetaSolicitud, destinoCarpeta);
                        break;
                    // The zip is written beside the request folder, as PathDestino\norigen.zip. An
                    // earlier zip is deleted because CreateFromDirectory will not overwrite.
                    default:
                        destinoCarpeta = configDestinoCarp + "\\" + norigen + ".zip";
                        if (File.Exists(destinoCarpeta))
                        {
                            File.Delete(destinoCarpeta);
                        }
                        destinoCarpeta = configDestinoCarp + "\\" + norigen + ".zip";
                        ZipFile.CreateFromDirectory(configDestinoCarp + "\\" + norigen, destinoCarpeta);
                        break;
                }


            }
            catch (Exception exp)
            {
                // Any GSQL error code already set is kept; otherwise 9999 is used.
                error = (error != 0 ? error : 9999);
                Trace.we7Trace.GetInstance.escribir(1, "exportarCarpetaxSolicitud", "Error: " + exp.Message);
                docOut.LoadXml("<RESPUESTA><ERROR>" + error + "</ERROR><DESCRIPCION>" + exp.Message + "</DESCRIPCION></RESPUESTA>");
                return docOut;
            }
            docOut.LoadXml("<RESPUESTA><ERROR>0</ERROR><DESCRIPCION>" + destinoCarpeta + "</DESCRIPCION></RESPUESTA>");
            return docOut;
        }

        /// <summary>
        /// Runs a stored procedure with the company id and a request id, and returns {"data":
        /// parsed JSON} or {"Error": message}. The command and connection are optional; anything
        /// created here is committed or rolled back and closed here.
        /// </summary>
        public JObject CargaDocJson(string sStoredName, string sNoDoc, SqlCommand oCmdEjecutar = null, WE8Persistencia.GSQL oSQL = null)
        {
            JObject jResultado = new JObject();
            long ErrorInt = 0;
            string Observacion = "";
            bool isLocal = false;
            bool isConTran = false;

            try
            {
                // isLocal and isConTran record what this call created, so objects passed in by the
                // caller are never closed or committed here.
                if (oSQL == null)
                {
                    oSQL = new WE8Persistencia.GSQL(gsConexion);
                    isLocal = true;
                }

                if (oCmdEjecutar == null)
                {
                    oCmdEjecutar = oSQL.crearTransaccion(ref ErrorInt, ref Observacion);
                    isConTran = true;
                }

                SqlDataReader dataReader;
                {
                    SqlParameter oSPr = new SqlParameter();

                    //Clear parameters to reuse the command
                    oCmdEjecutar.Parameters.Clear();
                    oCmdEjecutar.CommandType = CommandType.StoredProcedure;
                    oCmdEjecutar.CommandText = sStoredName;

                    oSPr = oCmdEjecutar.Parameters.Add("@IDKATIOS", SqlDbType.VarChar);
                    oSPr.Value = gsIdLorrinix;
                    oSPr = oCmdEjecutar.Parameters.Add("@SOLICITUD", SqlDbType.VarChar);
                    oSPr.Value = sNoDoc;

                    //ejecucion que puede devolver valores
                    oSQL.sql_EjecutaSPQuery(oCmdEjecutar, ref ErrorInt, ref Observacion);

                    //Execute the command and save the value returned.
                    dataReader = oCmdEjecutar.ExecuteReader();
                    // A nonzero ErrorInt from sql_EjecutaSPQuery is raised here, which leads to
                    // rollback in the catch when the transaction is local.
                    if (ErrorInt != 0) throw new Exception("Error en comando: " + Observacion);
                    if (dataReader.HasRows)
                    {
                        // The first column of every row is joined before parsing, so the JSON text
                        // may span several rows; text that is not valid JSON throws and lands in
                        // "Error".
                        string Valor = "";
                        while (dataReader.Read())
                            Valor += dataReader.GetString(0);
                        jResultado["data"] = JToken.Parse(Valor);
                    }
                    else
                        jResultado["Error"] = "No data found";
                    dataReader.Close();
                    Trace.we7Trace.GetInstance.escribir(0, "getSolicitudV2: RN", "Sale");
                }

            }
            catch (Exception exp)
            {
                // ErrorInt is computed but not returned; callers only see the message under
                // "Error".
                ErrorInt = (ErrorInt != 0 ? ErrorInt : 9999);

                jResultado["Error"] = exp.Message;

                // Rollback and close happen only when this call opened the transaction, leaving a
                // caller's transaction untouched.
                if (isConTran)
                {
                    if (oCmdEjecutar != null)
                    {
                        oCmdEjecutar.Transaction.Rollback();
                        oCmdEjecutar.Connection.Close();
                    }
                }

                if (isLocal)
                {
                    oSQL.closeConnection();
                }

                return jResultado;

            }

            // On success the local transaction is committed before the connection is closed.
            if (isConTran)
            {
                if (oCmdEjecutar != null)
                {
                    oCmdEjecutar.Transaction.Commit();
                    oCmdEjecutar.Connection.Close();
                }
            }

            if (isLocal)
            {
                oSQL.closeConnection();
            }

            return jResultado;
        }

        /// <summary>
        /// Copies sourceDirectory as a child of destinationDirectory: files are overwritten, and
        /// subfolders are copied recursively under the same rule. Directory.CreateDirectory does
        /// nothing when the folder already exists.
        /// </summary>
        static private void CopyDirectory(string sourceDirectory, string destinationDirectory)
        {
            // Obtains Directory Values and Information
            var dir = new DirectoryInfo(sourceDirectory);

            // Adds Destination File Path to Destination Directory String
            var destinationDir = Path.Combine(destinationDirectory, dir.Name);

            // Checks if Directory Exists, if not, Creates the Directory
            var directory = Directory.CreateDirectory(destinationDir);

            // Iterate through Files
            foreach(FileInfo fi in dir.GetFiles())
            {
                // Creates Path To File
                string targetFilePath = Path.Combine(destinationDir, fi.Name);
                // Create File in Directory
                fi.CopyTo(targetFilePath, true);
            }

            // Iterate through Sub Directories
            foreach (DirectoryInfo di in dir.GetDirectories())
            {
                // Recursively Call Copy Directory (it adds the subdirectory's name itself)
                CopyDirectory(di.FullName, destinationDir);
            }

        }

        public string reemplazar(char separador, string tipo, string ndoc, string producto, string cadena, string solicitud, string fecha, string nombre)
        {
            string[] misLetras;
            string nuevaletra = "";
            misLetras = cadena.Split(separador);

            for (int k = 0; k < misLetras.Length; k++)
            {
                if (misLetras[k].ToUpper() == "@TDOC")
                    misLetras[k] = tipo;

                if (misLetras[k].ToUpper() == "@NDOC")
                    misLetras[k] = ndoc;

                if (misLetras[k].ToUpper() == "@PRODUCTO")
                    misLetras[k] = producto;

                if (misLetras[k].ToUpper() == "@SOLICITUD")
                    misLetras[k] = solicitud;

                if (misLetras[k].ToUpper() == "@FECHA")
                    misLetras[k] = fecha;

                if (misLetras[k].ToUpper() == "@NOMBRES")
                    misLetras[k] = nombre;

                // Every segment, including the first, gets a leading separator. Trim removes it
                // only when the separator is a space, so an empty cadena gives "" with ' ' and "\"
                // with '\\'.
                nuevaletra += separador.ToString() + misLetras[k];
            }
            
            return nuevaletra.Trim();
        }
        /// <summary>
        /// Lists the full paths of the files in origencarpeta that count as ACT, in GetFiles order,
        /// leaving unused slots null.
        /// </summary>
        public string[] LlenarVector(string porigen, string origencarpeta)
        {
            // Capacity is fixed at 100 paths; contador indexes past the array on a 101st active
            // file.
            String[] vector = new string[100];
                int contador = 0;
                string sQuery = "";

                long error = 0;
                string Observacion = "";
                System.Xml.XmlDocument docXml = new System.Xml.XmlDocument();
                WE8Persistencia.conectBD conexionBD = new WE8Persistencia.conectBD(gsIdLorrinix);
                string _conexion = goConectBD.getEmpresaBDat();
                WE8Persistencia.GSQL loSQL = new WE8Persistencia.GSQL(_conexion); ;
                // sEstado carries over between files: a file with no FileSystem row takes the
                // state read for the previous file, starting from ACT.
                string sEstado = "ACT";
                DirectoryInfo di = new DirectoryInfo(origencarpeta);
                FileInfo[] arr = di.GetFiles().ToArray();
                foreach (FileInfo archivo in arr)
                {
                    Trace.we7Trace.GetInstance.escribir(1, "LlenarVector", "origencarpeta: " + origencarpeta + "\\" + archivo.Name);
                    // Matches rows where PathOrigen plus "\" plus the stored Path and Nombre
                    // equals the file's full path, so stored Path values must match the folder
                    // part after PathOrigen.
                    sQuery = "SELECT Estado FROM FileSystem WITH(NOLOCK) WHERE IdLorrinix ='" + escaparSql(this.gsIdLorrinix) + "' AND '" + escaparSql(porigen) + "\\' + Path + Nombre ='" + escaparSql(origencarpeta + "\\" + archivo.Name) + "'  FOR XML RAW,TYPE";
                    Trace.we7Trace.GetInstance.escribir(1, "LlenarVector", "sQuery: " + sQuery);
                    docXml = loSQL.sql_SeleccionRegistrosXMLV2(sQuery.ToString(), ref error, ref Observacion);

                    if (docXml.SelectSingleNode("row") != null)
                    {
                        System.Xml.XmlNode rowNode = docXml.SelectSingleNode("row");
                        sEstado = rowNode.Attributes["Estado"].InnerText.Trim();
                        Trace.we7Trace.GetInstance.escribir(1, "LlenarVector", "sEstado: " + sEstado);
                    }
                    

                    if (sEstado == "ACT")
                    {
                        vector[contador] = origencarpeta + "\\" + archivo.Name;
                        contador++;
                    }
                }
            return vector;
        }

        /// <summary>
        /// Returns the name of the most recently written file that counts as ACT, or "" when the
        /// folder is missing or nothing qualifies.
        /// </summary>
        public string ultimo_archivo(string porigen, string origencarpeta)
        {
            string archivo = "";
            string sQuery = "";
            string sEstado = "ACT";
            long error = 0;
            string Observacion = "";

            System.Xml.XmlDocument docXml = new System.Xml.XmlDocument();
            WE8Persistencia.conectBD conexionBD = new WE8Persistencia.conectBD(gsIdLorrinix);
            string _conexion = goConectBD.getEmpresaBDat();
            WE8Persistencia.GSQL loSQL = new WE8Persistencia.GSQL(_conexion); ;


            if (Directory.Exists(origencarpeta))
            {
                DirectoryInfo di = new DirectoryInfo(origencarpeta);
                // Files are sorted by ascending LastWriteTime, so each later ACT match overwrites
                // archivo and the newest one wins.
                FileInfo[] arr = di.GetFiles().OrderBy(p => p.LastWriteTime).ToArray();

                foreach (FileInfo file in arr)
                {
                    Trace.we7Trace.GetInstance.escribir(1, "ultimo_archivo", "archivo: " + porigen + "\\" + archivo);
                    sQuery = "SELECT Estado FROM FileSystem WITH(NOLOCK) WHERE IdLorrinix ='" + escaparSql(this.gsIdLorrinix) + "' AND '" + escaparSql(porigen) + "\\' + Path + Nombre ='" + escaparSql(origencarpeta + "\\" + file.Name) + "'  FOR XML RAW,TYPE";
                    docXml = loSQL.sql_SeleccionRegistrosXMLV2(sQuery.ToString(), ref error, ref Observacion);

                    if (docXml.SelectSingleNode("row") != null)
                    {
                        System.Xml.XmlNode rowNode = docXml.SelectSingleNode("row");
                        sEstado = rowNode.Attributes["Estado"].InnerText.Trim();
                        Trace.we7Trace.GetInstance.escribir(1, "ultimo_archivo", "sEstado: " + sEstado);
                    }

                    // As in LlenarVector, a file without a row reuses the previous file's state,
                    // starting from ACT.
                    if (sEstado == "ACT")
                    {
                        archivo = file.Name;
                    }
                }

            }
            return archivo;
        }


        /// <summary>
        /// Writes every non-null path in ArchivoOrigen, in array order, page by page into one new
        /// PDF at ArchivoDestino.
        /// </summary>
        private static void MergeFiles(String ArchivoDestino, String[] ArchivoOrigen)
        {
            try
            {

                Int32 pageOffset = 0;
                Int32 f = 0;
                // We create a reader for a certain document

                PdfReader reader1 = new PdfReader(ArchivoOrigen[f]);

                // we retrieve the total number of pages

                Int32 n = reader1.NumberOfPages;


                // The document starts with the first source's first page size; each page then
                // resets the size before NewPage.
                Document document = new Document(reader1.GetPageSizeWithRotation(1));

                PdfWriter writer = PdfWriter.GetInstance(document, new FileStream(ArchivoDestino, FileMode.Create));

                document.Open();

                PdfContentByte cb1 = writer.DirectContent;

                while (f < ArchivoOrigen.Length)
                {
                    if (ArchivoOrigen[f] != null)
                    {
                        pageOffset = 0;

                        while (pageOffset < n)
                        {
                            pageOffset++;

                            document.SetPageSize(reader1.GetPageSizeWithRotation(pageOffset));
                            document.NewPage();

                            PdfImportedPage importedPage = writer.GetImportedPage(reader1, pageOffset);
                            int rotation = reader1.GetPageRotation(pageOffset);
                            // For pages rotated 90 or 270 degrees, the matrix (0, -1, 1, 0, 0,
                            // height) sends (x, y) to (y, height - x). This turns the content a
                            // quarter turn back into the page box; other pages are drawn
                            // unchanged.
                            if (rotation == 90 || rotation == 270)
                            {
                                cb1.AddTemplate(importedPage, 0, -1.0F, 1.0F, 0, 0, reader1.GetPageSizeWithRotation(pageOffset).Height);
                            }
                            else
                            {
                                cb1.AddTemplate(importedPage, 1.0F, 0, 0, 1.0F, 0, 0);
                            }

                        }

                        // The next reader is opened only if its slot is filled; a null slot is
                        // stepped over by the else branch below.
                        f++;
                        if (f < ArchivoOrigen.Length && ArchivoOrigen[f] != null)
                        {
                            // we create a reader for a certain document

                            reader1 = new PdfReader(ArchivoOrigen[f]);

                            // we retrieve the total number of pages

                            n = reader1.NumberOfPages;

                        }
                        
                    }
                    else
                    {
                        f++;
                    }
                }
                document.Close();

            }
            catch (Exception ee)
            {
                string sMsg = ee.Message;

            }

        }


        /// <summary>
        /// Opens the PDF with PdfReader and returns its page count.
        /// </summary>
        public static int CountPageNo(string strFileName)
        {

            PdfReader reader = new PdfReader(strFileName);
            return reader.NumberOfPages;

        }

        /// <summary>
        /// Copies every ACT file in origencarpeta into destinocarpeta, oldest creation time first,
        /// creating the folder and replacing existing files.
        /// </summary>
        public string tipo_todos(string porigen, string origencarpeta, string destinocarpeta)
        {
            string Path = "";
            string archivo;
            string origen;
            string destino = "";
            string sQuery = "";
            string sEstado = "ACT";
            long error = 0;
            string Observacion = "";

            System.Xml.XmlDocument docXml = new System.Xml.XmlDocument();
            WE8Persistencia.conectBD conexionBD = new WE8Persistencia.conectBD(gsIdLorrinix);
            string _conexion = goConectBD.getEmpresaBDat();
            WE8Persistencia.GSQL loSQL = new WE8Persistencia.GSQL(_conexion); ;
            Trace.we7Trace.GetInstance.escribir(1, "tipo_todos", "origencarpeta: " + origencarpeta);

            if (Directory.Exists(origencarpeta))
            {
                DirectoryInfo di = new DirectoryInfo(origencarpeta);
                FileInfo[] arr = di.GetFiles().OrderBy(p => p.CreationTime).ToArray();
                foreach (FileInfo file in arr)
                {
                    archivo = file.Name;
                    Trace.we7Trace.GetInstance.escribir(1, "tipo_todos", "archivo_nombre: " + archivo);
                    origen = origencarpeta + "\\" + archivo;

                    sQuery = "SELECT Estado FROM FileSystem WITH(NOLOCK) WHERE IdLorrinix ='" + escaparSql(this.gsIdLorrinix) + "' AND '" + escaparSql(porigen) + "\\' + Path + Nombre ='" + escaparSql(origen) + "'  FOR XML RAW,TYPE";
                    Trace.we7Trace.GetInstance.escribir(1, "tipo_todos", "sQuery: " + sQuery);
                    docXml = loSQL.sql_SeleccionRegistrosXMLV2(sQuery.ToString(), ref error, ref Observacion);
                    Trace.we7Trace.GetInstance.escribir(1, "tipo_todos", "xRptaQuery: " + docXml.OuterXml);
                    if (docXml.SelectSingleNode("row") != null)
                    {
                        System.Xml.XmlNode rowNode = docXml.SelectSingleNode("row");
                        sEstado = rowNode.Attributes["Estado"].InnerText.Trim();
                        Trace.we7Trace.GetInstance.escribir(1, "tipo_todos", "sEstado: " + sEstado);
                    }

                    // A file without a row again reuses the previous file's state, starting from
                    // ACT.
                    if (sEstado == "ACT")
                    {
                        destino = destinocarpeta;

                        if (!Directory.Exists(destino))
                        {
                            Directory.CreateDirectory(destino);
                        }
                        destino = destino + @"\" + archivo.Trim();
                        if (File.Exists(destino))
                        {
                            File.Delete(destino);
                        }

                        File.Copy(origen, destino);
                    }
                }
                Path = "";
            }
            return Path;
        }

        /// <summary>
        /// Null passes, as does an empty string. Throwing on ".", "..", or any character from
        /// Path.GetInvalidFileNameChars keeps an id from being used as a path segment; on Windows
        /// that set includes both slash forms.
        /// </summary>
        private static void validarNombreArchivo(string nombre)
        {
            if (nombre == null)
                return;
            if (nombre == "." || nombre == ".." || nombre.IndexOfAny(Path.GetInvalidFileNameChars()) >= 0)
                throw new Exception("Identificador no válido como nombre de archivo: " + nombre);
        }

        /// <summary>
        /// Doubles every single quote so the value stays one SQL string literal; null comes back as
        /// null.
        /// </summary>
        private static string escaparSql(string valor)
        {
            return valor == null ? null : valor.Replace("'", "''");
        }
    }
}
