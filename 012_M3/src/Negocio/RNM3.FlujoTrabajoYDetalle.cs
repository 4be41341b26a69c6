/*
 * Saves the parts of an M3 process (receptions, payment forms, transaction records, dynamic fields
 * and the workflow location) and reads some of them back, through stored procedures run by GSQL on
 * one SqlCommand that the caller passes from call to call. Each saver clears the command's
 * parameters, names its procedure, binds the instance's gsIdkatios plus the process keys, and
 * reports the outcome both through the ref lError/sError pair and through a RESPUESTA XML
 * document. The reception, payment and transaction savers then pass each of their dynamic values
 * to M3_AUM3PDinamByActividad on the same command, and stop at the first nonzero lError. The
 * second half builds M3_ProcDetalle rows for one detail item: cargarInfoADetalle picks the
 * matching saldo rules, and inicializarProcDetalle fills each row in turn, with ValidarValor
 * reading a balance when a rule asks for one.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Xml;
using System.Web;
using WE8Persistencia;
using System.Data.SqlClient;
using System.Data;
using M3.Models.Procesamiento;
using M3.Models.Registro;
using System.Net.Http;
using System.Net;
using System.Security.Cryptography;
using System.Security.Cryptography.X509Certificates;
using System.Net.Http.Headers;
using System.Security;
using static System.Net.WebRequestMethods;
using ServGenerales.Negocio;
using ServGenerales.Models;
using ServGenerales.Models.BPM;
using Newtonsoft.Json;
using Trace;

namespace M3.Negocio
{
    public partial class RNM3
    {
        /// <summary>
        /// Saves one reception header and then its dynamic values, all on the caller's command. The
        /// returned XML carries ERROR 0 on success, the ref lError code on a database error, 10001
        /// for a null command and 10002 for any exception.
        /// </summary>
        public XmlDocument M3_AUM3PRecepcion(M3PRecepcion oM3PRecepcion, M3Procesos oM3Procesos, SqlCommand oCmdEjecutar, ref long lError, ref string sError, GSQL loSQL)
        {
            SqlParameter loSqlParam = new SqlParameter();
            XmlDocument loXMLRespuesta = new XmlDocument();
            // With no command, the connection held by loSQL is closed and 10001 is returned
            // without calling the database. lError and sError are left as they were, so a caller
            // that checks only lError will not see this case.
            if (oCmdEjecutar == null)
            {
                loSQL.closeConnection();
                loXMLRespuesta.LoadXml("<RESPUESTA><ERROR>10001</ERROR><DESCRIPCION>ERROR, COMANDO TRANSACCIONAL NULL ADDDETALLEITEMS</DESCRIPCION></RESPUESTA>");
                return loXMLRespuesta;
            }
            try
            {
                // The command has already been used by earlier calls, so it still holds their
                // parameters. Clearing them stops those values being sent to this procedure.
                oCmdEjecutar.Parameters.Clear();
                oCmdEjecutar.CommandType = System.Data.CommandType.StoredProcedure;
                oCmdEjecutar.CommandText = "M3_AUM3PRecepcion";

                loSqlParam = oCmdEjecutar.Parameters.Add("@IDKATIOS", System.Data.SqlDbType.VarChar);
                loSqlParam.Value = gsIdkatios;
                loSqlParam = oCmdEjecutar.Parameters.Add("@IdM3", System.Data.SqlDbType.VarChar);
                loSqlParam.Value = oM3Procesos.IdM3;
                loSqlParam = oCmdEjecutar.Parameters.Add("@IdRecepcion", System.Data.SqlDbType.Decimal);
                loSqlParam.Value = oM3PRecepcion.IdRecepcion;
                loSqlParam = oCmdEjecutar.Parameters.Add("@IdEnc", System.Data.SqlDbType.Decimal);
                loSqlParam.Value = oM3PRecepcion.IdEnc;
                loSqlParam = oCmdEjecutar.Parameters.Add("@TMIdProceso", System.Data.SqlDbType.VarChar);
                loSqlParam.Value = oM3Procesos.TMIdProceso;
                loSqlParam = oCmdEjecutar.Parameters.Add("@Cantidad", System.Data.SqlDbType.Decimal);
                loSqlParam.Value = oM3PRecepcion.Cantidad;
                loSqlParam = oCmdEjecutar.Parameters.Add("@Fecha", System.Data.SqlDbType.DateTime);
                loSqlParam.Value = oM3PRecepcion.Fecha;

                // The XML that the procedure returns is discarded. Only lError and sError carry
                // its outcome forward.
                loSQL.sql_SeleccionRegistrosXMLExplicit(oCmdEjecutar, ref lError, ref sError);

                // Each dynamic value is stored under this reception's IdRecepcion with the fixed
                // activity name "RECEPCION". M3_AUM3PDinamByActividad clears and rebinds the
                // shared command itself. A null M3PDinamByActividad list throws here, which leads
                // to the 10002 response.
                foreach (M3PDinamByActividad loDin in oM3PRecepcion.M3PDinamByActividad)
                {
                    M3_AUM3PDinamByActividad(loDin, oM3Procesos, oM3PRecepcion.IdRecepcion, "RECEPCION", oCmdEjecutar, ref lError, ref sError, loSQL);
                    if (lError != 0)
                        break;
                }

                // sError is pasted into the XML as raw text. If it contains markup characters such
                // as '<' or '&', LoadXml throws and the catch returns 10002 in its place.
                if (lError == 0)
                    loXMLRespuesta.LoadXml("<RESPUESTA><ERROR>0</ERROR><DESCRIPCION></DESCRIPCION></RESPUESTA>");
                else
                    loXMLRespuesta.LoadXml("<RESPUESTA><ERROR>" + lError + "</ERROR><DESCRIPCION>" + sError + ", ERROR ADDDETALLEITEMS</DESCRIPCION></RESPUESTA>");


                return loXMLRespuesta;
            }
            catch (Exception)
            {
                loXMLRespuesta.LoadXml("<RESPUESTA><ERROR>10002</ERROR><DESCRIPCION>ERROR NO CONTROLADO ADDDETALLEITEMS</DESCRIPCION></RESPUESTA>");
                return loXMLRespuesta;
            }
        }

        public XmlDocument M3_AUFormasDePago(M3PEncFP oM3PEncFP, M3Procesos oM3Procesos, SqlCommand oCmdEjecutar, ref long lError, ref string sError, GSQL loSQL)
        {
            SqlParameter loSqlParam = new SqlParameter();
            XmlDocument loXMLRespuesta = new XmlDocument();
            if (oCmdEjecutar == null)
            {
                loSQL.closeConnection();
                loXMLRespuesta.LoadXml("<RESPUESTA><ERROR>10001</ERROR><DESCRIPCION>ERROR, COMANDO TRANSACCIONAL NULL ADDDETALLEITEMS</DESCRIPCION></RESPUESTA>");
                return loXMLRespuesta;
            }
            try
            {
                oCmdEjecutar.Parameters.Clear();
                oCmdEjecutar.CommandType = System.Data.CommandType.StoredProcedure;
                oCmdEjecutar.CommandText = "M3_AUFPAGO";

                loSqlParam = oCmdEjecutar.Parameters.Add("@iIdKatios", System.Data.SqlDbType.VarChar);
                loSqlParam.Value = gsIdkatios;
                loSqlParam = oCmdEjecutar.Parameters.Add("@iIdM3", System.Data.SqlDbType.VarChar);
                loSqlParam.Value = oM3Procesos.IdM3;
                loSqlParam = oCmdEjecutar.Parameters.Add("@Estado", System.Data.SqlDbType.VarChar);
                loSqlParam.Value = oM3PEncFP.Estado;
                loSqlParam = oCmdEjecutar.Parameters.Add("@iIdTipoPago", System.Data.SqlDbType.Int);
                loSqlParam.Value = oM3PEncFP.IdTipoPago;
                loSqlParam = oCmdEjecutar.Parameters.Add("@iID", System.Data.SqlDbType.Decimal);
                loSqlParam.Value = oM3PEncFP.ID;
                loSqlParam = oCmdEjecutar.Parameters.Add("@iTMIdProceso", System.Data.SqlDbType.VarChar);
                loSqlParam.Value = oM3Procesos.TMIdProceso;
                loSqlParam = oCmdEjecutar.Parameters.Add("@iDescripcion", System.Data.SqlDbType.VarChar);
                loSqlParam.Value = oM3PEncFP.Descripcion;
                loSqlParam = oCmdEjecutar.Parameters.Add("@iValor", System.Data.SqlDbType.Decimal);
                loSqlParam.Value = oM3PEncFP.Valor;
                loSqlParam = oCmdEjecutar.Parameters.Add("@iValCambio", System.Data.SqlDbType.Decimal);
                loSqlParam.Value = oM3PEncFP.ValCambio;
                loSqlParam = oCmdEjecutar.Parameters.Add("@iValOtraClasi", System.Data.SqlDbType.Decimal);
                loSqlParam.Value = oM3PEncFP.ValOtraClasi;

                // Errors from this call reach the caller only through lError/sError. The XML
                // result is not kept.
                loSQL.sql_SeleccionRegistrosXMLExplicit(oCmdEjecutar, ref lError, ref sError);

                // A nonzero lError from any dynamic value ends the loop, and the values after it
                // are not saved.
                foreach (M3PDinamByActividad loDin in oM3PEncFP.M3PDinamByActividad)
                {
                    M3_AUM3PDinamByActividad(loDin, oM3Procesos, oM3PEncFP.ID, "PAGO", oCmdEjecutar, ref lError, ref sError, loSQL);
                    if (lError != 0)
                        break;
                }

                if (lError == 0)
                    loXMLRespuesta.LoadXml("<RESPUESTA><ERROR>0</ERROR><DESCRIPCION></DESCRIPCION></RESPUESTA>");
                else
                    loXMLRespuesta.LoadXml("<RESPUESTA><ERROR>" + lError + "</ERROR><DESCRIPCION>" + sError + ", ERROR ADDDETALLEITEMS</DESCRIPCION></RESPUESTA>");

                return loXMLRespuesta;
            }
            catch (Exception)
            {
                loXMLRespuesta.LoadXml("<RESPUESTA><ERROR>10002</ERROR><DESCRIPCION>ERROR NO CONTROLADO ADDDETALLEITEMS</DESCRIPCION></RESPUESTA>");
                return loXMLRespuesta;
            }
        }

        /// <summary>
        /// Saves one transaction record through M3_AURegistroTrx. Unlike the reception and payment
        /// savers, it tags its dynamic values with the activity name taken from the record itself
        /// (oM3RegistroTrx.Actividad), not with a fixed literal.
        /// </summary>
        public XmlDocument M3_AURegistroTrx(M3RegistroTrx oM3RegistroTrx, M3Procesos oM3Procesos, SqlCommand oCmdEjecutar, ref long lError, ref string sError, GSQL loSQL)
        {
            SqlParameter loSqlParam = new SqlParameter();
            XmlDocument loXMLRespuesta = new XmlDocument();
            if (oCmdEjecutar == null)
            {
                loSQL.closeConnection();
                loXMLRespuesta.LoadXml("<RESPUESTA><ERROR>10001</ERROR><DESCRIPCION>ERROR, COMANDO TRANSACCIONAL NULL ADDDETALLEITEMS</DESCRIPCION></RESPUESTA>");
                return loXMLRespuesta;
            }
            try
            {
                oCmdEjecutar.Parameters.Clear();
                oCmdEjecutar.CommandType = System.Data.CommandType.StoredProcedure;
                oCmdEjecutar.CommandText = "M3_AURegistroTrx";

                loSqlParam = oCmdEjecutar.Parameters.Add("@IDKATIOS", System.Data.SqlDbType.VarChar);
                loSqlParam.Value = gsIdkatios;
                loSqlParam = oCmdEjecutar.Parameters.Add("@IDM3", System.Data.SqlDbType.VarChar);
                loSqlParam.Value = oM3Procesos.IdM3;
                loSqlParam = oCmdEjecutar.Parameters.Add("@IDPROCESO", System.Data.SqlDbType.VarChar);
                loSqlParam.Value = oM3Procesos.TMIdProceso;
                loSqlParam = oCmdEjecutar.Parameters.Add("@ID", System.Data.SqlDbType.Decimal);
                loSqlParam.Value = oM3RegistroTrx.ID;
                loSqlParam = oCmdEjecutar.Parameters.Add("@Actividad", System.Data.SqlDbType.VarChar);
                loSqlParam.Value = oM3RegistroTrx.Actividad;

                loSQL.sql_SeleccionRegistrosXMLExplicit(oCmdEjecutar, ref lError, ref sError);

                foreach (M3PDinamByActividad loDin in oM3RegistroTrx.M3PDinamByActividad)
                {
                    // The record's ID and its own Actividad become the @IDActividad and @Actividad
                    // keys of every dynamic value stored here.
                    M3_AUM3PDinamByActividad(loDin, oM3Procesos, oM3RegistroTrx.ID, oM3RegistroTrx.Actividad, oCmdEjecutar, ref lError, ref sError, loSQL);
                    if (lError != 0)
                        break;
                }

                if (lError == 0)
                    loXMLRespuesta.LoadXml("<RESPUESTA><ERROR>0</ERROR><DESCRIPCION></DESCRIPCION></RESPUESTA>");
                else
                    loXMLRespuesta.LoadXml("<RESPUESTA><ERROR>" + lError + "</ERROR><DESCRIPCION>" + sError + ", ERROR ADDDETALLEITEMS</DESCRIPCION></RESPUESTA>");

                return loXMLRespuesta;
            }
            catch (Exception)
            {
                loXMLRespuesta.LoadXml("<RESPUESTA><ERROR>10002</ERROR><DESCRIPCION>ERROR NO CONTROLADO ADDDETALLEITEMS</DESCRIPCION></RESPUESTA>");
                return loXMLRespuesta;
            }
        }

        /// <summary>
        /// Stores one dynamic field value against an activity, identified by isIdActividad and
        /// sActividad. The three savers above ignore the XML this returns and read only lError, so
        /// the ref pair is the contract that matters to them.
        /// </summary>
        public XmlDocument M3_AUM3PDinamByActividad(M3PDinamByActividad oM3PDinamByActividad, M3Procesos oM3Procesos, double isIdActividad, string sActividad, SqlCommand oCmdEjecutar, ref long lError, ref string sError, GSQL loSQL)
        {
            SqlParameter loSqlParam = new SqlParameter();
            XmlDocument loXMLRespuesta = new XmlDocument();
            if (oCmdEjecutar == null)
            {
                loSQL.closeConnection();
                loXMLRespuesta.LoadXml("<RESPUESTA><ERROR>10001</ERROR><DESCRIPCION>ERROR, COMANDO TRANSACCIONAL NULL ADDDETALLEITEMS</DESCRIPCION></RESPUESTA>");
                return loXMLRespuesta;
            }
            try
            {
                oCmdEjecutar.Parameters.Clear();
                oCmdEjecutar.CommandType = System.Data.CommandType.StoredProcedure;
                oCmdEjecutar.CommandText = "M3_AUM3PDinamByActividad";

                loSqlParam = oCmdEjecutar.Parameters.Add("@IdKatios", System.Data.SqlDbType.VarChar);
                loSqlParam.Value = gsIdkatios;
                loSqlParam = oCmdEjecutar.Parameters.Add("@IdDinamica", System.Data.SqlDbType.VarChar);
                loSqlParam.Value = oM3PDinamByActividad.IdDinamica;
                loSqlParam = oCmdEjecutar.Parameters.Add("@IdM3", System.Data.SqlDbType.VarChar);
                loSqlParam.Value = oM3Procesos.IdM3;
                // isIdActividad is a double that is bound to a Decimal parameter. An IdRecepcion
                // of 42, for example, is sent as 42.
                loSqlParam = oCmdEjecutar.Parameters.Add("@IDActividad", System.Data.SqlDbType.Decimal);
                loSqlParam.Value = isIdActividad;
                loSqlParam = oCmdEjecutar.Parameters.Add("@TMIdProceso", System.Data.SqlDbType.VarChar);
                loSqlParam.Value = oM3Procesos.TMIdProceso;
                loSqlParam = oCmdEjecutar.Parameters.Add("@Actividad", System.Data.SqlDbType.VarChar);
                loSqlParam.Value = sActividad;

                loSqlParam = oCmdEjecutar.Parameters.Add("@Valor", System.Data.SqlDbType.VarChar);
                // A null Valor is sent as an empty string rather than DBNull. Nombre gets no such
                // treatment and is sent exactly as it is.
                if (oM3PDinamByActividad.Valor != null)
                    loSqlParam.Value = oM3PDinamByActividad.Valor;
                else
                    loSqlParam.Value = "";

                loSqlParam = oCmdEjecutar.Parameters.Add("@Nombre", System.Data.SqlDbType.VarChar);
                loSqlParam.Value = oM3PDinamByActividad.Nombre;

                loSQL.sql_SeleccionRegistrosXMLExplicit(oCmdEjecutar, ref lError, ref sError);
                if (lError == 0)
                    loXMLRespuesta.LoadXml("<RESPUESTA><ERROR>0</ERROR><DESCRIPCION></DESCRIPCION></RESPUESTA>");
                else
                    loXMLRespuesta.LoadXml("<RESPUESTA><ERROR>" + lError + "</ERROR><DESCRIPCION>" + sError + ", ERROR ADDDETALLEITEMS</DESCRIPCION></RESPUESTA>");

                return loXMLRespuesta;
            }
            catch (Exception)
            {
                loXMLRespuesta.LoadXml("<RESPUESTA><ERROR>10002</ERROR><DESCRIPCION>ERROR NO CONTROLADO ADDDETALLEITEMS</DESCRIPCION></RESPUESTA>");
                return loXMLRespuesta;
            }
        }

        /// <summary>
        /// Saves the current and previous location and hub of the process workflow for a given
        /// diario. When M3FTrabajo is null, the method returns success without touching the
        /// database or lError. Unlike the savers above, it does not check for a null command, so a
        /// null command ends up in the 9999 catch.
        /// </summary>
        public XmlDocument M3AUFlujoTrabajo(M3Procesos oM3Procesos, SqlCommand oCmdEjecutar, ref long lError, ref string sError, string sIDDiario, GSQL loSQL)
        {
            XmlDocument loXMLRespuesta = new XmlDocument();
            try
            {
                if(oM3Procesos.M3FTrabajo != null)
                {
                    SqlParameter loSqlParam = new SqlParameter();
                    // The parameter values are traced before the call, so a failed execution can
                    // be matched with the exact values it received.
                    we7Trace.GetInstance.escribir(eTypeTrace.Debug, "M3AUFlujoTrabajo", "ejecutar stored parametros: " + gsIdkatios + "-" + oM3Procesos.IdM3 + "-" + oM3Procesos.TMIdProceso + "-" + oM3Procesos.M3FTrabajo.IdUbic + "-" + oM3Procesos.M3FTrabajo.IdHub + "-" + oM3Procesos.M3FTrabajo.IdUbicPre + "-" + oM3Procesos.M3FTrabajo.IdHubPre + "-" + sIDDiario);
                    oCmdEjecutar.Parameters.Clear();
                    oCmdEjecutar.CommandType = System.Data.CommandType.StoredProcedure;
                    oCmdEjecutar.CommandText = "M3AUFlujoTrabajo";
                    loSqlParam = oCmdEjecutar.Parameters.Add("@IDKATIOS", System.Data.SqlDbType.VarChar);
                    loSqlParam.Value = gsIdkatios;
                    loSqlParam = oCmdEjecutar.Parameters.Add("@IDM3", System.Data.SqlDbType.VarChar);
                    loSqlParam.Value = oM3Procesos.IdM3;
                    loSqlParam = oCmdEjecutar.Parameters.Add("@IDPROCESO", System.Data.SqlDbType.VarChar);
                    loSqlParam.Value = oM3Procesos.TMIdProceso;
                    loSqlParam = oCmdEjecutar.Parameters.Add("@IDUBICACION", System.Data.SqlDbType.Decimal);
                    loSqlParam.Value = oM3Procesos.M3FTrabajo.IdUbic;
                    loSqlParam = oCmdEjecutar.Parameters.Add("@IDHUB", System.Data.SqlDbType.Decimal);
                    loSqlParam.Value = oM3Procesos.M3FTrabajo.IdHub;
                    loSqlParam = oCmdEjecutar.Parameters.Add("@IDUBICACIONPRE", System.Data.SqlDbType.Decimal);
                    loSqlParam.Value = oM3Procesos.M3FTrabajo.IdUbicPre;
                    loSqlParam = oCmdEjecutar.Parameters.Add("@IDHUBPRE", System.Data.SqlDbType.Decimal);
                    loSqlParam.Value = oM3Procesos.M3FTrabajo.IdHubPre;
                    // sIDDiario is a string bound to a Decimal parameter, so it must hold a number
                    // that the parameter can convert when the command executes.
                    loSqlParam = oCmdEjecutar.Parameters.Add("@IDDIARIO", System.Data.SqlDbType.Decimal);
                    loSqlParam.Value = sIDDiario;


                    loSQL.sql_SeleccionRegistrosXMLExplicit(oCmdEjecutar, ref lError, ref sError);
                    if (lError == 0)
                        loXMLRespuesta.LoadXml("<RESPUESTA><ERROR>0</ERROR><DESCRIPCION></DESCRIPCION></RESPUESTA>");
                    else
                        loXMLRespuesta.LoadXml("<RESPUESTA><ERROR>" + lError + "</ERROR><DESCRIPCION>" + sError + ", ERROR M3AUFlujoTrabajo</DESCRIPCION></RESPUESTA>");
                }
                else
                {
                    loXMLRespuesta.LoadXml("<RESPUESTA><ERROR>0</ERROR><DESCRIPCION></DESCRIPCION></RESPUESTA>");
                }
            }
            catch (Exception ex)
            {
                // The null-conditional keeps the trace line from throwing again when the exception
                // came from a null oM3Procesos.
                we7Trace.GetInstance.escribir(eTypeTrace.Debug, "M3AUFlujoTrabajo", "Catch " + gsIdkatios + "-" + oM3Procesos?.IdM3 + ": " + ex.Message);
                loXMLRespuesta = new XmlDocument();
                // ex.Message is placed raw inside the XML. A message containing markup characters
                // would make this LoadXml throw out of the method.
                loXMLRespuesta.LoadXml("<RESPUESTA><ERROR>9999</ERROR><DESCRIPCION>ERROR NO CONTROLADO M3AUFlujoTrabajo: " + ex.Message + "</DESCRIPCION></RESPUESTA>");
            }

            return loXMLRespuesta;
        }

        /// <summary>
        /// Returns the location to use for inventory. It starts from the workflow's current IdUbic
        /// and replaces it with the UBICACION attribute that M3_CUbicXInventario returns. For
        /// example, with IdUbic 15, a reply of UBICACION="22" gives 22, while a database error
        /// gives 15 back.
        /// </summary>
        public double M3_CUbicXInventario(M3Procesos oM3Procesos, SqlCommand oCmdEjecutar, ref long lError, ref string sError, GSQL loSQL)
        {
            XmlDocument loXMLRespuesta = new XmlDocument();
            // This read sits outside the try, so a null M3FTrabajo or oM3Procesos throws to the
            // caller instead of falling back to the default.
            double ldUbic = oM3Procesos.M3FTrabajo.IdUbic;
            try
            {
                SqlParameter loSqlParam = new SqlParameter();

                oCmdEjecutar.Parameters.Clear();
                oCmdEjecutar.CommandType = System.Data.CommandType.StoredProcedure;
                oCmdEjecutar.CommandText = "M3_CUbicXInventario";
                loSqlParam = oCmdEjecutar.Parameters.Add("@IDKATIOS", System.Data.SqlDbType.VarChar);
                loSqlParam.Value = gsIdkatios;
                loSqlParam = oCmdEjecutar.Parameters.Add("@IDUBICACION", System.Data.SqlDbType.Decimal);
                loSqlParam.Value = ldUbic;

                // Unlike the other calls here, this one uses the V2 reader, whose result is
                // expected to carry UBICACION as an attribute of the RESPUESTA root.
                loXMLRespuesta = loSQL.sql_SeleccionRegistrosXMLExplicitV2(oCmdEjecutar, ref lError, ref sError);
                if (lError != 0)
                {
                    we7Trace.GetInstance.escribir(eTypeTrace.Debug, "M3_CUbicXInventario", @"Salió, sError: " + sError);
                    return ldUbic;
                }

                // A missing node or attribute, or text that Double.Parse cannot read under the
                // current culture, throws before the assignment. ldUbic therefore keeps the IdUbic
                // default, and the catch only traces the failure.
                ldUbic = Double.Parse(loXMLRespuesta.SelectSingleNode("RESPUESTA").Attributes["UBICACION"].Value);
                we7Trace.GetInstance.escribir(eTypeTrace.Debug, "M3_CUbicXInventario", @"Salió, OK");
            }
            catch (Exception ex)
            {
                we7Trace.GetInstance.escribir(eTypeTrace.Debug, "M3_CUbicXInventario", @"Salió, Excepcion: " + ex.Message);
            }

            return ldUbic;
        }

        /// <summary>
        /// Reads the workflow detail for one diario and returns the reader's XML unchanged on
        /// success. On a database error the same document is overwritten with the error response.
        /// Any exception produces 9999.
        /// </summary>
        public XmlDocument M3_GETFTRABAJODETALLEByIDDiario(M3Procesos oM3Procesos, string sIDDIario, SqlCommand oCmdEjecutar, ref long lError, ref string sError, GSQL loSQL)
        {
            XmlDocument loXMLRespuesta = new XmlDocument();
            try
            {
                SqlParameter loSqlParam = new SqlParameter();
                oCmdEjecutar.Parameters.Clear();
                oCmdEjecutar.CommandType = System.Data.CommandType.StoredProcedure;
                oCmdEjecutar.CommandText = "M3_GETFTRABAJODETALLE";
                loSqlParam = oCmdEjecutar.Parameters.Add("@IDKATIOS", System.Data.SqlDbType.VarChar);
                loSqlParam.Value = gsIdkatios;
                loSqlParam = oCmdEjecutar.Parameters.Add("@IDM3", System.Data.SqlDbType.VarChar);
                loSqlParam.Value = oM3Procesos.IdM3;
                loSqlParam = oCmdEjecutar.Parameters.Add("@IDPROCESO", System.Data.SqlDbType.VarChar);
                loSqlParam.Value = oM3Procesos.TMIdProceso;
                loSqlParam = oCmdEjecutar.Parameters.Add("@IDDIARIO", System.Data.SqlDbType.Decimal);
                loSqlParam.Value = sIDDIario;
                loXMLRespuesta = loSQL.sql_SeleccionRegistrosXMLExplicit(oCmdEjecutar, ref lError, ref sError);
                // LoadXml replaces the whole content of the document the reader returned. If the
                // reader returned null, this call throws and the 9999 response is built in the
                // catch.
                if (lError != 0)
                    loXMLRespuesta.LoadXml("<RESPUESTA><ERROR>" + lError + "</ERROR><DESCRIPCION>" + sError + ", ERROR ADDDETALLEITEMS</DESCRIPCION></RESPUESTA>");

            }
            catch (Exception)
            {
                loXMLRespuesta = new XmlDocument();
                loXMLRespuesta.LoadXml("<RESPUESTA><ERROR>9999</ERROR><DESCRIPCION>ERROR NO CONTROLADO GetProcesoM3ByIdM3</DESCRIPCION></RESPUESTA>");
            }
            return loXMLRespuesta;
        }

        public XmlDocument cargarInfoADetalle(M3PDetalleItems ioM3PDetalleItems, M3PEncItems paramEncItems, M3Procesos oM3ProcesosAnt, List<M3TrxSaldos> olM3TrxSaldos, ref List<M3_ProcDetalle> iloM3ProcDetalle, ref double dIdDetalle, string sPrefijo, bool bTodosConceptos, M3Procesos oM3Procesos, bool aplModificacionInventario = true)
        {
            try
            {

                // A null rule list adds nothing, even when bTodosConceptos is true.
                if (olM3TrxSaldos != null)
                {
                    // The matches are cloned because ValidarValor later sets Accion to "ACT" on
                    // the rule it is given. Working on copies leaves the caller's olM3TrxSaldos
                    // unchanged for later items.
                    List<M3TrxSaldos> llM3TrxSaldos = olM3TrxSaldos
                        .FindAll(x => x.Valor == "@" + ioM3PDetalleItems.NombreConcepto)
                        .Select(y => (M3TrxSaldos)y.Clone())
                        .ToList();

                    if (llM3TrxSaldos.Count > 0)
                    {
                        foreach (M3TrxSaldos loM3TrxSaldos in llM3TrxSaldos)
                        {
                            // Only the "VEN" prefix turns matching rules into rows. With any other
                            // prefix, matching rules add nothing, and the bTodosConceptos branch
                            // is skipped as well because matches exist.
                            if (loM3TrxSaldos != null && sPrefijo == "VEN")
                            {
                                M3_ProcDetalle loM3ProcDetalle = new M3_ProcDetalle();
                                // bBySaldos is true here, so inicializarProcDetalle always uses
                                // AsociarValoresBySigno for rule-based rows. The name it sets is
                                // then replaced by the switch below.
                                inicializarProcDetalle(ref loM3ProcDetalle, paramEncItems, oM3ProcesosAnt, ref dIdDetalle, loM3TrxSaldos, ioM3PDetalleItems, sPrefijo, true, oM3Procesos);

                                // A null Tabla throws at ToUpper and ends in the 10002 response.
                                switch (loM3TrxSaldos.Tabla.ToUpper().Trim())
                                {
                                    case "M3SALDOSITEMUB":
                                        // When aplModificacionInventario is false, the row is
                                        // still added, but it keeps the "VEN_" name set by
                                        // inicializarProcDetalle and has no TMAccion or
                                        // IdTrxSaldos.
                                        if (aplModificacionInventario)
                                        {
                                            // The rule's concept may be an "@name" reference, so
                                            // it is first resolved through the process's dynamic
                                            // values.
                                            loM3ProcDetalle.NombreConcepto = "M3SIU_" + getValorConceptoFromM3TrsSaldos(loM3TrxSaldos, oM3Procesos);
                                            loM3ProcDetalle.TMAccion = loM3TrxSaldos.TMAccion;
                                            loM3ProcDetalle.IdTrxSaldos = loM3TrxSaldos.Id;
                                        }

                                        break;
                                    case "M3SALDOSXCUENTA":
                                        // Account-balance rules use the concept text as it is,
                                        // without resolving "@" references.
                                        loM3ProcDetalle.NombreConcepto = "M3SXC_" + loM3TrxSaldos.Concepto;
                                        loM3ProcDetalle.TMAccion = loM3TrxSaldos.TMAccion;
                                        loM3ProcDetalle.IdTrxSaldos = loM3TrxSaldos.Id;
                                        break;
                                    // Detail rules only rename the row. TMAccion and IdTrxSaldos
                                    // stay unset.
                                    case "M3_DETALLE":
                                        loM3ProcDetalle.NombreConcepto = "DET_" + loM3TrxSaldos.Concepto;
                                        break;
                                    default:
                                        loM3ProcDetalle.NombreConcepto = loM3TrxSaldos.Concepto;
                                        break;
                                }

                                iloM3ProcDetalle.Add(loM3ProcDetalle);
                            }
                        }
                    }
                    else if (bTodosConceptos)
                    {
                        M3_ProcDetalle loM3ProcDetalle = new M3_ProcDetalle();
                        inicializarProcDetalle(ref loM3ProcDetalle, paramEncItems, oM3ProcesosAnt, ref dIdDetalle, null, ioM3PDetalleItems, sPrefijo, false, oM3Procesos);
                        iloM3ProcDetalle.Add(loM3ProcDetalle);
                    }

                    var loXmlDoc = new XmlDocument();
                    loXmlDoc.LoadXml("<RESPUESTA><ERROR>0</ERROR><DESCRIPCION>OK</DESCRIPCION></RESPUESTA>");
                    return loXmlDoc;
                }
                else
                {
                    var loXmlDoc = new XmlDocument();
                    loXmlDoc.LoadXml("<RESPUESTA><ERROR>0</ERROR><DESCRIPCION>OK</DESCRIPCION></RESPUESTA>");
                    return loXmlDoc;
                }
            }
            catch (Exception)
            {
                var loXmlDoc = new XmlDocument();
                loXmlDoc.LoadXml("<RESPUESTA><ERROR>10002</ERROR><DESCRIPCION>ERROR NO CONTROLADO cargarInfoADetalle</DESCRIPCION></RESPUESTA>");
                return loXmlDoc;
            }
        }

        public string getValorConceptoFromM3TrsSaldos(M3TrxSaldos oM3TrxSaldos, M3Procesos oM3Procesos)
        {
            string sConcepto = oM3TrxSaldos.Concepto;

            try
            {
                if (sConcepto.StartsWith("@"))
                {
                    // Replace removes every '@' in the text, not only the leading one, before
                    // comparing with Nombre.
                    M3PDinamicas loM3Pdinamica = oM3Procesos.lM3PDinamicas.Find(x => x.Nombre == sConcepto.Replace("@", ""));
                    if (loM3Pdinamica != null)
                    {
                        sConcepto = loM3Pdinamica.Valor;
                    }
                }

            }
            catch (Exception ex)
            {
                // Failures such as a null Concept or a null lM3PDinamicas list are traced, and the
                // raw Concept is returned, which may be null.
                we7Trace.GetInstance.escribir(eTypeTrace.Debug, "getValorConceptoFromM3TrsSaldos", oM3TrxSaldos.Concepto + ": Exception- " + ex.Message);
                sConcepto = oM3TrxSaldos.Concepto;
            }

            return sConcepto;
        }

        /// <summary>
        /// Fills one detail row in a fixed order. It first takes the previous-process value
        /// (GetValorAnterior also returns sValorAnt through its ref argument), then lets
        /// ValidarValor replace the item's value from a balance, then picks the association method.
        /// Last it sets name, id and memo. With dIdDetalle 5, the row gets IdDetalle 5 and the
        /// caller's counter becomes 6.
        /// </summary>
        public void inicializarProcDetalle(ref M3_ProcDetalle ioM3ProcDetalle, M3PEncItems paramEncItems, M3Procesos oM3ProcesosAnt, ref double dIdDetalle, M3TrxSaldos oM3TrxSaldos, M3PDetalleItems ioM3PDetalleItems, string sPrefijo, bool bBySaldos, M3Procesos oM3Procesos)
        {
            string sValorAnt = "";
            string sAplicaXmlDBCR = AplicaXMLDBCR(gxM3DBCR, sPrefijo);
            ioM3ProcDetalle.Valor = GetValorAnterior(oM3ProcesosAnt, paramEncItems, ioM3PDetalleItems, ref sValorAnt);

            // This runs before either association method receives the item, so a balance read here
            // is already in ioM3PDetalleItems when they are called.
            ValidarValor(oM3Procesos, paramEncItems, oM3TrxSaldos, ref ioM3PDetalleItems);
            // The XML debit/credit path is used only when AplicaXMLDBCR gives something other than
            // "N/A" for this prefix and the row is not built from a saldo rule. Every other case
            // goes through AsociarValoresBySigno.
            if (sAplicaXmlDBCR != "N/A" && !bBySaldos)
                AsociarValoresByXMLDBCR(ref ioM3ProcDetalle, sValorAnt, ioM3PDetalleItems, gxM3DBCR, sAplicaXmlDBCR);
            else
                AsociarValoresBySigno(oM3TrxSaldos, ref ioM3ProcDetalle, ioM3PDetalleItems, oM3Procesos, paramEncItems);

            // The name is always prefix plus concept, for example "VEN_CANT". cargarInfoADetalle
            // may overwrite it afterwards for rule-based rows.
            ioM3ProcDetalle.NombreConcepto = sPrefijo + "_" + ioM3PDetalleItems.NombreConcepto;
            ioM3ProcDetalle.IdDetalle = dIdDetalle;
            ioM3ProcDetalle.Memo = "";
            dIdDetalle = dIdDetalle + 1;
        }

        /// <summary>
        /// Acts only when a rule is given and its Accion is "GETSALUB". In that case the detail
        /// item's Valor is set to the item-location balance of the rule's concept, and the rule is
        /// marked "ACT". Any other Accion leaves both the item and the rule unchanged.
        /// </summary>
        public void ValidarValor(M3Procesos oM3Procesos, M3PEncItems paramEncItems, M3TrxSaldos oM3TrxSaldos, ref M3PDetalleItems ioM3PDetalleItems)
        {
            if (oM3TrxSaldos != null)
            {
                int lIQtyConcepto = paramEncItems.getCantidad(paramEncItems);
                switch (oM3TrxSaldos.Accion)
                {
                    case "GETSALUB":
                        string lsUbicacion = "-1";
                        // The previous location is used unless it is -1, in which case the current
                        // one is used. With IdUbicPre -1 and IdUbic 8, the balance is read for
                        // "8".
                        if (oM3Procesos.M3FTrabajo.IdUbicPre.ToString() != "-1")
                            lsUbicacion = oM3Procesos.M3FTrabajo.IdUbicPre.ToString();
                        else
                            lsUbicacion = oM3Procesos.M3FTrabajo.IdUbic.ToString();

                        // A zero quantity on the header sets the value to "0" and skips the
                        // balance query.
                        if (lIQtyConcepto == 0)
                            ioM3PDetalleItems.Valor = "0";
                        else
                            ioM3PDetalleItems.Valor = GetConceptoM3SaldosItemUb(lsUbicacion, paramEncItems.IdProducto, paramEncItems.Lote, oM3TrxSaldos.Concepto);

                        // Setting "ACT" changes the rule passed in. In cargarInfoADetalle that
                        // rule is a clone, so the original list keeps "GETSALUB".
                        oM3TrxSaldos.Accion = "ACT";

                        break;
                }
            }
        }

        /// <summary>
        /// Sets Accion, Debito and Credito from the sign of the row's Valor, and keeps its absolute
        /// value. "-12.5" becomes Accion "-", Credito "12.5", Debito "0" and Valor "12.5". Zero
        /// takes the "-" branch, with Credito "0". Double.Parse reads the text under the current
        /// culture.
        /// </summary>
        public void AsociarValoresByValor(ref M3_ProcDetalle ioM3ProcDetalle, string sValorAnt)
        {
            if (isNumeric(ioM3ProcDetalle.Valor))
            {
                if (Double.Parse(ioM3ProcDetalle.Valor) > 0)
                {
                    ioM3ProcDetalle.Accion = "+";
                    ioM3ProcDetalle.Debito = Math.Abs(Double.Parse(ioM3ProcDetalle.Valor)).ToString();
                    ioM3ProcDetalle.Credito = "0";
                    ioM3ProcDetalle.Valor = Math.Abs(Double.Parse(ioM3ProcDetalle.Valor)).ToString();
                }
                else
                {
                    ioM3ProcDetalle.Accion = "-";
                    ioM3ProcDetalle.Credito = Math.Abs(Double.Parse(ioM3ProcDetalle.Valor)).ToString();
                    ioM3ProcDetalle.Debito = "0";
                    ioM3ProcDetalle.Valor = Math.Abs(Double.Parse(ioM3ProcDetalle.Valor)).ToString();
                }
            }
            else
            {
                // A non-numeric value is kept as text: Accion "ACT", Debito holding the new value
                // and Credito holding the previous value sValorAnt.
                ioM3ProcDetalle.Accion = "ACT";
                ioM3ProcDetalle.Debito = ioM3ProcDetalle.Valor;
                ioM3ProcDetalle.Credito = sValorAnt;
            }
        }
    }
}
