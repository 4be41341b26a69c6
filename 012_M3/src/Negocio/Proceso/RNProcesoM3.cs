/*
 * Runs stored procedures against the company database for M3 processes, each scoped by the
 * identifier given to the constructor. The constructor resolves the connection string once. Most
 * query methods then create their own GSQL, build a stored-procedure command, pass the identifier
 * as its first parameter and return the rows as an XmlDocument. Query errors come back inside the
 * document instead of being thrown: a nonzero helper code becomes a RESPUESTA with ERROR and
 * DESCRIPCION, and an exception becomes code 9999, so callers must look for /RESPUESTA/ERROR. Some
 * methods also turn an empty result into an error document, and two add SQL filter text built from
 * JSON input.
 */
using M3.Models.Registro;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using Personas.Negocio;
using WE8Persistencia;
using WE8Generales;
using ServGenerales;
using ServGenerales.Models.BPM;
using System;
using System.Collections.Generic;
using System.Data.SqlClient;
using System.Xml;

namespace M3.Negocio.Proceso
{
    public class RNProcesoM3
    {
        #region src
        /// <summary>
        /// Identifier sent as the first parameter of every stored procedure call and given to each
        /// ProcesosEA; it is the constructor's sIdLorrinix.
        /// </summary>
        private readonly string gsIdkatios;
        /// <summary>
        /// In this class it is read only in the constructor, to obtain gsConexion.
        /// </summary>
        private conectBD goConectBD;
        private readonly string gsConexion;
        /// <summary>
        /// Document number and type stamped on each record created by add_procesoEA. The
        /// constructor maps giNdocActivo here and giTdocActivo to gsTdocActivo.
        /// </summary>
        private readonly string gsNdocActivo;
        private readonly string gsTdocActivo;

        /// <summary>
        /// sIdLorrinix is stored as gsIdkatios and handed to conectBD, whose getEmpresaBDat result
        /// becomes the connection string. The arguments arrive type first, then number.
        /// </summary>
        public RNProcesoM3(string sIdLorrinix, string giTdocActivo, string giNdocActivo)
        {
            this.gsIdkatios = sIdLorrinix;
            this.gsNdocActivo = giNdocActivo;
            this.gsTdocActivo = giTdocActivo;
            this.goConectBD = new conectBD(sIdLorrinix);
            // Each query method creates a new GSQL from this string, so every call made through
            // one instance goes to the same database.
            this.gsConexion = this.goConectBD.getEmpresaBDat();



        }

        /// <summary>
        /// Fills a ProcesosEA with the given data, template, process type and service type, plus
        /// the instance's document type and number, state PROCESO and TipoArchivo 1. It then
        /// returns what addProcesosEa gives back for that same object.
        /// </summary>
        public ProcesosEA add_procesoEA(string sData1, string tipoProceso, string plantilla, string tipoServicio)
        {
            ProcesosEA refobj = new ProcesosEA(this.gsIdkatios);
            refobj.Data1 = sData1;
            refobj.IdPlantilla = plantilla;
            refobj.TDoc = this.gsTdocActivo;
            refobj.NDoc = this.gsNdocActivo;
            refobj.Estado = "PROCESO";
            refobj.TipoArchivo = 1;
            refobj.TipoProceso = tipoProceso;
            refobj.TipoServicio = tipoServicio;
            // Nothing here catches failures, so any exception from ProcesosEA reaches the caller.
            return refobj.addProcesosEa(refobj);
        }

        public XmlDocument M3Get_ProcesosPorCantidad()
        {
            try
            {
                // Takes only the identifier as input. The error variables below are shared by
                // crearComando and the select, and are checked once, after the select.
                GSQL lqGestorSQL1 = new GSQL(this.gsConexion);
                long lnMensajeError = 0;
                string lsMensajeError = "";
                SqlCommand oCmdEjecutar = lqGestorSQL1.crearComando(ref lnMensajeError, ref lsMensajeError);
                SqlParameter lqSqlParameter = new SqlParameter();
                // Clearing first means only the parameters added below are sent, whatever the
                // command already held.
                oCmdEjecutar.Parameters.Clear();

                oCmdEjecutar.CommandType = System.Data.CommandType.StoredProcedure;
                oCmdEjecutar.CommandText = "M3Get_ProcesosPorCantidad";

                lqSqlParameter = oCmdEjecutar.Parameters.Add("@IDKATIOS", System.Data.SqlDbType.VarChar);
                lqSqlParameter.Value = this.gsIdkatios;

                XmlDocument xResultados = lqGestorSQL1.sql_SeleccionRegistrosXMLExplicit(oCmdEjecutar, ref lnMensajeError, ref lsMensajeError, false, false);
                // Any nonzero code replaces the result; for example, code 50 with message X yields
                // <RESPUESTA><ERROR>50</ERROR><DESCRIPCION>X</DESCRIPCION></RESPUESTA>. An empty
                // but successful result is returned unchanged.
                if (lnMensajeError != 0)
                {
                    xResultados = new XmlDocument();
                    xResultados.LoadXml("<RESPUESTA><ERROR>" + lnMensajeError + "</ERROR><DESCRIPCION>" + lsMensajeError + "</DESCRIPCION></RESPUESTA>");
                }
                lqGestorSQL1.closeConnection();

                return xResultados;

            }
            catch
            {
                // Reached for any exception in the body, including while building the command; the
                // description names the method that failed.
                XmlDocument oReturn = new XmlDocument();
                oReturn.LoadXml("<RESPUESTA><ERROR>9999</ERROR><DESCRIPCION>ERROR NO CONTROLADO M3Get_ProcesosPorCantidad</DESCRIPCION></RESPUESTA>");
                return oReturn;
            }
        }

        /// <summary>
        /// Converts the JSON payload to XML, turns its personas entries into an NDOC filter, and
        /// sends that filter with the location and profile to M3Get_ActividadesYProcesos. A
        /// conversion error ends in the catch with code 9999.
        /// </summary>
        public XmlDocument M3Get_ActividadesYProcesos(string id_ubicacion, string sDataDynamic, string nomPerfil)
        {
            try
            {
                GSQL lqGestorSQL1 = new GSQL(this.gsConexion);
                long lnMensajeError = 0;
                string lsMensajeError = "";
                SqlCommand oCmdEjecutar = lqGestorSQL1.crearComando(ref lnMensajeError, ref lsMensajeError);
                SqlParameter lqSqlParameter = new SqlParameter();
                XmlDocument xResultados;
                // The variable first holds the converted payload and is overwritten by the query
                // result further down.
                xResultados = this.GetXMLDataFromJson(sDataDynamic);

                // With no personas in the payload this is an empty string, so @QUERYDYN receives
                // no filter text.
                var sQueryDynamics = this.GetQueryFromXMLPersons(xResultados);
                oCmdEjecutar.Parameters.Clear();

                oCmdEjecutar.CommandType = System.Data.CommandType.StoredProcedure;
                oCmdEjecutar.CommandText = "M3Get_ActividadesYProcesos";

                lqSqlParameter = oCmdEjecutar.Parameters.Add("@IDKATIOS", System.Data.SqlDbType.VarChar);
                lqSqlParameter.Value = this.gsIdkatios;
                // id_ubicacion and nomPerfil go through as given; only @QUERYDYN carries text
                // built from the payload.
                lqSqlParameter = oCmdEjecutar.Parameters.Add("@IDUBICACION", System.Data.SqlDbType.VarChar);
                lqSqlParameter.Value = id_ubicacion;
                lqSqlParameter = oCmdEjecutar.Parameters.Add("@QUERYDYN", System.Data.SqlDbType.VarChar);
                lqSqlParameter.Value = sQueryDynamics;
                lqSqlParameter = oCmdEjecutar.Parameters.Add("@NOMPERFIL", System.Data.SqlDbType.VarChar);
                lqSqlParameter.Value = nomPerfil;
                xResultados = lqGestorSQL1.sql_SeleccionRegistrosXMLExplicit(oCmdEjecutar, ref lnMensajeError, ref lsMensajeError, false, false);
                if (lnMensajeError != 0)
                {
                    xResultados = new XmlDocument();
                    xResultados.LoadXml("<RESPUESTA><ERROR>" + lnMensajeError + "</ERROR><DESCRIPCION>" + lsMensajeError + "</DESCRIPCION></RESPUESTA>");
                }
                lqGestorSQL1.closeConnection();

                return xResultados;

            }
            catch
            {
                XmlDocument oReturn = new XmlDocument();
                oReturn.LoadXml("<RESPUESTA><ERROR>9999</ERROR><DESCRIPCION>ERROR NO CONTROLADO M3Get_ActividadesYProcesos</DESCRIPCION></RESPUESTA>");
                return oReturn;
            }
        }

        /// <summary>
        /// Builds an SQL fragment from the ndoc children of /Respuesta/personas nodes. Each value
        /// is quoted with its single quotes doubled, and the list is joined by commas inside AND
        /// M3P.NDOC IN(...). For ndoc values 12 and A'B the result is AND M3P.NDOC IN('12','A''B').
        /// </summary>
        public string GetQueryFromXMLPersons(XmlDocument xPersonas)
        {
            try
            {

                string sQueryNdoc = "";
                // Without any personas node the fragment stays empty. If personas exist but none
                // has ndoc, the result is AND M3P.NDOC IN() with an empty list.
                if (xPersonas.SelectSingleNode("/Respuesta/personas") != null)
                {
                    foreach (XmlNode xNodo in xPersonas.SelectNodes("/Respuesta/personas"))
                    {
                        if (xNodo.SelectSingleNode("ndoc") != null)
                        {
                            // Doubling each single quote keeps a value such as A'B inside its
                            // literal.
                            sQueryNdoc = sQueryNdoc + "'" + xNodo.SelectSingleNode("ndoc").InnerText.Replace("'", "''") + "',";
                        }
                    }
                    // Drops the comma left after the last value.
                    sQueryNdoc = sQueryNdoc.TrimEnd(',');
                    sQueryNdoc = "AND M3P.NDOC IN(" + sQueryNdoc + ")";

                }
                return sQueryNdoc;
            }
            catch
            {
                // Any failure gives an empty fragment, the same as having no personas.
                return "";
            }
        }

        /// <summary>
        /// Null and the literal text null both give an empty &lt;Respuesta/&gt; document, so XPath
        /// lookups under /Respuesta find nothing. Any other text goes to convertJsonToXML with
        /// Respuesta as the root name argument, and exceptions from that conversion are not caught
        /// here.
        /// </summary>
        public XmlDocument GetXMLDataFromJson(string jData)
        {
            ConvertJson oConvertJson = new ConvertJson();
            XmlDocument xResultadosRespuesta; //<Respuesta></Respuesta>
            if (jData != null && jData != "null")
            {
                xResultadosRespuesta = oConvertJson.convertJsonToXML(jData, "Respuesta");
            }
            else
            {
                xResultadosRespuesta = new XmlDocument();
                xResultadosRespuesta.LoadXml("<Respuesta/>");
            }
            return xResultadosRespuesta;
        }

        public XmlDocument M3Get_M3ProcesosByIdProceso(string sIDProceso, string id_ubicacion, string sDataDynamic, string sPerfil)
        {
            try
            {
                GSQL lqGestorSQL1 = new GSQL(this.gsConexion);
                long lnMensajeError = 0;
                string lsMensajeError = "";
                XmlDocument xResultados;
                var sQueryDynamics = "";

                // Applies only to process TICKETVENTA, in any letter case, with a non-empty
                // payload. The payload's Hub property becomes a filter with its quotes doubled;
                // for example, {"Hub":"N1"} gives AND FT.IDHUB='N1'. A payload that is not a JSON
                // object or has no Hub throws, and the method returns 9999. A null sIDProceso, or
                // a null payload for TICKETVENTA, ends the same way.
                if (sIDProceso.ToUpper().Equals("TICKETVENTA") && sDataDynamic.Length > 0)
                {
                    sQueryDynamics = " AND FT.IDHUB='" + JObject.Parse(sDataDynamic)["Hub"].ToString().Replace("'", "''") + "'";
                }

                SqlCommand oCmdEjecutar = lqGestorSQL1.crearComando(ref lnMensajeError, ref lsMensajeError);
                SqlParameter lqSqlParameter = new SqlParameter();
                oCmdEjecutar.Parameters.Clear();

                oCmdEjecutar.CommandType = System.Data.CommandType.StoredProcedure;
                oCmdEjecutar.CommandText = "M3Get_M3ProcesosByIdProceso";

                lqSqlParameter = oCmdEjecutar.Parameters.Add("@IDKATIOS", System.Data.SqlDbType.VarChar);
                lqSqlParameter.Value = this.gsIdkatios;
                lqSqlParameter = oCmdEjecutar.Parameters.Add("@IDPROCESO", System.Data.SqlDbType.VarChar);
                lqSqlParameter.Value = sIDProceso;
                lqSqlParameter = oCmdEjecutar.Parameters.Add("@IDUBICACION", System.Data.SqlDbType.VarChar);
                lqSqlParameter.Value = id_ubicacion;
                lqSqlParameter = oCmdEjecutar.Parameters.Add("@QUERYDYN", System.Data.SqlDbType.VarChar);
                // For every other process @QUERYDYN is sent as an empty string.
                lqSqlParameter.Value = sQueryDynamics;
                lqSqlParameter = oCmdEjecutar.Parameters.Add("@NOMPERFIL", System.Data.SqlDbType.VarChar);
                lqSqlParameter.Value = sPerfil;
                xResultados = lqGestorSQL1.sql_SeleccionRegistrosXMLExplicit(oCmdEjecutar, ref lnMensajeError, ref lsMensajeError, false, false);
                if (lnMensajeError != 0)
                {
                    xResultados = new XmlDocument();
                    xResultados.LoadXml("<RESPUESTA><ERROR>" + lnMensajeError + "</ERROR><DESCRIPCION>" + lsMensajeError + "</DESCRIPCION></RESPUESTA>");
                }
                lqGestorSQL1.closeConnection();

                return xResultados;

            }
            catch
            {
                XmlDocument oReturn = new XmlDocument();
                oReturn.LoadXml("<RESPUESTA><ERROR>9999</ERROR><DESCRIPCION>ERROR NO CONTROLADO M3Get_M3ProcesosByIdProceso</DESCRIPCION></RESPUESTA>");
                return oReturn;
            }
        }

        /// <summary>
        /// Looks up M3 processes through M3_GetM3ProcSinFactura for the given transactions,
        /// location, exclusion type, date range and code. The arguments are passed as the strings
        /// received.
        /// </summary>
        public XmlDocument GetProcesoM3SinFactura(string sIdTRXs, string sUbicacion, string tipo_exclusion, string sFechaInicial, string sFechaFinal, string sCodigoFE)
        {

            try
            {
                GSQL lqGestorSQL1 = new GSQL(this.gsConexion);
                long lnMensajeError = 0;
                string lsMensajeError = "";
                SqlCommand oCmdEjecutar;
                SqlParameter lqSqlParameter;

                oCmdEjecutar = lqGestorSQL1.crearComando(ref lnMensajeError, ref lsMensajeError);
                lqSqlParameter = new SqlParameter();
                oCmdEjecutar.Parameters.Clear();


                oCmdEjecutar.CommandType = System.Data.CommandType.StoredProcedure;
                oCmdEjecutar.CommandText = "M3_GetM3ProcSinFactura";

                lqSqlParameter = oCmdEjecutar.Parameters.Add("@iIdLorrinix", System.Data.SqlDbType.VarChar);
                lqSqlParameter.Value = this.gsIdkatios;

                lqSqlParameter = oCmdEjecutar.Parameters.Add("@IDTRX", System.Data.SqlDbType.VarChar);
                lqSqlParameter.Value = sIdTRXs;

                lqSqlParameter = oCmdEjecutar.Parameters.Add("@IdUbicacion", System.Data.SqlDbType.Decimal);
                lqSqlParameter.Value = sUbicacion;

                lqSqlParameter = oCmdEjecutar.Parameters.Add("@TipoExclusion", System.Data.SqlDbType.VarChar);
                lqSqlParameter.Value = tipo_exclusion;

                lqSqlParameter = oCmdEjecutar.Parameters.Add("@FechaInicial", System.Data.SqlDbType.Date);
                lqSqlParameter.Value = sFechaInicial;

                lqSqlParameter = oCmdEjecutar.Parameters.Add("@FechaFinal", System.Data.SqlDbType.Date);
                lqSqlParameter.Value = sFechaFinal;

                lqSqlParameter = oCmdEjecutar.Parameters.Add("@CodigoConf", System.Data.SqlDbType.VarChar);
                lqSqlParameter.Value = sCodigoFE;


                XmlDocument xResultados = lqGestorSQL1.sql_SeleccionRegistrosXMLExplicit(oCmdEjecutar, ref lnMensajeError, ref lsMensajeError, false, false);

                // Here the connection is closed before the result is examined, so the error
                // branches below run without it.
                lqGestorSQL1.closeConnection();

                // Separates failure from no data. A nonzero code gives its own code and message,
                // while a RESPUESTA root with no child nodes gives code 1001. If the result has no
                // RESPUESTA root, SelectSingleNode returns null, HasChildNodes throws and the
                // method returns 9999.
                if (lnMensajeError != 0 || !xResultados.SelectSingleNode("/RESPUESTA").HasChildNodes)
                {
                    xResultados = new XmlDocument();
                    if (lnMensajeError != 0)
                    {
                        xResultados.LoadXml("<RESPUESTA><ERROR>" + lnMensajeError + "</ERROR><DESCRIPCION>" + lsMensajeError + "</DESCRIPCION></RESPUESTA>");
                    }
                    else
                    {
                        // This 1001 marks a query that succeeded without rows, distinct from
                        // database codes and from 9999.
                        xResultados.LoadXml("<RESPUESTA><ERROR>1001</ERROR><DESCRIPCION>CONSULTA SIN REGISTROS - GetProcesoM3SinFactura</DESCRIPCION></RESPUESTA>");
                    }

                }

                return xResultados;
            }
            catch
            {
                XmlDocument oReturn = new XmlDocument();
                oReturn.LoadXml("<RESPUESTA><ERROR>9999</ERROR><DESCRIPCION>ERROR NO CONTROLADO GetProcesoM3ByIdM3</DESCRIPCION></RESPUESTA>");
                return oReturn;
            }
        }

        /// <summary>
        /// Returns the M3P list parsed from GetProcesoM3SinFactura. It returns null when the
        /// response holds an ERROR node (including 1001 for no rows) or no M3P elements, so callers
        /// get null, not an empty list, both for no data and for failure.
        /// </summary>
        public List<M3.Models.Registro.M3Procesos> GetListaM3ProcesosSinFactura(string sIdTRXs, string sUbicacion, string tipo_exclusion, string sFechaInicial, string sFechaFinal, string sCodigoFE)
        {
            XmlDocument xResultados;
            M3.Models.Registro.M3ListProcesos oM3Procesos = new M3.Models.Registro.M3ListProcesos();
            xResultados = this.GetProcesoM3SinFactura(sIdTRXs, sUbicacion, tipo_exclusion, sFechaInicial, sFechaFinal, sCodigoFE);
            // Logs the whole response, error documents included, before it is checked.
            Trace.we7Trace.GetInstance.escribir(1, "GetListaM3ProcesosSinFactura", "Lista: " + xResultados.OuterXml);
            if (xResultados.SelectSingleNode("/RESPUESTA/ERROR") == null && xResultados.SelectNodes("/RESPUESTA/M3P").Count > 0)
            {
                // The result of cargarDesdeXML replaces the empty instance created above, which
                // only serves to make the call.
                oM3Procesos = oM3Procesos.cargarDesdeXML(xResultados);
                return oM3Procesos.M3P;
            }
            else
            {
                return null;
            }


        }


        public XmlDocument m3_get_data_capt_dinam(string id_proceso, string id_sub_proceso)
        {
            // Created outside the try so the catch can also close its connection.
            GSQL lqGestorSQL1 = new GSQL(this.gsConexion);
            XmlDocument xResultados;
            try
            {

                long lnMensajeError = 0;
                string lsMensajeError = "";
                SqlCommand oCmdEjecutar = lqGestorSQL1.crearComando(ref lnMensajeError, ref lsMensajeError);
                SqlParameter lqSqlParameter = new SqlParameter();
                oCmdEjecutar.Parameters.Clear();

                oCmdEjecutar.CommandType = System.Data.CommandType.StoredProcedure;
                oCmdEjecutar.CommandText = "m3_get_data_capt_dinam";

                lqSqlParameter = oCmdEjecutar.Parameters.Add("@IDKATIOS", System.Data.SqlDbType.VarChar);
                lqSqlParameter.Value = this.gsIdkatios;

                lqSqlParameter = oCmdEjecutar.Parameters.Add("@IDPROCESO", System.Data.SqlDbType.VarChar);
                lqSqlParameter.Value = id_proceso;

                lqSqlParameter = oCmdEjecutar.Parameters.Add("@IDSUBPROCESO", System.Data.SqlDbType.VarChar);
                lqSqlParameter.Value = id_sub_proceso;


                xResultados = lqGestorSQL1.sql_SeleccionRegistrosXMLExplicit(oCmdEjecutar, ref lnMensajeError, ref lsMensajeError, false, false);


                // An empty RESPUESTA body is also turned into an error document. With code 0 and
                // no message this yields
                // <RESPUESTA><ERROR>0</ERROR><DESCRIPCION></DESCRIPCION></RESPUESTA>, so a test
                // for an ERROR node catches the empty case while the code stays 0. A missing root
                // throws and ends in 9999.
                if (lnMensajeError != 0 || xResultados.SelectSingleNode("/RESPUESTA").InnerXml == "")
                {
                    xResultados = new XmlDocument();
                    xResultados.LoadXml("<RESPUESTA><ERROR>" + lnMensajeError + "</ERROR><DESCRIPCION>" + lsMensajeError + "</DESCRIPCION></RESPUESTA>");
                }
                lqGestorSQL1.closeConnection();

                return xResultados;

            }
            catch
            {
                lqGestorSQL1.closeConnection();
                XmlDocument oReturn = new XmlDocument();
                oReturn.LoadXml("<RESPUESTA><ERROR>9999</ERROR><DESCRIPCION>ERROR NO CONTROLADO GetProcesoM3ByIdM3</DESCRIPCION></RESPUESTA>");
                return oReturn;
            }

        }

        /// <summary>
        /// Same flow and empty-result rule as m3_get_data_capt_dinam, with only the identifier as
        /// input.
        /// </summary>
        public XmlDocument M3_GetDinamByProcesosGroup()
        {
            GSQL lqGestorSQL1 = new GSQL(this.gsConexion);
            XmlDocument xResultados;
            try
            {

                long lnMensajeError = 0;
                string lsMensajeError = "";
                SqlCommand oCmdEjecutar = lqGestorSQL1.crearComando(ref lnMensajeError, ref lsMensajeError);
                SqlParameter lqSqlParameter = new SqlParameter();
                oCmdEjecutar.Parameters.Clear();

                oCmdEjecutar.CommandType = System.Data.CommandType.StoredProcedure;
                oCmdEjecutar.CommandText = "M3_GetDinamByProcesosGroup";

                lqSqlParameter = oCmdEjecutar.Parameters.Add("@IDKATIOS", System.Data.SqlDbType.VarChar);
                lqSqlParameter.Value = this.gsIdkatios;

                // Reads through sql_SeleccionRegistrosXMLExplicitV2, unlike the other queries
                // here; the checks below still expect a RESPUESTA root.
                xResultados = lqGestorSQL1.sql_SeleccionRegistrosXMLExplicitV2(oCmdEjecutar, ref lnMensajeError, ref lsMensajeError, false, false);


                if (lnMensajeError != 0 || xResultados.SelectSingleNode("/RESPUESTA").InnerXml == "")
                {
                    xResultados = new XmlDocument();
                    xResultados.LoadXml("<RESPUESTA><ERROR>" + lnMensajeError + "</ERROR><DESCRIPCION>" + lsMensajeError + "</DESCRIPCION></RESPUESTA>");
                }
                lqGestorSQL1.closeConnection();

                return xResultados;

            }
            catch
            {
                lqGestorSQL1.closeConnection();
                XmlDocument oReturn = new XmlDocument();
                oReturn.LoadXml("<RESPUESTA><ERROR>9999</ERROR><DESCRIPCION>ERROR NO CONTROLADO GetProcesoM3ByIdM3</DESCRIPCION></RESPUESTA>");
                return oReturn;
            }
        }

        /// <summary>
        /// Fetches the template for report id_rep. Only a nonzero code becomes an error, so an
        /// empty result comes back unchanged.
        /// </summary>
        public XmlDocument get_template_reporte(string id_rep)
        {
            try
            {
                GSQL lqGestorSQL1 = new GSQL(this.gsConexion);
                long lnMensajeError = 0;
                string lsMensajeError = "";
                SqlCommand oCmdEjecutar = lqGestorSQL1.crearComando(ref lnMensajeError, ref lsMensajeError);
                SqlParameter lqSqlParameter = new SqlParameter();
                oCmdEjecutar.Parameters.Clear();

                oCmdEjecutar.CommandType = System.Data.CommandType.StoredProcedure;
                oCmdEjecutar.CommandText = "get_template_reporte";

                lqSqlParameter = oCmdEjecutar.Parameters.Add("@IDKATIOS", System.Data.SqlDbType.VarChar);
                lqSqlParameter.Value = this.gsIdkatios;

                lqSqlParameter = oCmdEjecutar.Parameters.Add("@IDREP", System.Data.SqlDbType.VarChar);
                lqSqlParameter.Value = id_rep;


                XmlDocument xResultados = lqGestorSQL1.sql_SeleccionRegistrosXMLExplicit(oCmdEjecutar, ref lnMensajeError, ref lsMensajeError, false, false);
                if (lnMensajeError != 0)
                {
                    xResultados = new XmlDocument();
                    xResultados.LoadXml("<RESPUESTA><ERROR>" + lnMensajeError + "</ERROR><DESCRIPCION>" + lsMensajeError + "</DESCRIPCION></RESPUESTA>");
                }
                lqGestorSQL1.closeConnection();
                return xResultados;

            }
            catch
            {
                XmlDocument oReturn = new XmlDocument();
                oReturn.LoadXml("<RESPUESTA><ERROR>9999</ERROR><DESCRIPCION>ERROR NO CONTROLADO get_template_reporte</DESCRIPCION></RESPUESTA>");
                return oReturn;
            }
        }

        /// <summary>
        /// Consulta el procesamiento M3 asociado a un diario, usando el comando y la conexión recibidos.
        /// </summary>
        /// <param name="sIdDiario">Id del diario</param>
        /// <returns>XmlDocument con datos del Proceso</returns>
        public XmlDocument M3_GETPROCESAMIENTOM3(string sIdDiario, SqlCommand oCmdEjecutar, GSQL loSQL)
        {

            // Unlike the other queries, this one runs on the command and GSQL supplied by the
            // caller and neither creates nor closes a connection, so the caller owns that
            // connection. The 1001 and 9999 rules of GetProcesoM3SinFactura apply here as well.
            try
            {
                long lnMensajeError;
                string lsMensajeError;
                SqlParameter lqSqlParameter = new SqlParameter();

                lnMensajeError = 0;
                lsMensajeError = "";



                // The caller's command may still carry parameters from an earlier use, which would
                // clash with the ones added below.
                oCmdEjecutar.Parameters.Clear();

                oCmdEjecutar.CommandType = System.Data.CommandType.StoredProcedure;
                oCmdEjecutar.CommandText = "M3_GETPROCESAMIENTOM3";


                lqSqlParameter = oCmdEjecutar.Parameters.Add("@iIdLorrinix", System.Data.SqlDbType.VarChar);
                lqSqlParameter.Value = this.gsIdkatios;

                lqSqlParameter = oCmdEjecutar.Parameters.Add("@iIdDiario", System.Data.SqlDbType.VarChar);
                lqSqlParameter.Value = sIdDiario;

                XmlDocument xResultados = loSQL.sql_SeleccionRegistrosXMLExplicit(oCmdEjecutar, ref lnMensajeError, ref lsMensajeError, false, false);

                if (lnMensajeError != 0 || !xResultados.SelectSingleNode("/RESPUESTA").HasChildNodes)
                {
                    xResultados = new XmlDocument();
                    if (lnMensajeError != 0)
                    {
                        xResultados.LoadXml("<RESPUESTA><ERROR>" + lnMensajeError + "</ERROR><DESCRIPCION>" + lsMensajeError + "</DESCRIPCION></RESPUESTA>");
                    }
                    else
                    {
                        xResultados.LoadXml("<RESPUESTA><ERROR>1001</ERROR><DESCRIPCION>CONSULTA SIN REGISTROS - M3_GETPROCESAMIENTOM3</DESCRIPCION></RESPUESTA>");
                    }

                }

                return xResultados;
            }
            catch (Exception oError)
            {
                XmlDocument oReturn = new XmlDocument();
                oReturn.LoadXml("<RESPUESTA><ERROR>9999</ERROR><DESCRIPCION>ERROR NO CONTROLADO GetProcesoM3ByIdM3</DESCRIPCION></RESPUESTA>");
                return oReturn;
            }

        }

        /// <summary>
        /// OT 139232 : Consulta los valores para un proceso determinado por persona.
        /// </summary>
        /// <param name="tdoc"></param>
        /// <returns></returns>
        public XmlDocument M3GetProcesoByPersona(string tdoc, string ndoc)
        {

            // Uses the tdoc and ndoc arguments, not the instance's gsTdocActivo and gsNdocActivo.
            // Only a nonzero code becomes an error, so an empty result is returned as is.
            try
            {
                GSQL lqGestorSQL1 = new GSQL(this.gsConexion);
                long lnMensajeError = 0;
                string lsMensajeError = "";
                SqlCommand oCmdEjecutar;
                SqlParameter lqSqlParameter;

                oCmdEjecutar = lqGestorSQL1.crearComando(ref lnMensajeError, ref lsMensajeError);
                lqSqlParameter = new SqlParameter();
                oCmdEjecutar.Parameters.Clear();


                oCmdEjecutar.CommandType = System.Data.CommandType.StoredProcedure;
                oCmdEjecutar.CommandText = "M3GET_PROCESOSM3BYPERSONA";

                lqSqlParameter = oCmdEjecutar.Parameters.Add("@iIdLorrinix", System.Data.SqlDbType.VarChar);
                lqSqlParameter.Value = this.gsIdkatios;

                lqSqlParameter = oCmdEjecutar.Parameters.Add("@tdoc", System.Data.SqlDbType.VarChar);
                lqSqlParameter.Value = tdoc;

                lqSqlParameter = oCmdEjecutar.Parameters.Add("@ndoc", System.Data.SqlDbType.VarChar);
                lqSqlParameter.Value = ndoc;

                XmlDocument xResultados = lqGestorSQL1.sql_SeleccionRegistrosXMLExplicit(oCmdEjecutar, ref lnMensajeError, ref lsMensajeError, false, false);

                if (lnMensajeError != 0)
                {
                    xResultados = new XmlDocument();
                    xResultados.LoadXml("<RESPUESTA><ERROR>" + lnMensajeError + "</ERROR><DESCRIPCION>" + lsMensajeError + "</DESCRIPCION></RESPUESTA>");
                }
                lqGestorSQL1.closeConnection();

                return xResultados;
            }
            catch
            {
                XmlDocument oReturn = new XmlDocument();
                oReturn.LoadXml("<RESPUESTA><ERROR>9999</ERROR><DESCRIPCION>ERROR NO CONTROLADO M3GetProcesoByPersona</DESCRIPCION></RESPUESTA>");
                return oReturn;
            }
        }

        public XmlDocument M3GetProcesoByIdDiarioCierre(string sIdDiairos)
        {
            try
            {
                GSQL lqGestorSQL1 = new GSQL(this.gsConexion);
                long lnMensajeError = 0;
                string lsMensajeError = "";
                SqlCommand oCmdEjecutar;
                SqlParameter lqSqlParameter;

                oCmdEjecutar = lqGestorSQL1.crearComando(ref lnMensajeError, ref lsMensajeError);
                lqSqlParameter = new SqlParameter();
                oCmdEjecutar.Parameters.Clear();


                oCmdEjecutar.CommandType = System.Data.CommandType.StoredProcedure;
                oCmdEjecutar.CommandText = "M3GET_PROCESOSM3BYDIARIOCIERRE";

                lqSqlParameter = oCmdEjecutar.Parameters.Add("@IDKATIOS", System.Data.SqlDbType.VarChar);
                lqSqlParameter.Value = this.gsIdkatios;

                lqSqlParameter = oCmdEjecutar.Parameters.Add("@IDDIARIO", System.Data.SqlDbType.VarChar);
                // The argument is passed unchanged as one VarChar value.
                lqSqlParameter.Value = sIdDiairos;

                XmlDocument xResultados = lqGestorSQL1.sql_SeleccionRegistrosXMLExplicit(oCmdEjecutar, ref lnMensajeError, ref lsMensajeError, false, false);

                if (lnMensajeError != 0)
                {
                    xResultados = new XmlDocument();
                    xResultados.LoadXml("<RESPUESTA><ERROR>" + lnMensajeError + "</ERROR><DESCRIPCION>" + lsMensajeError + "</DESCRIPCION></RESPUESTA>");
                }
                lqGestorSQL1.closeConnection();

                return xResultados;
            }
            catch
            {
                XmlDocument oReturn = new XmlDocument();
                oReturn.LoadXml("<RESPUESTA><ERROR>9999</ERROR><DESCRIPCION>ERROR NO CONTROLADO M3GetProcesoByIdDiarioCierre</DESCRIPCION></RESPUESTA>");
                return oReturn;
            }
        }

        public XmlDocument M3GetProcesosOffLine(DateTime fechaInicio, DateTime fechaFin)
        {
            // Created outside the try so the catch can also close its connection.
            GSQL lqGestorSQL1 = new GSQL(this.gsConexion);
            XmlDocument xResultados;
            try
            {

                long lnMensajeError = 0;
                string lsMensajeError = "";
                SqlCommand oCmdEjecutar = lqGestorSQL1.crearComando(ref lnMensajeError, ref lsMensajeError);
                SqlParameter lqSqlParameter = new SqlParameter();
                // Both bounds are cut to midnight and the end moves one day forward, so a range
                // from day D to day D is sent as D to D+1. Adding the zero TimeSpan leaves each
                // value unchanged.
                TimeSpan time = new TimeSpan(0, 0, 0);
                fechaInicio = fechaInicio.Date + time;
                fechaFin = fechaFin.Date.AddDays(1) + time;
                oCmdEjecutar.Parameters.Clear();

                oCmdEjecutar.CommandType = System.Data.CommandType.StoredProcedure;
                oCmdEjecutar.CommandText = "M3_GetProcesosOffLine";

                lqSqlParameter = oCmdEjecutar.Parameters.Add("@IDKATIOS", System.Data.SqlDbType.VarChar);
                lqSqlParameter.Value = this.gsIdkatios;

                lqSqlParameter = oCmdEjecutar.Parameters.Add("@FECHAINI", System.Data.SqlDbType.Date);
                // Both parameters are typed Date, so only the day part of each bound is sent.
                lqSqlParameter.Value = fechaInicio;

                lqSqlParameter = oCmdEjecutar.Parameters.Add("@FECHAFIN", System.Data.SqlDbType.Date); 
                lqSqlParameter.Value = fechaFin;

                xResultados = lqGestorSQL1.sql_SeleccionRegistrosXMLExplicit(oCmdEjecutar, ref lnMensajeError, ref lsMensajeError, false, false);


                // Same empty-result rule as m3_get_data_capt_dinam: an empty RESPUESTA becomes
                // ERROR 0 with an empty description.
                if (lnMensajeError != 0 || xResultados.SelectSingleNode("/RESPUESTA").InnerXml == "")
                {
                    xResultados = new XmlDocument();
                    xResultados.LoadXml("<RESPUESTA><ERROR>" + lnMensajeError + "</ERROR><DESCRIPCION>" + lsMensajeError + "</DESCRIPCION></RESPUESTA>");
                }
                lqGestorSQL1.closeConnection();

                return xResultados;

            }
            catch
            {
                lqGestorSQL1.closeConnection();
                XmlDocument oReturn = new XmlDocument();
                oReturn.LoadXml("<RESPUESTA><ERROR>9999</ERROR><DESCRIPCION>ERROR NO CONTROLADO GetProcesoM3ByIdM3</DESCRIPCION></RESPUESTA>");
                return oReturn;
            }

        }
        #endregion
    }
}
