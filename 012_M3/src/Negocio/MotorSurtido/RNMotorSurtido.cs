/*
 * Runs the surtido rules for one M3 process. It first reads the rule ids configured for the
 * process type from M3TActividadesProcesos, then loads every M3ReglasSurtido row for the same id.
 * It tries the rules in the configured order until one of them returns at least one new process,
 * and writes each returned process as an XML file under the spool path. Status travels in an
 * XmlDocument passed by ref, and each step goes on only while RESPUESTA/ERROR reads "0". Every
 * query reuses the caller's SqlCommand and clears its parameters first.
 */
using Newtonsoft.Json.Linq;
using System;
using System.Collections.Generic;
using System.Configuration;
using System.Data;
using System.Data.SqlClient;
using System.Linq;
using System.Xml;

namespace M3.Negocio.MotorSurtido
{
    public class RNMotorSurtido
    {

        private readonly string gsIdkatios;
        private WE8Persistencia.conectBD goConectBD; //conexión a BD general
        private readonly string gsConexion;

        /// Persistencia
        ///
        private readonly string gsNdocActivo;
        private readonly string gsTdocActivo;
        /// Fin Persistencia

        WE8Generales.ClassError oError = new WE8Generales.ClassError();
        /// <summary>
        /// Read from appSettings key pathFTP when the object is built. A missing key makes
        /// AppSettings return null, so ToString throws and construction fails.
        /// </summary>
        string gsPathSpool = ConfigurationManager.AppSettings["pathFTP"].ToString();
        public RNMotorSurtido(string sIdLorrinix)
        {
            gsIdkatios = sIdLorrinix;
            goConectBD = new WE8Persistencia.conectBD(sIdLorrinix);
            gsConexion = goConectBD.getEmpresaBDat();
        }

        /// <summary>
        /// Does the same as the single-argument constructor and also keeps the active document type
        /// and number.
        /// </summary>
        public RNMotorSurtido(string sIdLorrinix, string giTdocActivo, string giNdocActivo)
        {
            gsIdkatios = sIdLorrinix;
            gsNdocActivo = giNdocActivo;
            gsTdocActivo = giTdocActivo;

            goConectBD = new WE8Persistencia.conectBD(sIdLorrinix);
            gsConexion = goConectBD.getEmpresaBDat();
        }


        /// <summary>
        /// Starts from a success document ("0"), loads the rule list and then runs the rules. The
        /// generated processes stay inside this method, so callers learn the outcome only from the
        /// returned status XML. Any exception is turned into code "999".
        /// </summary>
        public XmlDocument procesasAccionSurtido(Models.Registro.M3Procesos oM3Procesos, SqlCommand oCmdEjecutar, WE8Persistencia.GSQL loSQL, string sIDDiario)
        {
            XmlDocument xRta = oError.GetXmlError("0", "");
            try
            {
                List<string> listaReglas = getReglasSurtido(oM3Procesos, oCmdEjecutar, loSQL, ref xRta);
                // A failed rule lookup skips rule execution and leaves its error in xRta.
                if (xRta.SelectSingleNode("RESPUESTA/ERROR").InnerText == "0")
                {
                    List<Models.Registro.M3Procesos> listaProcesosGenerados = recorrerReglasSurtido(oM3Procesos, listaReglas, oCmdEjecutar, loSQL, ref xRta);

                }
            }
            catch (Exception oE)
            {
                Trace.we7Trace.GetInstance.escribir(Trace.E_TipoMensaje.toError, "RNMotorSurtido.procesasAccionSurtido", "Excepcion: " + oE.Message);
                xRta = oError.GetXmlError("999", oE.Message);
            }

            return xRta;
        }

        /// <summary>
        /// creacion de listado xml proceso segun reglas configuradas en M3TActividadesProcesos
        /// </summary>
        public List<Models.Registro.M3Procesos> recorrerReglasSurtido(Models.Registro.M3Procesos oM3Procesos, List<string> listaReglas, SqlCommand oCmdEjecutar, WE8Persistencia.GSQL loSQL, ref XmlDocument xRta)
        {
            // Stays empty until some rule returns processes. The loop below uses an empty list as
            // its signal to try the next rule.
            List<Models.Registro.M3Procesos> listaProcesosGenerados = new List<Models.Registro.M3Procesos>();
            XmlNode xReglaSurtido;
            string reglaNombre;
            int i = 0;
            XmlDocument xReglasSurtido;
            try
            {
                // The replacement is written back into the field, so a later call on the same
                // instance finds no '@' left. Because the id never changes per instance, the path
                // comes out the same.
                gsPathSpool = gsPathSpool.Replace("@", gsIdkatios);
                xReglasSurtido = getM3ReglasSurtido(oCmdEjecutar, loSQL, ref xRta);
                // Ends at the first rule that yields processes, when the ids run out, or on an
                // error. With rules "3,7", rule 7 runs only if rule 3 returns an empty list.
                // Because the error test comes before any use of xReglasSurtido, a failed load
                // means the body never runs.
                while (listaProcesosGenerados.Count == 0 && i < listaReglas.Count && xRta.SelectSingleNode("RESPUESTA/ERROR").InnerText == "0")
                {
                    // Ids from the comma split are matched to the IdRegla attribute as exact
                    // strings.
                    xReglaSurtido = xReglasSurtido.SelectSingleNode("RESPUESTA/M3ReglasSurtido[@IdRegla='" + listaReglas[i] + "']");
                    XmlDocument xParametros;
                    if (xReglaSurtido != null)
                    {
                        reglaNombre = xReglaSurtido.Attributes["NombreRegla"].Value;

                        xParametros = new XmlDocument();
                        // Only the Parametros/PARAMETROS element goes into a new document, so the
                        // rule helpers can query paths that start at PARAMETROS.
                        xParametros.AppendChild(xParametros.ImportNode(xReglaSurtido.SelectSingleNode("Parametros/PARAMETROS"), true));
                    }
                    else
                    {
                        reglaNombre = "";
                        xParametros = null;
                    }
                    // A rule that is missing (empty name) or has a name no case knows leaves the
                    // list empty, so the loop moves on to the next id.
                    switch (reglaNombre)
                    {
                        case "TIENDA_CP":
                            // The process is passed by ref because a rule may remove items from
                            // its M3ENC, or replace the whole object, before it returns.
                            listaProcesosGenerados = new RNReglaTIENDA_CP(gsIdkatios, xParametros).procesarRegla(ref oM3Procesos, oCmdEjecutar, loSQL, ref xRta);
                            break;
                        case "TIENDA_MAY_CANTIDAD":
                            listaProcesosGenerados = new RNReglaTIENDA_MAY_CANTIDAD(gsIdkatios, xParametros).procesarRegla(ref oM3Procesos, oCmdEjecutar, loSQL, ref xRta);
                            break;
                    }


                    i++;
                }
                if (xRta.SelectSingleNode("RESPUESTA/ERROR").InnerText == "0")
                {
                    for (int j = 0; j < listaProcesosGenerados.Count; j++)
                    {
                        XmlDocument oDoc = oM3Procesos.serializarNodoRespuesta(listaProcesosGenerados[j]);

                        // The file name is built from the date as yyyyMMdd, IdM3 and the index j.
                        // A second run on the same day for the same IdM3 overwrites the files with
                        // the same index.
                        oDoc.Save(gsPathSpool + "/MIGPROCESOSM3_" + DateTime.Now.ToString("yyyyMMdd") + "_" + oM3Procesos.IdM3 + "_" + j + ".xml");
                    }
                }
                Trace.we7Trace.GetInstance.escribir(Trace.E_TipoMensaje.toError, "RNMotorSurtido.recorrerReglasSurtido", "Salió");
            }
            catch (Exception oE)
            {
                Trace.we7Trace.GetInstance.escribir(Trace.E_TipoMensaje.toError, "RNMotorSurtido.recorrerReglasSurtido", "Excepcion: " + oE.Message);
                xRta = oError.GetXmlError("999", oE.Message);
            }
            return listaProcesosGenerados;
        }

        /// <summary>
        /// listado de reglas para M3, trae toda la tabla
        /// </summary>
        /// <param name="oCmdEjecutar"></param>
        /// <param name="loSQL"></param>
        /// <param name="xRta"></param>
        /// <returns></returns>
        private XmlDocument getM3ReglasSurtido(SqlCommand oCmdEjecutar, WE8Persistencia.GSQL loSQL, ref XmlDocument xRta)
        {
            long lnNroError = 0;
            string lcErrorProcedimiento = string.Empty;
            XmlDocument xReglasSurtido = null;
            try
            {
                oCmdEjecutar.Parameters.Clear();
                oCmdEjecutar.CommandType = System.Data.CommandType.Text;
                // FOR XML PATH builds one M3ReglasSurtido element per row under a RESPUESTA root.
                // IdRegla and NombreRegla become attributes and Parametros becomes a child
                // element, and the rule loop reads a PARAMETROS element inside that child.
                oCmdEjecutar.CommandText = "SELECT IdRegla '@IdRegla', NombreRegla '@NombreRegla', Parametros FROM M3ReglasSurtido WITH(NOLOCK) " +
                    "WHERE IdLorrinix=@IDKATIOS " +
                    "FOR XML PATH('M3ReglasSurtido'), ROOT('RESPUESTA')";
                oCmdEjecutar.Parameters.Add("@IDKATIOS", SqlDbType.VarChar).Value = gsIdkatios ?? string.Empty;
                xReglasSurtido = loSQL.sql_SeleccionRegistrosXMLExplicitV2(oCmdEjecutar, ref lnNroError, ref lcErrorProcedimiento, false, false);

                // On a database error the returned document may be null. Callers must check xRta
                // before reading it.
                if (lnNroError != 0)
                {
                    xRta = oError.GetXmlError(lnNroError.ToString(), lcErrorProcedimiento);
                }
                else
                {
                    xRta = oError.GetXmlError("0", "");
                }

            }
            catch (Exception oE)
            {
                Trace.we7Trace.GetInstance.escribir(Trace.E_TipoMensaje.toError, "RNMotorSurtido.getReglasSurtido", "Excepcion: " + oE.Message);
                xRta = oError.GetXmlError("999", oE.Message);
            }

            return xReglasSurtido;
        }
        /// <summary>
        /// Reads the JConfiguracion of the current process type and parses it as a JSON object. A
        /// ReglasSurtido property of "2,5" becomes the list ["2","5"]. A missing property gives an
        /// empty list, so no rule runs. A parse failure becomes error "999".
        /// </summary>
        public List<string> getReglasSurtido(Models.Registro.M3Procesos oM3Procesos, SqlCommand oCmdEjecutar, WE8Persistencia.GSQL loSQL, ref XmlDocument xRta)
        {
            JObject JSON;
            long lnNroError = 0;
            string gcErrorProcedimiento = string.Empty;
            string oQuery;
            string lcRta;
            List<string> listaReglas = new List<string>();
            try
            {

                oCmdEjecutar.Parameters.Clear();
                oCmdEjecutar.CommandType = System.Data.CommandType.Text;
                oQuery = "SELECT cast (JConfiguracion as xml) FROM M3TActividadesProcesos TACT WITH(NOLOCK) WHERE " +
                    "TACT.IdLorrinix=@IDKATIOS " +
                    "AND TACT.IdProceso=@IDPROCESO";
                oCmdEjecutar.Parameters.Add("@IDKATIOS", SqlDbType.VarChar).Value = gsIdkatios ?? string.Empty;
                oCmdEjecutar.Parameters.Add("@IDPROCESO", SqlDbType.VarChar).Value = oM3Procesos.TMIdProceso ?? string.Empty;
                lcRta = loSQL.sql_SeleccionValor(oQuery, oCmdEjecutar, ref lnNroError, ref gcErrorProcedimiento);

                if (lnNroError != 0)
                {
                    xRta = oError.GetXmlError(lnNroError.ToString(), gcErrorProcedimiento);
                }
                else
                {
                    xRta = oError.GetXmlError("0", "");
                    JSON = JObject.Parse(lcRta);
                    if (JSON["ReglasSurtido"] != null)
                    {
                        listaReglas = JSON["ReglasSurtido"].ToString().Split(',').ToList();
                    }


                }

            }
            catch (Exception oE)
            {
                Trace.we7Trace.GetInstance.escribir(Trace.E_TipoMensaje.toError, "RNMotorSurtido.getReglasSurtido", "Excepcion: " + oE.Message);
                xRta = oError.GetXmlError("999", oE.Message);
            }

            return listaReglas;
        }



    }

}
