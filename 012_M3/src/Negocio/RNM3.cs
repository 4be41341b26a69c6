/*
 * Registers M3 processes and reads their state from SQL Server through GSQL, returning results as
 * XML RESPUESTA envelopes whose ERROR node is "0" on success. Queries either call stored
 * procedures with typed parameters or build SQL text from values passed through EscaparValorSql,
 * and all of them are scoped by the tenant key and connection string that the constructors store.
 * RegistroEventoM3OffLine reads the offline state flow from the DEFAULT configuration and writes
 * each process to a JSON queue file. It then hands the batch to AddProcesoAsync on a new thread
 * and returns immediately. That background pass walks each process through its state transitions
 * with RegistroEventoM3 and records every outcome in the offline queue through AddProcesoOffLine
 * or AddProcesoOffLineV2.
 */
using System;
using System.Collections.Generic;
using System.Configuration;
using System.Data;
using System.Data.SqlClient;
using System.IO;
using System.Linq;
using System.Threading;
using System.Threading.Tasks;
using System.Xml;
using M3.Models.Registro;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using Trace;
using WE8Generales;
using WE8Persistencia;

namespace M3.Negocio
{
    public partial class RNM3
    {
        /// <summary>
        /// Tenant key. Every query and procedure call filters on it, it is the first token of queue
        /// file names, and the value "VE" sends offline processing down the V2 queue path.
        /// </summary>
        private readonly string gsIdkatios;
        private conectBD goConectBD;
        /// <summary>
        /// Connection string that every GSQL instance in this class opens. It is fixed at
        /// construction.
        /// </summary>
        private readonly string gsConexion;
        /// <summary>
        /// Document number and type. Besides the tenant and IdM3, these are the only other parts of
        /// a queue file name.
        /// </summary>
        private readonly string gsNdocActivo;
        private readonly string gsTdocActivo;
        /// <summary>
        /// Builds the ERROR/DESCRIPCION XML envelopes returned by RegistroEventoM3OffLine.
        /// </summary>
        private ClassError oError = new ClassError();
        public XmlDocument gxM3DBCR;

        /// <summary>
        /// Resolves the connection string from the tenant's conectBD entry, so every query from
        /// this instance runs against that tenant's database.
        /// </summary>
        public RNM3(string sIdLorrinix, string giTdocActivo, string giNdocActivo)
        {
            gsIdkatios = sIdLorrinix;
            gsNdocActivo = giNdocActivo;
            gsTdocActivo = giTdocActivo;
            goConectBD = new conectBD(sIdLorrinix);
            gsConexion = goConectBD.getEmpresaBDat();
        }

        /// <summary>
        /// Uses the given connection string instead of looking one up. goConectBD is still created
        /// for the tenant.
        /// </summary>
        public RNM3(string sIdLorrinix, string giTdocActivo, string giNdocActivo, string sConexion)
        {
            gsIdkatios = sIdLorrinix;
            gsNdocActivo = giNdocActivo;
            gsTdocActivo = giTdocActivo;
            goConectBD = new conectBD(sIdLorrinix);
            gsConexion = sConexion;
        }

        /// <summary>
        /// obtener M3 Procesos por id
        /// </summary>
        /// <param name="sIDProceso"></param>
        /// <returns></returns>
        public XmlDocument getM3ProcesosPorCredito(string sIDProceso)
        {
            // Runs M3_GETPROCESOBYPRSTMS for this tenant and process id. Failures and empty
            // results are both turned into an error envelope instead of being returned as data.
            var sDescripcion = "";

            var CodError = 0L;
            var lxM3Procesos = new XmlDocument();
            var goGSQL = new GSQL(gsConexion);

            // crearComando reports connection problems only through the CodError and sDescripcion
            // refs, which the later query calls keep filling.
            var com = goGSQL.crearComando(ref CodError, ref sDescripcion);
            SqlParameter param;

            com.Parameters.Clear();
            com.CommandType = CommandType.StoredProcedure;
            com.CommandText = "M3_GETPROCESOBYPRSTMS";

            param = com.Parameters.Add("@IDKATIOS", SqlDbType.VarChar);
            param.Value = gsIdkatios;

            param = com.Parameters.Add("@IDPROCESO", SqlDbType.VarChar);
            param.Value = sIDProceso;

            lxM3Procesos = goGSQL.sql_SeleccionRegistrosXMLExplicit(com, ref CodError,
                ref sDescripcion, false, false);
            // The connection is closed before the result is inspected, so the error branch below
            // does no database work.
            goGSQL.closeConnection();

            //lanzar el error si la consulta no trae valores, el error es único para todas las consultas.
            if (CodError != 0 || !lxM3Procesos.SelectSingleNode("/RESPUESTA").HasChildNodes)
            {
                // A database error keeps its own code and message. A successful query whose
                // RESPUESTA root has no children becomes error 1001, so callers only need to check
                // ERROR to tell "no rows" from data.
                lxM3Procesos = new XmlDocument();
                if (CodError != 0)
                    lxM3Procesos.LoadXml("<RESPUESTA><ERROR>" + CodError + "</ERROR><DESCRIPCION>" + sDescripcion +
                                         "</DESCRIPCION></RESPUESTA>");
                else
                    lxM3Procesos.LoadXml(
                        "<RESPUESTA><ERROR>1001</ERROR><DESCRIPCION>CONSULTA SIN REGISTROS - getM3ProcesosPorCredito</DESCRIPCION></RESPUESTA>");
            }

            return lxM3Procesos;
        }

        /// <summary>
        /// obtener el proceso de una DB asociado al prestamo
        /// </summary>
        /// <param name="idPrestamo"></param>
        /// <returns></returns>
        public XmlDocument getM3ProcesoByIdPrestamo(string idPrestamo)
        {
            // Finds the open process linked to a loan and returns its full detail. When nothing
            // matches, the result is an empty XmlDocument with no RESPUESTA root, not an error
            // envelope.
            string sIdM3 = "";
            string idProceso = "";
            var xRta = new XmlDocument();
            var loXmlProceso = new XmlDocument();
            var sSql = "";
            var sDescripcion = "";

            var CodError = 0L;
            var loGSQL = new GSQL(gsConexion);
            var loComm = loGSQL.crearComando(ref CodError, ref sDescripcion);

            // Joins each process to its dynamic field named IdPrestamo and keeps only processes
            // whose IDDiarioCierre is still null. TOP 1 picks a single match when several exist.
            sSql = "select TOP 1 M3P.IdM3,M3P.TMIdProceso from M3Procesos M3P WITH(NOLOCK) ";
            sSql = sSql + "INNER JOIN M3PDinamicas M3D WITH(NOLOCK) ON M3P.IdLorrinix=M3D.IdLorrinix ";
            sSql = sSql + "AND M3P.TMIdProceso=M3D.TMIdProceso AND M3P.IdM3=M3D.IdM3 AND M3D.Nombre='IdPrestamo' ";
            sSql = sSql + "WHERE M3P.IdLorrinix='" + EscaparValorSql(gsIdkatios) + "' AND M3P.IDDiarioCierre IS NULL AND M3D.Valor='" +
                   EscaparValorSql(idPrestamo) + "' ";
            // FOR XML AUTO returns one M3P element whose IdM3 and TMIdProceso are attributes,
            // which is the shape the XPath reads below expect.
            sSql = sSql + " FOR XML AUTO,TYPE ";

            // An empty or whitespace answer means no open process carries this loan id, so xRta
            // stays empty.
            string lsRespuesta = loGSQL.sql_SeleccionValor(sSql, loComm, ref CodError, ref sDescripcion);
            if (lsRespuesta.Trim() != string.Empty)
            {
                loXmlProceso.LoadXml(lsRespuesta);
                sIdM3 = loXmlProceso.SelectSingleNode("M3P/@IdM3").InnerText;
                idProceso = loXmlProceso.SelectSingleNode("M3P/@TMIdProceso").InnerText;
                // Delegates to GetProcesoM3ByIdM3 with the pair found here. The third argument is
                // passed as false.
                xRta = GetProcesoM3ByIdM3(sIdM3, idProceso, false);
            }

            loGSQL.closeConnection();

            return xRta;
        }

        /// <summary>
        /// Returns the stored Valor for one tenant, location, item, lot and concept as text. It
        /// yields "0" both when no row exists and when anything throws, so callers cannot tell a
        /// real zero from a failure.
        /// </summary>
        public string GetConceptoM3SaldosItemUb(string ubicacion, string sku, string lote, string concepto)
        {
            string sSql = "";
            string sDescripcion = "";
            long lError = 0;
            GSQL goGSQL0 = new GSQL(gsConexion);
            string vRetorno = "";
            try
            {
                SqlCommand com = goGSQL0.crearComando(ref lError, ref sDescripcion);
                sSql = "select Valor from M3SaldosItemUb with(nolock) where Idkatios='" + EscaparValorSql(gsIdkatios) +
                       "' and Ubicacion ='" + EscaparValorSql(ubicacion) + "' and Item='" + EscaparValorSql(sku) + "' and Lote='" + EscaparValorSql(lote) +
                       "' and Concepto='" + EscaparValorSql(concepto) + "'  ";
                // sql_SeleccionValor returns the first column of the first row, or an empty string
                // when the query finds nothing.
                vRetorno = goGSQL0.sql_SeleccionValor(sSql, com, ref lError, ref sDescripcion);
                if (vRetorno == "")
                {
                    vRetorno = "0";
                }
            }
            catch
            {
                vRetorno = "0";
            }

            // The catch swallows every exception, so the connection is closed on both the success
            // path and the failure path.
            goGSQL0.closeConnection();
            return vRetorno;
        }

        /// <summary>
        /// Registrar el evento del M3 y el M3DBCR offline
        /// </summary>
        /// <param name="loM3Procesos">Lista de procesos del M3 a registrar</param>
        /// <returns></returns>
        public XmlDocument RegistroEventoM3OffLine(List<M3Procesos> loM3Procesos)
        {
            // Level-0 trace of how many processes arrived, before any validation.
            Trace.we7Trace.GetInstance.escribir(0, "RegistroEventoM3OffLine", "Entro: " + loM3Procesos.Count.ToString());
            var loListIdProc = new List<string>();
            XmlDocument loRtaXML;
            try
            {
                var oListEstados = new List<Estados>();
                // Offline behaviour comes from the M3GENERALES configuration entry named DEFAULT,
                // parsed as JSON. A parse failure falls into the catch and returns 9999.
                var sConfigOffLineString = GetConfigOfflineFromM3GENERALESByName("DEFAULT");
                var JConfigOffLine = JObject.Parse(sConfigOffLineString);
                // Fills the shared state list and the configured process ids. A configuration
                // error is returned before any queue file is written or any thread is started.
                loRtaXML = addEstadosOffline(JConfigOffLine, ref oListEstados, ref loListIdProc);
                if (loRtaXML.SelectSingleNode("/RESPUESTA/ERROR").InnerText != "0")
                {
                    return loRtaXML;
                }

                foreach (M3Procesos lProceso in loM3Procesos)
                {
                    // Each process is first saved to the ColaM3Off folder. The returned file name,
                    // which is empty if the write failed, is stored on the process so the V2 queue
                    // row can point to it.
                    lProceso.NombreArchivo = guardarJsonProceso(lProceso, true);
                }

                var pOffLine = new ProcesarOffLine();
                pOffLine.IdProceso = loListIdProc;
                pOffLine.loM3Procesos = loM3Procesos;
                pOffLine.JConfigOffLine = JConfigOffLine;
                pOffLine.oListEstados = oListEstados;
                // Processing continues on a separate thread, so ERROR "0" here only means the
                // batch was accepted. Per-process results appear later in the offline queue
                // tables, not in this response.
                Thread tProc = new Thread(AddProcesoAsync);
                tProc.Start(pOffLine);
                loRtaXML = oError.GetXmlError("0", "");
                Trace.we7Trace.GetInstance.escribir(0, "RegistroEventoM3OffLine", "Salio");
            }
            catch (Exception ex)
            {
                Trace.we7Trace.GetInstance.escribir(0, "RNM3.RegistroEventoM3OffLine", "Exception:" + ex.Message);
                // Any exception before the thread starts, including JSON parsing, is reported as
                // code 9999 with the exception message.
                return oError.GetXmlError("9999", ex.Message);
            }

            return loRtaXML;
        }
        
                /// <summary>
        /// Funcion guardar un Proceso en disco
        /// </summary>
        /// <param name="oM3Procesos">Proceso</param>
        /// <param name="offline">Determinar si es procesamiento offline u online, el proceso es guardado en una unidad diferente</param>
        /// <returns></returns>
        private string guardarJsonProceso(M3Procesos oM3Procesos, bool offline)
        {
            // Serializes one process to an indented JSON file and returns the file name. It
            // returns an empty string when the write fails.
            string sNombreArchivo = "";
            string unidad = offline ? "ColaM3Off" : "ColaM3On";
            try
            {
                String jsonV1 = JsonConvert.SerializeObject(oM3Procesos, Newtonsoft.Json.Formatting.Indented);
             
                // The name has the form tenant_IdM3_docType_docNumber_timestamp.json. The
                // timestamp uses yyyyMMddHHmmssfff, 17 digits down to milliseconds, so repeated
                // saves of one process in the same millisecond would produce the same name.
                sNombreArchivo = gsIdkatios + "_" + oM3Procesos.IdM3 + "_" + gsTdocActivo + "_" + gsNdocActivo + "_" + DateTime.Now.ToString("yyyyMMddHHmmssfff") + ".json";
                // The base folder comes from the PathColaM3 app setting, with ColaM3Off or
                // ColaM3On as the subfolder. That folder must already exist for File.WriteAllText
                // to succeed.
                File.WriteAllText(Path.Combine(ConfigurationManager.AppSettings["PathColaM3"], unidad, sNombreArchivo), jsonV1);              
            }
            catch (Exception ex)
            {
                // Write failures are only traced. The caller still receives the empty name and
                // continues.
                Trace.we7Trace.GetInstance.escribir(0, "RNM3.guardarJsonProceso", "Exception "+oM3Procesos.IdM3+":"+ ex.Message);
            }
            return sNombreArchivo;
        }

        /// <summary>
        /// Encolar el proceso para ser procesado asincronicamente, 
        /// RegistrooEventoM3Offline de forma secuencial para cada registro y procesa todos los estados correspondientes al proceso
        /// </summary>
        /// <param name="ProcesoOff">Objeto que contiene la configuración de los estados offline y los procesos a procesar</param>
        private async void AddProcesoAsync(object ProcesoOff)
        {
            var sRta = "";
            
            try
            {
                Trace.we7Trace.GetInstance.escribir(0, "AddProcesoAsync", "Entro");
                int inicio = 0;
                // The thread argument is always the ProcesarOffLine built by
                // RegistroEventoM3OffLine. It carries the processes, the configured ids, the
                // parsed configuration and the default state list.
                var lProcesarOffLine = (ProcesarOffLine) ProcesoOff;
                List<M3Procesos> loM3Procesos = lProcesarOffLine.loM3Procesos;
                List<Estados> oListEstados = new List<Estados>();
                // Setting that spaces out transactions. It is parsed as milliseconds for
                // Task.Delay, and a non-numeric value throws into the outer catch, which stops the
                // whole batch.
                string timerInterval = ConfigurationManager.AppSettings["intervaloTransaccionesOffline"];
                int iTimerInterval = 500;
                #region For
                if (timerInterval != null)
                {
                    iTimerInterval = Int32.Parse(timerInterval);
                }
                foreach (M3.Models.Registro.M3Procesos oM3Procesos in loM3Procesos)
                {
                   
                    var jsonM3 = JObject.FromObject(oM3Procesos);
                    double valorNeto = 0;
                 

                    if (timerInterval != null)
                    {
                        // The pause runs before every process, including the first, and only when
                        // the setting exists. Without the setting, processes run back to back.
                        await Task.Delay(iTimerInterval);
                    }

               
                    
                    Trace.we7Trace.GetInstance.escribir(2, "AddProcesoAsync", "Entro for: IDM3: " + oM3Procesos.IdM3 + "- Valor: " + oM3Procesos.ValorNeto);

                    // Keeps TMIdProceso when it appears in the configured IDProceso list and
                    // otherwise replaces it with "TicketVenta". For example, with configuration
                    // "A,B", a process of type "C" continues as "TicketVenta".
                    var IdProceso = lProcesarOffLine.IdProceso.Exists(x => x.Equals(oM3Procesos.TMIdProceso)) ? lProcesarOffLine.IdProceso.Find(x => x.Equals(oM3Procesos.TMIdProceso)) : "TicketVenta";
                    // The target substate is captured before the loop overwrites SubEstadoDes, so
                    // the transition loop can stop once the process reaches the substate it
                    // originally asked for.
                    String sSubEstadoMax = oM3Procesos.SubEstadoDes;
                    oListEstados = lProcesarOffLine.oListEstados;

                    oM3Procesos.TMIdProceso = IdProceso;
                    // A configuration key named "Estados" plus the requested substate replaces the
                    // default flow for this process. For example, SubEstadoDes "7" looks up
                    // "Estados7", and null from that lookup keeps the default list.
                    var oListEstadosFlujoEspecial = addEstadosOfflineFlujoEspecial(lProcesarOffLine.JConfigOffLine, oM3Procesos);
                    if (oListEstadosFlujoEspecial != null)
                    {
                        oListEstados = oListEstadosFlujoEspecial;
                    }

                    // Reset for each process, so a resume point found for one process never
                    // carries over to the next.
                    inicio = 0;
                    // With a journal id, the current state and substate are read and the loop
                    // resumes at the first configured transition whose origin matches them.
                    if (oM3Procesos.IDDiario != "")
                    {
                        Trace.we7Trace.GetInstance.escribir(3, "AddProcesoAsync", oM3Procesos.IdM3 +" - "+ oM3Procesos.ValorNeto + "Iddiario != ''");
                        XmlDocument xEstadosActuales = GetEstadosActuales(oM3Procesos.IDDiario);
                        if (xEstadosActuales.SelectSingleNode("/RESPUESTA/row/@SubEstado") != null && xEstadosActuales.SelectSingleNode("/RESPUESTA/row/@Estado") != null)
                        {
                            Trace.we7Trace.GetInstance.escribir(3, "AddProcesoAsync", oM3Procesos.IdM3 + oM3Procesos.ValorNeto + "subestado != null");
                            inicio = oListEstados.FindIndex(x => x.Estado == xEstadosActuales.SelectSingleNode("/RESPUESTA/row/@Estado").Value
                                                                 && x.SubEstado == xEstadosActuales.SelectSingleNode("/RESPUESTA/row/@SubEstado").Value);
                        }
                    }
                    else if (oM3Procesos.IdM3 != "")
                    {
                        Trace.we7Trace.GetInstance.escribir(3, "AddProcesoAsync",  oM3Procesos.IdM3 + " - " + oM3Procesos.ValorNeto + "idm3 != ''");
                        XmlDocument xEstadosActuales = getEstadosActualesByIdm3(oM3Procesos.IdM3);
                        if (xEstadosActuales.SelectSingleNode("/RESPUESTA/row/@SubEstado") != null && xEstadosActuales.SelectSingleNode("/RESPUESTA/row/@Estado") != null && xEstadosActuales.SelectSingleNode("/RESPUESTA/row/@IdDiario") != null)
                        {
                            oM3Procesos.IDDiario = xEstadosActuales.SelectSingleNode("/RESPUESTA/row/@IdDiario").Value;
                            inicio = oListEstados.FindIndex(x => x.Estado == xEstadosActuales.SelectSingleNode("/RESPUESTA/row/@Estado").Value && x.SubEstado == xEstadosActuales.SelectSingleNode("/RESPUESTA/row/@SubEstado").Value);
                        }
                    }
                    // A current state that matches no configured origin becomes Count, so the
                    // transition loop runs zero times. A process with neither IDDiario nor IdM3
                    // keeps 0 and starts from the first transition.
                    if (inicio < 0)
                    {
                        inicio = oListEstados.Count;
                    }
                    
             
                
                    // For tenant "VE", the state loop is skipped and the process is only queued in
                    // the V2 offline table together with its JSON file name.
                    if (gsIdkatios.Equals("VE"))
                    {
                        #region Registro Ventas
                        try 
                        {
                            JObject jEstadoProc = getEstProcOff(oM3Procesos.IdM3, oM3Procesos.TMIdProceso);

                            // The null-conditional chain gives null when getEstProcOff found no
                            // queue row, which counts as not yet queued.
                            String estadoProc = jEstadoProc["data"]?["Procesada"]?.ToString();
                    
                            // Rows whose Procesada is 1, 3 or 5 are left alone and not queued
                            // again.
                            if (estadoProc == "1" 
                                || estadoProc =="3"
                                || estadoProc =="5")
                            {                   
                                Trace.we7Trace.GetInstance.escribir(1, "AddProcesoAsync", "Transaccion en proceso: " +oM3Procesos.IdM3);
                                continue;                       
                            }
                            else
                            AddProcesoOffLineV2(oM3Procesos.IdM3, oM3Procesos.TMIdProceso, oM3Procesos.IdM3.ToUpper().Contains("TIC")?0:10, "", oM3Procesos.NombreArchivo,true,true);
                        }
                        catch (Exception ex) //Traza de error
                        {
                            Trace.we7Trace.GetInstance.escribir(1, "AddProcesoAsync",
                                "Error Catch: "+ oM3Procesos.IdM3+" - "+ex.Message);
                            // When the status lookup throws, for example because getEstProcOff
                            // raises on a database error, the process is still queued. The value
                            // passed is 0 for an IdM3 containing "TIC" in any letter case, and 10
                            // otherwise.
                            AddProcesoOffLineV2(oM3Procesos.IdM3, oM3Procesos.TMIdProceso, oM3Procesos.IdM3.ToUpper().Contains("TIC")?0:10, "", oM3Procesos.NombreArchivo, true, true);
                        }
                        continue;  
                        #endregion
                    }               
                    else
                    for (int i = inicio; i < oListEstados.Count; i++)
                    {
                        
                        {
                            // Each step copies one configured transition onto the process, origin
                            // as EstadoAnt/SubEstadoAnt and destination as EstadoDes/SubEstadoDes,
                            // before registering it.
                            Estados oEstado = oListEstados[i];
                            oM3Procesos.TMIdProceso = IdProceso;
                            oM3Procesos.EstadoAnt = oEstado.Estado;
                            oM3Procesos.SubEstadoAnt = oEstado.SubEstado;
                            oM3Procesos.EstadoDes = oEstado.EstadoDestino;
                            oM3Procesos.SubEstadoDes = oEstado.SubEstadoDestino;
                            Trace.we7Trace.GetInstance.escribir(2, "AddProcesoAsync",
                                oM3Procesos.IdM3 + " - " + oM3Procesos.ValorNeto + ": " + oEstado.Estado + "," +
                                oEstado.SubEstado + " ---> " + oEstado.EstadoDestino + "," + oEstado.SubEstadoDestino);
                            // Registers one transition. Its ERROR, DESCRIPCION and IDM3 nodes
                            // decide below whether to record, rename or stop.
                            XmlDocument xResp = RegistroEventoM3(oM3Procesos, null, true, 0, "");
                            // The first failed transition is recorded in the offline queue with
                            // its numeric error code and ends this process only, so the batch
                            // moves on. A non-numeric ERROR makes Int32.Parse throw into the outer
                            // catch.
                            if (xResp.SelectSingleNode("/RESPUESTA/ERROR").InnerText != "0")
                            {
                                if (xResp.SelectSingleNode("/RESPUESTA/DESCRIPCION") != null)
                                {
                                    AddProcesoOffLine(oM3Procesos.IdM3, oM3Procesos.TMIdProceso,
                                        Int32.Parse(xResp.SelectSingleNode("/RESPUESTA/ERROR").InnerText),
                                        xResp.SelectSingleNode("/RESPUESTA/DESCRIPCION").InnerText);
                                    break;
                                }

                                AddProcesoOffLine(oM3Procesos.IdM3, oM3Procesos.TMIdProceso,
                                    Int32.Parse(xResp.SelectSingleNode("/RESPUESTA/ERROR").InnerText),
                                    "Error no definido, ver trace.");
                                break;
                            }

                            // When registration returns an IDM3, success (1) is recorded under the
                            // old id first. The new id is then used for the remaining transitions,
                            // so the order of these two lines matters.
                            if (xResp.SelectSingleNode("/RESPUESTA/IDM3") != null)
                            {
                                AddProcesoOffLine(oM3Procesos.IdM3, oM3Procesos.TMIdProceso, 1, "");
                                oM3Procesos.IdM3 = xResp.SelectSingleNode("/RESPUESTA/IDM3").InnerText;
                            }

                            // Stops after the transition whose destination is the substate the
                            // process originally requested, even if more transitions are
                            // configured.
                            if (sSubEstadoMax == oEstado.SubEstadoDestino)
                            {
                                break;
                            }

                            // A successful RETRANSMISION answer also ends this process's
                            // transitions.
                            if (xResp.SelectSingleNode("/RESPUESTA/ERROR").InnerText == "0" && xResp.SelectSingleNode("/RESPUESTA/DESCRIPCION").InnerText == "RETRANSMISION")
                            {
                                break;
                            }
                        }
                        #endregion
                    }
                }
            }
            catch (Exception ex)

            {
                // Any exception that escapes ends all remaining processes in the batch. It is
                // recorded once with a yyyyMMddhhmmss timestamp as the id, "GLOBAL" as the process
                // and code 99.
                Trace.we7Trace.GetInstance.escribir(0, "AddProcesoAsync", "Catch: " + ex.Message);
                AddProcesoOffLine(DateTime.Now.ToString("yyyyMMddhhmmss"), "GLOBAL",
                    99, ex.Message);
            }
        }

        /// <summary>
        /// Returns one JSON object holding ValorNeto, IDDiarioCierre, IDDiario and Estado for the
        /// tenant's IdM3. It joins M3Procesos to TPROCESOS on tenant and Ctivo. The result is an
        /// empty string when nothing is found or the query throws.
        /// </summary>
        public string BuscarValorNetoTicket(string idM3)
        {
            Trace.we7Trace.GetInstance.escribir(3, "BuscarValorNetoTicket", "Entro");
            string rta = "";
            string sRta = "";
            string sDescripcion = "";
            long lError = 0;
            conectBD goConectBD = new conectBD(gsIdkatios);
            GSQL goGSQL = new GSQL(gsConexion);
            try
            {
                // WITHOUT_ARRAY_WRAPPER makes SQL Server return a bare object rather than a
                // one-element array.
                rta =
                    "select ValorNeto, IDDIARIOCIERRE as IDDiarioCierre, IDDIARIO AS IDDiario, TDP.Estado AS Estado from M3Procesos MP WITH(NOLOCK) INNER JOIN TPROCESOS TDP WITH(NOLOCK) ON MP.IdLorrinix=TDP.IDKATIOS AND MP.IdM3=TDP.Ctivo where MP.IdLorrinix = '" +
                    EscaparValorSql(gsIdkatios) + "' AND Idm3 ='" + EscaparValorSql(idM3) + "' for json path, WITHOUT_ARRAY_WRAPPER";
                sRta = goGSQL.sql_SeleccionValor(rta.ToString(), ref lError, ref sDescripcion);
            }
            catch (Exception)
            {
            }

            goGSQL.closeConnection();
            Trace.we7Trace.GetInstance.escribir(3, "BuscarValorNetoTicket", "Salio");
            return sRta;
        }

        /// <summary>
        /// adicionar un proceso M3 para que se consolide en el proceso de cargue a datos.
        /// </summary>
        /// <param name="sIdM3">id del proceso M3</param>
        /// <param name="sIdProceso">id del proceso que se registra</param>
        /// <param name="iProcesada">Si el proceso fue procesado</param>
        /// <param name="sMSJError">Descripcion del error si existio</param>
        /// <returns></returns>
        public XmlDocument AddProcesoOffLine(string sIdM3, string sIdProceso, int iProcesada, string sMSJError)
        {
            // Writes one outcome row to M3_ADDPROCESO_OFFLINE. It returns the procedure's XML, an
            // error envelope carrying the database code, or 9999 when an exception is thrown.
            // Callers in this class ignore the return value.
            var oRta = new XmlDocument();

            try
            {
                var goGSQL = new GSQL(gsConexion);

                var CodError = 0L;
                var sDescripcion = "";

                var com = goGSQL.crearComando(ref CodError, ref sDescripcion);
                SqlParameter param;

                com.Parameters.Clear();
                com.CommandType = CommandType.StoredProcedure;
                com.CommandText = "M3_ADDPROCESO_OFFLINE";

                param = com.Parameters.Add("@iIdLorrinix", SqlDbType.VarChar);
                param.Value = gsIdkatios;

                param = com.Parameters.Add("@iIdM3", SqlDbType.VarChar);
                param.Value = sIdM3;

                param = com.Parameters.Add("@iIDProceso", SqlDbType.VarChar);
                param.Value = sIdProceso;

                param = com.Parameters.Add("@iFechaSYNC", SqlDbType.VarChar);
                // The sync time is the local clock at the moment of the call, sent as text with
                // millisecond precision.
                param.Value = DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss.fff");

                // The processed flag is sent as VarChar, so the integer is converted to its text
                // form.
                param = com.Parameters.Add("@iProcesada", SqlDbType.VarChar);
                param.Value = iProcesada;

                param = com.Parameters.Add("@iMSJError", SqlDbType.VarChar);
                param.Value = sMSJError;
                oRta = goGSQL.sql_SeleccionRegistrosXMLExplicit(com, ref CodError,
                    ref sDescripcion, false, false);

                if (CodError != 0)
                {
                    oRta = new XmlDocument();
                    oRta.LoadXml("<RESPUESTA><ERROR>" + CodError + "</ERROR><DESCRIPCION>" + sDescripcion +
                                 "</DESCRIPCION></RESPUESTA>");
                }

                goGSQL.closeConnection();
            }
            catch
            {
                oRta = new XmlDocument();
                oRta.LoadXml(
                    "<RESPUESTA><ERROR>9999</ERROR><DESCRIPCION>ERROR NO CONTROLADO M3GetClasificacion</DESCRIPCION></RESPUESTA>");
            }

            return oRta;
        }

        /// <summary>
        /// adicionar un proceso M3 para que se consolide en el proceso de cargue a datos.
        /// </summary>
        /// <param name="sIdM3">id del proceso M3</param>
        /// <param name="sIdProceso">id del proceso que se registra</param>
        /// <param name="iProcesada">Si el proceso fue procesado</param>
        /// <param name="sMSJError">Descripcion del error si existio</param>
        /// <param name="pathArchivo">Ubicación del archivo offline del proceso (json)</param>
        /// <returns></returns>
        public XmlDocument AddProcesoOffLineV2(string sIdM3, string sIdProceso, int iProcesada, string sMSJError, string pathArchivo = "", bool fechaSync = true, bool fechaFin = true)
        {
            // Like AddProcesoOffLine, but it also sends a start time and the JSON file path. The
            // fechaSync and fechaFin flags decide whether those two parameters are sent at all.
            var oRta = new XmlDocument();

            try
            {
                var goGSQL = new GSQL(gsConexion);

                var CodError = 0L;
                var sDescripcion = "";

                var com = goGSQL.crearComando(ref CodError, ref sDescripcion);
                SqlParameter param;

                com.Parameters.Clear();
                com.CommandType = CommandType.StoredProcedure;
                com.CommandText = "M3_ADDPROCESO_OFFLINEV2";

                param = com.Parameters.Add("@iIdLorrinix", SqlDbType.VarChar);
                param.Value = gsIdkatios;

                param = com.Parameters.Add("@iIdM3", SqlDbType.VarChar);
                param.Value = sIdM3;

                param = com.Parameters.Add("@iIDProceso", SqlDbType.VarChar);
                param.Value = sIdProceso;

                param = com.Parameters.Add("@fechaIni", SqlDbType.VarChar);
                // All timestamps are taken at call time, so fechaIni, FechaSYNC and fechaFin
                // differ by at most a few milliseconds when all are sent.
                param.Value = DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss.fff");

                if(fechaSync)
                {
                        param = com.Parameters.Add("@iFechaSYNC", SqlDbType.VarChar);
                        param.Value = DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss.fff");
                }

                if (fechaFin){
                        param = com.Parameters.Add("@fechaFin", SqlDbType.VarChar);
                        param.Value = DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss.fff");
                }
               

                param = com.Parameters.Add("@iProcesada", SqlDbType.VarChar);
                param.Value = iProcesada;

                param = com.Parameters.Add("@iMSJError", SqlDbType.VarChar);
                param.Value = sMSJError;

                // The JSON file name stored by guardarJsonProceso goes here, tying the queue row
                // to its file in ColaM3Off.
                param = com.Parameters.Add("@archivo", SqlDbType.VarChar);
                param.Value = pathArchivo;


                oRta = goGSQL.sql_SeleccionRegistrosXMLExplicit(com, ref CodError,
                    ref sDescripcion, false, false);

                if (CodError != 0)
                {
                    oRta = new XmlDocument();
                    oRta.LoadXml("<RESPUESTA><ERROR>" + CodError + "</ERROR><DESCRIPCION>" + sDescripcion +
                                 "</DESCRIPCION></RESPUESTA>");
                }

                goGSQL.closeConnection();
            }
            catch
            {
                oRta = new XmlDocument();
                oRta.LoadXml(
                    "<RESPUESTA><ERROR>9999</ERROR><DESCRIPCION>ERROR NO CONTROLADO M3GetClasificacion</DESCRIPCION></RESPUESTA>");
            }

            return oRta;
        }

        /// <summary>
        /// State of one transaction in the offline V2 queue (the row M3_ADDPROCESO_OFFLINEV2
        /// writes): {"data": {...row...}}, without "data" when the transaction was never queued.
        /// </summary>
        public JObject getEstProcOff(string sIdM3, string sIdProceso)
        {
            // Reads the V2 queue row for this tenant, IdM3 and process through
            // M3_GETPROCESO_OFFLINEV2.
            var goGSQL = new GSQL(gsConexion);
            var CodError = 0L;
            var sDescripcion = "";
            var com = goGSQL.crearComando(ref CodError, ref sDescripcion);

            com.Parameters.Clear();
            com.CommandType = CommandType.StoredProcedure;
            com.CommandText = "M3_GETPROCESO_OFFLINEV2";
            com.Parameters.Add("@iIdLorrinix", SqlDbType.VarChar).Value = gsIdkatios;
            com.Parameters.Add("@iIdM3", SqlDbType.VarChar).Value = sIdM3;
            com.Parameters.Add("@iIDProceso", SqlDbType.VarChar).Value = sIdProceso;

            DataSet dsEstado = goGSQL.sql_SeleccionRegistrosDataSet(com, ref CodError, ref sDescripcion);
            goGSQL.closeConnection();
            // Unlike the other queue helpers, this one throws on a database error, so callers must
            // catch. AddProcesoAsync does, and it still queues the process.
            if (CodError != 0)
                throw new Exception("getEstProcOff: " + sDescripcion);

            var jEstado = new JObject();
            // Only the first row of the first result table is kept. Converting the DataTable to a
            // JArray turns its column names into the property names that callers read, such as
            // Procesada.
            if (dsEstado.Tables.Count > 0 && dsEstado.Tables[0].Rows.Count > 0)
                jEstado["data"] = JArray.FromObject(dsEstado.Tables[0])[0];
            return jEstado;
        }

        /// <summary>
        /// Records a balances entry through M3_ADDPROCESO_SALDOS with a start time and, optionally,
        /// an end time. It returns nothing: database errors are only traced and exceptions are
        /// swallowed.
        /// </summary>
        public void AddProcesosSaldos(string sIdM3, string sIdProceso, int iProcesada, string sMSJError, bool fechaFin = true)
        {
            Trace.we7Trace.GetInstance.escribir(3, "AddProcesosSaldos", "Entro");
            Trace.we7Trace.GetInstance.escribir(3, "AddProcesosSaldos", "IdM3: "+sIdM3+" - "+ sIdProceso);
            try
            {               
                var goGSQL = new GSQL(gsConexion);

                var CodError = 0L;
                var sDescripcion = "";

                var com = goGSQL.crearComando(ref CodError, ref sDescripcion);
                SqlParameter param;

                com.Parameters.Clear();
                com.CommandType = CommandType.StoredProcedure;
                com.CommandText = "M3_ADDPROCESO_SALDOS";

                param = com.Parameters.Add("@iIdLorrinix", SqlDbType.VarChar);
                param.Value = gsIdkatios;

                param = com.Parameters.Add("@iIdM3", SqlDbType.VarChar);
                param.Value = sIdM3;

                param = com.Parameters.Add("@iIDProceso", SqlDbType.VarChar);
                param.Value = sIdProceso;

                param = com.Parameters.Add("@fechaIni", SqlDbType.VarChar);
                param.Value = DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss.fff");

                if (fechaFin)
                {
                    param = com.Parameters.Add("@fechaFin", SqlDbType.VarChar);
                    param.Value = DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss.fff");
                }

                param = com.Parameters.Add("@iProcesada", SqlDbType.VarChar);
                param.Value = iProcesada;

                param = com.Parameters.Add("@iMSJError", SqlDbType.VarChar);
                param.Value = sMSJError;


                var oRta = goGSQL.sql_SeleccionRegistrosXMLExplicit(com, ref CodError,
                    ref sDescripcion, false, false);

                if (CodError != 0)
                {
                    Trace.we7Trace.GetInstance.escribir(3, "AddProcesosSaldos", "Error: "+ sDescripcion);
                }

                goGSQL.closeConnection();
            }
            catch
            {
               
            }
        }

        /// <summary>
        /// Expects M3Procesos.Estados to be an array of objects with EstOrigen, SubEstOrigen,
        /// EstDestino and SubEstDestino, and M3Procesos.IDProceso to be a comma-separated string.
        /// Results are appended to the ref lists, which are not cleared first.
        /// </summary>
        public XmlDocument addEstadosOffline(JObject JConfigOffLine, ref List<Estados> oListEstados, ref List<string> IdProceso)
        {
            XmlDocument rta = new XmlDocument();
            try
            {
                //Adiciona los estados  
                JArray jarray = (JArray)JConfigOffLine["M3Procesos"]["Estados"];
                // Splitting does not trim, so "A,B" gives "A" and "B", while "A, B" gives "A" and
                // " B", which would not match a TMIdProceso of "B".
                String[] sIdProceso = JConfigOffLine["M3Procesos"]["IDProceso"].ToString().Split(char.Parse(","));
                foreach (JObject item in jarray)
                {
                    oListEstados.Add(new Estados(item["EstOrigen"].ToString(),
                                                 item["SubEstOrigen"].ToString(),
                                                 item["EstDestino"].ToString(),
                                                 item["SubEstDestino"].ToString()));
                }

                foreach (string idProc in sIdProceso)
                {
                    IdProceso.Add(idProc);
                }
                rta.LoadXml("<RESPUESTA><ERROR>0</ERROR></RESPUESTA>");
            }
            catch  
            {
                // A missing key or a wrong type lands here as 1001. Entries added before the
                // failure stay in the caller's lists.
                rta.LoadXml(
                    "<RESPUESTA><ERROR>1001</ERROR><DESCRIPCION>ERROR NO CONTROLADO EN LOS ESTADOS OFFLINE, POR FAVOR VERIFICA CONFIGURACION [M3GENERALES]</DESCRIPCION></RESPUESTA>");
            }
            return rta;
        }

        /// <summary>
        /// Returns the special state list for the process's requested substate, or null when no
        /// such list is configured or it cannot be read. Null tells AddProcesoAsync to keep the
        /// default list.
        /// </summary>
        public List<Estados> addEstadosOfflineFlujoEspecial(JObject JConfigOffLine, M3Procesos oM3Procesos)
        {
            List<Estados> oListEstados = null;
            try
            {
                // The key is "Estados" followed by SubEstadoDes. For example, SubEstadoDes "7"
                // looks up M3Procesos.Estados7.
                if (JConfigOffLine["M3Procesos"]["Estados"+oM3Procesos.SubEstadoDes] != null)
                {
                    oListEstados = new List<Estados>();
                    //Adiciona los estados  
                    JArray jarray = (JArray)JConfigOffLine["M3Procesos"]["Estados" + oM3Procesos.SubEstadoDes];
                    
                    foreach (JObject item in jarray)
                    {
                        oListEstados.Add(new Estados(item["EstOrigen"].ToString(),
                            item["SubEstOrigen"].ToString(),
                            item["EstDestino"].ToString(),
                            item["SubEstDestino"].ToString()));
                    }
                }
            }
            catch (Exception)
            {
                oListEstados = null;                 
            }

            return oListEstados;
        }

        /// <summary>
        /// Refreshes only M3ENC from the stored copy found by get_proceso_object and returns the
        /// same instance it was given. Any failure, or no stored copy, leaves the process
        /// unchanged.
        /// </summary>
        public M3Procesos RetomarDesdeBD(M3Procesos oM3Procesos)
        {
            try
            {
                M3Procesos oM3ProcesosOff = this.get_proceso_object(oM3Procesos.IdM3, oM3Procesos.TMIdProceso);
                if (oM3ProcesosOff != null)
                {
                    oM3Procesos.M3ENC = oM3ProcesosOff.M3ENC;
                }
            }
            catch
            {
                
            }

            return oM3Procesos;

        }
    }
}
