/*
 * Registers an M3 process event as three database transactions, each committed on its own. The
 * first creates the parent diary entry, or updates the net value of an existing one. The second
 * creates a child diary entry for the event. The third changes the process state, updates the
 * workflow and runs each configured action. The process matrix for the state transition supplies
 * the transaction id, default action, expected time, before-event rules and notification flag used
 * across the phases. Helpers build the external IdM3 from process id, location, hub and
 * consecutive, reconcile offline consecutives, and update single Diario columns through escaped
 * SQL text on the caller's command.
 */
using ServGenerales.Negocio;
using System;
using System.Collections.Generic;
using System.Data.SqlClient;
using System.IO;
using System.Linq;
using System.Xml;
using M3.Models.Registro;
using WE8Generales;
using WE8Persistencia;
using ServGenerales.Models.BPM;
using Newtonsoft.Json.Linq;
using Trace;
using System.IO.Compression;
using Newtonsoft.Json;
using System.Diagnostics;
using IntegracionLantelio.Negocio;
using M3.Negocio.Proceso.Eventos;

namespace M3.Negocio
{
    public partial class RNM3
    {
        #region "METODOS PUBLICOS"
        /// <summary>
        /// Método para registrar el evento de M3 generando todos los diarios
        /// </summary>
        /// <param name="oM3Procesos"></param>
        /// <returns></returns>
        public XmlDocument RegistroEventoM3V2(M3Procesos oM3Procesos, bool offline = false)
        {
            // xRespuesta is the document finally returned. On the success path it ends up holding
            // the answer of the last processed action, with any earlier URL node carried into it,
            // rather than a separate summary.
            XmlDocument xRespuesta = new XmlDocument();
            XmlDocument xResp;
            XmlDocument xResp1 = null;
            string sAccion;
            string sIdTrxPPal = "";
            string sError = "";
            ServGenerales.Negocio.RNBPM oRNBPM = new ServGenerales.Negocio.RNBPM(gsIdkatios);
            // bCrearProceso marks a first registration. An empty IDDiario means no parent diary
            // exists yet, so phase one must create one instead of updating a net value.
            bool bCrearProceso = false;
            bool refCmd = false;
            // iTiempo and sUnidad are filled by setInfoTimes (default 600 and "H") and later
            // handed to cambiarEstado.
            int iTiempo = 0;
            string sUnidad = "";
            string sRuta = "";

            List<AccionesProceso> moAccionesProceso = new List<AccionesProceso>();
            // sCod holds the parent diary id that new entries hang under; "0" means there is none.
            string sCod = "0";
            long lError1 = 0;

            try
            {
                // Each phase opens its own GSQL and transaction and reassigns loSQL, so the inner
                // catch closes whichever connection was opened last.
                GSQL loSQL = new GSQL(gsConexion);

                Trace.we7Trace.GetInstance.escribir(0, "RegistroEventoM3", "Entro con lock: " + gsIdkatios + "-" + oM3Procesos?.IdM3);
                try
                {
                    WE8Generales.RNProcesos oRNProceso = new WE8Generales.RNProcesos(gsIdkatios, gsTdocActivo, gsNdocActivo, "");

                    #region "Validaciones"
                    if (oM3Procesos.IDDiario == "")
                    {
                        bCrearProceso = true;
                        Trace.we7Trace.GetInstance.escribir(0, "RegistroEventoM3", gsIdkatios + "-" + oM3Procesos?.IdM3 + " es creacion");
                    }

                    // The reload replaces the whole request object, but the creation flag above
                    // was already decided from the incoming IDDiario, not the reloaded one.
                    if (oM3Procesos.AplDesdeServer)
                    {
                        oM3Procesos = RetomarDesdeBD(oM3Procesos);
                        Trace.we7Trace.GetInstance.escribir(0, "RegistroEventoM3", gsIdkatios + "-" + oM3Procesos?.IdM3 + " Trajo desde BD");
                    }

                    // The matrix lookup is keyed by process id plus the previous and target
                    // state/substate pair. Both the TRX and Accion attributes must be present, or
                    // the event is refused with 1002 before any transaction is opened.
                    XmlDocument xRespGeneracion = oRNProceso.getTMatrizProc(oM3Procesos.TMIdProceso, oM3Procesos.EstadoAnt, oM3Procesos.SubEstadoAnt, oM3Procesos.EstadoDes, oM3Procesos.SubEstadoDes);
                    if (xRespGeneracion.SelectSingleNode("/RESPUESTA/TMatrizProceso/@TRX") != null && xRespGeneracion.SelectSingleNode("/RESPUESTA/TMatrizProceso/@Accion") != null)
                    {
                        // setInfoTimes uses int.Parse, so a non-numeric TEProceso throws and ends
                        // in the inner catch as error 9998.
                        setInfoTimes(ref sUnidad, ref iTiempo, xRespGeneracion);
                        sAccion = xRespGeneracion.SelectSingleNode("/RESPUESTA/TMatrizProceso/@Accion").Value;
                        sIdTrxPPal = xRespGeneracion.SelectSingleNode("/RESPUESTA/TMatrizProceso/@TRX").Value;
                        Trace.we7Trace.GetInstance.escribir(0, "RegistroEventoM3", gsIdkatios + "-" + oM3Procesos?.IdM3 + " Trajo MATRIZ DE PROCESO ok");
                    }
                    else
                    {
                        Trace.we7Trace.GetInstance.escribir(0, "RegistroEventoM3", gsIdkatios + "-" + oM3Procesos?.IdM3 + " ERROR AL TRAER INFO DE MATRIZ DE PROCESO");
                        xRespuesta.LoadXml("<RESPUESTA><ERROR>1002</ERROR><DESCRIPCION>ERROR AL TRAER INFO DE MATRIZ DE PROCESO. Por favor contactarse con su proveedor.</DESCRIPCION></RESPUESTA>");
                        return xRespuesta;
                    }
                    #endregion


                    // Read after a possible reload, so the resume id comes from the reloaded
                    // dynamic values.
                    sCod = GetIdDiarioPapaSiAplica(oM3Procesos);

                    #region "Crear Transacciones"
                    #region "Transaccion PAPA"
                    // Phase one: every exit from this block either commits, or rolls back and
                    // closes the connection, before leaving.
                    SqlCommand oCmdEjecutar = loSQL.crearTransaccion(ref lError1, ref sError);
                    if (bCrearProceso)
                    {
                        XmlDocument xRespExist = validarExistenciaProceso(oM3Procesos.IdM3, oM3Procesos.TMIdProceso);
                        // Any error, or any answer other than "0", is treated as an already
                        // existing process: the request is saved to disk as a retransmission and
                        // answered with error 0, so callers see success and no entries are
                        // created. The transaction opened above is rolled back on this path.
                        if (xRespExist.SelectSingleNode("/RESPUESTA/ERROR") != null || xRespExist.SelectSingleNode("RESPUESTA").InnerText != "0")
                        {
                            // Without the PathArchivosXIdDiario setting no copy is written, but
                            // the retransmission answer is still returned. Files go to
                            // <setting>/<gsIdkatios>/Retransmision/ and are named
                            // IdM3-yyyyMMddHHmmssfff.xml.
                            if (System.Configuration.ConfigurationManager.AppSettings["PathArchivosXIdDiario"] != null)
                            {
                                sRuta = System.Configuration.ConfigurationManager.AppSettings["PathArchivosXIdDiario"].ToString() + "/" + gsIdkatios + "/Retransmision/";
                                if (!Directory.Exists(sRuta))
                                {
                                    Directory.CreateDirectory(sRuta);
                                }

                                File.WriteAllText(sRuta + $@"{oM3Procesos.IdM3}-{DateTime.Now.ToString("yyyyMMddHHmmssfff")}.xml", oM3Procesos.serializar(oM3Procesos).OuterXml);
                            }

                            Trace.we7Trace.GetInstance.escribir(0, "RegistroEventoM3", gsIdkatios + "-" + oM3Procesos?.IdM3 + " RETRANSMISION");
                            xRespuesta.LoadXml("<RESPUESTA><ERROR>0</ERROR><DESCRIPCION>RETRANSMISION</DESCRIPCION></RESPUESTA>");
                            oCmdEjecutar.Transaction.Rollback();
                            loSQL.closeConnection();
                            return xRespuesta;
                        }

                        // On success this sets IDDiario on the request and may set or replace
                        // IdM3, which is why the request is passed by ref. Phases two and three
                        // read those values.
                        bool aRespTransPapa = GenerarTRXDiarioPapa(ref oM3Procesos, loSQL, oCmdEjecutar, sAccion, sCod);
                        if (!aRespTransPapa)
                        {
                            Trace.we7Trace.GetInstance.escribir(0, "RegistroEventoM3", gsIdkatios + "-" + oM3Procesos?.IdM3 + " ERROR AL GENERAR DIARIO DE TRANSACCION PADRE");
                            xRespuesta.LoadXml("<RESPUESTA><ERROR>1005</ERROR><DESCRIPCION>ERROR AL GENERAR DIARIO DE TRANSACCION PADRE. Por favor contactarse con su proveedor.</DESCRIPCION></RESPUESTA>");
                            Trace.we7Trace.GetInstance.escribir(0, "RegistroEventoM3", $"Entro: {gsIdkatios}-{oM3Procesos?.IdM3}-ROLLBACK");
                            oCmdEjecutar.Transaction.Rollback();
                            loSQL.closeConnection();
                            return xRespuesta;
                        }
                    }
                    else
                    {
                        // An existing process only gets its diary's net value updated; success is
                        // read from lError1 because no result is returned.
                        actualizarValorNetoDiario(oM3Procesos, sCod, ref lError1, ref sError, loSQL, oCmdEjecutar);
                        if (lError1 != 0)
                        {
                            Trace.we7Trace.GetInstance.escribir(0, "RegistroEventoM3", gsIdkatios + "-" + oM3Procesos?.IdM3 + " ERROR AL ACTUALIZAR VALOR NETO EN DIARIO");
                            xRespuesta.LoadXml("<RESPUESTA><ERROR>1005</ERROR><DESCRIPCION>ERROR AL ACTUALIZAR VALOR NETO EN DIARIO. Por favor contactarse con su proveedor.</DESCRIPCION></RESPUESTA>");
                            Trace.we7Trace.GetInstance.escribir(0, "RegistroEventoM3", $"Entro: {gsIdkatios}-{oM3Procesos?.IdM3}-ROLLBACK");
                            oCmdEjecutar.Transaction.Rollback();
                            loSQL.closeConnection();
                            return xRespuesta;
                        }
                    }

                    // The process JSON is written inside phase one, before the commit, and is
                    // skipped when offline is true.
                    if (!offline)
                        guardarJsonProceso(oM3Procesos, false);

                    // Phase one is committed here, so the parent diary stays even if later phases
                    // fail and roll back their own work.
                    oCmdEjecutar.Transaction.Commit();
                    loSQL.closeConnection();
                    #endregion


                    Trace.we7Trace.GetInstance.escribir(0, "RegistroEventoM3", "Salio fase 1");

                    #region "Variables"
                    Trace.we7Trace.GetInstance.escribir(0, "RegistroEventoM3", gsIdkatios + "-" + oM3Procesos?.IdM3 + " Traer acccionesM3");
                    // The actions for this transition come from the BPM service. When it lists
                    // none, the matrix's Accion alone is used, so phase three always processes at
                    // least one action.
                    moAccionesProceso = oRNBPM.getAccionesByProceso(oM3Procesos.TMIdProceso, oM3Procesos.EstadoAnt, oM3Procesos.SubEstadoAnt, oM3Procesos.EstadoDes, oM3Procesos.SubEstadoDes).AccionesProceso;
                    if (moAccionesProceso == null || moAccionesProceso.Count == 0)
                    {
                        AccionesProceso oNew = new AccionesProceso();
                        oNew.Accion = sAccion;
                        moAccionesProceso = new List<AccionesProceso>();
                        moAccionesProceso.Add(oNew);
                    }

                    Trace.we7Trace.GetInstance.escribir(0, "RegistroEventoM3", gsIdkatios + "-" + oM3Procesos?.IdM3 + " Crear diario");
                    #endregion

                    #region "Segunda Transaccion "
                    // Phase two creates a child diary ("H") under oM3Procesos.IDDiario. For a new
                    // process that is the id phase one just created.
                    loSQL = new GSQL(gsConexion);
                    SqlCommand oCmdEjecutar1 = loSQL.crearTransaccion(ref lError1, ref sError);
                    xResp = crearTransaccionDiario(sIdTrxPPal, oM3Procesos, sAccion, oCmdEjecutar1, "H", oM3Procesos.IDDiario, "", loSQL, getUbiActualFromM3Procesos(oM3Procesos));
                    // Success needs ERROR "0" plus both the Ctivo and IdDiario attributes.
                    // Anything else rolls back phase two and returns this answer as is, while
                    // phase one stays committed.
                    if (xResp.SelectSingleNode("/RESPUESTA/ERROR") != null && xResp.SelectSingleNode("/RESPUESTA/ERROR").InnerText == "0" && xResp.SelectSingleNode("/RESPUESTA/TRANSACCION/@Ctivo") != null && xResp.SelectSingleNode("/RESPUESTA/TRANSACCION/@IdDiario") != null)
                    {
                        oCmdEjecutar1.Transaction.Commit();
                        loSQL.closeConnection();
                        Trace.we7Trace.GetInstance.escribir(0, "RegistroEventoM3", "Salio fase 2");

                        // sIdDiario is the child diary id; the state change, workflow update and
                        // every action are tied to it.
                        string sIdDiario = xResp.SelectSingleNode("/RESPUESTA/TRANSACCION/@IdDiario").Value;

                        #region "Siguiente bloque de transacciones"
                        Trace.we7Trace.GetInstance.escribir(0, "RegistroEventoM3", gsIdkatios + "-" + oM3Procesos?.IdM3 + " ActualizarColumnaDiario OBSOLETO 2");

                        loSQL = new GSQL(gsConexion);
                        // Phase three: the state change, workflow update and all actions share
                        // oCmdEjecutar2, so they commit or roll back together.
                        SqlCommand oCmdEjecutar2 = loSQL.crearTransaccion(ref lError1, ref sError);

                        Trace.we7Trace.GetInstance.escribir(0, "RegistroEventoM3", gsIdkatios + "-" + oM3Procesos?.IdM3 + " cambiarEstado");
                        // Any nonzero result from cambiarEstado counts as failure and is answered
                        // with 1004.
                        int iRespCambiarEstado = oRNProceso.cambiarEstado(oM3Procesos.TMIdProceso, oM3Procesos.IdM3, oM3Procesos.EstadoDes, oM3Procesos.SubEstadoDes, oM3Procesos.EstadoAnt, oM3Procesos.SubEstadoAnt, "Proceso", gsTdocActivo, gsNdocActivo, sIdDiario, false, false, false, "", "", oCmdEjecutar2, "", "", "", int.Parse(iTiempo.ToString()), sUnidad, loSQL);
                        if (iRespCambiarEstado != 0)
                        {
                            Trace.we7Trace.GetInstance.escribir(0, "RegistroEventoM3", gsIdkatios + "-" + oM3Procesos?.IdM3 + " - refCmd: " + refCmd + " ERROR AL CREAR TPROCESO: " + iRespCambiarEstado);
                            xRespuesta.LoadXml("<RESPUESTA><ERROR>1004</ERROR><DESCRIPCION>ERROR AL CREAR PROCESO. Por favor contactarse con su proveedor.</DESCRIPCION></RESPUESTA>");
                            Trace.we7Trace.GetInstance.escribir(0, "RegistroEventoM3", $"Entro: {gsIdkatios}-{oM3Procesos?.IdM3}-ROLLBACK");
                            oCmdEjecutar2.Transaction.Rollback();
                            loSQL.closeConnection();
                            return xRespuesta;
                        }

                        #region "Eventos Before"
                        // Before-events run after the state change and before the workflow update.
                        // Their failures are swallowed inside EventsBefore and do not stop the
                        // registration.
                        EventsBefore(oM3Procesos, xRespGeneracion);
                        #endregion

                        #region "Actualizar Flujo trabajo"
                        Trace.we7Trace.GetInstance.escribir(0, "RegistroEventoM3", gsIdkatios + "-" + oM3Procesos?.IdM3 + " M3AUFlujoTrabajo");
                        // Failure is detected either through lError1 or a nonzero ERROR. The
                        // workflow answer's DESCRIPCION is read into the new 1004 message before
                        // LoadXml replaces the document.
                        xRespuesta = M3AUFlujoTrabajo(oM3Procesos, oCmdEjecutar2, ref lError1, ref sError, sIdDiario, loSQL);
                        if (lError1 != 0 || xRespuesta.SelectSingleNode("/RESPUESTA/ERROR").InnerText != "0")
                        {
                            Trace.we7Trace.GetInstance.escribir(0, "RegistroEventoM3", gsIdkatios + "-" + oM3Procesos?.IdM3 + " - refCmd: " + refCmd + " ERROR EN ACTUALIZAR LA INFORMACION DE FLUJO DE TRABAJO: " + xRespuesta.SelectSingleNode("/RESPUESTA/DESCRIPCION").InnerText);
                            xRespuesta.LoadXml("<RESPUESTA><ERROR>1004</ERROR><DESCRIPCION>ERROR EN ACTUALIZAR LA INFORMACION DE FLUJO DE TRABAJO: " + xRespuesta.SelectSingleNode("/RESPUESTA/DESCRIPCION").InnerText + "</DESCRIPCION></RESPUESTA>");
                            Trace.we7Trace.GetInstance.escribir(0, "RegistroEventoM3", $"Entro: {gsIdkatios}-{oM3Procesos?.IdM3}-ROLLBACK");
                            oCmdEjecutar2.Transaction.Rollback();
                            loSQL.closeConnection();
                            return xRespuesta;
                        }
                        #endregion

                        #region "Fase 3"
                        // dId starts at 1 for each event and is passed by ref to every
                        // ProcesamientoAccionM3 call, so each action continues from the value the
                        // previous one left.
                        double dId = 1;
                        foreach (AccionesProceso item in moAccionesProceso)
                        {
                            Trace.we7Trace.GetInstance.escribir(0, "RegistroEventoM3", gsIdkatios + "-" + oM3Procesos?.IdM3 + " ProcesamientoAccionM3: " + item.Accion);

                            Trace.we7Trace.GetInstance.escribir(0, "RegistroEventoM3", "IDDiaro: " + sIdDiario);
                            Trace.we7Trace.GetInstance.escribir(0, "RegistroEventoM3", "xRespDiario: " + xResp.OuterXml);
                            Trace.we7Trace.GetInstance.escribir(0, "RegistroEventoM3", "sIDTrxProceso: " + sIdTrxPPal);
                            // Each action overwrites xRespuesta. The first failure breaks the
                            // loop, and that failing answer becomes the result.
                            xRespuesta = ProcesamientoAccionM3(item, oM3Procesos, sIdDiario, ref lError1, ref sError, oCmdEjecutar2, loSQL, xResp, sIdTrxPPal, ref dId);
                            Trace.we7Trace.GetInstance.escribir(3, "RegistroEventoM3", "Salió procesamientoaccionm3: " + sError);
                            Trace.we7Trace.GetInstance.escribir(3, "RegistroEventoM3", "Salió procesamientoaccionm3: " + xRespuesta.OuterXml);
                            if (lError1 != 0 || xRespuesta.SelectSingleNode("/RESPUESTA/ERROR").InnerText != "0")
                            {
                                Trace.we7Trace.GetInstance.escribir(0, "RegistroEventoM3", "Salió Error " + item.Accion + " - " + gsIdkatios + "-" + oM3Procesos?.IdM3 + ": " + xRespuesta.OuterXml);
                                break;
                            }
                            else
                            {
                                // URL carry-over: an answer holding a URL node is remembered, and
                                // a later answer without one gets a deep copy of that URL
                                // appended. Example: action A returns a URL and action B returns
                                // none, so B's answer also carries A's URL.
                                if (xRespuesta.DocumentElement.SelectSingleNode("URL") != null)
                                    xResp1 = xRespuesta;
                                else
                                if (xResp1 != null)
                                    xRespuesta.DocumentElement.AppendChild(xRespuesta.ImportNode(xResp1.DocumentElement.SelectSingleNode("URL"), true));
                            }

                            Trace.we7Trace.GetInstance.escribir(0, "RegistroEventoM3", "Salio fase 3");

                        }
                        #endregion

                        // Commit only when the loop ended without error; otherwise the state
                        // change and workflow update are rolled back with the actions.
                        if (lError1 != 0 || xRespuesta.SelectSingleNode("/RESPUESTA/ERROR").InnerText != "0")
                        {
                            oCmdEjecutar2.Transaction.Rollback();

                        }
                        else
                        {
                            oCmdEjecutar2.Transaction.Commit();
                        }
                        #endregion
                    }
                    else
                    {
                        Trace.we7Trace.GetInstance.escribir(0, "RegistroEventoM3", gsIdkatios + "-" + oM3Procesos?.IdM3 + " Error al crear el diario");
                        oCmdEjecutar1.Transaction.Rollback();
                        loSQL.closeConnection();
                        return xResp;
                    }
                    #endregion
                    #endregion

                    #region "Logice, SFTP, servidor, notificaciones, MQ's, xxx"

                    // The connection closed here is the phase-three one. Notification is attempted
                    // only after phase three committed.
                    if (lError1 != 0 || xRespuesta.SelectSingleNode("/RESPUESTA/ERROR").InnerText != "0")
                    {
                        loSQL.closeConnection();
                    }
                    else
                    {
                        Trace.we7Trace.GetInstance.escribir(0, "RegistroEventoM3", gsIdkatios + "-" + oM3Procesos?.IdM3 + " Commit");
                        try
                        {
                            // The mail goes out only when the matrix's Notifica attribute is
                            // exactly "1". A failure is logged and leaves the success answer
                            // unchanged.
                            if (xRespGeneracion.SelectSingleNode("/RESPUESTA/TMatrizProceso/@Notifica") != null && xRespGeneracion.SelectSingleNode("/RESPUESTA/TMatrizProceso/@Notifica").Value == "1")
                            {
                                Trace.we7Trace.GetInstance.escribir(0, "RegistroEventoM3", gsIdkatios + "-" + oM3Procesos?.IdM3 + " enviar_correo_registro_eventoM3");
                                enviar_correo_registro_eventoM3(oM3Procesos, xRespGeneracion);
                            }
                        }
                        catch (Exception ex)
                        {
                            Trace.we7Trace.GetInstance.escribir(0, "RegistroEventoM3", gsIdkatios + "-" + oM3Procesos?.IdM3 + " Fallo enviar_correo_registro_eventoM3: " + ex.Message);
                        }
                        loSQL.closeConnection();
                    }

                    #endregion


                }
                catch (Exception ex)
                {
                    // The line reported comes from the top frame of the exception's stack trace
                    // with file info requested; it is 0 when line information is unavailable.
                    int line1 = new StackTrace(ex, true).GetFrame(0).GetFileLineNumber();
                    Trace.we7Trace.GetInstance.escribir(0, "RegistroEventoM3", "Salió Error: " + gsIdkatios + "-" + oM3Procesos?.IdM3 + "-" + ex.Message);
                    Trace.we7Trace.GetInstance.escribir(0, "RegistroEventoM3", "Linea error: " + line1);
                    xRespuesta.LoadXml("<RESPUESTA><ERROR>9998</ERROR><DESCRIPCION>ERROR NO CONTROLADO CATCH 1 RegistroEventoM3: Linea: " + line1 + " - msg:" + ex.Message + "</DESCRIPCION></RESPUESTA>");
                    // loSQL is declared in the outer try, so the connection of whichever phase
                    // failed is closed here.
                    loSQL.closeConnection();
                }
            }
            catch (Exception ex)
            {
                // Reached when something throws outside the inner try, such as creating the first
                // GSQL, or when the inner catch itself throws. No connection is closed on this
                // path.
                int line1 = new StackTrace(ex, true).GetFrame(0).GetFileLineNumber();
                Trace.we7Trace.GetInstance.escribir(0, "RegistroEventoM3", "Salió Error: " + gsIdkatios + "-" + oM3Procesos?.IdM3 + "-" + ex.Message);
                Trace.we7Trace.GetInstance.escribir(0, "RegistroEventoM3", "Linea error: " + line1);
                xRespuesta.LoadXml("<RESPUESTA><ERROR>9998</ERROR><DESCRIPCION>ERROR NO CONTROLADO CATCH 2 RegistroEventoM3: Linea: " + line1 + " - msg:" + ex.Message + "</DESCRIPCION></RESPUESTA>");
            }

            return xRespuesta;
        }

        #region METODOS PERSONALIZADOS

        /// <summary>
        /// Actualiza el IdSeguimiento de los diarios hijos
        /// </summary>
        /// <param name="oM3Procesos"></param>
        /// <param name="loSQL"></param>
        /// <param name="oCmdEjecutar"></param>
        /// <returns></returns>
        public XmlDocument actualizarDiarioHijos(M3Procesos oM3Procesos, GSQL loSQL, SqlCommand oCmdEjecutar)
        {
            // The answer starts as success "0" and changes to "999" with the message only when an
            // exception is thrown.
            XmlDocument xRespuesta = oError.GetXmlError("0", "");
            long lError1 = 0;
            string sError = "";
            try
            {
                // DIARIOHIJO holds comma-separated diary ids, and each non-empty one gets
                // IdSeguimiento set to the current IDDiario. For example, "101,,205" updates 101
                // and 205 and skips the empty item. Passing false limits each update to the row
                // whose own iddiario matches.
                M3PDinamicas col2 = oM3Procesos.lM3PDinamicas.Find(x => x.Nombre == "DIARIOHIJO");
                if (col2 != null)
                {
                    string[] split = col2.Valor.Split(new Char[] { ',' });
                    foreach (string xAccionHijo in split)
                    {
                        if (xAccionHijo != "")
                        {
                            ActualizarColumnaDiario(xAccionHijo, "IdSeguimiento", oM3Procesos.IDDiario, ref lError1, ref sError, loSQL, oCmdEjecutar, false);
                            Trace.we7Trace.GetInstance.escribir(0, "actualizarDiarioHijos", "Diario actualizado " + xAccionHijo);
                        }

                    }
                }
            }
            catch (Exception ex)
            {
                xRespuesta = oError.GetXmlError("999", ex.Message);
                Trace.we7Trace.GetInstance.escribir(0, "actualizarDiarioHijos", "Salió Error: " + gsIdkatios + "-" + oM3Procesos?.IdM3 + "-" + ex.Message);
            }

            return xRespuesta;
        }

        /// <summary>
        /// Busca en el listado dinamico de M3 el IdDiario papa si aplica
        /// </summary>
        /// <param name="oM3Procesos"></param>
        /// <returns></returns>
        public string GetIdDiarioPapaSiAplica(M3Procesos oM3Procesos)
        {
            // "0" means no parent, which GenerarTRXDiarioPapa maps to diary type "P". Any
            // exception, such as a null dynamic list, also leaves "0".
            string sCod = "0";
            try
            {
                // Only the first dynamic entry named "_IdDiarioRetoma" is used; its value is
                // returned unchanged.
                M3PDinamicas oDinRetoma = oM3Procesos.lM3PDinamicas.Find(x => x.Nombre == "_IdDiarioRetoma");
                if (oDinRetoma != null)
                {
                    sCod = oDinRetoma.Valor;
                }
            }
            catch (Exception ex)
            { }

            return sCod;
        }

        /// <summary>
        /// Procesa los eventos beforeV2
        /// </summary>
        /// <param name="oM3Procesos"></param>
        /// <param name="xMatrizProcesos"></param>
        public void EventsBefore(M3Procesos oM3Procesos, XmlDocument xMatrizProcesos)
        {
            // Any exception is swallowed, so before-event rules can never fail the registration.
            try
            {
                ConvertJson oJson = new ConvertJson();
                // Only a present, non-empty TMPValidaciones JSON is processed. It is converted to
                // XML under the root "Respuesta" before being handed on.
                if (xMatrizProcesos.SelectSingleNode("/RESPUESTA/TMatrizProceso/@TMPValidaciones") != null)
                {
                    string srtJson = xMatrizProcesos.SelectSingleNode("/RESPUESTA/TMatrizProceso/@TMPValidaciones").InnerText;
                    if (srtJson != "")
                    {
                        XmlDocument xmlDocument = oJson.convertJsonToXML(srtJson, "Respuesta");
                        EventosBefore oEvento = new EventosBefore();
                        // oM3Procesos is a by-value parameter here, so an object swapped in
                        // through ref stays local. Changes made to its members are still seen by
                        // the caller.
                        oEvento.ProcesarEventsBefore(ref oM3Procesos, xmlDocument);
                    }
                }
            }
            catch (Exception ex)
            {

            }
        }

        /// <summary>
        /// Asigna los parámetros de tiempo a pasar a los estados
        /// </summary>
        /// <param name="Unidad"></param>
        /// <param name="Tiempo"></param>
        /// <param name="xMatrizProceso"></param>
        public void setInfoTimes(ref string Unidad, ref int Tiempo, XmlDocument xMatrizProceso)
        {
            // Defaults apply unless both TEUnidad and TEProceso exist; if either is missing,
            // neither is taken. Example: TEUnidad="D" and TEProceso="3" give Unidad "D" and Tiempo
            // 3.
            Unidad = "H";
            Tiempo = 600;

            if (xMatrizProceso.SelectSingleNode("/RESPUESTA/TMatrizProceso/@TEUnidad") != null && xMatrizProceso.SelectSingleNode("/RESPUESTA/TMatrizProceso/@TEProceso") != null)
            {
                Unidad = xMatrizProceso.SelectSingleNode("/RESPUESTA/TMatrizProceso/@TEUnidad").Value;
                Tiempo = int.Parse(xMatrizProceso.SelectSingleNode("/RESPUESTA/TMatrizProceso/@TEProceso").Value);
            }
        }

        /// <summary>
        /// Envía corre de notificación de M3
        /// </summary>
        /// <param name="oM3Procesos"></param>
        /// <param name="matriz_proceso"></param>
        public void enviar_correo_registro_eventoM3(M3Procesos oM3Procesos, XmlDocument matriz_proceso)
        {
            try
            {
                XmlDocument xM3 = oM3Procesos.serializar(oM3Procesos);
                WE8Generales.RNDiario oRNDiario = new WE8Generales.RNDiario(gsIdkatios);

                // Paths hang off the pathBase setting:
                // <pathBase>/Docs/<gsIdkatios>/CambioEstado.xsl is the body template and
                // <...>/<IdM3> the files folder. A missing pathBase throws a
                // NullReferenceException, which is swallowed below.
                string path = System.Configuration.ConfigurationManager.AppSettings["pathBase"].ToString() + "/Docs/" + gsIdkatios;
                string paramsEvent = path + "/CambioEstado.xsl";
                string pathArchivos = path + "/" + oM3Procesos.IdM3;


                string email;
                // A dynamic value named "email" wins. Otherwise the person's Email is looked up by
                // TDoc/NDoc, and a missing attribute throws.
                var mailCandidate = oM3Procesos.lM3PDinamicas.Find(x => x.Nombre == "email");

                if (mailCandidate != null)
                {
                    email = mailCandidate.Valor;
                }
                else
                {
                    Personas.Negocio.RNPersona nPers = new Personas.Negocio.RNPersona(gsIdkatios);
                    email = nPers.get_columnas_x_ntdoc(oM3Procesos.TDoc, oM3Procesos.NDoc, "Email").SelectSingleNode("RESPUESTA/Personas/@Email").Value;
                }

                // The serialized request is the XML data for the XSL body. The returned document
                // is not inspected, and any exception is swallowed, so a notification failure
                // never reaches the caller.
                XmlDocument xResp = oRNDiario.AddDiarioNotificacionn_con_xsl_body(oM3Procesos.TDoc, oM3Procesos.NDoc, "6901",
                                                email, false,
                                                "Cambio de Estado",
                                                pathArchivos,
                               xM3,
                               paramsEvent, "MAILM3");
            }
            catch (Exception ex)
            { }
        }

        /// <summary>
        /// Valida el idTRX TPROCESO
        /// </summary>
        /// <param name="oM3Procesos"></param>
        /// <param name="xRespExist"></param>
        /// <param name="sIdTrxPPal"></param>
        public void validaTRX(M3Procesos oM3Procesos, ref XmlDocument xRespExist, ref string sIdTrxPPal)
        {
            try
            {
                // The existence check runs only for a non-empty IdM3. Otherwise sIdTrxPPal stays
                // "" and xRespExist stays null, which later makes the caller query existence
                // itself when needed.
                if (oM3Procesos.IdM3 != "")
                {
                    xRespExist = validarExistenciaProceso(oM3Procesos.IdM3, oM3Procesos.TMIdProceso);
                    if (xRespExist.SelectSingleNode("/RESPUESTA/ERROR") != null || xRespExist.SelectSingleNode("RESPUESTA").InnerText != "0")
                    {
                        // An existing process uses the transaction named RETRANSM. An answer
                        // containing "Error" is cleared to "", so the caller falls back to the
                        // process's own transaction.
                        sIdTrxPPal = GetIdTrxPPalByName("DEFAULT", "RETRANSM");
                        if (sIdTrxPPal.Contains("Error"))
                        {
                            sIdTrxPPal = "";
                        }
                    }
                }
            }
            catch
            {
                // Any exception also clears the id, producing the same fallback as a failed
                // lookup.
                sIdTrxPPal = "";
            }
        }

        /// <summary>
        /// Genera el id TRX DEL DIARIO P||H 
        /// </summary>
        /// <param name="oM3Procesos"></param>
        /// <param name="oLsql"></param>
        /// <param name="oCmdEjecutar"></param>
        /// <param name="sAccion"></param>
        /// <param name="sIdDiarioPapa"></param>
        public bool GenerarTRXDiarioPapa(ref M3Procesos oM3Procesos, GSQL oLsql, SqlCommand oCmdEjecutar, string sAccion, string sIdDiarioPapa)
        {
            
            string sIdTrxPPal = "";
            XmlDocument xResp;
            XmlDocument xRespExist = null;
            bool resp;
            // "0" from GetIdDiarioPapaSiAplica makes a top-level parent diary "P". Any other value
            // is a resumed parent id, and the new diary becomes a child "H" under it.
            string tipoDiario = sIdDiarioPapa == "0" ? "P" : "H";
            long lError1 = 0;
            string sError = "";

            try
            {
                // validaTRX may fill xRespExist, which is reused below instead of querying
                // existence a second time.
                validaTRX(oM3Procesos, ref xRespExist, ref sIdTrxPPal);

                // Fallback: the transaction registered under the process id itself.
                if (sIdTrxPPal == "")
                {
                    sIdTrxPPal = GetIdTrxPPalByName("DEFAULT", oM3Procesos.TMIdProceso);
                }

                // The diary is created in the caller's transaction with the process id passed as
                // its action.
                xResp = crearTransaccionDiario(sIdTrxPPal, oM3Procesos, oM3Procesos.TMIdProceso, oCmdEjecutar, tipoDiario, sIdDiarioPapa, "", oLsql, getUbiActualFromM3Procesos(oM3Procesos));
                if (xResp.SelectSingleNode("/RESPUESTA/ERROR") != null && xResp.SelectSingleNode("/RESPUESTA/ERROR").InnerText == "0" && xResp.SelectSingleNode("/RESPUESTA/TRANSACCION/@Ctivo") != null && xResp.SelectSingleNode("/RESPUESTA/TRANSACCION/@IdDiario") != null)
                {
                    resp = true;
                    // Setting IDDiario on the ref object is how phase two of RegistroEventoM3V2
                    // learns the parent id.
                    oM3Procesos.IDDiario = xResp.SelectSingleNode("/RESPUESTA/TRANSACCION/@IdDiario").Value;

                    if (oM3Procesos.IdM3 == "")
                    {
                        // A new IdM3 is built from the generated Ctivo, e.g. process "ABCD",
                        // location 5, hub 12, Ctivo "345" give "ABC005012345".
                        oM3Procesos.IdM3 = GetIdM3Convert(xResp.SelectSingleNode("/RESPUESTA/TRANSACCION/@Ctivo").Value, oM3Procesos.Ubic1, oM3Procesos.IDHub, oM3Procesos.TMIdProceso);
                    }
                    else
                    {
                        if (xRespExist == null) //si viene por retomar no pasa por la validacion del TPROCESO
                            xRespExist = validarExistenciaProceso(oM3Procesos.IdM3, oM3Procesos.TMIdProceso);

                        // The consecutive is taken from the incoming IdM3 before it may be
                        // replaced just below.
                        string sCtivoOff = GetCtivoConvertFromIdM3(oM3Procesos.IdM3);

                        if (xRespExist.SelectSingleNode("/RESPUESTA/ERROR") != null || xRespExist.SelectSingleNode("RESPUESTA").InnerText != "0")
                        {
                            // For an already existing process, IdM3 becomes the current time as
                            // the 17-digit yyyyMMddHHmmssfff, and that value is what goes into
                            // Observacion.
                            oM3Procesos.IdM3 = DateTime.Now.ToString("yyyyMMddHHmmssfff");
                        }

                        // Reconciliation runs only for a non-empty suffix, and its outcome
                        // replaces resp. An IdM3 of nine characters or fewer yields "" and skips
                        // it.
                        if (sCtivoOff != "")
                        {
                            resp = ActualizarCtivosOffline(sCtivoOff, xResp.SelectSingleNode("/RESPUESTA/TRANSACCION/@Ctivo").Value, oM3Procesos.IDDiario, oM3Procesos.Ubic1.ToString(), oM3Procesos.IDHub.ToString(), xResp.SelectSingleNode("/RESPUESTA/TRANSACCION/@CodCtivo").Value, oCmdEjecutar, oLsql);
                        }
                    }

                    Trace.we7Trace.GetInstance.escribir(0, "RegistroEventoM3", gsIdkatios + "-" + oM3Procesos?.IdM3 + " ActualizarColumnaDiario OBSOLETO 1");
                    // Because aplIdSeguimiento is true, IdM3 is written to Observacion of the new
                    // diary and of every diary whose idseguimiento points to it.
                    ActualizarColumnaDiario(oM3Procesos.IDDiario, "Observacion", oM3Procesos.IdM3, ref lError1, ref sError, oLsql, oCmdEjecutar, true);
                }
                else
                {
                    resp = false;
                    Trace.we7Trace.GetInstance.escribir(0, "GenerarTRXDiarioPapa", "Error crearTransaccionDiario: " + xResp.OuterXml);
                }

            }
            catch (Exception ex)
            {
                int line = new StackTrace(ex, true).GetFrame(0).GetFileLineNumber();
                string msg = "Linea: " + line + " - Mensaje: " + ex.Message;
                Trace.we7Trace.GetInstance.escribir(0, "GenerarTRXDiarioPapa", "Error CATCH: " + msg);
                // Any exception makes the result false, which RegistroEventoM3V2 answers with 1005
                // and a rollback.
                resp = false;
            }

            return resp;
        }

        /// <summary>
        /// Actualiza los datos en Tdiario y Tproceso y Tcambio Commit
        /// </summary>
        /// <param name="sCtivoOff"></param>
        /// <param name="sCtivoLinea"></param>
        /// <param name="sIdDiario"></param>
        /// <param name="sUbicacion"></param>
        /// <param name="sHub"></param>
        /// <param name="sCodCtivo"></param>
        /// <param name="oCmdEjecutar"></param>
        /// <param name="loSQL"></param>
        public bool ActualizarCtivosOffline(string sCtivoOff, string sCtivoLinea, string sIdDiario, string sUbicacion, string sHub, string sCodCtivo, SqlCommand oCmdEjecutar, GSQL loSQL)
        {
            // error carries success: it is true when the diary's Ctivo update worked or when both
            // consecutives are equal.
            bool error;
            long lError1 = 0;
            string sError = "";
            try
            {
                error = ActualizarCtivoDiario(sCtivoOff, sIdDiario, ref lError1, ref sError, oCmdEjecutar, loSQL);

                // Example: offline 120 and online 118 call ActualizarDetalleCtivo("120", "118").
                // Offline 100 and online 118 call it with "117" and "118". Equal values skip it
                // and force true. The detail call's outcome does not change the result.
                if (double.Parse(sCtivoOff) > double.Parse(sCtivoLinea))
                {
                    ActualizarDetalleCtivo(sCtivoOff, sCtivoLinea, sIdDiario, sUbicacion, sHub, sCodCtivo, ref lError1, ref sError, oCmdEjecutar, loSQL);

                }
                else if (double.Parse(sCtivoOff) < double.Parse(sCtivoLinea))
                {
                    ActualizarDetalleCtivo((double.Parse(sCtivoLinea) - 1).ToString(), sCtivoLinea, sIdDiario, sUbicacion, sHub, sCodCtivo, ref lError1, ref sError, oCmdEjecutar, loSQL);
                }
                else
                {
                    error = true;
                }
            }
            catch (Exception ex)
            {
                // A non-numeric consecutive makes double.Parse throw, which returns false.
                error = false;
            }

            return error;
        }

        /// <summary>
        /// Devuelve el IdM3 a usar de acuerdo a la parametrización para el Id externo
        /// </summary>
        /// <param name="sIdM3WithOutFormat"></param>
        /// <param name="sIdUbicacion"></param>
        /// <param name="sIdHub"></param>
        /// <param name="sIdProceso"></param>
        /// <returns></returns>
        public string GetIdM3Convert(string sIdM3WithOutFormat, double sIdUbicacion, double sIdHub, string sIdProceso)
        {
            // Format is the first three characters of the trimmed process id, location and hub
            // each padded to at least three digits, then the raw consecutive. Example: "ABCD", 5,
            // 12, "345" gives "ABC005012345".
            string sIdM3Convert;
            int jump = 3;
            // Process ids shorter than three characters are used whole, so the prefix is shorter
            // than nine characters.
            if (sIdProceso.Trim().Length < 3)
                jump = sIdProceso.Trim().Length;

            sIdM3Convert = sIdProceso.Trim().Substring(0, jump) + sIdUbicacion.ToString("000") + sIdHub.ToString("000") + sIdM3WithOutFormat;

            return sIdM3Convert;
        }

        /// <summary>
        /// Devuelve el ctivo de acuerdo a la parametrización
        /// </summary>
        /// <param name="sIdM3"></param>
        /// <returns></returns>
        public string GetCtivoConvertFromIdM3(string sIdM3)
        {
            // Drops a nine-character prefix, reversing GetIdM3Convert when its prefix is exactly
            // 3+3+3 characters. Example: "ABC005012345" gives "345", and IdM3 of nine or fewer
            // characters gives "".
            string sCtivo = "";

            if (sIdM3.Length > 9)
            {
                sCtivo = sIdM3.Substring(9);
            }
            return sCtivo;
        }

        /// <summary>
        /// Metodo para actualizar el ctivo del diario
        /// </summary>
        /// <param name="sCtivoOff"></param>
        /// <param name="sIdDiario"></param>
        /// <param name="lError"></param>
        /// <param name="sError"></param>
        /// <param name="oCmdEjecutar"></param>
        /// <param name="loSQL"></param>
        /// <returns></returns>
        public bool ActualizarCtivoDiario(string sCtivoOff, string sIdDiario, ref long lError, ref string sError, SqlCommand oCmdEjecutar, GSQL loSQL)
        {
            bool resp;
            try
            {
                // The values are quote-escaped into literals, and the statement runs on the
                // caller's command, so it joins that transaction. The result is true only when
                // lError comes back 0.
                string sSQl = "update Diario set Ctivo='" + EscaparSql(sCtivoOff) + "' where idkatios ='" + EscaparSql(gsIdkatios) + "' and iddiario ='" + EscaparSql(sIdDiario) + "'  ";
                loSQL.SQL_EjecutaSentencia(sSQl, oCmdEjecutar, ref lError, ref sError);
                if (lError == 0)
                {
                    resp = true;
                }
                else
                {
                    resp = false;
                }

            }
            catch (Exception ex)
            {
                resp = false;
            }

            return resp;
        }

        /// <summary>
        /// Metodo para actualizar el valor de una columna del diario 
        /// </summary>
        /// <param name="sIdDiario"></param>
        /// <param name="columnaDiario"></param>
        /// <param name="valorColumna"></param>
        /// <param name="lError"></param>
        /// <param name="sError"></param>
        /// <param name="loSQL"></param>
        /// <param name="oCmdEjecutar"></param>
        /// <returns></returns>
        public bool ActualizarColumnaDiario(string sIdDiario, string columnaDiario, string valorColumna, ref long lError, ref string sError, GSQL loSQL, SqlCommand oCmdEjecutar, bool aplIdSeguimiento = true)
        {
            bool resp;
            try
            {
                string sSQl;
                // The column name is bracket-delimited and the values quote-escaped before being
                // placed in the statement text.
                string sColumna = EscaparColumnaSql(columnaDiario);
                string sValor = EscaparSql(valorColumna);
                string sIdKatios = EscaparSql(gsIdkatios);
                string sDiario = EscaparSql(sIdDiario);
                if (aplIdSeguimiento)
                {
                    // With aplIdSeguimiento true, rows whose idseguimiento equals the id are
                    // updated as well, i.e. the child diaries linked by actualizarDiarioHijos.
                    sSQl = $"update Diario set {sColumna}='{sValor}' where idkatios ='{sIdKatios}' and (iddiario ='{sDiario}' or idseguimiento = '{sDiario}')  ";
                }
                else
                {
                    sSQl = $"update Diario set {sColumna}='{sValor}' where idkatios ='{sIdKatios}' and (iddiario ='{sDiario}')  ";
                }
                // The outcome comes from lError. An exception returns false and leaves lError as
                // the statement set it, or unchanged.
                loSQL.SQL_EjecutaSentencia(sSQl, oCmdEjecutar, ref lError, ref sError);
                if (lError == 0)
                {
                    resp = true;
                }
                else
                {
                    resp = false;
                }

            }
            catch (Exception ex)
            {
                resp = false;
            }

            return resp;
        }

        /// <summary>
        /// Escapa un valor para usarlo dentro de un literal de texto SQL
        /// </summary>
        /// <param name="valor"></param>
        /// <returns></returns>
        private static string EscaparSql(string valor)
        {
            // Doubles every single quote, so O'Brien becomes O''Brien. Null stays null, which
            // concatenation and interpolation render as empty text.
            return valor?.Replace("'", "''");
        }

        /// <summary>
        /// Delimita el nombre de una columna para usarlo en una sentencia SQL
        /// </summary>
        /// <param name="columna"></param>
        /// <returns></returns>
        private static string EscaparColumnaSql(string columna)
        {
            // Wraps the name in brackets and doubles any closing bracket, so Valor]X becomes
            // [Valor]]X]; null gives [].
            return "[" + columna?.Replace("]", "]]") + "]";
        }
        #endregion
        #endregion

    }
}
