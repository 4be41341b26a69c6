/*
 * Applies state changes that arrive as JSON from outside to M3 process records.
 * cambioDeEstadoExterno loads the rule template for idRep and uses it to turn the JSON into M3P
 * nodes. For each node it builds an M3Procesos, may merge database data, and runs the extra
 * actions the template lists. It then records the transition either as one event or as a chain of
 * intermediate steps. procesarAccionesAdicionales dispatches those actions, and procesarACVPersona
 * finds or registers a person by email and sets the process's document type and number.
 */
using ImportarEngine;
using M3.Models.Registro;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using Personas.Models;
using Personas.Models.TCI;
using Personas.Negocio;
using RestSharp;
using ServGenerales.Negocio;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Xml;
using System.Xml.XPath;
using WE8Generales;
using WE8Persistencia;
using Trace;
using IMIT;
using Newtonsoft.Json.Schema;


namespace M3.Negocio
{
    public partial class RNM3
    {
        /// <summary>
        /// Returns a RESPUESTA document whose ERROR node is "0" on success. A template error or a
        /// JSON conversion error is returned unchanged. If any process fails, the result is code 12
        /// listing the failing IdM3 values. Any exception gives code 9999 with the exception
        /// message.
        /// </summary>
        public XmlDocument cambioDeEstadoExterno(string idRep, JToken jToken)
        {
            XmlDocument xmlResult;
            XmlDocument xmlDocumentResult;
            XmlDocument xmlDocResults = new XmlDocument();
            XmlDocument xReglas;
            XmlDocument xmlProcesos;
            RNProcesos oRNProcesos;
            M3Procesos oM3Procesos;
            JObject joMatriz;
            // Declared outside the node loop, so a value read for one node is still set for the
            // following nodes.
            string sAcciones = "";
            // Collects the IdM3 of every process whose event did not end with ERROR "0", each
            // followed by a comma.
            string sProblemasEvento = "";

            ImportarEngine.ImpEngine oImpEngine = new ImportarEngine.ImpEngine(this.gsIdkatios, false);

            try
            {
                oRNProcesos = new RNProcesos(this.gsIdkatios, this.gsTdocActivo, this.gsNdocActivo, "");
                xReglas = getPlantillaCambioDeEstadoExterno(idRep);

                // The template loader reports its own failure as an ERROR child of the root
                // element; in that case the template is returned as the result.
                if (xReglas.DocumentElement.SelectSingleNode("ERROR") == null)
                {
                    xmlResult = this.ProcesaArchivoJsonConPlantilla(xReglas, jToken);

                    if (xmlResult.DocumentElement.SelectSingleNode("ERROR") == null)
                    {
                        // This zero-code document is what the method returns only when the
                        // conversion yields no M3P nodes, because each node replaces it below.
                        xmlDocumentResult = this.oError.GetXmlError("0", "");
                        foreach (XmlNode node in xmlResult.SelectNodes("RESPUESTA/M3P"))
                        {
                            oM3Procesos = new M3Procesos();
                            oM3Procesos = oM3Procesos.cargarDesdeXML(node.OuterXml);

                            // A fresh document for each node, passed by ref so
                            // fillM3ProcesosFromBDPlantilla can write its outcome into it.
                            xmlDocumentResult = new XmlDocument();
                            if (xReglas.DocumentElement.SelectSingleNode("CODREP/INFO/PROCESAMIENTO/CONFIG/GetProcesoBD") != null)
                            {
                                // The comparison is case-sensitive: only the exact text "TRUE"
                                // turns on the database merge. Any other value skips the merge.
                                if (xReglas.DocumentElement.SelectSingleNode("CODREP/INFO/PROCESAMIENTO/CONFIG/GetProcesoBD").InnerText == "TRUE")
                                {
                                    if (xReglas.DocumentElement.SelectSingleNode("CODREP/INFO/PROCESAMIENTO/CONFIG/AccionesMerge") != null)
                                    {
                                        sAcciones = xReglas.DocumentElement.SelectSingleNode("CODREP/INFO/PROCESAMIENTO/CONFIG/AccionesMerge").InnerText;
                                    }

                                    // Reassigns the process from the merged result. If it comes
                                    // back null, the node is skipped below and is not counted as a
                                    // failure.
                                    oM3Procesos = this.fillM3ProcesosFromBDPlantilla(sAcciones, oM3Procesos, ref xmlDocumentResult);
                                }
                            }
                            // The same CONFIG branch as above, reached from the document node, so
                            // this path includes the root name RESPUESTA.
                            if (xReglas.SelectSingleNode("RESPUESTA/CODREP/INFO/PROCESAMIENTO/CONFIG/AccionesAdicionales") != null
                                && xReglas.SelectSingleNode("RESPUESTA/CODREP/INFO/PROCESAMIENTO/CONFIG/AccionesAdicionales").InnerText != "")
                            {
                                // The actions change the process through the ref parameter before
                                // the transition is looked up.
                                procesarAccionesAdicionales(xReglas.SelectSingleNode("RESPUESTA/CODREP/INFO/PROCESAMIENTO/CONFIG/AccionesAdicionales").InnerText, ref oM3Procesos);
                            }

                            if (oM3Procesos != null)
                            {
                                xmlProcesos = oRNProcesos.getTMatrizProc(oM3Procesos.TMIdProceso, oM3Procesos.EstadoAnt, oM3Procesos.SubEstadoAnt, oM3Procesos.EstadoDes, oM3Procesos.SubEstadoDes);
                                // A transition counts as direct only when the TMatrizProceso entry
                                // has both a TRX and an Accion attribute. Then a single event is
                                // recorded; otherwise the transition is split into steps.
                                if (xmlProcesos.SelectSingleNode("/RESPUESTA/TMatrizProceso/@TRX") != null
                                    && xmlProcesos.SelectSingleNode("/RESPUESTA/TMatrizProceso/@Accion") != null)
                                {
                                    xmlDocumentResult = this.RegistroEventoM3(oM3Procesos, null, false, 0, "");
                                }
                                else
                                {
                                    we7Trace.GetInstance.escribir(1, "cambioDeEstadoExterno", "Busca EstadosXPasos: " + oM3Procesos.IdM3);
                                    // Asks for the ordered list of intermediate sub-state pairs
                                    // that lead from SubEstadoAnt to SubEstadoDes under the
                                    // process's TMIdProceso.
                                    joMatriz = this.getEstadosXPasos(oM3Procesos.TMIdProceso, oM3Procesos.SubEstadoAnt, oM3Procesos.SubEstadoDes);
                                    if (joMatriz["Estados"] != null && joMatriz["Estados"].Count() > 0)
                                    {
                                        // Preset to error 10031. Because the list has at least one
                                        // entry, the first step always replaces this with its own
                                        // event result.
                                        xmlDocResults.LoadXml("<RESPUESTA><ERROR>10031</ERROR><DESCRIPCION>ERROR NO ENCUENTRO ESTADOSXPASOS</DESCRIPCION></RESPUESTA>");
                                        xmlDocumentResult = xmlDocResults;
                                        foreach (JToken jmatriz_paso in joMatriz["Estados"])
                                        {
                                            // Each step overwrites the record's origin and
                                            // destination states before the event is recorded.
                                            // After the loop, the record holds the last step that
                                            // was tried. A step missing one of these keys throws
                                            // and ends in code 9999.
                                            oM3Procesos.SubEstadoAnt = jmatriz_paso["SubEstOrigen"].ToString(); ;
                                            oM3Procesos.EstadoAnt = jmatriz_paso["EstOrigen"].ToString(); ;
                                            oM3Procesos.SubEstadoDes = jmatriz_paso["SubEstDestino"].ToString(); ;
                                            oM3Procesos.EstadoDes = jmatriz_paso["EstDestino"].ToString(); ;

                                            we7Trace.GetInstance.escribir(1, "cambioDeEstadoExterno", "Paso INICIA " + oM3Procesos.IdM3 + ": " + oM3Procesos.SubEstadoAnt + " ---> " + oM3Procesos.SubEstadoDes);
                                            xmlDocumentResult = this.RegistroEventoM3(oM3Procesos, null, false, 0, "");
                                            // The chain stops at the first step whose event fails.
                                            // Steps already recorded stay in place, and
                                            // xmlDocumentResult keeps the failing step's result.
                                            if (xmlDocumentResult.SelectSingleNode("RESPUESTA/ERROR").InnerText != "0")
                                            {
                                                if (xmlDocumentResult.SelectSingleNode("RESPUESTA/DESCRIPCION") != null)
                                                {
                                                    we7Trace.GetInstance.escribir(1, "cambioDeEstadoExterno", "ERROR: " + xmlDocumentResult.SelectSingleNode("RESPUESTA/DESCRIPCION").InnerText);
                                                }
                                                else
                                                {
                                                    we7Trace.GetInstance.escribir(1, "cambioDeEstadoExterno", "ERROR sin descripcion ");
                                                }
                                                we7Trace.GetInstance.escribir(1, "cambioDeEstadoExterno", "Paso ERROR " + oM3Procesos.IdM3 + ": " + oM3Procesos.SubEstadoAnt + " ---> " + oM3Procesos.SubEstadoDes);
                                                break;
                                            }
                                            else
                                            {
                                                we7Trace.GetInstance.escribir(1, "cambioDeEstadoExterno", "Paso OK " + oM3Procesos.IdM3 + ": " + oM3Procesos.SubEstadoAnt + " ---> " + oM3Procesos.SubEstadoDes);
                                            }
                                        }
                                    }
                                    else
                                    {
                                        xmlDocResults.LoadXml("<RESPUESTA><ERROR>10031</ERROR><DESCRIPCION>ERROR NO ENCUENTRO ESTADOSXPASOS</DESCRIPCION></RESPUESTA>");
                                        xmlDocumentResult = xmlDocResults;
                                    }
                                }

                                // Whether the process came from a direct event, a step chain or
                                // the 10031 case, a non-zero code adds its IdM3 to the failure
                                // list.
                                if (xmlDocumentResult.SelectSingleNode("RESPUESTA/ERROR").InnerText != "0")
                                {
                                    sProblemasEvento += oM3Procesos.IdM3 + ",";
                                }
                            }
                        }
                        if (sProblemasEvento != "")
                        {
                            // For example, if processes 15 and 22 fail, the message ends with
                            // "15,22," including the trailing comma.
                            xmlDocumentResult = oError.GetXmlError("12", "Hubo un error con algunos procesos: " + sProblemasEvento);
                        }
                    }
                    else
                    {
                        xmlDocumentResult = xmlResult;
                    }
                }
                else
                {
                    xmlDocumentResult = xReglas;
                }
            }
            catch (Exception ex)
            {
                // Every exception from loading, conversion or recording ends here and becomes code
                // 9999.
                we7Trace.GetInstance.escribir(0, "RNM3.cambioDeEstadoExterno", "Exception:" + ex.Message);
                xmlDocumentResult = this.oError.GetXmlError("9999", ex.Message);
            }

            return xmlDocumentResult;
        }

        /// <summary>
        /// Runs each comma-separated action name from the template on the process, in the order
        /// listed. Every return path yields a zero-code document. Exceptions are only logged, and
        /// the actions already run keep their changes to the process.
        /// </summary>
        public XmlDocument procesarAccionesAdicionales(string acciones, ref M3Procesos oM3Procesos)
        {
            XmlDocument xmlDocumentResult = oError.GetXmlError("0", "");
            we7Trace.GetInstance.escribir(1, "procesarAccionesAdicionales", "Entro ");
            // A template value such as "VPERSONA, RECALCULO" gives two names. Surrounding spaces
            // are removed by the Trim below.
            string[] sAccionAdic = acciones.Split(',');
            try
            {
                foreach (string accionAdic in sAccionAdic)
                {
                    // Matching is exact and case-sensitive. Unknown or empty names are ignored
                    // without an error.
                    switch (accionAdic.Trim())
                    {
                        case "RECALCULO":
                            we7Trace.GetInstance.escribir(1, "procesarAccionesAdicionales", "Entro al case RECALCULO");
                            // RECALCULO passes false for both flags. RECALCULOTOTAL sets only the
                            // first flag, and RECALCULOTOTALFP sets both.
                            procesarACRecalculo(ref oM3Procesos, false, false);
                            break;
                        case "VPERSONA":
                            we7Trace.GetInstance.escribir(1, "procesarAccionesAdicionales", "Entro al case VPERSONA");
                            procesarACVPersona(ref oM3Procesos);
                            break;
                        case "RECALCULOTOTAL":
                            we7Trace.GetInstance.escribir(1, "procesarAccionesAdicionales", "Entro al case RECALCULOTOTAL");
                            procesarACRecalculo(ref oM3Procesos, true, false);
                            break;
                        case "RECALCULOTOTALFP":
                            we7Trace.GetInstance.escribir(1, "procesarAccionesAdicionales", "Entro al case RECALCULOTOTAL");
                            procesarACRecalculo(ref oM3Procesos, true, true);
                            break;
                    }

                    if (xmlDocumentResult.SelectSingleNode("RESPUESTA/ERROR").InnerText != "0")
                    {
                        return xmlDocumentResult;
                    }
                }
            }
            catch (Exception ex)
            {
                // The exception is swallowed here, so the remaining actions in the list are not
                // run.
                we7Trace.GetInstance.escribir(1, "procesarAccionesAdicionales", "Error: " + ex.Message);
            }

            return oError.GetXmlError("0", "");
        }

        /// <summary>
        /// Sets TDoc and NDoc on the process from the person who owns the ENV_EMAIL value. If no
        /// such person exists, it registers one from the ENV_* dynamic fields first.
        /// </summary>
        private void procesarACVPersona(ref M3Procesos oM3Procesos)
        {
            string correo;
            XmlDocument xPersona;
            RNPersona oRNPersona = new RNPersona(gsIdkatios);
            try
            {
                // Find returns null when no dynamic field has this name. Reading Valor then
                // throws, and the catch below leaves TDoc and NDoc unchanged.
                correo = oM3Procesos.lM3PDinamicas.Find(x => x.Nombre == "ENV_EMAIL").Valor;
                xPersona = oRNPersona.GET_PersonaByEmail(correo);
                if (xPersona.SelectSingleNode("RESPUESTA/PER") == null)
                {
                    // The user name is the text before the first '@' in the email. If there is no
                    // '@', it is the whole value.
                    string usuario = correo.Split('@')[0];
                    string telefono = oM3Procesos.lM3PDinamicas.Find(x => x.Nombre == "ENV_TELEFONO").Valor;
                    string nombre = oM3Procesos.lM3PDinamicas.Find(x => x.Nombre == "ENV_FIRSTNAME").Valor;
                    string apellidos = oM3Procesos.lM3PDinamicas.Find(x => x.Nombre == "ENV_LASTNAME").Valor;
                    // New people are registered with document type "2", and the email is then used
                    // as their document number.
                    PNatural oPer = new PNatural("2", usuario, nombre, "", apellidos, "", "", telefono, correo, "", "", "", "", "");
                    oRNPersona.registrarPersonaTCI(oPer, null, "");
                    oM3Procesos.TDoc = "2";
                    oM3Procesos.NDoc = correo;
                }
                else
                {
                    // An existing person's document type and number are copied from the Tdoc and
                    // Ndoc attributes of the PER node.
                    oM3Procesos.TDoc = xPersona.SelectSingleNode("RESPUESTA/PER").Attributes["Tdoc"].Value;
                    oM3Procesos.NDoc = xPersona.SelectSingleNode("RESPUESTA/PER").Attributes["Ndoc"].Value;
                }
           }
            catch (Exception ex)
            {
                // Errors are only logged; the caller is not told that the person could not be
                // resolved.
                we7Trace.GetInstance.escribir(1, "procesarACVPersona", "Error: " + ex.Message);
            }
        }
    }
}//Fin - M3.Negocio - RNM3
