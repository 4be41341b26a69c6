/*
 * Records the receptions of an M3 process, building for each one a processing header with a single
 * detail line, and reverses a recorded reception through a stored procedure.
 * M3_AUListaM3PRecepcion writes each reception through goRNM3 and stops at the first failure. Each
 * success adds a header and detail to the caller's list and advances the caller's header counter.
 * ReversarRecepcion later takes one of those headers, may redirect to a resumed M3 run, and hands
 * the ids to ReversarRecepcionBD. The two constructors fill different fields, so listing needs the
 * RNM3 constructor and reversal needs the Katios constructor.
 */
using M3.Models.Procesamiento;
using M3.Models.Registro;
using System;
using System.Collections.Generic;
using System.Data;
using System.Data.SqlClient;
using System.Xml;
using Trace;
using WE8Persistencia;
using static System.Data.CommandType;

namespace M3.Negocio.Acciones.Recepcion
{
    public class M3RecepcionRN
    {
        /// <summary>
        /// Set only by the first constructor; each reception is written through it.
        /// </summary>
        private readonly RNM3 goRNM3;
        /// <summary>
        /// Copied into the IdDiario of every header built here.
        /// </summary>
        private string gsIDDiario;
        private string gsIDKatios;

        public M3RecepcionRN(RNM3 oRNM3, string iIdDiario)
        {
            gsIDDiario = iIdDiario;
            goRNM3 = oRNM3;
        }

        public M3RecepcionRN(string isIDKatios)
        {
            this.gsIDKatios = isIDKatios;
        }

        /// <summary>
        /// Returns the first failing response unchanged, or a fresh success document. Headers go
        /// into olM3PEncItems only for receptions written without error. The loop runs over
        /// M3PRecepcion, but only when M3ENC has items.
        /// </summary>
        public XmlDocument M3_AUListaM3PRecepcion(M3Procesos oM3Procesos, SqlCommand oCmdEjecutar, GSQL loSQL, ref List<M3_ProcEncItems> olM3PEncItems, ref double idIDEncabezado)
        {
            XmlDocument respuesta;
            long lError = 0;
            string ssError = "";
            M3_ProcEncItems lM3PEncItems = new M3_ProcEncItems();
            double idId = 1;
            // Procesar los items de M3 Encabezado
            if (oM3Procesos.M3ENC.Count > 0)
            {
                // 1. INSERTAR LAS RECEPCIONES 
                foreach (M3PRecepcion lM3Registro in oM3Procesos.M3PRecepcion)
                {
                    // The header is built before the write, so it carries the current
                    // idIDEncabezado; on failure the early return leaves the list and the counter
                    // untouched for that reception.
                    lM3PEncItems = LoadProcesamientoEncabezado(oM3Procesos, lM3Registro, ref idIDEncabezado);
                    respuesta = goRNM3.M3_AUM3PRecepcion(lM3Registro, oM3Procesos, oCmdEjecutar,ref lError, ref ssError, loSQL);
                    // A non-zero lError or an ERROR node other than "0" ends the whole call;
                    // receptions already written in earlier iterations are not undone here.
                    if (lError != 0 || respuesta.SelectSingleNode("/RESPUESTA/ERROR").InnerText != "0")
                    {
                        return respuesta;
                    }

                    // Detail ids step by two per reception, because the loop increments here and
                    // LoadProcesamientoDetalle increments again: starting from 1, the first detail
                    // gets 2 and the second gets 4.
                    idId++;
                    LoadProcesamientoDetalle(ref lM3PEncItems, lM3Registro, ref idId);
                    olM3PEncItems.Add(lM3PEncItems);
                    // Advances only after a successful write, so with a starting value of 10 and
                    // two receptions the headers get 10 and 11 and the caller sees 12.
                    idIDEncabezado = idIDEncabezado + 1;
                }
            }
            // Also reached when M3ENC is empty, which gives success with an untouched list.
            respuesta = new XmlDocument();
            respuesta.LoadXml("<RESPUESTA><ERROR>0</ERROR><DESCRIPCION></DESCRIPCION></RESPUESTA>");

            return respuesta;
        }


        #region Procesamiento para M3
        /// <summary>
        /// Reads idIDEncabezado without changing it. IdEntidad, IdM3 and IdProceso set here are
        /// what ReversarRecepcion later reads back to find the reception.
        /// </summary>
        private M3_ProcEncItems LoadProcesamientoEncabezado(M3Procesos oM3Procesos, M3PRecepcion oM3PRecepcion, ref double idIDEncabezado)
        {
            M3_ProcEncItems loM3_ProcEncItems = new M3_ProcEncItems();
            loM3_ProcEncItems.IdEncabezado = idIDEncabezado;
            loM3_ProcEncItems.IdDiario = this.gsIDDiario;
            loM3_ProcEncItems.Referencia = "RECEPCION";
            loM3_ProcEncItems.IdEntidad = oM3PRecepcion.IdRecepcion.ToString();
            loM3_ProcEncItems.IdM3 = oM3Procesos.IdM3;
            loM3_ProcEncItems.IdProceso = oM3Procesos.TMIdProceso;
            return loM3_ProcEncItems;
        }

        /// <summary>
        /// Adds exactly one detail with a "+" debit sign and advances the caller's counter by one.
        /// For IdRecepcion 57 and Cantidad 3 the concept is "RECEP_57" with value "3".
        /// </summary>
        private void LoadProcesamientoDetalle(ref M3_ProcEncItems oM3_ProcEncItems, M3PRecepcion oM3PRecepcion, ref double dIdDetalle)
        {
            //El detalle productos
            M3_ProcDetalle lM3_ProcDetalle = new M3_ProcDetalle();
            lM3_ProcDetalle.Valor = oM3PRecepcion.Cantidad.ToString();
            lM3_ProcDetalle.NombreConcepto = "RECEP_" + oM3PRecepcion.IdRecepcion;
            lM3_ProcDetalle.IdDetalle = dIdDetalle;
            lM3_ProcDetalle.Memo = "";
            lM3_ProcDetalle.Debito = "+";
            lM3_ProcDetalle.Credito = "";
            lM3_ProcDetalle.Accion = "";
            dIdDetalle = dIdDetalle + 1;
            oM3_ProcEncItems.Detalles.Add(lM3_ProcDetalle);
        }

        /// <summary>
        /// Starts from the header's entity, M3 and process ids. If the stored process has non-empty
        /// _IdM3Retomado and _IdRecepcion dynamic values, it reverses that reception on that M3
        /// with process "*" instead. Results come back through lError and sError.
        /// </summary>
        public void ReversarRecepcion(M3_ProcEncItems oM3_ProcEncItems, ref long lError, ref string sError, SqlCommand oCmdEjecutar, GSQL loSQL)
        {
            // A new RNM3 built from the Katios id, so this works on an instance that has no
            // goRNM3.
            RNM3 RNM3 = new RNM3(this.gsIDKatios, "", "");

            string sIdRecepcion = oM3_ProcEncItems.IdEntidad;
            string sIdM3 = oM3_ProcEncItems.IdM3;
            string sIdProceso = oM3_ProcEncItems.IdProceso;
            try
            {
                XmlDocument loXmlProceso = RNM3.GetProcesoM3ByIdM3(sIdM3, sIdProceso);
                M3Procesos oM3Procesos = new M3Procesos();
                oM3Procesos = oM3Procesos.cargarDesdeXML(loXmlProceso);
                M3PDinamicas Dina_M3Retomado = oM3Procesos.lM3PDinamicas.Find(x => x.Nombre == "_IdM3Retomado");
                M3PDinamicas Dina_idrecepcion = oM3Procesos.lM3PDinamicas.Find(x => x.Nombre == "_IdRecepcion");
                if (Dina_M3Retomado != null && Dina_M3Retomado.Valor != "" && Dina_idrecepcion != null && Dina_idrecepcion.Valor != "")
                {
                    sIdRecepcion = Dina_idrecepcion.Valor;
                    sIdM3 = Dina_M3Retomado.Valor;
                    sIdProceso = "*";
                }
            }
            catch (Exception ex)
            {
                // A lookup failure is only logged, and lError is left alone. The reversal below
                // still runs with the header's own ids.
                we7Trace.GetInstance.escribir(0, "ReversarRecepcion", "Error: " + ex.Message);
            }
            ReversarRecepcionBD(sIdRecepcion, sIdM3, sIdProceso, ref lError, ref sError, oCmdEjecutar, loSQL);
        }

        /// <summary>
        /// Reuses the caller's command object, so earlier parameters are cleared before the four
        /// for this procedure are added. Any exception is turned into code 9999 with its message.
        /// </summary>
        private void ReversarRecepcionBD(string sIdRecepcion, string sIdM3, string sIdProceso, ref long lError, ref string sError, SqlCommand oCmdEjecutar, GSQL loSQL)
        {
            SqlParameter loParameter = new SqlParameter();
            try
            {
                oCmdEjecutar.Parameters.Clear();
                oCmdEjecutar.CommandType = StoredProcedure;
                oCmdEjecutar.CommandText = "M3ReversarRecepcion";
                loParameter = oCmdEjecutar.Parameters.Add("@IDKATIOS", SqlDbType.VarChar);
                loParameter.Value = this.gsIDKatios;
                loParameter = oCmdEjecutar.Parameters.Add("@IDM3", SqlDbType.VarChar);
                loParameter.Value = sIdM3;
                loParameter = oCmdEjecutar.Parameters.Add("@IDPROCESO", SqlDbType.VarChar);
                loParameter.Value = sIdProceso;
                // The id arrives as text and is converted to a decimal when the command runs.
                loParameter = oCmdEjecutar.Parameters.Add("@IDRECEPCION", SqlDbType.Decimal);
                loParameter.Value = sIdRecepcion;
                // The returned XML is discarded; the outcome is reported only through lError and
                // sError.
                loSQL.sql_SeleccionRegistrosXMLExplicit(oCmdEjecutar, ref lError, ref sError, false, false);
            }
            catch (Exception ex)
            {
                lError = 9999;
                sError = ex.Message;
            }
        }
        #endregion
    }
}
