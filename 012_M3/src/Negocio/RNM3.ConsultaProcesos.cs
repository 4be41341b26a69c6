/*
 * Reads M3 process data for the current tenant (gsIdkatios) from SQL Server and returns it mostly
 * as XML. It also offers two entry points: one registers a process directly and one books a
 * process as a journal transaction. Most failures come back as a RESPUESTA element with ERROR and
 * DESCRIPCION, using 9999 for a caught exception and 1001 when a stored-procedure reader finds an
 * empty RESPUESTA; a few lookups return plain strings instead. Every method that queries directly
 * opens its own GSQL on gsConexion, while registroM3Dir and crearTransaccionDiario run on a
 * command the caller supplies. Some readers strip the RESPUESTA wrapper on success and others keep
 * it, and get_proceso_object and getM3ProcesosByIdM3Retomado build on GetProcesoM3ByIdM3.
 */
using System;
using System.Collections.Generic;
using System.Xml;
using M3.Models.Registro;
using M3.Negocio.Registro;
using ServGenerales.Models.BPM;
using System.Data.SqlClient;
using System.Diagnostics;
using System.Net.Http;
using Newtonsoft.Json;
using System.Data;
using WE8Persistencia;
using WE8Generales;
using Trace;



namespace M3.Negocio
{
    public partial class RNM3
    {
        /// <summary>
        /// Registers in two steps through an M3RegistroRN built from the journal id, the balance
        /// transactions, this RNM3 instance and the tenant id. First, CrearRegistroDirecto prepares
        /// the record from the additional actions and the process. Only if it returns true does
        /// Registro run on the caller's command and GSQL, filling lError, sError and iIdEncabezado
        /// through its ref parameters. A false result gives ERROR 1 and leaves those ref outputs as
        /// the caller passed them; any exception gives ERROR 9999.
        /// </summary>
        public XmlDocument registroM3Dir(string sIDDiario, M3Procesos oM3Procesos, List<AdicAccionesProc> oAdicionales, string sTMAccion, ref long lError, ref string sError, SqlCommand oCmdEjecutar, GSQL loSQL, List<M3TrxSaldos> olM3TrxSaldos, ref double iIdEncabezado)
        {
            XmlDocument xResp;
            try {
                // Passing this gives the registration object access to this instance's state and
                // methods.
                M3RegistroRN oM3RegistroRN = new M3RegistroRN(sIDDiario, olM3TrxSaldos, this, gsIdkatios);
                bool reg = oM3RegistroRN.CrearRegistroDirecto(oAdicionales, oM3Procesos);
                if (reg)
                { 
                    // oM3Procesos is a by-value parameter here, so if Registro replaces the object
                    // through its ref argument, only this local copy changes; changes made to the
                    // object's members remain visible to the caller.
                    xResp = oM3RegistroRN.Registro(ref oM3Procesos, oCmdEjecutar, ref lError, ref sError, loSQL, ref iIdEncabezado);
                }
                else
                {
                    xResp = new XmlDocument();
                    xResp.LoadXml("<RESPUESTA><ERROR>1</ERROR><DESCRIPCION>Error creando registro directo.</DESCRIPCION></RESPUESTA>");
                }
            }
            catch
            {
                xResp = new XmlDocument();
                xResp.LoadXml("<RESPUESTA><ERROR>9999</ERROR><DESCRIPCION>ERROR NO CONTROLADO registroM3Dir</DESCRIPCION></RESPUESTA>");
            }
            return xResp;
        }

        /// <summary>
        /// Books the M3 process as a journal transaction through WE8Generales.RNDiario on the
        /// caller's command and returns RNDiario's XML reply as it comes. The amount is the process
        /// ValorNeto, and the location and hub come from Ubic1 and IDHub. The fixed code 6901, the
        /// active document type and an empty CATEGORIAS element are passed along, and oSQL, null by
        /// default, is handed straight through.
        /// </summary>
        public XmlDocument crearTransaccionDiario(string sIDTrx, M3Procesos oM3Procesos, string sTMAccion, SqlCommand oCmdEjecutar, string sHerencia, string sIDseguimiento, string sPrefDesc = "", GSQL oSQL = null, string kAsociada = "")
        {
            XmlDocument xRespDiario;
            long lError = 0;
            string sError = "";
            try
            {
                WE8Generales.RNDiario oRNDiario = new WE8Generales.RNDiario(gsIdkatios);
                // An empty kAsociada, the default, is filled from the process value named
                // KAsociado; a caller that passes a value skips that lookup. A null kAsociada
                // throws on Equals and ends in the 9999 reply.
                if (kAsociada.Equals(""))
                    kAsociada = getValorDinamicaFromM3Proceso(oM3Procesos, "KAsociado");
                
                // The description passed below is sPrefDesc + " M3 " + sTMAccion: prefix "Reverso"
                // with action "PAGO" gives "Reverso M3 PAGO", while the default empty prefix
                // leaves a leading space, " M3 PAGO". gsNdocActivo is passed only when
                // decimal.TryParse accepts it, so "1500" goes through and "ABC" becomes an empty
                // string.
                Trace.we7Trace.GetInstance.escribir(0, "crearTransaccionDiario", "Entro " + oM3Procesos?.IdM3);

                // The document description is built as TDoc + "-" + NDoc. For example, TDoc "FV"
                // and NDoc "123" give "FV-123".
                // The journal's user document is a number: the gateways' system user (NDoc
                // "PagoEnLinea") books its entries without one (0).
                xRespDiario  = oRNDiario.crearTransaccionDiario(sIDTrx, oM3Procesos.ValorNeto, oM3Procesos.TDoc + "-" + oM3Procesos.NDoc,
                     sPrefDesc + " M3 " + sTMAccion, "6901", "", "", oCmdEjecutar, sHerencia, sIDseguimiento, sTMAccion, "", gsTdocActivo,
                     decimal.TryParse(gsNdocActivo, out decimal _) ? gsNdocActivo : "", "", oM3Procesos.IdM3, "", "<CATEGORIAS></CATEGORIAS>", oM3Procesos.Ubic1.ToString(), oM3Procesos.IDHub.ToString(),
                     kAsociada,oSQL);

                Trace.we7Trace.GetInstance.escribir(0, "crearTransaccionDiario", "Salio " + oM3Procesos?.IdM3);

            }
            catch (Exception ex)
            {
                // The traces use ?. so a null process still logs here with an empty id, but the
                // call reads oM3Procesos members directly, so a null process always ends in this
                // catch.
                Trace.we7Trace.GetInstance.escribir(0, "crearTransaccionDiario", "Salió Error: " + gsIdkatios + "-" + oM3Procesos?.IdM3 + "-" + ex.Message);

                xRespDiario = new XmlDocument();
                xRespDiario.LoadXml("<RESPUESTA><ERROR>9999</ERROR>" +
                  "<DESCRIPCION>ERROR NO CONTROLADO registroM3</DESCRIPCION></RESPUESTA>");
            }

            // Runs on both the success and the error path and logs the whole reply XML.
            Trace.we7Trace.GetInstance.escribir(0, "crearTransaccionDiario", "Salió xRespDiario: " + xRespDiario.OuterXml);
            return xRespDiario;
        }

        /// <summary>
        /// Looks up the id of one named transaction inside the TrxsPPal XML of the M3GENERALES row
        /// named sName. The result is either the IDTRX value or a Spanish error sentence, both
        /// plain strings, so callers must tell them apart by content. Example: for
        /// &lt;TRXPPAL&gt;&lt;TRX TRX="PAGO" IDTRX="15"/&gt;&lt;/TRXPPAL&gt; and sNameTrx "PAGO" it
        /// returns "15"; for "COBRO" it returns the "No existe informacion" message.
        /// </summary>
        public string GetIdTrxPPalByName(string sName, string sNameTrx)
        {
            XmlDocument xTrxPPal = GetTrxPPalFromM3GENERALESByName(sName);
            // Any RESPUESTA/ERROR from the lookup maps to this one fixed message, dropping the
            // code. That includes the 9999 built when the stored text does not parse.
            if (xTrxPPal.SelectSingleNode("/RESPUESTA/ERROR") != null)
            {
                return "Error al obtener la información de base de datos";
            }
            else
            {
                string pIDTrxPPal;
                // Both the TRX element and its IDTRX attribute must exist; if several TRX elements
                // share the name, SelectSingleNode takes the first in document order.
                if (xTrxPPal.SelectSingleNode("/TRXPPAL/TRX[@TRX ='" + sNameTrx + "']") != null && xTrxPPal.SelectSingleNode("/TRXPPAL/TRX[@TRX ='" + sNameTrx + "']/@IDTRX") != null)
                {
                    pIDTrxPPal = xTrxPPal.SelectSingleNode("/TRXPPAL/TRX[@TRX ='" + sNameTrx + "']/@IDTRX").Value;
                }
                else
                {
                    return "Error, No existe informacion de la trx " + sNameTrx;
                }
                return pIDTrxPPal;
            }
        }

        /// <summary>
        /// Reads the TrxsPPal column of the M3GENERALES row matching the tenant and Nombre, and
        /// parses it as an XML document.
        /// </summary>
        public XmlDocument GetTrxPPalFromM3GENERALESByName(string sName)
        {
            XmlDocument xTrx = new XmlDocument();
            GSQL loSQL = new GSQL(gsConexion);
            // variables
            try
            {
                string sSQL = "";
                string sError = "";
                long lError = 0;

                // Single quotes in sName are doubled, so a name like AB'C becomes AB''C and stays
                // inside the SQL literal; a null name searches for the empty string.
                sSQL = "SELECT TrxsPPal " +
                    " FROM M3GENERALES WITH(NOLOCK)" +
                    " WHERE IdLorrinix ='" + gsIdkatios + "' AND Nombre ='" + (sName ?? "").Replace("'", "''") + "'";
                string sRes = loSQL.sql_SeleccionValor(sSQL, ref lError, ref sError);
                // If the returned text is not well-formed XML, LoadXml throws and the catch
                // replaces the reply with the 9999 RESPUESTA.
                xTrx.LoadXml(sRes);
            }
            catch (Exception)
            {
                xTrx.LoadXml("<RESPUESTA><ERROR>9999</ERROR>" +
                      "<DESCRIPCION>ERROR NO CONTROLADO GetIdTrxPPalByName</DESCRIPCION></RESPUESTA>");
            }
            // Sits after the try/catch, so the connection is closed on both paths.
            loSQL.closeConnection();


            return xTrx;
        }

        /// <summary>
        /// Returns Estado and SubEstado from TProcesos for the M3 processes of one journal id. The
        /// join matches the tenant columns and M3PROCESOS.IdM3 against TProcesos.Ctivo. FOR XML
        /// RAW, TYPE makes SQL Server emit each row as a row element with Estado and SubEstado
        /// attributes. The document is returned as sql_SeleccionRegistrosXML gives it, with no
        /// unwrapping.
        /// </summary>
        public XmlDocument GetEstadosActuales(string sIdDiario)
        {
            XmlDocument xRes;
            GSQL loSQL = new GSQL(gsConexion);
            // variables
            try
            {
                string sSQL = "";
                string sError = "";
                long lError = 0;

                sSQL = "SELECT TP.Estado, TP.SubEstado " +
                    " FROM M3PROCESOS M3P WITH(NOLOCK) INNER JOIN TProcesos TP WITH(NOLOCK)" +
                    " ON M3P.IDKATIOS= TP.IDLorrinix AND M3P.IdM3= TP.Ctivo WHERE M3P.IdLorrinix='" + gsIdkatios + "'  AND M3P.IDDiario='" + (sIdDiario ?? "").Replace("'", "''") + "' for xml raw, type ";
                xRes = loSQL.sql_SeleccionRegistrosXML(sSQL, ref lError, ref sError);
            }
            catch
            {
                xRes = new XmlDocument();
                xRes.LoadXml("<RESPUESTA><ERROR>9999</ERROR>" +
                      "<DESCRIPCION>ERROR NO CONTROLADO GetIdTrxPPalByName</DESCRIPCION></RESPUESTA>");
            }
            loSQL.closeConnection();


            return xRes;
        }

        /// <summary>
        /// Same join as GetEstadosActuales, but keyed by IdM3. Each row also carries the process
        /// IdDiario, and only rows whose IdDiarioCierre is null are kept, so a process with a
        /// closing journal set yields no rows.
        /// </summary>
        public XmlDocument getEstadosActualesByIdm3(string sIdM3)
        {
            XmlDocument xRes;
            GSQL loSQL = new GSQL(gsConexion);
            // variables
            try
            {
                string sSQL = "";
                string sError = "";
                long lError = 0;

                sSQL = "SELECT TP.Estado, TP.SubEstado, M3P.IdDiario as IdDiario " +
                    " FROM M3PROCESOS M3P WITH(NOLOCK) INNER JOIN TProcesos TP WITH(NOLOCK)" +
                    " ON M3P.IDKATIOS= TP.IDLorrinix AND M3P.IdM3= TP.Ctivo WHERE M3P.IdLorrinix='" + gsIdkatios + "' " +
                    " AND M3P.IdM3='" + (sIdM3 ?? "").Replace("'", "''") + "' AND M3P.IdDiarioCierre IS NULL for xml raw, type ";
                xRes = loSQL.sql_SeleccionRegistrosXML(sSQL, ref lError, ref sError);
            }
            catch
            {
                xRes = new XmlDocument();
                xRes.LoadXml("<RESPUESTA><ERROR>9999</ERROR>" +
                      "<DESCRIPCION>ERROR NO CONTROLADO GetIdTrxPPalByName</DESCRIPCION></RESPUESTA>");
            }
            loSQL.closeConnection();


            return xRes;
        }

        /// <summary>
        /// Returns the Impuestos XML of the named M3GENERALES row as a string, not a parsed
        /// document. ISNULL turns a NULL column into the empty &lt;IMPUESTOS&gt;&lt;/IMPUESTOS&gt;
        /// element. Failures come back in the same string as RESPUESTA text: the query's own lError
        /// and sError when lError is nonzero, or 9999 with the exception message. Callers therefore
        /// have to parse the string and look for ERROR.
        /// </summary>
        public string GetImpuestosFromM3GENERALESByName(string sName)
        {
            string xTrx;
            GSQL loSQL = new GSQL(gsConexion);
            // variables
            try
            {
                string sSQL = "";
                string sError = "";
                long lError = 0;

                sSQL = "SELECT ISNULL(Impuestos,'<IMPUESTOS></IMPUESTOS>') " +
                    " FROM M3GENERALES WITH(NOLOCK)" +
                    " WHERE IdLorrinix ='" + gsIdkatios + "' AND Nombre ='" + (sName ?? "").Replace("'", "''") + "'";
                xTrx = loSQL.sql_SeleccionValor(sSQL, ref lError, ref sError);
                if (lError != 0)
                {
                    xTrx = "<RESPUESTA><ERROR>" + lError + "</ERROR>" +
                          "<DESCRIPCION>GetImpuestosFromM3GENERALESByName: " + sError + "</DESCRIPCION></RESPUESTA>";
                }
            }
            catch (Exception e)
            {
                xTrx = "<RESPUESTA><ERROR>9999</ERROR>" +
                      "<DESCRIPCION>GetImpuestosFromM3GENERALESByName: " + e.Message + "</DESCRIPCION></RESPUESTA>";
            }
            loSQL.closeConnection();

            return xTrx;
        }

        /// <summary>
        /// Returns the raw ConfigOffline text of the named M3GENERALES row. Unlike the sibling
        /// lookups, its failures are plain text rather than XML: "Error " followed by sError, or
        /// "Error No controlado. " on an exception.
        /// </summary>
        public string GetConfigOfflineFromM3GENERALESByName(string sName)
        {
            string xTrx;
            GSQL loSQL = new GSQL(gsConexion);
            // variables
            try
            {
                string sSQL = "";
                string sError = "";
                long lError = 0;

                sSQL = "SELECT ConfigOffline " +
                    " FROM M3GENERALES WITH(NOLOCK)" +
                    " WHERE IdLorrinix ='" + gsIdkatios + "' AND Nombre ='" + (sName ?? "").Replace("'", "''") + "'";
                xTrx = loSQL.sql_SeleccionValor(sSQL, ref lError, ref sError);
                if (lError != 0)
                {
                    xTrx = "Error " + sError;
                }
            }
            catch
            {
                xTrx = "Error No controlado. ";
            }
            loSQL.closeConnection();

            return xTrx;
        }

        /// <summary>
        /// Runs the stored procedure M3BusquedaByIdDiario with tenant and journal ids. The reader's
        /// result is expected under a RESPUESTA root; on success that wrapper is stripped and the
        /// procedure's own top element becomes the document root. Errors keep the RESPUESTA shape:
        /// the query's lError and sError, 1001 when RESPUESTA has no children, or 9999 on an
        /// exception.
        /// </summary>
        public XmlDocument GetM3ProcesosByIdDiario(string sIdDiario)
        {
            XmlDocument xRes;
            try
            {
                GSQL loSQL = new GSQL(gsConexion);
                long lError = 0;
                string sError = "";
                SqlCommand oCmdEjecutar = loSQL.crearComando(ref lError, ref sError);

                SqlParameter oParameter = new SqlParameter();
                oCmdEjecutar.Parameters.Clear();
                // With CommandType.StoredProcedure, CommandText is the procedure name and the
                // values travel as typed parameters, so the journal id needs no quote doubling,
                // unlike the text queries above.
                oCmdEjecutar.CommandType = CommandType.StoredProcedure;
                oCmdEjecutar.CommandText = "M3BusquedaByIdDiario";

                oParameter = oCmdEjecutar.Parameters.Add("@IDKATIOS", System.Data.SqlDbType.VarChar);
                oParameter.Value = gsIdkatios;

                oParameter = oCmdEjecutar.Parameters.Add("@IDDIARIO", System.Data.SqlDbType.VarChar);
                oParameter.Value = sIdDiario;


                xRes = loSQL.sql_SeleccionRegistrosXMLExplicit(oCmdEjecutar, ref lError, ref sError);
                loSQL.closeConnection();
                // When lError is zero and the result has no RESPUESTA element, SelectSingleNode
                // returns null, HasChildNodes throws, and the catch yields 9999. A nonzero lError
                // short-circuits before that read.
                if (lError != 0 || !xRes.SelectSingleNode("/RESPUESTA").HasChildNodes)
                {
                    xRes = new XmlDocument();                  
                    if (lError != 0)
                    {
                        xRes.LoadXml("<RESPUESTA><ERROR>" + lError + "</ERROR><DESCRIPCION>" + sError + "</DESCRIPCION></RESPUESTA>");
                    } else {
                        xRes.LoadXml("<RESPUESTA><ERROR>1001</ERROR><DESCRIPCION>CONSULTA SIN REGISTROS - GetM3ProcesosByIdDiario</DESCRIPCION></RESPUESTA>");
                    }

                }
                else
                {
                    // LoadXml needs exactly one root, so RESPUESTA must hold a single top element;
                    // two sibling elements at the top make it throw and the catch returns 9999.
                    // Loading into the same document replaces its former content.
                    xRes.LoadXml(xRes.SelectSingleNode("/RESPUESTA").InnerXml);
                }
            }
            catch
            {
                xRes = new XmlDocument();
                xRes.LoadXml("<RESPUESTA><ERROR>9999</ERROR>" +
                      "<DESCRIPCION>ERROR NO CONTROLADO GetM3ProcesosByIdDiario</DESCRIPCION></RESPUESTA>");
                return xRes;

            }

            return xRes;
        }

        // Trae el objeto M3P para un proceso en general
        public M3Procesos get_proceso_object(string sIDM3, string sIdproceso)
        {
            // Returns a loaded M3Procesos or null. An error reply, a reply without /M3P/M3ENC, or
            // an exception from cargarDesdeXML all end in null, so callers must test for null
            // rather than catch. The M3P path fits the unwrapped document GetProcesoM3ByIdM3
            // returns on success, and the result is whatever cargarDesdeXML returns.
            M3Procesos result_m3_proceso = new M3Procesos();
            try
            {
                XmlDocument xRes_M3 = GetProcesoM3ByIdM3(sIDM3, sIdproceso);
                if (xRes_M3.SelectSingleNode("/RESPUESTA/ERROR") == null && xRes_M3.SelectNodes("/M3P/M3ENC").Count > 0)
                {
                    result_m3_proceso = result_m3_proceso.cargarDesdeXML(xRes_M3);
                }
                else {
                    // Thrown only to reach the catch below, which turns it into null like any
                    // other failure.
                    throw new Exception("Error al obtener ProcesoM3");
                }
            }
            catch (Exception)
            {
                result_m3_proceso = null;
            }
            
            return result_m3_proceso;
        }

        /// <summary>
        /// Fetches one M3 process through GET_PROCESOSM3BYID, with typed parameters for tenant,
        /// IdM3, process id and the APLPagosPD bit, which defaults to false. Success strips the
        /// RESPUESTA wrapper as in GetM3ProcesosByIdDiario. Errors give the query's code and text,
        /// 1001 for an empty RESPUESTA, or 9999 on an exception. Entry, query errors, exceptions
        /// and the normal exit are traced, the exit trace holding the whole reply.
        /// </summary>
        public XmlDocument GetProcesoM3ByIdM3(string sIDM3, string sIDProceso, bool APLPagosPD = false)
        {
            GSQL loSQL = new GSQL(gsConexion);
            long lError = 0;
            string sError = "";
            XmlDocument xRes;
            try
            {
                Trace.we7Trace.GetInstance.escribir(0, "GetProcesoM3ByIdM3", "ENTRO: " + gsIdkatios + " " + sIDM3 + " " + sIDProceso + " " + APLPagosPD.ToString());

                SqlCommand oCmdEjecutar = loSQL.crearComando(ref lError, ref sError);
                SqlParameter oParameter = new SqlParameter();
                oCmdEjecutar.Parameters.Clear();
                oCmdEjecutar.CommandType = CommandType.StoredProcedure;
                oCmdEjecutar.CommandText = "GET_PROCESOSM3BYID";

                oParameter = oCmdEjecutar.Parameters.Add("@iIdLorrinix", System.Data.SqlDbType.VarChar);
                oParameter.Value = gsIdkatios;

                oParameter = oCmdEjecutar.Parameters.Add("@iIdM3", System.Data.SqlDbType.VarChar);
                oParameter.Value = sIDM3;

                oParameter = oCmdEjecutar.Parameters.Add("@iIDProceso", System.Data.SqlDbType.VarChar);
                oParameter.Value = sIDProceso;

                oParameter = oCmdEjecutar.Parameters.Add("@APLPagosPD", System.Data.SqlDbType.Bit);
                oParameter.Value = APLPagosPD;

                xRes = loSQL.sql_SeleccionRegistrosXMLExplicit(oCmdEjecutar, ref lError, ref sError);
                loSQL.closeConnection();
                if (lError != 0 || !xRes.SelectSingleNode("/RESPUESTA").HasChildNodes)
                {
                    xRes = new XmlDocument();
                    if (lError != 0)
                    {
                        Trace.we7Trace.GetInstance.escribir(0, "GetProcesoM3ByIdM3", "sERROR: " + sError);
                        xRes.LoadXml("<RESPUESTA><ERROR>" + lError + "</ERROR><DESCRIPCION>" + sError + "</DESCRIPCION></RESPUESTA>");
                    }
                    else
                    {
                        xRes.LoadXml("<RESPUESTA><ERROR>1001</ERROR><DESCRIPCION>CONSULTA SIN REGISTROS - GetProcesoM3ByIdM3</DESCRIPCION></RESPUESTA>");
                    }

                }
                else
                {
                    xRes.LoadXml(xRes.SelectSingleNode("/RESPUESTA").InnerXml);
                }
            }
            catch (Exception e)
            {
                xRes = new XmlDocument();
                // The line number comes from the innermost stack frame and goes only to the trace,
                // not to the reply; GetFileLineNumber gives 0 when no symbol file is available.
                int linea = new StackTrace(e, true).GetFrame(0).GetFileLineNumber();
                string xMensTrace = "Linea: " + linea + " - Mensaje: " + e.Message;
                Trace.we7Trace.GetInstance.escribir(0, "GetProcesoM3ByIdM3", "CATCH: " + xMensTrace + " - " + sError);
                xRes.LoadXml("<RESPUESTA><ERROR>9999</ERROR>" +
                      "<DESCRIPCION>ERROR NO CONTROLADO GetProcesoM3ByIdM3</DESCRIPCION></RESPUESTA>");
                // Returning here skips the SALIO trace, so a failed call is logged only as CATCH.
                return xRes;

            }

            Trace.we7Trace.GetInstance.escribir(0, "GetProcesoM3ByIdM3", "SALIO: " + xRes.OuterXml);

            return xRes;
        }

        /// <summary>
        /// Lists M3 processes between two dates through SP_GetProcesosM3ByFechas. The dates are
        /// passed as text and sIdProceso is optional. Unlike GetProcesoM3ByIdM3, it keeps the
        /// RESPUESTA root on success, so callers read rows under /RESPUESTA and detect errors by a
        /// RESPUESTA/ERROR child.
        /// </summary>
        public XmlDocument GetProcesosM3ByFechas(string sFechaI, string sFechaF, string sIdProceso = null)
        {
            GSQL loSQL = new GSQL(gsConexion);
            long lError = 0;
            string sError = "";
            XmlDocument xRes;
            try
            {
                Trace.we7Trace.GetInstance.escribir(0, "GetProcesosM3ByFechas", "ENTRO");

                SqlCommand oCmdEjecutar = loSQL.crearComando(ref lError, ref sError);
                SqlParameter oParameter = new SqlParameter();
                oCmdEjecutar.Parameters.Clear();
                oCmdEjecutar.CommandType = CommandType.StoredProcedure;
                oCmdEjecutar.CommandText = "SP_GetProcesosM3ByFechas";

                oParameter = oCmdEjecutar.Parameters.Add("@IdLorrinix", System.Data.SqlDbType.VarChar);
                oParameter.Value = gsIdkatios;

                oParameter = oCmdEjecutar.Parameters.Add("@FechaI", System.Data.SqlDbType.VarChar);
                oParameter.Value = sFechaI;

                oParameter = oCmdEjecutar.Parameters.Add("@FechaS", System.Data.SqlDbType.VarChar);
                oParameter.Value = sFechaF;

                oParameter = oCmdEjecutar.Parameters.Add("@IDProceso", System.Data.SqlDbType.VarChar);
                oParameter.Value = sIdProceso;

                xRes = loSQL.sql_SeleccionRegistrosXMLExplicit(oCmdEjecutar, ref lError, ref sError);
                loSQL.closeConnection();
                if (lError != 0 || !xRes.SelectSingleNode("/RESPUESTA").HasChildNodes)
                {
                    xRes = new XmlDocument();
                    if (lError != 0)
                    {
                        Trace.we7Trace.GetInstance.escribir(0, "GetProcesosM3ByFechas", "sERROR: " + sError);
                        xRes.LoadXml("<RESPUESTA><ERROR>" + lError + "</ERROR><DESCRIPCION>" + sError + "</DESCRIPCION></RESPUESTA>");
                    }
                    else
                    {
                        xRes.LoadXml("<RESPUESTA><ERROR>1001</ERROR><DESCRIPCION>CONSULTA SIN REGISTROS - GetProcesosM3ByFechas</DESCRIPCION></RESPUESTA>");
                    }

                }
            }
            catch (Exception e)
            {
                xRes = new XmlDocument();
                Trace.we7Trace.GetInstance.escribir(0, "GetProcesosM3ByFechas", "CATCH: " + e.Message + " " + sError);
                xRes.LoadXml("<RESPUESTA><ERROR>9999</ERROR>" +
                      "<DESCRIPCION>ERROR NO CONTROLADO GetProcesosM3ByFechas</DESCRIPCION></RESPUESTA>");
                return xRes;

            }

            Trace.we7Trace.GetInstance.escribir(0, "GetProcesosM3ByFechas", "SALIO");

            return xRes;
        }

        /// <summary>
        /// Looks up a process in two steps. First, getIdM3ByIdM3Retomado maps the resumed id to an
        /// IdM3, returned as the text of RESPUESTA through the V2 reader. Then that IdM3 is loaded
        /// with GetProcesoM3ByIdM3 using "*" as the process id, so the final reply takes that
        /// method's shapes. Only lError is checked after the first step.
        /// </summary>
        public XmlDocument getM3ProcesosByIdM3Retomado(string idM3Retomado)
        {
            XmlDocument xRes;
            try
            {
                GSQL loSQL = new GSQL(gsConexion);
                long lError = 0;
                string sError = "";
                SqlCommand oCmdEjecutar = loSQL.crearComando(ref lError, ref sError);

                SqlParameter oParameter = new SqlParameter();
                oCmdEjecutar.Parameters.Clear();
                oCmdEjecutar.CommandType = CommandType.StoredProcedure;
                oCmdEjecutar.CommandText = "getIdM3ByIdM3Retomado";

                oParameter = oCmdEjecutar.Parameters.Add("@IDKATIOS", System.Data.SqlDbType.VarChar);
                oParameter.Value = gsIdkatios;

                oParameter = oCmdEjecutar.Parameters.Add("@IDM3RETOMADO", System.Data.SqlDbType.VarChar);
                oParameter.Value = idM3Retomado;


                xRes = loSQL.sql_SeleccionRegistrosXMLExplicitV2(oCmdEjecutar, ref lError, ref sError);
                loSQL.closeConnection();
                if (lError != 0)
                {
                    xRes = new XmlDocument();
                    xRes.LoadXml("<RESPUESTA><ERROR>" + lError + "</ERROR><DESCRIPCION>" + sError + "</DESCRIPCION></RESPUESTA>");
                }
                else
                {

                    //# Nuevo el <IdM3Retomado> deberia encontrarse al menos 1 registro, pero en el caso 
                    //# puntual del mp_reversa y mp_cargarm3, este sería desconocido.
                    if (xRes.SelectSingleNode("/RESPUESTA") != null && xRes.SelectSingleNode("/RESPUESTA").InnerText != "")
                    {
                        // Example: a first reply of <RESPUESTA>123</RESPUESTA> loads process 123.
                        // InnerText joins all text under RESPUESTA, so child elements holding text
                        // would be concatenated into a single id.
                        xRes = GetProcesoM3ByIdM3(xRes.SelectSingleNode("/RESPUESTA").InnerText, "*");
                    }
                    else {
                        xRes = new XmlDocument();
                        // An absent or empty id gives ERROR 2 with no DESCRIPCION element, so
                        // there is no message to read from it.
                        xRes.LoadXml("<RESPUESTA><ERROR>2</ERROR></RESPUESTA>");
                    }

                }
            }
            catch
            {
                xRes = new XmlDocument();
                xRes.LoadXml("<RESPUESTA><ERROR>9999</ERROR>" +
                      "<DESCRIPCION>ERROR NO CONTROLADO GetProcesoM3ByIdM3</DESCRIPCION></RESPUESTA>");
                return xRes;

            }

            return xRes;
        }

        // Busqueda de procesos m3 por su id de diario
        public XmlDocument m3_getProcesoM3ByIdDiario(string id_diario)
        {
            // Same flow as GetM3ProcesosByIdDiario, but runs M3_GETPROCESOSM3BYIDDIARIO: typed
            // tenant and journal parameters, RESPUESTA stripped on success, 1001 on no rows, the
            // query's code on error, and 9999 on an exception.
            XmlDocument xRes;
            try
            {
                GSQL loSQL = new GSQL(gsConexion);
                long lError = 0;
                string sError = "";
                SqlCommand oCmdEjecutar = loSQL.crearComando(ref lError, ref sError);

                SqlParameter oParameter = new SqlParameter();
                oCmdEjecutar.Parameters.Clear();
                oCmdEjecutar.CommandType = CommandType.StoredProcedure;
                oCmdEjecutar.CommandText = "M3_GETPROCESOSM3BYIDDIARIO";

                oParameter = oCmdEjecutar.Parameters.Add("@IDKATIOS", System.Data.SqlDbType.VarChar);
                oParameter.Value = gsIdkatios;

                oParameter = oCmdEjecutar.Parameters.Add("@IDDIARIO", System.Data.SqlDbType.VarChar);
                oParameter.Value = id_diario;


                xRes = loSQL.sql_SeleccionRegistrosXMLExplicit(oCmdEjecutar, ref lError, ref sError);
                loSQL.closeConnection();
                if (lError != 0 || !xRes.SelectSingleNode("/RESPUESTA").HasChildNodes)
                {
                    xRes = new XmlDocument();
                    if (lError != 0)
                    {
                        xRes.LoadXml("<RESPUESTA><ERROR>" + lError + "</ERROR><DESCRIPCION>" + sError + "</DESCRIPCION></RESPUESTA>");
                    }
                    else {
                        xRes.LoadXml("<RESPUESTA><ERROR>1001</ERROR><DESCRIPCION>CONSULTA SIN REGISTROS - m3_getProcesoM3ByIdDiario</DESCRIPCION></RESPUESTA>");
                    }

                }
                else
                {
                    xRes.LoadXml(xRes.SelectSingleNode("/RESPUESTA").InnerXml);
                }
            }
            catch
            {
                xRes = new XmlDocument();
                xRes.LoadXml("<RESPUESTA><ERROR>9999</ERROR>" +
                      "<DESCRIPCION>ERROR NO CONTROLADO GetProcesoM3ByIdM3</DESCRIPCION></RESPUESTA>");
                return xRes;

            }

            return xRes;
        }

        /// <summary>
        /// Reads the grouped process for one individual journal id through the procedure of the
        /// same name, using the V2 reader. It checks that RESPUESTA exists before reading its
        /// children, so a missing node becomes a 9999 reply instead of an exception. Otherwise the
        /// reply shapes match GetM3ProcesosByIdDiario. Unlike its siblings, it puts the exception's
        /// line and message into the reply's DESCRIPCION.
        /// </summary>
        public XmlDocument getProcesoAgrupadoByDiarioIndividual(string id_diario)
        {
            GSQL loSQL = new GSQL(gsConexion);
            Trace.we7Trace.GetInstance.escribir(TipoL.Info, "getProcesoAgrupadoByDiarioIndividual", "Entro: " + id_diario);
            XmlDocument xRes;
            try
            {
                long lError = 0;
                string sError = "";
                SqlCommand oCmdEjecutar = loSQL.crearComando(ref lError, ref sError);

                SqlParameter oParameter = new SqlParameter();
                oCmdEjecutar.Parameters.Clear();
                oCmdEjecutar.CommandType = CommandType.StoredProcedure;
                oCmdEjecutar.CommandText = "getProcesoAgrupadoByDiarioIndividual";

                oParameter = oCmdEjecutar.Parameters.Add("@IDKATIOS", System.Data.SqlDbType.VarChar);
                oParameter.Value = gsIdkatios;

                oParameter = oCmdEjecutar.Parameters.Add("@IDDIARIO", System.Data.SqlDbType.VarChar);
                oParameter.Value = id_diario;


                xRes = loSQL.sql_SeleccionRegistrosXMLExplicitV2(oCmdEjecutar, ref lError, ref sError);
                
                if (xRes.SelectSingleNode("/RESPUESTA") != null)
                {
                    if (lError != 0 || !xRes.SelectSingleNode("/RESPUESTA").HasChildNodes)
                    {
                        xRes = new XmlDocument();
                        if (lError != 0)
                        {
                            xRes.LoadXml("<RESPUESTA><ERROR>" + lError + "</ERROR><DESCRIPCION>" + sError + "</DESCRIPCION></RESPUESTA>");
                        }
                        else
                        {
                            xRes.LoadXml("<RESPUESTA><ERROR>1001</ERROR><DESCRIPCION>CONSULTA SIN REGISTROS - getProcesoAgrupadoByDiarioIndividual</DESCRIPCION></RESPUESTA>");
                        }

                    }
                    else
                    {
                        xRes.LoadXml(xRes.SelectSingleNode("/RESPUESTA").InnerXml);
                    }
                }
                else {
                    // Loading into the existing document replaces whatever the reader returned.
                    xRes.LoadXml("<RESPUESTA><ERROR>9999</ERROR><DESCRIPCION>Nodo respuesta no retornado</DESCRIPCION></RESPUESTA>");
                }
            }
            catch (Exception e)
            {
                xRes = new XmlDocument();
                int linea = new StackTrace(e, true).GetFrame(0).GetFileLineNumber();
                string xMensTrace = "Linea: " + linea + " - Mensaje: " + e.Message;
                Trace.we7Trace.GetInstance.escribir(0, "GetProcesoM3ByIdM3", "CATCH: " + xMensTrace);
                xRes.LoadXml("<RESPUESTA><ERROR>9999</ERROR><DESCRIPCION>ERROR NO CONTROLADO getProcesoAgrupadoByDiarioIndividual: " + xMensTrace + "</DESCRIPCION></RESPUESTA>");
                return xRes;

            }

            Trace.we7Trace.GetInstance.escribir(TipoL.Info, "getProcesoAgrupadoByDiarioIndividual", "Salio: " +id_diario + " - xResp: " + xRes.OuterXml);
            loSQL.closeConnection();
            return xRes;
        }

        /// <summary>
        /// Runs GET_INFOREGISTROENPROCESO for one process id. Like GetProcesosM3ByFechas, it keeps
        /// the RESPUESTA root on success, so rows are read under /RESPUESTA; error replies use the
        /// same 1001, query-code and 9999 shapes.
        /// </summary>
        public XmlDocument get_RegistrosEnProceso(string sIDProceso)
        {
            XmlDocument xRes;
            try
            {
                GSQL loSQL = new GSQL(gsConexion);
                long lError = 0;
                string sError = "";
                SqlCommand oCmdEjecutar = loSQL.crearComando(ref lError, ref sError);

                SqlParameter oParameter = new SqlParameter();
                oCmdEjecutar.Parameters.Clear();
                oCmdEjecutar.CommandType = CommandType.StoredProcedure;
                oCmdEjecutar.CommandText = "GET_INFOREGISTROENPROCESO";

                oParameter = oCmdEjecutar.Parameters.Add("@IDKATIOS", System.Data.SqlDbType.VarChar);
                oParameter.Value = gsIdkatios;

                oParameter = oCmdEjecutar.Parameters.Add("@IDPROCESO", System.Data.SqlDbType.VarChar);
                oParameter.Value = sIDProceso;

                xRes = loSQL.sql_SeleccionRegistrosXMLExplicit(oCmdEjecutar, ref lError, ref sError);
                loSQL.closeConnection();
                if (lError != 0 || !xRes.SelectSingleNode("/RESPUESTA").HasChildNodes)
                {
                    xRes = new XmlDocument();
                    if (lError != 0)
                    {
                        xRes.LoadXml("<RESPUESTA><ERROR>" + lError + "</ERROR><DESCRIPCION>" + sError + "</DESCRIPCION></RESPUESTA>");
                    }
                    else
                    {
                        xRes.LoadXml("<RESPUESTA><ERROR>1001</ERROR><DESCRIPCION>CONSULTA SIN REGISTROS - get_RegistrosEnProceso</DESCRIPCION></RESPUESTA>");
                    }

                }
            }
            catch
            {
                xRes = new XmlDocument();
                xRes.LoadXml("<RESPUESTA><ERROR>9999</ERROR>" +
                      "<DESCRIPCION>ERROR NO CONTROLADO GetProcesoM3ByIdM3</DESCRIPCION></RESPUESTA>");
                return xRes;

            }

            return xRes;
        }

        /// <summary>
        /// Same handling as get_RegistrosEnProceso, but runs GET_INFOREGISTROS. The two differ only
        /// in the procedure called, so changes to the reply handling should be kept in step between
        /// them.
        /// </summary>
        public XmlDocument get_Registros(string sIDProceso)
        {
            XmlDocument xRes;
            try
            {
                GSQL loSQL = new GSQL(gsConexion);
                long lError = 0;
                string sError = "";
                SqlCommand oCmdEjecutar = loSQL.crearComando(ref lError, ref sError);

                SqlParameter oParameter = new SqlParameter();
                oCmdEjecutar.Parameters.Clear();
                oCmdEjecutar.CommandType = CommandType.StoredProcedure;
                oCmdEjecutar.CommandText = "GET_INFOREGISTROS";

                oParameter = oCmdEjecutar.Parameters.Add("@IDKATIOS", System.Data.SqlDbType.VarChar);
                oParameter.Value = gsIdkatios;

                oParameter = oCmdEjecutar.Parameters.Add("@IDPROCESO", System.Data.SqlDbType.VarChar);
                oParameter.Value = sIDProceso;

                xRes = loSQL.sql_SeleccionRegistrosXMLExplicit(oCmdEjecutar, ref lError, ref sError);
                loSQL.closeConnection();
                if (lError != 0 || !xRes.SelectSingleNode("/RESPUESTA").HasChildNodes)
                {
                    xRes = new XmlDocument();
                    if (lError != 0)
                    {
                        xRes.LoadXml("<RESPUESTA><ERROR>" + lError + "</ERROR><DESCRIPCION>" + sError + "</DESCRIPCION></RESPUESTA>");
                    }
                    else
                    {
                        xRes.LoadXml("<RESPUESTA><ERROR>1001</ERROR><DESCRIPCION>CONSULTA SIN REGISTROS - get_RegistrosEnProceso</DESCRIPCION></RESPUESTA>");
                    }

                }
            }
            catch
            {
                xRes = new XmlDocument();
                xRes.LoadXml("<RESPUESTA><ERROR>9999</ERROR>" +
                      "<DESCRIPCION>ERROR NO CONTROLADO GetProcesoM3ByIdM3</DESCRIPCION></RESPUESTA>");
                return xRes;

            }

            return xRes;
        }
    }
}
