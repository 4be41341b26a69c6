/*
 * Serves cash-closing totals, the price-list header lookup and integration column lookups, along
 * with the location-change actions and the payment, sale and registration steps of an RNM3
 * process. The closing and price-list lookups each open their own GSQL on gsConexion and run a
 * stored procedure whose first parameter is gsIdkatios. They close the connection and return
 * either the helper's result or a RESPUESTA document with ERROR and DESCRIPCION. The process steps
 * instead receive an SqlCommand and GSQL from the caller and share that command, clearing its
 * Parameters around each statement. They report back through ref lError/sError or a RESPUESTA
 * where ERROR "0" lets the next step run. procesarVentaM3 chains these steps in a fixed order:
 * diary update, TRX selection, accounting, bridge-account marking, then the sale.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Data.SqlClient;
using System.Security.Cryptography;
using System.Text;
using System.Xml;
using M3.Models.Procesamiento;
using M3.Models.Registro;
using M3.Negocio.Acciones.OTClasificaciones;
using M3.Negocio.Pago;
using M3.Negocio.Proceso;
using M3.Negocio.Proceso.Eventos;
using M3.Negocio.Registro;
using M3.Negocio.Ventas;
using Newtonsoft.Json.Linq;
using RenveRex;
using ServGenerales.Models.BPM;
using System.ServiceModel.Security;
using System.Net.Http.Headers;
using Trace;
using ServGenerales;
using System.Web.Http;

namespace M3.Negocio
{
    public partial class RNM3
    {
        #region " Metodos Modificados V17.0 "

        /// <summary>
        /// Runs ADMIN_GETCIERRECAJA for one location, process and date, and returns the rows as
        /// built by sql_SeleccionRegistrosXMLExplicit. Errors and empty results are folded into the
        /// same RESPUESTA shape, so callers only ever inspect one document.
        /// </summary>
        public XmlDocument getCierresxUbicacion(String ubicacion, String idProceso, String fecha)
        {
            String sError = "";
            long lerror = 0;
            XmlDocument xdRespMultiple = new XmlDocument();
            WE8Persistencia.GSQL loSQL = new WE8Persistencia.GSQL(gsConexion);
            SqlCommand oCmdEjecutar = loSQL.crearComando(ref lerror, ref sError);
            SqlParameter oPrm;
            oCmdEjecutar.Parameters.Clear();
            oCmdEjecutar.CommandType = CommandType.StoredProcedure;
            oCmdEjecutar.CommandText = "ADMIN_GETCIERRECAJA";
            oPrm = oCmdEjecutar.Parameters.Add("@IDKATIOS", SqlDbType.VarChar);
            oPrm.Value = gsIdkatios;
            oPrm = oCmdEjecutar.Parameters.Add("@IDUBIC", SqlDbType.VarChar);
            oPrm.Value = ubicacion;
            oPrm = oCmdEjecutar.Parameters.Add("@IDPROCESO", SqlDbType.VarChar);
            oPrm.Value = idProceso;
            oPrm = oCmdEjecutar.Parameters.Add("@FECHA", SqlDbType.Date);
            // The date arrives as a string and is given to a Date parameter, so it is converted
            // only when the command runs, not here.
            oPrm.Value = fecha;
            xdRespMultiple = loSQL.sql_SeleccionRegistrosXMLExplicit(oCmdEjecutar, ref lerror, ref sError, false, false);
            loSQL.closeConnection();

            // The || short-circuits, so the result's /RESPUESTA node is read only when lerror is
            // 0. In that case the helper's document must have a RESPUESTA root, because
            // HasChildNodes is read without a null check. A root with no children is treated as
            // "no rows" and reported as code 1001.
            if (lerror != 0 || (lerror == 0 && !xdRespMultiple.SelectSingleNode("/RESPUESTA").HasChildNodes))
            {
                // The helper's document is discarded and rebuilt, so a caller never receives
                // partial rows together with an error.
                xdRespMultiple = new XmlDocument();
                if (lerror != 0)
                    xdRespMultiple.LoadXml("<RESPUESTA><ERROR>" + lerror + "</ERROR><DESCRIPCION>" + sError + "</DESCRIPCION></RESPUESTA>");
                else
                    xdRespMultiple.LoadXml("<RESPUESTA><ERROR>1001</ERROR><DESCRIPCION>CONSULTA SIN REGISTROS - getCierresxUbicacion</DESCRIPCION></RESPUESTA>");
            }

            return xdRespMultiple;
        }

        /// <summary>
        /// Returns the cash closings of every location of the company for one process and date:
        /// the location lookup with location "-1", the value the lookups take for all locations.
        /// </summary>
        public XmlDocument getCierresxEmpresa(String idProceso, String fecha)
        {
            return getCierresxUbicacion("-1", idProceso, fecha);
        }

        /// <summary>
        /// Same query-and-wrap pattern as getCierresxUbicacion, using M3_TOTALESCIERRECAJA. It
        /// filters by location, hub and user over the datetime range dFechaI to dFechaF.
        /// </summary>
        public XmlDocument getTotalesCierreCaja(String ubicacion, string hub, string usuario, string dFechaI, string dFechaF)
        {
            String sError = "";
            long lerror = 0;
            XmlDocument xdRespMultiple = new XmlDocument();
            WE8Persistencia.GSQL loSQL = new WE8Persistencia.GSQL(gsConexion);
            SqlCommand oCmdEjecutar = loSQL.crearComando(ref lerror, ref sError);
            SqlParameter oPrm;

            oCmdEjecutar.Parameters.Clear();
            oCmdEjecutar.CommandType = CommandType.StoredProcedure;
            oCmdEjecutar.CommandText = "M3_TOTALESCIERRECAJA";
            oPrm = oCmdEjecutar.Parameters.Add("@IDKATIOS", SqlDbType.VarChar);
            oPrm.Value = gsIdkatios;
            oPrm = oCmdEjecutar.Parameters.Add("@UBICACION", SqlDbType.VarChar);
            oPrm.Value = ubicacion;
            oPrm = oCmdEjecutar.Parameters.Add("@HUB", SqlDbType.VarChar);
            oPrm.Value = hub;
            oPrm = oCmdEjecutar.Parameters.Add("@USUARIO", SqlDbType.VarChar);
            oPrm.Value = usuario;
            // Both range ends are strings bound to DateTime parameters, so they are converted only
            // at execution time.
            oPrm = oCmdEjecutar.Parameters.Add("@FECHAI", SqlDbType.DateTime);
            oPrm.Value = dFechaI;
            oPrm = oCmdEjecutar.Parameters.Add("@FECHAF", SqlDbType.DateTime);
            oPrm.Value = dFechaF;
            xdRespMultiple = loSQL.sql_SeleccionRegistrosXMLExplicit(oCmdEjecutar, ref lerror, ref sError, false, false);
            loSQL.closeConnection();

            // Applies the same rule as the closing lookup: a helper error keeps its code and text,
            // and an empty RESPUESTA root becomes code 1001.
            if (lerror != 0 || (lerror == 0 && !xdRespMultiple.SelectSingleNode("/RESPUESTA").HasChildNodes))
            {
                xdRespMultiple = new XmlDocument();
                if (lerror != 0)
                    xdRespMultiple.LoadXml("<RESPUESTA><ERROR>" + lerror + "</ERROR><DESCRIPCION>" + sError + "</DESCRIPCION></RESPUESTA>");
                else
                    xdRespMultiple.LoadXml("<RESPUESTA><ERROR>1001</ERROR><DESCRIPCION>CONSULTA SIN REGISTROS - getTotalesCierreCaja</DESCRIPCION></RESPUESTA>");
            }

            return xdRespMultiple;
        }

		/// <summary>
		/// Metodo para la consulta de totales ventas en una ubicacion
		/// </summary>
		/// <param name="ubicacion">Codigo de ubicacion</param>
		/// <param name="dFecha">Fecha a consultar</param>
		/// <returns>Datos consultados</returns>
		public JObject getTotalesCierreOperativo(string ubicacion, string dFecha)
        {
            // Entry, error and exit are traced at the BAJO level under this method's name.
            Trace.we7Trace.GetInstance.escribir((int)we7Trace.NIVEL.BAJO, "getTotalesCierreOperativo", "Entro");
            String sError = "";
			long lerror = 0;
			JObject jsonResponse = new JObject();
            WE8Persistencia.GSQL loSQL = new WE8Persistencia.GSQL(gsConexion);
            SqlCommand oCmdEjecutar = loSQL.crearComando(ref lerror, ref sError);
            SqlParameter oPrm;
            // Unlike the XML lookups, failures are not wrapped as RESPUESTA. They become an
            // "Error" key on the returned JObject.
            try
            {
                oCmdEjecutar.Parameters.Clear();
                oCmdEjecutar.CommandType = CommandType.StoredProcedure;
                oCmdEjecutar.CommandText = "M3_TOTALESCIERREOPERATIVO";
                oPrm = oCmdEjecutar.Parameters.Add("@IDKATIOS", SqlDbType.VarChar);
                oPrm.Value = gsIdkatios;
                oPrm = oCmdEjecutar.Parameters.Add("@UBICACION", SqlDbType.VarChar);
                oPrm.Value = ubicacion;
                oPrm = oCmdEjecutar.Parameters.Add("@FECHA", SqlDbType.Date);
                oPrm.Value = dFecha;


                // The GSQL helper fills lerror and sError. The rows used below come from a
                // separate ExecuteReader on the same command, and lerror is checked only after
                // that reader has been opened.
                loSQL.sql_EjecutaSPQuery(oCmdEjecutar, ref lerror, ref sError);
                SqlDataReader resultados = oCmdEjecutar.ExecuteReader();

                if (lerror != 0)
                {
                    // Turning a helper error into an exception sends it to the catch, which is the
                    // only place an "Error" key is added.
                    throw new Exception("Error en comando: " + sError);
                }
                // When there are no rows, neither "data" nor "Error" is set. Callers must treat an
                // empty JObject as "nothing found".
                if (resultados.HasRows)
                {
                    string res = "";
                    // Column 0 of every row is concatenated in order before parsing, so JSON text
                    // returned in chunks is rebuilt whole. For example, rows "[{\"a\":1}," and
                    // "{\"a\":2}]" join into a two-element array.
                    while (resultados.Read())
                    {
                        res += resultados.GetString(0);
                    }
                    // JToken.Parse throws on text that is not valid JSON. The catch then reports
                    // the parse message as "Error".
                    jsonResponse["data"] = JToken.Parse(res);
                }
                resultados.Close();
            }
            catch (Exception e)
            {
                Trace.we7Trace.GetInstance.escribir((int)we7Trace.NIVEL.BAJO, "getTotalesCierreOperativo", "Error: " + e.Message);
                jsonResponse.Add("Error", "Error no controlado. " + e.Message);
            }
            Trace.we7Trace.GetInstance.escribir((int)we7Trace.NIVEL.BAJO, "getTotalesCierreOperativo", "Salio");
            // The connection is closed after the try/catch, so it is closed on both the success
            // path and the caught-error path.
            loSQL.closeConnection();
            return jsonResponse;
        }

        /// <summary>
        /// Metodo para la consulta de totales ventas en una ubicacion
        /// </summary>
        /// <param name="ubicacion">Codigo de ubicacion</param>
        /// <param name="dFecha">Fecha a consultar</param>
        /// <returns>Datos consultados</returns>
        public JObject getTotalesCierreXHub(string ubicacion, string dFecha)
        {
            // Same flow as getTotalesCierreOperativo, using M3_TOTALESCIERREXHUB. Its trace
            // entries carry the getTotalesCierreOperativo label, so log searches for this method
            // must use that name.
            Trace.we7Trace.GetInstance.escribir((int)we7Trace.NIVEL.BAJO, "getTotalesCierreOperativo", "Entro");
            String sError = "";
            long lerror = 0;
            JObject jsonResponse = new JObject();
            WE8Persistencia.GSQL loSQL = new WE8Persistencia.GSQL(gsConexion);
            SqlCommand oCmdEjecutar = loSQL.crearComando(ref lerror, ref sError);
            SqlParameter oPrm;
            try
            {
                oCmdEjecutar.Parameters.Clear();
                oCmdEjecutar.CommandType = CommandType.StoredProcedure;
                oCmdEjecutar.CommandText = "M3_TOTALESCIERREXHUB";
                oPrm = oCmdEjecutar.Parameters.Add("@IDKATIOS", SqlDbType.VarChar);
                oPrm.Value = gsIdkatios;
                oPrm = oCmdEjecutar.Parameters.Add("@UBICACION", SqlDbType.VarChar);
                oPrm.Value = ubicacion;
                oPrm = oCmdEjecutar.Parameters.Add("@FECHA", SqlDbType.Date);
                oPrm.Value = dFecha;


                loSQL.sql_EjecutaSPQuery(oCmdEjecutar, ref lerror, ref sError);
                SqlDataReader resultados = oCmdEjecutar.ExecuteReader();

                if (lerror != 0)
                {
                    throw new Exception("Error en comando: " + sError);
                }
                if (resultados.HasRows)
                {
                    // Rows are concatenated from column 0 before parsing, exactly as in
                    // getTotalesCierreOperativo.
                    string res = "";
                    while (resultados.Read())
                    {
                        res += resultados.GetString(0);
                    }
                    // Only a successful parse sets "data". A parse failure lands in the catch as
                    // an "Error" entry.
                    jsonResponse["data"] = JToken.Parse(res);
                }
                resultados.Close();
            }
            catch (Exception e)
            {
                Trace.we7Trace.GetInstance.escribir((int)we7Trace.NIVEL.BAJO, "getTotalesCierreOperativo", "Error: " + e.Message);
                jsonResponse.Add("Error", "Error no controlado. " + e.Message);
            }
            Trace.we7Trace.GetInstance.escribir((int)we7Trace.NIVEL.BAJO, "getTotalesCierreOperativo", "Salio");
            loSQL.closeConnection();
            return jsonResponse;
        }

        #endregion


        #region " Metodos De M3 ListasPrecio Migracion V17.0 "

        /// <summary>
        /// Reads the price-list configuration for a location through M3_GetConfigLP. It wraps the
        /// result in the shared RESPUESTA error scheme.
        /// </summary>
        public XmlDocument GetEncabezadoListasPrecio(String ubicacion) {
            String sError = "";
            long lerror = 0;
            XmlDocument xdRespMultiple = new XmlDocument();
            WE8Persistencia.GSQL loSQL = new WE8Persistencia.GSQL(gsConexion);
            SqlCommand oCmdEjecutar = loSQL.crearComando(ref lerror, ref sError);
            SqlParameter oPrm;

            oCmdEjecutar.Parameters.Clear();
            oCmdEjecutar.CommandType = CommandType.StoredProcedure;
            oCmdEjecutar.CommandText = "M3_GetConfigLP";
            oPrm = oCmdEjecutar.Parameters.Add("@IDKATIOS", SqlDbType.VarChar);
            oPrm.Value = gsIdkatios;
            oPrm = oCmdEjecutar.Parameters.Add("@UBICACION", SqlDbType.VarChar);
            oPrm.Value = ubicacion;

            xdRespMultiple = loSQL.sql_SeleccionRegistrosXMLExplicit(oCmdEjecutar, ref lerror, ref sError, false, false);
            loSQL.closeConnection();

            // An empty result yields code 1001 whose description text matches the one used by
            // getTotalesCierreCaja. The code, not the text, identifies the case.
            if (lerror != 0 || (lerror == 0 && !xdRespMultiple.SelectSingleNode("/RESPUESTA").HasChildNodes))
            {
                xdRespMultiple = new XmlDocument();
                if (lerror != 0)
                    xdRespMultiple.LoadXml("<RESPUESTA><ERROR>" + lerror + "</ERROR><DESCRIPCION>" + sError + "</DESCRIPCION></RESPUESTA>");
                else
                    xdRespMultiple.LoadXml("<RESPUESTA><ERROR>1001</ERROR><DESCRIPCION>CONSULTA SIN REGISTROS - getTotalesCierreCaja</DESCRIPCION></RESPUESTA>");
            }

            return xdRespMultiple;
        }

        #endregion




        #region " Trae informacion FRN "

        /// <summary>
        /// Standalone wrapper that builds its own GSQL and a command from crearTransaccion, then
        /// delegates to getInfoIntegracion. Its lError and sError are locals, so a failed read
        /// reaches the caller only through the returned string.
        /// </summary>
        public string traerInformacionIntegracion(string id, string columna)
        {
            long lError = 0;
            string sError = "";
            string sRes;

            WE8Persistencia.GSQL loSQL = new WE8Persistencia.GSQL(gsConexion);
            SqlCommand oCmdEjecutar = loSQL.crearTransaccion(ref lError, ref sError);

            sRes = getInfoIntegracion(id, columna, ref lError, ref sError, oCmdEjecutar, loSQL);
            loSQL.closeConnection();


            return sRes;
        }

        /// <summary>
        /// Returns one column of the Integraciones row linked to the M3FPInte row with this ID, for
        /// the current gsIdkatios. The join requires IdLorrinix, Conexion and Trx to match. It
        /// works on a command supplied by the caller and leaves that command with no parameters
        /// afterwards.
        /// </summary>
        public string getInfoIntegracion(string id, string columna, ref long lError, ref string sError, SqlCommand oCmdEjecutar, WE8Persistencia.GSQL loSQL)
        {
            // A column name cannot be a SQL parameter, so it is bracket-quoted with any ] doubled.
            // For example, columna "Url]x" becomes it.[Url]]x]. The NOLOCK hints let the read see
            // uncommitted rows.
            string sSQL = "SELECT it.[" + (columna ?? "").Replace("]", "]]") + "] FROM M3FPInte fpi WITH(NOLOCK)  INNER JOIN Integraciones it WITH(NOLOCK) ON it.IdLorrinix=fpi.IdLorrinix AND it.Conexion=fpi.Conexion AND it.Trx=fpi.Trx WHERE fpi.IdLorrinix=@IDKATIOS AND fpi.ID=@ID";
            // The command type is set explicitly because the shared command may have been left as
            // a stored-procedure call by an earlier step.
            oCmdEjecutar.CommandType = CommandType.Text;
            oCmdEjecutar.Parameters.Clear();
            oCmdEjecutar.Parameters.AddWithValue("@IDKATIOS", gsIdkatios ?? "");
            oCmdEjecutar.Parameters.AddWithValue("@ID", id ?? "");

            string sVAlor = loSQL.sql_SeleccionValor(sSQL, oCmdEjecutar, ref lError, ref sError);
            // Parameters are cleared after the read so the caller's next statement on the shared
            // command starts clean.
            oCmdEjecutar.Parameters.Clear();

            return sVAlor;
        }

        #endregion

        #region " Metodos de M3 [ ACCIONES ]"
        /// <summary>
        /// Metodo para moverse entre ubicaciones y su debido proceso
        /// </summary>
        /// <param name="oM3Procesos">Envio del objeto del proceso en curso</param>
        /// <returns>Respuesta exitosa o con error</returns>
        public XmlDocument ACCCambioUbic(String sIDDiario, ref M3Procesos oM3Procesos, List<AdicAccionesProc> oAdicionales, ref long lError, ref String sError, SqlCommand oCmdEjecutar, WE8Persistencia.GSQL loSQL)
        {
            // Any exception becomes code 9999 with a fixed description. lError and sError keep
            // whatever the failing call had set.
            XmlDocument xReturn = new XmlDocument();

            try
            {
                EventosBefore xEventosM3 = new EventosBefore();
                // The before-event runs first and may change oM3Procesos, since the process is
                // passed by ref.
                xEventosM3.CambioUbicacion(ref oM3Procesos, oAdicionales);
                // IdUbicPre is copied after the event, so it holds whichever IdUbic the event
                // left. M3AUFlujoTrabajo then uses the shared command and connection.
                oM3Procesos.M3FTrabajo.IdUbicPre = oM3Procesos.M3FTrabajo.IdUbic;
                xReturn = M3AUFlujoTrabajo(oM3Procesos, oCmdEjecutar, ref lError, ref sError, sIDDiario, loSQL);
            }
            catch (Exception)
            {
                xReturn = new XmlDocument();
                xReturn.LoadXml("<RESPUESTA><ERROR>9999</ERROR><DESCRIPCION>Error retomando informacion, para el pago directo.</DESCRIPCION></RESPUESTA>");
            }


            return xReturn;
        }






        /// <summary>
        /// Metodo para cambiar de ubicacion segun la ubicacion configurada en la M3Accion
        /// </summary>
        /// <param name="sIDDiario">Id del diario</param>
        /// <param name="oM3Procesos">Objeto del proceso</param>
        /// <param name="lError">Objeto del codigo del error</param>
        /// <param name="sError">Objeto de la descripcion del error</param>
        /// <param name="oCmdEjecutar">Objeto de la consulta</param>
        /// <param name="loSQL">Objeto del SQL </param>
        /// <returns>Registro exitoso o fallido del cambio de ubicacion</returns>
        public XmlDocument ACCCambioUbicXInventario(string sIDDiario, ref M3Procesos oM3Procesos, ref long lError, ref String sError, SqlCommand oCmdEjecutar, WE8Persistencia.GSQL loSQL)
        {
            XmlDocument xReturn = new XmlDocument();
            try
            {
                // The current location must be saved as IdUbicPre before IdUbic is overwritten.
                // Reversing these two lines would lose the prior location.
                oM3Procesos.M3FTrabajo.IdUbicPre = oM3Procesos.M3FTrabajo.IdUbic;
                // The new location comes from M3_CUbicXInventario on the same shared command. The
                // flow update that follows then sees both the previous and the new location.
                oM3Procesos.M3FTrabajo.IdUbic = M3_CUbicXInventario(oM3Procesos, oCmdEjecutar, ref lError, ref sError, loSQL);
                xReturn = M3AUFlujoTrabajo(oM3Procesos, oCmdEjecutar, ref lError, ref sError, sIDDiario, loSQL);
            }
            catch (Exception)
            {
                xReturn = new XmlDocument();
                xReturn.LoadXml("<RESPUESTA><ERROR>9999</ERROR><DESCRIPCION>Error en la accion para cambiar de ubicacion por inventario.</DESCRIPCION></RESPUESTA>");
            }

            return xReturn;
        }


        #endregion






        #region " Metodos de M3 [ PROCESOS ]"

        /// <summary>
        /// Metodo para vadlidar si la accion es doble
        /// </summary>
        /// <param name="isAccion">Accion en tiempo de ejecucion</param>
        /// <param name="bAPLDobleProceso">Si la accion es doble</param>
        /// <param name="isAccProceso">El id de la accion a procesar</param>
        public void ValidaAccionProceso(string isAccion, ref bool bAPLDobleProceso, ref string isAccProceso)
        {
            // A "_" in the action marks a double action, and only the second segment is kept. For
            // example, "A_B" gives true and "B", "A_B_C" gives true and "B", and "A" gives false
            // and "A". An empty string has one segment and gives false and "". A null action
            // throws NullReferenceException.
            if (isAccion.Split('_').Length > 1)
            {
                bAPLDobleProceso = true;
                isAccProceso = isAccion.Split('_')[1];
            }
            else
            {
                isAccProceso = isAccion;
                bAPLDobleProceso = false;
            }
        }


        #endregion

   

        #region " [M3] - Registro - Pago - Venta "

        /**
        * Pagos
        */
        public XmlDocument M3Pago(M3Procesos oM3Procesos, SqlCommand oCmdEjecutar, WE8Persistencia.GSQL loSQL, ref List<M3_ProcEncItems> olM3PEncItems, ref Double iIDEncabezado, string sIDDiario)
        {
            // Payment listing is delegated to M3PagoRN, built with this instance, the diary id and
            // gsIdkatios. The encabezado items and iIDEncabezado come back through the ref
            // parameters.
            M3PagoRN xPagoRN = new M3PagoRN(this, sIDDiario, gsIdkatios);
            return xPagoRN.M3_AUListaFormasDePago(oM3Procesos, oCmdEjecutar, loSQL, ref olM3PEncItems, ref iIDEncabezado);
        }



        /// <summary>
        /// Metodo para los cobros directos de un proceso
        /// </summary>
        /// <param name="oM3Procesos">Objeto del proceso</param>
        /// <param name="oCmdEjecutar">Objeto para ejecutar sentencias</param>
        /// <param name="loSQL">Objeto de conexion SQL</param>
        /// <param name="olM3PEncItems">Columnas en edicion de los items</param>
        /// <param name="iIDEncabezado">Id del encabezado</param>
        /// <returns>Respuesta exitosa o con error</returns>
        public XmlDocument M3PagoDirecto(M3Procesos oM3Procesos, List<AdicAccionesProc> oAdicionales, SqlCommand oCmdEjecutar, WE8Persistencia.GSQL loSQL, ref List<M3_ProcEncItems> olM3PEncItems, ref Double iIDEncabezado, string sIDDiario)
        {
            // CrearPagoDirecto and M3_AUListaFormasDePago run on the same M3PagoRN instance, in
            // that order.
            M3PagoRN xPagoRN = new M3PagoRN(this, sIDDiario, gsIdkatios);
            bool xBpago = xPagoRN.CrearPagoDirecto(oAdicionales, oM3Procesos);

            // If creating the direct payment fails, the method returns code 9999 before any
            // payment forms are listed. The ref outputs are then left untouched.
            if(!xBpago)
            {
                XmlDocument xError = new XmlDocument();
                xError.LoadXml("<RESPUESTA><ERROR>9999</ERROR><DESCRIPCION>Error retomando informacion, para el pago directo.</DESCRIPCION></RESPUESTA>");
                return xError;
            }

            return xPagoRN.M3_AUListaFormasDePago(oM3Procesos, oCmdEjecutar, loSQL, ref olM3PEncItems, ref iIDEncabezado);
        }

        /// <summary>
        /// Runs a sale in this order: store the diary on the process, select the TRX configuration,
        /// apply accounting, mark bridge accounts, then call Vender. Each stage runs only if the
        /// previous one returned ERROR "0", and the response of the first stage that does not
        /// returns to the caller.
        /// </summary>
        public XmlDocument procesarVentaM3(string sIDDiario, ref M3Procesos oM3Procesos, String sTMAccion, ref long lError, ref String sError, SqlCommand oCmdEjecutar, WE8Persistencia.GSQL loSQL, List<ServGenerales.Models.BPM.M3TrxSaldos> olM3TrxSaldos, ref List<M3_ProcEncItems> olM3PEncItems, XmlDocument xDiario, ref Double iIdEncabezado, string idTrx, List<AdicAccionesProc> adicAccionesProccess)
        {
            XmlDocument xRespuesta = new XmlDocument();
            XmlDocument xRtaContabilidad = new XmlDocument();
            XmlDocument xCanonica = new XmlDocument();
            XmlDocument xEntrada = new XmlDocument();
            XmlDocument xSalida = new XmlDocument();

            String sTrx;
            // These reads sit outside the try, so a diary document without TRANSACCION/@CodCtivo
            // or @Ctivo throws straight to the caller.
            String sIDCtivo = xDiario.SelectSingleNode("RESPUESTA/TRANSACCION/@CodCtivo").InnerText;
            String sCtivo = xDiario.SelectSingleNode("RESPUESTA/TRANSACCION/@Ctivo").InnerText;
            
            FRNLorrinix oFRN = new FRNLorrinix(gsIdkatios);
            Trace.we7Trace.GetInstance.escribir((int)we7Trace.NIVEL.BAJO, "procesarVentaM3: ", "Entro - " + oM3Procesos.IdM3);
            try
            {
                // The sales object receives olM3PEncItems. After a successful Vender, the caller's
                // list is replaced with its golM3PEncItems.
                M3VentasRN oM3VtasRN = new M3VentasRN(sIDDiario, olM3TrxSaldos, this, gsIdkatios, olM3PEncItems);

                // The process is serialized before the diary update, so the accounting input
                // reflects oM3Procesos as it stood on entry.
                xCanonica = oM3Procesos.serializar(oM3Procesos);
                actualizarDiarioProcesamiento(sIDDiario, oM3Procesos, ref lError, ref sError, loSQL, oCmdEjecutar);
                // A failed diary update stops the sale before any accounting is applied.
                if (lError != 0)
                {
                    xRespuesta.LoadXml("<RESPUESTA><ERROR>9999</ERROR><DESCRIPCION>ERROR NO CONTROLADO PROCESARVENTA. El diario no pudo ser actualizado " + sError + "</DESCRIPCION></RESPUESTA>");
                    return xRespuesta;
                }


                // The accounting input is the serialized process wrapped in an XMLVALORES root.
                // The IdCuenta lookup below expects the serialized root element to be M3P.
                xEntrada.LoadXml("<XMLVALORES/>");
                xEntrada.DocumentElement.AppendChild(xEntrada.ImportNode(xCanonica.DocumentElement, true));
                String IdCuenta;
                if (xEntrada.SelectSingleNode("XMLVALORES/M3P/lM3PDinamicas[@Nombre='IdCuenta']/@Valor") != null)
                {
                    IdCuenta = xEntrada.SelectSingleNode("XMLVALORES/M3P/lM3PDinamicas[@Nombre='IdCuenta']/@Valor").InnerText;
                }
                else
                {
                    IdCuenta = "";
                }


                // Selects the "DEFAULT" TRX set for this process type and the trimmed idTrx. A
                // null idTrx would throw here and be reported by the catch as code 9999.
                sTrx = this.getTRXProcesamientoVenta("DEFAULT", idTrx.Trim(), oM3Procesos, oCmdEjecutar, loSQL);
                Trace.we7Trace.GetInstance.escribir((int)we7Trace.NIVEL.CICLO, "procesarVentaM3",  sTrx + " - " + oM3Procesos.IdM3);

                // An empty string means no TRX node matched. In that case accounting is skipped
                // with code 0 and the flow still continues to the bridge accounts and the sale.
                if (sTrx != "")
                {
                    xSalida.LoadXml(sTrx);

                    // The returned string is the matched TRX element itself, so /TRX/@CUENTA reads
                    // its attribute. That value is used only when the process carried no IdCuenta
                    // dynamic field.
                    if (IdCuenta == "" && xSalida.SelectSingleNode("/TRX/@CUENTA") != null)
                        IdCuenta = xSalida.SelectSingleNode("/TRX/@CUENTA").Value;

                    // The document reference passed to accounting is TDoc and NDoc joined by "-".
                    // For example, TDoc "CC" and NDoc "123" give "CC-123".
                    xRtaContabilidad = oFRN.AplicarContabilidad(ref xSalida, xEntrada, "", "", IdCuenta, oM3Procesos.TDoc + "-" + oM3Procesos.NDoc, oCmdEjecutar, "P", "", sIDDiario, sIDCtivo, sCtivo);
                }
                else
                {
                    xRtaContabilidad.LoadXml("<RESPUESTA><ERROR>0</ERROR><DESCRIPCION>No hay contabilidad configurada</DESCRIPCION></RESPUESTA>");
                }
                Trace.we7Trace.GetInstance.escribir((int)we7Trace.NIVEL.CICLO, "procesarVentaM3", "Salio if s_trxs - " + oM3Procesos.IdM3);
                
                if (xRtaContabilidad.SelectSingleNode("RESPUESTA/ERROR").InnerText == "0")
                {
                    // The bridge-account result becomes the response, so a marking failure is
                    // returned as-is and Vender is not called.
                    xRtaContabilidad =  MarcarCuentasPuente(sIDDiario, oM3Procesos, ref lError, ref sError, oCmdEjecutar, loSQL);
                    xRespuesta = xRtaContabilidad;
                    if (xRtaContabilidad.SelectSingleNode("RESPUESTA/ERROR").InnerText == "0")
                    {
                        Trace.we7Trace.GetInstance.escribir((int)we7Trace.NIVEL.CICLO, "procesarVentaM3", "Entro if xRtaContabilidad - " + oM3Procesos.IdM3);
                        xRespuesta = oM3VtasRN.Vender(ref oM3Procesos, ref iIdEncabezado, adicAccionesProccess, oCmdEjecutar, loSQL);
                        Trace.we7Trace.GetInstance.escribir((int)we7Trace.NIVEL.CICLO, "procesarVentaM3", "Salio Vender xRtaContabilidad - " + oM3Procesos.IdM3);
                        olM3PEncItems = oM3VtasRN.golM3PEncItems;

                    }
                   

                }
                else
                {
                    // Any nonzero accounting code is replaced by a generic 9999, and the
                    // accounting description is not passed on.
                    xRespuesta.LoadXml("<RESPUESTA><ERROR>9999</ERROR><DESCRIPCION>Error al procesar la contabilidad</DESCRIPCION></RESPUESTA>");
                }
                Trace.we7Trace.GetInstance.escribir((int)we7Trace.NIVEL.CICLO, "procesarVentaM3", "Salio if xRtaContabilidad - " + oM3Procesos.IdM3);
            }
            catch (Exception e)
            {
                xRespuesta.LoadXml("<RESPUESTA><ERROR>9999</ERROR><DESCRIPCION>ERROR NO CONTROLADO PROCESARVENTA " + e.Message + "</DESCRIPCION></RESPUESTA>");
                // Both trace lines use the exception's top stack frame. The file line number is
                // only available when symbol files are deployed.
                Trace.we7Trace.GetInstance.escribir((int)we7Trace.NIVEL.BAJO, "procesarVentaM3", "Linea error: " + new System.Diagnostics.StackTrace(e, true).GetFrame(0).GetFileLineNumber());
                Trace.we7Trace.GetInstance.escribir((int)we7Trace.NIVEL.BAJO, "procesarVentaM3", "Linea error: " + new System.Diagnostics.StackTrace(e, true).GetFrame(0).GetMethod());
            }
            return xRespuesta;
        }

        /// <summary>
        /// Uses the process's first PUENTE_DIARIO dynamic field, a comma-separated list of diary
        /// ids. The ContaDetalle rows of those diaries get Retoma set to the current diary. For
        /// example, Valor "101,102" marks the rows of diaries 101 and 102 with sIDDiario. The
        /// returned code is 0 when the field is absent or the update succeeds.
        /// </summary>
        public XmlDocument MarcarCuentasPuente(string sIDDiario, M3Procesos oM3Procesos, ref long lError, ref String sError, SqlCommand oCmdEjecutar, WE8Persistencia.GSQL loSQL)
        {
            XmlDocument oXmlDocument = new XmlDocument();

            try
            {
                M3PDinamicas obj = new M3PDinamicas();
                obj = oM3Procesos.lM3PDinamicas.Find(x=>x.Nombre == "PUENTE_DIARIO");

                if (obj != null)
                {
                    
                    // SPLIT is a database function that takes the separator first and returns the
                    // pieces in a VALUE column.
                    string sSQL = "update ContaDetalle set Retoma=@IDDIARIO where IdLorrinix=@IDKATIOS and IdDiario IN (SELECT VALUE FROM SPLIT(',',@PUENTE))  ";
                    oCmdEjecutar.Parameters.Clear();
                    oCmdEjecutar.Parameters.AddWithValue("@IDDIARIO", sIDDiario ?? "");
                    oCmdEjecutar.Parameters.AddWithValue("@IDKATIOS", gsIdkatios ?? "");
                    oCmdEjecutar.Parameters.AddWithValue("@PUENTE", obj.Valor ?? "");
                    loSQL.SQL_EjecutaSentencia(sSQL, oCmdEjecutar, ref lError, ref sError);
                    oCmdEjecutar.Parameters.Clear();
                    // The result mirrors lError and sError from the update, so procesarVentaM3
                    // sees a database failure as a nonzero ERROR.
                    oXmlDocument.LoadXml("<RESPUESTA><ERROR>" + lError + "</ERROR><DESCRIPCION>" + sError + "</DESCRIPCION></RESPUESTA>");
                }
                else
                {
                    oXmlDocument.LoadXml("<RESPUESTA><ERROR>0</ERROR><DESCRIPCION>No hay informacion de cuentas puente para actualizar.</DESCRIPCION></RESPUESTA>");
                }
            }
            catch (Exception)
            {
                // An exception is reported as code 1005, which procesarVentaM3 returns without
                // selling.
                oXmlDocument.LoadXml("<RESPUESTA><ERROR>1005</ERROR><DESCRIPCION>ERROR NO CONTROLADO AL MARCAR LAS CUENTAS PUENTE.</DESCRIPCION></RESPUESTA>");
            }

            return oXmlDocument;
        }

        /// <summary>
        /// Picks one TRX configuration element from the XML stored in M3GENERALES.Trxs for this
        /// name. Candidates must have TIPO equal to the process's TMIdProceso and IDTRX equal to
        /// idTrx. In document order, the first candidate wins if it has no IdPago, or if its IdPago
        /// matches one of the process's lM3PEncFP payment types. It returns that element's markup,
        /// or an empty string when none qualifies.
        /// </summary>
        public string getTRXProcesamientoVenta(string nombre, string idTrx, M3Procesos m3Proceso, SqlCommand oCmdEjecutar, WE8Persistencia.GSQL loSQL)
        {
            XmlDocument xTrxs = new XmlDocument();
            XmlDocument xTrx = new XmlDocument();
            string sSQL;
            string sError = "";
            long lError = 0;

            sSQL = "SELECT Trxs  FROM M3GENERALES WITH(NOLOCK) WHERE IdLorrinix =@IDKATIOS AND Nombre =@NOMBRE";
            oCmdEjecutar.Parameters.Clear();
            oCmdEjecutar.Parameters.AddWithValue("@IDKATIOS", gsIdkatios ?? "");
            oCmdEjecutar.Parameters.AddWithValue("@NOMBRE", nombre ?? "");
            // The lError and sError here are locals, so a failed read is not passed to the caller.
            string sTrxs = loSQL.sql_SeleccionValor(sSQL, oCmdEjecutar, ref lError, ref sError);
            oCmdEjecutar.Parameters.Clear();
            // The stored value must be well-formed XML with a TRXS root; otherwise LoadXml throws
            // into the caller's catch.
            xTrxs.LoadXml(sTrxs);
            xTrx.LoadXml("<TRX/>");

            foreach (XmlNode xNode in xTrxs.SelectNodes("TRXS/TRX[@TIPO='" + m3Proceso.TMIdProceso + "' and @IDTRX='" + idTrx + "']"))
            {
                // Example: candidates [IdPago=2, no IdPago] with process payment types {5} skip
                // the first and take the second. With payment types {2}, the first is taken.
                if (xNode.Attributes["IdPago"] != null)
                {
                    if (m3Proceso.lM3PEncFP.Find(x => x.IdTipoPago.ToString() == xNode.Attributes["IdPago"].Value) != null)
                    {
                        xTrx.DocumentElement.AppendChild(xTrx.ImportNode(xNode, true));
                        break;
                    }
                }
                else
                {
                    xTrx.DocumentElement.AppendChild(xTrx.ImportNode(xNode, true));
                    break;
                }
            }

            // The TRX wrapper's InnerXml is the imported element itself, or an empty string when
            // nothing was appended.
            return xTrx.SelectSingleNode("TRX").InnerXml;
        }

        /// <summary>
        /// Stores the diary id and ValOtraClasi on the M3Procesos row identified by gsIdkatios,
        /// TMIdProceso and IdM3. Database errors come back through lerror and sError.
        /// </summary>
        public void actualizarDiarioProcesamiento(string idDiario, M3Procesos oM3Procesos, ref long lerror, ref string sError, WE8Persistencia.GSQL oLsql, SqlCommand oCmdEjecutar)
        {
            Trace.we7Trace.GetInstance.escribir((int)we7Trace.NIVEL.CICLO, "actualizarDiarioProcesamiento", oM3Procesos.ToString());
            string sSQL;
            try
            {
                oCmdEjecutar.Parameters.Clear();
                oCmdEjecutar.Parameters.AddWithValue("@IDDIARIO", idDiario ?? "");
                oCmdEjecutar.Parameters.AddWithValue("@VALOTRACLASI", oM3Procesos.ValOtraClasi.ToString());
                oCmdEjecutar.Parameters.AddWithValue("@IDKATIOS", gsIdkatios ?? "");
                oCmdEjecutar.Parameters.AddWithValue("@TMIDPROCESO", oM3Procesos.TMIdProceso ?? "");
                oCmdEjecutar.Parameters.AddWithValue("@IDM3", oM3Procesos.IdM3 ?? "");
                sSQL = "UPDATE M3Procesos set IDDiarioCierre=@IDDIARIO,ValOtraClasi=@VALOTRACLASI where idkatios=@IDKATIOS and tmidProceso=@TMIDPROCESO and idM3=@IDM3";
                Trace.we7Trace.GetInstance.escribir((int)we7Trace.NIVEL.CICLO, "actualizarDiarioProcesamiento", sSQL);
                // Any exception in this attempt falls back to a second update that sets only
                // IDDiarioCierre.
                oLsql.SQL_EjecutaSentencia(sSQL, oCmdEjecutar, ref lerror, ref sError);
            }
            catch (Exception)
            {
                Trace.we7Trace.GetInstance.escribir((int)we7Trace.NIVEL.CICLO, "actualizarDiarioProcesamiento", "Entro catch");
                oCmdEjecutar.Parameters.Clear();
                oCmdEjecutar.Parameters.AddWithValue("@IDDIARIO", idDiario ?? "");
                oCmdEjecutar.Parameters.AddWithValue("@IDKATIOS", gsIdkatios ?? "");
                oCmdEjecutar.Parameters.AddWithValue("@TMIDPROCESO", oM3Procesos.TMIdProceso ?? "");
                oCmdEjecutar.Parameters.AddWithValue("@IDM3", oM3Procesos.IdM3 ?? "");
                sSQL = "UPDATE M3Procesos set IDDiarioCierre=@IDDIARIO where idkatios=@IDKATIOS and tmidProceso=@TMIDPROCESO and idM3=@IDM3";
                Trace.we7Trace.GetInstance.escribir((int)we7Trace.NIVEL.CICLO, "actualizarDiarioProcesamiento", sSQL);
                oLsql.SQL_EjecutaSentencia(sSQL, oCmdEjecutar, ref lerror, ref sError);
            }
            // The shared command is cleared on both paths before returning to procesarVentaM3.
            oCmdEjecutar.Parameters.Clear();
            Trace.we7Trace.GetInstance.escribir((int)we7Trace.NIVEL.CICLO, "actualizarDiarioProcesamiento", "Salio");
        }

        /// <summary>
        /// Writes the process's TDoc and NDoc to its M3Procesos row. Success returns code 0, and a
        /// failure returns lerror with sError. The success description is the same fixed text used
        /// by MarcarCuentasPuente.
        /// </summary>
        public XmlDocument actualizarPersonaProceso(M3Procesos oM3Procesos, ref long lerror, ref string sError, WE8Persistencia.GSQL oLsql, SqlCommand oCmdEjecutar)
        {
            XmlDocument xRespuesta = new XmlDocument();
            string sSQL = "UPDATE M3Procesos set TDoc=@TDOC, NDoc=@NDOC  where idkatios=@IDKATIOS and tmidProceso=@TMIDPROCESO and idM3=@IDM3";
            oCmdEjecutar.Parameters.Clear();
            oCmdEjecutar.Parameters.AddWithValue("@TDOC", oM3Procesos.TDoc ?? "");
            oCmdEjecutar.Parameters.AddWithValue("@NDOC", oM3Procesos.NDoc ?? "");
            oCmdEjecutar.Parameters.AddWithValue("@IDKATIOS", gsIdkatios ?? "");
            oCmdEjecutar.Parameters.AddWithValue("@TMIDPROCESO", oM3Procesos.TMIdProceso ?? "");
            oCmdEjecutar.Parameters.AddWithValue("@IDM3", oM3Procesos.IdM3 ?? "");
            oLsql.SQL_EjecutaSentencia(sSQL, oCmdEjecutar, ref lerror, ref sError);
            oCmdEjecutar.Parameters.Clear();

            if (lerror == 0)
                xRespuesta.LoadXml("<RESPUESTA><ERROR>0</ERROR><DESCRIPCION>No hay informacion de cuentas puente para actualizar.</DESCRIPCION></RESPUESTA>");
            else
                xRespuesta.LoadXml("<RESPUESTA><ERROR>" + lerror + "</ERROR><DESCRIPCION>" + sError + "</DESCRIPCION></RESPUESTA>");

            return xRespuesta;
        }

        /// <summary>
        /// Sets the diary's Valor from ValorNeto. Any parent id other than "0" also links the diary
        /// with IdSeguimiento and marks THerencia as 'H'. For example, "0" updates Valor only,
        /// while "57" also sets IdSeguimiento to 57. A null parent id counts as "not 0" and binds
        /// an empty IdSeguimiento.
        /// </summary>
        public void actualizarValorNetoDiario(M3Procesos oM3Procesos, string sIdDiarioPapa, ref long lerror, ref string sError, WE8Persistencia.GSQL oLsql, SqlCommand oCmdEjecutar)
        {
            oCmdEjecutar.Parameters.Clear();
            oCmdEjecutar.Parameters.AddWithValue("@VALOR", oM3Procesos.ValorNeto.ToString());
            string sQuery = "UPDATE Diario set Valor=@VALOR ";
            if (sIdDiarioPapa != "0")
            {
                sQuery += " , IdSeguimiento=@IDSEGUIMIENTO, THerencia='H' ";
                oCmdEjecutar.Parameters.AddWithValue("@IDSEGUIMIENTO", sIdDiarioPapa ?? "");
            }
            // The where clause is appended last so it follows the optional SET columns. Named
            // parameters make their order of addition irrelevant.
            sQuery += "where idkatios=@IDKATIOS and IdDiario=@IDDIARIO ";
            oCmdEjecutar.Parameters.AddWithValue("@IDKATIOS", gsIdkatios ?? "");
            oCmdEjecutar.Parameters.AddWithValue("@IDDIARIO", oM3Procesos.IDDiario ?? "");
            Trace.we7Trace.GetInstance.escribir(5, "actualizarValorNetoDiario", gsIdkatios + "-" + oM3Procesos?.IdM3 + " sQuery: " + sQuery);
            oLsql.SQL_EjecutaSentencia(sQuery, oCmdEjecutar, ref lerror, ref sError);
            oCmdEjecutar.Parameters.Clear();
        }


        /// <summary>
        /// Delegates registration to M3RegistroRN, which may change oM3Procesos and iIdEncabezado
        /// through ref. Any exception is traced with its message and returned as code 9999. lError
        /// and sError are left as the failing call set them.
        /// </summary>
        public XmlDocument registroM3(string sIDDiario, ref M3Procesos oM3Procesos, String sTMAccion, ref long lError, ref String sError, SqlCommand oCmdEjecutar, WE8Persistencia.GSQL loSQL, List<ServGenerales.Models.BPM.M3TrxSaldos> olM3TrxSaldos, ref Double iIdEncabezado)
        {
            Trace.we7Trace.GetInstance.escribir((int)we7Trace.NIVEL.CICLO, "registroM3","ENTRO: " + oM3Procesos.IdM3);
            XmlDocument xRespuesta;
            try
            {   
                M3RegistroRN oM3RegistroRN = new M3RegistroRN(sIDDiario, olM3TrxSaldos, this, gsIdkatios);
                xRespuesta = oM3RegistroRN.Registro(ref oM3Procesos, oCmdEjecutar, ref lError, ref sError, loSQL, ref iIdEncabezado);

            }
            catch (Exception e)
            {
                xRespuesta = new XmlDocument();
                Trace.we7Trace.GetInstance.escribir((int)we7Trace.NIVEL.CICLO, "registroM3", "CATCH: " + oM3Procesos.IdM3 + " - " + e.Message);
                xRespuesta.LoadXml("<RESPUESTA><ERROR>9999</ERROR><DESCRIPCION>ERROR NO CONTROLADO registroM3</DESCRIPCION></RESPUESTA>");
            }
            // The exit trace reuses the "ENTRO" label, so entry and exit lines differ only by
            // their position in the log.
            Trace.we7Trace.GetInstance.escribir((int)we7Trace.NIVEL.CICLO, "registroM3","ENTRO: " + oM3Procesos.IdM3);
            return xRespuesta;
        }





        /// <summary>
        /// Delegates classification registration to RNOTClasificaciones.RegistroOT. The bare catch
        /// traps every exception and returns code 9999, with the same description registroM3 uses.
        /// </summary>
        public XmlDocument registroM3OtrasClasif(M3Procesos oM3Procesos, ref long lError, ref String sError, SqlCommand oCmdEjecutar, WE8Persistencia.GSQL loSQL)
        {
            XmlDocument xRespuesta;
            try
            {
               RNOTClasificaciones oM3RegistroOT = new RNOTClasificaciones(this, gsIdkatios);
               xRespuesta = oM3RegistroOT.RegistroOT(oM3Procesos, oCmdEjecutar, ref lError, ref sError, loSQL);

            }
            catch 
            {
                xRespuesta = new XmlDocument();
                xRespuesta.LoadXml("<RESPUESTA><ERROR>9999</ERROR><DESCRIPCION>ERROR NO CONTROLADO registroM3</DESCRIPCION></RESPUESTA>");
            }
            return xRespuesta;
        }






        #endregion




    }
}
