/*
 * Writes the data of an M3 process to SQL Server through stored procedures: item balances by
 * location and by account, other classifications, dynamic name/value pairs, persons per process
 * and shipping forms with their activity dynamics. It also reads company data and hands shipping,
 * reception and transaction-record lists to action classes. Each writer follows the same steps on
 * a SqlCommand bound to a transaction: clear the parameters, set the procedure name, add
 * parameters, then run it through GSQL.sql_SeleccionRegistrosXMLExplicit, which reports failure
 * through the ref lError/sError pair. Results come back as a
 * `<RESPUESTA><ERROR>…</ERROR><DESCRIPCION>…</DESCRIPCION></RESPUESTA>` document, or as a JObject
 * with an "Error" key. Only M3_AddSaldosItemUbV3, GetInfoEmpresa and M3_AUListDinamicas (when
 * called without loSQL) open their own connection. Every other writer relies on the caller to
 * commit, roll back and close.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Data.SqlClient;
using System.Xml;
using System.Xml.Serialization;
using Newtonsoft.Json.Linq;
using WE8Persistencia;
using M3.Models.Registro;
using M3.Models.Procesamiento;
using Trace;
using M3.Negocio.Acciones.Recepcion;
using M3.Negocio.Acciones.Entrega;
using M3.Negocio.Acciones.RegistroTRX;

namespace M3.Negocio
{
   public partial class RNM3
    {
        #region ADD M3SALDOS

        /// <summary>
        /// Actualiza los saldos del item por ubicacion
        /// </summary>
        /// <param name="oM3_ProcEncItems"></param>
        /// <param name="oM3_ProcDetalleItems"></param>
        /// <returns>JObject</returns>
        public JObject M3_AddSaldosItemUbV3(M3_ProcEncItems oM3_ProcEncItems, JArray oM3_ProcDetalleItems)
        {
            // The result holds only an "Error" string: "0" after a commit, and a nonzero code
            // after a rollback or an exception.
            JObject jSalida = new JObject();
            we7Trace.GetInstance.escribir(0, "M3_AddSaldosItemUb", "Entro - " + oM3_ProcEncItems.IdM3);
            string conexCon = gsConexion;
            string iResp = "";
            long lError = 0;
            SqlCommand oCmdEjecutar = new SqlCommand();
            GSQL loSQL = new GSQL(conexCon);
            // The command returned by crearTransaccion replaces the fresh SqlCommand above and
            // carries the transaction that the Commit and Rollback calls below use;
            // crearTransaccion reports its own failure through lError and iResp.
            oCmdEjecutar = loSQL.crearTransaccion(ref lError, ref iResp);
            SqlParameter oParameter = new SqlParameter();

            try
            {
                // A null command means no transaction could be opened. The throw sends control to
                // the catch, which sets the error code, and the finally block closes the
                // connection again.
                if (oCmdEjecutar == null)
                {
                    loSQL.closeConnection();
                    throw new Exception("ERROR, COMANDO TRANSACCIONAL NULL M3_AddSaldosItemUb");
                }

                oCmdEjecutar.Parameters.Clear();
                oCmdEjecutar.CommandType = System.Data.CommandType.StoredProcedure;
                oCmdEjecutar.CommandText = "UPDATE_M3SALDOS_M3SaldosItemUbV2";

                // The instance value gsIdkatios is sent as the first parameter of every procedure
                // in this file, and GetInfoEmpresa uses it in its WHERE clause.
                oParameter = oCmdEjecutar.Parameters.Add("@iIdLorrinix", SqlDbType.VarChar);
                oParameter.Value = this.gsIdkatios;

                oParameter = oCmdEjecutar.Parameters.Add("@detItems", SqlDbType.NVarChar);
                // The whole detail array goes to the procedure as one JSON text in an NVarChar
                // parameter, so all detail rows reach the database in a single call and a single
                // transaction.
                oParameter.Value = oM3_ProcDetalleItems.ToString();
                we7Trace.GetInstance.escribir(0, "M3_AddSaldosItemUb", "detItems - " + oM3_ProcDetalleItems.ToString());

                oParameter = oCmdEjecutar.Parameters.Add("@iUbicacion", SqlDbType.VarChar);
                oParameter.Value = oM3_ProcEncItems.Ubic;
                we7Trace.GetInstance.escribir(0, "M3_AddSaldosItemUb", "iUbicacion - " + oM3_ProcEncItems.Ubic);


                oParameter = oCmdEjecutar.Parameters.Add("@iItem", SqlDbType.VarChar);
                oParameter.Value =oM3_ProcEncItems.IdEntidad;
                we7Trace.GetInstance.escribir(0, "M3_AddSaldosItemUb", "IdEntidad - " + oM3_ProcEncItems.IdEntidad);

                oParameter = oCmdEjecutar.Parameters.Add("@iLote", SqlDbType.VarChar);
                // The lot is always sent as the fixed string "1", whatever the incoming items
                // hold.
                oParameter.Value = "1";

                oParameter = oCmdEjecutar.Parameters.Add("@iIdProceso", SqlDbType.VarChar);
                oParameter.Value = oM3_ProcEncItems.IdProceso;
                we7Trace.GetInstance.escribir(0, "M3_AddSaldosItemUb", "IdProceso - " + oM3_ProcEncItems.IdProceso);

                oParameter = oCmdEjecutar.Parameters.Add("@iIdM3", SqlDbType.VarChar);
                oParameter.Value = oM3_ProcEncItems.IdM3;
                we7Trace.GetInstance.escribir(0, "M3_AddSaldosItemUb", "IdM3 - " + oM3_ProcEncItems.IdM3);

                oParameter = oCmdEjecutar.Parameters.Add("@iTMAccion", SqlDbType.VarChar);
                // TMAccion and IdTrxSaldos come from the first element of Detalles only. An empty
                // Detalles throws on this index, and the catch turns that into error "999910" with
                // a rollback.
                oParameter.Value = oM3_ProcEncItems.Detalles[0].TMAccion;
                we7Trace.GetInstance.escribir(0, "M3_AddSaldosItemUb", "iTMAccion - " + oM3_ProcEncItems.Detalles[0].TMAccion);

                oParameter = oCmdEjecutar.Parameters.Add("@iIdTrxSaldos", SqlDbType.Int);
                oParameter.Value = oM3_ProcEncItems.Detalles[0].IdTrxSaldos;
                we7Trace.GetInstance.escribir(0, "M3_AddSaldosItemUb", "iIdTrxSaldos - " + oM3_ProcEncItems.Detalles[0].IdTrxSaldos);

                // The returned XML is not used; only lError and iResp decide between commit and
                // rollback below.
                loSQL.sql_SeleccionRegistrosXMLExplicit(oCmdEjecutar, ref lError, ref iResp, false);



                // A nonzero lError from the procedure rolls back everything done under this
                // transaction and reports "9999"; otherwise the work is committed and "0" is
                // returned.
                if (lError != 0)
                {
                    we7Trace.GetInstance.escribir(0, "M3_AddSaldosItemUb", "Error: " + iResp);
                    jSalida["Error"] = "9999";
                    oCmdEjecutar.Transaction.Rollback();
                }
                else
                {
                    jSalida["Error"] = "0";

                    oCmdEjecutar.Transaction.Commit();
                }

            }
            catch (Exception e)
            {
                jSalida["Error"] = "999910";
                we7Trace.GetInstance.escribir(0, "M3_AddSaldosItemUb", "Error: " + e.Message);
                // With a null command there is no transaction to roll back, so only the error JSON
                // is returned.
                if (oCmdEjecutar != null)
                {
                    oCmdEjecutar.Transaction.Rollback();
                }
            }
            finally
            {
                // Runs on every path, after a commit, a rollback or an exception, so the
                // connection opened by this method is always closed before returning.
                loSQL.closeConnection();
            }

            return jSalida;
        }


        /// <summary>
        /// Updates the account balance for one detail row on the caller's transactional command. It
        /// never commits or rolls back; the outcome goes back through lError and sError for the
        /// caller to act on. Exceptions do not escape: they set lError to 10002 and copy the
        /// message into sError.
        /// </summary>
        private void M3_AddSaldosXCuenta(M3Procesos oM3Procesos, M3_ProcEncItems oM3_ProcEncItems, M3_ProcDetalle oM3_ProcDetalleItems, SqlCommand oCmdEjecutar, ref long lError, ref string sError, GSQL loSQL)
        {

            we7Trace.GetInstance.escribir(0, "M3_AddSaldosXCuenta", "Entro");

            SqlParameter oParameter = new SqlParameter();
            try
            {
                if (oCmdEjecutar == null)
                {
                    // This closes the connection of the GSQL that the caller passed in, before the
                    // throw is turned into error 10002 by the catch below.
                    loSQL.closeConnection();
                    throw new Exception("ERROR, COMANDO TRANSACCIONAL NULL M3_AddSaldosXCuenta");
                }

                oCmdEjecutar.Parameters.Clear();
                oCmdEjecutar.CommandType = System.Data.CommandType.StoredProcedure;
                oCmdEjecutar.CommandText = "UPDATE_M3SALDOS_M3SaldosXCuenta";

                oParameter = oCmdEjecutar.Parameters.Add("@iIdLorrinix", SqlDbType.VarChar);
                oParameter.Value = this.gsIdkatios;

                oParameter = oCmdEjecutar.Parameters.Add("@iIdDiario", SqlDbType.Decimal);
                // The header identifiers are sent as Decimal, while debit and credit below go as
                // VarChar text.
                oParameter.Value = oM3_ProcEncItems.IdDiario;

                oParameter = oCmdEjecutar.Parameters.Add("@iIdEncabezado", SqlDbType.Decimal);
                oParameter.Value = oM3_ProcEncItems.IdEncabezado;

                oParameter = oCmdEjecutar.Parameters.Add("@iIdDetalle", SqlDbType.Decimal);
                oParameter.Value = oM3_ProcDetalleItems.IdDetalle;



                oParameter = oCmdEjecutar.Parameters.Add("@iNombreConcepto", SqlDbType.VarChar);
                oParameter.Value = oM3_ProcDetalleItems.NombreConcepto;

                oParameter = oCmdEjecutar.Parameters.Add("@iDebito", SqlDbType.VarChar);
                oParameter.Value = oM3_ProcDetalleItems.Debito;

                oParameter = oCmdEjecutar.Parameters.Add("@iCredito", SqlDbType.VarChar);
                oParameter.Value = oM3_ProcDetalleItems.Credito;

                oParameter = oCmdEjecutar.Parameters.Add("@iAccion", SqlDbType.VarChar);
                oParameter.Value = oM3_ProcDetalleItems.Accion;

                oParameter = oCmdEjecutar.Parameters.Add("@iIdProceso", SqlDbType.VarChar);
                oParameter.Value = oM3Procesos.TMIdProceso;

                oParameter = oCmdEjecutar.Parameters.Add("@iIdM3", SqlDbType.VarChar);
                oParameter.Value = oM3_ProcEncItems.IdM3;

                oParameter = oCmdEjecutar.Parameters.Add("@iTMAccion", SqlDbType.VarChar);
                // TMAccion and IdTrxSaldos are taken from this detail row itself, not from the
                // first detail of the header as in M3_AddSaldosItemUbV3.
                oParameter.Value = oM3_ProcDetalleItems.TMAccion;

                oParameter = oCmdEjecutar.Parameters.Add("@iIdTrxSaldos", SqlDbType.Int);
                oParameter.Value = oM3_ProcDetalleItems.IdTrxSaldos;


                // A nonzero lError is only traced here; the caller reads it through the ref
                // parameter.
                loSQL.sql_SeleccionRegistrosXMLExplicit(oCmdEjecutar, ref lError, ref sError, false);

                if (lError != 0)
                {
                    we7Trace.GetInstance.escribir(0, "M3_AddSaldosXCuenta", "Error: " + sError);
                }
            }
            catch (Exception e)
            {
                we7Trace.GetInstance.escribir(0, "M3_AddSaldosXCuenta", "Error: " + e.Message);
                lError = 10002;
                sError = e.Message;
            }

        }

        private void M3_AddSaldosXCuentaV2(M3Procesos oM3Procesos, M3_ProcEncItems oM3_ProcEncItems, JObject oM3_ProcDetalleItems, SqlCommand oCmdEjecutar, ref long lError, ref string sError, GSQL loSQL)
        {

            // The trace tag is the same as in the first version, so trace lines from the two
            // versions cannot be told apart by tag.
            we7Trace.GetInstance.escribir(0, "M3_AddSaldosXCuenta", "Entro");

            SqlParameter oParameter = new SqlParameter();
            try
            {
                if (oCmdEjecutar == null)
                {
                    loSQL.closeConnection();
                    throw new Exception("ERROR, COMANDO TRANSACCIONAL NULL M3_AddSaldosXCuenta");
                }

                oCmdEjecutar.Parameters.Clear();
                oCmdEjecutar.CommandType = System.Data.CommandType.StoredProcedure;
                oCmdEjecutar.CommandText = "UPDATE_M3SALDOS_M3SaldosXCuenta";

                oParameter = oCmdEjecutar.Parameters.Add("@iIdLorrinix", SqlDbType.VarChar);
                oParameter.Value = this.gsIdkatios;

                oParameter = oCmdEjecutar.Parameters.Add("@iIdDiario", SqlDbType.Decimal);
                oParameter.Value = oM3_ProcEncItems.IdDiario;

                oParameter = oCmdEjecutar.Parameters.Add("@iIdEncabezado", SqlDbType.Decimal);
                oParameter.Value = oM3_ProcEncItems.IdEncabezado;

                oParameter = oCmdEjecutar.Parameters.Add("@iIdDetalle", SqlDbType.NVarChar);
                // The detail JObject is serialized with ToString, so the procedure receives the
                // whole JSON object rather than a numeric id.
                oParameter.Value = oM3_ProcDetalleItems.ToString();


                oParameter = oCmdEjecutar.Parameters.Add("@iIdProceso", SqlDbType.VarChar);
                oParameter.Value = oM3Procesos.TMIdProceso;

                oParameter = oCmdEjecutar.Parameters.Add("@iIdM3", SqlDbType.VarChar);
                oParameter.Value = oM3_ProcEncItems.IdM3;


                loSQL.sql_SeleccionRegistrosXMLExplicit(oCmdEjecutar, ref lError, ref sError, false);

                if (lError != 0)
                {
                    we7Trace.GetInstance.escribir(0, "M3_AddSaldosXCuenta", "Error: " + sError);
                }
            }
            catch (Exception e)
            {
                we7Trace.GetInstance.escribir(0, "M3_AddSaldosXCuenta", "Error: " + e.Message);
                lError = 10002;
                sError = e.Message;
            }

        }

        #endregion



        /// <summary>
        /// Funcion de insercion del M3
        /// </summary>
        /// <param name="oM3Procesos">Esctructura base para la insercion</param>
        /// <param name="oM3OtClasificaciones">Esctructura base para la insercion</param>
        /// <param name="oCmdEjecutar">Conexion para la insercion</param>
        /// <param name="lError">Indicador de error</param>
        /// <param name="sError">Indicador de error sobre el lError</param>
        /// <param name="loSQL">Conexion principal al a DB</param>
        /// <returns>oXMLDocumentResult Mensaje de respuesta de los procedimientos dentro de la funcion</returns>
        public XmlDocument M3_AddM3OtClasificaciones(M3Procesos oM3Procesos, M3OtClasificaciones oM3OtClasificaciones, SqlCommand oCmdEjecutar, ref long lError, ref string sError, GSQL loSQL)
        {
            // Writes one classification row on the caller's command and returns the RESPUESTA
            // document. There is no null check on the command, so a null command throws at
            // Parameters.Clear and ends up in the catch as error 10002.
            XmlDocument oXMLDocumentResult = new XmlDocument();
            SqlParameter oParameter = new SqlParameter();
            try
            {
                oCmdEjecutar.Parameters.Clear();
                oCmdEjecutar.CommandType = System.Data.CommandType.StoredProcedure;
                oCmdEjecutar.CommandText = "M3_AddM3OtClasificaciones";

                oParameter = oCmdEjecutar.Parameters.Add("@iIdLorrinix", SqlDbType.VarChar);
                oParameter.Value = this.gsIdkatios;

                oParameter = oCmdEjecutar.Parameters.Add("@iIdM3", SqlDbType.VarChar);
                oParameter.Value = oM3Procesos.IdM3;

                oParameter = oCmdEjecutar.Parameters.Add("@iTMIdProceso", SqlDbType.VarChar);
                oParameter.Value = oM3Procesos.TMIdProceso;

                oParameter = oCmdEjecutar.Parameters.Add("@iID", SqlDbType.Decimal);
                oParameter.Value = oM3OtClasificaciones.ID;

                oParameter = oCmdEjecutar.Parameters.Add("@iIdProducto", SqlDbType.VarChar);
                oParameter.Value = oM3OtClasificaciones.IdProducto;

                oParameter = oCmdEjecutar.Parameters.Add("@iValor", SqlDbType.Decimal);
                oParameter.Value = oM3OtClasificaciones.Valor;

                oParameter = oCmdEjecutar.Parameters.Add("@iNombre", SqlDbType.VarChar);
                oParameter.Value = oM3OtClasificaciones.Nombre;

                oParameter = oCmdEjecutar.Parameters.Add("@iCantidad", SqlDbType.BigInt);
                // Cantidad is sent as BigInt, while ID and Valor go as Decimal.
                oParameter.Value = oM3OtClasificaciones.Cantidad;

                loSQL.sql_SeleccionRegistrosXMLExplicit(oCmdEjecutar, ref lError, ref sError, false);

                if (lError == 0)
                {
                    oXMLDocumentResult.LoadXml("<RESPUESTA><ERROR>0</ERROR><DESCRIPCION></DESCRIPCION></RESPUESTA>");
                }
                else
                {
                    // The numeric lError and the procedure's sError text are placed into ERROR and
                    // DESCRIPCION, so callers can read the code either from the ref value or from
                    // the XML.
                    oXMLDocumentResult.LoadXml("<RESPUESTA><ERROR>" + lError + "</ERROR><DESCRIPCION>" + sError + "</DESCRIPCION></RESPUESTA>");
                }
            }
            catch
            {
                oXMLDocumentResult = new XmlDocument();
                // lError is forced to 10002 as well, so a caller that checks only the ref value
                // also sees the failure.
                lError = 10002;
                oXMLDocumentResult.LoadXml("<RESPUESTA><ERROR>10002</ERROR><DESCRIPCION>ERROR NO CONTROLADO EN M3_AddM3ProcesoEncItems</DESCRIPCION></RESPUESTA>");
            }
            return oXMLDocumentResult;
        }

        /// <summary>
        /// Returns the Lote of the first M3ENC entry whose IdProducto equals sku. For example,
        /// entries with IdProducto "B2" and then "A1" with Lote "L7" give "L7" for sku "A1". It
        /// returns "-1" when nothing matches and also when any exception occurs, such as a null
        /// M3ENC.
        /// </summary>
        public string GetLoteFromM3Proceso(M3Procesos oM3Procesos, string sku)
        {
            try
            {
                string lote = "-1";
                M3PEncItems encItem = oM3Procesos.M3ENC.Find(delegate (M3PEncItems enc) { return enc.IdProducto == sku; });
                if (encItem != null)
                {
                    lote = encItem.Lote;
                }
                
                return lote;
            }
            catch
            {
                return "-1";
            }
        }

        /// <summary>
        /// Writes every dynamic of the process and works in two modes. With loSQL given, it runs
        /// inside the caller's transaction and neither commits, rolls back nor closes. Without
        /// loSQL, it opens its own connection and transaction, commits after all entries succeed,
        /// and rolls back and closes at the first failure.
        /// </summary>
        public XmlDocument M3_AUListDinamicas(M3Procesos oM3Procesos, SqlCommand oCmdEjecutar = null, GSQL loSQL = null)
        {
            XmlDocument oXMLDocumentResult;
            long lError = 0;
            string sError = "";

            // True means the caller owns the transaction. It becomes false only when this method
            // creates its own connection and transaction just below.
            bool isTransaction = true;
            if (loSQL == null)
            {
                loSQL = new GSQL(gsConexion);
                oCmdEjecutar = loSQL.crearTransaccion(ref lError, ref sError);
                isTransaction = false;
                // A failed transaction here returns 10001 at once, after closing the connection
                // that was just opened.
                if (oCmdEjecutar == null)
                {
                    loSQL.closeConnection();
                    oXMLDocumentResult = new XmlDocument();
                    oXMLDocumentResult.LoadXml("<RESPUESTA><ERROR>10001</ERROR><DESCRIPCION>ERROR, COMANDO TRANSACCIONAL NULL M3_AUListDinamicas</DESCRIPCION></RESPUESTA>");
                    return oXMLDocumentResult;
                }
            }

            // With an empty list the loop is skipped and the method goes straight to the commit
            // (in its own mode) and the success document.
            if (oM3Procesos.lM3PDinamicas.Count > 0)
            {
                foreach (M3PDinamicas d in oM3Procesos.lM3PDinamicas)
                {
                    oXMLDocumentResult = this.M3_AUDinamicas(d, oM3Procesos, oCmdEjecutar, ref lError, ref sError, loSQL);
                    // A failure counts if either the ref lError is nonzero or the XML ERROR node
                    // is not "0". Processing stops at the first failing entry, and that entry's
                    // document is returned as it is.
                    if (lError != 0 || oXMLDocumentResult.SelectSingleNode("/RESPUESTA/ERROR").InnerText != "0")
                    {
                        if (!isTransaction)
                        {
                            // Only in its own mode is the work of earlier entries undone here. In
                            // the caller's mode, the entries already written stay in the caller's
                            // open transaction.
                            oCmdEjecutar.Transaction.Rollback();
                            loSQL.closeConnection();
                        }
                        return oXMLDocumentResult;
                    }
                }
            }

            if (!isTransaction)
            {
                oCmdEjecutar.Transaction.Commit();
                loSQL.closeConnection();
            }

            // A fresh success document is built, because the last per-entry document is not reused
            // once the loop has finished.
            oXMLDocumentResult = new XmlDocument();
            oXMLDocumentResult.LoadXml("<RESPUESTA><ERROR>0</ERROR><DESCRIPCION></DESCRIPCION></RESPUESTA>");
            return oXMLDocumentResult;
        }

        /// <summary>
        /// Writes every person linked to the process on the caller's command and transaction,
        /// stopping at the first entry whose lError or ERROR node shows a failure. It never
        /// commits, rolls back or closes; the caller does that. An empty list returns success at
        /// once.
        /// </summary>
        public XmlDocument M3_AUListPerXProceso(M3Procesos oM3Procesos, SqlCommand oCmdEjecutar, GSQL loSQL)
        {
            XmlDocument oXMLDocumentResult;
            long lError = 0;
            string sError = "";


            if (oM3Procesos.M3PerXProceso.Count > 0)
            {
                foreach (M3PerXProceso p in oM3Procesos.M3PerXProceso)
                {
                    oXMLDocumentResult = this.M3_AUPerXProceso(p, oM3Procesos, oCmdEjecutar, ref lError, ref sError, loSQL);
                    if (lError != 0 || oXMLDocumentResult.SelectSingleNode("/RESPUESTA/ERROR").InnerText != "0")
                    {
                        return oXMLDocumentResult;
                    }
                }
            }

            oXMLDocumentResult = new XmlDocument();
            oXMLDocumentResult.LoadXml("<RESPUESTA><ERROR>0</ERROR><DESCRIPCION></DESCRIPCION></RESPUESTA>");
            return oXMLDocumentResult;
        }

        /// <summary>
        /// Sends one dynamic name/value pair of the process to M3_AUDINAMICAS on the caller's
        /// command. It returns the RESPUESTA document, and any exception becomes 10002 rather than
        /// propagating. A null command closes the caller's connection and returns 10001 without
        /// throwing.
        /// </summary>
        public XmlDocument M3_AUDinamicas(M3PDinamicas oM3PDinamicas, M3Procesos oM3Procesos, SqlCommand oCmdEjecutar, ref long lError, ref string sError, GSQL loSQL)
        {
            SqlParameter oParameter = new SqlParameter();
            XmlDocument oXMLDocumentResult = new XmlDocument();
            if (oCmdEjecutar == null)
            {
                loSQL.closeConnection();
                oXMLDocumentResult.LoadXml("<RESPUESTA><ERROR>10001</ERROR><DESCRIPCION>ERROR, COMANDO TRANSACCIONAL NULL ADDDETALLEITEMS</DESCRIPCION></RESPUESTA>");
                return oXMLDocumentResult;
            }

            try
            {
                oCmdEjecutar.Parameters.Clear();
                oCmdEjecutar.CommandType = System.Data.CommandType.StoredProcedure;
                oCmdEjecutar.CommandText = "M3_AUDINAMICAS";

                oParameter = oCmdEjecutar.Parameters.Add("@iIdLorrinix", SqlDbType.VarChar);
                oParameter.Value = this.gsIdkatios;

                oParameter = oCmdEjecutar.Parameters.Add("@iIdM3", SqlDbType.VarChar);
                oParameter.Value = oM3Procesos.IdM3;

                oParameter = oCmdEjecutar.Parameters.Add("@iTMIdProceso", SqlDbType.VarChar);
                oParameter.Value = oM3Procesos.TMIdProceso;

                oParameter = oCmdEjecutar.Parameters.Add("@iNombre", SqlDbType.VarChar);
                oParameter.Value = oM3PDinamicas.Nombre;

                oParameter = oCmdEjecutar.Parameters.Add("@iValor", SqlDbType.VarChar);
                // A null Valor is sent as an empty string, so the procedure always receives a
                // string value for @iValor.
                oParameter.Value = oM3PDinamicas.Valor != null ? oM3PDinamicas.Valor : "";

                loSQL.sql_SeleccionRegistrosXMLExplicit(oCmdEjecutar, ref lError, ref sError, false);

                if (lError == 0)
                {
                    oXMLDocumentResult.LoadXml("<RESPUESTA><ERROR>0</ERROR><DESCRIPCION></DESCRIPCION></RESPUESTA>");
                }
                else
                {
                    // The procedure's description gets ", ERROR M3_AUDinamicas" appended, so the
                    // source of the failure can be seen in the returned text.
                    oXMLDocumentResult.LoadXml("<RESPUESTA><ERROR>" + lError + "</ERROR><DESCRIPCION>" + sError + ", ERROR M3_AUDinamicas</DESCRIPCION></RESPUESTA>");
                }

                return oXMLDocumentResult;
            }
            catch (Exception e)
            {
                oXMLDocumentResult.LoadXml("<RESPUESTA><ERROR>10002</ERROR><DESCRIPCION>ERROR NO CONTROLADO M3_AUDinamicas</DESCRIPCION></RESPUESTA>");
                return oXMLDocumentResult;
            }
        }

        /// <summary>
        /// Sends one person of the process (person type, document type, document number, name) to
        /// M3_AUPERXPROCESO on the caller's command. The result and error handling match
        /// M3_AUDinamicas: null command gives 10001, a procedure error gives lError with a suffixed
        /// description, and an exception gives 10002.
        /// </summary>
        public XmlDocument M3_AUPerXProceso(M3PerXProceso oM3PerXProceso, M3Procesos oM3Procesos, SqlCommand oCmdEjecutar, ref long lError, ref string sError, GSQL loSQL)
        {
            SqlParameter oParameter = new SqlParameter();
            XmlDocument oXMLDocumentResult = new XmlDocument();
            if (oCmdEjecutar == null)
            {
                loSQL.closeConnection();
                oXMLDocumentResult.LoadXml("<RESPUESTA><ERROR>10001</ERROR><DESCRIPCION>ERROR, COMANDO TRANSACCIONAL NULL ADDDETALLEITEMS</DESCRIPCION></RESPUESTA>");
                return oXMLDocumentResult;
            }

            try
            {
                oCmdEjecutar.Parameters.Clear();
                oCmdEjecutar.CommandType = System.Data.CommandType.StoredProcedure;
                oCmdEjecutar.CommandText = "M3_AUPERXPROCESO";

                oParameter = oCmdEjecutar.Parameters.Add("@iIdLorrinix", SqlDbType.VarChar);
                oParameter.Value = this.gsIdkatios;

                oParameter = oCmdEjecutar.Parameters.Add("@iIdM3", SqlDbType.VarChar);
                oParameter.Value = oM3Procesos.IdM3;

                oParameter = oCmdEjecutar.Parameters.Add("@iTMIdProceso", SqlDbType.VarChar);
                oParameter.Value = oM3Procesos.TMIdProceso;

                oParameter = oCmdEjecutar.Parameters.Add("@iTipoPersona", SqlDbType.VarChar);
                oParameter.Value = oM3PerXProceso.TipoPersona;

                oParameter = oCmdEjecutar.Parameters.Add("@iTdoc", SqlDbType.VarChar);
                oParameter.Value = oM3PerXProceso.Tdoc;

                oParameter = oCmdEjecutar.Parameters.Add("@iNdoc", SqlDbType.VarChar);
                oParameter.Value = oM3PerXProceso.Ndoc;

                oParameter = oCmdEjecutar.Parameters.Add("@iNombre", SqlDbType.VarChar);
                oParameter.Value = oM3PerXProceso.Nombre;

                loSQL.sql_SeleccionRegistrosXMLExplicit(oCmdEjecutar, ref lError, ref sError, false);

                if (lError == 0)
                {
                    oXMLDocumentResult.LoadXml("<RESPUESTA><ERROR>0</ERROR><DESCRIPCION></DESCRIPCION></RESPUESTA>");
                }
                else
                {
                    oXMLDocumentResult.LoadXml("<RESPUESTA><ERROR>" + lError + "</ERROR><DESCRIPCION>" + sError + ", ERROR M3_AUPerXProceso</DESCRIPCION></RESPUESTA>");
                }

                return oXMLDocumentResult;
            }
            catch (Exception e)
            {
                oXMLDocumentResult.LoadXml("<RESPUESTA><ERROR>10002</ERROR><DESCRIPCION>ERROR NO CONTROLADO M3_AUPerXProceso</DESCRIPCION></RESPUESTA>");
                return oXMLDocumentResult;
            }
        }

        /// <summary>
        /// Creado para la implementacion del envio
        /// </summary>
        /// <param name="oM3Envio">Estructura base del Envio</param>
        /// <param name="oM3Procesos">Estructura base del Proceso</param>
        /// <param name="oCmdEjecutar">Conexion a la DB</param>
        /// <param name="lError">Indicador de error</param>
        /// <param name="sError">Indicador de error sobre el lError</param>
        /// <param name="loSQL">Conexion principal a la DB</param>
        /// <returns>oXMLDocumentResult - Mensaje de respuesta de los procedimientos dentro de la funcion</returns>
        public XmlDocument M3_AUFormasDeEnvio(M3PEnvios oM3Envio, M3Procesos oM3Procesos, SqlCommand oCmdEjecutar, ref long lError, ref string sError, GSQL loSQL)
        {
            // Writes one shipping record and then each of its activity dynamics on the same
            // command, so all of them share the caller's transaction. The caller commits or rolls
            // back based on the returned document and lError.
            SqlParameter oParameter = new SqlParameter();
            XmlDocument oXMLDocumentResult = new XmlDocument();
            if (oCmdEjecutar == null)
            {
                loSQL.closeConnection();
                oXMLDocumentResult.LoadXml("<RESPUESTA><ERROR>10001</ERROR><DESCRIPCION>ERROR, COMANDO TRANSACCIONAL NULL ADDDETALLEITEMS</DESCRIPCION></RESPUESTA>");
                return oXMLDocumentResult;
            }

            try
            {
                oCmdEjecutar.Parameters.Clear();
                oCmdEjecutar.CommandType = System.Data.CommandType.StoredProcedure;
                oCmdEjecutar.CommandText = "M3_AUFENVIO";

                oParameter = oCmdEjecutar.Parameters.Add("@IIdLorrinix", SqlDbType.VarChar);
                // This procedure takes the first parameter spelled @IIdLorrinix, unlike the
                // @iIdLorrinix spelling used by the other procedures here.
                oParameter.Value = this.gsIdkatios;

                oParameter = oCmdEjecutar.Parameters.Add("@iIdM3", SqlDbType.VarChar);
                oParameter.Value = oM3Procesos.IdM3;

                oParameter = oCmdEjecutar.Parameters.Add("@IdEnvio", SqlDbType.Decimal);
                oParameter.Value = oM3Envio.IdEnvio;

                oParameter = oCmdEjecutar.Parameters.Add("@IdFormaEnvio", SqlDbType.Decimal);
                oParameter.Value = oM3Envio.IdFormaEnvio;

                oParameter = oCmdEjecutar.Parameters.Add("@NombreFEnvio", SqlDbType.VarChar);
                oParameter.Value = oM3Envio.NombreFEnvio;

                oParameter = oCmdEjecutar.Parameters.Add("@Direccion", SqlDbType.VarChar);
                oParameter.Value = oM3Envio.Direccion;

                oParameter = oCmdEjecutar.Parameters.Add("@Pais", SqlDbType.VarChar);
                oParameter.Value = oM3Envio.Pais;

                oParameter = oCmdEjecutar.Parameters.Add("@Ciudad", SqlDbType.VarChar);
                oParameter.Value = oM3Envio.Ciudad;

                oParameter = oCmdEjecutar.Parameters.Add("@IdProceso", SqlDbType.VarChar);
                oParameter.Value = oM3Procesos.TMIdProceso;

                // The lError set by this call is read only by the check after the loop, so what
                // that check sees is the value left by the last call that ran.
                loSQL.sql_SeleccionRegistrosXMLExplicit(oCmdEjecutar, ref lError, ref sError, false);

                foreach (M3PDinamByActividad d in oM3Envio.M3PDinamByActividad)
                {
                    // Each activity dynamic is tagged with the shipping id and the literal
                    // "ENVIO". The loop breaks at the first call that leaves lError nonzero, so
                    // the following activities are not written.
                    M3_AUM3PDinamByActividad(d, oM3Procesos, oM3Envio.IdEnvio, "ENVIO", oCmdEjecutar, ref lError, ref sError, loSQL);
                    if (lError != 0)
                    {
                        break;
                    }
                }

                
                if (lError == 0)
                {
                    oXMLDocumentResult.LoadXml("<RESPUESTA><ERROR>0</ERROR><DESCRIPCION></DESCRIPCION></RESPUESTA>");
                }
                else
                {
                    // The description is suffixed with ", ERROR ADDDETALLEITEMS", the same label
                    // used by the null-command and exception messages of this method.
                    oXMLDocumentResult.LoadXml("<RESPUESTA><ERROR>" + lError + "</ERROR><DESCRIPCION>" + sError + ", ERROR ADDDETALLEITEMS</DESCRIPCION></RESPUESTA>");
                }

                return oXMLDocumentResult;
            }
            catch (Exception e)
            {
                oXMLDocumentResult.LoadXml("<RESPUESTA><ERROR>10002</ERROR><DESCRIPCION>ERROR NO CONTROLADO ADDDETALLEITEMS</DESCRIPCION></RESPUESTA>");
                return oXMLDocumentResult;
            }
        }

        public XmlDocument GetInfoEmpresa()
        {
            XmlDocument oXMLDocumentResult;
            // This method uses its own GSQL connection, separate from any caller transaction, and
            // closes it after the try/catch on both the success and the error path.
            GSQL loSQL = new GSQL(gsConexion);
            try
            {
                long lError = 0;
                string sError = "";

                // Single quotes in gsIdkatios are doubled so the value stays inside the SQL string
                // literal; for example, ab'c becomes 'ab''c'. A null id becomes an empty string.
                // FOR XML AUTO, TYPE returns the matching row as an XML element named after the
                // table, and NOLOCK reads without taking shared locks.
                string query = " SELECT Empresa, IUEmpresa,FacturaElectronica FROM lorrinix WITH(NOLOCK) WHERE IdLorrinix ='" + (this.gsIdkatios ?? "").Replace("'", "''") + "' FOR XML AUTO, TYPE ";

                oXMLDocumentResult = loSQL.sql_SeleccionRegistrosXML(query, ref lError, ref sError);
            }
            catch
            {
                oXMLDocumentResult = new XmlDocument();
                oXMLDocumentResult.LoadXml("<RESPUESTA><ERROR>10002</ERROR><DESCRIPCION>ERROR NO CONTROLADO GetInfoEmpresa</DESCRIPCION></RESPUESTA>");
            }
            loSQL.closeConnection();
            return oXMLDocumentResult;
        }

        /// <summary>
        /// Builds an M3EntregaRN on this instance and the given diary id, and forwards the call to
        /// it. Because the items list and the header id are passed by ref, any change the action
        /// class makes to them reaches the caller. An exception from it becomes a 10002 "Envio"
        /// document.
        /// </summary>
        public XmlDocument M3_AUListaFormasDeEnvio(M3Procesos oM3Procesos, SqlCommand oCmdEjecutar, GSQL loSQL, ref List<M3_ProcEncItems> olM3PEncItems, ref double iIDEncabezado, string sIDDiario)
        {
            try
            {
                M3EntregaRN rN = new M3EntregaRN(this, sIDDiario);
                return rN.M3_AUListaFormasDeEnvio( oM3Procesos, oCmdEjecutar, loSQL, ref olM3PEncItems, ref iIDEncabezado);
            }
            catch{
                XmlDocument oXMLDocumentResult = new XmlDocument();
                oXMLDocumentResult.LoadXml("<RESPUESTA><ERROR>10002</ERROR><DESCRIPCION>ERROR NO CONTROLADO Envio</DESCRIPCION></RESPUESTA>");
                return oXMLDocumentResult;
            }
        }

        public XmlDocument M3_AUListaM3PRecepcion(M3Procesos oM3Procesos, SqlCommand oCmdEjecutar, GSQL loSQL, ref List<M3_ProcEncItems> olM3PEncItems, ref double iIDEncabezado, string sIDDiario)
        {
            try
            {
                // Same forwarding pattern as the shipping list, here to M3RecepcionRN. Changes to
                // the ref items list and header id flow back to the caller, and any exception
                // becomes a 10002 document.
                M3RecepcionRN rc = new M3RecepcionRN(this, sIDDiario); 
                return rc.M3_AUListaM3PRecepcion(oM3Procesos, oCmdEjecutar, loSQL, ref olM3PEncItems, ref iIDEncabezado);
            }
            catch
            {
                XmlDocument oXMLDocumentResult = new XmlDocument();
                oXMLDocumentResult.LoadXml("<RESPUESTA><ERROR>10002</ERROR><DESCRIPCION>ERROR NO CONTROLADO Recepcion</DESCRIPCION></RESPUESTA>");
                return oXMLDocumentResult;
            }
        }

        public XmlDocument M3_AUListaM3RegistroTrx(M3Procesos oM3Procesos, SqlCommand oCmdEjecutar, GSQL loSQL, ref List<M3_ProcEncItems> olM3PEncItems, ref double iIDEncabezado, string sIDDiario)
        {
            try
            {
               // Forwards to RegistroTRX, built on this instance and the diary id. Only the
               // command, the GSQL and the ref header id go with the call. An exception from it
               // becomes a 10002 document.
               RegistroTRX rc = new RegistroTRX(this, sIDDiario); 
                return rc.M3AURegistroTRX(oM3Procesos, oCmdEjecutar, loSQL, ref iIDEncabezado);
            }
            catch
            {
                XmlDocument oXMLDocumentResult = new XmlDocument();
                oXMLDocumentResult.LoadXml("<RESPUESTA><ERROR>10002</ERROR><DESCRIPCION>ERROR NO CONTROLADO Recepcion</DESCRIPCION></RESPUESTA>");
                return oXMLDocumentResult;
            }
        }
    }
}
