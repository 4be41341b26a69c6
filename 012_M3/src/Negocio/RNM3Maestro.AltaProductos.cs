/*
 * Writes a product group and its products to the database through stored procedures, inside one
 * transaction when entered through addProducto. addProducto opens a GSQL connection and
 * transaction, then hands the same SqlCommand, the GSQL object and a pair of ref error variables
 * (a numeric code and a text) to each step method. Each step clears the command, sets its own
 * procedure name and parameters, runs it through sql_SeleccionRegistrosXMLExplicit, and leaves a
 * nonzero code when the call or its own code fails. The caller checks that code before every next
 * step and commits only if it is still zero at the end, otherwise it rolls back. M3_AUM3PRDGRP and
 * M3_AUM3PRDGENERAL also have one-step overloads that open and end their own transaction.
 */
using Newtonsoft.Json;
using System;
using System.Data.SqlClient;
using System.Xml;

namespace M3.Negocio
{
    public partial class RNM3Maestro
    {
        /// <summary>
        /// Upserts the group, then each product with its parts, then the per-location web
        /// exclusion, then the group-level additionals, all on one transaction. The result is a
        /// RESPUESTA document whose ERROR is 0 after a commit, the failing step's code after a
        /// rollback, or 9999 when an exception escapes. disabledWeb is passed only to the exclusion
        /// step.
        /// </summary>
        public  XmlDocument addProducto(Models.Maestro.M3PrdGrp oM3PrdGrp, bool disabledWeb = false)
        {
            XmlDocument loRespuesta;
            // Both start as null so the catch block can tell whether the connection and the
            // command were ever created before it tries to roll back or close them.
            WE8Persistencia.GSQL loSQL = null;
            SqlCommand oCmdEjecutar = null;
            try
            {
                loSQL = new WE8Persistencia.GSQL(gsConexion);
                long lError = 0;
                string sError = "";
                // The returned command carries the open transaction. Every step below reuses this
                // one command, so all writes commit or roll back together.
                oCmdEjecutar = loSQL.crearTransaccion(ref lError, ref sError);

                // The group row is written before any product. If it fails (for example code 9998
                // for an empty SKP1), no product is touched and the whole transaction is rolled
                // back.
                this.M3_AUM3PRDGRP(oM3PrdGrp, oCmdEjecutar, loSQL, ref lError, ref sError);
                if (lError != 0)
                {
                    oCmdEjecutar.Transaction.Rollback();
                    loRespuesta = new XmlDocument();
                    // sError is inserted into the XML as plain text. For example, lError 1000
                    // gives an ERROR element of 1000 and the step's own message in DESCRIPCION.
                    loRespuesta.LoadXml("<RESPUESTA><ERROR>" + lError + "</ERROR><DESCRIPCION>" + sError + "</DESCRIPCION></RESPUESTA>");
                }
                else
                {
                    //armado de producto: recorre los json para insertar/modificar los datos en la DB
                    foreach (Models.Maestro.M3PrdGeneral oM3Prd in oM3PrdGrp.LoM3PrdGeneral)
                    {
                        // Each product is written in a fixed order: general data, default price
                        // list, all price lists, additional fields, subcategory codes, balances,
                        // pack lines and pack rules. Every step runs only while the shared code is
                        // still 0.
                        if (lError == 0)
                        {
                            //Reemplaza alguna configuración de impuestos en caso de que venga en el array Impuestos
                            if (oM3Prd.Impuestos != null && oM3Prd.Impuestos.Count > 0)
                            {
                                // CTBLDIMPPRD is always overwritten before the save. A non-empty
                                // Impuestos list is serialized into it, and a null or empty list
                                // sets it to an empty string, so a value that arrived in
                                // CTBLDIMPPRD is never kept.
                                oM3Prd.CTBLDIMPPRD = oM3Prd.serializarImpuestos();
                            }
                            else if (oM3Prd.Impuestos == null || oM3Prd.Impuestos.Count == 0)
                            {
                                oM3Prd.CTBLDIMPPRD = "";
                            }
                            // The group is passed along so the general-data step can use
                            // group-level values. The standalone overload passes null here
                            // instead.
                            this.M3_AUM3PRDGENERAL(oM3Prd, oCmdEjecutar, loSQL, ref lError, ref sError, oM3PrdGrp);
                        }

                        //COMPONENTE: LISTA DE PRECIO DEFAULT
                        if (lError == 0)
                        {
                            // A default list with an IDLISTA is written on its own. Without one,
                            // the first entry of LoM3ListaPrecio becomes the default in memory
                            // only. That entry is then written by the loop below, so it is not
                            // saved twice. A null LoM3PrdLista throws here and ends in the outer
                            // catch with 9999.
                            if (oM3Prd.LoM3PrdLista.IDLISTA != null)
                            {
                                // A list that is both the default and an entry of LoM3ListaPrecio
                                // is sent to the procedure twice, once here and once in the loop.
                                this.M3_AUM3PRDLISTA(oM3Prd.LoM3PrdLista, oCmdEjecutar, loSQL, ref lError, ref sError);
                            }
                            else if (oM3Prd.LoM3ListaPrecio.Count > 0)
                            {
                                oM3Prd.LoM3PrdLista = oM3Prd.LoM3ListaPrecio[0];
                            }
                        }

                        //COMPONENTE: TODAS LAS LISTAS DE PRECIO
                        foreach (Models.Maestro.M3PrdLista oM3PrdLista in oM3Prd.LoM3ListaPrecio)
                        {
                            if (lError == 0)
                            {
                                // break only leaves this inner loop. Each later component loop for
                                // the same product then stops at its first element, because the
                                // code is already nonzero.
                                this.M3_AUM3PRDLISTA(oM3PrdLista, oCmdEjecutar, loSQL, ref lError, ref sError);
                            }
                            else
                            {
                                break;
                            }
                        }

                        //COMPONENTE: CAMPOS ADICIONALES POR SKU Y LOTE
                        foreach (Models.Maestro.M3PGenAdicionales oM3PGenAdic in oM3Prd.M3PGenAdic)
                        {
                            if (lError == 0)
                            {
                                this.M3_AUM3PGenAdicionales(oM3PGenAdic, oCmdEjecutar, loSQL, ref lError, ref sError);
                            }
                            else
                            {
                                break;
                            }
                        }


                        //COMPONENTE: CODIGOS DE SUBRUBROS X SKU Y LOTE
                        foreach (Models.Maestro.M3CodsXPRD cods_prd in oM3Prd.M3Cods)
                        {
                            if (lError == 0)
                            {
                                // The product is passed so that codes without their own SKU or
                                // LOTE take the product's values.
                                this.m3_auCodsXPrd(cods_prd, oCmdEjecutar, loSQL, ref lError, ref sError, oM3Prd);
                            }
                            else
                            {
                                break;
                            }
                        }

                        //COMPONENTE: SALDOS
                        foreach (Models.Maestro.M3SaldosItemUb oSaldo in oM3Prd.loM3SaldosItemUb)
                        {
                            if (lError == 0)
                            {
                                // Balance rows carry no SKU or LOTE of their own. The product
                                // supplies both.
                                this.M3_AUM3SaldosItemUb(oSaldo, oCmdEjecutar, loSQL, ref lError, ref sError, oM3Prd);
                            }
                            else
                            {
                                break;
                            }
                        }

                        //COMPONENTE: PACK
                        foreach (Models.Maestro.M3PrdPackDet oPack in oM3Prd.M3PACK)
                        {
                            //sino hay error          
                            if (lError == 0)
                            {
                                // Pack lines are saved under the parent product's SKU, while each
                                // line keeps its own LOTE and child SKU and lot.
                                this.M3_AUPack(oPack, oCmdEjecutar, loSQL, ref lError, ref sError, oM3Prd.SKU);
                            }
                            else
                            {
                                break;
                            }
                        };

                        //COMPONENTE: PACK POR REGLAS
                        foreach (Models.Maestro.M3PrdPackReglas oM3Pack in oM3Prd.M3PackReglas)
                        {
                            // sino hay error
                            if (lError == 0)
                            {
                                this.M3_AU_PackReglas(oM3Pack, oCmdEjecutar, loSQL, ref lError, ref sError, oM3Prd);
                            }
                            else
                            {
                                break;
                            }
                        };

                        //rompe el ciclo de for por el error
                        if (lError != 0) break;
                    }


                    //Excluir productos por ubicacion
                    if (lError == 0)
                    {
                        // Runs once per group, after every product has been saved, keyed by SKP1
                        // and the disabledWeb flag.
                        this.excluirProductosXUbicacionWeb(oM3PrdGrp, disabledWeb, oCmdEjecutar, loSQL, ref lError, ref sError);
                    }


                    //Insert/edición de productos
                    if (lError == 0)
                    {
                        //COMPONENTE: Adicionales
                        foreach (Models.Maestro.M3PrdAdicionales oM3Prd in oM3PrdGrp.LoM3PrdAdicionales)
                        {
                            if (lError == 0)
                            {
                                // Group-level additionals are written last. They receive the whole
                                // group rather than a single product.
                                this.M3_AUM3PRDADICIONALES(oM3Prd, oM3PrdGrp, oCmdEjecutar, loSQL, ref lError, ref sError);
                            }
                            else
                            {
                                break;
                            }
                        };
                    }


                    // Any nonzero code from any step leads here. The rollback discards everything
                    // done on this command, including the group row.
                    if (lError != 0)
                    {
                        oCmdEjecutar.Transaction.Rollback();
                        loRespuesta = new XmlDocument();
                        loRespuesta.LoadXml("<RESPUESTA><ERROR>" + lError + "</ERROR><DESCRIPCION>" + sError + "</DESCRIPCION></RESPUESTA>");
                        // The failing group's SKP1 and the step text are traced at level 1 so the
                        // failure can be found in the log.
                        Trace.we7Trace.GetInstance.escribir(1, "addProducto", "Error en SKP1=" + oM3PrdGrp.SKP1+" -- "+ sError);
                    }
                    else
                    {
                        oCmdEjecutar.Transaction.Commit();

                        loRespuesta = new XmlDocument();
                        loRespuesta.LoadXml("<RESPUESTA><ERROR>0</ERROR><DESCRIPCION>Operacion realizada exitosamente</DESCRIPCION></RESPUESTA>");

                    }

                }

                // Reached on both the commit and the rollback paths. It is skipped when an
                // exception escapes, which is why the catch block closes the connection again.
                loSQL.closeConnection();
            }
            catch (Exception ex)
            {
                try
                {
                    // A failure while rolling back or closing is swallowed, so the 9999 response
                    // below is still built and returned.
                    if (oCmdEjecutar != null && oCmdEjecutar.Transaction != null) oCmdEjecutar.Transaction.Rollback();
                }
                catch { }
                try
                {
                    if (loSQL != null) loSQL.closeConnection();
                }
                catch { }
                loRespuesta = new XmlDocument();
                // Exceptions that escape the steps are reported as 9999 with the exception
                // message. In that case the open transaction is rolled back and the connection closed.
                loRespuesta.LoadXml("<RESPUESTA><ERROR>9999</ERROR><DESCRIPCION>ERROR NO CONTROLADO addProducto " + ex.Message + "</DESCRIPCION></RESPUESTA>");
                Trace.we7Trace.GetInstance.escribir(1, "addProducto", "Error en SKP1=" + oM3PrdGrp.SKP1 + " -- " + ex.Message);
            }

            return loRespuesta;
        }

        /// <summary>
        /// Upserts one pack line through M3_AUM3PRDPACKDET. It also works outside addProducto: a
        /// missing command or GSQL is created here.
        /// </summary>
        public XmlDocument M3_AUPack(Models.Maestro.M3PrdPackDet oM3PrdPackDet, SqlCommand oCmdEjecutar, WE8Persistencia.GSQL loSQL, ref long lError, ref string sError, string SKU)
        {
            XmlDocument loRespuesta = new XmlDocument();
            try
            {
                if (oCmdEjecutar == null) oCmdEjecutar = new SqlCommand();
                if (loSQL == null) loSQL = new WE8Persistencia.GSQL(gsConexion);

                SqlParameter loComando = new SqlParameter();
                // The command is shared with the previous step, so its parameters must be cleared
                // first. Otherwise the old parameters would be sent to this procedure as well.
                oCmdEjecutar.Parameters.Clear();
                oCmdEjecutar.CommandType = System.Data.CommandType.StoredProcedure;
                oCmdEjecutar.CommandText = "M3_AUM3PRDPACKDET";

                loComando = oCmdEjecutar.Parameters.Add("@IDKATIOS", System.Data.SqlDbType.VarChar);
                loComando.Value = gsIdkatios;

                loComando = oCmdEjecutar.Parameters.Add("@SKU", System.Data.SqlDbType.VarChar);
                loComando.Value = SKU;

                loComando = oCmdEjecutar.Parameters.Add("@LOTE", System.Data.SqlDbType.VarChar);
                loComando.Value = oM3PrdPackDet.LOTE;

                loComando = oCmdEjecutar.Parameters.Add("@SKUHIJO", System.Data.SqlDbType.VarChar);
                loComando.Value = oM3PrdPackDet.SKUHIJO;

                loComando = oCmdEjecutar.Parameters.Add("@LOTEHIJO", System.Data.SqlDbType.VarChar);
                loComando.Value = oM3PrdPackDet.LOTEHIJO;
 
                // Cantidad and Orden are sent as Int parameters.
                loComando = oCmdEjecutar.Parameters.Add("@CANTIDAD", System.Data.SqlDbType.Int);
                loComando.Value = oM3PrdPackDet.Cantidad;

                loComando = oCmdEjecutar.Parameters.Add("@TIPOPACK", System.Data.SqlDbType.VarChar);
                loComando.Value = oM3PrdPackDet.TipoPack;

                loComando = oCmdEjecutar.Parameters.Add("@IDGRP", System.Data.SqlDbType.VarChar);
                loComando.Value = oM3PrdPackDet.IdGrp;

                loComando = oCmdEjecutar.Parameters.Add("@ORDEN", System.Data.SqlDbType.Int);
                loComando.Value = oM3PrdPackDet.Orden;

                loComando = oCmdEjecutar.Parameters.Add("@VALORADICIONAL", System.Data.SqlDbType.Decimal);
                // The additional value is always sent as 0. No value from the pack line is used
                // for it.
                loComando.Value = 0;

                // The two false arguments are passed unchanged on every call in this class. lError
                // and sError are filled in by this call.
                loRespuesta = loSQL.sql_SeleccionRegistrosXMLExplicit(oCmdEjecutar, ref lError, ref sError, false, false);
                if (lError != 0)
                {
                    loRespuesta = new XmlDocument();
                    // Code 1000 appears only in the returned document. The caller's lError keeps
                    // whatever value the SQL call set, and addProducto checks that value.
                    loRespuesta.LoadXml("<RESPUESTA><ERROR>1000</ERROR><DESCRIPCION>Error M3_AUPack - IDGRP=" + oM3PrdPackDet.IdGrp + " - sError:" + sError + "</DESCRIPCION></RESPUESTA>");
                    Trace.we7Trace.GetInstance.escribir(1, "M3_AUPack", "Error en  - IDGRP=" + oM3PrdPackDet.IdGrp + sError);
                }
                else
                {
                    loRespuesta = new XmlDocument();
                    loRespuesta.LoadXml("<RESPUESTA><ERROR>0</ERROR><DESCRIPCION>OK</DESCRIPCION></RESPUESTA>");
                }
            }
            catch (Exception ex)
            {
                // An exception becomes code 9999 in the shared error variables, so addProducto
                // stops and rolls back just as it would for a SQL error.
                lError = 9999;
                sError = "ERROR NO CONTROLADO M3_AUM3PRDLISTA";
                loRespuesta = new XmlDocument();
                loRespuesta.LoadXml("<RESPUESTA><ERROR>9999</ERROR><DESCRIPCION>" + sError + "</DESCRIPCION></RESPUESTA>");
                Trace.we7Trace.GetInstance.escribir(1, "M3_AUPack", "CatchError en IDGRP=" + oM3PrdPackDet.IdGrp + " -- " + ex.Message);
            }
            return loRespuesta;
        }

        /// <summary>
        /// Saves one pack rule through M3_AUM3PRDPACKREGLAS: the group id and the rule's
        /// JConfiguracion text. Unlike M3_AUPack, it needs the command and GSQL it is given and
        /// creates neither.
        /// </summary>
        private XmlDocument M3_AU_PackReglas(Models.Maestro.M3PrdPackReglas oM3PackByReglas, SqlCommand oCmdEjecutar, WE8Persistencia.GSQL loSQL, ref long lError, ref string sError, Models.Maestro.M3PrdGeneral oGeneral)
        {
            XmlDocument loRespuesta = new XmlDocument();
            try
            {
                var loComando = new SqlParameter();
                oCmdEjecutar.Parameters.Clear();
                oCmdEjecutar.CommandType = System.Data.CommandType.StoredProcedure;
                oCmdEjecutar.CommandText = "M3_AUM3PRDPACKREGLAS";

                loComando = oCmdEjecutar.Parameters.Add("@IDKATIOS", System.Data.SqlDbType.VarChar);
                loComando.Value = gsIdkatios;

                loComando = oCmdEjecutar.Parameters.Add("@IDGRP", System.Data.SqlDbType.VarChar);
                loComando.Value = oM3PackByReglas.IdGrp;

                // The configuration is sent as a Text parameter, so its length is not limited by a
                // VarChar size.
                loComando = oCmdEjecutar.Parameters.Add("@JCONFIGURACION", System.Data.SqlDbType.Text);
                loComando.Value = oM3PackByReglas.JConfiguracion;

                loRespuesta = loSQL.sql_SeleccionRegistrosXMLExplicit(oCmdEjecutar, ref lError, ref sError, false, false);
                if (lError != 0)
                {
                    loRespuesta = new XmlDocument();
                    // The trace and response reuse the M3_AUPack label, so a failure here is
                    // logged under that name.
                    loRespuesta.LoadXml("<RESPUESTA><ERROR>1000</ERROR><DESCRIPCION>Error M3_AUPack - IDGRP=" + oM3PackByReglas.IdGrp + " - sError:" + sError + "</DESCRIPCION></RESPUESTA>");
                    Trace.we7Trace.GetInstance.escribir(1, "M3_AUPack", "Error en  - IDGRP=" + oM3PackByReglas.IdGrp + sError);
                }
                else
                {
                    loRespuesta = new XmlDocument();
                    loRespuesta.LoadXml("<RESPUESTA><ERROR>0</ERROR><DESCRIPCION>OK</DESCRIPCION></RESPUESTA>");
                }
            }
            catch (Exception ex)
            {
                lError = 9999;
                sError = "ERROR NO CONTROLADO M3_AUM3PRDLISTA";
                loRespuesta = new XmlDocument();
                loRespuesta.LoadXml("<RESPUESTA><ERROR>9999</ERROR><DESCRIPCION>" + sError + "</DESCRIPCION></RESPUESTA>");
                Trace.we7Trace.GetInstance.escribir(1, "M3_AUPack", "CatchError en IDGRP=" + oM3PackByReglas.IdGrp + " -- " + ex.Message);
            }
            return loRespuesta;
        }



        /// <summary>
        /// Runs the excluirProductosXUbicacionWeb procedure for the whole group by SKP1. Only
        /// lError and sError report its outcome, since it returns nothing.
        /// </summary>
        private void excluirProductosXUbicacionWeb(Models.Maestro.M3PrdGrp oM3PrdGrp, bool disabledWeb, SqlCommand oCmdEjecutar, WE8Persistencia.GSQL loSQL, ref long lError, ref string sError)
        {
            try
            {
                SqlParameter loComando = new SqlParameter();
                oCmdEjecutar.Parameters.Clear();
                oCmdEjecutar.CommandType = System.Data.CommandType.StoredProcedure;
                oCmdEjecutar.CommandText = "excluirProductosXUbicacionWeb";

                loComando = oCmdEjecutar.Parameters.Add("@IDKATIOS", System.Data.SqlDbType.VarChar);
                loComando.Value = gsIdkatios;

                loComando = oCmdEjecutar.Parameters.Add("@SKP1", System.Data.SqlDbType.VarChar);
                loComando.Value = oM3PrdGrp.SKP1;

                loComando = oCmdEjecutar.Parameters.Add("@DISABLED", System.Data.SqlDbType.Bit);
                // disabledWeb is sent as a Bit, as given by the caller of addProducto.
                loComando.Value = disabledWeb;

                // The result document is not read. Whether the call worked is known only from
                // lError and sError.
                var loRes = loSQL.sql_SeleccionRegistrosXMLExplicit(oCmdEjecutar, ref lError, ref sError, false, false);
            }
            catch (Exception e)
            {
                lError = 9999;
                // Unlike the other steps, the exception message is added to sError, so it also
                // reaches addProducto's response.
                sError = "ERROR NO CONTROLADO excluirProductosXUbicacionWeb - " + e.Message;
                Trace.we7Trace.GetInstance.escribir(1, "excluirProductosXUbicacionWeb", "CatchError en SKP1=" + oM3PrdGrp.SKP1 + " -- " + e.Message);
            }
        }



        /// <summary>
        /// Upserts only the group row, in its own transaction on a new connection. It commits when
        /// the code is 0 and rolls back otherwise.
        /// </summary>
        public XmlDocument M3_AUM3PRDGRP(Models.Maestro.M3PrdGrp oM3PrdGrp)
        {
            XmlDocument loRespuesta;
            try
            {
                WE8Persistencia.GSQL loSQL = new WE8Persistencia.GSQL(gsConexion);
                long lError = 0;
                string sError = "";
                SqlCommand oCmdEjecutar = loSQL.crearTransaccion(ref lError, ref sError);

                

                // Calls the overload below with the new command. Its code and text go straight
                // into the response when they are nonzero.
                this.M3_AUM3PRDGRP(oM3PrdGrp, oCmdEjecutar, loSQL, ref lError, ref sError);
                if (lError != 0)
                {
                    oCmdEjecutar.Transaction.Rollback();
                    loRespuesta = new XmlDocument();
                    loRespuesta.LoadXml("<RESPUESTA><ERROR>" + lError + "</ERROR><DESCRIPCION>" + sError + "</DESCRIPCION></RESPUESTA>");
                }
                else
                {
                    
                    
                    oCmdEjecutar.Transaction.Commit();

                    loRespuesta = new XmlDocument();
                    loRespuesta.LoadXml("<RESPUESTA><ERROR>0</ERROR><DESCRIPCION>Operacion realizada exitosamente</DESCRIPCION></RESPUESTA>");

                }

                loSQL.closeConnection();
            }
            catch
            {
                // Any exception gives a fixed 9999 response without the exception text.
                loRespuesta = new XmlDocument();
                loRespuesta.LoadXml("<RESPUESTA><ERROR>9999</ERROR><DESCRIPCION>ERROR NO CONTROLADO M3_AUM3PRDGRP</DESCRIPCION></RESPUESTA>");

            }
            return loRespuesta;
        }
        /// <summary>
        /// Runs M3_AUM3PRDGRP for a group with a non-empty SKP1. It shares the caller's command and
        /// error variables, and on failure sets code 1000 in the returned document or 9998 or 9999
        /// in both the document and the ref code.
        /// </summary>
        public XmlDocument M3_AUM3PRDGRP(Models.Maestro.M3PrdGrp oM3PrdGrp, SqlCommand oCmdEjecutar, WE8Persistencia.GSQL loSQL, ref long lError, ref string sError)
        {
            XmlDocument loRespuesta;
            try
            {

               

                // Only an exact empty string is refused. A null SKP1 differs from string.Empty, so
                // it passes this check and is sent to the procedure.
                if (oM3PrdGrp.SKP1 != string.Empty)
                {
                    SqlParameter loComando = new SqlParameter();
                    oCmdEjecutar.Parameters.Clear();
                    oCmdEjecutar.CommandType = System.Data.CommandType.StoredProcedure;
                    oCmdEjecutar.CommandText = "M3_AUM3PRDGRP";

                    loComando = oCmdEjecutar.Parameters.Add("@IDKATIOS", System.Data.SqlDbType.VarChar);
                    loComando.Value = gsIdkatios;

                    loComando = oCmdEjecutar.Parameters.Add("@SKP1", System.Data.SqlDbType.VarChar);
                    loComando.Value = oM3PrdGrp.SKP1;

                    loComando = oCmdEjecutar.Parameters.Add("@TIPO", System.Data.SqlDbType.VarChar);
                    loComando.Value = oM3PrdGrp.TIPO;

                    loComando = oCmdEjecutar.Parameters.Add("@RATING", System.Data.SqlDbType.Decimal);
                    loComando.Value = oM3PrdGrp.RATING;

                    loComando = oCmdEjecutar.Parameters.Add("@FICHATECNICA", System.Data.SqlDbType.VarChar);
                    loComando.Value = oM3PrdGrp.FICHATECNICA;

                    loComando = oCmdEjecutar.Parameters.Add("@MARCA", System.Data.SqlDbType.VarChar);
                    loComando.Value = oM3PrdGrp.MARCA;

                    // CLASIFICACION is sent as Text, while the other string fields are VarChar.
                    loComando = oCmdEjecutar.Parameters.Add("@CLASIFICACION", System.Data.SqlDbType.Text);
                    loComando.Value = oM3PrdGrp.CLASIFICACION;

                    loComando = oCmdEjecutar.Parameters.Add("@NOMBRE", System.Data.SqlDbType.VarChar);
                    loComando.Value = oM3PrdGrp.NOMBRE;

                    loComando = oCmdEjecutar.Parameters.Add("@ESTADO", System.Data.SqlDbType.Bit);
                    loComando.Value = oM3PrdGrp.ESTADO;


                    loRespuesta = loSQL.sql_SeleccionRegistrosXMLExplicit(oCmdEjecutar, ref lError, ref sError, false, false);
                    if (lError != 0)
                    {
                        loRespuesta = new XmlDocument();
                        loRespuesta.LoadXml("<RESPUESTA><ERROR>1000</ERROR><DESCRIPCION>Error M3_AUM3PRDGRP - SKP1=" + oM3PrdGrp.SKP1 + " - sError:" + sError + "</DESCRIPCION></RESPUESTA>");
                        Trace.we7Trace.GetInstance.escribir(1, "M3_AUM3PRDGRP", "Error en skp1: " + oM3PrdGrp.SKP1 + " -- " + sError);
                    }
                    else
                    {
                        loRespuesta = new XmlDocument();
                        loRespuesta.LoadXml("<RESPUESTA><ERROR>0</ERROR><DESCRIPCION>OK</DESCRIPCION></RESPUESTA>");
                    }
                }
                else
                {
                    // 9998 is set in lError as well, so addProducto rolls back before any product
                    // is written. The trace uses NOMBRE because there is no SKP1 to name the group
                    // by.
                    lError = 9998;
                    sError = "SKP1 VACIO EN M3_AUM3PRDGRP";
                    loRespuesta = new XmlDocument();
                    loRespuesta.LoadXml("<RESPUESTA><ERROR>9998</ERROR><DESCRIPCION>" + sError + "</DESCRIPCION></RESPUESTA>");
                    Trace.we7Trace.GetInstance.escribir(1, "M3_AUM3PRDGRP", "Skp1 vacio: " + oM3PrdGrp.NOMBRE);
                }
            }
            catch (Exception ex)
            {
                lError = 9999;
                sError = "ERROR NO CONTROLADO M3_AUM3PRDGRP";
                loRespuesta = new XmlDocument();
                loRespuesta.LoadXml("<RESPUESTA><ERROR>9999</ERROR><DESCRIPCION>" + sError + "</DESCRIPCION></RESPUESTA>");
                Trace.we7Trace.GetInstance.escribir(1, "M3_AUM3PRDGRP", "CatchError en skp1: " + oM3PrdGrp.SKP1 + " -- " + ex.Message);
            }
            return loRespuesta;
        }



        /// <summary>
        /// Saves one subcategory code for a product through m3_auCodsXPrd.
        /// </summary>
        public XmlDocument m3_auCodsXPrd(Models.Maestro.M3CodsXPRD cods_prd, SqlCommand oCmdEjecutar, WE8Persistencia.GSQL loSQL, ref long lError, ref string sError, Models.Maestro.M3PrdGeneral oM3PrdGeneral = null)
        {
            XmlDocument loRespuesta;
            try
            {

                SqlParameter loComando = new SqlParameter();
                oCmdEjecutar.Parameters.Clear();
                oCmdEjecutar.CommandType = System.Data.CommandType.StoredProcedure;
                oCmdEjecutar.CommandText = "m3_auCodsXPrd";

                // This procedure names its tenant parameter @ID_LORRINIX, but it receives the same
                // gsIdkatios value as the other procedures.
                loComando = oCmdEjecutar.Parameters.Add("@ID_LORRINIX", System.Data.SqlDbType.VarChar);
                loComando.Value = gsIdkatios;

                loComando = oCmdEjecutar.Parameters.Add("@ID_CODIGO", System.Data.SqlDbType.VarChar);
                loComando.Value = cods_prd.IdCodigo;

                loComando = oCmdEjecutar.Parameters.Add("@SKU", System.Data.SqlDbType.VarChar);
                // The code's own SKU wins. For example, a code with SKU null under a product with
                // SKU "A1" is saved as "A1". If both the code's SKU and the product are null, this
                // line throws and the catch sets 9999.
                loComando.Value = cods_prd.SKU ?? oM3PrdGeneral.SKU;

                loComando = oCmdEjecutar.Parameters.Add("@LOTE", System.Data.SqlDbType.VarChar);
                loComando.Value = cods_prd.LOTE ?? oM3PrdGeneral.LOTE;

                loComando = oCmdEjecutar.Parameters.Add("@VALOR", System.Data.SqlDbType.VarChar);
                loComando.Value = cods_prd.Valor;

                loComando = oCmdEjecutar.Parameters.Add("@CANTIDAD", System.Data.SqlDbType.VarChar);
                // Cantidad is sent as a VarChar parameter here, while the pack step sends its
                // quantity as Int.
                loComando.Value = cods_prd.Cantidad;

                loRespuesta = loSQL.sql_SeleccionRegistrosXMLExplicit(oCmdEjecutar, ref lError, ref sError, false, false);
                if (lError != 0)
                {
                    loRespuesta = new XmlDocument();
                    loRespuesta.LoadXml("<RESPUESTA><ERROR>1000</ERROR><DESCRIPCION>Error m3_auCodsXPrd - SKU=" + cods_prd.SKU + " - sError:" + sError + "</DESCRIPCION></RESPUESTA>");
                    Trace.we7Trace.GetInstance.escribir(1, "m3_auCodsXPrd", "Error en SKU=" + cods_prd.SKU + " -- " + sError);
                }
                else
                {
                    loRespuesta = new XmlDocument();
                    loRespuesta.LoadXml("<RESPUESTA><ERROR>0</ERROR><DESCRIPCION>OK</DESCRIPCION></RESPUESTA>");
                }
            }
            catch (Exception ex)
            {
                lError = 9999;
                sError = "ERROR NO CONTROLADO M3_AUM3PRDGRP";
                loRespuesta = new XmlDocument();
                loRespuesta.LoadXml("<RESPUESTA><ERROR>9999</ERROR><DESCRIPCION>" + sError + "</DESCRIPCION></RESPUESTA>");
                Trace.we7Trace.GetInstance.escribir(1, "m3_auCodsXPrd", "CatchError en SKU=" + cods_prd.SKU + " -- " + ex.Message);
            }
            return loRespuesta;
        }

        /// <summary>
        /// Saves one balance value (Concepto and Valor) for a product at one location through
        /// M3_AUM3SaldosItemUb. The optional product is needed, because ITEM and LOTE always come
        /// from it.
        /// </summary>
        public XmlDocument M3_AUM3SaldosItemUb(Models.Maestro.M3SaldosItemUb oM3SaldosItemUb, SqlCommand oCmdEjecutar, WE8Persistencia.GSQL loSQL, ref long lError, ref string sError, Models.Maestro.M3PrdGeneral oM3PrdGeneral = null)
        {
            XmlDocument loRespuesta;
            try
            {

                SqlParameter loComando = new SqlParameter();
                oCmdEjecutar.Parameters.Clear();
                oCmdEjecutar.CommandType = System.Data.CommandType.StoredProcedure;
                oCmdEjecutar.CommandText = "M3_AUM3SaldosItemUb";

                loComando = oCmdEjecutar.Parameters.Add("@IDKATIOS", System.Data.SqlDbType.VarChar);
                loComando.Value = gsIdkatios;

                loComando = oCmdEjecutar.Parameters.Add("@UBICACION", System.Data.SqlDbType.VarChar);
                loComando.Value = oM3SaldosItemUb.Ubicacion;

                loComando = oCmdEjecutar.Parameters.Add("@ITEM", System.Data.SqlDbType.VarChar);
                // With the default null product this throws before the procedure is called.
                loComando.Value = oM3PrdGeneral.SKU;

                loComando = oCmdEjecutar.Parameters.Add("@LOTE", System.Data.SqlDbType.VarChar);
                loComando.Value = oM3PrdGeneral.LOTE;

                loComando = oCmdEjecutar.Parameters.Add("@CONCEPTO", System.Data.SqlDbType.VarChar);
                loComando.Value = oM3SaldosItemUb.Concepto;

                loComando = oCmdEjecutar.Parameters.Add("@VALOR", System.Data.SqlDbType.VarChar);
                loComando.Value = oM3SaldosItemUb.Valor;

                loRespuesta = loSQL.sql_SeleccionRegistrosXMLExplicit(oCmdEjecutar, ref lError, ref sError, false, false);
                if (lError != 0)
                {
                    loRespuesta = new XmlDocument();
                    loRespuesta.LoadXml("<RESPUESTA><ERROR>1000</ERROR><DESCRIPCION>Error M3_AUM3SaldosItemUb - SKU=" + oM3PrdGeneral.SKU + " - sError:" + sError + "</DESCRIPCION></RESPUESTA>");
                    Trace.we7Trace.GetInstance.escribir(1, "M3_AUM3SaldosItemUb", "Error en SKU=" + oM3PrdGeneral.SKU + " -- " + sError);
                }
                else
                {
                    loRespuesta = new XmlDocument();
                    loRespuesta.LoadXml("<RESPUESTA><ERROR>0</ERROR><DESCRIPCION>OK</DESCRIPCION></RESPUESTA>");
                }
            }
            catch (Exception ex)
            {
                lError = 9999;
                sError = "ERROR NO CONTROLADO M3_AUM3SaldosItemUb";
                loRespuesta = new XmlDocument();
                loRespuesta.LoadXml("<RESPUESTA><ERROR>9999</ERROR><DESCRIPCION>" + sError + "</DESCRIPCION></RESPUESTA>");
                Trace.we7Trace.GetInstance.escribir(1, "M3_AUM3SaldosItemUb", "CatchError en SKU=" + oM3PrdGeneral.SKU + " -- " + ex.Message);
            }
            return loRespuesta;
        }

        /// <summary>
        /// Upserts one product's general data in its own transaction, with no group. It passes null
        /// where addProducto passes the group.
        /// </summary>
        public XmlDocument M3_AUM3PRDGENERAL(Models.Maestro.M3PrdGeneral oM3PrdGeneral)
        {
            XmlDocument loRespuesta;
            try
            {
                WE8Persistencia.GSQL loSQL = new WE8Persistencia.GSQL(gsConexion);
                long lError = 0;
                string sError = "";
                SqlCommand oCmdEjecutar = loSQL.crearTransaccion(ref lError, ref sError);

                this.M3_AUM3PRDGENERAL(oM3PrdGeneral, oCmdEjecutar, loSQL, ref lError, ref sError, null);
                if (lError != 0)
                {
                    oCmdEjecutar.Transaction.Rollback();
                    loRespuesta = new XmlDocument();
                    loRespuesta.LoadXml("<RESPUESTA><ERROR>" + lError + "</ERROR><DESCRIPCION>" + sError + "</DESCRIPCION></RESPUESTA>");
                }
                else
                {
                    
                    // Commits only the general-data write. No price lists, codes, balances or
                    // packs are written by this entry point.
                    oCmdEjecutar.Transaction.Commit();

                    loRespuesta = new XmlDocument();
                    loRespuesta.LoadXml("<RESPUESTA><ERROR>0</ERROR><DESCRIPCION>Operacion realizada exitosamente</DESCRIPCION></RESPUESTA>");

                }

                loSQL.closeConnection();
            }
            catch
            {
                // Any exception gives a fixed 9999 response. The exception text is neither
                // returned nor traced here.
                loRespuesta = new XmlDocument();
                loRespuesta.LoadXml("<RESPUESTA><ERROR>9999</ERROR><DESCRIPCION>ERROR NO CONTROLADO M3_AUM3PRDGENERAL</DESCRIPCION></RESPUESTA>");

            }
            return loRespuesta;
        }


    }
}
