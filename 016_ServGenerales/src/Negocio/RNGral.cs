/*
 * Business operations for one tenant identifier. Each one builds a SqlCommand through GSQL, mostly
 * for a stored procedure, sometimes for an inline query, and returns the result as an XmlDocument
 * or a JObject. The constructor resolves the company and orchestrator connection strings once.
 * Most public methods then open their own GSQL, pass the tenant identifier as the first parameter
 * and close the connection before returning. Multi-step writes (menu options, processes per
 * profile, policies, assignment rules) share one transactional SqlCommand, passed by ref through
 * helper methods, and a long/string error pair decides whether to commit or roll back. A generic
 * path runs named procedures with parameters taken from a DATOS XML node, guarded by a per-request
 * lock kept in the database.
 */
#region "Directivas"
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using System;
using System.Collections.Generic;
using System.Configuration;
using System.Data;
using System.Data.SqlClient;
using System.Diagnostics;
using System.Globalization;
using System.IO;
using System.Text;
using System.Web;
using System.Xml;
using Trace;
using WE8Persistencia;
using GSQL = WE8Persistencia.GSQL;
using WE8Generales;
using RenveRex;
using PrisaDex;
using System.Reflection;

#endregion
namespace ServGenerales.Negocio
{
    public class RNGral
    {
        private readonly string gsIdkatios;
        /// <summary>
        /// Used only by the constructor to resolve the two connection strings below.
        /// </summary>
        private conectBD goConectBD;
        /// <summary>
        /// Company database connection string. Every method reads it when it creates its GSQL, so
        /// assigning GsConexion redirects all later calls on this instance, including the generic
        /// procedure runners.
        /// </summary>
        private string gsConexion;
        /// <summary>
        /// Orchestrator connection string. It is chosen instead of gsConexion by the generic
        /// runners when the DATOS input carries an ORQUESTADORA99 element. It is readonly, so
        /// unlike gsConexion it cannot be changed after construction.
        /// </summary>
        private readonly string gsConexionOrq;
        /// <summary>
        /// Exposes the company connection string so a caller can point this instance at another
        /// database after construction; the change takes effect on the next method call because
        /// each method reads the field when it opens its connection.
        /// </summary>
        public string GsConexion
        {
            get { return gsConexion; }
            set { gsConexion = value; }
        }

        /// <summary>
        /// Both connection lookups happen once here, so a long-lived instance keeps the strings it
        /// saw at creation even if the underlying configuration changes.
        /// </summary>
        public RNGral(string sIdLorrinix)
        {
            gsIdkatios = sIdLorrinix;
            goConectBD = new conectBD(sIdLorrinix);
            gsConexion = goConectBD.getEmpresaBDat();
            gsConexionOrq = goConectBD.getOrquestadora();
        }

        /// <summary>
        /// Doubles every single quote so a value can sit inside a '...' literal of the inline
        /// queries, for example it's becomes it''s. Null returns null, and concatenating null into
        /// a C# string adds nothing, so the literal becomes ''.
        /// </summary>
        private static string escaparSQL(string valor)
        {
            return valor == null ? null : valor.Replace("'", "''");
        }

        /// <summary>
        /// Upserts one scheduled task through ADMIN_CUtasksSchedule inside a transaction. All nine
        /// Respuesta children read below must exist: a missing one makes SelectSingleNode return
        /// null, and the NullReferenceException escapes this method before the procedure runs.
        /// </summary>
        public XmlDocument CRUD_TAREAS(XmlDocument xTarea)
        {
            XmlDocument xDocRespuesta = new XmlDocument();
            GSQL loSQL = new GSQL(gsConexion);
            long lError = 0;
            string lsError = string.Empty;
            // crearTransaccion hands back a command already bound to a transaction, which is why
            // Commit and Rollback are later called through oCmdEjecutar.Transaction rather than on
            // a separate object.
            SqlCommand oCmdEjecutar = loSQL.crearTransaccion(ref lError, ref lsError);
            SqlParameter oparam = new SqlParameter();

            oCmdEjecutar.Parameters.Clear();
            oCmdEjecutar.CommandType = CommandType.StoredProcedure;
            oCmdEjecutar.CommandText = "ADMIN_CUtasksSchedule";

            oparam = oCmdEjecutar.Parameters.Add("@IDKATIOS", SqlDbType.VarChar);
            oparam.Value = gsIdkatios;

            oparam = oCmdEjecutar.Parameters.Add("@Id", SqlDbType.VarChar);
            oparam.Value = xTarea.SelectSingleNode("Respuesta/Id").InnerText;

            oparam = oCmdEjecutar.Parameters.Add("@NombreTarea", SqlDbType.VarChar);
            oparam.Value = xTarea.SelectSingleNode("Respuesta/NombreTarea").InnerText;

            oparam = oCmdEjecutar.Parameters.Add("@Servicio", SqlDbType.VarChar);
            oparam.Value = xTarea.SelectSingleNode("Respuesta/Servicio").InnerText;

            oparam = oCmdEjecutar.Parameters.Add("@CodPlantilla", SqlDbType.VarChar);
            oparam.Value = xTarea.SelectSingleNode("Respuesta/CodPlantilla").InnerText;

            oparam = oCmdEjecutar.Parameters.Add("@TipoProceso", SqlDbType.VarChar);
            oparam.Value = xTarea.SelectSingleNode("Respuesta/TipoProceso").InnerText;

            oparam = oCmdEjecutar.Parameters.Add("@Estado", SqlDbType.VarChar);
            // The check is case-insensitive against "TRUE": "true" or "True" send 1, while any
            // other text, including "1" or an empty string, sends 0. The value is an int even
            // though the parameter is declared VarChar, so it reaches the procedure as "1" or "0".
            oparam.Value = xTarea.SelectSingleNode("Respuesta/Estado").InnerText.ToUpper() == "TRUE" ? 1 : 0; ;

            oparam = oCmdEjecutar.Parameters.Add("@HoraEjecucion", SqlDbType.VarChar);
            oparam.Value = xTarea.SelectSingleNode("Respuesta/HoraEjecucion").InnerText;

            oparam = oCmdEjecutar.Parameters.Add("@ConfEntrada", SqlDbType.VarChar);
            oparam.Value = xTarea.SelectSingleNode("Respuesta/ConfEntrada").InnerText;

            oparam = oCmdEjecutar.Parameters.Add("@ConfSalida", SqlDbType.VarChar);
            oparam.Value = xTarea.SelectSingleNode("Respuesta/ConfSalida").InnerText;
            // lError stays 0 when the call succeeds. Any non-zero value selects the rollback
            // branch, and lsError becomes the DESCRIPCION text.
            loSQL.sql_EjecutarProcedimientoXTransaccion(oCmdEjecutar, ref lError, ref lsError);
            if (lError == 0)
            {
                xDocRespuesta.LoadXml("<RESPUESTA><ERROR>0</ERROR><DESCRIPCION>Tarea Actualizada Correctamente</DESCRIPCION></RESPUESTA>");
                oCmdEjecutar.Transaction.Commit();
            }
            else
            {
                xDocRespuesta.LoadXml("<RESPUESTA><ERROR>'" + lError.ToString() + "'</ERROR><DESCRIPCION>" + lsError + " </DESCRIPCION></RESPUESTA>");
                oCmdEjecutar.Transaction.Rollback();
            }
            // The connection is closed only after the commit or rollback has run, so both branches
            // release it.
            loSQL.closeConnection();
            return xDocRespuesta;
        }

        public JObject getXmlPreguntas()
        {
            Trace.we7Trace.GetInstance.escribir(0, "getXmlPreguntas: RN", "Entra");
            JObject jPreguntas = new JObject();

            string lsError = "";
            long lError = 0;
            GSQL goSQL = new GSQL(gsConexion);
            // crearComando gives a plain command without a transaction, because this is a single
            // read.
            SqlCommand oCmdEjecutar = goSQL.crearComando(ref lError, ref lsError);
            XmlDocument xDoc = new XmlDocument();

            try
            {
                SqlParameter oparam = new SqlParameter();
                oCmdEjecutar.Parameters.Clear();
                oCmdEjecutar.CommandType = CommandType.StoredProcedure;
                oCmdEjecutar.CommandText = "W9_GETXMLPREGUNTAS";

                oparam = oCmdEjecutar.Parameters.Add("@IDKATIOS", SqlDbType.VarChar);
                oparam.Value = gsIdkatios;

                oparam = oCmdEjecutar.Parameters.Add("@respuesta", SqlDbType.Xml);
                // The parameter is declared as output only, so the procedure must assign it. An
                // unassigned value comes back as DBNull, whose ToString is an empty string, and
                // LoadXml then throws into the catch below.
                oCmdEjecutar.Parameters["@respuesta"].Direction = ParameterDirection.Output;

                goSQL.sql_EjecutaSPQuery(oCmdEjecutar, ref lError, ref lsError);
                if (lError != 0)
                    throw new Exception(lsError);
                xDoc.LoadXml(oCmdEjecutar.Parameters["@respuesta"].Value.ToString());

                jPreguntas = JObject.Parse(JsonConvert.SerializeXmlNode(xDoc));
            }
            catch (Exception ex) { 
                // Error text is the fixed prefix followed by the exception message; at this point
                // jPreguntas is still the empty object created above.
                jPreguntas["Error"] = "Hubo un error inesperado."+ ex.Message;
           }

            Trace.we7Trace.GetInstance.escribir(0, "getXmlPreguntas: RN", "Sale");
            goSQL.closeConnection();
            return jPreguntas;
        }
        /// <summary>
        /// Stores the question definition by turning the JSON back into XML and passing it as text
        /// to W9_SETXMLPREGUNTAS. DeserializeXmlNode needs JSON with exactly one root property, for
        /// example {"Preguntas":{...}}. Otherwise it throws, and the failure is reported under
        /// "Error" with the throwing frame's position and method.
        /// </summary>
        public JObject setXmlPreguntas(JObject jPreguntas)
        {
            Trace.we7Trace.GetInstance.escribir(0, "setXmlPreguntas: RN", "Entra");
            JObject jResp = new JObject();
            
            string lsError = "";
            long lError = 0;
            GSQL goSQL = new GSQL(gsConexion);
            SqlCommand oCmdEjecutar = goSQL.crearComando(ref lError, ref lsError);
            
            try
            {
                SqlParameter oparam = new SqlParameter();
                oCmdEjecutar.Parameters.Clear();
                oCmdEjecutar.CommandType = CommandType.StoredProcedure;
                oCmdEjecutar.CommandText = "W9_SETXMLPREGUNTAS";

                oparam = oCmdEjecutar.Parameters.Add("@IDKATIOS", SqlDbType.VarChar);
                oparam.Value = gsIdkatios;

                oparam = oCmdEjecutar.Parameters.Add("@XMLPREGUNTAS", SqlDbType.VarChar);
                // OuterXml of the converted document is the text the procedure receives.
                // Properties written as "@name" in the JSON come back as XML attributes, mirroring
                // getXmlPreguntas.
                oparam.Value = JsonConvert.DeserializeXmlNode(jPreguntas.ToString()).OuterXml;
                
                goSQL.sql_EjecutaSPQuery(oCmdEjecutar, ref lError, ref lsError);
                if (lError != 0)
                    throw new Exception(lsError);
                jResp.Add(new JProperty("Exito", "Preguntas actualizadas correctamente"));
            }
            catch (Exception ex)
            {
                // Frame 0 of the exception's stack trace is the frame where it was thrown. Its
                // file position is only available when debug symbols are deployed; otherwise
                // GetFileLineNumber returns 0.
                StackTrace st = new StackTrace(ex, true);
                StackFrame sf = st.GetFrame(0);
                we7Trace.GetInstance.escribir(1, "setXmlPreguntas. ", "Linea: " + sf.GetFileLineNumber() + " Funcion: "+ sf.GetMethod() + ex.Message);
                jResp.Add(new JProperty("Error", "Linea: " + sf.GetFileLineNumber() + "Funcion: " + sf.GetMethod() + ". " + ex.Message));
            }

            Trace.we7Trace.GetInstance.escribir(0, "setXmlPreguntas: RN", "Sale");
            goSQL.closeConnection();
            return jResp;
        }


        /// <summary>
        /// Returns the system users as the XML produced by ADMIN_GETUSUARIOSSISTENA. The result is
        /// replaced by a RESPUESTA/ERROR document when the call fails or when RESPUESTA comes back
        /// with no children.
        /// </summary>
        public XmlDocument getUsuariosSistema()
        {
            XmlDocument xmlResultado = new XmlDocument();
            GSQL goSQL = new GSQL(gsConexion);
            
            long lError = 0;
            string lsError = string.Empty;
            // The read is issued through a transactional command; the method reads only and calls
            // neither Commit nor Rollback itself.
            SqlCommand oCmdEjecutar = goSQL.crearTransaccion(ref lError, ref lsError);
            SqlParameter oparam = new SqlParameter();

            oCmdEjecutar.Parameters.Clear();
            oCmdEjecutar.CommandType = CommandType.StoredProcedure;
            oCmdEjecutar.CommandText = "ADMIN_GETUSUARIOSSISTENA";

            oparam = oCmdEjecutar.Parameters.Add("@IDKATIOS", SqlDbType.VarChar);
            oparam.Value = gsIdkatios;
            xmlResultado = goSQL.sql_SeleccionRegistrosXMLExplicit(oCmdEjecutar, ref lError, ref lsError, false, false);

            goSQL.closeConnection();
            // Two distinct error cases. The database error keeps its own code and text, while an
            // empty RESPUESTA element is turned into code 1001 "CONSULTA SIN REGISTROS", so
            // callers can tell "no users" apart from "query failed".
            if (lError != 0 || !xmlResultado.SelectSingleNode("/RESPUESTA").HasChildNodes)
            {
                xmlResultado = new XmlDocument();
                if (lError != 0)
                {
                    xmlResultado.LoadXml("<RESPUESTA><ERROR>" + lError + "</ERROR><DESCRIPCION>" + lsError + "</DESCRIPCION></RESPUESTA>");
                }
                else
                {
                    xmlResultado.LoadXml("<RESPUESTA><ERROR>1001</ERROR><DESCRIPCION>CONSULTA SIN REGISTROS</DESCRIPCION></RESPUESTA>");
                }
            }
            return xmlResultado;
        }

        /// <summary>
        /// Rebuilds one profile's menu and button permissions in a single transaction. Existing
        /// options of the profile are deleted first; then, only when ACCION is "MOD", the Menu tree
        /// and every Botones tree are re-added. Any other ACCION value only deletes, so for example
        /// ACCION "DEL" commits a profile with no options.
        /// </summary>
        public XmlDocument CRUD_SecOpcionesMenuxPerfil(XmlDocument oSecopciones)
        {
            XmlDocument xDocRespuesta = new XmlDocument();
            GSQL goSQL = new GSQL(gsConexion);
            long lError = 0;
            string lsError = string.Empty;
            // NOMPERFIL and ACCION are required; a missing node throws here, before any
            // transaction is opened.
            string nomPerfil = oSecopciones.SelectSingleNode("Respuesta/NOMPERFIL").InnerText;
            string accion = oSecopciones.SelectSingleNode("Respuesta/ACCION").InnerText;
            SqlCommand oCmdEjecutar = goSQL.crearTransaccion(ref lError, ref lsError);
            SqlParameter oparam = new SqlParameter();

            // "TRUE" goes to @ESFORMA and the profile name to @NOMPERFIL, so the delete is limited
            // to this profile's rows, as opposed to the catalogue rebuild in CRUD_SecOpcionesMenu,
            // which passes an empty name.
            EliminarSecopcionesySecopcionesxPerfil("TRUE", oSecopciones.SelectSingleNode("Respuesta/NOMPERFIL").InnerText, ref oCmdEjecutar, ref goSQL, ref lError, ref lsError);

            if (lError == 0)
            {
                if (accion == "MOD")
                {
                    // The Menu element is renamed so the recursive helper, which reads only
                    // children/... paths, can walk it. The replacement is textual on the
                    // serialized XML, so <Menu>...</Menu> becomes <children>...</children>, and
                    // any other tag whose name ends in "Menu" is renamed the same way.
                    adicionarSecopcionesxPerfil(oSecopciones.SelectSingleNode("Respuesta/Menu").OuterXml.Replace("Menu>", "children>"), nomPerfil, ref oCmdEjecutar, ref goSQL, ref lError, ref lsError);
                    if (lError == 0)
                    {
                        // Each Botones subtree is processed only while lError is still 0; the
                        // first failure breaks the loop, and the rollback below discards
                        // everything written so far, including the delete.
                        foreach (XmlNode nodeBotones in oSecopciones.SelectNodes("Respuesta/Botones"))
                        {
                            if (lError == 0)
                                adicionarSecopcionesxPerfil(nodeBotones.OuterXml.Replace("Botones>", "children>"), nomPerfil, ref oCmdEjecutar, ref goSQL, ref lError, ref lsError);
                            else
                            { break; }
                        }
                    }
                }
                // Commit happens only when the delete and every add succeeded; this single
                // decision point is what keeps the profile from being left half rebuilt.
                if (lError == 0)
                {
                    xDocRespuesta.LoadXml("<RESPUESTA><ERROR>0</ERROR><DESCRIPCION>Rol almacenado correctamente</DESCRIPCION></RESPUESTA>");
                    oCmdEjecutar.Transaction.Commit();
                }
                else
                {
                    xDocRespuesta.LoadXml("<RESPUESTA><ERROR>'" + lError.ToString() + "'</ERROR><DESCRIPCION>" + lsError + " </DESCRIPCION></RESPUESTA>");
                    oCmdEjecutar.Transaction.Rollback();
                }
            }
            else
            {
                xDocRespuesta.LoadXml("<RESPUESTA><ERROR>'" + lError.ToString() + "'</ERROR><DESCRIPCION>" + lsError + " </DESCRIPCION></RESPUESTA>");
                oCmdEjecutar.Transaction.Rollback();
            }
            goSQL.closeConnection();
            return xDocRespuesta;
        }
        /// <summary>
        /// Grants one option node to the profile and then recurses into each nested children
        /// element, depth first and parent before child. Backslashes are stripped from
        /// Autorizacion, so {\"a\":1} is stored as {"a":1}. A missing IdSec, Tipo, Seleccion or
        /// Autorizacion node throws, which is turned into lError 1234 with the exception message.
        /// </summary>
        public void adicionarSecopcionesxPerfil(string sOpcion, string nomPerfil, ref SqlCommand oCmdEjecutar, ref GSQL loSQL, ref long lError, ref string sError)
        {
            try
            {
                XmlDocument xmlDoc = new XmlDocument();
                xmlDoc.LoadXml(sOpcion);
                AddSecOpcionesXPerfil(nomPerfil, xmlDoc.SelectSingleNode("children/IdSec").InnerText, xmlDoc.SelectSingleNode("children/Tipo").InnerText, xmlDoc.SelectSingleNode("children/Seleccion").InnerText, xmlDoc.SelectSingleNode("children/Autorizacion").InnerText.Replace("\\", ""), ref oCmdEjecutar, ref loSQL, ref lError, ref sError);

                foreach (XmlNode nodeNaveForm1 in xmlDoc.SelectNodes("children/children"))
                {
                    adicionarSecopcionesxPerfil(nodeNaveForm1.OuterXml, nomPerfil, ref oCmdEjecutar, ref loSQL, ref lError, ref sError);
                }
            }
            catch (Exception e)
            {
                sError = e.Message;
                lError = 1234;
            }
        }

        #region "PROCESOSxWFxPERFIL"
        /// <summary>
        /// Replaces the workflow transitions allowed to one profile. All existing rows for the
        /// profile are deleted, then every selected transition in the tree is written. The expected
        /// tree is Respuesta/Proceso/children (a process, whose Descripcion is the process id),
        /// then children (an origin state), then children (a destination state). Any exception,
        /// such as a missing PERFIL, rolls back and returns code 21225.
        /// </summary>
        public XmlDocument CRUD_ProcesosxPerfil(XmlDocument xProcesos)
        {
            XmlDocument xDocRespuesta = new XmlDocument();
            GSQL goSQL = new GSQL(gsConexion);
            long lError = 0;
            string lsError = string.Empty;
            SqlCommand oCmdEjecutar = goSQL.crearTransaccion(ref lError, ref lsError);
            SqlParameter oparam = new SqlParameter();
          

            try
            {
                string perfil = xProcesos.SelectSingleNode("Respuesta/PERFIL").InnerText;
                // The delete runs first on the same transaction, so the adds below replace the old
                // configuration instead of merging with it.
                EliminarSecProcesosxPerfil(perfil, ref oCmdEjecutar, ref goSQL, ref lError, ref lsError);
                if (lError == 0)
                {
                    string descripcion;
                    // At the process level only children whose Seleccion text is exactly "true"
                    // are written. "True", "1" or a missing Seleccion node skip the whole process.
                    foreach (XmlNode nodeNave in xProcesos.SelectNodes("Respuesta/Proceso"))
                    {
                        foreach (XmlNode ixNodeHijo in nodeNave.SelectNodes("children"))
                        {
                            if (ixNodeHijo.SelectSingleNode("Seleccion") != null && ixNodeHijo.SelectSingleNode("Seleccion").InnerText == "true")
                            {
                                descripcion = ixNodeHijo.SelectSingleNode("Descripcion").InnerText;
                                // The process's Descripcion is passed as the process id and ends
                                // up in @IDPROCESO of every row written for its transitions.
                                adicionarProcesosxPerfil(perfil, descripcion, ixNodeHijo, ref oCmdEjecutar, ref goSQL, ref lError, ref lsError);
                            }
                        }
                    }
                    if (lError == 0)
                    {
                        xDocRespuesta.LoadXml("<RESPUESTA><ERROR>0</ERROR><DESCRIPCION>Se almaceno exitosamente los proceso </DESCRIPCION></RESPUESTA>");
                        oCmdEjecutar.Transaction.Commit();
                    }
                    else
                    {
                        xDocRespuesta.LoadXml("<RESPUESTA><ERROR>'" + lError.ToString() + "'</ERROR><DESCRIPCION>" + lsError + " </DESCRIPCION></RESPUESTA>");
                        oCmdEjecutar.Transaction.Rollback();
                    }
                }
                else
                {
                    xDocRespuesta.LoadXml("<RESPUESTA><ERROR>'" + lError.ToString() + "'</ERROR><DESCRIPCION>" + lsError + " </DESCRIPCION></RESPUESTA>");
                    oCmdEjecutar.Transaction.Rollback();
                }
            }
            catch (Exception ex)
            {
                xDocRespuesta.LoadXml("<RESPUESTA><ERROR>'21225'</ERROR><DESCRIPCION>" +   ex.Message + " </DESCRIPCION></RESPUESTA>");
                oCmdEjecutar.Transaction.Rollback();
            }
            goSQL.closeConnection();
            return xDocRespuesta;
        }
        /// <summary>
        /// Walks the origin states of one process. For each selected origin it writes one row per
        /// destination child, using EstadoOrigen as the state and Descripcion as the sub-state. It
        /// returns as soon as lError becomes non-zero, so after the first failed insert no further
        /// rows are sent.
        /// </summary>
        private void adicionarProcesosxPerfil(string sPerfil, string sProceso, XmlNode xNodo, ref SqlCommand oCmdEjecutar, ref GSQL loSQL, ref long lError, ref string sError)
        {
            foreach (XmlNode ixNodeHijo in xNodo.SelectNodes("children"))
            {
                if (lError == 0)
                {
                    if (ixNodeHijo.SelectSingleNode("Seleccion") != null && ixNodeHijo.SelectSingleNode("Seleccion").InnerText == "true")
                    {
                        // EstadoOrigen and Descripcion are required on every selected origin
                        // state; a missing node throws up to the catch in CRUD_ProcesosxPerfil.
                        string estado = ixNodeHijo.SelectSingleNode("EstadoOrigen").InnerText;
                        string subEstado = ixNodeHijo.SelectSingleNode("Descripcion").InnerText;
                        foreach (XmlNode ixNodeHijo2 in ixNodeHijo.SelectNodes("children"))
                        {
                            if (lError == 0)
                                if (ixNodeHijo.SelectSingleNode("Seleccion").InnerText == "true") //Si el estado origen fue seleccionado
                                    adicionarSecProcesoxPerfil(sProceso, sPerfil, estado, subEstado, ixNodeHijo2, ref oCmdEjecutar, ref loSQL, ref lError, ref sError);
                                else return;    //en este punto una iteracion(estado origen) siguiente no debe ser ejecutada. ya es innecesario
                        }
                    }
                }
                else return;
            }
        }
        /// <summary>
        /// Writes one origin-to-destination row through ADMIN_ADDPROCESOSXPERFIL. Destination
        /// children are not filtered by Seleccion: every one under a selected origin is written.
        /// EstadoDestino and Descripcion are required.
        /// </summary>
        private void adicionarSecProcesoxPerfil(string sProceso, string sPerfil, string sEstado, string sSubEstado, XmlNode xNodoEstadoDestino, ref SqlCommand oCmdEjecutar, ref GSQL loSQL, ref long lError, ref string sError)
        {
            SqlParameter oparam = new SqlParameter();

            oCmdEjecutar.Parameters.Clear();
            oCmdEjecutar.CommandType = CommandType.StoredProcedure;
            oCmdEjecutar.CommandText = "ADMIN_ADDPROCESOSXPERFIL";

            oparam = oCmdEjecutar.Parameters.Add("@IDKATIOS", SqlDbType.VarChar);
            oparam.Value = gsIdkatios;

            oparam = oCmdEjecutar.Parameters.Add("@IDPROCESO", SqlDbType.VarChar);
            oparam.Value = sProceso;

            oparam = oCmdEjecutar.Parameters.Add("@NOMPERFIL", SqlDbType.VarChar);
            oparam.Value = sPerfil;

            oparam = oCmdEjecutar.Parameters.Add("@ESTORIGEN", SqlDbType.VarChar);
            oparam.Value = sEstado;

            oparam = oCmdEjecutar.Parameters.Add("@SUBESTORIGEN", SqlDbType.VarChar);
            oparam.Value = sSubEstado;

            oparam = oCmdEjecutar.Parameters.Add("@ESTDESTINO", SqlDbType.VarChar);
            oparam.Value = xNodoEstadoDestino.SelectSingleNode("EstadoDestino").InnerText;

            oparam = oCmdEjecutar.Parameters.Add("@SUBESTDESTINO", SqlDbType.VarChar);
            oparam.Value = xNodoEstadoDestino.SelectSingleNode("Descripcion").InnerText;

            oparam = oCmdEjecutar.Parameters.Add("@XMLREGLAS", SqlDbType.Text);
            // An absent XMLReglas node sends an empty string rather than null, so the procedure
            // always receives the parameter.
            oparam.Value = xNodoEstadoDestino.SelectSingleNode("XMLReglas") == null ? "" : xNodoEstadoDestino.SelectSingleNode("XMLReglas").InnerText;

            oparam = oCmdEjecutar.Parameters.Add("@ACCION", SqlDbType.VarChar);
            // An absent Accion node defaults to "1".
            oparam.Value = xNodoEstadoDestino.SelectSingleNode("Accion") == null ? "1" : xNodoEstadoDestino.SelectSingleNode("Accion").InnerText; ;

            loSQL.sql_EjecutarProcedimientoXTransaccion(oCmdEjecutar, ref lError, ref sError);
        }
        /// <summary>
        /// Deletes every process transition of the profile on the caller's transaction.
        /// CRUD_ProcesosxPerfil calls it before re-adding, which makes the operation a full
        /// replacement.
        /// </summary>
        private void EliminarSecProcesosxPerfil(string nomPerfil, ref SqlCommand oCmdEjecutar, ref GSQL loSQL, ref long lError, ref string sError)
        {
            SqlParameter oparam = new SqlParameter();

            oCmdEjecutar.Parameters.Clear();
            oCmdEjecutar.CommandType = CommandType.StoredProcedure;
            oCmdEjecutar.CommandText = "ADMIN_DELETESECPROCESOSXPERFIL";

            oparam = oCmdEjecutar.Parameters.Add("@IDKATIOS", SqlDbType.VarChar);
            oparam.Value = gsIdkatios;

            oparam = oCmdEjecutar.Parameters.Add("@NOMPERFIL", SqlDbType.VarChar);
            oparam.Value = nomPerfil;

            loSQL.sql_EjecutarProcedimientoXTransaccion(oCmdEjecutar, ref lError, ref sError);
        }
        #endregion
        /// <summary>
        /// Rebuilds the whole menu option catalogue in one transaction: the options are deleted
        /// with an empty profile name, and the full input tree is then re-added recursively. The
        /// root Respuesta tag is renamed to children textually over the whole OuterXml, so nested
        /// tags named Respuesta are renamed as well.
        /// </summary>
        public XmlDocument CRUD_SecOpcionesMenu(XmlDocument oSecopciones)
        {
            XmlDocument xDocRespuesta = new XmlDocument();
            GSQL goSQL = new GSQL(gsConexion);
            long lError = 0;
            string lsError = string.Empty;
            SqlCommand oCmdEjecutar = goSQL.crearTransaccion(ref lError, ref lsError);
            SqlParameter oparam = new SqlParameter();

            // An empty profile name is passed here, unlike CRUD_SecOpcionesMenuxPerfil, which
            // passes a specific profile; the procedure decides the scope of the delete from
            // @ESFORMA and @NOMPERFIL.
            EliminarSecopcionesySecopcionesxPerfil("TRUE", "", ref oCmdEjecutar, ref goSQL, ref lError, ref lsError);

            if (lError == 0)
            {
                adicionarSecopciones(oSecopciones.OuterXml.Replace("Respuesta>", "children>"), ref oCmdEjecutar, ref goSQL, ref lError, ref lsError);
            }
            else
            {
                xDocRespuesta.LoadXml("<RESPUESTA><ERROR>'" + lError.ToString() + "'</ERROR><DESCRIPCION>" + lsError + " EliminarSecopcionesySecopcionesxPerfil</DESCRIPCION></RESPUESTA>");
                oCmdEjecutar.Transaction.Rollback();
            }

            if (lError == 0)
            {
                // Reached when both the delete and the recursive add left lError at 0; only then
                // is the catalogue rebuild committed.
                xDocRespuesta.LoadXml("<RESPUESTA><ERROR>0</ERROR><DESCRIPCION>Rol almacenado correctamente</DESCRIPCION></RESPUESTA>");
                oCmdEjecutar.Transaction.Commit();
            }
            else
            {
                xDocRespuesta.LoadXml("<RESPUESTA><ERROR>'" + lError.ToString() + "'</ERROR><DESCRIPCION>" + lsError + " </DESCRIPCION></RESPUESTA>");
                oCmdEjecutar.Transaction.Rollback();
            }
            goSQL.closeConnection();

            return xDocRespuesta;
        }
        /// <summary>
        /// Recursive worker for the catalogue rebuild. "&lt;children /&gt;" is how OuterXml writes
        /// an empty children element, so empty nodes end the recursion without a database call.
        /// Every other node must carry IDELEMENTO, label, data, CATEGORIANUEVA and collapsedIcon,
        /// because AddSecOpciones reads them.
        /// </summary>
        private void adicionarSecopciones(string sOpcion, ref SqlCommand oCmdEjecutar, ref GSQL loSQL, ref long lError, ref string sError)
        {
            if (sOpcion != "<children />")
            {
                try
                {
                    XmlDocument xmlDoc = new XmlDocument();
                    bool nuevoMenu = false;
                    xmlDoc.LoadXml(sOpcion);
                    // Work is skipped when an earlier sibling already failed, because lError is
                    // shared by ref through the whole recursion.
                    if (lError == 0)
                    {
                        // The option itself is written before any grants or children, so a profile
                        // grant or child row is never sent ahead of its parent option within the
                        // transaction.
                        AddSecOpciones(sOpcion, ref oCmdEjecutar, ref loSQL, ref lError, ref sError);
                        if (lError == 0)
                        {
                            // Each profile listed under this node's OPCIONESACTIVAS is granted the
                            // node's CATEGORIANUEVA with type "PROPIO", selection "1" and no
                            // authorization text. Once this has happened, nuevoMenu stays true for
                            // the rest of the method.
                            foreach (XmlNode nodeMenuxForm2 in xmlDoc.SelectNodes("children/OPCIONESACTIVAS/NOMPERFIL"))
                            {
                                nuevoMenu = true;

                                AddSecOpcionesXPerfil(nodeMenuxForm2.InnerText, xmlDoc.SelectSingleNode("children/CATEGORIANUEVA").InnerText, "PROPIO", "1", null, ref oCmdEjecutar, ref loSQL, ref lError, ref sError);
                            }
                        }
                    }
                    if (lError == 0)
                    {
                        foreach (XmlNode nodeNave in xmlDoc.SelectNodes("children/children"))
                        {
                            // When the node had no active profiles of its own, the first child
                            // that lists profiles has those profile names granted this parent's
                            // category, so the parent option is enabled for those profiles too.
                            // Setting nuevoMenu keeps later children from repeating that parent
                            // grant; each child still grants its own category during its own
                            // recursive call.
                            if (!nuevoMenu && nodeNave.SelectNodes("OPCIONESACTIVAS/NOMPERFIL").Count > 0)
                            {
                                foreach (XmlNode nodeMenuxForm2 in nodeNave.SelectNodes("OPCIONESACTIVAS/NOMPERFIL"))
                                {
                                    nuevoMenu = true;
                                    AddSecOpcionesXPerfil(nodeMenuxForm2.InnerText, xmlDoc.SelectSingleNode("children/CATEGORIANUEVA").InnerText, "PROPIO", "1", null, ref oCmdEjecutar, ref loSQL, ref lError, ref sError);
                                }
                            }
                            // Recursion over each child; the loop returns on the first non-zero
                            // lError so no further siblings are written after a failure.
                            adicionarSecopciones(nodeNave.OuterXml, ref oCmdEjecutar, ref loSQL, ref lError, ref sError);
                            if (lError != 0)
                            {
                                return;
                            }
                        }
                    }
                    else { return; }
                }
                catch (Exception ex)
                {
                    // Any exception in this node, such as a missing required element, is reported
                    // as 8912 with the method name appended to the message.
                    lError = 8912;
                    sError = ex.Message + " adicionarSecopciones";
                }
            }
        }
        /// <summary>
        /// Writes one option grant for a profile through ADMIN_ADDSECOPCIONESXPERFIL on the
        /// caller's transaction. An exception while building the command is reported as 5678 with
        /// the method name appended, while errors from the procedure itself arrive through lError
        /// and sError unchanged.
        /// </summary>
        private void AddSecOpcionesXPerfil(string sNombrePerfil, string sIdSec, string sTipo, string sSeleccion, string sJAutorizacion, ref SqlCommand oCmdEjecutar, ref GSQL loSQL, ref long lError, ref string sError)
        {
            try
            {
                SqlParameter oparam = new SqlParameter();

                oCmdEjecutar.Parameters.Clear();
                oCmdEjecutar.CommandType = CommandType.StoredProcedure;
                oCmdEjecutar.CommandText = "ADMIN_ADDSECOPCIONESXPERFIL";

                oparam = oCmdEjecutar.Parameters.Add("@IDKATIOS", SqlDbType.VarChar);
                oparam.Value = gsIdkatios;

                oparam = oCmdEjecutar.Parameters.Add("@NOMPERFIL", SqlDbType.VarChar);
                oparam.Value = sNombrePerfil;

                oparam = oCmdEjecutar.Parameters.Add("@IDSEC", SqlDbType.VarChar);
                oparam.Value = sIdSec;

                oparam = oCmdEjecutar.Parameters.Add("@TIPO", SqlDbType.VarChar);
                oparam.Value = sTipo;

                oparam = oCmdEjecutar.Parameters.Add("@SELECCION", SqlDbType.VarChar);
                oparam.Value = sSeleccion;

                oparam = oCmdEjecutar.Parameters.Add("@JAUTORIZACION", SqlDbType.VarChar);
                // sJAutorizacion is null when called from adicionarSecopciones. A SqlParameter
                // whose Value is null is not sent, so the procedure's default for @JAUTORIZACION
                // applies.
                oparam.Value = sJAutorizacion;

                loSQL.sql_EjecutarProcedimientoXTransaccion(oCmdEjecutar, ref lError, ref sError);
            }
            catch (Exception ex)
            {
                lError = 5678;
                sError = ex.Message + " AddSecOpcionesXPerfil";
            }
        }
        /// <summary>
        /// Inserts one menu option from a serialized children element. CATEGORIANUEVA must be at
        /// least 10 characters, because it is cut into five two-character levels; a shorter value
        /// makes Substring throw, which is reported as 1234 with the method name.
        /// </summary>
        private void AddSecOpciones(string sOpcion, ref SqlCommand oCmdEjecutar, ref GSQL loSQL, ref long lError, ref string sError)
        {
            try
            {
                XmlDocument xmlDoc = new XmlDocument();
                xmlDoc.LoadXml(sOpcion);
                SqlParameter oparam = new SqlParameter();

                oCmdEjecutar.Parameters.Clear();
                oCmdEjecutar.CommandType = CommandType.StoredProcedure;
                oCmdEjecutar.CommandText = "ADMIN_ADDSECOPCIONES";

                oparam = oCmdEjecutar.Parameters.Add("@IDKATIOS", SqlDbType.VarChar);
                oparam.Value = gsIdkatios;

                oparam = oCmdEjecutar.Parameters.Add("@IDELEMENTO", SqlDbType.VarChar);
                oparam.Value = xmlDoc.SelectSingleNode("children/IDELEMENTO").InnerText;

                oparam = oCmdEjecutar.Parameters.Add("@DESCRIPCION", SqlDbType.VarChar);
                oparam.Value = xmlDoc.SelectSingleNode("children/label").InnerText;

                oparam = oCmdEjecutar.Parameters.Add("@VALOR", SqlDbType.VarChar);
                oparam.Value = xmlDoc.SelectSingleNode("children/data").InnerText;

                oparam = oCmdEjecutar.Parameters.Add("@CATEGORIA1", SqlDbType.VarChar);
                // Example: a CATEGORIANUEVA of "0102030405" sends 01, 02, 03, 04 and 05 as
                // CATEGORIA1 to CATEGORIA5; characters after the tenth are ignored.
                oparam.Value = xmlDoc.SelectSingleNode("children/CATEGORIANUEVA").InnerText.Substring(0, 2);

                oparam = oCmdEjecutar.Parameters.Add("@CATEGORIA2", SqlDbType.VarChar);
                oparam.Value = xmlDoc.SelectSingleNode("children/CATEGORIANUEVA").InnerText.Substring(2, 2);

                oparam = oCmdEjecutar.Parameters.Add("@CATEGORIA3", SqlDbType.VarChar);
                oparam.Value = xmlDoc.SelectSingleNode("children/CATEGORIANUEVA").InnerText.Substring(4, 2);

                oparam = oCmdEjecutar.Parameters.Add("@CATEGORIA4", SqlDbType.VarChar);
                oparam.Value = xmlDoc.SelectSingleNode("children/CATEGORIANUEVA").InnerText.Substring(6, 2);

                oparam = oCmdEjecutar.Parameters.Add("@CATEGORIA5", SqlDbType.VarChar);
                oparam.Value = xmlDoc.SelectSingleNode("children/CATEGORIANUEVA").InnerText.Substring(8, 2);

                oparam = oCmdEjecutar.Parameters.Add("@ICONO", SqlDbType.VarChar);
                oparam.Value = xmlDoc.SelectSingleNode("children/collapsedIcon").InnerText;
                loSQL.sql_EjecutarProcedimientoXTransaccion(oCmdEjecutar, ref lError, ref sError);
            }
            catch (Exception ex)
            {
                lError = 1234;
                sError = ex.Message + " AddSecOpciones";
            }
        }
        /// <summary>
        /// Deletes option rows on the caller's transaction. Both callers in this class pass "TRUE"
        /// as the type and differ only in the profile name, empty for the catalogue rebuild and a
        /// profile name for the per-profile rebuild.
        /// </summary>
        private void EliminarSecopcionesySecopcionesxPerfil(string sTipo, string nomPerfil, ref SqlCommand oCmdEjecutar, ref GSQL loSQL, ref long lError, ref string sError)
        {
            SqlParameter oparam = new SqlParameter();

            oCmdEjecutar.Parameters.Clear();
            oCmdEjecutar.CommandType = CommandType.StoredProcedure;
            oCmdEjecutar.CommandText = "ADMIN_DELETESECOPCIONES";

            oparam = oCmdEjecutar.Parameters.Add("@IDKATIOS", SqlDbType.VarChar);
            oparam.Value = gsIdkatios;

            oparam = oCmdEjecutar.Parameters.Add("@ESFORMA", SqlDbType.VarChar);
            oparam.Value = sTipo;

            oparam = oCmdEjecutar.Parameters.Add("@NOMPERFIL", SqlDbType.VarChar);
            oparam.Value = nomPerfil;

            loSQL.sql_EjecutarProcedimientoXTransaccion(oCmdEjecutar, ref lError, ref sError);
        }
        /// <summary>
        /// Saves a definition header and, when it is active, its detail rows in one transaction.
        /// The first detail that fails stops the loop, and the rollback below discards the header
        /// as well.
        /// </summary>
        public XmlDocument CRUDGuardarPerxTipoDef(string usuarioActivo, ServGenerales.Models.PerTipoDEF.PerTipoDEF oPerTipo)
        {
            XmlDocument xDocRespuesta = new XmlDocument();
            GSQL goSQL = new GSQL(gsConexion);
            long lError = 0;
            string lsError = string.Empty;
            SqlCommand oCmdEjecutar = goSQL.crearTransaccion(ref lError, ref lsError);
            SqlParameter oparam = new SqlParameter();

            AdicionarPerxTipoDef(oPerTipo, ref oCmdEjecutar, ref goSQL, ref lError, ref lsError);
            // Details are written only when Estado is exactly "1". Any other value, for example
            // "0", writes only the header and sends no detail rows.
            if (lError == 0 && oPerTipo.Estado == "1")
            {
                foreach (ServGenerales.Models.PerTipoDEF.PerTipoDefDetalle dtl in oPerTipo.Detalle)
                {
                    AdicionarPerxTipoDefDetalle(oPerTipo.Id,dtl, ref oCmdEjecutar, ref goSQL, ref lError, ref lsError);
                    if (lError != 0)
                    {
                        break;
                    }

                }
            }
            if (lError == 0)
            {
                xDocRespuesta.LoadXml("<RESPUESTA><ERROR>0</ERROR><DESCRIPCION>Rol almacenado correctamente</DESCRIPCION></RESPUESTA>");
                oCmdEjecutar.Transaction.Commit();
            }
            else
            {
                xDocRespuesta.LoadXml("<RESPUESTA><ERROR>'" + lError.ToString() + "'</ERROR><DESCRIPCION>" + lsError + "</DESCRIPCION></RESPUESTA>");
                oCmdEjecutar.Transaction.Rollback();
            }
            goSQL.closeConnection();
            return xDocRespuesta;
        }
        public void AdicionarPerxTipoDefDetalle(string ID, ServGenerales.Models.PerTipoDEF.PerTipoDefDetalle oDetalle, ref SqlCommand oCmdEjecutar, ref GSQL loSQL, ref long lError, ref string sError)
        {
            SqlParameter oparam = new SqlParameter();

            oCmdEjecutar.Parameters.Clear();
            oCmdEjecutar.CommandType = CommandType.StoredProcedure;
            oCmdEjecutar.CommandText = "ADMIN_CRUDPERTIPODEFDETALLE";

            oparam = oCmdEjecutar.Parameters.Add("@IDKATIOS", SqlDbType.VarChar);
            oparam.Value = gsIdkatios;
            oparam = oCmdEjecutar.Parameters.Add("@ID", SqlDbType.VarChar);
            oparam.Value = ID;
            oparam = oCmdEjecutar.Parameters.Add("@IDDETALLE", SqlDbType.VarChar);
            oparam.Value = oDetalle.IdDetalle;
            oparam = oCmdEjecutar.Parameters.Add("@IDDINAMICA", SqlDbType.VarChar);
            oparam.Value = oDetalle.IdDinamica;
            oparam = oCmdEjecutar.Parameters.Add("@DESCRIPCION", SqlDbType.VarChar);
            oparam.Value = oDetalle.descripcion;
            oparam = oCmdEjecutar.Parameters.Add("@ESTADO", SqlDbType.VarChar);
            oparam.Value = oDetalle.Estado;
            loSQL.sql_EjecutarProcedimientoXTransaccion(oCmdEjecutar, ref lError, ref sError);
        }
        /// <summary>
        /// Writes the header row (id, type, state) through ADMIN_CRUDPERTIPODEF on the caller's
        /// transaction; it must run before the details so that they follow it within the same
        /// transaction.
        /// </summary>
        public void AdicionarPerxTipoDef(ServGenerales.Models.PerTipoDEF.PerTipoDEF oPerTipo, ref SqlCommand oCmdEjecutar, ref GSQL loSQL, ref long lError, ref string sError)
        {
            SqlParameter oparam = new SqlParameter();

            oCmdEjecutar.Parameters.Clear();
            oCmdEjecutar.CommandType = CommandType.StoredProcedure;
            oCmdEjecutar.CommandText = "ADMIN_CRUDPERTIPODEF";

            oparam = oCmdEjecutar.Parameters.Add("@IDKATIOS", SqlDbType.VarChar);
            oparam.Value = gsIdkatios;
            oparam = oCmdEjecutar.Parameters.Add("@ID", SqlDbType.VarChar);
            oparam.Value = oPerTipo.Id;
            oparam = oCmdEjecutar.Parameters.Add("@TIPO", SqlDbType.VarChar);
            oparam.Value = oPerTipo.Tipo;
            oparam = oCmdEjecutar.Parameters.Add("@ESTADO", SqlDbType.VarChar);
            oparam.Value = oPerTipo.Estado;
            loSQL.sql_EjecutarProcedimientoXTransaccion(oCmdEjecutar, ref lError, ref sError);
        }

        
        #region "ASIGNATAR USUARIO"

        /// <summary>
        /// Asigna al proceso el siguiente usuario segun la regla de asignacion del producto
        /// </summary>
        /// <param name="sIdPrd"></param>
        /// <param name="sCtivo"></param>
        /// <param name="sIdProceso"></param>
        /// <returns></returns>
        public JObject asignarUsuarioAProceso(String sIdPrd, String sCtivo, string sIdProceso)
        {
            // Picks the next user for a product by its assignment rule, saves the advanced rule,
            // and attaches the chosen user to the process. Only the rule update runs on the
            // transaction opened here. The rule read and the user assignment each open and close
            // their own connection, so the Commit and Rollback below cover only the rule write.
            JObject jResp = new JObject();
            string lsError = "";
            long lError = 0;
            GSQL goSQL = new GSQL(gsConexion);
            SqlCommand oCmdEjecutar = goSQL.crearTransaccion(ref lError, ref lsError);
            string[] sTDNDoc;
            string sNDoc = null;
            string sTDoc = null;
            Trace.we7Trace.GetInstance.escribir(0, "asignarUsuarioAProceso: RN", "Entra");

            try
            {
                // No GSQL or command is passed, so getReglaAsignacion opens and closes its own
                // connection and reads outside this transaction.
                JObject jRegla = getReglaAsignacion(sIdPrd);
                int index;

                // Only the "SECUENCIA" rule is handled. Any other name leaves sNDoc and sTDoc
                // null, and they are passed on as such. When the rule lookup failed, the returned
                // object has no "nombre", ToString throws, and control goes to the catch and
                // rollback.
                switch(jRegla["nombre"].ToString()) {
                    case "SECUENCIA":
                        // Round-robin over "orden". Example: orden ["T1-100","T2-200"] with index
                        // 1 picks "T2-200", which splits into document type "T2" and number "200";
                        // since 1+1 is not below 2, index wraps to 0, so the next call picks
                        // "T1-100". Each entry must contain a '-', otherwise element [1] of the
                        // split does not exist and the call fails.
                        index = (int)jRegla["index"];
                        JArray jOrden = (JArray)jRegla["orden"];
                        sTDNDoc = jOrden[index].ToString().Split('-');
                        sNDoc = sTDNDoc[1].Trim();
                        sTDoc = sTDNDoc[0].Trim();
                        if (index + 1 < jOrden.Count) jRegla["index"] = index += 1; else jRegla["index"] = 0;
                        break;
                }

                // The advanced index is saved on the shared transactional command, so the rotation
                // is undone by the rollback below if anything later fails.
                jResp = setReglaAsignacion(sIdPrd, jRegla, goSQL, oCmdEjecutar);
                if (jResp["Error"] != null) throw new Exception(jResp["Error"].ToString());

                // Called without loSQL, so this update runs on its own connection and is committed
                // or failed independently of oCmdEjecutar's transaction.
                jResp = setPersonaTProcesos(sCtivo, sNDoc, sTDoc, sIdProceso);
                if (jResp["Error"] != null) throw new Exception(jResp["Error"].ToString());
                // The success message replaces the result from setPersonaTProcesos, showing the
                // document number and type of the assigned user.
                jResp = new JObject(new JProperty("Exito", "Usuario " + sNDoc + "-" + sTDoc + " Fue asignado al proceso"));
                //Se realiza el commit de la transaccion.
                oCmdEjecutar.Transaction.Commit();
            }
            catch (Exception ex)
            {
                oCmdEjecutar.Transaction.Rollback();
                StackTrace st = new StackTrace(ex, true);
                StackFrame sf = st.GetFrame(0);
                we7Trace.GetInstance.escribir(1, "asignarUsuarioAProceso. ", "Linea: " + sf.GetFileLineNumber() + "Funcion: " + sf.GetMethod() + ex.Message);
                jResp["Error"] = "Linea: " + sf.GetFileLineNumber() + "Funcion: " + sf.GetMethod() + ex.Message;
            }
            goSQL.closeConnection();
            return jResp;
        }
        /// <summary>
        /// Obtiene la regla de asignacion para un producto
        /// </summary>
        /// <param name="sIdPrd"></param>
        /// <param name="loSQL"></param>
        /// <param name="oCmdEjecutar"></param>
        /// <returns></returns>
        private JObject getReglaAsignacion(string sIdPrd, GSQL loSQL = null, SqlCommand oCmdEjecutar = null)
        {
            // Reads the assignment rule of a product. When loSQL is null it opens its own
            // connection and closes it at the end; otherwise it uses the caller's command and
            // leaves the connection open for the caller. The rule comes back as the parsed rule
            // object, or as an object holding only "Error".
            Trace.we7Trace.GetInstance.escribir(0, "getReglaAsignacion: RN", "Entra");
            JObject jResp = new JObject();
            string lsError = "";
            long lError = 0;
            SqlDataReader reader;
            SqlParameter oparam = new SqlParameter();
            bool isTransaccion = true;
            if (loSQL == null)
            {
                isTransaccion = false;
                loSQL = new GSQL(gsConexion);
                oCmdEjecutar = loSQL.crearComando(ref lError, ref lsError);
            }

            try
            {

                oCmdEjecutar.Parameters.Clear();
                oCmdEjecutar.CommandType = CommandType.StoredProcedure;
                oCmdEjecutar.CommandText = "W9TF_getReglaAsignacion";

                oparam = oCmdEjecutar.Parameters.Add("@IDKATIOS", SqlDbType.VarChar);
                oparam.Value = gsIdkatios;
                oparam = oCmdEjecutar.Parameters.Add("@IDPRODUCTO", SqlDbType.VarChar);
                oparam.Value = sIdPrd;

                loSQL.sql_EjecutaSPQuery(oCmdEjecutar, ref lError, ref lsError);

                // The rows are read from a separate ExecuteReader call on the same command, after
                // sql_EjecutaSPQuery has reported its error state.
                reader = oCmdEjecutar.ExecuteReader();
                // No rows is treated as an error; the thrown exception carries lsError, which may
                // be empty when the query itself succeeded.
                if (lError != 0 || !reader.HasRows) throw new Exception(lsError);

                reader.Read();

                // Two parsing steps. The first column of the first row is JSON text of an array,
                // whose first element holds a REGLA property that is itself JSON text. Example:
                // [{"REGLA":"{\"nombre\":\"SECUENCIA\",\"index\":0,\"orden\":[...]}"}] yields the
                // inner object.
                jResp = (JObject)JArray.Parse(reader.GetString(0))[0];
                jResp = JObject.Parse(jResp["REGLA"].ToString());
                Trace.we7Trace.GetInstance.escribir(0, "getReglaAsignacion: RN", "Sale");
            }
            catch (Exception ex)
            {
                StackTrace st = new StackTrace(ex, true);
                StackFrame sf = st.GetFrame(0);
                we7Trace.GetInstance.escribir(1, "getReglaAsignacion. ", "Linea: " + sf.GetFileLineNumber() + "Funcion: " + sf.GetMethod() + ex.Message);
                jResp.Add(new JProperty("Error", "Linea: " + sf.GetFileLineNumber() + "Funcion: " + sf.GetMethod() + ex.Message));
            }
            if (!isTransaccion) loSQL.closeConnection();

            return jResp;
        }
        /// <summary>
        /// Setea la regla de asignacion para un producto
        /// </summary>
        /// <param name="sIdPrd"></param>
        /// <param name="jRegla"></param>
        /// <param name="loSQL"></param>
        /// <param name="oCmdEjecutar"></param>
        /// <returns></returns>
        public JObject setReglaAsignacion(string sIdPrd, JObject jRegla, GSQL loSQL = null, SqlCommand oCmdEjecutar = null)
        {
            // Stores the rule object back as JSON text for the product; asignarUsuarioAProceso
            // calls it on its transaction after advancing "index". It uses the same
            // optional-connection pattern as getReglaAsignacion: it closes the connection only
            // when it opened it.
            Trace.we7Trace.GetInstance.escribir(0, "setReglaAsignacion: RN", "Entra");
            JObject jResp = new JObject();
            string lsError = "";
            long lError = 0;
            SqlParameter oparam = new SqlParameter();
            bool isTransaccion = true;
            if (loSQL == null)
            {
                isTransaccion = false;
                loSQL = new GSQL(gsConexion);
                oCmdEjecutar = loSQL.crearComando(ref lError, ref lsError);
            }

            try
            {
                oCmdEjecutar.Parameters.Clear();
                oCmdEjecutar.CommandType = CommandType.StoredProcedure;
                oCmdEjecutar.CommandText = "W9TF_setReglaAsignacion";

                oparam = oCmdEjecutar.Parameters.Add("@IDKATIOS", SqlDbType.VarChar);
                oparam.Value = gsIdkatios;
                oparam = oCmdEjecutar.Parameters.Add("@IDPRODUCTO", SqlDbType.VarChar);
                oparam.Value = sIdPrd;
                oparam = oCmdEjecutar.Parameters.Add("@REGLA", SqlDbType.VarChar);
                // The whole rule object is serialized, so any property the caller changed or
                // added, not only "index", is persisted.
                oparam.Value = jRegla.ToString();

                loSQL.sql_EjecutaSPQuery(oCmdEjecutar, ref lError, ref lsError);
                if (lError != 0) throw new Exception(lsError);
                jResp.Add(new JProperty("Exito", "Regla actualizada correctamente"));

                Trace.we7Trace.GetInstance.escribir(0, "setReglaAsignacion: RN", "Sale");
            }
            catch (Exception ex)
            {
                StackTrace st = new StackTrace(ex, true);
                StackFrame sf = st.GetFrame(0);
                we7Trace.GetInstance.escribir(1, "setReglaAsignacion. ", "Linea: " + sf.GetFileLineNumber() + "Funcion: " + sf.GetMethod() + ex.Message);
                jResp.Add(new JProperty("Error", "Linea: " + sf.GetFileLineNumber() + "Funcion: " + sf.GetMethod() + ex.Message));
            }
            if(!isTransaccion) loSQL.closeConnection();

            return jResp;
        }
        /// <summary>
        /// Asigna una persona a un proceso
        /// </summary>
        /// <param name="sCtivo"></param>
        /// <param name="sNDoc"></param>
        /// <param name="sTDoc"></param>
        /// <param name="sIdProceso"></param>
        /// <param name="loSQL"></param>
        /// <param name="oCmdEjecutar"></param>
        /// <returns></returns>
        public JObject setPersonaTProcesos(string sCtivo, string sNDoc, string sTDoc, string sIdProceso, GSQL loSQL = null, SqlCommand oCmdEjecutar = null)
        {
            // Links a person, identified by document type and number, to a process and counter
            // through W9TF_setPersonaTProcesos. It uses the same optional-connection pattern: with
            // no loSQL it runs on its own connection and closes it.
            Trace.we7Trace.GetInstance.escribir(0, "setPersonaTProcesos: RN", "Entra");
            JObject jResp = new JObject();
            string lsError = "";
            long lError = 0;
            SqlParameter oparam = new SqlParameter();
            bool isTransaccion = true;
            if (loSQL == null)
            {
                isTransaccion = false;
                loSQL = new GSQL(gsConexion);
                oCmdEjecutar = loSQL.crearComando(ref lError, ref lsError);
            }

            try
            {
                oCmdEjecutar.Parameters.Clear();
                oCmdEjecutar.CommandType = CommandType.StoredProcedure;
                oCmdEjecutar.CommandText = "W9TF_setPersonaTProcesos";

                oparam = oCmdEjecutar.Parameters.Add("@IDKATIOS", SqlDbType.VarChar); oparam.Value = gsIdkatios;
                oparam = oCmdEjecutar.Parameters.Add("@CTIVO", SqlDbType.VarChar); oparam.Value = sCtivo;
                oparam = oCmdEjecutar.Parameters.Add("@NDOC", SqlDbType.VarChar); oparam.Value = sNDoc;
                oparam = oCmdEjecutar.Parameters.Add("@TDOC", SqlDbType.VarChar); oparam.Value = sTDoc;
                oparam = oCmdEjecutar.Parameters.Add("@IDPROCESO", SqlDbType.VarChar); oparam.Value = sIdProceso;

                loSQL.sql_EjecutaSPQuery(oCmdEjecutar, ref lError, ref lsError);
                if (lError != 0) throw new Exception(lsError);

                jResp.Add(new JProperty("Exito", "Proceso actualizado correctamente"));
                Trace.we7Trace.GetInstance.escribir(0, "setPersonaTProcesos: RN", "Sale");
            }
            catch (Exception ex)
            {
                StackTrace st = new StackTrace(ex, true);
                StackFrame sf = st.GetFrame(0);
                we7Trace.GetInstance.escribir(1, "setPersonaTProcesos. ", "Linea: " + sf.GetFileLineNumber() + "Funcion: " + sf.GetMethod() + ex.Message);
                jResp.Add(new JProperty("Error", "Linea: " + sf.GetFileLineNumber() + "Funcion: " + sf.GetMethod() + ex.Message));
            }
            if (!isTransaccion) loSQL.closeConnection();

            return jResp;
        }
        #endregion

        /// <summary>
        /// Saves or deletes a policy with its conditions and values in one transaction. For any
        /// action other than "DEL", a policy with no id or id "0" first gets a new id, then the
        /// header is written and, if that works, the details. "DEL" removes the policy by id.
        /// </summary>
        public XmlDocument CRUDPoliticasMotorFabrica(string usuarioActivo, PoliticasEncabezado oPolitica, string sAccion)
        {
            GSQL goSQL = new GSQL(gsConexion);
            long lError = 0;
            string lsError = string.Empty;
            // Local helper of type RNGeneral for the same tenant, used only to obtain the next id
            // on this method's transaction.
            RNGeneral RNGeneral = new RNGeneral(this.gsIdkatios);
            XmlDocument xDocRespuesta = new XmlDocument();
            SqlCommand oCmdEjecutar = goSQL.crearTransaccion(ref lError, ref lsError);
            SqlParameter oparam = new SqlParameter();
            if (sAccion != "DEL")
            {
                if (oPolitica.IdPolitica == null || oPolitica.IdPolitica == "0")
                {
                    // The new id is the second piece of the returned text split on '-', for
                    // example "A-25" gives "25". The call runs on oCmdEjecutar, so the id request
                    // shares this transaction.
                    oPolitica.IdPolitica = RNGeneral.get_CtivoFondondeador("10016", oCmdEjecutar, "").Split('-').GetValue(1).ToString();
                }

                // The header must be written before the details, which are keyed by the same
                // IdPolitica.
                adicionarEncabezadoPolitica(oPolitica, ref oCmdEjecutar, ref goSQL, ref lError, ref lsError);
                if (lError == 0)
                {
                    adicionarDetallePolitica(oPolitica, ref oCmdEjecutar, ref goSQL, ref lError, ref lsError);
                    if (lError == 0)
                    {
                        xDocRespuesta.LoadXml("<RESPUESTA><ERROR>0</ERROR><DESCRIPCION>Politica almacenada exitosamente</DESCRIPCION></RESPUESTA>");
                        oCmdEjecutar.Transaction.Commit();
                    }
                    else
                    {
                        xDocRespuesta.LoadXml("<RESPUESTA><ERROR>'" + lError.ToString() + "'</ERROR><DESCRIPCION>" + lsError + "</DESCRIPCION></RESPUESTA>");
                        oCmdEjecutar.Transaction.Rollback();
                    }
                }
                else
                {
                    // When the header write fails, the transaction is rolled back without loading
                    // any response, so the method returns an empty XmlDocument.
                    oCmdEjecutar.Transaction.Rollback();
                }
            }
            else
            {
                // Deletion uses only IdPolitica; the detail list of oPolitica is not read on this
                // path.
                eliminarPolitica(oPolitica, ref oCmdEjecutar, ref goSQL, ref lError, ref lsError);
                if (lError == 0)
                {
                    xDocRespuesta.LoadXml("<RESPUESTA><ERROR>0</ERROR><DESCRIPCION>Politica almacenada exitosamente</DESCRIPCION></RESPUESTA>");
                    oCmdEjecutar.Transaction.Commit();
                }
                else
                {
                    xDocRespuesta.LoadXml("<RESPUESTA><ERROR>'" + lError.ToString() + "'</ERROR><DESCRIPCION>" + lsError + "</DESCRIPCION></RESPUESTA>");
                    oCmdEjecutar.Transaction.Rollback();
                }
            }

            goSQL.closeConnection();
            return xDocRespuesta;
        }

        /// <summary>
        /// Deletes one policy by id through MP_DELPolitica on the caller's transaction; commit or
        /// rollback is left to CRUDPoliticasMotorFabrica.
        /// </summary>
        public void eliminarPolitica(PoliticasEncabezado oPolitica, ref SqlCommand oCmdEjecutar, ref GSQL loSQL, ref long lError, ref string sError)
        {
            SqlParameter oparam = new SqlParameter();

            oCmdEjecutar.Parameters.Clear();
            oCmdEjecutar.CommandType = CommandType.StoredProcedure;
            oCmdEjecutar.CommandText = "MP_DELPolitica";

            oparam = oCmdEjecutar.Parameters.Add("@IDKATIOS", SqlDbType.VarChar);
            oparam.Value = gsIdkatios;
            oparam = oCmdEjecutar.Parameters.Add("@IDPOLITICA", SqlDbType.VarChar);
            oparam.Value = oPolitica.IdPolitica;
            loSQL.sql_EjecutarProcedimientoXTransaccion(oCmdEjecutar, ref lError, ref sError);
        }

        /// <summary>
        /// Writes each condition of the policy and, after each condition, its list of values. The
        /// conditions are renumbered 1, 2, 3… in list order, overwriting IdCondicion on the
        /// caller's objects, so three conditions are stored as "1", "2" and "3" whatever ids they
        /// arrived with. A failed condition ends the outer loop.
        /// </summary>
        public void adicionarDetallePolitica(PoliticasEncabezado oPolitica, ref SqlCommand oCmdEjecutar, ref GSQL loSQL, ref long lError, ref string sError)
        {
            SqlParameter oParam = new SqlParameter();
            int contador = 1;
            foreach (PoliticasDetalle detalle in oPolitica.Detalle)
            {
                // The renumbering happens before the call, so the values written below for this
                // condition use the new number.
                detalle.IdCondicion = contador.ToString();
                contador++;
                oCmdEjecutar.Parameters.Clear();
                oCmdEjecutar.CommandType = CommandType.StoredProcedure;
                oCmdEjecutar.CommandText = "MP_CRUDPoliticaDetalle";

                oParam = oCmdEjecutar.Parameters.Add("@IdLorrinix", SqlDbType.VarChar);
                oParam.Value = gsIdkatios;
                oParam = oCmdEjecutar.Parameters.Add("@IdPolitica", SqlDbType.VarChar);
                oParam.Value = oPolitica.IdPolitica;
                oParam = oCmdEjecutar.Parameters.Add("@IdCondicion", SqlDbType.VarChar);
                oParam.Value = detalle.IdCondicion;
                oParam = oCmdEjecutar.Parameters.Add("@Concepto", SqlDbType.VarChar);
                oParam.Value = detalle.Concepto;
                oParam = oCmdEjecutar.Parameters.Add("@Descripcion", SqlDbType.VarChar);
                oParam.Value = detalle.Descripcion;
                oParam = oCmdEjecutar.Parameters.Add("@Operacion", SqlDbType.VarChar);
                oParam.Value = detalle.Operacion;
                oParam = oCmdEjecutar.Parameters.Add("@Valor", SqlDbType.VarChar);
                oParam.Value = detalle.Valor;

                loSQL.sql_EjecutarProcedimientoXTransaccion(oCmdEjecutar, ref lError, ref sError);

                if (lError != 0)
                {
                    break;
                }

                // A condition whose Valores is null simply has no value rows; a failure inside the
                // value loop leaves only that inner loop.
                if (detalle.Valores != null)
                {
                    foreach (ValoresPolitica valPolitica in detalle.Valores)
                    {
                        adicionarValoresPolitica(oPolitica.IdPolitica,detalle.IdCondicion,valPolitica, ref oCmdEjecutar, ref loSQL, ref lError, ref sError);

                        if (lError != 0)
                        {
                            break;
                        }
                    }
                }
                
            }
        }

        /// <summary>
        /// Writes one value of a policy condition through MP_CRUDPoliticaDetalleValores; the policy
        /// id and condition id come from the caller so the value attaches to the renumbered
        /// condition.
        /// </summary>
        public void adicionarValoresPolitica(string idPolitica, string idCondicion, ValoresPolitica oValorPolitica, ref SqlCommand oCmdEjecutar, ref GSQL loSQL, ref long lError, ref string sError)
        {
            SqlParameter oParam = new SqlParameter();
            oCmdEjecutar.Parameters.Clear();
            oCmdEjecutar.CommandType = CommandType.StoredProcedure;
            oCmdEjecutar.CommandText = "MP_CRUDPoliticaDetalleValores";

            oParam = oCmdEjecutar.Parameters.Add("@IdLorrinix", SqlDbType.VarChar);
            oParam.Value = gsIdkatios;
            oParam = oCmdEjecutar.Parameters.Add("@IdPolitica", SqlDbType.VarChar);
            oParam.Value = idPolitica;
            oParam = oCmdEjecutar.Parameters.Add("@IdCondicion", SqlDbType.VarChar);
            oParam.Value = idCondicion;
            oParam = oCmdEjecutar.Parameters.Add("@Valor", SqlDbType.VarChar);
            oParam.Value = oValorPolitica.Valor;
            
            loSQL.sql_EjecutarProcedimientoXTransaccion(oCmdEjecutar, ref lError, ref sError);
        }

        /// <summary>
        /// Writes the policy header (id, description, value) through MP_CRUDPoliticaEnc on the
        /// caller's transaction.
        /// </summary>
        public void adicionarEncabezadoPolitica(PoliticasEncabezado oPolitica, ref SqlCommand oCmdEjecutar, ref GSQL loSQL, ref long lError, ref string sError)
        {
            SqlParameter oParam = new SqlParameter();

            oCmdEjecutar.Parameters.Clear();
            oCmdEjecutar.CommandType = CommandType.StoredProcedure;
            oCmdEjecutar.CommandText = "MP_CRUDPoliticaEnc";

            oParam = oCmdEjecutar.Parameters.Add("@IdLorrinix", SqlDbType.VarChar);
            oParam.Value = gsIdkatios;
            oParam = oCmdEjecutar.Parameters.Add("@IdPolitica", SqlDbType.VarChar);
            oParam.Value = oPolitica.IdPolitica;
            oParam = oCmdEjecutar.Parameters.Add("@Descripcion", SqlDbType.VarChar);
            oParam.Value = oPolitica.Descripcion;            
            oParam = oCmdEjecutar.Parameters.Add("@Valor", SqlDbType.VarChar);
            oParam.Value = oPolitica.Valor;
            
            loSQL.sql_EjecutarProcedimientoXTransaccion(oCmdEjecutar, ref lError, ref sError);

        }

        /// <summary>
        /// Returns the policies as the XML produced by MP_GETPOLITICAS, or null when lError is
        /// non-zero. Callers must check for null because no error document is built.
        /// </summary>
        public XmlDocument getPoliticas()
        {
            GSQL goSQL = new GSQL(gsConexion);
            long lError = 0;
            string lsError = string.Empty;
            XmlDocument xmlPoliticas = new XmlDocument();
            SqlCommand oCmdEjecutar = goSQL.crearComando(ref lError, ref lsError);
            SqlParameter oparam = new SqlParameter();
            // This command is freshly created, so unlike the transactional helpers there is no
            // Parameters.Clear before the first Add.
            oCmdEjecutar.CommandType = CommandType.StoredProcedure;
            oCmdEjecutar.CommandText = "MP_GETPOLITICAS";

            oparam = oCmdEjecutar.Parameters.Add("@IDKATIOS", SqlDbType.VarChar);
            oparam.Value = gsIdkatios;

            xmlPoliticas = goSQL.sql_SeleccionRegistrosXMLExplicit(oCmdEjecutar, ref lError, ref lsError, false, false);
            goSQL.closeConnection();
            if (lError == 0)
            {
                return xmlPoliticas;
            }
            else
            {
                return null;
            }
        }

        /// <summary>
        /// Same read-and-return-null-on-error pattern as getPoliticas, for the definitions stored
        /// through CRUDGuardarPerxTipoDef.
        /// </summary>
        public XmlDocument getPerxTipoDef()
        {
            GSQL goSQL = new GSQL(gsConexion);
            long lError = 0;
            string lsError = string.Empty;
            XmlDocument xmlPerTiposDEf = new XmlDocument();
            SqlCommand oCmdEjecutar = goSQL.crearComando(ref lError, ref lsError);
            SqlParameter oparam = new SqlParameter();
            oCmdEjecutar.CommandType = CommandType.StoredProcedure;
            oCmdEjecutar.CommandText = "ADMIN_GETPERTIPODEF";

            oparam = oCmdEjecutar.Parameters.Add("@IDKATIOS", SqlDbType.VarChar);
            oparam.Value = gsIdkatios;

            xmlPerTiposDEf = goSQL.sql_SeleccionRegistrosXMLExplicit(oCmdEjecutar, ref lError, ref lsError, false, false);
            goSQL.closeConnection();
            if (lError == 0)
            {
                return xmlPerTiposDEf;
            }
            else
            {
                return null;
            }
        }

        /// <summary>
        /// Lists the tenant's tasks through ADMIN_Tareas; returns null on a database error,
        /// otherwise the XML as produced, which may be empty of rows.
        /// </summary>
        public XmlDocument Tareas()
        {
            GSQL goSQL = new GSQL(gsConexion);
            long lError = 0;
            string lsError = string.Empty;
            XmlDocument xmlTareas = new XmlDocument();
            SqlCommand oCmdEjecutar = goSQL.crearComando(ref lError, ref lsError);
            SqlParameter oparam = new SqlParameter();
            oCmdEjecutar.CommandType = CommandType.StoredProcedure;
            oCmdEjecutar.CommandText = "ADMIN_Tareas";

            oparam = oCmdEjecutar.Parameters.Add("@IDKATIOS", SqlDbType.VarChar);
            oparam.Value = gsIdkatios;

            xmlTareas = goSQL.sql_SeleccionRegistrosXMLExplicit(oCmdEjecutar, ref lError, ref lsError, false, false);
            goSQL.closeConnection();
            if (lError == 0)
            {
                return xmlTareas;
            }
            else
            {
                return null;
            }
        }

        /// <summary>
        /// Returns the data used to configure processes per profile, the counterpart read of
        /// CRUD_ProcesosxPerfil; null on a database error.
        /// </summary>
        public XmlDocument PERFILACIONPROCESOS()
        {
            GSQL goSQL = new GSQL(gsConexion);
            long lError = 0;
            string lsError = string.Empty;
            XmlDocument xmlTareas = new XmlDocument();
            SqlCommand oCmdEjecutar = goSQL.crearComando(ref lError, ref lsError);
            SqlParameter oparam = new SqlParameter();
            oCmdEjecutar.CommandType = CommandType.StoredProcedure;
            oCmdEjecutar.CommandText = "ADMIN_PERFILACIONPROCESOS";

            oparam = oCmdEjecutar.Parameters.Add("@IDKATIOS", SqlDbType.VarChar);
            oparam.Value = gsIdkatios;

            xmlTareas = goSQL.sql_SeleccionRegistrosXMLExplicit(oCmdEjecutar, ref lError, ref lsError, false, false);
            goSQL.closeConnection();
            if (lError == 0)
            {
                return xmlTareas;
            }
            else
            {
                return null;
            }
        }

        /// <summary>
        /// Returns the data used to configure menus per profile, the read paired with
        /// CRUD_SecOpcionesMenuxPerfil; null on a database error.
        /// </summary>
        public XmlDocument PERFILACIONMENU()
        {
            GSQL goSQL = new GSQL(gsConexion);
            long lError = 0;
            string lsError = string.Empty;
            XmlDocument xmlTareas = new XmlDocument();
            SqlCommand oCmdEjecutar = goSQL.crearComando(ref lError, ref lsError);
            SqlParameter oparam = new SqlParameter();
            oCmdEjecutar.CommandType = CommandType.StoredProcedure;
            oCmdEjecutar.CommandText = "ADMIN_PERFILACIONMENU";

            oparam = oCmdEjecutar.Parameters.Add("@IDKATIOS", SqlDbType.VarChar);
            oparam.Value = gsIdkatios;

            xmlTareas = goSQL.sql_SeleccionRegistrosXMLExplicit(oCmdEjecutar, ref lError, ref lsError, false, false);
            goSQL.closeConnection();
            if (lError == 0)
            {
                return xmlTareas;
            }
            else
            {
                return null;
            }
        }

        /// <summary>
        /// Returns the menu option catalogue rebuilt by CRUD_SecOpcionesMenu; null on a database
        /// error.
        /// </summary>
        public XmlDocument GETSECOPCIONES()
        {
            GSQL goSQL = new GSQL(gsConexion);
            long lError = 0;
            string lsError = string.Empty;
            XmlDocument xmlSecopciones = new XmlDocument();
            SqlCommand oCmdEjecutar = goSQL.crearComando(ref lError, ref lsError);
            SqlParameter oparam = new SqlParameter();
            oCmdEjecutar.CommandType = CommandType.StoredProcedure;
            oCmdEjecutar.CommandText = "ADMIN_GETSECOPCIONES";

            oparam = oCmdEjecutar.Parameters.Add("@IDKATIOS", SqlDbType.VarChar);
            oparam.Value = gsIdkatios;

            xmlSecopciones = goSQL.sql_SeleccionRegistrosXMLExplicit(oCmdEjecutar, ref lError, ref lsError, false, false);
            goSQL.closeConnection();
            if (lError == 0)
            {
                return xmlSecopciones;
            }
            else
            {
                return null;
            }
        }

        /// <summary>
        /// Returns the dynamic dictionary for the tenant through ADMIN_GETDICCIONARIODINAMICO; null
        /// on a database error.
        /// </summary>
        public XmlDocument getDiccionarioDinamico()
        {
            GSQL goSQL = new GSQL(gsConexion);
            long lError = 0;
            string lsError = string.Empty;
            XmlDocument xmlDiccionarioDinamico = new XmlDocument();
            SqlCommand oCmdEjecutar = goSQL.crearComando(ref lError, ref lsError);
            SqlParameter oparam = new SqlParameter();
            oCmdEjecutar.CommandType = CommandType.StoredProcedure;
            oCmdEjecutar.CommandText = "ADMIN_GETDICCIONARIODINAMICO";

            oparam = oCmdEjecutar.Parameters.Add("@IDKATIOS", SqlDbType.VarChar);
            oparam.Value = gsIdkatios;

            xmlDiccionarioDinamico = goSQL.sql_SeleccionRegistrosXMLExplicit(oCmdEjecutar, ref lError, ref lsError, false, false);
            goSQL.closeConnection();
            if (lError == 0)
            {
                return xmlDiccionarioDinamico;
            }
            else
            {
                return null;
            }
        }

        /// <summary>
        /// XML overload returning all profiles; the overload taking an int filters them by type and
        /// returns JSON instead.
        /// </summary>
        public XmlDocument getPerfiles()
        {
            GSQL goSQL = new GSQL(gsConexion);
            long lError = 0;
            string lsError = string.Empty;
            XmlDocument xmlPerfiles = new XmlDocument();
            SqlCommand oCmdEjecutar = goSQL.crearComando(ref lError, ref lsError);
            SqlParameter oparam = new SqlParameter();
            oCmdEjecutar.CommandType = CommandType.StoredProcedure;
            oCmdEjecutar.CommandText = "ADMIN_PERFILES";

            oparam = oCmdEjecutar.Parameters.Add("@IDKATIOS", SqlDbType.VarChar);
            oparam.Value = gsIdkatios;

            xmlPerfiles = goSQL.sql_SeleccionRegistrosXMLExplicit(oCmdEjecutar, ref lError, ref lsError, false, false);
            goSQL.closeConnection();
            if (lError == 0)
            {
                return xmlPerfiles;
            }
            else
            {
                return null;
            }
        }

        public XmlDocument getComerciales(string oficina, string busqueda, string estado, string Producto)
        {
            GSQL goSQL = new GSQL(gsConexion);
            long lError = 0;
            string lsError = string.Empty;
            XmlDocument xmlPerfiles = new XmlDocument();
            SqlCommand oCmdEjecutar = goSQL.crearComando(ref lError, ref lsError);
            SqlParameter oparam = new SqlParameter();
            oCmdEjecutar.CommandType = CommandType.StoredProcedure;
            oCmdEjecutar.CommandText = "SP_ComercialesLista";

            oparam = oCmdEjecutar.Parameters.Add("@IDKATIOS", SqlDbType.VarChar);
            oparam.Value = gsIdkatios;
            oparam = oCmdEjecutar.Parameters.Add("@BUSQUEDA", SqlDbType.VarChar);
            oparam.Value = busqueda;
            oparam = oCmdEjecutar.Parameters.Add("@OFICINA", SqlDbType.VarChar);
            oparam.Value = oficina;
            oparam = oCmdEjecutar.Parameters.Add("@Estado", SqlDbType.VarChar);
            oparam.Value = estado;
            oparam = oCmdEjecutar.Parameters.Add("@Producto", SqlDbType.VarChar);
            oparam.Value = Producto;
            xmlPerfiles = goSQL.sql_SeleccionRegistrosXMLExplicit(oCmdEjecutar, ref lError, ref lsError, false, false);
            goSQL.closeConnection();
            if (lError == 0)
            {
                return xmlPerfiles;
            }
            else
            {
                return null;
            }
        }
        

        /// <summary>
        /// Perfiles por tipo
        /// </summary>
        /// <param name="iTipo"></param>
        /// <returns></returns>
        public JObject getPerfiles(int iTipo)
        {
            // Profiles of one type as JSON under "perfiles". No rows gives an empty array rather
            // than an error; otherwise the text of every row is concatenated before parsing, so
            // JSON split across several rows is rebuilt whole.
            JObject jRet = new JObject();
            long lError = 0;
            string lsError = "", jsonResp = "";
            GSQL goSQL = new GSQL(gsConexion);
            SqlDataReader reader;
            SqlCommand oCmdEjecutar = goSQL.crearComando(ref lError, ref lsError);
            SqlParameter oparam = new SqlParameter();

            try
            {

                oCmdEjecutar.Parameters.Clear();
                oCmdEjecutar.CommandType = CommandType.StoredProcedure;
                oCmdEjecutar.CommandText = "W9TF_getPerfilesByTipo";

                oparam = oCmdEjecutar.Parameters.Add("@IdLorrinix", SqlDbType.VarChar);
                oparam.Value = gsIdkatios;
                oparam = oCmdEjecutar.Parameters.Add("@TipoPerfil", SqlDbType.Int);
                oparam.Value = iTipo;

                goSQL.sql_EjecutaSPQuery(oCmdEjecutar, ref lError, ref lsError);
                if (lError != 0) throw new Exception(lsError);

                reader = oCmdEjecutar.ExecuteReader();
                // "[]" keeps JArray.Parse from failing on an empty string when the procedure
                // returns nothing.
                if (!reader.HasRows) jsonResp = "[]";
                else
                    while (reader.Read()) jsonResp += reader.GetString(0);

                jRet.Add("perfiles", JArray.Parse(jsonResp));
            }
            catch (Exception ex)
            {
                StackTrace st = new StackTrace(ex, true);
                StackFrame sf = st.GetFrame(0);
                we7Trace.GetInstance.escribir(1, "getPerfiles. ", "Linea: " + sf.GetFileLineNumber() + "Funcion: " + sf.GetMethod() + ex.Message);
                jRet.Add(new JProperty("Error", "Linea: " + sf.GetFileLineNumber() + "Funcion: " + sf.GetMethod() + ". " + ex.Message));
            }
            goSQL.closeConnection(); return jRet;
        }

        /// <summary>
        /// Lists the activities of a process through GEN_ActividaxProceso; null on a database
        /// error.
        /// </summary>
        public XmlDocument ActividadxProceso(string idProceso)
        {
            GSQL goSQL = new GSQL(gsConexion);
            long lError = 0;
            string lsError = string.Empty;
            XmlDocument xmlComerciales = new XmlDocument();
            SqlCommand oCmdEjecutar = goSQL.crearComando(ref lError, ref lsError);
            SqlParameter oparam = new SqlParameter();

            oCmdEjecutar.CommandType = CommandType.StoredProcedure;
            oCmdEjecutar.CommandText = "GEN_ActividaxProceso";

            oparam = oCmdEjecutar.Parameters.Add("@IdLorrinix", SqlDbType.VarChar);
            oparam.Value = gsIdkatios;
            oparam = oCmdEjecutar.Parameters.Add("@IdProcesos", SqlDbType.VarChar);
            oparam.Value = idProceso;
            xmlComerciales = goSQL.sql_SeleccionRegistrosXMLExplicit(oCmdEjecutar, ref lError, ref lsError, false, false);
            goSQL.closeConnection();
            if (lError == 0)
            {
                return xmlComerciales;
            }
            else
            {
                return null;
            }
        }

        /// <summary>
        /// Queues a notification through RNDiario using seven required keys of data. A missing key
        /// makes the indexer return null, ToString throws, and the method answers code 1010 with
        /// the exception message; on success the RNDiario result is returned unchanged.
        /// </summary>
        public XmlDocument sendMailFromPath(JObject data)
        {
            WE8Generales.RNDiario rnDiario = new WE8Generales.RNDiario(gsIdkatios);
            XmlDocument xmlResultado;
            try
            {
                string tDoc = data["tDoc"].ToString();
                string nDoc = data["nDoc"].ToString();
                string idPrestamo = data["idPrestamo"].ToString();
                string email = data["email"].ToString();
                string texto = data["texto"].ToString();
                string path = data["path"].ToString();
                string claveValidacion = data["claveValidacion"].ToString();
                xmlResultado = rnDiario.AddDiarioNotificacion(tDoc, nDoc, idPrestamo, email, true, texto, path, claveValidacion, "");
                return xmlResultado;
            }
            catch (Exception e)
            {
                xmlResultado = new XmlDocument();
                xmlResultado.LoadXml("<RESPUESTA><ERROR>1010</ERROR><DESCRIPCION>" + e.Message + "</DESCRIPCION></RESPUESTA>");
                return xmlResultado;
            }
        }

        /// <summary>
        /// Lists processes for a profile and type through SP_GETProcesosEmpresaV2Tbl; null on a
        /// database error.
        /// </summary>
        public XmlDocument empresa_Procesos(string tipo, string perfil)
        {
            GSQL goSQL = new GSQL(gsConexion);
            long lError = 0;
            string lsError = string.Empty;
            XmlDocument xmlComerciales = new XmlDocument();
            SqlCommand oCmdEjecutar = goSQL.crearComando(ref lError, ref lsError);
            SqlParameter oparam = new SqlParameter();

            oCmdEjecutar.CommandType = CommandType.StoredProcedure;
            oCmdEjecutar.CommandText = "SP_GETProcesosEmpresaV2Tbl";

            oparam = oCmdEjecutar.Parameters.Add("@IdLorrinix", SqlDbType.VarChar);
            oparam.Value = gsIdkatios;
            oparam = oCmdEjecutar.Parameters.Add("@NomPerfil", SqlDbType.VarChar);
            oparam.Value = perfil;
            oparam = oCmdEjecutar.Parameters.Add("@Tipo", SqlDbType.VarChar);
            oparam.Value = tipo;
            xmlComerciales = goSQL.sql_SeleccionRegistrosXMLExplicit(oCmdEjecutar, ref lError, ref lsError, false, false);
            goSQL.closeConnection();
            if (lError == 0)
            {
                return xmlComerciales;
            }
            else
            {
                return null;
            }
        }

        /// <summary>
        /// Returns every stored rate row through GET_TODASUSURA; null on a database error. addUsura
        /// writes these rows, and getUsura returns them as JSON.
        /// </summary>
        public XmlDocument getUsuraCargada()
        {
            GSQL goSQL = new GSQL(gsConexion);
            long lError = 0;
            string lsError = string.Empty;
            XmlDocument xmlComerciales = new XmlDocument();
            SqlCommand oCmdEjecutar = goSQL.crearComando(ref lError, ref lsError);
            SqlParameter oparam = new SqlParameter();

            oCmdEjecutar.CommandType = CommandType.StoredProcedure;
            oCmdEjecutar.CommandText = "GET_TODASUSURA";

            oparam = oCmdEjecutar.Parameters.Add("@IDKATIOS", SqlDbType.VarChar);
            oparam.Value = gsIdkatios;
            xmlComerciales = goSQL.sql_SeleccionRegistrosXMLExplicit(oCmdEjecutar, ref lError, ref lsError, false, false);
            goSQL.closeConnection();
            if (lError == 0)
            {
                return xmlComerciales;
            }
            else
            {
                return null;
            }
        }

        public XmlDocument Comerciales_lista(string Busqueda, string isIdOficina)
        {
            GSQL goSQL = new GSQL(gsConexion);
            long lError = 0;
            string lsError = string.Empty;
            XmlDocument xmlComerciales = new XmlDocument();
            SqlCommand oCmdEjecutar = goSQL.crearComando(ref lError, ref lsError);
            SqlParameter oparam = new SqlParameter();
            oCmdEjecutar.CommandType = CommandType.StoredProcedure;
            oCmdEjecutar.CommandText = "SP_ComercialesLista";

            oparam = oCmdEjecutar.Parameters.Add("@IDKATIOS", SqlDbType.VarChar);
            oparam.Value = gsIdkatios.Trim();
            oparam = oCmdEjecutar.Parameters.Add("@BUSQUEDA", SqlDbType.VarChar);
            oparam.Value = Busqueda ?? "";
            oparam = oCmdEjecutar.Parameters.Add("@OFICINA", SqlDbType.VarChar);
            oparam.Value = isIdOficina ?? "";
            xmlComerciales = goSQL.sql_SeleccionRegistrosXMLExplicit(oCmdEjecutar, ref lError, ref lsError, false, false);
            goSQL.closeConnection();
            if (lError == 0)
            {
                return xmlComerciales;
            }
            else
            {
                return null;
            }
        }

        /// <summary>
        /// Runs GRL_GETINFOLOCATION through GSQL's string overload, without the tenant parameter.
        /// On error the returned document is overwritten with RESPUESTA/ERROR; otherwise the result
        /// is returned as produced.
        /// </summary>
        public XmlDocument GRL_GETINFOLOCATION()
        {
            GSQL goSQL = new GSQL(gsConexion);
            long lError = 0;
            string lsError = string.Empty;
            XmlDocument xmlComerciales = new XmlDocument();
            SqlParameter oparam = new SqlParameter();
            string sQuery;
            sQuery = "GRL_GETINFOLOCATION";

            xmlComerciales = goSQL.sql_SeleccionRegistrosXMLExplicit(sQuery, ref lError, ref lsError);
            goSQL.closeConnection();
            if (lError != 0)
            {
                xmlComerciales.LoadXml("<RESPUESTA><ERROR>" + lError + "</ERROR><DESCRIPCION>" + lsError + "</DESCRIPCION></RESPUESTA>");
                return xmlComerciales;
            }
            else
            {
                return xmlComerciales;
            }
        }



        /// <summary>
        /// Consulta las Plantillas T y H para el proceso de creación y/o visualización de documentos a usuarios finales
        /// </summary>
        /// <param name="numeroCuenta"></param>
        /// <returns></returns>
        public XmlDocument getPlantillasIbyNumeroCuenta(string numeroCuenta)
        {
            // Returns the templates tied to one account number as FOR XML output. On an exception
            // the answer is code 1000 with the message.
            string sQuery;
            XmlDocument xResult;
            long lError = 0;
            string lsError = "";

            GSQL loSQL = new GSQL(gsConexion);
            try
            {
                sQuery = "DECLARE @IdPlantilla AS VARCHAR(10) ";
                // First statement: stores in @IdPlantilla the template list of the account, a
                // comma-separated text; the account number is quote-escaped before concatenation.
                sQuery += "SELECT @IdPlantilla=IdPlantilla FROM CuentasLinea cli WITH(NOLOCK) WHERE cli.IdLorrinix = '"+ gsIdkatios + "' AND cli.Numero='" + escaparSQL(numeroCuenta) + "' ";
                sQuery += "SELECT * ";
                sQuery += "FROM TBLPlantillasI tbi WITH(NOLOCK) ";
                // Second statement: selects the CUENTAS templates whose id is one of the entries
                // produced by the database SPLIT function over @IdPlantilla. An account with no
                // list yields no rows.
                sQuery += "WHERE tbi.IdLorrinix = '"+ gsIdkatios + "' AND tbi.IdProceso='CUENTAS' AND tbi.IdPlantilla in (SELECT VALUE FROM SPLIT(',',@IdPlantilla)) for xml AUTO,TYPE";


                xResult = loSQL.sql_SeleccionRegistrosXML(sQuery, ref lError, ref lsError);
            }
            catch (Exception ex)
            {
                xResult = new XmlDocument();
                xResult.LoadXml("<RESPUESTA><ERROR>1000</ERROR><DESCRIPCION>" + ex.Message + "</DESCRIPCION></RESPUESTA>");
            }

            return xResult;
        }

        /// <summary>
        /// Consulta los opciones del motor de fabrica
        /// </summary>
        /// <returns></returns>
        public XmlDocument getOpcionesMotorFabrica()
        {
            // Returns every row of MP_OpcionesPoliticas for the tenant as FOR XML; the column
            // filtered here is named idkatios. On an exception the answer is code 1000 with the
            // message.
            string sQuery;
            XmlDocument xResult;
            long lError = 0;
            string lsError = "";

            GSQL loSQL = new GSQL(gsConexion);
            try
            {
                sQuery = "select * from MP_OpcionesPoliticas Opciones where idkatios='"+gsIdkatios+"' for xml AUTO,TYPE ";

                xResult = loSQL.sql_SeleccionRegistrosXML(sQuery, ref lError, ref lsError);
            }
            catch (Exception ex)
            {
                xResult = new XmlDocument();
                xResult.LoadXml("<RESPUESTA><ERROR>1000</ERROR><DESCRIPCION>" + ex.Message + "</DESCRIPCION></RESPUESTA>");
            }

            return xResult;
        }


        /// <summary>
        /// Runs several procedures named in one comma-separated string with the same attributes and
        /// merges their answers under one RESPUESTA element. The first procedure that answers null
        /// or with RESPUESTA/ERROR stops the loop, and its answer is returned alone, discarding
        /// results already gathered.
        /// </summary>
        public XmlDocument ejecutarVariosStoredGenerico(String storedsNames, String attributes, String cadenaAlternativa)
        {
            XmlDocument doc = new XmlDocument();
            XmlDocument arrayRespuestasStored;
            XmlNode nodeRespuestaStored;
            // Empty pieces are skipped by the check below, so "SP_A,,SP_B," runs SP_A and SP_B
            // only.
            String[] arrayStoredNames = storedsNames.Split(',');
            doc.LoadXml("<RESPUESTA></RESPUESTA>");

            foreach (String storedName in arrayStoredNames)
            {
                if (storedName != "")
                {
                    // aplAtributos true routes each call to ejecutarStoredGenXMLConParametros,
                    // which uses the procedure's own declared parameters. cadenaAlternativa is
                    // passed along but is not read on that branch.
                    arrayRespuestasStored = ejecutar_stored_generico(storedName, attributes, true, cadenaAlternativa);
                    if (arrayRespuestasStored != null && arrayRespuestasStored.SelectSingleNode("RESPUESTA/ERROR") == null)
                    {
                        if (arrayRespuestasStored.SelectSingleNode("RESPUESTA").HasChildNodes)
                        {
                            // Only the first child of each answer's RESPUESTA is appended, so an
                            // answer with several top-level rows contributes just its first one.
                            nodeRespuestaStored = doc.ImportNode(arrayRespuestasStored.SelectSingleNode("RESPUESTA").FirstChild, true);
                            doc.DocumentElement.AppendChild(nodeRespuestaStored);
                        }
                    }
                    else
                    {
                        return arrayRespuestasStored;
                    }
                }
            }
            return doc;
        }
        /// <summary>
        /// Metodo que ejecuta un sp dado en la configuration del sp, teniendo en cuenta los parámetros que recibe y retorna un json
        /// </summary>
        /// <param name="stored_name"></param>
        /// <param name="x_attributes"></param>
        /// <param name="sDownload"></param>
        /// <returns></returns>
        public JObject ejecutarStoredGenericoJson(string stored_name, XmlDocument x_attributes, string sDownload, GSQL oSQL = null, SqlCommand oCmdEjecutar = null)
        {
            // Runs a named procedure with DATOS children as VarChar parameters and returns the
            // JSON text it produces under "data". When oSQL or oCmdEjecutar is null, it creates
            // them and sets existListaSP or existTransaccion, and only resources it created are
            // committed, rolled back or closed here. A caller that passes both keeps full control
            // of its transaction.
            we7Trace.GetInstance.escribir(0, "ejecutarStoredGenericoJson", "Entro");
            JObject jResultado = new JObject();
            long lError = 0;
            string lsError = "";
            bool existListaSP = false;
            bool existTransaccion = false;
            try
            {
                if (oSQL == null)
                {
                    oSQL = new GSQL(gsConexion);
                    existListaSP = true;
                }
                if (oCmdEjecutar == null)
                {
                    // A command created here always carries a new transaction, even for reads, and
                    // is committed at the end of a successful run.
                    oCmdEjecutar = oSQL.crearTransaccion(ref lError, ref lsError);
                    existTransaccion = true;
                }

                SqlParameter oparam = new SqlParameter();
                oCmdEjecutar.Parameters.Clear();
                oCmdEjecutar.CommandType = CommandType.StoredProcedure;
                oCmdEjecutar.CommandText = stored_name;

                oparam = oCmdEjecutar.Parameters.Add("@IDKATIOS", SqlDbType.VarChar);
                oparam.Value = gsIdkatios;
                // x_attributes must contain /Respuesta/DATOS. Each child becomes "@" plus its
                // element name, for example <FECHA>x</FECHA> becomes @FECHA = "x". ORQUESTADORA99
                // is skipped, and this method does not switch connections on it.
                foreach (XmlNode nodo in x_attributes.SelectSingleNode("/Respuesta/DATOS").ChildNodes)
                {
                    if (nodo.Name.Trim().ToUpper() != "ORQUESTADORA99")
                    {
                        oparam = oCmdEjecutar.Parameters.Add("@" + nodo.Name, SqlDbType.VarChar);
                        oparam.Value = nodo.InnerText;
                    }
                }
                oSQL.sql_EjecutaSPQuery(oCmdEjecutar, ref lError, ref lsError);
                if (lError != 0) throw new Exception("Error en comando: " + lsError);

                // The JSON text may come back over several rows, so every row's first column is
                // appended before a single parse; the using block closes the reader before the
                // commit below.
                using (SqlDataReader reader2 = oCmdEjecutar.ExecuteReader())
                {
                    if (reader2.HasRows)
                    {
                        StringBuilder jsonOutput = new StringBuilder();
                        while (reader2.Read())
                        {
                            jsonOutput.Append(reader2.GetString(0));
                        }
						jResultado["data"] = JToken.Parse(jsonOutput.ToString());
                    }
                    else
                    {
                        // No rows is reported as an "Error" property while the owned transaction
                        // is still committed below.
                        jResultado["Error"] = "No data found";
                    }
                }
            }
            catch (Exception e)
            {
                lError = lError != 0 ? lError : 9999;
                jResultado["Error"] = e.Message;
                // Rollback and close happen only for a transaction this method opened, so a
                // caller's transaction is never ended here.
                if (existTransaccion)
                {
                    if (oCmdEjecutar != null)
                    {
                        if (oCmdEjecutar.Transaction != null)
                        {
                            oCmdEjecutar.Transaction.Rollback();
                            oCmdEjecutar.Connection.Close();
                        }
                    }
                }
                if (existListaSP)
                {
                    oSQL.closeConnection();
                }
                return jResultado;
            }


            // Commit for the owned transaction, followed by closing its connection; this runs only
            // on the non-exception path because the catch returns early.
            if (existTransaccion)
            {
                if (oCmdEjecutar != null)
                {
                    oCmdEjecutar.Transaction.Commit();
                    oCmdEjecutar.Connection.Close();
                }
            }

            if (existListaSP)
            {
                oSQL.closeConnection();
            }
            we7Trace.GetInstance.escribir(0, "ejecutarStoredGenericoJson", "Salio");

            return jResultado;
        }



        /// <summary>
        /// Metodo que recibe el nombre de un store procedure con los atributos que recibe y lo ejecuta.
        /// </summary>
        /// <param name="stored_name"></param>
        /// <param name="x_attributes"></param>
        /// <returns></returns>
        public XmlDocument ejecutarStoredGenerico(string stored_name, XmlDocument x_attributes, string ip = "")
        {
            // Entry point for running one or more named procedures from a request. It looks up an
            // alternative connection string, rejects a duplicate request from the same IP, takes a
            // lock row, runs the procedures, echoes the DATOS input into a successful answer, and
            // releases the lock. Exceptions are only logged, and the method returns whatever
            // answer it has at that point.
            we7Trace.GetInstance.escribir(1, "ejecutarStoredGenerico", "Entro: "+this.gsIdkatios);
            XmlDocument respuesta_xml = new XmlDocument();
            try
            {
                XmlNode nodeRespuestaSP;
                String respuesta_atributos = x_attributes.OuterXml;

                if (stored_name != "")
                {
                    // The alternative connection string is looked up from the full stored_name
                    // text; for a comma-separated list that is the whole list.
                    String cadenaAlternativa = getCadenaXStored(stored_name);
                    we7Trace.GetInstance.escribir(1, "ejecutarStoredGenerico", "Entro validar: IP: " + ip+" - stored: "+stored_name + " - atributos: "+respuesta_atributos);
                   // An empty ip skips the duplicate check, but the lock below is still taken and
                   // released.
                   if (ip != "" && validarPeticion(stored_name, respuesta_atributos, ip))
                    {
                        respuesta_xml.LoadXml("<RESPUESTA><ERROR>1</ERROR><DESCRIPCION>Peticion ya esta en ejecucion</DESCRIPCION></RESPUESTA>");

                        return respuesta_xml;
                    }
                    we7Trace.GetInstance.escribir(1, "ejecutarStoredGenerico", "Bloquear: IP: " + ip + " - stored: " + stored_name + " - atributos: " + respuesta_atributos);
                    // The id returned by the lock procedure is what desbloquearPeticion needs
                    // later; "0" comes back when the lock could not be taken.
                    String id_bloqueo = bloquearPeticion(stored_name, respuesta_atributos, ip);
                    // A comma in the name selects the multi-procedure path, which uses declared
                    // parameters and ignores the alternative connection; a single name uses the
                    // DATOS children as given and may use the alternative connection.
                    if(stored_name.Contains(","))
                        respuesta_xml = ejecutarVariosStoredGenerico(stored_name, x_attributes.SelectSingleNode("Respuesta").InnerXml, cadenaAlternativa);
                    else
                        respuesta_xml = ejecutar_stored_generico(stored_name, x_attributes.SelectSingleNode("Respuesta").InnerXml, false, cadenaAlternativa);
                    we7Trace.GetInstance.escribir(1, "ejecutarStoredGenerico", "respuesta_xml: " + respuesta_xml.OuterXml);
                    // The input DATOS node is appended to successful answers, so the caller gets
                    // back the parameters it sent beside the results.
                    if (respuesta_xml.SelectSingleNode("RESPUESTA/ERROR") == null && x_attributes.SelectSingleNode("Respuesta/DATOS") != null)
                    {
                        nodeRespuestaSP = respuesta_xml.ImportNode(x_attributes.SelectSingleNode("Respuesta/DATOS"), true);
                        respuesta_xml.DocumentElement.AppendChild(nodeRespuestaSP);
                    }
                    we7Trace.GetInstance.escribir(1, "ejecutarStoredGenerico", "Desbloquear: IP: " + ip + " - stored: " + stored_name + " - atributos: " + x_attributes.OuterXml);
                    // The alternative connection string is passed to the unlock procedure as
                    // @CADENA.
                    desbloquearPeticion(id_bloqueo, cadenaAlternativa);
                }
                else
                {
                    we7Trace.GetInstance.escribir(1, "ejecutarStoredGenerico", "Stored vacio: " + ip + " - stored: " + stored_name + " - atributos: " + respuesta_atributos);
                }
            }
            catch (Exception ex)
            {
                StackTrace st = new StackTrace(ex, true);
                StackFrame sf = st.GetFrame(0);
                int nError = sf.GetFileLineNumber();
                string err = "Linea: " + nError + " - Mensaje: " + ex.Message;
                we7Trace.GetInstance.escribir(1, "ejecutarStoredGenerico", "CATCH: " + err);
            }
            we7Trace.GetInstance.escribir(1, "ejecutarStoredGenerico", "Salio: " + this.gsIdkatios);
            return respuesta_xml;
        }




        /// <summary>
        /// Ejecuta un stored generico con los atributos recibidos en XML
        /// </summary>
        /// <param name="stored_name"></param>
        /// <param name="attributes"></param>
        /// <returns></returns>
        public XmlDocument ejecutar_stored_generico(string stored_name, string attributes, Boolean aplAtributos = false, String cadenaAlternativa = "")
        {
            // Loads the attributes text as an XML document and dispatches to one of the two
            // runners. The text is the inner XML of Respuesta, so it must have a single root
            // element, normally DATOS. Two sibling elements make LoadXml throw, which returns code
            // 1000 with the message.
            we7Trace.GetInstance.escribir(1, "ejecutar_stored_generico", "Entro");

            XmlDocument respuesta_xml;
            XmlDocument xml = new XmlDocument();
            // rnKat is created for the tenant but not used by the dispatch below.
            FRNLorrinix rnKat = new FRNLorrinix(this.gsIdkatios);
            try
            {
                xml.LoadXml(attributes);
                if (aplAtributos)
                {
                    respuesta_xml = ejecutarStoredGenXMLConParametros(stored_name, xml);
                }
                else
                {
                    respuesta_xml = ejecutarStoredGenXML(stored_name, xml, cadenaAlternativa);
                }
            }
            catch (Exception ex)
            {
                StackTrace st = new StackTrace(ex, true);
                StackFrame sf = st.GetFrame(0);
                int nError = sf.GetFileLineNumber();
                string err = "Linea: " + nError + " - Mensaje: " + ex.Message;
                we7Trace.GetInstance.escribir(1, "ejecutar_stored_generico", "CATCH: " + err);
                respuesta_xml = new XmlDocument();
                respuesta_xml.LoadXml("<RESPUESTA><ERROR>1000</ERROR><DESCRIPCION>" + ex.Message + "</DESCRIPCION></RESPUESTA>");
            }
            we7Trace.GetInstance.escribir(1, "ejecutar_stored_generico", "Salio");
            return respuesta_xml;
        }


        /// <summary>
        /// Metodo que recibe el nombre de un store procedure con los atributos que recibe y lo ejecuta.
        /// </summary>
        /// <param name="sStoredName"></param>
        /// <param name="ixTotales"></param>
        /// <returns></returns>
        public XmlDocument ejecutarStoredGenXMLConParametros(string sStoredName, XmlDocument ixTotales)
        {
            // Runs a procedure using only the parameters the procedure itself declares, each
            // filled from the DATOS child of the same name. Returns null when no command could be
            // created, and an empty XmlDocument after any exception.
            long lcod = 0; string lsError = "";
            Dictionary<string, string> parametros = new Dictionary<string, string>();
            XmlNode nodo;
            try
            {
                GSQL campo;

                // if connection is orquestadora

                if (ixTotales.SelectSingleNode("DATOS/ORQUESTADORA99") != null)
                    campo = new GSQL(gsConexionOrq);
                else
                    campo = new GSQL(gsConexion);
                //convertir parametros del spGenerico

                SqlCommand cmdQuery = campo.crearComando(ref lcod, ref lsError);
                if (cmdQuery == null)
                {
                    campo.closeConnection();
                    return null;
                }
                cmdQuery.CommandType = CommandType.StoredProcedure;
                cmdQuery.CommandText = sStoredName;
                // DeriveParameters asks the server for the procedure's parameter list, including
                // @RETURN_VALUE. Each name is looked up without its "@", for example @FECHA
                // becomes DATOS/FECHA, and declared parameters with no matching element are left
                // out.
                SqlCommandBuilder.DeriveParameters(cmdQuery);
                foreach (SqlParameter sp in cmdQuery.Parameters)
                {
                    Console.WriteLine(sp.ParameterName);
                    nodo = ixTotales.SelectSingleNode("DATOS/" + sp.ParameterName.Replace("@", ""));
                    if (nodo != null)
                    {
                        parametros.Add(sp.ParameterName, nodo.InnerText);
                    }
                }
                // The derived list is cleared and rebuilt with @IDKATIOS first and every matched
                // value as VarChar; the declared types are used only for matching names, and the
                // server converts the text values.
                cmdQuery.Parameters.Clear();
                //Parametros de todos los spGenericos
                SqlParameter oparam = cmdQuery.Parameters.Add("@IDKATIOS", SqlDbType.VarChar);
                oparam.Value = this.gsIdkatios;
                foreach (KeyValuePair<string, string> keys in parametros)
                {
                    oparam = cmdQuery.Parameters.Add(keys.Key, SqlDbType.VarChar);
                    oparam.Value = keys.Value;
                }
                XmlDocument ix = campo.sql_SeleccionRegistrosXMLExplicit(cmdQuery, ref lcod, ref lsError, false, false);
                campo.closeConnection();
                return ix;
            }
            catch (Exception ex) { }
            return new XmlDocument();
        }


        /// <summary>
        /// Runs a procedure passing every DATOS child as a VarChar parameter, whether or not the
        /// procedure declares it. The connection is chosen in this order: the orchestrator string
        /// when ORQUESTADORA99 is present, then cadenaAlternativa when it is not empty, then the
        /// company string. Returns null when no command could be created, and the empty initial
        /// document after an exception.
        /// </summary>
        public XmlDocument ejecutarStoredGenXML(string sStoredName, XmlDocument ixTotales, String cadenaAlternativa = "")
        {
            we7Trace.GetInstance.escribir(1, "ejecutarStoredGenXML", "Entro");
            long lcod = 0; string lsError = "";
            GSQL campo;
            SqlCommand cmdQuery;
            SqlParameter oparam = new SqlParameter();
            XmlDocument ix = new XmlDocument();
            XmlDocument doc = new XmlDocument();
            try
            {
                // if connection is orquestadora
                if (ixTotales.SelectSingleNode("DATOS/ORQUESTADORA99") != null)
                    campo = new GSQL(gsConexionOrq);
                else
                {
                    if (!cadenaAlternativa.Equals(""))
                        campo = new GSQL(cadenaAlternativa);
                    else
                        campo = new GSQL(gsConexion);
                }

                cmdQuery = campo.crearComando(ref lcod, ref lsError);
                we7Trace.GetInstance.escribir(1, "ejecutarStoredGenXML", "crearComando sError: "+lsError);
                if (cmdQuery == null)
                {
                    campo.closeConnection();
                    return null;
                }
                cmdQuery.Parameters.Clear();
                cmdQuery.CommandType = CommandType.StoredProcedure;
                cmdQuery.CommandText = sStoredName;
                oparam = cmdQuery.Parameters.Add("@IDKATIOS", SqlDbType.VarChar);
                oparam.Value = this.gsIdkatios;
                
                    // Unlike ejecutarStoredGenXMLConParametros, an element name the procedure does
                    // not declare is still sent, so every DATOS child must match a parameter of
                    // the procedure.
                    foreach (XmlNode nodo in ixTotales.SelectSingleNode("DATOS").ChildNodes)
                    {
                        if (nodo.Name.Trim().ToUpper() != "ORQUESTADORA99")
                        {
                            oparam = cmdQuery.Parameters.Add("@" + nodo.Name, SqlDbType.VarChar);
                            oparam.Value = nodo.InnerText;
                        }
                    }
                doc = campo.sql_SeleccionRegistrosXMLExplicit(cmdQuery, ref lcod, ref lsError, false, false);
                campo.closeConnection();
            }
            catch (Exception ex) {
                StackTrace st = new StackTrace(ex, true);
                StackFrame sf = st.GetFrame(0);
                int nError = sf.GetFileLineNumber();
                string err = "Linea: " + nError + " - Mensaje: " + ex.Message;
                we7Trace.GetInstance.escribir(1, "ejecutarStoredGenXML", "CATCH: " + err + " - sError: "+lsError);
            }
            we7Trace.GetInstance.escribir(1, "ejecutarStoredGenXML", "Salio sError: " + lsError);
            return doc;
        }




        /// <summary>
        /// Looks up an alternative connection string for a procedure in RepSPXReportes and returns
        /// it, or an empty string when there is no row, the value is empty, or the query fails.
        /// Callers treat an empty string as "use the company connection".
        /// </summary>
        public String getCadenaXStored(string sStoredName)
        {
            XmlDocument ix = new XmlDocument();
            string cadenaAlternativa = "";
            try
            {
                GSQL campo = new GSQL(gsConexion);
                long lcod = 0; string lsError = "";

                // ISNULL makes a stored NULL come back as an empty attribute value, and the
                // procedure name is quote-escaped before concatenation.
                string sQuery = "select ISNULL(StringConnection,'') AS Valor from RepSPXReportes WITH(NOLOCK) WHERE IDKATIOS='" + gsIdkatios + "' AND SP='" + escaparSQL(sStoredName) + "' FOR XML AUTO,TYPE ";
                ix = campo.sql_SeleccionRegistrosXML(sQuery, ref lcod, ref lsError);
                if (lcod == 0)
                {
                    if (ix.SelectSingleNode("RESPUESTA/RepSPXReportes") != null && ix.SelectSingleNode("RESPUESTA/RepSPXReportes").Attributes["Valor"] != null)
                    {
                        cadenaAlternativa = ix.SelectSingleNode("RESPUESTA/RepSPXReportes").Attributes["Valor"].Value;
                    }
                }
                else
                {
                    Trace.we7Trace.GetInstance.escribir(0, "getCadenaXStored", "Error en SP: " + sStoredName+" - "+lcod+" - "+lsError);
                }
                campo.closeConnection();
            }
            catch (Exception ex)
            {
                Trace.we7Trace.GetInstance.escribir(0, "getCadenaXStored", "Error en SP: " + sStoredName+" - " + ex.Message);
            }
            // Only "si" or "no" is logged, so the connection string itself is never written to the
            // trace.
            Trace.we7Trace.GetInstance.escribir(1, "getCadenaXStored", "Salio cadenaAlternativa: " + (cadenaAlternativa.Equals("") ? "no" : "si"));
            return cadenaAlternativa;
        }
        /// <summary>
        /// Dictionary entries for one language; null on a database error or an exception, so
        /// callers must check for null.
        /// </summary>
        public XmlDocument getDiccionarioIdioma(string idioma)
        {
            long lcod = 0; string lsError = string.Empty;
            GSQL campo = new GSQL(gsConexion);
            SqlCommand cmdQuery = campo.crearComando(ref lcod, ref lsError);
            SqlParameter oparam = new SqlParameter();
            XmlDocument xml = new XmlDocument();
            try
            {
                cmdQuery.Parameters.Clear();
                cmdQuery.CommandType = CommandType.StoredProcedure;
                cmdQuery.CommandText = "getDiccionarioIdioma";
                oparam = cmdQuery.Parameters.Add("@IDKATIOS", SqlDbType.VarChar);
                oparam.Value = gsIdkatios;
                oparam = cmdQuery.Parameters.Add("@IDIOMA", SqlDbType.VarChar);
                oparam.Value = idioma;
                xml = campo.sql_SeleccionRegistrosXMLExplicit(cmdQuery, ref lcod, ref lsError, false, false);
                if (lcod != 0)
                {
                    xml = null;
                }
            }
            catch (Exception ex)
            {
                xml = null;
            }
            campo.closeConnection();
            return xml;
        }

        /// <summary>
        /// Tenant configuration read through the V2 XML selector; null on a database error or an
        /// exception.
        /// </summary>
        public XmlDocument getConfiguracionLorrinix()
        {
            long lcod = 0; string lsError = string.Empty;
            GSQL campo = new GSQL(gsConexion);
            SqlCommand cmdQuery = campo.crearComando(ref lcod, ref lsError);
            SqlParameter oparam = new SqlParameter();
            XmlDocument xml = new XmlDocument();
            try
            {
                cmdQuery.Parameters.Clear();
                cmdQuery.CommandType = CommandType.StoredProcedure;
                cmdQuery.CommandText = "getConfiguracionLorrinix";
                oparam = cmdQuery.Parameters.Add("@IDKATIOS", SqlDbType.VarChar);
                oparam.Value = gsIdkatios;
                xml = campo.sql_SeleccionRegistrosXMLExplicitV2(cmdQuery, ref lcod, ref lsError, false, false);
                if (lcod != 0)
                {
                    xml = null;
                }
            }
            catch (Exception ex)
            {
                xml = null;
            }
            campo.closeConnection();
            return xml;
        }

        /// <summary>
        /// Classification list of one type through GET_M3CLASIFICACION. A database error becomes
        /// RESPUESTA/ERROR with its own code, and an exception becomes the fixed 9999 answer.
        /// </summary>
        public XmlDocument M3GetClasificacion(string sTipoClasificacion)
        {
            XmlDocument rsp;
            try
            {
                GSQL loSQL = new GSQL(gsConexion);
                long lError = 0;
                string sError = "";
                SqlCommand oCmdEjecutar = loSQL.crearComando(ref lError, ref sError);
                SqlParameter oparam = new SqlParameter();

                //El objeto SqlCommand esta creado y con la base de datos direccionada.
                //Definir el procedimiento almacenado:
                oCmdEjecutar.Parameters.Clear();
                oCmdEjecutar.CommandType = CommandType.StoredProcedure;
                oCmdEjecutar.CommandText = "GET_M3CLASIFICACION";

                oparam = oCmdEjecutar.Parameters.Add("@IDKATIOS", SqlDbType.VarChar);
                oparam.Value = gsIdkatios;

                oparam = oCmdEjecutar.Parameters.Add("@TIPO", SqlDbType.VarChar);
                oparam.Value = sTipoClasificacion;

                rsp = loSQL.sql_SeleccionRegistrosXMLExplicit(oCmdEjecutar, ref lError, ref sError, false, false);
                if (lError != 0)
                {
                    rsp = new XmlDocument();
                    rsp.LoadXml("<RESPUESTA><ERROR>" + lError + "</ERROR><DESCRIPCION>" + sError + "</DESCRIPCION></RESPUESTA>");
                }
                loSQL.closeConnection();

               return rsp;
            }
            catch (Exception ex)
            {
                rsp = new XmlDocument();
                rsp.LoadXml("<RESPUESTA><ERROR>9999</ERROR><DESCRIPCION>ERROR NO CONTROLADO M3GetClasificacion</DESCRIPCION></RESPUESTA>");
                return rsp;
            }
        }
        /// <summary>
        /// Spells a number in Spanish capitals by recursion: fixed words for special values,
        /// composed forms for ranges. Examples: 17 gives DIECISIETE, 21 VEINTIUNO, 45 CUARENTA Y
        /// CINCO, 150 CIENTO CINCUENTA, 250 DOSCIENTOS CINCUENTA (200 gives DOS plus CIENTOS), and
        /// 1500 MIL QUINIENTOS.
        /// </summary>
        public String toTextSpanish(double value)
        {
            string Num2Text = "";
            // Decimals are dropped before any test, so 3.9 spells TRES; cents have to be spelled
            // by the caller.
            value = Math.Truncate(value);
            // The chain is ordered by ascending thresholds. Each "value < N" branch relies on
            // every smaller special case having been tested above, so inserting a new branch out
            // of order changes the words for the values it overlaps.
            if (value == 0) Num2Text = "CERO";
            else if (value == 1) Num2Text = "UNO";
            else if (value == 2) Num2Text = "DOS";
            else if (value == 3) Num2Text = "TRES";
            else if (value == 4) Num2Text = "CUATRO";
            else if (value == 5) Num2Text = "CINCO";
            else if (value == 6) Num2Text = "SEIS";
            else if (value == 7) Num2Text = "SIETE";
            else if (value == 8) Num2Text = "OCHO";
            else if (value == 9) Num2Text = "NUEVE";
            else if (value == 10) Num2Text = "DIEZ";
            else if (value == 11) Num2Text = "ONCE";
            else if (value == 12) Num2Text = "DOCE";
            else if (value == 13) Num2Text = "TRECE";
            else if (value == 14) Num2Text = "CATORCE";
            else if (value == 15) Num2Text = "QUINCE";
            else if (value < 20) Num2Text = "DIECI" + toTextSpanish(value - 10);
            else if (value == 20) Num2Text = "VEINTE";
            else if (value < 30) Num2Text = "VEINTI" + toTextSpanish(value - 20);
            else if (value == 30) Num2Text = "TREINTA";
            else if (value == 40) Num2Text = "CUARENTA";
            else if (value == 50) Num2Text = "CINCUENTA";
            else if (value == 60) Num2Text = "SESENTA";
            else if (value == 70) Num2Text = "SETENTA";
            else if (value == 80) Num2Text = "OCHENTA";
            else if (value == 90) Num2Text = "NOVENTA";
            else if (value < 100) Num2Text = toTextSpanish(Math.Truncate(value/10) * 10) + " Y " + toTextSpanish(value % 10);
            else if (value == 100) Num2Text = "CIEN";
            else if (value < 200) Num2Text = "CIENTO " + toTextSpanish(value - 100);
            else if ((value == 200) || (value == 300) || (value == 400) || (value == 600) || (value == 800)) Num2Text = toTextSpanish(Math.Truncate(value / 100)) + "CIENTOS";
            // 200,300,400,600 y 800 terminan en CIENTOS
            else if (value == 500) Num2Text = "QUINIENTOS";
            else if (value == 700) Num2Text = "SETECIENTOS";
            else if (value == 900) Num2Text = "NOVECIENTOS";
            else if (value < 1000) Num2Text = toTextSpanish(Math.Truncate(value / 100) * 100) + " " + toTextSpanish(value % 100);
            // Ahora se numeran miles y para mayor facilidad se numeran de 1 en 1 mil
            else if (value == 1000) Num2Text = "MIL";
            else if (value < 2000) Num2Text = "MIL " + toTextSpanish(value % 1000);
            else if (value < 1000000)
            {
                // Covers 2,000 to 999,999. Example: 25300 gives VEINTICINCO, then " MIL", then "
                // TRESCIENTOS", that is "VEINTICINCO MIL TRESCIENTOS". An exact multiple like 5000
                // stops at "CINCO MIL" because the remainder is 0.
                Num2Text = toTextSpanish(Math.Truncate(value / 1000)) + " MIL"; //Ahora tengo de 2 a 999 Mil
                if ((value % 1000) > 0) Num2Text = Num2Text + " " + toTextSpanish(value % 1000);
            }
            //De ahora en adelante la cantidad de MILLONES tendrá libre numeración: 900 MIL+, 900 MILLONES+
            else if (value == 1000000) Num2Text = "UN MILLON";
            else if (value < 2000000) Num2Text = "UN MILLON " + toTextSpanish(value % 1000000);
            else if (value < 1000000000000)
            {
                // Covers 2,000,000 up to just below 10^12. The word carries a trailing space, so
                // 3000000 gives "TRES MILLONES " and 3000005 gives "TRES MILLONES  CINCO" with two
                // spaces. The branch above it handles 1,000,001 to 1,999,999, for example 1500000
                // gives "UN MILLON QUINIENTOS MIL".
                Num2Text = toTextSpanish(Math.Truncate(value / 1000000)) + " MILLONES "; //Ahora tengo de 2 a 999 mil Millones
                if ((value - (Math.Truncate(value / 1000000) * 1000000)) > 0) Num2Text = Num2Text + " " + toTextSpanish(value - (Math.Truncate(value / 1000000) * 1000000));
            }
            else if (value == 1000000000000) Num2Text = "UN BILLON"; //Un Billon son 10^12
            else if (value < 2000000000000) Num2Text = "UN BILLON " + toTextSpanish(value - (Math.Truncate(value / 1000000000000) * 1000000000000));
            else
            {
                // At or above 2×10^12 the count of billions is spelled recursively before "
                // BILLONES", and a non-zero remainder below 10^12 is appended after a space.
                Num2Text = toTextSpanish(Math.Truncate(value / 1000000000000)) + " BILLONES";
                if ((value - (Math.Truncate(value / 1000000000000) * 1000000000000)) > 0) Num2Text = Num2Text + " " + toTextSpanish(value - (Math.Truncate(value / 1000000000000) * 1000000000000));
            }
            return Num2Text;
        }
        /// <summary>
        /// Writes an incoming JSON payload to the tenant's spool folder for later processing and
        /// answers with the file path. The shared static LockObject serializes all calls to this
        /// method and importarDataXML across instances. For the two order templates tested first, a
        /// new order is written only once, checked against an archive copy; for the cancel-filtered
        /// template, cancellation events are not written.
        /// </summary>
        public XmlDocument importarData(string arcJson, string idPlantilla)
        {
            WE8Generales.ProcesosEA procEA = new WE8Generales.ProcesosEA(gsIdkatios);
            XmlDocument xResp = new XmlDocument();
            String uploadPath = @"G:\FTP\@\SpoolM3";
            string filePath = "";
            Trace.we7Trace.GetInstance.escribir(1, "importarData", "entro");
            //Si lockeamos no me paraleliza el proceso
            lock (LockObject)
            {
                try
                {
                    // The pathFTP setting replaces the built-in default only when it is present
                    // and not empty. Every '@' in the path is later replaced by the tenant id.
                    if (ConfigurationManager.AppSettings["pathFTP"] != null && !ConfigurationManager.AppSettings["pathFTP"].ToString().Equals("")) uploadPath = ConfigurationManager.AppSettings["pathFTP"].ToString();
                    // Backslashes become '/' and only the last segment is kept, so "a\b\T1" or
                    // "a/b/T1" both give "T1"; the template name cannot carry directory parts into
                    // the file path.
                    idPlantilla = Path.GetFileName(idPlantilla.Replace('\\', '/'));
                    JObject oJson = JObject.Parse(arcJson);
                    // Naming rule: the two order templates tested first use data.order_id when
                    // type is "orderNew", the next pair use order_detail.order_id, and anything
                    // else uses a UTC timestamp formatted yyyyMMddHHmmssfff. Example: template T1
                    // with no order id produces T1_ followed by the timestamp and ".json".
                    if ((idPlantilla.Equals("VENTADIDI") || idPlantilla.Equals("VENTADIDIMX")) && oJson["data"] != null && oJson["data"]["order_id"] != null && oJson["type"] != null && oJson["type"].ToString() == "orderNew")
                        filePath = uploadPath.Replace("@", gsIdkatios) + "\\" + idPlantilla + "_" + oJson["data"]["order_id"] + ".json";
                    else if((idPlantilla.Equals("VENTARAPPI") || idPlantilla.Equals("VENTARAPPIMX")) && oJson["order_detail"] != null && oJson["order_detail"]["order_id"] != null)
                        filePath = uploadPath.Replace("@", gsIdkatios) + "\\" + idPlantilla + "_" + oJson["order_detail"]["order_id"] + ".json";
                    else
                        filePath = uploadPath.Replace("@", gsIdkatios) + "\\" + idPlantilla + "_" + DateTime.UtcNow.ToString("yyyyMMddHHmmssfff", CultureInfo.InvariantCulture) + ".json";
                    
                    Trace.we7Trace.GetInstance.escribir(1, "importarData", "filepath "+ filePath);

                    // For these templates an archive copy named by order_id is kept in a
                    // subfolder. Both files are written only for an "orderNew" event whose archive
                    // copy does not yet exist, so a repeated notification of the same order writes
                    // nothing. A payload without data makes the indexer chain throw, which returns
                    // code 9999.
                    if (idPlantilla.Equals("VENTADIDI") || idPlantilla.Equals("VENTADIDIMX"))
                    {
                        string historicoDidi = uploadPath.Replace("@", gsIdkatios) + @"\DiDiOrders\" + idPlantilla + "_" + oJson["data"]["order_id"] + ".json";
                        Directory.CreateDirectory(Path.GetDirectoryName(historicoDidi));
                        if (oJson["type"] != null && oJson["type"].ToString() == "orderNew" && !File.Exists(historicoDidi))
                        {
                            Trace.we7Trace.GetInstance.escribir(1, "importarData", "ordenDidi " + historicoDidi);
                            File.WriteAllText(historicoDidi, arcJson);
                            File.WriteAllText(filePath, arcJson);
                        }
                    }
                    else if (idPlantilla.Equals("OCUBER"))
                    {
                        // Written unless event_type is the cancel event; when event_type is absent
                        // nothing is written either.
                        if (oJson["event_type"] != null && !oJson["event_type"].ToString().Equals("orders.cancel")) File.WriteAllText(filePath, arcJson);
                    }
                    else
                        File.WriteAllText(filePath, arcJson);

                    // The answer always reports code 0 with the computed path, including the cases
                    // above where no file was written.
                    xResp.LoadXml("<RESPUESTA><ERROR>0</ERROR><DESCRIPCION>"+ filePath + "</DESCRIPCION></RESPUESTA>");
                }
                catch (Exception ex)
                {
                    Trace.we7Trace.GetInstance.escribir(1, "importarData", ex.Message);
                    xResp.LoadXml("<RESPUESTA><ERROR>9999</ERROR><DESCRIPCION>" + ex.Message + "</DESCRIPCION></RESPUESTA>");
                }
            }//Fin lockeamos

            Trace.we7Trace.GetInstance.escribir(1, "importarData", "salio ");
            return xResp;
        }
        /// <summary>
        /// Writes raw XML text to the spool folder as &lt;template&gt;_&lt;UTC timestamp&gt;.xml
        /// under the same shared lock as importarData. Here the pathFTP setting is used whenever it
        /// is present, even when empty.
        /// </summary>
        public XmlDocument importarDataXML(string sParams, string idPlantilla)
        {
            WE8Generales.ProcesosEA procEA = new WE8Generales.ProcesosEA(this.gsIdkatios);
            XmlDocument xResp = new XmlDocument();
            String uploadPath = @"G:\FTP\@\SpoolM3";
            string filePath = "";
            Trace.we7Trace.GetInstance.escribir(1, "importarDataXML", "entro");
            //Si lockeamos no me paraleliza el proceso
            lock (LockObject)
            {
                try
                {
                    if (ConfigurationManager.AppSettings["pathFTP"] != null) uploadPath = ConfigurationManager.AppSettings["pathFTP"].ToString();
                    filePath = uploadPath.Replace("@", gsIdkatios) + "\\" + Path.GetFileName(idPlantilla.Replace('\\', '/')) + "_" + DateTime.UtcNow.ToString("yyyyMMddHHmmssfff", CultureInfo.InvariantCulture) + ".xml";
                    Trace.we7Trace.GetInstance.escribir(1, "importarDataXML", "filepath " + filePath);
                    File.WriteAllText(filePath, sParams);
                    xResp.LoadXml("<RESPUESTA><ERROR>0</ERROR><DESCRIPCION>" + filePath + "</DESCRIPCION></RESPUESTA>");
                }
                catch (Exception ex)
                {
                    Trace.we7Trace.GetInstance.escribir(1, "importarDataXML", ex.Message);
                    xResp.LoadXml("<RESPUESTA><ERROR>9999</ERROR><DESCRIPCION>" + ex.Message + "</DESCRIPCION></RESPUESTA>");
                }
            }//Fin lockeamos

            Trace.we7Trace.GetInstance.escribir(1, "importarDataXML", "salio ");
            return xResp;
        }
        /// <summary>
        /// Registers an export job for the tenant through ProcesosEA with fixed settings: template
        /// "1", state "PROCESO", type "ExportarM3", service "M3". The id returned by InsertProceso
        /// is sent back in DESCRIPCION with code 0.
        /// </summary>
        public XmlDocument crearProcesoExportarReporteAsync(string infoReporte, string tDoc, string nDoc)
        {
            WE8Generales.ProcesosEA procEA = new WE8Generales.ProcesosEA(this.gsIdkatios);
            XmlDocument xResp = new XmlDocument();

            procEA.Data1 = infoReporte;
            procEA.IdPlantilla = "1";
            procEA.TDoc = tDoc;
            procEA.NDoc = nDoc;
            procEA.Estado = "PROCESO";
            procEA.TipoArchivo = 0;
            procEA.TipoProceso = "ExportarM3";
            procEA.TipoServicio = "M3";
            String IDNUEVOARCHIVO = procEA.InsertProceso(procEA);
            if (xResp != null)
            {
                xResp.LoadXml("<RESPUESTA><ERROR>0</ERROR><DESCRIPCION>" + IDNUEVOARCHIVO + "</DESCRIPCION></RESPUESTA>");
            }
            else
            {
                xResp.LoadXml("<RESPUESTA><ERROR>9999</ERROR><DESCRIPCION>ERROR AL CREAR PROCESO</DESCRIPCION></RESPUESTA>");
            }
            return xResp;

        }

        /// <summary>
        /// Homologar Nombre de TrxPPal con Id de TrxPPal desde M3GENERALES Lorrinix @sName
        /// </summary>
        /// <param name="sName"></param>
        /// <returns></returns>
        public string GetIdTrxPPalByName(string sName, string sNameTrx)
        {
            // Returns the IDTRX attribute of the TRX entry whose TRX attribute equals sNameTrx
            // inside the XML stored for sName. Example: "<TRXPPAL><TRX TRX='PAGO'
            // IDTRX='7'/></TRXPPAL>" with sNameTrx "PAGO" returns "7". Errors come back as
            // ordinary strings starting with "Error", so callers must inspect the text to tell
            // them from an id.
            String idTrxPPal;
            XmlDocument docInfo = GetTrxPPalFromM3GENERALESByName(sName);
            if (docInfo.SelectSingleNode("/RESPUESTA/ERROR") != null)
            {
                return "Error al obtener la información de base de datos";
            }
            else
            {
                // The XPath selects by attribute value, so a document without a TRXPPAL root or
                // without a matching TRX gives the "No existe informacion" message.
                if (docInfo.SelectSingleNode("/TRXPPAL/TRX[@TRX ='" + sNameTrx + "']") != null)
                { 
                    if(docInfo.SelectSingleNode("/TRXPPAL/TRX[@TRX ='" + sNameTrx + "']/@IDTRX") != null)
                    {
                      idTrxPPal = docInfo.SelectSingleNode("/TRXPPAL/TRX[@TRX ='" + sNameTrx + "']/@IDTRX").Value;
                    }
                    else  return "Error, No existe informacion de la trx " + sNameTrx;
                }
                else
                {
                    return "Error, No existe informacion de la trx " + sNameTrx;
                }
                return idTrxPPal;
            }

        }
        /// <summary>
        /// Obtener las Trx de Lorrinix desde M3GENERALES-> Campo TrxsPPal
        /// </summary>
        /// <param name="sName"></param>
        /// <returns></returns>
        public XmlDocument GetTrxPPalFromM3GENERALESByName(string sName)
        {
            // Loads the TrxsPPal column of the M3GENERALES row named sName as an XML document. A
            // missing row, an empty value or text that is not XML makes LoadXml throw, and the
            // answer becomes the 9999 error document.
            XmlDocument docInfo = new XmlDocument();
            try
            {
                GSQL goSQL = new GSQL(gsConexion);
                string sQuery;
                long lError = 0;
                string lsError = "";

                sQuery = "SELECT TrxsPPal  FROM M3GENERALES WITH(NOLOCK) WHERE IdLorrinix ='" + gsIdkatios + "' AND Nombre ='" + escaparSQL(sName) + "'";
                string sResultado = goSQL.sql_SeleccionValor(sQuery, ref lError, ref lsError);
                docInfo.LoadXml(sResultado);
            }
            catch (Exception ex)
            {
                docInfo.LoadXml("<RESPUESTA><ERROR>9999</ERROR><DESCRIPCION>ERROR NO CONTROLADO GetIdTrxPPalByName</DESCRIPCION></RESPUESTA>");
            }

            return docInfo;
        }

        /// <summary>
        /// Obtener las plantillas HTML locales de Lorrinix
        /// </summary>
        /// <returns></returns>
        public XmlDocument getPlantillasHtml()
        {
            // Loads the tenant's local HTML template XML from the Lorrinix table wrapped in a
            // RESPUESTA element. The wrapper lets LoadXml accept a value with several top-level
            // elements, or one that is empty.
            XmlDocument docInfo = new XmlDocument();
            GSQL goSQL = new GSQL(gsConexion);
            try
            {
                string sQuery;
                long lError = 0;
                string lsError = "";

                sQuery = "SELECT XMLDocLocal  FROM Lorrinix WITH(NOLOCK) WHERE IdLorrinix ='" + gsIdkatios + "'";
                string sResultado = goSQL.sql_SeleccionValor(sQuery, ref lError, ref lsError);
                docInfo.LoadXml("<RESPUESTA>" + sResultado + "</RESPUESTA>");
            }
            catch (Exception ex)
            {
                docInfo.LoadXml("<RESPUESTA><ERROR>9999</ERROR><DESCRIPCION>ERROR NO CONTROLADO GetIdTrxPPalByName</DESCRIPCION></RESPUESTA>");
            }
            goSQL.closeConnection();
            return docInfo;
        }

        //Retorna la muestra de procesos que se encuentran sin finalizar de un usuario especifico.
        public XmlDocument getProcesosXUsuario(string TDoc, string NDoc, string IdProceso)
        {
            // Open processes of one user for a given process id, as XML from SP_ProcesosXUsuario.
            // A database error keeps its own code, and any other exception uses 9999, both with
            // the message as DESCRIPCION.
            XmlDocument xmlRegistros;
            long lError = 0;
            string lsError = "";
            GSQL goSQL = new GSQL(gsConexion);
            SqlCommand oCmdEjecutar = goSQL.crearComando(ref lError, ref lsError);

            try
            {
                SqlParameter oparam = new SqlParameter();
                oCmdEjecutar.Parameters.Clear();
                oCmdEjecutar.CommandType = CommandType.StoredProcedure;
                oCmdEjecutar.CommandText = "SP_ProcesosXUsuario";

                oparam = oCmdEjecutar.Parameters.Add("@IDKATIOS", SqlDbType.VarChar);
                oparam.Value = gsIdkatios;
                oparam = oCmdEjecutar.Parameters.Add("@TDOC", SqlDbType.VarChar);
                oparam.Value = TDoc;
                oparam = oCmdEjecutar.Parameters.Add("@NDOC", SqlDbType.VarChar);
                oparam.Value = NDoc;
                oparam = oCmdEjecutar.Parameters.Add("@IDPROCESO", SqlDbType.VarChar);
                oparam.Value = IdProceso;

                xmlRegistros = goSQL.sql_SeleccionRegistrosXMLExplicit(oCmdEjecutar, ref lError, ref lsError, false, false);
                if (lError != 0)
                {
                    throw new Exception(lsError);
                }
            }
            catch (Exception ex)
            {
                lError = lError != 0 ? lError : 9999;
                xmlRegistros = new XmlDocument();
                xmlRegistros.LoadXml("<RESPUESTA><ERROR>" + lError + "</ERROR><DESCRIPCION>" + ex.Message + "</DESCRIPCION></RESPUESTA>");
            }

            goSQL.closeConnection();
            return xmlRegistros;
        }

        public JObject saveFileAndTraduce(string idTemplate, HttpPostedFile file)
        {
            string uploadPath = ConfigurationManager.AppSettings["pathBase"];
            string fileName = Path.GetFileName(file.FileName);
            string filePath = string.Format("{0}\\{1}@{2}", uploadPath, idTemplate, fileName);
            if (!Directory.Exists(uploadPath))
                Directory.CreateDirectory(uploadPath);
            // idTemplate is not reduced to a file name, so the full path is checked against the
            // base folder before writing; a template value that climbs out of pathBase is
            // rejected.
            if (!rutaDentroDe(uploadPath, filePath))
                throw new ArgumentException("Nombre de archivo no valido");
            file.SaveAs(filePath);

            // The extension check is case-insensitive. Only the first sheet, index 0, is
            // converted, and the CSV path is made by replacing "xlsx" in the saved path.
            switch (Path.GetExtension(fileName).ToUpper())
            {
                case ".XLSX": RNExcel rnExc = new RNExcel(filePath);
                    filePath = filePath.Replace("xlsx", "csv");
                    rnExc.ToCSV(0, filePath);
                    break;
            }

            // The import engine reads the file named in Data1 of a new ProcesosEA for this tenant;
            // the two empty strings are passed through to GetXmlImport unchanged.
            ImportarEngine.ImpEngine imp = new ImportarEngine.ImpEngine(gsIdkatios, false);
            WE8Generales.ProcesosEA proceso = new WE8Generales.ProcesosEA();
            proceso.IdLorrinix = gsIdkatios;
            proceso.Data1 = filePath;
            XmlDocument xImp = imp.GetXmlImport(ref proceso, "", "");
            string json = JsonConvert.SerializeXmlNode(xImp);
                        
            // Every '@' is removed from the JSON text. This strips the prefix Json.NET puts on XML
            // attribute names, and it also removes any '@' inside values, including the one in the
            // saved file path.
            json = json.Replace("@", "");
            return JObject.Parse(json);
        }
        /// <summary>
        /// Tests whether a path resolves inside a base folder, ignoring case. A separator is
        /// appended to the base, so D:\in2\x is not accepted as inside D:\in; GetFullPath resolves
        /// ".." segments before the comparison.
        /// </summary>
        private static bool rutaDentroDe(string baseDir, string ruta)
        {
            string baseFull = Path.GetFullPath(baseDir).TrimEnd(Path.DirectorySeparatorChar, Path.AltDirectorySeparatorChar) + Path.DirectorySeparatorChar;
            string rutaFull = Path.GetFullPath(ruta);
            return rutaFull.StartsWith(baseFull, StringComparison.OrdinalIgnoreCase);
        }
        /// <summary>
        /// Copies scalar JSON properties onto public writable properties of the same name, ignoring
        /// case. Arrays and objects are skipped, so {"estado":"1","Detalle":[...]} sets Estado and
        /// leaves Detalle untouched. Properties are looked up on the static type T, and a value
        /// that ToObject cannot convert throws to the caller.
        /// </summary>
        public void MergeObjects<T>(T target, Newtonsoft.Json.Linq.JObject source)
        {
            foreach (Newtonsoft.Json.Linq.JProperty prop in source.Properties())
            {
                if(prop.Value.Type != JTokenType.Array && prop.Value.Type != JTokenType.Object)  //No hace nada con ni ojbetos ni colleciones
                {
                    PropertyInfo p = typeof(T).GetProperty(prop.Name, BindingFlags.IgnoreCase | BindingFlags.Public | BindingFlags.Instance);
                    if (p != null && p.CanWrite)
                    {
                        object value = prop.Value.ToObject(p.PropertyType);
                        p.SetValue(target, value);
                    }
                }
            }
        }
        /// <summary>
        /// Static, so one lock is shared by every instance in the process; importarData and
        /// importarDataXML therefore write spool files one at a time.
        /// </summary>
        public static readonly object LockObject = new object();
        /// <summary>
        /// Returns the TasksSchedule rows of the tenant named by the argument, which can differ
        /// from this instance's tenant, as FOR XML output. An exception becomes code 10009.
        /// </summary>
        public XmlDocument getTasksSchedule(string idLorrinix)
        {
            we7Trace.GetInstance.escribir(99, "getTasksSchedule", "entro");
            XmlDocument xResp = new XmlDocument();
            GSQL goSQL = new GSQL(gsConexion);
            try
            {
                string sQuery;
                long lError = 0;
                string lsError = "";

                sQuery = @" SELECT * FROM TasksSchedule WITH(NOLOCK) WHERE IdLorrinix ='" + escaparSQL(idLorrinix) + @"' FOR XML AUTO, TYPE ";
                xResp = goSQL.sql_SeleccionRegistrosXML(sQuery, ref lError, ref lsError);
            }catch
            {
                xResp = new XmlDocument();
                xResp.LoadXml("<RESPUESTA><ERROR>10009</ERROR><DESCRIPCION>ERROR NO CONTROLADO getTasksSchedule</DESCRIPCION></RESPUESTA>");
            }
            goSQL.closeConnection();

            we7Trace.GetInstance.escribir(99, "getTasksSchedule", "salio");

            return xResp;
        }
        /// <summary>
        /// Records a task's last run. It sets IdProceso and UltimaEjecucion to the server's local
        /// time formatted yyyy/MM/dd HH:mm:ss for the row matching the tenant and task id. The
        /// statement goes through the XML select helper, and its result is only written to the
        /// trace.
        /// </summary>
        public void updateTasksSchedule(string idLorrinix,string IdProceso, string idTask)
        {
            XmlDocument xResp = new XmlDocument();
            GSQL goSQL = new GSQL(gsConexion);
            try
            {
                string sQuery;
                long lError = 0;
                string lsError = "";

                sQuery = @"UPDATE tasksSchedule SET IDPROCESO = '"+ escaparSQL(IdProceso) + @"', UltimaEjecucion = '"+DateTime.Now.ToString("yyyy/MM/dd HH:mm:ss")+@"'  WHERE IdLorrinix = '"+escaparSQL(idLorrinix)+ @"' and Id = '" + escaparSQL(idTask) + @"' ";
                xResp = goSQL.sql_SeleccionRegistrosXML(sQuery, ref lError, ref lsError);
                Trace.we7Trace.GetInstance.escribir(1, "updateTasksSchedule", xResp.InnerXml);
            }
            catch (Exception ex)
            {
                xResp = new XmlDocument();
                xResp.LoadXml("<RESPUESTA><ERROR>10009</ERROR><DESCRIPCION>ERROR NO CONTROLADO updateTasksSchedule</DESCRIPCION></RESPUESTA>");
                Trace.we7Trace.GetInstance.escribir(1, "updateTasksSchedule", "ERROR: " + ex.Message);
            }
            goSQL.closeConnection();
        }

        /// <summary>
        /// JSON form of getProductosEmpresa. A conversion failure returns an empty object, while a
        /// database error arrives as the converted RESPUESTA/ERROR document, because
        /// getProductosEmpresa does not throw.
        /// </summary>
        public JObject configuracionProductos()
        {
            JObject json = new JObject();
            XmlDocument xDoc = new XmlDocument();
            ConvertJson convertJson = new ConvertJson();
            try 
            {
                xDoc = getProductosEmpresa();
                json = JObject.Parse(convertJson.convertXMLToJson(xDoc));
            } 
            catch (Exception e) 
            {
                return json;
            }
            return json;
        }

        /// <summary>
        /// Products of the tenant from SP_GetProductosEmpresa. A database error keeps its code,
        /// other exceptions use 9999, and in both cases the answer is a RESPUESTA/ERROR document.
        /// </summary>
        public XmlDocument getProductosEmpresa()
        {
            XmlDocument xmlComerciales;
            long lError = 0;
            string lsError = "";
            GSQL goSQL = new GSQL(gsConexion);
            SqlCommand oCmdEjecutar = goSQL.crearComando(ref lError, ref lsError);

            try
            {
                SqlParameter oparam = new SqlParameter();
                oCmdEjecutar.Parameters.Clear();
                oCmdEjecutar.CommandType = CommandType.StoredProcedure;
                oCmdEjecutar.CommandText = "SP_GetProductosEmpresa";

                oparam = oCmdEjecutar.Parameters.Add("@IDKATIOS", SqlDbType.VarChar);
                oparam.Value = gsIdkatios;

                xmlComerciales = goSQL.sql_SeleccionRegistrosXMLExplicit(oCmdEjecutar, ref lError, ref lsError, false, false);
                if (lError != 0)
                {
                    throw new Exception(lsError);
                }
            }
            catch (Exception ex)
            {
                lError = lError != 0 ? lError : 9999;
                xmlComerciales = new XmlDocument();
                xmlComerciales.LoadXml("<RESPUESTA><ERROR>" + lError + "</ERROR><DESCRIPCION>" + ex.Message + "</DESCRIPCION></RESPUESTA>");
            }

            goSQL.closeConnection();
            return xmlComerciales;
        }

        /// <summary>
        /// Adds one rate row for a date range. FECHAI, FECHAF, VALOR and VMIRCROCR are required,
        /// and a missing key throws into the catch, which returns an "Error" message. The procedure
        /// runs through the XML select helper, and its output is not used.
        /// </summary>
        public JObject addUsura(JObject jParams)
        {
            JObject jRespuesta = new JObject();
            long lError = 0;
            string lsError = "";
            GSQL goSQL = new GSQL(gsConexion);
            SqlCommand oCmdEjecutar = goSQL.crearComando(ref lError, ref lsError);

            try
            {
                SqlParameter oparam = new SqlParameter();
                oCmdEjecutar.Parameters.Clear();
                oCmdEjecutar.CommandType = CommandType.StoredProcedure;
                oCmdEjecutar.CommandText = "addUsura";

                oparam = oCmdEjecutar.Parameters.Add("@IDKATIOS", SqlDbType.VarChar);
                oparam.Value = gsIdkatios;
                oparam = oCmdEjecutar.Parameters.Add("@FECHAI", SqlDbType.Date);
                oparam.Value = jParams["FECHAI"].ToString();
                oparam = oCmdEjecutar.Parameters.Add("@FECHAF", SqlDbType.Date);
                oparam.Value = jParams["FECHAF"].ToString();
                oparam = oCmdEjecutar.Parameters.Add("@VALOR", SqlDbType.Decimal);
                // double.Parse uses the current culture: under a culture with a comma decimal
                // separator, "12.5" does not parse as twelve and a half.
                oparam.Value = double.Parse(jParams["VALOR"].ToString());
                oparam = oCmdEjecutar.Parameters.Add("@VMIRCROCR", SqlDbType.Decimal);
                oparam.Value = double.Parse(jParams["VMIRCROCR"].ToString());

                goSQL.sql_SeleccionRegistrosXMLExplicit(oCmdEjecutar, ref lError, ref lsError, false, false);
                if (lError != 0)
                {
                    throw new Exception(lsError);
                }

                jRespuesta["Respuesta"] = "Tasa creada!"; 
            }
            catch (Exception ex)
            {
                lError = lError != 0 ? lError : 9999;
                jRespuesta["Error"] = "Error no controlado: " +ex.Message;
            }

            return jRespuesta;
        }

        /// <summary>
        /// All rate rows of the tenant as JSON, converted by ConvertJson from the XML of getUsura.
        /// On error the object holds only "Error".
        /// </summary>
        public JObject getUsura()
        {
            JObject jRespuesta = new JObject();
            XmlDocument xUsura = new XmlDocument();
            ConvertJson json2 = new ConvertJson();
            long lError = 0;
            string lsError = "";
            GSQL goSQL = new GSQL(gsConexion);
            SqlCommand oCmdEjecutar = goSQL.crearComando(ref lError, ref lsError);

            try
            {
                SqlParameter oparam = new SqlParameter();
                oCmdEjecutar.Parameters.Clear();
                oCmdEjecutar.CommandType = CommandType.StoredProcedure;
                oCmdEjecutar.CommandText = "getUsura";

                oparam = oCmdEjecutar.Parameters.Add("@IDKATIOS", SqlDbType.VarChar);
                oparam.Value = gsIdkatios;
                xUsura = goSQL.sql_SeleccionRegistrosXMLExplicit(oCmdEjecutar, ref lError, ref lsError, false, false);
                if (lError != 0)
                {
                    throw new Exception(lsError);
                }
                jRespuesta = JObject.Parse(json2.convertXMLToJson(xUsura));
            }
            catch (Exception ex)
            {
                lError = lError != 0 ? lError : 9999;
                jRespuesta["Error"] = "Error no controlado: " +ex.Message;
            }

            return jRespuesta;
        }
        /// <summary>
        /// Obtener los parametros desde obrilio para aplicacion o empresa
        /// </summary>
        /// <param name="grupo"></param>
        /// <param name="isAplicacion"></param>
        /// <returns></returns>
        public JObject getParametros(string grupo, bool isAplicacion)
        {
            // Parameters of a group as JSON. When isAplicacion is true, the literal "OBRILIO"
            // replaces the tenant id, so application-wide parameters are read instead of this
            // tenant's.
            Trace.we7Trace.GetInstance.escribir(0, "getParametros: RN", "Entra");
            JObject jResp = new JObject();
            string lsError = "";
            long lError = 0;
            GSQL loSQL = new GSQL(gsConexion);
            ConvertJson json = new ConvertJson();
            XmlDocument xLis = new XmlDocument();
            SqlCommand oCmdEjecutar = loSQL.crearComando(ref lError, ref lsError);
            try
            {
                SqlParameter oparam = new SqlParameter();
                oCmdEjecutar.Parameters.Clear();
                oCmdEjecutar.CommandType = CommandType.StoredProcedure;
                oCmdEjecutar.CommandText = "TFM_getParametros";

                oparam = oCmdEjecutar.Parameters.Add("@IDKATIOS", SqlDbType.VarChar);
                oparam.Value = isAplicacion ? "OBRILIO" : gsIdkatios;
                oparam = oCmdEjecutar.Parameters.Add("@GRUPO", SqlDbType.VarChar);
                oparam.Value = grupo;

                xLis = loSQL.sql_SeleccionRegistrosXMLExplicitV2(oCmdEjecutar, ref lError, ref lsError, false, false);
                if (lError != 0) throw new Exception("Error: " + lsError);

                jResp = JObject.Parse(json.convertXMLToJson(xLis));
                Trace.we7Trace.GetInstance.escribir(0, "getParametros: RN", "Sale");

            }
            catch (Exception ex)
            {
                Trace.we7Trace.GetInstance.escribir(0, "getParametros: RN", "Cacth : " + ex.Message);
                jResp["Error"] = ex.Message;
            }
            loSQL.closeConnection();
            return jResp;
        }

        /// <summary>
        /// Obtiene los valores de un control de busqueda
        /// </summary>
        /// <param name="idControl"></param>
        /// <param name="valorBusqueda"></param>
        /// <returns>Una lista con todos los valores de un control</returns>
        public JObject getControlBusqueda(string idControl, string valorBusqueda = null)
        {
            // Values of a search control as JSON under "data". valorBusqueda defaults to null,
            // which leaves @VALORBUSCADO unsent and lets the procedure's default apply. No rows
            // gives an empty array.
            Trace.we7Trace.GetInstance.escribir(0, "getControlBusqueda: RN", "Entra");
            JObject jResp = new JObject();
            string lsError = "";
            long lError = 0;
            GSQL loSQL = new GSQL(gsConexion);
            ConvertJson json = new ConvertJson();
            SqlCommand oCmdEjecutar = loSQL.crearComando(ref lError, ref lsError);
            try
            {
                SqlParameter oparam = new SqlParameter();
                oCmdEjecutar.Parameters.Clear();
                oCmdEjecutar.CommandType = CommandType.StoredProcedure;
                oCmdEjecutar.CommandText = "TFM_getControlBusqueda";

                oparam = oCmdEjecutar.Parameters.Add("@IDKATIOS", SqlDbType.VarChar);
                oparam.Value = gsIdkatios;

                oparam = oCmdEjecutar.Parameters.Add("@IDCONTROL", SqlDbType.VarChar);
                oparam.Value = idControl;

                oparam = oCmdEjecutar.Parameters.Add("@VALORBUSCADO", SqlDbType.VarChar);
                oparam.Value = valorBusqueda;


                loSQL.sql_EjecutaSPQuery(oCmdEjecutar, ref lError, ref lsError);
                // The reader is opened before the error check, and the row text is concatenated so
                // that JSON split across rows parses as one value.
                SqlDataReader reader = oCmdEjecutar.ExecuteReader();
                if (lError != 0) throw new Exception("Error en comando: " + lsError);
                if (reader.HasRows)
                {
                    string lsJson = "";
                    while (reader.Read()) lsJson += reader.GetString(0);
                    jResp["data"] = JToken.Parse(lsJson);
                }
                else jResp["data"] = new JArray();
                reader.Close();
                Trace.we7Trace.GetInstance.escribir(0, "getControlBusqueda: RN", "Sale");
            }
            catch (Exception ex)
            {
                Trace.we7Trace.GetInstance.escribir(0, "getControlBusqueda: RN", "Error: " + ex.Message);
                jResp["Error"] = "Error: " + ex.Message;
            }
            loSQL.closeConnection();
            return jResp;
        }

        /// <summary>
        /// Trae las opciones del perfil para la aplicacion y forma
        /// </summary>
        /// <returns>Listado de opciones</returns>
        public JObject getOpcionesxPerfil(string perfil, string aplicacion, string forma)
        {
            // Options of a profile for one application and form, as JSON under "data". With no
            // rows the object stays empty, with neither "data" nor "Error".
            Trace.we7Trace.GetInstance.escribir(0, "getOpcionesxPerfil: RN", "Entra");
            JObject response = new JObject();
            string lsError = "";
            long lError = 0;
            GSQL loSQL = new GSQL(gsConexion);
            SqlCommand oCmdEjecutar = loSQL.crearComando(ref lError, ref lsError);
            try
            {
                SqlParameter oparam = new SqlParameter();
                oCmdEjecutar.Parameters.Clear();
                oCmdEjecutar.CommandType = CommandType.StoredProcedure;
                oCmdEjecutar.CommandText = "SF_GETOPCIONESXPERFIL";

                oparam = oCmdEjecutar.Parameters.Add("@IDKATIOS", SqlDbType.VarChar);
                oparam.Value = gsIdkatios;

                oparam = oCmdEjecutar.Parameters.Add("@PERFIL", SqlDbType.VarChar);
                oparam.Value = perfil;

                oparam = oCmdEjecutar.Parameters.Add("@APLICACION", SqlDbType.VarChar);
                oparam.Value = aplicacion;

                oparam = oCmdEjecutar.Parameters.Add("@FORMA", SqlDbType.VarChar);
                oparam.Value = forma;


                loSQL.sql_EjecutaSPQuery(oCmdEjecutar, ref lError, ref lsError);
                if (lError != 0) throw new Exception("Error: " + lsError);
                SqlDataReader reader = oCmdEjecutar.ExecuteReader();
                if (reader.HasRows)
                {
                    string lsJson = "";
                    while (reader.Read()) lsJson += reader.GetString(0);
                    response["data"] = JToken.Parse(lsJson);
                }
                reader.Close();
                Trace.we7Trace.GetInstance.escribir(0, "getOpcionesxPerfil: RN", "Sale");
            }
            catch(Exception ex)
            {
                Trace.we7Trace.GetInstance.escribir(-1, "getOpcionesxPerfil: RN", "Error: " + ex.Message);
                response["Error"] = "Error: " + ex.Message;
            }
            loSQL.closeConnection();
            return response;
        }


        public JObject getLorrinixAsociada()
        {
            // Associated Lorrinix records for the tenant as JSON under "data"; no rows is reported
            // as "Error": "No data found".
            Trace.we7Trace.GetInstance.escribir(0, "getLorrinixAsociada: RN", "Entra");
            JObject response = new JObject();
            string lsError = "";
            long lError = 0;
            GSQL loSQL = new GSQL(gsConexion);
            SqlCommand oCmdEjecutar = loSQL.crearComando(ref lError, ref lsError);
            SqlParameter oparam;
            try
            {
                oCmdEjecutar.Parameters.Clear();
                oCmdEjecutar.CommandType = CommandType.StoredProcedure;
                oCmdEjecutar.CommandText = "SF_getLorrinixAsociada";
                oparam = oCmdEjecutar.Parameters.Add("@IDKATIOS", SqlDbType.VarChar);
                oparam.Value = gsIdkatios;

                loSQL.sql_EjecutaSPQuery(oCmdEjecutar, ref lError, ref lsError);
                SqlDataReader reader = oCmdEjecutar.ExecuteReader();

                if (lError != 0) throw new Exception("Error en comando: " + lsError);

                if (reader.HasRows)
                {
                    string lsJson = "";
                    while (reader.Read()) lsJson += reader.GetString(0);
                    response["data"] = JToken.Parse(lsJson);
                }
                else response["Error"] = "No data found";
                reader.Close();
                Trace.we7Trace.GetInstance.escribir(0, "getLorrinixAsociada: RN", "Sale");
            }
            catch (Exception ex)
            {
                Trace.we7Trace.GetInstance.escribir(0, "getLorrinixAsociada: RN", "Error:"+ex.Message);
                response["Error"] = ex.Message;
            }

            loSQL.closeConnection();
            return response;
        }

        #region ADMINISTRADOR CONFIGURACION FINANCIERA
        public JObject getConfigFinanciera()
        {
            // Financial configuration as one JSON object under "data". The first element of the
            // returned array is used. MARGENA, ADCN and CARGOS hold JSON text and are parsed into
            // objects in place. No rows, a missing field or invalid inner JSON becomes an "Error"
            // property.
            Trace.we7Trace.GetInstance.escribir(1, "getConfigFinanciera. ", "Entra.");
            JObject jResp = new JObject();
            JObject jMargen = new JObject();
            long lError = 0;
            string lsError = "", jsonResp = "";
            GSQL goSQL = new GSQL(gsConexion);
            SqlDataReader reader;
            SqlCommand oCmdEjecutar = goSQL.crearComando(ref lError, ref lsError);
            SqlParameter oparam = new SqlParameter();

            try
            {

                oCmdEjecutar.Parameters.Clear();
                oCmdEjecutar.CommandType = CommandType.StoredProcedure;
                oCmdEjecutar.CommandText = "W9_GETCONFIGFINANCIERA";

                oparam = oCmdEjecutar.Parameters.Add("@IDKATIOS", SqlDbType.VarChar);
                oparam.Value = gsIdkatios;

                goSQL.sql_EjecutaSPQuery(oCmdEjecutar, ref lError, ref lsError);
                reader = oCmdEjecutar.ExecuteReader();
                if (lError != 0 || !reader.HasRows) throw new Exception(lsError);

                while (reader.Read()) jsonResp += reader.GetString(0);

                jResp.Add("data", JArray.Parse(jsonResp)[0]);

                // After these three assignments the fields are nested objects instead of strings,
                // so callers can read, for example, data.MARGENA.x directly.
                jResp["data"]["MARGENA"] = JObject.Parse(jResp["data"]["MARGENA"].ToString());
                jResp["data"]["ADCN"] = JObject.Parse(jResp["data"]["ADCN"].ToString());
                jResp["data"]["CARGOS"] = JObject.Parse(jResp["data"]["CARGOS"].ToString());

            }
            catch (Exception ex)
            {
                StackTrace st = new StackTrace(ex, true);
                StackFrame sf = st.GetFrame(0);
                we7Trace.GetInstance.escribir(1, "getConfigFinanciera. ", "Linea: " + sf.GetFileLineNumber() + "Funcion: " + sf.GetMethod() + ex.Message);
                jResp.Add(new JProperty("Error", "Linea: " + sf.GetFileLineNumber() + "Funcion: " + sf.GetMethod() + ". " + ex.Message));
            }
            goSQL.closeConnection();
            return jResp;
        }

        public JObject getProcValidacion()
        {
            // Validation procedures for the tenant as JSON under "data"; no rows is reported as
            // "Error": "No data found".
            Trace.we7Trace.GetInstance.escribir(0, "getProcValidacion: RN", "Entra");
            JObject jResp = new JObject();
            string lsError = "";
            long lError = 0;
            GSQL loSQL = new GSQL(gsConexion);
            SqlCommand oCmdEjecutar = loSQL.crearComando(ref lError, ref lsError);
            try
            {
                SqlParameter oparam = new SqlParameter();
                oCmdEjecutar.Parameters.Clear();
                oCmdEjecutar.CommandType = CommandType.StoredProcedure;
                oCmdEjecutar.CommandText = "sf_GETVALIDACIONES";

                oparam = oCmdEjecutar.Parameters.Add("@IDKATIOS", SqlDbType.VarChar);
                oparam.Value = gsIdkatios;

                loSQL.sql_EjecutaSPQuery(oCmdEjecutar, ref lError, ref lsError);
                SqlDataReader reader = oCmdEjecutar.ExecuteReader();

                if (lError != 0) throw new Exception("Error en comando: " + lsError);

                if (reader.HasRows)
                {
                    string lsJson = "";
                    while (reader.Read()) lsJson += reader.GetString(0);
                    jResp["data"] = JToken.Parse(lsJson);
                }
                else jResp["Error"] = "No data found";
                reader.Close();
                Trace.we7Trace.GetInstance.escribir(0, "getProcValidacion: RN", "Sale");
            }
            catch (Exception ex)
            {
                Trace.we7Trace.GetInstance.escribir(0, "getProcValidacion: RN", "Error:" + ex.Message);
                jResp["Error"] = ex.Message;
            }

            loSQL.closeConnection();
            return jResp;
        }
        #endregion


        #region PARAMETRIZACION OFICINAXUSUARIO
        /// <summary>
        /// Oficinas asignadas a un usuario
        /// </summary>
        /// <returns>Listado oficinas</returns>
        public JObject getOficinasxUsuario(string tdoc, string ndoc)
        {
            // Offices assigned to a user, identified by document type and number, as JSON
            // converted from the XML result. On error the object holds only "Error".
            Trace.we7Trace.GetInstance.escribir(0, "getOficinasxUsuario: RN", "Entra");
            JObject jResp = new JObject();
            ConvertJson json = new ConvertJson();
            XmlDocument xLis = new XmlDocument();
            string lsError = "";
            long lError = 0;
            GSQL loSQL = new GSQL(gsConexion);
            SqlCommand oCmdEjecutar = loSQL.crearComando(ref lError, ref lsError);

            try
            {
                SqlParameter oparam = new SqlParameter();
                oCmdEjecutar.Parameters.Clear();
                oCmdEjecutar.CommandType = CommandType.StoredProcedure;
                oCmdEjecutar.CommandText = "TFM_GET_OFICINASXUSUARIO";

                oparam = oCmdEjecutar.Parameters.Add("@IDKATIOS", SqlDbType.VarChar);
                oparam.Value = gsIdkatios;
                oparam = oCmdEjecutar.Parameters.Add("@TDOC", SqlDbType.VarChar);
                oparam.Value = tdoc;
                oparam = oCmdEjecutar.Parameters.Add("@NDOC", SqlDbType.VarChar);
                oparam.Value = ndoc;

                xLis = loSQL.sql_SeleccionRegistrosXMLExplicit(oCmdEjecutar, ref lError, ref lsError, false, false);
                if (lError != 0) throw new Exception(lsError);

                jResp = JObject.Parse(json.convertXMLToJson(xLis));
                Trace.we7Trace.GetInstance.escribir(0, "getParametros: RN", "Sale");

            }
            catch (Exception ex)
            {
                Trace.we7Trace.GetInstance.escribir(0, "getOficinasxUsuario: RN", "Error:" + ex.Message);
                jResp["Error"] = ex.Message;
            }
            loSQL.closeConnection();
            return jResp;
        }
        #endregion

        /// <summary>
        /// Capturas por estado para la aplicacion, forma y perfil de la peticion
        /// </summary>
        public JObject getCapturasXEstado(HttpRequest request)
        {
            // Captures per state for the application, form, profile and state taken from the
            // request. HttpRequest.Params merges query string, form, cookies and server variables,
            // and a missing name gives null, so that parameter is left unsent. Errors go under the
            // lowercase key "error".
            Trace.we7Trace.GetInstance.escribir(0, "getCapturasXEstado: RN", "Entro");
            JObject response = new JObject();
            string lsError = "";
            long lError = 0;
            GSQL loSQL = new GSQL(gsConexion);
            SqlCommand oCmdEjecutar = loSQL.crearComando(ref lError, ref lsError);
            try
            {
                SqlParameter oparam = new SqlParameter();
                oCmdEjecutar.Parameters.Clear();
                oCmdEjecutar.CommandType = CommandType.StoredProcedure;
                oCmdEjecutar.CommandText = "TFM_GETCAPTURASXESTADO";

                oparam = oCmdEjecutar.Parameters.Add("@IdLorrinix", SqlDbType.VarChar);
                oparam.Value = gsIdkatios;

                oparam = oCmdEjecutar.Parameters.Add("@IdAplicacion", SqlDbType.VarChar);
                oparam.Value = request.Params["IdAplicacion"];

                oparam = oCmdEjecutar.Parameters.Add("@IdForma", SqlDbType.VarChar);
                oparam.Value = request.Params["IdForma"];

                oparam = oCmdEjecutar.Parameters.Add("@NomPerfil", SqlDbType.VarChar);
                oparam.Value = request.Params["NomPerfil"];

                oparam = oCmdEjecutar.Parameters.Add("@Estado", SqlDbType.VarChar);
                oparam.Value = request.Params["Estado"];

                loSQL.sql_EjecutaSPQuery(oCmdEjecutar, ref lError, ref lsError);
                if (lError != 0) throw new Exception("Error en comando: " + lsError);
                SqlDataReader reader = oCmdEjecutar.ExecuteReader();
                if (reader.HasRows)
                {
                    string lsJson = "";
                    while (reader.Read()) lsJson += reader.GetString(0);
                    response["data"] = JToken.Parse(lsJson);
                }
                reader.Close();
            }
            catch (Exception ex)
            {
                StackTrace st = new StackTrace(ex, true);
                StackFrame sf = st.GetFrame(0);
                string msgError = ex.Message + "line: " + sf.GetFileLineNumber() + ", " + sf.GetFileColumnNumber() + ". File: " + sf.GetFileName();
                Trace.we7Trace.GetInstance.escribir(0, "getCapturasXEstado: RN", "Error:" + msgError);
                response["error"] = ex.Message;
            }
            loSQL.closeConnection();
            return response;
        }
        #region PARAMETRIZACION OFICINAXUSUARIO
        /// <summary>
        /// Consulta una oficina por su codigo
        /// </summary>
        /// <returns>Oficina por codigo</returns>
        public JObject getOficina(string codigo)
        {
            // One office by code as a JSON object under "data". No row throws a message naming the
            // code, and it is returned under "Error".
            Trace.we7Trace.GetInstance.escribir(0, "getOficina: RN", "Entro");
            JObject response = new JObject();
            string lsError = "";
            long lError = 0;
            GSQL loSQL = new GSQL(gsConexion);
            SqlCommand oCmdEjecutar = loSQL.crearComando(ref lError, ref lsError);

            try
            {
                oCmdEjecutar.CommandType = CommandType.StoredProcedure;
                oCmdEjecutar.CommandText = "GET_OFICINA";
                oCmdEjecutar.Parameters.Add("@IdLorrinix", SqlDbType.VarChar).Value = gsIdkatios;
                oCmdEjecutar.Parameters.Add("@OFCODIGO", SqlDbType.VarChar).Value = codigo;

                loSQL.sql_EjecutaSPQuery(oCmdEjecutar, ref lError, ref lsError);
                if (lError != 0) throw new Exception("Error en comando: " + lsError);
                SqlDataReader reader = oCmdEjecutar.ExecuteReader();
                if (!reader.HasRows) throw new Exception("No existe la oficina con codigo " + codigo);
                string lsJson = "";
                while (reader.Read()) lsJson += reader.GetString(0);
                // JObject.Parse requires the concatenated text to be a single object; a procedure
                // returning an array would fail here.
                response["data"] = JObject.Parse(lsJson);
                reader.Close();
            }
            catch (Exception ex)
            {
                StackTrace st = new StackTrace(ex, true);
                StackFrame sf = st.GetFrame(0);
                string msgError = ex.Message + "line: " + sf.GetFileLineNumber() + ", " + sf.GetFileColumnNumber() + ". File: " + sf.GetFileName();
                Trace.we7Trace.GetInstance.escribir(0, "getOficina: RN", "Error:" + msgError);
                response["Error"] = ex.Message;
            }
            Trace.we7Trace.GetInstance.escribir(0, "getOficina: RN", "Sale");
            loSQL.closeConnection();
            return response;
        }
        #endregion
        /// <summary>
        /// Metodo que permite validar si existe un bloqueo por xml x stored
        /// </summary>
        /// <param name="stored_name"></param>
        /// <param name="x_attributes"></param>
        /// <param name="ip"></param>
        /// <returns></returns>
        public Boolean validarPeticion(string stored_name, string x_attributes, string ip)
        {
            // Checks whether a request with the same procedure, IP and attribute text is already
            // registered. It returns true only when RESPUESTA exists, is not empty and has a
            // non-empty SP child. Database errors, and a RESPUESTA lacking SP, which throws inside
            // the try, all end as false.
            Trace.we7Trace.GetInstance.escribir(0, "validarPeticion", "Entro");
            XmlDocument rsp = new XmlDocument();
            string lsError = "";
            long lError = 0;
            GSQL loSQL = new GSQL(gsConexion);
            SqlCommand oCmdEjecutar = loSQL.crearComando(ref lError, ref lsError);
            Boolean isExistPeticion = false;
            try
            {
                SqlParameter oparam = new SqlParameter();
                oCmdEjecutar.Parameters.Clear();
                oCmdEjecutar.CommandType = CommandType.StoredProcedure;
                oCmdEjecutar.CommandText = "validarPeticion";

                oparam = oCmdEjecutar.Parameters.Add("@IDKATIOS", SqlDbType.VarChar);
                oparam.Value = gsIdkatios;

                oparam = oCmdEjecutar.Parameters.Add("@STORED", SqlDbType.VarChar);
                oparam.Value = stored_name;

                oparam = oCmdEjecutar.Parameters.Add("@IP", SqlDbType.VarChar);
                oparam.Value = ip;

                oparam = oCmdEjecutar.Parameters.Add("@ATRIBUTOS", SqlDbType.VarChar);
                oparam.Value = x_attributes;

                rsp = loSQL.sql_SeleccionRegistrosXMLExplicitV2(oCmdEjecutar, ref lError, ref lsError, false, false);
                if (lError != 0)
                {
                    Trace.we7Trace.GetInstance.escribir(0, "validarPeticion", "lError: " + lError + " - sError: " + lsError);
                }
                else
                {
                    // The three conditions are tested left to right, so a missing RESPUESTA ends
                    // the test before its text or children are read.
                    if (rsp.SelectSingleNode("RESPUESTA") == null || rsp.SelectSingleNode("RESPUESTA").InnerText == "" || rsp.SelectSingleNode("RESPUESTA/SP").InnerText == "")
                    {
                        Trace.we7Trace.GetInstance.escribir(0, "validarPeticion", "no encontre peticion");
                    }
                    else
                    {
                        Trace.we7Trace.GetInstance.escribir(0, "validarPeticion", "encontre peticion");
                        isExistPeticion = true;
                    }
                }
            }
            catch (Exception ex)
            {
                StackTrace st = new StackTrace(ex, true);
                StackFrame sf = st.GetFrame(0);
                string msgError = ex.Message + "line: " + sf.GetFileLineNumber() + ", " + sf.GetFileColumnNumber() + ". File: " + sf.GetFileName();
                Trace.we7Trace.GetInstance.escribir(0, "validarPeticion", "Error CATCH: " + msgError);
            }
            Trace.we7Trace.GetInstance.escribir(0, "validarPeticion", "Salio");
            loSQL.closeConnection();
            return isExistPeticion;
        }

        /// <summary>
        /// Metodo que realiza el bloqueo de una peticion por stored
        /// </summary>
        /// <param name="stored_name"></param>
        /// <param name="x_attributes"></param>
        /// <param name="ip"></param>
        /// <returns></returns>
        public string bloquearPeticion(string stored_name, string x_attributes, string ip)
        {
            // Registers a request as running and returns the id given back by the lock procedure.
            // Because id_peticion starts as "0", that is what callers get when the call throws; on
            // a database error, id_peticion holds whatever sql_valorSPQuery returned.
            Trace.we7Trace.GetInstance.escribir(0, "bloquearPeticion", "Entro");
            XmlDocument rsp = new XmlDocument();
            string lsError = "";
            long lError = 0;
            string id_peticion = "0";
            GSQL loSQL = new GSQL(gsConexion);
            SqlCommand oCmdEjecutar = loSQL.crearComando(ref lError, ref lsError);
            try
            {
                SqlParameter oparam = new SqlParameter();
                oCmdEjecutar.Parameters.Clear();
                oCmdEjecutar.CommandType = CommandType.StoredProcedure;
                oCmdEjecutar.CommandText = "bloquearPeticion";

                oparam = oCmdEjecutar.Parameters.Add("@IDKATIOS", SqlDbType.VarChar);
                oparam.Value = gsIdkatios;

                oparam = oCmdEjecutar.Parameters.Add("@STORED", SqlDbType.VarChar);
                oparam.Value = stored_name;

                oparam = oCmdEjecutar.Parameters.Add("@IP", SqlDbType.VarChar);
                oparam.Value = ip;

                oparam = oCmdEjecutar.Parameters.Add("@ATRIBUTOS", SqlDbType.VarChar);
                oparam.Value = x_attributes;

                // The scalar returned by the procedure is used as the lock id that
                // ejecutarStoredGenerico later passes to desbloquearPeticion.
                id_peticion = loSQL.sql_valorSPQuery(oCmdEjecutar, ref lError, ref lsError);
                if (lError == 0)
                {
                    Trace.we7Trace.GetInstance.escribir(0, "bloquearPeticion", "inserte id: " + id_peticion);
                }
                else
                {
                    Trace.we7Trace.GetInstance.escribir(0, "bloquearPeticion", "lError: " + lError + " - sError: " + lsError);
                }
            }
            catch (Exception ex)
            {
                StackTrace st = new StackTrace(ex, true);
                StackFrame sf = st.GetFrame(0);
                string msgError = ex.Message + "line: " + sf.GetFileLineNumber() + ", " + sf.GetFileColumnNumber() + ". File: " + sf.GetFileName();
                Trace.we7Trace.GetInstance.escribir(0, "bloquearPeticion", "Error CATCH: " + msgError);
            }
            Trace.we7Trace.GetInstance.escribir(0, "bloquearPeticion", "Salio");
            loSQL.closeConnection();
            return id_peticion;
        }

        /// <summary>
        /// Metodo que realiza el desbloqueo de una peticion por stored
        /// </summary>
        /// <param name="id"></param>
        /// <param name="cadenaAlternativa"></param>
        /// <returns></returns>
        public void desbloquearPeticion(string id, string cadenaAlternativa)
        {
            // Releases a lock row by id. Failures are only logged, so a failed release leaves the
            // request registered and later identical requests from the same IP are refused by
            // validarPeticion.
            Trace.we7Trace.GetInstance.escribir(0, "desbloquearPeticion", "Entro: "+id);
            XmlDocument rsp = new XmlDocument();
            string lsError = "";
            long lError = 0;
            GSQL loSQL = new GSQL(gsConexion);
            SqlCommand oCmdEjecutar = loSQL.crearComando(ref lError, ref lsError);
            try
            {
                SqlParameter oparam = new SqlParameter();
                oCmdEjecutar.Parameters.Clear();
                oCmdEjecutar.CommandType = CommandType.StoredProcedure;
                oCmdEjecutar.CommandText = "desbloquearPeticion";

                oparam = oCmdEjecutar.Parameters.Add("@IDKATIOS", SqlDbType.VarChar);
                oparam.Value = gsIdkatios;

                oparam = oCmdEjecutar.Parameters.Add("@ID", SqlDbType.Int);
                // The id arrives as text and is bound to an Int parameter, so it is converted when
                // the command executes; the "0" returned by a failed lock is sent as 0.
                oparam.Value = id;

                oparam = oCmdEjecutar.Parameters.Add("@CADENA", SqlDbType.VarChar);
                oparam.Value = cadenaAlternativa;

                loSQL.sql_EjecutaSPQuery(oCmdEjecutar, ref lError, ref lsError);
                if (lError == 0)
                {
                    Trace.we7Trace.GetInstance.escribir(0, "desbloquearPeticion", "Desbloqueo: " + id);
                }
                else
                {
                    Trace.we7Trace.GetInstance.escribir(0, "desbloquearPeticion", "lError: " + lError + " - sError: " + lsError);
                }
            }
            catch (Exception ex)
            {
                StackTrace st = new StackTrace(ex, true);
                StackFrame sf = st.GetFrame(0);
                string msgError = ex.Message + "line: " + sf.GetFileLineNumber() + ", " + sf.GetFileColumnNumber() + ". File: " + sf.GetFileName();
                Trace.we7Trace.GetInstance.escribir(0, "desbloquearPeticion", "Error CATCH: " + msgError);
            }
            Trace.we7Trace.GetInstance.escribir(0, "desbloquearPeticion", "Salio");
            loSQL.closeConnection();
        }
    }
}
