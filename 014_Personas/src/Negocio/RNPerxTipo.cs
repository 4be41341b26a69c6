/*
 * Reads and writes the link between a person, identified by document type and number, and a person
 * type, together with that link's additional attribute values. All the work goes through stored
 * procedures, and every result comes back as an XmlDocument. Each instance fixes one tenant
 * identifier at construction and uses it to resolve the connection string; every call then sends
 * that identifier as @IDKATIOS. The read methods each open their own GSQL, run one procedure and
 * close it. auPerXTipo and delPerXTipo share one transaction-bound command with their detail
 * helpers, so the parent row and its attribute rows commit or roll back together.
 */
using System;
using System.Data;
using System.Net.Http;
using Trace;
using System.Xml;
using WE8Persistencia;
using System.Data.SqlClient;
using Newtonsoft.Json.Linq;
using Personas.Models.Tipos;

namespace Personas.Negocio
{
    /// <summary>
    /// The fields are set once by the constructor and only read afterwards, so each method call
    /// depends only on its own arguments and that fixed tenant.
    /// </summary>
    public class RNPerxTipo
    {
        /// <summary>
        /// Tenant identifier given to conectBD and sent as the first parameter of every procedure
        /// call.
        /// </summary>
        private string gsIdLorrinix;
        conectBD goConectBD;
        private string gsConexion;

        public RNPerxTipo(string isIdLorrinix)
        {
            this.gsIdLorrinix = isIdLorrinix;
            goConectBD = new conectBD(this.gsIdLorrinix);
            // Resolved once here; every method builds a new GSQL from this string rather than
            // asking conectBD again.
            gsConexion = goConectBD.getEmpresaBDat();
        }

        /// <summary>
        /// Looks up persons through PER_GETPERSONASXTIPO, filtered by document type, document
        /// number and person type, and returns the procedure's rows as XML. How empty filter values
        /// are treated is up to the procedure.
        /// </summary>
        public XmlDocument GetPersonasXTipo(string sTdoc, string sNdoc, string sTipo)
        {
            XmlDocument loXmlRpta = new XmlDocument();
            try
            {
                GSQL loSQL = new GSQL(gsConexion);
                long lError = 0;
                string sError = String.Empty;

                // lError and sError are passed by ref so GSQL can report failures without
                // throwing; they are checked only once, after the select.
                SqlCommand oCmdEjecutar = loSQL.crearComando(ref lError, ref sError);
                SqlParameter loParam = new SqlParameter();

                oCmdEjecutar.CommandType = CommandType.StoredProcedure;
                oCmdEjecutar.CommandText = "PER_GETPERSONASXTIPO";

                loParam = oCmdEjecutar.Parameters.Add("@IDKATIOS", SqlDbType.VarChar);
                loParam.Value = this.gsIdLorrinix;

                loParam = oCmdEjecutar.Parameters.Add("@TDOC", SqlDbType.VarChar);
                loParam.Value = sTdoc;

                loParam = oCmdEjecutar.Parameters.Add("@NDOC", SqlDbType.VarChar);
                loParam.Value = sNdoc;

                loParam = oCmdEjecutar.Parameters.Add("@TIPO", SqlDbType.VarChar);
                loParam.Value = sTipo;

                // The connection is closed before the error check, so the error branch does not
                // need to close it.
                loXmlRpta = loSQL.sql_SeleccionRegistrosXMLExplicitV2(oCmdEjecutar, ref lError, ref sError, false, false);
                loSQL.closeConnection();

                // Any nonzero code replaces the selected data with an error document whose root is
                // REPUESTA, while the later methods use RESPUESTA, so callers must expect the root
                // name per method. If sError contains characters such as < or &, LoadXml throws
                // and the catch below returns code 999 instead.
                if (lError != 0)
                {
                    loXmlRpta = new XmlDocument();
                    loXmlRpta.LoadXml("<REPUESTA><ERROR>" + lError + "</ERROR><DESCRIPCION>" + sError + "</DESCRIPCION></REPUESTA>");
                }
            }
            catch
            {
                // Any exception, including a failure to build the error document above, yields the
                // fixed code 999 and drops the original message.
                loXmlRpta = new XmlDocument();
                loXmlRpta.LoadXml("<REPUESTA><ERROR>999</ERROR><DESCRIPCION>Error no controlado.</DESCRIPCION></REPUESTA>");
            }

            return loXmlRpta;
        }

        /// <summary>
        /// Same flow as GetPersonasXTipo, but it filters by a name string through
        /// PER_GETPERSONASXTIPOBYNOMBRE instead of by document.
        /// </summary>
        public XmlDocument GetPersonasXTipoBYNombre(string sNombre, string sTipo)
        {
            XmlDocument loXmlRpta = new XmlDocument();
            try
            {
                GSQL loSQL = new GSQL(gsConexion);
                long lError = 0;
                string sError = String.Empty;

                SqlCommand oCmdEjecutar = loSQL.crearComando(ref lError, ref sError);
                SqlParameter loParam = new SqlParameter();

                oCmdEjecutar.CommandType = CommandType.StoredProcedure;
                oCmdEjecutar.CommandText = "PER_GETPERSONASXTIPOBYNOMBRE";

                loParam = oCmdEjecutar.Parameters.Add("@IDKATIOS", SqlDbType.VarChar);
                loParam.Value = this.gsIdLorrinix;

                loParam = oCmdEjecutar.Parameters.Add("@NOMBRES", SqlDbType.VarChar);
                loParam.Value = sNombre;

                loParam = oCmdEjecutar.Parameters.Add("@TIPO", SqlDbType.VarChar);
                loParam.Value = sTipo;

                loXmlRpta = loSQL.sql_SeleccionRegistrosXMLExplicitV2(oCmdEjecutar, ref lError, ref sError, false, false);
                loSQL.closeConnection();

                // Error replies from this method also use the root REPUESTA.
                if (lError != 0)
                {
                    loXmlRpta = new XmlDocument();
                    loXmlRpta.LoadXml("<REPUESTA><ERROR>" + lError + "</ERROR><DESCRIPCION>" + sError + "</DESCRIPCION></REPUESTA>");
                }
            }
            catch
            {
                loXmlRpta = new XmlDocument();
                loXmlRpta.LoadXml("<REPUESTA><ERROR>999</ERROR><DESCRIPCION>Error no controlado.</DESCRIPCION></REPUESTA>");
            }

            return loXmlRpta;
        }

        /// <summary>
        /// Fetches the definition of one person type from PER_getPerTipoDef; its replies, including
        /// errors, use the root RESPUESTA.
        /// </summary>
        public XmlDocument getPerTipoDef(string tipo)
        {
            XmlDocument loXmlRpta = new XmlDocument();
            try
            {
                GSQL loSQL = new GSQL(gsConexion);
                long lError = 0;
                string sError = String.Empty;

                SqlCommand oCmdEjecutar = loSQL.crearComando(ref lError, ref sError);
                SqlParameter loParam = new SqlParameter();

                oCmdEjecutar.CommandType = CommandType.StoredProcedure;
                oCmdEjecutar.CommandText = "PER_getPerTipoDef";

                loParam = oCmdEjecutar.Parameters.Add("@IDKATIOS", SqlDbType.VarChar);
                loParam.Value = this.gsIdLorrinix;

                loParam = oCmdEjecutar.Parameters.Add("@TIPO", SqlDbType.VarChar);
                loParam.Value = tipo;

                loXmlRpta = loSQL.sql_SeleccionRegistrosXMLExplicitV2(oCmdEjecutar, ref lError, ref sError, false, false);
                loSQL.closeConnection();

                if (lError != 0)
                {
                    loXmlRpta = new XmlDocument();
                    loXmlRpta.LoadXml("<RESPUESTA><ERROR>" + lError + "</ERROR><DESCRIPCION>" + sError + "</DESCRIPCION></RESPUESTA>");
                }
            }
            catch
            {
                loXmlRpta = new XmlDocument();
                loXmlRpta.LoadXml("<RESPUESTA><ERROR>999</ERROR><DESCRIPCION>Error no controlado.</DESCRIPCION></RESPUESTA>");
            }

            return loXmlRpta;
        } 

        /// <summary>
        /// Loads a person type by its numeric id. The double is bound to a VarChar parameter, so it
        /// reaches the procedure as text.
        /// </summary>
        public XmlDocument PER_GetTiposPersonasById(double tipo)
        {
            XmlDocument loXmlRpta = new XmlDocument();
            try
            {
                GSQL loSQL = new GSQL(gsConexion);
                long lError = 0;
                string sError = String.Empty;

                SqlCommand oCmdEjecutar = loSQL.crearComando(ref lError, ref sError);
                SqlParameter loParam = new SqlParameter();

                oCmdEjecutar.CommandType = CommandType.StoredProcedure;
                oCmdEjecutar.CommandText = "PER_GetTiposPersonasById";

                loParam = oCmdEjecutar.Parameters.Add("@IDKATIOS", SqlDbType.VarChar);
                loParam.Value = this.gsIdLorrinix;

                loParam = oCmdEjecutar.Parameters.Add("@ID", SqlDbType.VarChar);
                loParam.Value = tipo;

                loXmlRpta = loSQL.sql_SeleccionRegistrosXMLExplicitV2(oCmdEjecutar, ref lError, ref sError, false, false);
                loSQL.closeConnection();

                if (lError != 0)
                {
                    loXmlRpta = new XmlDocument();
                    loXmlRpta.LoadXml("<RESPUESTA><ERROR>" + lError + "</ERROR><DESCRIPCION>" + sError + "</DESCRIPCION></RESPUESTA>");
                }
            }
            catch
            {
                loXmlRpta = new XmlDocument();
                loXmlRpta.LoadXml("<RESPUESTA><ERROR>999</ERROR><DESCRIPCION>Error no controlado.</DESCRIPCION></RESPUESTA>");
            }

            return loXmlRpta;
        }

        public XmlDocument getPerXTipo(PerXTipo per_tipo)
        {
            XmlDocument loXmlRpta = new XmlDocument();
            try
            {
                GSQL loSQL = new GSQL(gsConexion);
                long lError = 0;
                string sError = String.Empty;

                SqlCommand oCmdEjecutar = loSQL.crearComando(ref lError, ref sError);
                SqlParameter loParam = new SqlParameter();

                oCmdEjecutar.CommandType = CommandType.StoredProcedure;
                oCmdEjecutar.CommandText = "PER_getPerXTipo";

                loParam = oCmdEjecutar.Parameters.Add("@IDKATIOS", SqlDbType.VarChar);
                loParam.Value = this.gsIdLorrinix;

                loParam = oCmdEjecutar.Parameters.Add("@TDOC", SqlDbType.VarChar);
                loParam.Value = per_tipo.TDoc;

                loParam = oCmdEjecutar.Parameters.Add("@NDOC", SqlDbType.VarChar);
                loParam.Value = per_tipo.NDoc;

                loParam = oCmdEjecutar.Parameters.Add("@TIPO", SqlDbType.VarChar);
                loParam.Value = per_tipo.Id;

                loXmlRpta = loSQL.sql_SeleccionRegistrosXMLExplicitV2(oCmdEjecutar, ref lError, ref sError, false, false);
                loSQL.closeConnection();

                if (lError != 0)
                {
                    loXmlRpta = new XmlDocument();
                    loXmlRpta.LoadXml("<RESPUESTA><ERROR>" + lError + "</ERROR><DESCRIPCION>" + sError + "</DESCRIPCION></RESPUESTA>");
                }
            }
            catch
            {
                loXmlRpta = new XmlDocument();
                loXmlRpta.LoadXml("<RESPUESTA><ERROR>999</ERROR><DESCRIPCION>Error no controlado.</DESCRIPCION></RESPUESTA>");
            }

            return loXmlRpta;
        }
         
        /// <summary>
        /// Adds or updates a person-type link, then each of its additional attributes, inside one
        /// transaction. The command comes from crearTransaccion, so its Transaction is what the
        /// Commit and Rollback at the end act on. The rows returned by PER_auPerXTipo are
        /// discarded: on success the caller gets only an ERROR 0 document.
        /// </summary>
        public XmlDocument auPerXTipo(PerXTipo per_tipo)
        {
            XmlDocument xmlRpta = new XmlDocument();
            GSQL loSql = new GSQL(gsConexion);
            long lError = 0;
            string sError = string.Empty;
            SqlCommand oCmdEjecutar = loSql.crearTransaccion(ref lError, ref sError);
            try
            {
                SqlParameter loParam = new SqlParameter();

                oCmdEjecutar.CommandType = CommandType.StoredProcedure;
                oCmdEjecutar.CommandText = "PER_auPerXTipo";

                loParam = oCmdEjecutar.Parameters.Add("@IDKATIOS", SqlDbType.VarChar);
                loParam.Value = this.gsIdLorrinix;

                loParam = oCmdEjecutar.Parameters.Add("@TDOC", SqlDbType.VarChar);
                loParam.Value = per_tipo.TDoc;

                loParam = oCmdEjecutar.Parameters.Add("@NDOC", SqlDbType.VarChar);
                loParam.Value = per_tipo.NDoc;

                loParam = oCmdEjecutar.Parameters.Add("@TIPO", SqlDbType.VarChar);
                loParam.Value = per_tipo.Id;

                // The document returned here is kept only until the status check below replaces
                // it.
                xmlRpta = loSql.sql_SeleccionRegistrosXMLExplicit(oCmdEjecutar, ref lError, ref sError, false, false);

                // Attribute rows are written only after the parent call succeeds. A null
                // ADICIONALES list throws here, which lands in the catch and rolls everything
                // back.
                if (lError == 0)
                {
                    foreach (PerXTipoAdicionales adicional in per_tipo.ADICIONALES)
                    {
                        // The check before each item stops the loop at the first failing
                        // attribute. For example, with three attributes where the second fails,
                        // the third is never sent and the whole transaction is rolled back below.
                        if (lError == 0)
                        {
                            // The helper reuses this command and clears its parameters, so after
                            // the first attribute the command no longer holds the parent's
                            // parameters.
                            auPerXTipoAdicional(per_tipo, adicional, oCmdEjecutar, loSql, ref lError, ref sError);
                        }
                        else
                        {
                            break;
                        }
                    }
                }

                // lError reflects either the parent procedure or the last attribute call, because
                // all of them write to the same ref variables.
                if (lError != 0)
                {
                    xmlRpta = new XmlDocument();
                    xmlRpta.LoadXml("<RESPUESTA><ERROR>" + lError + "</ERROR><DESCRIPCION>" + sError + "</DESCRIPCION></RESPUESTA>");
                    oCmdEjecutar.Transaction.Rollback();
                }
                else
                {
                    xmlRpta = new XmlDocument();
                    xmlRpta.LoadXml("<RESPUESTA><ERROR>0</ERROR><DESCRIPCION></DESCRIPCION></RESPUESTA>");
                    // Commit happens only when the parent and every attribute reported code 0.
                    oCmdEjecutar.Transaction.Commit();
                }
            }
            catch
            {
                xmlRpta = new XmlDocument();
                xmlRpta.LoadXml("<RESPUESTA><ERROR>999</ERROR><DESCRIPCION>Error no controlado.</DESCRIPCION></RESPUESTA>");
                // An exception anywhere in the try, such as a null attribute list, rolls back the
                // parent and any attributes already written.
                oCmdEjecutar.Transaction.Rollback();
            }

            // Sits outside the try, so it runs after both the commit path and the rollback path.
            loSql.closeConnection();
            return xmlRpta;
        }

        /// <summary>
        /// Writes one attribute value for the link through PER_auPerXTipoAdicional on the caller's
        /// command, so it joins the caller's transaction. It reports only through lError and
        /// sError; the XML it gets back is not returned.
        /// </summary>
        public void auPerXTipoAdicional(PerXTipo per_tipo, PerXTipoAdicionales adicional, SqlCommand oCmdEjecutar, GSQL loSQL, ref long lError, ref string sError)
        {
            XmlDocument loXmlRpta = new XmlDocument();
            SqlParameter loParam = new SqlParameter();
            // Clearing is needed because the shared command still carries the previous call's
            // parameters; adding the same names again would duplicate them.
            oCmdEjecutar.Parameters.Clear();
            oCmdEjecutar.CommandType = CommandType.StoredProcedure;
            oCmdEjecutar.CommandText = "PER_auPerXTipoAdicional";

            loParam = oCmdEjecutar.Parameters.Add("@IDKATIOS", SqlDbType.VarChar);
            loParam.Value = this.gsIdLorrinix;

            loParam = oCmdEjecutar.Parameters.Add("@TDOC", SqlDbType.VarChar);
            loParam.Value = per_tipo.TDoc;

            loParam = oCmdEjecutar.Parameters.Add("@NDOC", SqlDbType.VarChar);
            loParam.Value = per_tipo.NDoc;

            loParam = oCmdEjecutar.Parameters.Add("@TIPO", SqlDbType.VarChar);
            loParam.Value = per_tipo.Id;

            loParam = oCmdEjecutar.Parameters.Add("@ATRIBUTO", SqlDbType.VarChar);
            loParam.Value = adicional.IdDetalle;

            loParam = oCmdEjecutar.Parameters.Add("@VALOR", SqlDbType.VarChar);
            // A null Valor is sent as the string "0" rather than as null.
            loParam.Value = adicional.Valor != null ? adicional.Valor : "0";


            loXmlRpta = loSQL.sql_SeleccionRegistrosXMLExplicit(oCmdEjecutar, ref lError, ref sError, false, false);
        }

        /// <summary>
        /// Removes a person-type link and its attribute rows in one transaction. The attribute
        /// procedure runs first, then PER_delPerXTipo, and both commit or roll back together.
        /// </summary>
        public XmlDocument delPerXTipo(PerXTipo per_tipo)
        {
            XmlDocument xmlRpta = new XmlDocument();
            // A throwaway attribute object whose only job is to carry "*" as the detail id into
            // delPerXTipoAdicional.
            PerXTipoAdicionales adicional = new PerXTipoAdicionales();
            GSQL loSql = new GSQL(gsConexion);
            long lError = 0;
            string sError = string.Empty;
            SqlCommand oCmdEjecutar = loSql.crearTransaccion(ref lError, ref sError);
            try
            {
                SqlParameter loParam = new SqlParameter();

                adicional.IdDetalle = "*";
                // Attributes go first, so the parent delete runs only if the details procedure
                // succeeded; if it fails, the parent delete is skipped.
                delPerXTipoAdicional(per_tipo, adicional, oCmdEjecutar, loSql, ref lError, ref sError);

                if (lError == 0)
                {
                    // Clears the parameters the helper left on the shared command before reusing
                    // it.
                    oCmdEjecutar.Parameters.Clear();
                    oCmdEjecutar.CommandType = CommandType.StoredProcedure;
                    oCmdEjecutar.CommandText = "PER_delPerXTipo";

                    loParam = oCmdEjecutar.Parameters.Add("@IDKATIOS", SqlDbType.VarChar);
                    loParam.Value = this.gsIdLorrinix;

                    loParam = oCmdEjecutar.Parameters.Add("@TDOC", SqlDbType.VarChar);
                    loParam.Value = per_tipo.TDoc;

                    loParam = oCmdEjecutar.Parameters.Add("@NDOC", SqlDbType.VarChar);
                    loParam.Value = per_tipo.NDoc;

                    // This procedure takes the type id as @ID, while PER_auPerXTipo takes it as
                    // @TIPO.
                    loParam = oCmdEjecutar.Parameters.Add("@ID", SqlDbType.VarChar);
                    loParam.Value = per_tipo.Id;

                    xmlRpta = loSql.sql_SeleccionRegistrosXMLExplicit(oCmdEjecutar, ref lError, ref sError, false, false);
                }

                // Covers a failure of either the helper or the parent delete; either one rolls
                // back the whole transaction.
                if (lError != 0)
                {
                    xmlRpta = new XmlDocument();
                    xmlRpta.LoadXml("<RESPUESTA><ERROR>" + lError + "</ERROR><DESCRIPCION>" + sError + "</DESCRIPCION></RESPUESTA>");
                    oCmdEjecutar.Transaction.Rollback();
                }
                else
                {
                    xmlRpta = new XmlDocument();
                    xmlRpta.LoadXml("<RESPUESTA><ERROR>0</ERROR><DESCRIPCION></DESCRIPCION></RESPUESTA>");
                    oCmdEjecutar.Transaction.Commit();
                }
            }
            catch
            {
                xmlRpta = new XmlDocument();
                xmlRpta.LoadXml("<RESPUESTA><ERROR>999</ERROR><DESCRIPCION>Error no controlado.</DESCRIPCION></RESPUESTA>");
                oCmdEjecutar.Transaction.Rollback();
            }

            loSql.closeConnection();
            return xmlRpta;
        }

        public void delPerXTipoAdicional(PerXTipo per_tipo, PerXTipoAdicionales adicional, SqlCommand oCmdEjecutar, GSQL loSQL, ref long lError, ref string sError)
        {
            XmlDocument loXmlRpta = new XmlDocument();
            SqlParameter loParam = new SqlParameter();
            oCmdEjecutar.Parameters.Clear();
            oCmdEjecutar.CommandType = CommandType.StoredProcedure;
            oCmdEjecutar.CommandText = "PER_delPerXTipoAdicional";

            loParam = oCmdEjecutar.Parameters.Add("@IDKATIOS", SqlDbType.VarChar);
            loParam.Value = this.gsIdLorrinix;

            loParam = oCmdEjecutar.Parameters.Add("@TDOC", SqlDbType.VarChar);
            loParam.Value = per_tipo.TDoc;

            loParam = oCmdEjecutar.Parameters.Add("@NDOC", SqlDbType.VarChar);
            loParam.Value = per_tipo.NDoc;

            loParam = oCmdEjecutar.Parameters.Add("@ID", SqlDbType.VarChar);
            loParam.Value = per_tipo.Id;

            loParam = oCmdEjecutar.Parameters.Add("@IDDETALLE", SqlDbType.VarChar);
            loParam.Value = adicional.IdDetalle;

            loXmlRpta = loSQL.sql_SeleccionRegistrosXMLExplicit(oCmdEjecutar, ref lError, ref sError, false, false);
        }
         
    }
}
