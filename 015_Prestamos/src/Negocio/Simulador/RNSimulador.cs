/*
 * Reads and writes simulator users and their saved configurations through stored procedures on the
 * connection string named SQLSIM. Most public methods create their own GSQL helper, fill a
 * SqlCommand and run it. They report the outcome as a RESPUESTA XmlDocument with ERROR and
 * DESCRIPCION children, as a bool, as an id, or as null. GetUsuarioByCorreo builds on
 * GetConfiguracionByCorreo and AddUsuario to fetch a user and create it when absent.
 * AddEncConfiguracion wraps a header insert and one AddDecConfiguracion per detail in a single
 * transaction.
 */
using System;
using System.Data;
using System.Data.SqlClient;
using System.Security.Cryptography;
using System.Web;
using System.Xml;
using WE8Persistencia;
using Prestamos.Models.Simulador;
using System.Configuration;

namespace Prestamos.Negocio.Simulador
{
    public class RNSimulador
    {
        /// <summary>
        /// Connection string read once from the SQLSIM app setting and reused for every GSQL
        /// instance this object creates.
        /// </summary>
        private readonly string gsConexion;

        /// <summary>
        /// A missing SQLSIM key makes ToString throw NullReferenceException here. Assigning the
        /// string to a SqlConnection also makes it parse the string, so a malformed value fails at
        /// construction; the connection itself is never opened.
        /// </summary>
        public RNSimulador()
        {
            var sqlConnection = new SqlConnection();
            gsConexion = sqlConnection.ConnectionString = ConfigurationManager.AppSettings["SQLSIM"].ToString();
        }

        /// <summary>
        /// Looks the user up by email. On ERROR 1, which GetConfiguracionByCorreo uses for an empty
        /// result, it inserts a user with only that email and calls itself again to read it back.
        /// It returns null on any other error code or if the insert fails.
        /// </summary>
        public SimUsuarios GetUsuarioByCorreo(string correo)
        {
            XmlDocument doc = GetConfiguracionByCorreo(correo);
            if (doc.SelectSingleNode("/RESPUESTA/ERROR") == null)
            {
                // Strips the RESPUESTA wrapper by text replacement so the first returned element
                // becomes the document root; if the result holds more than one top-level element,
                // LoadXml throws because a document allows only one root.
                string cadena = doc.InnerXml.Replace("<RESPUESTA>", "").Replace("</RESPUESTA>", "");
                Console.WriteLine(cadena);
                doc.LoadXml(cadena);
                // Nodes without attributes are pruned before mapping, so only attribute-bearing
                // elements reach SimUsuarios.cargarDesdeXML.
                RemoveEtiquetasSinAtributos(ref doc);
                SimUsuarios u = SimUsuarios.cargarDesdeXML(doc);
                doc = new XmlDocument();
                doc.LoadXml("<RESPUESTA><ERROR>0</ERROR><DESCRIPCION></DESCRIPCION></RESPUESTA>");
                return u;
            }
            else
            {
                if(doc.SelectSingleNode("/RESPUESTA/ERROR").InnerText == "1")
                {
                    SimUsuarios u = new SimUsuarios();
                    u.correo = correo;
                    doc = AddUsuario(u);
                    if(doc.SelectSingleNode("/RESPUESTA/ERROR").InnerText == "0")
                    {
                        return GetUsuarioByCorreo(u.correo);
                    }
                    else
                    {
                        return null;
                    }
                }
                else
                    return null;
            }
        }

        /// <summary>
        /// Removes, in place, every node in the document that has no attributes, matched by the
        /// absolute XPath //node()[not(@*)]. This includes text, comments and attribute-less
        /// elements, and also the root if it has none. For &lt;U ID="1"&gt;&lt;V/&gt;x&lt;/U&gt;,
        /// the empty V element and the text x are removed and U keeps its attribute.
        /// </summary>
        public void RemoveEtiquetasSinAtributos(ref System.Xml.XmlDocument doc)
        {
            Console.WriteLine(doc.ToString());
            XmlNode root = doc.DocumentElement;
            XmlNamespaceManager ns = new XmlNamespaceManager(doc.NameTable);

            XmlNodeList missingItemQueryResultsNoAttributes = root.SelectNodes("//node()[not(@*)]");
            foreach (XmlNode node in missingItemQueryResultsNoAttributes)
            {
                node.ParentNode.RemoveChild(node);
            }

            Console.WriteLine(doc.ToString());
        }

        /// <summary>
        /// Runs Get_SimuladorByUsuario for the email and normalizes the outcome. Rows come back as
        /// returned, an empty result becomes ERROR 1 with the helper's message, a helper error
        /// becomes ERROR equal to its code, and an exception becomes ERROR 10002 with the exception
        /// text.
        /// </summary>
        public XmlDocument GetConfiguracionByCorreo(string correo)
        {
            XmlDocument doc = null;
            long lError = 0;
            string sError = "";

            try
            {
                GSQL bd = new GSQL(gsConexion);
                SqlCommand sqlCommand = bd.crearComando(ref lError, ref sError);
                SqlParameter p = null;
                sqlCommand.Parameters.Clear();
                sqlCommand.CommandType = CommandType.StoredProcedure;
                sqlCommand.CommandText = "Get_SimuladorByUsuario";
                p = sqlCommand.Parameters.Add("@iCorreo", SqlDbType.VarChar); p.Value = correo;
                doc = bd.sql_SeleccionRegistrosXMLExplicit(sqlCommand, ref lError, ref sError, false, false);

                if (lError != 0 || !doc.DocumentElement.HasChildNodes)
                {
                    Console.WriteLine("Error: XML=\"{0}\"", doc.InnerXml);
                    // The empty-result check takes precedence over lError, so a failed call that
                    // also returned no rows is reported as 1, which GetUsuarioByCorreo treats as a
                    // missing user.
                    if (!doc.DocumentElement.HasChildNodes)
                    {
                        doc.LoadXml("<RESPUESTA><ERROR>1</ERROR><DESCRIPCION>" + sError + "</DESCRIPCION></RESPUESTA>");
                    }
                    else
                    {
                        doc.LoadXml("<RESPUESTA><ERROR>" + lError + "</ERROR><DESCRIPCION>" + sError + "</DESCRIPCION></RESPUESTA>");
                    }
                }

                bd.closeConnection();
            }
            catch (Exception e)
            {
                // doc is null when the exception came before the query returned, so a fresh
                // document is created to hold the error.
                if (doc == null)
                    doc = new XmlDocument();
                doc.LoadXml("<RESPUESTA><ERROR>10002</ERROR><DESCRIPCION>" + "ERROR EJECUTANDO SENTENCIA GetConfiguracionByCorreo: " + e.Message + "</DESCRIPCION></RESPUESTA>");
            }

            return doc;
        }

        /// <summary>
        /// Inserts a user row holding only the email through Add_SimUsuarios. It returns RESPUESTA
        /// with ERROR 0 on success, the helper's code on failure, or 10002 when an exception is
        /// thrown.
        /// </summary>
        public XmlDocument AddUsuario (SimUsuarios u)
        {
            long lError = 0;
            string sError = "";

            XmlDocument doc = new XmlDocument();

            try
            {
                GSQL bd = new GSQL(gsConexion);
                SqlCommand sqlCommand = bd.crearComando(ref lError, ref sError);
                SqlParameter p = null;

                sqlCommand.Parameters.Clear();
                sqlCommand.CommandType = CommandType.StoredProcedure;
                sqlCommand.CommandText = "Add_SimUsuarios";
                p = sqlCommand.Parameters.Add("@iCorreo", SqlDbType.VarChar); p.Value = u.correo;
                bd.sql_EjecutaSPQuery(sqlCommand, ref lError, ref sError);

                if (lError != 0)
                {
                    doc.LoadXml("<RESPUESTA><ERROR>" + lError + "</ERROR><DESCRIPCION>" + sError + "</DESCRIPCION></RESPUESTA>");
                }
                else
                {
                    doc.LoadXml("<RESPUESTA><ERROR>0</ERROR><DESCRIPCION></DESCRIPCION></RESPUESTA>");
                }

                bd.closeConnection();
            }
            catch (Exception e)
            {
                Console.WriteLine("Error: {0}", e.Message);
                doc.LoadXml("<RESPUESTA><ERROR>10002</ERROR><DESCRIPCION>" + "ERROR EJECUTANDO SENTENCIA AddUsuario: " + e.Message + "</DESCRIPCION></RESPUESTA>");
            }

            return doc;
        }

        public ulong AddEncConfiguracion(SimEncConfiguraciones enc)
        {
            long lError = 0;
            string sError = "";
            bool bOk = true;
            ulong resultado;

            try
            {
                GSQL bd = new GSQL(gsConexion);
                SqlCommand sqlCommand = bd.crearTransaccion(ref lError, ref sError);
                SqlParameter p = null;

                sqlCommand.Parameters.Clear();
                sqlCommand.CommandType = CommandType.StoredProcedure;
                sqlCommand.CommandText = "Add_ConfiguracionesSim";
                p = sqlCommand.Parameters.Add("@iID_usuario", SqlDbType.Decimal); p.Value = enc.idUsuario;
                p = sqlCommand.Parameters.Add("@iDescripcionConf", SqlDbType.VarChar); p.Value = enc.descripcion;
                XmlDocument xmltemp = bd.sql_SeleccionRegistrosXMLExplicit(sqlCommand, ref lError, ref sError, false, false);

                if (lError == 0)
                {
                    // If the header call succeeds but returns no ID, no details are inserted and
                    // the transaction still commits, returning whatever enc.idConfiguracion
                    // already held.
                    if(xmltemp != null && xmltemp.SelectSingleNode("/RESPUESTA/row/@ID") != null)
                    {
                        // ulong.Parse throws on a non-numeric ID, and the catch below then returns
                        // 0.
                        enc.idConfiguracion = ulong.Parse(xmltemp.SelectSingleNode("/RESPUESTA/row/@ID").Value);
                        foreach (SimDetConfiguraciones conf in enc.configuraciones)
                        {
                            AddDecConfiguracion(enc, conf, sqlCommand, bd, ref lError, ref sError);
                            if (lError != 0)
                                break;
                        }
                    }
                }

                if (lError != 0)
                {
                    sqlCommand.Transaction.Rollback();
                    bOk = false;
                    resultado = 0;
                }
                else
                {
                    sqlCommand.Transaction.Commit();
                    resultado = enc.idConfiguracion;
                }

                bd.closeConnection();
            }
            catch (Exception e)
            {
                Console.WriteLine("Error: {0}", e.Message);
                bOk = false;
                resultado = 0;
            }

            return resultado;
        }

        /// <summary>
        /// Updates only the header's description for the given user and configuration id, leaving
        /// details untouched. Returns false when the helper reports an error or an exception is
        /// thrown.
        /// </summary>
        public bool UpdateEncConfiguracion(SimEncConfiguraciones enc)
        {
            long lError = 0;
            string sError = "";
            bool bOk = true;

            try
            {
                GSQL bd = new GSQL(gsConexion);
                SqlCommand sqlCommand = bd.crearComando(ref lError, ref sError);
                SqlParameter p = null;
                sqlCommand.Parameters.Clear();
                sqlCommand.CommandType = CommandType.StoredProcedure;
                sqlCommand.CommandText = "Update_ConfiguracionesSim";
                p = sqlCommand.Parameters.Add("@iID_usuario", SqlDbType.Decimal); p.Value = enc.idUsuario;
                p = sqlCommand.Parameters.Add("@iID_Configuracion", SqlDbType.Decimal); p.Value = enc.idConfiguracion;
                p = sqlCommand.Parameters.Add("@iDescripcionConf", SqlDbType.VarChar); p.Value = enc.descripcion;
                bd.sql_EjecutaSPQuery(sqlCommand, ref lError, ref sError);

                if (lError != 0)
                {
                    Console.WriteLine("Error: {0}", sError);
                    bOk = false;
                }

                bd.closeConnection();
            }
            catch (Exception e)
            {
                Console.WriteLine("Error: {0}", e.Message);
                bOk = false;
            }

            return bOk;
        }

        /// <summary>
        /// Inserts one detail using the caller's command, connection and transaction, so it neither
        /// opens nor closes anything. It clears the parameters first because the same command was
        /// just used for the header or the previous detail. Failures are reported through lError
        /// and sError, with 10002 for an exception, so the caller can decide to roll back.
        /// </summary>
        public bool AddDecConfiguracion(SimEncConfiguraciones enc, SimDetConfiguraciones conf, SqlCommand sqlCommand, GSQL bd, ref long lError, ref string sError)
        {
            bool bOk = true;

            try
            {
                SqlParameter p = null;
                sqlCommand.Parameters.Clear();
                sqlCommand.CommandType = CommandType.StoredProcedure;
                sqlCommand.CommandText = "Add_SimDetConfiguraciones";
                p = sqlCommand.Parameters.Add("@iID_usuario", SqlDbType.Decimal); p.Value = enc.idUsuario;
                p = sqlCommand.Parameters.Add("@iID_Configuracion", SqlDbType.Decimal); p.Value = enc.idConfiguracion;
                p = sqlCommand.Parameters.Add("@inValor", SqlDbType.Decimal); p.Value = conf.valor;
                p = sqlCommand.Parameters.Add("@imaxValor", SqlDbType.Decimal); p.Value = conf.maxValor;
                p = sqlCommand.Parameters.Add("@iminValor", SqlDbType.Decimal); p.Value = conf.minValor;
                p = sqlCommand.Parameters.Add("@istepValor", SqlDbType.Decimal); p.Value = conf.stepValor;
                p = sqlCommand.Parameters.Add("@isigla", SqlDbType.VarChar); p.Value = conf.sigla;
                p = sqlCommand.Parameters.Add("@inPrec", SqlDbType.Decimal); p.Value = conf.precision;
                p = sqlCommand.Parameters.Add("@imetodologia", SqlDbType.VarChar); p.Value = conf.metodologia;
                p = sqlCommand.Parameters.Add("@ivalorCargo", SqlDbType.Decimal); p.Value = conf.valorCargo;
                p = sqlCommand.Parameters.Add("@idescripcion", SqlDbType.VarChar); p.Value = conf.descripcion;
                // Only lError matters here; the returned XML is discarded.
                bd.sql_SeleccionRegistrosXMLExplicit(sqlCommand, ref lError, ref sError, false, false);

                if (lError != 0)
                {
                    Console.WriteLine("Error: {0}", sError);
                    bOk = false;
                }
            }
            catch (Exception e)
            {
                Console.WriteLine("Error: {0}", e.Message);
                lError = 10002;
                sError = e.Message;
                bOk = false;
            }

            return bOk;
        }

        /// <summary>
        /// Updates one detail row addressed by conf.id, without the user or configuration ids the
        /// insert needs, and returns false on a helper error or exception.
        /// </summary>
        public bool UpdateDecConfiguracion(SimDetConfiguraciones conf)
        {
            long lError = 0;
            string sError = "";
            bool bOk = true;

            try
            {
                GSQL bd = new GSQL(gsConexion);
                SqlCommand sqlCommand = bd.crearComando(ref lError, ref sError);
                SqlParameter p = null;
                sqlCommand.Parameters.Clear();
                sqlCommand.CommandType = CommandType.StoredProcedure;
                sqlCommand.CommandText = "Update_SimDetConfiguraciones";
                p = sqlCommand.Parameters.Add("@iID", SqlDbType.Decimal); p.Value = conf.id;
                p = sqlCommand.Parameters.Add("@inValor", SqlDbType.Decimal); p.Value = conf.valor;
                p = sqlCommand.Parameters.Add("@imaxValor", SqlDbType.Decimal); p.Value = conf.maxValor;
                p = sqlCommand.Parameters.Add("@iminValor", SqlDbType.Decimal); p.Value = conf.minValor;
                p = sqlCommand.Parameters.Add("@istepValor", SqlDbType.Decimal); p.Value = conf.stepValor;
                p = sqlCommand.Parameters.Add("@isigla", SqlDbType.VarChar); p.Value = conf.sigla;
                p = sqlCommand.Parameters.Add("@inPrec", SqlDbType.Decimal); p.Value = conf.precision;
                p = sqlCommand.Parameters.Add("@imetodologia", SqlDbType.VarChar); p.Value = conf.metodologia;
                p = sqlCommand.Parameters.Add("@ivalorCargo", SqlDbType.Decimal); p.Value = conf.valorCargo;
                p = sqlCommand.Parameters.Add("@idescripcion", SqlDbType.VarChar); p.Value = conf.descripcion;
                bd.sql_EjecutaSPQuery(sqlCommand, ref lError, ref sError);

                if (lError != 0)
                {
                    Console.WriteLine("Error: {0}", sError);
                    bOk = false;
                }

                bd.closeConnection();
            }
            catch (Exception e)
            {
                Console.WriteLine("Error: {0}", e.Message);
                bOk = false;
            }

            return bOk;
        }

        /// <summary>
        /// Unlike the lookup by email, this returns null instead of a RESPUESTA error document
        /// whenever the helper fails, the result has no rows, or an exception is thrown, so callers
        /// must check for null.
        /// </summary>
        public XmlDocument get_config_by_id(string id_config)
        {
            XmlDocument doc = null;
            long lError = 0;
            string sError = "";

            try
            {
                GSQL bd = new GSQL(gsConexion);
                SqlCommand sqlCommand = bd.crearComando(ref lError, ref sError);
                SqlParameter p = null;

                sqlCommand.Parameters.Clear();
                sqlCommand.CommandType = CommandType.StoredProcedure;
                sqlCommand.CommandText = "get_config_by_id";
                p = sqlCommand.Parameters.Add("@IDCONFIG", SqlDbType.VarChar); p.Value = id_config;
                doc = bd.sql_SeleccionRegistrosXMLExplicit(sqlCommand, ref lError, ref sError, false, false);

                if (lError != 0 || !doc.DocumentElement.HasChildNodes)
                    doc = null;

                bd.closeConnection();
            }
            catch (Exception)
            {
                doc = null;
            }

            return doc;
        }
    }
}
