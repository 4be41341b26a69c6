/*
 * Writes product master data, price lists with their presentation levels, extra product attributes
 * and promotion-condition details through stored procedures, and reads shipping methods and price
 * lists. Most writers take the caller's SqlCommand and GSQL, so several procedures can run inside
 * one transaction. Each clears the command's parameters, sends the tenant id from gsIdkatios plus
 * the entity's fields, and reports through the ref lError/sError pair and a RESPUESTA document.
 * The single-argument M3_AUM3PRDLISTA and addDetCondiPromo open a transaction themselves, call the
 * matching writer, and commit when lError is 0 or roll back otherwise. registrarColonia renders an
 * HTML body from an XSL template and hands it to RNDiario as a notification addressed to a value
 * read from the LorrinixM3 table.
 */
using System;
using System.Configuration;
using System.Data;
using System.Data.SqlClient;
using System.Diagnostics;
using System.Xml;
using WE8Persistencia;
using WE8Generales;
using IntegracionLantelio;
using Newtonsoft.Json;
using System.Net.Http;
using System.Net.Http.Headers;
using Personas;
using ServGenerales;
using Personas.Negocio;
using M3.Models.Maestro;
using M3.Models.Promociones;

namespace M3.Negocio
{
    public partial class RNM3Maestro
    {
        /// <summary>
        /// Sends one general product record to M3_AUM3PRDGENERAL on the caller's command and
        /// transaction. It neither commits nor rolls back; the caller decides from lError.
        /// oM3PrdGrp is read only when the product's own TIPO is null.
        /// </summary>
        public XmlDocument M3_AUM3PRDGENERAL(M3PrdGeneral oM3PrdGeneral, System.Data.SqlClient.SqlCommand oCmdEjecutar, GSQL loSQL, ref long lError, ref string sError, M3PrdGrp oM3PrdGrp = null)
        {
            XmlDocument docuResp;
            try
            {
                SqlParameter oParam = new SqlParameter();

                // Clearing is needed because the same command is reused for several procedures in
                // one transaction. Leftover parameters from an earlier call would otherwise be
                // sent to this procedure as well.
                oCmdEjecutar.Parameters.Clear();
                oCmdEjecutar.CommandType = CommandType.StoredProcedure;
                oCmdEjecutar.CommandText = "M3_AUM3PRDGENERAL";

                oParam = oCmdEjecutar.Parameters.Add("@IDKATIOS", System.Data.SqlDbType.VarChar);
                oParam.Value = gsIdkatios;

                oParam = oCmdEjecutar.Parameters.Add("@SKU", System.Data.SqlDbType.VarChar);
                oParam.Value = oM3PrdGeneral.SKU;

                oParam = oCmdEjecutar.Parameters.Add("@LOTE", System.Data.SqlDbType.VarChar);
                oParam.Value = oM3PrdGeneral.LOTE;

                oParam = oCmdEjecutar.Parameters.Add("@NOMBRE1", System.Data.SqlDbType.VarChar);
                oParam.Value = oM3PrdGeneral.NOMBRE1;

                oParam = oCmdEjecutar.Parameters.Add("@ACT1CTBL", System.Data.SqlDbType.VarChar);
                oParam.Value = oM3PrdGeneral.ACT1CTBL;

                oParam = oCmdEjecutar.Parameters.Add("@ACT2CTBL", System.Data.SqlDbType.VarChar);
                oParam.Value = oM3PrdGeneral.ACT2CTBL;

                oParam = oCmdEjecutar.Parameters.Add("@CTBLDPRD", System.Data.SqlDbType.VarChar);
                oParam.Value = oM3PrdGeneral.CTBLDPRD;

                oParam = oCmdEjecutar.Parameters.Add("@CTBLDIMPPRD", System.Data.SqlDbType.VarChar);
                oParam.Value = oM3PrdGeneral.CTBLDIMPPRD;

                oParam = oCmdEjecutar.Parameters.Add("@SKP1", System.Data.SqlDbType.VarChar);
                oParam.Value = oM3PrdGeneral.SKP1;

                oParam = oCmdEjecutar.Parameters.Add("@SKP2", System.Data.SqlDbType.VarChar);
                oParam.Value = oM3PrdGeneral.SKP2;

                oParam = oCmdEjecutar.Parameters.Add("@SKP3", System.Data.SqlDbType.VarChar);
                oParam.Value = oM3PrdGeneral.SKP3;

                oParam = oCmdEjecutar.Parameters.Add("@SKP4", System.Data.SqlDbType.VarChar);
                oParam.Value = oM3PrdGeneral.SKP4;

                oParam = oCmdEjecutar.Parameters.Add("@SKP5", System.Data.SqlDbType.VarChar);
                oParam.Value = oM3PrdGeneral.SKP5;

                oParam = oCmdEjecutar.Parameters.Add("@TIPO", System.Data.SqlDbType.VarChar);
                // TIPO falls back to the group's TIPO. If TIPO is null and no group was passed,
                // oM3PrdGrp is null, the dereference throws, and the catch block reports 9999.
                oParam.Value = oM3PrdGeneral.TIPO != null ? oM3PrdGeneral.TIPO : oM3PrdGrp.TIPO;

                oParam = oCmdEjecutar.Parameters.Add("@NOMBRELARGO", System.Data.SqlDbType.VarChar);
                // A null long name is sent as the four-character text "null", not as a database
                // NULL, so the procedure receives a non-empty string.
                if (oM3PrdGeneral.NOMBRELARGO == null) { oParam.Value = "null"; }
                else { oParam.Value = oM3PrdGeneral.NOMBRELARGO; }

                // The procedure's result document only carries lError and sError back here. Both
                // branches below replace it with a fixed RESPUESTA envelope, so callers never see
                // the procedure's output.
                docuResp = loSQL.sql_SeleccionRegistrosXMLExplicit(oCmdEjecutar, ref lError, ref sError);
                if (lError != 0)
                {
                    docuResp = new XmlDocument();
                    // Code 1000 marks a failure reported by the data layer, as opposed to 9999 for
                    // an exception caught in this method. lError itself keeps the value the data
                    // layer set.
                    docuResp.LoadXml("<RESPUESTA><ERROR>1000</ERROR><DESCRIPCION>Error M3_AUM3PRDGENERAL - SKU=" + oM3PrdGeneral.SKU + " - sError:" + sError + "</DESCRIPCION></RESPUESTA>");
                    Trace.we7Trace.GetInstance.escribir(1, "M3_AUM3PRDGENERAL", "Error en  SKU=" + oM3PrdGeneral.SKU + " -- " + sError);
                }
                else
                {
                    docuResp = new XmlDocument();
                    docuResp.LoadXml("<RESPUESTA><ERROR>0</ERROR><DESCRIPCION>OK</DESCRIPCION></RESPUESTA>");
                }
            }
            catch (Exception ex)
            {
                // lError is forced to a non-zero value here, so a caller that checks only lError,
                // and not the returned document, still treats the write as failed and rolls back.
                lError = 9999;
                sError = "ERROR NO CONTROLADO M3_AUM3PRDGENERAL";
                docuResp = new XmlDocument();
                docuResp.LoadXml("<RESPUESTA><ERROR>9999</ERROR><DESCRIPCION>" + sError + "</DESCRIPCION></RESPUESTA>");
                Trace.we7Trace.GetInstance.escribir(1, "M3_AUM3PRDGENERAL", "Error en  SKU=" + oM3PrdGeneral.SKU + " -- " + ex.Message);
            }

            return docuResp;
        }

        /// <summary>
        /// Transaction wrapper for one price-list row. It opens a connection and transaction,
        /// delegates to the overload below, and commits only if lError is still 0. Its response
        /// echoes the overload's lError and sError. For example, a failed presentation gives 1001
        /// together with that presentation's error text.
        /// </summary>
        public XmlDocument M3_AUM3PRDLISTA(M3PrdLista oM3PrdLista)
        {
            XmlDocument docuResp;
            GSQL loSQL = null;
            SqlCommand oCmdEjecutar = null;
            try
            {
                loSQL = new GSQL(gsConexion);
                long lError = 0;
                string sError = "";

                // The command returned here carries the transaction used for the price row and for
                // each of its presentations, so all of them commit or roll back together.
                oCmdEjecutar = loSQL.crearTransaccion(ref lError, ref sError);
                // The overload's returned document is discarded. Only lError and sError decide
                // between commit and rollback and shape the response.
                M3_AUM3PRDLISTA(oM3PrdLista, oCmdEjecutar, loSQL, ref lError, ref sError);
                if (lError != 0)
                {
                    oCmdEjecutar.Transaction.Rollback();
                    docuResp = new XmlDocument();
                    docuResp.LoadXml("<RESPUESTA><ERROR>" + lError + "</ERROR><DESCRIPCION>" + sError + "</DESCRIPCION></RESPUESTA>");
                }
                else
                {
                    oCmdEjecutar.Transaction.Commit();
                    docuResp = new XmlDocument();
                    docuResp.LoadXml("<RESPUESTA><ERROR>0</ERROR><DESCRIPCION>Operacion realizada exitosamente</DESCRIPCION></RESPUESTA>");
                }
                // The connection is closed here on the normal path. An exception skips this call,
                // and the catch block rolls back and closes the connection instead.
                loSQL.closeConnection();

                return docuResp;
            }
            catch
            {
                try
                {
                    // Rollback is attempted only when a transaction exists, and any failure it
                    // raises is swallowed. That way the connection below is still closed and the
                    // 9999 document is returned.
                    if (oCmdEjecutar != null && oCmdEjecutar.Transaction != null) { oCmdEjecutar.Transaction.Rollback(); }
                }
                catch { }
                if (loSQL != null) { loSQL.closeConnection(); }
                docuResp = new XmlDocument();
                docuResp.LoadXml("<RESPUESTA><ERROR>9999</ERROR><DESCRIPCION>ERROR NO CONTROLADO M3_AUM3PRDLISTA</DESCRIPCION></RESPUESTA>");
                return docuResp;
            }

        }

        /// <summary>
        /// Writes one price-list row and then each of its presentations on the caller's command. It
        /// stops at the first failed presentation and leaves lError non-zero, so the caller can
        /// roll back everything written so far.
        /// </summary>
        public XmlDocument M3_AUM3PRDLISTA(M3PrdLista oM3PrdLista, System.Data.SqlClient.SqlCommand oCmdEjecutar, GSQL loSQL, ref long lError, ref string sError)
        {
            XmlDocument docuResp;
            SqlParameter oParam;

            try
            {
                oParam = new SqlParameter();
                oCmdEjecutar.Parameters.Clear();
                oCmdEjecutar.CommandType = CommandType.StoredProcedure;
                oCmdEjecutar.CommandText = "M3_AUM3PRDLISTA";
                oParam = oCmdEjecutar.Parameters.Add("@IDKATIOS", System.Data.SqlDbType.VarChar);
                oParam.Value = gsIdkatios;

                oParam = oCmdEjecutar.Parameters.Add("@IDLISTA", System.Data.SqlDbType.VarChar);
                oParam.Value = oM3PrdLista.IDLISTA;

                oParam = oCmdEjecutar.Parameters.Add("@SKU", System.Data.SqlDbType.VarChar);
                oParam.Value = oM3PrdLista.SKU;

                oParam = oCmdEjecutar.Parameters.Add("@LOTE", System.Data.SqlDbType.VarChar);
                oParam.Value = oM3PrdLista.LOTE;

                oParam = oCmdEjecutar.Parameters.Add("@PRECIO", System.Data.SqlDbType.Decimal);
                oParam.Value = oM3PrdLista.PRECIO;

                // LB, LC and LD are added only when they hold a value above zero. For 0, a
                // negative value or null the parameter is left out, and the procedure gets no
                // value for it. Example: LB=12.5 and LC=0 send @LB only.
                if (oM3PrdLista.LB != null && oM3PrdLista.LB > 0)
                {
                    oParam = oCmdEjecutar.Parameters.Add("@LB", System.Data.SqlDbType.Decimal);
                    oParam.Value = oM3PrdLista.LB;
                }

                if (oM3PrdLista.LC != null && oM3PrdLista.LC > 0)
                {
                    oParam = oCmdEjecutar.Parameters.Add("@LC", System.Data.SqlDbType.Decimal);
                    oParam.Value = oM3PrdLista.LC;
                }

                if (oM3PrdLista.LD != null && oM3PrdLista.LD > 0)
                {
                    oParam = oCmdEjecutar.Parameters.Add("@LD", System.Data.SqlDbType.Decimal);
                    oParam.Value = oM3PrdLista.LD;
                }

                // The price row is written before the loop because each presentation call clears
                // and reuses this same command.
                docuResp = loSQL.sql_SeleccionRegistrosXMLExplicit(oCmdEjecutar, ref lError, ref sError);

                if (lError != 0)
                {
                    docuResp = new XmlDocument();
                    docuResp.LoadXml("<RESPUESTA><ERROR>1000</ERROR><DESCRIPCION>Error M3_AUM3PRDLISTA - IDLISTA=" + oM3PrdLista.IDLISTA + " - sError:" + sError + "</DESCRIPCION></RESPUESTA>");
                    Trace.we7Trace.GetInstance.escribir(1, "M3_AUM3PRDLISTA", "Error en  IDLISTA=" + oM3PrdLista.IDLISTA + " -- " + sError);
                }
                else
                {
                    // An empty presentation collection skips straight to OK. A null collection
                    // makes this foreach throw, which ends in the catch block with 9999.
                    foreach (M3Presentaciones n in oM3PrdLista.M3Presentaciones)
                    {
                        // Every presentation is written under the IDLISTA, SKU and LOTE of the row
                        // just saved, because those keys are taken from oM3PrdLista rather than
                        // from the presentation.
                        M3_AUM3PRDPresentaciones(oM3PrdLista, n, oCmdEjecutar, loSQL, ref lError, ref sError);
                        if (lError != 0)
                        {
                            docuResp = new XmlDocument();
                            docuResp.LoadXml("<RESPUESTA><ERROR>1001</ERROR><DESCRIPCION>Error Presentaciones lista - IDLISTA=" + oM3PrdLista.IDLISTA + " - sError:" + sError + "</DESCRIPCION></RESPUESTA>");
                            // The early return leaves the presentation's lError and sError in the
                            // ref parameters. The wrapper then uses them to roll back and to build
                            // its response.
                            return docuResp;
                        }
                    }
                    docuResp = new XmlDocument();
                    docuResp.LoadXml("<RESPUESTA><ERROR>0</ERROR><DESCRIPCION>OK</DESCRIPCION></RESPUESTA>");
                }
            }
            catch (Exception e)
            {
                lError = 9999;
                sError = "ERROR NO CONTROLADO M3_AUM3PRDLISTA";
                docuResp = new XmlDocument();
                docuResp.LoadXml("<RESPUESTA><ERROR>9999</ERROR><DESCRIPCION>" + sError + "</DESCRIPCION></RESPUESTA>");
                Trace.we7Trace.GetInstance.escribir(1, "M3_AUM3PRDLISTA", "CatchError en IDLISTA=" + oM3PrdLista.IDLISTA + " -- " + e.Message);
            }

            return docuResp;
        }

        /// <summary>
        /// Writes one extra attribute for a SKU and lot inside the caller's transaction. Like the
        /// sibling methods, its catch block sets lError to 9999, so a caller that checks only
        /// lError sees an exception raised here.
        /// </summary>
        public XmlDocument M3_AUM3PGenAdicionales(M3PGenAdicionales oM3PGenAdicionales, System.Data.SqlClient.SqlCommand oCmdEjecutar, GSQL loSQL, ref long lError, ref string sError)
        {
            XmlDocument docuResp;
            try
            {
                SqlParameter oParam = new SqlParameter();
                oCmdEjecutar.Parameters.Clear();
                oCmdEjecutar.CommandType = CommandType.StoredProcedure;
                oCmdEjecutar.CommandText = "M3_AUM3PGenAdicionales";

                oParam = oCmdEjecutar.Parameters.Add("@IDKATIOS", System.Data.SqlDbType.VarChar);
                oParam.Value = gsIdkatios;

                oParam = oCmdEjecutar.Parameters.Add("@SKU", System.Data.SqlDbType.VarChar);
                oParam.Value = oM3PGenAdicionales.SKU;

                oParam = oCmdEjecutar.Parameters.Add("@LOTE", System.Data.SqlDbType.VarChar);
                oParam.Value = oM3PGenAdicionales.LOTE;

                oParam = oCmdEjecutar.Parameters.Add("@ATRIBUTO", System.Data.SqlDbType.VarChar);
                oParam.Value = oM3PGenAdicionales.ATRIBUTO;

                oParam = oCmdEjecutar.Parameters.Add("@VALOR", System.Data.SqlDbType.VarChar);
                oParam.Value = oM3PGenAdicionales.VALOR;

                // As in the sibling writers, the procedure's output is replaced below, and only
                // lError selects the envelope.
                docuResp = loSQL.sql_SeleccionRegistrosXMLExplicit(oCmdEjecutar, ref lError, ref sError);
                if (lError != 0)
                {
                    docuResp = new XmlDocument();
                    docuResp.LoadXml("<RESPUESTA><ERROR>1000</ERROR><DESCRIPCION> sError:" + sError + "</DESCRIPCION></RESPUESTA>");
                    Trace.we7Trace.GetInstance.escribir(1, "M3_AUM3PGenAdicionales", "Error en SKU=" + oM3PGenAdicionales.SKU + " -- " + sError);
                }
                else
                {
                    docuResp = new XmlDocument();
                    docuResp.LoadXml("<RESPUESTA><ERROR>0</ERROR><DESCRIPCION>OK</DESCRIPCION></RESPUESTA>");
                }
            }
            catch (Exception e)
            {
                lError = 9999;
                sError = "ERROR NO CONTROLADO M3_AUM3PGenAdicionales";
                docuResp = new XmlDocument();
                // Here the exception message goes into the returned description, while sError
                // keeps only the fixed text.
                docuResp.LoadXml("<RESPUESTA><ERROR>9999</ERROR><DESCRIPCION>ERROR NO CONTROLADO M3_AUM3PGenAdicionales - " + e.Message + "</DESCRIPCION></RESPUESTA>");
                Trace.we7Trace.GetInstance.escribir(1, "M3_AUM3PGenAdicionales", "CatchError en SKU=" + oM3PGenAdicionales.SKU + " -- " + e.Message);
            }

            return docuResp;

        }

        /// <summary>
        /// Writes one presentation level of a price list. The key values (IDLISTA, SKU, LOTE) come
        /// from the parent list, and only NIVELPRS, VALOR and TOPE come from the presentation. The
        /// list passed in must therefore be the one the presentation belongs to.
        /// </summary>
        public XmlDocument M3_AUM3PRDPresentaciones(M3PrdLista oM3PrdLista
                                      , M3Presentaciones oM3Presentaciones, System.Data.SqlClient.SqlCommand oCmdEjecutar, GSQL loSQL, ref long lError, ref string sError)
        {
            XmlDocument docuResp;
            try
            {
                SqlParameter oParam = new SqlParameter();
                oCmdEjecutar.Parameters.Clear();
                oCmdEjecutar.CommandType = CommandType.StoredProcedure;
                oCmdEjecutar.CommandText = "M3_AUM3PRDPRESENTACIONES";

                oParam = oCmdEjecutar.Parameters.Add("@IDKATIOS", System.Data.SqlDbType.VarChar);
                oParam.Value = gsIdkatios;

                oParam = oCmdEjecutar.Parameters.Add("@IDLISTA", System.Data.SqlDbType.VarChar);
                oParam.Value = oM3PrdLista.IDLISTA;

                oParam = oCmdEjecutar.Parameters.Add("@SKU", System.Data.SqlDbType.VarChar);
                oParam.Value = oM3PrdLista.SKU;

                oParam = oCmdEjecutar.Parameters.Add("@LOTE", System.Data.SqlDbType.VarChar);
                oParam.Value = oM3PrdLista.LOTE;

                oParam = oCmdEjecutar.Parameters.Add("@NIVELPRS", System.Data.SqlDbType.VarChar);
                oParam.Value = oM3Presentaciones.NIVELPRS;

                oParam = oCmdEjecutar.Parameters.Add("@VALOR", System.Data.SqlDbType.Decimal);
                oParam.Value = oM3Presentaciones.VALOR;

                // TOPE is sent as Int and VALOR as Decimal, unlike the VarChar key fields.
                oParam = oCmdEjecutar.Parameters.Add("@TOPE", System.Data.SqlDbType.Int);
                oParam.Value = oM3Presentaciones.TOPE;

                docuResp = loSQL.sql_SeleccionRegistrosXMLExplicit(oCmdEjecutar, ref lError, ref sError);
                if (lError != 0)
                {
                    docuResp = new XmlDocument();
                    docuResp.LoadXml("<RESPUESTA><ERROR>1000</ERROR><DESCRIPCION>Error M3_AUM3PRDPresentaciones - IDLISTA=" + oM3PrdLista.IDLISTA + " - sError:" + sError + "</DESCRIPCION></RESPUESTA>");
                    Trace.we7Trace.GetInstance.escribir(1, "M3_AUM3PRDPresentaciones", "Error en  IDLISTA=" + oM3PrdLista.IDLISTA + " -- " + sError);
                }
                else
                {
                    docuResp = new XmlDocument();
                    docuResp.LoadXml("<RESPUESTA><ERROR>0</ERROR><DESCRIPCION>OK</DESCRIPCION></RESPUESTA>");
                }
            }
            catch (Exception e)
            {
                // Setting lError to 9999 makes the presentation loop in M3_AUM3PRDLISTA stop and
                // report 1001.
                lError = 9999;
                sError = "ERROR NO CONTROLADO M3_AUM3PRDLISTA";
                docuResp = new XmlDocument();
                docuResp.LoadXml("<RESPUESTA><ERROR>9999</ERROR><DESCRIPCION>" + sError + "</DESCRIPCION></RESPUESTA>");
                Trace.we7Trace.GetInstance.escribir(1, "M3_AUM3PRDPresentaciones", "CatchError en IDLISTA=" + oM3PrdLista.IDLISTA + " -- " + e.Message);
            }


            return docuResp;

        }

        /// <summary>
        /// Writes one extra attribute keyed by SKP1, with two integer levels and the group's TIPO,
        /// on the caller's command and transaction.
        /// </summary>
        public XmlDocument M3_AUM3PRDADICIONALES(M3PrdAdicionales oM3PrdAdicionales, M3PrdGrp oM3PrdGrp, System.Data.SqlClient.SqlCommand oCmdEjecutar, GSQL loSQL, ref long lError, ref string sError)
        {
            XmlDocument docuResp;
            try
            {
                SqlParameter oParam = new SqlParameter();
                oCmdEjecutar.Parameters.Clear();
                oCmdEjecutar.CommandType = CommandType.StoredProcedure;
                oCmdEjecutar.CommandText = "M3_AUM3PRDADICIONALES";

                oParam = oCmdEjecutar.Parameters.Add("@IDKATIOS", System.Data.SqlDbType.VarChar);
                oParam.Value = gsIdkatios;

                oParam = oCmdEjecutar.Parameters.Add("@SKP1", System.Data.SqlDbType.VarChar);
                oParam.Value = oM3PrdAdicionales.SKP1;

                oParam = oCmdEjecutar.Parameters.Add("@ATRIBUTO", System.Data.SqlDbType.VarChar);
                oParam.Value = oM3PrdAdicionales.ATRIBUTO;

                oParam = oCmdEjecutar.Parameters.Add("@VALOR", System.Data.SqlDbType.VarChar);
                oParam.Value = oM3PrdAdicionales.VALOR;

                oParam = oCmdEjecutar.Parameters.Add("@NIVEL1", System.Data.SqlDbType.Int);
                oParam.Value = oM3PrdAdicionales.NIVEL1;

                oParam = oCmdEjecutar.Parameters.Add("@NIVEL2", System.Data.SqlDbType.Int);
                oParam.Value = oM3PrdAdicionales.NIVEL2;

                oParam = oCmdEjecutar.Parameters.Add("@TIPO", System.Data.SqlDbType.VarChar);
                // TIPO comes only from the group here, with no fallback as in M3_AUM3PRDGENERAL. A
                // null oM3PrdGrp throws at this line and yields 9999.
                oParam.Value = oM3PrdGrp.TIPO;

                docuResp = loSQL.sql_SeleccionRegistrosXMLExplicit(oCmdEjecutar, ref lError, ref sError);
                if (lError != 0)
                {
                    docuResp = new XmlDocument();
                    docuResp.LoadXml("<RESPUESTA><ERROR>1000</ERROR><DESCRIPCION>Error M3_AUM3PRDADICIONALES - SKP1=" + oM3PrdAdicionales.SKP1 + " - sError:" + sError + "</DESCRIPCION></RESPUESTA>");
                    Trace.we7Trace.GetInstance.escribir(1, "M3_AUM3PRDADICIONALES", "Error en SKP1=" + oM3PrdAdicionales.SKP1 + " -- " + sError);
                }
                else
                {
                    docuResp = new XmlDocument();
                    docuResp.LoadXml("<RESPUESTA><ERROR>0</ERROR><DESCRIPCION>OK</DESCRIPCION></RESPUESTA>");
                }
            }
            catch (Exception e)
            {
                lError = 9999;
                sError = "ERROR NO CONTROLADO M3_AUM3PRDADICIONALES";
                docuResp = new XmlDocument();
                docuResp.LoadXml("<RESPUESTA><ERROR>9999</ERROR><DESCRIPCION>" + sError + "</DESCRIPCION></RESPUESTA>");
                Trace.we7Trace.GetInstance.escribir(1, "M3_AUM3PRDADICIONALES", "CatchError en SKP1=" + oM3PrdAdicionales.SKP1 + " -- " + e.Message);
            }


            return docuResp;

        }

        /// <summary>
        /// Standalone entry point for one promotion-condition detail. It opens its own transaction,
        /// delegates to m3_auDetCondiPromo, commits when lError is 0 and rolls back otherwise, then
        /// closes the connection.
        /// </summary>
        public XmlDocument addDetCondiPromo(M3DETCONDIPROMO det_condi_promo)
        {
            GSQL loSQL = new GSQL(gsConexion);
            long lError = 0;
            string sError = "";
            // The transaction is created before the try block. An exception thrown while creating
            // it reaches this method's caller instead of the catch below.
            SqlCommand oCmdEjecutar = loSQL.crearTransaccion(ref lError, ref sError);
            XmlDocument docuResp;

            try
            {
                // The delegate's returned document is ignored. lError and sError alone decide the
                // outcome and fill the response.
                m3_auDetCondiPromo(det_condi_promo, oCmdEjecutar, loSQL, ref lError, ref sError);
                if (lError != 0)
                {
                    oCmdEjecutar.Transaction.Rollback();
                    docuResp = new XmlDocument();
                    docuResp.LoadXml("<RESPUESTA><ERROR>" + lError + "</ERROR><DESCRIPCION>" + sError + "</DESCRIPCION></RESPUESTA>");
                }
                else
                {
                    oCmdEjecutar.Transaction.Commit();
                    docuResp = new XmlDocument();
                    docuResp.LoadXml("<RESPUESTA><ERROR>0</ERROR><DESCRIPCION>Operacion realizada exitosamente</DESCRIPCION></RESPUESTA>");
                }
            }
            catch (Exception e)
            {
                oCmdEjecutar.Transaction.Rollback();
                docuResp = new XmlDocument();
                docuResp.LoadXml("<RESPUESTA><ERROR>9999</ERROR><DESCRIPCION>ERROR NO CONTROLADO addProducto " + e.Message + "</DESCRIPCION></RESPUESTA>");
            }

            // The connection is closed after the try/catch, so it is released on the normal path
            // and on the handled-exception path alike.
            loSQL.closeConnection();

            return docuResp;
        }

        //Registrar por Colonia
        public XmlDocument registrarColonia(string sColonia, string sCodPostal, string sTelefono, string ndoc, string sLinea1, string sCodestado)
        {
            // Success is reported as soon as the HTML body has been built. The notification call's
            // returned document is stored in docuRespDiario but is not examined before OK is
            // returned.
            string sEmailRegistrarColonia;
            string sRespuestaArmarHtml;

            XmlDocument docuResp = new XmlDocument();
            XmlDocument docuRespDiario = new XmlDocument();

            RNDiario diario = new RNDiario(gsIdkatios);
            // If the address lookup fails, getEmailRegistrarColonia returns an empty string, and
            // that empty address is passed on to the notification call.
            sEmailRegistrarColonia = getEmailRegistrarColonia();
            sRespuestaArmarHtml = armarHtmlRegistrarColonia(sColonia, sCodPostal, sTelefono,ndoc, sLinea1, sCodestado);
            // armarHtmlRegistrarColonia signals failure with the literal text ERROR, so only that
            // exact string counts as a failure here.
            if (sRespuestaArmarHtml != "ERROR")
            {
                Trace.we7Trace.GetInstance.escribir(1, "registrarColonia", "Enviando correo a: " + sEmailRegistrarColonia);
                docuRespDiario = diario.AddDiarioNotificacion("1", "79242941", "6901", sEmailRegistrarColonia, false, "Registro de Colonia", "", "MAILRCOLONIA", sRespuestaArmarHtml,
                                  null, null, "", "", "1", "", "0");

              
                docuResp.LoadXml("<RESPUESTA><ERROR>0</ERROR><DESCRIPCION>OK</DESCRIPCION></RESPUESTA>");
                return docuResp;
            }
            else
            {
                docuResp.LoadXml("<RESPUESTA><ERROR>1001</ERROR><DESCRIPCION>registrarColonia: Error al enviar el mensaje.</DESCRIPCION></RESPUESTA>");
                return docuResp;
            }
        }

        /// <summary>
        /// Builds a DATOS XML document from the six inputs and turns it into HTML with the tenant's
        /// RegistrarColoniaEmail.xsl. Any exception is traced and turned into the string ERROR,
        /// which registrarColonia checks for.
        /// </summary>
        public string armarHtmlRegistrarColonia(string sColonia, string sCodPostal, string sTelefono, string ndoc, string sLinea1, string sCodestado)
        {
            string respuesta = "";
            string sXMLDatosTransferencia = "<DATOS>";
            string sRutaXSL;

            XmlDocument docuDatosTransferencia = new XmlDocument();
            RNGeneral generales = new RNGeneral(gsIdkatios);

            try
            {
                // Example: a pathBase of C:/app and tenant T1 give
                // C:/app/Docs/T1/RegistrarColoniaEmail.xsl. A missing pathBase key makes ToString
                // throw, which ends in the ERROR result.
                sRutaXSL = System.Configuration.ConfigurationManager.AppSettings["pathBase"].ToString() + "/Docs/" + gsIdkatios + "/RegistrarColoniaEmail.xsl";
                // Each value is escaped so that characters such as < and & cannot break the XML.
                // For example "A&B" becomes "A&amp;B".
                sXMLDatosTransferencia += "<COLONIA>" + System.Security.SecurityElement.Escape(sColonia) + "</COLONIA>";
                sXMLDatosTransferencia += "<CODPOSTAL>" + System.Security.SecurityElement.Escape(sCodPostal) + "</CODPOSTAL>";
                sXMLDatosTransferencia += "<TELEFONO>" + System.Security.SecurityElement.Escape(sTelefono) + "</TELEFONO>";
                sXMLDatosTransferencia += "<NDOC>" + System.Security.SecurityElement.Escape(ndoc) + "</NDOC>";
                sXMLDatosTransferencia += "<LINEA>" + System.Security.SecurityElement.Escape(sLinea1) + "</LINEA>";
                sXMLDatosTransferencia += "<ESTADO>" + System.Security.SecurityElement.Escape(sCodestado) + "</ESTADO>";
                sXMLDatosTransferencia += "</DATOS>";

                // Loading the built string parses it as XML before the transform. A parse failure
                // lands in the catch block like any other error.
                docuDatosTransferencia.LoadXml(sXMLDatosTransferencia);
                respuesta = generales.transformXMLToHtml(docuDatosTransferencia, sRutaXSL);
            }
            catch (Exception e)
            {
                Trace.we7Trace.GetInstance.escribir(1, "armarHtmlRegistrarColonia", "Error: " + e.Message);
                respuesta = "ERROR";
            }

            return respuesta;
        }

        /// <summary>
        /// Reads the notification address from LorrinixM3 for this tenant under the key MAILRC.
        /// Returns an empty string when the data layer reports an error.
        /// </summary>
        public string getEmailRegistrarColonia()
        {
            GSQL loSQL = new GSQL(gsConexion);
            long lError = 0;
            string sError = string.Empty;
            string sSql;
            string valor;

            // Single quotes in the tenant id are doubled so the quoted literal stays intact, e.g.
            // T'1 becomes 'T''1'. A null tenant id becomes an empty string. NOLOCK reads without
            // waiting for locks, so rows from uncommitted transactions can be returned.
            sSql = "SELECT VALOR FROM LorrinixM3 WITH(NOLOCK) WHERE IDKATIOS= '" + (gsIdkatios ?? string.Empty).Replace("'", "''") + "' AND LLAVE='MAILRC'";

            valor = loSQL.sql_SeleccionValor(sSql, ref lError, ref sError);

            if (lError == 0)
            {
                return valor;
            }
            else
            {
                return "";
            }
        }

        public XmlDocument m3_auDetCondiPromo(M3DETCONDIPROMO det_condi_promo, System.Data.SqlClient.SqlCommand oCmdEjecutar, GSQL loSQL, ref long lError, ref string sError)
        {
            XmlDocument docuResp;
            try
            {
                SqlParameter oParam = new SqlParameter();
                oCmdEjecutar.Parameters.Clear();
                oCmdEjecutar.CommandType = CommandType.StoredProcedure;
                oCmdEjecutar.CommandText = "m3_auDetCondiPromo";

                oParam = oCmdEjecutar.Parameters.Add("@ID_LORRINIX", SqlDbType.VarChar);
                oParam.Value = gsIdkatios;

                // The promotion and condition ids are sent as Decimal. JAdicionales is passed as
                // text with no conversion in this method.
                oParam = oCmdEjecutar.Parameters.Add("@ID_PROMOCION", SqlDbType.Decimal);
                oParam.Value = det_condi_promo.IdPromocion;

                oParam = oCmdEjecutar.Parameters.Add("@ID_CONDICION", SqlDbType.Decimal);
                oParam.Value = det_condi_promo.IdCondicion;

                oParam = oCmdEjecutar.Parameters.Add("@CONCEPTO", SqlDbType.VarChar);
                oParam.Value = det_condi_promo.Concepto;

                oParam = oCmdEjecutar.Parameters.Add("@VALOR", SqlDbType.VarChar);
                oParam.Value = det_condi_promo.Valor;

                oParam = oCmdEjecutar.Parameters.Add("@JADICIONALES", SqlDbType.VarChar);
                oParam.Value = det_condi_promo.JAdicionales;

                docuResp = loSQL.sql_SeleccionRegistrosXMLExplicit(oCmdEjecutar, ref lError, ref sError);
                if (lError != 0)
                {
                    docuResp = new XmlDocument();
                    docuResp.LoadXml("<RESPUESTA><ERROR>1000</ERROR><DESCRIPCION>Error m3_auDetCondiPromo - IdPromo=" + det_condi_promo.IdPromocion + " - sError:" + sError + "</DESCRIPCION></RESPUESTA>");
                }
                else
                {
                    docuResp = new XmlDocument();
                    docuResp.LoadXml("<RESPUESTA><ERROR>0</ERROR><DESCRIPCION>OK</DESCRIPCION></RESPUESTA>");
                }
            }
            catch
            {
                // The exception itself is neither captured nor logged. Only the fixed 9999 text
                // reaches the caller.
                lError = 9999;
                sError = "ERROR NO CONTROLADO m3_auDetCondiPromo";
                docuResp = new XmlDocument();
                docuResp.LoadXml("<RESPUESTA><ERROR>9999</ERROR><DESCRIPCION>" + sError + "</DESCRIPCION></RESPUESTA>");
            }

            return docuResp;
        }

        /// <summary>
        /// Reads the tenant's shipping methods on a plain command, without a transaction. It
        /// returns null on a data-layer error, so callers must check for null.
        /// </summary>
        public XmlDocument M3GetFormasEnvio()
        {
            GSQL loSQL = new GSQL(gsConexion);
            long lError = 0;
            string sError = string.Empty;
            XmlDocument docuResp = new XmlDocument();
            // Parameters are not cleared here because the command is freshly created for this
            // call.
            SqlCommand oCmdEjecutar = loSQL.crearComando(ref lError, ref sError);
            SqlParameter oParam = new SqlParameter();

            oCmdEjecutar.CommandType = CommandType.StoredProcedure;
            oCmdEjecutar.CommandText = "M3get_formas_Envio";

            oParam = oCmdEjecutar.Parameters.Add("@IDKATIOS", System.Data.SqlDbType.VarChar);
            oParam.Value = gsIdkatios;

            docuResp = loSQL.sql_SeleccionRegistrosXMLExplicit(oCmdEjecutar, ref lError, ref sError);

            // The connection is closed before lError is checked, so it is released on both the
            // success and the error path. An exception thrown earlier skips this line.
            loSQL.closeConnection();

            if (lError != 0)
            {
                return null;
            }
            return docuResp;
        }

        /// <summary>
        /// Runs M3get_formas_Envio with the tenant id as its only parameter and returns its result,
        /// or null when lError is non-zero.
        /// </summary>
        public XmlDocument ValidacionUbicacionYHub(string sIDHub, string sIDUbicacion)
        {
            GSQL loSQL = new GSQL(gsConexion);
            long lError = 0;
            string sError = string.Empty;
            XmlDocument docuResp = new XmlDocument();
            SqlCommand oCmdEjecutar = loSQL.crearComando(ref lError, ref sError);
            SqlParameter oParam = new SqlParameter();

            oCmdEjecutar.CommandType = CommandType.StoredProcedure;
            oCmdEjecutar.CommandText = "M3get_formas_Envio";

            oParam = oCmdEjecutar.Parameters.Add("@IDKATIOS", System.Data.SqlDbType.VarChar);
            oParam.Value = gsIdkatios;

            docuResp = loSQL.sql_SeleccionRegistrosXMLExplicit(oCmdEjecutar, ref lError, ref sError);

            loSQL.closeConnection();

            if (lError != 0)
            {
                return null;
            }
            return docuResp;
        }
        /// <summary>
        /// Reads the tenant's price lists with M3GET_LISTAPRECIOS. Like M3GetFormasEnvio, it closes
        /// the connection first and returns null to the caller when the data layer reports an
        /// error.
        /// </summary>
        public XmlDocument M3GET_LISTAPRECIOS()
        {
            GSQL loSQL = new GSQL(gsConexion);
            long lError = 0;
            string sError = string.Empty;
            XmlDocument docuResp = new XmlDocument();
            SqlCommand oCmdEjecutar = loSQL.crearComando(ref lError, ref sError);
            SqlParameter oParam = new SqlParameter();

            oCmdEjecutar.CommandType = CommandType.StoredProcedure;
            oCmdEjecutar.CommandText = "M3GET_LISTAPRECIOS";

            oParam = oCmdEjecutar.Parameters.Add("@IDKATIOS", System.Data.SqlDbType.VarChar);
            oParam.Value = gsIdkatios;
          
            docuResp = loSQL.sql_SeleccionRegistrosXMLExplicit(oCmdEjecutar, ref lError, ref sError);

            loSQL.closeConnection();

            if (lError != 0)
            {
                docuResp = new XmlDocument();
                docuResp.LoadXml("<RESPUESTA><ERROR>" + lError + "</ERROR><DESCRIPCION>" + sError + "</DESCRIPCION></RESPUESTA>");
                return null;
            }

            return docuResp;
        }





    }/*fin clase RNM3Maestro*/
}
