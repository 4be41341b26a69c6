/*
 * Saves a process definition, meaning its activities, transition matrix, balance rules, hub
 * notifications and profile rules, through SQL Server stored procedures, and answers lookups on
 * destination states, actions, stored XML and tracking data. The save path, crearActividadProceso,
 * opens one SQL transaction, records a transaction through RNDiario, then calls the au* helpers in
 * a fixed order. All of those helpers share one SqlCommand, whose parameters each helper clears
 * and refills. The helpers report failure through a ref error code and text; the caller stops at
 * the first nonzero code and then commits or rolls back. Other methods build their own GSQL and
 * command for each call and close it before returning. Most results are XmlDocument values shaped
 * as RESPUESTA with ERROR and DESCRIPCION children, using 9999 for an unexpected exception and
 * 1000 for an empty procedure answer.
 */
using ImportarEngine;
using ServGenerales.Models.BPM;
using ServGenerales.Models.ConfReportes;
using System;
using System.Data.SqlClient;
using System.Linq;
using System.Xml;
using WE8Generales;
using WE8Persistencia;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
namespace ServGenerales.Negocio
{
    /// <summary>
    /// Business layer for process definitions. Each instance is bound to one identifier and one
    /// connection string, both set in the constructor and never changed. No connection is kept open
    /// between calls: every method creates its own GSQL from gsConexion, or works on a command
    /// passed in by crearActividadProceso.
    /// </summary>
    public class RNBPM
    {
        //**************************************************
        //Propiedades
        //**************************************************
        #region Propiedades
        private readonly string gsIdkatios;
        /// <summary>
        /// Used only by the constructors; no method reads it afterwards.
        /// </summary>
        private conectBD goConectBD;
        /// <summary>
        /// Connection string that every method passes to a new GSQL. It is either resolved through
        /// conectBD or supplied by the caller.
        /// </summary>
        private string gsConexion;
        
        #endregion
        //**************************************************
        //constructores
        //**************************************************
        #region constructores
        public RNBPM(string sIdLorrinix)
        {
            gsIdkatios = sIdLorrinix;
            goConectBD = new conectBD(sIdLorrinix);
            // With this constructor the connection string comes from conectBD.getEmpresaBDat for
            // the given identifier.
            gsConexion = goConectBD.getEmpresaBDat();
        }

        /// <summary>
        /// Takes the connection string from the caller. conectBD is still built, but its connection
        /// is not read, so gsConexion is exactly the given text.
        /// </summary>
        public RNBPM(string sIdLorrinix, string conexion)
        {
            gsIdkatios = sIdLorrinix;
            goConectBD = new conectBD(sIdLorrinix);
            gsConexion = conexion;
        }
        #endregion

        //**************************************************
        //Metodos
        //**************************************************
        #region Metodos
        public System.Xml.XmlDocument get_estado_destino_m3proceso(string id_m3, string id_proceso)
        {
            // Runs Get_estado_destino_m3proceso for one record and process, and returns the XML
            // the procedure produced.
            GSQL loSQL = new GSQL(gsConexion);
            long ldError = 0;
            string lsError = string.Empty;
            System.Xml.XmlDocument loXMLTActividades = new XmlDocument();

            SqlCommand loCmdEjecutar = loSQL.crearComando(ref ldError, ref lsError);
            SqlParameter loParametro = new SqlParameter();
            // SP de Mantenimiento
            loCmdEjecutar.CommandType = System.Data.CommandType.StoredProcedure;
            loCmdEjecutar.CommandText = "Get_estado_destino_m3proceso";
            // Each parameter is added and then given its value in the same statement; every
            // command in this class starts with @IDKATIOS.
            loParametro = loCmdEjecutar.Parameters.Add("@IDKATIOS", System.Data.SqlDbType.VarChar); loParametro.Value = gsIdkatios;
            loParametro = loCmdEjecutar.Parameters.Add("@IDM3", System.Data.SqlDbType.VarChar); loParametro.Value = id_m3;
            loParametro = loCmdEjecutar.Parameters.Add("@IDPROCESO", System.Data.SqlDbType.VarChar); loParametro.Value = id_proceso;
            loXMLTActividades = loSQL.sql_SeleccionRegistrosXMLExplicit(loCmdEjecutar, ref ldError, ref lsError, false, false);
            // The connection is closed before the error check, so it is released whether or not
            // the call failed.
            loSQL.closeConnection();

            if (ldError != 0) //Si Hubo Error
            {
                // Failure is reported as null, not as a RESPUESTA error document, so callers must
                // check for null before reading the result.
                return null;
            }
            else
            {
                return loXMLTActividades;
            }
        }

        /// <summary>
        /// Lists every activity and process row for this identifier through
        /// GRL_GETALLTACTIVIDADESPROCESOS. Unlike get_estado_destino_m3proceso, it never returns
        /// null.
        /// </summary>
        public System.Xml.XmlDocument get_TActividadesProcesos()
        {
            GSQL loSQL = new GSQL(gsConexion);
            long ldError = 0;
            string lsError = string.Empty;
            System.Xml.XmlDocument loXMLTActividades = new XmlDocument();

            SqlCommand loCmdEjecutar = loSQL.crearComando(ref ldError, ref lsError);
            SqlParameter loParametro = new SqlParameter();
            // SP de Mantenimiento
            loCmdEjecutar.CommandType = System.Data.CommandType.StoredProcedure;
            loCmdEjecutar.CommandText = "GRL_GETALLTACTIVIDADESPROCESOS";
            loParametro = loCmdEjecutar.Parameters.Add("@IDKATIOS", System.Data.SqlDbType.VarChar); loParametro.Value = gsIdkatios;
            loXMLTActividades = loSQL.sql_SeleccionRegistrosXMLExplicit(loCmdEjecutar, ref ldError, ref lsError, false, false);
            loSQL.closeConnection();

            if (ldError != 0) //Si Hubo Error
            {
                loXMLTActividades = new XmlDocument();
                // On error the procedure output is replaced by RESPUESTA holding the numeric code
                // in ERROR and the message in DESCRIPCION, the same shape the other methods use.
                loXMLTActividades.LoadXml("<RESPUESTA><ERROR>" + ldError + "</ERROR><DESCRIPCION>" + lsError + "</DESCRIPCION></RESPUESTA>");
            }
            return loXMLTActividades;
        }

        /// <summary>
        /// Saves a whole process definition in one SQL transaction, in this order: a transaction
        /// record through RNDiario, the TrxsPPal entry, the process row, the update_OldProceso
        /// step, then each activity with its dinámicas, then each matrix row with its balances,
        /// notifications and profile rules. Every step writes ldError and lsError, and each later
        /// block runs only while ldError is still 0. The returned XML carries only the final code
        /// and text, never the detail documents produced by the steps.
        /// </summary>
        public XmlDocument crearActividadProceso(M3TActividadesProcesos m3TActividadProceso)
        {
            GSQL loSQL = new GSQL(gsConexion);
            long ldError = 0;
            string lsError = string.Empty; string lsTrx, lsIdDiario;
            System.Xml.XmlDocument loXMLResult = new XmlDocument();
            // The command is bound to a transaction and is reused by every helper below. The
            // helpers therefore run one after another on the same command, each clearing its
            // parameters first, and the Commit or Rollback at the end covers all of them.
            SqlCommand loCmdEjecutar = loSQL.crearTransaccion(ref ldError, ref lsError);
            RNGral loGeneral = new RNGral(gsIdkatios);
            WE8Generales.RNDiario loDiario = new WE8Generales.RNDiario(gsIdkatios);
            try
            {
                // Looks up the transaction id registered under the name UPDPROCESO in the DEFAULT
                // entry. It is then passed to RNDiario so the record is tied to that transaction.
                lsTrx = loGeneral.GetIdTrxPPalByName("DEFAULT", "UPDPROCESO");
                // Passing loCmdEjecutar puts the RNDiario record inside this same SQL transaction,
                // so a later rollback also removes it. The date is today's date formatted as
                // yyyy-MM-dd.
                loXMLResult = loDiario.crearTransaccionDiario(lsTrx, 0, "1-1", "Actualización de Proceso:" + m3TActividadProceso.IdProceso, "6901", "", DateTime.Now.ToString("yyyy-MM-dd"), loCmdEjecutar, "P");
                //Error diario
                if (loXMLResult.SelectSingleNode("//ERROR").InnerText != "0")
                {
                    throw new Exception("Error creando transaccion en el diario");
                }
                //Error transaccion IdDiario
                if (loXMLResult.SelectSingleNode("//TRANSACCION/@IdDiario") == null)
                {
                    throw new Exception("Error al crear la transaccion");
                }
                //Error transaccion CodCtivo
                if (loXMLResult.SelectSingleNode("//TRANSACCION/@CodCtivo") == null)
                {
                    throw new Exception("Error al crear la transaccion");
                }
                //Error transaccion Ctivo
                if (loXMLResult.SelectSingleNode("//TRANSACCION/@Ctivo") == null)
                {
                    throw new Exception("Error al crear la transaccion");
                }

                // The checks above make sure the IdDiario attribute exists somewhere. This
                // absolute path also needs the root element to be RESPUESTA; if it is not,
                // SelectSingleNode returns null, reading InnerText throws, and the catch rolls
                // everything back.
                lsIdDiario = loXMLResult.SelectSingleNode("/RESPUESTA/TRANSACCION/@IdDiario").InnerText;
                // UpdateTrxsPpal works through its own GSQL and command, not loCmdEjecutar. When
                // the process is already listed, it reports that only in its returned XML and
                // leaves ldError at 0, so the save goes on as an update of the existing process.
                UpdateTrxsPpal(m3TActividadProceso, ref lsError, ref ldError);
                if (ldError != 0)
                {
                    // The code in ldError is nonzero here, so the catch keeps it instead of
                    // replacing it with 9999, and lsError keeps the message set by UpdateTrxsPpal.
                    throw new ArgumentException(lsError);
                }
                // ****** Guardar el proceso ******
                loXMLResult = auM3TActividadProceso(m3TActividadProceso, loSQL, loCmdEjecutar, ref ldError, ref lsError);
                // ****** si el update del proceso se realizo bien Actualizar la info en m3procesos
                if (ldError == 0)
                {
                    // Runs only after the process row was saved without error, and receives the
                    // IdDiario taken from the RNDiario answer.
                    loXMLResult = update_OldProceso(lsIdDiario, m3TActividadProceso.IdProceso, loSQL, loCmdEjecutar, ref ldError, ref lsError);
                }
                // Control de Errores
                if (ldError == 0)
                {
                    // Activities are saved in list order. The first failure, whether in an
                    // activity or in one of its dinámicas, breaks both loops, so later activities
                    // are not sent.
                    foreach (TActividadesProcesos _TActividadesProceso in m3TActividadProceso.listTActividadesProceso)
                    {
                        // ****** Guardar las actividades del proceso ******
                        loXMLResult = auTActividadProceso(m3TActividadProceso, _TActividadesProceso, loSQL, loCmdEjecutar, ref ldError, ref lsError);
                        // ****** si el update de las actividades del proceso se realizo bien Actualizar la info en m3procesos
                        if (ldError == 0)
                        {
                            // Each dinámica is saved under the activity just stored. The inner
                            // break only leaves this loop, and the check below then ends the
                            // activity loop.
                            foreach (M3DinXProcesos _M3DinXProcesos in _TActividadesProceso.lM3DinXProcesos)
                            {
                                loXMLResult = auM3DinXProcesos(m3TActividadProceso, _TActividadesProceso, _M3DinXProcesos, loSQL, loCmdEjecutar, ref ldError, ref lsError);
                                if (ldError != 0) //Si Hubo Error
                                {
                                    break;
                                }
                            }
                        }
                        // Stops the activity loop on an error from either auTActividadProceso or
                        // one of its dinámicas.
                        if (ldError != 0) //Si Hubo Error
                        {
                            break;
                        }
                    }
                }
                // Control de Errores
                if (ldError == 0)
                {
                    // ****** Guardar la matriz del proceso ******
                    foreach (MatrizProcesos _MatrizProcesos in m3TActividadProceso.listTMatrizProceso)
                    {
                        // Each matrix row is saved first, then its balances, then its hub
                        // notifications, then its profile rules. Any nonzero code skips the
                        // remaining steps for that row and ends the loop.
                        loXMLResult = auMatrizProcesos(m3TActividadProceso, _MatrizProcesos, loSQL, loCmdEjecutar, ref ldError, ref lsError);
                        // ****** si el update de las actividades del proceso se realizo bien Actualizar la info en m3procesos
                        if (ldError == 0)
                        {
                            // Overwrites the row's Accion with the text the procedure answered
                            // inside RESPUESTA. For example, an answer whose RESPUESTA text is A1
                            // makes Accion A1. auM3TrxSaldos then sends that value as @TMACCION,
                            // and auSECProcesosXPerfil receives the same updated object.
                            _MatrizProcesos.Accion = loXMLResult.SelectSingleNode("RESPUESTA").InnerText;
                            // Eliminar TrxSaldos del Proceso
                            foreach (M3TrxSaldos _M3TrxSaldos in _MatrizProcesos.M3TrxSaldos)
                            {
                                // Sends each balance rule of the matrix row; the first failure
                                // stops the loop.
                                loXMLResult = auM3TrxSaldos(_MatrizProcesos, _M3TrxSaldos, loSQL, loCmdEjecutar, ref ldError, ref lsError);
                                // Control de Errores
                                if (ldError != 0)
                                {
                                    break;
                                }
                            }
                        }
                        // Control de Errores
                        if (ldError == 0)
                        {
                            // Notifications are stored once per notification and per location/hub
                            // pair in its lEstructUbicYHub list. The inner break leaves the pair
                            // loop, and the check after it also leaves the notification loop.
                            foreach (var _M3NotificacionesXHub in _MatrizProcesos.lM3NotificacionesXHub)
                            {
                                foreach (var _EstructUbicYHub in _M3NotificacionesXHub.lEstructUbicYHub)
                                {
                                    // Each call first reads the conditions already stored for the
                                    // same report, location and hub, then merges them in before
                                    // saving.
                                    loXMLResult = auM3NotificacionesXHub(m3TActividadProceso, _MatrizProcesos, _M3NotificacionesXHub, _EstructUbicYHub, loSQL, loCmdEjecutar, ref ldError, ref lsError);
                                    // Control de Errores
                                    if (ldError != 0)
                                    {
                                        break;
                                    }
                                }
                                // Control de Errores
                                if (ldError != 0)
                                {
                                    break;
                                }
                            }
                        }
                        // Control de Errores
                        if (ldError == 0)
                        {
                            // ****** Guardar el perfil y procesos permitidos ******
                            loXMLResult = auSECProcesosXPerfil(m3TActividadProceso, _MatrizProcesos, _MatrizProcesos.oSECProcesosXPerfil, loSQL, loCmdEjecutar, ref ldError, ref lsError);
                        }

                        // Control de Errores
                        if (ldError != 0)
                        {
                            // Ends the matrix loop at the first failure of any step for a row.
                            break;
                        }
                    }
                }
                // COMMIT o ROLLBACK de la transaccion
                if (ldError == 0)
                {
                    // Commits only when every step left the code at 0. Otherwise the rollback
                    // below also undoes the RNDiario record written on this same command.
                    loCmdEjecutar.Transaction.Commit();
                }
                else
                {
                    loCmdEjecutar.Transaction.Rollback();
                }
            }
            catch (Exception)
            {
                // Any exception, including the explicit throws above, lands here. A code already
                // set by a failing step is kept, and only a 0 code becomes 9999. The exception
                // message is not copied into lsError.
                ldError = ldError == 0 ? 9999 : ldError; ;
                loCmdEjecutar.Transaction.Rollback();
            }
            // On every path that reaches this line, the answer is rebuilt from the final code and
            // text. A successful save therefore returns ERROR 0 with an empty DESCRIPCION unless
            // some step left text in lsError.
            loXMLResult = new XmlDocument();
            loXMLResult.LoadXml("<RESPUESTA><ERROR>" + ldError + "</ERROR><DESCRIPCION>" + lsError + "</DESCRIPCION></RESPUESTA>");
            // Closes the connection behind the shared command once the transaction has been
            // committed or rolled back.
            loSQL.closeConnection();
            return loXMLResult;
        }

        /// <summary>
        /// Saves the process row through auM3TActividadProceso on the caller's transactional
        /// command. JConfiguracion is rebuilt first, so any value the caller put there is replaced.
        /// </summary>
        public XmlDocument auM3TActividadProceso(M3TActividadesProcesos oM3TActividadProceso, GSQL loSQL, SqlCommand oCmdEjecutar, ref long lError, ref string sError)
        {
            System.Xml.XmlDocument lXMLDatos = new XmlDocument();
            try
            {
                // armarJConfiguracionM3TAP changes the same object and returns it. Its changes to
                // PantPrincipal and JConfiguracion are therefore visible to the caller too.
                oM3TActividadProceso = armarJConfiguracionM3TAP(oM3TActividadProceso);
                SqlParameter parametro = new SqlParameter();
                // Clears the parameters left on the shared command by the previous step; without
                // this the procedure would receive the earlier parameters as well.
                oCmdEjecutar.Parameters.Clear();
                oCmdEjecutar.CommandType = System.Data.CommandType.StoredProcedure;
                oCmdEjecutar.CommandText = "auM3TActividadProceso";
                parametro = oCmdEjecutar.Parameters.Add("@IDKATIOS", System.Data.SqlDbType.VarChar); parametro.Value = gsIdkatios;
                parametro = oCmdEjecutar.Parameters.Add("@ACTIVIDAD", System.Data.SqlDbType.VarChar); parametro.Value = oM3TActividadProceso.Actividad;
                parametro = oCmdEjecutar.Parameters.Add("@IDPROCESO", System.Data.SqlDbType.VarChar); parametro.Value = oM3TActividadProceso.IdProceso;
                parametro = oCmdEjecutar.Parameters.Add("@DESCPROCESO", System.Data.SqlDbType.VarChar); parametro.Value = oM3TActividadProceso.DescProceso;
                parametro = oCmdEjecutar.Parameters.Add("@JCONFIGURACION", System.Data.SqlDbType.VarChar); parametro.Value = oM3TActividadProceso.JConfiguracion;
                parametro = oCmdEjecutar.Parameters.Add("@CreaUsuario", System.Data.SqlDbType.Bit); parametro.Value = oM3TActividadProceso.CreaUsuario;
                // The BPMN XML is sent as SqlDbType.Text rather than VarChar, matching the
                // procedure's parameter type for long text.
                parametro = oCmdEjecutar.Parameters.Add("@XMLBpmn", System.Data.SqlDbType.Text); parametro.Value = oM3TActividadProceso.XMLBpmn;

                lXMLDatos = loSQL.sql_SeleccionRegistrosXMLExplicit(oCmdEjecutar, ref lError, ref sError, false, false);

                if (lError != 0) //Si Hubo Error
                {
                    lXMLDatos = new XmlDocument();
                    lXMLDatos.LoadXml("<RESPUESTA><ERROR>" + lError + "</ERROR><DESCRIPCION>" + sError + "</DESCRIPCION></RESPUESTA>");
                }
            }
            catch
            {
                // An exception keeps an earlier nonzero code in lError, but the returned XML
                // reports 9999 with a fixed message naming this method.
                lError = lError == 0 ? 9999 : lError; ;
                lXMLDatos = new XmlDocument();
                lXMLDatos.LoadXml("<RESPUESTA><ERROR>9999</ERROR><DESCRIPCION>" + "ERROR NO CONTROLADO auM3TActividadProceso" + "</DESCRIPCION></RESPUESTA>");
            }
            return lXMLDatos;
        }

        /// <summary>
        /// Makes sure PantPrincipal ends with the process id and stores a small JSON object in
        /// JConfiguracion. For example, PantPrincipal "pant/" with IdProceso "P1" becomes
        /// "pant/P1"; a second call finds the "/P1" ending and leaves it unchanged. A null
        /// PantPrincipal throws, and auM3TActividadProceso then reports 9999.
        /// </summary>
        private M3TActividadesProcesos armarJConfiguracionM3TAP(M3TActividadesProcesos oM3TActividadProceso)
        {

            if (!oM3TActividadProceso.PantPrincipal.EndsWith("/" + oM3TActividadProceso.IdProceso))
            {
                oM3TActividadProceso.PantPrincipal = oM3TActividadProceso.PantPrincipal + oM3TActividadProceso.IdProceso;
            }
            // Only NuevoProceso carries data; Actividad and Proceso are always written as empty
            // strings.
            var oJson = new JObject(
                new JProperty("NuevoProceso", oM3TActividadProceso.PantPrincipal),
                new JProperty("Actividad", ""),
                new JProperty("Proceso", "")
                );
            // JObject.ToString gives indented JSON, for example {"NuevoProceso": "pant/P1",
            // "Actividad": "", "Proceso": ""} spread over several lines. That text is what the
            // @JCONFIGURACION parameter receives.
            oM3TActividadProceso.JConfiguracion = oJson.ToString();
            return oM3TActividadProceso;
        }

        /// <summary>
        /// Saves one activity of the process, then its payment and shipping references. Time values
        /// are turned into minutes before being sent. A failure in the references is turned into an
        /// exception so that it reaches this method's own catch.
        /// </summary>
        public XmlDocument auTActividadProceso(M3TActividadesProcesos oM3TActividadProceso, TActividadesProcesos oTActividadProceso, GSQL loSQL, SqlCommand oCmdEjecutar, ref long lError, ref string sError)
        {
            
            System.Xml.XmlDocument lXMLDatos = new XmlDocument();
            try
            {
                SqlParameter parametro = new SqlParameter();
                // Must run before the time parameters are read. It overwrites TiempoOK and
                // TiempoAdvertencia in place, so after this call the object holds minutes instead
                // of the original unit.
                ValidarUnidadesTiempo(ref oTActividadProceso);
                oCmdEjecutar.Parameters.Clear();
                oCmdEjecutar.CommandType = System.Data.CommandType.StoredProcedure;
                oCmdEjecutar.CommandText = "auTActividadProceso";
                parametro = oCmdEjecutar.Parameters.Add("@IDKATIOS", System.Data.SqlDbType.VarChar); parametro.Value = gsIdkatios;
                parametro = oCmdEjecutar.Parameters.Add("@IDPROCESO", System.Data.SqlDbType.VarChar); parametro.Value = oM3TActividadProceso.IdProceso;
                parametro = oCmdEjecutar.Parameters.Add("@ACTIVIDAD", System.Data.SqlDbType.VarChar); parametro.Value = oTActividadProceso.Actividad;
                // Sent as Int minutes; for example 2 with unit HO arrives as 120.
                parametro = oCmdEjecutar.Parameters.Add("@TIEMPOOK", System.Data.SqlDbType.Int); parametro.Value = oTActividadProceso.TiempoOK;
                parametro = oCmdEjecutar.Parameters.Add("@TIEMPOADVERTENCIA", System.Data.SqlDbType.Int); parametro.Value = oTActividadProceso.TiempoAdvertencia;
                parametro = oCmdEjecutar.Parameters.Add("@LINK", System.Data.SqlDbType.VarChar); parametro.Value = oTActividadProceso.Link;

                lXMLDatos = loSQL.sql_SeleccionRegistrosXMLExplicit(oCmdEjecutar, ref lError, ref sError, false, false);

                if (lError != 0) //Si Hubo Error
                {
                    lXMLDatos = new XmlDocument();
                    lXMLDatos.LoadXml("<RESPUESTA><ERROR>" + lError + "</ERROR><DESCRIPCION>" + sError + "</DESCRIPCION></RESPUESTA>");
                }
                else
                {
                    // procesar forma de pago
                    foreach (RefsConfXProceso _RefsConfXProcesoFP in oTActividadProceso.oFormasPago)
                    {
                        // Payment references are tagged with "PAGO" as @Actividad, and the
                        // activity's own name goes in @SubEstado.
                        AgregarRefsConfXProceso(_RefsConfXProcesoFP, "PAGO", oM3TActividadProceso, oTActividadProceso, loSQL, oCmdEjecutar, ref lError, ref sError);
                        if (lError != 0)
                        {
                            // The throw lands in the catch below, which keeps the nonzero lError
                            // and returns the generic 9999 XML. The calling loop in
                            // crearActividadProceso then stops on that code.
                            throw new System.ArgumentException("Error al actualizar la informacion de formas de pago");
                        }
                    }
                    // procesar forma de envio
                    foreach (RefsConfXProceso _RefsConfXProcesoFE in oTActividadProceso.oFormasEnvio)
                    {
                        // Shipping references follow the same pattern with the tag "ENVIO", and
                        // run only after every payment reference succeeded.
                        AgregarRefsConfXProceso(_RefsConfXProcesoFE, "ENVIO", oM3TActividadProceso, oTActividadProceso, loSQL, oCmdEjecutar, ref lError, ref sError);
                        if (lError != 0)
                        {
                            throw new System.ArgumentException("Error al actualizar la informacion de formas de envio");
                        }
                    }
                }
            }
            catch
            {
                lError = lError == 0 ? 9999 : lError; ;
                lXMLDatos = new XmlDocument();
                lXMLDatos.LoadXml("<RESPUESTA><ERROR>9999</ERROR><DESCRIPCION>" + "ERROR NO CONTROLADO auTActividadProceso" + "</DESCRIPCION></RESPUESTA>");
            }
            return lXMLDatos;
        }

        /// <summary>
        /// Turns TiempoOK and TiempoAdvertencia into minutes according to UnidadTiempo. Examples:
        /// HO 2 gives 120, DIA 1 gives 1440, SEM 1 gives 10080, MES 1 gives 43200 (a month counts
        /// as 30 days). MIN and any other or null unit leave both values unchanged. Any exception
        /// is ignored.
        /// </summary>
        public void ValidarUnidadesTiempo(ref TActividadesProcesos oTActividadProceso)
        {
            try
            {
                switch (oTActividadProceso.UnidadTiempo)
                {
                    // Values are already in minutes and are kept as they are.
                    case "MIN":
                        break;
                    case "HO":
                        oTActividadProceso.TiempoOK = oTActividadProceso.TiempoOK * 60;
                        oTActividadProceso.TiempoAdvertencia = oTActividadProceso.TiempoAdvertencia * 60;
                        break;
                    case "DIA":
                        oTActividadProceso.TiempoOK = oTActividadProceso.TiempoOK * 60 * 24;
                        oTActividadProceso.TiempoAdvertencia = oTActividadProceso.TiempoAdvertencia * 60 * 24;
                        break;
                    case "SEM":
                        oTActividadProceso.TiempoOK = oTActividadProceso.TiempoOK * 60 * 24 * 7;
                        oTActividadProceso.TiempoAdvertencia = oTActividadProceso.TiempoAdvertencia * 60 * 24 * 7;
                        break;
                    case "MES":
                        // A month is taken as 30 days: 60 × 24 × 30 = 43200 minutes per unit.
                        oTActividadProceso.TiempoOK = oTActividadProceso.TiempoOK * 60 * 24 * 30;
                        oTActividadProceso.TiempoAdvertencia = oTActividadProceso.TiempoAdvertencia * 60 * 24 * 30;
                        break;
                }
            }
            catch (Exception)
            {
            }
        }
        

        public XmlDocument AgregarRefsConfXProceso(RefsConfXProceso oRefsConfXProceso, string sActividad, M3TActividadesProcesos oM3TActividadProceso, TActividadesProcesos oTActividadProceso, GSQL loSQL, SqlCommand oCmdEjecutar, ref long lError, ref string sError)
        {
            
            System.Xml.XmlDocument lXMLDatos = new XmlDocument();
            try
            {
                SqlParameter parametro = new SqlParameter();
                oCmdEjecutar.Parameters.Clear();
                oCmdEjecutar.CommandType = System.Data.CommandType.StoredProcedure;
                oCmdEjecutar.CommandText = "adelRefsConfXProceso";
                parametro = oCmdEjecutar.Parameters.Add("@IDKATIOS", System.Data.SqlDbType.VarChar); parametro.Value = gsIdkatios;
                // The reference id is sent as Decimal, unlike the text identifiers around it.
                parametro = oCmdEjecutar.Parameters.Add("@IDActividad", System.Data.SqlDbType.Decimal); parametro.Value = oRefsConfXProceso.idActividad;
                parametro = oCmdEjecutar.Parameters.Add("@IdProceso", System.Data.SqlDbType.VarChar); parametro.Value = oM3TActividadProceso.IdProceso;
                parametro = oCmdEjecutar.Parameters.Add("@Actividad", System.Data.SqlDbType.VarChar); parametro.Value = sActividad;
                parametro = oCmdEjecutar.Parameters.Add("@SubEstado", System.Data.SqlDbType.VarChar); parametro.Value = oTActividadProceso.Actividad;
                
                lXMLDatos = loSQL.sql_SeleccionRegistrosXMLExplicit(oCmdEjecutar, ref lError, ref sError, false, false);
            }
            catch
            {
                // An exception sets the code to 99 without checking its earlier value, so the
                // caller sees a nonzero code and stops.
                lError = 99;
                lXMLDatos = new XmlDocument();
                lXMLDatos.LoadXml("<RESPUESTA><ERROR>9999</ERROR><DESCRIPCION>" + "ERROR NO CONTROLADO AgregarRefsConfXProceso" + "</DESCRIPCION></RESPUESTA>");
            }
            return lXMLDatos;
        }

        public XmlDocument auM3DinXProcesos(M3TActividadesProcesos oM3TActividadProceso, TActividadesProcesos oTActividadProceso, M3DinXProcesos oM3DinXProcesos, GSQL loSQL, SqlCommand oCmdEjecutar, ref long lError, ref string sError)
        {
            
            System.Xml.XmlDocument lXMLDatos = new XmlDocument();
            try
            {
                SqlParameter parametro = new SqlParameter();
                oCmdEjecutar.Parameters.Clear();
                oCmdEjecutar.CommandType = System.Data.CommandType.StoredProcedure;
                oCmdEjecutar.CommandText = "auM3DinXProcesos";
                parametro = oCmdEjecutar.Parameters.Add("@IDKATIOS", System.Data.SqlDbType.VarChar); parametro.Value = gsIdkatios;
                parametro = oCmdEjecutar.Parameters.Add("@IDPROCESO", System.Data.SqlDbType.VarChar); parametro.Value = oM3TActividadProceso.IdProceso;
                parametro = oCmdEjecutar.Parameters.Add("@IDSUBPROCESO", System.Data.SqlDbType.VarChar); parametro.Value = oTActividadProceso.Actividad;
                parametro = oCmdEjecutar.Parameters.Add("@IDDINAMICA", System.Data.SqlDbType.VarChar); parametro.Value = oM3DinXProcesos.IdDinamica;
                parametro = oCmdEjecutar.Parameters.Add("@TIPODINAM", System.Data.SqlDbType.VarChar); parametro.Value = oM3DinXProcesos.TipoDinam;
                parametro = oCmdEjecutar.Parameters.Add("@TITULO", System.Data.SqlDbType.VarChar); parametro.Value = oM3DinXProcesos.Titulo;
                parametro = oCmdEjecutar.Parameters.Add("@ESTRUCTURADESTINO", System.Data.SqlDbType.VarChar); parametro.Value = oM3DinXProcesos.EstructuraDestino;
                parametro = oCmdEjecutar.Parameters.Add("@VDEFAULT", System.Data.SqlDbType.VarChar); parametro.Value = oM3DinXProcesos.VDefault;

                lXMLDatos = loSQL.sql_SeleccionRegistrosXMLExplicit(oCmdEjecutar, ref lError, ref sError, false, false);

                if (lError != 0) //Si Hubo Error
                {
                    lXMLDatos = new XmlDocument();
                    lXMLDatos.LoadXml("<RESPUESTA><ERROR>" + lError + "</ERROR><DESCRIPCION>" + sError + "</DESCRIPCION></RESPUESTA>");
                }
            }
            catch
            {
                lError = lError == 0 ? 9999 : lError; ;
                lXMLDatos = new XmlDocument();
                lXMLDatos.LoadXml("<RESPUESTA><ERROR>9999</ERROR><DESCRIPCION>" + "ERROR NO CONTROLADO auM3DinXProcesos" + "</DESCRIPCION></RESPUESTA>");
            }
            return lXMLDatos;
        }

        /// <summary>
        /// Saves the profile rules for one matrix transition: origin and destination state and
        /// sub-state, the rule XML, the profile name and the action. A null oSECProcesosXPerfil
        /// throws on the first property read, and the catch reports 9999.
        /// </summary>
        public XmlDocument auSECProcesosXPerfil(M3TActividadesProcesos oM3TActividadProceso, MatrizProcesos oMatrizProcesos, SECProcesosXPerfil oSECProcesosXPerfil, GSQL loSQL, SqlCommand oCmdEjecutar, ref long lError, ref string sError)
        {
            System.Xml.XmlDocument lXMLDatos = new XmlDocument();
            try
            {
                SqlParameter parametro = new SqlParameter();
                oCmdEjecutar.Parameters.Clear();
                oCmdEjecutar.CommandType = System.Data.CommandType.StoredProcedure;
                oCmdEjecutar.CommandText = "auSECProcesosXPerfil";
                parametro = oCmdEjecutar.Parameters.Add("@IDKATIOS", System.Data.SqlDbType.VarChar); parametro.Value = gsIdkatios;
                parametro = oCmdEjecutar.Parameters.Add("@IDPROCESO", System.Data.SqlDbType.VarChar); parametro.Value = oM3TActividadProceso.IdProceso;
                parametro = oCmdEjecutar.Parameters.Add("@ESTORIGEN", System.Data.SqlDbType.VarChar); parametro.Value = oMatrizProcesos.Estado;
                parametro = oCmdEjecutar.Parameters.Add("@SUBESTADOORI", System.Data.SqlDbType.VarChar); parametro.Value = oMatrizProcesos.SubEstado;
                parametro = oCmdEjecutar.Parameters.Add("@ESTDESTINO", System.Data.SqlDbType.VarChar); parametro.Value = oMatrizProcesos.EstadoDes;
                parametro = oCmdEjecutar.Parameters.Add("@SUBESTADODES", System.Data.SqlDbType.VarChar); parametro.Value = oMatrizProcesos.SubEstadoDes;
                parametro = oCmdEjecutar.Parameters.Add("@XMLREGLAS", System.Data.SqlDbType.VarChar); parametro.Value = oSECProcesosXPerfil.XMLReglas;
                parametro = oCmdEjecutar.Parameters.Add("@NOMPERFIL", System.Data.SqlDbType.VarChar); parametro.Value = oSECProcesosXPerfil.NomPerfil;
                parametro = oCmdEjecutar.Parameters.Add("@ACCION", System.Data.SqlDbType.VarChar); parametro.Value = oSECProcesosXPerfil.Accion;
                
                lXMLDatos = loSQL.sql_SeleccionRegistrosXMLExplicit(oCmdEjecutar, ref lError, ref sError, false, false);

                if (lError != 0) //Si Hubo Error
                {
                    lXMLDatos = new XmlDocument();
                    lXMLDatos.LoadXml("<RESPUESTA><ERROR>" + lError + "</ERROR><DESCRIPCION>" + sError + "</DESCRIPCION></RESPUESTA>");
                }
            }
            catch
            {
                lError = lError == 0 ? 9999 : lError; ;
                lXMLDatos = new XmlDocument();
                lXMLDatos.LoadXml("<RESPUESTA><ERROR>9999</ERROR><DESCRIPCION>" + "ERROR NO CONTROLADO auSECProcesosXPerfil" + "</DESCRIPCION></RESPUESTA>");
            }
            return lXMLDatos;
        }

        public XmlDocument auM3TrxSaldos(MatrizProcesos oMatrizProcesos, M3TrxSaldos oM3TrxSaldos, GSQL loSQL, SqlCommand oCmdEjecutar, ref long lError, ref string sError)
        {
            
            System.Xml.XmlDocument lXMLDatos = new XmlDocument();
            try
            {
                SqlParameter parametro = new SqlParameter();
                oCmdEjecutar.Parameters.Clear();
                oCmdEjecutar.CommandType = System.Data.CommandType.StoredProcedure;
                oCmdEjecutar.CommandText = "auM3TrxSaldos";
                parametro = oCmdEjecutar.Parameters.Add("@IDKATIOS", System.Data.SqlDbType.VarChar); parametro.Value = gsIdkatios;
                parametro = oCmdEjecutar.Parameters.Add("@CONCEPTO", System.Data.SqlDbType.VarChar); parametro.Value = oM3TrxSaldos.Concepto;
                parametro = oCmdEjecutar.Parameters.Add("@TABLA", System.Data.SqlDbType.VarChar); parametro.Value = oM3TrxSaldos.Tabla;
                parametro = oCmdEjecutar.Parameters.Add("@TMACCION", System.Data.SqlDbType.VarChar); parametro.Value = oMatrizProcesos.Accion;
                parametro = oCmdEjecutar.Parameters.Add("@ACCION", System.Data.SqlDbType.VarChar); parametro.Value = oM3TrxSaldos.Accion;
                // The value is sent with an "@" in front; for example Valor "Monto" arrives as
                // "@Monto".
                parametro = oCmdEjecutar.Parameters.Add("@VALOR", System.Data.SqlDbType.VarChar); parametro.Value = "@"+oM3TrxSaldos.Valor;

                lXMLDatos = loSQL.sql_SeleccionRegistrosXMLExplicit(oCmdEjecutar, ref lError, ref sError, false, false);

                if (lError != 0) //Si Hubo Error
                {
                    lXMLDatos = new XmlDocument();
                    lXMLDatos.LoadXml("<RESPUESTA><ERROR>" + lError + "</ERROR><DESCRIPCION>" + sError + "</DESCRIPCION></RESPUESTA>");
                }
            }
            catch
            {
                lError = lError == 0 ? 9999 : lError; ;
                lXMLDatos = new XmlDocument();
                lXMLDatos.LoadXml("<RESPUESTA><ERROR>9999</ERROR><DESCRIPCION>" + "ERROR NO CONTROLADO auM3TrxSaldos" + "</DESCRIPCION></RESPUESTA>");
            }
            return lXMLDatos;
        }

        /// <summary>
        /// Saves one matrix transition and returns the procedure's answer. crearActividadProceso
        /// reads the text of RESPUESTA from that answer as the row's new Accion. Null origin state
        /// and sub-state are sent as empty strings, and a null Accion is sent as "REG".
        /// </summary>
        public XmlDocument auMatrizProcesos(M3TActividadesProcesos oM3TActividadProceso, MatrizProcesos oMatrizProcesos, GSQL loSQL, SqlCommand oCmdEjecutar, ref long lError, ref string sError)
        {
            
            System.Xml.XmlDocument lXMLDatos = new XmlDocument();
            try
            {
                SqlParameter parametro = new SqlParameter();
                oCmdEjecutar.Parameters.Clear();
                oCmdEjecutar.CommandType = System.Data.CommandType.StoredProcedure;
                oCmdEjecutar.CommandText = "auMatrizProcesos";
                parametro = oCmdEjecutar.Parameters.Add("@IDKATIOS", System.Data.SqlDbType.VarChar); parametro.Value = gsIdkatios;
                parametro = oCmdEjecutar.Parameters.Add("@IDPROCESO", System.Data.SqlDbType.VarChar); parametro.Value = oM3TActividadProceso.IdProceso;
                parametro = oCmdEjecutar.Parameters.Add("@ESTORIGEN", System.Data.SqlDbType.VarChar); parametro.Value = oMatrizProcesos.Estado == null ? "" : oMatrizProcesos.Estado;
                parametro = oCmdEjecutar.Parameters.Add("@SUBESTADOORI", System.Data.SqlDbType.VarChar); parametro.Value = oMatrizProcesos.SubEstado == null ? "" : oMatrizProcesos.SubEstado;
                parametro = oCmdEjecutar.Parameters.Add("@ESTDESTINO", System.Data.SqlDbType.VarChar); parametro.Value = oMatrizProcesos.EstadoDes;
                parametro = oCmdEjecutar.Parameters.Add("@SUBESTADODES", System.Data.SqlDbType.VarChar); parametro.Value = oMatrizProcesos.SubEstadoDes;
                parametro = oCmdEjecutar.Parameters.Add("@ACCION", System.Data.SqlDbType.VarChar); parametro.Value = oMatrizProcesos.Accion == null ? "REG" : oMatrizProcesos.Accion;

                parametro = oCmdEjecutar.Parameters.Add("@TRX", System.Data.SqlDbType.VarChar); parametro.Value = oMatrizProcesos.Trx;
                parametro = oCmdEjecutar.Parameters.Add("@TMPMENSAJE", System.Data.SqlDbType.VarChar); parametro.Value = oMatrizProcesos.TMPMensaje;
                parametro = oCmdEjecutar.Parameters.Add("@TMPVALIDACIONES", System.Data.SqlDbType.VarChar); parametro.Value = oMatrizProcesos.TMPValidaciones;

                // Uses the V2 reader, whose answer has a RESPUESTA root; the check below depends
                // on that root being present.
                lXMLDatos = loSQL.sql_SeleccionRegistrosXMLExplicitV2(oCmdEjecutar, ref lError, ref sError, false, false);
                // An empty answer counts as an error (code 1000) unless Accion is exactly "". A
                // null Accion also passes the != "" test, so with a null Accion, sent as "REG", an
                // empty answer still gives 1000.
                if (lXMLDatos.SelectSingleNode("RESPUESTA").InnerText == "" && oMatrizProcesos.Accion != "" && lError == 0)
                {
                    lError = 1000;
                }
                if (lError != 0) //Si Hubo Error
                {
                    lXMLDatos = new XmlDocument();
                    lXMLDatos.LoadXml("<RESPUESTA><ERROR>" + lError + "</ERROR><DESCRIPCION>" + sError + "</DESCRIPCION></RESPUESTA>");
                }
            }
            catch
            {
                lError = lError == 0 ? 9999 : lError; ;
                lXMLDatos = new XmlDocument();
                lXMLDatos.LoadXml("<RESPUESTA><ERROR>9999</ERROR><DESCRIPCION>" + "ERROR NO CONTROLADO auMatrizProcesos" + "</DESCRIPCION></RESPUESTA>");
            }
            return lXMLDatos;
        }

        /// <summary>
        /// Saves one notification for one location/hub pair. The conditions already stored for that
        /// report, location and hub are read first and merged by armarCondiciones into the
        /// notification's Condiciones before the save.
        /// </summary>
        public XmlDocument auM3NotificacionesXHub(M3TActividadesProcesos oM3TActividadProceso, MatrizProcesos oMatrizProcesos, M3NotificacionesXHub oM3NotificacionesXHub, EstructUbicYHub oEstructUbicYHub, GSQL loSQL, SqlCommand oCmdEjecutar, ref long lError, ref string sError)
        {
            
            System.Xml.XmlDocument lXMLDatos = new XmlDocument();
            bool lbResultado;
            try
            {
                Newtonsoft.Json.Linq.JObject oJCondiciones;
                // GetCondiciones uses its own GSQL and command rather than the transactional one,
                // and returns null when no stored conditions parse as JSON.
                oJCondiciones = GetCondiciones(oM3NotificacionesXHub.IdRep, oEstructUbicYHub.IDUbicacion, oEstructUbicYHub.IdHub);
                oM3NotificacionesXHub.Condiciones = oM3NotificacionesXHub.armarCondiciones(oM3TActividadProceso, oMatrizProcesos, oM3NotificacionesXHub, oJCondiciones);

                SqlParameter parametro = new SqlParameter();
                oCmdEjecutar.Parameters.Clear();
                oCmdEjecutar.CommandType = System.Data.CommandType.StoredProcedure;
                oCmdEjecutar.CommandText = "auM3NotificacionesXHub";
                parametro = oCmdEjecutar.Parameters.Add("@IDKATIOS", System.Data.SqlDbType.VarChar); parametro.Value = gsIdkatios;
                parametro = oCmdEjecutar.Parameters.Add("@IDREP", System.Data.SqlDbType.VarChar); parametro.Value = oM3NotificacionesXHub.IdRep;
                parametro = oCmdEjecutar.Parameters.Add("@IDUBICACION", System.Data.SqlDbType.VarChar); parametro.Value = oEstructUbicYHub.IDUbicacion;
                parametro = oCmdEjecutar.Parameters.Add("@IDHUB", System.Data.SqlDbType.VarChar); parametro.Value = oEstructUbicYHub.IdHub;
                parametro = oCmdEjecutar.Parameters.Add("@TIPO", System.Data.SqlDbType.VarChar); parametro.Value = oM3NotificacionesXHub.Tipo;
                parametro = oCmdEjecutar.Parameters.Add("@CONDICIONES", System.Data.SqlDbType.VarChar); parametro.Value = oM3NotificacionesXHub.Condiciones;
                parametro = oCmdEjecutar.Parameters.Add("@CORRER", System.Data.SqlDbType.VarChar); parametro.Value = oM3NotificacionesXHub.Correr;
                parametro = oCmdEjecutar.Parameters.Add("@DATA", System.Data.SqlDbType.VarChar); parametro.Value = oM3NotificacionesXHub.Data;
                // A null ConfImp is sent as an empty string, as Text.
                parametro = oCmdEjecutar.Parameters.Add("@CONFIMP", System.Data.SqlDbType.Text); parametro.Value = oM3NotificacionesXHub.ConfImp == null ? "" : oM3NotificacionesXHub.ConfImp;
                
                // This helper runs the procedure without reading rows, and its bool result is not
                // used. Success or failure is read from lError only, and the answer XML is built
                // here.
                lbResultado = loSQL.sql_EjecutarProcedimientoXTransaccion(oCmdEjecutar, ref lError, ref sError);
                
                lXMLDatos = new XmlDocument();
                if (lError != 0) //Si Hubo Error
                {
                    lXMLDatos.LoadXml("<RESPUESTA><ERROR>" + lError + "</ERROR><DESCRIPCION>" + sError + "</DESCRIPCION></RESPUESTA>");
                }
                else
                {
                    lXMLDatos.LoadXml("<RESPUESTA><ERROR>0</ERROR><DESCRIPCION></DESCRIPCION></RESPUESTA>");
                }
            }
            catch (Exception)
            {
                lError = lError == 0 ? 9999 : lError; ;
                lXMLDatos = new XmlDocument();
                lXMLDatos.LoadXml("<RESPUESTA><ERROR>9999</ERROR><DESCRIPCION>" + "ERROR NO CONTROLADO auM3NotificacionesXHub" + "</DESCRIPCION></RESPUESTA>");
            }
            return lXMLDatos;
        }

        /// <summary>
        /// Reads the Condiciones column for one report, location and hub with NOLOCK, on its own
        /// connection, and parses it as a JSON object. Null arguments are sent as empty strings. A
        /// missing row, NULL or empty value makes Convert.ToString give "", JObject.Parse throws,
        /// and the result is null. Any other failure also gives null.
        /// </summary>
        public Newtonsoft.Json.Linq.JObject GetCondiciones(string sIDRep, string sIdUbicacion, string sIdHub )
        {
            Newtonsoft.Json.Linq.JObject loCondiciones;
            long lError = 0;
            string lsSQL = "", sError = "";
            try
            {
                GSQL loSQL = new GSQL(gsConexion);
                SqlCommand loCmdEjecutar = loSQL.crearComando(ref lError, ref sError);
                SqlParameter parametro = new SqlParameter();
                lsSQL = @"SELECT Condiciones FROM M3NotificacionesXHub WITH(NOLOCK) WHERE IdLorrinix=@IDKATIOS AND IdRep=@IDREP AND IDUbicacion=@IDUBICACION AND IdHub=@IDHUB ";
                loCmdEjecutar.Parameters.Clear();
                loCmdEjecutar.CommandType = System.Data.CommandType.Text;
                loCmdEjecutar.CommandText = lsSQL;
                parametro = loCmdEjecutar.Parameters.Add("@IDKATIOS", System.Data.SqlDbType.VarChar); parametro.Value = gsIdkatios ?? "";
                parametro = loCmdEjecutar.Parameters.Add("@IDREP", System.Data.SqlDbType.VarChar); parametro.Value = sIDRep ?? "";
                parametro = loCmdEjecutar.Parameters.Add("@IDUBICACION", System.Data.SqlDbType.VarChar); parametro.Value = sIdUbicacion ?? "";
                parametro = loCmdEjecutar.Parameters.Add("@IDHUB", System.Data.SqlDbType.VarChar); parametro.Value = sIdHub ?? "";
                // crearComando may hand back a command whose connection is not open yet, so it is
                // opened here before ExecuteScalar.
                if (loCmdEjecutar.Connection.State != System.Data.ConnectionState.Open)
                {
                    loCmdEjecutar.Connection.Open();
                }
                string sCondiciones = Convert.ToString(loCmdEjecutar.ExecuteScalar());
                loSQL.closeConnection();
                // Throws for empty text or for JSON whose top level is not an object; the catch
                // turns both cases into a null result.
                loCondiciones = Newtonsoft.Json.Linq.JObject.Parse(sCondiciones);
            }
            catch
            {
                loCondiciones = null;
            }
            return loCondiciones;
        }

        /// <summary>
        /// Runs auCtivoXFondoSQL inside its own transaction and commits only when it left the code
        /// at 0. An exception rolls back and returns a generic 9999 answer.
        /// </summary>
        public XmlDocument auCtivoXFondo(CtivosXFondo oCtivosXFondo)
        {
            long liError = 0;
            string lsError = "";
            XmlDocument loRespuesta = new XmlDocument();
            GSQL loSQL = new GSQL(gsConexion);
            SqlCommand loCmdEjecutar = loSQL.crearTransaccion(ref liError, ref lsError);
            try
            {
                loRespuesta = auCtivoXFondoSQL(oCtivosXFondo, loSQL, loCmdEjecutar, ref liError, ref lsError);
                //** COMMIT Trx or ROLLBACK Trx
                if (liError == 0)
                {
                    loCmdEjecutar.Transaction.Commit();
                }
                else
                {
                    loCmdEjecutar.Transaction.Rollback();
                }
            }
            catch
            {
                loCmdEjecutar.Transaction.Rollback();
                liError = liError == 0 ? 9999 : liError;
                loRespuesta = new XmlDocument();
                loRespuesta.LoadXml("<RESPUESTA><ERROR>9999</ERROR><DESCRIPCION>" + "ERROR NO CONTROLADO auCtivoXFondo" + "</DESCRIPCION></RESPUESTA>");
            }
            loSQL.closeConnection();
            return loRespuesta;
        }

        /// <summary>
        /// Saves one CtivosXFondo record on the given command. The V2 answer is returned on
        /// success, and an empty RESPUESTA text counts as error 1000.
        /// </summary>
        public XmlDocument auCtivoXFondoSQL(CtivosXFondo oCtivosXFondo, GSQL loSQL, SqlCommand oCmdEjecutar, ref long lError, ref string sError)
        {
            System.Xml.XmlDocument lXMLDatos = new XmlDocument();
            try
            {
                SqlParameter parametro = new SqlParameter();
                oCmdEjecutar.Parameters.Clear();
                oCmdEjecutar.CommandType = System.Data.CommandType.StoredProcedure;
                oCmdEjecutar.CommandText = "auCtivoXFondo";
                parametro = oCmdEjecutar.Parameters.Add("@IDKATIOS", System.Data.SqlDbType.VarChar); parametro.Value = gsIdkatios;
                // A code of 0 is sent as -1; for example CodCtivo 0 arrives as -1 and CodCtivo 5
                // as 5. The value goes into a VarChar parameter.
                parametro = oCmdEjecutar.Parameters.Add("@CODCTIVO", System.Data.SqlDbType.VarChar); parametro.Value = oCtivosXFondo.CodCtivo == 0 ? -1 : oCtivosXFondo.CodCtivo;
                parametro = oCmdEjecutar.Parameters.Add("@NOMBRE", System.Data.SqlDbType.VarChar); parametro.Value = oCtivosXFondo.Nombre;
                parametro = oCmdEjecutar.Parameters.Add("@VALOR", System.Data.SqlDbType.VarChar); parametro.Value = oCtivosXFondo.Valor;
                parametro = oCmdEjecutar.Parameters.Add("@SIGLA", System.Data.SqlDbType.VarChar); parametro.Value = oCtivosXFondo.Sigla;
                parametro = oCmdEjecutar.Parameters.Add("@TIPO", System.Data.SqlDbType.VarChar); parametro.Value = oCtivosXFondo.Tipo;

                lXMLDatos = loSQL.sql_SeleccionRegistrosXMLExplicitV2(oCmdEjecutar, ref lError, ref sError, false, false);
                // The procedure is expected to answer something inside RESPUESTA. An empty answer
                // with no SQL error becomes code 1000, with whatever text is in sError.
                if (lXMLDatos.SelectSingleNode("RESPUESTA").InnerText == "" && lError == 0)
                {
                    lError = 1000;
                }
                if (lError != 0) //Si Hubo Error
                {
                    lXMLDatos = new XmlDocument();
                    lXMLDatos.LoadXml("<RESPUESTA><ERROR>" + lError + "</ERROR><DESCRIPCION>" + sError + "</DESCRIPCION></RESPUESTA>");
                }
            }
            catch (Exception ex)
            {
                lError = lError == 0 ? 9999 : lError; ;
                lXMLDatos = new XmlDocument();
                // Unlike the other helpers, the exception message itself becomes the DESCRIPCION.
                lXMLDatos.LoadXml("<RESPUESTA><ERROR>9999</ERROR><DESCRIPCION>" + ex.Message + "</DESCRIPCION></RESPUESTA>");
            }
            return lXMLDatos;
        }
        
        /// <summary>
        /// Saves one Trx record through auTrx on a plain command, with no transaction. A null IdTrx
        /// is sent as an empty string, and an empty RESPUESTA answer becomes error 1000.
        /// </summary>
        public XmlDocument auTrx(Trx oTrx)
        {
            long liError = 0;
            string lsError = "";
            XmlDocument loRespuesta = new XmlDocument();
            GSQL loSQL = new GSQL(gsConexion);
            SqlCommand loCmdEjecutar = loSQL.crearComando(ref liError, ref lsError);
            try
            {
                // Ejecutar el SP
                SqlParameter parametro = new SqlParameter();
                loCmdEjecutar.Parameters.Clear();
                loCmdEjecutar.CommandType = System.Data.CommandType.StoredProcedure;
                loCmdEjecutar.CommandText = "auTrx";
                parametro = loCmdEjecutar.Parameters.Add("@IDKATIOS", System.Data.SqlDbType.VarChar); parametro.Value = gsIdkatios;
                parametro = loCmdEjecutar.Parameters.Add("@IDTRX", System.Data.SqlDbType.VarChar); parametro.Value = oTrx.IdTrx == null ? "" : oTrx.IdTrx;
                parametro = loCmdEjecutar.Parameters.Add("@DESCRIPCION", System.Data.SqlDbType.VarChar); parametro.Value = oTrx.Descripcion;
                parametro = loCmdEjecutar.Parameters.Add("@CTIVODEFAULT", System.Data.SqlDbType.VarChar); parametro.Value = oTrx.CtivoDefault;
                parametro = loCmdEjecutar.Parameters.Add("@SIGLA", System.Data.SqlDbType.VarChar); parametro.Value = oTrx.Sigla;
                parametro = loCmdEjecutar.Parameters.Add("@TIPO", System.Data.SqlDbType.VarChar); parametro.Value = oTrx.Tipo;

                loRespuesta = loSQL.sql_SeleccionRegistrosXMLExplicitV2(loCmdEjecutar, ref liError, ref lsError, false, false);
                if (loRespuesta.SelectSingleNode("RESPUESTA").InnerText == "" && liError == 0)
                {
                    liError = 1000;
                }
                if (liError != 0) //Si Hubo Error
                {
                    loRespuesta = new XmlDocument();
                    loRespuesta.LoadXml("<RESPUESTA><ERROR>" + liError + "</ERROR><DESCRIPCION>" + lsError + "</DESCRIPCION></RESPUESTA>");
                }
            }
            catch (Exception ex)
            {
                // An earlier nonzero code is kept in liError, but the returned XML reports 9999
                // with the exception message.
                liError = liError == 0 ? 9999 : liError; ;
                loRespuesta = new XmlDocument();
                loRespuesta.LoadXml("<RESPUESTA><ERROR>9999</ERROR><DESCRIPCION>" + ex.Message + "</DESCRIPCION></RESPUESTA>");
            }
            //** Cerrar conexioes
            loSQL.closeConnection();
            return loRespuesta;
        }

        /// <summary>
        /// Runs update_OldProceso on the caller's transactional command, passing the IdDiario
        /// produced by RNDiario and the process id.
        /// </summary>
        public XmlDocument update_OldProceso(string idDiario, string idProceso, GSQL loSQL, SqlCommand oCmdEjecutar, ref long lError, ref string sError)
        {
           
		    System.Xml.XmlDocument lXMLDatos = new XmlDocument();
            try
            {
                SqlParameter parametro = new SqlParameter();
                oCmdEjecutar.Parameters.Clear();
                oCmdEjecutar.CommandType = System.Data.CommandType.StoredProcedure;
                oCmdEjecutar.CommandText = "update_OldProceso";
                parametro = oCmdEjecutar.Parameters.Add("@IDKATIOS", System.Data.SqlDbType.VarChar); parametro.Value = gsIdkatios;
                parametro = oCmdEjecutar.Parameters.Add("@IDDIARIO", System.Data.SqlDbType.VarChar); parametro.Value = idDiario;
                parametro = oCmdEjecutar.Parameters.Add("@IDPROCESO", System.Data.SqlDbType.VarChar); parametro.Value = idProceso;

                lXMLDatos = loSQL.sql_SeleccionRegistrosXMLExplicit(oCmdEjecutar, ref lError, ref sError, false, false);

                if (lError != 0) //Si Hubo Error
                {
                    lXMLDatos = new XmlDocument();
                    lXMLDatos.LoadXml("<RESPUESTA><ERROR>" + lError + "</ERROR><DESCRIPCION>" + sError + "</DESCRIPCION></RESPUESTA>");
                }
            }
            catch
            {
                lError = lError == 0 ? 9999 : lError; ;
                lXMLDatos = new XmlDocument();
                lXMLDatos.LoadXml("<RESPUESTA><ERROR>9999</ERROR><DESCRIPCION>" + "ERROR NO CONTROLADO update_OldProceso" + "</DESCRIPCION></RESPUESTA>");
            }
            return lXMLDatos;
        }

        /// <summary>
        /// Makes sure the DEFAULT entry of M3GENERALES lists the process in its TrxsPPal XML. If no
        /// TRX element has a TRX attribute equal to IdProceso, it appends &lt;TRX IDTRX="…"
        /// TRX="…"/&gt; and writes the whole XML back. An existing entry is answered with ERROR 1
        /// without changing lError.
        /// </summary>
        public XmlDocument UpdateTrxsPpal(M3TActividadesProcesos oM3TActividadesProcesos, ref string sError, ref long lError)
        {
            XmlDocument oUpdateTrxsPpal = new XmlDocument();
            XmlNode oACT;
            XmlAttribute _XmlAtribute;
            // This read uses its own connection. A read or parse failure leaves lError nonzero,
            // which is how crearActividadProceso detects it.
            XmlDocument xmlTrxsPpal = GetTrxPPalFromM3GENERALESByName("DEFAULT", ref sError, ref lError);
            if (lError != 0)
            {
                // The XML says code 2, while lError keeps the code from the failed read.
                oUpdateTrxsPpal.LoadXml("<RESPUESTA><ERROR>2</ERROR><DESCRIPCION>" + "Error al obtener informacion de m3generales." + "</DESCRIPCION></RESPUESTA>");
                return oUpdateTrxsPpal;
            }
            // The lookup compares the TRX attribute with IdProceso; IDTRX is only written, never
            // compared.
            if (buscarTrxPorProceso(xmlTrxsPpal, oM3TActividadesProcesos.IdProceso) == null)
            {
                oACT = xmlTrxsPpal.CreateElement("TRX");
                _XmlAtribute = xmlTrxsPpal.CreateAttribute("IDTRX");
                _XmlAtribute.Value = oM3TActividadesProcesos.IdTrx;
                oACT.Attributes.Append(_XmlAtribute);

                _XmlAtribute = xmlTrxsPpal.CreateAttribute("TRX");
                _XmlAtribute.Value = oM3TActividadesProcesos.IdProceso;
                oACT.Attributes.Append(_XmlAtribute);
                // The element is appended as the last child of the root element. ImportNode adds a
                // copy of oACT created by the same document.
                xmlTrxsPpal.DocumentElement.AppendChild(xmlTrxsPpal.ImportNode(oACT, true));

                // Writes the whole updated XML back under the same DEFAULT name. lError and sError
                // then reflect that UPDATE.
                oUpdateTrxsPpal = updateTrxsPpal("DEFAULT", xmlTrxsPpal, ref sError, ref lError);
            }
            else
            {
                oUpdateTrxsPpal.LoadXml("<RESPUESTA><ERROR>1</ERROR><DESCRIPCION>" + "Ya existe un proceso." + "</DESCRIPCION></RESPUESTA>");
            }
            return oUpdateTrxsPpal;
        }

        /// <summary>
        /// Returns the first /TRXPPAL/TRX element whose TRX attribute equals idProceso, or null.
        /// The root element must be TRXPPAL for anything to match. A null idProceso is compared as
        /// "", so it matches an element with TRX="".
        /// </summary>
        private static XmlNode buscarTrxPorProceso(XmlDocument xmlTrxsPpal, string idProceso)
        {
            string lsIdProceso = idProceso ?? "";
            foreach (XmlNode loTrx in xmlTrxsPpal.SelectNodes("/TRXPPAL/TRX"))
            {
                XmlAttribute loAtributo = loTrx.Attributes["TRX"];
                if (loAtributo != null && loAtributo.Value == lsIdProceso)
                {
                    return loTrx;
                }
            }
            return null;
        }

        /// <summary>
        /// Reads the TrxsPPal XML of the M3GENERALES row with the given name, on its own
        /// connection. A SQL error sets lError to the SQL error number and sError to its message. A
        /// missing row or empty value gives "", which LoadXml rejects, so the outer catch sets 9999
        /// when the code was still 0 and returns a RESPUESTA error document.
        /// </summary>
        private XmlDocument GetTrxPPalFromM3GENERALESByName(string sName, ref string sError, ref long lError)
        {
            XmlDocument xmlTrxsPpal = new XmlDocument();
            try
            {
                GSQL loSQL = new GSQL(gsConexion);
                SqlCommand loCmdEjecutar = loSQL.crearComando(ref lError, ref sError);
                SqlParameter parametro = new SqlParameter();
                string lsSQL = @"SELECT TrxsPPal 
                                FROM M3GENERALES WITH(NOLOCK) WHERE IdLorrinix =@IDKATIOS
                                AND Nombre =@NOMBRE";
                loCmdEjecutar.Parameters.Clear();
                loCmdEjecutar.CommandType = System.Data.CommandType.Text;
                loCmdEjecutar.CommandText = lsSQL;
                parametro = loCmdEjecutar.Parameters.Add("@IDKATIOS", System.Data.SqlDbType.VarChar); parametro.Value = gsIdkatios ?? "";
                parametro = loCmdEjecutar.Parameters.Add("@NOMBRE", System.Data.SqlDbType.VarChar); parametro.Value = sName ?? "";
                string idTrx;
                try
                {
                    if (loCmdEjecutar.Connection.State != System.Data.ConnectionState.Open)
                    {
                        loCmdEjecutar.Connection.Open();
                    }
                    // ExecuteScalar returns null when there is no row, and Convert.ToString turns
                    // that into "".
                    idTrx = Convert.ToString(loCmdEjecutar.ExecuteScalar());
                }
                catch (SqlException ex)
                {
                    // After a SQL error the text is set to "", so LoadXml below throws, and the
                    // outer catch keeps this SQL error number instead of 9999.
                    lError = ex.Number;
                    sError = ex.Message;
                    idTrx = "";
                }
                loSQL.closeConnection();
                xmlTrxsPpal.LoadXml(idTrx);
            }
            catch
            {
                // Callers decide by lError, not by the document's shape, because this error
                // document is a RESPUESTA root rather than TRXPPAL.
                lError = lError == 0 ? 9999 : lError;
                xmlTrxsPpal.LoadXml("<RESPUESTA><ERROR>9999</ERROR><DESCRIPCION>" + "ERROR NO CONTROLADO GetIdTrxPPalByName" + "</DESCRIPCION></RESPUESTA>");
            }
            return xmlTrxsPpal;
        }

        /// <summary>
        /// Returns the TRXCuentas XML stored for one transaction id. A NULL column comes back as an
        /// empty RESPUESTA element thanks to ISNULL. A missing row or any failure gives the 9999
        /// error document, and no error code is given back to the caller.
        /// </summary>
        public XmlDocument GetXMLDBCR(string sIdTrx)
        {
            XmlDocument xmlTrxsPpal;
            string sError = "";
            long lError = 0;
            xmlTrxsPpal = new XmlDocument();
            try
            {
                GSQL loSQL = new GSQL(gsConexion);
                SqlCommand loCmdEjecutar = loSQL.crearComando(ref lError, ref sError);
                SqlParameter parametro = new SqlParameter();
                string lsSQL = @"SELECT ISNULL(TRXCuentas, '<RESPUESTA />') 
                                FROM TRX WITH(NOLOCK) WHERE IdLorrinix =@IDKATIOS
                                AND IDTrx =@IDTRX";
                loCmdEjecutar.Parameters.Clear();
                loCmdEjecutar.CommandType = System.Data.CommandType.Text;
                loCmdEjecutar.CommandText = lsSQL;
                parametro = loCmdEjecutar.Parameters.Add("@IDKATIOS", System.Data.SqlDbType.VarChar); parametro.Value = gsIdkatios ?? "";
                parametro = loCmdEjecutar.Parameters.Add("@IDTRX", System.Data.SqlDbType.VarChar); parametro.Value = sIdTrx ?? "";
                if (loCmdEjecutar.Connection.State != System.Data.ConnectionState.Open)
                {
                    loCmdEjecutar.Connection.Open();
                }
                string xmlDBCR = Convert.ToString(loCmdEjecutar.ExecuteScalar());
                loSQL.closeConnection();
                // A missing row gives "" here, LoadXml throws, and the catch loads the error
                // document.
                xmlTrxsPpal.LoadXml(xmlDBCR);
            }
            catch
            {
                xmlTrxsPpal.LoadXml("<RESPUESTA><ERROR>9999</ERROR><DESCRIPCION>" + "ERROR NO CONTROLADO GetIdTrxPPalByName" + "</DESCRIPCION></RESPUESTA>");
            }
            return xmlTrxsPpal;
        }

        /// <summary>
        /// Overwrites TrxsPPal of the named M3GENERALES row with the given XML, on its own
        /// connection and outside any transaction. A SQL error gives its error number and message,
        /// in both the XML and the ref values.
        /// </summary>
        private XmlDocument updateTrxsPpal(string sName, XmlDocument xTrxsPpal, ref string sError, ref long lError)
        {
            XmlDocument xmlRespuesta = new XmlDocument();
            try
            {
                GSQL loSQL = new GSQL(gsConexion);
                SqlCommand loCmdEjecutar = loSQL.crearComando(ref lError, ref sError);
                SqlParameter parametro = new SqlParameter();
                string lsSQL = @" update M3GENERALES set TrxsPPal=@TRXSPPAL where IdLorrinix =@IDKATIOS
                                and Nombre=@NOMBRE ";
                loCmdEjecutar.Parameters.Clear();
                loCmdEjecutar.CommandType = System.Data.CommandType.Text;
                loCmdEjecutar.CommandText = lsSQL;
                // The whole document is stored through OuterXml, so the new TRX element added by
                // UpdateTrxsPpal is written together with the existing ones.
                parametro = loCmdEjecutar.Parameters.Add("@TRXSPPAL", System.Data.SqlDbType.VarChar); parametro.Value = xTrxsPpal.OuterXml;
                parametro = loCmdEjecutar.Parameters.Add("@IDKATIOS", System.Data.SqlDbType.VarChar); parametro.Value = gsIdkatios ?? "";
                parametro = loCmdEjecutar.Parameters.Add("@NOMBRE", System.Data.SqlDbType.VarChar); parametro.Value = sName ?? "";
                bool lbResultado;
                try
                {
                    if (loCmdEjecutar.Connection.State != System.Data.ConnectionState.Open)
                    {
                        loCmdEjecutar.Connection.Open();
                    }
                    loCmdEjecutar.ExecuteNonQuery();
                    lbResultado = true;
                }
                catch (SqlException ex)
                {
                    lError = ex.Number;
                    sError = ex.Message;
                    lbResultado = false;
                }
                loSQL.closeConnection();
                if (lbResultado)
                {
                    xmlRespuesta.LoadXml("<RESPUESTA><ERROR>0</ERROR><DESCRIPCION></DESCRIPCION></RESPUESTA>");
                }
                else
                {
                    xmlRespuesta.LoadXml("<RESPUESTA><ERROR>" + lError + "</ERROR><DESCRIPCION>" + sError + "</DESCRIPCION></RESPUESTA>");
                }
            }
            catch
            {
                xmlRespuesta.LoadXml("<RESPUESTA><ERROR>9999</ERROR><DESCRIPCION>" + "ERROR NO CONTROLADO GetIdTrxPPalByName" + "</DESCRIPCION></RESPUESTA>");
            }
            return xmlRespuesta;
        }

        /// <summary>
        /// Loads one process definition by id through the V2 reader and turns it into an
        /// M3TActividadesProcesos. IdTrx is filled from the TrxsPPal list of the DEFAULT row. A
        /// procedure error returns null.
        /// </summary>
        public M3TActividadesProcesos get_M3TActividadesProcesosByIdProceso(string idProceso)
        {
            GSQL loSQL = new GSQL(gsConexion);
            long ldError = 0;
            string lsError = string.Empty;
            M3TActividadesProcesos oM3TAP;
            System.Xml.XmlDocument loXMLTActividades = new System.Xml.XmlDocument(), loxmlResultado = new XmlDocument();

            System.Data.SqlClient.SqlCommand loCmdEjecutar = loSQL.crearComando(ref ldError, ref lsError);
            System.Data.SqlClient.SqlParameter loParametro = new SqlParameter();
            // SP de Mantenimiento
            loCmdEjecutar.CommandType = System.Data.CommandType.StoredProcedure;
            loCmdEjecutar.CommandText = "get_M3TActividadesProcesosByIdProceso";
            loParametro = loCmdEjecutar.Parameters.Add("@IDKATIOS", System.Data.SqlDbType.VarChar); loParametro.Value = gsIdkatios;
            loParametro = loCmdEjecutar.Parameters.Add("@IDPROCESO", System.Data.SqlDbType.VarChar); loParametro.Value = idProceso;
            loXMLTActividades = loSQL.sql_SeleccionRegistrosXMLExplicitV2(loCmdEjecutar, ref ldError, ref lsError, false, false);
            loSQL.closeConnection();

            if (ldError != 0) //Si Hubo Error
            {
                return null;
            }
            else
            {
                // RESPUESTA must wrap exactly one element, because its inner XML is parsed as a
                // document of its own. There is no try here, so a parse failure reaches the caller
                // as an exception.
                loxmlResultado.LoadXml(loXMLTActividades.SelectSingleNode("RESPUESTA").InnerXml);
                oM3TAP = new M3TActividadesProcesos();
                oM3TAP = oM3TAP.desSerializarM3TActividadesProcesos(loxmlResultado);
                // IdTrx is not read from the procedure answer; it comes from the TRX entry whose
                // TRX attribute matches the process id, and may be null.
                oM3TAP.IdTrx = retomarIdFromTrxPpal(oM3TAP.IdProceso);
                return oM3TAP;
            }
        }

        /// <summary>
        /// Finds the IDTRX attribute of the TRX entry for a process in the DEFAULT TrxsPPal XML. It
        /// returns null when that XML cannot be read or when no entry matches.
        /// </summary>
        public string retomarIdFromTrxPpal(string idProceso)
        {
            XmlDocument loAllTrxPpal;
            XmlNode loNode;
            string lsIdTrx;
            long ldError = 0;
            string lsError = string.Empty;
            loAllTrxPpal = GetTrxPPalFromM3GENERALESByName("DEFAULT", ref lsError, ref ldError);//Error controlado, si existe error falla la consulta terminal
            if (ldError != 0)//se controla error por el control que se tiene con el SP 
            {
                return null;
            }
            loNode = buscarTrxPorProceso(loAllTrxPpal, idProceso);
            if (loNode != null)
            {
                 // Throws if the matching TRX element has no IDTRX attribute; entries added by
                 // UpdateTrxsPpal always carry one.
                 lsIdTrx = loNode.Attributes["IDTRX"].Value;
            }else
            {
                return null;
            }
            return lsIdTrx;
        }

        /// <summary>
        /// Returns the actions allowed for one origin-to-destination transition of a process,
        /// deserialized from the V2 answer. On a procedure error or exception it returns an empty
        /// list, so callers cannot tell a failure from a transition that has no actions.
        /// </summary>
        public ListAccionesProceso getAccionesByProceso(string sIDProceso, string sEstadoOri, string sSubEstadoOri, string sEstadoDes, string sSubEstadoDes)
        {
            long lError = 0;
            string sError = "";
            XmlDocument xmlResultado = new XmlDocument();
            GSQL loSQL = new GSQL(gsConexion);
            SqlCommand loCmdEjecutar = loSQL.crearComando(ref lError, ref sError);
            ListAccionesProceso oLAccionesProceso = new ListAccionesProceso();
            try
            {
                // Ejecutar el SP
                SqlParameter parametro = new SqlParameter();
                loCmdEjecutar.Parameters.Clear();
                loCmdEjecutar.CommandType = System.Data.CommandType.StoredProcedure;
                loCmdEjecutar.CommandText = "getAccionesByProceso";
                parametro = loCmdEjecutar.Parameters.Add("@IDKATIOS", System.Data.SqlDbType.VarChar); parametro.Value = gsIdkatios;
                parametro = loCmdEjecutar.Parameters.Add("@IDPROCESO", System.Data.SqlDbType.VarChar); parametro.Value = sIDProceso;
                parametro = loCmdEjecutar.Parameters.Add("@ESTOrigen", System.Data.SqlDbType.VarChar); parametro.Value = sEstadoOri;
                parametro = loCmdEjecutar.Parameters.Add("@SubEstOr", System.Data.SqlDbType.VarChar); parametro.Value = sSubEstadoOri;
                parametro = loCmdEjecutar.Parameters.Add("@EstDestino", System.Data.SqlDbType.VarChar); parametro.Value = sEstadoDes;
                parametro = loCmdEjecutar.Parameters.Add("@SubEstadoDes", System.Data.SqlDbType.VarChar); parametro.Value = sSubEstadoDes;
                xmlResultado = loSQL.sql_SeleccionRegistrosXMLExplicitV2(loCmdEjecutar, ref lError, ref sError, false, false);
                if (lError != 0) //Si Hubo Error
                {
                    xmlResultado = new XmlDocument();
                    xmlResultado.LoadXml("<RESPUESTA><ERROR>" + lError + "</ERROR><DESCRIPCION>" + sError + "</DESCRIPCION></RESPUESTA>");
                    oLAccionesProceso = new ListAccionesProceso();
                }
                else
                {
                    // serializarFromXML builds the list from the whole V2 answer, RESPUESTA root
                    // included.
                    oLAccionesProceso = oLAccionesProceso.serializarFromXML(xmlResultado);
                }
            }
            catch (Exception ex)
            {
                lError = lError == 0 ? 9999 : lError; ;
                xmlResultado = new XmlDocument();
                xmlResultado.LoadXml("<RESPUESTA><ERROR>9999</ERROR><DESCRIPCION>" + ex.Message + "</DESCRIPCION></RESPUESTA>");
                oLAccionesProceso = new ListAccionesProceso();
            }
            //** Cerrar conexioes
            loSQL.closeConnection();
            return oLAccionesProceso;
        }
        
        
        

        /// <summary>
        /// Returns the destination states for one record, process and profile as the V2 answer of
        /// sf_getEstadoDestinoByIdM3. Entry and exit are written to the trace.
        /// </summary>
        public XmlDocument getEstadoDestinoByIdM3(string idProceso, string idM3, string perfil)
        {
		    Trace.we7Trace.GetInstance.escribir(0, "getEstadoDestinoByIdM3: RN", "Entra");
            XmlDocument xmlRespuesta = new XmlDocument();
            string sError = "";
            long lError = 0;
            GSQL loSQL = new GSQL(gsConexion);
            SqlCommand loCmdEjecutar = loSQL.crearComando(ref lError, ref sError);
            try
            {   // Ejecutar el SP
                SqlParameter parametro = new SqlParameter();
                loCmdEjecutar.Parameters.Clear();
                loCmdEjecutar.CommandType = System.Data.CommandType.StoredProcedure;
                loCmdEjecutar.CommandText = "sf_getEstadoDestinoByIdM3";
                parametro = loCmdEjecutar.Parameters.Add("@IDKATIOS", System.Data.SqlDbType.VarChar); parametro.Value = gsIdkatios;
                parametro = loCmdEjecutar.Parameters.Add("@IDM3", System.Data.SqlDbType.VarChar); parametro.Value = idM3;
                parametro = loCmdEjecutar.Parameters.Add("@IDPROCESO", System.Data.SqlDbType.VarChar); parametro.Value = idProceso;
                parametro = loCmdEjecutar.Parameters.Add("@PERFIL", System.Data.SqlDbType.VarChar); parametro.Value = perfil;

                xmlRespuesta = loSQL.sql_SeleccionRegistrosXMLExplicitV2(loCmdEjecutar, ref lError, ref sError, false, false);
                if (lError != 0) //Si Hubo Error
                {
                    // The failing answer's content is replaced by an error document with code 999,
                    // whatever code the procedure reported; an exception below gives the same 999
                    // shape with the exception message.
                    xmlRespuesta.LoadXml("<RESPUESTA><ERROR>999</ERROR><DESCRIPCION>" + sError + "</DESCRIPCION></RESPUESTA>");
                }
		        Trace.we7Trace.GetInstance.escribir(0, "getEstadoDestinoByIdM3: RN", "Sale");
            }
            catch (Exception ex)
            {
                Trace.we7Trace.GetInstance.escribir(0, "getEstadoDestinoByIdM3: RN", "Error:" + ex.Message);
                xmlRespuesta.LoadXml("<RESPUESTA><ERROR>999</ERROR><DESCRIPCION>" + ex.Message + "</DESCRIPCION></RESPUESTA>");
            }
            //** Cerrar conexioes
            loSQL.closeConnection();
            return xmlRespuesta;
        }

        /// <summary>
        /// Returns the tracking data for one process and record as a JObject. The parsed JSON is
        /// stored under "data" when rows come back, and the message under "Error" on failure. With
        /// no rows the object is empty.
        /// </summary>
        public JObject getTrackingProceso(string idProceso, string ctivo)
        {
            Trace.we7Trace.GetInstance.escribir(0, "getTrackingProceso: RN", "Entra");
            Newtonsoft.Json.Linq.JObject joResult = new Newtonsoft.Json.Linq.JObject();
            string sError = "";
            long lError = 0;
            GSQL loSQL = new GSQL(gsConexion);
            SqlCommand loCmdEjecutar = loSQL.crearComando(ref lError, ref sError);
            try
            {   
                // Ejecutar el SP
                SqlParameter parametro = new SqlParameter();
                loCmdEjecutar.Parameters.Clear();
                loCmdEjecutar.CommandType = System.Data.CommandType.StoredProcedure;
                loCmdEjecutar.CommandText = "SF_GET_TRACKING_PROCESO";
                parametro = loCmdEjecutar.Parameters.Add("@IDKATIOS", System.Data.SqlDbType.VarChar); parametro.Value = gsIdkatios;
                parametro = loCmdEjecutar.Parameters.Add("@IDPROCESO", System.Data.SqlDbType.VarChar); parametro.Value = idProceso;
                parametro = loCmdEjecutar.Parameters.Add("@CTIVO", System.Data.SqlDbType.VarChar); parametro.Value = ctivo;
                // If the helper reports an error, the check after ExecuteReader throws it, so the
                // result holds "Error" instead of "data".
                loSQL.sql_EjecutaSPQuery(loCmdEjecutar, ref lError, ref sError);
                SqlDataReader drd = loCmdEjecutar.ExecuteReader();
                if (lError != 0) throw new Exception(sError);
                if (drd.HasRows)
                {
                    string json = "";
                    // The first column of every row is appended in order, so a JSON text split
                    // across several rows is parsed as one. For example, rows {"a": and 1} give
                    // {"a":1}.
                    while (drd.Read())
                        json += drd.GetString(0);
                    joResult["data"] = Newtonsoft.Json.Linq.JToken.Parse(json);
                }
                drd.Close();

                Trace.we7Trace.GetInstance.escribir(0, "getTrackingProceso: RN", "Sale");
            }
            catch (Exception ex)
            {
                Trace.we7Trace.GetInstance.escribir(0, "getTrackingProceso: RN", "Error:" + ex.Message);
                // The error message goes into the same object that is returned, so callers should
                // test for the Error key before reading data.
                joResult["Error"] = ex.Message;
            }
            //** Cerrar conexioes
            loSQL.closeConnection();
            return joResult;
        }
        #endregion
    }

}
