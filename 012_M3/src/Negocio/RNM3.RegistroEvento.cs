/*
 * Registers a state change for an M3 process inside a database transaction and reports the outcome
 * as an XML RESPUESTA document whose ERROR node is "0" on success.
 * getPlantillaCambioDeEstadoExterno loads an import template and hands it back only when its
 * processing configuration declares a JSON file type. RegistroEventoM3 looks up the process matrix
 * for the requested transition. It then either creates a parent journal (creation) or updates the
 * net value (existing journal), writes a journal transaction and changes the state. After that it
 * runs the workflow update, the child-journal update and each configured action, and finally
 * commits or rolls back. A command passed in by the caller is used as the shared transaction, and
 * most exit paths then leave its commit, rollback and closing to that caller. A failed state
 * change on first-time creation raises the consecutive counter and retries once by calling the
 * method again on a copy of the input.
 */
using System;
using System.Collections.Generic;
using System.Web;
using System.Xml;
using System.Data.SqlClient;
using System.IO;
using System.Security.Cryptography;
using Trace;
using WE8Persistencia;
using WE8Generales;
using IntegracionLantelio;
using ServGenerales;
using ServGenerales.Negocio;
using Newtonsoft.Json.Linq;
using System.Diagnostics;
using System.Configuration;
using ServGenerales.Models.BPM;
using Newtonsoft.Json;
using M3.Models.Registro;
using System.Collections.Concurrent;

namespace M3.Negocio
{
    public partial class RNM3
    {
        /// <summary>
        /// Returns the template itself only when it has no ERROR node, has both CONFIG and
        /// PLANTILLA under CODREP/INFO/PROCESAMIENTO, and its TipoArchivo is JSON. Otherwise it
        /// returns an error document from oError with code "1", "5" or "9999".
        /// </summary>
        public XmlDocument getPlantillaCambioDeEstadoExterno(string idRep)
        {
            XmlDocument plantilla;
            ImportarEngine.ImpEngine Ingine = new ImportarEngine.ImpEngine(gsIdkatios, false);
            try
            {
                plantilla = Ingine.getPlantillaProcesaArchivo(idRep);
                // Any of the three conditions failing (ERROR present, CONFIG missing or PLANTILLA
                // missing) lands in the code "5" branch below.
                if (plantilla.DocumentElement.SelectSingleNode("ERROR") == null && plantilla.DocumentElement.SelectSingleNode("CODREP/INFO/PROCESAMIENTO/CONFIG") != null && plantilla.DocumentElement.SelectSingleNode("CODREP/INFO/PROCESAMIENTO/PLANTILLA") != null)
                {
                    // Processing information is added before the file-type check, so a template
                    // returned as JSON already carries it.
                    Ingine.AdicionaInformacionProcesamiento(ref plantilla, "", "", "", "", "");
                    // ToUpper makes the comparison ignore case, so "json" also passes. A missing
                    // TipoArchivo node falls to the code "1" branch.
                    if (plantilla.DocumentElement.SelectSingleNode("CODREP/INFO/PROCESAMIENTO/CONFIG/TipoArchivo") != null && plantilla.DocumentElement.SelectSingleNode("CODREP/INFO/PROCESAMIENTO/CONFIG/TipoArchivo").InnerText.ToUpper() == "JSON")
                    {
                        return plantilla;
                    }
                    else
                    {
                        we7Trace.GetInstance.escribir(TipoTraza.AtencionMuestra, "ImpEngine - GetXmlImport", "Sale con error: Plantilla " + idRep + " incompatible");
                        return oError.GetXmlError("1", "Plantilla " + idRep + " incompatible");
                    }
                }
                else
                {
                    we7Trace.GetInstance.escribir(TipoTraza.AtencionMuestra, "ImpEngine - GetXmlImport", "Sale con error: No se encuentra en plantilla configuracion de <TipoArchivo>");
                    return oError.GetXmlError("5", "No se encuentra en plantilla configuracion de <TipoArchivo>");
                }
            }
            catch (Exception ex)
            {
                // Any exception from the engine or the XPath reads is logged and turned into a
                // "9999" error document instead of propagating.
                we7Trace.GetInstance.escribir(TipoTraza.AtencionMuestra, "RNM3.getPlantillaCambioDeEstadoExterno", "Exception:" + ex.Message);
                return oError.GetXmlError("9999", ex.Message);
            }
        }
        /// <summary>
        /// A null oCmdEjecutarRef makes the method open and own its transaction. reIntento is 0 on
        /// a normal call and 1 on the single retry. offline suppresses guardarJsonProceso. An empty
        /// sConexion selects the default connection for RNBPM and RNProcesos.
        /// </summary>
        public XmlDocument RegistroEventoM3(M3.Models.Registro.M3Procesos oM3Procesos, SqlCommand oCmdEjecutarRef, bool offline = false, int reIntento = 0, string sConexion = "")
        {
            XmlDocument oXmlRta = new XmlDocument();
            XmlDocument oXmlRRta;
            XmlDocument oXmlRtaDiario;
            XmlDocument oXmlRtaExistencia;
            XmlDocument oXmlRtaPapi = null;
            string sTipoAcc;
            string sOriginario = "";
            string sNmatricula, idDiarioActual;
            RNBPM oTproceso;

            // The empty-string test plus object.Equals(null, …) treats both "" and null as "no
            // explicit connection".
            if (sConexion == "" || object.Equals(null, sConexion))
            {
                oTproceso = new RNBPM(gsIdkatios);
            }
            else
            {
                oTproceso = new RNBPM(gsIdkatios, sConexion);
            }

            bool esCreacion = false;
            bool bDiarioPapaGenerado;

            bool refCmd = false;
            string sTime = "";
            int iTime = 0;
            int iRta = 0;
            List<AccionesProceso> oListAcc = new List<AccionesProceso>();
            // sPapi defaults to "0" and is replaced by GetIdDiarioPapaSiAplica before either
            // journal branch consumes it.
            string sPapi = "0";
            string sPathRetransm = "";
            JObject joCtivo = new JObject();
            M3.Models.Registro.M3Procesos objeto = new M3.Models.Registro.M3Procesos();
            // Shared error code written by reference through crearTransaccion,
            // actualizarValorNetoDiario, M3AUFlujoTrabajo and each action; any nonzero value makes
            // the event roll back.
            long lngCodErrorUpd = 0;
            try
            {
                // A TicketVenta event whose IdM3 is already being processed offline is refused
                // with code 1009 before any transaction is opened.
                if(oM3Procesos != null && !oM3Procesos.IdM3.Equals("") && oM3Procesos.TMIdProceso.Equals("TicketVenta") && seEncuentraProcesandoOffline(oM3Procesos.IdM3))
                {
                    we7Trace.GetInstance.escribir(Trace.TipoTraza.AtencionMuestra, "RegistroEventoM3", gsIdkatios + "-" + oM3Procesos.IdM3 + " Transaccion se encuentra procesandose en offline");
                    oXmlRta.LoadXml("<RESPUESTA><ERROR>1009</ERROR><DESCRIPCION>Transaccion procesandose en offline</DESCRIPCION></RESPUESTA>");
                    return oXmlRta;
                }
                WE8Generales.RNProcesos pr;
                we7Trace.GetInstance.escribir(Trace.TipoTraza.AtencionMuestra, "RegistroEventoM3", "Entro: " + gsIdkatios + "-" + oM3Procesos?.IdM3);
                // The copy is taken only on the first call and is what the retry passes back in,
                // so the retry starts from the input as received rather than from an object that
                // RetomarDesdeBD or GenerarTRXDiarioPapa may have replaced.
                if (reIntento == 0)
                {
                    objeto = oM3Procesos.Clone();
                }
                GSQL persistencia = new GSQL(gsConexion);
                SqlCommand cmdEjecutar;
                // refCmd records ownership: true means the caller's transaction, so most failure
                // paths below skip rollback and closing.
                if (oCmdEjecutarRef != null)
                {
                    cmdEjecutar = oCmdEjecutarRef;
                    refCmd = true;
                }
                else
                {
                    cmdEjecutar = persistencia.crearTransaccion(ref lngCodErrorUpd, ref sOriginario);
                    refCmd = false;
                }

                try
                {
                    if (sConexion == "" || object.Equals(null, sConexion))
                    {
                        pr = new WE8Generales.RNProcesos(gsIdkatios, gsTdocActivo, gsNdocActivo, "");
                    }
                    else
                    {
                        pr = new WE8Generales.RNProcesos(gsIdkatios, gsTdocActivo, gsNdocActivo, sConexion);
                    }
                    // Creation is decided from an empty IDDiario before RetomarDesdeBD can replace
                    // the object.
                    if (oM3Procesos.IDDiario == "")
                    {
                        esCreacion = true;
                        we7Trace.GetInstance.escribir(Trace.TipoTraza.AtencionMuestra, "RegistroEventoM3", gsIdkatios + "-" + oM3Procesos?.IdM3 + " es creacion");
                    }

                    // When AplDesdeServer is set, the in-memory object is replaced by the stored
                    // version, and every later step uses that version.
                    if (oM3Procesos.AplDesdeServer)
                    {
                        oM3Procesos = RetomarDesdeBD(oM3Procesos);
                        we7Trace.GetInstance.escribir(Trace.TipoTraza.AtencionMuestra, "RegistroEventoM3", gsIdkatios + "-" + oM3Procesos?.IdM3 + " Trajo desde BD");
                    }

                    // The matrix is keyed by process id plus previous and destination state and
                    // substate. Both the TRX and Accion attributes must be present to continue.
                    oXmlRRta = pr.getTMatrizProc(oM3Procesos.TMIdProceso, oM3Procesos.EstadoAnt, oM3Procesos.SubEstadoAnt, oM3Procesos.EstadoDes, oM3Procesos.SubEstadoDes);
                    if (oXmlRRta.SelectSingleNode("/RESPUESTA/TMatrizProceso/@TRX") != null && oXmlRRta.SelectSingleNode("/RESPUESTA/TMatrizProceso/@Accion") != null)
                    {
                        // sTime and iTime are filled from the matrix response here and are only
                        // consumed later by cambiarEstado.
                        setInfoTimes(ref sTime, ref iTime, oXmlRRta);
                        sTipoAcc = oXmlRRta.SelectSingleNode("/RESPUESTA/TMatrizProceso/@Accion").Value;
                        sNmatricula = oXmlRRta.SelectSingleNode("/RESPUESTA/TMatrizProceso/@TRX").Value;
                        we7Trace.GetInstance.escribir(Trace.TipoTraza.AtencionMuestra, "RegistroEventoM3", gsIdkatios + "-" + oM3Procesos?.IdM3 + " Trajo MATRIZ DE PROCESO ok");
                    }
                    else
                    {
                        we7Trace.GetInstance.escribir(Trace.TipoTraza.AtencionMuestra, "RegistroEventoM3", gsIdkatios + "-" + oM3Procesos?.IdM3 + " ERROR AL TRAER INFO DE MATRIZ DE PROCESO");
                        oXmlRta.LoadXml("<RESPUESTA><ERROR>1002</ERROR><DESCRIPCION>ERROR AL TRAER INFO DE MATRIZ DE PROCESO. Por favor contactarse con su proveedor.</DESCRIPCION></RESPUESTA>");
                        // On a matrix failure with an owned transaction, the connection is closed
                        // before returning 1002.
                        if (!refCmd)
                        {
                            we7Trace.GetInstance.escribir(Trace.TipoTraza.AtencionMuestra, "RegistroEventoM3", "Error: " + gsIdkatios + "-" + oM3Procesos?.IdM3 + "-ERROR AL TRAER INFO DE MATRIZ DE PROCESO");
                            persistencia.closeConnection();
                        }
                        return oXmlRta;
                    }

                    // This check runs after the matrix lookup, so a null command from
                    // crearTransaccion is reported as 1003 only once the matrix has been read.
                    if (cmdEjecutar == null)
                    {
                        we7Trace.GetInstance.escribir(Trace.TipoTraza.AtencionMuestra, "RegistroEventoM3", gsIdkatios + "-" + oM3Procesos?.IdM3 + " ERROR AL CREAR COMANDO DE TRANSACCIONALIDAD");
                        oXmlRta.LoadXml("<RESPUESTA><ERROR>1003</ERROR><DESCRIPCION>ERROR AL CREAR COMANDO DE TRANSACCIONALIDAD.</DESCRIPCION></RESPUESTA>");
                        persistencia.closeConnection();
                        return oXmlRta;
                    }

                    sPapi = GetIdDiarioPapaSiAplica(oM3Procesos);
                    //OFFLINE
                    if (esCreacion)
                    {
                        // Continuing requires no ERROR node and a RESPUESTA text of exactly "0".
                        // Any other result treats the event as a retransmission of an already
                        // registered process.
                        oXmlRtaExistencia = validarExistenciaProceso(oM3Procesos.IdM3, oM3Procesos.TMIdProceso);
                        if (oXmlRtaExistencia.SelectSingleNode("/RESPUESTA/ERROR") != null || oXmlRtaExistencia.SelectSingleNode("RESPUESTA").InnerText != "0")
                        {
                            // The copy is written only when the PathArchivosXIdDiario setting
                            // exists. It goes to
                            // <setting>/<gsIdkatios>/Retransmision/<IdM3>-<yyyyMMddHHmmssfff>.xml,
                            // and the folder is created on first use.
                            if (System.Configuration.ConfigurationManager.AppSettings["PathArchivosXIdDiario"] != null)
                            {
                                sPathRetransm = System.Configuration.ConfigurationManager.AppSettings["PathArchivosXIdDiario"].ToString() + "/" + gsIdkatios + "/Retransmision/";
                                if (!Directory.Exists(sPathRetransm))
                                {
                                    Directory.CreateDirectory(sPathRetransm);
                                }
                                string sBaseRetransm = Path.GetFullPath(sPathRetransm);
                                string sArchivoRetransm = Path.GetFullPath(sPathRetransm + oM3Procesos.IdM3 + "-" + DateTime.Now.ToString("yyyyMMddHHmmssfff") + ".xml");
                                // Both paths are resolved with GetFullPath, and the file is
                                // written only if the file path begins with the folder path. An
                                // IdM3 whose segments lead outside the folder is logged instead of
                                // written.
                                if (sArchivoRetransm.StartsWith(sBaseRetransm, StringComparison.OrdinalIgnoreCase))
                                {
                                    File.WriteAllText(sArchivoRetransm, oM3Procesos.serializar(oM3Procesos).OuterXml);
                                }
                                else
                                {
                                    we7Trace.GetInstance.escribir(Trace.TipoTraza.AtencionMuestra, "RegistroEventoM3", gsIdkatios + "-" + oM3Procesos?.IdM3 + " Nombre de archivo de retransmision invalido");
                                }
                            }
                            we7Trace.GetInstance.escribir(Trace.TipoTraza.AtencionMuestra, "RegistroEventoM3", gsIdkatios + "-" + oM3Procesos?.IdM3 + " RETRANSMISION");
                            // A retransmission is reported with ERROR 0, so callers see success
                            // while nothing is registered again.
                            oXmlRta.LoadXml("<RESPUESTA><ERROR>0</ERROR><DESCRIPCION>RETRANSMISION</DESCRIPCION></RESPUESTA>");
                            if (!refCmd)
                            {
                                we7Trace.GetInstance.escribir(Trace.TipoTraza.AtencionMuestra, "RegistroEventoM3", "Entro: " + gsIdkatios + "-" + oM3Procesos?.IdM3 + "-RETRASMISION");
                                cmdEjecutar.Transaction.Rollback();
                                persistencia.closeConnection();
                            }
                            return oXmlRta;
                        }
                        // GenerarTRXDiarioPapa receives the event by ref and may replace it. A
                        // false result returns 1005.
                        bDiarioPapaGenerado = GenerarTRXDiarioPapa(ref oM3Procesos, persistencia, cmdEjecutar, sTipoAcc, sPapi);
                        if (!bDiarioPapaGenerado)
                        {
                            we7Trace.GetInstance.escribir(Trace.TipoTraza.AtencionMuestra, "RegistroEventoM3", gsIdkatios + "-" + oM3Procesos?.IdM3 + " ERROR AL GENERAR DIARIO DE TRANSACCION PADRE");
                            oXmlRta.LoadXml("<RESPUESTA><ERROR>1005</ERROR><DESCRIPCION>ERROR AL GENERAR DIARIO DE TRANSACCION PADRE. Por favor contactarse con su proveedor.</DESCRIPCION></RESPUESTA>");
                            if (!refCmd)
                            {
                                we7Trace.GetInstance.escribir(Trace.TipoTraza.AtencionMuestra, "RegistroEventoM3", "Entro: " + gsIdkatios + "-" + oM3Procesos?.IdM3 + "-ROLLBACK");
                                persistencia.closeConnection();
                            }
                            return oXmlRta;
                        }
                    }
                    else
                    {
                        // For an existing journal the net value is updated instead. Its error code
                        // goes into lngCodErrorUpd and is only acted on by the later checks.
                        actualizarValorNetoDiario(oM3Procesos, sPapi, ref lngCodErrorUpd, ref sOriginario, persistencia, cmdEjecutar);
                    }

                    // Offline calls skip saving the process JSON. The retry always passes offline
                    // as false.
                    if(!offline)guardarJsonProceso(oM3Procesos, false);

                    we7Trace.GetInstance.escribir(Trace.TipoTraza.AtencionMuestra, "RegistroEventoM3", gsIdkatios + "-" + oM3Procesos?.IdM3 + " Traer acccionesM3");

                    // Actions configured for the same transition key as the matrix lookup. If none
                    // are found, the matrix's own Accion becomes a single-item list.
                    oListAcc = oTproceso.getAccionesByProceso(oM3Procesos.TMIdProceso, oM3Procesos.EstadoAnt, oM3Procesos.SubEstadoAnt, oM3Procesos.EstadoDes, oM3Procesos.SubEstadoDes).AccionesProceso;
                    if (oListAcc == null || oListAcc.Count == 0)
                    {
                        AccionesProceso oAccionProceso = new AccionesProceso();
                        oAccionProceso.Accion = sTipoAcc;
                        oListAcc = new List<AccionesProceso>();
                        oListAcc.Add(oAccionProceso);
                    }
                    we7Trace.GetInstance.escribir(Trace.TipoTraza.AtencionMuestra, "RegistroEventoM3", gsIdkatios + "-" + oM3Procesos?.IdM3 + " Crear diario");
                    // The journal transaction uses the matrix TRX and action. Success needs ERROR
                    // "0" and both the Ctivo and IdDiario attributes on TRANSACCION.
                    oXmlRtaDiario = crearTransaccionDiario(sNmatricula, oM3Procesos, sTipoAcc, cmdEjecutar, "H", oM3Procesos.IDDiario, "", persistencia, getUbiActualFromM3Procesos(oM3Procesos));
                    if (oXmlRtaDiario.SelectSingleNode("/RESPUESTA/ERROR") != null && oXmlRtaDiario.SelectSingleNode("/RESPUESTA/ERROR").InnerText == "0" && oXmlRtaDiario.SelectSingleNode("/RESPUESTA/TRANSACCION/@Ctivo") != null && oXmlRtaDiario.SelectSingleNode("/RESPUESTA/TRANSACCION/@IdDiario") != null)
                    {
                        idDiarioActual = oXmlRtaDiario.SelectSingleNode("/RESPUESTA/TRANSACCION/@IdDiario").Value;
                        we7Trace.GetInstance.escribir(TipoTraza.AtencionMuestra, "RegistroEventoM3", gsIdkatios + "-" + oM3Procesos?.IdM3 + " ActualizarColumnaDiario OBSOLETO 2");
                        we7Trace.GetInstance.escribir(Trace.TipoTraza.AtencionMuestra, "RegistroEventoM3", gsIdkatios + "-" + oM3Procesos?.IdM3 + " cambiarEstado");
                        // The new IdDiario, the command and the matrix times are passed to the
                        // state change. Any nonzero return is a failure.
                        iRta = pr.cambiarEstado(oM3Procesos.TMIdProceso, oM3Procesos.IdM3, oM3Procesos.EstadoDes, oM3Procesos.SubEstadoDes, oM3Procesos.EstadoAnt, oM3Procesos.SubEstadoAnt, "Proceso", gsTdocActivo, gsNdocActivo, idDiarioActual, false, false, false, "", "", cmdEjecutar, "", "", "", iTime, sTime, persistencia);
                        if (iRta != 0)
                        {
                            // Only a first-time creation is retried. With an owned transaction it
                            // is rolled back, the counter is raised, and the method calls itself
                            // with a null command. The retry therefore opens its own transaction,
                            // and reIntento 1 prevents a further retry.
                            if (esCreacion && reIntento == 0)
                            {
                                we7Trace.GetInstance.escribir(TipoTraza.AtencionMuestra, "RegistroEventoM3", "Creacion fallida, se reintenta aumentando el ctivo");
                                if (!refCmd)
                                {
                                    we7Trace.GetInstance.escribir(Trace.TipoTraza.AtencionMuestra, "RegistroEventoM3", "Entro: " + gsIdkatios + "-" + oM3Procesos?.IdM3 + "-ROLLBACK");
                                    cmdEjecutar.Transaction.Rollback();
                                    persistencia.closeConnection();
                                }
                                // The counter is raised for the DEFAULT transaction id of the
                                // process, at the Ubic1 and IDHub taken from the first-call copy.
                                string sIdTrx = GetIdTrxPPalByName("DEFAULT", oM3Procesos.TMIdProceso);
                                joCtivo = AumentarCtivoM3(sIdTrx, objeto.Ubic1.ToString(), objeto.IDHub.ToString());
                                // Only an RTA value of "OK" triggers the retry. The recursive call
                                // also drops sConexion, so it uses the default connection.
                                if (joCtivo["RTA"].ToString().Equals("OK"))
                                    return RegistroEventoM3(objeto, null, false, 1);
                                else
                                {
                                    we7Trace.GetInstance.escribir(TipoTraza.AtencionMuestra, "RegistroEventoM3", "Error al tratar de aumentar el ctivo " + joCtivo["RTA"].ToString());
                                    oXmlRta.LoadXml("<RESPUESTA><ERROR>1004</ERROR><DESCRIPCION>ERROR AL TRATAR DE AUMENTAR CTIVO. " + joCtivo["RTA"].ToString() + "</DESCRIPCION></RESPUESTA>");
                                    return oXmlRta;
                                }
                            }
                            else
                            {
                                we7Trace.GetInstance.escribir(Trace.TipoTraza.AtencionMuestra, "RegistroEventoM3", gsIdkatios + "-" + oM3Procesos?.IdM3 + " - refCmd: " + refCmd + " ERROR AL CREAR TPROCESO: " + iRta);
                                // Code 1004 also covers state-change failures that are not
                                // eligible for the retry.
                                oXmlRta.LoadXml("<RESPUESTA><ERROR>1004</ERROR><DESCRIPCION>ERROR AL CREAR PROCESO. Por favor contactarse con su proveedor.</DESCRIPCION></RESPUESTA>");
                                if (!refCmd)
                                {
                                    we7Trace.GetInstance.escribir(Trace.TipoTraza.AtencionMuestra, "RegistroEventoM3", "Entro: " + gsIdkatios + "-" + oM3Procesos?.IdM3 + "-ROLLBACK");
                                    cmdEjecutar.Transaction.Rollback();
                                    persistencia.closeConnection();
                                }
                                return oXmlRta;
                            }
                        }

                        //EVENTOS ANTES//
                        EventsBefore(oM3Procesos, oXmlRRta);

                        // EventsBefore has already run with the matrix response at this point,
                        // after the state change and before the workflow update.
                        we7Trace.GetInstance.escribir(Trace.TipoTraza.AtencionMuestra, "RegistroEventoM3", gsIdkatios + "-" + oM3Procesos?.IdM3 + " M3AUFlujoTrabajo");
                        // The workflow result replaces oXmlRta. Both lngCodErrorUpd and its ERROR
                        // node are tested before going on.
                        oXmlRta = M3AUFlujoTrabajo(oM3Procesos, cmdEjecutar, ref lngCodErrorUpd, ref sOriginario, idDiarioActual, persistencia);
                        if (lngCodErrorUpd != 0 || oXmlRta.SelectSingleNode("/RESPUESTA/ERROR").InnerText != "0")
                        {
                            we7Trace.GetInstance.escribir(Trace.TipoTraza.AtencionMuestra, "RegistroEventoM3", gsIdkatios + "-" + oM3Procesos?.IdM3 + " - refCmd: " + refCmd + " ERROR EN ACTUALIZAR LA INFORMACION DE FLUJO DE TRABAJO: " + oXmlRta.SelectSingleNode("/RESPUESTA/DESCRIPCION").InnerText);
                            oXmlRta.LoadXml("<RESPUESTA><ERROR>1004</ERROR><DESCRIPCION>ERROR EN ACTUALIZAR LA INFORMACION DE FLUJO DE TRABAJO: " + oXmlRta.SelectSingleNode("/RESPUESTA/DESCRIPCION").InnerText + "</DESCRIPCION></RESPUESTA>");
                            if (!refCmd)
                            {
                                we7Trace.GetInstance.escribir(Trace.TipoTraza.AtencionMuestra, "RegistroEventoM3", "Entro: " + gsIdkatios + "-" + oM3Procesos?.IdM3 + "-ROLLBACK");
                                persistencia.closeConnection();
                            }
                            return oXmlRta;
                        }

                        // Child journals are updated only after a clean workflow step. Their
                        // response replaces oXmlRta and gates the action loop.
                        if (lngCodErrorUpd == 0 && oXmlRta.SelectSingleNode("/RESPUESTA/ERROR").InnerText == "0") { oXmlRta = actualizarDiarioHijos(oM3Procesos, persistencia, cmdEjecutar); }

                        // cant starts at 1 and is passed by ref, so each action can change the
                        // quantity the next action sees.
                        double cant = 1;
                        foreach (AccionesProceso oAccion in oListAcc)
                        {
                            // The loop stops before running an action whenever an earlier step,
                            // including the child-journal update, left an error.
                            if (lngCodErrorUpd != 0 || oXmlRta.SelectSingleNode("/RESPUESTA/ERROR").InnerText != "0") { break; }
                            we7Trace.GetInstance.escribir(Trace.TipoTraza.AtencionMuestra, "RegistroEventoM3", gsIdkatios + "-" + oM3Procesos?.IdM3 + " ProcesamientoAccionM3: " + oAccion.Accion);
                            // Each action's response replaces oXmlRta, so after the loop it holds
                            // the last action's result.
                            oXmlRta = ProcesamientoAccionM3(oAccion, oM3Procesos, idDiarioActual, ref lngCodErrorUpd, ref sOriginario, cmdEjecutar, persistencia, oXmlRtaDiario, sNmatricula, ref cant);
                            we7Trace.GetInstance.escribir(Trace.TipoTraza.CompPolaris, "RegistroEventoM3", "Salió procesamientoaccionm3: " + oXmlRta.OuterXml);
                            if (lngCodErrorUpd != 0 || oXmlRta.SelectSingleNode("/RESPUESTA/ERROR").InnerText != "0")
                            {
                                we7Trace.GetInstance.escribir(Trace.TipoTraza.AtencionMuestra, "RegistroEventoM3", "Salió Error " + oAccion.Accion + " - " + gsIdkatios + "-" + oM3Procesos?.IdM3 + ": " + oXmlRta.OuterXml);
                                break;
                            }

                            // The most recent response that carries a URL is kept and its URL node
                            // is copied into later responses that lack one. For example, with
                            // actions A (has URL) then B (no URL), B's response gets A's URL
                            // appended and is what the method returns.
                            if (oXmlRta.DocumentElement.SelectSingleNode("URL") != null)
                            { oXmlRtaPapi = oXmlRta; }
                            else
                            if (oXmlRtaPapi != null)
                            { oXmlRta.DocumentElement.AppendChild(oXmlRta.ImportNode(oXmlRtaPapi.DocumentElement.SelectSingleNode("URL"), true)); }
                        }
                    }
                    else
                    {
                        we7Trace.GetInstance.escribir(Trace.TipoTraza.AtencionMuestra, "RegistroEventoM3", gsIdkatios + "-" + oM3Procesos?.IdM3 + " Error al crear el diario");
                        if (!refCmd)
                        {
                            cmdEjecutar.Transaction.Rollback();
                            persistencia.closeConnection();
                        }
                        // When journal creation fails, its own response is returned unchanged to
                        // the caller.
                        return oXmlRtaDiario;
                    }

                    // This is the final decision over the last response and the shared error code.
                    if (lngCodErrorUpd != 0 || oXmlRta.SelectSingleNode("/RESPUESTA/ERROR").InnerText != "0")
                    {
                        we7Trace.GetInstance.escribir(Trace.TipoTraza.AtencionMuestra, "RegistroEventoM3", gsIdkatios + "-" + oM3Procesos?.IdM3 + " Rollback");
                        // This rollback is gated only by the transaction and persistencia being
                        // non-null, not by refCmd, so it also applies to a caller-supplied
                        // command.
                        if (cmdEjecutar.Transaction != null && persistencia != null)
                        {
                            we7Trace.GetInstance.escribir(Trace.TipoTraza.AtencionMuestra, "RegistroEventoM3", gsIdkatios + "-" + oM3Procesos?.IdM3 + " Cierre de conexion");
                            cmdEjecutar.Transaction.Rollback();
                            persistencia.closeConnection();
                        }
                    }
                    else
                    {
                        we7Trace.GetInstance.escribir(Trace.TipoTraza.AtencionMuestra, "RegistroEventoM3", gsIdkatios + "-" + oM3Procesos?.IdM3 + " Commit");
                        // Commit happens only for an owned transaction. With a caller's command,
                        // success leaves the commit to the caller.
                        if (!refCmd)
                        {
                            try
                            {
                                cmdEjecutar.Transaction.Commit();
                                // Mail is sent only after a successful commit and only when the
                                // matrix Notifica attribute is "1". A mail failure is logged and
                                // does not change the response.
                                if (oXmlRRta.SelectSingleNode("/RESPUESTA/TMatrizProceso/@Notifica") != null && oXmlRRta.SelectSingleNode("/RESPUESTA/TMatrizProceso/@Notifica").Value == "1")
                                {
                                    we7Trace.GetInstance.escribir(Trace.TipoTraza.AtencionMuestra, "RegistroEventoM3", gsIdkatios + "-" + oM3Procesos?.IdM3 + " enviar_correo_registro_eventoM3");
                                    try
                                    {
                                        enviar_correo_registro_eventoM3(oM3Procesos, oXmlRRta);
                                    }
                                    catch (Exception exCorreo)
                                    {
                                        we7Trace.GetInstance.escribir(Trace.TipoTraza.AtencionMuestra, "RegistroEventoM3", gsIdkatios + "-" + oM3Procesos?.IdM3 + " Fallo envio de correo: " + exCorreo.Message);
                                    }
                                }
                            }
                            catch (Exception ex)
                            {
                                // A failed commit yields 9990 and a rollback attempt. If that
                                // rollback also throws, the code becomes 9989, still carrying the
                                // commit exception's message.
                                we7Trace.GetInstance.escribir(Trace.TipoTraza.AtencionMuestra, "RegistroEventoM3", gsIdkatios + "-" + oM3Procesos?.IdM3 + " Fallo intento commit hace rollback: " + ex.Message);
                                try
                                {
                                    oXmlRta.LoadXml("<RESPUESTA><ERROR>9990</ERROR><DESCRIPCION>ERROR NO CONTROLADO RegistroEVentoM3 intentando hacer commit: " + ex.Message + "</DESCRIPCION></RESPUESTA>");
                                    cmdEjecutar.Transaction.Rollback();
                                }
                                catch (Exception e)
                                {
                                    oXmlRta.LoadXml("<RESPUESTA><ERROR>9989</ERROR><DESCRIPCION>ERROR NO CONTROLADO RegistroEVentoM3 intentando hacer rollback del commit: " + ex.Message + "</DESCRIPCION></RESPUESTA>");
                                    we7Trace.GetInstance.escribir(Trace.TipoTraza.AtencionMuestra, "RegistroEventoM3", gsIdkatios + "-" + oM3Procesos?.IdM3 + " Fallo intento rollback del catch del commit: " + e.Message);
                                }
                            }

                            // The owned connection is closed whether the commit succeeded or
                            // failed.
                            persistencia.closeConnection();
                        }
                    }
                }
                catch (Exception ex)
                {

                    // The line number comes from the first frame of the exception's stack trace
                    // and is 0 when no line information is available.
                    int nlinea = new StackTrace(ex, true).GetFrame(0).GetFileLineNumber();
                    we7Trace.GetInstance.escribir(Trace.TipoTraza.AtencionMuestra, "RegistroEventoM3", "Salió Error: " + gsIdkatios + "-" + oM3Procesos?.IdM3 + "-" + ex.Message);
                    we7Trace.GetInstance.escribir(Trace.TipoTraza.AtencionMuestra, "RegistroEventoM3", "Linea error: " + nlinea);

                    oXmlRta.LoadXml("<RESPUESTA><ERROR>9998</ERROR><DESCRIPCION>ERROR NO CONTROLADO CATCH 1 RegistroEventoM3: Linea: " + nlinea + " - msg:" + ex.Message + "</DESCRIPCION></RESPUESTA>");
                    // This catch rolls back and closes regardless of refCmd.
                    cmdEjecutar.Transaction.Rollback();
                    persistencia.closeConnection();
                }
            }
            catch (Exception ex)
            {
                // The outer catch covers failures before the command exists, such as the offline
                // check, the clone or opening the transaction, so it neither rolls back nor
                // closes.
                int nlinea = new StackTrace(ex, true).GetFrame(0).GetFileLineNumber();
                we7Trace.GetInstance.escribir(Trace.TipoTraza.AtencionMuestra, "RegistroEventoM3", "Salió Error: " + gsIdkatios + "-" + oM3Procesos?.IdM3 + "-" + ex.Message);
                we7Trace.GetInstance.escribir(Trace.TipoTraza.AtencionMuestra, "RegistroEventoM3", "Linea error: " + nlinea);

                oXmlRta.LoadXml("<RESPUESTA><ERROR>9998</ERROR><DESCRIPCION>ERROR NO CONTROLADO CATCH 2 RegistroEventoM3: Linea: " + nlinea + " - msg:" + ex.Message + "</DESCRIPCION></RESPUESTA>");

            }
            // Every path that does not return early reaches this exit log and returns oXmlRta.
            we7Trace.GetInstance.escribir(Trace.TipoTraza.AtencionMuestra, "RegistroEventoM3", "Salio " + gsIdkatios + " " + oM3Procesos.IdM3);
            return oXmlRta;
        }
    }
}
