/*
 * Records the shipping forms of a process and can undo a shipment. M3_AUListaFormasDeEnvio saves
 * each shipment and its item headers through RNM3 and builds one log header per shipment with a
 * detail row per item, appending them to the caller's list and advancing the caller's header
 * counter. ReversarEnvio reads the shipment, M3 and process ids back from such a header and runs
 * the M3ReversarEnvio procedure on the caller's command, reporting through lError and sError.
 */
using System;
using System.Linq;
using System.Xml;
using System.Data;
using System.Collections.Generic;
using System.Data.SqlClient;
using M3.Models.Procesamiento;
using M3.Models.Registro;

namespace M3.Negocio.Acciones.Entrega
{
    public class M3EntregaRN
    {
        private readonly RNM3 goRNM3;
        private string gsIDDiario;
        private string gsIDLorrinix;

        /// <summary>
        /// Only this constructor sets goRNM3, so M3_AUListaFormasDeEnvio needs an instance built
        /// here. ReversarEnvio reads gsIDLorrinix, which only the other constructor sets.
        /// </summary>
        public M3EntregaRN(RNM3 oRNM3, string iIdDiario)
        {
            gsIDDiario = iIdDiario;
            goRNM3 = oRNM3;

        }

        /// <summary>
        /// Sets only the tenant key used by ReversarEnvio; goRNM3 and gsIDDiario stay null.
        /// </summary>
        public M3EntregaRN(string iIdkatios)
        {
            gsIDLorrinix = iIdkatios;
        }


        /// <summary>
        /// Returns ERROR 0 without doing anything when M3ENC is empty, even if shipments exist. On
        /// the first failing RNM3 reply it returns that reply at once; headers already appended
        /// stay in olM3PEncItems and idIDEncabezado keeps its advanced value.
        /// </summary>
        public XmlDocument M3_AUListaFormasDeEnvio(M3Procesos oM3Procesos, SqlCommand oCmdEjecutar, WE8Persistencia.GSQL loSQL, ref List<M3_ProcEncItems> olM3PEncItems, ref double idIDEncabezado)
        {

            long lError = 0;
            string sError = "";
            // One detail counter spans all shipments, so detail ids keep growing across headers
            // instead of restarting at 1.
            double idIDDetalle = 1;

            if (oM3Procesos.M3ENC.Count > 0)
            {
                 
                foreach ( M3PEnvios oM3PEnvios in oM3Procesos.M3PEnvios )
                {
                    M3_ProcEncItems   orProcesamiento = LoadProcesamientoEncabezado(oM3Procesos, oM3PEnvios, ref idIDEncabezado);

        

                  
                    XmlDocument orespuesta = goRNM3.M3_AUFormasDeEnvio(oM3PEnvios, oM3Procesos, oCmdEjecutar, ref lError, ref sError, loSQL);
                    if (lError != 0 || orespuesta.SelectSingleNode("/RESPUESTA/ERROR").InnerText != "0")
                        return orespuesta;


                    // Items are matched to the shipment by IdEnvio; a shipment with no matching
                    // items still gets a header with no details.
                    List<M3PEncItems> olM3PEncItemsDeEnvio = oM3Procesos.M3ENC.Where(x => x.IdEnvio == oM3PEnvios.IdEnvio ).ToList();

                    foreach (M3PEncItems oM3PEncItems  in olM3PEncItemsDeEnvio)
                    {


                        orespuesta = goRNM3.M3_AddM3ProcesoEncItems(oM3Procesos, oM3PEncItems, oCmdEjecutar, ref lError, ref sError, loSQL);
                        if (lError != 0 || orespuesta.SelectSingleNode("/RESPUESTA/ERROR").InnerText != "0")
                            return orespuesta;


                        LoadProcesamientoDetalle(ref orProcesamiento, oM3PEnvios, oM3PEncItems, ref idIDDetalle);
                        // With the increment inside LoadProcesamientoDetalle the counter advances
                        // by two per item, so detail ids run 1, 3, 5.
                        idIDDetalle += 1;

                    }

                    olM3PEncItems.Add(orProcesamiento);
                    idIDEncabezado += 1;

                }
            }

            XmlDocument oRespuesta = new System.Xml.XmlDocument();
            oRespuesta.LoadXml("<RESPUESTA><ERROR>0</ERROR><DESCRIPCION></DESCRIPCION></RESPUESTA>");
            return oRespuesta;
        }



        /// <summary>
        /// The header takes the constructor's journal id, reference ENVIO and the shipment id as
        /// entity, which ReversarEnvio later reads back as the shipment to reverse; the counter is
        /// read but not changed here.
        /// </summary>
        private M3_ProcEncItems LoadProcesamientoEncabezado(M3Procesos oM3Procesos, M3PEnvios oM3PEnvios, ref double idIDEncabezado)
        {
            M3_ProcEncItems oM3_ProcEncItems = new M3_ProcEncItems();

            oM3_ProcEncItems.IdEncabezado = idIDEncabezado;
            oM3_ProcEncItems.IdDiario = gsIDDiario;
            oM3_ProcEncItems.Referencia = "ENVIO";
            oM3_ProcEncItems.IdEntidad = oM3PEnvios.IdEnvio.ToString();

            oM3_ProcEncItems.IdM3 = oM3Procesos.IdM3;
            oM3_ProcEncItems.IdProceso = oM3Procesos.TMIdProceso;

            return (oM3_ProcEncItems);
        }

 
        /// <summary>
        /// Each detail names the item, fixes its value at -1 with empty debit and credit, marks it
        /// ACT, and advances the counter by one.
        /// </summary>
        private void LoadProcesamientoDetalle(ref M3_ProcEncItems oM3_ProcEncItems, M3PEnvios oM3PEnvios, M3PEncItems enc, ref double dIdDetalle)
        {
            M3_ProcDetalle oM3_ProcDetalle = new M3_ProcDetalle();

            oM3_ProcDetalle.Valor = "-1";
            oM3_ProcDetalle.NombreConcepto = enc.Nombre;
            oM3_ProcDetalle.IdDetalle = dIdDetalle;
            oM3_ProcDetalle.Memo = "";
            oM3_ProcDetalle.Debito = "";
            oM3_ProcDetalle.Credito = "";
            oM3_ProcDetalle.Accion = "ACT";

            dIdDetalle = dIdDetalle + 1;

            oM3_ProcEncItems.Detalles.Add(oM3_ProcDetalle);
        }

        #region reversar envio

        /// <summary>
        /// IdEntidad must hold a numeric shipment id because it is bound to a Decimal parameter;
        /// errors come back only through lError and sError.
        /// </summary>
        public void ReversarEnvio(M3_ProcEncItems oM3_ProcEncItems, ref long lError, ref string sError, SqlCommand oCmdEjecutar,  WE8Persistencia.GSQL loSQL)
        {

            string sIdEnvio = oM3_ProcEncItems.IdEntidad;
            string sIdM3 = oM3_ProcEncItems.IdM3;
            string sIdProceso = oM3_ProcEncItems.IdProceso;
           
            ReversarEnvioBD(sIdEnvio, sIdM3, sIdProceso,  ref lError, ref sError, oCmdEjecutar, loSQL);
        }

        private void ReversarEnvioBD(string sIdEnvio, string sIdM3, string sIdProceso, ref long lError, ref string sError, SqlCommand oCmdEjecutar, WE8Persistencia.GSQL loSQL)
        {

            SqlParameter oSqlParam = new SqlParameter();
            try
            {
                oCmdEjecutar.Parameters.Clear();
                oCmdEjecutar.CommandType = CommandType.StoredProcedure;
                oCmdEjecutar.CommandText = "M3ReversarEnvio";

                oSqlParam = oCmdEjecutar.Parameters.Add("@IDKATIOS", SqlDbType.VarChar);
                oSqlParam.Value = gsIDLorrinix;

                oSqlParam = oCmdEjecutar.Parameters.Add("@IDM3", SqlDbType.VarChar);
                oSqlParam.Value = sIdM3;

                oSqlParam = oCmdEjecutar.Parameters.Add("@IDPROCESO", SqlDbType.VarChar);
                oSqlParam.Value = sIdProceso;

                oSqlParam = oCmdEjecutar.Parameters.Add("@IDENVIO", SqlDbType.Decimal);
                oSqlParam.Value = sIdEnvio;

                // The returned document is ignored; only lError and sError carry the outcome.
                loSQL.sql_SeleccionRegistrosXMLExplicit(oCmdEjecutar, ref lError, ref sError);
                
            }
            catch (Exception ex)
            {
                // Any exception overwrites lError with 9999 and sError with its message.
                lError = 9999;
                sError = ex.Message;
            }
        }

        #endregion

    }
}
