/*
 * Wraps database stored procedures for master data, such as activity dynamics, payment methods,
 * codes, the Login Pay configuration, SK templates, products and locations, and for order
 * validations. Each method opens a GSQL object on the class field gsConexion, builds a command,
 * passes gsIdkatios as @IDKATIOS to scope the call, reads the result as XML and then closes the
 * connection. On failure the read methods return null, an XML error document or the raw result,
 * depending on the method. CU_Ubicaciones and the two validators work inside one transaction,
 * reusing a single command across loop iterations. They commit or roll back once, at the end,
 * based on the outcome.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Data;
using Bbva;
using Newtonsoft.Json.Linq;
using System.Xml;
using System.Data.SqlClient;
using WE8Persistencia;
using WE8Generales;


using Newtonsoft.Json;
using M3.Models.Maestro;
using M3.Models.Registro;
using ServGenerales;
using IMP;

namespace M3.Negocio
{
    public partial class RNM3Maestro
    {
        #region MAESTRO DINAMICAS ACTIVIDAD

        /// <summary>
        /// Runs procedure M3GetDinByActividad filtered by activity name, activity id and process
        /// id, and returns its XML unchanged. It returns null when GSQL reports a nonzero error
        /// code, and the error text in sError is then dropped.
        /// </summary>
        public XmlDocument M3GetDinByActividad(string sActividad, string sIDActividad, string idProceso)
        {
            GSQL goSQL = new GSQL(gsConexion);
            long lError = 0;
            string sError = string.Empty;
            XmlDocument loXmlResp = new XmlDocument();
            SqlCommand oCME = goSQL.crearComando(ref lError, ref sError);
            SqlParameter loParam = new SqlParameter();

            // Cargar los parametros necesarios para ejecutar el procedimiento
            oCME.CommandType = CommandType.StoredProcedure;
            oCME.CommandText = "M3GetDinByActividad";

            // Every procedure in this file gets @IDKATIOS from the class field gsIdkatios rather
            // than from an argument, so callers cannot choose a different scope.
            loParam = oCME.Parameters.Add("@IDKATIOS", SqlDbType.VarChar);
            loParam.Value = gsIdkatios;

            loParam = oCME.Parameters.Add("@ACTIVIDAD", SqlDbType.VarChar);
            loParam.Value = sActividad;

            loParam = oCME.Parameters.Add("@idactividad", SqlDbType.VarChar);
            loParam.Value = sIDActividad;

            loParam = oCME.Parameters.Add("@IDPROCESO", SqlDbType.VarChar);
            loParam.Value = idProceso;

            // The connection is closed right after the read and before lError is checked, so both
            // the success path and the null path release it.
            loXmlResp = goSQL.sql_SeleccionRegistrosXMLExplicit(oCME, ref lError, ref sError);
            goSQL.closeConnection();

            if (lError != 0)
            {
                return null;
            }

            return loXmlResp;
        }

        public XmlDocument M3GetAllDinByActividad()
        {
            GSQL goSQL = new GSQL(gsConexion);
            long lError = 0;
            string sError = string.Empty;
            XmlDocument loXmlResp = new XmlDocument();
            SqlCommand oCME = goSQL.crearComando(ref lError, ref sError);
            SqlParameter loParam = new SqlParameter();

            // Cargar los parametros necesarios para ejecutar el procedimiento
            oCME.CommandType = CommandType.StoredProcedure;
            oCME.CommandText = "M3GetAllDinByActividad";

            loParam = oCME.Parameters.Add("@IDKATIOS", SqlDbType.VarChar);
            loParam.Value = gsIdkatios;

            loXmlResp = goSQL.sql_SeleccionRegistrosXMLExplicit(oCME, ref lError, ref sError);
            goSQL.closeConnection();

            if (lError != 0)
            {
                return null;
            }

            return loXmlResp;
        }
        #endregion

        #region MAESTRO FORMA DE PAGO

        public XmlDocument get_formas_pago()
        {
            GSQL goSQL = new GSQL(gsConexion);
            long lError = 0;
            string sError = string.Empty;
           String sQuery;
            XmlDocument loXmlResp = new XmlDocument();
            SqlCommand oCME = goSQL.crearComando(ref lError, ref sError);
            SqlParameter loParam = new SqlParameter();

            oCME.CommandType = CommandType.StoredProcedure;
            oCME.CommandText = "get_formas_pago_x_proceso";

            loParam = oCME.Parameters.Add("@IDKATIOS", SqlDbType.VarChar);
            loParam.Value = gsIdkatios;          

            loXmlResp = goSQL.sql_SeleccionRegistrosXMLExplicit(oCME, ref lError, ref sError);
            goSQL.closeConnection();

            if (lError != 0)
            {
                return null;
            }

            return loXmlResp;
        }

        /// <summary>
        /// Lists payment methods for one process id and sub-state by calling
        /// get_formas_pago_x_proceso. It returns null on any reported error.
        /// </summary>
        public XmlDocument get_formas_pago_x_proceso(string id_proceso, string subEstado)
        {
            GSQL goSQL = new GSQL(gsConexion);
            long lError = 0;
            string sError = string.Empty;
                        String sQuery;
            XmlDocument loXmlResp = new XmlDocument();
            SqlCommand oCME = goSQL.crearComando(ref lError, ref sError);
            SqlParameter loParam = new SqlParameter();

            oCME.CommandType = CommandType.StoredProcedure;
            oCME.CommandText = "get_formas_pago_x_proceso";

            loParam = oCME.Parameters.Add("@IDKATIOS", SqlDbType.VarChar);
            loParam.Value = gsIdkatios;

            loParam = oCME.Parameters.Add("@IDPROCESO", SqlDbType.VarChar);
            loParam.Value = id_proceso;

            loParam = oCME.Parameters.Add("@SUBESTADO", SqlDbType.VarChar);
            loParam.Value = subEstado;

            loXmlResp = goSQL.sql_SeleccionRegistrosXMLExplicit(oCME, ref lError, ref sError);
            goSQL.closeConnection();

            if (lError != 0)
            {
                return null;
            }

            return loXmlResp;
        }

        public XmlDocument get_formas_pago_x_proceso_y_ubic(string id_proceso, string subEstado, string idUbicacion)
        {
            GSQL goSQL = new GSQL(gsConexion);
            long lError = 0;
            string sError = string.Empty;
                        String sQuery;
            XmlDocument loXmlResp = new XmlDocument();
            SqlCommand oCME = goSQL.crearComando(ref lError, ref sError);
            SqlParameter loParam = new SqlParameter();

            oCME.CommandType = CommandType.StoredProcedure;
            oCME.CommandText = "get_formas_pago_x_proceso_y_ubic";

            loParam = oCME.Parameters.Add("@IDKATIOS", SqlDbType.VarChar);
            loParam.Value = gsIdkatios;

            loParam = oCME.Parameters.Add("@IDPROCESO", SqlDbType.VarChar);
            loParam.Value = id_proceso;

            loParam = oCME.Parameters.Add("@SUBESTADO", SqlDbType.VarChar);
            loParam.Value = subEstado;

            loParam = oCME.Parameters.Add("@IDUBICACION", SqlDbType.VarChar);
            loParam.Value = idUbicacion;

            loXmlResp = goSQL.sql_SeleccionRegistrosXMLExplicit(oCME, ref lError, ref sError);
            goSQL.closeConnection();

            if (lError != 0)
            {
                return null;
            }

            return loXmlResp;
        }

        /// <summary>
        /// Loads one payment method by id and turns it into an M3FormasPago object. It returns null
        /// on a database error, on an empty RESPUESTA, or on any exception.
        /// </summary>
        public M3FormasPago m3_getFormaPago(int idFormaPago)
        {
            GSQL goSQL = new GSQL(gsConexion);
            long lError = 0;
            string sError = string.Empty;

            try
            {
                M3FormasPago objFormaPago;
                XmlDocument loXmlResp;

                SqlCommand oCME = goSQL.crearComando(ref lError, ref sError);
                SqlParameter loParam = new SqlParameter();

                oCME.CommandType = CommandType.StoredProcedure;
                oCME.CommandText = "m3_getFormaPago";

                loParam = oCME.Parameters.Add("@IDKATIOS", SqlDbType.VarChar);
                loParam.Value = gsIdkatios;

                // The int id is sent as BigInt, which widens without loss.
                loParam = oCME.Parameters.Add("@ID", SqlDbType.BigInt);
                loParam.Value = idFormaPago;

                // This uses the V2 XML reader, and the next check expects its result to have a
                // RESPUESTA root element.
                loXmlResp = goSQL.sql_SeleccionRegistrosXMLExplicitV2(oCME, ref lError, ref sError);
                goSQL.closeConnection();

                // If RESPUESTA is missing or the response is null, the access throws a
                // NullReferenceException. The catch below turns that into null as well, so callers
                // only ever see null or an object.
                if (lError != 0 || !loXmlResp.SelectSingleNode("RESPUESTA").HasChildNodes)
                {
                    return null;
                }

                objFormaPago = new M3FormasPago();
                // The document is reloaded with just the first M3FormasPago element, so that
                // element becomes the root that cargarDesdeXML reads. Any other nodes under
                // RESPUESTA are dropped.
                loXmlResp.LoadXml(loXmlResp.SelectSingleNode("RESPUESTA/M3FormasPago").OuterXml);

                return objFormaPago.cargarDesdeXML(loXmlResp);
            }
            catch (Exception ex)
            {
                return null;
            }
        }

        #endregion

        #region MAESTRO CODIGOS
        /// <summary>
        /// Reads all product codes through procedure M3_GetAllCodsPRS and returns the M3CodsXPRD
        /// list that ListCods builds from the XML. It returns null on error, on an empty RESPUESTA,
        /// or on an exception.
        /// </summary>
        public List<M3CodsXPRD> GetAllCodsPRD()
        {

            GSQL goSQL = new GSQL(gsConexion);
            long lError = 0;
            string sError = string.Empty;

            try
            {
                XmlDocument loXmlResp;
                ListCods colCods;

                SqlCommand oCME = goSQL.crearComando(ref lError, ref sError);
                SqlParameter loParam = new SqlParameter();

                oCME.CommandType = CommandType.StoredProcedure;
                oCME.CommandText = "M3_GetAllCodsPRS";

                loParam = oCME.Parameters.Add("@IDKATIOS", SqlDbType.VarChar);
                loParam.Value = gsIdkatios;

                loXmlResp = goSQL.sql_SeleccionRegistrosXMLExplicitV2(oCME, ref lError, ref sError);
                goSQL.closeConnection();

                if (lError != 0 || !loXmlResp.SelectSingleNode("RESPUESTA").HasChildNodes)
                {
                    return null;
                }

                colCods = new ListCods();

                // serializarFromXML fills a ListCods wrapper from the whole RESPUESTA document.
                // Only its M3CodsXPRD collection is handed back.
                return colCods.serializarFromXML(loXmlResp).M3CodsXPRD;
            }
            catch (Exception ex)
            {
                return null;
            }

        }
        #endregion

        #region MAESTRO CONFIGURACION LOGIN PAY
        /// <summary>
        /// Reads the Login Pay configuration. Unlike the null-returning readers, every failure here
        /// comes back as an XML document built by oError.GetXmlError, so callers always get a
        /// document.
        /// </summary>
        public XmlDocument GetConfigLP()
        {
            GSQL goSQL = new GSQL(gsConexion);
            long lError = 0;
            string sError = string.Empty;

            try
            {
                XmlDocument loXmlResp;

                SqlCommand oCME = goSQL.crearComando(ref lError, ref sError);
                SqlParameter loParam = new SqlParameter();

                oCME.CommandType = CommandType.StoredProcedure;
                oCME.CommandText = "M3_GetConfigLP";

                loParam = oCME.Parameters.Add("@IDKATIOS", SqlDbType.VarChar);
                loParam.Value = gsIdkatios;

                loXmlResp = goSQL.sql_SeleccionRegistrosXMLExplicitV2(oCME, ref lError, ref sError);
                goSQL.closeConnection();

                // An empty RESPUESTA with no database error is still treated as a failure. The
                // code is forced to 1 with the text "NO DATA", so the error document never carries
                // code 0.
                if (lError != 0 || !loXmlResp.SelectSingleNode("RESPUESTA").HasChildNodes)
                {
                    if (lError == 0)
                    {
                        lError = 1;
                        sError = "NO DATA";
                    }
                    return oError.GetXmlError(lError.ToString(), sError);
                }


                return loXmlResp;
            }
            catch (Exception ex)
            {
                // Exceptions are reported with the fixed code "9999" and the exception message.
                return oError.GetXmlError("9999", ex.Message);
            }
        }
        #endregion

        #region MAESTRO PLANTILLAS SK
        /// <summary>
        /// Gets the SK template for one SK type. It returns the XML only when the RESPUESTA root
        /// has children, and returns null for an error, no rows, or an exception.
        /// </summary>
        public XmlDocument GetSkPlantilla(string sTipoSK)
        {
            GSQL goSQL = new GSQL(gsConexion);
            long lError = 0;
            string sError = string.Empty;

            try
            {
                XmlDocument loXmlResp;

                SqlCommand oCME = goSQL.crearComando(ref lError, ref sError);
                SqlParameter loParam = new SqlParameter();

                oCME.CommandType = CommandType.StoredProcedure;
                oCME.CommandText = "getSKPlantillaByTipo";

                loParam = oCME.Parameters.Add("@IDKATIOS", SqlDbType.VarChar);
                loParam.Value = gsIdkatios;

                loParam = oCME.Parameters.Add("@TIPOSK", SqlDbType.VarChar);
                loParam.Value = sTipoSK;

                loXmlResp = goSQL.sql_SeleccionRegistrosXMLExplicit(oCME, ref lError, ref sError);
                goSQL.closeConnection();

                if (lError != 0 || !loXmlResp.SelectSingleNode("RESPUESTA").HasChildNodes)
                {
                    return null;
                }

                return loXmlResp;
            }
            catch (Exception ex)
            {
                return null;
            }
        }
        #endregion

        #region MAESTRO PRODUCTOS

        /// <summary>
        /// Builds an inline SELECT instead of calling a procedure. It lists the SKU, the display
        /// name and the type of every product for the current gsIdkatios as XML.
        /// </summary>
        public XmlDocument GetNombresTodosPrd()
        {
            string strSQL;
            long numErr = 0;
            string msjError = "";
            XmlDocument xlResult;
            GSQL goSQL = new GSQL(gsConexion);

            // CONCAT builds the display name from Nombre1 and the SKU: "Mesa" with SKU "A1" gives
            // "Mesa - A1". The Replace doubles each single quote, which T-SQL reads as one quote
            // inside the literal, and a null gsIdkatios becomes an empty string. FOR XML AUTO with
            // ROOT('RESPUESTA') gives one element per row, with the columns as attributes.
            strSQL = "select SKU, CONCAT(Nombre1, ' - ', sku) AS NOMBRE1, TIPO " +
                     "from m3prdgeneral with(nolock) " +
                     "where idkatios = '" + (gsIdkatios ?? "").Replace("'", "''") + "' " +
                     "for xml auto,root('RESPUESTA'), type ";
            xlResult = goSQL.sql_SeleccionRegistrosXMLV2(strSQL, ref numErr, ref msjError);
            goSQL.closeConnection();


            // On error the result is replaced with a RESPUESTA document holding ERROR and
            // DESCRIPCION, so callers always receive XML.
            if (numErr != 0)
            {
                xlResult = new XmlDocument();
                xlResult.LoadXml("<RESPUESTA>" +
                                  "<ERROR>" + numErr + "</ERROR>" +
                                  "<DESCRIPCION>" + msjError + "</DESCRIPCION>" +
                                "</RESPUESTA>");
            }
            return xlResult;
        }


        /// <summary>
        /// Saves all hubs of a location in one transaction. Each hub goes through CUHUB on the same
        /// command, and the whole batch commits only if every hub succeeds. With an empty M3HUBS
        /// list it commits at once and reports success.
        /// </summary>
        public XmlDocument CU_Ubicaciones(M3Ubicacion oUbicacion)
        {

            XmlDocument xDoc = new XmlDocument();
            GSQL loSQL = new GSQL(gsConexion);
            long lError = 0; string sError = string.Empty;

            // crearTransaccion returns a command already tied to an open transaction, and CUHUB
            // reuses that command for every hub so all writes share it.
            SqlCommand oCmdEjecutar = loSQL.crearTransaccion(ref lError, ref sError);
            SqlParameter loParam = new SqlParameter();

            if (lError == 0) // Se creo correctamente 
            {
                foreach (M3Hubs item in oUbicacion.M3HUBS)
                {
                    CUHUB(item, oUbicacion.IDUbicacion, ref oCmdEjecutar, ref loSQL, ref lError, ref sError);
                    // The loop stops at the first failed hub. The later hubs are never sent, and
                    // the rollback below undoes the ones already written.
                    if (lError != 0) break;
                }

                if (lError == 0)
                {
                    xDoc.LoadXml("<RESPUESTA>" +
                                   "<ERROR>0</ERROR>" +
                                   "<DESCRIPCION>Rol almacenado correctamente</DESCRIPCION>" +
                                   "</RESPUESTA>");
                    // The success XML is built before the commit, so it does not depend on the
                    // commit's outcome.
                    oCmdEjecutar.Transaction.Commit();
                }
                else
                {
                    // The error code is wrapped in single quotes inside ERROR, for example
                    // <ERROR>'10002'</ERROR>. A caller comparing ERROR with "0" will see any
                    // failure as nonzero.
                    xDoc.LoadXml("<RESPUESTA>" +
                                   "<ERROR>'" + lError.ToString() + "'</ERROR>" +
                                   "<DESCRIPCION>" + sError + " </DESCRIPCION>" +
                                   "</RESPUESTA>");
                    oCmdEjecutar.Transaction.Rollback();
                }
            }
            else // error
            {
                xDoc.LoadXml("<RESPUESTA>" +
                              "<ERROR>'" + lError.ToString() + "'</ERROR>" +
                              "<DESCRIPCION>" + sError + " </DESCRIPCION>" +
                              "</RESPUESTA>");
                oCmdEjecutar.Transaction.Rollback();
            }
            // Cerrar la Conexion de bases de datos
            loSQL.closeConnection();
            return xDoc;
        }


        /// <summary>
        /// Inserts or updates one hub through procedure M3_IUHUB, using the caller's transaction
        /// command. It reports errors only through the ref lError and sError arguments and never
        /// throws.
        /// </summary>
        private void CUHUB(M3Hubs oHub, string idUbicacion, ref SqlCommand oCmdEjecutar,
                           ref GSQL loSQL, ref long lError, ref string sError)
        {
            try
            {
                SqlParameter loParam = new SqlParameter();

                // The parameters must be cleared because the same command object is reused for
                // each hub; otherwise the names from the previous hub would be added twice.
                oCmdEjecutar.Parameters.Clear();
                oCmdEjecutar.CommandType = CommandType.StoredProcedure;
                oCmdEjecutar.CommandText = "M3_IUHUB";

                loParam = oCmdEjecutar.Parameters.Add("@IDKATIOS", SqlDbType.VarChar);
                loParam.Value = gsIdkatios;

                loParam = oCmdEjecutar.Parameters.Add("@IDUBICACION", SqlDbType.VarChar);
                loParam.Value = idUbicacion;

                loParam = oCmdEjecutar.Parameters.Add("@IDHUB", SqlDbType.VarChar);
                loParam.Value = oHub.IdHub;

                loParam = oCmdEjecutar.Parameters.Add("@APLPROPIOS", SqlDbType.VarChar);
                loParam.Value = oHub.APLPropios;

                // Configuracion is sent as the legacy Text type, so its length is not limited by a
                // VarChar size.
                loParam = oCmdEjecutar.Parameters.Add("@CONFIGURACION", SqlDbType.Text);
                loParam.Value = oHub.Configuracion;

                loParam = oCmdEjecutar.Parameters.Add("@TIPO", SqlDbType.VarChar);
                loParam.Value = oHub.Tipo;

                loParam = oCmdEjecutar.Parameters.Add("@ESTADO", SqlDbType.VarChar);
                loParam.Value = oHub.Estado;

                loParam = oCmdEjecutar.Parameters.Add("@BASE", SqlDbType.Float);
                loParam.Value = oHub.Base;

                loParam = oCmdEjecutar.Parameters.Add("@TDOCACTIVO", SqlDbType.VarChar);
                // A null TdocActivo or NdocActivo is sent as an empty string, not as a missing
                // value.
                loParam.Value = oHub.TdocActivo != null ? oHub.TdocActivo : "";

                loParam = oCmdEjecutar.Parameters.Add("@NDOCACTIVO", SqlDbType.VarChar);
                loParam.Value = oHub.NdocActivo != null ? oHub.NdocActivo : "";

                // Execution errors come back through lError and sError, and the caller's loop
                // checks them after each hub.
                loSQL.sql_EjecutarProcedimientoXTransaccion(oCmdEjecutar, ref lError, ref sError);

            }
            catch (Exception ex)
            {
                // Any exception, for example from a hub property or the command, is turned into
                // code 10002 with its message. CU_Ubicaciones then stops and rolls back.
                lError = 10002; sError = ex.Message;
            }
           
            
        }

        #endregion



        #region VALIDACIONES PARA TODO

        /// <summary>
        /// Checks which order items cannot be supplied by the order's first person, identified by
        /// M3PerXProceso[0].Ndoc together with nombreAdicionalProveedor. The result lists failing
        /// item IDs inside DESCRIPCION, and an empty DESCRIPCION with ERROR 0 means every checked
        /// item passed.
        /// </summary>
        public XmlDocument validarPrdsMismoProveedor(M3Procesos oM3Procesos, string nombreAdicionalProveedor)
        {
            GSQL goSQL = new GSQL(gsConexion);
            long lError = 0;
            string msgError = "";
            string sPrdErr = "";
            SqlCommand oCME = goSQL.crearTransaccion(ref lError, ref msgError);

            XmlDocument xResult;
            SqlParameter loParam;

            try
            {
                xResult = new XmlDocument();
                // With no persons in M3PerXProceso, the loop is skipped and the result is ERROR 0
                // with an empty DESCRIPCION.
                if (oM3Procesos.M3PerXProceso.Count > 0)
                    foreach (M3PEncItems item in oM3Procesos.M3ENC)
                    {
                        // Only items whose CANTIDAD concept parses to more than zero are checked.
                        // If an item has no CANTIDAD concept, Find returns null, and the exception
                        // ends the whole validation with code 999.
                        if (double.Parse(item.DetalleItems.Find(x => x.NombreConcepto == "CANTIDAD").Valor) > 0)
                        {
                            loParam = new SqlParameter();

                            // The command is shared across items, so the parameters from the
                            // previous item are cleared before new ones are added.
                            oCME.Parameters.Clear();
                            oCME.CommandType = CommandType.StoredProcedure;
                            oCME.CommandText = "validarPrdsMismoProveedor";

                            loParam = oCME.Parameters.Add("@IDKATIOS", SqlDbType.VarChar);
                            loParam.Value = gsIdkatios;

                            loParam = oCME.Parameters.Add("@SKP1", SqlDbType.VarChar);
                            loParam.Value = item.IdProducto;

                            loParam = oCME.Parameters.Add("@ADICIONAL", SqlDbType.VarChar);
                            loParam.Value = nombreAdicionalProveedor;

                            loParam = oCME.Parameters.Add("@NDOCPROVEEDOR", SqlDbType.VarChar);
                            loParam.Value = oM3Procesos.M3PerXProceso[0].Ndoc;

                            xResult = goSQL.sql_SeleccionRegistrosXMLExplicitV2(oCME, ref lError, ref msgError);

                            if (lError == 0)
                            {
                                // The procedure's RESPUESTA text "0" marks a failing product. Each
                                // one adds an element such as <PRODUCTO>15</PRODUCTO> to the list.
                                if (xResult.SelectSingleNode("RESPUESTA").InnerText == "0")
                                {
                                    sPrdErr += "<PRODUCTO>" + item.ID + "</PRODUCTO>";
                                }
                            }
                            else
                            {
                                // Throwing here sends control to the catch, which keeps the
                                // nonzero lError as the reported code.
                                throw new Exception("Error validarPrdsMismoProveedor");
                            }
                        }
                    }
                // LoadXml replaces the last procedure response with the summary. For example, if
                // item 15 returned "0" and item 16 returned anything else, DESCRIPCION holds only
                // <PRODUCTO>15</PRODUCTO>.
                xResult.LoadXml("<RESPUESTA> <ERROR>0</ERROR> <DESCRIPCION>" + sPrdErr + "</DESCRIPCION></RESPUESTA>");
            }
            catch (Exception ex)
            {
                // Code 999 is used only when the exception did not come from a reported database
                // error, such as a parse failure or a missing concept.
                lError = (lError == 0) ? 999 : lError;
                xResult = new XmlDocument();
                xResult.LoadXml("<RESPUESTA><ERROR>" + lError + "</ERROR><DESCRIPCION>" + ex.Message + "</DESCRIPCION></RESPUESTA>");
            }
            // The commit or rollback is decided from the ERROR node of whichever document was
            // built, so the summary path commits and the catch path rolls back.
            if (xResult.SelectSingleNode("RESPUESTA/ERROR").InnerText == "0")
            {
                oCME.Transaction.Commit();
            }
            else
            {
                oCME.Transaction.Rollback();
            }
            goSQL.closeConnection();
            return xResult;
        }

        /// <summary>
        /// Checks, for each item that moves inventory, whether the stock at location Ubic1 would go
        /// negative. Items that would are listed with their SKU and a CANTIDADACT value in
        /// DESCRIPCION.
        /// </summary>
        public XmlDocument validarRestriccionInvNegativo(M3Procesos oM3Procesos)
        {
            GSQL goSQL = new GSQL(gsConexion);
            long lError = 0;
            string msgError = "";
            string sPrdErr = "";
            SqlCommand oCME = goSQL.crearTransaccion(ref lError, ref msgError);

            XmlDocument xResult;
            SqlParameter loParam;
            M3PDetalleItems aplInven;
            double cantidadOM, cantidadIM;

            try
            {
                xResult = new XmlDocument();
                foreach (M3PEncItems item in oM3Procesos.M3ENC)
                {
                    cantidadOM = double.Parse(item.DetalleItems.Find(x => x.NombreConcepto == "CANTIDAD").Valor);
                    aplInven = item.DetalleItems.Find(x => x.NombreConcepto == "ADC_APLINVENTARIO");
                    // An item is checked only if its quantity is positive and its
                    // ADC_APLINVENTARIO concept is missing or has any value other than "0". A
                    // value of "0" excludes the item.
                    if (cantidadOM > 0 && (aplInven == null || !aplInven.Valor.Equals("0")))
                    {
                        loParam = new SqlParameter();

                        oCME.Parameters.Clear();
                        oCME.CommandType = CommandType.StoredProcedure;
                        oCME.CommandText = "validarRestriccionInvNegativo";

                        loParam = oCME.Parameters.Add("@IDKATIOS", SqlDbType.VarChar);
                        loParam.Value = gsIdkatios;

                        loParam = oCME.Parameters.Add("@SKU", SqlDbType.VarChar);
                        loParam.Value = item.IdProducto;

                        // The quantity is parsed as a double and sent as Decimal, and ADO.NET
                        // converts it when the command runs.
                        loParam = oCME.Parameters.Add("@CANTIDAD", SqlDbType.Decimal);
                        loParam.Value = cantidadOM;

                        loParam = oCME.Parameters.Add("@UBICACION", SqlDbType.VarChar);
                        loParam.Value = oM3Procesos.Ubic1;



                        xResult = goSQL.sql_SeleccionRegistrosXMLExplicitV2(oCME, ref lError, ref msgError);

                        if (lError == 0)
                        {
                            // The procedure's RESPUESTA text must parse as a number. A non-numeric
                            // value throws, and the catch reports it as 999.
                            cantidadIM = double.Parse(xResult.SelectSingleNode("RESPUESTA").InnerText);

                            if (cantidadIM < 0)
                            {
                                // CANTIDADACT adds the ordered quantity back to the returned
                                // value. For example, an order of 5 with a returned -2 is recorded
                                // as CANTIDADACT="3".
                                sPrdErr += "<PRODUCTO CANTIDADACT=\"" + (cantidadIM + cantidadOM) + "\" SKU=\"" + item.IdProducto + "\"></PRODUCTO>";
                            }
                        }
                        else
                        {
                            // The database message is appended, so it reaches DESCRIPCION through
                            // the catch below.
                            throw new Exception("Error validarRestriccionInvNegativo: " + msgError);
                        }
                    }
                   
                }
                xResult.LoadXml("<RESPUESTA> <ERROR>0</ERROR> <DESCRIPCION>" + sPrdErr + "</DESCRIPCION></RESPUESTA>");
            }
            catch (Exception ex)
            {
                lError = (lError == 0) ? 999 : lError;
                xResult = new XmlDocument();
                xResult.LoadXml("<RESPUESTA><ERROR>" + lError + "</ERROR><DESCRIPCION>" + ex.Message + "</DESCRIPCION></RESPUESTA>");
            }
            // ERROR "0" commits and anything else rolls back, the same rule as in
            // validarPrdsMismoProveedor.
            if (xResult.SelectSingleNode("RESPUESTA/ERROR").InnerText == "0")
            {
                oCME.Transaction.Commit();
            }
            else
            {
                oCME.Transaction.Rollback();
            }
            goSQL.closeConnection();
            return xResult;
        }

       #endregion



        /// <summary>
        /// Collects shipping inputs from the order's dynamic fields and passes them to procedure
        /// getInfoPrdGastosEnvio with the location and the order's net value. It returns the
        /// procedure's XML as is, or an error document.
        /// </summary>
        public XmlDocument getInfoPrdGastosEnvio(M3Procesos oM3Procesos)
        {
            GSQL goSQL = new GSQL(gsConexion);
            long lError = 0;
            string msgError = "";
            string codPostal = "";
            string formaEnvio = "";
            string pais = "";
            string colonia = "";
            M3PDinamicas tDinEnv;
            SqlCommand oCME = goSQL.crearComando(ref lError, ref msgError);

            XmlDocument xResult;
            SqlParameter loParam;
            string[] cols;

            try
            {

                // Each shipping dynamic is looked up by exact name. A missing one leaves its
                // variable as an empty string rather than failing.
                tDinEnv = oM3Procesos.lM3PDinamicas.Find(x => x.Nombre == "ENV_COD_POSTAL");
                if (tDinEnv != null)
                {
                    codPostal = tDinEnv.Valor;
                }

                tDinEnv = oM3Procesos.lM3PDinamicas.Find(x => x.Nombre == "ENV_FORMA");
                if (tDinEnv != null)
                {
                    formaEnvio = tDinEnv.Valor;
                }

                tDinEnv = oM3Procesos.lM3PDinamicas.Find(x => x.Nombre == "ENV_PAIS");
                if (tDinEnv != null)
                {
                    pais = tDinEnv.Valor;
                }

                tDinEnv = oM3Procesos.lM3PDinamicas.Find(x => x.Nombre == "ENV_DIRECCION");
                if (tDinEnv != null)
                {
                    // ENV_DIRECCION is a pipe-separated value, and its fourth field is taken in
                    // upper case as the neighborhood. For "Calle 1|10|B|centro|x" this gives
                    // "CENTRO". With fewer than four fields, colonia stays empty.
                    cols = tDinEnv.Valor.Split('|');
                    if (cols.Length > 3 && cols[3] != null)
                        colonia = tDinEnv.Valor.Split('|')[3].ToUpper();
                }

                loParam = new SqlParameter();

                oCME.Parameters.Clear();
                oCME.CommandType = CommandType.StoredProcedure;
                oCME.CommandText = "getInfoPrdGastosEnvio";

                loParam = oCME.Parameters.Add("@IDKATIOS", SqlDbType.VarChar);
                loParam.Value = gsIdkatios;

                loParam = oCME.Parameters.Add("@CODPOSTAL", SqlDbType.VarChar);
                loParam.Value = codPostal;

                loParam = oCME.Parameters.Add("@UBICACION", SqlDbType.VarChar);
                loParam.Value = oM3Procesos.Ubic1;

                // ValorNeto is the order's net value, sent as the order amount.
                loParam = oCME.Parameters.Add("@VALORPEDIDO", SqlDbType.Decimal);
                loParam.Value = oM3Procesos.ValorNeto;

                loParam = oCME.Parameters.Add("@TIPOENVIO", SqlDbType.VarChar);
                loParam.Value = formaEnvio;

                loParam = oCME.Parameters.Add("@PAIS", SqlDbType.VarChar);
                loParam.Value = pais;

                loParam = oCME.Parameters.Add("@COLONIA", SqlDbType.VarChar);
                loParam.Value = colonia;

                // This uses a plain command with no transaction, because the method only reads.
                xResult = goSQL.sql_SeleccionRegistrosXMLExplicitV2(oCME, ref lError, ref msgError);


                // Only the error code is checked here. An empty result is returned unchanged to
                // the caller.
                if (lError != 0)
                {
                    throw new Exception("Error getInfoPrdGastosEnvio");
                }
            }
            catch (Exception ex)
            {
                lError = (lError == 0) ? 999 : lError;
                xResult = new XmlDocument();
                xResult.LoadXml("<RESPUESTA><ERROR>" + lError + "</ERROR><DESCRIPCION>" + ex.Message + "</DESCRIPCION></RESPUESTA>");
            }
            goSQL.closeConnection();
            return xResult;
        }

        /// <summary>
        /// Lists products through procedure GET_PRODUCTOS, with an optional filter, and returns its
        /// XML or an error document.
        /// </summary>
        public XmlDocument getProductos(string filtro)
        {
            GSQL goSQL = new GSQL(gsConexion);
            long lError = 0;
            string msgError = "";
            

            SqlCommand oCME = goSQL.crearComando(ref lError, ref msgError);

            XmlDocument xResult;

            try
            {
                SqlParameter loParam = new SqlParameter();


                oCME.Parameters.Clear();
                oCME.CommandType = CommandType.StoredProcedure;
                oCME.CommandText = "GET_PRODUCTOS";

                // A null filter leaves @FILTRO out entirely, so the procedure runs without that
                // parameter. An empty string is still sent.
                if (filtro != null)
                {
                    loParam = oCME.Parameters.Add("@FILTRO", SqlDbType.VarChar);
                    loParam.Value = filtro;
                }

                xResult = goSQL.sql_SeleccionRegistrosXMLExplicitV2(oCME, ref lError, ref msgError);
            }
            catch (Exception ex)
            {
                // Exceptions become a RESPUESTA document, using the reported code if there is one
                // and 999 otherwise.
                lError = (lError == 0) ? 999 : lError;
                xResult = new XmlDocument();
                xResult.LoadXml("<RESPUESTA><ERROR>" + lError + "</ERROR><DESCRIPCION>" + ex.Message + "</DESCRIPCION></RESPUESTA>");
            }
            goSQL.closeConnection();
            return xResult;
        }
    }
}
