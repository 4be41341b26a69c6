/*
 * Drives electronic invoicing for one identifier. It groups the pending M3 processes of each
 * location and product code into one process, recalculates and registers it, stamps an invoice or
 * credit note through FacturaEMX, and writes the UUID, folio and receptor data onto the related
 * journals, all inside one SQL transaction per attempt. It also builds, signs and sends
 * cancellation XML, clears FE marks, renames old folders, and stores FE company and series
 * configuration. Most methods answer with a RESPUESTA document whose ERROR child is 0 on success,
 * and callers read that node to decide whether to commit or roll back the transaction they own.
 */
using M3.Negocio.Proceso;
using M3.Models.FE;
using M3.Models.Maestro;
using M3.Models.Registro;
using M3.Negocio.Registro;
using M3.WSTimbrado;
using Newtonsoft.Json.Linq;
using RestSharp;
using ServGenerales.Negocio.RNStimulsoft;
using System;
using System.Collections.Generic;
using System.Configuration;
using System.Data;
using System.Data.SqlClient;
using System.Diagnostics;
using System.Globalization;
using System.IO;
using System.Net;
using System.Security.Cryptography.Xml;
using System.Security.Cryptography.X509Certificates;
using System.Text;
using System.Xml;
using System.Xml.Serialization;
using System.Linq;
using WE8Generales;
using WE8Persistencia;
using Trace;
using System.Security.Cryptography;
using System.ServiceModel;

namespace M3.Negocio.FE
{
    /// <summary>
    /// Its only state is the readonly identifier, document type, document number and connection
    /// string set in the constructor. Methods that receive an SqlCommand and a GSQL work on the
    /// caller's transaction and never commit or roll it back. The methods that query the database
    /// without such arguments open and close their own connection.
    /// </summary>
    public class RNFacturaElectronica
    {
        /// <summary>
        /// Identifier received as sIdLorrinix. It is the first argument of every stored procedure
        /// and query here, replaces {idkatios} in configured paths, and is handed to most helper
        /// objects this class creates.
        /// </summary>
        private readonly string gsIdkatios;
        /// <summary>
        /// Used in the constructor to resolve gsConexion.
        /// </summary>
        private conectBD goConectBD;
        /// <summary>
        /// Connection string resolved once. Every GSQL built in this class uses it, so all queries
        /// run against that database.
        /// </summary>
        private readonly string gsConexion;
        /// <summary>
        /// Active document type and number from the constructor. They are passed to RNM3,
        /// RNProcesoM3 and ValidaCFDI, and stamped as TDoc and NDoc on the process rows created by
        /// add_proceso_generarFE and add_proceso_generarNC.
        /// </summary>
        private readonly string gsTdocActivo;
        private readonly string gsNdocActivo;
        /// <summary>
        /// Process type written into the TMIdProceso attribute of every grouped process built by
        /// AgruparM3ProcesosSinFacturaE.
        /// </summary>
        private readonly string gsTMIdProceso = "M3AGRP";

        public RNFacturaElectronica(string sIdLorrinix, string giTdocActivo, string giNdocActivo)
        {
            gsIdkatios = sIdLorrinix;
            gsNdocActivo = giNdocActivo;
            gsTdocActivo = giTdocActivo;
            // The connection string is looked up through conectBD keyed by the same identifier, so
            // an instance is bound to that one database for its lifetime.
            goConectBD = new conectBD(sIdLorrinix);
            gsConexion = goConectBD.getEmpresaBDat();
        }

        /// <summary>
        /// Runs M3_GetEjecucionFE and returns its rows as XML, or null when the helper reports a
        /// nonzero error. GenerarFEAgrupado reads the FACTURAE children of the root and their CODFE
        /// values, and runs one grouping per value.
        /// </summary>
        public XmlDocument getEjecucionFE()
        {
            var oSQL = new GSQL(gsConexion);
            long errorNum = 0;
            string errorDes = string.Empty;
            var Resp = new XmlDocument();
            var lCmd = oSQL.crearComando(ref errorNum, ref errorDes);
            var par = new SqlParameter();

            lCmd.CommandType = CommandType.StoredProcedure;
            lCmd.CommandText = "M3_GetEjecucionFE";
            par = lCmd.Parameters.Add("@iIdLorrinix", SqlDbType.VarChar); par.Value = gsIdkatios;

            Resp = oSQL.sql_SeleccionRegistrosXMLExplicit(lCmd, ref errorNum, ref errorDes, false, false);

            // The connection is closed before the error check, so it is released on both the
            // success and the failure path.
            oSQL.closeConnection();

            if (errorNum != 0) return null;

            return Resp;
        }

        /// <summary>
        /// Same pattern as getEjecucionFE, for FE_GETINFOFACTURA: rows as XML on success, null when
        /// the helper reports an error, with the connection closed first.
        /// </summary>
        public XmlDocument getInfoFacturaElectronica()
        {
            var oSQL = new GSQL(gsConexion);
            long errorNum = 0;
            string errorDes = string.Empty;
            var Resp = new XmlDocument();
            var lCmd = oSQL.crearComando(ref errorNum, ref errorDes);
            var par = new SqlParameter();


            lCmd.CommandType = CommandType.StoredProcedure;
            lCmd.CommandText = "FE_GETINFOFACTURA";

            par = lCmd.Parameters.Add("@IDKATIOS", SqlDbType.VarChar); par.Value = gsIdkatios;

            Resp = oSQL.sql_SeleccionRegistrosXMLExplicit(lCmd, ref errorNum, ref errorDes, false, false);

            oSQL.closeConnection();

            if (errorNum != 0) return null;

            return Resp;
        }

        /// <summary>
        /// Replaces the series list of one location in a single transaction. FE_DelSeriesxUbic
        /// removes the current rows, then FE_InsSeriesxUbic runs once per Respuesta/SerieXUbic
        /// node. Any failure rolls back the delete as well, so the location keeps its old series.
        /// Example: with three nodes where the second insert fails, the loop stops at that node and
        /// the table is left as it was. The result is a RESPUESTA with the final error number and
        /// description.
        /// </summary>
        public XmlDocument delInsSeriesxUbic(string idUbicacion, XmlDocument xSeriesXUbic)
        {
            var oSQL = new GSQL(gsConexion);
            long errorNum = 0;
            string errorDes = string.Empty;
            var xResp = new XmlDocument();
            var lCmd = oSQL.crearTransaccion(ref errorNum, ref errorDes);
            var par = new SqlParameter();

            try
            {

                // The same transactional command serves the delete and every insert, so its
                // parameters are cleared before each use; otherwise the previous call's values
                // would be sent again.
                lCmd.Parameters.Clear();
                lCmd.CommandType = CommandType.StoredProcedure;
                lCmd.CommandText = "FE_DelSeriesxUbic";

                par = lCmd.Parameters.Add("@IDKATIOS", SqlDbType.VarChar); par.Value = gsIdkatios;
                par = lCmd.Parameters.Add("@IDUBICACION", SqlDbType.VarChar); par.Value = idUbicacion;

                oSQL.sql_SeleccionRegistrosXMLExplicit(lCmd, ref errorNum, ref errorDes, false, false);

                if (errorNum == 0)
                {
                    // The XPath is relative to the document node, so the input root must be
                    // Respuesta. With no SerieXUbic nodes only the delete runs and is committed,
                    // which leaves the location without series.
                    foreach (XmlNode oSerieXUbic in xSeriesXUbic.SelectNodes("Respuesta/SerieXUbic"))
                    {
                        lCmd.Parameters.Clear();
                        lCmd.CommandType = CommandType.StoredProcedure;
                        lCmd.CommandText = "FE_InsSeriesxUbic";

                        par = lCmd.Parameters.Add("@IDKATIOS", SqlDbType.VarChar); par.Value = gsIdkatios;
                        par = lCmd.Parameters.Add("@IDUBICACION", SqlDbType.VarChar); par.Value = idUbicacion;
                        // Serie and IdTrx must exist in each node. A missing one throws, and the
                        // catch turns that into error 9999 and a rollback.
                        par = lCmd.Parameters.Add("@SERIE", SqlDbType.VarChar); par.Value = oSerieXUbic.SelectSingleNode("Serie").InnerText;
                        par = lCmd.Parameters.Add("@IDTRX", SqlDbType.VarChar); par.Value = oSerieXUbic.SelectSingleNode("IdTrx").InnerText;

                        oSQL.sql_SeleccionRegistrosXMLExplicit(lCmd, ref errorNum, ref errorDes, false, false);

                        // Stops at the first failed insert, so the rollback below undoes
                        // everything done in this transaction.
                        if (errorNum != 0) break;
                    }
                }
            }
            catch (Exception e)
            {
                // A database error number that was already set is kept; only an exception with no
                // prior error becomes 9999. The exception message replaces the description in both
                // cases.
                errorNum = errorNum == 0 ? 9999 : errorNum;
                errorDes = e.Message;
            }

            // Commit or rollback depends only on errorNum, which every failure path above leaves
            // nonzero.
            if (errorNum == 0)
            {
                lCmd.Transaction.Commit();
            }
            else
            {
                lCmd.Transaction.Rollback();
            }

            xResp = new XmlDocument();
            xResp.LoadXml("<RESPUESTA><ERROR>" + errorNum + "</ERROR>" +
                "<DESCRIPCION>" + errorDes + "</DESCRIPCION></RESPUESTA>");

            oSQL.closeConnection();
            return xResp;
        }

        /// <summary>
        /// Builds and stamps one grouped invoice (I) or credit note (E) for each requested location
        /// and each FACTURAE product code. Every pair gets its own transaction, with these steps in
        /// order: group the pending processes, recalculate totals, register the grouped process,
        /// generate the document, then mark all grouped journals. A failed step rolls back that
        /// pair only and is appended to an aggregated error document. The answer is ERROR 0 with
        /// LISTAIDM3 when no pair failed, 30000 when failures occurred and none succeeded, 1 when
        /// failures and successes are mixed, or an early error.
        /// </summary>
        public XmlDocument GenerarFEAgrupado(string sTipoComprobante, ProcesosEA oProcesosEA)
        {
            we7Trace.GetInstance.escribir(0, "GenerarFEAgrupado", "Entro");

            XmlDocument xResp = new XmlDocument();
            XmlDocument xDocRegistroErrores = new XmlDocument();
            XmlDocument xDocFEIdXEmpresaConfig;
            GSQL oSQL;
            SqlCommand oCmdEjecutar;
            long lError = 0;
            string sError = "";
            string sNumUnico = "";
            string sTipoArchivo = "";
            string sCadenaTrxs = "";
            string sIdDiarioActivo = "";
            List<string> lsListaGrupos = new List<string>();
            JObject jData1;

            string[] asArrayIdkatios = null;
            string sFechaInicial = null;
            string sFechaFinal = null;
            string sFechaFactura = null;

            string uuidRelacionado = null;
            string tipo_relacion = "";

            ValidaCFDI oValidaCFDI = new ValidaCFDI(gsIdkatios, "", "");

            try
            {
                // Selects the TRX flag that lists the eligible transaction types, and the journal
                // mark that is set after success and passed as tipo_exclusion when pending
                // processes are listed. Credit notes also carry relation type 99. Any other type
                // leaves both values empty, so GetListaTrxAPLFacturaE builds an invalid XPath and
                // the run ends with its error 20001.
                if (sTipoComprobante == "I")
                {
                    sTipoArchivo = "@APLFE";
                    sNumUnico = "FEGENERADA";
                }
                else if (sTipoComprobante == "E")
                {
                    sTipoArchivo = "@APLNC";
                    sNumUnico = "NCGENERADA";
                    tipo_relacion = "99";
                }

                // Data1 is a JSON object. Ubicaciones is a comma-separated list of location ids,
                // FechaInicial and FechaFinal bound the processes to group, FechaFactura may be
                // blank, and UUID is optional.
                if (oProcesosEA.Data1.Trim() != string.Empty)
                {
                    we7Trace.GetInstance.escribir(0, "GenerarFEAgrupado", "jData1" + oProcesosEA.Data1);
                    jData1 = JObject.Parse(oProcesosEA.Data1);
                    // The split does not trim. "12,15" yields "12" and "15", while "12, 15" yields
                    // " 15", which does not equal an id written without the space.
                    asArrayIdkatios = jData1["Ubicaciones"].ToString().Split(',');
                    sFechaInicial = jData1["FechaInicial"].ToString();
                    sFechaFinal = jData1["FechaFinal"].ToString();

                    // The FechaFactura key must be present even when blank. A missing key makes
                    // the indexer return null and ToString throw, which ends the run with 20001. A
                    // blank value leaves sFechaFactura null, and GenerarDocElectronico receives
                    // that null.
                    if (jData1["FechaFactura"].ToString().Trim() != string.Empty)
                    {
                        sFechaFactura = jData1["FechaFactura"].ToString();
                    }

                    // The related UUID is forwarded to GenerarDocElectronico only when the key
                    // exists; otherwise null is passed.
                    if (jData1["UUID"] != null)
                    {
                        uuidRelacionado = jData1["UUID"].ToString();
                    }
                }

                RNM3 oRNM3 = new RNM3(gsIdkatios, gsTdocActivo, gsNdocActivo);
                RNM3Maestro oRNM3Maestro = new RNM3Maestro(gsIdkatios);

                List<M3Ubicacion> lM3Ubicaciones = new List<M3Ubicacion>();
                M3Procesos oM3ProcesosAgrupado = new M3Procesos();

                // Fills sCadenaTrxs with the comma-separated ids of the transaction types whose
                // flag matches sTipoArchivo. A nonzero ERROR stops the whole run before any
                // transaction is opened.
                xResp = GetListaTrxAPLFacturaE(ref oRNM3, ref sCadenaTrxs, sTipoArchivo);
                we7Trace.GetInstance.escribir(0, "GenerarFEAgrupado", "GetListaTrxAPLFacturaE" + xResp.OuterXml);
                if (xResp.DocumentElement.SelectSingleNode("ERROR") != null && xResp.DocumentElement.SelectSingleNode("ERROR").InnerText != "0")
                    return xResp;

                // Loads every location configured for FE; the requested ids are then picked from
                // this list.
                lM3Ubicaciones = oRNM3Maestro.M3_GetAllUbicacionesByFEObject();
                if (lM3Ubicaciones == null)
                {
                    xResp = new XmlDocument();
                    xResp.LoadXml("<RESPUESTA><ERROR>20003</ERROR><DESCRIPCION>NO DEVUELVE NINGUNA UBICACION EN M3_GetAllUbicacionesByFEObject</DESCRIPCION></RESPUESTA>");
                }

                XmlDocument facturaE = new XmlDocument();
                // Each FACTURAE child of this result carries a CODFE product code, and the inner
                // loop below runs one grouping per code.
                facturaE = getEjecucionFE();

                // Keeps only the requested locations, in the order they were requested.
                lM3Ubicaciones = getUbicacionesXProcesar(lM3Ubicaciones, asArrayIdkatios);

                // The attempts are every location paired with every product code: two locations
                // and three codes give six independent attempts. Each one is committed or rolled
                // back on its own, so a later failure never undoes an earlier success.
                foreach (M3Ubicacion oM3Ubicacion in lM3Ubicaciones)
                {
                    foreach (XmlNode oUbicacion in facturaE.DocumentElement.SelectNodes("FACTURAE"))
                    {
                        // Reloads the location with its FE series by numeric id, so the id text
                        // must parse as a double.
                        M3Ubicacion oEncontrado = oRNM3Maestro.M3_GetUbicacionByFEObject(Double.Parse(oM3Ubicacion.IDUbicacion));
                        string sCodigoProductoFE = oUbicacion.SelectSingleNode("CODFE").InnerText;
                        we7Trace.GetInstance.escribir(0, "GenerarFEAgrupado", "Ubicacion:" + oEncontrado.IDUbicacion);
                        we7Trace.GetInstance.escribir(0, "GenerarFEAgrupado", "CODFE:" + sCodigoProductoFE);
                        oSQL = new GSQL(gsConexion);
                        // A new connection and transaction for each attempt. Every branch below
                        // that does not throw ends in exactly one commit or rollback, followed by
                        // closeConnection.
                        oCmdEjecutar = oSQL.crearTransaccion(ref lError, ref sError);

                        xDocFEIdXEmpresaConfig = new XmlDocument();
                        // The XML configuration comes from the series with TRX I, even for credit
                        // notes. A location without such a series throws, which aborts the whole
                        // run with 20001.
                        xDocFEIdXEmpresaConfig.LoadXml(oEncontrado.FESeries.Find(x => x.TRX == "I").FEIdXEmpresa.XMLConfig.Trim());
                        we7Trace.GetInstance.escribir(0, "GenerarFEAgrupado", "xDocFEIdXEmpresaConfig: " + xDocFEIdXEmpresaConfig.OuterXml);
                        // Reset because AgruparM3ProcesosSinFacturaE appends journal ids to it by
                        // reference. Without the reset, each attempt would carry the previous
                        // attempt's ids.
                        sIdDiarioActivo = string.Empty;

                        XmlDocument xValidacion = new XmlDocument();
                        xValidacion.LoadXml("<Validacion></Validacion>");


                        // Replaces oM3ProcesosAgrupado with the merged process. When nothing is
                        // pending for this location and code, it sets it to null and still answers
                        // ERROR 0. sIdDiarioActivo receives the grouped journal ids.
                        xResp = AgruparM3ProcesosSinFacturaE(sCadenaTrxs, oEncontrado.IDUbicacion, ref oM3ProcesosAgrupado,
                            ref sIdDiarioActivo, sNumUnico, sFechaInicial, sFechaFinal, ref xValidacion, sCodigoProductoFE);

                        we7Trace.GetInstance.escribir(0, "GenerarFEAgrupado", "AgruparM3ProcesosSinFacturaE Termino");

                        if (xResp.DocumentElement.SelectSingleNode("ERROR") != null && xResp.DocumentElement.SelectSingleNode("ERROR").InnerText != "0")
                        {
                            we7Trace.GetInstance.escribir(0, "GenerarFEAgrupado", "Error : AgruparM3ProcesosSinFacturaE" + xResp.OuterXml);
                            oCmdEjecutar.Transaction.Rollback();
                            oSQL.closeConnection();
                            // No grouped process exists yet, so the error is recorded under the
                            // fixed id M000000.
                            RegistrarErroresProceso(xResp, ref xDocRegistroErrores, "M000000", oEncontrado.IDUbicacion);
                        }
                        else if (oM3ProcesosAgrupado != null)
                        {
                            we7Trace.GetInstance.escribir(0, "GenerarFEAgrupado", "entro : oM3ProcesosAgrupado");
                            // Rounds item subtotals and promotions in place, and checks the
                            // recomputed net value against the summed one. A mismatch above 2
                            // returns ERROR 12.
                            xResp = RecalculoProcesoAgrupado(ref oM3ProcesosAgrupado);

                            if (xResp.SelectSingleNode("/RESPUESTA/ERROR").InnerText != "0")
                            {
                                // The recalculated grouped process is serialized and saved under
                                // the process id and location, so the differences can be inspected
                                // after the rollback.
                                xValidacion = oM3ProcesosAgrupado.serializar(oM3ProcesosAgrupado);
                                we7Trace.GetInstance.escribir(0, "GenerarFEAgrupado", "error : RecalculoProcesoAgrupado" + xResp.OuterXml);
                                guardarArchivoValidacion(oProcesosEA, xValidacion, oEncontrado);
                                oCmdEjecutar.Transaction.Rollback();
                                oSQL.closeConnection();
                                RegistrarErroresProceso(xResp, ref xDocRegistroErrores, oM3ProcesosAgrupado.IdM3, oEncontrado.IDUbicacion);
                            }
                            else
                            {
                                // Persists the grouped process through this attempt's command, so
                                // the same rollback as the later steps undoes it.
                                xResp = oRNM3.RegistroEventoM3(oM3ProcesosAgrupado, oCmdEjecutar, false);
                                if (xResp.SelectSingleNode("/RESPUESTA/ERROR").InnerText != "0")
                                {
                                    we7Trace.GetInstance.escribir(0, "GenerarFEAgrupado", "error : RegistroEventoM3" + xResp.OuterXml);
                                    oCmdEjecutar.Transaction.Rollback();
                                    oSQL.closeConnection();
                                    RegistrarErroresProceso(xResp, ref xDocRegistroErrores, oM3ProcesosAgrupado.IdM3, oEncontrado.IDUbicacion);
                                }
                                else if (
                                    xResp.DocumentElement.SelectSingleNode("ERROR").InnerText.Trim().Equals("0"))
                                {
                                    // Invoices use UsoCFDI from the company configuration; for
                                    // credit notes UsoCFDINC replaces it when that node exists.
                                    // ReceptorRfc and ReceptorNombre, read just below, must exist
                                    // or the run aborts with 20001.
                                    string usoCFDI = xDocFEIdXEmpresaConfig.DocumentElement.SelectSingleNode("FACTURAMX/UsoCFDI").InnerText.Trim();
                                    if (sTipoComprobante == "E" && xDocFEIdXEmpresaConfig.DocumentElement.SelectSingleNode("FACTURAMX/UsoCFDINC") != null)
                                    {
                                        usoCFDI = xDocFEIdXEmpresaConfig.DocumentElement.SelectSingleNode("FACTURAMX/UsoCFDINC").InnerText.Trim();
                                    }

                                    XmlDocument xInfoReceptor = new XmlDocument();
                                    xInfoReceptor = get_XML_info_receptor(
                                        xDocFEIdXEmpresaConfig.DocumentElement.SelectSingleNode("FACTURAMX/ReceptorRfc").InnerText.Trim(),
                                        xDocFEIdXEmpresaConfig.DocumentElement.SelectSingleNode("FACTURAMX/ReceptorNombre").InnerText.Trim(),
                                        usoCFDI);

                                    // Global generation: sIdDiarioActivo is passed as the fixed
                                    // journal list, so every grouped journal also receives the FE
                                    // additional fields and the FEGENERADA mark with the new UUID.
                                    // FechaFactura and the related UUID come from Data1, and the
                                    // relation type comes from the comprobante type.
                                    xResp = GenerarDocElectronico(oM3ProcesosAgrupado, oEncontrado,
                                            sTipoComprobante, xInfoReceptor,
                                            ref oRNM3, ref oRNM3Maestro, ref oCmdEjecutar, ref oSQL, "GENFE", uuidRelacionado, true, sFechaFactura, "", tipo_relacion, sIdDiarioActivo);

                                    if (xResp.SelectSingleNode("/RESPUESTA/ERROR").InnerText != "0")
                                    {
                                        // The failed response is saved under
                                        // pathBase\Docs\<id>\FacturaElectronica\Generacion\<IdM3>\
                                        // so that it survives the rollback. The folder is created
                                        // when it is absent.
                                        string pathSaveCancelacion = ConfigurationManager.AppSettings["pathBase"] +
                                        "\\Docs\\" + gsIdkatios + @"\FacturaElectronica\Generacion\" + oM3ProcesosAgrupado.IdM3.Trim() + @"\";

                                        if (!System.IO.Directory.Exists(pathSaveCancelacion)) System.IO.Directory.CreateDirectory(pathSaveCancelacion);

                                        xResp.Save(pathSaveCancelacion + "RespFuncion-GenerarDocElectronico.xml");

                                        we7Trace.GetInstance.escribir(0, "GenerarFEAgrupado", "error : GenerarDocElectronico" + xResp.OuterXml);
                                        oCmdEjecutar.Transaction.Rollback();
                                        oSQL.closeConnection();
                                        RegistrarErroresProceso(xResp, ref xDocRegistroErrores, oM3ProcesosAgrupado.IdM3, oEncontrado.IDUbicacion);
                                    }
                                    else
                                    {
                                        // On success GenerarDocElectronico returns the stamped
                                        // UUID. It is written to every grouped journal together
                                        // with sNumUnico, and the folio argument is null here.
                                        string sUUIdentificador = xResp.DocumentElement.SelectSingleNode("UUID").InnerText.Trim();
                                        xResp = oRNM3Maestro.M3_UPDATEFEGENERADA(sIdDiarioActivo, oCmdEjecutar, oSQL, sUUIdentificador, sNumUnico, null);

                                        if (xResp.DocumentElement.SelectSingleNode("ERROR") != null && xResp.DocumentElement.SelectSingleNode("ERROR").InnerText != "0")
                                        {
                                            we7Trace.GetInstance.escribir(0, "GenerarFEAgrupado", "error : M3_UPDATEFEGENERADA" + xResp.OuterXml);
                                            oCmdEjecutar.Transaction.Rollback();
                                            oSQL.closeConnection();
                                            RegistrarErroresProceso(xResp, ref xDocRegistroErrores, oM3ProcesosAgrupado.IdM3, oEncontrado.IDUbicacion);
                                        }
                                        else
                                        {
                                            // Only attempts that commit are listed. This list
                                            // becomes LISTAIDM3 in the response and the Archivo
                                            // field of the process row.
                                            lsListaGrupos.Add(oM3ProcesosAgrupado.IdM3);
                                            oCmdEjecutar.Transaction.Commit();
                                            oSQL.closeConnection();
                                        }
                                    }
                                }
                            }

                        }
                        else
                        {
                            oCmdEjecutar.Transaction.Rollback();
                            oSQL.closeConnection();
                        }
                    }
                }

                // The aggregated error document exists only if some attempt failed. If other
                // attempts succeeded, ERROR changes from 30000 to 1 and LISTAIDM3 is added.
                // Example: three attempts with one failure give ERROR 1, the failure detail, and
                // two IdM3 values.
                if (xDocRegistroErrores.DocumentElement != null)
                {
                    if (lsListaGrupos.Count > 0)
                    {
                        XmlNode xNode = xDocRegistroErrores.DocumentElement.AppendChild(xDocRegistroErrores.CreateElement("LISTAIDM3"));
                        xNode.InnerText = String.Join(",", lsListaGrupos.ToArray());
                        xDocRegistroErrores.DocumentElement.SelectSingleNode("ERROR").InnerText = "1";
                    }

                    xResp = xDocRegistroErrores;
                }
                else
                    xResp.LoadXml("<RESPUESTA><ERROR>0</ERROR><DESCRIPCION>OK</DESCRIPCION>" +
                                  "<LISTAIDM3>" + String.Join(",", lsListaGrupos.ToArray()) + "</LISTAIDM3>" +
                                  "</RESPUESTA>");
            }
            catch (Exception ex)
            {
                // Any exception replaces the response with 20001, and the IdM3 values already
                // committed are then not reported.
                we7Trace.GetInstance.escribir(0, "GenerarFEAgrupado", "error : Catch: " + ex.Message);
                we7Trace.GetInstance.escribir(0, "GenerarFEAgrupado", "error : InnerException: " + ex.InnerException);
                xResp = new XmlDocument();
                xResp.LoadXml("<RESPUESTA><ERROR>20001</ERROR><DESCRIPCION>ERROR NO CONTROLADO EN GenerarFEAgrupado - " + ex.Message + "</DESCRIPCION></RESPUESTA>");
            }

            return xResp;

        }

        /// <summary>
        /// Writes the validation snapshot to
        /// pathBase\Docs\&lt;id&gt;\FacturaElectronica\Validacion\&lt;IdProceso&gt;\ValidacionAgrupada-&lt;location&gt;.xml
        /// and returns that path. CreateDirectory does nothing when the folder exists, and a second
        /// call for the same process and location overwrites the file.
        /// </summary>
        public string guardarArchivoValidacion(ProcesosEA oProcesosEA, XmlDocument xValidacion, M3Ubicacion oM3Ubicacion)
        {
            string sarchivo = ConfigurationManager.AppSettings["pathBase"] + "\\Docs\\" + gsIdkatios + "\\FacturaElectronica\\Validacion\\" + oProcesosEA.IdProceso + "\\";
            System.IO.Directory.CreateDirectory(sarchivo);
            sarchivo = sarchivo + "ValidacionAgrupada-" + oM3Ubicacion.IDUbicacion + ".xml";

            xValidacion.Save(sarchivo);
            return sarchivo;
        }

        /// <summary>
        /// Recalcula el subtotal, las promociones y los impuestos del proceso agrupado
        /// y valida que el valor neto resultante coincida con el del proceso.
        /// </summary>
        /// <param name="oM3ProcesosAgrupado"></param>
        /// <returns></returns>
        public XmlDocument RecalculoProcesoAgrupado(ref M3Procesos oM3ProcesosAgrupado)
        {
            XmlDocument xResp = new XmlDocument();
            FacturaEMX oFact = new FacturaEMX(gsIdkatios);

            // Number of decimals used when rounding subtotals and promotions.
            int boundary = 2;
            double newSubTotal;
            double cantidad;
            double newTotalPromo;
            double SubTotal = 0;
            double totalPromo = 0;
            double totalImpuestos = 0;

            try
            {
                // Works on the items that FacturaEMX.filtrarListaM3Enc returns. SUBTOTAL and
                // TOTALPROMO are rounded and written back into those items, so the caller sees the
                // rounded values.
                foreach (M3PEncItems M3Enc in oFact.filtrarListaM3Enc(oM3ProcesosAgrupado.M3ENC))
                {
                    // Items whose CANTIDAD is not positive are skipped. CANTIDAD is parsed with
                    // the invariant culture, so "2.5" reads as two and a half on any server; an
                    // item without CANTIDAD throws and ends in 20001.
                    if (decimal.Parse(M3Enc.DetalleItems.Find(t => t.NombreConcepto == "CANTIDAD").Valor, CultureInfo.InvariantCulture) > 0)
                    {
                        cantidad = double.Parse(M3Enc.DetalleItems.Find(t => t.NombreConcepto == "CANTIDAD").Valor.ToString(CultureInfo.InvariantCulture), CultureInfo.InvariantCulture);
                        // Subtotal rounded to two decimals: 99.996 becomes 100 and 10.004 becomes
                        // 10.
                        newSubTotal = Math.Round(double.Parse(M3Enc.DetalleItems.Find(t => t.NombreConcepto == "SUBTOTAL").Valor, CultureInfo.InvariantCulture), boundary);
                        M3Enc.DetalleItems.Find(t => t.NombreConcepto == "SUBTOTAL").Valor = newSubTotal.ToString(CultureInfo.InvariantCulture);

                        newTotalPromo = Math.Round(oFact.GetDtoPrd(M3Enc), boundary);
                        M3Enc.DetalleItems.Find(t => t.NombreConcepto == "TOTALPROMO").Valor = newTotalPromo.ToString(CultureInfo.InvariantCulture);

                        SubTotal += newSubTotal;
                        totalPromo += newTotalPromo;

                        foreach (var impuesto in M3Enc.M3PImpuestos)
                        {
                            // Taxes are summed unrounded from each counted item's tax list.
                            totalImpuestos = totalImpuestos + impuesto.Valor;
                        }
                    }
                }
                // Valor takes the rounded subtotal even when the check below fails.
                oM3ProcesosAgrupado.Valor = SubTotal;
                var valorNeto = SubTotal - totalPromo + totalImpuestos;
                // The tolerance is 2 currency units in absolute value. Example: a summed ValorNeto
                // of 1000 with subtotal 900, promotions 20 and taxes 121.5 gives 1001.5; the
                // difference of 1.5 is accepted and ValorNeto becomes 1001.5. Taxes of 123 would
                // give 1003, a difference of 3, and ERROR 12.
                if (Math.Abs(oM3ProcesosAgrupado.ValorNeto - valorNeto) <= 2)
                {
                    oM3ProcesosAgrupado.ValorNeto = valorNeto;

                    xResp.LoadXml("<RESPUESTA><ERROR>0</ERROR><DESCRIPCION></DESCRIPCION></RESPUESTA>");
                }
                else
                {
                    xResp.LoadXml("<RESPUESTA><ERROR>12</ERROR><DESCRIPCION>Se encontraron diferencias</DESCRIPCION></RESPUESTA>");
                }
            }
            catch
            {
                // Any parse or lookup failure becomes 20001, without the exception text.
                xResp = new XmlDocument();
                xResp.LoadXml("<RESPUESTA><ERROR>20001</ERROR><DESCRIPCION>ERROR NO CONTROLADO EN RecalculoProcesoAgrupado</DESCRIPCION></RESPUESTA>");
            }

            return xResp;
        }

        /// <summary>
        /// Builds the ADICIONALES receptor document, holding RFC, name and CFDI use, that the
        /// generators receive. Values are inserted as text without escaping, so they must not
        /// contain XML markup characters; an ampersand in the name makes LoadXml throw.
        /// </summary>
        public XmlDocument get_XML_info_receptor(string sRFC, string sNombre, string sCFDI)
        {
            XmlDocument cXML_info_receptor = new XmlDocument();

            string sXML_info_receptor = "<ADICIONALES> " +
                "<RECEPTORRFC>" + sRFC + "</RECEPTORRFC>" +
                "<RECEPTORNOMBRE>" + sNombre + "</RECEPTORNOMBRE>" +
                "<RECEPTORUSOCFDI>" + sCFDI + "</RECEPTORUSOCFDI>" +
                "</ADICIONALES>";

            cXML_info_receptor.LoadXml(sXML_info_receptor);
            return cXML_info_receptor;
        }

        /// <summary>
        /// Regenerates the PDF of an already stamped document from the JSON kept in pathFiles. The
        /// JSON found is rendered with report GENFE into FETimbrado-&lt;IdM3&gt;.pdf in that same
        /// folder. Returns the renderer's response, 100 when the folder or the JSON is missing, or
        /// 999 with the exception message.
        /// </summary>
        public XmlDocument regenerar_FE_pdf(string sIdM3, string pathFiles)
        {
            XmlDocument xResp = new XmlDocument();
            DirectoryInfo dir;

            RNStimulsoft oRNStimulsoft = new RNStimulsoft(gsIdkatios);
            string sFilePath = pathFiles + @"/FETimbrado-" + sIdM3 + ".pdf";
            string jsonToReport;
            // Starts true and is cleared only when a JSON file is found, so true at the check
            // below means no data.
            bool encontroJson = true;

            try
            {
                if (System.IO.Directory.Exists(pathFiles))
                {
                    dir = new DirectoryInfo(pathFiles);
                    // When several JSON files exist, only the first one returned is used. GetFiles
                    // gives no ordering guarantee, so which file that is depends on the file
                    // system.
                    FileInfo[] archivos = dir.GetFiles("*.json");
                    if (archivos.Length != 0)
                    {
                        encontroJson = false;
                        jsonToReport = System.IO.File.ReadAllText(archivos[0].FullName);
                        xResp = oRNStimulsoft.generate_html_from_report("GENFE", jsonToReport, sFilePath);
                    }
                }

                if (encontroJson)
                {
                    xResp = new XmlDocument();
                    xResp.LoadXml("<RESPUESTA><ERROR>100</ERROR><DESCRIPCION>No se encontró información</DESCRIPCION></RESPUESTA>");
                }
            }
            catch (Exception ex)
            {
                xResp = new XmlDocument();
                xResp.LoadXml("<RESPUESTA><ERROR>999</ERROR><DESCRIPCION>" + ex.Message + "</DESCRIPCION></RESPUESTA>");
            }

            return xResp;
        }

        /// <summary>
        /// Creates the cancellation journal transaction for idDiario and clears that journal's FE
        /// mark. Returns 1000 when the journal transaction fails, and 9999 with the message on
        /// exceptions.
        /// </summary>
        public XmlDocument cancelar_FE(ProcesosEA oProcesosEA, String idDiario)
        {
            // Uses the document type and number stored on the process row rather than the ones
            // given to this instance.
            RNM3 oRNM3 = new RNM3(gsIdkatios, oProcesosEA.TDoc, oProcesosEA.NDoc);
            long lError = 0;
            string sError = "";
            XmlDocument xResp = new XmlDocument();
            GSQL oSQL = new GSQL(gsConexion);
            SqlCommand oCmdEjecutar = oSQL.crearTransaccion(ref lError, ref sError);

            try
            {

                // The journal transaction is created on oCmdEjecutar, but desmarcarFEGenerada uses
                // its own command. oCmdEjecutar is committed only when both steps succeed.
                if (oRNM3.GenerarTrxDiarioCancelacionFE(idDiario, oCmdEjecutar, ref xResp))
                {
                    //desmarcar FEGENERADA
                    xResp = desmarcarFEGenerada(idDiario);
                }
                else
                {
                    xResp = new XmlDocument();
                    xResp.LoadXml("<RESPUESTA><ERROR>1000</ERROR><DESCRIPCION>Error al crear transacción del diario</DESCRIPCION></RESPUESTA>");
                }

                // xResp here is either the result of desmarcarFEGenerada or the 1000 error. Its
                // RESPUESTA/ERROR decides between commit and rollback.
                if (xResp.SelectSingleNode("RESPUESTA/ERROR") != null && xResp.SelectSingleNode("RESPUESTA/ERROR").InnerText == "0")
                    oCmdEjecutar.Transaction.Commit();
                else
                    oCmdEjecutar.Transaction.Rollback();

            }
            catch (Exception ex)
            {
                // After a commit or rollback a SqlTransaction's Connection is null. This check
                // avoids rolling back a transaction that had already completed before the
                // exception.
                if (oCmdEjecutar != null && oCmdEjecutar.Transaction != null && oCmdEjecutar.Transaction.Connection != null)
                    oCmdEjecutar.Transaction.Rollback();

                xResp = new XmlDocument();
                xResp.LoadXml("<RESPUESTA><ERROR>9999</ERROR><DESCRIPCION>" + ex.Message + "</DESCRIPCION></RESPUESTA>");
            }
            // Closed on every path, after the commit or rollback.
            oSQL.closeConnection();
            return xResp;
        }

        /// <summary>
        /// Cancels one or more stamped documents. It reads MOTIVO, FOLIOSUSTITUCION, PETICION and
        /// UBICACION from jParams. For each comma-separated entry in PETICION it builds and signs a
        /// cancellation XML, saves it and sends it; on acceptance it clears the document's mark and
        /// moves its folders aside. sOpcion says whether the entries are folios or UUIDs. Only the
        /// last entry's result is returned, or 3 with the message if anything throws.
        /// </summary>
        public XmlDocument cancelarFE(JObject jParams, string sOpcion)
        {
            we7Trace.GetInstance.escribir(0, "CancelarFE", "Entro");
            XmlDocument xRespCantTest = new XmlDocument();

            try
            {
                RNM3Maestro oRNM3Maestro = new RNM3Maestro(gsIdkatios);

                DateTime today = DateTime.Now;
                // The file name is computed once per call, from the local time to the second.
                string sSaveName = "XML-Cancelar-" + today.ToString("yyyyMMdd HHmmss") + ".xml";
                string sMotivo = jParams["MOTIVO"].ToString();
                string sFolioSustitucion = jParams["FOLIOSUSTITUCION"].ToString();
                string peticion = jParams["PETICION"].ToString();

                M3Ubicacion oM3Ubicacion = oRNM3Maestro.M3_GetUbicacionByFEObject(Double.Parse(jParams["UBICACION"].ToString()));
                we7Trace.GetInstance.escribir(1, "CancelarFE", "Consegui ubicacion: " + oM3Ubicacion.IDUbicacion);

                XmlDocument xDocFEIdXEmpresaConfig = new XmlDocument();
                xDocFEIdXEmpresaConfig.LoadXml(oM3Ubicacion.FESeries.Find(x => x.TRX == "I").FEIdXEmpresa.XMLConfig.Trim());
                string RFC = oM3Ubicacion.FESeries.Find(x => x.TRX == "I").IdEmpresa.Trim();

                // Example: "A,B" produces two separate requests, each holding a single UUID or
                // folio.
                String[] uuids = peticion.Split(new Char[] { ',' });

                we7Trace.GetInstance.escribir(0, "CancelarFE", "Entro crear xml cancelacion");

                foreach (String folio in uuids)
                {
                    XmlDocument xCancelacion = createXMLparaCancelar(xDocFEIdXEmpresaConfig, today, RFC, sOpcion, folio, sMotivo, sFolioSustitucion);

                    if (xCancelacion != null)
                    {
                        // The cancellations folder is PathArchivoFilesFE with Generacion/{idm3}
                        // replaced by Cancelaciones and {idkatios} by the identifier. It is
                        // created before saving because XmlDocument.Save does not create missing
                        // folders.
                        if (!System.IO.Directory.Exists(ConfigurationManager.AppSettings["PathArchivoFilesFE"]
                        .Replace(@"Generacion/{idm3}", "Cancelaciones").Replace("{idkatios}", gsIdkatios)))
                        {
                            System.IO.Directory.CreateDirectory(ConfigurationManager.AppSettings["PathArchivoFilesFE"].Replace(@"Generacion/{idm3}", "Cancelaciones")
                                .Replace("{idkatios}", gsIdkatios));
                        }

                        xCancelacion.Save(ConfigurationManager.AppSettings["PathArchivoFilesFE"]
                        .Replace(@"Generacion/{idm3}", "Cancelaciones").Replace("{idkatios}", gsIdkatios) + @"/" + sSaveName);
                        we7Trace.GetInstance.escribir(0, "CancelarFE", "guardo xml cancelacion en path");

                        // cancelarFEsAlSAT also saves the reply in this same folder, which exists
                        // by now.
                        xRespCantTest = cancelarFEsAlSAT(xDocFEIdXEmpresaConfig, xCancelacion, today, sSaveName);
                        if (xRespCantTest.SelectSingleNode("RESPUESTA/ERROR").InnerText == "0")
                        {
                            // Only the current folio is passed to the unmarking procedure after
                            // each accepted request.
                            xRespCantTest = desmarcarFEGeneradaV2(folio);
                            we7Trace.GetInstance.escribir(0, "CancelarFE", "desmarque");
                            if (xRespCantTest.SelectSingleNode("RESPUESTA/ERROR").InnerText == "0")
                            {
                                // The DESCRIPCION of desmarcarFEGeneradaV2 carries the text the
                                // procedure returned. It is read here as a comma-separated list of
                                // IdM3 whose folders are then renamed.
                                moveOldArchivos(xRespCantTest.SelectSingleNode("RESPUESTA/DESCRIPCION").InnerText);
                            }
                        }
                    }
                    else
                    {
                        we7Trace.GetInstance.escribir(0, "CancelarFE", "ERROR: xml mal generado");
                        xRespCantTest.LoadXml("<RESPUESTA><ERROR>2</ERROR><DESCRIPCION>xCancelacion mal generado</DESCRIPCION></RESPUESTA>");
                    }
                }
            }
            catch (Exception ex)
            {
                // Any exception, including a missing jParams key, replaces the result with error
                // 3.
                xRespCantTest.LoadXml("<RESPUESTA><ERROR>3</ERROR><DESCRIPCION>" + ex.Message + "</DESCRIPCION></RESPUESTA>");
                we7Trace.GetInstance.escribir(0, "CancelarFE", ex.Message);
            }

            return xRespCantTest;
        }

        /// <summary>
        /// Moves aside the generation folders of each IdM3 in a comma-separated list. For an id
        /// starting with M3A, the folder of the process named by its IdProceso dynamic value is
        /// moved too. Every id's own folder is moved in all cases.
        /// </summary>
        public void moveOldArchivos(string IDM3s)
        {
            we7Trace.GetInstance.escribir(0, "CancelarFE", "entraron: " + IDM3s);

            string[] ids = IDM3s.Split(new char[] { ',' });

            if (ids.Length > 0)
            {
                foreach (string idm3 in ids)
                {
                    if (idm3.StartsWith("M3A"))
                    {
                        //buscar procesos en dinamicas
                        string IdProceso = buscarIdProceso(idm3);
                        if (IdProceso != null && IdProceso != "")
                        {
                            validarExistencia(IdProceso);
                        }
                    }
                    //id individuales
                    validarExistencia(idm3);
                }
            }
        }

        /// <summary>
        /// Returns the Valor of the IdProceso dynamic for one IdM3, or null on a query error or
        /// when no row exists. FOR XML AUTO names each row element after the alias M3PD, with Valor
        /// as an attribute, and the result is read under a RESPUESTA root; only the first row is
        /// used.
        /// </summary>
        public string buscarIdProceso(string idm3)
        {
            var oSQL = new GSQL(gsConexion);
            long lError = 0;
            string sError = string.Empty;

            string sResp;

            XmlDocument xResp = new XmlDocument();

            var lCmd = oSQL.crearComando(ref lError, ref sError);
            var par = new SqlParameter();

            lCmd.CommandType = CommandType.Text;
            // NOLOCK reads without taking shared locks, so uncommitted rows can be returned.
            lCmd.CommandText = @" SELECT Valor FROM M3PDinamicas M3PD WITH(NOLOCK) WHERE idkatios = @IDKATIOS
                       AND IdM3 = @IDM3
                       AND Nombre = 'IdProceso' FOR XML AUTO,TYPE";
            par = lCmd.Parameters.Add("@IDKATIOS", SqlDbType.VarChar); par.Value = gsIdkatios;
            par = lCmd.Parameters.Add("@IDM3", SqlDbType.VarChar); par.Value = idm3;

            xResp = oSQL.sql_SeleccionRegistrosXMLExplicit(lCmd, ref lError, ref sError, false, false);

            oSQL.closeConnection();

            if (lError != 0) return null;

            if (xResp.SelectSingleNode("RESPUESTA/M3PD") != null)
            {
                sResp = xResp.SelectSingleNode("RESPUESTA/M3PD").Attributes["Valor"].Value;
                return sResp;
            }
            return null;
        }

        /// <summary>
        /// Renames the generation folder of idm3, built from PathArchivoFE, by appending
        /// -yyyyMMddTHHmm, which frees the original path while the old files stay on disk. Any IO
        /// error is only logged; one example is a target left by an earlier move in the same
        /// minute.
        /// </summary>
        public void validarExistencia(string idm3)
        {
            try
            {
                string originalFolder = ConfigurationManager.AppSettings["PathArchivoFE"].Replace("{idm3}", idm3).Replace("{idkatios}", gsIdkatios);
                if (Directory.Exists(originalFolder))
                {
                    string forMoveFolder = originalFolder + DateTime.Now.ToString("-yyyyMMddTHHmm");
                    Directory.Move(originalFolder, forMoveFolder);
                    if (Directory.Exists(forMoveFolder))
                    {
                        we7Trace.GetInstance.escribir(0, "CancelarFE", "movi: " + idm3 + " a " + forMoveFolder);
                    }
                    else
                    {
                        we7Trace.GetInstance.escribir(0, "CancelarFE", "NO movi: " + idm3 + " a " + forMoveFolder);
                    }
                }
                else
                {
                    we7Trace.GetInstance.escribir(0, "CancelarFE", "No modifique: " + idm3);
                }
            }
            catch (Exception e)
            {
                we7Trace.GetInstance.escribir(0, "CancelarFE", "validarExistencia catch: " + e.Message);
            }
        }

        /// <summary>
        /// Builds the cancellation document. It contains an XML declaration, a Cancelacion root
        /// with namespace, Fecha and RfcEmisor attributes, the folios, and last a Signature over
        /// everything before it. With sOpcion FOLIO the folios come from getUUIDfromFolio. With
        /// UUID, one Folio element per comma-separated entry carries UUID, Motivo and, when given,
        /// FolioSustitucion. Any other sOpcion leaves xFolios empty, and the loop below throws.
        /// </summary>
        public XmlDocument createXMLparaCancelar(XmlDocument xDocFEIdXEmpresaConfig, DateTime today, string sRFC, string sOpcion, string sPeticion, string sMotivo, string sFolioSustitucion = "")
        {
            XmlDocument xCancelacion = new XmlDocument();

            // XML declaration  
            XmlNode docNode = xCancelacion.CreateXmlDeclaration("1.0", "UTF-8", null);
            xCancelacion.AppendChild(docNode);

            // Cancelacion
            XmlNode nCancelacion = xCancelacion.CreateElement("Cancelacion");

            XmlAttribute xmlns = xCancelacion.CreateAttribute("xmlns");
            xmlns.Value = "http://cancelacfd.sat.gob.mx";
            nCancelacion.Attributes.Append(xmlns);

            XmlAttribute fecha = xCancelacion.CreateAttribute("Fecha");
            // Local time without an offset, to the second.
            fecha.Value = today.ToString("yyyy-MM-ddTHH:mm:ss");
            nCancelacion.Attributes.Append(fecha);

            XmlAttribute rfcEmisor = xCancelacion.CreateAttribute("RfcEmisor");
            rfcEmisor.Value = sRFC;
            nCancelacion.Attributes.Append(rfcEmisor);

            XmlAttribute xmlns_xsi = xCancelacion.CreateAttribute("xmlns:xsi");
            xmlns_xsi.Value = "http://www.w3.org/2001/XMLSchema-instance";
            nCancelacion.Attributes.Append(xmlns_xsi);

            XmlAttribute xmlns_xsd = xCancelacion.CreateAttribute("xmlns:xsd");
            xmlns_xsd.Value = "http://www.w3.org/2001/XMLSchema";
            nCancelacion.Attributes.Append(xmlns_xsd);

            xCancelacion.AppendChild(nCancelacion);

            //Folios/Folio
            XmlDocument xFolios = new XmlDocument();
            if (sOpcion == "FOLIO")
            {
                xFolios = getUUIDfromFolio(sPeticion);
            }
            else if (sOpcion == "UUID")
            {
                XmlNode RESPUESTA = xFolios.CreateElement("RESPUESTA");
                XmlElement Folios = xFolios.CreateElement("Folios");

                foreach (string uuid in sPeticion.Split(new Char[] { ',' }))
                {
                    XmlElement Folio = xFolios.CreateElement("Folio");
                    Folio.SetAttribute("UUID", uuid);
                    Folio.SetAttribute("Motivo", sMotivo);

                    if (sFolioSustitucion != null && !sFolioSustitucion.Equals(""))
                    {
                        Folio.SetAttribute("FolioSustitucion", sFolioSustitucion);
                    }
                    Folios.AppendChild(Folio);
                }

                RESPUESTA.AppendChild(Folios);
                xFolios.AppendChild(RESPUESTA);
            }

            // Every child of the RESPUESTA element, such as Folios, is imported, because nodes
            // from another XmlDocument cannot be appended directly.
            foreach (XmlNode xNode in xFolios.SelectSingleNode("RESPUESTA"))
            {
                XmlNode xImNode = xCancelacion.ImportNode(xNode, true);
                nCancelacion.AppendChild(xImNode);
            }

            // Signing happens after the folios are in place, so the digest covers them. The
            // Signature element is appended last, and the enveloped transform keeps it out of its
            // own digest.
            XmlNode nSignature = xCancelacion.ImportNode(firmarXML(xDocFEIdXEmpresaConfig, xCancelacion), true);
            nCancelacion.AppendChild(nSignature);

            return xCancelacion;
        }

        /// <summary>
        /// Locates the PFX by replacing Generacion/{idm3} in PathArchivoFilesFE with the configured
        /// PfxName and {idkatios} with the identifier, and reads its password from PfxPass. Returns
        /// the Signature element for doc, or null when signing fails.
        /// </summary>
        public XmlElement firmarXML(XmlDocument xDocFEIdXEmpresaConfig, XmlDocument doc)
        {
            we7Trace.GetInstance.escribir(0, "CancelarFE", "Entro a firmar");

            XmlElement xSignature;
            string pfxPath = ConfigurationManager.AppSettings["PathArchivoFilesFE"].Replace(@"Generacion/{idm3}",
                xDocFEIdXEmpresaConfig.DocumentElement.SelectSingleNode("FACTURAMX/PfxName").InnerText.Trim()).Replace("{idkatios}", gsIdkatios);
            we7Trace.GetInstance.escribir(2, "CancelarFE", pfxPath);
            string pfxPassword = xDocFEIdXEmpresaConfig.DocumentElement.SelectSingleNode("FACTURAMX/PfxPass").InnerText.Trim();
            byte[] buffer = File.ReadAllBytes(pfxPath);

            xSignature = GenerateXmlSignature(doc, pfxPath, pfxPassword);

            we7Trace.GetInstance.escribir(0, "CancelarFE", "Salio firmar");

            return xSignature;
        }

        /// <summary>
        /// Signs the whole document with the certificate's RSA key, using an enveloped signature
        /// and a KeyInfo that holds the certificate plus its issuer and serial number. Errors are
        /// logged with the first stack frame's line number, which is 0 when no debug symbols are
        /// present, and null is returned.
        /// </summary>
        public XmlElement GenerateXmlSignature(XmlDocument originalXmlDocument, String sPfxPath, string pfxPassword)

        {
            we7Trace.GetInstance.escribir(0, "CancelarFE", "Entro GenerateXmlSignature");

            try
            {
                ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12;  //Se agregó Debido al error de conexión al WSTimbrado por SSL/TLS

                // MachineKeySet with PersistKeySet stores the private key in the machine key
                // store, so it is still usable under a service account that has no loaded user
                // profile. Loaded by the constructor: Mono's certificates can't Import.
                X509Certificate2 certificate = new X509Certificate2(sPfxPath, pfxPassword, X509KeyStorageFlags.MachineKeySet | X509KeyStorageFlags.PersistKeySet);

                //Entrega la Llave Privada
                RSACryptoServiceProvider rsaKey = certificate.PrivateKey as RSACryptoServiceProvider;

                SignedXml signedXml = new SignedXml(originalXmlDocument);
                // rsaKey is null when the certificate's private key is not an
                // RSACryptoServiceProvider. ComputeSignature then throws, and the method returns
                // null.
                signedXml.SigningKey = rsaKey;

                // Referencia al documento completo
                Reference reference = new Reference();
                // An empty Uri references the whole containing document.
                reference.Uri = String.Empty;

                XmlDsigEnvelopedSignatureTransform env = new XmlDsigEnvelopedSignatureTransform();
                reference.AddTransform(env);

                //Obtiene el Issuer de la Llave privada y el numero de serie de la misma
                KeyInfoX509Data keyInfoData = new KeyInfoX509Data(certificate);
                // Adds the issuer and serial pair to the X509Data that already holds the
                // certificate, so a verifier receives both.
                keyInfoData.AddIssuerSerial(certificate.Issuer, certificate.SerialNumber);

                //Entrega los datos de la llave privada
                KeyInfo keyInfo = new KeyInfo();
                keyInfo.AddClause(keyInfoData);
                signedXml.KeyInfo = keyInfo;

                signedXml.AddReference(reference);

                signedXml.ComputeSignature();
                we7Trace.GetInstance.escribir(0, "CancelarFE", "Salio GenerateXmlSignature");

                return signedXml.GetXml();
            }
            catch (Exception e)
            {
                we7Trace.GetInstance.escribir(0, "CancelarFE", "Error GenerateXmlSignature:" + e.Message);
                we7Trace.GetInstance.escribir(0, "CancelarFE ", "Linea error: " + new StackTrace(e, true).GetFrame(0).GetFileLineNumber());
            }

            return null;
        }


        /// <summary>
        /// Sends the signed cancellation using the TimbradoUsuario and TimbradoClave credentials
        /// from the company configuration, and saves the raw reply as RT&lt;name&gt; in the
        /// cancellations folder. The reply maps to ERROR 0 when the first Mensaje element is
        /// missing, equals the success text, or contains "exito". Otherwise the answer is ERROR 1
        /// with that message escaped. A reply that is not XML throws to the caller.
        /// </summary>
        public XmlDocument cancelarFEsAlSAT(XmlDocument xDocFEIdXEmpresaConfig, XmlDocument xCancelacion, DateTime today, string sSaveName)
        {
            string usuario = string.Empty;
            string password = string.Empty;
            string respuestaXML = string.Empty;
            string errorSource = string.Empty;
            XmlDocument respuesta = new XmlDocument();

            usuario = xDocFEIdXEmpresaConfig.DocumentElement.SelectSingleNode("FACTURAMX/TimbradoUsuario").InnerText.Trim();
            password = xDocFEIdXEmpresaConfig.DocumentElement.SelectSingleNode("FACTURAMX/TimbradoClave").InnerText.Trim();

            UTF8Encoding encoding = new UTF8Encoding();
            // InnerXml of a document includes its XML declaration, so the bytes sent are the
            // declaration plus the signed Cancelacion element, encoded as UTF-8 without a byte
            // order mark.
            byte[] bytes = encoding.GetBytes(xCancelacion.InnerXml);

            // The client is built with its parameterless constructor, so the endpoint and binding
            // come from the application configuration.
            TimbradoCFDServiceExternalSoapClient ws = new TimbradoCFDServiceExternalSoapClient();
            respuestaXML = ws.EnviarXmlCancelacionCFDIUsr(bytes, usuario, password);

            XmlDocument xd = new XmlDocument();
            xd.LoadXml(respuestaXML);
            // Matches Mensaje elements anywhere in the reply that share the root element's
            // namespace.
            XmlNodeList nodes = xd.GetElementsByTagName("Mensaje", xd.DocumentElement.NamespaceURI);

            xd.Save(ConfigurationManager.AppSettings["PathArchivoFilesFE"]
                    .Replace(@"Generacion/{idm3}", "Cancelaciones").Replace("{idkatios}", gsIdkatios) + @"/RT" + sSaveName);

            if (nodes.Count > 0)
            {
                errorSource = nodes[0].InnerText;
            }

            // Example: a Mensaje of "Cancelado con exito" contains "exito" and counts as success.
            // A reply with no Mensaje at all also counts as success.
            if (errorSource.Equals("El archivo se proceso con exito.") || errorSource == string.Empty || errorSource.Contains("exito"))
            {
                respuesta.LoadXml("<RESPUESTA><ERROR>0</ERROR><DESCRIPCION>OK</DESCRIPCION></RESPUESTA>");
                return respuesta;
            }

            // SecurityElement.Escape keeps characters such as < and & in the message from breaking
            // the response XML.
            respuesta.LoadXml("<RESPUESTA><ERROR>1</ERROR><DESCRIPCION>" + System.Security.SecurityElement.Escape(errorSource) + "</DESCRIPCION></RESPUESTA>");
            return respuesta;

        }

        /// <summary>
        /// Runs getUUIDfromFolio for the folio text given. createXMLparaCancelar imports every
        /// child of the RESPUESTA root of this result into the cancellation. On failure the result
        /// is replaced by ERROR and DESCRIPCION.
        /// </summary>
        public XmlDocument getUUIDfromFolio(string sFolios)
        {
            long lError = 0;
            string sError = "";

            XmlDocument xResp = new XmlDocument();


            GSQL oSQL = new GSQL(gsConexion);
            SqlCommand oCmdEjecutar = oSQL.crearComando(ref lError, ref sError);
            SqlParameter oPar = new SqlParameter();

            try
            {
                oCmdEjecutar.Parameters.Clear();
                oCmdEjecutar.CommandType = CommandType.StoredProcedure;
                oCmdEjecutar.CommandText = "getUUIDfromFolio";
                oPar = oCmdEjecutar.Parameters.Add("@IDKATIOS", SqlDbType.VarChar); oPar.Value = gsIdkatios;
                oPar = oCmdEjecutar.Parameters.Add("@FOLIOS", SqlDbType.VarChar); oPar.Value = sFolios;

                xResp = oSQL.sql_SeleccionRegistrosXMLExplicitV2(oCmdEjecutar, ref lError, ref sError, false, false);
                if (lError != 0)
                {
                    // The helper's result is overwritten, so on error the caller sees only the
                    // error number and text.
                    xResp.LoadXml("<RESPUESTA><ERROR>" + lError + "</ERROR>" +
                        "<DESCRIPCION>" + sError + "</DESCRIPCION></RESPUESTA>");
                }

            }
            catch (Exception e)
            {
                xResp.LoadXml("<RESPUESTA><ERROR>9999</ERROR>" +
                    "<DESCRIPCION>" + e.Message + "</DESCRIPCION></RESPUESTA>");
            }
            oSQL.closeConnection();
            return xResp;
        }

        /// <summary>
        /// Clears the FE mark of one journal through desmarcarFEGenerada. The procedure's rows are
        /// ignored and only the error number matters; success returns ERROR 0 with an empty
        /// description.
        /// </summary>
        public XmlDocument desmarcarFEGenerada(string idDiario)
        {
            long lError = 0;
            string sError = "";

            XmlDocument xResp = new XmlDocument();


            GSQL oSQL = new GSQL(gsConexion);
            SqlCommand oCmdEjecutar = oSQL.crearComando(ref lError, ref sError);
            SqlParameter oPar = new SqlParameter();

            try
            {
                oCmdEjecutar.Parameters.Clear();
                oCmdEjecutar.CommandType = CommandType.StoredProcedure;
                oCmdEjecutar.CommandText = "desmarcarFEGenerada";
                oPar = oCmdEjecutar.Parameters.Add("@IDKATIOS", SqlDbType.VarChar); oPar.Value = gsIdkatios;
                oPar = oCmdEjecutar.Parameters.Add("@IDDIARIO", SqlDbType.VarChar); oPar.Value = idDiario;

                oSQL.sql_SeleccionRegistrosXMLExplicit(oCmdEjecutar, ref lError, ref sError, false, false);

                if (lError == 0)
                {
                    xResp.LoadXml("<RESPUESTA><ERROR>0</ERROR>" +
                        "<DESCRIPCION></DESCRIPCION></RESPUESTA>");
                }
                else
                {
                    xResp.LoadXml("<RESPUESTA><ERROR>" + lError + "</ERROR>" +
                        "<DESCRIPCION>" + sError + "</DESCRIPCION></RESPUESTA>");
                }

            }
            catch (Exception e)
            {
                xResp.LoadXml("<RESPUESTA><ERROR>9999</ERROR>" +
                    "<DESCRIPCION>" + e.Message + "</DESCRIPCION></RESPUESTA>");
            }
            oSQL.closeConnection();
            return xResp;
        }

        /// <summary>
        /// Clears the FE mark of the document with the given UUID. On success DESCRIPCION holds the
        /// text of the procedure's result, which cancelarFE reads as the comma-separated IdM3 list
        /// to move.
        /// </summary>
        public XmlDocument desmarcarFEGeneradaV2(string uuid)
        {
            long lError = 0;
            string sError = "";

            XmlDocument xResp = new XmlDocument();


            GSQL oSQL = new GSQL(gsConexion);
            SqlCommand oCmdEjecutar = oSQL.crearComando(ref lError, ref sError);
            SqlParameter oPar = new SqlParameter();

            try
            {
                oCmdEjecutar.Parameters.Clear();
                oCmdEjecutar.CommandType = CommandType.StoredProcedure;
                oCmdEjecutar.CommandText = "desmarcarFEGeneradaV2";
                oPar = oCmdEjecutar.Parameters.Add("@IDKATIOS", SqlDbType.VarChar); oPar.Value = gsIdkatios;
                oPar = oCmdEjecutar.Parameters.Add("@UUID", SqlDbType.VarChar); oPar.Value = uuid;

                XmlDocument xML = oSQL.sql_SeleccionRegistrosXMLExplicit(oCmdEjecutar, ref lError, ref sError, false, false);

                if (lError == 0)
                {
                    // InnerText joins the text of every node under RESPUESTA, so several rows are
                    // concatenated with no separator unless the procedure adds one.
                    xResp.LoadXml("<RESPUESTA><ERROR>0</ERROR>" + "<DESCRIPCION>" + xML.SelectSingleNode("RESPUESTA").InnerText + "</DESCRIPCION></RESPUESTA>");
                }
                else
                {
                    xResp.LoadXml("<RESPUESTA><ERROR>" + lError + "</ERROR>" + "<DESCRIPCION>" + sError + "</DESCRIPCION></RESPUESTA>");
                }
                
            }
            catch (Exception e)
            {
                xResp.LoadXml("<RESPUESTA><ERROR>9999</ERROR>" +
                    "<DESCRIPCION>" + e.Message + "</DESCRIPCION></RESPUESTA>");
            }
            oSQL.closeConnection();
            return xResp;
        }

        /// <summary>
        /// Stamps the document configured for one process's journal. When the journal already
        /// carried the FEGENERADA mark, it also deals with the previous document: by REST
        /// cancellation when FEGENERACANCELACION is 1, otherwise by a credit note to a fixed
        /// generic receptor related to the UUID in Dato3. The database work shares one transaction,
        /// which is committed only when every step returns ERROR 0; the response then holds the
        /// first document's folio. Errors return 1000 with the message.
        /// </summary>
        public XmlDocument generar_FE_individual(string sIDM3, string sIdproceso, XmlDocument info_receptor, string sCorreo, string sFEFormaPago, string uuid = "")
        {
            RNM3 oRNM3 = new RNM3(gsIdkatios, "", "");
            RNM3Maestro oRNM3Maestro = new RNM3Maestro(gsIdkatios);
            XmlDocument xResp = new XmlDocument();
            XmlDocument xRespDetallediario = new XmlDocument();
            string sFolio = "";

            try
            {
                M3Procesos oM3Procesos = oRNM3Maestro.get_proceso_object(sIDM3, sIdproceso);

                if (oM3Procesos == null)
                {
                    throw new Exception("Error al obtener ProcesoM3");
                }

                // A process without a closing journal (null or "0") is rejected before any
                // transaction is opened.
                if (oM3Procesos.IDDiarioCierre == null ||  oM3Procesos.IDDiarioCierre == "0")
                {
                    throw new Exception("Error al obtener IdDiarioCierre");
                }

                M3Ubicacion oM3Ubicacion = oRNM3Maestro.M3_GetUbicacionByFEObject(oM3Procesos.Ubic1);

                if (oM3Ubicacion == null)
                {
                    throw new Exception("Error al obtener Ubicacio de " + sIDM3);
                }

                RNDiario oiRNDiario = new RNDiario(gsIdkatios);
                // Dato2 holds the journal's FE mark and Dato3 the UUID used for the earlier
                // document. Both are read on a separate connection before the transaction starts,
                // so they reflect the state before this generation.
                xRespDetallediario = oiRNDiario.get_columnas_x_iddiario(oM3Procesos.IDDiario, "Dato2, Dato3");
                GSQL oSQL = new GSQL(gsConexion);
                long lError = 0;
                string sError = "";
                string sNumUnico = "";
                string sDato3 = "";
                SqlCommand oCmdEjecutar = oSQL.crearTransaccion(ref lError, ref sError);

                try
                {
                    string sTipoComprobante;
                    string accionReporte;
                    // Runs on the same transactional command. The TRX row supplies TipoComprobante
                    // and AccionFE; a missing configuration or action throws into the inner catch,
                    // which rolls back.
                    XmlDocument oConfigFEIDDiario = getConfigFEFromProcesos(oM3Procesos.IDDiario, oCmdEjecutar, oSQL, ref lError, ref sError);

                    if (oConfigFEIDDiario != null)
                    {
                        sTipoComprobante = oConfigFEIDDiario.SelectSingleNode("RESPUESTA/TRX").Attributes["TipoComprobante"].Value;

                        if (oConfigFEIDDiario.SelectSingleNode("RESPUESTA/TRX").Attributes["AccionFE"] != null)
                        {
                            accionReporte = oConfigFEIDDiario.SelectSingleNode("RESPUESTA/TRX").Attributes["AccionFE"].Value;
                        }
                        else
                        {
                            throw new Exception("Error al obtener la acción en la congifuración de FE desde la trx");
                        }
                    }
                    else
                    {
                        throw new Exception("Error al obtener Configuració de FE desde la trx");
                    }

                    // Both attributes must be present; a missing one throws into the inner catch.
                    sNumUnico = xRespDetallediario.SelectSingleNode("RESPUESTA/DIARIO").Attributes["Dato2"].Value;
                    sDato3 = xRespDetallediario.SelectSingleNode("RESPUESTA/DIARIO").Attributes["Dato3"].Value;

                    xResp = GenerarDocElectronico(
                        oM3Procesos, oM3Ubicacion, sTipoComprobante, info_receptor, ref oRNM3, ref oRNM3Maestro,
                        ref oCmdEjecutar, ref oSQL, accionReporte, uuid, false, null, sCorreo, sFEFormaPago);

                    we7Trace.GetInstance.escribir(1, "generar_FE_individual", "Salio GenerarDocElectronico");

                    if (xResp.SelectSingleNode("/RESPUESTA/ERROR").InnerText != "0")
                    {
                        oCmdEjecutar.Transaction.Rollback();
                        oSQL.closeConnection();
                    }
                    else
                    {
                        sFolio = xResp.SelectSingleNode("/RESPUESTA/FOLIO").InnerText;

                        // FEGENERADA means an earlier document exists for this journal, identified
                        // by sDato3, and this flow cancels or offsets it.
                        if (sNumUnico == "FEGENERADA")
                        {
                            string sFEGeneraCancelacion = oRNM3Maestro.getValorFromKatiosM3("FEGENERACANCELACION");
                            if (sFEGeneraCancelacion != null && sFEGeneraCancelacion.Equals("1"))
                            {
                                we7Trace.GetInstance.escribir(0, "GenerarCancelacion", xResp.InnerXml);
                                // The REST reply replaces xResp, so its content must include a
                                // top-level ERROR element, which is read right after. The call
                                // runs over HTTP, outside the database transaction.
                                xResp = GenerarCancelacion(sDato3);
                            }
                            else
                            {
                                XmlDocument information_receptor = new XmlDocument();
                                // Fixed receptor values used for the offsetting credit note.
                                information_receptor = get_XML_info_receptor("XAXX010101000", "PUBLICO GENERAL", "P01");

                                // When no payment form is given, the journal's FE_FORMAPAGO
                                // additional value is read on the same transaction. The helper
                                // returns null when that value is missing, and reading it then
                                // throws into the inner catch.
                                if ((sFEFormaPago == null) || sFEFormaPago == "")
                                {
                                    XmlDocument xRespFormaPago = new XmlDocument();
                                    xRespFormaPago = getFormaPagoFromDiarioAdicionales(oM3Procesos.IDDiario, oCmdEjecutar, oSQL, ref lError, ref sError);
                                    sFEFormaPago = xRespFormaPago.SelectSingleNode("RESPUESTA/DA").Attributes["FE_FORMAPAGO"].Value;
                                }

                                we7Trace.GetInstance.escribir(1, "generar_FE_individual", "Entro a Crear la NC");
                                xResp = GenerarDocElectronico(
                                        oM3Procesos, oM3Ubicacion, "E", information_receptor,
                                        ref oRNM3, ref oRNM3Maestro, ref oCmdEjecutar, ref oSQL,
                                        "GENNC", sDato3, false, null, sCorreo, sFEFormaPago);

                                we7Trace.GetInstance.escribir(1, "generar_FE_individual", "Salio GenerarDocElectronico E");
                            }
                        }

                        if (xResp.SelectSingleNode("/RESPUESTA/ERROR").InnerText != "0")
                        {
                            oCmdEjecutar.Transaction.Rollback();
                            oSQL.closeConnection();
                        }
                        else
                        {
                            // The final response reports only the first document's folio; the
                            // credit note's details are not included.
                            xResp.LoadXml("<RESPUESTA><ERROR>0</ERROR><FOLIO>" + sFolio + "</FOLIO><DESCRIPCION></DESCRIPCION></RESPUESTA>");
                            oCmdEjecutar.Transaction.Commit();
                            oSQL.closeConnection();
                        }
                    }
                    // Both paths have closed the connection before returning.
                    return xResp;

                }
                catch (Exception e)
                {
                    oCmdEjecutar.Transaction.Rollback();
                    oSQL.closeConnection();

                    xResp.LoadXml("<RESPUESTA><ERROR>1000</ERROR><DESCRIPCION>" + e.Message + "</DESCRIPCION></RESPUESTA>");
                    return xResp;
                }

            }
            catch (Exception e)
            {
                xResp.LoadXml("<RESPUESTA><ERROR>1000</ERROR><DESCRIPCION>" + e.Message + "</DESCRIPCION></RESPUESTA>");
                return xResp;
            }
            
        }

        /// <summary>
        /// Stamps a credit note for one process and commits it on ERROR 0. The related UUID
        /// defaults to the journal's Dato3. Receptor, e-mail and payment form are passed straight
        /// to GenerarDocElectronico.
        /// </summary>
        public XmlDocument generar_NC_individual(string sIDM3, string sIdproceso, XmlDocument info_receptor, string sCorreo, string sFEFormaPago, string uuid = "")
        {
            RNM3 oRNM3 = new RNM3(gsIdkatios, "", "");
            RNM3Maestro oRNM3Maestro = new RNM3Maestro(gsIdkatios);
            XmlDocument xResp = new XmlDocument();

            try
            {
                M3Procesos oM3Procesos = oRNM3Maestro.get_proceso_object(sIDM3, sIdproceso);

                if (oM3Procesos == null)
                {
                    throw new Exception("Error al obtener ProcesoM3");
                }

                if (oM3Procesos.IDDiarioCierre == null || oM3Procesos.IDDiarioCierre == "0")
                {
                    throw new Exception("Error al obtener IdDiarioCierre");
                }

                M3Ubicacion oM3Ubicacion = oRNM3Maestro.M3_GetUbicacionByFEObject(oM3Procesos.Ubic1);

                if (oM3Ubicacion == null)
                {
                    throw new Exception("Error al obtener Ubicacio de " + sIDM3);
                }
                string sNumUnico;
                XmlDocument xRespDetallediario = new XmlDocument();
                RNDiario oiRNDiario = new RNDiario(gsIdkatios);
                xRespDetallediario = oiRNDiario.get_columnas_x_iddiario(oM3Procesos.IDDiario, "Dato2, Dato3");
                GSQL oSQL = new GSQL(gsConexion);
                long lError = 0;
                string sError = "";
                SqlCommand oCmdEjecutar = oSQL.crearTransaccion(ref lError, ref sError);
                
                try
                {
                    
                    sNumUnico = xRespDetallediario.SelectSingleNode("RESPUESTA/DIARIO").Attributes["Dato2"].Value;
                    // An explicit uuid argument takes precedence over Dato3.
                    if (uuid == "")
                    {
                        uuid = xRespDetallediario.SelectSingleNode("RESPUESTA/DIARIO").Attributes["Dato3"].Value;
                    }

                    // Generation is skipped when the journal already carries the NCGENERADA mark.
                    if (sNumUnico != "NCGENERADA")
                    {
                        xResp = GenerarDocElectronico(
                        oM3Procesos, oM3Ubicacion, "E", info_receptor, ref oRNM3, ref oRNM3Maestro,
                        ref oCmdEjecutar, ref oSQL, "GENNC", uuid, false, null, sCorreo, sFEFormaPago);
                    }

                    
                    if (xResp.SelectSingleNode("/RESPUESTA/ERROR").InnerText != "0") {
                        we7Trace.GetInstance.escribir(1, "generar_NC_individual", "Error 1003: " + xResp.SelectSingleNode("/RESPUESTA/ERROR").InnerText);
                        oCmdEjecutar.Transaction.Rollback();
                        oSQL.closeConnection();
                    }
                    else
                    {
                        we7Trace.GetInstance.escribir(1, "generar_NC_individual", "Salio ok");
                      
                        xResp.LoadXml("<RESPUESTA><ERROR>0</ERROR><DESCRIPCION></DESCRIPCION></RESPUESTA>");
                        oCmdEjecutar.Transaction.Commit();
                        oSQL.closeConnection();
                    }
                    return xResp;

                }
                catch (Exception e)
                {
                    oCmdEjecutar.Transaction.Rollback();
                    oSQL.closeConnection();
                    we7Trace.GetInstance.escribir(1, "generar_NC_individual", "Error 10002: " + e.Message);
                    xResp.LoadXml("<RESPUESTA><ERROR>1000</ERROR><DESCRIPCION>" + e.Message + "</DESCRIPCION></RESPUESTA>");
                    return xResp;
                }

            }
            catch (Exception e)
            {
                we7Trace.GetInstance.escribir(1, "generar_NC_individual", "Error 11102: " + e.Message);
                xResp.LoadXml("<RESPUESTA><ERROR>1000</ERROR><DESCRIPCION>" + e.Message + "</DESCRIPCION></RESPUESTA>");
                return xResp;
            }

        }

        /// <summary>
        /// Runs getConfigFEFromProcesos on the caller's transactional command. The result is
        /// returned only when RESPUESTA/TRX carries a TipoComprobante attribute; otherwise null is
        /// returned, with any database error left in lError and sError.
        /// </summary>
        public XmlDocument getConfigFEFromProcesos(string idDiario, SqlCommand oCmdEjecutar, GSQL loSQL, ref long lError, ref string sError)
        {
            XmlDocument oXMLResp = new XmlDocument();
            SqlParameter oPar = new SqlParameter();

            // Cleared first because within the same transaction this command has carried other
            // procedures' parameters.
            oCmdEjecutar.Parameters.Clear();
            oCmdEjecutar.CommandType = CommandType.StoredProcedure;
            oCmdEjecutar.CommandText = "getConfigFEFromProcesos";

            oPar = oCmdEjecutar.Parameters.Add("@IDKATIOS", SqlDbType.VarChar); oPar.Value = gsIdkatios;
            oPar = oCmdEjecutar.Parameters.Add("@IDDIARIO", SqlDbType.VarChar); oPar.Value = idDiario;

            oXMLResp = loSQL.sql_SeleccionRegistrosXMLExplicitV2(oCmdEjecutar, ref lError, ref sError, false, false);

            if (lError == 0)
            {
                if (oXMLResp.SelectSingleNode("RESPUESTA/TRX") != null)
                {
                    if (oXMLResp.SelectSingleNode("RESPUESTA/TRX").Attributes["TipoComprobante"] != null)
                    {
                        return oXMLResp;
                    }
                }
            }

            return null;

        }

        /// <summary>
        /// Same contract as getConfigFEFromProcesos, for the journal's additional data: the result
        /// is returned only when RESPUESTA/DA has FE_FORMAPAGO, otherwise null.
        /// </summary>
        public XmlDocument getFormaPagoFromDiarioAdicionales(string idDiario, SqlCommand oCmdEjecutar, GSQL loSQL, ref long lError, ref string sError)
        {
            XmlDocument oXMLResp = new XmlDocument();
            SqlParameter oPar = new SqlParameter();

            oCmdEjecutar.Parameters.Clear();
            oCmdEjecutar.CommandType = CommandType.StoredProcedure;
            oCmdEjecutar.CommandText = "getFormaPagoFromDiarioAdicionales";

            oPar = oCmdEjecutar.Parameters.Add("@IDKATIOS", SqlDbType.VarChar); oPar.Value = gsIdkatios;
            oPar = oCmdEjecutar.Parameters.Add("@IDDIARIO", SqlDbType.VarChar); oPar.Value = idDiario;

            oXMLResp = loSQL.sql_SeleccionRegistrosXMLExplicitV2(oCmdEjecutar, ref lError, ref sError, false, false);

            if (lError == 0)
            {
                if (oXMLResp.SelectSingleNode("RESPUESTA/DA") != null)
                {
                    if (oXMLResp.SelectSingleNode("RESPUESTA/DA").Attributes["FE_FORMAPAGO"] != null)
                    {
                        return oXMLResp;
                    }
                }
            }

            return null;

        }

        /// <summary>
        /// Generates and stamps one document through FacturaEMX according to sTipoComprobante (I, E
        /// or P). On the caller's transaction it then creates the journal transaction, writes the
        /// FE fields to the journals, runs M3_UPDATE_PAQUETEFOLIOS for the series, and marks the
        /// process journal with the UUID. It never commits or rolls back: on failure it returns the
        /// failing RESPUESTA and the caller must roll back. Success returns ERROR 0 with FOLIO and
        /// UUID.
        /// </summary>
        public XmlDocument GenerarDocElectronico(M3Procesos oM3Proceso,
            M3Ubicacion oM3Ubicacion,
            string sTipoComprobante,
            XmlDocument xDocInfoReceptor,
            ref RNM3 oRNM3, ref RNM3Maestro oRNM3Maestro, ref SqlCommand oCmdEjecutar,
            ref GSQL loSQL, string accionReporte, string sUUIDentificador = "", bool bGeneraGlobal = false, string sFechaFacturaE = null, string sCorreo = "", string sFEFormaPago = "",
            string sIdDiarioFijos = "")
        {
            XmlDocument xResp = new XmlDocument();
            XmlNode sNodeAuxiliar;

            string sFolio = "";
            string sUpDate = "";
            XmlDocument xDocDiarioxNDoc = new XmlDocument();
            XmlDocument xDocRespDetalleDiario = new XmlDocument();
            FacturaEMX oFacts;
            try
            {
                oFacts = new FacturaEMX(gsIdkatios);

                // Any other type leaves xResp empty, so reading its DocumentElement below throws
                // and the result is 20001.
                switch (sTipoComprobante)
                {
                    case "I":
                        xResp = oFacts.GeneraFacturaElectronica(oM3Proceso, oM3Ubicacion, sTipoComprobante, xDocInfoReceptor, ref xDocDiarioxNDoc, accionReporte, sFechaFacturaE, sUUIDentificador);
                        sFolio = oM3Ubicacion.FESeries.Find(x => x.TRX == "I").Folio.ToString(CultureInfo.InvariantCulture);
                        sUpDate = "FEGENERADA";
                        break;
                    case "E":
                        xResp = oFacts.GeneraNotaCreditoElectronica(oM3Proceso, oM3Ubicacion, sTipoComprobante, xDocInfoReceptor, ref xDocDiarioxNDoc, sUUIDentificador, accionReporte, bGeneraGlobal, sFEFormaPago);
                        sUpDate = "NCGENERADA";
                        break;
                    case "P":
                        xResp = oFacts.GeneraComplementoPagoElectronico(oM3Proceso, oM3Ubicacion, sTipoComprobante, xDocInfoReceptor, ref xDocDiarioxNDoc, accionReporte);
                        sUpDate = "CPGENERADA";
                        break;
                }
                
                if (xResp.DocumentElement.SelectSingleNode("ERROR") != null && xResp.DocumentElement.SelectSingleNode("ERROR").InnerText != "0")
                {
                    we7Trace.GetInstance.escribir(1, "GenerarDocElectronico", "Error 1008: " + xResp.DocumentElement.SelectSingleNode("ERROR").InnerText);
                    return xResp;
                }

                // The stamped UUID replaces the incoming sUUIDentificador, which until here was
                // the related UUID passed to the generator.
                sUUIDentificador = xResp.DocumentElement.SelectSingleNode("UUID").InnerText.Trim();

                // The new journal transaction's id comes back in xDocRespDetalleDiario as
                // TRANSACCION/@IdDiario, where GeneraDetalleDiarioFacturaE reads it.
                if (oRNM3.GenerarTrxDiarioFacturaE(oM3Proceso, oM3Proceso.IDDiario, oCmdEjecutar, sTipoComprobante,
                    sUUIDentificador, ref xDocRespDetalleDiario))
                {
                    // GetDiarioAsociados is evaluated as an argument and yields the bridge
                    // journals or the fixed list, so those journals receive the same FE fields.
                    if (GeneraDetalleDiarioFacturaE(xDocRespDetalleDiario, xDocDiarioxNDoc, sTipoComprobante, ref oCmdEjecutar,
                        ref loSQL, sCorreo, GetDiarioAsociados(oM3Proceso, ref oRNM3, sIdDiarioFijos), ref oRNM3Maestro, sUUIDentificador,
                        oM3Proceso.IDDiario, sFolio))
                    {
                        // Updates the folio package of the series matching the comprobante type. A
                        // location without that series throws, and the result is 20001.
                        xResp = M3_UPDATE_PAQUETEFOLIOS(oM3Ubicacion.FESeries.Find(x => x.TRX == sTipoComprobante).IdPaquete, oCmdEjecutar, loSQL);

                        if (xResp.DocumentElement.SelectSingleNode("ERROR") != null && xResp.DocumentElement.SelectSingleNode("ERROR").InnerText != "0")
                        {
                            we7Trace.GetInstance.escribir(1, "GenerarDocElectronico", "Error 1009: " + xResp.DocumentElement.SelectSingleNode("ERROR").InnerText);
                            return xResp;
                        }

                        // Marks the process journal with the UUID, the type-specific mark and the
                        // folio.
                        xResp = oRNM3Maestro.M3_UPDATEFEGENERADA(oM3Proceso.IDDiario.Trim(), oCmdEjecutar, loSQL, sUUIDentificador, sUpDate, sFolio);

                        if (xResp.DocumentElement.SelectSingleNode("ERROR") != null && xResp.DocumentElement.SelectSingleNode("ERROR").InnerText != "0")
                        {
                            we7Trace.GetInstance.escribir(1, "GenerarDocElectronico", "Error 1010: " + xResp.DocumentElement.SelectSingleNode("ERROR").InnerText);
                            return xResp;
                        }

                    }
                    else
                    {
                        we7Trace.GetInstance.escribir(1, "GenerarDocElectronico", "<RESPUESTA><ERROR>20005</ERROR>" +
                            "<DESCRIPCION>Error generando transaccion en el diario en RNM3.GenerarTrxDiarioFacturaE</DESCRIPCION>" +
                            "</RESPUESTA>");
                        xResp.LoadXml("<RESPUESTA><ERROR>20005</ERROR>" +
                            "<DESCRIPCION>Error generando transaccion en el diario en RNM3.GenerarTrxDiarioFacturaE</DESCRIPCION>" +
                            "</RESPUESTA>");
                        return xResp;
                    }
                }
                else
                {
                    we7Trace.GetInstance.escribir(1, "GenerarDocElectronico", "<RESPUESTA><ERROR>20005</ERROR>" +
                        "<DESCRIPCION>Error generando detalle transaccion en el diario GeneraDetalleDiarioFacturaE</DESCRIPCION>" +
                    "</RESPUESTA>");
                    xResp.LoadXml("<RESPUESTA><ERROR>20005</ERROR>" +
                        "<DESCRIPCION>Error generando detalle transaccion en el diario GeneraDetalleDiarioFacturaE</DESCRIPCION>" +
                        "</RESPUESTA>");
                    return xResp;
                }

                // Success response. GenerarFEAgrupado reads its UUID child to mark the grouped
                // journals.
                xResp.LoadXml("<RESPUESTA><ERROR>0</ERROR><FOLIO>" + sFolio + "</FOLIO><DESCRIPCION></DESCRIPCION></RESPUESTA>");
                sNodeAuxiliar = xResp.DocumentElement.AppendChild(xResp.CreateElement("UUID"));
                sNodeAuxiliar.InnerText = sUUIDentificador;
            }
            catch (Exception e)
            {
                we7Trace.GetInstance.escribir(1, "GenerarDocElectronico", "<RESPUESTA><ERROR>20001</ERROR>" +
                    "<DESCRIPCION>ERROR NO CONTROLADO EN GenerarDocElectronico - " + e.Message + "</DESCRIPCION></RESPUESTA>");
                // The exception message is logged but not returned.
                xResp.LoadXml("<RESPUESTA><ERROR>20001</ERROR>" +
                    "<DESCRIPCION>ERROR NO CONTROLADO EN GenerarDocElectronico</DESCRIPCION></RESPUESTA>");
            }
            we7Trace.GetInstance.escribir(1, "GenerarDocElectronico", "Salio ok");
            return xResp;
        }

        /// <summary>
        /// Returns the journals linked to a process. When a PUENTE_DIARIO dynamic exists, it
        /// returns the main journals that RNM3.GET_DIARIOSPRINCIPALES gives for its value and
        /// ignores sIdDiariosFijos. Otherwise it returns sIdDiariosFijos followed by a comma and
        /// whatever was found. Example: fixed "10,11" with no bridge gives "10,11,", and
        /// GeneraDetalleDiarioFacturaE skips the empty last entry.
        /// </summary>
        public string GetDiarioAsociados(M3Procesos oM3Procesos, ref RNM3 oRNM3, string sIdDiariosFijos)
        {
            string sIdDiariosAsociados = "";
            M3PDinamicas oM3PDinamicas;

            try
            {
                oM3PDinamicas = oM3Procesos.lM3PDinamicas.Find(x => x.Nombre == "PUENTE_DIARIO");

                if (oM3PDinamicas != null)
                {
                    sIdDiariosAsociados = oM3PDinamicas.Valor;
                    return oRNM3.GET_DIARIOSPRINCIPALES(sIdDiariosAsociados);
                }
            }
            catch { } // atrapa la exception pero continua la ejecucion

            // If the bridge lookup threw after its value was read, that value is appended to the
            // fixed list instead. A null dynamics list also lands here, with an empty value.
            if (sIdDiariosFijos != "")
            {
                return sIdDiariosFijos + "," + sIdDiariosAsociados;
            }

            return sIdDiariosAsociados;
        }

        /// <summary>
        /// Copies FE fields from the stamped document into journal additional data. For each field,
        /// the value goes to the new journal transaction, the process journal and each associated
        /// journal. Associated journals are also marked FEGENERADA with the UUID and folio,
        /// whatever the type. Returns false on any exception or when the checked write for a field
        /// reports an error; other types return true without writing anything.
        /// </summary>
        public bool GeneraDetalleDiarioFacturaE(XmlDocument xRespDiario, XmlDocument xDocElectronicoGenerado, String sTipoComprobante,
            ref SqlCommand oCmdEjecutar, ref GSQL loSQL, string sCorreo,
            string sIdDiariosAsociados, ref RNM3Maestro oRNM3Maestro, string sUUID, string sIdDiarioProceso, string folio)
        {
            XmlDocument xRespDiarioAdicional;
            string sIdDiarioActivo;
            string sValorCadena;
            string sValorXpath = string.Empty;
            try
            {
                RNDiario oiRNDiario = new RNDiario(gsIdkatios);
                // TRANSACCION/@IdDiario comes from the response of GenerarTrxDiarioFacturaE; if it
                // is absent the method throws and returns false.
                sIdDiarioActivo = xRespDiario.DocumentElement.SelectSingleNode("TRANSACCION/@IdDiario").InnerText.Trim();
                String[] sArrayCampos;
                switch (sTipoComprobante)
                {
                    case "I":
                        sArrayCampos = new String[] { "UUID", "FECHA_DOC", "FECHATIMBRADO",
                            "SERIE", "FOLIO", "MONEDA", "METODOPAGO", "TIPOCOMPROBANTE",
                            "FE_RFC", "FE_NOMBRE", "FE_CFDI", "FE_EMAIL", "FE_FORMAPAGO"};
                        break;
                    case "E":
                        sArrayCampos = new String[] { "UUID", "FECHA_DOC", "FECHATIMBRADO",
                            "SERIE", "FOLIO", "MONEDA", "METODOPAGO", "TIPOCOMPROBANTE",
                            "FE_RFC", "FE_NOMBRE", "FE_CFDI", "FE_EMAIL", "FE_FORMAPAGO"};
                        break;
                    case "P":
                        sArrayCampos = new String[] { "UUID", "FECHA_DOC", "FECHATIMBRADO",
                            "SERIE", "FOLIO", "MONEDA", "TIPOCOMPROBANTE"};
                        break;
                    default:
                        return true;
                }

                foreach (string sCampo in sArrayCampos)
                {
                    // Maps each field to an XPath relative to the stamped document's root: for
                    // example, FOLIO maps to @Folio, and UUID to the UUID attribute of the
                    // TimbreFiscalDigital complement.
                    switch (sCampo)
                    {
                        case "FE_FORMAPAGO":
                            sValorXpath = "@FormaPago";
                            break;
                        case "FE_RFC":
                            sValorXpath = "Receptor/@Rfc";
                            break;
                        case "FE_NOMBRE":
                            sValorXpath = "Receptor/@Nombre";
                            break;
                        case "FE_CFDI":
                            sValorXpath = "Receptor/@UsoCFDI";
                            break;
                        case "FE_EMAIL":
                            sValorXpath = "";
                            break;
                        case "UUID":
                            sValorXpath = "Complemento/TimbreFiscalDigital/@UUID";
                            break;
                        case "FECHATIMBRADO":
                            sValorXpath = "Complemento/TimbreFiscalDigital/@FechaTimbrado";
                            break;
                        case "SERIE":
                            sValorXpath = "@Serie";
                            break;
                        case "FOLIO":
                            sValorXpath = "@Folio";
                            break;
                        case "MONEDA":
                            sValorXpath = "@Moneda";
                            break;
                        case "METODOPAGO":
                            sValorXpath = "@MetodoPago";
                            break;
                        case "TIPOCOMPROBANTE":
                            sValorXpath = "@TipoDeComprobante";
                            break;
                        case "FECHA_DOC":
                            sValorXpath = "@Fecha";
                            break;
                        default:
                            break;
                    }

                    if (sCampo == "FE_EMAIL")
                    {
                        sValorCadena = sCorreo;
                    }
                    else
                    {
                        // A missing node throws and the method returns false. No field is
                        // optional; FE_EMAIL is the exception, because it comes from sCorreo.
                        sValorCadena = xDocElectronicoGenerado.DocumentElement.SelectSingleNode(sValorXpath).InnerText.Trim();
                    }

                    // The response of this write is overwritten by the following writes.
                    xRespDiarioAdicional = oiRNDiario.auDiarioAdicionales(sIdDiarioActivo, sCampo, sValorCadena, loSQL, oCmdEjecutar);
                    //Hacemos lo mismo para el diario de cierre
                    xRespDiarioAdicional = oiRNDiario.auDiarioAdicionales(sIdDiarioProceso, sCampo, sValorCadena,
                        loSQL, oCmdEjecutar);

                    if (sIdDiariosAsociados != "")
                    {
                        foreach (string sIdDiarioAsociado in sIdDiariosAsociados.Split(','))
                        {
                            try
                            {
                                // Empty entries, such as the one after a trailing comma, are
                                // skipped. Failures on associated journals are swallowed so they
                                // do not stop the loop.
                                if (sIdDiarioAsociado != "")
                                {
                                    xRespDiarioAdicional = oiRNDiario.auDiarioAdicionales(sIdDiarioAsociado.Trim(), sCampo, sValorCadena,
                                        loSQL, oCmdEjecutar);
                                    oRNM3Maestro.M3_UPDATEFEGENERADA(sIdDiarioAsociado.Trim(), oCmdEjecutar, loSQL, sUUID, "FEGENERADA", folio);
                                }
                            }
                            catch { } // atrapa la exception pero continua la ejecución
                        }
                    }

                    // The check uses the last response written for this field: the process
                    // journal's, or the last associated journal's when there are any.
                    if (xRespDiarioAdicional.SelectSingleNode("RESPUESTA/ERROR") != null && xRespDiarioAdicional.SelectSingleNode("RESPUESTA/ERROR").InnerText != "0")
                        return false;
                }
                return true;
            }
            catch (Exception)
            {
                return false;
            }
        }

        /// <summary>
        /// Cancels one stamped document through FacturaEMX.CancelacionCFDI, then creates the
        /// journal transaction on the caller's command. The response returned is the
        /// cancellation's; exceptions become 20001.
        /// </summary>
        public XmlDocument CancelarDocElectronico(M3Procesos oM3Proceso,
            M3Ubicacion oM3Ubicacion,
            string sTipoComprobante,
            XmlDocument xDocInfoReceptor,
            ref RNM3 oRNM3, ref SqlCommand oCmdEjecutar, string sUUIDentificador)
        {
            XmlDocument xResp = new XmlDocument();
            XmlDocument xDocRespDetalleDiario = new XmlDocument();
            FacturaEMX oFacts;
            try
            {
                oFacts = new FacturaEMX(gsIdkatios);

                xResp = oFacts.CancelacionCFDI(oM3Proceso, oM3Ubicacion, xDocInfoReceptor, sUUIDentificador);

                if (xResp.DocumentElement.SelectSingleNode("ERROR") != null && xResp.DocumentElement.SelectSingleNode("ERROR").InnerText != "0")
                    return xResp;

                oRNM3.GenerarTrxDiarioFacturaE(oM3Proceso, oM3Proceso.IDDiario, oCmdEjecutar, sTipoComprobante, sUUIDentificador, ref xDocRespDetalleDiario);
            }
            catch
            {
                xResp.LoadXml("<RESPUESTA><ERROR>20001</ERROR>" +
                    "<DESCRIPCION>ERROR NO CONTROLADO EN CancelarDocElectronico</DESCRIPCION></RESPUESTA>");
            }
            return xResp;
        }

        /// <summary>
        /// Adds one failure to the aggregated error document. On first use it creates a RESPUESTA
        /// with ERROR 30000, a fixed description and an ERRDETALLE node. Each entry has the form
        /// IdM3 | location | code | description, and entries are joined with ****** separators.
        /// Example: "M000000 | 12 | 20001 | ERROR NO CONTROLADO EN AgruparM3ProcesosSinFacturaE".
        /// Exceptions are swallowed, and that failure is then not listed.
        /// </summary>
        private void RegistrarErroresProceso(XmlDocument xResp, ref XmlDocument xDocRegistroErrores, string IdM3, string IdUbicacion)
        {
            try
            {
                XmlNode xNodeErrores, xNodeAuxiliar;
                if (xDocRegistroErrores.DocumentElement == null)
                {
                    xDocRegistroErrores.AppendChild(xDocRegistroErrores.CreateElement("RESPUESTA"));
                    xNodeAuxiliar = xDocRegistroErrores.DocumentElement.AppendChild(xDocRegistroErrores.CreateElement("ERROR"));
                    xNodeAuxiliar.InnerText = "30000";
                    xNodeAuxiliar = xDocRegistroErrores.DocumentElement.AppendChild(xDocRegistroErrores.CreateElement("DESCRIPCION"));
                    xNodeAuxiliar.InnerText = "Error al generar la factura agrupada de una o mas ubicaciones";
                    xNodeErrores = xDocRegistroErrores.DocumentElement.AppendChild(xDocRegistroErrores.CreateElement("ERRDETALLE"));
                }
                else
                {
                    xNodeErrores = xDocRegistroErrores.DocumentElement.SelectSingleNode("ERRDETALLE");
                }

                string sError = IdM3 + " | " + IdUbicacion + " | " + xResp.DocumentElement.SelectSingleNode("ERROR").InnerText.Trim() + " | " + xResp.DocumentElement.SelectSingleNode("DESCRIPCION").InnerText.Trim();
                if (xNodeErrores.InnerText.Trim().Equals(string.Empty)) xNodeErrores.InnerText = sError;
                else xNodeErrores.InnerText = xNodeErrores.InnerText + " ****** " + sError;
            }
            catch
            {

            }
        }

        /// <summary>
        /// Collects the processes of one location that still lack a document, filtered by the
        /// transaction types in sCadenaTrxs, the dates and the product code, and merges the
        /// eligible ones into a single M3Procesos. The first eligible process becomes a serialized
        /// template whose identity attributes are overwritten. Each later one is merged into that
        /// XML by AgruparM3Proceso, and the XML is finally deserialized into oM3ProcesosAgrupado.
        /// The journal ids of merged processes come back comma-separated in sIdDiariosLista.
        /// </summary>
        public XmlDocument AgruparM3ProcesosSinFacturaE(
            string sCadenaTrxs, string sUbicacion, ref M3Procesos oM3ProcesosAgrupado, ref string sIdDiariosLista, string tipo_exclusion,
            string sFechaInicial, string sFechaFinal, ref XmlDocument xValidacion, string sCodigoFE = "")
        {
            oM3ProcesosAgrupado = new M3Procesos();
            FacturaEMX oFact = new FacturaEMX(gsIdkatios);

            List<M3Procesos> lM3Procesos = new List<M3Procesos>();

            bool bEsElPrimero = true;

            XmlDocument xResp = new XmlDocument();
            XmlDocument xDocTrxAgrupadas = new XmlDocument();
            ValidaCFDI oValidaCFDI = new ValidaCFDI(gsIdkatios, gsTdocActivo, gsNdocActivo);

            // Item ids are renumbered consecutively across all merged processes. A first process
            // with two items gets 1 and 2, and a second with three items gets 3, 4 and 5.
            int editableXMLIdEncabezado = 1;

            try
            {
                we7Trace.GetInstance.escribir(0, "AgruparM3ProcesosSinFacturaE", "Inicia CadenaTrxs: " + sCadenaTrxs + " Ubicacion: " + sUbicacion + " Tipo_exclusion: " +
                    tipo_exclusion + " FechaInicial: " + sFechaInicial + " FechaFinal: " + sFechaFinal + " CodigoFE: " + sCodigoFE);

                RNProcesoM3 oRNProcesoM3 = new RNProcesoM3(gsIdkatios, gsTdocActivo, gsNdocActivo);
                // One detail object, holding the source IdM3, is added to every item of the first
                // process. Merged processes get their own object in AgruparM3Proceso.
                M3PDetalleItems M3PDNoIdent = new M3PDetalleItems();

                //Obtencion de los IDM3 que aun no han sido facturados
                lM3Procesos = oRNProcesoM3.GetListaM3ProcesosSinFactura(sCadenaTrxs, sUbicacion, tipo_exclusion, sFechaInicial, sFechaFinal, sCodigoFE);
                we7Trace.GetInstance.escribir(0, "AgruparM3ProcesosSinFacturaE", "GetListaM3ProcesosSinFactura OK");

                // A null list gets the same ERROR 0 answer, with oM3ProcesosAgrupado null, as a
                // list where no process is eligible.
                if (lM3Procesos == null)
                {
                    we7Trace.GetInstance.escribir(0, "AgruparM3ProcesosSinFacturaE", "No existen transacciones pendientes por generacion de factura electronica para la ubicacion actual");
                    oM3ProcesosAgrupado = null;
                    xResp.LoadXml("<RESPUESTA><ERROR>0</ERROR><DESCRIPCION>No existen transacciones pendientes por generacion " +
                        "de factura electronica para la ubicacion actual " + sUbicacion +
                        "</DESCRIPCION></RESPUESTA>");
                    return xResp;
                }

                we7Trace.GetInstance.escribir(0, "AgruparM3ProcesosSinFacturaE", "Inicia recorrido de cada movimiento");
                for (int i = 0; i < lM3Procesos.Count; i++)
                {
                    M3Procesos oProc = lM3Procesos[i];

                    // Processes that pay with a restricted or unconfigured payment type are left
                    // out entirely, journal id included.
                    if (validarTiposPagoRestringido(oProc))
                    {
                        if (bEsElPrimero)
                        {
                            bEsElPrimero = false;
                            M3PDNoIdent.NombreConcepto = "NoIdentificacion";
                            M3PDNoIdent.Valor = oProc.IdM3;
                            // Items without a positive quantity are dropped before numbering, so
                            // the ids stay consecutive.
                            excluirProductosSinCantidad(ref oProc);
                            foreach (M3PEncItems oMovtoEnc in oProc.M3ENC)
                            {
                                oMovtoEnc.DetalleItems.Add(M3PDNoIdent);
                                oMovtoEnc.ID = editableXMLIdEncabezado;
                                editableXMLIdEncabezado += 1;
                            }

                            var serializer = new XmlSerializer(oProc.GetType());

                            using (var stream = new MemoryStream())
                            {
                                serializer.Serialize(stream, oProc);
                                stream.Flush();
                                stream.Seek(0, SeekOrigin.Begin);
                                xDocTrxAgrupadas.Load(stream);

                                // Sets the identity of the grouped process: fixed TDoc and NDoc
                                // values, blank IdM3 and IDDiario, this class's TMIdProceso, and a
                                // Registro/Activo state with no previous state.
                                xDocTrxAgrupadas.DocumentElement.Attributes["TDoc"].InnerText = "1";
                                xDocTrxAgrupadas.DocumentElement.Attributes["NDoc"].InnerText = "79242941";
                                xDocTrxAgrupadas.DocumentElement.Attributes["IdM3"].InnerText = string.Empty;
                                xDocTrxAgrupadas.DocumentElement.Attributes["IDDiario"].InnerText = string.Empty;
                                xDocTrxAgrupadas.DocumentElement.Attributes["TMIdProceso"].InnerText = gsTMIdProceso;
                                xDocTrxAgrupadas.DocumentElement.Attributes["SubEstadoDes"].InnerText = "Registro";
                                xDocTrxAgrupadas.DocumentElement.Attributes["EstadoDes"].InnerText = "Activo";
                                xDocTrxAgrupadas.DocumentElement.Attributes["SubEstadoAnt"].InnerText = string.Empty;
                                xDocTrxAgrupadas.DocumentElement.Attributes["EstadoAnt"].InnerText = string.Empty;
                            }
                        }
                        else
                        {
                            AgruparM3Proceso(oProc, ref xDocTrxAgrupadas, ref editableXMLIdEncabezado);
                        }

                        // Each merged process adds its journal id and a comma. The trailing comma
                        // is removed after the loop: "5,6," becomes "5,6".
                        sIdDiariosLista = sIdDiariosLista + oProc.IDDiario.Trim() + ",";
                    }
                }

                we7Trace.GetInstance.escribir(0, "AgruparM3ProcesosSinFacturaE", "Finaliza recorrido de cada movimiento");
                // Still true means no process passed the payment-type filter, even if some were
                // pending.
                if (bEsElPrimero)
                {
                    we7Trace.GetInstance.escribir(0, "AgruparM3ProcesosSinFacturaE", "No existen transacciones pendientes por generacion de factura electronica para la ubicacion actual");
                    oM3ProcesosAgrupado = null;
                    xResp.LoadXml("<RESPUESTA><ERROR>0</ERROR><DESCRIPCION>No existen transacciones pendientes por generacion " +
                        "de factura electronica para la ubicacion actual " + sUbicacion +
                        "</DESCRIPCION></RESPUESTA>");
                    return xResp;
                }

                we7Trace.GetInstance.escribir(5, "xDocTrxAgrupadas", xDocTrxAgrupadas.OuterXml);
                // At this point oM3ProcesosAgrupado is still the fresh instance created at the
                // start, so GetType gives M3Procesos.
                XmlSerializer test = new XmlSerializer(oM3ProcesosAgrupado.GetType());
                var xd1 = new StringReader(xDocTrxAgrupadas.OuterXml);
                var xrDoc = new XmlTextReader(xd1);
                oM3ProcesosAgrupado = (M3Procesos)test.Deserialize(xrDoc);

                sIdDiariosLista = sIdDiariosLista.Substring(0, sIdDiariosLista.Length - 1);
                xResp.LoadXml("<RESPUESTA><ERROR>0</ERROR><DESCRIPCION></DESCRIPCION></RESPUESTA>");

            }
            catch (Exception e)
            {
                // Any exception, including one rethrown from AgruparM3Proceso, becomes 20001.
                // oM3ProcesosAgrupado may then still be the empty instance created at the start.
                we7Trace.GetInstance.escribir(5, "xDocTrxAgrupadas", "Catch: " + e.Message);
                xResp = new XmlDocument();
                xResp.LoadXml("<RESPUESTA><ERROR>20001</ERROR><DESCRIPCION>ERROR NO CONTROLADO EN AgruparM3ProcesosSinFacturaE</DESCRIPCION></RESPUESTA>");
            }
            return xResp;
        }

        /// <summary>
        /// Returns true when every payment line of the process has an FE payment-type configuration
        /// that is not marked Restringido. It returns false at the first missing or restricted one;
        /// a process with no payment lines passes.
        /// </summary>
        public bool validarTiposPagoRestringido(M3Procesos oM3Procesos)
        {
            FacturaEMX oFacts = new FacturaEMX(gsIdkatios);
            foreach (M3PEncFP oMovtosEncOrig in oM3Procesos.lM3PEncFP)
            {
                JToken confTipoPago = oFacts.getConfigFETipoPago(oMovtosEncOrig.IdTipoPago, oM3Procesos);
                // Restringido is optional. When present, its text must parse as a Boolean, such as
                // True or false, or the call throws.
                if (confTipoPago == null || (confTipoPago["Restringido"] != null && Boolean.Parse(confTipoPago["Restringido"].ToString())))
                {
                    return false;
                }
            }

            return true;
        }

        /// <summary>
        /// Merges one more process into the grouped XML. It adds the process's ValorNeto and Valor
        /// to the root attributes, and for each payment line either sums it into the line with the
        /// same IdTipoPago or appends it after the last one. It then appends each positive-quantity
        /// item, numbered from idEncabezado and tagged with the process IdM3, after the last item.
        /// Exceptions are logged and rethrown.
        /// </summary>
        private void AgruparM3Proceso(M3Procesos oM3Procesos, ref XmlDocument xDocTrxAgrupadas, ref int idEncabezado)
        {
            string sNodoXpath;
            string sValorAcumulado;

            List<string> lsItemsSumaTotales = new List<string>(new string[] { "CANTIDAD", "PRECIOTOTAL", "PRECIOTOTALBASE", "TOTALIMPUESTOS", "SUBTOTAL", "TOTALPROMO" });
            XmlDocument xDocAgrupado = new XmlDocument();
            XmlDocument xDocStringM3Enc = new XmlDocument();
            XmlDocument xDocStringM3PEncFP = new XmlDocument();
            XmlNode xAuxCampoTotales = null, xAuxLast = null, xAuxLastM3Enc = null;

            M3PDetalleItems M3PDNoIdent = new M3PDetalleItems();
            M3PDNoIdent.NombreConcepto = "NoIdentificacion";
            try
            {
                // A tener en cuenta que todos los valores deben estar formateados a 2 decimales.
                xDocTrxAgrupadas.DocumentElement.Attributes["ValorNeto"].InnerText = (Convert.ToDouble(xDocTrxAgrupadas.DocumentElement.Attributes["ValorNeto"].InnerText)
                    + Convert.ToDouble(oM3Procesos.ValorNeto)).ToString(CultureInfo.InvariantCulture);
                xDocTrxAgrupadas.DocumentElement.Attributes["Valor"].InnerText = (Convert.ToDouble(xDocTrxAgrupadas.DocumentElement.Attributes["Valor"].InnerText)
                    + Convert.ToDouble(oM3Procesos.Valor)).ToString(CultureInfo.InvariantCulture);

                foreach (M3PEncFP oMovtosEncOrig in oM3Procesos.lM3PEncFP)
                {
                    // There is one grouped payment line per IdTipoPago: a process paying 50
                    // followed by another paying 30 with the same type leaves a single line of 80.
                    sNodoXpath = "lM3PEncFP[@IdTipoPago='" + oMovtosEncOrig.IdTipoPago + "']";
                    xAuxCampoTotales = xDocTrxAgrupadas.DocumentElement.SelectSingleNode(sNodoXpath);

                    if (xAuxCampoTotales == null)
                    {
                        var xSerialize = new XmlSerializer(oMovtosEncOrig.GetType());
                        using (var stream = new MemoryStream())
                        {
                            xSerialize.Serialize(stream, oMovtosEncOrig);
                            stream.Flush();
                            stream.Seek(0, SeekOrigin.Begin);
                            xDocStringM3PEncFP.Load(stream);
                            // The serializer adds xsi and xsd namespace declarations to the root.
                            // They are removed so that the imported element matches the grouped
                            // document's own elements.
                            xDocStringM3PEncFP.DocumentElement.Attributes.Remove(xDocStringM3PEncFP.DocumentElement.Attributes["xmlns:xsi"]);
                            xDocStringM3PEncFP.DocumentElement.Attributes.Remove(xDocStringM3PEncFP.DocumentElement.Attributes["xmlns:xsd"]);

                            // The element is renamed to lM3PEncFP, the name the XPath above
                            // searches for in the grouped document.
                            xDocStringM3PEncFP.LoadXml(xDocStringM3PEncFP.OuterXml.Replace("<M3PEncFP", "<lM3PEncFP"));
                            // When no payment line exists yet this is null, and InsertAfter with a
                            // null reference node inserts at the start of the root's children.
                            xAuxLastM3Enc = xDocTrxAgrupadas.DocumentElement.SelectSingleNode("lM3PEncFP[last()]");

                            xDocTrxAgrupadas.DocumentElement.InsertAfter(xDocTrxAgrupadas.ImportNode(xDocStringM3PEncFP.DocumentElement, true), xAuxLastM3Enc);
                        }
                    }
                    else
                    {
                        sValorAcumulado = (Convert.ToDouble(xAuxCampoTotales.Attributes["Valor"].InnerText)
                            + Convert.ToDouble(oMovtosEncOrig.Valor)).ToString(CultureInfo.InvariantCulture);
                        xAuxCampoTotales.Attributes["Valor"].InnerText = sValorAcumulado;
                    }
                }

                // Zero-quantity items are removed before numbering and appending.
                excluirProductosSinCantidad(ref oM3Procesos);

                M3PDNoIdent.Valor = oM3Procesos.IdM3;
                foreach (M3PEncItems oMovtosItem in oM3Procesos.M3ENC)
                {
                    oMovtosItem.DetalleItems.Add(M3PDNoIdent);
                    oMovtosItem.ID = idEncabezado;
                    idEncabezado += 1;

                    var xSerialize = new XmlSerializer(oMovtosItem.GetType());
                    using (var stream = new MemoryStream())
                    {
                        xSerialize.Serialize(stream, oMovtosItem);
                        stream.Flush();
                        stream.Seek(0, SeekOrigin.Begin);
                        xDocStringM3Enc.Load(stream);
                        xDocStringM3Enc.DocumentElement.Attributes.Remove(xDocStringM3Enc.DocumentElement.Attributes["xmlns:xsi"]);
                        xDocStringM3Enc.DocumentElement.Attributes.Remove(xDocStringM3Enc.DocumentElement.Attributes["xmlns:xsd"]);
                        // The same null case as for payment lines: with no item yet, the first one
                        // is inserted at the start.
                        xAuxLast = xDocTrxAgrupadas.DocumentElement.SelectSingleNode("M3ENC[last()]");

                        xDocTrxAgrupadas.DocumentElement.InsertAfter(xDocTrxAgrupadas.ImportNode(xDocStringM3Enc.DocumentElement, true), xAuxLast);
                    }
                }

            }
            catch (Exception e)
            {
                we7Trace.GetInstance.escribir(5, "AgruparM3Proceso", "Catch: " + e.Message);
                // Rethrown so that AgruparM3ProcesosSinFacturaE fails as a whole with 20001
                // instead of keeping a partially merged process.
                throw;
            }
        }

        /// <summary>
        /// Finds the grouped item equivalent to oReferencia: same IdProducto, same PUNIT text, and
        /// a per-unit TOTALPROMO within 0.01. Example: a reference with TOTALPROMO 30 and CANTIDAD
        /// 3 gives 10 per unit, which matches a grouped item with 20 over 2. Returns null when
        /// nothing matches. Numbers are parsed with the server culture.
        /// </summary>
        public XmlNode getNodoProductoFromXmlAgrupado(M3PEncItems oReferencia, XmlDocument xDocAgrupadas)
        {
            string v_id = oReferencia.IdProducto.Trim();
            // PUNIT is compared as text, so 10.5 and 10.50 do not match.
            string PUNIT_ENC = oReferencia.DetalleItems.Find(x => x.NombreConcepto == "PUNIT").Valor;

            double cantidad_enc = Double.Parse(oReferencia.DetalleItems.Find(x => x.NombreConcepto == "CANTIDAD").Valor);
            double PRECIOTOTAL_ENC = 0;
            double PRECIOTOTAL_EQUIV;

            if (oReferencia.DetalleItems.Find(x => x.NombreConcepto == "TOTALPROMO") != null)
            {
                Double.TryParse(oReferencia.DetalleItems.Find(x => x.NombreConcepto == "TOTALPROMO").Valor, out PRECIOTOTAL_ENC);
            }

            string valor_xpath = "M3ENC[@IdProducto='" + v_id + "']";
            XmlNodeList xNODElEQUIV = xDocAgrupadas.DocumentElement.SelectNodes(valor_xpath);

            XmlNode xNodeSet = null;
            XmlNode xNodeMatch = null;
            XmlNode xNodePUNIT = null;

            foreach (XmlNode xNode in xNODElEQUIV)
            {
                xNodeSet = xNode.SelectSingleNode("M3DET[@NombreConcepto='PUNIT']");

                if (xNodeSet != null && PUNIT_ENC == xNodeSet.Attributes["Valor"].Value)
                {
                    xNodePUNIT = xNode.SelectSingleNode("M3DET[@NombreConcepto='TOTALPROMO']");
                    xNodeSet = xNode.SelectSingleNode("M3DET[@NombreConcepto='CANTIDAD']");
                    if (xNodePUNIT != null && xNodeSet != null)
                    {
                        PRECIOTOTAL_EQUIV = Double.Parse(xNodePUNIT.Attributes["Valor"].Value) / Double.Parse(xNodeSet.Attributes["Valor"].Value);
                        // A zero quantity on either side yields infinity or NaN, which never
                        // passes this comparison.
                        if (Math.Abs(PRECIOTOTAL_ENC / cantidad_enc - PRECIOTOTAL_EQUIV) <= 0.01)
                        {
                            xNodeMatch = xNode;
                            break;
                        }
                    }
                }
            }

            return xNodeMatch;
        }

        /// <summary>
        /// Reads CANTIDAD with the server culture. A missing or unparseable value gives 0, which
        /// excluirProductosSinCantidad treats as no quantity.
        /// </summary>
        public double getCantidadByProducto(M3PEncItems oReferencia)
        {
            double cantidad_enc = 0;
            M3PDetalleItems detalleItem = oReferencia.DetalleItems.Find(x => x.NombreConcepto == "CANTIDAD");

            if (detalleItem != null)
            {
                Double.TryParse(detalleItem.Valor, out cantidad_enc);
            }

            return cantidad_enc;
        }

        /// <summary>
        /// Keeps only items with a quantity greater than zero, so negative and missing quantities
        /// are removed too. The process gets a new list rather than an edited one.
        /// </summary>
        public void excluirProductosSinCantidad(ref M3Procesos m3Procesos)
        {
            List<M3PEncItems> detalle_filtrado = new List<M3PEncItems>();

            foreach (M3PEncItems detalle in m3Procesos.M3ENC)
            {
                double cantidad_detalle = getCantidadByProducto(detalle);
                if (cantidad_detalle > 0)
                {
                    detalle_filtrado.Add(detalle);
                }
            }
            m3Procesos.M3ENC = detalle_filtrado;
        }

        /// <summary>
        /// Picks the requested locations from todasUbicaciones, in request order. Unknown ids are
        /// dropped, and a repeated id is picked twice and so processed twice. A null list of all
        /// locations gives an empty result.
        /// </summary>
        public List<M3Ubicacion> getUbicacionesXProcesar(List<M3Ubicacion> todasUbicaciones, string[] idUbicacionesXProcesar)
        {
            List<M3Ubicacion> ubicacionesXProcesar = new List<M3Ubicacion>();
            if (todasUbicaciones != null)
            {
                M3Ubicacion u;
                foreach (string idUbicacion in idUbicacionesXProcesar)
                {
                    u = todasUbicaciones.Find(x => x.IDUbicacion == idUbicacion);
                    if (u != null)
                    {
                        ubicacionesXProcesar.Add(u);
                    }
                }
            }
            return ubicacionesXProcesar;
        }

        public XmlDocument GetListaTrxAPLFacturaE(ref RNM3 oRNM3, ref string sCadenaTrxs, string tipo_generacion)
        {
            XmlDocument xResp = new XmlDocument();
            try
            {
                xResp = oRNM3.GetTrxPPalFromM3GENERALESByName("DEFAULT");
                if (xResp.DocumentElement.SelectSingleNode("ERROR") != null) return xResp;

                XmlNodeList xNodosTrxAplicanFE = xResp.DocumentElement.SelectNodes("TRX[" + tipo_generacion + "= '1']");

                if (xNodosTrxAplicanFE.Count.Equals(0))
                {
                    xResp = new XmlDocument();
                    xResp.LoadXml("<RESPUESTA><ERROR>20002</ERROR>" +
                        "<DESCRIPCION>Lista de transacciones que aplican para factura electronica es vacia</DESCRIPCION>" +
                        "</RESPUESTA>");
                    return xResp;
                }

                // Ids are appended to whatever sCadenaTrxs already holds; the caller passes it in
                // empty.
                foreach (XmlNode xNodoTrx in xNodosTrxAplicanFE)
                    sCadenaTrxs = sCadenaTrxs + xNodoTrx.Attributes["IDTRX"].InnerText.Trim() + ",";

                if (sCadenaTrxs.Contains(",")) sCadenaTrxs = sCadenaTrxs.Substring(0, sCadenaTrxs.Length - 1); //Remover la ultima coma                
                xResp.LoadXml("<RESPUESTA><ERROR>0</ERROR><DESCRIPCION></DESCRIPCION></RESPUESTA>");
            }
            catch
            {
                xResp = new XmlDocument();
                xResp.LoadXml("<RESPUESTA><ERROR>20001</ERROR>" +
                    "<DESCRIPCION>ERROR NO CONTROLADO EN GetListaTrxAPLFacturaE</DESCRIPCION></RESPUESTA>");
            }
            return xResp;
        }

        /// <summary>
        /// Registers a GenerarFE process row with Data1, runs it at once as an invoice (I), and
        /// returns the row with its outcome.
        /// </summary>
        public ProcesosEA add_proceso_generarFE(string sData1) {
            ProcesosEA prod = new ProcesosEA(gsIdkatios);
            prod.Data1 = sData1;
            prod.IdPlantilla = "1"; //Tipo de gestion con el que comienza el proceso, registro = 1
            prod.TDoc = gsTdocActivo;
            prod.NDoc = gsNdocActivo;
            prod.Estado = "PROCESO"; //Esto estará dado por la relacion de estados y subestados que se establecerá
            prod.TipoArchivo = 1; //Los tipos de archivop estan dados en la clase ProcesoEA.cs
            prod.TipoProceso = "GenerarFE"; //La validacion de esto tambien esta dada por la clase ProcesoEA.cs
            prod.TipoServicio = "M3";
            prod = prod.addProcesosEa(prod);
            return procesarGenerarFE(prod, "I");
        }

        /// <summary>
        /// Same as add_proceso_generarFE, with template 7, running the process as a credit note
        /// (E).
        /// </summary>
        public ProcesosEA add_proceso_generarNC(string sData1)
        {
            ProcesosEA prod = new ProcesosEA(gsIdkatios);
            prod.Data1 = sData1;
            prod.IdPlantilla = "7"; //Tipo de gestion con el que comienza el proceso, registro = 1
            prod.TDoc = gsTdocActivo;
            prod.NDoc = gsNdocActivo;
            prod.Estado = "PROCESO"; //Esto estará dado por la relacion de estados y subestados que se establecerá
            prod.TipoArchivo = 1; //Los tipos de archivop estan dados en la clase ProcesoEA.cs
            prod.TipoProceso = "GenerarFE"; //La validacion de esto tambien esta dada por la clase ProcesoEA.cs
            prod.TipoServicio = "M3";
            prod = prod.addProcesosEa(prod);
            return procesarGenerarFE(prod, "E");
        }

        /// <summary>
        /// Runs the queued GenerarFE process as soon as it is queued (no program of the repository
        /// takes it from the queue) and keeps on its row the outcome: TERMINADO with the grouped
        /// IdM3 list in Archivo, or ERROR with the answer in ErrDesc.
        /// </summary>
        private ProcesosEA procesarGenerarFE(ProcesosEA oProceso, string sTipoComprobante)
        {
            // A row that received no IdProceso is returned without being processed.
            if (string.IsNullOrEmpty(oProceso.IdProceso)) return oProceso;
            XmlDocument xResp = GenerarFEAgrupado(sTipoComprobante, oProceso);
            bool bOk = xResp.SelectSingleNode("RESPUESTA/ERROR").InnerText == "0";
            oProceso.Estado = bOk ? "TERMINADO" : "ERROR";
            // LISTAIDM3 is present in the full-success and partial-failure answers; other errors
            // leave Archivo empty.
            oProceso.Archivo = xResp.SelectSingleNode("RESPUESTA/LISTAIDM3") != null ? xResp.SelectSingleNode("RESPUESTA/LISTAIDM3").InnerText : "";
            oProceso.ErrDesc = bOk ? "" : xResp.OuterXml;
            new RNGeneral(gsIdkatios).updateProceso(oProceso);
            return oProceso;
        }

        /// <summary>
        /// Returns the journal's Dato3 column, the value generar_FE_individual uses as the earlier
        /// document's UUID.
        /// </summary>
        public string get_uu_id(string id_diario) {
            RNDiario oRnDiario = new RNDiario(gsIdkatios);
            return oRnDiario.get_columna_x_iddiario(id_diario, "Dato3");
        }

        /// <summary>
        /// Runs M3_UPDATE_PAQUETEFOLIOS for one folio package on the caller's transaction. A null
        /// command closes the connection and returns 10001, exceptions give 10002, and database
        /// errors return their number and text.
        /// </summary>
        public XmlDocument M3_UPDATE_PAQUETEFOLIOS(double dIdPaquete, SqlCommand oCmdEjecutar, GSQL loSQL)
        {
            long lError = 0;
            string sError = "";
            SqlParameter oPar = new SqlParameter();
            XmlDocument xResp = new XmlDocument();
            if (oCmdEjecutar == null)
            {
                loSQL.closeConnection();
                xResp.LoadXml("<RESPUESTA><ERROR>10001</ERROR><DESCRIPCION>ERROR, " +
                    "COMANDO TRANSACCIONAL NULL ADDDETALLEITEMS</DESCRIPCION></RESPUESTA>");
                return xResp;
            }
            try
            {
                oCmdEjecutar.Parameters.Clear();
                oCmdEjecutar.CommandType = CommandType.StoredProcedure;
                oCmdEjecutar.CommandText = "M3_UPDATE_PAQUETEFOLIOS";

                oPar = oCmdEjecutar.Parameters.Add("@IdLorrinix", SqlDbType.VarChar); oPar.Value = gsIdkatios;
                oPar = oCmdEjecutar.Parameters.Add("@IdPaquete", SqlDbType.Decimal); oPar.Value = dIdPaquete;
                loSQL.sql_SeleccionRegistrosXMLExplicit(oCmdEjecutar, ref lError, ref sError, false, false);

                if (lError == 0)
                {
                    xResp.LoadXml("<RESPUESTA><ERROR>0</ERROR>" +
                        "<DESCRIPCION></DESCRIPCION></RESPUESTA>");
                }
                else
                {
                    xResp.LoadXml("<RESPUESTA><ERROR>" + lError + "</ERROR>" +
                        "<DESCRIPCION>" + sError + ", ERROR M3_UPDATE_PAQUETEFOLIOS</DESCRIPCION></RESPUESTA>");
                }
                return xResp;
            }
            catch (Exception)
            {
                xResp.LoadXml("<RESPUESTA><ERROR>10002</ERROR>" +
                    "<DESCRIPCION>ERROR NO CONTROLADO ADDDETALLEITEMS</DESCRIPCION></RESPUESTA>");
                return xResp;
            }
        }

        /// <summary>
        /// Saves a company's FE configuration and each of its Respuesta/FESeries in one
        /// transaction. FE_CUFEIdXEmpresa runs first, then FE_CUSERIESYPAQFOLIO once per series;
        /// the loop stops at the first error and everything is rolled back. Failure answers put the
        /// error number between single quotes, for example &lt;ERROR&gt;'10002'&lt;/ERROR&gt;.
        /// </summary>
        public XmlDocument CU_FacturaElectronica(XmlDocument oFactura)
        {
            XmlDocument oXMLResp = new XmlDocument();
            GSQL oSQL = new GSQL(gsConexion);
            long lError = 0;
            string sError = string.Empty;

            SqlCommand oCmdEjecutar = oSQL.crearTransaccion(ref lError, ref sError);
            SqlParameter oPar = new SqlParameter();


            CUFEIdXEmpresa(oFactura, ref oCmdEjecutar, ref oSQL, ref lError, ref sError);

            if (lError == 0)
            {
                foreach (XmlNode oInstrumentos in oFactura.SelectNodes("Respuesta/FESeries"))
                {
                    // The company id for every series comes from Respuesta/Id of the same input.
                    CUFESeriesyPaquetes(oInstrumentos.OuterXml, oFactura.SelectSingleNode("Respuesta/Id").InnerText, ref oCmdEjecutar, ref oSQL, ref lError, ref sError);

                    if (lError != 0)
                    {
                        break;
                    }
                }

                if (lError == 0)
                {
                    oXMLResp.LoadXml("<RESPUESTA><ERROR>0</ERROR><DESCRIPCION>Rol almacenado correctamente</DESCRIPCION></RESPUESTA>");
                    oCmdEjecutar.Transaction.Commit();
                }
                else
                {
                    oXMLResp.LoadXml("<RESPUESTA><ERROR>'" + lError.ToString(CultureInfo.InvariantCulture) + "'</ERROR>" +
                        "<DESCRIPCION>" + sError + " </DESCRIPCION></RESPUESTA>");
                    oCmdEjecutar.Transaction.Rollback();
                }
            }
            else
            {
                oXMLResp.LoadXml("<RESPUESTA><ERROR>'" + lError.ToString(CultureInfo.InvariantCulture) + "'</ERROR>" +
                    "<DESCRIPCION>" + sError + " </DESCRIPCION></RESPUESTA>");
                oCmdEjecutar.Transaction.Rollback();
            }

            oSQL.closeConnection();
            return oXMLResp;
        }

        /// <summary>
        /// Sends one series and its folio package to FE_CUSERIESYPAQFOLIO. Serie and IdPaquete are
        /// required. A missing TimbreActual, TimbreInic, TimbreFin or Folio defaults to 0, and a
        /// missing Fecha to an empty string. Failures are reported through lError and sError, with
        /// 10002 for exceptions.
        /// </summary>
        private void CUFESeriesyPaquetes(string sDoc, string idEmpresa, ref SqlCommand oCmdEjecutar, ref GSQL loSQL, ref long lError, ref string sError)
        {
            try
            {
                XmlDocument xDoc = new XmlDocument();
                xDoc.LoadXml(sDoc);

                SqlParameter oPar = new SqlParameter();

                oCmdEjecutar.Parameters.Clear();
                oCmdEjecutar.CommandType = CommandType.StoredProcedure;
                oCmdEjecutar.CommandText = "FE_CUSERIESYPAQFOLIO";

                oPar = oCmdEjecutar.Parameters.Add("@IDKATIOS", SqlDbType.VarChar); oPar.Value = gsIdkatios;
                oPar = oCmdEjecutar.Parameters.Add("@IEMPRESA", SqlDbType.VarChar); oPar.Value = idEmpresa;
                oPar = oCmdEjecutar.Parameters.Add("@SERIE", SqlDbType.VarChar); oPar.Value = xDoc.SelectSingleNode("FESeries/Serie").InnerText;
                oPar = oCmdEjecutar.Parameters.Add("@PAQUETE", SqlDbType.Float); oPar.Value = xDoc.SelectSingleNode("FESeries/IdPaquete").InnerText;
                oPar = oCmdEjecutar.Parameters.Add("@TIMBREACT", SqlDbType.Float); oPar.Value = xDoc.SelectSingleNode("FESeries/TimbreActual") != null ? xDoc.SelectSingleNode("FESeries/TimbreActual").InnerText : "0";
                oPar = oCmdEjecutar.Parameters.Add("@TIMBREINI", SqlDbType.Float); oPar.Value = xDoc.SelectSingleNode("FESeries/TimbreInic") != null ? xDoc.SelectSingleNode("FESeries/TimbreInic").InnerText : "0";
                oPar = oCmdEjecutar.Parameters.Add("@TIMBREFIN", SqlDbType.Float); oPar.Value = xDoc.SelectSingleNode("FESeries/TimbreFin") != null ? xDoc.SelectSingleNode("FESeries/TimbreFin").InnerText : "0";
                oPar = oCmdEjecutar.Parameters.Add("@FECHA", SqlDbType.Date); oPar.Value = xDoc.SelectSingleNode("FESeries/Fecha") != null ? xDoc.SelectSingleNode("FESeries/Fecha").InnerText : "";
                oPar = oCmdEjecutar.Parameters.Add("@FOLIO", SqlDbType.Float); oPar.Value = xDoc.SelectSingleNode("FESeries/Folio") != null ? xDoc.SelectSingleNode("FESeries/Folio").InnerText : "0";

                loSQL.sql_EjecutarProcedimientoXTransaccion(oCmdEjecutar, ref lError, ref sError);
            }
            catch (Exception e)
            {
                lError = 10002;
                sError = e.Message;
            }
        }

        /// <summary>
        /// Sends the company's certificate, key and CONFIGURACION element, as XML text, to
        /// FE_CUFEIdXEmpresa. A missing node throws and is reported as 10001.
        /// </summary>
        private void CUFEIdXEmpresa(XmlDocument xDoc, ref SqlCommand oCmdEjecutar, ref GSQL loSQL, ref long lError, ref string sError)
        {
            try
            {
                SqlParameter oPar = new SqlParameter();

                oCmdEjecutar.Parameters.Clear();
                oCmdEjecutar.CommandType = CommandType.StoredProcedure;
                oCmdEjecutar.CommandText = "FE_CUFEIdXEmpresa";

                oPar = oCmdEjecutar.Parameters.Add("@IDKATIOS", SqlDbType.VarChar); oPar.Value = gsIdkatios;
                oPar = oCmdEjecutar.Parameters.Add("@IDEMPRESA", SqlDbType.VarChar); oPar.Value = xDoc.SelectSingleNode("Respuesta/Id").InnerText;
                oPar = oCmdEjecutar.Parameters.Add("@CERTIFICADO", SqlDbType.VarChar); oPar.Value = xDoc.SelectSingleNode("Respuesta/Certificado").InnerText;
                oPar = oCmdEjecutar.Parameters.Add("@LLAVE", SqlDbType.VarChar); oPar.Value = xDoc.SelectSingleNode("Respuesta/Llave").InnerText;
                oPar = oCmdEjecutar.Parameters.Add("@XMLCONFIG", SqlDbType.VarChar); oPar.Value = xDoc.SelectSingleNode("Respuesta/xmlConfig/CONFIGURACION").OuterXml;

                loSQL.sql_EjecutarProcedimientoXTransaccion(oCmdEjecutar, ref lError, ref sError);
            }
            catch (Exception e)
            {
                lError = 10001;
                sError = e.Message;
            }
        }

        /// <summary>
        /// Asks the cancellation service configured in URLCancelaciones to cancel one UUID with
        /// motive 02, posting JSON with a five-minute timeout. The reply body is wrapped in a
        /// RESPUESTA element, so it must be a well-formed XML fragment with an ERROR element for
        /// callers to read. A body that does not parse ends as 999 with the message.
        /// </summary>
        public XmlDocument GenerarCancelacion(string uuid)
        {
            XmlDocument respuesta = new XmlDocument();
            try
            {
                // The uuid is inserted into the JSON text as is, so it must not contain quotes.
                string jsonrequest = @"{""MOTIVO"": ""02"", ""PETICION"": """ + uuid + "\"}";
                we7Trace.GetInstance.escribir(0, "GenerarCancelacion", jsonrequest);
                var client = new RestClient(System.Configuration.ConfigurationManager.AppSettings["URLCancelaciones"] + "/FEMX/FEMX/CancelarFE/" + gsIdkatios + "/5/usuario1");
                var request = new RestRequest(Method.POST);
                client.Timeout = 300000;
                request.AddHeader("content-type", "application/json");
                request.AddParameter("application/json", jsonrequest, ParameterType.RequestBody);
                IRestResponse response = client.Execute(request);
                we7Trace.GetInstance.escribir(0, "GenerarCancelacion", response.Content);
                respuesta.LoadXml("<RESPUESTA>"+response.Content+"</RESPUESTA>");
            }
            catch (Exception e)
            {
                respuesta.LoadXml("<RESPUESTA><ERROR>999</ERROR>" + "<DESCRIPCION>" + e.Message + "</DESCRIPCION></RESPUESTA>");
            }
            we7Trace.GetInstance.escribir(0, "GenerarCancelacion", respuesta.InnerXml);
            return respuesta;
        }

    }
}
