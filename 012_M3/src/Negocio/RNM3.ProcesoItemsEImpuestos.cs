/*
 * Runs SQL Server stored procedures to read the transaction-processing dictionary and to insert or
 * delete process headers, item headers, item detail rows and item tax lines, and reports each
 * outcome as a RESPUESTA XML document holding an ERROR code and a DESCRIPCION.
 * getListaDiccionarioProc is the only method that creates and closes its own GSQL command; it
 * hands the raw result to getListaDiccionarioProcDesdeXML, which turns it into a list of
 * M3TrxSaldos. Every other public method takes a SqlCommand and GSQL from the caller, so the
 * caller owns the connection and can chain several of these calls on one command. Each method
 * clears the parameters and resets CommandType and CommandText before binding, so values from an
 * earlier call on the same command do not carry over. Status also flows back through the ref
 * lError and sError pair, where 0 means success. M3_AddM3ProcesoEncItems calls
 * M3_AUM3PDinamByActividad once for each dynamic activity entry of an item, on the same command.
 */
using System;
using System.Collections.Generic;
using System.Web;
using WE8Persistencia;
using System.Data.SqlClient;
using System.Data;
using Trace;
using System.Xml;
using M3.Models.Configuracion;
using M3.Models.Registro;
using System.IO;
using ServGenerales.Models.BPM;
using Personas.Models;


namespace M3.Negocio
{
    public partial class RNM3
    {
        /// <summary>
        /// Calls SP_GETM3TrxProcesamiento for this instance's gsIdkatios and the given action, and
        /// replaces olM3TrxSaldos with the converted rows. The returned ERROR is 0 on success,
        /// 10001 if no command could be created, 10003 if conversion failed (the list is then set
        /// to empty), the database code when the procedure fails, 10002 for an exception while
        /// executing, and 9999 for any other exception. On the 10001, database-error and exception
        /// paths, olM3TrxSaldos keeps whatever the caller passed in.
        /// </summary>
        private XmlDocument getListaDiccionarioProc(ref List<M3TrxSaldos> olM3TrxSaldos, String sTMAccion)
        {
            // Used only by the outer catch; every other path returns respuestaInsert.
            XmlDocument xDoc = new XmlDocument();
            try
            {
                long ilError = 0;
                string isError = "";
                // This GSQL opens its own connection, so the normal success and error returns
                // below call closeConnection before leaving.
                GSQL lSQL = new GSQL(gsConexion);
                // crearComando reports a failure by returning null and filling ilError and
                // isError, which is checked next.
                SqlCommand lCmdEjecutar = lSQL.crearComando(ref ilError, ref isError);
                SqlParameter parametro = new SqlParameter();
                XmlDocument respuestaInsert = new XmlDocument();

                we7Trace.GetInstance.escribir((int)we7Trace.enumNivel.DEBUG, "getListaDiccionarioProc", "Entró");
                // Returns code 10001 without running anything.
                if (lCmdEjecutar == null)
                {
                    lSQL.closeConnection();
                    respuestaInsert.LoadXml("<RESPUESTA><ERROR>10001</ERROR><DESCRIPCION>ERROR, COMANDO TRANSACCIONAL NULL getListaDiccionarioProc</DESCRIPCION></RESPUESTA>");
                    return respuestaInsert;
                }


                try
                {
                    // Parameters are cleared even on a fresh command, the same pattern every
                    // method here uses before binding.
                    lCmdEjecutar.Parameters.Clear();
                    lCmdEjecutar.CommandType = CommandType.StoredProcedure;
                    lCmdEjecutar.CommandText = "SP_GETM3TrxProcesamiento";
                    //iIdLorrinix varchar(100),	
                    parametro = lCmdEjecutar.Parameters.Add("@iIdLorrinix", SqlDbType.VarChar);
                    parametro.Value = this.gsIdkatios;
                    //iTMAccion varchar(100),	
                    parametro = lCmdEjecutar.Parameters.Add("@iTMAccion", SqlDbType.VarChar);
                    parametro.Value = sTMAccion;
                    // Result rows come back as XML under a RESPUESTA root; a nonzero ilError means
                    // the call failed.
                    respuestaInsert = lSQL.sql_SeleccionRegistrosXMLExplicit(lCmdEjecutar, ref ilError, ref isError, false, false);

                    if (ilError == 0)
                    {
                        // The converter rewrites respuestaInsert in place, and the next line
                        // overwrites it with the success message, so the row data survives only in
                        // olM3TrxSaldos.
                        olM3TrxSaldos = getListaDiccionarioProcDesdeXML(respuestaInsert);
                        respuestaInsert.LoadXml("<RESPUESTA><ERROR>0</ERROR><DESCRIPCION></DESCRIPCION></RESPUESTA>");
                        // Null means the conversion threw an exception. An empty result set gives
                        // an empty list and still counts as success.
                        if (olM3TrxSaldos == null)
                        {
                            olM3TrxSaldos = new List<M3TrxSaldos>();
                            respuestaInsert.LoadXml("<RESPUESTA><ERROR>10003</ERROR><DESCRIPCION>ERROR AL CONVERTIR DE XML A OBJECTO GET LISTADICCIONARPROC</DESCRIPCION></RESPUESTA>");
                            lSQL.closeConnection();
                            return respuestaInsert;
                        }
                    }
                    else
                    {
                        // The database code and message are passed through, and the method name is
                        // added so the source can be traced.
                        respuestaInsert.LoadXml("<RESPUESTA><ERROR>" + Convert.ToString(ilError) + "</ERROR><DESCRIPCION>" + isError + " getListaDiccionarioProc </DESCRIPCION></RESPUESTA>");
                        lSQL.closeConnection();
                        return respuestaInsert;
                    }

                    lSQL.closeConnection();
                    return respuestaInsert;

                }
                catch (Exception e)
                {
                    // Logs the exception text and answers 10002.
                    we7Trace.GetInstance.escribir((int)we7Trace.enumNivel.ERROR, "verificarCorreo", "Salió Error: " + e.Message);
                    respuestaInsert.LoadXml("<RESPUESTA><ERROR>10002</ERROR><DESCRIPCION>ERROR EJECUTANDO SENTENCIA getListaDiccionarioProc</DESCRIPCION></RESPUESTA>");
                    return respuestaInsert;
                }
            }
            catch
            {
                // Reached for exceptions thrown outside the inner try, such as while building GSQL
                // or the command, and returns code 9999.
                xDoc.LoadXml("<RESPUESTA><ERROR>9999</ERROR><DESCRIPCION>ERROR NO CONTROLADO getListaDiccionarioProc getListaDiccionarioProc</DESCRIPCION></RESPUESTA>");
            }
            return xDoc;
        }

        /// <summary>
        /// Renames the RESPUESTA root to olM3DicProcesamiento so an XmlSerializer for encM3Dic can
        /// read the document, then returns its M3TrxSaldos list. For example,
        /// "&lt;RESPUESTA&gt;&lt;row/&gt;&lt;/RESPUESTA&gt;" becomes
        /// "&lt;olM3DicProcesamiento&gt;&lt;row/&gt;&lt;/olM3DicProcesamiento&gt;" before it is
        /// deserialized. The caller's document is changed in place. Any exception, including a
        /// missing root after the rename, makes it return null, and the caller treats null as a
        /// conversion error.
        /// </summary>
        private List<M3TrxSaldos> getListaDiccionarioProcDesdeXML(XmlDocument xmlData)
        {
            try
            {
                encM3Dic olencM3Dic = new encM3Dic();
                // The replacement works on the whole text, so every RESPUESTA tag is renamed. The
                // third Replace handles the self-closing root that an empty result produces.
                xmlData.LoadXml(xmlData.OuterXml.Replace("<RESPUESTA>", "<olM3DicProcesamiento>").Replace("</RESPUESTA>", "</olM3DicProcesamiento>").Replace("<RESPUESTA />", "<olM3DicProcesamiento />"));
                string xml = xmlData.OuterXml;

                // A root with no children means no rows, so an empty list is returned and the
                // serializer is not run.
                if (xmlData.SelectSingleNode("/olM3DicProcesamiento").HasChildNodes)
                {
                    // The serializer reads the rewritten text as UTF-8 bytes from memory.
                    using (MemoryStream memStream = new MemoryStream(System.Text.Encoding.UTF8.GetBytes(xml)))
                    {
                        System.Xml.Serialization.XmlSerializer serializer = new System.Xml.Serialization.XmlSerializer(olencM3Dic.GetType());

                        olencM3Dic = (encM3Dic)serializer.Deserialize(memStream);
                    }

                    return olencM3Dic.M3TrxSaldos;
                }
                else
                {
                    olencM3Dic.M3TrxSaldos = new List<M3TrxSaldos>();
                    return olencM3Dic.M3TrxSaldos;
                }

            }
            catch (Exception)
            {
                return null;
            }
        }

        /// <summary>
        /// Inserts a process header through ADDM3PROCESOS on the caller's command, binding this
        /// instance's gsIdkatios and the header fields of oM3Procesos. If the procedure's RESPUESTA
        /// text parses to 90, the method sets both Ubic1 and M3FTrabajo.IdUbicPre to 90 on the
        /// caller's object. The returned XML reflects only lError and sError. On an exception it
        /// sets lError to 10002 and logs the message, the inner exception and every bound value.
        /// </summary>
        public XmlDocument M3_AddM3Proceso(ref M3Procesos oM3Procesos, SqlCommand oCmdEjecutar , ref long lError, ref string sError, GSQL loSQL)
        {
            XmlDocument respuestaInsert = new XmlDocument();
            SqlParameter parametro = new SqlParameter();
            try { 
            // Clears the parameters left on the shared command by whichever method used it before.
            oCmdEjecutar.Parameters.Clear();
            oCmdEjecutar.CommandType = CommandType.StoredProcedure;
            oCmdEjecutar.CommandText = "ADDM3PROCESOS";
            //iIdLorrinix varchar(100),	
                parametro = oCmdEjecutar.Parameters.Add("@iIdLorrinix", SqlDbType.VarChar);
                parametro.Value = this.gsIdkatios;
                //iIdM3 varchar(100),	
                parametro = oCmdEjecutar.Parameters.Add("@iIdM3", SqlDbType.VarChar);
                parametro.Value = oM3Procesos.IdM3;
                //iTMIdProceso varchar(100),	
                parametro = oCmdEjecutar.Parameters.Add("@iTMIdProceso", SqlDbType.VarChar);
                parametro.Value = oM3Procesos.TMIdProceso;
                // SqlDbType.Date carries only the date part of Fecha to the procedure.
                parametro = oCmdEjecutar.Parameters.Add("@iFecha", SqlDbType.Date);
                parametro.Value = oM3Procesos.Fecha;
                //iTipoTercero int,
                parametro = oCmdEjecutar.Parameters.Add("@iTipoTercero", SqlDbType.Int);
                parametro.Value = oM3Procesos.TipoTercero;
                //iTDoc varchar(30),
                parametro = oCmdEjecutar.Parameters.Add("@iTDoc", SqlDbType.VarChar);
                parametro.Value = oM3Procesos.TDoc;
                //iNDoc varchar(30),
                parametro = oCmdEjecutar.Parameters.Add("@iNDoc", SqlDbType.VarChar);
                parametro.Value = oM3Procesos.NDoc;
                parametro = oCmdEjecutar.Parameters.Add("@iUbic1", SqlDbType.Decimal);
                parametro.Value = oM3Procesos.Ubic1;
                parametro = oCmdEjecutar.Parameters.Add("@iUbic2", SqlDbType.Decimal);
                parametro.Value = oM3Procesos.Ubic2;
                parametro = oCmdEjecutar.Parameters.Add("@iValorNeto", SqlDbType.Decimal);
                parametro.Value = oM3Procesos.ValorNeto;
                parametro = oCmdEjecutar.Parameters.Add("@iValor", SqlDbType.Decimal);
                parametro.Value = oM3Procesos.Valor;
                //iIDDiario decimal(18,0), 
                parametro = oCmdEjecutar.Parameters.Add("@iIDDiario", SqlDbType.Decimal);
                parametro.Value = oM3Procesos.IDDiario;
                parametro = oCmdEjecutar.Parameters.Add("@iIDhub", SqlDbType.Decimal);
                parametro.Value = oM3Procesos.IDHub;
                parametro = oCmdEjecutar.Parameters.Add("@iValOtraClasi", SqlDbType.Decimal);
                parametro.Value = oM3Procesos.ValOtraClasi;


            // Unlike the other inserts, this uses the V2 selection, because the procedure's answer
            // is read back on the next line.
            respuestaInsert = loSQL.sql_SeleccionRegistrosXMLExplicitV2(oCmdEjecutar, ref lError, ref sError, false, false);
                // InnerText joins the text of every node under RESPUESTA. For example, "90" parses
                // to 90 and takes the branch, while "12" does not. A missing RESPUESTA node or
                // text that is not a number throws, which ends in the catch with lError set to
                // 10002.
                if (Double.Parse(respuestaInsert.SelectSingleNode("RESPUESTA").InnerText)== 90)
                {
                    // The caller sees these two values changed after the call returns.
                    oM3Procesos.Ubic1 = 90;
                    oM3Procesos.M3FTrabajo.IdUbicPre = 90;
                }
                    

                // The procedure's answer is discarded here, and the status message is built only
                // from lError and sError.
                respuestaInsert = new XmlDocument();
                if (lError == 0)
                {
                    respuestaInsert.LoadXml("<RESPUESTA><ERROR>0</ERROR><DESCRIPCION></DESCRIPCION></RESPUESTA>");
                }
                else
                {
                    respuestaInsert.LoadXml("<RESPUESTA><ERROR>" + Convert.ToString(lError) + "</ERROR><DESCRIPCION>" + sError + "</DESCRIPCION></RESPUESTA>");
                }
            }catch (Exception e){
                respuestaInsert = new XmlDocument();
                lError = 10002;
                respuestaInsert.LoadXml("<RESPUESTA><ERROR>10002</ERROR><DESCRIPCION>ERROR NO CONTROLADO EN M3_AddM3Proceso</DESCRIPCION></RESPUESTA>");

                we7Trace.GetInstance.escribir((int)we7Trace.enumNivel.ERROR, "M3_AddM3Proceso", "ERROR: " + e.Message);
                we7Trace.GetInstance.escribir((int)we7Trace.enumNivel.ERROR, "M3_AddM3Proceso", "InnerException: " + e.InnerException);
                // Logs the full parameter list so a failing insert can be reproduced from the log.
                we7Trace.GetInstance.escribir((int)we7Trace.enumNivel.ERROR, "M3_AddM3Proceso", "Parametros: " + oM3Procesos.IdM3 + "," + oM3Procesos.TMIdProceso + "," + oM3Procesos.Fecha + "," + oM3Procesos.TipoTercero + "," + oM3Procesos.TDoc + "," + oM3Procesos.NDoc + "," + oM3Procesos.Ubic1 + "," + oM3Procesos.Ubic2 + "," + oM3Procesos.ValorNeto + "," + oM3Procesos.Valor + "," + oM3Procesos.IDDiario + "," + oM3Procesos.IDHub + "," + oM3Procesos.ValOtraClasi);


            }
            return respuestaInsert;
        }

        /// <summary>
        /// Inserts an item header through ADDM3PENCITEMS, then writes each of the item's
        /// M3PDinamByActividad entries through M3_AUM3PDinamByActividad, tagged with the item ID
        /// and "PRODUCTO". Both steps reuse oCmdEjecutar, which works only because each call clears
        /// and rebinds its parameters. The first failure stops the loop and returns that error.
        /// Rows already written before the failure are not undone here.
        /// </summary>
        public XmlDocument M3_AddM3ProcesoEncItems(M3Procesos oM3Procesos, M3PEncItems oM3PEncItems, SqlCommand oCmdEjecutar, ref long lError, ref string sError, GSQL loSQL)
        {

            XmlDocument respuestaInsert = new XmlDocument();
            SqlParameter parametro = new SqlParameter();
            try
            {
                oCmdEjecutar.Parameters.Clear();
                oCmdEjecutar.CommandType = CommandType.StoredProcedure;
                oCmdEjecutar.CommandText = "ADDM3PENCITEMS";
                //iIdLorrinix varchar(100),	
                parametro = oCmdEjecutar.Parameters.Add("@iIdLorrinix", SqlDbType.VarChar);
                parametro.Value = this.gsIdkatios;
                //iIdM3 varchar(100),	
                parametro = oCmdEjecutar.Parameters.Add("@iIdM3", SqlDbType.VarChar);
                parametro.Value = oM3Procesos.IdM3;
                //iTMIdProceso varchar(100),	
                parametro = oCmdEjecutar.Parameters.Add("@iTMIdProceso", SqlDbType.VarChar);
                parametro.Value = oM3Procesos.TMIdProceso;

                parametro = oCmdEjecutar.Parameters.Add("@iIdProducto", SqlDbType.VarChar);
                parametro.Value = oM3PEncItems.IdProducto;

                parametro = oCmdEjecutar.Parameters.Add("@iID", SqlDbType.Decimal);
                parametro.Value = oM3PEncItems.ID;
                //iLote varchar(100),	
                parametro = oCmdEjecutar.Parameters.Add("@iLote", SqlDbType.VarChar);
                parametro.Value = oM3PEncItems.Lote;
                //iNombre varchar(100)
                parametro = oCmdEjecutar.Parameters.Add("@iNombre", SqlDbType.VarChar);
                parametro.Value = oM3PEncItems.Nombre;
                //iCodigoBarras varchar(50)
                parametro = oCmdEjecutar.Parameters.Add("@iCodigoBarras", SqlDbType.VarChar);
                parametro.Value = oM3PEncItems.CodigoBarras;
                //iIDENVIO varchar(50)
                parametro = oCmdEjecutar.Parameters.Add("@iIDENVIO", SqlDbType.VarChar);
                // An IdEnvio of 0 means no shipment and is sent as null; any other value is sent
                // as text, so 57 becomes "57". With a null Value, SqlClient sends no value for the
                // parameter, so the procedure's default is used.
                parametro.Value = oM3PEncItems.IdEnvio == 0 ? null : oM3PEncItems.IdEnvio.ToString();

                parametro = oCmdEjecutar.Parameters.Add("@iIdEncPadre", SqlDbType.Decimal);
                parametro.Value = oM3PEncItems.IdEncPadre;

                // The result XML is ignored; only lError decides what happens next.
                loSQL.sql_SeleccionRegistrosXMLExplicit(oCmdEjecutar, ref lError, ref sError, false, false);


                if (lError == 0)
                {
                    respuestaInsert.LoadXml("<RESPUESTA><ERROR>0</ERROR><DESCRIPCION></DESCRIPCION></RESPUESTA>");
                }
                else
                {
                    respuestaInsert.LoadXml("<RESPUESTA><ERROR>" + Convert.ToString(lError) + "</ERROR><DESCRIPCION>" + sError + "</DESCRIPCION></RESPUESTA>");
                    // A failed header insert returns at once, so no dynamic activity rows are
                    // written.
                    return respuestaInsert;
                }


                // A null M3PDinamByActividad collection throws here and ends in the catch with
                // 10002.
                foreach (M3PDinamByActividad oM3PDinamByActividad in oM3PEncItems.M3PDinamByActividad)
                {
                    // The callee writes into the same lError and sError, which is how its failure
                    // is detected right after.
                    M3_AUM3PDinamByActividad(oM3PDinamByActividad, oM3Procesos, oM3PEncItems.ID, "PRODUCTO", oCmdEjecutar, ref lError, ref sError, loSQL);

                    if (lError != 0)
                    {
                        respuestaInsert.LoadXml("<RESPUESTA><ERROR>" + Convert.ToString(lError) + "</ERROR><DESCRIPCION>" + sError + "</DESCRIPCION></RESPUESTA>");
                        // Entries after the failing one are skipped, and the error XML built just
                        // above is returned.
                        break;
                    }


                }
            }
            catch
            {
                // sError is left as it was; only lError and the XML are reset to 10002.
                respuestaInsert = new XmlDocument();
                lError = 10002;
                respuestaInsert.LoadXml("<RESPUESTA><ERROR>10002</ERROR><DESCRIPCION>ERROR NO CONTROLADO EN M3_AddM3ProcesoEncItems</DESCRIPCION></RESPUESTA>");
            }
            return respuestaInsert;
        }


        /// <summary>
        /// Deletes an item header through the delM3PEncItems procedure, keyed by this instance's
        /// gsIdkatios, the process IdM3 and TMIdProceso, and the item's IdProducto and ID. Only
        /// those keys are sent. On success it returns ERROR 0, otherwise it returns the database
        /// code, or 10002 after an exception.
        /// </summary>
        public XmlDocument delM3PEncItems(M3Procesos oM3Procesos, M3PEncItems oM3PEncItems, SqlCommand oCmdEjecutar, ref long lError, ref string sError, GSQL loSQL)
        {

            XmlDocument respuestaInsert = new XmlDocument();
            SqlParameter parametro = new SqlParameter();
            try
            {
                oCmdEjecutar.Parameters.Clear();
                oCmdEjecutar.CommandType = CommandType.StoredProcedure;
                oCmdEjecutar.CommandText = "delM3PEncItems";
                //iIdLorrinix varchar(100),	
                parametro = oCmdEjecutar.Parameters.Add("@iIdLorrinix", SqlDbType.VarChar);
                parametro.Value = this.gsIdkatios;
                //iIdM3 varchar(100),	
                parametro = oCmdEjecutar.Parameters.Add("@iIdM3", SqlDbType.VarChar);
                parametro.Value = oM3Procesos.IdM3;
                //iTMIdProceso varchar(100),	
                parametro = oCmdEjecutar.Parameters.Add("@iTMIdProceso", SqlDbType.VarChar);
                parametro.Value = oM3Procesos.TMIdProceso;

                parametro = oCmdEjecutar.Parameters.Add("@iIdProducto", SqlDbType.VarChar);
                parametro.Value = oM3PEncItems.IdProducto;

                parametro = oCmdEjecutar.Parameters.Add("@iID", SqlDbType.Decimal);
                parametro.Value = oM3PEncItems.ID;


                loSQL.sql_SeleccionRegistrosXMLExplicit(oCmdEjecutar, ref lError, ref sError, false, false);


                if (lError == 0)
                {
                    respuestaInsert.LoadXml("<RESPUESTA><ERROR>0</ERROR><DESCRIPCION></DESCRIPCION></RESPUESTA>");
                }
                else
                {
                    respuestaInsert.LoadXml("<RESPUESTA><ERROR>" + Convert.ToString(lError) + "</ERROR><DESCRIPCION>" + sError + "</DESCRIPCION></RESPUESTA>");
                    // This early return and the final return give back the same document, so both
                    // paths behave the same way.
                    return respuestaInsert;
                }





            }
            catch
            {
                respuestaInsert = new XmlDocument();
                lError = 10002;
                respuestaInsert.LoadXml("<RESPUESTA><ERROR>10002</ERROR><DESCRIPCION>ERROR NO CONTROLADO EN delM3PEncItems</DESCRIPCION></RESPUESTA>");
            }
            return respuestaInsert;
        }

        /// <summary>
        /// Inserts one detail row (a concept name and value) for an item through ADDM3PDETITEMS.
        /// The item keys are bound the same way as in the header insert, except that ID goes as
        /// VarChar here instead of Decimal. A failure is reported through lError, sError and the
        /// XML, with no early return needed because nothing follows.
        /// </summary>
        public XmlDocument M3_AddProcesoDetalleItems(M3Procesos oM3Procesos, M3PEncItems oM3PEncItems, M3PDetalleItems oM3PDetalleItems, SqlCommand oCmdEjecutar, ref long lError, ref string sError, GSQL loSQL)
        {
            XmlDocument respuestaInsert = new XmlDocument();
            SqlParameter parametro = new SqlParameter();

            try
            {

                oCmdEjecutar.Parameters.Clear();
                oCmdEjecutar.CommandType = CommandType.StoredProcedure;
                oCmdEjecutar.CommandText = "ADDM3PDETITEMS";
                //iIdLorrinix varchar(100),	
                parametro = oCmdEjecutar.Parameters.Add("@iIdLorrinix", SqlDbType.VarChar);
                parametro.Value = this.gsIdkatios;
                //iIdM3 varchar(100),	
                parametro = oCmdEjecutar.Parameters.Add("@iIdM3", SqlDbType.VarChar);
                parametro.Value = oM3Procesos.IdM3;
                //iTMIdProceso varchar(100),	
                parametro = oCmdEjecutar.Parameters.Add("@iTMIdProceso", SqlDbType.VarChar);
                parametro.Value = oM3Procesos.TMIdProceso;

                parametro = oCmdEjecutar.Parameters.Add("@iIdProducto", SqlDbType.VarChar);
                parametro.Value = oM3PEncItems.IdProducto;

                parametro = oCmdEjecutar.Parameters.Add("@iID", SqlDbType.VarChar);
                parametro.Value = oM3PEncItems.ID;
                //iLote varchar(100),	
                parametro = oCmdEjecutar.Parameters.Add("@iLote", SqlDbType.VarChar);
                parametro.Value = oM3PEncItems.Lote;

                parametro = oCmdEjecutar.Parameters.Add("@iNombreConcepto", SqlDbType.VarChar);
                parametro.Value = oM3PDetalleItems.NombreConcepto;
                parametro = oCmdEjecutar.Parameters.Add("@iValor", SqlDbType.VarChar);
                // A null Valor is stored as an empty string rather than sent as null.
                parametro.Value = oM3PDetalleItems.Valor == null ? "" : oM3PDetalleItems.Valor;

                loSQL.sql_SeleccionRegistrosXMLExplicit(oCmdEjecutar, ref lError, ref sError, false, false);
                if (lError == 0)
                {
                    respuestaInsert.LoadXml("<RESPUESTA><ERROR>0</ERROR><DESCRIPCION></DESCRIPCION></RESPUESTA>");
                }
                else
                {
                    respuestaInsert.LoadXml("<RESPUESTA><ERROR>" + Convert.ToString(lError) + "</ERROR><DESCRIPCION>" + sError + "</DESCRIPCION></RESPUESTA>");
                }


            }
            catch
            {
                respuestaInsert = new XmlDocument();
                lError = 10002;
                respuestaInsert.LoadXml("<RESPUESTA><ERROR>10002</ERROR><DESCRIPCION>ERROR NO CONTROLADO EN M3_AddProcesoDetalleItems</DESCRIPCION></RESPUESTA>");
            }

            return respuestaInsert;
        }

        /// <summary>
        /// Adds or updates one tax line for an item through M3AU_PImpuestos, sending the tax code,
        /// value, percentage and base exactly as they are in oM3PImpuesto, with no calculation.
        /// Each bound value is written to the trace at TRACE level. Failures are logged with IdM3
        /// and IdProducto. An exception sets lError to 10002.
        /// </summary>
        public XmlDocument M3AU_PImpuestos(M3Procesos oM3Procesos, M3PEncItems oM3PEncItems, M3PImpuesto oM3PImpuesto, SqlCommand oCmdEjecutar, ref long lError, ref string sError, GSQL loSQL)
        {
            XmlDocument respuestaInsert = new XmlDocument();
            SqlParameter parametro = new SqlParameter();
            try
            {
                oCmdEjecutar.Parameters.Clear();
                oCmdEjecutar.CommandType = CommandType.StoredProcedure;
                oCmdEjecutar.CommandText = "M3AU_PImpuestos";
                //iIdLorrinix varchar(100),	
                parametro = oCmdEjecutar.Parameters.Add("@iIdLorrinix", SqlDbType.VarChar);
                parametro.Value = this.gsIdkatios;
                // The TRACE lines that follow each binding let you rebuild the exact call from the
                // log when the procedure rejects a row.
                Trace.we7Trace.GetInstance.escribir((int)we7Trace.enumNivel.TRACE, "M3AU_PImpuestos", "gsIdkatios: " + gsIdkatios);
                //iIdM3 varchar(100),	
                parametro = oCmdEjecutar.Parameters.Add("@iIdM3", SqlDbType.VarChar);
                parametro.Value = oM3Procesos.IdM3;
                Trace.we7Trace.GetInstance.escribir((int)we7Trace.enumNivel.TRACE, "M3AU_PImpuestos", "IdM3: " + oM3Procesos.IdM3);
                //iTMIdProceso varchar(100),	
                parametro = oCmdEjecutar.Parameters.Add("@iTMIdProceso", SqlDbType.VarChar);
                parametro.Value = oM3Procesos.TMIdProceso;
                Trace.we7Trace.GetInstance.escribir((int)we7Trace.enumNivel.TRACE, "M3AU_PImpuestos", "TMIdProceso: " + oM3Procesos.TMIdProceso);

                parametro = oCmdEjecutar.Parameters.Add("@iIdProducto", SqlDbType.VarChar);
                parametro.Value = oM3PEncItems.IdProducto;
                Trace.we7Trace.GetInstance.escribir((int)we7Trace.enumNivel.TRACE, "M3AU_PImpuestos", "IdProducto: " + oM3PEncItems.IdProducto);

                parametro = oCmdEjecutar.Parameters.Add("@iID", SqlDbType.VarChar);
                parametro.Value = oM3PEncItems.ID;
                Trace.we7Trace.GetInstance.escribir((int)we7Trace.enumNivel.TRACE, "M3AU_PImpuestos", "ID: " + oM3PEncItems.ID);
                //iLote varchar(100),	
                parametro = oCmdEjecutar.Parameters.Add("@iLote", SqlDbType.VarChar);
                parametro.Value = oM3PEncItems.Lote;
                Trace.we7Trace.GetInstance.escribir((int)we7Trace.enumNivel.TRACE, "M3AU_PImpuestos", "Lote: " + oM3PEncItems.Lote);

                parametro = oCmdEjecutar.Parameters.Add("@iCodImpuesto", SqlDbType.VarChar);
                parametro.Value = oM3PImpuesto.CodImpuesto;
                Trace.we7Trace.GetInstance.escribir((int)we7Trace.enumNivel.TRACE, "M3AU_PImpuestos", "CodImpuesto: " + oM3PImpuesto.CodImpuesto);

                parametro = oCmdEjecutar.Parameters.Add("@iValor", SqlDbType.Decimal);
                parametro.Value = oM3PImpuesto.Valor;
                Trace.we7Trace.GetInstance.escribir((int)we7Trace.enumNivel.TRACE, "M3AU_PImpuestos", "Valor: " + oM3PImpuesto.Valor);

                parametro = oCmdEjecutar.Parameters.Add("@iPorcentaje", SqlDbType.Decimal);
                parametro.Value = oM3PImpuesto.Porcentaje;
                Trace.we7Trace.GetInstance.escribir((int)we7Trace.enumNivel.TRACE, "M3AU_PImpuestos", "Porcentaje: " + oM3PImpuesto.Porcentaje);

                parametro = oCmdEjecutar.Parameters.Add("@iBase", SqlDbType.Decimal);
                parametro.Value = oM3PImpuesto.Base;
                Trace.we7Trace.GetInstance.escribir((int)we7Trace.enumNivel.TRACE, "M3AU_PImpuestos", "Base: " + oM3PImpuesto.Base);

                loSQL.sql_SeleccionRegistrosXMLExplicit(oCmdEjecutar, ref lError, ref sError, false, false);


                if (lError == 0)
                {
                    respuestaInsert.LoadXml("<RESPUESTA><ERROR>0</ERROR><DESCRIPCION></DESCRIPCION></RESPUESTA>");
                }
                else
                {
                    Trace.we7Trace.GetInstance.escribir((int)we7Trace.enumNivel.ERROR, "M3AU_PImpuestos", "Error: " + oM3Procesos.IdM3 + "-" + oM3PEncItems.IdProducto + "   " + sError);
                    // The database message is prefixed with a fixed explanation of the tax-insert
                    // step before it is returned.
                    respuestaInsert.LoadXml("<RESPUESTA><ERROR>" + Convert.ToString(lError) + "</ERROR><DESCRIPCION>Error al adicionar informacion de impuesto: " + sError + "</DESCRIPCION></RESPUESTA>");
                }
            }
            catch (Exception ex)
            {
                // The log line names the process and product, so the failing tax line can be
                // found.
                Trace.we7Trace.GetInstance.escribir((int)we7Trace.enumNivel.ERROR, "M3AU_PImpuestos", "Excepcion: " + oM3Procesos.IdM3 + "-" + oM3PEncItems.IdProducto + "   " + ex.Message);
                respuestaInsert = new XmlDocument();
                lError = 10002;
                respuestaInsert.LoadXml("<RESPUESTA><ERROR>10002</ERROR><DESCRIPCION>ERROR NO CONTROLADO EN M3AU_PImpuestos</DESCRIPCION></RESPUESTA>");
            }


            return respuestaInsert;
        }

        /// <summary>
        /// Calls the VerificarImpuestos procedure for one item, using the same keys as the tax
        /// insert. The optional oM3PImpuesto narrows the check to one tax code. On an exception,
        /// lError is left unchanged, so only the returned XML carries code 10002 and the exception
        /// message.
        /// </summary>
        public XmlDocument VerificarImpuestos(M3Procesos oM3Procesos, M3PEncItems oM3PEncItems, SqlCommand oCmdEjecutar, ref long lError, ref string sError, GSQL loSQL, M3PImpuesto oM3PImpuesto = null)
        {
            XmlDocument respuestaInsert = new XmlDocument();
            SqlParameter parametro = new SqlParameter();
            try
            {
                oCmdEjecutar.Parameters.Clear();
                oCmdEjecutar.CommandType = CommandType.StoredProcedure;
                oCmdEjecutar.CommandText = "VerificarImpuestos";
                //iIdLorrinix varchar(100),	
                parametro = oCmdEjecutar.Parameters.Add("@iIdLorrinix", SqlDbType.VarChar);
                parametro.Value = this.gsIdkatios;
                //iIdM3 varchar(100),	
                parametro = oCmdEjecutar.Parameters.Add("@iIdM3", SqlDbType.VarChar);
                parametro.Value = oM3Procesos.IdM3;
                //iTMIdProceso varchar(100),	
                parametro = oCmdEjecutar.Parameters.Add("@iTMIdProceso", SqlDbType.VarChar);
                parametro.Value = oM3Procesos.TMIdProceso;

                parametro = oCmdEjecutar.Parameters.Add("@iIdProducto", SqlDbType.VarChar);
                parametro.Value = oM3PEncItems.IdProducto;


                parametro = oCmdEjecutar.Parameters.Add("@iID", SqlDbType.VarChar);
                parametro.Value = oM3PEncItems.ID;

                //iLote varchar(100),	
                parametro = oCmdEjecutar.Parameters.Add("@iLote", SqlDbType.VarChar);
                parametro.Value = oM3PEncItems.Lote;
                // When no tax is given, @iCodImpuesto is not added at all, so the procedure's own
                // default or behavior for a missing code applies.
                if (oM3PImpuesto != null)
                {
                    parametro = oCmdEjecutar.Parameters.Add("@iCodImpuesto", SqlDbType.VarChar);
                    parametro.Value = oM3PImpuesto.CodImpuesto;
                }

                loSQL.sql_SeleccionRegistrosXMLExplicit(oCmdEjecutar, ref lError, ref sError, false, false);


                if (lError == 0)
                {
                    respuestaInsert.LoadXml("<RESPUESTA><ERROR>0</ERROR><DESCRIPCION></DESCRIPCION></RESPUESTA>");
                }
                else
                {
                    Trace.we7Trace.GetInstance.escribir((int)we7Trace.enumNivel.ERROR, "VerificarImpuestos", "Error: " + oM3Procesos.IdM3 + "-" + oM3PEncItems.IdProducto + "   " + sError);
                    respuestaInsert.LoadXml("<RESPUESTA><ERROR>" + Convert.ToString(lError) + "</ERROR><DESCRIPCION>Error al verificar informacion de impuesto: " + sError + "</DESCRIPCION></RESPUESTA>");
                }
            }
            catch (Exception ex)
            {
                Trace.we7Trace.GetInstance.escribir((int)we7Trace.enumNivel.ERROR, "VerificarImpuestos", "Excepcion: " + oM3Procesos.IdM3 + "-" + oM3PEncItems.IdProducto + "   " + ex.Message);
                respuestaInsert = new XmlDocument();
                // Unlike the other methods, the exception text is included in DESCRIPCION.
                respuestaInsert.LoadXml("<RESPUESTA><ERROR>10002</ERROR><DESCRIPCION>ERROR NO CONTROLADO EN VerificarImpuestos: " + ex.Message + "</DESCRIPCION></RESPUESTA>");
            }


            return respuestaInsert;
        }

    }





}
