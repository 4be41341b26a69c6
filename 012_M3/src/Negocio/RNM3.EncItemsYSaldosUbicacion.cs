/*
 * Writes an item entry's header and its detail lines through stored procedures, and updates the
 * per-location and per-account balances. Every outcome is reported as a RESPUESTA XML document
 * with an ERROR code and a DESCRIPCION. M3_AddEncItems sends the header and then handles the
 * detail lines one at a time, writing each one and applying the balance updates its concept name
 * asks for. M3_AddEncItemsV2 sends the header the same way but passes all detail lines to the
 * database as one JSON array. Every step reuses the caller's SqlCommand, clearing its parameters
 * and replacing its procedure name, so steps must run one after another and nothing set by one
 * step carries into the next. Errors come back through lError and sError by reference and through
 * the ERROR node, where 0 means success, 10001 a null command and 10002 an exception, and the
 * first failing step ends the sequence.
 */
using M3.Models.Procesamiento;
using M3.Models.Registro;
using Newtonsoft.Json.Linq;
using System;
using System.Data;
using System.Data.SqlClient;
using System.Linq;
using System.Xml;
using Trace;
using WE8Persistencia;

namespace M3.Negocio
{
    public partial class RNM3
    {
        /// <summary>
        /// Writes the header, then walks Detalles in order: each line is written, then its concept
        /// name decides which balances are updated. Returns the XML of the last step that ran, so
        /// with no detail lines the result is the header's success document.
        /// </summary>
        public XmlDocument M3_AddEncItems(M3Procesos oM3Procesos, M3_ProcEncItems oM3_ProcEncItems
                                        , SqlCommand oCmdEjecutar, ref long lError, ref string sError, GSQL loSQL)
        {
            SqlParameter oSqlParam;
            XmlDocument xmlRes = new XmlDocument();

            // * Valido el comando transaccional si es nulo pongo metodo en error
            if (oCmdEjecutar == null)
            {
                // A null command can't run anything, so the connection held by loSQL is closed and
                // code 10001 is returned without touching lError or sError.
                loSQL.closeConnection();
                xmlRes.LoadXml("<RESPUESTA><ERROR>10001</ERROR>" +
                                    "<DESCRIPCION>ERROR, COMANDO TRANSACCIONAL NULL</DESCRIPCION></RESPUESTA>");
                return xmlRes;
            }

            // The entry trace logs the header's IdEntidad with the process's IdM3, while the
            // procedure below receives the header's own IdM3.
            we7Trace.GetInstance.escribir(0, "M3_AddEncItems: ", "Entro - " + oM3_ProcEncItems.IdEntidad + " - "
                                                                + oM3Procesos.IdM3);
            try
            {
                // The command is shared with the other steps, so the previous procedure's
                // parameters are cleared before this one's are added.
                oCmdEjecutar.Parameters.Clear();
                oCmdEjecutar.CommandType = CommandType.StoredProcedure;
                oCmdEjecutar.CommandText = "SP_M3ADDENCITEMS";

                // The parameter is named @iIdLorrinix but its value comes from the gsIdkatios
                // field; every procedure called in this file receives it first.
                oSqlParam = oCmdEjecutar.Parameters.Add("@iIdLorrinix", SqlDbType.VarChar);
                oSqlParam.Value = gsIdkatios;

                oSqlParam = oCmdEjecutar.Parameters.Add("@iIdEncabezado", SqlDbType.Decimal);
                oSqlParam.Value = oM3_ProcEncItems.IdEncabezado;

                oSqlParam = oCmdEjecutar.Parameters.Add("@iIdDiario", SqlDbType.Decimal);
                oSqlParam.Value = oM3_ProcEncItems.IdDiario;

                oSqlParam = oCmdEjecutar.Parameters.Add("@iValor", SqlDbType.Decimal);
                oSqlParam.Value = oM3_ProcEncItems.Valor;

                oSqlParam = oCmdEjecutar.Parameters.Add("@iReferencia", SqlDbType.VarChar);
                oSqlParam.Value = oM3_ProcEncItems.Referencia;

                oSqlParam = oCmdEjecutar.Parameters.Add("@iIdEntidad", SqlDbType.VarChar);
                oSqlParam.Value = oM3_ProcEncItems.IdEntidad;

                oSqlParam = oCmdEjecutar.Parameters.Add("@iIdProceso", SqlDbType.VarChar);
                oSqlParam.Value = oM3_ProcEncItems.IdProceso;

                oSqlParam = oCmdEjecutar.Parameters.Add("@iIdM3", SqlDbType.VarChar);
                oSqlParam.Value = oM3_ProcEncItems.IdM3;

                // Success is judged only by lError and sError, which this call sets by reference;
                // any rows it returns are not read here.
                loSQL.sql_SeleccionRegistrosXMLExplicit(oCmdEjecutar, ref lError, ref sError);

                if (lError == 0)
                {
                    xmlRes.LoadXml("<RESPUESTA><ERROR>" + "0" +
                                    "</ERROR>" + "<DESCRIPCION>" + "" + "</DESCRIPCION></RESPUESTA>");
                }
                else
                {
                    we7Trace.GetInstance.escribir(0, "M3_AddEncItems", "Salió Error SQL: " + sError);
                    xmlRes.LoadXml("<RESPUESTA><ERROR>" + lError + "</ERROR>" + "<DESCRIPCION>" + 
                                                    sError + "</DESCRIPCION></RESPUESTA>");
                    return xmlRes;
                }

                // Each line's detail row is written before its balance updates. A failure on one
                // line leaves the later lines unsent, while the statements for earlier lines have
                // already run on the command.
                foreach (var oM3_ProcDetalleItems in oM3_ProcEncItems.Detalles)
                {
                    xmlRes = M3_AddDetalleItems(oM3Procesos, oM3_ProcEncItems, oM3_ProcDetalleItems, oCmdEjecutar
                        , ref lError, ref sError, loSQL);

                    // Both checks are needed: when M3_AddDetalleItems catches an exception it puts
                    // 10002 in the XML but leaves lError as it was, possibly 0.
                    if (lError != 0 || xmlRes.SelectSingleNode("/RESPUESTA/ERROR").InnerText != ("0"))
                        return xmlRes;

                    // Only names with both an underscore and the marker qualify, so "A_M3SIU"
                    // triggers the location balance and plain "M3SIU" does not. This test and the
                    // M3SXC test below are separate, so a name holding both markers gets both
                    // updates, location first.
                    if (oM3_ProcDetalleItems.NombreConcepto.Contains('_') && oM3_ProcDetalleItems.NombreConcepto.Contains("M3SIU"))
                    {
                        // This routine reports its own exceptions through lError, so a nonzero
                        // lError stops the loop here.
                        M3_AddSaldosItemUb(oM3Procesos, oM3_ProcEncItems, oM3_ProcDetalleItems, oCmdEjecutar
                            , ref lError, ref sError, loSQL);
                        if (lError != 0)
                        {
                            // The response is rebuilt from lError and sError, replacing the detail
                            // step's success document held in xmlRes.
                            xmlRes.LoadXml("<RESPUESTA><ERROR>" + lError + "</ERROR>" +
                                            "<DESCRIPCION>" + sError + "</DESCRIPCION></RESPUESTA>");
                            return xmlRes;
                        }   
                    }

                    // Per-account balance update for concept names with an underscore and the
                    // M3SXC marker, run after the detail row and any location update for the same
                    // line.
                    if (oM3_ProcDetalleItems.NombreConcepto.Contains('_') && oM3_ProcDetalleItems.NombreConcepto.Contains("M3SXC"))
                    {
                        M3_AddSaldosXCuenta(oM3Procesos, oM3_ProcEncItems, oM3_ProcDetalleItems, oCmdEjecutar
                            , ref lError, ref sError, loSQL);
                        if (lError != 0)
                        {
                            xmlRes.LoadXml("<RESPUESTA><ERROR>" + lError + "</ERROR>" +
                                            "<DESCRIPCION>" + sError + "</DESCRIPCION></RESPUESTA>");
                            return xmlRes;
                        }
                    }
                }

                // Reached only when every line succeeded, so xmlRes is the last detail's success
                // document, or the header's when there were no lines.
                return xmlRes;

            }
            catch (Exception e)
            {
                // Any exception thrown by this method or by the methods called in the loop ends up
                // here as code 10002 with its message. lError is not set here, so callers must
                // read the ERROR node.
                we7Trace.GetInstance.escribir(0, "M3_AddEncItems", "Salió Error Catch: " + e.Message);
                xmlRes.LoadXml("<RESPUESTA><ERROR>" + "10002" + "</ERROR>" + "<DESCRIPCION>" +
                                "ERROR EJECUTANDO SP_M3ADDENCITEMS: " + e.Message + "</DESCRIPCION></RESPUESTA>");
                return xmlRes;
            }
        }

        /// <summary>
        /// Same contract as M3_AddEncItems, but all detail lines go to the database in one call as
        /// a JSON array. The per-location balance is also one call for the whole entry and is
        /// skipped when the Lorrinix id is "VE". Per-account balances are still applied line by
        /// line, after every detail line has been written.
        /// </summary>
        public XmlDocument M3_AddEncItemsV2(M3Procesos oM3Procesos, M3_ProcEncItems oM3_ProcEncItems
                                        , SqlCommand oCmdEjecutar, ref long lError, ref string sError, GSQL loSQL)
        {
            SqlParameter oSqlParam;
            XmlDocument xmlRes = new XmlDocument();

            // * Valido el comando transaccional si es nulo pongo metodo en error
            if (oCmdEjecutar == null)
            {
                loSQL.closeConnection();
                xmlRes.LoadXml("<RESPUESTA><ERROR>10001</ERROR>" +
                                    "<DESCRIPCION>ERROR, COMANDO TRANSACCIONAL NULL</DESCRIPCION></RESPUESTA>");
                return xmlRes;
            }

            we7Trace.GetInstance.escribir(0, "M3_AddEncItems: ", "Entro - " + oM3_ProcEncItems.IdEntidad + " - "
                                                                + oM3Procesos.IdM3);
            try
            {
                oCmdEjecutar.Parameters.Clear();
                oCmdEjecutar.CommandType = CommandType.StoredProcedure;
                oCmdEjecutar.CommandText = "SP_M3ADDENCITEMS";

                oSqlParam = oCmdEjecutar.Parameters.Add("@iIdLorrinix", SqlDbType.VarChar);
                oSqlParam.Value = gsIdkatios;

                oSqlParam = oCmdEjecutar.Parameters.Add("@iIdEncabezado", SqlDbType.Decimal);
                oSqlParam.Value = oM3_ProcEncItems.IdEncabezado;

                oSqlParam = oCmdEjecutar.Parameters.Add("@iIdDiario", SqlDbType.Decimal);
                oSqlParam.Value = oM3_ProcEncItems.IdDiario;

                oSqlParam = oCmdEjecutar.Parameters.Add("@iValor", SqlDbType.Decimal);
                oSqlParam.Value = oM3_ProcEncItems.Valor;

                oSqlParam = oCmdEjecutar.Parameters.Add("@iReferencia", SqlDbType.VarChar);
                oSqlParam.Value = oM3_ProcEncItems.Referencia;

                oSqlParam = oCmdEjecutar.Parameters.Add("@iIdEntidad", SqlDbType.VarChar);
                oSqlParam.Value = oM3_ProcEncItems.IdEntidad;

                oSqlParam = oCmdEjecutar.Parameters.Add("@iIdProceso", SqlDbType.VarChar);
                oSqlParam.Value = oM3_ProcEncItems.IdProceso;

                oSqlParam = oCmdEjecutar.Parameters.Add("@iIdM3", SqlDbType.VarChar);
                oSqlParam.Value = oM3_ProcEncItems.IdM3;

                loSQL.sql_SeleccionRegistrosXMLExplicit(oCmdEjecutar, ref lError, ref sError);

                if (lError == 0)
                {
                    // On success the header document carries ERROR 0 and an empty DESCRIPCION;
                    // later steps replace it only with their own results.
                    xmlRes.LoadXml("<RESPUESTA><ERROR>" + "0" +
                                    "</ERROR>" + "<DESCRIPCION>" + "" + "</DESCRIPCION></RESPUESTA>");
                }
                else
                {
                    we7Trace.GetInstance.escribir(0, "M3_AddEncItems", "Salió Error SQL: " + sError);
                    xmlRes.LoadXml("<RESPUESTA><ERROR>" + lError + "</ERROR>" + "<DESCRIPCION>" +
                                                    sError + "</DESCRIPCION></RESPUESTA>");
                    return xmlRes;
                }

                // JArray.FromObject serializes Detalles through Newtonsoft, and the same double
                // check as in M3_AddEncItems stops on either a nonzero lError or a nonzero ERROR
                // node.
                xmlRes = M3_AddDetalleItemsV2(oM3Procesos, oM3_ProcEncItems,
                    JArray.FromObject(oM3_ProcEncItems.Detalles), oCmdEjecutar, ref lError, ref sError, loSQL);
                if (lError != 0 || xmlRes.SelectSingleNode("/RESPUESTA/ERROR").InnerText != ("0"))
                    return xmlRes;

                we7Trace.GetInstance.escribir(0, "M3_AddEncItems", "IdLorrinix proceso: " + gsIdkatios.Trim().ToUpper());
                // The value is trimmed and upper-cased first, so " ve" or "Ve" also skips the
                // location balance; any other value runs it.
                if (!gsIdkatios.Trim().ToUpper().Equals("VE"))
                {
                    // All lines go into this one call whether or not their concept name carries
                    // M3SIU. The array is built a second time from the same Detalles.
                    M3_AddSaldosItemUbV2(oM3Procesos, oM3_ProcEncItems,
                    JArray.FromObject(oM3_ProcEncItems.Detalles), oCmdEjecutar, ref lError, ref sError, loSQL);

                    if (lError != 0)
                    {
                        // M3_AddSaldosItemUbV2 reports only through lError and sError, so the
                        // response is built here. When lError is 0, the detail step's success
                        // document is kept.
                        xmlRes.LoadXml("<RESPUESTA><ERROR>" + lError + "</ERROR>" +
                                        "<DESCRIPCION>" + sError + "</DESCRIPCION></RESPUESTA>");
                        return xmlRes;
                    }
                }

                // Per-account balances are still applied line by line, and only after all lines
                // and the location balance are stored. The M3SXC test is the same as in
                // M3_AddEncItems.
                foreach (var oM3_ProcDetalleItems in oM3_ProcEncItems.Detalles)
                {
                    if (oM3_ProcDetalleItems.NombreConcepto.Contains('_') &&
                        oM3_ProcDetalleItems.NombreConcepto.Contains("M3SXC"))
                    {
                        M3_AddSaldosXCuenta(oM3Procesos, oM3_ProcEncItems, oM3_ProcDetalleItems, oCmdEjecutar
                            , ref lError, ref sError, loSQL);
                        if (lError != 0)
                        {
                            xmlRes.LoadXml("<RESPUESTA><ERROR>" + lError + "</ERROR>" +
                                            "<DESCRIPCION>" + sError + "</DESCRIPCION></RESPUESTA>");
                            return xmlRes;
                        }
                    }
                }

                return xmlRes;

            }
            catch (Exception e)
            {
                // Exceptions from any step are reported under the header procedure's name with
                // code 10002, and lError is left unchanged.
                we7Trace.GetInstance.escribir(0, "M3_AddEncItems", "Salió Error Catch: " + e.Message);
                xmlRes.LoadXml("<RESPUESTA><ERROR>" + "10002" + "</ERROR>" + "<DESCRIPCION>" +
                                "ERROR EJECUTANDO SP_M3ADDENCITEMS: " + e.Message + "</DESCRIPCION></RESPUESTA>");
                return xmlRes;
            }
        }

        /// <summary>
        /// Writes one detail line through SP_M3ADDDETALLEITEMS and returns a RESPUESTA document. On
        /// a SQL error it appends ", ERROR ADDDETALLEITEMS" to sError's text in the XML. On an
        /// exception it returns 10002 without the exception message and leaves lError as it was.
        /// </summary>
        private XmlDocument M3_AddDetalleItems(M3Procesos oM3Procesos, M3_ProcEncItems oM3_ProcEncItems, 
                            M3_ProcDetalle oM3_ProcDetalleItems, SqlCommand oCmdEjecutar, 
                            ref long lError, ref string sError, GSQL loSQL)
        {
            SqlParameter oSqlParam;
            XmlDocument xmlRes = new XmlDocument();

            if (oCmdEjecutar == null)
            {
                loSQL.closeConnection();
                xmlRes.LoadXml("<RESPUESTA><ERROR>10001</ERROR>" +
                                    "<DESCRIPCION>ERROR, COMANDO TRANSACCIONAL NULL ADDDETALLEITEMS</DESCRIPCION></RESPUESTA>");
                return xmlRes;
            }

            try
            {
                oCmdEjecutar.Parameters.Clear();
                oCmdEjecutar.CommandType = CommandType.StoredProcedure;
                oCmdEjecutar.CommandText = "SP_M3ADDDETALLEITEMS";

                oSqlParam = oCmdEjecutar.Parameters.Add("@iIdLorrinix", SqlDbType.VarChar);
                oSqlParam.Value = gsIdkatios;

                oSqlParam = oCmdEjecutar.Parameters.Add("@iIdDiario", SqlDbType.Decimal);
                oSqlParam.Value = oM3_ProcEncItems.IdDiario;

                oSqlParam = oCmdEjecutar.Parameters.Add("@iIdEncabezado", SqlDbType.Decimal);
                oSqlParam.Value = oM3_ProcEncItems.IdEncabezado;

                oSqlParam = oCmdEjecutar.Parameters.Add("@iIdDetalle", SqlDbType.Decimal);
                oSqlParam.Value = oM3_ProcDetalleItems.IdDetalle;

                oSqlParam = oCmdEjecutar.Parameters.Add("@iNombreConcepto", SqlDbType.VarChar);
                oSqlParam.Value = oM3_ProcDetalleItems.NombreConcepto;

                oSqlParam = oCmdEjecutar.Parameters.Add("@iValor", SqlDbType.VarChar);
                oSqlParam.Value = oM3_ProcDetalleItems.Valor;

                oSqlParam = oCmdEjecutar.Parameters.Add("@iDebito", SqlDbType.VarChar);
                oSqlParam.Value = oM3_ProcDetalleItems.Debito;

                oSqlParam = oCmdEjecutar.Parameters.Add("@iCredito", SqlDbType.VarChar);
                oSqlParam.Value = oM3_ProcDetalleItems.Credito;

                oSqlParam = oCmdEjecutar.Parameters.Add("@iMemo", SqlDbType.VarChar);
                oSqlParam.Value = oM3_ProcDetalleItems.Memo;

                oSqlParam = oCmdEjecutar.Parameters.Add("@iAccion", SqlDbType.VarChar);
                oSqlParam.Value = oM3_ProcDetalleItems.Accion;

                oSqlParam = oCmdEjecutar.Parameters.Add("@iUbicacion", SqlDbType.VarChar);
                // The preset IdUbicPre is used when it is set (not -1) and either IdUbic is unset
                // (-1 or 0) or the memo does not start with "RV "; otherwise IdUbic is sent. With
                // IdUbicPre 5 and IdUbic 7, memo "RV 10" gives 7 and memo "AJ 10" gives 5. With
                // IdUbicPre -1, IdUbic is sent even when it is -1.
                oSqlParam.Value = (oM3Procesos.M3FTrabajo.IdUbicPre != -1 && (oM3Procesos.M3FTrabajo.IdUbic == -1 ||
                    oM3Procesos.M3FTrabajo.IdUbic == 0 || !oM3_ProcDetalleItems.Memo.StartsWith("RV ")))
                                        ? oM3Procesos.M3FTrabajo.IdUbicPre
                                        : oM3Procesos.M3FTrabajo.IdUbic;

                oSqlParam = oCmdEjecutar.Parameters.Add("@iItem", SqlDbType.VarChar);
                // The header's IdEntidad is sent as the item, so every line of one header refers
                // to the same item.
                oSqlParam.Value = oM3_ProcEncItems.IdEntidad;

                oSqlParam = oCmdEjecutar.Parameters.Add("@iLote", SqlDbType.VarChar);
                // The lot comes from GetLoteFromM3Proceso for the header's entity, the same call
                // the location balance methods make.
                oSqlParam.Value = GetLoteFromM3Proceso(oM3Procesos, oM3_ProcEncItems.IdEntidad);

                oSqlParam = oCmdEjecutar.Parameters.Add("@iIdProceso", SqlDbType.VarChar);
                // The process id here is oM3Procesos.TMIdProceso, not the header's IdProceso that
                // SP_M3ADDENCITEMS receives.
                oSqlParam.Value = oM3Procesos.TMIdProceso;

                oSqlParam = oCmdEjecutar.Parameters.Add("@iIdM3", SqlDbType.VarChar);
                oSqlParam.Value = oM3_ProcEncItems.IdM3;

                oSqlParam = oCmdEjecutar.Parameters.Add("@iTMAccion", SqlDbType.VarChar);
                oSqlParam.Value = oM3_ProcDetalleItems.TMAccion;

                // TMAccion and IdTrxSaldos are passed on unchanged; the location balance methods
                // send the same two fields.
                oSqlParam = oCmdEjecutar.Parameters.Add("@iIdTrxSaldos", SqlDbType.Int);
                oSqlParam.Value = oM3_ProcDetalleItems.IdTrxSaldos;

                loSQL.sql_SeleccionRegistrosXMLExplicit(oCmdEjecutar, ref lError, ref sError);

                if (lError == 0)
                {
                    xmlRes.LoadXml("<RESPUESTA><ERROR>" + "0" +
                                    "</ERROR>" + "<DESCRIPCION>" + "" + "</DESCRIPCION></RESPUESTA>");
                }
                else
                {
                    xmlRes.LoadXml("<RESPUESTA><ERROR>" + lError + "</ERROR>" + "<DESCRIPCION>" + 
                        sError + ", ERROR ADDDETALLEITEMS" + "</DESCRIPCION></RESPUESTA>");
                }

                return xmlRes;

            }
            catch (Exception)
            {
                xmlRes.LoadXml("<RESPUESTA><ERROR>" + "10002" + "</ERROR>" + "<DESCRIPCION>" +
                                "ERROR NO CONTROLADO ADDDETALLEITEMS" +
                                "</DESCRIPCION></RESPUESTA>");
                return xmlRes;
            }
        }

        /// <summary>
        /// Writes all detail lines of a header in one call to SP_M3ADDDETALLEITEMSV2, passing them
        /// as JSON text. Unlike M3_AddDetalleItems it sends no location, item, lot or process
        /// parameters, so the JSON is the only line data the procedure gets.
        /// </summary>
        private XmlDocument M3_AddDetalleItemsV2(M3Procesos oM3Procesos, M3_ProcEncItems oM3_ProcEncItems,
                JArray oM3_ProcDetalleItems, SqlCommand oCmdEjecutar, ref long lError, ref string sError, GSQL loSQL)
        {
            SqlParameter oSqlParam;
            XmlDocument xmlRes = new XmlDocument();

            we7Trace.GetInstance.escribir(0, "M3_AddDetalleItemsV2", "Entró - " + oM3Procesos.IdM3);

            if (oCmdEjecutar == null)
            {
                loSQL.closeConnection();
                xmlRes.LoadXml("<RESPUESTA><ERROR>10001</ERROR>" +
                                    "<DESCRIPCION>ERROR, COMANDO TRANSACCIONAL NULL ADDDETALLEITEMS</DESCRIPCION></RESPUESTA>");
                return xmlRes;
            }

            try
            {
                // This trace is written at level 5, unlike the others at 0, and its message holds
                // the full JSON of the lines.
                we7Trace.GetInstance.escribir(5, "M3_AddDetalleItemsV2", "Entro stored - " + oM3Procesos.IdM3
                                                 + " - " + oM3_ProcDetalleItems);

                oCmdEjecutar.Parameters.Clear();
                oCmdEjecutar.CommandType = CommandType.StoredProcedure;
                oCmdEjecutar.CommandText = "SP_M3ADDDETALLEITEMSV2";

                oSqlParam = oCmdEjecutar.Parameters.Add("@iIdLorrinix", SqlDbType.VarChar);
                oSqlParam.Value = gsIdkatios;

                oSqlParam = oCmdEjecutar.Parameters.Add("@iIdDiario", SqlDbType.Decimal);
                oSqlParam.Value = oM3_ProcEncItems.IdDiario;

                oSqlParam = oCmdEjecutar.Parameters.Add("@iIdEncabezado", SqlDbType.Decimal);
                oSqlParam.Value = oM3_ProcEncItems.IdEncabezado;

                oSqlParam = oCmdEjecutar.Parameters.Add("@detItems", SqlDbType.NVarChar);
                // JArray.ToString uses indented formatting, so the text sent includes line breaks
                // and indentation along with every line's fields.
                oSqlParam.Value = oM3_ProcDetalleItems.ToString();

                loSQL.sql_SeleccionRegistrosXMLExplicit(oCmdEjecutar, ref lError, ref sError);

                we7Trace.GetInstance.escribir(0, "M3_AddDetalleItemsV2", "Termino stored - " + oM3Procesos.IdM3);

                // The error document built below has the same shape as in M3_AddDetalleItems, so
                // callers can check either version the same way.
                if (lError == 0)
                {
                    xmlRes.LoadXml("<RESPUESTA><ERROR>" + "0" +
                                    "</ERROR>" + "<DESCRIPCION>" + "" + "</DESCRIPCION></RESPUESTA>");
                }
                else
                {
                    we7Trace.GetInstance.escribir(0, "M3_AddDetalleItemsV2", "Error - " + sError);

                    xmlRes.LoadXml("<RESPUESTA><ERROR>" + lError + "</ERROR>" + "<DESCRIPCION>" +
                        sError + ", ERROR ADDDETALLEITEMS" + "</DESCRIPCION></RESPUESTA>");
                }

                return xmlRes;

            }
            catch (Exception)
            {
                xmlRes.LoadXml("<RESPUESTA><ERROR>" + "10002" + "</ERROR>" + "<DESCRIPCION>" +
                                "ERROR NO CONTROLADO ADDDETALLEITEMS" +
                                "</DESCRIPCION></RESPUESTA>");
                return xmlRes;
            }
        }

        /// <summary>
        /// Updates the per-location item balance for one detail line. An exception, including a
        /// null command, never leaves this method; it is traced and reported through lError and
        /// sError.
        /// </summary>
        private void M3_AddSaldosItemUb(M3Procesos oM3Procesos, M3_ProcEncItems oM3_ProcEncItems,
            M3_ProcDetalle oM3_ProcDetalleItems, SqlCommand oCmdEjecutar, ref long lError, ref string sError, GSQL loSQL)
        {
            we7Trace.GetInstance.escribir(0, "M3_AddSaldosItemUb", "Entro - " + oM3Procesos.IdM3);

            SqlParameter oSqlParam;

            try
            {
                // The null check sits inside the try so that its exception turns into the 10002
                // error in the catch below, after the connection has been closed.
                if (oCmdEjecutar == null)
                {
                    loSQL.closeConnection();
                    throw new Exception("ERROR, COMANDO TRANSACCIONAL NULL M3_AddSaldosItemUb");
                }

                oCmdEjecutar.Parameters.Clear();
                oCmdEjecutar.CommandType = CommandType.StoredProcedure;
                // This procedure receives the line's concept, debit, credit and action plus the
                // same location, item, lot and process values as SP_M3ADDDETALLEITEMS. It does not
                // receive the diary, header or detail ids.
                oCmdEjecutar.CommandText = "UPDATE_M3SALDOS_M3SaldosItemUb";

                oSqlParam = oCmdEjecutar.Parameters.Add("@iIdLorrinix", SqlDbType.VarChar);
                oSqlParam.Value = gsIdkatios;

                oSqlParam = oCmdEjecutar.Parameters.Add("@iNombreConcepto", SqlDbType.VarChar);
                oSqlParam.Value = oM3_ProcDetalleItems.NombreConcepto;

                oSqlParam = oCmdEjecutar.Parameters.Add("@iDebito", SqlDbType.VarChar);
                oSqlParam.Value = oM3_ProcDetalleItems.Debito;

                oSqlParam = oCmdEjecutar.Parameters.Add("@iCredito", SqlDbType.VarChar);
                oSqlParam.Value = oM3_ProcDetalleItems.Credito;

                oSqlParam = oCmdEjecutar.Parameters.Add("@iAccion", SqlDbType.VarChar);
                oSqlParam.Value = oM3_ProcDetalleItems.Accion;

                oSqlParam = oCmdEjecutar.Parameters.Add("@iUbicacion", SqlDbType.VarChar);
                // This uses the same location rule and inputs as M3_AddDetalleItems, so the
                // balance goes to the location the line was written to.
                oSqlParam.Value = (oM3Procesos.M3FTrabajo.IdUbicPre != -1 && (oM3Procesos.M3FTrabajo.IdUbic == -1 ||
                    oM3Procesos.M3FTrabajo.IdUbic == 0 || !oM3_ProcDetalleItems.Memo.StartsWith("RV ")))
                                        ? oM3Procesos.M3FTrabajo.IdUbicPre
                                        : oM3Procesos.M3FTrabajo.IdUbic;

                oSqlParam = oCmdEjecutar.Parameters.Add("@iItem", SqlDbType.VarChar);
                oSqlParam.Value = oM3_ProcEncItems.IdEntidad;

                oSqlParam = oCmdEjecutar.Parameters.Add("@iLote", SqlDbType.VarChar);
                oSqlParam.Value = GetLoteFromM3Proceso(oM3Procesos, oM3_ProcEncItems.IdEntidad);

                oSqlParam = oCmdEjecutar.Parameters.Add("@iIdProceso", SqlDbType.VarChar);
                oSqlParam.Value = oM3Procesos.TMIdProceso;

                oSqlParam = oCmdEjecutar.Parameters.Add("@iIdM3", SqlDbType.VarChar);
                oSqlParam.Value = oM3_ProcEncItems.IdM3;

                oSqlParam = oCmdEjecutar.Parameters.Add("@iTMAccion", SqlDbType.VarChar);
                oSqlParam.Value = oM3_ProcDetalleItems.TMAccion;

                oSqlParam = oCmdEjecutar.Parameters.Add("@iIdTrxSaldos", SqlDbType.Int);
                oSqlParam.Value = oM3_ProcDetalleItems.IdTrxSaldos;

                // lError and sError come straight from this call; the method only adds a trace and
                // leaves the response XML to the caller.
                loSQL.sql_SeleccionRegistrosXMLExplicit(oCmdEjecutar, ref lError, ref sError);

                if (lError != 0)
                {
                    we7Trace.GetInstance.escribir(0, "M3_AddSaldosItemUb", "Error: " + sError);
                }
            }
            catch (Exception exe)
            {
                we7Trace.GetInstance.escribir(0, "M3_AddSaldosItemUb", "Error: " + exe.Message);
                // As in the XML responses, 10002 marks an exception, and the message is kept in
                // sError for the caller to report.
                lError = 10002;
                sError = "ERROR NO CONTROLADO M3_AddSaldosItemUb: " + exe.Message;
            }
        }

        /// <summary>
        /// Updates per-location balances for all lines of a header in one call. The first line
        /// supplies the memo used by the location rule, plus TMAccion and IdTrxSaldos for the whole
        /// batch. Exceptions are traced and reported through lError and sError.
        /// </summary>
        public void M3_AddSaldosItemUbV2(M3Procesos oM3Procesos, M3_ProcEncItems oM3_ProcEncItems,
            JArray oM3_ProcDetalleItems, SqlCommand oCmdEjecutar, ref long lError, ref string sError, GSQL loSQL)
        {
            we7Trace.GetInstance.escribir(0, "M3_AddSaldosItemUbV2", "Entro - " + oM3Procesos.IdM3);

            SqlParameter oSqlParam;

            try
            {
                // The count is read from Detalles, not from the JArray argument. With no lines
                // nothing is sent, and lError and sError keep their incoming values.
                if (oM3_ProcEncItems.Detalles.Count > 0)
                {
                    if (oCmdEjecutar == null)
                    {
                        loSQL.closeConnection();
                        throw new Exception("ERROR, COMANDO TRANSACCIONAL NULL M3_AddSaldosItemUb");
                    }

                    oCmdEjecutar.Parameters.Clear();
                    oCmdEjecutar.CommandType = CommandType.StoredProcedure;
                    oCmdEjecutar.CommandText = "UPDATE_M3SALDOS_M3SaldosItemUbV2";

                    oSqlParam = oCmdEjecutar.Parameters.Add("@iIdLorrinix", SqlDbType.VarChar);
                    oSqlParam.Value = gsIdkatios;

                    oSqlParam = oCmdEjecutar.Parameters.Add("@detItems", SqlDbType.NVarChar);
                    // Every line goes in as JSON text; concept, debit and credit are not sent as
                    // separate parameters here.
                    oSqlParam.Value = oM3_ProcDetalleItems.ToString();

                    oSqlParam = oCmdEjecutar.Parameters.Add("@iUbicacion", SqlDbType.VarChar);
                    // The location rule is applied once, using the first line's memo. If that memo
                    // starts with "RV " and IdUbic is neither -1 nor 0, every line uses IdUbic,
                    // even lines whose memos differ.
                    oSqlParam.Value = (oM3Procesos.M3FTrabajo.IdUbicPre != -1 && (oM3Procesos.M3FTrabajo.IdUbic == -1 ||
                    oM3Procesos.M3FTrabajo.IdUbic == 0 || !oM3_ProcEncItems.Detalles[0].Memo.StartsWith("RV ")))
                                            ? oM3Procesos.M3FTrabajo.IdUbicPre
                                            : oM3Procesos.M3FTrabajo.IdUbic;

                    oSqlParam = oCmdEjecutar.Parameters.Add("@iItem", SqlDbType.VarChar);
                    oSqlParam.Value = oM3_ProcEncItems.IdEntidad;

                    oSqlParam = oCmdEjecutar.Parameters.Add("@iLote", SqlDbType.VarChar);
                    oSqlParam.Value = GetLoteFromM3Proceso(oM3Procesos, oM3_ProcEncItems.IdEntidad);

                    oSqlParam = oCmdEjecutar.Parameters.Add("@iIdProceso", SqlDbType.VarChar);
                    oSqlParam.Value = oM3Procesos.TMIdProceso;

                    oSqlParam = oCmdEjecutar.Parameters.Add("@iIdM3", SqlDbType.VarChar);
                    oSqlParam.Value = oM3_ProcEncItems.IdM3;

                    oSqlParam = oCmdEjecutar.Parameters.Add("@iTMAccion", SqlDbType.VarChar);
                    oSqlParam.Value = oM3_ProcEncItems.Detalles[0].TMAccion;

                    oSqlParam = oCmdEjecutar.Parameters.Add("@iIdTrxSaldos", SqlDbType.Int);
                    oSqlParam.Value = oM3_ProcEncItems.Detalles[0].IdTrxSaldos;

                    // One call updates the balances for the whole header; its error, if any, is
                    // only traced here and passed back through lError and sError.
                    loSQL.sql_SeleccionRegistrosXMLExplicit(oCmdEjecutar, ref lError, ref sError);

                    if (lError != 0)
                    {
                        we7Trace.GetInstance.escribir(0, "M3_AddSaldosItemUbV2", "Error: " + sError);
                    }
                }
                else
                {
                    we7Trace.GetInstance.escribir(0, "M3_AddSaldosItemUbV2", "Trx no tiene detalles.");
                }
            }
            catch (Exception exe)
            {
                we7Trace.GetInstance.escribir(0, "M3_AddSaldosItemUbV2", "Error catch: " + exe.Message);
                lError = 10002;
                sError = "ERROR NO CONTROLADO M3_AddSaldosItemUbV2: " + exe.Message;
            }
        }
    }
}
