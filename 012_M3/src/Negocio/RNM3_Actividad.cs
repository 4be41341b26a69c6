/*
 * Implements action handlers for a process (M3Procesos) run inside RNM3. Each handler uses the
 * caller's SqlCommand and GSQL helper and returns a RESPUESTA XML; an ERROR node of "0" counts as
 * success. Settings come from AdicAccionesProc entries looked up by Atributo. A missing required
 * setting raises an exception, and the handler turns it into error 999. The handlers that register
 * a new process through RegistroEventoM3 add the new id to the source's dynamics as IdM3Destino,
 * so the caller's object changes too. procesarOtrasAccionesM3 routes action codes by prefix.
 * Handlers that use the shared SqlCommand clear its parameters and reset its command type, so they
 * must run one after another.
 */
using System;
using System.Collections.Generic;
using System.Linq;

using System.Data;
using System.Data.SqlClient;


// Generales Lorrinix
using WE8Persistencia;
using WE8Generales;

// Para Files
using System.Xml;
using System.Xml.Serialization;

// Para JSON
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;

// Para definición interna de clases
using M3.Models.Registro;

// Namespace de la Clase
namespace M3.Negocio
{
    public partial class RNM3
    {
        /// <summary>
        /// Acts only when the process has an IdM3Retomado_Btn dynamic. It runs the marcarRetomaBtn
        /// stored procedure with the tenant id, that dynamic's value as the process being marked,
        /// and this process's IdM3 as the one taking it over. The query result is only checked for
        /// a RESPUESTA root and then replaced by a new RESPUESTA. Without the dynamic it returns
        /// ERROR 0 with NO TIENE DINAMICA, so callers see that as success.
        /// </summary>
        private XmlDocument marcarRetomaBtn(M3Procesos oM3Procesos, SqlCommand oCmdEjecutar, GSQL loSQL, ref long lError, ref string sError)
        {
            Trace.we7Trace.GetInstance.escribir((ushort)Trace.we7Trace.EnuTrace.I, "marcarRetomaBtn", "Entro");
            XmlDocument xmlResultado = new XmlDocument();
            M3PDinamicas dinById = oM3Procesos.lM3PDinamicas.Find(x => x.Nombre.Equals("IdM3Retomado_Btn"));
            if(dinById != null)
            {
                SqlParameter prmSql = new SqlParameter();
                // The command object is shared across steps, so parameters left from an earlier
                // call are cleared before the three for this procedure are added.
                oCmdEjecutar.Parameters.Clear();
                oCmdEjecutar.CommandType = System.Data.CommandType.StoredProcedure;
                oCmdEjecutar.CommandText = "marcarRetomaBtn";
                prmSql = oCmdEjecutar.Parameters.Add("@IDKATIOS", System.Data.SqlDbType.VarChar);
                prmSql.Value = gsIdkatios;
                prmSql = oCmdEjecutar.Parameters.Add("@IDM3", System.Data.SqlDbType.VarChar);
                prmSql.Value = dinById.Valor;
                prmSql = oCmdEjecutar.Parameters.Add("@IDM3RETOMO", System.Data.SqlDbType.VarChar);
                prmSql.Value = oM3Procesos.IdM3;
                //Ejecuta el C.Almacenado
                xmlResultado = loSQL.sql_SeleccionRegistrosXMLExplicitV2(oCmdEjecutar, ref lError, ref sError, false, false);
                // Failure means either lError set or no RESPUESTA root in the result. When both
                // happen, the lError branch wins and its code and text go into the response.
                if (lError != 0 || xmlResultado.SelectSingleNode("/RESPUESTA") == null)
                {
                    Trace.we7Trace.GetInstance.escribir((ushort)Trace.we7Trace.EnuTrace.I, "marcarRetomaBtn", "sError: " + sError);
                    if (lError != 0)
                    {
                        xmlResultado.LoadXml("<RESPUESTA><ERROR>" + lError + "</ERROR><DESCRIPCION>" + sError + "</DESCRIPCION></RESPUESTA>");
                    }
                    else
                    {
                        // An empty result with no SQL error is reported as ERROR 1 instead of
                        // passing the empty document back.
                        xmlResultado.LoadXml("<RESPUESTA><ERROR>1</ERROR><DESCRIPCION>CONSULTA SIN REGISTROS - marcarRetomaBtn</DESCRIPCION></RESPUESTA>");
                    }
                }
                else
                {
                    // On success the procedure's own response is thrown away, so none of its data
                    // reaches the caller.
                    xmlResultado.LoadXml("<RESPUESTA><ERROR>0</ERROR><DESCRIPCION>OK</DESCRIPCION></RESPUESTA>");
                }
                Trace.we7Trace.GetInstance.escribir((ushort)Trace.we7Trace.EnuTrace.I, "marcarRetomaBtn", "Salio: " + xmlResultado.OuterXml);
            }
            else
            {
                xmlResultado.LoadXml("<RESPUESTA><ERROR>0</ERROR><DESCRIPCION>NO TIENE DINAMICA</DESCRIPCION></RESPUESTA>");
            }
            Trace.we7Trace.GetInstance.escribir((ushort)Trace.we7Trace.EnuTrace.I, "marcarRetomaBtn", "Salio: " + xmlResultado.OuterXml);
            return xmlResultado;
        }

        /// <summary>
        /// Creates a process of the type held in the dynamic named by DinProcesoDestino, for the
        /// document given by the TDocDestino and NDocDestino settings rather than the source's own
        /// document. All three settings and the destination dynamic are required; a missing one
        /// ends in error 999. A missing KDestino dynamic returns success without creating anything.
        /// The new process takes the source's values, date, person, items and every dynamic except
        /// KAsociado and KDestino. It then gets KAsociado set to the KDestino value and
        /// IdM3FCOrigen pointing back to the source.
        /// </summary>
        private XmlDocument crearProcesoKAsociado(M3Procesos oM3Procesos, List<ServGenerales.Models.BPM.AdicAccionesProc> adicAccionesProc, SqlCommand oCmdEjecutar, GSQL loSQL)
        {
            string procesoDestino;
            ServGenerales.Negocio.RNGral rnGral;
            
            // Starts as GetXmlError("0", ""), the code this file treats as success. It is returned
            // unchanged when KDestino is absent.
            XmlDocument msgXML = this.oError.GetXmlError("0", "");
            ServGenerales.Models.BPM.AdicAccionesProc adiccionByAtributo;

            try
            {
                adiccionByAtributo = adicAccionesProc.Find(x => x.Atributo == "DinProcesoDestino");
                if (adiccionByAtributo == null)
                    throw new Exception("AdicAccion DinProcesoDestino no configurada");
                procesoDestino = adiccionByAtributo.Valor;
                // TDoc
                string tDocKDestino;
                adiccionByAtributo = adicAccionesProc.Find(x => x.Atributo == "TDocDestino");
                if (adiccionByAtributo == null)
                    throw new Exception("AdicAccion TDocDestino no configurada");
                tDocKDestino = adiccionByAtributo.Valor;
                // NDoc
                string nDocKDestino;
                adiccionByAtributo = adicAccionesProc.Find(x => x.Atributo == "NDocDestino");
                if (adiccionByAtributo == null)
                    throw new Exception("AdicAccion NDocDestino no configurada");
                nDocKDestino = adiccionByAtributo.Valor;

                // The DinProcesoDestino setting names a dynamic, and that dynamic's Valor is the
                // process type to create. For example, a setting Valor of PROC_DEST and a dynamic
                // PROC_DEST holding FC01 give TMIdProceso FC01.
                M3PDinamicas dinProceso = oM3Procesos.lM3PDinamicas.Find(x => x.Nombre == procesoDestino);
                if (dinProceso == null)
                    throw new Exception("No existe dinamica proceso destino");
                M3PDinamicas dinKDestino = oM3Procesos.lM3PDinamicas.Find(x => x.Nombre == "KDestino");
                if (dinKDestino == null)
                {
                    Trace.we7Trace.GetInstance.escribir((ushort)Trace.we7Trace.EnuTrace.I, "crearProcesoKAsociado", "Sale sin crear proceso");
                    return msgXML;
                }

                string kDestino = dinKDestino.Valor;
                // Genera Proceso KAsociado
                M3Procesos oM3ProcKAsoc = new M3Procesos();
                oM3ProcKAsoc.TMIdProceso = dinProceso.Valor;
                oM3ProcKAsoc.TDoc = tDocKDestino;
                oM3ProcKAsoc.NDoc = nDocKDestino;
                oM3ProcKAsoc.EstadoAnt = "";
                oM3ProcKAsoc.EstadoDes = "ACTIVO";
                oM3ProcKAsoc.SubEstadoAnt = "";
                oM3ProcKAsoc.SubEstadoDes = "REGISTRO";
                oM3ProcKAsoc.Valor = oM3Procesos.Valor;
                oM3ProcKAsoc.ValorNeto = oM3Procesos.ValorNeto;
                oM3ProcKAsoc.Fecha = oM3Procesos.Fecha;
                oM3ProcKAsoc.M3PerXProceso = oM3Procesos.M3PerXProceso;
                
                // The work-flow object starts empty here, while crearProcesoDerivado reuses the
                // source's M3FTrabajo.
                oM3ProcKAsoc.M3FTrabajo = new M3.Models.Registro.M3FTrabajo();
                oM3ProcKAsoc.M3ENC = new List<M3.Models.Registro.M3PEncItems>();
                oM3ProcKAsoc.lM3PDinamicas = new List<M3.Models.Registro.M3PDinamicas>();
                // Agrego referencia a Proceso Origen
                oM3ProcKAsoc.lM3PDinamicas.Add(new M3PDinamicas() { Nombre = "IdM3FCOrigen", Valor = oM3Procesos.IdM3 });
                
                foreach (M3PEncItems iem in oM3Procesos.M3ENC)
                {
                    oM3ProcKAsoc.M3ENC.Add(iem);
                }
                foreach (M3PDinamicas din in oM3Procesos.lM3PDinamicas)
                {
                    // KAsociado and KDestino are filtered out so the new process ends up with a
                    // single KAsociado, built from the KDestino value just below.
                    if (din.Nombre != "KAsociado" && din.Nombre != "KDestino")
                        oM3ProcKAsoc.lM3PDinamicas.Add(din);
                }
                oM3ProcKAsoc.lM3PDinamicas.Add(new M3PDinamicas("KAsociado", dinKDestino.Valor));
                // IDM3 is read from the response only after ERROR is "0". On any other code, only
                // the DESCRIPCION is traced and the failing response is returned.
                msgXML = RegistroEventoM3(oM3ProcKAsoc, oCmdEjecutar, false);
                if (msgXML.SelectSingleNode("RESPUESTA/ERROR").InnerText == "0")
                    oM3Procesos.lM3PDinamicas.Add(new M3PDinamicas("IdM3Destino", msgXML.SelectSingleNode("RESPUESTA/IDM3").InnerText));
                else
                    Trace.we7Trace.GetInstance.escribir((ushort)Trace.we7Trace.EnuTrace.I, "crearProcesoFromDinProd", "No pude procesar: " + msgXML.SelectSingleNode("RESPUESTA/DESCRIPCION").InnerText);
            }
            catch (Exception ex)
            {
                // Any exception, including the throws for missing settings, becomes error 999
                // carrying the exception message.
                msgXML = this.oError.GetXmlError("999", ex.Message);
                Trace.we7Trace.GetInstance.escribir((ushort)Trace.we7Trace.EnuTrace.I, "crearProcesoFromDinProd", "Exception: " + ex.Message);
            }
            return msgXML;
        }

        /// <summary>
        /// Action CREATEPROCDINP: creates a process of the type held in the process dynamic named by
        /// the DinProcesoDestino setting, for the same person, with the items and dynamics of this
        /// one. A process without that dynamic is left as it is.
        /// </summary>
        private XmlDocument crearProcesoFromDinProceso(ref M3Procesos oM3Procesos, List<ServGenerales.Models.BPM.AdicAccionesProc> adicAccionesProc, SqlCommand oCmdEjecutar, GSQL loSQL)
        {
            // A process without the destination dynamic returns success and nothing is created.
            // Otherwise the new process gets all of the source's items.
            try
            {
                var adicDestino = adicAccionesProc.Find(x => x.Atributo == "DinProcesoDestino");
                if (adicDestino == null)
                    throw new Exception("AdicAccion DinProcesoDestino no configurada");
                // The setting's Valor names the process dynamic, and that dynamic's Valor is the
                // type id passed on to crearProcesoDerivado.
                M3PDinamicas dinProceso = oM3Procesos.lM3PDinamicas.Find(x => x.Nombre == adicDestino.Valor);
                if (dinProceso == null)
                    return this.oError.GetXmlError("0", "");
                return crearProcesoDerivado(oM3Procesos, dinProceso.Valor, oM3Procesos.M3ENC, oCmdEjecutar);
            }
            catch (Exception ex)
            {
                Trace.we7Trace.GetInstance.escribir((ushort)Trace.we7Trace.EnuTrace.I, "crearProcesoFromDinProceso", "Exception: " + ex.Message);
                return this.oError.GetXmlError("999", ex.Message);
            }
        }

        /// <summary>
        /// Action CREATEPROC: for every item that carries the product dynamic named by the
        /// DinProdDestino setting, creates a process of the type it holds with that item; items of
        /// the same type go in one process.
        /// </summary>
        private XmlDocument crearProcesoFromDinProd(ref M3Procesos oM3Procesos, List<ServGenerales.Models.BPM.AdicAccionesProc> adicAccionesProc, SqlCommand oCmdEjecutar, GSQL loSQL)
        {
            // With no item carrying the product dynamic, this initial success response is what the
            // method returns.
            XmlDocument msgXML = this.oError.GetXmlError("0", "");
            try
            {
                var adicDestino = adicAccionesProc.Find(x => x.Atributo == "DinProdDestino");
                if (adicDestino == null)
                    throw new Exception("AdicAccion DinProdDestino no configurada");
                // Groups items by the product dynamic's value so each distinct type becomes one
                // process. For example, items A and C holding P1 and item B holding P2 produce two
                // processes: one with A and C, one with B.
                var dicItems = new Dictionary<string, List<M3PEncItems>>();
                foreach (M3PEncItems oItem in oM3Procesos.M3ENC)
                {
                    // The setting may match either the dynamic's Nombre or its IdDinamica. Items
                    // without the dynamic, or with an empty value, are skipped.
                    M3PDinamByActividad dinProd = oItem.M3PDinamByActividad.Find(x => x.Nombre == adicDestino.Valor || x.IdDinamica == adicDestino.Valor);
                    if (dinProd == null || string.IsNullOrEmpty(dinProd.Valor))
                        continue;
                    if (!dicItems.ContainsKey(dinProd.Valor))
                        dicItems[dinProd.Valor] = new List<M3PEncItems>();
                    dicItems[dinProd.Valor].Add(oItem);
                }
                // The loop stops at the first registration that does not return ERROR 0, and that
                // response is returned. Processes created before the failure keep the IdM3Destino
                // entries already added to the source. Each success adds another IdM3Destino, so a
                // source split into two types ends with two of them.
                foreach (var par in dicItems)
                {
                    msgXML = crearProcesoDerivado(oM3Procesos, par.Key, par.Value, oCmdEjecutar);
                    if (msgXML.SelectSingleNode("RESPUESTA/ERROR").InnerText != "0")
                        break;
                }
            }
            catch (Exception ex)
            {
                msgXML = this.oError.GetXmlError("999", ex.Message);
                Trace.we7Trace.GetInstance.escribir((ushort)Trace.we7Trace.EnuTrace.I, "crearProcesoFromDinProd", "Exception: " + ex.Message);
            }
            return msgXML;
        }

        /// <summary>
        /// Registers a new process of type sIdProceso from the source, as crearProcesoKAsociado does
        /// (ACTIVO/REGISTRO, same person and values, source id in IdM3FCOrigen), and on success
        /// keeps the new IDM3 on the source as IdM3Destino.
        /// </summary>
        private XmlDocument crearProcesoDerivado(M3Procesos oM3Procesos, string sIdProceso, List<M3PEncItems> lItems, SqlCommand oCmdEjecutar)
        {
            // Unlike crearProcesoKAsociado, this keeps the source's own TDoc, NDoc and M3FTrabajo.
            // It copies every source dynamic, including KAsociado, KDestino and any earlier
            // IdM3Destino.
            M3Procesos oM3ProcNuevo = new M3Procesos();
            oM3ProcNuevo.TMIdProceso = sIdProceso;
            oM3ProcNuevo.TDoc = oM3Procesos.TDoc;
            oM3ProcNuevo.NDoc = oM3Procesos.NDoc;
            oM3ProcNuevo.EstadoAnt = "";
            oM3ProcNuevo.EstadoDes = "ACTIVO";
            oM3ProcNuevo.SubEstadoAnt = "";
            oM3ProcNuevo.SubEstadoDes = "REGISTRO";
            oM3ProcNuevo.Valor = oM3Procesos.Valor;
            oM3ProcNuevo.ValorNeto = oM3Procesos.ValorNeto;
            oM3ProcNuevo.Fecha = oM3Procesos.Fecha;
            oM3ProcNuevo.M3PerXProceso = oM3Procesos.M3PerXProceso;
            oM3ProcNuevo.M3FTrabajo = oM3Procesos.M3FTrabajo;
            // New list instances keep the IdM3FCOrigen added below off the source's list. They
            // also keep the IdM3Destino later added to the source off the new process's list.
            oM3ProcNuevo.M3ENC = new List<M3PEncItems>(lItems);
            oM3ProcNuevo.lM3PDinamicas = new List<M3PDinamicas>(oM3Procesos.lM3PDinamicas);
            oM3ProcNuevo.lM3PDinamicas.Add(new M3PDinamicas() { Nombre = "IdM3FCOrigen", Valor = oM3Procesos.IdM3 });

            // Registers the new process with the third argument false, the same call
            // crearProcesoKAsociado makes.
            XmlDocument msgXML = RegistroEventoM3(oM3ProcNuevo, oCmdEjecutar, false);
            // On success the source gains an IdM3Destino holding the new IDM3, visible to the
            // caller through the shared object. On failure only a trace is written.
            if (msgXML.SelectSingleNode("RESPUESTA/ERROR").InnerText == "0")
                oM3Procesos.lM3PDinamicas.Add(new M3PDinamicas("IdM3Destino", msgXML.SelectSingleNode("RESPUESTA/IDM3").InnerText));
            else
                Trace.we7Trace.GetInstance.escribir((ushort)Trace.we7Trace.EnuTrace.I, "crearProcesoDerivado", "No pude procesar: " + msgXML.SelectSingleNode("RESPUESTA/DESCRIPCION").InnerText);
            return msgXML;
        }

        /// <summary>
        /// Loads an origin process and tags some of its items with this process's IdM3. Four
        /// settings are required: DinIdM3Origen (the dynamic holding the origin id), DinIdEncMarcar
        /// (the dynamic holding the item ids), TMIdProcesoOrigen (the origin's type) and DinMarca
        /// (the tag's id and name). A missing origin-id dynamic ends in error 999. A missing
        /// item-list dynamic returns success with nothing marked.
        /// </summary>
        private XmlDocument marcarEncProcesoOrigen(M3Procesos oM3Procesos, List<ServGenerales.Models.BPM.AdicAccionesProc> adicAccionesProc, SqlCommand oCmdEjecutar, GSQL loSQL)
        {
            string sDinIdM3Origen, sDinIdEncMarcar;
            ServGenerales.Negocio.RNGral rnGral;
            
            XmlDocument msgXML = this.oError.GetXmlError("0", "");
            ServGenerales.Models.BPM.AdicAccionesProc adiccionByAtributo;

            try
            {
                adiccionByAtributo = adicAccionesProc.Find(x => x.Atributo == "DinIdM3Origen");
                if (adiccionByAtributo == null)
                    throw new Exception("AdicAccion DinIdM3Origen no configurada");
                sDinIdM3Origen = adiccionByAtributo.Valor;

                adiccionByAtributo = adicAccionesProc.Find(x => x.Atributo == "DinIdEncMarcar");
                if (adiccionByAtributo == null)
                    throw new Exception("AdicAccion DinIdEncFacturado no configurada");
                sDinIdEncMarcar = adiccionByAtributo.Valor;

                // Id Proceso Origen
                string tmIdProcOrigen;
                adiccionByAtributo = adicAccionesProc.Find(x => x.Atributo == "TMIdProcesoOrigen");
                if (adiccionByAtributo == null)
                    throw new Exception("AdicAccion TMIdProcesoOrigen no configurada");
                tmIdProcOrigen = adiccionByAtributo.Valor;

                string sDinMarca;
                adiccionByAtributo = adicAccionesProc.Find(x => x.Atributo == "DinMarca");
                if (adiccionByAtributo == null)
                    throw new Exception("AdicAccion DinMarca no configurada");
                sDinMarca = adiccionByAtributo.Valor;

                M3PDinamicas m3PDinIdM3 = oM3Procesos.lM3PDinamicas.Find(x => x.Nombre == sDinIdM3Origen);
                if (m3PDinIdM3 == null)
                    throw new Exception("No existe dinamica proceso origen");

                string idm3Origen = m3PDinIdM3.Valor;
                M3PDinamicas m3PDinIdMarcar = oM3Procesos.lM3PDinamicas.Find(x => x.Nombre == sDinIdEncMarcar);
                if (m3PDinIdMarcar == null)
                {
                    Trace.we7Trace.GetInstance.escribir((ushort)Trace.we7Trace.EnuTrace.I, "marcarEncProcesoOrigen", "Sale sin marcar enc");
                    return msgXML;
                }
                string idMarcarEncs = m3PDinIdMarcar.Valor;
                // Carga Proceso Origen
                M3Procesos oM3ProcOrigen = new M3Procesos();
                // Reads the origin process by id and type, then rebuilds it from XML with
                // cargarDesdeXML.
                oM3ProcOrigen = oM3ProcOrigen.cargarDesdeXML(GetProcesoM3ByIdM3(idm3Origen, tmIdProcOrigen, false));

                // The item list is pipe separated and compared as text with each item's
                // ID.ToString(). For example, 12|15 marks the items with IDs 12 and 15, but a
                // space in " 15" would not match.
                string[] arrIdMarcarEncs = idMarcarEncs.Split('|');
                string idm3actual = oM3Procesos.IdM3;
                foreach (M3PEncItems enc in oM3ProcOrigen.M3ENC)
                {
                    // Actualiza Enc con marca
                    if(arrIdMarcarEncs.Contains(enc.ID.ToString()))
                    {
                        // The tag's IdDinamica and Nombre both take the DinMarca setting, and its
                        // Valor is the current process's IdM3. Each marked item is saved on its
                        // own through M3_AddM3ProcesoEncItems.
                        enc.M3PDinamByActividad.Add(new M3PDinamByActividad() { IdDinamica = sDinMarca, Nombre = sDinMarca, Valor = idm3actual});
                        long lError = 0;
                        string sError = "";
                        XmlDocument msgXMLAEnc = M3_AddM3ProcesoEncItems(oM3ProcOrigen, enc, oCmdEjecutar, ref lError, ref sError, loSQL);
                        // Only sError is checked. A non-empty message throws, which ends the loop
                        // and returns error 999, so items later in the list are not marked.
                        if (sError != "")
                            throw new Exception(sError);
                    }
                }
            }
            catch (Exception ex)
            {
                msgXML = this.oError.GetXmlError("999", ex.Message);
                Trace.we7Trace.GetInstance.escribir((ushort)Trace.we7Trace.EnuTrace.I, "marcarEncProcesoOrigen", "Exception: " + ex.Message);
            }
            return msgXML;
        }

        /// <summary>
        /// Hands the whole action to RNMotorSurtido. It is built from the tenant and
        /// active-document fields and receives the process, command, SQL helper and daily id.
        /// </summary>
        private XmlDocument M3Surtido(M3Procesos oM3Procesos, SqlCommand oCmdEjecutar, GSQL loSQL,string sIDDiario)
        {
            M3.Negocio.MotorSurtido.RNMotorSurtido oMotorSurtido = new M3.Negocio.MotorSurtido.RNMotorSurtido(gsIdkatios, gsTdocActivo, gsNdocActivo);
            return oMotorSurtido.procesasAccionSurtido(oM3Procesos, oCmdEjecutar, loSQL, sIDDiario);
        }

        /// <summary>
        /// Builds one request with getJParamsForLogistica and quotes it with both carriers. It
        /// orders a guide from the cheaper one and stores the tracking number as a TRACKING
        /// dynamic. Non-numeric quotes give error 15001, and any exception gives 15000 with its
        /// message.
        /// </summary>
        private XmlDocument M3Logistica(M3Procesos oM3Procesos, SqlCommand oCmdEjecutar, GSQL loSQL)
        {
            Trace.we7Trace.GetInstance.escribir((ushort)Trace.we7Trace.EnuTrace.I, "M3Logistica", "ENTRO");
            XmlDocument resultado = new XmlDocument();
            Logistica.Negocio.RNLogistica logistica = new Logistica.Negocio.RNLogistica(gsIdkatios);
            try
            {
                JObject jParm = getJParamsForLogistica(oM3Procesos, oCmdEjecutar, loSQL);
                
                string valorFed = logistica.Cotizar("FEDEX", jParm)["VALOR"].ToString();
                string valorEst = logistica.Cotizar("ESTAFETA", jParm)["VALOR"].ToString();
                Trace.we7Trace.GetInstance.escribir((ushort)Trace.we7Trace.EnuTrace.I, "M3Logistica", "FEDEX = "+valorFed+", ESTAFETA = "+valorEst);
                double fEDEX;
                // Both quotes must parse as numbers before either is compared. For example, 152.5
                // and 180 pass, while N/A for either one leads to the 15001 branch.
                if (double.TryParse(valorFed, out fEDEX) && double.TryParse(valorEst, out fEDEX))
                {
                    double valorFEDEX = Double.Parse(valorFed);
                    double valorEstafeta = Double.Parse(valorEst);
                    JObject guia;
                    // The comparison is strict, so a tie such as 150 against 150 picks the second
                    // carrier.
                    if (valorFEDEX < valorEstafeta)
                    {
                        Trace.we7Trace.GetInstance.escribir((ushort)Trace.we7Trace.EnuTrace.I, "M3Logistica", "ENTRA FEDEX");
                        guia = logistica.ObtenerGuia("FEDEX", jParm);
                    }
                    else
                    {
                        Trace.we7Trace.GetInstance.escribir((ushort)Trace.we7Trace.EnuTrace.I, "M3Logistica", "ENTRA ESTAFETA");
                        guia = logistica.ObtenerGuia("ESTAFETA", jParm);
                    }
                    Trace.we7Trace.GetInstance.escribir((ushort)Trace.we7Trace.EnuTrace.I, "M3Logistica", "TRACKING: " + guia["TRACKING"].ToString());
                    // A guide whose TRACKING is the text ERROR adds no dynamic, yet the method
                    // still answers ERROR 0 with OK below.
                    if (guia["TRACKING"].ToString() != "ERROR")
                    {
                        M3PDinamicas din = new M3PDinamicas();
                        din.Nombre = "TRACKING";
                        din.Valor = guia["TRACKING"].ToString();
                        oM3Procesos.lM3PDinamicas.Add(din);
                    }
                    resultado.LoadXml("<RESPUESTA><ERROR>0</ERROR><DESCRIPCION>OK</DESCRIPCION></RESPUESTA>");
                    Trace.we7Trace.GetInstance.escribir((ushort)Trace.we7Trace.EnuTrace.I, "M3Logistica", "SALE OK");
                }
                else
                {
                    resultado.LoadXml("<RESPUESTA><ERROR>15001</ERROR><DESCRIPCION>ALGUNO DE LOS VALORES DE LOGISTICA NO ES NUMERICO</DESCRIPCION></RESPUESTA>");
                    Trace.we7Trace.GetInstance.escribir((ushort)Trace.we7Trace.EnuTrace.I, "M3Logistica", "ERROR: ALGUNO DE LOS VALORES DE LOGISTICA NO ES NUMERICO");
                }
            }
            catch (Exception ex)
            {
                resultado.LoadXml("<RESPUESTA><ERROR>15000</ERROR><DESCRIPCION>" + ex.Message + "</DESCRIPCION></RESPUESTA>");
                Trace.we7Trace.GetInstance.escribir((ushort)Trace.we7Trace.EnuTrace.I, "M3Logistica", "ERROR: " + ex.Message);
            }

            return resultado;
        }

        /// <summary>
        /// Reads the origin address for the tenant and the process's Ubic1 location from
        /// M3UbiAdicionales. The query uses FOR XML RAW, giving M3UbiAdicionales rows with Atributo
        /// and Valor attributes under a RESPUESTA root. From these it builds the JSON request text
        /// field by field: shipping date, weight, box dimensions, origin address and destination
        /// address.
        /// </summary>
        public JObject getJParamsForLogistica(M3Procesos oM3Procesos, SqlCommand oCmdEjecutar, GSQL loSQL)
        {
            long lError = 0;
            string sError = "";
            string jParam = "";
            Trace.we7Trace.GetInstance.escribir((ushort)Trace.we7Trace.EnuTrace.I, "getJParamsForLogistica", "ENTRO");
            oCmdEjecutar.Parameters.Clear();
            oCmdEjecutar.CommandType = System.Data.CommandType.Text;
            // Null tenant or location values are sent as DBNull rather than as null parameter
            // values.
            oCmdEjecutar.Parameters.AddWithValue("@IdLorrinix", (object)gsIdkatios ?? DBNull.Value);
            oCmdEjecutar.Parameters.AddWithValue("@IdUbicacion", (object)oM3Procesos.Ubic1 ?? DBNull.Value);
            string strSql;
            XmlDocument M3UbiAdicionales = new XmlDocument();
            // Only the five address attributes are requested. WITH(NOLOCK) reads the table without
            // waiting on other transactions' locks.
            strSql = "SELECT Atributo,Valor FROM M3UbiAdicionales WITH(NOLOCK) WHERE IdLorrinix = @IdLorrinix AND IdUbicacion = @IdUbicacion";
            strSql += " AND ATRIBUTO IN('DIRECCION','CodPais','Estado','Municipio','CodPostal') for xml raw('M3UbiAdicionales'), ROOT('RESPUESTA'), TYPE";
            M3UbiAdicionales.LoadXml(loSQL.sql_SeleccionValor(strSql, oCmdEjecutar, ref lError, ref sError));
            try
            {
                jParam = "{";
                // Formats tomorrow's local time and appends a fixed -06:00 offset, whatever the
                // server's own time zone is.
                jParam += "\"FECHA\": \""+ DateTime.Now.AddDays(1).ToString("yyyy-MM-ddTHH:mm:ss")+"-06:00\","; //2019-04-02T00:00:00-05:00
                // PESO and CAJPE must exist as dynamics. If either is missing, Find returns null
                // and the exception is caught and traced below.
                jParam += "\"PESO\": \"" + oM3Procesos.lM3PDinamicas.Find(x => x.Nombre == "PESO").Valor + "\",";
                // Only these two CAJPE values add LARGO, ANCHO and ALTO. Any other box value
                // leaves the dimensions out of the JSON.
                if (oM3Procesos.lM3PDinamicas.Find(x => x.Nombre == "CAJPE").Valor == "Caja grande rot")
                {
                    jParam += "\"LARGO\": \"70\",";
                    jParam += "\"ANCHO\": \"50\",";
                    jParam += "\"ALTO\": \"43\",";
                }
                if (oM3Procesos.lM3PDinamicas.Find(x => x.Nombre == "CAJPE").Valor == "Caja med rot")
                {
                    jParam += "\"LARGO\": \"67\",";
                    jParam += "\"ANCHO\": \"47\",";
                    jParam += "\"ALTO\": \"32\",";
                }
                // Each address field expects one row with that Atributo. A missing row makes
                // SelectSingleNode return null, and the resulting exception is caught below.
                jParam += "\"LINEA1ORI\": \"" + M3UbiAdicionales.SelectSingleNode("RESPUESTA/M3UbiAdicionales[@Atributo='DIRECCION']").Attributes["Valor"].Value + "\",";
                jParam += "\"LINEA2ORI\": \"\",";
                jParam += "\"CIUDADORI\": \"" + M3UbiAdicionales.SelectSingleNode("RESPUESTA/M3UbiAdicionales[@Atributo='Municipio']").Attributes["Valor"].Value + "\",";
                jParam += "\"CODESTADOORI\": \"" + M3UbiAdicionales.SelectSingleNode("RESPUESTA/M3UbiAdicionales[@Atributo='Estado']").Attributes["Valor"].Value + "\",";
                jParam += "\"COSPOSTALORI\": \"" + M3UbiAdicionales.SelectSingleNode("RESPUESTA/M3UbiAdicionales[@Atributo='CodPostal']").Attributes["Valor"].Value + "\",";
                jParam += "\"PAISORI\": \"" + M3UbiAdicionales.SelectSingleNode("RESPUESTA/M3UbiAdicionales[@Atributo='CodPais']").Attributes["Valor"].Value + "\",";
                // The destination fields are constant text written straight into the request.
                jParam += "\"LINEA1DES\": \"Calle Ejemplo 100\",";
                jParam += "\"LINEA2DES\": \"Colonia Ejemplo\",";
                jParam += "\"CIUDADDES\": \"CIUDAD EJEMPLO\",";
                jParam += "\"CODESTADODES\": \"NL\",";
                jParam += "\"COSPOSTALDES\": \"00000\",";
                jParam += "\"PAISDES\": \"MX\"}";
                Trace.we7Trace.GetInstance.escribir((ushort)Trace.we7Trace.EnuTrace.I, "getJParamsForLogistica", "DEVUELVE: "+jParam);
            }
            catch(Exception ex)
            {
                Trace.we7Trace.GetInstance.escribir((ushort)Trace.we7Trace.EnuTrace.I, "getJParamsForLogistica", "ERROR:" + ex.Message);
            }
            // The catch above only writes a trace, and the parse here runs whichever path was
            // taken.
            return JObject.Parse(jParam);
        }

        /// <summary>
        /// Routes an action code by prefix: I- to interface handling, V- to validation, SXC- to
        /// balance per account, and FE- to procesarAccionesFE. A code with none of these prefixes
        /// returns the initial success response.
        /// </summary>
        public XmlDocument procesarOtrasAccionesM3(M3Procesos oM3Procesos, List<ServGenerales.Models.BPM.AdicAccionesProc> oAdicionales, string accion, SqlCommand oCmdEjecutar, GSQL loSQL)
        {
            XmlDocument resultado = this.oError.GetXmlError("0", "");
            try
            {
                if (accion.StartsWith("I-"))
                {
                    resultado = procesarAccionesInterfaz(oM3Procesos, accion, loSQL, oCmdEjecutar);
                    // The interface result is passed to auM3AccionPendiente, and its return value
                    // replaces that result.
                    resultado = auM3AccionPendiente(oM3Procesos, accion, resultado, loSQL, oCmdEjecutar);
                }
                else if(accion.StartsWith("V-"))
                {
                    resultado = procesarAccionesValidacion(oM3Procesos, oAdicionales, accion, oCmdEjecutar, loSQL);
                }
                else if (accion.StartsWith("SXC-"))
                {
                    resultado = procesarAccionesSaldoXCuenta(oM3Procesos, oAdicionales, accion, oCmdEjecutar, loSQL);
                }
                else if (accion.StartsWith("FE-"))
                {
                    resultado = procesarAccionesFE(oM3Procesos, oAdicionales, accion, oCmdEjecutar, loSQL);
                }
            }
            catch (Exception ex)
            {
                Trace.we7Trace.GetInstance.escribir((ushort)Trace.we7Trace.EnuTrace.Fatal, "RNM3.procesarOtrasAccionesM3", "Excepcion: " + ex.Message);
                resultado = this.oError.GetXmlError("999", accion + ": " + ex.Message);
            }
            return resultado;
        }

        /// <summary>
        /// Splits the code on hyphens. For example, I-SHY-ORDER gives I, SHY and ORDER, and ORDER
        /// is passed to the webhooks handler with the process id and type. An unknown second part
        /// returns success after a Fatal trace. I-SHY with no third part throws an index exception,
        /// which comes back as error 999.
        /// </summary>
        public XmlDocument procesarAccionesInterfaz(M3Procesos oM3Procesos, string accion, GSQL loSQL = null, SqlCommand oCmdEjecutar = null)
        {
            var splitAcc = accion.Split('-');
            try
            {
                switch (splitAcc[1])
                {
                    case "SHY":
                        IntegracionLantelio.Negocio.RNWebHooks RNWebHooks = new IntegracionLantelio.Negocio.RNWebHooks(this.gsIdkatios);
                        return RNWebHooks.procesarAccionLantelio(oM3Procesos.IdM3, oM3Procesos.TMIdProceso, splitAcc[2], loSQL, oCmdEjecutar);
                    default:
                        Trace.we7Trace.GetInstance.escribir((ushort)Trace.we7Trace.EnuTrace.Fatal, "RNM3.procesarAccionesInterfaz", "No se encontro accion: " + accion);
                        return this.oError.GetXmlError("0", "");
                }
            }
            catch (Exception ex)
            {
                Trace.we7Trace.GetInstance.escribir((ushort)Trace.we7Trace.EnuTrace.Fatal, "RNM3.procesarAccionesInterfaz", "Excepcion: " + ex.Message);
                return this.oError.GetXmlError("999", accion + ": " + ex.Message);
            }
        }

        /// <summary>
        /// For each payment form whose IdTipoPago appears in the comma-separated IdPago setting, it
        /// derives a document, an account name and an amount. It then inserts a balance-per-account
        /// record with the process's TDoc and NDoc. A missing IdPago setting throws and returns
        /// error 999.
        /// </summary>
        public XmlDocument procesarAccionesSaldoXCuenta(M3Procesos oM3Procesos, List<ServGenerales.Models.BPM.AdicAccionesProc> oAdicionales, string accion, SqlCommand oCmdEjecutar, GSQL loSQL)
        {
            XmlDocument resultado = this.oError.GetXmlError("0", "");
            string documentoSXC, cuentaSXC;
            double valorSXC;
            bool bValid = true;
            try
            {
                string[] idsPagos = oAdicionales.Find(x => x.Atributo == "IdPago").Valor.Split(',');
                foreach (M3PEncFP itemFp in oM3Procesos.lM3PEncFP)
                {
                    if (idsPagos.Contains(itemFp.IdTipoPago.ToString()))
                    {
                        documentoSXC = getDocumentoAccionSXC(itemFp, oAdicionales);
                        cuentaSXC = getNombreCuentaAccionSXC(itemFp, oAdicionales);
                        valorSXC = getValorAccionSXC(itemFp, oAdicionales);
                        bValid = true;
                        // MinValue is optional. With MinValue 100, an amount of 80 is skipped and
                        // an amount of 100 is kept.
                        if (oAdicionales.Find(x => x.Atributo == "MinValue") != null && Double.Parse(oAdicionales.Find(x => x.Atributo == "MinValue").Valor) > valorSXC)
                        {
                            bValid = false;
                        }
                        // A form with an empty document or account name is skipped instead of
                        // inserted.
                        if ((documentoSXC != "") & (cuentaSXC != "") & bValid)
                        {
                            resultado = m3_insert_saldo_x_cuenta(documentoSXC, valorSXC, cuentaSXC, oCmdEjecutar, loSQL, oM3Procesos.TDoc, oM3Procesos.NDoc);
                            // The first failed insert stops the loop and is returned. Otherwise
                            // each skipped form resets the result to success, so the final
                            // response reflects the last form examined.
                            if (resultado.SelectSingleNode("RESPUESTA/ERROR").InnerText != "0")
                            {
                                break;
                            }
                        }
                        else
                        {
                            resultado = this.oError.GetXmlError("0", "");
                        }
                    }
                    else
                    {
                        resultado = this.oError.GetXmlError("0", "");
                    }
                }
            }
            catch (Exception ex)
            {
                Trace.we7Trace.GetInstance.escribir((ushort)Trace.we7Trace.EnuTrace.Fatal, "RNM3.procesarAccionesValidacion", "Excepcion: " + ex.Message);
                resultado = this.oError.GetXmlError("999", accion + ": " + ex.Message);
            }
            return resultado;
        }
        /// <summary>
        /// Builds PrefixDoc plus Documento, each resolved through getValorFromAdicAccion. The
        /// prefix is added only when the document is non-empty. For example, FP- and 123 give
        /// FP-123, while an empty document gives an empty string even with a prefix.
        /// </summary>
        public string getDocumentoAccionSXC(M3PEncFP oM3PEncFP, List<ServGenerales.Models.BPM.AdicAccionesProc> oAdicionales)
        {
            string documento, prefijo;
            ServGenerales.Models.BPM.AdicAccionesProc accion;
            accion = oAdicionales.Find(x => x.Atributo == "PrefixDoc");
            prefijo = accion != null ? getValorFromAdicAccion(oM3PEncFP, accion) : "";
            accion = oAdicionales.Find(x => x.Atributo == "Documento");
            documento = accion != null ? getValorFromAdicAccion(oM3PEncFP, accion) : "";
            if (documento != "")
                documento = prefijo + documento;
            return documento;
        }
        /// <summary>
        /// A value starting with Din. is read from the payment form's dynamic whose IdDinamica is
        /// the text after the first dot; an absent dynamic gives an empty string. For example,
        /// Din.REF reads dynamic REF, and Din.A.B looks up only A. Any other value is returned as
        /// written.
        /// </summary>
        public string getValorFromAdicAccion(M3PEncFP oM3PEncFP, ServGenerales.Models.BPM.AdicAccionesProc oAdicAccionesProc)
        {
            string[] splitedValor;
            if (oAdicAccionesProc.Valor.StartsWith("Din."))
            {
                splitedValor = oAdicAccionesProc.Valor.Split('.');
                M3PDinamByActividad dinamica = oM3PEncFP.M3PDinamByActividad.Find(x => x.IdDinamica == splitedValor[1]);
                return dinamica != null ? dinamica.Valor : "";
            }else
            {
                return oAdicAccionesProc.Valor;
            }
        }
        /// <summary>
        /// An absent NomCuenta setting gives an empty name, which makes the caller skip the form.
        /// </summary>
        public string getNombreCuentaAccionSXC(M3PEncFP oM3PEncFP, List<ServGenerales.Models.BPM.AdicAccionesProc> oAdicionales)
        {
                ServGenerales.Models.BPM.AdicAccionesProc accion = oAdicionales.Find(x => x.Atributo == "NomCuenta");
                return accion != null ? getValorFromAdicAccion(oM3PEncFP,accion) : "";
        }
        /// <summary>
        /// An absent or empty ValCuenta gives 0, which is then checked against MinValue.
        /// Non-numeric text makes Double.Parse throw, and the caller turns that into error 999.
        /// </summary>
        public double getValorAccionSXC(M3PEncFP oM3PEncFP, List<ServGenerales.Models.BPM.AdicAccionesProc> oAdicionales)
        {
                ServGenerales.Models.BPM.AdicAccionesProc accion = oAdicionales.Find(x => x.Atributo == "ValCuenta");
                string sValor = accion != null ? getValorFromAdicAccion(oM3PEncFP, accion) : "";
                return sValor == "" ? 0 : Double.Parse(sValor);
        }

        /// <summary>
        /// Routes on the second hyphen-separated part to one of five validators. An unknown part,
        /// including the empty one from V- alone, returns success after a Fatal trace. An exception
        /// thrown inside a validator returns error 999 prefixed with the action code.
        /// </summary>
        public XmlDocument procesarAccionesValidacion(M3Procesos oM3Procesos, List<ServGenerales.Models.BPM.AdicAccionesProc> oAdicionales, string accion, SqlCommand oCmdEjecutar, GSQL loSQL)
        {
            var splitAcc = accion.Split('-');
            try
            {
                switch (splitAcc[1])
                {
                    case "PCTJ":
                        return procesarAccionPorcentaje(oM3Procesos, oAdicionales, accion, oCmdEjecutar, loSQL);
                    case "INVECC":
                        return procesarValidacionInventarioEcc(oM3Procesos, accion, oCmdEjecutar, loSQL);
                    case "CIERRECTN":
                        return procesarValidacionCierreTorvalio(oM3Procesos, accion, oCmdEjecutar, loSQL);
                    case "PROCHIJOS":
                        return procesarValidacionHijosProcesados(oM3Procesos, oAdicionales, accion, oCmdEjecutar,loSQL);
                    case "LIMITEVENTA":
                        return procesarValidacionLimiteVenta(oM3Procesos, oAdicionales, accion, oCmdEjecutar, loSQL);
                    default:
                        Trace.we7Trace.GetInstance.escribir((ushort)Trace.we7Trace.EnuTrace.Fatal, "RNM3.procesarAccionesValidacion", "No se encontro accion: " + accion);
                        return this.oError.GetXmlError("0", "");
                }
            }
            catch (Exception ex)
            {
                Trace.we7Trace.GetInstance.escribir((ushort)Trace.we7Trace.EnuTrace.Fatal, "RNM3.procesarAccionesValidacion", "Excepcion: " + ex.Message);
                return this.oError.GetXmlError("999", accion + ": " + ex.Message);
            }
        }
    }
}
