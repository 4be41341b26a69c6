/*
 * Manages one tenant's reports, identified by gsIdKatios. It reads report metadata through stored
 * procedures, renders reports to HTML or PDF, mails a rendered report, creates and edits report
 * definitions with their extra attributes, and keeps the list of reports each profile may see.
 * Most methods open their own GSQL on gsConexion, run a stored procedure or a built query, close
 * the connection and answer with an XmlDocument. Many failures become a RESPUESTA document with
 * ERROR and DESCRIPCION, but some paths, such as RepFromJson, throw instead. Creation and editing
 * run the main procedure and insertarReportesAdicionales on one command inside one transaction, so
 * the extra attributes commit or roll back together with the report.
 */
using Newtonsoft.Json.Linq;
using System;
using System.Data;
using System.Data.SqlClient;
using System.Diagnostics;
using System.IO;
using System.Web;
using System.Xml;
using ServGenerales.Negocio.RNStimulsoft;
using WE8Generales;
using WE8Persistencia;
using Newtonsoft.Json;
using System.Xml.Xsl;
using System.Configuration;
using Trace;

namespace ServGenerales.Negocio
{
    /// <summary>
    /// Holds the tenant identifier and, when built with the three-argument constructor, the
    /// connection string and the active user's document type and number. Every method builds its
    /// own database objects from these fields, so an instance carries no other state between calls.
    /// </summary>
    public class RNReporteBI
    {
        /// <summary>
        /// Sent as the tenant parameter of every stored procedure here and embedded, with quotes
        /// escaped, in most of the built queries, so reads and writes are scoped by this value.
        /// </summary>
        private string gsIdKatios;
        /// <summary>
        /// Connection string returned by conectBD.getEmpresaBDat. Each GSQL created in this class
        /// is opened with it, and only the three-argument constructor assigns it.
        /// </summary>
        private string gsConexion;
        private string NdocUActivo;
        private string TdocUActivo;
        /// <summary>
        /// Builds the error documents that enviarReporteCorreo and getAtributosSPFromJson return
        /// from their catch blocks, with code 999 in both.
        /// </summary>
        private ClassError oError = new ClassError();
        private conectBD goConectBD;

        /// <summary>
        /// Resolves the tenant's database connection string once, through conectBD, and keeps the
        /// user's document fields for the queries that are filtered by the active user.
        /// </summary>
        public RNReporteBI(string isIdKatios, string iNdocUActivo, string iTdocUActivo)
        {
            this.gsIdKatios = isIdKatios;
            this.goConectBD = new conectBD(gsIdKatios);
            this.gsConexion = goConectBD.getEmpresaBDat();
            NdocUActivo = iNdocUActivo;
            TdocUActivo = iTdocUActivo;
        }

        /// <summary>
        /// Stores only the identifier. gsConexion, goConectBD and the user document fields keep
        /// their default null values in an instance built this way.
        /// </summary>
        public RNReporteBI(string gsIdKatios)
        {
            this.gsIdKatios = gsIdKatios;
        }

        /// <summary>
        /// Runs REP_GETREPORTESBI for this tenant and BI id and returns the procedure's XML. GSQL
        /// reports failure through lError and sError rather than by throwing. The connection is
        /// therefore closed first, and when lError is nonzero the result is replaced by a RESPUESTA
        /// document holding that code and message.
        /// </summary>
        public XmlDocument GetInfoReporteBI(string sIDBI)
        {
            GSQL oSql = new GSQL(gsConexion);
            long lError = 0;
            string sError = string.Empty;

            XmlDocument xRet = new XmlDocument();
            SqlCommand oCmd = oSql.crearComando(ref lError, ref sError);
            SqlParameter oParameter = new SqlParameter();

            oCmd.CommandType = CommandType.StoredProcedure;
            oCmd.CommandText = "REP_GETREPORTESBI";

            oParameter = oCmd.Parameters.Add("@IdKatios", SqlDbType.VarChar);
            oParameter.Value = gsIdKatios;

            oParameter = oCmd.Parameters.Add("@IDBI", SqlDbType.VarChar);
            oParameter.Value = sIDBI;

            xRet = oSql.sql_SeleccionRegistrosXMLExplicit(oCmd, ref lError, ref sError, false, false);

            oSql.closeConnection();

            if (lError != 0)
            {
                xRet = new XmlDocument();
                xRet.LoadXml("<RESPUESTA><ERROR>" + lError + "</ERROR><DESCRIPCION>" + sError + "</DESCRIPCION></RESPUESTA>");
            }

            return xRet;

        }



        #region reportes de JS
        /// <summary>
        /// XML que se le pasa a un reporte de notificacion de stimulsoft
        /// </summary>
        /// <param name="sTipoReporte"></param>
        /// <param name="sIDReporte"></param>
        /// <returns></returns>
        public XmlDocument GetInfoReportesXKatios(string sTipoReporte, string sIDReporte)
        {
            GSQL oSql = new GSQL(gsConexion);
            long lError = 0;
            string sError = string.Empty;

            XmlDocument xRet = new XmlDocument();
            SqlCommand oCmd = oSql.crearComando(ref lError, ref sError);
            SqlParameter oParameter = new SqlParameter();

            // Along with tenant, report type and report id, the procedure receives TDOC and NDOC
            // from the constructor. Instances built with the one-argument constructor send null
            // for both.
            oCmd.CommandType = CommandType.StoredProcedure;
            oCmd.CommandText = "REP_GETREPORTESXKATIOS";

            oParameter = oCmd.Parameters.Add("@iIdKatios", SqlDbType.VarChar);
            oParameter.Value = gsIdKatios;
            oParameter = oCmd.Parameters.Add("@TDOC", SqlDbType.VarChar);
            oParameter.Value = TdocUActivo;
            oParameter = oCmd.Parameters.Add("@NDOC", SqlDbType.VarChar);
            oParameter.Value = NdocUActivo;

            oParameter = oCmd.Parameters.Add("@TIPOREPORTE", SqlDbType.VarChar);
            oParameter.Value = sTipoReporte;

            oParameter = oCmd.Parameters.Add("@IDREPORTE", SqlDbType.VarChar);
            oParameter.Value = sIDReporte;

            xRet = oSql.sql_SeleccionRegistrosXMLExplicit(oCmd, ref lError, ref sError, false, false);

            oSql.closeConnection();

            // enviarReporteCorreo treats the presence of a RESPUESTA/ERROR node as failure, and
            // this replacement document always contains one.
            if (lError != 0)
            {
                xRet = new XmlDocument();
                xRet.LoadXml("<RESPUESTA><ERROR>" + lError + "</ERROR><DESCRIPCION>" + sError + "</DESCRIPCION></RESPUESTA>");
            }

            return xRet;
        }

        /// <summary>
        /// Envia un reporte al correo pasado por parametro
        /// </summary>
        /// <param name="idRep"></param>
        /// <param name="jParams"></param>
        /// <returns></returns>
        public XmlDocument enviarReporteCorreo(string idRep, JToken jParams)
        {
            RNGral regGeneral = new RNGral(gsIdKatios);
            RNStimulsoft.RNStimulsoft objReportes;
            WE8Generales.RNGeneral objGeneral = new WE8Generales.RNGeneral(gsIdKatios);
            WE8Generales.ConvertJson objConvertJson = new WE8Generales.ConvertJson();
            XmlDocument xInfoReporte;
            XmlDocument xJsonAtributosSP;
            XmlDocument xFRPTemplate;
            XmlDocument xJsonDataReporte;
            XmlDocument xRpta;
            WE8Generales.Notificacion objNotificacion = new WE8Generales.Notificacion();

            // Read once, so that the timestamp in the rendered file name stays fixed for this
            // call.
            DateTime now = DateTime.Now;

            try
            {
                // The steps form a chain that stops at the first result with a RESPUESTA/ERROR
                // node and returns that result as is. The order is: report info for type 'BI', the
                // parameter document, the data procedure, then the template. Only the presence of
                // the node decides, not its numeric value.
                xInfoReporte = GetInfoReportesXKatios("BI", idRep);
                if (xInfoReporte.SelectSingleNode("RESPUESTA/ERROR") != null)
                {
                    xRpta = xInfoReporte;
                }
                else
                {
                    // Turns the caller's Parametros object into the DATOS document that the data
                    // procedure receives, using the VALIDACION list stored with the report.
                    xJsonAtributosSP = getAtributosSPFromJson(jParams, xInfoReporte);
                    if (xJsonAtributosSP.SelectSingleNode("RESPUESTA/ERROR") != null)
                    {
                        xRpta = xJsonAtributosSP;
                    }
                    else
                    {
                        // Runs the report's own data procedure, named by the STOREDNAME attribute
                        // of RESPUESTA/expT, with the parameter document. A null result is treated
                        // as a failure here and returned as such.
                        xJsonDataReporte = regGeneral.ejecutarStoredGenerico(xInfoReporte.SelectSingleNode("RESPUESTA/expT").Attributes["STOREDNAME"].Value, xJsonAtributosSP, "");
                        if (xJsonDataReporte != null && xJsonDataReporte.SelectSingleNode("RESPUESTA/ERROR") == null)
                        {
                            // The template is looked up by the IDREP attribute of the same expT
                            // node. Its RPTemplate element supplies CodeHTML, the content handed
                            // to the renderer, and ClaveValid, the notification key.
                            xFRPTemplate = get_template_reporte(xInfoReporte.SelectSingleNode("RESPUESTA/expT").Attributes["IDREP"].Value);
                            if (xFRPTemplate != null && xFRPTemplate.SelectSingleNode("RESPUESTA/ERROR") == null)
                            {
                                //creando reporte para EnvioCorreo
                                objReportes = new ServGenerales.Negocio.RNStimulsoft.RNStimulsoft(gsIdKatios);
                                string mrtContentsCorreo = xFRPTemplate.SelectSingleNode("RESPUESTA/RPTemplate").Attributes["CodeHTML"].Value;
                                // The data procedure's XML is passed to the renderer as a JSON
                                // string produced by ConvertJson.
                                string jsonDataSourceCorreo = objConvertJson.convertXMLToJson(xJsonDataReporte);
                                // The file goes under pathBase\Docs\<tenant>\EnvioCorreo. For
                                // IDREP 15 at 14:05:07.123, the name is Asunto-15-, then the date
                                // digits, a space and 0507123, then .html. The format has minutes,
                                // seconds and milliseconds but no hour.
                                string pathPDFCorreo = ConfigurationManager.AppSettings["pathBase"] + "\\Docs\\" + gsIdKatios + "\\EnvioCorreo\\Asunto-" + xInfoReporte.SelectSingleNode("RESPUESTA/expT").Attributes["IDREP"].Value + "-" + now.ToString("yyyyMMdd mmssfff") + ".html";
                                // The renderer writes the HTML to pathPDFCorreo. Its return value
                                // is later replaced by the notification result, so the caller sees
                                // only the send outcome. The file is read back into both the
                                // subject and the attachment bodies.
                                xRpta = objReportes.generateReportFromSources(jsonDataSourceCorreo, mrtContentsCorreo, pathPDFCorreo, false);
                                objNotificacion.ClaveValidacion = xFRPTemplate.SelectSingleNode("RESPUESTA/RPTemplate").Attributes["ClaveValid"].Value;
                                objNotificacion.HtmlAsunto = File.ReadAllText(pathPDFCorreo);
                                objNotificacion.HtmlAdjunto = File.ReadAllText(pathPDFCorreo);
                                // Correo is checked only after rendering, so a request without an
                                // address still leaves the HTML file on disk. The thrown exception
                                // reaches the catch and becomes a 999 error document.
                                if (jParams["Correo"] != null)
                                {
                                    objNotificacion.Valor = jParams["Correo"].ToString();
                                }
                                else
                                {
                                    throw new System.Exception("No existe el parametro 'Correo'");
                                }
                                objNotificacion.ObligaAdjunto = true;

                                xRpta = objGeneral.enviarNotificacion(objNotificacion, "", "");
                            }
                            else
                            {
                                xRpta = xFRPTemplate;
                            }
                        }
                        else
                        {
                            xRpta = xJsonDataReporte;
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                // Any exception in the chain, including a missing expT or RPTemplate attribute
                // dereferenced as null, is traced and returned as a 999 error document instead of
                // propagating.
                Trace.we7Trace.GetInstance.escribir(0, "RNReporteBI.enviarReporteCorreo", "Exception:" + ex.Message);
                xRpta = oError.GetXmlError("999", ex.Message);
            }
            return xRpta;
        }

        /// <summary>
        /// Genera el xml de atributos del SP del reporte (datasource)
        /// </summary>
        /// <param name="jParams"></param>
        /// <param name="xReporteBI"></param>
        /// <returns></returns>
        private XmlDocument getAtributosSPFromJson(JToken jParams, XmlDocument xReporteBI)
        {
            // Parses the XMLATRIBUTO attribute of RESPUESTA/expT as XML, which has the same
            // VALIDACIONES/VALIDACION shape that armarXmlValidaciones builds. Each VALIDACION ID
            // found in Parametros becomes a child of Respuesta/DATOS. For example, an ID of CIUDAD
            // with Parametros {"CIUDAD":"10"} yields
            // <Respuesta><DATOS><CIUDAD>10</CIUDAD></DATOS></Respuesta>.
            XmlDocument xAtributosSP = new XmlDocument();
            XmlDocument xRespuesta = new XmlDocument();
            string Id;
            try
            {
                xAtributosSP.LoadXml(xReporteBI.SelectSingleNode("RESPUESTA/expT").Attributes["XMLATRIBUTO"].Value);
                xRespuesta.AppendChild(xRespuesta.CreateElement("Respuesta"));
                xRespuesta.SelectSingleNode("Respuesta").AppendChild(xRespuesta.CreateElement("DATOS"));

                // With a duplicated ID such as CIUDAD twice, two CIUDAD elements are appended.
                // SelectSingleNode finds the first one both times, so the second element stays
                // empty.
                foreach (XmlNode xNode in xAtributosSP.SelectNodes("VALIDACIONES/VALIDACION"))
                {
                    Id = xNode.Attributes["ID"].Value;
                    // Parameters absent from Parametros are left out rather than written as empty
                    // elements. A request with no Parametros object gives an empty DATOS element.
                    if (jParams["Parametros"] != null && jParams["Parametros"][Id] != null)
                    {
                        xRespuesta.SelectSingleNode("Respuesta/DATOS").AppendChild(xRespuesta.CreateElement(Id));
                        xRespuesta.SelectSingleNode("Respuesta/DATOS/" + Id).InnerText = jParams["Parametros"][Id].ToString();
                    }

                }

            }
            catch (Exception ex)
            {
                // Reached when XMLATRIBUTO is not valid XML, when an expected attribute is
                // missing, or when an ID is not a valid XML element name. In each case the whole
                // result becomes a 999 error document.
                Trace.we7Trace.GetInstance.escribir(0, "RNReporteBI.getAtributosSPFromJson", "Exception:" + ex.Message);
                xRespuesta = oError.GetXmlError("999", ex.Message);
            }
            return xRespuesta;
        }

        /// <summary>
        /// Obtiene el FRPTemplate de un reporte
        /// </summary>
        /// <param name="id_rep"></param>
        /// <returns></returns>
        public XmlDocument get_template_reporte(string id_rep)
        {
            // Errors that GSQL reports through lError come back with that code and message. Any
            // exception instead returns the fixed 9999 document.
            try
            {
                XmlDocument xRespuesta;
                GSQL oSQLV2 = new GSQL(gsConexion);
                long lError = 0;
                string sError = "";
                SqlCommand oCmdEjecutar = oSQLV2.crearComando(ref lError, ref sError);
                SqlParameter oParam = new SqlParameter();
                oCmdEjecutar.Parameters.Clear();
                oCmdEjecutar.CommandType = CommandType.StoredProcedure;
                oCmdEjecutar.CommandText = "get_template_reporte";
                oParam = oCmdEjecutar.Parameters.Add("@IDKATIOS", System.Data.SqlDbType.VarChar);
                oParam.Value = gsIdKatios;
                oParam = oCmdEjecutar.Parameters.Add("@IDREP", System.Data.SqlDbType.VarChar);
                oParam.Value = id_rep;
                xRespuesta = oSQLV2.sql_SeleccionRegistrosXMLExplicit(oCmdEjecutar, ref lError, ref sError);
                if (lError != 0)
                {
                    xRespuesta = new XmlDocument();
                    xRespuesta.LoadXml("<RESPUESTA><ERROR>" + lError + "</ERROR><DESCRIPCION>" + sError + "</DESCRIPCION></RESPUESTA>");
                }
                oSQLV2.closeConnection();
                return xRespuesta;
            }
            catch
            {
                XmlDocument xRetRespuesta = new XmlDocument();
                xRetRespuesta.LoadXml("<RESPUESTA><ERROR>9999</ERROR><DESCRIPCION>ERROR NO CONTROLADO get_template_reporte</DESCRIPCION></RESPUESTA>");
                return xRetRespuesta;
            }
        }
        /// <summary>
        /// Metodo que me genera un reporte PDF a partir de un xml y su plantilla xslt
        /// </summary>
        /// <param name="idReporte"></param>
        /// <param name="data"></param>
        /// <param name="sPathPDF"></param>
        /// <param name="oCmdEjecutar"></param>
        /// <param name="oSQL"></param>
        /// <returns></returns>
        public XmlDocument RepFromXml(string idReporte, XmlDocument data, string sPathPDF, SqlCommand oCmdEjecutar = null, GSQL oSQL = null)
        {
            // Only reports whose CodReportes tipo is '3' are rendered here, from XML through an
            // XSL file. Any other tipo leaves the returned document empty. There is no catch, so
            // exceptions reach the caller.
            long lError = 0;
            string sError = "";
            object oParam;
            XmlDocument xRet = new XmlDocument();
            XmlDocument xRetTmp = new XmlDocument();
            XmlDocument xRetReporte = new XmlDocument();
            bool bAbreConexion = false;
            bool bAbreTrx = false;
            RNStimulsoft.RNStimulsoft objReportes = new RNStimulsoft.RNStimulsoft(gsIdKatios);

            // A connection or command supplied by the caller is reused and left open. Only the
            // transaction and connection created here are committed and closed, which lets this
            // method run inside a caller's transaction.
            if (oSQL == null)
            {
                oSQL = new WE8Persistencia.GSQL(gsConexion);
                bAbreConexion = true;
            }

            if (oCmdEjecutar == null)
            {
                oCmdEjecutar = oSQL.crearTransaccion(ref lError, ref sError);
                bAbreTrx = true;
            }

            // Reads the report's codigo and tipo by joining RPTemplate to CodReportes, with
            // idReporte concatenated after escaparSql doubles its quotes. The XPath below expects
            // a row element under RESPUESTA and reads its attributes.
            oParam = "select cr.codigo, cr.tipo from RPTemplate RP with(nolock) inner join CodReportes CR on RP.idkatios=CR.IdKatios and rp.IdCodigo = cr.IdCodigo where rp.IdRep = '" + escaparSql(idReporte) + "'  FOR XML raw,TYPE";
            xRetTmp = oSQL.sql_SeleccionRegistrosXMLTrx(oParam.ToString(), oCmdEjecutar, ref lError, ref sError);

            string sAlias = xRetTmp.SelectSingleNode("RESPUESTA/row/@codigo").Value;
            string sTipo = xRetTmp.SelectSingleNode("RESPUESTA/row/@tipo").Value;

            // For tipo '3', codigo is used as the XSL path passed to TransformarXml, and the
            // output is written to sPathPDF.
            if (sTipo == "3")
            {
                xRetReporte = TransformarXml(data, ref sAlias, ref sPathPDF);
            }

            if (bAbreTrx)
            {
                oCmdEjecutar.Transaction.Commit();
            }

            if (bAbreConexion)
            {
                oSQL.closeConnection();
            }

            return xRetReporte;
        }
        /// <summary>
        /// Metodo que me transforma el xml con el xslt especifico
        /// </summary>
        /// <param name="xDocFuente">Recibe el xml</param>
        /// <param name="sXslPath">Recibe la plantilla xslt</param>
        /// <param name="sPdfPath">Recibe el pdf de salida</param>
        /// <returns></returns>
        private XmlDocument TransformarXml(XmlDocument xDocFuente, ref string sXslPath, ref string sPdfPath)
        {
            // XsltSettings(false, true) turns off the document() function and allows embedded
            // script blocks in the stylesheet. The XmlUrlResolver lets includes and imports be
            // resolved relative to sXslPath.
            XsltSettings xslSettings = new XsltSettings(false, true);
            XmlUrlResolver xmlUrlResolver = new XmlUrlResolver();
            XmlDocument xReturn = new XmlDocument();

            try
            {
                // The converter produces letter-size pages, sized to their content, with header
                // and footer areas enabled and normal compression. The margins follow.
                Winnovative.PdfConverter oConvert = new Winnovative.PdfConverter();

                oConvert.PdfDocumentOptions.PdfPageSize = Winnovative.PdfPageSize.Letter;
                oConvert.PdfDocumentOptions.PdfCompressionLevel = Winnovative.PdfCompressionLevel.Normal;
                oConvert.PdfDocumentOptions.ShowHeader = true;
                oConvert.PdfDocumentOptions.ShowFooter = true;
                oConvert.PdfDocumentOptions.AutoSizePdfPage = true;

                oConvert.PdfDocumentOptions.TopMargin = 10;
                oConvert.PdfDocumentOptions.RightMargin = 40;
                oConvert.PdfDocumentOptions.LeftMargin = 30;
                oConvert.PdfDocumentOptions.BottomMargin = 15;

                oConvert.LicenseKey = "YOUR_WINNOVATIVE_LICENSE_KEY";

                // The true argument enables XSLT debugging for the compiled stylesheet.
                XslCompiledTransform xslt = new XslCompiledTransform(true);

                // sXslPath and sPdfPath are passed by ref but never reassigned, so callers see no
                // change to either.
                xslt.Load(sXslPath, xslSettings, xmlUrlResolver);
                StringWriter sw = new StringWriter();
                xslt.Transform(xDocFuente, null, sw);
                string htmlString = sw.GetStringBuilder().ToString();

                // Every double quote in the HTML, including quotes in text content, becomes a
                // single quote. This runs first, so the declaration is then matched in its
                // single-quoted form. Only a declaration that reads exactly version '1.0' encoding
                // 'utf-8' is removed.
                htmlString = htmlString.Replace("\"", "'");
                htmlString = htmlString.Replace("<?xml version='1.0' encoding='utf-8'?>", "");

                sw.Close();
                // Renders the HTML string and writes the PDF to sPdfPath. A failure while loading,
                // transforming or converting lands in the catch and is returned with code 20001
                // and the exception message.
                oConvert.SavePdfFromHtmlStringToFile(htmlString, sPdfPath);
                sw.Dispose();

                xslSettings = null;
                xmlUrlResolver = null;
                oConvert = null;
                htmlString = string.Empty;
                xslt = null;

                // Success is reported as ERROR 0, so callers must read the code rather than test
                // whether an ERROR node exists.
                xReturn.LoadXml("<RESPUESTA><ERROR>0</ERROR><DESCRIPCION>Generacion Exitosa</DESCRIPCION></RESPUESTA>");
            }
            catch (Exception ex)
            {
                xReturn.LoadXml("<RESPUESTA><ERROR>20001</ERROR><DESCRIPCION>" + ex.Message + "</DESCRIPCION></RESPUESTA>");
            }
            return xReturn;
        }
        /// <summary>
        /// Metodo que me genera un reporte stimulsoft PDF
        /// </summary>
        /// <param name="idReporte"></param>
        /// <param name="data"></param>
        /// <param name="sPathPDF"></param>
        /// <param name="oCmdEjecutar"></param>
        /// <param name="oSQL"></param>
        /// <returns></returns>
        public XmlDocument RepFromJson(string idReporte, JObject data, string sPathPDF, SqlCommand oCmdEjecutar = null, GSQL oSQL = null)
        {
            // Only tipo '2' reports are rendered here, through RNStimulsoft. Any other tipo
            // returns an empty document. Unlike RepFromXml, an exception rolls back and closes
            // only what this call opened and is then thrown again.
            Trace.we7Trace.GetInstance.escribir(0, "RepFromJson", "Entro");
            RNStimulsoft.RNStimulsoft objReportes = new RNStimulsoft.RNStimulsoft(gsIdKatios);
            bool bAbreConexion = false;
            bool bAbreTrx = false;
            long lError = 0;
            string sError = "";
            object oParam;
            XmlDocument xRetTmp = new XmlDocument();
            XmlDocument xRetReporte = new XmlDocument();

            try
            {
                if (oSQL == null)
                {
                    oSQL = new WE8Persistencia.GSQL(gsConexion);
                    bAbreConexion = true;
                }

                if (oCmdEjecutar == null)
                {
                    oCmdEjecutar = oSQL.crearTransaccion(ref lError, ref sError);
                    bAbreTrx = true;
                }
                Trace.we7Trace.GetInstance.escribir(0, "RepFromJson", "Entro 1");
                // Same codigo and tipo lookup as in RepFromXml, run on the same command and
                // transaction.
                oParam = "select cr.codigo, cr.tipo from RPTemplate RP with(nolock) inner join CodReportes CR on RP.idkatios=CR.IdKatios and rp.IdCodigo = cr.IdCodigo where rp.IdRep = '" + escaparSql(idReporte) + "'  FOR XML raw,TYPE";
                xRetTmp = oSQL.sql_SeleccionRegistrosXMLTrx(oParam.ToString(), oCmdEjecutar, ref lError, ref sError);

                string sAlias = xRetTmp.SelectSingleNode("RESPUESTA/row/@codigo").Value;
                string sTipo = xRetTmp.SelectSingleNode("RESPUESTA/row/@tipo").Value;

                if (sTipo == "2")
                {
                    Trace.we7Trace.GetInstance.escribir(0, "RepFromJson", "Entro 2");
                    // codigo fills the second argument of generateReportFromSources, the slot that
                    // enviarReporteCorreo fills with the template's CodeHTML. The last argument is
                    // true here, whereas enviarReporteCorreo passes false when it produces its
                    // HTML file.
                    xRetReporte = objReportes.generateReportFromSources(data.ToString(), sAlias, sPathPDF, true);
                }

                // Commit and close apply only to the transaction and connection opened above. A
                // caller's own objects are left as they were.
                if (bAbreTrx) oCmdEjecutar.Transaction.Commit();
                if (bAbreConexion) oSQL.closeConnection();
                return xRetReporte;
            }
            catch (Exception ex)
            {
                if (bAbreTrx) oCmdEjecutar.Transaction.Rollback();
                if (bAbreConexion) oSQL.closeConnection();

                // Frame 0 is the frame that threw, and its file position is added to the message.
                // Only this text reaches the caller, because the new exception does not attach the
                // original one as its inner exception.
                StackTrace stackTrace = new StackTrace(ex);
                StackFrame frame = stackTrace.GetFrame(0);
                string sError2 = "Error: " + ex.Message + ", Linea: " + frame.GetFileLineNumber() + ", " + frame.GetFileColumnNumber() + ". Method: " + frame.GetMethod();
                throw new System.Exception(sError2);
            }
        }
        #endregion

        /// <summary>
        /// Eliminar reporte por el Id
        /// </summary>
        /// <param name="idRep"></param>
        /// <returns></returns>
        public XmlDocument eliminarReporte(string tipoReporte, string idRep)
        {
            // The procedure's result set is discarded. The caller gets ERROR 0 with an empty
            // DESCRIPCION, or the GSQL code and message. The connection is closed after the try
            // block, so it is closed on both paths.
            XmlDocument xRespuesta;
            GSQL oSQLV2 = new GSQL(gsConexion);
            long lError = 0;
            string sError = "";
            try
            {
                SqlCommand oCmdEjecutar = oSQLV2.crearComando(ref lError, ref sError);
                SqlParameter oParam = new SqlParameter();
                oCmdEjecutar.Parameters.Clear();
                oCmdEjecutar.CommandType = CommandType.StoredProcedure;
                oCmdEjecutar.CommandText = "eliminarReporte";
                oParam = oCmdEjecutar.Parameters.Add("@IDKATIOS", System.Data.SqlDbType.VarChar);
                oParam.Value = gsIdKatios;
                oParam = oCmdEjecutar.Parameters.Add("@TIPOREPORTE", System.Data.SqlDbType.VarChar);
                oParam.Value = tipoReporte;
                oParam = oCmdEjecutar.Parameters.Add("@IDREP", System.Data.SqlDbType.VarChar);
                oParam.Value = idRep;
                xRespuesta = oSQLV2.sql_SeleccionRegistrosXMLExplicit(oCmdEjecutar, ref lError, ref sError);

                xRespuesta = new XmlDocument();
                if (lError != 0)
                {
                    xRespuesta.LoadXml("<RESPUESTA><ERROR>" + lError + "</ERROR><DESCRIPCION>" + sError + "</DESCRIPCION></RESPUESTA>");
                }
                else
                {
                    xRespuesta.LoadXml("<RESPUESTA><ERROR>0</ERROR><DESCRIPCION></DESCRIPCION></RESPUESTA>");
                }

            }
            catch (Exception)
            {
                xRespuesta = new XmlDocument();
                xRespuesta.LoadXml("<RESPUESTA><ERROR>9999</ERROR><DESCRIPCION>ERROR NO CONTROLADO getSPReportes</DESCRIPCION></RESPUESTA>");
            }

            oSQLV2.closeConnection();

            return xRespuesta;
        }

        /// <summary>
        /// Obtiene stored generico de reportes
        /// </summary>
        /// <param name="tipo"></param>
        /// <returns></returns>
        public XmlDocument getSPReportes(string tipo)
        {
            // Uses the V2 selection call of GSQL. A GSQL error becomes a RESPUESTA document with
            // its code, and an exception becomes the fixed 9999 document. The connection is closed
            // on both paths.
            XmlDocument xRespuesta;
            GSQL oSQLV2 = new GSQL(gsConexion);
            long lError = 0;
            string sError = "";
            try
            {
                SqlCommand oCmdEjecutar = oSQLV2.crearComando(ref lError, ref sError);
                SqlParameter oParam = new SqlParameter();
                oCmdEjecutar.Parameters.Clear();
                oCmdEjecutar.CommandType = CommandType.StoredProcedure;
                oCmdEjecutar.CommandText = "getSPReportes";
                oParam = oCmdEjecutar.Parameters.Add("@IDKATIOS", System.Data.SqlDbType.VarChar);
                oParam.Value = gsIdKatios;
                oParam = oCmdEjecutar.Parameters.Add("@TIPO", System.Data.SqlDbType.VarChar);
                oParam.Value = tipo;
                xRespuesta = oSQLV2.sql_SeleccionRegistrosXMLExplicitV2(oCmdEjecutar, ref lError, ref sError);
                if (lError != 0)
                {
                    xRespuesta = new XmlDocument();
                    xRespuesta.LoadXml("<RESPUESTA><ERROR>" + lError + "</ERROR><DESCRIPCION>" + sError + "</DESCRIPCION></RESPUESTA>");
                }
            }
            catch
            {
                xRespuesta = new XmlDocument();
                xRespuesta.LoadXml("<RESPUESTA><ERROR>9999</ERROR><DESCRIPCION>ERROR NO CONTROLADO getSPReportes</DESCRIPCION></RESPUESTA>");
            }

            oSQLV2.closeConnection();

            return xRespuesta;
        }

        #region ReporteAdic
        /// <summary>
        /// Valida si los filtros seleccionados están asociados a la notificacion
        /// </summary>
        /// <param name="xFiltros"></param>
        /// <returns></returns>
        public XmlDocument getReportesByFiltro(XmlDocument xFiltros, string sTipo, string sNdoc, string sTdoc, string sPerfil)
        {
            // Only the exact value 'HUB' selects the hub search, which ignores the user and
            // profile arguments. Any other value, including null, goes to the profile-based
            // search.
            XmlDocument xRet;
            switch (sTipo)
            {
                case "HUB"://reportes que estan asociados al hub        
                    xRet = getReportesByFiltrHub(xFiltros);
                    break;
                default://busqueda tradicional
                    xRet = getReportesByFiltroKatios(xFiltros, sNdoc, sTdoc, sPerfil);
                    break;
            }
            return xRet;
        }

        /// <summary>
        /// Busqueda tradicional de reportes
        /// </summary>
        /// <param name="xFiltros"></param>
        /// <param name="sNdoc"></param>
        /// <param name="sTdoc"></param>
        /// <returns></returns>
        public XmlDocument getReportesByFiltroKatios(XmlDocument xFiltros, string sNdoc, string sTdoc, string sPerfil)
        {
            // Builds one batch of dynamic SQL: it declares @PERFIL, sets it, then selects
            // notifications joined to profile rights and to one ReportesAdic join per filter. The
            // batch runs without a try block, so an exception, for example from a filter lacking
            // Atributo or Valor, reaches the caller.
            XmlDocument xRetVal;
            string sSql;
            long lError = 0;
            string sError = "";
            GSQL oSql = new GSQL(gsConexion);
            int i = 0;

            sSql = " DECLARE @PERFIL AS VARCHAR(100) ";
            // With no explicit profile, the user's profile is read from UsuariosSistema. An empty
            // PERProcesosExp gives PERDocumentos, a NULL one gives PERDOCUMENTOS through ISNULL,
            // and a value such as VENTAS gives VENTAS. If no user row matches, @PERFIL stays NULL
            // and the inner join below matches nothing.
            if (sPerfil == "")
            {
                sSql = sSql + " SELECT @PERFIL = CASE WHEN PERProcesosExp='' THEN PERDocumentos ELSE ISNULL(PERProcesosExp,PERDOCUMENTOS) END FROM UsuariosSistema WITH(NOLOCK) WHERE idKatios = '" + escaparSql(gsIdKatios) + "' AND TDoc = '" + escaparSql(sTdoc) + "' AND NDoc = '" + escaparSql(sNdoc) + "' ";
            }
            else
            {
                sSql = sSql + " SELECT @PERFIL = '" + escaparSql(sPerfil) + "' ";
            }
            sSql = sSql + " select nxk.*, case when spep.NomPerfil is null then 0 else 1 end as NomPerfil from NotificacionXKatios nxk with(nolock) ";


            // With an explicit profile, the LEFT JOIN returns every notification, and NomPerfil is
            // 1 or 0 depending on whether the profile holds it. With a looked-up profile, the
            // INNER JOIN keeps only assigned notifications, so the flag is always 1.
            if (sPerfil != "")
            {
                sSql = sSql + " LEFT JOIN SECProcesosExpXPerfil spep WITH(NOLOCK) ON NXK.IdKatios = spep.IdKatios AND NXK.IdNotificacion = spep.IdExportar AND spep.IdProceso IN('BI','FIN')"
                            + " AND spep.NomPerfil = @PERFIL ";
            }
            else
            {
                sSql = sSql + " INNER JOIN SECProcesosExpXPerfil spep WITH(NOLOCK) ON NXK.IdKatios = spep.IdKatios AND NXK.IdNotificacion = spep.IdExportar AND spep.IdProceso IN('BI','FIN')"
                            + " AND spep.NomPerfil = @PERFIL ";
            }

            // Each Filtros element adds its own ReportesAdic join (ra0, ra1, …), so a notification
            // must match every attribute and value pair. Two filters such as AREA=X and ZONA=Y
            // need one ReportesAdic row for each. No filters add no joins.
            foreach (XmlNode xFiltro in xFiltros.SelectNodes("/Respuesta/Filtros"))
            {
                sSql = sSql + " inner join ReportesAdic ra" + i + " with(nolock) on nxk.IdKatios = ra" + i + ".IdKatios and nxk.IdNotificacion = ra" + i + ".IdNotificacion and nxk.IdRep = ra" + i + ".IdRep and ra" + i + ".Atributo ='" + escaparSql(xFiltro.SelectSingleNode("Atributo").InnerText) + "' and ra" + i + ".Valor='" + escaparSql(xFiltro.SelectSingleNode("Valor").InnerText) + "' ";
                i++;
            }
            // FOR XML raw('nxk') with root RESPUESTA returns one nxk element per row, with the
            // columns and the 0/1 NomPerfil flag as attributes.
            sSql = sSql + " for xml raw ('nxk'), root('RESPUESTA'), type";
            xRetVal = oSql.sql_SeleccionRegistrosXMLV2(sSql, ref lError, ref sError);

            oSql.closeConnection();
            return xRetVal;
        }

        /// <summary>
        /// Busqueda de reportes en el HUB
        /// </summary>
        /// <param name="xFiltros"></param>
        /// <returns></returns>
        public XmlDocument getReportesByFiltrHub(XmlDocument xFiltros)
        {
            XmlDocument xRetVal;
            string sSql;
            long lError = 0;
            string sError = "";
            GSQL oSql = new GSQL(gsConexion);
            // Groups by description, action, data and IdRep, so duplicate hub rows for the same
            // report collapse into one. The columns are aliased to Nombre, an always-empty
            // Descripcion, Accion, Data and IdRep, and come back as nxk elements under RESPUESTA
            // like the profile search.
            sSql = "select  Descripcion AS Nombre , '' as Descripcion, tpt.Accion, m3nxh.data Data, m3nxh.IdRep  from M3NotificacionesXHub m3nxh with(nolock)  inner join  RPTemplate tpt with(nolock) on m3nxh.IdKatios = tpt.IdKatios and m3nxh.IdRep = tpt.IdRep  where m3nxh.IdKatios = '" + escaparSql(gsIdKatios) + "'" +
            "group by Descripcion, tpt.Accion,m3nxh.data, m3nxh.IdRep for xml raw('nxk'), root('RESPUESTA'), type";
            xRetVal = oSql.sql_SeleccionRegistrosXMLV2(sSql, ref lError, ref sError);

            oSql.closeConnection();
            return xRetVal;
        }

        /// <summary>
        /// Escapa las comillas simples de un valor que se concatena en una consulta
        /// </summary>
        /// <param name="sValor"></param>
        /// <returns></returns>
        private static string escaparSql(string sValor)
        {
            // Doubles each single quote so a value stays inside its SQL string literal, e.g. a'b
            // becomes a''b. Null becomes an empty string.
            return sValor == null ? "" : sValor.Replace("'", "''");
        }

        /// <summary>
        /// Crear un reporte sip multipart/formData
        /// </summary>
        /// <param name="httpRequest"></param>
        /// <returns></returns>
        public XmlDocument crearReporteNotificacionKatios(HttpRequest httpRequest)
        {
            // The reporte form field is parsed before the try block, so a missing or malformed
            // field throws to the caller instead of returning an error document.
            Trace.we7Trace.GetInstance.escribir(1, "crearReporteNotificacionKatios", "entro rn");
            XmlDocument xRet = new XmlDocument();
            JObject jReporte = JObject.Parse(httpRequest.Params["reporte"]);
            string stimulsoftContents;
            string sTipo = "";

            try
            {
                // An upload without files, or with an empty file, yields an empty string and is
                // rejected with code 9999.
                stimulsoftContents = leerContenidoMrt(httpRequest);
                Trace.we7Trace.GetInstance.escribir(3, "crearReporteNotificacionKatios", "leyo contenido mrtContents: " + stimulsoftContents);
                if (stimulsoftContents == "")
                {
                    throw new Exception("Archivo MRT vacío");
                }
                if (jReporte["Tipo"] != null)
                {
                    sTipo = jReporte["Tipo"].ToString();
                    Trace.we7Trace.GetInstance.escribir(2, "crearReporteNotificacionKatios", "sTipo: " + sTipo);
                }
                // Tipo 'HUB' stores the report in the hub table through AdicionarReporteXHub. A
                // missing Tipo, or any other value, goes to AdicionarReporteKatios.
                switch (sTipo)
                {
                    case "HUB":
                        //reporte para mostrar en el hub
                        xRet = AdicionarReporteXHub(jReporte, stimulsoftContents);
                        break;
                    default://reporte para ser usado en el modulo BI de katios
                        xRet = AdicionarReporteKatios(jReporte, stimulsoftContents);
                        break;
                }
            }
            catch (Exception ex)
            {
                Trace.we7Trace.GetInstance.escribir(1, "crearReporteNotificacionKatios", "catch rn: " + ex.Message);
                xRet.LoadXml("<RESPUESTA><ERROR>9999</ERROR><DESCRIPCION>" + ex.Message + "</DESCRIPCION></RESPUESTA>");
            }
            return xRet;
        }

        /// <summary>
        /// Adiciona un nuevo reporte a NotificacionXKatios
        /// </summary>
        /// <param name="reporte"></param>
        /// <param name="mrtContents"></param>
        /// <returns></returns>
        public XmlDocument AdicionarReporteKatios(JObject reporte, string mrtContents)
        {
            // Creates the report and its extra attributes in one transaction opened on
            // oCmdEjecutar. Every database step reuses this command, so all of them commit or roll
            // back together. The procedure's answer supplies the new ids that the extra attributes
            // are keyed by.
            Trace.we7Trace.GetInstance.escribir(1, "AdicionarReporteKatios", "entro");
            XmlDocument xRet = new XmlDocument();
            string sError = "";
            long lError = 0;
            Trace.we7Trace.GetInstance.escribir(2, "AdicionarReporteKatios", "gsConexion: " + (string.IsNullOrEmpty(gsConexion) ? "vacia" : "asignada"));
            GSQL oSQLV2 = new GSQL(gsConexion);
            Trace.we7Trace.GetInstance.escribir(2, "AdicionarReporteKatios", "gsConexion: " + (string.IsNullOrEmpty(gsConexion) ? "vacia" : "asignada"));
            SqlCommand oCmdEjecutar = oSQLV2.crearTransaccion(ref lError, ref sError);
            Trace.we7Trace.GetInstance.escribir(2, "AdicionarReporteKatios", "sError conexion: " + sError);

            try
            {
                // reporte must carry validaciones, nombre, descripcion, storedProcedure and
                // adicionales. A missing key makes ToString throw, which the catch turns into a
                // rollback and code 9999.
                JArray validaciones = JArray.Parse(reporte["validaciones"].ToString());

                string xmlValidaciones = armarXmlValidaciones(validaciones);
                Trace.we7Trace.GetInstance.escribir(2, "AdicionarReporteKatios", "validaciones: " + xmlValidaciones);
                SqlParameter oParam = new SqlParameter();
                oCmdEjecutar.Parameters.Clear();
                oCmdEjecutar.CommandType = CommandType.StoredProcedure;
                oCmdEjecutar.CommandText = "crearReporteNotificacionKatios";
                oParam = oCmdEjecutar.Parameters.Add("@IDKATIOS", SqlDbType.VarChar);
                oParam.Value = gsIdKatios;
                oParam = oCmdEjecutar.Parameters.Add("@NOMBRE", SqlDbType.VarChar);
                oParam.Value = reporte["nombre"].ToString();
                Trace.we7Trace.GetInstance.escribir(2, "AdicionarReporteKatios", "parametro.Value: " + oParam.Value);
                oParam = oCmdEjecutar.Parameters.Add("@DESCRIPCION", SqlDbType.VarChar);
                oParam.Value = reporte["descripcion"].ToString();
                Trace.we7Trace.GetInstance.escribir(2, "AdicionarReporteKatios", "parametro.Value: " + oParam.Value);
                oParam = oCmdEjecutar.Parameters.Add("@STORED", SqlDbType.VarChar);
                oParam.Value = reporte["storedProcedure"].ToString();
                Trace.we7Trace.GetInstance.escribir(2, "AdicionarReporteKatios", "parametro.Value: " + oParam.Value);
                oParam = oCmdEjecutar.Parameters.Add("@VALIDACIONES", SqlDbType.Text);
                oParam.Value = xmlValidaciones;
                oParam = oCmdEjecutar.Parameters.Add("@MRT", SqlDbType.Text);
                oParam.Value = mrtContents;

                // The procedure's RESPUESTA root must carry IdNotificacion and IdRep attributes.
                // They key the extra attributes, which are written next on the same command and
                // transaction.
                xRet = oSQLV2.sql_SeleccionRegistrosXMLExplicitV2(oCmdEjecutar, ref lError, ref sError);
                Trace.we7Trace.GetInstance.escribir(2, "AdicionarReporteKatios", "respuesta sError: " + sError);
                Trace.we7Trace.GetInstance.escribir(2, "AdicionarReporteKatios", "respuesta: " + xRet);
                if (lError == 0)
                {
                    XmlNode nodoRespuesta = xRet.SelectSingleNode("RESPUESTA");
                    Trace.we7Trace.GetInstance.escribir(2, "AdicionarReporteKatios", "nodoRespuesta: " + nodoRespuesta);

                    JArray jAdicionales = JArray.Parse(reporte["adicionales"].ToString());
                    Trace.we7Trace.GetInstance.escribir(2, "AdicionarReporteKatios", "jAdicionales: " + jAdicionales);
                    xRet = insertarReportesAdicionales(jAdicionales, long.Parse(nodoRespuesta.Attributes["IdNotificacion"].Value), nodoRespuesta.Attributes["IdRep"].Value, oSQLV2, oCmdEjecutar, ref lError, ref sError);
                }
                // lError now holds the code from the procedure or from the first extra insert that
                // failed. An empty adicionales array leaves it at 0, so the report alone is
                // committed. The success document overwrites whatever insertarReportesAdicionales
                // returned.
                if (lError == 0)
                {
                    oCmdEjecutar.Transaction.Commit();
                    Trace.we7Trace.GetInstance.escribir(1, "AdicionarReporteKatios", "ok");
                    xRet.LoadXml("<RESPUESTA><ERROR>0</ERROR></RESPUESTA>");
                }
                else
                {
                    oCmdEjecutar.Transaction.Rollback();
                    Trace.we7Trace.GetInstance.escribir(1, "AdicionarReporteKatios", "error: " + sError);
                    xRet.LoadXml("<RESPUESTA><ERROR>" + lError + "</ERROR><DESCRIPCION>" + sError + "</DESCRIPCION></RESPUESTA>");
                }
            }
            catch (Exception ex)
            {
                oCmdEjecutar.Transaction.Rollback();
                // Keeps a GSQL code if one was set before the exception; otherwise reports 9999.
                lError = lError == 0 ? 9999 : lError;
                Trace.we7Trace.GetInstance.escribir(1, "AdicionarReporteKatios", "catch: " + ex.Message);
                xRet.LoadXml("<RESPUESTA><ERROR>" + lError + "</ERROR><DESCRIPCION>" + ex.Message + "</DESCRIPCION></RESPUESTA>");
            }

            oSQLV2.closeConnection();
            Trace.we7Trace.GetInstance.escribir(2, "AdicionarReporteKatios", "respuesta: " + xRet);
            Trace.we7Trace.GetInstance.escribir(1, "AdicionarReporteKatios", "salio");
            return xRet;
        }

        /// <summary>
        /// Adiciona un nuevo reporte a M3NotificacionesXHub
        /// </summary>
        /// <param name="reporte"></param>
        /// <param name="mrtContents"></param>
        /// <returns></returns>
        public XmlDocument AdicionarReporteXHub(JObject reporte, string mrtContents)
        {
            // Writes through crearReporteNotificacionXHub in its own transaction. nombre goes to
            // @DESCRIPCION, storedProcedure to @DATA, Acciones as given, and @ConfImp is always
            // empty. No extra attributes are stored for hub reports, and the procedure's result is
            // checked only through lError.
            Trace.we7Trace.GetInstance.escribir(1, "AdicionarReporteXHub", "entro");
            GSQL loSQL = new GSQL(gsConexion);
            XmlDocument xRet = new XmlDocument();
            string sError = "";
            long lError = 0;
            SqlCommand oCmdEjecutar = loSQL.crearTransaccion(ref lError, ref sError);
            try
            {
                SqlParameter oParam = new SqlParameter();
                oCmdEjecutar.Parameters.Clear();
                oCmdEjecutar.CommandType = CommandType.StoredProcedure;
                oCmdEjecutar.CommandText = "crearReporteNotificacionXHub";
                oParam = oCmdEjecutar.Parameters.Add("@IDKATIOS", SqlDbType.VarChar);
                oParam.Value = gsIdKatios;
                oParam = oCmdEjecutar.Parameters.Add("@DESCRIPCION", SqlDbType.VarChar);
                oParam.Value = reporte["nombre"].ToString();
                oParam = oCmdEjecutar.Parameters.Add("@DATA", SqlDbType.VarChar);
                oParam.Value = reporte["storedProcedure"].ToString();
                oParam = oCmdEjecutar.Parameters.Add("@ACCIONES", SqlDbType.VarChar);
                oParam.Value = reporte["Acciones"].ToString();
                oParam = oCmdEjecutar.Parameters.Add("@ConfImp", SqlDbType.Text);
                oParam.Value = "";
                oParam = oCmdEjecutar.Parameters.Add("@MRT", SqlDbType.Text);
                oParam.Value = mrtContents;

                loSQL.sql_SeleccionRegistrosXMLExplicit(oCmdEjecutar, ref lError, ref sError);
                if (lError == 0)
                {
                    oCmdEjecutar.Transaction.Commit();
                    Trace.we7Trace.GetInstance.escribir(1, "AdicionarReporteXHub", "ok");
                    xRet.LoadXml("<RESPUESTA><ERROR>0</ERROR></RESPUESTA>");
                }
                else
                {
                    oCmdEjecutar.Transaction.Rollback();
                    Trace.we7Trace.GetInstance.escribir(1, "AdicionarReporteXHub", "error: " + sError);
                    xRet.LoadXml("<RESPUESTA><ERROR>" + lError + "</ERROR><DESCRIPCION>" + sError + "</DESCRIPCION></RESPUESTA>");
                }
            }
            catch (Exception ex)
            {
                oCmdEjecutar.Transaction.Rollback();
                lError = lError == 0 ? 9999 : lError;
                Trace.we7Trace.GetInstance.escribir(1, "AdicionarReporteXHub", "catch: " + ex.Message);
                xRet.LoadXml("<RESPUESTA><ERROR>" + lError + "</ERROR><DESCRIPCION>" + ex.Message + "</DESCRIPCION></RESPUESTA>");
            }
            loSQL.closeConnection();
            Trace.we7Trace.GetInstance.escribir(2, "AdicionarReporteXHub", "respuesta:" + xRet);
            Trace.we7Trace.GetInstance.escribir(1, "AdicionarReporteXHub", "salio");
            return xRet;
        }

        /// <summary>
        /// método para editar un reporte multipart/formData
        /// </summary>
        /// <param name="httpRequest"></param>
        /// <returns></returns>
        public XmlDocument editarReporteNotificacionKatios(HttpRequest httpRequest)
        {
            // Follows the same steps as crearReporteNotificacionKatios but does not reject an
            // empty MRT, and its catch uses code 999. The reporte field is again parsed outside
            // the try block.
            string stimulsoftContents;
            XmlDocument xRet = new XmlDocument();
            string sTipo = "";

            JObject jReporte = JObject.Parse(httpRequest.Params["reporte"]);
            try
            {
                stimulsoftContents = leerContenidoMrt(httpRequest);
                if (jReporte["Tipo"] != null)
                {
                    sTipo = jReporte["Tipo"].ToString();
                }
                switch (sTipo)
                {
                    case "HUB":
                        //editar reportes para hub 
                        xRet = ActualizarNotXHub(jReporte, stimulsoftContents);
                        break;
                    default:
                        //editar reportes standar
                        xRet = ActualizarNotXKatios(jReporte, stimulsoftContents);
                        break;
                }
            }
            catch (Exception ex)
            {
                xRet.LoadXml("<RESPUESTA><ERROR>999</ERROR><DESCRIPCION>" + ex.Message + "</DESCRIPCION></RESPUESTA>");
            }
            return xRet;
        }

        /// <summary>
        /// actualiza un reporte
        /// </summary>
        /// <param name="reporte"></param>
        /// <param name="mrtContents"></param>
        /// <returns></returns>
        public XmlDocument ActualizarNotXKatios(JObject reporte, string mrtContents)
        {
            // Edits a report and writes its extra attributes in one transaction, keyed by the
            // idNotificacion and idReporte sent by the caller rather than by values from the
            // procedure's reply.
            XmlDocument xRet = new XmlDocument();
            GSQL loSQL = new GSQL(gsConexion);
            string sError = "";
            long lError = 0;
            SqlCommand oCmdEjecutar = loSQL.crearTransaccion(ref lError, ref sError);
            try
            {
                JArray validaciones = JArray.Parse(reporte["validaciones"].ToString());

                string xmlValidaciones = armarXmlValidaciones(validaciones);
                // armarXmlValidaciones returns an empty string only when it throws, for example
                // when an item lacks atributo or tipo. An empty array still produces a non-empty
                // VALIDACIONES wrapper and passes this check.
                if (xmlValidaciones == "")
                {
                    throw new Exception("Error en las validaciones");
                }
                SqlParameter oParam = new SqlParameter();

                oCmdEjecutar.Parameters.Clear();
                oCmdEjecutar.CommandType = CommandType.StoredProcedure;
                oCmdEjecutar.CommandText = "editarReporteNotificacionKatios";
                oParam = oCmdEjecutar.Parameters.Add("@IDKATIOS", SqlDbType.VarChar);
                oParam.Value = gsIdKatios;
                oParam = oCmdEjecutar.Parameters.Add("@NOMBRE", SqlDbType.VarChar);
                oParam.Value = reporte["nombre"].ToString();
                oParam = oCmdEjecutar.Parameters.Add("@DESCRIPCION", SqlDbType.VarChar);
                oParam.Value = reporte["descripcion"].ToString();
                oParam = oCmdEjecutar.Parameters.Add("@STORED", SqlDbType.VarChar);
                // storedProcedure is optional on edit and becomes an empty string. nombre,
                // descripcion, idNotificacion, idReporte and adicionales remain required.
                oParam.Value = reporte["storedProcedure"] != null ? reporte["storedProcedure"].ToString() : "";
                oParam = oCmdEjecutar.Parameters.Add("@VALIDACIONES", SqlDbType.Text);
                oParam.Value = xmlValidaciones;
                oParam = oCmdEjecutar.Parameters.Add("@MRT", SqlDbType.Text);
                oParam.Value = mrtContents;
                oParam = oCmdEjecutar.Parameters.Add("@IDNOTIFICACION", SqlDbType.BigInt);
                // The id arrives as text in a BigInt parameter. ADO.NET converts it when the
                // command runs, so a non-numeric id fails at that point, and long.Parse below
                // would throw for it too. Either failure ends in a rollback.
                oParam.Value = reporte["idNotificacion"].ToString();
                oParam = oCmdEjecutar.Parameters.Add("@IDREPORTE", SqlDbType.VarChar);
                oParam.Value = reporte["idReporte"].ToString();

                xRet = loSQL.sql_SeleccionRegistrosXMLExplicit(oCmdEjecutar, ref lError, ref sError);
                if (lError == 0)
                {
                    XmlNode nodoRespuesta = xRet.SelectSingleNode("RESPUESTA");

                    JArray jAdicionales = JArray.Parse(reporte["adicionales"].ToString());
                    xRet = insertarReportesAdicionales(jAdicionales, long.Parse(reporte["idNotificacion"].ToString()), reporte["idReporte"].ToString(), loSQL, oCmdEjecutar, ref lError, ref sError);
                }
                if (lError == 0)
                {
                    oCmdEjecutar.Transaction.Commit();
                    xRet.LoadXml("<RESPUESTA><ERROR>0</ERROR></RESPUESTA>");
                }
                else
                {
                    oCmdEjecutar.Transaction.Rollback();
                    xRet.LoadXml("<RESPUESTA><ERROR>" + lError + "</ERROR><DESCRIPCION>" + sError + "</DESCRIPCION></RESPUESTA>");
                }
            }
            catch (Exception ex)
            {
                oCmdEjecutar.Transaction.Rollback();
                lError = lError == 0 ? 9999 : lError;
                xRet.LoadXml("<RESPUESTA><ERROR>" + lError + "</ERROR><DESCRIPCION>" + ex.Message + "</DESCRIPCION></RESPUESTA>");
            }

            loSQL.closeConnection();
            return xRet;
        }

        /// <summary>
        /// actualiza un reporte
        /// </summary>
        /// <param name="reporte"></param>
        /// <param name="mrtContents"></param>
        /// <returns></returns>
        public XmlDocument ActualizarNotXHub(JObject reporte, string mrtContents)
        {
            // Edits a hub report in its own transaction through editarReporteNotificacionHub. The
            // report id goes to @IDREPORTE as BigInt and an optional storedProcedure goes to
            // @DATA. No extra attributes are written.
            XmlDocument xRet = new XmlDocument();
            GSQL loSQL = new GSQL(gsConexion);
            string sError = "";
            long lError = 0;
            SqlCommand oCmdEjecutar = loSQL.crearTransaccion(ref lError, ref sError);
            try
            {
                SqlParameter oParam = new SqlParameter();

                oCmdEjecutar.Parameters.Clear();
                oCmdEjecutar.CommandType = CommandType.StoredProcedure;
                oCmdEjecutar.CommandText = "editarReporteNotificacionHub";
                oParam = oCmdEjecutar.Parameters.Add("@IDKATIOS", SqlDbType.VarChar);
                oParam.Value = gsIdKatios;
                oParam = oCmdEjecutar.Parameters.Add("@DESCRIPCION", SqlDbType.VarChar);
                oParam.Value = reporte["nombre"].ToString();
                oParam = oCmdEjecutar.Parameters.Add("@DATA", SqlDbType.VarChar);
                oParam.Value = reporte["storedProcedure"] != null ? reporte["storedProcedure"].ToString() : "";
                oParam = oCmdEjecutar.Parameters.Add("@ACCIONES", SqlDbType.VarChar);
                oParam.Value = reporte["Acciones"].ToString();
                oParam = oCmdEjecutar.Parameters.Add("@MRT", SqlDbType.Text);
                oParam.Value = mrtContents;
                oParam = oCmdEjecutar.Parameters.Add("@IDREPORTE", SqlDbType.BigInt);
                oParam.Value = reporte["idReporte"].ToString();

                xRet = loSQL.sql_SeleccionRegistrosXMLExplicit(oCmdEjecutar, ref lError, ref sError);
                if (lError == 0)
                {
                    oCmdEjecutar.Transaction.Commit();
                    xRet.LoadXml("<RESPUESTA><ERROR>0</ERROR></RESPUESTA>");
                }
                else
                {
                    oCmdEjecutar.Transaction.Rollback();
                    xRet.LoadXml("<RESPUESTA><ERROR>" + lError + "</ERROR><DESCRIPCION>" + sError + "</DESCRIPCION></RESPUESTA>");
                }
            }
            catch (Exception ex)
            {
                oCmdEjecutar.Transaction.Rollback();
                lError = lError == 0 ? 9999 : lError;
                xRet.LoadXml("<RESPUESTA><ERROR>" + lError + "</ERROR><DESCRIPCION>" + ex.Message + "</DESCRIPCION></RESPUESTA>");
            }

            loSQL.closeConnection();
            return xRet;
        }

        /// <summary>
        /// inserta un reporte adicional
        /// </summary>
        /// <param name="adicionales"></param>
        /// <param name="idNotificacion"></param>
        /// <param name="idReporte"></param>
        /// <param name="loSQL"></param>
        /// <param name="oCmdEjecutar"></param>
        /// <param name="lError"></param>
        /// <param name="sError"></param>
        /// <returns></returns>
        public XmlDocument insertarReportesAdicionales(JArray adicionales, long idNotificacion, string idReporte, GSQL loSQL, SqlCommand oCmdEjecutar, ref long lError, ref string sError)
        {
            // Runs on the caller's command, so each insert joins the caller's transaction.
            // Parameters are cleared and rebuilt for every item because the same command object is
            // reused. The loop stops at the first item that GSQL reports as failed and leaves
            // lError and sError set, so the caller rolls back.
            XmlDocument xRet = new XmlDocument();

            try
            {
                // With three items where the second fails, the first insert runs, the second sets
                // lError, and the third is never sent. The returned document is the second call's
                // result. An empty array returns a fresh empty document.
                foreach (JToken jAdic in adicionales)
                {
                    SqlParameter oParam = new SqlParameter();
                    oCmdEjecutar.Parameters.Clear();
                    oCmdEjecutar.CommandType = CommandType.StoredProcedure;
                    oCmdEjecutar.CommandText = "insertarReportesAdicionales";
                    oParam = oCmdEjecutar.Parameters.Add("@IDKATIOS", SqlDbType.VarChar);
                    oParam.Value = gsIdKatios;
                    oParam = oCmdEjecutar.Parameters.Add("@IDNOTIFICACION", SqlDbType.BigInt);
                    oParam.Value = idNotificacion;
                    oParam = oCmdEjecutar.Parameters.Add("@IDREP", SqlDbType.VarChar);
                    oParam.Value = idReporte;
                    oParam = oCmdEjecutar.Parameters.Add("@ATRIBUTO", SqlDbType.VarChar);
                    oParam.Value = jAdic["atributo"].ToString();
                    oParam = oCmdEjecutar.Parameters.Add("@VALOR", SqlDbType.VarChar);
                    oParam.Value = jAdic["valor"].ToString();

                    xRet = loSQL.sql_SeleccionRegistrosXMLExplicit(oCmdEjecutar, ref lError, ref sError);
                    if (lError != 0)
                    {
                        break;
                    }
                }
            }
            catch (Exception ex)
            {
                // An exception, such as an item missing atributo or valor, sets lError to 9999
                // unless a code is already present, and that makes both callers roll back.
                lError = lError == 0 ? 9999 : lError;
                xRet.LoadXml("<RESPUESTA><ERROR>" + lError + "</ERROR><DESCRIPCION>" + ex.Message + "</DESCRIPCION></RESPUESTA>");
            }
            return xRet;
        }

        /// <summary>
        /// Armar xml de validaciones del reporte
        /// </summary>
        /// <param name="jValidaciones"></param>
        /// <returns></returns>
        private string armarXmlValidaciones(JArray jValidaciones)
        {
            // For [{"atributo":"CIUDAD","tipo":"N"}] the result is a VALIDACIONES element with ID
            // CARGA and ENCABEZADO DATOS, holding one VALIDACION with NOMBRE and ID both CIUDAD
            // and CAMPO N. An item without atributo or tipo throws, and the method then returns an
            // empty string.
            string xmlValidaciones = "";
            try
            {
                xmlValidaciones += "<VALIDACIONES ID=\"CARGA\" ENCABEZADO =\"DATOS\" > ";
                foreach (JToken jVal in jValidaciones)
                {
                    xmlValidaciones = xmlValidaciones + "<VALIDACION NOMBRE=\"" + jVal["atributo"].ToString() + "\" ID=\"" + jVal["atributo"].ToString() + "\" CAMPO=\"" + jVal["tipo"].ToString() + "\" />";
                }
                xmlValidaciones += "</VALIDACIONES>";
            }
            catch (Exception)
            {
                xmlValidaciones = "";
            }

            return xmlValidaciones;
        }

        /// <summary>
        /// Lee el contenido del archivo mrt mandado multipart/formdata
        /// </summary>
        /// <param name="httpRequest"></param>
        /// <returns></returns>
        public string leerContenidoMrt(HttpRequest httpRequest)
        {
            // Each uploaded file is saved, read and deleted in turn. With several files, the
            // content of the last one is returned; with none, the result is an empty string.
            string stimulsoftContents = "";
            if (httpRequest.Files.Count > 0)
            {
                foreach (string key in httpRequest.Files)
                {
                    HttpPostedFile file = httpRequest.Files[key];
                    string savedFilePath = saveFile(file);
                    stimulsoftContents = File.ReadAllText(savedFilePath);
                    File.Delete(savedFilePath);
                }
            }
            return stimulsoftContents;
        }

        /// <summary>
        /// Guarda en el sevidor el archivo mrt mandado multipart/formdata
        /// </summary>
        /// <param name="file"></param>
        /// <returns></returns>
        public string saveFile(HttpPostedFile file)
        {
            // Path.GetFileName drops any directory part the client sent, so the file lands
            // directly under the pathBase setting. For example, x/y/rep.mrt becomes pathBase +
            // "/rep.mrt".
            string fileSavePath;
            string path = ConfigurationManager.AppSettings["pathBase"].ToString();
            string sfilename = Path.GetFileName(file.FileName);
            string applicationPath = path + "/" + sfilename;
            fileSavePath = applicationPath;
            file.SaveAs(fileSavePath);
            return fileSavePath;
        }

        /// <summary>
        /// Metodo para obtener los adicionales de un reporte
        /// </summary>
        /// <param name="idReporte"></param>
        /// <returns></returns>
        public XmlDocument getReporteAdicionalesById(string idNotificacion, string idReporte)
        {
            // idNotificacion travels as text in a BigInt parameter and is converted when the
            // command runs. GSQL errors become a RESPUESTA error document and exceptions the fixed
            // 9999 one. The connection is closed on both paths.
            XmlDocument xRespuesta;
            GSQL oSQLV2 = new GSQL(gsConexion);
            long lError = 0;
            string sError = "";
            try
            {
                SqlCommand oCmdEjecutar = oSQLV2.crearComando(ref lError, ref sError);
                SqlParameter oParam = new SqlParameter();
                oCmdEjecutar.Parameters.Clear();
                oCmdEjecutar.CommandType = CommandType.StoredProcedure;
                oCmdEjecutar.CommandText = "getReporteAdicionalesById";
                oParam = oCmdEjecutar.Parameters.Add("@IDKATIOS", System.Data.SqlDbType.VarChar);
                oParam.Value = gsIdKatios;
                oParam = oCmdEjecutar.Parameters.Add("@IDNOTIFICACION", System.Data.SqlDbType.BigInt);
                oParam.Value = idNotificacion;
                oParam = oCmdEjecutar.Parameters.Add("@IDREPORTE", System.Data.SqlDbType.VarChar);
                oParam.Value = idReporte;
                xRespuesta = oSQLV2.sql_SeleccionRegistrosXMLExplicitV2(oCmdEjecutar, ref lError, ref sError);
                if (lError != 0)
                {
                    xRespuesta = new XmlDocument();
                    xRespuesta.LoadXml("<RESPUESTA><ERROR>" + lError + "</ERROR><DESCRIPCION>" + sError + "</DESCRIPCION></RESPUESTA>");
                }
            }
            catch
            {
                xRespuesta = new XmlDocument();
                xRespuesta.LoadXml("<RESPUESTA><ERROR>9999</ERROR><DESCRIPCION>ERROR NO CONTROLADO getReporteAdicionalesById</DESCRIPCION></RESPUESTA>");
            }

            oSQLV2.closeConnection();

            return xRespuesta;
        }
        #endregion

        /// <summary>
        /// Guarda el listado de reportes por perfil
        /// </summary>
        /// <param name="xAllReportes"></param>
        /// <param name="sPerfil"></param>
        /// <returns></returns>
        public bool setSECProcesosExpXPerfil(XmlDocument xAllReportes, string sPerfil)
        {
            // Replaces a profile's report list: the profile's rows are deleted first, then one row
            // is added for each rep element flagged NomPerfil='1'. Flags 1, 0, 1 therefore give
            // two adds. The delete and each add use separate connections. The loop continues after
            // a failed add, and the result is that of the last add, or the delete result when no
            // add runs.
            bool bRes = true;
            try
            {
                bRes = DEL_SECProcesosExpXPerfil(sPerfil);
                if (bRes)
                {
                    foreach (XmlNode xNode in xAllReportes.SelectNodes("/Respuesta/rep[@NomPerfil='1']"))
                    {
                        bRes = ADD_SECProcesosExpXPerfil(sPerfil, xNode.Attributes["IdNotificacion"].Value);
                    }
                }
            }
            catch
            {
                bRes = false;
            }
            return bRes;
        }

        /// <summary>
        /// Adiciona el perfil por el reporte
        /// </summary>
        /// <param name="sPerfil"></param>
        /// <param name="sIdExportar"></param>
        /// <returns></returns>
        public bool ADD_SECProcesosExpXPerfil(string sPerfil, string sIdExportar)
        {
            // Returns true only when GSQL leaves lError at 0. An exception also yields false.
            GSQL oSQL = new GSQL(gsConexion);
            long lError = 0;
            string sError = "";
            bool bRes;
            try
            {
                SqlCommand oCmdEjecutar = oSQL.crearComando(ref lError, ref sError);
                SqlParameter oParam = new SqlParameter();
                oCmdEjecutar.Parameters.Clear();
                oCmdEjecutar.CommandType = CommandType.StoredProcedure;
                oCmdEjecutar.CommandText = "ADD_SECProcesosExpXPerfil";
                oParam = oCmdEjecutar.Parameters.Add("@IdKatios", System.Data.SqlDbType.VarChar);
                oParam.Value = gsIdKatios;
                oParam = oCmdEjecutar.Parameters.Add("@NomPerfil", System.Data.SqlDbType.VarChar);
                oParam.Value = sPerfil;
                oParam = oCmdEjecutar.Parameters.Add("@IdExportar", System.Data.SqlDbType.VarChar);
                oParam.Value = sIdExportar;
                oSQL.sql_EjecutarProcedimientoXTransaccion(oCmdEjecutar, ref lError, ref sError);
                if (lError == 0)
                {
                    bRes = true;
                }
                else
                {
                    bRes = false;
                }
                oSQL.closeConnection();
            }
            catch
            {
                bRes = false;
            }
            return bRes;
        }

        /// <summary>
        /// Elimina el perfil
        /// </summary>
        /// <param name="sPerfil"></param>
        /// <returns></returns>
        public bool DEL_SECProcesosExpXPerfil(string sPerfil)
        {
            // Sends only the tenant and the profile name to DEL_SECProcesosExpXPerfil.
            // setSECProcesosExpXPerfil calls this before adding rows and skips the adds when it
            // returns false.
            GSQL oSQL = new GSQL(gsConexion);
            long lError = 0;
            string sError = "";
            bool bRes;
            try
            {
                SqlCommand oCmdEjecutar = oSQL.crearComando(ref lError, ref sError);
                SqlParameter oParam = new SqlParameter();
                oCmdEjecutar.Parameters.Clear();
                oCmdEjecutar.CommandType = CommandType.StoredProcedure;
                oCmdEjecutar.CommandText = "DEL_SECProcesosExpXPerfil";
                oParam = oCmdEjecutar.Parameters.Add("@IdKatios", System.Data.SqlDbType.VarChar);
                oParam.Value = gsIdKatios;
                oParam = oCmdEjecutar.Parameters.Add("@NomPerfil", System.Data.SqlDbType.VarChar);
                oParam.Value = sPerfil;
                oSQL.sql_EjecutarProcedimientoXTransaccion(oCmdEjecutar, ref lError, ref sError);
                if (lError == 0)
                {
                    bRes = true;
                }
                else
                {
                    bRes = false;
                }
                oSQL.closeConnection();
            }
            catch
            {
                bRes = false;
            }
            return bRes;
        }


        #region Clasificacion de reportes (Categorizar)

        /// <summary>
        /// Runs GetClasificacionByPerfil for the tenant and a user name and returns its XML. As in
        /// GetInfoReporteBI, the connection is closed before lError is checked, and a nonzero code
        /// replaces the result with a RESPUESTA error document.
        /// </summary>
        public XmlDocument GetClasificacionByPerfil(string sUser)
        {
            GSQL oSql = new GSQL(gsConexion);
            long lError = 0;
            string sError = string.Empty;

            XmlDocument xRet = new XmlDocument();
            SqlCommand oCmd = oSql.crearComando(ref lError, ref sError);
            SqlParameter oParameter = new SqlParameter();

            oCmd.CommandType = CommandType.StoredProcedure;
            oCmd.CommandText = "GetClasificacionByPerfil";

            oParameter = oCmd.Parameters.Add("@IdKatios", SqlDbType.VarChar);
            oParameter.Value = gsIdKatios;

            oParameter = oCmd.Parameters.Add("@USER", SqlDbType.VarChar);
            oParameter.Value = sUser;

            xRet = oSql.sql_SeleccionRegistrosXMLExplicit(oCmd, ref lError, ref sError, false, false);

            oSql.closeConnection();

            if (lError != 0)
            {
                xRet = new XmlDocument();
                xRet.LoadXml("<RESPUESTA><ERROR>" + lError + "</ERROR><DESCRIPCION>" + sError + "</DESCRIPCION></RESPUESTA>");
            }

            return xRet;
        }
        #endregion
    }
}
