using M3.Models.Maestro;
using M3.Models.Registro;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using System;
using System.Data;
using System.Data.SqlClient;
using System.Net.Http;
using System.Web.Http;
using System.Xml;
using Trace;
using WE8Persistencia;

namespace M3.Negocio
{
    //CONTROL DE CAMBIO: CR-04 INICIO
    public partial class RNM3Maestro
    {
        #region getInfoProcesoM3
        /// <summary>
        /// Looks up one location by its numeric id through M3_GetUbicacionByFE and turns the reply
        /// into an M3Ubicacion object. It returns null when the reply has an ERROR node or no
        /// M3UBICACION node, and in that case logs the id.
        /// </summary>
        public M3.Models.Maestro.M3Ubicacion M3_GetUbicacionByFEObject(double dIdUbicacion)
        {
            XmlDocument xmlUbicacion = new XmlDocument();
            XmlDocument xmlDoc = new XmlDocument();
            M3Ubicacion oM3Ubicacion = new M3.Models.Maestro.M3Ubicacion();

            we7Trace.GetInstance.escribir(TypesTrace.NIVEL1, "M3_GetUbicacionByFEObject", "Entro");

            xmlDoc = M3_GetUbicacionByFE(dIdUbicacion);
            // Both checks are needed: an ERROR node means the lookup failed, and a reply without
            // any M3UBICACION node means nothing was found. Only when neither holds is the first
            // M3UBICACION element used.
            if (xmlDoc.SelectSingleNode("/RESPUESTA/ERROR") == null && xmlDoc.SelectNodes("/RESPUESTA/M3UBICACION").Count > 0)
            {
                // The element is copied into its own document through OuterXml, so
                // desSerializarM3Ubicacion receives a document whose root is M3UBICACION rather
                // than RESPUESTA. If several M3UBICACION nodes exist, only the first is kept.
                xmlUbicacion.LoadXml(xmlDoc.SelectSingleNode("/RESPUESTA/M3UBICACION").OuterXml);
                oM3Ubicacion = oM3Ubicacion.desSerializarM3Ubicacion(xmlUbicacion);

                we7Trace.GetInstance.escribir(TypesTrace.NIVEL1, "M3_GetUbicacionByFEObject", "Salio");
                return oM3Ubicacion;
            }
            else //NO HAY DATOS 
            {
                we7Trace.GetInstance.escribir(TypesTrace.NIVEL1, "M3_GetUbicacionByFEObject", "NO DATA: " + dIdUbicacion);
                return null;
            }
        }

        //TipoProceso
        public XmlDocument get_TiposProceso(string actividad = "Ventas")
        {
            XmlDocument xmlDoc;

            // Runs get_TiposProceso for the current gsIdkatios and the given activity, which is
            // "Ventas" when the caller passes nothing, and returns the XML built by
            // sql_SeleccionRegistrosXMLExplicit. Any exception closes the connection and yields
            // null, so callers must check for null before reading nodes.
            GSQL sql = new GSQL(gsConexion);
            try
            {
                Int64 lError = 0;
                string sError = "";

                M3Ubicacion oM3Ubicacion = new M3.Models.Maestro.M3Ubicacion();

                SqlCommand oCmdEjecutar = sql.crearComando(ref lError, ref sError);

                SqlParameter Parametro = new SqlParameter();
                oCmdEjecutar.Parameters.Clear();
                oCmdEjecutar.CommandType = CommandType.StoredProcedure;
                oCmdEjecutar.CommandText = "get_TiposProceso";

                Parametro = oCmdEjecutar.Parameters.Add("@IDKATIOS", SqlDbType.VarChar);
                Parametro.Value = gsIdkatios;

                Parametro = oCmdEjecutar.Parameters.Add("@ACTIVIDAD", SqlDbType.VarChar);
                Parametro.Value = actividad;

                xmlDoc = sql.sql_SeleccionRegistrosXMLExplicit(oCmdEjecutar, ref lError, ref sError, false, false);

                // The connection is closed both here and in the catch block, because the GSQL
                // object is created before the try and would otherwise stay open after a failure.
                sql.closeConnection();
                return xmlDoc;
            }
            catch (Exception)
            {
                sql.closeConnection();
                return null;
            }
        }
        /// <summary>
        /// Calls get_InfoPersona_Proceso with gsIdkatios, the M3 id, the process id and the net
        /// amount. It returns the XML, or null on any exception, and closes the connection in both
        /// cases.
        /// </summary>
        public XmlDocument get_InfoPersona_Proceso(string sIdM3, string sIdProceso, double valor_neto, string sRFC)
        {
            XmlDocument xmlDoc;

            GSQL sql = new GSQL(gsConexion);
            try
            {
                Int64 lError = 0;
                string sError = "";

                M3Ubicacion oM3Ubicacion = new M3.Models.Maestro.M3Ubicacion();

                SqlCommand oCmdEjecutar = sql.crearComando(ref lError, ref sError);

                SqlParameter Parametro = new SqlParameter();
                oCmdEjecutar.Parameters.Clear();
                oCmdEjecutar.CommandType = CommandType.StoredProcedure;
                oCmdEjecutar.CommandText = "get_InfoPersona_Proceso";

                Parametro = oCmdEjecutar.Parameters.Add("@IDKATIOS", SqlDbType.VarChar);
                Parametro.Value = gsIdkatios;

                Parametro = oCmdEjecutar.Parameters.Add("@IDM3", SqlDbType.VarChar);
                Parametro.Value = sIdM3;

                Parametro = oCmdEjecutar.Parameters.Add("@IDPROCESO", SqlDbType.VarChar);
                Parametro.Value = sIdProceso;

                // valor_neto is a double but goes out typed as Decimal, so the value is converted
                // when the command executes.
                Parametro = oCmdEjecutar.Parameters.Add("@VALOR_NETO", SqlDbType.Decimal);
                Parametro.Value = valor_neto;
                // AGREGAR OPCIONAL
                if (sRFC != null)
                {
                    Parametro = oCmdEjecutar.Parameters.Add("@RFC", SqlDbType.VarChar);
                    Parametro.Value = sRFC;
                }

                xmlDoc = sql.sql_SeleccionRegistrosXMLExplicit(oCmdEjecutar, ref lError, ref sError, false, false);

                sql.closeConnection();
                return xmlDoc;
            }
            catch (Exception)
            {
                sql.closeConnection();
                return null;
            }
        }
        /// <summary>
        /// Runs get_ProcesosAbiertos for one location id and the sIdProcesos string, both passed as
        /// VarChar exactly as received. The result is the procedure's XML, or null after any
        /// exception.
        /// </summary>
        public XmlDocument get_ProcesosAbiertos(string sIdUbic, string sIdProcesos)
        {
            XmlDocument xmlDoc;

            GSQL sql = new GSQL(gsConexion);
            try
            {
                Int64 lError = 0;
                string sError = "";

                M3Ubicacion oM3Ubicacion = new M3.Models.Maestro.M3Ubicacion();

                SqlCommand oCmdEjecutar = sql.crearComando(ref lError, ref sError);

                SqlParameter Parametro = new SqlParameter();
                oCmdEjecutar.Parameters.Clear();
                oCmdEjecutar.CommandType = CommandType.StoredProcedure;
                oCmdEjecutar.CommandText = "get_ProcesosAbiertos";

                Parametro = oCmdEjecutar.Parameters.Add("@IDKATIOS", SqlDbType.VarChar);
                Parametro.Value = gsIdkatios;

                Parametro = oCmdEjecutar.Parameters.Add("@IDUBICACION", SqlDbType.VarChar);
                Parametro.Value = sIdUbic;

                Parametro = oCmdEjecutar.Parameters.Add("@IDPROCESOS", SqlDbType.VarChar);
                Parametro.Value = sIdProcesos;

                xmlDoc = sql.sql_SeleccionRegistrosXMLExplicit(oCmdEjecutar, ref lError, ref sError, false, false);

                sql.closeConnection();
                return xmlDoc;
            }
            catch (Exception)
            {
                sql.closeConnection();
                return null;
            }
        }

        /// <summary>
        /// Builds an M3Procesos object for one M3 id and process id. It asks a new RNM3, created
        /// with gsIdkatios and two empty strings, for the process XML and loads it through
        /// cargarDesdeXML; any failure along the way ends with null.
        /// </summary>
        public M3Procesos get_proceso_object(string sIDM3, string sIdproceso)
        {
            M3Procesos oProceso = new M3Procesos();

            RNM3 rnm3 = new RNM3(gsIdkatios, "", "");
            try
            {
                we7Trace.GetInstance.escribir(TypesTrace.NIVEL1, "get_proceso_object", "Entro");
                XmlDocument xmlProceso = rnm3.GetProcesoM3ByIdM3(sIDM3, sIdproceso, false);
                // The reply counts as usable only when it has no /RESPUESTA/ERROR node and at
                // least one M3ENC under an M3P root. Any other reply falls into the else branch.
                if (xmlProceso.SelectSingleNode("/RESPUESTA/ERROR") == null && xmlProceso.SelectNodes("/M3P/M3ENC").Count > 0)
                {
                    //Se carga el objeto oProceso con los datos de xmlProceso (XML de salida del proceso)
                    oProceso = oProceso.cargarDesdeXML(xmlProceso);
                }
                else
                {
                    // Throwing here sends the no-data case into the same catch as real errors. It
                    // is therefore logged with its message, and the method returns null instead of
                    // an empty M3Procesos.
                    throw new Exception("Error al obtener ProcesoM3");
                }
            }
            catch (Exception ex)
            {
                we7Trace.GetInstance.escribir(TypesTrace.NIVEL1, "get_proceso_object", "catch: " + ex.Message);
                oProceso = null;
            }
            return oProceso;
        }
        #endregion

        #region getPackDet
        /// <summary>
        /// Runs GetPackDetBySKU for one SKU and returns the procedure's XML directly. On an
        /// exception the message is logged and the method returns the empty XmlDocument created
        /// before the try, which has no DocumentElement, so callers should test for that rather
        /// than for null.
        /// </summary>
        public XmlDocument getPackDetBySKU(string sku)
        {
            we7Trace.GetInstance.escribir(TypesTrace.NIVEL0, "getPackDetBySKU: RN", "Entra");
            JObject obj = new JObject();
            string sError = "";
            long lError = 0;
            GSQL objSQL = new GSQL(gsConexion);
            // Because the command is created outside the try, an exception thrown while creating
            // it reaches the caller instead of the catch below.
            SqlCommand objComandoX = objSQL.crearComando(ref lError, ref sError);
            XmlDocument xmlRespuestaProcedure = new XmlDocument();
            try
            {
                SqlParameter parametro = new SqlParameter();
                objComandoX.Parameters.Clear();
                objComandoX.CommandType = CommandType.StoredProcedure;
                objComandoX.CommandText = "GetPackDetBySKU";

                parametro = objComandoX.Parameters.Add("@IDKATIOS", SqlDbType.VarChar);
                parametro.Value = gsIdkatios;
                parametro = objComandoX.Parameters.Add("@SKU", SqlDbType.VarChar);
                parametro.Value = sku;

                xmlRespuestaProcedure = objSQL.sql_SeleccionRegistrosXMLExplicit(objComandoX, ref lError, ref sError, false, false);
                we7Trace.GetInstance.escribir(TypesTrace.NIVEL0, "getPackDetBySKU: RN", "Sale");
            }
            catch (Exception ex)
            {
                we7Trace.GetInstance.escribir(TypesTrace.NIVEL0, "getPackDetBySKU: RN", "Catch: " + ex.Message);
                obj.Add("Error", "Error no controlado. " + ex.Message);
            }
            // closeConnection sits after the try/catch, so it runs on both the normal and the
            // exception path.
            objSQL.closeConnection();
            return xmlRespuestaProcedure;
        }
        #endregion

        #region getPais
        /// <summary>
        /// Runs M3_GETUBICACIONCOMPLETE for the current gsIdkatios and returns its XML. A nonzero
        /// lError replaces the result with a RESPUESTA document carrying that code and sError, and
        /// an exception yields the fixed code 9999.
        /// </summary>
        public XmlDocument M3_GETUBICACIONCOMPLETE()
        {
            XmlDocument xmlDoc;

            try
            {
                GSQL sql = new GSQL(gsConexion);
                Int64 lError = 0;
                string sError = "";

                SqlCommand oCmdEjecutar = sql.crearComando(ref lError, ref sError);

                SqlParameter Parametro = new SqlParameter();
                oCmdEjecutar.Parameters.Clear();
                oCmdEjecutar.CommandType = CommandType.StoredProcedure;
                oCmdEjecutar.CommandText = "M3_GETUBICACIONCOMPLETE";

                Parametro = oCmdEjecutar.Parameters.Add("@IDKATIOS", SqlDbType.VarChar);
                Parametro.Value = gsIdkatios;

                xmlDoc = sql.sql_SeleccionRegistrosXMLExplicit(oCmdEjecutar, ref lError, ref sError, false, false);

                // lError is checked after the call, so a failure reported through the ref
                // arguments still reaches the caller as an ERROR node. For example, lError 547
                // with sError "x" gives
                // <RESPUESTA><ERROR>547</ERROR><DESCRIPCION>x</DESCRIPCION></RESPUESTA>.
                if (lError != 0)
                {
                    xmlDoc = new XmlDocument();
                    xmlDoc.LoadXml("<RESPUESTA>" +
                                  "<ERROR>" + lError + "</ERROR>" +
                                  "<DESCRIPCION>" + sError + "</DESCRIPCION>" +
                                  "</RESPUESTA>");
                }

                sql.closeConnection();
                return xmlDoc;
            }
            catch (Exception)
            {
                xmlDoc = new XmlDocument();
                xmlDoc.LoadXml("<RESPUESTA>" +
                               "<ERROR>9999</ERROR>" +
                               "<DESCRIPCION>ERROR NO CONTROLADO M3GetProductoBySKP1</DESCRIPCION>" +
                               "</RESPUESTA>");
            }
            return xmlDoc;
        }

        /// <summary>
        /// Same flow as M3_GETUBICACIONCOMPLETE, but runs the M3_GETUBICACIONSIMPLE procedure. Its
        /// error documents use the same layout and the same fixed 9999 text.
        /// </summary>
        public XmlDocument M3_GETUBICACIONSIMPLE()
        {
            XmlDocument xmlDoc;

            try
            {
                GSQL sql = new GSQL(gsConexion);
                Int64 lError = 0;
                string sError = "";

                SqlCommand oCmdEjecutar = sql.crearComando(ref lError, ref sError);

                SqlParameter Parametro = new SqlParameter();
                oCmdEjecutar.Parameters.Clear();
                oCmdEjecutar.CommandType = CommandType.StoredProcedure;
                oCmdEjecutar.CommandText = "M3_GETUBICACIONSIMPLE";

                Parametro = oCmdEjecutar.Parameters.Add("@IDKATIOS", SqlDbType.VarChar);
                Parametro.Value = gsIdkatios;

                xmlDoc = sql.sql_SeleccionRegistrosXMLExplicit(oCmdEjecutar, ref lError, ref sError, false, false);

                if (lError != 0)
                {
                    xmlDoc = new XmlDocument();
                    xmlDoc.LoadXml("<RESPUESTA>" +
                                  "<ERROR>" + lError + "</ERROR>" +
                                  "<DESCRIPCION>" + sError + "</DESCRIPCION>" +
                                  "</RESPUESTA>");
                }

                sql.closeConnection();
                return xmlDoc;
            }
            catch (Exception)
            {
                xmlDoc = new XmlDocument();
                xmlDoc.LoadXml("<RESPUESTA>" +
                               "<ERROR>9999</ERROR>" +
                               "<DESCRIPCION>ERROR NO CONTROLADO M3GetProductoBySKP1</DESCRIPCION>" +
                               "</RESPUESTA>");
            }
            return xmlDoc;
        }
        #endregion

        /// <summary>
        /// Saves the barcodes in codsxPrd inside one transaction by calling m3_auCodsXPrd, then
        /// commits when lError is still zero and rolls back otherwise. The response carries either
        /// lError and sError or code 0 with a success text, and an exception yields code 1001.
        /// </summary>
        public XmlDocument addBarCodes(M3CodsXPRD codsxPrd)
        {
            XmlDocument xmlDoc;
            GSQL oGSQL = null;

            try
            {
                oGSQL = new GSQL(gsConexion);
                Int64 lError = 0;
                string sError = "";

                SqlCommand oCmdEjecutar = oGSQL.crearTransaccion(ref lError, ref sError);
                // The helper receives the transaction's command and the ref error pair, and this
                // method reads its outcome only from lError, never from a return value. The final
                // null argument is passed as given.
                m3_auCodsXPrd(codsxPrd, oCmdEjecutar, oGSQL, ref lError, ref sError, null);

                if (lError != 0)
                {
                    oCmdEjecutar.Transaction.Rollback();
                    xmlDoc = new XmlDocument();
                    xmlDoc.LoadXml("<RESPUESTA>" +
                                  "<ERROR>" + lError + "</ERROR>" +
                                  "<DESCRIPCION>" + sError + "</DESCRIPCION>" +
                                  "</RESPUESTA>");
                }
                else
                {
                    oCmdEjecutar.Transaction.Commit();

                    xmlDoc = new XmlDocument();
                    xmlDoc.LoadXml("<RESPUESTA>" +
                                "<ERROR>" + 0 + "</ERROR>" +
                                "<DESCRIPCION>Operacion realizada exitosamente</DESCRIPCION>" +
                                "</RESPUESTA>");
                }

                oGSQL.closeConnection();
            }
            catch (Exception)
            {
                // oGSQL starts as null outside the try, so the catch can tell whether the
                // connection was ever created before it tries to close it.
                if (oGSQL != null)
                {
                    oGSQL.closeConnection();
                }
                xmlDoc = new XmlDocument();
                xmlDoc.LoadXml("<RESPUESTA>" +
                               "<ERROR>" + 1001 + "</ERROR>" +
                               "<DESCRIPCION>ERROR NO CONTROLADO</DESCRIPCION>" +
                               "</RESPUESTA>");
            }
            return xmlDoc;
        }

        //CONTROL DE CAMBIO: INICIO
        //Descripcion: addPromocion
        public XmlDocument addPromocion(Models.Promociones.M3ENCPROMO oM3Promo)
        {
            // Writes a whole promotion in one transaction: the header first, then for each
            // grouping its own row, each of its conditions and each condition's detail rows, so
            // parents are written before their children. All helpers share oCmdEjecutar and report
            // through lError and sError, and their returned XML is not used. The transaction
            // commits only when lError is zero after the last write; otherwise it rolls back and
            // the response carries lError and sError.
            XmlDocument xmlDoc;
            GSQL oGSQL = null;
            // oCmdEjecutar is declared outside the try so the catch can reach its Transaction to
            // roll back.
            SqlCommand oCmdEjecutar = null;
            try
            {
                oGSQL = new GSQL(gsConexion);
                Int64 lError = 0;
                string sError = "";

                oCmdEjecutar = oGSQL.crearTransaccion(ref lError, ref sError);

                // If the header write fails, none of the groupings are attempted and the method
                // goes straight to the rollback below.
                M3_AUM3Promocion(oM3Promo, oCmdEjecutar, oGSQL, ref lError, ref sError);
                if (lError == 0)
                {
                    foreach (Models.Promociones.M3CONDIAGRUPACION oC in oM3Promo.M3CONDIAGRUPACION)
                    {
                        // Each helper clears and refills the parameters of this same command, so
                        // the calls depend on running strictly one after another.
                        M3_AUM3CONDIAGRUPACION(oC, oCmdEjecutar, oGSQL, ref lError, ref sError);
                        
                        // A nonzero lError ends the loop over groupings, and the conditions of the
                        // grouping that failed are skipped.
                        if (lError != 0)
                        {
                            break;
                        }
                        
                        foreach (Models.Promociones.M3CONDIPROMO oY in oC.M3CONDIPROMO)
                        {
                            M3_AUM3CONDIPROMO(oY, oCmdEjecutar, oGSQL, ref lError, ref sError);

                            // A failed condition write ends the loop over this grouping's
                            // conditions, so this condition's detail rows are skipped.
                            if (lError != 0)
                            {
                                break;
                            }

                            foreach (Models.Promociones.M3DETCONDIPROMO oT in oY.M3DETCONDIPROMO)
                            {
                                M3_AUM3DETCONDIPROMO(oT, oCmdEjecutar, oGSQL, ref lError, ref sError);

                                // A failed detail write ends the loop over this condition's
                                // details.
                                if (lError != 0)
                                {
                                    break;
                                }
                            }
                        }
                    }
                }
                
                // Commit or rollback depends only on lError as it stands after the loops. For
                // example, if a detail write sets lError to 9999 in its catch and nothing later
                // resets it, the transaction is rolled back and the response carries 9999.
                if (lError != 0)
                {
                    oCmdEjecutar.Transaction.Rollback();
                    xmlDoc = new XmlDocument();
                    xmlDoc.LoadXml("<RESPUESTA>" +
                                  "<ERROR>" + lError + "</ERROR>" +
                                  "<DESCRIPCION>" + sError + "</DESCRIPCION>" +
                                  "</RESPUESTA>");
                }
                else
                {
                    oCmdEjecutar.Transaction.Commit();

                    xmlDoc = new XmlDocument();
                    xmlDoc.LoadXml("<RESPUESTA>" +
                                "<ERROR>" + 0 + "</ERROR>" +
                                "<DESCRIPCION>Operacion realizada exitosamente</DESCRIPCION>" +
                                "</RESPUESTA>");
                }

                oGSQL.closeConnection();
            }
            catch (Exception ex)
            {
                // On an exception the open transaction is rolled back and the connection closed.
                // The response is ERROR 9999 with the exception message.
                try
                {
                    // Transaction is checked for null because the exception may have occurred
                    // before crearTransaccion returned a command with a transaction. A rollback
                    // failure is swallowed so the connection is still closed and the 9999 response
                    // still built.
                    if (oCmdEjecutar != null && oCmdEjecutar.Transaction != null)
                    {
                        oCmdEjecutar.Transaction.Rollback();
                    }
                }
                catch (Exception)
                {
                }
                if (oGSQL != null)
                {
                    oGSQL.closeConnection();
                }
                xmlDoc = new XmlDocument();
                xmlDoc.LoadXml("<RESPUESTA>" +
                               "<ERROR>" + 9999 + "</ERROR>" +
                               "<DESCRIPCION>" + "ERROR NO CONTROLADO addProducto " + ex.Message + "</DESCRIPCION>" +
                               "</RESPUESTA>");
            }
            return xmlDoc;
        }

        //ADD TABLA PARAMETROS
        public XmlDocument addParametros(string grupo, string content)
        {
            // Inserts one parameter row for the given group and content inside a transaction
            // through M3_ADDTBLPARAMETROS. It commits when lError stays zero and rolls back
            // otherwise; an exception produces code 9999 with the exception message.
            XmlDocument xmlDoc;

            try
            {
                GSQL oGSQL = new GSQL(gsConexion);
                Int64 lError = 0;
                string sError = "";

                SqlCommand oCmdEjecutar = oGSQL.crearTransaccion(ref lError, ref sError);

                // Only lError and sError from the helper decide the outcome; the XML the helper
                // returns is not used here.
                M3_ADDTBLPARAMETROS(grupo, content, oCmdEjecutar, oGSQL, ref lError, ref sError);
                
                if (lError != 0)
                {
                    oCmdEjecutar.Transaction.Rollback();
                    xmlDoc = new XmlDocument();
                    xmlDoc.LoadXml("<RESPUESTA>" +
                                  "<ERROR>" + lError + "</ERROR>" +
                                  "<DESCRIPCION>" + sError + "</DESCRIPCION>" +
                                  "</RESPUESTA>");
                }
                else
                {
                    oCmdEjecutar.Transaction.Commit();

                    xmlDoc = new XmlDocument();
                    xmlDoc.LoadXml("<RESPUESTA>" +
                                "<ERROR>" + 0 + "</ERROR>" +
                                "<DESCRIPCION>Operacion realizada exitosamente</DESCRIPCION>" +
                                "</RESPUESTA>");
                }

                oGSQL.closeConnection();
            }
            catch (Exception ex)
            {
                xmlDoc = new XmlDocument();
                xmlDoc.LoadXml("<RESPUESTA>" +
                               "<ERROR>" + 9999 + "</ERROR>" +
                               "<DESCRIPCION>" + "ERROR NO CONTROLADO addProducto " + ex.Message + "</DESCRIPCION>" +
                               "</RESPUESTA>");
            }
            return xmlDoc;
        }
        /// <summary>
        /// Adds one promotion condition detail row through M3_ADDM3DETCONDIPROMO, using the
        /// caller's command and transaction. It reports twice: through the ref lError and sError,
        /// which the caller uses to decide commit or rollback, and through a returned RESPUESTA
        /// document with code 0, 1000 or 9999.
        /// </summary>
        public XmlDocument M3_AUM3DETCONDIPROMO(Models.Promociones.M3DETCONDIPROMO oM3Enc,
                                                          SqlCommand oCmdEjecutar,
                                                          GSQL loSQL,
                                                          ref Int64 lError,
                                                          ref string sError)
        {
            XmlDocument xmlDoc;

            try
            {
                SqlParameter Parametro = new SqlParameter();
                // Clearing the parameters is required because the previous helper in the chain
                // used the same command object, which still holds that helper's parameters.
                oCmdEjecutar.Parameters.Clear();
                oCmdEjecutar.CommandType = CommandType.StoredProcedure;
                oCmdEjecutar.CommandText = "M3_ADDM3DETCONDIPROMO";

                Parametro = oCmdEjecutar.Parameters.Add("@IDKATIOS", SqlDbType.VarChar);
                Parametro.Value = gsIdkatios;

                // IdPromocion and IdCondicion are sent as Float, so they travel to the procedure
                // as double values.
                Parametro = oCmdEjecutar.Parameters.Add("@IDPROMOCION", SqlDbType.Float);
                Parametro.Value = oM3Enc.IdPromocion;

                Parametro = oCmdEjecutar.Parameters.Add("@IDCONDICION", SqlDbType.Float);
                Parametro.Value = oM3Enc.IdCondicion;

                Parametro = oCmdEjecutar.Parameters.Add("@CONCEPTO", SqlDbType.Text);
                Parametro.Value = oM3Enc.Concepto;

                Parametro = oCmdEjecutar.Parameters.Add("@VALOR", SqlDbType.VarChar);
                Parametro.Value = oM3Enc.Valor;

                Parametro = oCmdEjecutar.Parameters.Add("@JADICIONALES", SqlDbType.VarChar);
                Parametro.Value = oM3Enc.JAdicionales;


                xmlDoc = loSQL.sql_SeleccionRegistrosXMLExplicit(oCmdEjecutar, ref lError, ref sError, false, false);

                // On a database error lError keeps the value set by the persistence call, while
                // the returned document always says 1000. The code the caller sees through lError
                // can therefore differ from the one in the XML.
                if (lError != 0)
                {
                    xmlDoc = new XmlDocument();
                    xmlDoc.LoadXml("<RESPUESTA>" +
                                  "<ERROR>1000</ERROR>" +
                                  "<DESCRIPCION>Error M3_AUM3PRDGRP - SKP1="+ oM3Enc.IdCondicion +" - sError:" + sError + "</DESCRIPCION>" +
                                  "</RESPUESTA>");
                }
                else
                {
                    xmlDoc = new XmlDocument();
                    xmlDoc.LoadXml("<RESPUESTA>" +
                                "<ERROR>" + 0 + "</ERROR>" +
                                "<DESCRIPCION>OK</DESCRIPCION>" +
                                "</RESPUESTA>");
                }
            }
            catch (Exception)
            {
                // Setting lError here is what makes an exception visible to the caller, since the
                // exception itself is swallowed. Without it addPromocion could still see zero and
                // commit.
                lError = 9999;
                sError = "ERROR NO CONTROLADO M3_AUM3PRDGRP";

                xmlDoc = new XmlDocument();
                xmlDoc.LoadXml("<RESPUESTA>" +
                               "<ERROR>9999</ERROR>" +
                               "<DESCRIPCION>" + sError + "</DESCRIPCION>" +
                               "</RESPUESTA>");
            }
            return xmlDoc;
        }

        /// <summary>
        /// Adds one promotion condition row through M3_ADDM3CONDIPROMO. It uses the same
        /// parameters, the same reporting through lError and sError, and the same 0, 1000 and 9999
        /// documents as the detail writer.
        /// </summary>
        public XmlDocument M3_AUM3CONDIPROMO(Models.Promociones.M3CONDIPROMO oM3Enc,
                                                          SqlCommand oCmdEjecutar,
                                                          GSQL loSQL,
                                                          ref Int64 lError,
                                                          ref string sError)
        {
            XmlDocument xmlDoc;

            try
            {
                SqlParameter Parametro = new SqlParameter();
                oCmdEjecutar.Parameters.Clear();
                oCmdEjecutar.CommandType = CommandType.StoredProcedure;
                oCmdEjecutar.CommandText = "M3_ADDM3CONDIPROMO";

                Parametro = oCmdEjecutar.Parameters.Add("@IDKATIOS", SqlDbType.VarChar);
                Parametro.Value = gsIdkatios;

                Parametro = oCmdEjecutar.Parameters.Add("@IDPROMOCION", SqlDbType.Float);
                Parametro.Value = oM3Enc.IdPromocion;

                Parametro = oCmdEjecutar.Parameters.Add("@IDCONDICION", SqlDbType.Float);
                Parametro.Value = oM3Enc.IdCondicion;

                Parametro = oCmdEjecutar.Parameters.Add("@CONCEPTO", SqlDbType.Text);
                Parametro.Value = oM3Enc.Concepto;

                Parametro = oCmdEjecutar.Parameters.Add("@VALOR", SqlDbType.VarChar);
                Parametro.Value = oM3Enc.Valor;

                Parametro = oCmdEjecutar.Parameters.Add("@JADICIONALES", SqlDbType.VarChar);
                Parametro.Value = oM3Enc.JAdicionales;


                xmlDoc = loSQL.sql_SeleccionRegistrosXMLExplicit(oCmdEjecutar, ref lError, ref sError, false, false);

                // The 1000 document includes the condition id from oM3Enc, so a failure can be
                // traced to the condition row that caused it.
                if (lError != 0)
                {
                    xmlDoc = new XmlDocument();
                    xmlDoc.LoadXml("<RESPUESTA>" +
                                  "<ERROR>1000</ERROR>" +
                                  "<DESCRIPCION>Error M3_AUM3PRDGRP - SKP1=" + oM3Enc.IdCondicion + " - sError:" + sError + "</DESCRIPCION>" +
                                  "</RESPUESTA>");
                }
                else
                {
                    xmlDoc = new XmlDocument();
                    xmlDoc.LoadXml("<RESPUESTA>" +
                                "<ERROR>" + 0 + "</ERROR>" +
                                "<DESCRIPCION>OK</DESCRIPCION>" +
                                "</RESPUESTA>");
                }
            }
            catch (Exception)
            {
                // lError 9999 here ends addPromocion's loop over conditions and, unless a later
                // write resets it, leads to a rollback.
                lError = 9999;
                sError = "ERROR NO CONTROLADO M3_AUM3PRDGRP";

                xmlDoc = new XmlDocument();
                xmlDoc.LoadXml("<RESPUESTA>" +
                               "<ERROR>9999</ERROR>" +
                               "<DESCRIPCION>" + sError + "</DESCRIPCION>" +
                               "</RESPUESTA>");
            }
            return xmlDoc;
        }

        /// <summary>
        /// Adds one grouping row through M3_ADDM3CONDIAGRUPACION, sending the promotion id, the
        /// grouping id, IdCondiciones as Text and Operador as VarChar.
        /// </summary>
        public XmlDocument M3_AUM3CONDIAGRUPACION(Models.Promociones.M3CONDIAGRUPACION oM3Enc,
                                                          SqlCommand oCmdEjecutar,
                                                          GSQL loSQL,
                                                          ref Int64 lError,
                                                          ref string sError)
        {
            XmlDocument xmlDoc;

            try
            {
                SqlParameter Parametro = new SqlParameter();
                oCmdEjecutar.Parameters.Clear();
                oCmdEjecutar.CommandType = CommandType.StoredProcedure;
                oCmdEjecutar.CommandText = "M3_ADDM3CONDIAGRUPACION";

                Parametro = oCmdEjecutar.Parameters.Add("@IDKATIOS", SqlDbType.VarChar);
                Parametro.Value = gsIdkatios;

                Parametro = oCmdEjecutar.Parameters.Add("@IDPROMOCION", SqlDbType.Float);
                Parametro.Value = oM3Enc.IdPromocion;

                Parametro = oCmdEjecutar.Parameters.Add("@IDAGRUPACION", SqlDbType.Float);
                Parametro.Value = oM3Enc.IdAgrupacion;

                Parametro = oCmdEjecutar.Parameters.Add("@CONDIONES", SqlDbType.Text);
                Parametro.Value = oM3Enc.IdCondiciones;

                Parametro = oCmdEjecutar.Parameters.Add("@OPERADO", SqlDbType.VarChar);
                Parametro.Value = oM3Enc.Operador;


                // addPromocion reads the lError and sError filled by this call as soon as this
                // method returns, to decide whether to continue with the grouping's conditions.
                xmlDoc = loSQL.sql_SeleccionRegistrosXMLExplicit(oCmdEjecutar, ref lError, ref sError, false, false);

                if (lError != 0)
                {
                    xmlDoc = new XmlDocument();
                    xmlDoc.LoadXml("<RESPUESTA>" +
                                  "<ERROR>1000</ERROR>" +
                                  "<DESCRIPCION>Error M3CONDIAGRUPACION =" + oM3Enc.IdAgrupacion + " - sError:" + sError + "</DESCRIPCION>" +
                                  "</RESPUESTA>");
                }
                else
                {
                    xmlDoc = new XmlDocument();
                    xmlDoc.LoadXml("<RESPUESTA>" +
                                "<ERROR>" + 0 + "</ERROR>" +
                                "<DESCRIPCION>OK</DESCRIPCION>" +
                                "</RESPUESTA>");
                }
            }
            catch (Exception)
            {
                // As in the other writers, the swallowed exception becomes lError 9999 so the
                // caller sees the failure and does not commit.
                lError = 9999;
                sError = "ERROR NO CONTROLADO M3_AUM3PRDGRP";

                xmlDoc = new XmlDocument();
                xmlDoc.LoadXml("<RESPUESTA>" +
                               "<ERROR>9999</ERROR>" +
                               "<DESCRIPCION>" + sError + "</DESCRIPCION>" +
                               "</RESPUESTA>");
            }
            return xmlDoc;
        }

        /// <summary>
        /// Writes the promotion header through M3_ADDM3ENCPROMO. It is the first write in
        /// addPromocion, and a nonzero lError from it stops all child writes.
        /// </summary>
        public XmlDocument M3_AUM3Promocion(Models.Promociones.M3ENCPROMO oM3Enc,
                                                          SqlCommand oCmdEjecutar,
                                                          GSQL loSQL,
                                                          ref Int64 lError,
                                                          ref string sError)
        {
            XmlDocument xmlDoc;

            try
            {
                SqlParameter Parametro = new SqlParameter();
                oCmdEjecutar.Parameters.Clear();
                oCmdEjecutar.CommandType = CommandType.StoredProcedure;
                oCmdEjecutar.CommandText = "M3_ADDM3ENCPROMO";

                Parametro = oCmdEjecutar.Parameters.Add("@IDKATIOS", SqlDbType.VarChar);
                Parametro.Value = gsIdkatios;

                Parametro = oCmdEjecutar.Parameters.Add("@IDPROMOCION", SqlDbType.Float);
                Parametro.Value = oM3Enc.IdPromocion;

                Parametro = oCmdEjecutar.Parameters.Add("@NOMBRE", SqlDbType.VarChar);
                Parametro.Value = oM3Enc.Nombre;

                Parametro = oCmdEjecutar.Parameters.Add("@TIPO", SqlDbType.VarChar);
                Parametro.Value = oM3Enc.Tipo;

                Parametro = oCmdEjecutar.Parameters.Add("@TIPO2", SqlDbType.VarChar);
                Parametro.Value = oM3Enc.Tipo2;

                // Vigencia and Inicio go out as DateTime, and Estado and EsAplCupon as Bit, so
                // their values must convert to those SQL types when the command runs.
                Parametro = oCmdEjecutar.Parameters.Add("@VIGENCIA", SqlDbType.DateTime);
                Parametro.Value = oM3Enc.Vigencia;

                Parametro = oCmdEjecutar.Parameters.Add("@ESTADO", SqlDbType.Bit);
                Parametro.Value = oM3Enc.Estado;

                Parametro = oCmdEjecutar.Parameters.Add("@JADICIONALES", SqlDbType.Text);
                Parametro.Value = oM3Enc.JAdicionales;

                Parametro = oCmdEjecutar.Parameters.Add("@INICIO", SqlDbType.DateTime);
                Parametro.Value = oM3Enc.Inicio;

                Parametro = oCmdEjecutar.Parameters.Add("@ESAPLCUPON", SqlDbType.Bit);
                Parametro.Value = oM3Enc.EsAplCupon;


                xmlDoc = loSQL.sql_SeleccionRegistrosXMLExplicit(oCmdEjecutar, ref lError, ref sError, false, false);

                if (lError != 0)
                {
                    xmlDoc = new XmlDocument();
                    xmlDoc.LoadXml("<RESPUESTA>" +
                                  "<ERROR>1000</ERROR>" +
                                  "<DESCRIPCION>Error M3_AUM3Promocion - IdPromocion=" + oM3Enc.IdPromocion + " - sError:" + sError + "</DESCRIPCION>" +
                                  "</RESPUESTA>");
                }
                else
                {
                    xmlDoc = new XmlDocument();
                    xmlDoc.LoadXml("<RESPUESTA>" +
                                "<ERROR>" + 0 + "</ERROR>" +
                                "<DESCRIPCION>OK</DESCRIPCION>" +
                                "</RESPUESTA>");
                }
            }
            catch (Exception e)
            {
                // Unlike the condition writers, this catch keeps the exception message in sError,
                // so the message reaches the DESCRIPCION of addPromocion's rollback response.
                lError = 9999;
                sError = "ERROR NO CONTROLADO M3_AUM3Promocion: "+ e.Message;

                xmlDoc = new XmlDocument();
                xmlDoc.LoadXml("<RESPUESTA>" +
                               "<ERROR>9999</ERROR>" +
                               "<DESCRIPCION>" + sError + "</DESCRIPCION>" +
                               "</RESPUESTA>");
            }
            return xmlDoc;
        }


        public XmlDocument M3_ADDTBLPARAMETROS(string grupo, string content,
                                                          SqlCommand oCmdEjecutar,
                                                          GSQL loSQL,
                                                          ref Int64 lError,
                                                          ref string sError)
        {
            XmlDocument xmlDoc;

            try
            {
                SqlParameter Parametro = new SqlParameter();
                oCmdEjecutar.Parameters.Clear();
                oCmdEjecutar.CommandType = CommandType.StoredProcedure;
                oCmdEjecutar.CommandText = "M3_ADDTBLPARAMETROS";

                Parametro = oCmdEjecutar.Parameters.Add("@GRUPO", SqlDbType.VarChar);
                Parametro.Value = grupo;

                Parametro = oCmdEjecutar.Parameters.Add("@DESCRIPCION", SqlDbType.VarChar);
                Parametro.Value = content;

                xmlDoc = loSQL.sql_SeleccionRegistrosXMLExplicit(oCmdEjecutar, ref lError, ref sError, false, false);

                if (lError != 0)
                {
                    xmlDoc = new XmlDocument();
                    xmlDoc.LoadXml("<RESPUESTA>" +
                                  "<ERROR>1000</ERROR>" +
                                  "<DESCRIPCION>Error M3_ADDTBLPARAMETROS sError:" + sError +"</DESCRIPCION>" +
                                  "</RESPUESTA>");
                }
                else
                {
                    xmlDoc = new XmlDocument();
                    xmlDoc.LoadXml("<RESPUESTA>" +
                                "<ERROR>" + 0 + "</ERROR>" +
                                "<DESCRIPCION>OK</DESCRIPCION>" +
                                "</RESPUESTA>");
                }
            }
            catch (Exception e)
            {
                // lError 9999 goes back to addParametros, which then rolls back. sError gets the
                // bare exception message, while the returned document adds the procedure name in
                // front of it.
                lError = 9999;
                sError = e.Message;

                xmlDoc = new XmlDocument();
                xmlDoc.LoadXml("<RESPUESTA>" +
                               "<ERROR>9999</ERROR>" +
                               "<DESCRIPCION>ERROR NO CONTROLADO M3_ADDTBLPARAMETROS: "+ sError + "</DESCRIPCION>" +
                               "</RESPUESTA>");
            }
            return xmlDoc;
        }
        //CONTROL DE CAMBIO: FINAL
    }
    //CONTROL DE CAMBIO: CR-04 INICIO
}
