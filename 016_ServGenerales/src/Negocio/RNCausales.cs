/*
 * Fetches, lists and saves "causales" through SQL Server stored procedures, scoped by the company
 * identifier passed to the constructor. The constructor resolves the connection string once. Every
 * method then builds its own GSQL helper and command from that string and closes the connection
 * before returning. The read methods return either the procedure's XML, or a JSON object built
 * from JSON text the procedure returns. Failures do not escape these methods: they come back as a
 * RESPUESTA/ERROR/DESCRIPCION XML document, or as an "Error" property in the JSON object.
 */
using System;
using PrisaDex;
using RenveRex;
using WE8Persistencia;
using GSQL = WE8Persistencia.GSQL;
using System.Xml;
using System.Data.SqlClient;
using Newtonsoft.Json.Linq;
using System.Collections.Generic;
using System.Data;
using System.Diagnostics;
using ServGenerales.Models;

namespace ServGenerales.Negocio
{
    /// <summary>
    /// Descripción breve de RN_Causales
    /// </summary>
    public class RNCausales
    {
        private string gsIdKatios;
        private conectBD goConectBD;
        /// <summary>
        /// Resolved once in the constructor; every method opens and closes its own GSQL connection
        /// with it, so no connection is held between calls.
        /// </summary>
        private string gsConexion;

        public RNCausales(string isIdKatios)
        {
            gsIdKatios = isIdKatios;
            goConectBD = new conectBD(gsIdKatios);
            gsConexion = goConectBD.getEmpresaBDat();
        }

        #region Funciones
        /// <summary>
        /// Runs SP_GETCAUSALESCHECK for one ctivo and returns its XML as is. On a nonzero return
        /// code or any exception, it returns a RESPUESTA document carrying the error code and
        /// message.
        /// </summary>
        public XmlDocument getCausalesCheck(string sCtivo)
        {
            XmlDocument oRta;
            long lngCodigoRet = 0;
            string lsMensajeRta = "";
            GSQL goGSQL = new GSQL(gsConexion);
            SqlCommand goCmd = goGSQL.crearComando(ref lngCodigoRet, ref lsMensajeRta);
            try
            {
                SqlParameter parAux = new SqlParameter();
                goCmd.Parameters.Clear();
                goCmd.CommandType = CommandType.StoredProcedure;
                goCmd.CommandText = "SP_GETCAUSALESCHECK";
                parAux = goCmd.Parameters.Add("@IDKATIOS", SqlDbType.VarChar);
                parAux.Value = gsIdKatios;
                parAux = goCmd.Parameters.Add("@CTIVO", SqlDbType.VarChar);
                parAux.Value = sCtivo;
                oRta = goGSQL.sql_SeleccionRegistrosXMLExplicit(goCmd, ref lngCodigoRet, ref lsMensajeRta);
                // Throwing here sends a database failure through the same catch as a .NET
                // exception, so callers see a single error format.
                if (lngCodigoRet != 0) { throw new Exception(lsMensajeRta); }
            }
            catch (Exception e)
            {
                // An exception raised before GSQL set a code (for example a null command) leaves
                // the code at 0, so 9999 is reported instead; a nonzero database code is kept.
                lngCodigoRet = (lngCodigoRet == 0) ? 9999 : lngCodigoRet;
                oRta = new XmlDocument();
                oRta.LoadXml("<RESPUESTA><ERROR>" + lngCodigoRet + "</ERROR><DESCRIPCION>" + e.Message + "</DESCRIPCION></RESPUESTA>");
            }

            goGSQL.closeConnection();

            return oRta;
        }

        /// <summary>
        /// Returns {"causales": [...]} for a ctivo and period. The procedure's first column holds
        /// JSON text, in which each causal's DetalleCausales and Acciones are themselves JSON
        /// strings that are parsed here into real arrays.
        /// </summary>
        public JObject getCausalesCtivo(string sCtivo, string sPerCausales)
        {
            JObject oRta = new JObject();
            long lngCodigoRet = 0;
            string lsMensajeRta = "";
            string json = "";
            GSQL goGSQL = new GSQL(gsConexion);
            SqlDataReader loReader;
            SqlCommand goCmd = goGSQL.crearComando(ref lngCodigoRet, ref lsMensajeRta);
            SqlParameter parAux = new SqlParameter();

            try
            {
                goCmd.Parameters.Clear();
                goCmd.CommandType = CommandType.StoredProcedure;
                goCmd.CommandText = "SP_GetCausalesXCtivo";
                parAux = goCmd.Parameters.Add("@IdKatios", SqlDbType.VarChar);
                parAux.Value = gsIdKatios;
                parAux = goCmd.Parameters.Add("@Ctivo", SqlDbType.VarChar);
                parAux.Value = sCtivo;
                parAux = goCmd.Parameters.Add("@PerCausales", SqlDbType.VarChar);
                parAux.Value = sPerCausales;

                goGSQL.sql_EjecutaSPQuery(goCmd, ref lngCodigoRet, ref lsMensajeRta);

                // The JSON is read from the reader opened here. The return code checked below
                // comes from the sql_EjecutaSPQuery call above.
                loReader = goCmd.ExecuteReader();

                if (lngCodigoRet != 0) { throw new Exception(lsMensajeRta); }
                // With no rows, "[]" is parsed instead, so "causales" is always an array on
                // success.
                if (!loReader.HasRows)
                    json = "[]";
                else
                {
                    // Column 0 of every row is appended in order before parsing, so a JSON text
                    // split across rows, e.g. "[{...}," then "{...}]", is parsed as one array.
                    while (loReader.Read())
                    {
                        json += loReader.GetString(0);
                    }
                }

                oRta.Add("causales", JArray.Parse(json));

                //Agregar Detalles
                foreach (var causal in oRta["causales"])
                {

                    // A missing or JSON-null DetalleCausales becomes an empty array; otherwise its
                    // string value is parsed, so it must hold a JSON array.
                    if (causal["DetalleCausales"] == null || causal["DetalleCausales"].Type == JTokenType.Null)
                        causal["DetalleCausales"] = new JArray();
                    else
                        causal["DetalleCausales"] = JArray.Parse(causal["DetalleCausales"].ToString());

                    // Acciones is expected as a JSON object string wrapping an "Acciones"
                    // property; only that inner value is kept, so {"Acciones":[...]} yields the
                    // bare array.
                    if (causal["Acciones"] == null || causal["Acciones"].Type == JTokenType.Null)
                        causal["Acciones"] = new JArray();
                    else
                        causal["Acciones"] = (JObject.Parse(causal["Acciones"].ToString()))["Acciones"];

                }

            }
            catch (Exception e)
            {
                // The line number comes from the first stack frame of the exception and is only
                // available when debug symbols are present. The message goes both to the trace and
                // to an "Error" property, alongside any "causales" already added.
                var st = new StackTrace(e, true);
                var frame = st.GetFrame(0);
                Trace.we7Trace.GetInstance.escribir(Trace.Level.Exception, "getCausalesCtivo. ", "Linea: " + frame.GetFileLineNumber() + "Funcion: " + frame.GetMethod() + e.Message);
                oRta.Add(new JProperty("Error", "Linea: " + frame.GetFileLineNumber() + "Funcion: " + frame.GetMethod() + ". " + e.Message));
                
            }

            goGSQL.closeConnection();
            return oRta;
        }//getCausalesCtivo

        public XmlDocument getCausalesLista(string sPerCausales)
        {
            XmlDocument oRta;
            long lngCodigoRet = 0;
            string lsMensajeRta = "";
            GSQL goGSQL = new GSQL(gsConexion);
            SqlCommand goCmd = goGSQL.crearComando(ref lngCodigoRet, ref lsMensajeRta);
            try
            {
                SqlParameter parAux = new SqlParameter();
                goCmd.Parameters.Clear();
                goCmd.CommandType = CommandType.StoredProcedure;
                goCmd.CommandText = "SP_GetCausales";
                parAux = goCmd.Parameters.Add("@IdKatios", SqlDbType.VarChar);
                parAux.Value = gsIdKatios;
                parAux = goCmd.Parameters.Add("@Producto", SqlDbType.VarChar);
                parAux.Value = "";
                parAux = goCmd.Parameters.Add("@PerCausales", SqlDbType.VarChar);
                parAux.Value = sPerCausales;
                oRta = goGSQL.sql_SeleccionRegistrosXMLExplicit(goCmd, ref lngCodigoRet, ref lsMensajeRta);
                if (lngCodigoRet != 0) { throw new Exception(lsMensajeRta); }
            }
            catch (Exception e)
            {
                lngCodigoRet = (lngCodigoRet == 0) ? 9999 : lngCodigoRet;
                oRta = new XmlDocument();
                oRta.LoadXml("<RESPUESTA><ERROR>" + lngCodigoRet + "</ERROR><DESCRIPCION>" + e.Message + "</DESCRIPCION></RESPUESTA>");
            }

            goGSQL.closeConnection();

            return oRta;
        }//getCausalesLista

        /// <summary>
        /// Saves each causal in list order with GEN_AUCAUSALESXPROCESO, reusing a single command.
        /// The first nonzero return code stops the loop and returns that code and message, so
        /// causales after it are not sent. An empty list makes no call and returns the success
        /// response.
        /// </summary>
        public XmlDocument GuardarCausales(List<Causales> oCausales)
        {
            XmlDocument lxXmlRta = new XmlDocument();
            long lngCodigoRet = 0;
            string lsMensajeRta = "";
            GSQL goGSQL = new GSQL(gsConexion);
            SqlCommand goCmd = goGSQL.crearComando(ref lngCodigoRet, ref lsMensajeRta);

            try
            {
                bool ok;
                SqlParameter parAux = new SqlParameter();
                foreach (Causales oCausal in oCausales)
                {
                    // Parameters are cleared on every pass because the same command object is
                    // reused for each causal.
                    goCmd.Parameters.Clear();
                    goCmd.CommandType = CommandType.StoredProcedure;
                    goCmd.CommandText = "GEN_AUCAUSALESXPROCESO";
                    parAux = goCmd.Parameters.Add("@IDKATIOS", SqlDbType.VarChar);
                    parAux.Value = gsIdKatios;
                    parAux = goCmd.Parameters.Add("@CNO", SqlDbType.VarChar);
                    parAux.Value = oCausal.NoCausal;
                    parAux = goCmd.Parameters.Add("@CTIVO", SqlDbType.VarChar);
                    parAux.Value = oCausal.Ctivo;
                    parAux = goCmd.Parameters.Add("@CPOBSERVACION", SqlDbType.VarChar);
                    parAux.Value = oCausal.Observaciones;
                    parAux = goCmd.Parameters.Add("@CPDETALLE", SqlDbType.VarChar);
                    parAux.Value = oCausal.Detalle;
                    parAux = goCmd.Parameters.Add("@CPESTADO", SqlDbType.VarChar);
                    parAux.Value = oCausal.Estado;
                    parAux = goCmd.Parameters.Add("@CPNIVELESTADO", SqlDbType.Int);
                    parAux.Value = oCausal.NivelEstado;
                    parAux = goCmd.Parameters.Add("@TDOC", SqlDbType.VarChar);
                    parAux.Value = oCausal.TDocCreo;
                    parAux = goCmd.Parameters.Add("@NDOC", SqlDbType.VarChar);
                    parAux.Value = oCausal.NDocCreo;
                    parAux = goCmd.Parameters.Add("@IDPROCESO", SqlDbType.VarChar);
                    parAux.Value = oCausal.IdProceso;
                    parAux = goCmd.Parameters.Add("@CREARDETALLE", SqlDbType.Bit);
                    parAux.Value = oCausal.CrearDetalle;
                    ok = goGSQL.sql_EjecutarProcedimientoXTransaccion(goCmd, ref lngCodigoRet, ref lsMensajeRta);
                    if (lngCodigoRet != 0)
                    {
                        lxXmlRta.LoadXml("<RESPUESTA><ERROR>" + lngCodigoRet + "</ERROR><DESCRIPCION>" + lsMensajeRta + "</DESCRIPCION></RESPUESTA>");
                        goGSQL.closeConnection();
                        return lxXmlRta;
                    }
                }
                // Reached only after every causal returned code 0; ERROR 0 with "OKCausales" is
                // the success response callers receive.
                lxXmlRta.LoadXml("<RESPUESTA><ERROR>0</ERROR><DESCRIPCION>OKCausales</DESCRIPCION></RESPUESTA>");
            }
            catch (Exception e)
            {
                lngCodigoRet = (lngCodigoRet == 0) ? 9999 : lngCodigoRet;
                lxXmlRta.LoadXml("<RESPUESTA><ERROR>" + lngCodigoRet + "</ERROR><DESCRIPCION>" + e.Message + "</DESCRIPCION></RESPUESTA>");
                // An exception rolls back the transaction held by the command after the error
                // response is built.
                goCmd.Transaction.Rollback();
            }

            goGSQL.closeConnection();

            return lxXmlRta;
        }//GuardarCausales

        #endregion


    }//RN_Causales
}
