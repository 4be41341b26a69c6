/*
 * Runs stored procedures for inventory, concept and SKP description lookups and returns their
 * results as XML or JSON text. Each query method builds its own GSQL from the connection string
 * resolved once in the constructor. It sends the company id as the first parameter, closes the
 * connection, and returns either the helper's XmlDocument or a RESPUESTA document with ERROR and
 * DESCRIPCION. getDescripcionSKPs sits on top of getDescripcionSKPsExec, calling it once or twice
 * and passing numeric error codes back by ref. Instances keep only the constructor's values, so
 * methods can be called in any order.
 */
using System;
using System.Xml;
using System.Data;
using System.Data.SqlClient;
using WE8Persistencia;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using System.Web;


namespace M3.Negocio
{
    public class M3RNConsultas
    {

        private readonly String gsIdkatios;
        private conectBD goConectBD;
        /// <summary>
        /// Connection string obtained once from conectBD; each method creates a new GSQL from it
        /// instead of sharing one connection object.
        /// </summary>
        private readonly string gsConexion;
        private readonly string gsNdocActivo;
        private readonly string gsTdocActivo;

        /// <summary>
        /// sIdLorrinix selects the database through conectBD and is passed as the first parameter
        /// of every procedure; the two document values are only stored.
        /// </summary>
        public M3RNConsultas(string sIdLorrinix, string giTdocActivo, string giNdocActivo)
        {
            gsIdkatios = sIdLorrinix;
            gsNdocActivo = giNdocActivo;
            gsTdocActivo = giTdocActivo;
            goConectBD = new conectBD(sIdLorrinix);
            gsConexion = goConectBD.getEmpresaBDat();
        }

        /// <summary>
        /// Runs M3_GETINVENTARIOBYPACK for one location and SKP1 value and returns the helper's XML
        /// unchanged when no error code comes back.
        /// </summary>
        public XmlDocument M3_GETINVENTARIOBYPACK(string sIDUbicacion, string sSkp1)
        {
            XmlDocument loRespuesta;

            try
            {


                GSQL lgSql = new GSQL(gsConexion);

                long liError = 0;
                String sError = "";
                // Errors from crearComando land in liError and sError, which are then handed to
                // the query call and checked only once at the end.
                SqlCommand loCMSCmd = lgSql.crearComando(ref liError, ref sError);
                SqlParameter lparam = new SqlParameter();
                loCMSCmd.Parameters.Clear();
                loCMSCmd.CommandType = CommandType.StoredProcedure;
                loCMSCmd.CommandText = "M3_GETINVENTARIOBYPACK";

                lparam = loCMSCmd.Parameters.Add("@iIdLorrinix", SqlDbType.VarChar);
                lparam.Value = gsIdkatios;
                lparam = loCMSCmd.Parameters.Add("@IdUbicacion", SqlDbType.VarChar);
                lparam.Value = sIDUbicacion;
                lparam = loCMSCmd.Parameters.Add("@SKP1", SqlDbType.VarChar);
                lparam.Value = sSkp1;
                loRespuesta = lgSql.sql_SeleccionRegistrosXMLExplicit(loCMSCmd, ref liError, ref sError);
                lgSql.closeConnection();

                // A nonzero code replaces whatever the query returned with a RESPUESTA document,
                // e.g. liError 5 and sError "timeout" give
                // <ERROR>5</ERROR><DESCRIPCION>timeout</DESCRIPCION>.
                if (liError != 0)
                {
                    loRespuesta = new XmlDocument();
                    loRespuesta.LoadXml("<RESPUESTA><ERROR>" + liError.ToString() + "</ERROR><DESCRIPCION>" + sError + "</DESCRIPCION></RESPUESTA>");
                }

                return loRespuesta;

            }
            catch
            {
                // Exceptions are not rethrown; they become the fixed code 9999, so the caller
                // receives a document instead of an exception.
                loRespuesta = new XmlDocument();
                loRespuesta.LoadXml("<RESPUESTA><ERROR>9999</ERROR><DESCRIPCION>ERROR NO CONTROLADO GetProcesoM3ByIdM3</DESCRIPCION></RESPUESTA>");
            }

            return loRespuesta;
        }

        public XmlDocument M3_GETINVENTARIOBYSKU(string sSku)
        {
            XmlDocument loRespuesta;

            try
            {


                GSQL lgSql = new GSQL(gsConexion);

                long liError = 0;
                String sError = "";
                SqlCommand loCMSCmd = lgSql.crearComando(ref liError, ref sError);
                SqlParameter lparam = new SqlParameter();
                loCMSCmd.Parameters.Clear();
                loCMSCmd.CommandType = CommandType.StoredProcedure;
                loCMSCmd.CommandText = "M3_GETINVENTARIOBYSKU";

                lparam = loCMSCmd.Parameters.Add("@iIdLorrinix", SqlDbType.VarChar);
                lparam.Value = gsIdkatios;
                lparam = loCMSCmd.Parameters.Add("@SKU", SqlDbType.VarChar);
                lparam.Value = sSku;
                loRespuesta = lgSql.sql_SeleccionRegistrosXMLExplicit(loCMSCmd, ref liError, ref sError);
                lgSql.closeConnection();

                if (liError != 0)
                {
                    loRespuesta = new XmlDocument();
                    loRespuesta.LoadXml("<RESPUESTA><ERROR>" + liError.ToString() + "</ERROR><DESCRIPCION>" + sError + "</DESCRIPCION></RESPUESTA>");
                }

                return loRespuesta;

            }
            catch
            {
                loRespuesta = new XmlDocument();
                loRespuesta.LoadXml("<RESPUESTA><ERROR>9999</ERROR><DESCRIPCION>ERROR NO CONTROLADO GetProcesoM3ByIdM3</DESCRIPCION></RESPUESTA>");
            }

            return loRespuesta;
        }

        /// <summary>
        /// Reads a concept for one location through M3_GETConceptoFromSIU, returning the raw XML or
        /// a RESPUESTA error document.
        /// </summary>
        public XmlDocument M3_GETConceptoFromSIU(string sUbicacion, string sConcepto)
        {
            XmlDocument loRespuesta;

            try
            {


                GSQL lgSql = new GSQL(gsConexion);

                long liError = 0;
                String sError = "";
                SqlCommand loCMSCmd = lgSql.crearComando(ref liError, ref sError);
                SqlParameter lparam = new SqlParameter();
                loCMSCmd.Parameters.Clear();
                loCMSCmd.CommandType = CommandType.StoredProcedure;
                loCMSCmd.CommandText = "M3_GETConceptoFromSIU";

                lparam = loCMSCmd.Parameters.Add("@iIdLorrinix", SqlDbType.VarChar);
                lparam.Value = gsIdkatios;
                lparam = loCMSCmd.Parameters.Add("@Ubicacion", SqlDbType.VarChar);
                lparam.Value = sUbicacion;
                lparam = loCMSCmd.Parameters.Add("@Concepto", SqlDbType.VarChar);
                lparam.Value = sConcepto;
                loRespuesta = lgSql.sql_SeleccionRegistrosXMLExplicit(loCMSCmd, ref liError, ref sError);
                lgSql.closeConnection();

                if (liError != 0)
                {
                    loRespuesta = new XmlDocument();
                    loRespuesta.LoadXml("<RESPUESTA><ERROR>" + liError.ToString() + "</ERROR><DESCRIPCION>" + sError + "</DESCRIPCION></RESPUESTA>");
                }

                return loRespuesta;

            }
            catch
            {
                loRespuesta = new XmlDocument();
                loRespuesta.LoadXml("<RESPUESTA><ERROR>9999</ERROR><DESCRIPCION>ERROR NO CONTROLADO M3_GETConceptoFromSIU</DESCRIPCION></RESPUESTA>");
            }

            return loRespuesta;
        }

        /// <summary>
        /// Writes a concept value for a SKU and location through M3_actualizarConceptoSIU; any rows
        /// the procedure returns are not passed to the caller.
        /// </summary>
        public XmlDocument M3_actualizarConceptoSIU(string sSKU, string sUbicacion, string sConcepto, string sValor)
        {
            XmlDocument loRespuesta = new XmlDocument();

            try
            {
                GSQL lgSql = new GSQL(gsConexion);

                long liError = 0;
                String sError = "";
                SqlCommand loCMSCmd = lgSql.crearComando(ref liError, ref sError);
                SqlParameter lparam = new SqlParameter();
                loCMSCmd.Parameters.Clear();
                loCMSCmd.CommandType = CommandType.StoredProcedure;
                loCMSCmd.CommandText = "M3_actualizarConceptoSIU";

                lparam = loCMSCmd.Parameters.Add("@iIdLorrinix", SqlDbType.VarChar);
                lparam.Value = gsIdkatios;
                lparam = loCMSCmd.Parameters.Add("@sku", SqlDbType.VarChar);
                lparam.Value = sSKU;
                lparam = loCMSCmd.Parameters.Add("@ubicacion", SqlDbType.VarChar);
                lparam.Value = sUbicacion;
                lparam = loCMSCmd.Parameters.Add("@concepto", SqlDbType.VarChar);
                lparam.Value = sConcepto;
                lparam = loCMSCmd.Parameters.Add("@valor", SqlDbType.VarChar);
                lparam.Value = sValor;
                loRespuesta = lgSql.sql_SeleccionRegistrosXMLExplicit(loCMSCmd, ref liError, ref sError);
                lgSql.closeConnection();

                if (liError != 0)
                {
                    loRespuesta = new XmlDocument();
                    loRespuesta.LoadXml("<RESPUESTA><ERROR>" + liError.ToString() + "</ERROR><DESCRIPCION>" + sError + "</DESCRIPCION></RESPUESTA>");
                }
                else
                {
                    // On success the query result is reloaded in place with a fixed ERROR 0
                    // document, so callers see only a status code and never data.
                    loRespuesta.LoadXml("<RESPUESTA><ERROR>0</ERROR><DESCRIPCION></DESCRIPCION></RESPUESTA>");
                }
            }
            catch
            {
                loRespuesta = new XmlDocument();
                loRespuesta.LoadXml("<RESPUESTA><ERROR>9999</ERROR><DESCRIPCION>ERROR NO CONTROLADO M3_actualizarConceptoSIU</DESCRIPCION></RESPUESTA>");
            }

            return loRespuesta;

        }

        /// <summary>
        /// Resolves SKP descriptions as a JSON array string. It returns "" and sets lError and
        /// sError on failure, but leaves them untouched on success, so callers must initialise them
        /// to zero.
        /// </summary>
        public string getDescripcionSKPs(string skp1, string skpToFind, ref long lError, ref string sError)
        {
            string result = "";
            XmlDocument loRespuesta;
            try
            {
                // First pass, with fromAdicionales false and no attribute, reads the template
                // entry.
                loRespuesta = getDescripcionSKPsExec(skp1, skpToFind, false, null);

                // Error documents built by getDescripcionSKPsExec hold ERROR and DESCRIPCION
                // elements but no DATA attribute, so a failed call lands in the 1000 branch and
                // its own code is not passed on.
                if (loRespuesta != null &&
                        loRespuesta.SelectSingleNode("RESPUESTA") != null &&
                        loRespuesta.SelectSingleNode("RESPUESTA").Attributes["DATA"] != null &&
                        loRespuesta.SelectSingleNode("RESPUESTA").Attributes["DATA"].Value != "")
                {
                    JObject joData = JObject.Parse(loRespuesta.SelectSingleNode("RESPUESTA").Attributes["DATA"].Value);
                    // An object under Data sends the lookup to the additional table, e.g.
                    // {"Data":{"Atri":"X"}} triggers a second call with fromAdicionales true and
                    // attribute "X"; a missing Data key throws and is reported as 9999.
                    if (joData["Data"].Type.ToString() == "Object")
                    {//SKPADICIONALES
                        string atributo = joData["Data"]["Atri"].ToString();
                        loRespuesta = getDescripcionSKPsExec(skp1, skpToFind, true, atributo);

                        if (loRespuesta != null &&
                        loRespuesta.SelectSingleNode("RESPUESTA") != null &&
                        loRespuesta.SelectSingleNode("RESPUESTA").Attributes["DATA"] != null &&
                        loRespuesta.SelectSingleNode("RESPUESTA").Attributes["DATA"].Value != "")
                        {
                            joData = JObject.Parse(loRespuesta.SelectSingleNode("RESPUESTA").Attributes["DATA"].Value);
                            // The second pass must return {"VALOR":{"Data":[...]}}; only then is
                            // the inner array returned, otherwise code 1002 is set.
                            if (joData["VALOR"].Type.ToString() == "Object" && joData["VALOR"]["Data"].Type.ToString() == "Array")
                            {
                                result = joData["VALOR"]["Data"].ToString();
                            }
                            else
                            {
                                lError = 1002;
                                sError = "Estructura inválida en PRDAdicionales";
                            }
                        }
                        else
                        {
                            lError = 1000;
                            sError = "NO DATA en PRDAdicionales";
                        }
                    }
                    else if (joData["Data"].Type.ToString() == "Array")
                    {
                        // An array under Data is already the answer and is returned as its JSON
                        // text.
                        result = joData["Data"].ToString();
                    }
                    else
                    {
                        lError = 1001;
                        sError = "Estructura inválida en SKPLANTILLA";
                    }
                }
                else
                {
                    lError = 1000;
                    sError = "NO DATA en SKPLANTILLA";
                }
            }
            catch (Exception ex)
            {
                lError = 9999;
                // Any exception, including a JSON parse error, gives 9999 with the message and
                // stack trace joined by a hyphen.
                sError = ex.Message + "-" + ex.StackTrace;
            }

            return result;
        }

        /// <summary>
        /// Executes getDescripcionSKPs for either pass; adicAtributo is null on the first pass and
        /// carries the Atri value on the second.
        /// </summary>
        public XmlDocument getDescripcionSKPsExec(string skp1, string skpToFind, bool fromAdicionales, string adicAtributo)
        {
            XmlDocument loRespuesta;

            try
            {
                GSQL lgSql = new GSQL(gsConexion);

                long liError = 0;
                String sError = "";
                SqlCommand loCMSCmd = lgSql.crearComando(ref liError, ref sError);
                SqlParameter lparam = new SqlParameter();
                loCMSCmd.Parameters.Clear();
                loCMSCmd.CommandType = CommandType.StoredProcedure;
                loCMSCmd.CommandText = "getDescripcionSKPs";

                lparam = loCMSCmd.Parameters.Add("@IDKATIOS", SqlDbType.VarChar);
                lparam.Value = gsIdkatios;
                lparam = loCMSCmd.Parameters.Add("@SKP1", SqlDbType.VarChar);
                lparam.Value = skp1;
                lparam = loCMSCmd.Parameters.Add("@SKPTOFIND", SqlDbType.VarChar);
                lparam.Value = skpToFind;
                lparam = loCMSCmd.Parameters.Add("@FROMADICIONALES", SqlDbType.Bit);
                lparam.Value = fromAdicionales;
                lparam = loCMSCmd.Parameters.Add("@ADICATRIBUTO", SqlDbType.VarChar);
                lparam.Value = adicAtributo;
                // Uses the V2 helper, whose result getDescripcionSKPs reads from a DATA attribute
                // on the RESPUESTA root.
                loRespuesta = lgSql.sql_SeleccionRegistrosXMLExplicitV2(loCMSCmd, ref liError, ref sError);
                lgSql.closeConnection();

                if (liError != 0)
                {
                    loRespuesta = new XmlDocument();
                    loRespuesta.LoadXml("<RESPUESTA><ERROR>" + liError.ToString() + "</ERROR><DESCRIPCION>" + sError + "</DESCRIPCION></RESPUESTA>");
                }
            }
            catch
            {
                loRespuesta = new XmlDocument();
                loRespuesta.LoadXml("<RESPUESTA><ERROR>9999</ERROR><DESCRIPCION>ERROR NO CONTROLADO getFilasMatrizSKPExec</DESCRIPCION></RESPUESTA>");
            }

            return loRespuesta;
        }
    }
}
