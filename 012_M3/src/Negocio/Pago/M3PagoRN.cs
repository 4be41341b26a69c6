/*
 * Turns the payment lines of an M3Procesos into processing records and then runs the follow-on
 * steps. M3_AUListaFormasDePago sends each payment to goRNM3. For each payment marked "OK" it
 * builds a header item holding a payment detail and, when change was given, a change detail; the
 * header and detail counters are passed by ref and shared. After the payments it debits loyalty,
 * redeems coupons and checks the cash in the drawer, and it stops at the first RESPUESTA whose
 * ERROR is not "0". Other members build a payment directly from additional-attribute values, or
 * reverse a stored payment through the M3ReversarPago procedure, reusing the caller's SqlCommand.
 */
using M3.Models.Maestro;
using M3.Models.Procesamiento;
using M3.Models.Registro;
using M3.Negocio;
using M3.Negocio.Acciones.Cupones;
using M3.Negocio.Acciones.Fidelizacion;
using Newtonsoft.Json.Linq;
using ServGenerales.Models.BPM;
using ServGenerales.Negocio;
using System;
using System.Collections.Generic;
using System.Data;
using System.Data.SqlClient;
using System.Xml;
using WE8Generales;
using WE8Persistencia;

namespace M3.Negocio.Pago
{
    public class M3PagoRN
    {
        #region "Variables globales"
        /// <summary>
        /// Supplies the payment registration call, the DB/CR rule lookup and its gxM3DBCR
        /// configuration. Only the three-argument constructor sets it.
        /// </summary>
        private readonly RNM3 goRNM3;
        /// <summary>
        /// Stamped on every header item and passed to the loyalty and coupon steps.
        /// </summary>
        private String gsIDDiario;
        private readonly String gsIdLorrinix;
        #endregion

        #region "Constructores"
        public M3PagoRN(RNM3 oRNM3, String iIdDiario, String id_lorrinix)
        {
            gsIdLorrinix = id_lorrinix;
            gsIDDiario = iIdDiario;
            goRNM3 = oRNM3;
        }
        /// <summary>
        /// This overload leaves goRNM3 and gsIDDiario unset. Only members that use gsIdLorrinix
        /// alone can be called on such an instance: GetIdPagoCambio, CrearPagoDirecto,
        /// GetValorAdicionales and ReversarPago.
        /// </summary>
        public M3PagoRN(string isIdkatios)
        {
            gsIdLorrinix = isIdkatios;
        }

        #endregion

        #region "Procedimientos y Funciones"
        /// <summary>
        /// Returns a RESPUESTA document where ERROR "0" means success. Each accepted payment adds
        /// one item to olM3PEncItems, and idIDEncabezado is left pointing past the last item so the
        /// caller can keep numbering. With an empty payment list nothing runs and success is
        /// returned.
        /// </summary>
        public System.Xml.XmlDocument M3_AUListaFormasDePago(M3.Models.Registro.M3Procesos oM3Procesos, System.Data.SqlClient.SqlCommand oCmdEjecutar, WE8Persistencia.GSQL loSQL, ref List<M3_ProcEncItems> olM3PEncItems, ref double idIDEncabezado)
        {

            System.Xml.XmlDocument xmlResultado;
            Int64 lError = 0;
            string sError = "";

            double dIndexOrdenProceso = 1;

            if (oM3Procesos.lM3PEncFP.Count > 0)
            {
                foreach (M3PEncFP iM3PEncFP in oM3Procesos.lM3PEncFP)
                {
                    // lError and sError are shared across iterations, so a nonzero lError from any
                    // payment ends the loop through the else branch.
                    xmlResultado = goRNM3.M3_AUFormasDePago(iM3PEncFP, oM3Procesos, oCmdEjecutar, ref lError, ref sError, loSQL);

                    // Both the transport error and the XML ERROR must be zero. Otherwise the
                    // registration response is returned at once, and items already added stay in
                    // olM3PEncItems.
                    if (lError == 0 && xmlResultado.SelectSingleNode("/RESPUESTA/ERROR").InnerText == "0")
                    {
                        // Payments whose Estado is not "OK" still go to M3_AUFormasDePago but get
                        // no header item and do not advance either counter.
                        if (iM3PEncFP.Estado.Equals("OK"))
                        {
                            M3_ProcEncItems oItemEncabezado = LoadProcesamientoEncabezado(oM3Procesos, iM3PEncFP, ref idIDEncabezado);
                            LoadProcesamientoDetalle(ref oItemEncabezado, iM3PEncFP, ref dIndexOrdenProceso);
                            LoadProcesamientoDetalleCambio(ref oItemEncabezado, iM3PEncFP, ref dIndexOrdenProceso);
                            dIndexOrdenProceso++;
                            olM3PEncItems.Add(oItemEncabezado);
                            idIDEncabezado++;
                        }
                    }
                    else
                    {
                        return xmlResultado;
                    }
                    
                }

                // Loyalty runs after all payments with the same list and header counter, so any
                // items it adds continue the numbering.
                M3FidelizacionRN RNFidelAcciones = new M3FidelizacionRN(goRNM3, gsIdLorrinix);
                xmlResultado = RNFidelAcciones.debitar_fidelizacion(oM3Procesos, gsIDDiario, oCmdEjecutar, loSQL, ref olM3PEncItems, ref idIDEncabezado);
                if (xmlResultado.SelectSingleNode("/RESPUESTA/ERROR").InnerText != "0") { return xmlResultado; }

                M3CuponesRN rnCuponesAcciones = new M3CuponesRN(this.gsIDDiario, gsIdLorrinix, null);
                xmlResultado = rnCuponesAcciones.redimirCupon(oM3Procesos, oCmdEjecutar, loSQL);
                if (xmlResultado.SelectSingleNode("/RESPUESTA/ERROR").InnerText != "0") { return xmlResultado; }

                // Its response is not inspected, so a full drawer produces only a notification and
                // never changes the result returned below.
                this.validarEfectivoEnCaja(oM3Procesos, oCmdEjecutar, loSQL);

            }

            xmlResultado = new XmlDocument();
            xmlResultado.LoadXml("<RESPUESTA><ERROR>0</ERROR><DESCRIPCION></DESCRIPCION></RESPUESTA>");

            return xmlResultado;
        }


        /// <summary>
        /// ReversarPago later reads IdEntidad, IdM3 and IdProceso back from the item built here, so
        /// these three fields identify the payment for reversal.
        /// </summary>
        private M3_ProcEncItems LoadProcesamientoEncabezado(M3.Models.Registro.M3Procesos oM3Procesos, M3PEncFP oM3PEncFP, ref double idIDEncabezado)
        {
            M3_ProcEncItems oItem = new M3_ProcEncItems();
            oItem.IdEncabezado = idIDEncabezado;
            oItem.IdDiario = this.gsIDDiario;
            oItem.Referencia = "PAGO";
            oItem.IdEntidad = oM3PEncFP.ID.ToString();
            oItem.IdM3 = oM3Procesos.IdM3;
            oItem.IdProceso = oM3Procesos.TMIdProceso;
            return oItem;
        }
        /// <summary>
        /// The side of the entry comes from the "PAG" DB/CR rule. The detail id is taken from the
        /// counter and then incremented, so the next detail gets the following id.
        /// </summary>
        private void LoadProcesamientoDetalle(ref M3_ProcEncItems oM3_ProcEncItems, M3PEncFP iM3PEncFP, ref double dIdDetalle)
        {
            //Crea el N. DEbito
            M3_ProcDetalle oM3_ProcDetalle = new M3_ProcDetalle();
            string sTipoRegistroDBCR = goRNM3.AplicaXMLDBCR(goRNM3.gxM3DBCR, "PAG");
            oM3_ProcDetalle.Valor = iM3PEncFP.Valor;
            oM3_ProcDetalle.NombreConcepto = "PAGO_" + iM3PEncFP.IdTipoPago;
            oM3_ProcDetalle.IdDetalle = dIdDetalle;
            oM3_ProcDetalle.Memo = iM3PEncFP.IdTipoPago.ToString();
            double idValor;

            switch (sTipoRegistroDBCR)
            {
                case "DB":
                    oM3_ProcDetalle.Credito = "0";
                    oM3_ProcDetalle.Debito = iM3PEncFP.Valor;
                    oM3_ProcDetalle.Accion = "+";
                    break;
                case "CR":
                    oM3_ProcDetalle.Debito = "0";
                    oM3_ProcDetalle.Credito = iM3PEncFP.Valor;
                    oM3_ProcDetalle.Accion = "-";
                    break;
                // With no DB or CR rule, the sign of the amount decides. For example, Valor "-50"
                // becomes Credito "50", Valor "50" and Accion "-". "50", or text that does not
                // parse, stays a debit with the original string and Accion "+".
                default:
                    if (double.TryParse(iM3PEncFP.Valor, out idValor) && idValor < 0)
                    {
                        oM3_ProcDetalle.Credito = (idValor * -1).ToString();
                        oM3_ProcDetalle.Valor = oM3_ProcDetalle.Credito;
                        oM3_ProcDetalle.Debito = "0";
                        oM3_ProcDetalle.Accion = "-";
                    }
                    else
                    {
                        oM3_ProcDetalle.Credito = "0";
                        oM3_ProcDetalle.Debito = iM3PEncFP.Valor;
                        oM3_ProcDetalle.Accion = "+";
                    }
                    break;
            }
            dIdDetalle++;
            oM3_ProcEncItems.Detalles.Add(oM3_ProcDetalle);
        }


        /// <summary>
        /// Reads the JSON Configuracion of the payment form and returns its IDPagoCambio when
        /// present, otherwise the given id. For id 7 with {"IDPagoCambio": 3} the result is 3. Any
        /// exception from the lookup or the parsing also yields the given id.
        /// </summary>
        public int GetIdPagoCambio(int sIdPago)
        {
            int iIDPagoDevuelve = sIdPago;
            try
            {
                RNM3Maestro RNMaestro = new RNM3Maestro(this.gsIdLorrinix);
                M3.Models.Maestro.M3FormasPago oM3FormasPago = RNMaestro.m3_getFormaPago(sIdPago);

                if (oM3FormasPago.Configuracion != "")
                {
                    var jsonDatos = JObject.Parse(oM3FormasPago.Configuracion);

                    if (jsonDatos["IDPagoCambio"] != null)
                    {
                        iIDPagoDevuelve = int.Parse(jsonDatos["IDPagoCambio"].ToString());
                    }
                }




            }
            catch (Exception e)
            {

            }
            return iIDPagoDevuelve;
        }


        /// <summary>
        /// Adds a detail only when ValCambio is nonzero; otherwise nothing is added and the counter
        /// is unchanged. The change may post under a different payment type through
        /// GetIdPagoCambio.
        /// </summary>
        private void LoadProcesamientoDetalleCambio(ref M3_ProcEncItems oM3_ProcEncItems, M3PEncFP iM3PEncFP, ref double dIdDetalle)
        {
            M3_ProcDetalle oM3_ProcDetalle = new M3_ProcDetalle();
            if (iM3PEncFP.ValCambio != 0)
            {
                string sTipoRegistroDBCR = goRNM3.AplicaXMLDBCR(goRNM3.gxM3DBCR, "PAG");
                int iIDPago = GetIdPagoCambio(iM3PEncFP.IdTipoPago);
                oM3_ProcDetalle.Valor = iM3PEncFP.ValCambio.ToString();
                oM3_ProcDetalle.NombreConcepto = "PAGO.CAMBIO" + iIDPago.ToString();
                oM3_ProcDetalle.IdDetalle = dIdDetalle;
                oM3_ProcDetalle.Memo = iIDPago.ToString();

                // The sides are the reverse of the payment detail, so under a DB rule a payment of
                // 100 is a debit "+" and change of 20 is a credit "-". Without a rule, change is
                // always a credit.
                switch (sTipoRegistroDBCR)
                {
                    case "CR":
                        oM3_ProcDetalle.Credito = "0";
                        oM3_ProcDetalle.Debito = oM3_ProcDetalle.Valor;
                        oM3_ProcDetalle.Accion = "+";
                        break;
                    case "DB":
                        oM3_ProcDetalle.Debito = "0";
                        oM3_ProcDetalle.Credito = oM3_ProcDetalle.Valor;
                        oM3_ProcDetalle.Accion = "-";
                        break;
                    default:
                        oM3_ProcDetalle.Debito = "0";
                        oM3_ProcDetalle.Credito = oM3_ProcDetalle.Valor;
                        oM3_ProcDetalle.Accion = "-";
                        break;
                }
                dIdDetalle++;
                oM3_ProcEncItems.Detalles.Add(oM3_ProcDetalle);
            }

        }
        #endregion


        /// <summary>
        /// Builds a payment from the attributes Pago_Descripcion, Pago_ID, Pago_IdTipoPago and
        /// Pago_Valor. It marks the payment "OK" and appends it to lM3PEncFP, so the next
        /// M3_AUListaFormasDePago run processes it. Missing attributes read as "0", so ID and
        /// IdTipoPago become 0. Returns false if anything throws, for example a non-integer ID; the
        /// list is then unchanged because Add comes last.
        /// </summary>
        public bool CrearPagoDirecto(List<AdicAccionesProc> oAdicionales, M3Procesos oM3Procesos)
        {
            try
            {
                // Serialized once so that every XML_M3 attribute is evaluated against the same
                // process snapshot.
                XmlDocument xmlProceso = oM3Procesos.serializar(oM3Procesos);
                M3PEncFP aM3PEncFP = new M3PEncFP();


                aM3PEncFP.Descripcion = GetValorAdicionales(oAdicionales, "Pago_Descripcion", xmlProceso);
                aM3PEncFP.ID = int.Parse(GetValorAdicionales(oAdicionales, "Pago_ID", xmlProceso));
                aM3PEncFP.IdTipoPago = int.Parse(GetValorAdicionales(oAdicionales, "Pago_IdTipoPago", xmlProceso));
                aM3PEncFP.Valor = GetValorAdicionales(oAdicionales, "Pago_Valor", xmlProceso);
                aM3PEncFP.Estado = "OK";
                oM3Procesos.lM3PEncFP.Add(aM3PEncFP);

                return true;
            }
            catch
            {
                return false;
            }


        }
        /// <summary>
        /// Uses the first attribute with the given name. For "XML_M3", Valor is an XPath into the
        /// process XML and the node's Value is returned; for an element node Value is null, so the
        /// path has to select an attribute or text node. Any other Estructura returns Valor as a
        /// literal. A missing attribute, a missing node or any exception gives "0".
        /// </summary>
        public string GetValorAdicionales(List<AdicAccionesProc> oAdicionales, string sNombreAtr, XmlDocument xProceso)
        {
            try
            {
                string sValorDevuelve = "0";


                AdicAccionesProc oAdicional = oAdicionales.Find(x => x.Atributo == sNombreAtr);
                if (oAdicional != null)
                {

                    switch (oAdicional.Estructura)
                    {
                        case "XML_M3":
                            sValorDevuelve = xProceso.SelectSingleNode(oAdicional.Valor).Value;
                            break;
                        default:
                            sValorDevuelve = oAdicional.Valor;
                            break;
                    }
                    return sValorDevuelve;
                }

                else
                {
                    return "0";
                }


            }
            catch (Exception e)
            {
                return "0";
            }


        }

        /// <summary>
        /// Takes the header item produced by LoadProcesamientoEncabezado and reports failures
        /// through lError and sError rather than throwing.
        /// </summary>
        public void ReversarPago(M3_ProcEncItems oM3_ProcEncItems, ref Int64 lError, ref string sError, SqlCommand oCmdEjecutar, GSQL loSQL)
        {
            string sidPago = oM3_ProcEncItems.IdEntidad;
            string sIdM3 = oM3_ProcEncItems.IdM3;
            string sIdProceso = oM3_ProcEncItems.IdProceso;
            this.ReversarPagoBD(sidPago, sIdM3, sIdProceso, ref lError, ref sError, oCmdEjecutar, loSQL);
        }


        /// <summary>
        /// Runs M3ReversarPago with the lorrinix id and the payment keys. An exception sets lError
        /// to 9999 and sError to its message.
        /// </summary>
        private void ReversarPagoBD(string sidPago, string sIdM3, string sIdProceso, ref Int64 lError, ref string sError, SqlCommand oCmdEjecutar, GSQL loSQL)
        {

            SqlParameter oParametro = new SqlParameter();

            try
            {
                // The command is shared with earlier calls, so old parameters are cleared before
                // the new ones are added.
                oCmdEjecutar.Parameters.Clear();
                oCmdEjecutar.CommandType = System.Data.CommandType.StoredProcedure;
                oCmdEjecutar.CommandText = "M3ReversarPago";
                oParametro = oCmdEjecutar.Parameters.Add("@IDKATIOS", System.Data.SqlDbType.VarChar);
                oParametro.Value = this.gsIdLorrinix;
                oParametro = oCmdEjecutar.Parameters.Add("@IDM3", System.Data.SqlDbType.VarChar);
                oParametro.Value = sIdM3;
                oParametro = oCmdEjecutar.Parameters.Add("@IDPROCESO", System.Data.SqlDbType.VarChar);
                oParametro.Value = sIdProceso;
                oParametro = oCmdEjecutar.Parameters.Add("@IDPAGO", System.Data.SqlDbType.Decimal);
                oParametro.Value = sidPago;
                loSQL.sql_SeleccionRegistrosXMLExplicit(oCmdEjecutar, ref lError, ref sError, false, false);

            }
            catch (Exception e)
            {
                lError = 9999;
                sError = e.Message;
            }
        }

        /// <summary>
        /// Asks the validarEfectivoEnCaja procedure about the process's location and hub, and sends
        /// a "¡Caja llena!" notification to hub/M3TCProcesos when the drawer is over its limit.
        /// </summary>
        private XmlDocument validarEfectivoEnCaja(M3Procesos oM3Procesos, SqlCommand oCmdEjecutar, GSQL loSQL)
        {

            Int64 lError = 0;
            string sError = "";
            XmlDocument oRespuesta;

            SqlParameter oParametro = new SqlParameter();

            try
            {
                oCmdEjecutar.Parameters.Clear();
                oCmdEjecutar.CommandType = System.Data.CommandType.StoredProcedure;
                oCmdEjecutar.CommandText = "validarEfectivoEnCaja";
                oParametro = oCmdEjecutar.Parameters.Add("@IDKATIOS", System.Data.SqlDbType.VarChar);
                oParametro.Value = this.gsIdLorrinix;
                oParametro = oCmdEjecutar.Parameters.Add("@UBICACION", System.Data.SqlDbType.VarChar);
                oParametro.Value = oM3Procesos.Ubic1;
                oParametro = oCmdEjecutar.Parameters.Add("@HUB", System.Data.SqlDbType.VarChar);
                oParametro.Value = oM3Procesos.IDHub;

                oRespuesta = loSQL.sql_SeleccionRegistrosXMLExplicitV2(oCmdEjecutar, ref lError, ref sError, false, false);

                // A negative number means too much cash. For example, "-150" triggers the
                // notification, while "0" or "25" does not. Non-numeric text throws and ends as
                // error 9999.
                if (lError == 0 && Convert.ToDouble(oRespuesta.SelectSingleNode("RESPUESTA").InnerText) < 0)
                {
                    RNMensajeria RNMen;
                    RNMen = new RNMensajeria(this.gsIdLorrinix, "", "");
                    oRespuesta = RNMen.addNotificationArmarMensaje("¡Caja llena!", "Hay demasiado efectivo en la caja", oM3Procesos.Ubic1.ToString(), oM3Procesos.IDHub.ToString(), "hub/M3TCProcesos", loSQL, oCmdEjecutar);
                }

            }
            catch (Exception e)
            {
                lError = 9999;
                sError = e.Message;
            }

            // The returned document is always rebuilt from lError and sError, so the
            // notification's own response is replaced.
            oRespuesta = new XmlDocument();
            oRespuesta.LoadXml("<RESPUESTA><ERROR>" + lError + "</ERROR><DESCRIPCION>" + sError + "</DESCRIPCION></RESPUESTA>");

            return oRespuesta;
        }
    }
}
