/*
 * Turns the header items of a sale process into M3_ProcEncItems, each with its detail rows, and
 * appends them to the shared golM3PEncItems list, numbering them through the caller's
 * iIdEncabezado counter. When the SPLIT_TIPO and SPLIT_IDPROCESO actions are given, items whose
 * TIPO_PRD equals SPLIT_TIPO are moved into a separate split process instead. Their share of each
 * payment method is carved out of the origin's payments, the split is migrated through
 * importarDataXML, and only then is the origin reduced in the database. Vender is the entry point
 * and first deletes the process's cart documents in CouchDB. Results travel as RESPUESTA XML,
 * where ERROR 0 means success.
 */
using M3.Models.Procesamiento;
using M3.Models.Registro;
using Newtonsoft.Json;
using ServGenerales.Models;
using ServGenerales.Models.BPM;
using ServGenerales.Negocio;
using System;
using System.Collections.Generic;
using System.Data.SqlClient;
using System.Linq;
using System.Net.Http;
using System.Web.Http;
using System.Xml;
using Trace;
using WE8Persistencia;

namespace M3.Negocio.Ventas
{
    public class M3VentasRN
    {
        /// <summary>
        /// Copied into the IdDiario of every header built by recorrerEncItems.
        /// </summary>
        private readonly string gsIdDiario;
        /// <summary>
        /// Passed to cargarInfoADetalle for every detail row that is built.
        /// </summary>
        private readonly List<M3TrxSaldos> olM3TrxSaldos;
        private readonly RNM3 oRNM3;
        private readonly string gsIdkatios;
        /// <summary>
        /// Resolved once in the constructor and used by deleteDocumentCouchDB to reach the cart
        /// documents.
        /// </summary>
        private readonly string gsSTRCouchDB;
        private conectBD goConectBD;
        /// <summary>
        /// Shared output list. recorrerEncItems appends headers to it, and
        /// actualizarFormaPagoProcesoSplit looks up its PAGO headers, so each origin payment's PAGO
        /// header is expected to be present before split items are handled.
        /// </summary>
        public List<M3_ProcEncItems> golM3PEncItems { get; set; }
        /// <summary>
        /// sIdLorrinix sets both the database connection and the CouchDB connection string. Both
        /// are resolved once, here.
        /// </summary>
        public M3VentasRN(string sIDDiario, List<M3TrxSaldos> iolM3TrxSaldos, RNM3 ioRnM3, string sIdLorrinix, List<M3_ProcEncItems> iolM3PEncItems)
        {
            this.golM3PEncItems = iolM3PEncItems;
            gsIdkatios = sIdLorrinix;
            goConectBD = new conectBD(sIdLorrinix);
            gsIdDiario = sIDDiario;
            olM3TrxSaldos = iolM3TrxSaldos;
            oRNM3 = ioRnM3;
            this.gsSTRCouchDB = goConectBD.getSTRCouchDB();
        }
        /// <summary>
        ///  Armando la lista de items para procesar la venta.
        /// </summary>
        /// <param name="oM3Procesos"></param>
        /// <returns></returns>
        public XmlDocument Vender(ref M3Procesos oM3Procesos, ref double iIdEncabezado, List<AdicAccionesProc> adicAccionesProccess, SqlCommand oCmdEjecutar, GSQL loSQL)
        {
            XmlDocument xmlDoc = new XmlDocument();
            try
            {
                we7Trace.GetInstance.escribir(1, "Vender", "Entro");

                // Cart documents are removed before any processing. deleteDocumentCouchDB swallows
                // its own exceptions, so this step never stops the sale.
                deleteDocumentCouchDB(oM3Procesos);

                we7Trace.GetInstance.escribir(1, "Vender", "Salio deleteDocumentCouchDB");
                // With a null process or no header list, xmlDoc stays an empty document with no
                // RESPUESTA node.
                if (oM3Procesos != null && oM3Procesos.M3ENC != null)
                {
                    we7Trace.GetInstance.escribir(1, "Vender", "Entro recorrerEncItems");
                    xmlDoc = recorrerEncItems(oM3Procesos.M3ENC, ref oM3Procesos, ref iIdEncabezado, adicAccionesProccess, oCmdEjecutar, loSQL);
                    we7Trace.GetInstance.escribir(1, "Vender", "Salio recorrerEncItems");
                }
            }
            catch
            {
                xmlDoc.LoadXml("<RESPUESTA><ERROR>9999</ERROR><DESCRIPCION>ERROR NO CONTROLADO EN VENDER</DESCRIPCION></RESPUESTA>");
            }
            return xmlDoc;
        }

        /// <summary>
        /// Deletes two cart documents under the same id and document type and number: one keyed by
        /// the process's Ubic1 and IDHub, the other by the M3FTrabajo location and hub. Any
        /// exception is swallowed, including one thrown after the first delete, in which case the
        /// second delete is skipped without notice.
        /// </summary>
        public void deleteDocumentCouchDB(M3Procesos oM3Procesos)
        {
            try
            {
                string sIDDocument = "";
                var oM3Couch = new RNM3Couch(gsSTRCouchDB);
                sIDDocument = oM3Couch.GetKeyCarritoCompras(gsIdkatios, oM3Procesos.TDoc, oM3Procesos.NDoc, oM3Procesos.Ubic1.ToString(), oM3Procesos.IDHub.ToString());
                we7Trace.GetInstance.escribir(1, "deleteDocumentCouchDB", sIDDocument);
                oM3Couch.DeleteCarrito(sIDDocument);
                sIDDocument = oM3Couch.GetKeyCarritoCompras(gsIdkatios, oM3Procesos.TDoc, oM3Procesos.NDoc, oM3Procesos.M3FTrabajo.IdUbic.ToString(), oM3Procesos.M3FTrabajo.IdHub.ToString());
                oM3Couch.DeleteCarrito(sIDDocument);
            }
            catch {; }
        }

        /// <summary>
        /// Metodo para crear la estructura de valores que guarda el proceso de venta
        /// </summary>
        /// <param name="doc"></param>
        /// <param name="oM3Proceso"></param>
        public void crearXmlValoresProcesamientoVentaM3(ref XmlDocument doc, M3Procesos oM3Proceso)
        {
            // Creando version y declaracion del documento 
            XmlDeclaration xmldecl;
            // doc is expected to be empty. Its DocumentElement is then null, so InsertBefore
            // places the declaration at the end and XMLVALORES becomes the root. A doc that
            // already has a root would receive a second root element, which XmlDocument rejects.
            xmldecl = doc.CreateXmlDeclaration("1.0", "UTF-8", null);

            // Creando documento raiz
            XmlElement docRoot = doc.DocumentElement;
            doc.InsertBefore(xmldecl, docRoot);
            XmlElement root = doc.CreateElement(string.Empty, "XMLVALORES", string.Empty);
            doc.AppendChild(root);

            // creando documento por nodos..      
            XmlElement encabezadoM3;
            encabezadoM3 = doc.CreateElement(string.Empty, "EncabezadoM3", string.Empty);
            root.AppendChild(encabezadoM3);

            // createNodo finds the parent by this path, so EncabezadoM3 has to be appended before
            // these calls.
            createNodo(ref doc, "XMLVALORES/EncabezadoM3", "IdDiario", oM3Proceso.IDDiario);
            createNodo(ref doc, "XMLVALORES/EncabezadoM3", "IdM3", oM3Proceso.IdM3);
            createNodo(ref doc, "XMLVALORES/EncabezadoM3", "TDoc", oM3Proceso.TDoc);
            createNodo(ref doc, "XMLVALORES/EncabezadoM3", "NDOC", oM3Proceso.NDoc);
            createNodo(ref doc, "XMLVALORES/EncabezadoM3", "Valor", oM3Proceso.Valor.ToString());
            createNodo(ref doc, "XMLVALORES/EncabezadoM3", "ValorNeto", oM3Proceso.ValorNeto.ToString());
            XmlElement detalle;
            detalle = doc.CreateElement(string.Empty, "Detalle", string.Empty);
            root.AppendChild(detalle);
        }
        /// <summary>
        /// Metodo para crear una Estructura de distintos Tipos de Nodo
        ///  Existen (Padres - Hijos)
        /// </summary>
        /// <param name="xmlDocumento"></param>
        /// <param name="path"></param>
        /// <param name="nombre"></param>
        /// <param name="valor"></param>
        /// <returns></returns>
        public XmlNode createNodo(ref XmlDocument xmlDocumento, string path, string nombre, string valor)
        {
            XmlNode raiz = xmlDocumento.DocumentElement;
            XmlElement elemento = xmlDocumento.CreateElement(nombre);
            // An empty value leaves the element with no text, which gives a self-closing element.
            if (valor != "")
                elemento.InnerText = valor;
            // Only the first node matching the path receives the child. A path with no match gives
            // null here, and the call throws.
            xmlDocumento.SelectSingleNode(path).AppendChild(elemento);
            // Returns the parent node, not the element just created.
            return xmlDocumento.SelectSingleNode(path);
        }
        private XmlDocument recorrerEncItems(List<M3PEncItems> olEncItems, ref M3Procesos oM3Procesos, ref double iIdEncabezado,
            List<AdicAccionesProc> adicAccionesProccess, SqlCommand oCmdEjecutar, GSQL loSQL)
        {
            XmlDocument xmlDocResult = new XmlDocument();
            try
            {
                RNM3Maestro oRNM3Mto = new RNM3Maestro(gsIdkatios);

                M3_ProcEncItems oM3ProcEncItems;
                // Attribute names are compared in upper case. A null action list leaves both
                // lookups null, which turns splitting off.
                AdicAccionesProc adicAccSplitTipo = adicAccionesProccess?.Find(x => x.Atributo.ToUpper() == "SPLIT_TIPO");
                AdicAccionesProc adicAccSplitIdProceso = adicAccionesProccess?.Find(x => x.Atributo.ToUpper() == "SPLIT_IDPROCESO");
                M3Procesos oM3ProcesosSplit = new M3Procesos();
                // An empty TMIdProceso sends every item down the normal path in the loop below.
                oM3ProcesosSplit.TMIdProceso = adicAccSplitIdProceso != null ? adicAccSplitIdProceso.Valor : "";
                // When the instance setting equals "1", getListaDetalleProcesamiento skips every
                // ADC_ detail row.
                string vIgnorarProcAdicionales = oRNM3Mto.getValorFromKatiosM3("IGNORARPROCADICIONALES");
                bool blIgnorarProcAdicionales = false;
                if (vIgnorarProcAdicionales.Equals("1"))
                    blIgnorarProcAdicionales = true;

                /* lleno encabezados */
                foreach (M3PEncItems oM3EncItem in olEncItems)
                {
                    M3PDetalleItems oM3DE = oM3EncItem.DetalleItems.Find(x => x.NombreConcepto == "TIPO_PRD");
                    // Example: with SPLIT_TIPO "X" and a non-empty SPLIT_IDPROCESO, an item whose
                    // TIPO_PRD is "X" goes to the split. An item with TIPO_PRD "Y", an item
                    // without TIPO_PRD, or any item when SPLIT_IDPROCESO is missing gets a normal
                    // header.
                    if (!(adicAccSplitTipo != null && oM3DE != null && adicAccSplitTipo.Valor == oM3DE.Valor) || oM3ProcesosSplit.TMIdProceso == "")
                    {
                        oM3ProcEncItems = new M3_ProcEncItems();
                        // The counter advances only for headers actually added, so split items use
                        // no number. The caller sees the final value through the ref.
                        oM3ProcEncItems.IdEncabezado = iIdEncabezado;
                        oM3ProcEncItems.IdDiario = gsIdDiario;
                        oM3ProcEncItems.Referencia = oM3EncItem.Nombre;
                        oM3ProcEncItems.IdEntidad = oM3EncItem.IdProducto;
                        oM3ProcEncItems.IdM3 = oM3Procesos.IdM3;
                        oM3ProcEncItems.IdProceso = oM3Procesos.TMIdProceso;
                        oM3ProcEncItems.Detalles = getListaDetalleProcesamiento(oM3EncItem, oM3Procesos, blIgnorarProcAdicionales);
                        // A null detail list means getListaDetalleProcesamiento caught an
                        // exception. Processing stops with 1001, and headers added earlier stay in
                        // golM3PEncItems.
                        if (oM3ProcEncItems.Detalles == null)
                        {
                            xmlDocResult.LoadXml("<RESPUESTA><ERROR>1001</ERROR><DESCRIPCION>ERROR AL CARGAR LA INFORMACION DE LOS DETALLES, VERTIFICAR.</DESCRIPCION></RESPUESTA>");
                            return xmlDocResult;
                        }
                        else
                        {
                            golM3PEncItems.Add(oM3ProcEncItems);
                            iIdEncabezado = iIdEncabezado + 1;
                        }
                    }
                    else
                    {
                        oM3ProcesosSplit.M3ENC.Add(oM3EncItem);
                        // Each split item moves its PRECIOTOTAL share out of the origin's payment
                        // methods and into the split's.
                        actualizarFormaPagoProcesoSplit(ref oM3ProcesosSplit, ref oM3Procesos, oM3EncItem);
                    }
                }
                // Success is set before the split step, which then replaces it with its own
                // result.
                xmlDocResult.LoadXml("<RESPUESTA><ERROR>0</ERROR><DESCRIPCION>OK</DESCRIPCION></RESPUESTA>");
                if (oM3ProcesosSplit.M3ENC.Count > 0)
                {
                    // The origin is reduced only after migration reports ERROR 0. If migration
                    // fails, its error document is returned and the origin record is not
                    // rewritten.
                    xmlDocResult = migrarProcesoSplit(ref oM3ProcesosSplit, ref oM3Procesos);
                    if (xmlDocResult.SelectSingleNode("/RESPUESTA/ERROR") != null && xmlDocResult.SelectSingleNode("/RESPUESTA/ERROR").InnerText == "0")
                    {
                        xmlDocResult = actProcOrigenSplit(ref oM3Procesos, oM3ProcesosSplit, oCmdEjecutar, loSQL);
                    }
                    // VALOR_SPLIT is added whether or not migration and the origin update
                    // succeeded.
                    M3PDinamicas oM3Din = new M3PDinamicas();
                    oM3Din.Nombre = "VALOR_SPLIT";
                    oM3Din.Valor = oM3ProcesosSplit.ValorNeto.ToString();
                    oM3Procesos.lM3PDinamicas.Add(oM3Din);
                }
            }
            catch (Exception ex)
            {
                we7Trace.GetInstance.escribir(0, "recorrerEncItems", "Catch Error: " + ex.Message);
                xmlDocResult.LoadXml("<RESPUESTA><ERROR>9999</ERROR><DESCRIPCION>ERROR NO CONTROLADO EN recorrerEncItems</DESCRIPCION></RESPUESTA>");
            }
            return xmlDocResult;
        }
        private XmlDocument actProcOrigenSplit(ref M3Procesos oM3Procesos, M3Procesos oM3ProcesosSplit, SqlCommand oCmdEjecutar, GSQL loSQL)
        {
            XmlDocument xmlDocResult = new XmlDocument();
            long vrError = 0;
            string vsMsgError = "";
            try
            {
                // Example: an origin Valor of 100 and a split Valor of 30 leave 70, and
                // M3_AddM3Proceso writes the reduced process.
                oM3Procesos.Valor = oM3Procesos.Valor - oM3ProcesosSplit.Valor;
                oM3Procesos.ValorNeto = oM3Procesos.ValorNeto - oM3ProcesosSplit.ValorNeto;
                xmlDocResult = oRNM3.M3_AddM3Proceso(ref oM3Procesos, oCmdEjecutar, ref vrError, ref vsMsgError, loSQL); /* Actualizar el Maestro del Proceso de Origen */

                if (xmlDocResult.SelectSingleNode("/RESPUESTA/ERROR") != null && xmlDocResult.SelectSingleNode("/RESPUESTA/ERROR").InnerText == "0" && vrError == 0)
                {
                    // The payment values being written were already reduced in
                    // actualizarFormaPagoProcesoSplit.
                    foreach (M3PEncFP oM3EncFP in oM3Procesos.lM3PEncFP) /*recorriendo las formas de pago del maestro y actualizando los valores*/
                    {
                        xmlDocResult = oRNM3.M3_AUFormasDePago(oM3EncFP, oM3Procesos, oCmdEjecutar, ref vrError, ref vsMsgError, loSQL);
                        // The first failing write ends the method and returns its result. Writes
                        // made earlier through oCmdEjecutar are not undone here.
                        if (vrError != 0 || xmlDocResult.SelectSingleNode("/RESPUESTA/ERROR").InnerText != "0")
                        {
                            return xmlDocResult;
                        }
                    }
                    // Removes each split item from the origin process through the same command.
                    foreach (M3PEncItems oM3EncItem in oM3ProcesosSplit.M3ENC) /* quitarle los items del split. */
                    {
                        xmlDocResult = oRNM3.delM3PEncItems(oM3Procesos, oM3EncItem, oCmdEjecutar, ref vrError, ref vsMsgError, loSQL);
                        if (vrError != 0 || xmlDocResult.SelectSingleNode("/RESPUESTA/ERROR").InnerText != "0")
                        {
                            return xmlDocResult;
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                we7Trace.GetInstance.escribir(0, "actProcOrigenSplit", "Catch Error: " + ex.Message);
                xmlDocResult.LoadXml("<RESPUESTA><ERROR>9999</ERROR><DESCRIPCION>ERROR NO CONTROLADO EN actProcOrigenSplit</DESCRIPCION></RESPUESTA>");
            }
            return xmlDocResult;
        }
        private XmlDocument migrarProcesoSplit(ref M3Procesos oM3ProcesosSplit, ref M3Procesos oM3Procesos)
        {
            RNGral ofRNGral = new RNGral(gsIdkatios);
            XmlDocument xmlDocResult = new XmlDocument();
            try
            {
                XmlDocument valoresNotificacionXml = new XmlDocument();
                // This assigns the same list object, so PROCESO_ORIG and CAJERO, added below, also
                // appear in oM3Procesos.lM3PDinamicas.
                oM3ProcesosSplit.lM3PDinamicas = oM3Procesos.lM3PDinamicas;
                oM3ProcesosSplit.Fecha = oM3Procesos.Fecha;
                oM3ProcesosSplit.Ubic1 = oM3Procesos.Ubic1;
                // The hub comes from M3FTrabajo, not from the origin's IDHub.
                oM3ProcesosSplit.IDHub = oM3Procesos.M3FTrabajo.IdHub;
                oM3ProcesosSplit.M3FTrabajo = oM3Procesos.M3FTrabajo;
                oM3ProcesosSplit.M3PerXProceso = oM3Procesos.M3PerXProceso;
                oM3ProcesosSplit.TDoc = oM3Procesos.TDoc;
                oM3ProcesosSplit.NDoc = oM3Procesos.NDoc;
                oM3ProcesosSplit.EstadoAnt = "";
                oM3ProcesosSplit.EstadoDes = "Terminado";
                oM3ProcesosSplit.SubEstadoAnt = "";
                oM3ProcesosSplit.SubEstadoDes = "Finalizado";
                // Valor sums the SUBTOTAL of each split item and ValorNeto sums its PRECIOTOTAL. A
                // missing row or non-numeric text throws, and the catch turns that into 9999.
                oM3ProcesosSplit.Valor = oM3ProcesosSplit.M3ENC.Sum(x => double.Parse(x.DetalleItems.Find(y => y.NombreConcepto == "SUBTOTAL").Valor));
                oM3ProcesosSplit.ValorNeto = oM3ProcesosSplit.M3ENC.Sum(x => double.Parse(x.DetalleItems.Find(y => y.NombreConcepto == "PRECIOTOTAL").Valor));
                M3PDinamicas oM3Pdin = new M3PDinamicas();
                oM3Pdin.Nombre = "PROCESO_ORIG";
                oM3Pdin.Valor = oM3Procesos.IdM3;
                oM3ProcesosSplit.lM3PDinamicas.Add(oM3Pdin);
                oM3Pdin = new M3PDinamicas();
                oM3Pdin.Nombre = "CAJERO";
                oM3Pdin.Valor = oM3Procesos.TDoc + "-" + oM3Procesos.NDoc;
                oM3ProcesosSplit.lM3PDinamicas.Add(oM3Pdin);
                // Only the M3P node of the serialized split is wrapped in RESPUESTA and imported
                // under MIGPROCESOSM3. The import result becomes the return value.
                valoresNotificacionXml = oM3ProcesosSplit.serializar(oM3ProcesosSplit);
                xmlDocResult = ofRNGral.importarDataXML("<RESPUESTA>" + valoresNotificacionXml.SelectSingleNode("M3P").OuterXml + "</RESPUESTA>", "MIGPROCESOSM3");
            }
            catch (Exception ex)
            {
                we7Trace.GetInstance.escribir(0, "migrarProcesoSplit", "Catch Error: " + ex.Message);
                xmlDocResult.LoadXml("<RESPUESTA><ERROR>9999</ERROR><DESCRIPCION>ERROR NO CONTROLADO EN migrarProcesoSplit</DESCRIPCION></RESPUESTA>");
            }
            return xmlDocResult;
        }
        private void actualizarFormaPagoProcesoSplit(ref M3Procesos oM3ProcesosSplit, ref M3Procesos oM3Procesos, M3PEncItems oM3EncItems)
        {
            double vrValorFP = 0;
            double vrValorTrx = 0;
            double vrValorTrxxVrFP = 0;
            double vrRedondoTotal = 0;
            double vrSumValores = 0;
            M3PEncFP newFP;
            // The item's PRECIOTOTAL is the amount to carve out; without that row it stays 0.
            M3PDetalleItems oM3Det = oM3EncItems.DetalleItems.Find(x => x.NombreConcepto == "PRECIOTOTAL");
            List<M3_ProcEncItems> lProcPagos = new List<M3_ProcEncItems>();
            try
            {
                if (oM3Det != null)
                    vrValorTrx = double.Parse(oM3Det.Valor);
                // The split payment list is cloned from the origin once, with values zeroed. The
                // next item's shares are then added to the old ones.
                if (oM3ProcesosSplit.lM3PEncFP.Count == 0)
                {
                    foreach (M3PEncFP oM3EncFP in oM3Procesos.lM3PEncFP)
                    {
                        newFP = (M3PEncFP)oM3EncFP.Clone();
                        newFP.Valor = "0";
                        newFP.ValCambio = 0;
                        oM3ProcesosSplit.lM3PEncFP.Add(newFP);
                    }
                }
                // The PAGO headers' PAGO_ detail values are summed as the payment total, and the
                // item's price is then divided by that total to give a ratio.
                lProcPagos = golM3PEncItems.FindAll(X => X.Referencia == "PAGO");
                vrRedondoTotal = lProcPagos.Sum(x => double.Parse(x.Detalles.Find(y => y.NombreConcepto.StartsWith("PAGO_"))?.Valor));
                // Example: payments of 50 and 50 total 100, so an item priced 13 gives a ratio of
                // 0.13.
                vrRedondoTotal = vrValorTrx / vrRedondoTotal;
                foreach (M3PEncFP encFP in oM3Procesos.lM3PEncFP)
                {
                    vrValorFP = double.Parse(encFP.Valor);
                    // Math.Round with no digit count rounds to a whole number, with halves going
                    // to the even value, and the *100/100 leaves that unchanged. Example: 50 ×
                    // 0.13 = 6.5, which rounds to 6.
                    vrValorTrxxVrFP = Math.Round(vrValorFP * vrRedondoTotal) * 100 / 100;
                    vrSumValores = vrSumValores + vrValorTrxxVrFP;
                    // The last payment takes up the rounding gap so the shares add up to the item
                    // price. Example: the shares 6 and 6 sum to 12, so the last share becomes 6 +
                    // 1 = 7.
                    if (encFP == oM3Procesos.lM3PEncFP.Last())
                    {
                        double vrDiff = vrValorTrx - vrSumValores;
                        vrValorTrxxVrFP = vrValorTrxxVrFP + vrDiff;
                    }
                    // The origin payment keeps its value minus the share. The PAGO header whose
                    // IdEntidad equals the payment ID gets that same remainder as Valor and
                    // Debito.
                    encFP.Valor = (vrValorFP - vrValorTrxxVrFP).ToString();

                    var proceso = lProcPagos.Find(x => x.IdEntidad == encFP.ID.ToString());
                    var it = proceso.Detalles.Find(x => x.NombreConcepto.StartsWith("PAGO_"));
                    it.Valor = encFP.Valor;
                    it.Debito = encFP.Valor;
                    newFP = oM3ProcesosSplit.lM3PEncFP.Find(x => x.ID.ToString() == encFP.ID.ToString());
                    // The share is added to the split's cloned payment with the same ID, so across
                    // several split items each split payment totals every share taken from it.
                    newFP.Valor = (double.Parse(newFP.Valor) + vrValorTrxxVrFP).ToString();
                }
            }
            catch (Exception ex)
            {
                we7Trace.GetInstance.escribir(0, "actualizarFormaPagoProcesoSplit", "Catch Error: " + ex.Message);
                // Rethrowing lets the catch in recorrerEncItems turn the failure into 9999.
                throw;
            }
        }
        public bool validarDiff0(M3PEncItems oM3EncItems)
        {
            try
            {
                /* Ignorar item si cantidad = 0 */
                M3PDetalleItems oM3Det = oM3EncItems.DetalleItems.Find(x => x.NombreConcepto.ToUpper() == "CANTIDAD");
                // Returns false only when a CANTIDAD row, matched in any case, has the exact text
                // "0". Text like "0.0", a missing row or any exception returns true.
                if (oM3Det != null && oM3Det.Valor == "0")
                    return false;
                /*******************************/
            }
            catch { }
            return true;
        }
        /// <summary>
        /// Metodo para crear la estructura de un item del detalle y lo retorna
        /// </summary>
        /// <param name="paramEncItems"></param>
        /// <returns></returns>
        private List<M3_ProcDetalle> getListaDetalleProcesamiento(M3PEncItems paramEncItems, M3Procesos oM3Procesos, bool bIgnorarAdicionales = false)
        {
            List<M3_ProcDetalle> ldetProcesamientoItem = new List<M3_ProcDetalle>();
            double indexOrden = 1;
            bool bAplicaInventario = true;
            try
            {
                // An ADC_APLINVENTARIO value of "0" clears the inventory flag for every row of
                // this item. The check runs even when ADC_ rows are skipped.
                M3PDetalleItems oM3 = paramEncItems.DetalleItems.Find(x => x.NombreConcepto == "ADC_APLINVENTARIO");
                if (oM3 != null && oM3.Valor.Equals("0"))
                    bAplicaInventario = false;
                foreach (M3PDetalleItems oM3DE in paramEncItems.DetalleItems)
                {
                    if (bIgnorarAdicionales && oM3DE.NombreConcepto.StartsWith("ADC_"))
                        continue;

                    // cargarInfoADetalle receives the row list and the order counter by ref. The
                    // counter starts at 1 for each item, so order numbers run across all of that
                    // item's details.
                    oRNM3.cargarInfoADetalle(oM3DE, paramEncItems, null, olM3TrxSaldos, ref ldetProcesamientoItem, ref indexOrden, "VEN", true, oM3Procesos, bAplicaInventario);
                }

            }
            catch
            {
                // Any exception discards the rows built so far, and the null makes
                // recorrerEncItems stop with 1001.
                ldetProcesamientoItem = null;
            }
            return ldetProcesamientoItem;
        }
        public Boolean isNumeric(string sValor)
        {
            double n;
            // Parses the trimmed text with the current culture. A null argument throws on Trim
            // instead of returning false.
            if (!double.TryParse(sValor.Trim(), out n))
            {
                return false;
            }
            return true;
        }
    }
}
