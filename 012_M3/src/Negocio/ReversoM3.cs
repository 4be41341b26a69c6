/*
 * Reverses a registered diario and every nested diario below it, all inside one SQL transaction.
 * ProcesarReverso loads the diario tree as XML and flattens it into golistaDiario.
 * ProcesarBYDiario then takes each entry in turn: it creates an RV diario, reverses the entry's
 * processing headers according to their Referencia, reverts the work-flow locations and the
 * process, inserts the reversed headers and marks the original diario as RV. Along the way,
 * oM3Procesos collects the process state that these steps change, and M3RegistroRN.Registro writes
 * it once at the end. GenerarDiarioPadresHijos then copies the original parent/child links onto
 * the new RV diarios. Errors travel through the ref lError/sError pair, and any nonzero code at
 * the end rolls back the whole transaction.
 */
using M3.Models.Procesamiento;
using M3.Models.Registro;
using M3.Negocio.Acciones.Entrega;
using M3.Negocio.Acciones.Fidelizacion;
using M3.Negocio.Acciones.Recepcion;
using M3.Negocio.Pago;
using M3.Negocio.Proceso;
using M3.Negocio.Registro;
using System;
using System.Collections.Generic;
using System.Data.SqlClient;
using System.Linq;
using System.Reflection;
using System.Xml;
using WE8Persistencia;

namespace M3.Negocio
{
    /// <summary>
    /// An instance carries state between calls: golistaDiario is rebuilt on each ProcesarReverso,
    /// but oM3Procesos is only reloaded by SetM3Procesos while its IdM3 is empty or "0". A second
    /// reversal on the same instance therefore reuses the process already loaded.
    /// </summary>
    public class ReversoM3
    {
        private readonly string gsIdkatios;
        private conectBD goConectBD;
        /// <summary>
        /// Connection string from conectBD.getEmpresaBDat. Each GSQL built from it opens its own
        /// connection.
        /// </summary>
        private readonly string gsConexion;
        /// <summary>
        /// Together with gsTdocActivo, it is passed to the RNM3 and RNProcesoM3 constructors and
        /// not read anywhere else in this class.
        /// </summary>
        private readonly string gsNdocActivo;
        private readonly string gsTdocActivo;
        /// <summary>
        /// Shared business object. It creates RV diarios, loads processes, inserts processing
        /// headers and updates the work flow, always with the command and transaction passed in.
        /// </summary>
        private RNM3 goRNM3;
        /// <summary>
        /// Flattened diario nodes, sorted by IdDiario in descending order. ProcesarBYDiario fills
        /// IdDiarioRV on each entry, and RecursivoUpdateDiarios later reads those values to link
        /// the RV diarios.
        /// </summary>
        private List<ListaDiario> golistaDiario;

        /// <summary>
        /// Process state shared by the reversal steps. SetM3Procesos loads it, ReversarFijos and
        /// ProcesarAccion change its values, ReversarM3FTrabajo swaps its locations, and
        /// ProcesarReversoUnoUno registers it at the end.
        /// </summary>
        private M3Procesos oM3Procesos = new M3Procesos();

        public ReversoM3(string sIdLorrinix, string giTdocActivo, string giNdocActivo)
        {
            gsIdkatios = sIdLorrinix;
            gsNdocActivo = giNdocActivo;
            gsTdocActivo = giTdocActivo;
            // conectBD is kept so that gsConexion can be resolved for this company before any GSQL
            // is created.
            goConectBD = new conectBD(sIdLorrinix);
            gsConexion = goConectBD.getEmpresaBDat();

            goRNM3 = new RNM3(gsIdkatios, gsTdocActivo, gsNdocActivo);
            golistaDiario = new List<ListaDiario>();
        }

        /// <summary>
        /// Entry point. ProcesarReversoUnoUno must run before GenerarDiarioPadresHijos, because the
        /// link step looks up the IdDiarioRV values that the per-diario step assigns.
        /// </summary>
        public XmlDocument ProcesarReverso( string sIDDiario)
        {
            XmlDocument xReturn = new XmlDocument();

            GSQL loSQL = new GSQL(gsConexion);
            Int64 ierror = 0;
            String serror = "";
            // A single command bound to one transaction is handed to every step, so all inserts
            // and updates are committed or rolled back together.
            SqlCommand oCmdEjecutar = loSQL.crearTransaccion(ref ierror, ref serror);
            XmlDocument xDataDiario = GetDataDiario(sIDDiario, oCmdEjecutar, loSQL);

            // Work only starts when GetDataDiario returned no ERROR node and at least one DIARIO
            // element. In the other branch, ierror stays 0, because GetDataDiario's own error code
            // is not copied into it, so the response still carries ERROR 0.
            if (xDataDiario.SelectSingleNode("/RESPUESTA/ERROR") == null && xDataDiario.SelectNodes("/RESPUESTA/DIARIO").Count > 0)
            {
                GenerateListaDiario(xDataDiario);

                ProcesarReversoUnoUno(oCmdEjecutar, loSQL, ref ierror, ref serror);
                // This step runs even when the previous one set ierror. On an exception it
                // overwrites ierror with 1001, and the check below decides between commit and
                // rollback.
                GenerarDiarioPadresHijos(xDataDiario, oCmdEjecutar, loSQL, ref ierror, ref serror);

                // Any nonzero code from any step, including the fidelización balance update and
                // the Registro call, discards every write made in this call.
                if (ierror != 0)
                {
                    oCmdEjecutar.Transaction.Rollback();
                    loSQL.closeConnection();
                }
                else
                {
                    oCmdEjecutar.Transaction.Commit();
                    loSQL.closeConnection();
                }
            }
            else
            {
                oCmdEjecutar.Transaction.Rollback();
                loSQL.closeConnection();
            }




            //ERROR
            xReturn.LoadXml("<RESPUESTA><ERROR>" + ierror + "</ERROR><DESCRIPCION>" + serror + "</DESCRIPCION></RESPUESTA>");
            // xReturn holds the last ierror and serror. On success this is ERROR 0 with an empty
            // DESCRIPCION, and on failure it is the code and text set by the step that failed
            // last.
            return xReturn;
        }
        
        /// <summary>
        /// Looks up the parent diario of sIDDiario through getIdDiarioPapaByProcesoHijo. It returns
        /// ERROR 0 with the parent's IdSeguimiento in DESCRIPCION, ERROR 2 when there is no usable
        /// parent, the database code on a query failure, or 9999 on any exception.
        /// </summary>
        public XmlDocument ValidarSiHijoEsProceso(string sIDDiario)
        {
            XmlDocument ret = new XmlDocument();

            try
            {
                GSQL loSQL = new GSQL(gsConexion);
                Int64 ierror = 0;
                String serror = "";
                // crearComando rather than crearTransaccion: this lookup only reads, and it runs
                // on its own connection, outside any reversal transaction.
                SqlCommand oCmdEjecutar = loSQL.crearComando(ref ierror, ref serror);
                SqlParameter oParam = new SqlParameter();

                oCmdEjecutar.Parameters.Clear();
                oCmdEjecutar.CommandType = System.Data.CommandType.StoredProcedure;
                oCmdEjecutar.CommandText = "getIdDiarioPapaByProcesoHijo";
                oParam = oCmdEjecutar.Parameters.Add("@IDKATIOS", System.Data.SqlDbType.VarChar); oParam.Value = gsIdkatios;
                oParam = oCmdEjecutar.Parameters.Add("@IDDIARIO", System.Data.SqlDbType.VarChar); oParam.Value = sIDDiario;
                ret = loSQL.sql_SeleccionRegistrosXMLExplicitV2(oCmdEjecutar, ref ierror, ref serror, false, false);
                loSQL.closeConnection();


                // The database error code wins over any rows that were returned.
                if (ierror != 0)
                {
                    ret = new XmlDocument();
                    ret.LoadXml("<RESPUESTA><ERROR>" + ierror + "</ERROR><DESCRIPCION>" + serror + "</DESCRIPCION></RESPUESTA>");
                }
                else if(ret.SelectSingleNode("/RESPUESTA").InnerText != "" && ret.SelectSingleNode("/RESPUESTA/IdSeguimiento").InnerText != "" && ret.SelectSingleNode("/RESPUESTA/IdSeguimiento").InnerText != "0")
                {
                    // For example, an IdSeguimiento of "57" produces ERROR 0 with DESCRIPCION 57.
                    ret.LoadXml("<RESPUESTA><ERROR>0</ERROR><DESCRIPCION>" + ret.SelectSingleNode("/RESPUESTA/IdSeguimiento").InnerText + "</DESCRIPCION></RESPUESTA>");
                }
                else
                {
                    // Reached when IdSeguimiento is empty or "0". A missing RESPUESTA or
                    // IdSeguimiento node makes the condition above throw a NullReferenceException,
                    // which ends in the 9999 branch instead.
                    ret = new XmlDocument();
                    ret.LoadXml("<RESPUESTA><ERROR>2</ERROR></RESPUESTA>");
                }
            }
            catch
            {
                ret = new XmlDocument();
                ret.LoadXml("<RESPUESTA><ERROR>9999</ERROR><DESCRIPCION>ERROR NO CONTROLADO ValidarSiHijoEsProceso</DESCRIPCION></RESPUESTA>"); return ret;
            }

            return ret;
        }

        /// <summary>
        /// Rebuilds golistaDiario from scratch on every call, so entries from an earlier reversal
        /// never carry over.
        /// </summary>
        private void GenerateListaDiario(XmlDocument xDataDiario)
        {
            golistaDiario = new List<ListaDiario>();
            var nodeDiario = xDataDiario.SelectSingleNode("/RESPUESTA");

            RecursivoListaDiario(nodeDiario);

            // IdDiario is a string, so this is a string sort, not a numeric one. For example, "9"
            // comes before "10" in descending order, because '9' sorts after '1'. ProcesarBYDiario
            // processes the entries in exactly this order.
            golistaDiario = (from diario in golistaDiario
                             orderby diario.IdDiario descending
                             select diario).ToList();
        }

        /// <summary>
        /// Depth-first walk of the diario tree. A node is added and descended into only when it has
        /// IdDiario, IdTrx and Dato1. A node missing any of them is skipped together with its whole
        /// subtree.
        /// </summary>
        private void RecursivoListaDiario(XmlNode xData)
        {
            foreach (XmlNode chldNode in xData.ChildNodes)
            {
                if (chldNode != null && chldNode.Attributes["IdDiario"] != null && chldNode.Attributes["IdTrx"] != null && chldNode.Attributes["Dato1"] != null)
                {
                    //It's the only way arround to know if the node is a transaction that has been succesfully registered in diario
                    golistaDiario.Add(new ListaDiario(chldNode.Attributes["IdDiario"].Value, chldNode));
                    RecursivoListaDiario(chldNode);
                }
            }
        }

        /// <summary>
        /// Links the RV diarios in the same shape as the original tree. Any exception from the
        /// recursion, including the ones it throws on purpose, becomes lError 1001 with a fixed
        /// text, which replaces the more specific sError.
        /// </summary>
        public XmlDocument GenerarDiarioPadresHijos(XmlDocument xDataDiario, SqlCommand oCmdEjecutar, GSQL loSQL, ref Int64 lError, ref String sError)
        {
            XmlDocument xResponse = new XmlDocument();

            try
            {
                //Como es recursiva se actualiza en el orden de un arbol a un nodo
                XmlNode nodeDiario = xDataDiario.SelectSingleNode("/RESPUESTA");
                RecursivoUpdateDiarios(nodeDiario, oCmdEjecutar, loSQL, ref lError, ref sError);

                xResponse.LoadXml("<RESPUESTA><ERROR>0</ERROR></RESPUESTA>");

            }
            catch
            {
                lError = 1001;
                sError = "ERROR AL ACTUALIZAR INFORMACION DE PADRES E HIJOS EN EL DIARIO";
                xResponse.LoadXml("<RESPUESTA><ERROR>1001</ERROR><DESCRIPCION>ERROR AL ACTUALIZAR INFORMACION DE PADRES E HIJOS EN EL DIARIO</DESCRIPCION></RESPUESTA>");
            }

            return xResponse;
        }

        /// <summary>
        /// For each qualifying child of xData, the child's RV diario is made a child of xData's RV
        /// diario. The root RESPUESTA has no IdDiario, so top-level diarios get no parent. For
        /// example, originals 100 → 101 with RV diarios 200 and 201 set Diario 201 to THerencia 'H'
        /// and IdSeguimiento 200.
        /// </summary>
        private void RecursivoUpdateDiarios(XmlNode xData, SqlCommand oCmdEjecutar, GSQL loSQL, ref Int64 lError, ref String sError)
        {
            foreach (XmlNode xNodeDiario in xData.ChildNodes)
            {
                if (xNodeDiario != null && xNodeDiario.Attributes["IdDiario"] != null && xNodeDiario.Attributes["IdTrx"] != null && xNodeDiario.Attributes["Dato1"] != null)
                {
                    //It's the only way arround to know if the node is a transaction that has been succesfully registered in diario
                        if (xData.Attributes["IdDiario"] != null)
                        {
                            // Find returns the first entry with a matching IdDiario. The parent
                            // lookup succeeds because the recursion only descends into nodes that
                            // RecursivoListaDiario also added.
                            ListaDiario diarioHijo = golistaDiario.Find(diario => diario.IdDiario == xNodeDiario.Attributes["IdDiario"].InnerText); 
                            ListaDiario diarioPadre = golistaDiario.Find(diario => diario.IdDiario == xData.Attributes["IdDiario"].InnerText);
                           
                            if (diarioHijo != null && diarioPadre != null)
                            {
                                actualizarDiarioPadresHijos(diarioHijo.IdDiarioRV, diarioPadre.IdDiarioRV, ref lError, ref sError, loSQL, oCmdEjecutar);

                                if (lError != 0)
                                {
                                    // The update reports failure through lError rather than by
                                    // throwing. This throw turns that failure into an exception,
                                    // so the catch in GenerarDiarioPadresHijos stops the whole
                                    // walk.
                                    throw new Exception("Error en actualizar diarios: " + sError);
                                }
                            }
                            else
                            {
                                throw new Exception("No se encontró RV de transaccion");
                            }
                        }

                        // Recursion happens after the current child is linked, so links are
                        // written top-down, parent before grandchild.
                        RecursivoUpdateDiarios(xNodeDiario, oCmdEjecutar, loSQL, ref lError, ref sError);
                }
            }
        }

        /// <summary>
        /// Marks idDiarioHijo as inherited ('H') and points its IdSeguimiento at idDiarioPadre. A
        /// null id is sent as DBNull. An exception sets lerror 9999 with its message and does not
        /// rethrow, so the caller has to check lerror.
        /// </summary>
        public void actualizarDiarioPadresHijos(string idDiarioHijo, string idDiarioPadre, ref Int64 lerror, ref String sError, GSQL oLsql, SqlCommand oCmdEjecutar)
        {
            string QUERY = "UPDATE Diario SET THerencia ='H', IdSeguimiento = @IDSEGUIMIENTO WHERE IdLorrinix = @IDKATIOS AND IdDiario = @IDDIARIO ";

            try
            {
                SqlParameter oParam;
                oCmdEjecutar.Parameters.Clear();
                oCmdEjecutar.CommandType = System.Data.CommandType.Text;
                oCmdEjecutar.CommandText = QUERY;
                oParam = oCmdEjecutar.Parameters.Add("@IDSEGUIMIENTO", System.Data.SqlDbType.VarChar); oParam.Value = (object)idDiarioPadre ?? DBNull.Value;
                oParam = oCmdEjecutar.Parameters.Add("@IDKATIOS", System.Data.SqlDbType.VarChar); oParam.Value = (object)gsIdkatios ?? DBNull.Value;
                oParam = oCmdEjecutar.Parameters.Add("@IDDIARIO", System.Data.SqlDbType.VarChar); oParam.Value = (object)idDiarioHijo ?? DBNull.Value;
                oCmdEjecutar.ExecuteNonQuery();
                // The shared command is left without parameters, so the next step starts clean.
                // Every step here also clears the parameters before it sets its own.
                oCmdEjecutar.Parameters.Clear();
            }
            catch (Exception ex)
            {
                lerror = 9999;
                sError = ex.Message;
            }
        }
    
        /// <summary>
        /// Runs the per-diario reversal and then, if it succeeded, registers the accumulated
        /// oM3Procesos through M3RegistroRN with the same transaction. decimalV is only filled by
        /// Registro and is not read here. Any exception becomes lError 9999 with a generic text.
        /// </summary>
        private void ProcesarReversoUnoUno(SqlCommand oCmdEjecutar, GSQL loSQL, ref Int64 lError, ref String sError)
        {
            try
            {

                ProcesarBYDiario(oCmdEjecutar, loSQL, ref lError, ref sError);

                if (lError == 0)
                {
                    double decimalV = 0;

                    M3RegistroRN oM3RegistroRN = new M3RegistroRN(goRNM3);
                    oM3RegistroRN.Registro(ref oM3Procesos, oCmdEjecutar, ref lError, ref sError, loSQL, ref decimalV);
                }
            }
            catch
            {
                lError = 9999;
                sError = "Error no controlado.";
            }
        }

        /// <summary>
        /// Handles each entry of golistaDiario in order and stops at the first error that is
        /// detected. An empty list does nothing and leaves lError at 0.
        /// </summary>
        private void ProcesarBYDiario(SqlCommand oCmdEjecutar, GSQL loSQL, ref Int64 lError, ref String sError)
        {
            if (golistaDiario.Count > 0)
            {
                foreach (ListaDiario diario in golistaDiario)
                {
                    XmlNode xNodeDiario = diario.XMLDiario; //xNodeDiario = modelo con toda la info de la transaccion hija
                    if (xNodeDiario != null && xNodeDiario.Attributes["IdDiario"] != null && xNodeDiario.Attributes["IdTrx"] != null && xNodeDiario.Attributes["Dato1"] != null)
                    {
                        //Aquí debo Crear el Diario papa pero del M3 del papa donde idtrx será RV si no se agrega mejor 
                        XmlDocument oXmlDiarioM3 = goRNM3.crearTransaccionDiario("NA-" + xNodeDiario.Attributes["Ctivo"].Value + "-" + xNodeDiario.Attributes["IdTrx"].Value, oM3Procesos, xNodeDiario.Attributes["Dato1"].Value, oCmdEjecutar, "P", "", "RV ", null,xNodeDiario.Attributes["KAsociada"].Value);
                        
                        // crearTransaccionDiario above receives the key "NA-" + Ctivo + "-" +
                        // IdTrx (Ctivo 5 and IdTrx 30 give "NA-5-30"), plus the original Dato1 and
                        // KAsociada, "P" and "RV ". A node without Ctivo or KAsociada throws
                        // there, and ProcesarReversoUnoUno turns that into 9999. The result counts
                        // as created only with ERROR "0" and both Ctivo and IdDiario on
                        // TRANSACCION.
                        if (oXmlDiarioM3.SelectSingleNode("/RESPUESTA/ERROR") != null && oXmlDiarioM3.SelectSingleNode("/RESPUESTA/ERROR").InnerText == "0" && oXmlDiarioM3.SelectSingleNode("/RESPUESTA/TRANSACCION/@Ctivo") != null && oXmlDiarioM3.SelectSingleNode("/RESPUESTA/TRANSACCION/@IdDiario") != null)
                        {
                            // Stored on the list entry so that RecursivoUpdateDiarios can later
                            // map this original diario to its reversal.
                            diario.IdDiarioRV = oXmlDiarioM3.SelectSingleNode("/RESPUESTA/TRANSACCION/@IdDiario").InnerText;

                            // Returns the reversed headers without inserting them yet. They are
                            // inserted by AddEncabezadoRV only after the flow and the process have
                            // been reverted without error.
                            List<M3_ProcEncItems> olEncREV = ProcesarReversoByHijasM3(xNodeDiario.Attributes["IdDiario"].Value, ref lError, ref sError, oCmdEjecutar, loSQL, oXmlDiarioM3.SelectSingleNode("/RESPUESTA/TRANSACCION/@IdDiario").InnerText);

                            if (lError == 0)
                            {
                                // The work-flow detail is looked up by the original diario id, but
                                // it is written against the new RV id.
                                ReversarM3FTrabajo(diario.IdDiario, ref lError, ref sError, oCmdEjecutar, loSQL, oXmlDiarioM3.SelectSingleNode("/RESPUESTA/TRANSACCION/@IdDiario").InnerText);
                            }

                            if (lError == 0)
                            {
                                M3_RVTPROCESO(oM3Procesos, diario.IdDiario, oCmdEjecutar, loSQL, oXmlDiarioM3.SelectSingleNode("/RESPUESTA/TRANSACCION/@IdDiario").InnerText, ref lError, ref sError);
                            }

                            // Stops before any headers are inserted or the diario is marked.
                            // Errors from AddEncabezadoRV or UpdateDiarioARV do not break here.
                            // The next entry still creates its RV diario, reaches this point with
                            // lError still set, and breaks then.
                            if (lError != 0)
                            {
                                break;
                            }

                            AddEncabezadoRV(olEncREV, oCmdEjecutar, loSQL, ref lError, ref sError);

                            // UpdateDiarioARV below reads the RV id through the attribute's Value,
                            // which is the same text that the other calls read through InnerText.
                            if (lError == 0)
                            {
                                //Cambiar el Tipo del Diario
                                UpdateDiarioARV(xNodeDiario.Attributes["IdDiario"].Value, oCmdEjecutar, loSQL, ref lError, ref sError, oXmlDiarioM3.SelectSingleNode("/RESPUESTA/TRANSACCION/@IdDiario").Value);
                                
                            }
                        }
                        else
                        {
                            // An unusable crearTransaccionDiario response stops the loop at once,
                            // before anything else is done for this diario.
                            lError = 1001;
                            sError = "Error al crear Diario RV";
                            break;
                        }
                    }
                    else
                    {
                        // This branch only fires if a list entry's node lost one of the three
                        // attributes that RecursivoListaDiario already required.
                        lError = 1002;
                        sError = "No se encontró informacion necesaria en el diario: "+ diario.IdDiario;
                        break;
                    }
                }
            }
        }

        /// <summary>
        /// Inserts each reversed header through goRNM3.M3_AddEncItems with the shared transaction.
        /// The returned XML is discarded, and nothing in the loop checks lError, so every header is
        /// sent even after one of them sets an error.
        /// </summary>
        public void AddEncabezadoRV(List<M3_ProcEncItems> olEncREV, SqlCommand oCmdEjecutar, GSQL loSQL, ref Int64 lError, ref String sError)
        {
            foreach (M3_ProcEncItems m3_ProcEncItems in olEncREV)
            {
                //Adicionar el Procesamieneto
                XmlDocument oXmlProceso = goRNM3.M3_AddEncItems(oM3Procesos, m3_ProcEncItems, oCmdEjecutar, ref lError, ref sError, loSQL);
            }
        }

        /// <summary>
        /// Runs M3_GETDIARIOSBYIDDIARIO inside the reversal transaction and returns the RESPUESTA
        /// tree of nested diario elements. A database error keeps its code, an empty RESPUESTA
        /// becomes 1001, and an exception becomes 9999.
        /// </summary>
        private XmlDocument GetDataDiario(string sIDDiario, SqlCommand oCmdEjecutar, GSQL loSQL)
        {
            XmlDocument xReturn;
            try
            {
                Int64 lError = 0;
                String sError = "";
                SqlParameter oParam = new SqlParameter();
                oCmdEjecutar.Parameters.Clear();
                oCmdEjecutar.CommandType = System.Data.CommandType.StoredProcedure;
                oCmdEjecutar.CommandText = "M3_GETDIARIOSBYIDDIARIO";
                oParam = oCmdEjecutar.Parameters.Add("@IDKATIOS", System.Data.SqlDbType.VarChar); oParam.Value = gsIdkatios;
                oParam = oCmdEjecutar.Parameters.Add("@IDDIARIO", System.Data.SqlDbType.VarChar); oParam.Value = sIDDiario;

                xReturn = loSQL.sql_SeleccionRegistrosXMLExplicit(oCmdEjecutar, ref lError, ref sError, false, false);

                // A RESPUESTA with no child nodes means the procedure found no diario for this id.
                if (lError != 0 || !xReturn.SelectSingleNode("/RESPUESTA").HasChildNodes)
                {
                    xReturn = new XmlDocument();
                    if (lError != 0)
                    {
                        xReturn.LoadXml("<RESPUESTA><ERROR>" + lError + "</ERROR><DESCRIPCION>" + sError + "</DESCRIPCION></RESPUESTA>");
                    }
                    else
                    {
                        xReturn.LoadXml("<RESPUESTA><ERROR>1001</ERROR><DESCRIPCION>CONSULTA SIN REGISTROS - GetDataDiario</DESCRIPCION></RESPUESTA>");
                    }
                }
            }
            catch
            {
                xReturn = new XmlDocument();
                xReturn.LoadXml("<RESPUESTA><ERROR>9999</ERROR><DESCRIPCION>ERROR NO CONTROLADO GetProcesoM3ByIdM3</DESCRIPCION></RESPUESTA>"); return xReturn;
            }
            return xReturn;
        }

        /// <summary>
        /// Calls M3_RVTPROCESO with the original diario, the loaded process and the RV diario. It
        /// does nothing while TMIdProceso is null, which is the case when no process was loaded by
        /// SetM3Procesos.
        /// </summary>
        private void M3_RVTPROCESO(M3Procesos oM3Procesos, string sIDDiario, SqlCommand oCmdEjecutar, GSQL loSQL, string sIDDiarioRV, ref Int64 lError, ref String sError)
        {
            try
            {
                if (oM3Procesos.TMIdProceso != null)
                {
                    SqlParameter oParam = new SqlParameter();
                    oCmdEjecutar.Parameters.Clear();
                    oCmdEjecutar.CommandType = System.Data.CommandType.StoredProcedure;
                    oCmdEjecutar.CommandText = "M3_RVTPROCESO";
                    oParam = oCmdEjecutar.Parameters.Add("@IDKATIOS", System.Data.SqlDbType.VarChar); oParam.Value = gsIdkatios;
                    oParam = oCmdEjecutar.Parameters.Add("@IDDIARIO", System.Data.SqlDbType.Decimal); oParam.Value = sIDDiario;
                    oParam = oCmdEjecutar.Parameters.Add("@IDM3", System.Data.SqlDbType.VarChar); oParam.Value = oM3Procesos.IdM3;
                    oParam = oCmdEjecutar.Parameters.Add("@IDPROCESO", System.Data.SqlDbType.VarChar); oParam.Value = oM3Procesos.TMIdProceso;
                    oParam = oCmdEjecutar.Parameters.Add("@IDDIARIORV", System.Data.SqlDbType.VarChar); oParam.Value = sIDDiarioRV;

                    // Database failures come back through the ref pair, while the catch below only
                    // covers exceptions thrown on the way.
                    loSQL.sql_EjecutaSPQuery(oCmdEjecutar, ref lError, ref sError);
                }
            }
            catch
            {
                lError = 9999;
                sError = "Error al reversar el proceso";
            }
        }

        /// <summary>
        /// Marks the original diario with TIPOTRX 'RV' and records the new RV diario in IdReverso.
        /// An exception sets 9999 with a fixed text.
        /// </summary>
        private void UpdateDiarioARV(string sIDDiario, SqlCommand oCmdEjecutar, GSQL loSQL, ref Int64 lError, ref String sError, string sIDDiarioRV)
        {
            try
            {
                SqlParameter oParam = new SqlParameter();
                oCmdEjecutar.Parameters.Clear();
                oCmdEjecutar.CommandType = System.Data.CommandType.Text;
                oCmdEjecutar.CommandText = "UPDATE DIARIO SET TIPOTRX ='RV', IdReverso = @IDREVERSO where idkatios = @IDKATIOS AND Iddiario = @IDDIARIO ";
                oParam = oCmdEjecutar.Parameters.Add("@IDREVERSO", System.Data.SqlDbType.VarChar); oParam.Value = (object)sIDDiarioRV ?? DBNull.Value;
                oParam = oCmdEjecutar.Parameters.Add("@IDKATIOS", System.Data.SqlDbType.VarChar); oParam.Value = (object)gsIdkatios ?? DBNull.Value;
                oParam = oCmdEjecutar.Parameters.Add("@IDDIARIO", System.Data.SqlDbType.VarChar); oParam.Value = (object)sIDDiario ?? DBNull.Value;
                oCmdEjecutar.ExecuteNonQuery();
                oCmdEjecutar.Parameters.Clear();
            }
            catch
            {
                lError = 9999;
                sError = "Error al actualizar el diario origen";
            }
        }

        /// <summary>
        /// Loads the processing headers of the original diario and builds one reversed copy per
        /// header. A null list sets 1001 and returns null, and ProcesarBYDiario then breaks before
        /// AddEncabezadoRV would walk it. lError is not checked between headers, so every header is
        /// processed even after one fails.
        /// </summary>
        private List<M3_ProcEncItems> ProcesarReversoByHijasM3(string sIDDiario, ref Int64 lError, ref String sError, SqlCommand oCmdEjecutar, GSQL loSQL, string sIDDiarioRV)
        {
            RNProcesoM3 oRNProcesoM3 = new RNProcesoM3(gsIdkatios, gsTdocActivo, gsNdocActivo);
            List<M3_ProcEncItems> olEncREV = GetListaProcesamiento(oRNProcesoM3, sIDDiario, oCmdEjecutar, loSQL);
            List<M3_ProcEncItems> olm3_ProcEncItems = new List<M3_ProcEncItems>();

            if (olEncREV != null)
            {
                for (int iEntidad = 0; iEntidad < olEncREV.Count; iEntidad++)
                {
                    M3_ProcEncItems oEnc = olEncREV[iEntidad];
                    // Must run before ProcesamientoXEnc, because ReversarRegistro and
                    // ModificarPropM3Procesos read oM3Procesos. After the first header loads a
                    // process, later calls keep it unchanged.
                    SetM3Procesos(oEnc);
                    M3_ProcEncItems m3EncItem = ProcesamientoXEnc(oEnc, ref lError, ref sError, oCmdEjecutar, loSQL, sIDDiarioRV);
                    olm3_ProcEncItems.Add(m3EncItem);
                }

                return olm3_ProcEncItems;
            }
            else
            {
                lError = 1001;
                sError = "Error obteniendo la informacion del diario: " + sIDDiario;
                return null;
            }

        }

        /// <summary>
        /// Moves the flow back to where it was before the original diario. The current and previous
        /// values swap, so IdHubPre 3 and IdHub 7 become IdHub 3 and IdHubPre 7, and the locations
        /// swap the same way. It is skipped silently when no process is loaded or any of the four
        /// attributes is missing.
        /// </summary>
        private void ReversarM3FTrabajo(string sIDDiario, ref Int64 lError, ref String sError, SqlCommand oCmdEjecutar, GSQL loSQL, string sIDDiarioRV)
        {
            if (oM3Procesos != null && oM3Procesos.IdM3 != "" && oM3Procesos.IdM3 != "0")
            {
                XmlDocument oXFlujo = goRNM3.M3_GETFTRABAJODETALLEByIDDiario(oM3Procesos, sIDDiario, oCmdEjecutar, ref lError, ref sError, loSQL);

                if (lError == 0 && oXFlujo.SelectSingleNode("/RESPUESTA/ERROR") == null && oXFlujo.SelectSingleNode("/RESPUESTA/M3FTrabajoDet/@IdHubPre") != null && oXFlujo.SelectSingleNode("/RESPUESTA/M3FTrabajoDet/@IdHub") != null && oXFlujo.SelectSingleNode("/RESPUESTA/M3FTrabajoDet/@IdUbicPre") != null && oXFlujo.SelectSingleNode("/RESPUESTA/M3FTrabajoDet/@IdUbic") != null)
                {
                    oM3Procesos.M3FTrabajo.IdHub = double.Parse(oXFlujo.SelectSingleNode("/RESPUESTA/M3FTrabajoDet/@IdHubPre").InnerText);
                    oM3Procesos.M3FTrabajo.IdUbic = double.Parse(oXFlujo.SelectSingleNode("/RESPUESTA/M3FTrabajoDet/@IdUbicPre").InnerText);
                    oM3Procesos.M3FTrabajo.IdHubPre = double.Parse(oXFlujo.SelectSingleNode("/RESPUESTA/M3FTrabajoDet/@IdHub").InnerText);
                    oM3Procesos.M3FTrabajo.IdUbicPre = double.Parse(oXFlujo.SelectSingleNode("/RESPUESTA/M3FTrabajoDet/@IdUbic").InnerText);

                    // The swapped flow is written under the RV diario id, on the shared
                    // transaction.
                    goRNM3.M3AUFlujoTrabajo(oM3Procesos, oCmdEjecutar, ref lError, ref sError, sIDDiarioRV, loSQL);
                }
            }
        }

        /// <summary>
        /// Loads the process named by the header's IdM3 and IdProceso, but only while oM3Procesos
        /// is null or has IdM3 "" or "0". An ERROR response keeps the current object, and any
        /// exception is swallowed, so the caller sees no error in either case.
        /// </summary>
        public void SetM3Procesos(M3_ProcEncItems enc)
        {
            try
            {
                if (oM3Procesos == null || oM3Procesos.IdM3 == "" || oM3Procesos.IdM3 == "0")
                {
                    XmlDocument xRProcesoM3 = goRNM3.GetProcesoM3ByIdM3(enc.IdM3, enc.IdProceso, false);

                    if (xRProcesoM3.SelectSingleNode("/RESPUESTA/ERROR") == null)
                    {
                        // cargarDesdeXML is called on the existing object, and its return value
                        // replaces it.
                        oM3Procesos = oM3Procesos.cargarDesdeXML(xRProcesoM3);
                    }
                }
            }
            catch (Exception)
            {

            }
        }

        /// <summary>
        /// Without an ERROR node, the response is deserialized into the header list. ERROR 1001
        /// returns whatever a new ListM3ProcEnc holds, and is treated as no processing rather than
        /// a failure. Any other error or exception returns null, which the caller turns into lError
        /// 1001.
        /// </summary>
        private List<M3_ProcEncItems> GetListaProcesamiento(RNProcesoM3 oRNProcesoM3, string sIDDiario, SqlCommand oCmdEjecutar, GSQL loSQL)
        {
            try
            {
                ListM3ProcEnc olistM3ProcEnc = new ListM3ProcEnc();
                XmlDocument oXProcesoM3 = oRNProcesoM3.M3_GETPROCESAMIENTOM3(sIDDiario, oCmdEjecutar, loSQL);

                if (oXProcesoM3.SelectSingleNode("/RESPUESTA/ERROR") == null)
                {
                    olistM3ProcEnc = olistM3ProcEnc.serializarFromXML(oXProcesoM3);
                    return olistM3ProcEnc.M3_ProcEncItems;
                }
                else
                {
                    if (oXProcesoM3.SelectSingleNode("/RESPUESTA/ERROR").InnerText == "1001")
                    {
                        return olistM3ProcEnc.M3_ProcEncItems;
                    }
                    return null;
                }
            }
            catch
            {
                return null;
            }
        }

        /// <summary>
        /// The reversed header is a clone of the original. It points to the RV diario and starts
        /// with no details, and each handler below adds the mirrored details. ENVIO, RECEPCION and
        /// CAMBIARROL add none, so their reversed header keeps an empty Detalles list.
        /// </summary>
        private M3_ProcEncItems ProcesamientoXEnc(M3_ProcEncItems oM3_ProcEncItems, ref Int64 lError, ref String sError, SqlCommand oCmdEjecutar, GSQL loSQL, string sIDDiarioRV)
        {
            M3_ProcEncItems encReversado = new M3_ProcEncItems();
            encReversado = (M3_ProcEncItems) oM3_ProcEncItems.Clone();
            encReversado.IdDiario = sIDDiarioRV;
            encReversado.Detalles = new List<M3_ProcDetalle>();

            // The match ignores case. "FIDELIZACION" and "GENERACION BONO DEVOUCION" share one
            // handler, and any other Referencia falls to ReversarRegistro.
            switch (oM3_ProcEncItems.Referencia.ToUpper())
            {
                case "ENVIO":
                    ReversarEnvio(oM3_ProcEncItems, ref lError, ref sError, oCmdEjecutar, loSQL);
                    break;
                case "PAGO":
                    ReversarPago(oM3_ProcEncItems, ref lError, ref sError, oCmdEjecutar, loSQL, ref encReversado);
                    break;
                case "RECEPCION":
                    ReversarRecepcion(oM3_ProcEncItems, ref lError, ref sError, oCmdEjecutar, loSQL);
                    break;
                case "FIJOS":
                    ReversarFijos(oM3_ProcEncItems, ref lError, ref sError, oCmdEjecutar, loSQL, ref encReversado);
                    break;
                case "FIDELIZACION":
                    ReversarFidelizacion(oM3_ProcEncItems, ref lError, ref sError, oCmdEjecutar, loSQL, ref encReversado);
                    break;
                case "GENERACION BONO DEVOUCION":
                    ReversarFidelizacion(oM3_ProcEncItems, ref lError, ref sError, oCmdEjecutar, loSQL, ref encReversado);
                    break;
                case "CAMBIARROL":
                    ReversarRol(oM3_ProcEncItems, ref lError, ref sError, oCmdEjecutar, loSQL, ref encReversado);
                    break;
                default:
                    ReversarRegistro(oM3_ProcEncItems, ref lError, ref sError, oCmdEjecutar, loSQL, ref encReversado);
                    break;
            }

            return encReversado;
        }

        /// <summary>
        /// Mirrors each detail and moves the fidelización balance by valorOrigen * -1. With Valor
        /// 50: Accion "+" sends 50, "-" sends -50, and "" sends 50 when Credito is nonzero or -50
        /// when it is 0.
        /// </summary>
        private void ReversarFidelizacion(M3_ProcEncItems oM3_ProcEncItems, ref Int64 lError, ref String sError, SqlCommand oCmdEjecutar, GSQL loSQL, ref M3_ProcEncItems encReversado)
        {
            M3_ProcDetalle detalleReversado = new M3_ProcDetalle();
            M3FidelizacionRN oM3FidelizacionRN = new M3FidelizacionRN(goRNM3,gsIdkatios);

            double valorOrigen;

            foreach (M3_ProcDetalle oM3_ProcDetalle in oM3_ProcEncItems.Detalles)
            {
                valorOrigen = double.Parse(oM3_ProcDetalle.Valor);
                detalleReversado = (M3_ProcDetalle)oM3_ProcDetalle.Clone();

                switch (detalleReversado.Accion)
                {
                    case "+":
                        detalleReversado.Accion = "-";
                        valorOrigen *= -1;
                        break;
                    case "-":
                        detalleReversado.Accion = "+";
                        break;
                    case "":
                        if(double.Parse(oM3_ProcDetalle.Credito) != 0)
                            valorOrigen *=-1;
                        break;
                }

                // The new Debito is the absolute value of the old Credito. For example, Credito
                // "-20" with Debito "0" becomes Debito "20" and Credito "0".
                detalleReversado.Debito = (double.Parse(oM3_ProcDetalle.Credito) < 0) ? (-1 * double.Parse(oM3_ProcDetalle.Credito)).ToString() : oM3_ProcDetalle.Credito;
                detalleReversado.Credito = oM3_ProcDetalle.Debito;

                encReversado.Detalles.Add(detalleReversado);

                // The balance update runs for each detail line, and its result is checked. A
                // failure at this point sets lError and stops the loop.
                XmlDocument xSaldo = oM3FidelizacionRN.actualizar_saldo_fidelizacion(oM3_ProcEncItems.IdEntidad, valorOrigen * -1, oCmdEjecutar, loSQL, "*");
                XmlNode xErrorSaldo = (xSaldo != null) ? xSaldo.SelectSingleNode("/RESPUESTA/ERROR") : null;
                // A null response, or a response without an ERROR node, counts as success.
                if (xErrorSaldo != null && xErrorSaldo.InnerText != "0")
                {
                    lError = 9999;
                    sError = "Error al actualizar el saldo de fidelizacion";
                    break;
                }
            }
        }

        /// <summary>
        /// Runs reversarRol for the entity and adds no reversed details. IdEntidad is split on '-',
        /// so "CC-123" gives TDOC "CC" and NDOC "123". A value with no '-' throws, which sets
        /// lError 9999 while sError keeps its previous text.
        /// </summary>
        private void ReversarRol(M3_ProcEncItems oM3_ProcEncItems, ref Int64 lError, ref String sError, SqlCommand oCmdEjecutar, GSQL loSQL, ref M3_ProcEncItems encReversado)
        {
            XmlDocument xReturn = new XmlDocument();
            try
            {
                string[] oTdocNdoc = oM3_ProcEncItems.IdEntidad.Split('-');
                string TDOC = oTdocNdoc[0];
                string NDOC = oTdocNdoc[1];

                SqlParameter oParam = new SqlParameter();
                oCmdEjecutar.Parameters.Clear();
                oCmdEjecutar.CommandType = System.Data.CommandType.StoredProcedure;
                oCmdEjecutar.CommandText = "reversarRol";

                oParam = oCmdEjecutar.Parameters.Add("@IDKATIOS", System.Data.SqlDbType.VarChar); oParam.Value = gsIdkatios;
                oParam = oCmdEjecutar.Parameters.Add("@TDOC", System.Data.SqlDbType.VarChar); oParam.Value = TDOC;
                oParam = oCmdEjecutar.Parameters.Add("@NDOC", System.Data.SqlDbType.VarChar); oParam.Value = NDOC;

                XmlDocument xRol = loSQL.sql_SeleccionRegistrosXMLExplicit(oCmdEjecutar, ref lError, ref sError, false, false);

                if (lError != 0)
                {
                    xReturn.LoadXml("<RESPUESTA><ERROR>" + lError + "</ERROR><DESCRIPCION>" + sError + "</DESCRIPCION></RESPUESTA>");
                }
                else
                {
                    xReturn.LoadXml("<RESPUESTA><ERROR>0</ERROR><DESCRIPCION></DESCRIPCION></RESPUESTA>");
                }
            }
            catch (Exception ex)
            {
                // An error code already set by the query is kept, and only an error that came from
                // the exception alone becomes 9999.
                lError = (lError != 0) ? lError : 9999;
                xReturn.LoadXml("<RESPUESTA><ERROR>" + lError + "</ERROR><DESCRIPCION>" + ex.Message + "</DESCRIPCION></RESPUESTA>");
            }
        }

        /// <summary>
        /// Calls actualizar_saldo_fidelizacion for one document and amount. The result rows are
        /// discarded: the returned document is rebuilt as ERROR 0 with an empty DESCRIPCION, or as
        /// the database code and text.
        /// </summary>
        public XmlDocument actualizar_saldo_fidelizacion(string documento, double valor_movimiento, SqlCommand oCmdEjecutar, GSQL loSQL)
        {
            String sError = "";
            Int64 lError = 0;

            XmlDocument RetornoDoc = new XmlDocument();
            try
            {

                SqlParameter oParam = new SqlParameter();

                oCmdEjecutar.Parameters.Clear();
                oCmdEjecutar.CommandType = System.Data.CommandType.StoredProcedure;
                oCmdEjecutar.CommandText = "actualizar_saldo_fidelizacion";
                oParam = oCmdEjecutar.Parameters.Add("@IDKATIOS", System.Data.SqlDbType.VarChar); oParam.Value = gsIdkatios;
                oParam = oCmdEjecutar.Parameters.Add("@DOCUMENTO", System.Data.SqlDbType.VarChar); oParam.Value = documento;
                oParam = oCmdEjecutar.Parameters.Add("@VALORCUENTA", System.Data.SqlDbType.Decimal); oParam.Value = valor_movimiento;

                RetornoDoc = loSQL.sql_SeleccionRegistrosXMLExplicit(oCmdEjecutar, ref lError, ref sError, false, false);

                if (lError != 0)
                {
                    RetornoDoc.LoadXml("<RESPUESTA><ERROR>" + lError + "</ERROR><DESCRIPCION>" + sError + "</DESCRIPCION></RESPUESTA>");
                }
                else
                {
                    RetornoDoc.LoadXml("<RESPUESTA><ERROR>0</ERROR><DESCRIPCION></DESCRIPCION></RESPUESTA>");
                }
            }
            catch (Exception ex)
            {
                // An error code already set by the query is kept, and otherwise 9999 is used with
                // the exception message.
                lError = (lError != 0) ? lError : 9999;
                RetornoDoc.LoadXml("<RESPUESTA><ERROR>" + lError + "</ERROR><DESCRIPCION>" + ex.Message + "</DESCRIPCION></RESPUESTA>");
            }

            return RetornoDoc;
        }

        /// <summary>
        /// Mirrors each detail (Accion flipped, Debito and Credito swapped) and applies the amount
        /// to oM3Procesos. With Valor 10, Accion "+" lowers the matching property by 10, while "-"
        /// or any other Accion raises it by 10.
        /// </summary>
        private void ReversarFijos(M3_ProcEncItems oM3_ProcEncItems, ref Int64 lError, ref String sError, SqlCommand oCmdEjecutar, GSQL loSQL, ref M3_ProcEncItems encReversado)
        {
            M3_ProcDetalle detalleReversado = new M3_ProcDetalle();

            double valorOrigen;

            foreach (M3_ProcDetalle oM3_ProcDetalle in oM3_ProcEncItems.Detalles)
            {
                valorOrigen = double.Parse(oM3_ProcDetalle.Valor);
                detalleReversado = (M3_ProcDetalle)oM3_ProcDetalle.Clone();

                switch (detalleReversado.Accion)
                {
                    case "+":
                        detalleReversado.Accion = "-";
                        valorOrigen *= -1;
                        break;
                    case "-":
                        detalleReversado.Accion = "+";
                        break;
                }

                detalleReversado.Debito = oM3_ProcDetalle.Credito;
                detalleReversado.Credito = oM3_ProcDetalle.Debito;

                encReversado.Detalles.Add(detalleReversado);

                ModificarPropM3Procesos(oM3_ProcDetalle, valorOrigen);
            }
        }

        /// <summary>
        /// Adds dValor to the oM3Procesos property named after the first '_' in NombreConcepto,
        /// ignoring case. "X_Total" with dValor -10 lowers Total by 10, and in "A_B_C" only "B" is
        /// used. It is skipped when no process is loaded. A name without '_', a missing property or
        /// a non-double property throws.
        /// </summary>
        public void ModificarPropM3Procesos(M3_ProcDetalle oM3_ProcDetalle, double dValor)
        {
            string[] otmp = oM3_ProcDetalle.NombreConcepto.Split('_');
            string KEY = otmp[1];

            if (oM3Procesos != null && oM3Procesos.IdM3 != "" && oM3Procesos.IdM3 != "0")
            {
                oM3Procesos.GetType().GetProperty(KEY, BindingFlags.Public | BindingFlags.Instance | BindingFlags.IgnoreCase).SetValue(oM3Procesos, (double)oM3Procesos.GetType().GetProperty(KEY, BindingFlags.Public | BindingFlags.Instance | BindingFlags.IgnoreCase).GetValue(oM3Procesos, null) + dValor, null);
            }
        }

        /// <summary>
        /// Delegates to M3EntregaRN with the shared transaction. Errors come back only through the
        /// ref pair.
        /// </summary>
        private void ReversarEnvio(M3_ProcEncItems oM3_ProcEncItems, ref Int64 lError, ref String sError, SqlCommand oCmdEjecutar, GSQL loSQL)
        {
            M3EntregaRN oM3EntregaRN = new M3EntregaRN(gsIdkatios);
            oM3EntregaRN.ReversarEnvio(oM3_ProcEncItems, ref lError, ref sError, oCmdEjecutar, loSQL);
        }

        /// <summary>
        /// Delegates to M3RecepcionRN with the shared transaction. Errors come back only through
        /// the ref pair.
        /// </summary>
        private void ReversarRecepcion(M3_ProcEncItems oM3_ProcEncItems, ref Int64 lError, ref String sError, SqlCommand oCmdEjecutar, GSQL loSQL)
        {
            M3RecepcionRN oM3RecepcionRN = new M3RecepcionRN(gsIdkatios);
            oM3RecepcionRN.ReversarRecepcion(oM3_ProcEncItems, ref lError, ref sError, oCmdEjecutar, loSQL);
        }

        /// <summary>
        /// The reversed details are built before M3PagoRN.ReversarPago runs, so they are added even
        /// when the payment reversal sets an error.
        /// </summary>
        private void ReversarPago(M3_ProcEncItems oM3_ProcEncItems, ref Int64 lError, ref String sError, SqlCommand oCmdEjecutar, GSQL loSQL, ref M3_ProcEncItems encReversado)
        {
            M3PagoRN oM3PagoRN = new M3PagoRN(gsIdkatios);

            ReversarPagoProcesamiento(oM3_ProcEncItems, ref encReversado);

            oM3PagoRN.ReversarPago(oM3_ProcEncItems, ref lError, ref sError, oCmdEjecutar, loSQL);
        }

        /// <summary>
        /// Mirrors each payment detail: "+" and "-" swap, other actions stay as they are, and
        /// Debito and Credito trade places. Valor is copied unchanged, and no balance or process
        /// value is touched.
        /// </summary>
        private void ReversarPagoProcesamiento(M3_ProcEncItems oM3_ProcEncItems, ref M3_ProcEncItems encReversado)
        {
            M3_ProcDetalle detalleReversado = new M3_ProcDetalle();

            foreach (M3_ProcDetalle oM3_ProcDetalle in oM3_ProcEncItems.Detalles)
            {
                detalleReversado = (M3_ProcDetalle)oM3_ProcDetalle.Clone();

                switch (detalleReversado.Accion)
                {
                    case "+":
                        detalleReversado.Accion = "-";
                        break;
                    case "-":
                        detalleReversado.Accion = "+";
                        break;
                }

                detalleReversado.Debito = oM3_ProcDetalle.Credito;
                detalleReversado.Credito = oM3_ProcDetalle.Debito;

                encReversado.Detalles.Add(detalleReversado);
            }
        }

        /// <summary>
        /// Finds the loaded process header whose IdProducto equals the entity. If none matches,
        /// nothing is added and no error is set. The prefix of NombreConcepto before the first '_'
        /// decides: "REG" details also roll back the process value, while any other prefix is only
        /// mirrored.
        /// </summary>
        private void ReversarRegistro(M3_ProcEncItems oM3_ProcEncItems, ref Int64 lError, ref String sError, SqlCommand oCmdEjecutar, GSQL loSQL, ref M3_ProcEncItems encReversado)
        {
            M3PEncItems oM3PEncItems = oM3Procesos.M3ENC.Find(enc => enc.IdProducto == oM3_ProcEncItems.IdEntidad);

            if (oM3PEncItems != null)
            {
                foreach (M3_ProcDetalle oM3_ProcDetalle in oM3_ProcEncItems.Detalles)
                {
                    string[] oDetalle = oM3_ProcDetalle.NombreConcepto.Split('_');
                    string sTipoMovimiento = oDetalle[0];
                    M3_ProcDetalle detalleReversado;

                    switch (sTipoMovimiento)
                    {
                        case "REG":
                            detalleReversado = ProcesarAccion(oM3_ProcDetalle, oM3PEncItems);
                            break;
                        default:
                            detalleReversado = CrearDetalleRV(oM3_ProcDetalle, oM3PEncItems);
                            break;
                    }

                    encReversado.Detalles.Add(detalleReversado);

                }
            }
        }

        /// <summary>
        /// Builds the mirrored detail and undoes its effect on the matching detail item under
        /// oM3Procesos.M3ENC, matched on the name after the first '_'. With an item Valor of "100"
        /// and a detail Valor of "30", "+" gives "70" and "-" gives "130". "ACT" restores Credito,
        /// and any other action sets the item to Valor.
        /// </summary>
        private M3_ProcDetalle ProcesarAccion(M3_ProcDetalle m3Detalle, M3PEncItems oM3PEncItems)
        {
            M3_ProcDetalle detalleReversado = CrearDetalleRV(m3Detalle, oM3PEncItems);

            M3PDetalleItems oM3PDetalleItem = oM3PEncItems.DetalleItems.Find(det => det.NombreConcepto == m3Detalle.NombreConcepto.Split('_')[1]);

            if (oM3PDetalleItem != null)
            {
                switch (m3Detalle.Accion)
                {
                    case "+":
                        oM3PDetalleItem.Valor = (double.Parse(oM3PDetalleItem.Valor) - double.Parse(m3Detalle.Valor)).ToString();
                        break;
                    case "-":
                        oM3PDetalleItem.Valor = (double.Parse(oM3PDetalleItem.Valor) + double.Parse(m3Detalle.Valor)).ToString();
                        break;
                    case "ACT":
                        // For "ACT" the value comes from Credito, not from Valor.
                        oM3PDetalleItem.Valor = m3Detalle.Credito;
                        break;
                    default:
                        oM3PDetalleItem.Valor = m3Detalle.Valor;
                        break;
                }
            }

            return detalleReversado;
        }

        /// <summary>
        /// Builds a mirrored detail with the same id, concept and Valor, and with "RV " in front of
        /// the memo, so "Carga" becomes "RV Carga". "+" and "-" swap, while "ACT" and any other
        /// action become "ACT". Debito and Credito trade places in every case.
        /// </summary>
        private M3_ProcDetalle CrearDetalleRV(M3_ProcDetalle m3Detalle, M3PEncItems oM3PEncItems)
        {
            M3_ProcDetalle detalleReversado = new M3_ProcDetalle();

            detalleReversado.IdDetalle = m3Detalle.IdDetalle;
            detalleReversado.NombreConcepto = m3Detalle.NombreConcepto;
            detalleReversado.Valor = m3Detalle.Valor;
            detalleReversado.Memo = "RV " + m3Detalle.Memo;

            switch (m3Detalle.Accion)
            {
                case "+":
                    detalleReversado.Accion = "-";
                    detalleReversado.Credito = m3Detalle.Debito;
                    detalleReversado.Debito = m3Detalle.Credito;
                    break;
                case "-":
                    detalleReversado.Accion = "+";
                    detalleReversado.Debito = m3Detalle.Credito;
                    detalleReversado.Credito = m3Detalle.Debito;
                    break;
                case "ACT":
                    detalleReversado.Accion = "ACT";
                    detalleReversado.Debito = m3Detalle.Credito;
                    detalleReversado.Credito = m3Detalle.Debito;
                    break;
                default:
                    detalleReversado.Accion = "ACT";
                    detalleReversado.Debito = m3Detalle.Credito;
                    detalleReversado.Credito = m3Detalle.Debito;
                    break;
            }

            return detalleReversado;
        }
    }
}
