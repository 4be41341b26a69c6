/*
 * Runs the actions configured for an M3 process, keeps a table of actions that are still pending,
 * and retries those pending interface actions. ProcesamientoAccionM3 is the entry point: it
 * classifies the action, sends it to a handler, and then saves the process dynamics, the persons
 * and any queued header items. Most handlers share the caller's GSQL connection and SqlCommand.
 * The pending-action methods open and close their own connection when none is passed in. Every
 * method reports through an XmlDocument whose RESPUESTA/ERROR text is "0" on success. Callers
 * check that node before going on to the next step.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Xml;
using M3.Models.Procesamiento;
using M3.Models.Registro;
using M3.Negocio.Integraciones;
using ServGenerales.Models.BPM;
using ServGenerales.Negocio;
using WE8Persistencia;
using System.Data.SqlClient;
using System.Data;
using M3.Negocio.Notificaciones;


namespace M3.Negocio
{
    public partial class RNM3
    {

        /// <summary>
        /// Records the state of one action by calling the stored procedure auM3AccionPendiente. The
        /// tenant id is always sent with the given process and action. If loSQL is null, the method
        /// opens its own connection and command and closes them at the end. If loSQL is given,
        /// oCmdEjecutar must be given as well. Otherwise the method fails at Parameters.Clear, and
        /// the catch returns that failure as error 999.
        /// </summary>
        public XmlDocument auM3AccionPendiente(string idM3, string idProceso, string accion, string estado, GSQL loSQL = null, SqlCommand oCmdEjecutar = null)
        {
            string sError = "";
            long lError = 0;
            XmlDocument xRespuesta = new XmlDocument();
            bool blGSQL = false;

            // blGSQL is true when the caller owns the connection. The method closes only a
            // connection it opened itself.
            if (loSQL != null)
            {
                blGSQL = true;
            }

            if (!blGSQL)
            {
                loSQL = new GSQL(this.gsConexion);
                oCmdEjecutar = loSQL.crearComando(ref lError, ref sError);
            }

            SqlParameter prm = new SqlParameter();

            try
            {
                // A shared command can still hold the parameters of an earlier call. Clearing them
                // keeps the stored procedure from getting duplicate parameter names.
                oCmdEjecutar.Parameters.Clear();
                oCmdEjecutar.CommandType = CommandType.StoredProcedure;
                oCmdEjecutar.CommandText = "auM3AccionPendiente";
                prm = oCmdEjecutar.Parameters.Add("@IDKATIOS", SqlDbType.VarChar); prm.Value = this.gsIdkatios;
                prm = oCmdEjecutar.Parameters.Add("@IDM3", SqlDbType.VarChar); prm.Value = idM3;
                prm = oCmdEjecutar.Parameters.Add("@IDPROCESO", SqlDbType.VarChar); prm.Value = idProceso;
                prm = oCmdEjecutar.Parameters.Add("@ACCION", SqlDbType.VarChar); prm.Value = accion;
                prm = oCmdEjecutar.Parameters.Add("@ESTADO", SqlDbType.VarChar); prm.Value = estado;
                // What the procedure returns is used only for its error status. Both branches
                // below replace xRespuesta, so the caller gets just a RESPUESTA/ERROR document.
                xRespuesta = loSQL.sql_SeleccionRegistrosXMLExplicit(oCmdEjecutar, ref lError, ref sError, false);
                if (lError != 0)
                {
                    xRespuesta = oError.GetXmlError(lError.ToString(), sError);
                }
                else
                {
                    xRespuesta = oError.GetXmlError("0");
                }
            }
            catch (Exception ex)
            {
                Trace.we7Trace.GetInstance.escribir(0, "RNM3.auM3AccionPendiente", "Excepcion: " + ex.Message);
                xRespuesta = oError.GetXmlError("999", ex.Message);
            }

            // A connection supplied by the caller stays open for the caller's later steps.
            if (!blGSQL)
                loSQL.closeConnection();

            return xRespuesta;

        }

        /// <summary>
        /// Turns the result of an action into a stored state. ERROR "0" becomes "OK", and any other
        /// code becomes "PENDIENTE". xRespAccion must contain RESPUESTA/ERROR, or reading InnerText
        /// throws.
        /// </summary>
        private XmlDocument auM3AccionPendiente(M3Procesos oM3Proceso, string accion, XmlDocument xRespAccion, GSQL oSQL = null, SqlCommand oCmdEjecutar = null)
        {
            XmlDocument xRespuesta;
            string estado;

            if (xRespAccion.SelectSingleNode("RESPUESTA/ERROR").InnerText == "0")
                estado = "OK";
            else
                estado = "PENDIENTE";

            xRespuesta = auM3AccionPendiente(oM3Proceso.IdM3, oM3Proceso.TMIdProceso, accion, estado, oSQL, oCmdEjecutar);
            return xRespuesta;
        }

        /// <summary>
        /// Retries the actions that are in state PENDIENTE. An empty idm3, idproceso or accion
        /// means no filter on that column. Each row is run again through procesarAccionesInterfaz,
        /// and its new state is then recorded. Each row overwrites xRespuesta, so the caller sees
        /// only the last row's state update. If no rows match, the caller gets the query result
        /// itself.
        /// </summary>
        public XmlDocument procesarAccionM3Pendiente(string idm3, string idproceso, string accion)
        {
            XmlDocument xRespuesta = oError.GetXmlError("0");

            try
            {
                xRespuesta = getAccionesM3Pendientes(idm3, idproceso, "PENDIENTE", accion);
                // getAccionesM3Pendientes returns either the rows or an error document. Rows come
                // back without an ERROR node, so a missing ERROR node means the query worked.
                if(xRespuesta.SelectSingleNode("RESPUESTA/ERROR") == null)
                {
                    foreach (XmlNode xNAccionPendiente in xRespuesta.SelectNodes("RESPUESTA/M3Accion"))
                    {
                        // The accion parameter has done its job as a filter. From here on, each
                        // row's own action name is used.
                        accion = xNAccionPendiente.Attributes["Accion"].Value;
                        M3Procesos oM3Proceso = get_proceso_object(xNAccionPendiente.Attributes["IdM3"].Value, xNAccionPendiente.Attributes["IdProceso"].Value);
                        // Only actions with the "I-" prefix are handled here. Any other action
                        // sets error 2 for that row, but the loop still goes on to the next rows.
                        if (accion.StartsWith("I-"))
                        {             
                                xRespuesta = procesarAccionesInterfaz(oM3Proceso, accion);
                                // Null connection arguments make each state update open and close
                                // its own connection, one per row.
                                xRespuesta = auM3AccionPendiente(oM3Proceso, accion, xRespuesta, null, null);
                           
                        } else
                            xRespuesta = oError.GetXmlError("2", "Accion " + accion + " incompatible para este proceso.");
                    }
                }
                else
                    return xRespuesta;
            }
            catch (Exception ex)
            {
                Trace.we7Trace.GetInstance.escribir(0, "RNM3.getAccionesM3Pendientes", "Excepcion: " + ex.Message);
                xRespuesta = oError.GetXmlError("999", ex.Message);
            }

            return xRespuesta;
        }

        /// <summary>
        /// Builds a SELECT on M3AccionPendiente. FOR XML PATH('M3Accion') turns each row into an
        /// M3Accion element with the attributes IdM3, IdProceso, Accion and Estado. The tenant
        /// filter is always applied. A filter is skipped only for an exact empty string. A null
        /// value is not equal to "", so it adds a filter against ''. For example, idm3 = null
        /// produces " AND IdM3=''".
        /// </summary>
        public XmlDocument getAccionesM3Pendientes(string idm3,string idproceso,string estado,string accion)
        {
            GSQL loSQL = new GSQL(this.gsConexion);

            long lError = 0;
            string sError = String.Empty;

            XmlDocument xRespuesta;


            try
            {
                // WITH(NOLOCK) reads the table without waiting on locks held by other sessions.
                string sql = "SELECT IdM3 '@IdM3',TMIdProceso '@IdProceso',Accion '@Accion',Estado '@Estado' FROM M3AccionPendiente WITH(NOLOCK) WHERE IDLorrinix='" + this.gsIdkatios + "'";

                if (idm3!="")
                    sql = sql + " AND IdM3='" + (idm3 ?? "").Replace("'", "''") + "'";

                if(idproceso!="")
                    sql = sql + " AND TMIdProceso='" + (idproceso ?? "").Replace("'", "''") + "'";

                if(estado!="")
                sql = sql + " AND Estado='" + (estado ?? "").Replace("'", "''") + "'";

                if(accion!="")
                sql = sql + " AND Accion='" + (accion ?? "").Replace("'", "''") + "'";


                // The TYPE directive makes SQL Server return the FOR XML result as an xml value
                // rather than text.
                sql = sql + " FOR XML PATH('M3Accion'), type";
                xRespuesta = loSQL.sql_SeleccionRegistrosXML(sql, ref lError, ref sError);
                // On a database error, the rows are replaced by an error document. That ERROR node
                // is the signal procesarAccionM3Pendiente checks for.
                if (lError != 0) { xRespuesta = oError.GetXmlError(lError.ToString(), sError); }
                Trace.we7Trace.GetInstance.escribir(0, "RNM3.getAccionesM3Pendientes", "Salio: " + lError);
            }
            catch (Exception ex)
            {
                Trace.we7Trace.GetInstance.escribir(0, "RNM3.getAccionesM3Pendientes", "Excepcion: " + ex.Message);
                xRespuesta = oError.GetXmlError("999", ex.Message);
            }
            // The connection is closed on both the success path and the exception path, because
            // the try block catches everything.
            loSQL.closeConnection();
            return xRespuesta;
        }



        /// <summary>
        /// Main dispatcher for one configured action. It loads the action's dictionary and then
        /// classifies the action. The matching handler runs against the caller's command and
        /// connection, which are never closed here. Handlers may queue headers and items in
        /// oLocalm3_proEncItem and advance dIdEncabezado. If everything succeeds, the method
        /// returns ERROR 0 with IDM3, IDDIARIO and IDDIARIOCIERRE.
        /// </summary>
        public XmlDocument ProcesamientoAccionM3(AccionesProceso oAccionesProceso, M3Procesos oM3Procesos, string sIDDiario, ref long lError, ref string sError, SqlCommand oCmdEjecutar, GSQL loSQL,
                                           XmlDocument xDiario, string idTrx, ref double dIdEncabezado)
        {
            // respuestaNegocio is filled only by the PAGONLINE branch. It is kept so the payment
            // URL can be copied into the final response.
            XmlDocument xRespuesta, respuestaNegocio = new XmlDocument();
            string sAccion = oAccionesProceso.Accion;
            XmlDocument xRespuestaK = new XmlDocument();
            string clasificacion = "";
            bool bcomponente = false;
            // Set only once WaitOne has returned. The catch blocks use it to release the mutex
            // only when this call holds it.
            bool blMutexOpen = false;

            Trace.we7Trace.GetInstance.escribir(0, "ProcesamientoAccionM3", "Entro  - " + oM3Procesos.IdM3);
            // ListaDiccionario is filled by getListaDiccionarioProc. It is then handed to the
            // registration and sale handlers.
            List<ServGenerales.Models.BPM.M3TrxSaldos> ListaDiccionario = new List<ServGenerales.Models.BPM.M3TrxSaldos>();
            // Headers and items queued by the handlers. They are inserted only after the dynamics
            // and persons have been saved.
            List<M3_ProcEncItems> oLocalm3_proEncItem = new List<M3_ProcEncItems>();

            RNBPM oRNBPM = new RNBPM(gsIdkatios);

            try
            {
                //Evaluar que la Acciones contenga lo necesario
                xRespuesta = getListaDiccionarioProc(ref ListaDiccionario, sAccion);

                //no quitar esta sentencia tiene como objetivo leer servicios xml para omitir implementaciones en código.
                gxM3DBCR = oRNBPM.GetXMLDBCR(idTrx);

                // This check runs after GetXMLDBCR, so gxM3DBCR has already been loaded for idTrx
                // even when the dictionary lookup fails.
                if (xRespuesta.SelectSingleNode("/RESPUESTA/ERROR").InnerText != "0") { return xRespuesta; }

                // ValidaAccionProceso sets clasificacion and bcomponente by reference. A
                // classification with no case below goes to procesarOtrasAccionesM3, which
                // receives the classification text itself.
                ValidaAccionProceso(sAccion, ref bcomponente, ref clasificacion);
                Trace.we7Trace.GetInstance.escribir(0, "ProcesamientoAccionM3", "AccionProceso - " + clasificacion + " - " + oM3Procesos.IdM3);

                switch (clasificacion)
                {
                    case "REG":
                        xRespuesta = registroM3(sIDDiario, ref oM3Procesos, sAccion, ref lError, ref sError, oCmdEjecutar, loSQL, ListaDiccionario, ref dIdEncabezado);
                        break;
                    case "PAG":
                        xRespuesta = M3Pago(oM3Procesos, oCmdEjecutar, loSQL, ref oLocalm3_proEncItem, ref dIdEncabezado, sIDDiario);
                        break;
                    case "ENV":
                        xRespuesta = M3_AUListaFormasDeEnvio(oM3Procesos, oCmdEjecutar, loSQL, ref oLocalm3_proEncItem, ref dIdEncabezado, sIDDiario);
                        break;
                    case "REC":
                        xRespuesta = M3_AUListaM3PRecepcion(oM3Procesos, oCmdEjecutar, loSQL, ref oLocalm3_proEncItem, ref dIdEncabezado, sIDDiario);
                        break;
                    case "RTR":
                        xRespuesta = M3_AUListaM3RegistroTrx(oM3Procesos, oCmdEjecutar, loSQL, ref oLocalm3_proEncItem, ref dIdEncabezado, sIDDiario);
                        break;
                    case "PAGODIR":
                        xRespuesta = M3PagoDirecto(oM3Procesos, oAccionesProceso.AdicAccionesProc, oCmdEjecutar, loSQL, ref oLocalm3_proEncItem, ref dIdEncabezado, sIDDiario);
                        break;
                    case "REGDIR":
                        xRespuesta = registroM3Dir(sIDDiario, oM3Procesos, oAccionesProceso.AdicAccionesProc, sAccion, ref lError, ref sError, oCmdEjecutar, loSQL, ListaDiccionario, ref dIdEncabezado);
                        break;
                    case "PROC":
                        // PROC and VEN call procesarVentaM3 with the same arguments.
                        xRespuesta = procesarVentaM3(sIDDiario, ref oM3Procesos, sAccion, ref lError, ref sError, oCmdEjecutar, loSQL, ListaDiccionario, ref oLocalm3_proEncItem, xDiario, ref dIdEncabezado, idTrx, oAccionesProceso.AdicAccionesProc);
                        break;
                    case "CUBIC":
                        xRespuesta = ACCCambioUbic(sIDDiario, ref oM3Procesos, oAccionesProceso.AdicAccionesProc, ref lError, ref sError, oCmdEjecutar, loSQL);
                        break;
                    case "CUBICINV":
                        xRespuesta = ACCCambioUbicXInventario(sIDDiario, ref oM3Procesos, ref lError, ref sError, oCmdEjecutar, loSQL);
                        break;
                    case "CLA":
                        xRespuesta = registroM3OtrasClasif(oM3Procesos, ref lError, ref sError, oCmdEjecutar, loSQL);
                        break;
                    case "PAGONLINE":
                        // Processes without AplPagoEnLinea skip the payment integration and get a
                        // plain OK.
                        if (oM3Procesos.AplPagoEnLinea)
                        {
                            PagoIntegraciones pagoIntegraciones = new PagoIntegraciones(this, gsIdkatios);
                            xRespuesta = pagoIntegraciones.ProcesamientoPago(ref oM3Procesos, ref lError, ref sError, oCmdEjecutar, loSQL);
                            if (xRespuesta.SelectSingleNode("/RESPUESTA/ERROR").InnerText == "0")
                            {
                                // After the integration succeeds, its response is kept and the
                                // payment is recorded with M3Pago. M3Pago's result becomes the
                                // branch result.
                                respuestaNegocio = xRespuesta;
                                xRespuesta = M3Pago(oM3Procesos, oCmdEjecutar, loSQL, ref oLocalm3_proEncItem, ref dIdEncabezado, sIDDiario);
                                Trace.we7Trace.GetInstance.escribir(0, "PAGONLINE", xRespuesta.OuterXml);
                                // For one specific gsIdkatios value, an event is also registered.
                                // Its previous state is set to Activo/Espera and its target
                                // sub-state to NoPagado. The event's response is not checked.
                                if (gsIdkatios == "LANLELIX")
                                {
                                    oM3Procesos.EstadoAnt = "Activo";
                                    oM3Procesos.SubEstadoAnt = "Espera";
                                    oM3Procesos.SubEstadoDes = "NoPagado";
                                    XmlDocument xRespuestaEvento = RegistroEventoM3(oM3Procesos, oCmdEjecutar, false, 0);
                                }
                            }
                            else
                                xRespuesta.LoadXml("<RESPUESTA><ERROR>5</ERROR><DESCRIPCION>Error accion PAGONLINE en ProcesamientoPago: " + xRespuesta.SelectSingleNode("/RESPUESTA/DESCRIPCION").InnerText + "</DESCRIPCION></RESPUESTA>");
                        }
                        else
                        {
                            xRespuesta = new XmlDocument();
                            xRespuesta.LoadXml("<RESPUESTA><ERROR>0</ERROR><DESCRIPCION>OK</DESCRIPCION></RESPUESTA>");
                        }
                        break;
                    case "PER":
                        xRespuesta = actualizarPersonaProceso(oM3Procesos, ref lError, ref sError, loSQL, oCmdEjecutar);
                        break;
                    case "AFP":
                        xRespuesta = realizarAjusteFormaPago(oM3Procesos, ref lError, ref sError, loSQL, oCmdEjecutar);
                        break;
                    case "VALINV":
                        xRespuesta = validarInventarioNegativo(oM3Procesos, ref lError, ref sError, loSQL, oCmdEjecutar);
                        break;
                    case "LAYOUTXML":
                        xRespuesta = generarProcesoLayoutXML(oM3Procesos, "1", ref lError, ref sError, loSQL, oCmdEjecutar);
                        break;
                    case "CSV":
                        xRespuesta = generarCSVdesdeAccion(oM3Procesos, oAccionesProceso.AdicAccionesProc);
                        break;
                    case "CFECHA":
                        // CFECHA reads the CAMBIOFECHA dynamic and has three outcomes. If the
                        // value is non-empty and the journal update succeeds, the result is OK. If
                        // the value is empty, the result is OK and nothing is updated. If the
                        // dynamic is missing, or the update fails for a non-empty value, the
                        // result is 10108.
                        M3PDinamicas oM3PDinamicas = oM3Procesos.lM3PDinamicas.Find(x => x.Nombre == "CAMBIOFECHA");
                        if (oM3PDinamicas != null && oM3PDinamicas.Valor != "" &&
                            ActualizarColumnaDiario(oM3Procesos.IDDiario, "FechaEfectiva", oM3PDinamicas.Valor, ref lError, ref sError, loSQL, oCmdEjecutar))
                        {
                            xRespuesta.LoadXml("<RESPUESTA><ERROR>0</ERROR><DESCRIPCION>OK ACCION CFECHA</DESCRIPCION></RESPUESTA>");
                        }
                        else if (oM3PDinamicas != null && oM3PDinamicas.Valor == "")
                        {
                            xRespuesta.LoadXml("<RESPUESTA><ERROR>0</ERROR><DESCRIPCION>OK ACCION CFECHA -  Dinamica viene vacia</DESCRIPCION></RESPUESTA>");
                        }
                        else
                        {
                            xRespuesta.LoadXml("<RESPUESTA><ERROR>10108</ERROR><DESCRIPCION>ERROR ACCION CFECHA - verificar dinamicas</DESCRIPCION></RESPUESTA>");
                        }
                        break;
                    case "CFECHAHOY":
                        // The journal date is written with "yyyy/MM/dd", and the process date with
                        // "yyyy-MM-dd". In a custom .NET format, '/' is the current culture's date
                        // separator. The process is updated only after the journal update
                        // succeeds, and each failure has its own code.
                        if (ActualizarColumnaDiario(oM3Procesos.IDDiario, "FechaEfectiva", DateTime.Now.ToString("yyyy/MM/dd"), ref lError, ref sError, loSQL, oCmdEjecutar))
                        {
                            if (ActualizarColumnaM3Procesos(oM3Procesos.IdM3, oM3Procesos.TMIdProceso, "Fecha", DateTime.Now.ToString("yyyy-MM-dd"), ref lError, ref sError, loSQL, oCmdEjecutar))
                            {
                                xRespuesta.LoadXml("<RESPUESTA><ERROR>0</ERROR><DESCRIPCION>OK ACCION CFECHAHOY</DESCRIPCION></RESPUESTA>");
                            }
                            else
                            {
                                xRespuesta.LoadXml("<RESPUESTA><ERROR>10109</ERROR><DESCRIPCION>ERROR ACCION CFECHAHOY: " + sError + "</DESCRIPCION></RESPUESTA>");
                            }
                        }
                        else
                        {
                            xRespuesta.LoadXml("<RESPUESTA><ERROR>10108</ERROR><DESCRIPCION>ERROR ACCION CFECHAHOY: " + sError + "</DESCRIPCION></RESPUESTA>");
                        }
                        break;
                    case "CNDOCACTIVO":
                        // Writes the instance value gsNdocActivo into the journal's NDoc column.
                        if (ActualizarColumnaDiario(oM3Procesos.IDDiario, "NDoc", this.gsNdocActivo, ref lError, ref sError, loSQL, oCmdEjecutar))
                        {
                            xRespuesta.LoadXml("<RESPUESTA><ERROR>0</ERROR><DESCRIPCION>OK ACCION CNDOCACTICVO</DESCRIPCION></RESPUESTA>");
                        }
                        else
                        {
                            xRespuesta.LoadXml("<RESPUESTA><ERROR>10108</ERROR><DESCRIPCION>ERROR ACCION CNDOCACTICVO</DESCRIPCION></RESPUESTA>");
                        }
                        break;
                    case "TESTMAIL":
                        RNM3NotificacionesXHub oRNNotif = new RNM3NotificacionesXHub(this.gsIdkatios);
                        xRespuesta = oRNNotif.enviarCorreo(oM3Procesos);
                        break;
                    case "SURT":
                        xRespuesta = M3Surtido(oM3Procesos, oCmdEjecutar, loSQL, sIDDiario);
                        break;
                    case "LGC":
                        xRespuesta = M3Logistica(oM3Procesos, oCmdEjecutar, loSQL);
                        break;
                    case "CROL":
                        xRespuesta = crearRolPersona(oM3Procesos, oAccionesProceso.AdicAccionesProc, ref oLocalm3_proEncItem, ref dIdEncabezado, sIDDiario, oCmdEjecutar, loSQL);
                        break;
                    case "CREATEPROC":
                        xRespuesta = crearProcesoFromDinProd(ref oM3Procesos, oAccionesProceso.AdicAccionesProc, oCmdEjecutar, loSQL);
                        break;
                    case "CREATEPROCDINP":
                        xRespuesta = crearProcesoFromDinProceso(ref oM3Procesos, oAccionesProceso.AdicAccionesProc, oCmdEjecutar, loSQL);
                        break;
                    case "PROCKASOCIADO":
                        xRespuesta = crearProcesoKAsociado(oM3Procesos, oAccionesProceso.AdicAccionesProc, oCmdEjecutar, loSQL);
                        break;
                    case "MARCENCPROCESO":
                        xRespuesta = marcarEncProcesoOrigen(oM3Procesos, oAccionesProceso.AdicAccionesProc, oCmdEjecutar, loSQL);
                        break;
                    case "DEC":
                        xRespuesta = declinarProceso(ref oM3Procesos, oCmdEjecutar, loSQL, ref lError, ref sError);
                        break;
                    case "WHRAPPI":
                        xRespuesta = ejecutarWebHook(ref oM3Procesos, oCmdEjecutar, loSQL, ref lError, ref sError);
                        break;
                    case "WHNOTIFICACION":
                        xRespuesta = enviarNotificacion(ref oM3Procesos, oCmdEjecutar, loSQL, ref lError, ref sError);
                        break;
                    case "WHNOTIFNHUBEX":
                        xRespuesta = leerNotificacion(ref oM3Procesos, oCmdEjecutar, loSQL, ref lError, ref sError);
                        break;
                    case "WHRAPPIPICKUP":
                        xRespuesta = rappiPickUp(ref oM3Procesos, oCmdEjecutar, loSQL, ref lError, ref sError);
                        break;
                    case "IFOODCONFIRM":
                        xRespuesta = confirmIfood(ref oM3Procesos, oCmdEjecutar, loSQL, ref lError, ref sError);
                        break;
                    case "IFOODPICKUP":
                        xRespuesta = ifoodPickup(ref oM3Procesos, oCmdEjecutar, loSQL, ref lError, ref sError);
                        break;
                    case "CANCELORDER":
                        xRespuesta = cancelarOrden(ref oM3Procesos, oCmdEjecutar, loSQL, ref lError, ref sError);
                        break;
                    case "DIDICONFIRM":
                        xRespuesta = confirmDidi(ref oM3Procesos, oCmdEjecutar, loSQL, ref lError, ref sError);
                        break;
                    case "DIDIPICKUP":
                        xRespuesta = pickUpDidi(ref oM3Procesos, oCmdEjecutar, loSQL, ref lError, ref sError);
                        break;
                    case "UBERCONFIRM":
                        xRespuesta = confirmUber(ref oM3Procesos, oCmdEjecutar, loSQL, ref lError, ref sError);
                        break;
                    case "UBERDENY":
                        xRespuesta = uberDeny(ref oM3Procesos, oCmdEjecutar, loSQL, ref lError, ref sError);
                        break;
                    case "UBERCANCEL":
                        xRespuesta = uberCancel(ref oM3Procesos, oCmdEjecutar, loSQL, ref lError, ref sError);
                        break;
                    case "JUSTOCONFIRM":
                        xRespuesta = confirmJusto(ref oM3Procesos, oCmdEjecutar, loSQL, ref lError, ref sError);
                        break;
                    case "JUSTOPICKUP":
                        xRespuesta = pickUpJusto(ref oM3Procesos, oCmdEjecutar, loSQL, ref lError, ref sError);
                        break;
                    case "HEL":
                        xRespuesta = generarHelisa(ref oM3Procesos, oCmdEjecutar, loSQL, ref lError, ref sError);
                        break;
                    case "DEVABO":
                        xRespuesta = devolucionAbono(ref oM3Procesos, oCmdEjecutar, loSQL, ref lError, ref sError);
                        break;
                    case "PROCPAPA":
                        xRespuesta = procesarTrxPapaSiHijosFinalizados(oM3Procesos, oAccionesProceso.AdicAccionesProc, sAccion, oCmdEjecutar, loSQL);
                        break;
                    case "EXECSP":
                        xRespuesta = ejecutarStored(oM3Procesos, oAccionesProceso.AdicAccionesProc, sAccion, oCmdEjecutar, loSQL, ref lError, ref sError);
                        break;
                    case "MARCARRETOMA":
                        xRespuesta = marcarRetomaBtn(oM3Procesos, oCmdEjecutar, loSQL, ref lError, ref sError);
                        break;
                    case "CFORMAPAGO":
                        xRespuesta = actualizarFormaPago(oM3Procesos, oAccionesProceso.AdicAccionesProc, oCmdEjecutar, loSQL);
                        break;
                    case "VEN":
                        Trace.we7Trace.GetInstance.escribir(0, "ProcesamientoAccionM3: ", "VEN - " + sIDDiario);
                        xRespuesta = procesarVentaM3(sIDDiario, ref oM3Procesos, sAccion, ref lError, ref sError, oCmdEjecutar, loSQL, ListaDiccionario, ref oLocalm3_proEncItem, xDiario, ref dIdEncabezado, idTrx, oAccionesProceso.AdicAccionesProc);
                        break;
                    default:
                        xRespuesta = procesarOtrasAccionesM3(oM3Procesos, oAccionesProceso.AdicAccionesProc, clasificacion, oCmdEjecutar, loSQL);
                        break;
                }


                // Any handler error is returned at once. The component step, dynamics, persons and
                // queued items are then all skipped, and the queued items are dropped.
                if (xRespuesta.SelectSingleNode("/RESPUESTA/ERROR").InnerText != "0")
                {
                    Trace.we7Trace.GetInstance.escribir(0, "ProcesamientoAccionM3", "Error distinto de 0: " + clasificacion + " - " + xRespuesta.OuterXml);
                    return xRespuesta;
                }

                //VALIDA SI TRAE COMPONENTE
                if (bcomponente)
                {
                    // The component step is chosen by the action text. The text is trimmed and
                    // upper-cased, and only the part before the first "_" is kept. For example, "
                    // ven_caja" gives "VEN". An unknown prefix still returns ERROR 0 with only a
                    // description, so processing continues.
                    switch (sAccion.Trim().ToUpper().Split('_')[0])
                    {
                        case "PROC":
                            xRespuesta = procesarVentaM3(sIDDiario, ref oM3Procesos, sAccion, ref lError, ref sError, oCmdEjecutar, loSQL, ListaDiccionario, ref oLocalm3_proEncItem, xDiario, ref dIdEncabezado, idTrx, oAccionesProceso.AdicAccionesProc);
                            break;
                        case "VEN":
                            xRespuesta = procesarVentaM3(sIDDiario, ref oM3Procesos, sAccion, ref lError, ref sError, oCmdEjecutar, loSQL, ListaDiccionario, ref oLocalm3_proEncItem, xDiario, ref dIdEncabezado, idTrx, oAccionesProceso.AdicAccionesProc);
                            break;
                        case "REG":
                            xRespuesta = registroM3(sIDDiario, ref oM3Procesos, sAccion, ref lError, ref sError, oCmdEjecutar, loSQL, ListaDiccionario, ref dIdEncabezado);
                            Trace.we7Trace.GetInstance.escribir(0, "ProcesameintoAccionM3: ", "Salio REG");
                            break;
                        default:
                            xRespuesta = new XmlDocument();
                            xRespuesta.LoadXml("<RESPUESTA><ERROR>0</ERROR><DESCRIPCION>ERROR no se encontro accion disponible para: " + sAccion + "</DESCRIPCION></RESPUESTA>");
                            break;
                    }

                }

                //Actualiza las dinamicas
                if (xRespuesta.SelectSingleNode("/RESPUESTA/ERROR") != null && xRespuesta.SelectSingleNode("/RESPUESTA/ERROR").InnerText == "0")
                {
                    Trace.we7Trace.GetInstance.escribir(0, "ProcesameintoAccionM3: ", "M3_AUListDinamicas - " + oM3Procesos.IdM3);
                    xRespuesta = M3_AUListDinamicas(oM3Procesos, oCmdEjecutar, loSQL);
                    if (xRespuesta.SelectSingleNode("/RESPUESTA/ERROR") != null && xRespuesta.SelectSingleNode("/RESPUESTA/ERROR").InnerText == "0")
                    {
                        Trace.we7Trace.GetInstance.escribir(0, "ProcesameintoAccionM3: ", "M3_AUListPerXProceso - " + oM3Procesos.IdM3);
                        xRespuesta = M3_AUListPerXProceso(oM3Procesos, oCmdEjecutar, loSQL);
                    }
                }

                if (xRespuesta.SelectSingleNode("/RESPUESTA/ERROR") != null && xRespuesta.SelectSingleNode("/RESPUESTA/ERROR").InnerText == "0")
                {
                    // Nothing is locked or inserted when no handler queued headers or items.
                    if (oLocalm3_proEncItem.Count > 0)
                    {
                        Trace.we7Trace.GetInstance.escribir(0, "ProcesameintoAccionM3: ", "M3_AddEncItems - " + oM3Procesos.IdM3);
                        try
                        {
                            //SEMAFORO
                            blMutexOpen = mutex.WaitOne();
                            //Insertat los item y la infraestructura necesaria
                            foreach (var oXTrx in oLocalm3_proEncItem)
                            {
                                xRespuesta = M3_AddEncItemsV2(oM3Procesos, oXTrx, oCmdEjecutar, ref lError, ref sError, loSQL);
                                // Stops at the first item whose insert sets lError or returns a
                                // non-zero ERROR. The mutex is released before the early return
                                // with code 10001.
                                if (lError != 0 || xRespuesta.SelectSingleNode("/RESPUESTA/ERROR").InnerText != "0")
                                {
                                    xRespuesta.LoadXml("<RESPUESTA><ERROR>10001</ERROR><DESCRIPCION>" + sError + "</DESCRIPCION></RESPUESTA>");
                                    mutex.ReleaseMutex();
                                    return xRespuesta;
                                }
                            }
                            Trace.we7Trace.GetInstance.escribir(0, "ProcesameintoAccionM3: ", "Mutex abierto: " + blMutexOpen);
                            mutex.ReleaseMutex();
                        }
                        catch (Exception ex)
                        {
                            Trace.we7Trace.GetInstance.escribir(0, "ProcesamientoAccionM3: ", "ERROR - " + ex.Message);
                            xRespuesta = new XmlDocument();
                            xRespuesta.LoadXml("<RESPUESTA><ERROR>9999</ERROR><DESCRIPCION>ERROR NO CONTROLADO ProcesamientoAccionM3: " + ex.Message + "</DESCRIPCION></RESPUESTA>");
                            // The mutex is released here only if WaitOne had succeeded before the
                            // exception.
                            if (blMutexOpen)
                            {
                                Trace.we7Trace.GetInstance.escribir(0, "ProcesamientoAccionM3: ", "Mutex cerrado en catch "+ oM3Procesos.IdM3);
                                mutex.ReleaseMutex();
                            }
                        }
                        Trace.we7Trace.GetInstance.escribir(0, "ProcesameintoAccionM3: ", "M3_AddEncItems Salio - " + oM3Procesos.IdM3);
                    }

                    //SE VALIDA EL ERROR PARA PERMITIR LA EJECUCION DE LAS ACCIONES
                    if (lError == 0)
                    {
                        xRespuesta.LoadXml("<RESPUESTA><ERROR>0</ERROR><DESCRIPCION></DESCRIPCION><IDM3>" + oM3Procesos.IdM3 + "</IDM3><IDDIARIO>" +
                                            oM3Procesos.IDDiario + "</IDDIARIO><IDDIARIOCIERRE>" + sIDDiario + "</IDDIARIOCIERRE></RESPUESTA>");

                        // For online payments, the URL node from the integration response is
                        // copied into the result. ImportNode is needed because the node belongs to
                        // another document. If the flag is set but PAGONLINE did not run,
                        // respuestaNegocio has no root and this step is skipped. If PAGONLINE ran
                        // but sent no URL, error 10002 replaces the success.
                        if (oM3Procesos.AplPagoEnLinea && respuestaNegocio.DocumentElement != null)
                        {
                            if (respuestaNegocio.DocumentElement.SelectSingleNode("URL") != null)
                            {
                                xRespuesta.DocumentElement.AppendChild(xRespuesta.ImportNode(respuestaNegocio.DocumentElement.SelectSingleNode("URL"), true));
                            }
                            else
                            {
                                xRespuesta = new XmlDocument();
                                xRespuesta.LoadXml("<RESPUESTA><ERROR>10002</ERROR><DESCRIPCION>No se encontro parametro URL para el pago online</DESCRIPCION></RESPUESTA>");
                            }
                        }
                        Trace.we7Trace.GetInstance.escribir(0, "ProcesameintoAccionM3: ", "Salio");
                        return xRespuesta;
                    }
                }
            }
            catch (Exception exGeneral)
            {
                // Any exception not caught inside a handler is returned as 9999 with its message.
                // The mutex is released only if this call still holds it.
                Trace.we7Trace.GetInstance.escribir(0, "ProcesamientoAccionM3: ", "ERROR - " + exGeneral.Message);
                xRespuesta = new XmlDocument();
                xRespuesta.LoadXml("<RESPUESTA><ERROR>9999</ERROR><DESCRIPCION>ERROR NO CONTROLADO ProcesamientoAccionM3: " + exGeneral.Message + "</DESCRIPCION></RESPUESTA>");
                if (blMutexOpen)
                {
                    Trace.we7Trace.GetInstance.escribir(0, "ProcesamientoAccionM3: ", "Mutex cerrado en catch " + oM3Procesos.IdM3);
                    mutex.ReleaseMutex();
                }
            }
            return xRespuesta;
        }

        /// <summary>
        /// Action AFP: makes the payments add up to the net value of the process. The last payment
        /// takes the difference; an excess paid is kept on it as change (ValCambio).
        /// </summary>
        private XmlDocument realizarAjusteFormaPago(M3Procesos oM3Procesos, ref long lError, ref string sError, GSQL loSQL, SqlCommand oCmdEjecutar)
        {
            // Works only on the in-memory payment list. loSQL and oCmdEjecutar are not used here.
            if (oM3Procesos.lM3PEncFP.Count == 0)
                return oError.GetXmlError("0", "OK AFP - sin formas de pago");
            double dPagado = 0;
            foreach (M3PEncFP oPago in oM3Procesos.lM3PEncFP)
                dPagado += double.Parse(oPago.Valor, System.Globalization.CultureInfo.InvariantCulture);
            // Rounding to two decimals removes floating-point residue from the sum. Example:
            // payments 60 and 50 against a net value of 100 give 10.
            double dDiferencia = Math.Round(dPagado - oM3Procesos.ValorNeto, 2);
            M3PEncFP oUltimo = oM3Procesos.lM3PEncFP[oM3Procesos.lM3PEncFP.Count - 1];
            // Traced with the example above: the last payment of 50 becomes 40. If the last
            // payment were 5, the result would be -5, and error 10110 would be returned with the
            // list left unchanged.
            double dUltimo = double.Parse(oUltimo.Valor, System.Globalization.CultureInfo.InvariantCulture) - dDiferencia;
            if (dUltimo < 0)
            {
                lError = 10110;
                sError = "ERROR ACCION AFP: la diferencia " + dDiferencia + " es mayor que la ultima forma de pago";
                return oError.GetXmlError(lError.ToString(), sError);
            }
            // Written back with the invariant culture so it is read the same way it was parsed,
            // with '.' as the decimal mark.
            oUltimo.Valor = dUltimo.ToString(System.Globalization.CultureInfo.InvariantCulture);
            // Only an excess becomes change. A shortfall, such as 60 + 30 against 100, raises the
            // last payment to 40 and leaves ValCambio unchanged.
            if (dDiferencia > 0)
                oUltimo.ValCambio += dDiferencia;
            return oError.GetXmlError("0", "OK AFP " + dDiferencia);
        }

        /// <summary>
        /// Action LAYOUTXML: writes the process as XML (layout version sVersion) beside the
        /// journal's files, in PathArchivosXIdDiario\IDKATIOS\IdDiario\.
        /// </summary>
        private XmlDocument generarProcesoLayoutXML(M3Procesos oM3Procesos, string sVersion, ref long lError, ref string sError, GSQL loSQL, SqlCommand oCmdEjecutar)
        {
            try
            {
                // Creates the folder when it is missing. A missing PathArchivosXIdDiario setting
                // makes Path.Combine throw, and that ends up as error 10111.
                string sCarpeta = carpetaArchivosDiario(oM3Procesos);
                // serializar takes the process as its argument. The layout version is then stamped
                // on the root element.
                XmlDocument xProceso = oM3Procesos.serializar(oM3Procesos);
                xProceso.DocumentElement.SetAttribute("Layout", sVersion);
                // From the dispatcher, sVersion is always "1", so the file is Layout1_<IdM3>.xml.
                // Save replaces any earlier file with that name.
                string sArchivo = System.IO.Path.Combine(sCarpeta, "Layout" + sVersion + "_" + oM3Procesos.IdM3 + ".xml");
                xProceso.Save(sArchivo);
                // The success description carries the full path of the written file.
                return oError.GetXmlError("0", sArchivo);
            }
            catch (Exception ex)
            {
                lError = 10111;
                sError = "ERROR ACCION LAYOUTXML: " + ex.Message;
                return oError.GetXmlError(lError.ToString(), sError);
            }
        }

        /// <summary>
        /// Action CSV: writes the items of the process as CSV (IdProducto, Lote, Nombre and one
        /// column per detail concept of the first item) beside the journal's files. The setting
        /// ARCHIVO names the file; without it the file is the IdM3.
        /// </summary>
        private XmlDocument generarCSVdesdeAccion(M3Procesos oM3Procesos, List<AdicAccionesProc> oAdicionales)
        {
            try
            {
                // The ARCHIVO setting names the file without the extension. ".csv" is always
                // appended.
                AdicAccionesProc oArchivo = oAdicionales.Find(x => x.Atributo == "ARCHIVO");
                string sArchivo = System.IO.Path.Combine(carpetaArchivosDiario(oM3Procesos), (oArchivo != null ? oArchivo.Valor : oM3Procesos.IdM3) + ".csv");
                var lConceptos = new List<string>();
                // The columns come only from the first item's concepts. Concepts found only on
                // later items are left out. If there are no items, the file holds just the header
                // row.
                if (oM3Procesos.M3ENC.Count > 0)
                    oM3Procesos.M3ENC[0].DetalleItems.ForEach(x => lConceptos.Add(x.NombreConcepto));

                var sbCSV = new System.Text.StringBuilder();
                sbCSV.AppendLine(string.Join(",", new[] { "IdProducto", "Lote", "Nombre" }.Concat(lConceptos).Select(campoCSV)));
                foreach (M3PEncItems oItem in oM3Procesos.M3ENC)
                {
                    var lValores = new List<string> { oItem.IdProducto, oItem.Lote, oItem.Nombre };
                    foreach (string sConcepto in lConceptos)
                        lValores.Add(oItem.DetalleItems.Find(x => x.NombreConcepto == sConcepto)?.Valor);
                    sbCSV.AppendLine(string.Join(",", lValores.Select(campoCSV)));
                }
                // Encoding.UTF8 makes WriteAllText write a byte-order mark before the text. An
                // existing file is overwritten.
                System.IO.File.WriteAllText(sArchivo, sbCSV.ToString(), System.Text.Encoding.UTF8);
                return oError.GetXmlError("0", sArchivo);
            }
            catch (Exception ex)
            {
                return oError.GetXmlError("10112", "ERROR ACCION CSV: " + ex.Message);
            }
        }

        /// <summary>
        /// Null becomes an empty cell. A value containing a comma, a quote, CR or LF is wrapped in
        /// quotes, and its quotes are doubled. For example, a"b,c becomes "a""b,c". Any other value
        /// is written unchanged.
        /// </summary>
        private static string campoCSV(string sValor)
        {
            sValor = sValor ?? "";
            return sValor.IndexOfAny(new[] { ',', '"', '\n', '\r' }) >= 0 ? "\"" + sValor.Replace("\"", "\"\"") + "\"" : sValor;
        }

        /// <summary>Folder of the journal's files: PathArchivosXIdDiario\IDKATIOS\IdDiario, created when missing.</summary>
        private string carpetaArchivosDiario(M3Procesos oM3Procesos)
        {
            // The tenant id is upper-cased, so its folder name is the same whatever the letter
            // case of gsIdkatios.
            string sCarpeta = System.IO.Path.Combine(System.Configuration.ConfigurationManager.AppSettings["PathArchivosXIdDiario"], gsIdkatios.ToUpper(), oM3Procesos.IDDiario);
            // CreateDirectory also creates missing parent folders and does nothing when the folder
            // already exists.
            System.IO.Directory.CreateDirectory(sCarpeta);
            return sCarpeta;
        }
    }
}
