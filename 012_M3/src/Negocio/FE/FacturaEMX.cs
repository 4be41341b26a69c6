/*
 * Builds Mexican CFDI 3.3 documents from a process model and a location: income or expense
 * invoices, credit notes and payment complements. It signs and checks them with FirmaSAT, sends
 * them to a configured certifier for stamping, and renders the result through a Stimulsoft report.
 * It can also cancel a stamped UUID through a web service client. Each generator reads its series
 * by TRX letter and writes the unsigned, signed, stamped and prefix-free XML plus a JSON copy into
 * a per-ticket folder under pathBase, in that order, because each step reads the file the previous
 * step wrote. Results come back as RESPUESTA XML whose ERROR is 0 on success.
 */
using Newtonsoft.Json.Linq;
using System;
using System.Collections.Generic;
using System.Configuration;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Net.Http;
using System.Net.Http.Headers;
using System.Xml;
using System.Xml.Schema;
using System.Xml.Serialization;
using System.Xml.Xsl;
using M3.Models.Registro;
using M3.Models.Maestro;
using WE8Generales;
using M3.Models.FE;
using M3.Negocio.FE;
using Winnovative;
using ServGenerales.Negocio.RNStimulsoft;
using M3.Negocio.FE.TercerosCertif;
using Trace;

namespace M3.Negocio.FE
{
    /// <summary>
    /// Keeps only the constructor id and two settings. Every generator builds its own XmlDocuments,
    /// service objects and file paths on each call, so nothing computed for one document carries
    /// over to the next call on the same instance.
    /// </summary>
    public class FacturaEMX
    {
        /// <summary>
        /// Instance id from the constructor. It is handed to every service object created here,
        /// forms part of every Docs and Images path, and is compared with the production list when
        /// the cancellation endpoint is chosen.
        /// </summary>
        private readonly String gsIdkatios;
        /// <summary>
        /// Root folder from the pathBase setting. Every working folder is this value plus \Docs\ or
        /// \Images\ plus the instance id, and the PDF template also receives these paths with the
        /// slashes turned forward.
        /// </summary>
        private readonly string gsPathBase = ConfigurationManager.AppSettings["pathBase"];
        /// <summary>
        /// A missing TimbradoProduccionIdLorrinix setting makes construction throw.
        /// </summary>
        readonly string[] sEmpresasTimbradoProduccion = ConfigurationManager.AppSettings["TimbradoProduccionIdLorrinix"].ToString().Split(',');

        /// <summary>
        /// Funcion que inicializa los parámetros para generaar facturas CFDI 3.3
        /// </summary>
        /// <param name="sIdLorrinix">Es el IdLorrinix que se utilizara para generar la conección de BD</param>
        public FacturaEMX(string sIdLorrinix)
        {
            // Only the id is stored here. Both setting-based fields are initialised before this
            // body runs, which is why a missing TimbradoProduccionIdLorrinix setting fails
            // construction rather than cancellation.
            gsIdkatios = sIdLorrinix;
        }

        /// <summary>
        /// Funcion que genera facturas electronicas de tipo Factura de Ingreso y de Egreso
        /// el tipoComprobante I retornara Comprobante donde TipoDeComprobante="I"
        /// el tipoComprobante E retornara Comprobante donde TipoDeComprobante="E" (Egreso)
        /// </summary>
        /// <param name="oM3Procesos">Objeto que contiene cargado el proceso M3 sobre el que se quiere generar una CFDI</param>
        /// <param name="oM3Ubicacion">Objeto que contiene cargado la ubicación de la que se quiere generar una CFDI</param>
        /// <param name="sTipoComprobante">Tipo de comprobante I o E</param>
        /// <param name="xDocInfoReceptor">XML donde vendra el RFC, Nombre y Uso del comprobante</param>
        /// <param name="xDocElectronicoGenerado">Aqui se regresará el XmlDocument ya timbrado</param>
        /// <param name="sFechaFacturaE">Fecha en la que se generara la FE en caso de que se quiera generar la factura para otro día (Default nulo)</param>
        /// <param name="sUUIDentificador">UUID del documento relacionado (Default vacío)</param>
        /// <returns>oContendorRespuestas en XmlDocument donde si el XML regresado no tiene nodo ERROR quiere decir que no hubo error</returns>
        public XmlDocument GeneraFacturaElectronica(M3.Models.Registro.M3Procesos oM3Procesos, M3.Models.Maestro.M3Ubicacion oM3Ubicacion, string sTipoComprobante, XmlDocument xDocInfoReceptor, 
            ref XmlDocument xDocElectronicoGenerado, string accionReporte, string sFechaFacturaE = null, string sUUIDentificador = "")
        {
            // Report service used as the last step. It receives the JSON of the stamped document
            // and the PDF target path, and its RESPUESTA decides whether the method still reports
            // success.
            ServGenerales.Negocio.RNStimulsoft.RNStimulsoft ogRNStimulsoft = new ServGenerales.Negocio.RNStimulsoft.RNStimulsoft(this.gsIdkatios);
            ConvertJson ogConvertJSON = new ConvertJson();
            string jsonData;
            // Single response variable. The three FirmaSAT helpers return null on success, so this
            // is reassigned after each step; the caller gets the first non-null error or the value
            // left at the end.
            XmlDocument oContenedorRespuestas = new XmlDocument();
            XmlDocument xDocFEIdXEmpresaConfig = new XmlDocument();
            XmlDocument xDocInfoEmpresa;
            XmlDocument xDocImpresion;
            XmlDocument xDoc;
            XmlDocument xDocTimbrado;
            XmlDocument xDocElectronico;

            // Everything sits in one try. A missing config node, a series without TRX "I", an
            // unparsable number or a failed file write all become error 20001 with the exception
            // text, including failures that happen after the certifier has already stamped.
            try
            {
                #region Cargado de variables en Xmls generales
                // Every series lookup in this method uses the TRX "I" entry, whatever
                // sTipoComprobante is, so config, serie, folio, RFC, certificate and key all come
                // from that one series. Find returns null when that entry is absent, and the next
                // member access throws into the catch.
                xDocFEIdXEmpresaConfig.LoadXml(oM3Ubicacion.FESeries.Find(x => x.TRX == "I").FEIdXEmpresa.XMLConfig.Trim());
                xDocInfoEmpresa = new XmlDocument();
                // xDocumentos lists DOC entries. Here it is read only for the Plantilla attribute
                // of the DOC whose Id is FElectronica, which names the template file.
                xDocInfoEmpresa.LoadXml(oM3Ubicacion.FESeries.Find(x => x.TRX == "I").FEIdXEmpresa.xDocumentos.Trim());

                #region Varaibles EMX
                // TimbradoUsuario and TimbradoClave are the certifier credentials. Like
                // DateTimeZoneId and CertificadoClave they are mandatory, because reading
                // InnerText of a missing node throws and the method ends in 20001.
                string sTimbradoUsuario = xDocFEIdXEmpresaConfig.DocumentElement.SelectSingleNode("FACTURAMX/TimbradoUsuario").InnerText.Trim();
                string sTimbradoPassword = xDocFEIdXEmpresaConfig.DocumentElement.SelectSingleNode("FACTURAMX/TimbradoClave").InnerText.Trim();
                string sCodigoPostal = string.Empty;
                string sComplemento = string.Empty;
                string sUUID = string.Empty;
                // Must be an id accepted by TimeZoneInfo.FindSystemTimeZoneById on the server. It
                // converts the current UTC time into the issuer's local time for Fecha when no
                // date is passed in.
                string sDateTimeZoneId = xDocFEIdXEmpresaConfig.DocumentElement.SelectSingleNode("FACTURAMX/DateTimeZoneId").InnerText.Trim();
                // Password of the private key file, passed to FirmaSAT when signing.
                string sCertificadoClave = xDocFEIdXEmpresaConfig.DocumentElement.SelectSingleNode("FACTURAMX/CertificadoClave").InnerText.Trim();
                // Folio identifier given only to the certifier constructed with four arguments. It
                // joins the location id and the current folio with a dash, e.g. location 12 with
                // folio 345 gives "12-345".
                string sFolioFactura = oM3Ubicacion.IDUbicacion + "-" + oM3Ubicacion.FESeries.Find(x => x.TRX == "I").Folio.ToString();
                #endregion

                #region Obtener metodo de pago que mayor valor tiene para asginar la forma de pago
                // Picks the payment line with the largest Valor to decide FormaPago. The
                // comparison is strictly greater, so ties keep the earlier line: lines of 50.00
                // with type 3 and 50.00 with type 7 select type 3. With no lines, or only values
                // of zero or less, the type stays 0.
                int iIdTipoPago = 0;
                double dTotalParcial = 0.0;
                foreach (M3PEncFP oM3PEncFP in oM3Procesos.lM3PEncFP)
                {
                    // Valor is text parsed with the invariant culture, so a dot is the decimal
                    // separator whatever the server culture. Unparsable text throws, and the
                    // method returns 20001.
                    if (double.Parse(oM3PEncFP.Valor, CultureInfo.InvariantCulture) > dTotalParcial)
                    {
                        iIdTipoPago = oM3PEncFP.IdTipoPago;
                        dTotalParcial = double.Parse(oM3PEncFP.Valor, CultureInfo.InvariantCulture);
                    }
                }
                // Returns the ConfigFE JSON of that payment type, or a token derived from its
                // PorCaptura rules. Null means there is no FormasPago record or the PorCaptura
                // Tipo is not handled.
                JToken jFETipoPago = this.getConfigFETipoPago(iIdTipoPago, oM3Procesos);
                if (jFETipoPago == null)
                {
                    // Returned before any file is written, so a misconfigured payment type leaves
                    // nothing in the ticket folder.
                    oContenedorRespuestas = new XmlDocument();
                    oContenedorRespuestas.LoadXml("<RESPUESTA>" +
                                                        "<ERROR>" + 20003 + "</ERROR>" +
                                                        "<DESCRIPCION>ERROR generando FE, ConfigFE de FormaPago mal configurado</DESCRIPCION>" +
                                                    "</RESPUESTA>");
                    return oContenedorRespuestas;
                }

                // Restringido is read through bool.Parse of its text, so only true or false in any
                // letter case is accepted; any other text throws into the catch. Tokens built from
                // PorCaptura rules never carry this key, so the check applies only to plain
                // ConfigFE entries.
                if (jFETipoPago["Restringido"] != null && bool.Parse(jFETipoPago["Restringido"].ToString()))
                {
                    oContenedorRespuestas = new XmlDocument();
                    oContenedorRespuestas.LoadXml("<RESPUESTA>" +
                                                        "<ERROR>" + 20005 + "</ERROR>" +
                                                        "<DESCRIPCION>El proceso tiene un tipo de pago restringido</DESCRIPCION>" +
                                                    "</RESPUESTA>");
                    return oContenedorRespuestas;
                }
                #endregion
                #endregion

                #region Proceso de inserción de información en Xml
                /// <cfdi:Comprobante 
                ///     xmlns:cfdi="http://www.sat.gob.mx/cfd/3" 
                ///     xmlns:xsi="http://www.w3.org/2001/XMLSchema-instance" 
                ///     xsi:schemaLocation="http://www.sat.gob.mx/cfd/3 http://www.sat.gob.mx/sitio_internet/cfd/3/cfdv33.xsd"
                ///>
                xDoc = new XmlDocument();
                // The UTF-8 declaration is written with the document, so the saved file that
                // FirmaSAT reads states its encoding.
                xDoc.AppendChild(xDoc.CreateXmlDeclaration("1.0", "UTF-8", string.Empty));
                string sPrefix = "cfdi";
                string sTestNamespace = "http://www.sat.gob.mx/cfd/3";
                // The root and every child element use the cfdi prefix with the SAT cfd/3
                // namespace. The later text replace of "cfdi:" depends on the prefix being exactly
                // this.
                XmlNode xNodeComprobante = xDoc.AppendChild(xDoc.CreateElement(sPrefix, "Comprobante", sTestNamespace));
                XmlAttribute xAttClass = xDoc.CreateAttribute("Version");
                xAttClass.InnerText = "3.3";
                xNodeComprobante.Attributes.Append(xAttClass);
                xAttClass = xDoc.CreateAttribute("Serie");
                // Serie and Folio come from the same series; Folio also becomes part of the
                // working file name.
                xAttClass.InnerText = oM3Ubicacion.FESeries.Find(x => x.TRX == "I").Serie.Trim();
                xNodeComprobante.Attributes.Append(xAttClass);
                xAttClass = xDoc.CreateAttribute("Folio");
                xAttClass.InnerText = oM3Ubicacion.FESeries.Find(x => x.TRX == "I").Folio.ToString();
                xNodeComprobante.Attributes.Append(xAttClass);
                xAttClass = xDoc.CreateAttribute("Fecha");
                // A supplied date is used with midnight appended, so the caller passes only the
                // date part. Otherwise the current UTC time is converted to the configured zone
                // and printed with the sortable "s" pattern, which includes seconds and no offset.
                if (sFechaFacturaE != null)
                    xAttClass.InnerText = sFechaFacturaE + "T00:00:00";
                else
                    xAttClass.InnerText = string.Format("{0:s}", TimeZoneInfo.ConvertTime(DateTimeOffset.UtcNow, TimeZoneInfo.FindSystemTimeZoneById(sDateTimeZoneId)));
                xNodeComprobante.Attributes.Append(xAttClass);
                xAttClass = xDoc.CreateAttribute("Sello");
                // Sello and Certificado start empty as placeholders. Signing works on the saved
                // file and writes a separate -Signed.xml, which is the file the later steps load.
                xAttClass.InnerText = "";
                xNodeComprobante.Attributes.Append(xAttClass);
                xAttClass = xDoc.CreateAttribute("NoCertificado");
                // NoCertificado uses the series Certificado value. The same value plus ".cer" is
                // the certificate file name, so the file on disk must be named after it.
                xAttClass.InnerText = oM3Ubicacion.FESeries.Find(x => x.TRX == "I").FEIdXEmpresa.Certificado.Trim();
                xNodeComprobante.Attributes.Append(xAttClass);
                xAttClass = xDoc.CreateAttribute("Certificado");
                xAttClass.InnerText = "";
                xNodeComprobante.Attributes.Append(xAttClass);
                xAttClass = xDoc.CreateAttribute("SubTotal");
                // SubTotal and Total copy the model's Valor and ValorNeto with two decimals and
                // are not recomputed from the Conceptos below. ajustadorValoresCFDI is the method
                // here that moves one item tax or discount by 0.01 toward ValorNeto.
                xAttClass.InnerText = oM3Procesos.Valor.ToString("0.00", CultureInfo.InvariantCulture);
                xNodeComprobante.Attributes.Append(xAttClass);
                xAttClass = xDoc.CreateAttribute("Total");
                xAttClass.InnerText = oM3Procesos.ValorNeto.ToString("0.00", CultureInfo.InvariantCulture);
                xNodeComprobante.Attributes.Append(xAttClass);
                xAttClass = xDoc.CreateAttribute("Descuento");
                // The header Descuento is GetDto: the sum of each filtered item's discount,
                // already rounded to two decimals. It therefore equals the sum of the Concepto
                // Descuento attributes written later.
                xAttClass.InnerText = this.GetDto(oM3Procesos).ToString("0.00", CultureInfo.InvariantCulture);
                xNodeComprobante.Attributes.Append(xAttClass);
                xAttClass = xDoc.CreateAttribute("TipoDeComprobante");
                xAttClass.InnerText = sTipoComprobante;
                xNodeComprobante.Attributes.Append(xAttClass);
                string[] idMetodoPago;
                // MetodoPago comes from the chosen payment config. Only the exact text "PPD"
                // yields PPD; a missing key or any other text yields PUE. Index 1 holds the
                // description used later on the PDF.
                if (jFETipoPago["MetodoPago"] == null)
                    idMetodoPago = this.getMetodoPago(string.Empty);
                else
                    idMetodoPago = this.getMetodoPago(jFETipoPago["MetodoPago"].ToString());
                xAttClass = xDoc.CreateAttribute("MetodoPago");
                xAttClass.InnerText = idMetodoPago[0];
                xNodeComprobante.Attributes.Append(xAttClass);
                xAttClass = xDoc.CreateAttribute("Moneda");
                xAttClass.InnerText = "MXN";
                xNodeComprobante.Attributes.Append(xAttClass);
                xAttClass = xDoc.CreateAttribute("TipoCambio");
                xAttClass.InnerText = "1";
                xNodeComprobante.Attributes.Append(xAttClass);
                xAttClass = xDoc.CreateAttribute("FormaPago");
                // FormaPago is the IdPagFe of the chosen config. A config without that key makes
                // ToString on null throw, and the method returns 20001.
                xAttClass.InnerText = jFETipoPago["IdPagFe"].ToString();
                xNodeComprobante.Attributes.Append(xAttClass);
                xAttClass = xDoc.CreateAttribute("LugarExpedicion");
                // LugarExpedicion is the per-location postal code when one is configured, else the
                // default one, else empty text.
                xAttClass.InnerText = this.getValorCodPostal(xDocFEIdXEmpresaConfig, oM3Ubicacion.IDUbicacion);
                xNodeComprobante.Attributes.Append(xAttClass);

                //Agregando el schemaLocation
                xAttClass = xDoc.CreateAttribute("xmlns", "xsi", "http://www.w3.org/2000/xmlns/"); xAttClass.InnerText = "http://www.w3.org/2001/XMLSchema-instance"; xNodeComprobante.Attributes.Append(xAttClass);
                xAttClass = xDoc.CreateAttribute("xsi", "schemaLocation", "http://www.w3.org/2001/XMLSchema-instance"); xAttClass.InnerText = "http://www.sat.gob.mx/cfd/3 http://www.sat.gob.mx/sitio_internet/cfd/3/cfdv33.xsd"; xNodeComprobante.Attributes.Append(xAttClass);

                //Creando un namespace manager pera encontrar los nodos dentro del xml y poder asignarles atributos
                XmlNamespaceManager xNameSpaceManager = new XmlNamespaceManager(xDoc.NameTable);
                // The manager exists only for the header tax aggregation below. XPath that uses an
                // unregistered cfdi prefix would throw instead of returning nodes.
                xNameSpaceManager.AddNamespace("cfdi", sTestNamespace);
                //Agregando el elemento CfdiRelacionados

                if (sUUIDentificador != "")
                {

                    /* <cfdi:CfdiRelacionados TipoRelacion="04">
                           <cfdi:CfdiRelacionado UUID="1D1DC03B-16FE-4E05-AF3A-DA3E36DE84DB"/>
                       </cfdi:CfdiRelacionados>
                     */
                    XmlNode oNodeCfdiRelacionados = xNodeComprobante.AppendChild(xDoc.CreateElement(sPrefix, "CfdiRelacionados", sTestNamespace));
                    xAttClass = xDoc.CreateAttribute("TipoRelacion"); xAttClass.InnerText = "04"; oNodeCfdiRelacionados.Attributes.Append(xAttClass);
                    XmlNode oNodeCfdiRelacionado = oNodeCfdiRelacionados.AppendChild(xDoc.CreateElement(sPrefix, "CfdiRelacionado", sTestNamespace));
                    xAttClass = xDoc.CreateAttribute("UUID"); xAttClass.InnerText = sUUIDentificador; oNodeCfdiRelacionado.Attributes.Append(xAttClass);
                }

                /// <cfdi:Emisor Rfc="AAA010101AAA" Nombre="EMPRESA EMISORA" RegimenFiscal="601"/> *** Se puede repetir RegimenFiscal
                XmlNode xNodeEmisor = xNodeComprobante.AppendChild(xDoc.CreateElement(sPrefix, "Emisor", sTestNamespace));
                // Emisor Rfc is the Id of the series FEIdXEmpresa. Nombre is written even when
                // EmisorNombre is missing, as an empty attribute, while RegimenFiscal is required.
                xAttClass = xDoc.CreateAttribute("Rfc"); xAttClass.InnerText = oM3Ubicacion.FESeries.Find(x => x.TRX == "I").FEIdXEmpresa.Id.Trim(); xNodeEmisor.Attributes.Append(xAttClass);
                string sNombreEmisor = "";
                if (xDocFEIdXEmpresaConfig.DocumentElement.SelectSingleNode("FACTURAMX/EmisorNombre") != null)
                {
                    sNombreEmisor = xDocFEIdXEmpresaConfig.DocumentElement.SelectSingleNode("FACTURAMX/EmisorNombre").InnerText.Trim();
                }
                xAttClass = xDoc.CreateAttribute("Nombre"); xAttClass.InnerText = sNombreEmisor; xNodeEmisor.Attributes.Append(xAttClass);
                xAttClass = xDoc.CreateAttribute("RegimenFiscal"); xAttClass.InnerText = xDocFEIdXEmpresaConfig.DocumentElement.SelectSingleNode("FACTURAMX/RegimenFiscal").InnerText.Trim(); xNodeEmisor.Attributes.Append(xAttClass);

                /// <cfdi:Receptor Rfc="XXX010101XXX" Nombre="CLIENTE MOSTRADOR" UsoCFDI="G01"/>
                XmlNode xNodeReceptor = xNodeComprobante.AppendChild(xDoc.CreateElement(sPrefix, "Receptor", sTestNamespace));
                // Receptor data comes from the child elements RECEPTORRFC, RECEPTORNOMBRE and
                // RECEPTORUSOCFDI of the caller's document root. Each must exist, or InnerText on
                // null throws.
                xAttClass = xDoc.CreateAttribute("Rfc"); xAttClass.InnerText = xDocInfoReceptor.DocumentElement.SelectSingleNode("RECEPTORRFC").InnerText.Trim(); xNodeReceptor.Attributes.Append(xAttClass);
                // The name goes through replaceAmpersand, so text that already holds the entity
                // "&amp;" is not escaped twice when the document is saved.
                xAttClass = xDoc.CreateAttribute("Nombre"); xAttClass.InnerText = this.replaceAmpersand(xDocInfoReceptor.DocumentElement.SelectSingleNode("RECEPTORNOMBRE").InnerText.Trim()); xNodeReceptor.Attributes.Append(xAttClass);
                // Kept in a variable because, after stamping, it selects the DESCRIPCION in the
                // config's CFDI/CFDI list. A code with no matching CODIGO entry throws there,
                // after the document has already been stamped.
                string sUsoCFDI = xDocInfoReceptor.DocumentElement.SelectSingleNode("RECEPTORUSOCFDI").InnerText.Trim();
                xAttClass = xDoc.CreateAttribute("UsoCFDI"); xAttClass.InnerText = sUsoCFDI; xNodeReceptor.Attributes.Append(xAttClass);

                /// <cfdi:Conceptos/>
                XmlNode xNodeConceptos = xNodeComprobante.AppendChild(xDoc.CreateElement(sPrefix, "Conceptos", sTestNamespace));

                //Funcion que obtiene impuestos de M3Generales para mostrarlos como cero en el peor escenario
                xDocImpresion = this.GetImpuestosFromM3GENERALES();

                double dTotalImpuestos = 0.0;
                // Only items that pass filtrarListaM3Enc become Conceptos. agregarIdProductoToXml
                // later walks the same filtered list and matches Concepto nodes by position, so
                // the filter and the order of this loop must stay in step.
                foreach (M3PEncItems oReferencia in filtrarListaM3Enc(oM3Procesos.M3ENC))//SE ITERA DIRECTAMENTE EN EL LISTADO M3Enc
                    /* <cfdi:Concepto Cantidad="1" Unidad="No aplica" Descripcion="PP825_480_470_185 SP CG C40" ValorUnitario="55.9599514900862069" Importe="55.9599514900862069">
                     *   <cfdi:Impuestos>
                     *      <cfdi:Traslados>
                     *          <cfdi:Traslado Base="55.9599514900862069" Impuesto="002" TipoFactor="Tasa" TasaOCuota="0.16" Importe="8.9535922384137931"/>
                     *      </cfdi:Traslados>
                     *   </cfdi:Impuestos>
                     * </cfdi:Concepto>
                     * 
                     * Para poder agregar el File a un Concepto por medio de pedimentos el esquema es el siguiente:
                     * <cfdi:Concepto Cantidad="1" Unidad="No aplica" Descripcion="PP825_480_470_185 SP CG C40" ValorUnitario="55.9599514900862069" Importe="55.9599514900862069">
                     *   <cfdi:Impuestos>
                     *      <cfdi:Traslados>
                     *          <cfdi:Traslado Base="55.9599514900862069" Impuesto="002" TipoFactor="Tasa" TasaOCuota="0.16" Importe="8.9535922384137931"/>
                     *      </cfdi:Traslados>
                     *   </cfdi:Impuestos>
                     *   <cfdi:InformacionAduanera NumeroPedimento="15 94 3009 2500325"/>       
                     * </cfdi:Concepto>
                     */
                {
                    XmlNode xNodeConcepto = xNodeConceptos.AppendChild(xDoc.CreateElement(sPrefix, "Concepto", sTestNamespace));
                    // Cantidad is printed with three decimals, e.g. "2" becomes "2.000". Find
                    // returns null when the CANTIDAD entry is missing, and the access to Valor
                    // throws.
                    xAttClass = xDoc.CreateAttribute("Cantidad"); xAttClass.InnerText = double.Parse((oReferencia.DetalleItems.Find(x => x.NombreConcepto == "CANTIDAD")).Valor, CultureInfo.InvariantCulture).ToString("0.000", CultureInfo.InvariantCulture); xNodeConcepto.Attributes.Append(xAttClass);
                    // Unidad is copied as text without parsing.
                    xAttClass = xDoc.CreateAttribute("Unidad"); xAttClass.InnerText = (oReferencia.DetalleItems.Find(x => x.NombreConcepto == "UNIDAD")).Valor; xNodeConcepto.Attributes.Append(xAttClass);
                    xAttClass = xDoc.CreateAttribute("Descripcion"); xAttClass.InnerText = oReferencia.Nombre; xNodeConcepto.Attributes.Append(xAttClass);
                    // ValorUnitario is SUBTOTAL divided by CANTIDAD, rounded to two decimals. For
                    // example, 100.00 over 3 gives 33.333 and prints "33.33", while Importe stays
                    // "100.00", so the two need not multiply back exactly.
                    xAttClass = xDoc.CreateAttribute("ValorUnitario"); xAttClass.InnerText = this.getValorUnitarioPrd(oReferencia).ToString("0.00", CultureInfo.InvariantCulture); xNodeConcepto.Attributes.Append(xAttClass);
                    // Importe is the item SUBTOTAL before discount; the discount goes in its own
                    // attribute.
                    xAttClass = xDoc.CreateAttribute("Importe"); xAttClass.InnerText = double.Parse((oReferencia.DetalleItems.Find(x => x.NombreConcepto == "SUBTOTAL")).Valor, CultureInfo.InvariantCulture).ToString("0.00", CultureInfo.InvariantCulture); xNodeConcepto.Attributes.Append(xAttClass);
                    // The item discount is TOTALPROMO capped at SUBTOTAL: TOTALPROMO 120 with
                    // SUBTOTAL 100 prints "100.00". A missing TOTALPROMO gives "0.00".
                    xAttClass = xDoc.CreateAttribute("Descuento"); xAttClass.InnerText = this.GetDtoPrd(oReferencia).ToString("0.00", CultureInfo.InvariantCulture); xNodeConcepto.Attributes.Append(xAttClass);
                    // Product and unit keys are copied as stored; both entries are required for
                    // every filtered item.
                    xAttClass = xDoc.CreateAttribute("ClaveProdServ"); xAttClass.InnerText = (oReferencia.DetalleItems.Find(x => x.NombreConcepto == "CLAVEPRODSERV")).Valor; xNodeConcepto.Attributes.Append(xAttClass);
                    xAttClass = xDoc.CreateAttribute("ClaveUnidad"); xAttClass.InnerText = (oReferencia.DetalleItems.Find(x => x.NombreConcepto == "CLAVEUNIDAD")).Valor; xNodeConcepto.Attributes.Append(xAttClass);
                    //Agregando el CVEART
                    var oM3PDatEL = oReferencia.DetalleItems.Find(x => x.NombreConcepto == "NoIdentificacion");
                    
                    if (oM3PDatEL != null)
                    {
                        xAttClass = xDoc.CreateAttribute("NoIdentificacion");
                        // For this one instance id, compared after upper-casing, the product id
                        // replaces the stored value, and the attribute is written even when the
                        // entry is missing.
                        if (gsIdkatios.ToUpper() == "CLIENTEEJEMPLO")
                        {
                            xAttClass.InnerText = oReferencia.IdProducto;
                        }
                        else
                        {
                            xAttClass.InnerText = oM3PDatEL.Valor;
                        }
                        xNodeConcepto.Attributes.Append(xAttClass);
                    }
                    else {
                        if (gsIdkatios.ToUpper() == "CLIENTEEJEMPLO")
                        {
                            xAttClass = xDoc.CreateAttribute("NoIdentificacion");                            
                                xAttClass.InnerText = oReferencia.IdProducto;                            
                            xNodeConcepto.Attributes.Append(xAttClass);
                            // Level 3 trace of the product id used when the entry was missing.
                            Trace.we7Trace.GetInstance.escribir(3, "GeneraFacturaElectronica", "NoIdentificacon Indv" + oReferencia.IdProducto);
                        }
                        
                    }
                    //Creando los impuestos
                    XmlNode oNodeTraslados = null;

                    //*completando los impuestos que podria faltar en obmr
                    oReferencia.M3PImpuestos = this.completarImpuestos(xDocImpresion, oReferencia.M3PImpuestos, double.Parse(oReferencia.DetalleItems.Find(x => x.NombreConcepto == "PRECIOTOTALBASE").Valor, CultureInfo.InvariantCulture));

                    // Only taxes with a positive Base are written. An item whose taxes all have a
                    // zero or negative base gets no Impuestos element at all.
                    foreach (M3PImpuesto oM3PImpuesto in oReferencia.M3PImpuestos)
                    {
                        if (oM3PImpuesto.Base > 0)
                        {
                            // The Impuestos and Traslados wrappers are created for the first tax
                            // with a positive Base.
                            if (oNodeTraslados == null)
                            {
                                // Impuestos and its Traslados wrapper are created once per
                                // Concepto, so several taxes share a single Traslados list.
                                var oNodeImpuestos = xNodeConcepto.AppendChild(xDoc.CreateElement(sPrefix, "Impuestos", sTestNamespace));
                                oNodeTraslados = oNodeImpuestos.AppendChild(xDoc.CreateElement(sPrefix, "Traslados", sTestNamespace));
                            }
                            var oNodeTraslado = oNodeTraslados.AppendChild(xDoc.CreateElement(sPrefix, "Traslado", sTestNamespace));
                            xAttClass = xDoc.CreateAttribute("Base"); xAttClass.InnerText = oM3PImpuesto.Base.ToString("0.00", CultureInfo.InvariantCulture); oNodeTraslado.Attributes.Append(xAttClass);
                            xAttClass = xDoc.CreateAttribute("Impuesto");

                            // Code mapping for the Impuesto attribute. Any other code leaves the
                            // attribute present with empty text.
                            switch (oM3PImpuesto.CodImpuesto)
                            {
                                case "IVA10": xAttClass.InnerText = "001"; break;
                                case "IVA16": xAttClass.InnerText = "002"; break;
                                case "IEPS": xAttClass.InnerText = "003"; break;
                                default: break;
                            }

                            oNodeTraslado.Attributes.Append(xAttClass);
                            xAttClass = xDoc.CreateAttribute("TipoFactor"); xAttClass.InnerText = "Tasa"; oNodeTraslado.Attributes.Append(xAttClass);
                            // The rate is printed with six decimals, so 0.16 becomes "0.160000".
                            // The header grouping below compares this text, so equal rates group
                            // together only because they are formatted the same way.
                            xAttClass = xDoc.CreateAttribute("TasaOCuota"); xAttClass.InnerText = oM3PImpuesto.Porcentaje.ToString("0.000000", CultureInfo.InvariantCulture); oNodeTraslado.Attributes.Append(xAttClass);
                            // The tax amount is rounded to two decimals, e.g. 8.9535 prints
                            // "8.95". The header totals are built from these printed values, not
                            // from the raw doubles.
                            xAttClass = xDoc.CreateAttribute("Importe"); xAttClass.InnerText = oM3PImpuesto.Valor.ToString("0.00", CultureInfo.InvariantCulture); oNodeTraslado.Attributes.Append(xAttClass);
                            dTotalImpuestos += oM3PImpuesto.Valor;
                        }
                    }
                    
                    //Se crea el nodo pedimento
                    this.crearNodoPedimento(ref xNodeConcepto, ref xDoc, sPrefix, sTestNamespace, oReferencia, oM3Procesos);
                }

                ///Realizando sumatoria de impuestos de conceptos para dejarla en el XML en el nodo Comprobante/Impuestos
                /*<cfdi:Impuestos TotalImpuestosTrasladados="8.95">
                 *  <cfdi:Traslados> 
                 *      <cfdi:Traslado Impuesto="002" TasaOCuota="0.160000" Importe="8.95"/>
                 *  </cfdi:Traslados>
                 *</cfdi:Impuestos>
                */
                XmlNode oNodeTotalTraslados = null;
                // The header totals are built from the concept Traslado attributes already
                // written, so they add two-decimal rounded values. TotalImpuestosTrasladados is
                // summed from the same rounded values.
                XmlNodeList xSelectNodes = xDoc.DocumentElement.SelectNodes("cfdi:Conceptos/cfdi:Concepto/cfdi:Impuestos/cfdi:Traslados/cfdi:Traslado", xNameSpaceManager);
                // Walks every Concepto Traslado in document order. When there is none, no header
                // Impuestos element is created.
                foreach (XmlNode xSelectNode in xSelectNodes)
                {
                    //Creo nodo Comprobante/Impuestos del primer traslado para obtener el totalImpuestos
                    if (xSelectNodes.Item(0).Equals(xSelectNode))
                    {
                        // Created only while handling the first node. Its
                        // TotalImpuestosTrasladados is the sum of all Traslado Importe texts, e.g.
                        // 8.95, 1.60 and 0.00 give "10.55".
                        var oNodeImpuestos = xNodeComprobante.AppendChild(xDoc.CreateElement(sPrefix, "Impuestos", sTestNamespace));
                        xAttClass = xDoc.CreateAttribute("TotalImpuestosTrasladados"); xAttClass.InnerText = xSelectNodes.Cast<XmlNode>().Sum(n => double.Parse(n.Attributes["Importe"].InnerText, CultureInfo.InvariantCulture)).ToString("0.00", CultureInfo.InvariantCulture); oNodeImpuestos.Attributes.Append(xAttClass);
                        oNodeTotalTraslados = oNodeImpuestos.AppendChild(xDoc.CreateElement(sPrefix, "Traslados", sTestNamespace));
                    }
                    // Looks up an existing header group with the same Impuesto and TasaOCuota
                    // text. Two IVA16 lines of 8.95 and 1.60 end up in one group of 10.55, while a
                    // zero-rate line under the same Impuesto forms a second group.
                    var oNodeTraslado = oNodeTotalTraslados.SelectSingleNode("cfdi:Traslado[@Impuesto='" + xSelectNode.Attributes["Impuesto"].InnerText + "'  and @TasaOCuota='" + xSelectNode.Attributes["TasaOCuota"].InnerText + "']", xNameSpaceManager);
                    if (oNodeTraslado == null)
                    { //Creamos un node con el tipo de impuesto que obtuvimos de los conceptos
                        oNodeTraslado = oNodeTotalTraslados.AppendChild(xDoc.CreateElement(sPrefix, "Traslado", sTestNamespace));
                        xAttClass = xDoc.CreateAttribute("Impuesto"); xAttClass.InnerText = xSelectNode.Attributes["Impuesto"].InnerText; oNodeTraslado.Attributes.Append(xAttClass);
                        xAttClass = xDoc.CreateAttribute("TasaOCuota"); xAttClass.InnerText = xSelectNode.Attributes["TasaOCuota"].InnerText; oNodeTraslado.Attributes.Append(xAttClass);
                        // A new group starts at 0.00, so the addition below counts the current
                        // line exactly once.
                        xAttClass = xDoc.CreateAttribute("Importe"); xAttClass.InnerText = "0.00"; oNodeTraslado.Attributes.Append(xAttClass);
                        xAttClass = xDoc.CreateAttribute("TipoFactor"); xAttClass.InnerText = xSelectNode.Attributes["TipoFactor"].InnerText; oNodeTraslado.Attributes.Append(xAttClass);
                    }

                    // The running sum is parsed, added to and reprinted with two decimals on every
                    // step.
                    oNodeTraslado.Attributes["Importe"].InnerText = (double.Parse(oNodeTraslado.Attributes["Importe"].InnerText, CultureInfo.InvariantCulture) + double.Parse(xSelectNode.Attributes["Importe"].InnerText, CultureInfo.InvariantCulture)).ToString("0.00", CultureInfo.InvariantCulture);
                }
                #endregion

                // The trimmed IdM3 names the ticket folder and appears in every file name.
                string sTicketID = oM3Procesos.IdM3.Trim();
                //Directorios de trabajo
                string sPathGeneracionFactura = gsPathBase + "\\Docs\\" + gsIdkatios + "\\FacturaElectronica\\Generacion\\" + sTicketID + "\\";
                // One folder per ticket. A second run for the same ticket writes into the same
                // folder, and because the stamped XML and PDF names use only the ticket id, they
                // replace the earlier ones.
                if (!Directory.Exists(sPathGeneracionFactura))
                    Directory.CreateDirectory(sPathGeneracionFactura);

                //Path donde se dejara el XmlFactura sin timbrar
                string sNombreXmlFactura = "FacturaElectronica-" + sTicketID + "-" + oM3Ubicacion.FESeries.Find(x => x.TRX == "I").Folio.ToString() + "-" + xDoc.DocumentElement.Attributes["Fecha"].InnerText.Replace("-", "").Replace(":", "");
                string sNombreXmlTimbrado = "FETimbrado-" + sTicketID;

                string sPathFacturaGenerada = sPathGeneracionFactura + sNombreXmlFactura + ".xml";
                // The unsigned XML must be on disk first, because FirmaSAT signs from one file
                // path into another.
                xDoc.Save(sPathFacturaGenerada);

                //Path donde se dejara el XmlFactura firmado
                string sPathFacturaFirmada = sPathGeneracionFactura + sNombreXmlFactura + "-Signed.xml";

                //Path donde se dejara el XmlFactura Timbrado
                string sPathFacturaTimbrado = sPathGeneracionFactura + sNombreXmlTimbrado + ".xml";

                //Path de la llave Keyfile
                string sPathCertificateKeyFile = gsPathBase + "\\Docs\\" + gsIdkatios + "\\FacturaElectronica\\" + oM3Ubicacion.FESeries.Find(x => x.TRX == "I").FEIdXEmpresa.LLave.Trim();
                //Path del certificado
                string sPathCertificateFile = gsPathBase + "\\Docs\\" + gsIdkatios + "\\FacturaElectronica\\" + oM3Ubicacion.FESeries.Find(x => x.TRX == "I").FEIdXEmpresa.Certificado.Trim() + ".cer";
                //Path donde se dejara el XmlFactura Timbrado sin namespaces
                string sPathFacturaTimbradoSinNs = sPathGeneracionFactura + sNombreXmlFactura + "-Timbrado.xml";
                //Path de la plantilla Xsl
                string sPathFacturaEXsl = gsPathBase + "\\Docs\\" + gsIdkatios + "\\FacturaElectronica\\" + xDocInfoEmpresa.DocumentElement.SelectSingleNode("DOC[@Id='FElectronica']/@Plantilla").InnerText.Trim() + ".xsl";
                //Path donde se creara el documento PDF
                string sPathFacturaEPdf = sPathGeneracionFactura + sNombreXmlTimbrado + ".pdf";

                //Path del archivo XML del Codigo QR 
                string sPathPngFacturaE = sPathGeneracionFactura + sNombreXmlFactura + "-Timbrado.png";

                #region Firmar XML con SAT.Firma
                // Sign, then validate, then verify the signature. Each helper returns null on
                // success or a 20004 response, and the first failure is returned. Validation and
                // verification read the signed file, so signing must come first.
                oContenedorRespuestas = this.FirmarConFirmaSat(sPathFacturaFirmada, sPathFacturaGenerada, sPathCertificateKeyFile, sCertificadoClave, sPathCertificateFile);
                if (oContenedorRespuestas != null)
                {
                    return oContenedorRespuestas;
                }

                oContenedorRespuestas = this.ValidarConFirmaSat(sPathFacturaFirmada);
                if (oContenedorRespuestas != null)
                {
                    return oContenedorRespuestas;
                }

                //aqui check firma
                oContenedorRespuestas = this.VerificarConFirmaSat(sPathFacturaFirmada);
                if (oContenedorRespuestas != null)
                {
                    return oContenedorRespuestas;
                }
                #endregion

                #region Timbrado de Xml y agregacion de Xml Timbrado

                // Reloads the signed file so the certifier receives the signed document, not the
                // unsigned one still held in memory.
                xDoc = new XmlDocument();
                xDoc.Load(sPathFacturaFirmada);
                TerceroCertificadorFE oTercCert;
                // TerceroCertificador selects one of two certifier implementations, compared after
                // trimming and upper-casing. An absent node or any other value returns 20005
                // before anything is sent.
                if (xDocFEIdXEmpresaConfig.DocumentElement.SelectSingleNode("FACTURAMX/TerceroCertificador") != null)
                {
                    switch (xDocFEIdXEmpresaConfig.DocumentElement.SelectSingleNode("FACTURAMX/TerceroCertificador").InnerText.Trim().ToUpper())
                    {
                        case "FOLIOSDIGITALES":
                            oTercCert = new FoliosDigitales(this.gsIdkatios, sTimbradoUsuario, sTimbradoPassword, sFolioFactura);
                            break;

                        case "MASTEREDI":
                            oTercCert = new Masteredi(this.gsIdkatios, sTimbradoUsuario, sTimbradoPassword);
                            break;

                        default:
                            oContenedorRespuestas = new XmlDocument();
                            oContenedorRespuestas.LoadXml("<RESPUESTA>" +
                                                        "<ERROR>" + 20005 + "</ERROR>" +
                                                        "<DESCRIPCION>Error retomando nodo TerceroCertificador</DESCRIPCION>" +
                                                    "</RESPUESTA>");
                            return oContenedorRespuestas;
                    }
                }
                else {
                    oContenedorRespuestas = new XmlDocument();
                    oContenedorRespuestas.LoadXml("<RESPUESTA>" +
                                                "<ERROR>" + 20005 + "</ERROR>" +
                                                "<DESCRIPCION>Error retomando nodo TerceroCertificador</DESCRIPCION>" +
                                            "</RESPUESTA>");
                    return oContenedorRespuestas;
                }
                // TimbrarCFD answers with a RESPUESTA. ERROR "0" means stamped, and
                // XDocElectronico then gives the stamped document; any other code is returned to
                // the caller unchanged.
                oContenedorRespuestas = oTercCert.TimbrarCFD(xDoc);
                if (oContenedorRespuestas.SelectSingleNode("RESPUESTA/ERROR").InnerText == "0")
                {
                    xDocTimbrado = oTercCert.XDocElectronico();
                    // Saved before any changes; the next step reloads from this file.
                    xDocTimbrado.Save(sPathFacturaTimbrado);
                }
                else {
                    return oContenedorRespuestas;
                }

                //Modificar Xml para insertar Tag Timbrado en Addenda.
                xDocTimbrado.Load(sPathFacturaTimbrado);
                // The Addenda is appended after stamping and carries the IdM3 in a
                // TicketRelacionado element that has no namespace. The file is then saved again
                // with it.
                var oNodeAddenda = xDocTimbrado.DocumentElement.AppendChild(xDocTimbrado.CreateElement(sPrefix, "Addenda", sTestNamespace));
                XmlNode oNodeTimbrado = oNodeAddenda.AppendChild(xDocTimbrado.CreateElement("TicketRelacionado"));
                xAttClass = xDocTimbrado.CreateAttribute("Ticket");
                xAttClass.InnerText = oM3Procesos.IdM3.Trim();
                oNodeTimbrado.Attributes.Append(xAttClass);
                xDocTimbrado.Save(sPathFacturaTimbrado);
                #endregion

                #region Transformacion de Xml a Pdf

                //Modificar Xml para retirar namespaces de comprobante, emisor....
                xDocTimbrado.LoadXml(xDocTimbrado.OuterXml.Replace("cfdi:", "").Replace("tfd:", ""));
                // First version of the prefix-free file; it is overwritten below once helper nodes
                // are added.
                xDocTimbrado.Save(sPathFacturaTimbradoSinNs);

                //Llenando el documento Electronico a devolver por el function
                xDocElectronicoGenerado = xDocTimbrado;

                //Agregando Tag de apoyo para PDF
                oNodeTimbrado = xDocTimbrado.DocumentElement.AppendChild(xDocTimbrado.CreateElement("Adicionales"));
                // Looks up the UsoCFDI description by matching CODIGO text and going to its
                // parent. A missing entry makes ParentNode throw, and the method returns 20001
                // although stamping already succeeded.
                xAttClass = xDocTimbrado.CreateAttribute("DescUsoCFDI"); xAttClass.InnerText = xDocFEIdXEmpresaConfig.DocumentElement.SelectSingleNode("CFDI/CFDI/CODIGO[text() = '" + sUsoCFDI + "']").ParentNode.SelectSingleNode("DESCRIPCION").InnerText.Trim(); oNodeTimbrado.Attributes.Append(xAttClass);
                xAttClass = xDocTimbrado.CreateAttribute("DescRegimenFiscal"); xAttClass.InnerText = xDocFEIdXEmpresaConfig.DocumentElement.SelectSingleNode("FACTURAMX/DescRegimenFiscal").InnerText.Trim(); oNodeTimbrado.Attributes.Append(xAttClass);
                // Amount in words from the stamped Total attribute, e.g. 1160.50 gives the Spanish
                // words followed by " PESOS 50/100 M.N.".
                xAttClass = xDocTimbrado.CreateAttribute("ValorLetras"); xAttClass.InnerText = precioNetoALetras_MX(double.Parse(xDocTimbrado.DocumentElement.Attributes.GetNamedItem("Total").InnerText.Trim())); oNodeTimbrado.Attributes.Append(xAttClass);
                xAttClass = xDocTimbrado.CreateAttribute("DireccionTienda"); xAttClass.InnerText = getDireccionTienda(oM3Ubicacion); oNodeTimbrado.Attributes.Append(xAttClass);
                // PDF labels join code and description with " - ", e.g. PUE gives "PUE - Pago en
                // una sola exhibición".
                xAttClass = xDocTimbrado.CreateAttribute("FormaPago"); xAttClass.InnerText = jFETipoPago["IdPagFe"].ToString() + " - " + jFETipoPago["Descripcion"].ToString(); oNodeTimbrado.Attributes.Append(xAttClass);
                xAttClass = xDocTimbrado.CreateAttribute("MetodoPago"); xAttClass.InnerText = idMetodoPago[0] + " - " + idMetodoPago[1]; oNodeTimbrado.Attributes.Append(xAttClass);

                //substituyendo model con la info de proceso M3
                oNodeTimbrado = xDocTimbrado.DocumentElement.AppendChild(xDocTimbrado.CreateElement("PathDocs"));
                oNodeTimbrado.InnerText = (gsPathBase + "\\Docs\\" + gsIdkatios + "\\").Replace("\\", "/");
                oNodeTimbrado = xDocTimbrado.DocumentElement.AppendChild(xDocTimbrado.CreateElement("PathImagenes"));
                oNodeTimbrado.InnerText = (gsPathBase + "\\Images\\" + gsIdkatios + "\\").Replace("\\", "/");
                oNodeTimbrado = xDocTimbrado.DocumentElement.AppendChild(xDocTimbrado.CreateElement("PathCodigoQR"));
                oNodeTimbrado.InnerText = sPathPngFacturaE.Replace("\\", "/");

                XmlDocument xDocTmpObj = new XmlDocument();
                // Serializes the whole process model with XmlSerializer into memory, so the report
                // can read ticket data next to the stamped fields.
                XmlSerializer xmlObjS = new XmlSerializer(oM3Procesos.GetType());
                using (MemoryStream stream = new MemoryStream())
                {
                    xmlObjS.Serialize(stream, oM3Procesos);
                    stream.Flush();
                    // Serialize leaves the stream at its end, so it is rewound here; otherwise the
                    // load would find no content.
                    stream.Seek(0, SeekOrigin.Begin);
                    xDocTmpObj.Load(stream);
                }
                // ImportNode copies the serialized tree into the stamped document, because
                // appending a node owned by another document directly would throw.
                xDocTimbrado.DocumentElement.AppendChild(xDocTimbrado.ImportNode(xDocTmpObj.DocumentElement, true));


                // Adds IdProducto to each Concepto by position and returns the same document
                // object.
                xDocTimbrado = this.agregarIdProductoToXml(oM3Procesos, xDocTimbrado);
                // Overwrites the prefix-free file, so it now also holds the helper nodes and the
                // serialized model.
                xDocTimbrado.Save(sPathFacturaTimbradoSinNs);
                // The JSON is both written next to the XML files and passed to the report.
                jsonData = ogConvertJSON.convertXMLToJson(xDocTimbrado);

                System.IO.File.WriteAllText((sPathGeneracionFactura + sNombreXmlFactura + "-Data.json"), jsonData);

                // Only a report response with an ERROR element whose text is not "0" counts as
                // failure; a response without ERROR counts as success.
                oContenedorRespuestas = ogRNStimulsoft.generate_html_from_report(accionReporte, jsonData, sPathFacturaEPdf);
                if (oContenedorRespuestas.DocumentElement.SelectSingleNode("ERROR") != null && oContenedorRespuestas.DocumentElement.SelectSingleNode("ERROR").InnerText != "0")
                {
                    return oContenedorRespuestas;
                }
                #endregion

                // Success response with ERROR 0, an empty description and the UUID read from the
                // prefix-free TimbreFiscalDigital.
                oContenedorRespuestas = new XmlDocument();
                oContenedorRespuestas.LoadXml("<RESPUESTA>" +
                                                "<ERROR>" + 0 + "</ERROR>" +
                                                "<DESCRIPCION></DESCRIPCION>" +
                                            "</RESPUESTA>");
                oNodeTimbrado = oContenedorRespuestas.DocumentElement.AppendChild(oContenedorRespuestas.CreateElement("UUID"));
                oNodeTimbrado.InnerText = xDocTimbrado.DocumentElement.SelectSingleNode("Complemento/TimbreFiscalDigital/@UUID").InnerText.Trim();

            }
            catch (Exception ex)
            {
                // Builds error 20001 with the exception message. The ref document keeps whatever
                // was assigned to it before the failure.
                oContenedorRespuestas = new XmlDocument();
                oContenedorRespuestas.LoadXml("<RESPUESTA>" +
                                                    "<ERROR>" + 20001 + "</ERROR>" +
                                                    "<DESCRIPCION>ERROR NO CONTROLADO EN GeneraFacturaElectronica | " + ex.Message + "</DESCRIPCION>" +
                                                "</RESPUESTA>");
                return oContenedorRespuestas;
            }
            return oContenedorRespuestas;

        }

        /// <summary>
        /// retorna el valor del atributo en el nodo FACTURAMX/CodigoPostalUbi[@ubicacion] en caso de que exista este nodo.
        /// si la ubicacion no se encuentra en CodigoPostalUbi se regresará el codigo postal default de FACTURAMX/CodigoPostal
        /// </summary>
        /// <param name="xDocFEIdXEmpresaConfig">El XmlDocumento con la configuracion XMLConfig de FEIdXEmpresa</param>
        /// <param name="idUbicacion">Ubicacion para la cual se busca el codPostal</param>
        /// <returns></returns>
        private string getValorCodPostal(XmlDocument xDocFEIdXEmpresaConfig, string idUbicacion)
        {
            // The default CodigoPostal is read first, then a CodigoPostalUbi whose ubicacion
            // attribute equals the location id overrides it. With default A and an entry for
            // location 7 holding B, location 7 gets B and location 8 gets A; with neither, the
            // result is empty text.
            string sCodigoPostal = "";

            if (xDocFEIdXEmpresaConfig.DocumentElement.SelectSingleNode("FACTURAMX/CodigoPostal") != null)
            {
                sCodigoPostal = (xDocFEIdXEmpresaConfig.DocumentElement.SelectSingleNode("FACTURAMX/CodigoPostal").InnerText.Trim());
            }

            if (xDocFEIdXEmpresaConfig.DocumentElement.SelectNodes("FACTURAMX/CodigoPostalUbi").Count > 0)
            {
                // The match is an exact text comparison inside an XPath built by concatenation.
                if (xDocFEIdXEmpresaConfig.DocumentElement.SelectSingleNode("FACTURAMX/CodigoPostalUbi[@ubicacion='" + idUbicacion + "']") != null)
                {
                    sCodigoPostal = (xDocFEIdXEmpresaConfig.DocumentElement.SelectSingleNode("FACTURAMX/CodigoPostalUbi[@ubicacion='" + idUbicacion + "']").InnerText.Trim());
                }
            }
            return sCodigoPostal;
        }

        /// <summary>
        /// Genera el nodo del pedimento nueve digitos
        /// </summary>
        /// <param name="xNodeConcepto">Nodo concepto para agregar pedimentos</param>
        /// <param name="xDocFacturaElectronica">XmlDocument en el cual se generaran los pedimentos</param>
        /// <param name="sPrefix">Prefix para crear los nodos</param>
        /// <param name="sTestNamespace">Namespace de las facturas electronicas</param>
        /// <param name="oReferencia">Nodo referencia que contiene los datos del pedimento</param>
        /// <param name="oM3Procesos"> referencia del Proceso m3 que contiene los datos para mostrarse en el pedimento-cantidad-tipoConcepto-ubicacion </param>

        private void crearNodoPedimento(ref XmlNode xNodeConcepto, ref XmlDocument xDocFacturaElectronica, string sPrefix, string sTestNamespace, M3PEncItems oReferencia, M3Procesos oM3Procesos)
        {
            XmlAttribute xAttClass;
            XmlNode oNodeInformacionAduanera;
            // A new business object is created per call, so every Concepto triggers its own
            // lookup.
            RNM3 ogRNM3 = new RNM3(this.gsIdkatios, "", "");
            // Queries the NUMPED value for the item's product and lot at the process Ubic1
            // location. The text "0" means there is none, and no element is added.
            string conceptoBusqueda = ogRNM3.GetConceptoM3SaldosItemUb(oM3Procesos.Ubic1.ToString(), oReferencia.IdProducto, oReferencia.Lote, "NUMPED");
            if (conceptoBusqueda != "0")
            {
                // InformacionAduanera is appended as the last child of the Concepto, after any
                // Impuestos, with the returned value as NumeroPedimento.
                oNodeInformacionAduanera = xNodeConcepto.AppendChild(xDocFacturaElectronica.CreateElement(sPrefix, "InformacionAduanera", sTestNamespace));
                xAttClass = xDocFacturaElectronica.CreateAttribute("NumeroPedimento"); xAttClass.InnerText = conceptoBusqueda; oNodeInformacionAduanera.Attributes.Append(xAttClass);


            }

        }

        /// <summary>
        /// Agrega el atributo IdProducto en el xml de la factura y nota de credito. Agregar a este método siguiendo el patrón utilizado por cada producto
        /// que se desee agregar información en el xml
        /// </summary>
        /// <param name="oM3Procesos"></param>
        /// <param name="xDocFacturaElectronica"></param>
        /// <returns>XmlDocument con el atributo IdProducto</returns>
        public XmlDocument agregarIdProductoToXml(M3Procesos oM3Procesos, XmlDocument xDocFacturaElectronica)
        {
            // indx pairs the n-th filtered item with the n-th child of Comprobante/Conceptos. This
            // relies on the prefixes having been stripped and on Conceptos having been built from
            // the same filter in the same order. If there are more filtered items than child
            // nodes, ChildNodes returns null and the Attributes access throws.
            XmlAttribute xAttClass; int indx = 0;
            /* No se puede iterar directo en el listado M3ENC con un foreach porque no toma en consideración el xDocFacturaElectronica.ImportNode() que en el canasto son 
                    4 renglones y en M3ENC son 5 productos, en impresión se sacan los RegalAgregado ==true*/
            foreach (M3PEncItems enc in this.filtrarListaM3Enc(oM3Procesos.M3ENC))
            {
                XmlNode oNodeConcepto = xDocFacturaElectronica.SelectSingleNode("Comprobante/Conceptos").ChildNodes[indx];

                xAttClass = xDocFacturaElectronica.CreateAttribute("IdProducto");
                xAttClass.InnerText = enc.IdProducto;
                oNodeConcepto.Attributes.Append(xAttClass);
                indx++;
            }
            return xDocFacturaElectronica;
        }

        /// <summary>
        /// Filtra la lista de M3Enc con la finalidad de retomar los productos que son validos e imprimibles.
        /// (Si el producto cuenta con cantidad mayor a 0, si el producto cuenta con un subtotal mayor a 0 y si no es un detalle de promocion por combo - Es decir si esProdPromoComb = False)
        /// </summary>
        /// <param name="listaEntrante"></param>
        /// <returns>M3ENC filtrado de acuerdo a sus atributos de cantidad y su subtotal mayor a cero</returns>
        public List<M3PEncItems> filtrarListaM3Enc(List<M3PEncItems> listaEntrante)
        {
            // Keeps an item only when CANTIDAD > 0, SUBTOTAL > 0 and ESPRODPROMOCOMBO is missing
            // or reads false in any letter case. For example, CANTIDAD 1 with SUBTOTAL 0 is
            // dropped, and ESPRODPROMOCOMBO "TRUE" is dropped. A missing CANTIDAD or SUBTOTAL
            // throws. FindAll returns a new list of the same item objects, so changes made through
            // it reach the model.
            return listaEntrante.FindAll(enc => double.Parse(enc.DetalleItems.Find(x => x.NombreConcepto == "CANTIDAD").Valor, CultureInfo.InvariantCulture) > 0
                          && double.Parse(enc.DetalleItems.Find(x => x.NombreConcepto == "SUBTOTAL").Valor, CultureInfo.InvariantCulture) > 0
                          && (enc.DetalleItems.Find(x => x.NombreConcepto == "ESPRODPROMOCOMBO") == null || enc.DetalleItems.Find(x => x.NombreConcepto == "ESPRODPROMOCOMBO").Valor.ToUpperInvariant() == "FALSE"));
        }


        /// <summary>
        /// Función para ajustar los valores que no dieron coherencia entre el total de los conceptos y el total de los totales
        /// Se está ajustando el total de impuestos ya que no coinciden con el total reflejado en el neto.
        /// Será necesario agregar los impuestos de M3Generales ya que en el caso de no tener impuestos no es posible ajustarlo.
        /// </summary> 
        /// <param name="oM3Procesos">Es el objeto del ticket a validar si cumplira con los decimales</param>
        /// <returns>Regresa el oM3Procesos ajustado</returns>
        public M3Procesos ajustadorValoresCFDI(M3Procesos oM3Procesos)
        {
            // Raw, unrounded sum of the tax values over the filtered items.
            double dImpTotal = 0.0;
            foreach (M3PEncItems enc in this.filtrarListaM3Enc(oM3Procesos.M3ENC))
            {
                foreach (M3PImpuesto imp in enc.M3PImpuestos)
                {
                    dImpTotal += imp.Valor;
                }

            }

            // Gap between ValorNeto and SubTotal plus taxes minus discounts, rounded to three
            // decimals so floating-point noise counts as zero. ValorNeto 116.00, Valor 100.00,
            // taxes 15.99 and no discount give a gap of 0.01.
            double dDifTotalCalculado = Math.Round((oM3Procesos.ValorNeto - (oM3Procesos.Valor + dImpTotal - this.GetDto(oM3Procesos))), 3);
            if (dDifTotalCalculado != 0)
            {
                // With taxes present one tax moves; without taxes a discount moves instead. Either
                // way a single 0.01 step is applied, whatever the size of the gap.
                if (dImpTotal > 0)
                {
                    ajustadorDeImpuestos(dDifTotalCalculado, ref oM3Procesos);
                }
                else
                {
                    ajustadorDeDescuentos(dDifTotalCalculado, ref oM3Procesos);
                }
            }
            return oM3Procesos;
        }

        /// <summary>
        /// Función para completar los impuestos que no sean retomados por M3WEBMOB y que sí tengan que mostrarse en la FE
        /// para esto se debe configurar en el xDocImpresion de M3Generales = Importes.xml para que este retome los impuestos necesarios
        /// en caso de que no tenga impuestos por agregar el proceso continúa igual
        /// </summary>
        /// <param name="xImpuestosM3Generales">Objeto de impuestos reflejado de M3Generales que muestra todos los posibles impuestos a mostrarse en ticket</param>
        /// <param name="m3PImpuestos">objeto de impuestos propio de los conceptos de un ticket, el cual podria no contener algún impuesto</param>
        /// <param name="precioBase">objeto del Ticket referente a los precios base del item</param>
        /// <returns>Regresa la lista completa de los impuestos, por mínimo regresará una lista vacía si no se sobreescribe al pasar por la slista completa de los impuestos</returns>
        private List<M3PImpuesto> completarImpuestos(XmlDocument xImpuestosM3Generales, List<M3PImpuesto> m3PImpuestos, double precioBase)
        {
            // Runs only when the document root is IMPUESTOS with children; otherwise the list is
            // returned untouched.
            if (xImpuestosM3Generales.SelectSingleNode("IMPUESTOS") != null && xImpuestosM3Generales.SelectSingleNode("IMPUESTOS").HasChildNodes)
            {
                // Each default IMPUESTO is matched by CodImpuesto. A missing code is added with
                // Porcentaje 0, Valor 0 and the current base, while a found one makes its own Base
                // the base for codes added after it. With defaults IVA16 then IEPS and an item
                // holding IVA16 on base 80, IEPS is added on 80; listed the other way round, IEPS
                // takes PRECIOTOTALBASE.
                foreach (XmlNode imp in xImpuestosM3Generales.SelectNodes("IMPUESTOS/IMPUESTO"))
                {
                    // Every IMPUESTO element needs a CodImpuesto attribute, or Value on null
                    // throws.
                    var codImpuesto = imp.Attributes["CodImpuesto"].Value;
                    var reg = m3PImpuestos.Find(x => x.CodImpuesto == codImpuesto);
                    if (reg == null)
                    {
                        reg = new M3PImpuesto();
                        reg.CodImpuesto = codImpuesto;
                        reg.Base = precioBase;
                        reg.Porcentaje = 0;
                        reg.Valor = 0;
                        // The caller's list is modified in place and also returned.
                        m3PImpuestos.Add(reg);
                    }
                    else
                    {
                        precioBase = reg.Base;
                    }
                }
            }
            return m3PImpuestos;
        }

        /// <summary>
        /// Funcion que ajusta los impuestos del ticket para que de coherencia con la diferencia calculada de acuerdo a los decimales
        /// </summary>
        /// <param name="dDiferenciaConTotal">Numero de decimales a sumar la el total de impuestos</param>
        /// <param name="oM3Procesos">Lista del ticket en donde serán ajustados los impuestos</param>
        private void ajustadorDeImpuestos(double dDiferenciaConTotal, ref M3Procesos oM3Procesos)
        {
            // Changes only the first tax of the first filtered item that has any tax, then stops.
            // Items with an empty tax list are passed over because the inner loop never sets the
            // flag.
            Boolean modificador = false;
            foreach (M3PEncItems enc in this.filtrarListaM3Enc(oM3Procesos.M3ENC))
            {
                foreach (M3PImpuesto imp in enc.M3PImpuestos)
                {
                    // A positive gap raises the tax value by 0.01; a negative one lowers it by
                    // 0.01.
                    if (dDiferenciaConTotal > 0)
                    {
                        imp.Valor = imp.Valor + 0.01;
                    }
                    else
                    {
                        imp.Valor = imp.Valor - 0.01;
                    }
                    // Base is recomputed from the new value and the rate: 15.99 raised to 16.00 at
                    // 0.16 gives Base 100.00.
                    imp.Base = imp.Valor / imp.Porcentaje;
                    modificador = true;
                    break;
                }
                if (modificador){
                        break;
                }
            }
        }

        /// <summary>
        /// Función que ajusta los descuentos del ticket para que de coherencia con la diferencia calculada de acuerdo a los decimales
        /// </summary>
        /// <param name="dDiferenciaConTotal"></param>
        /// <param name="oM3Procesos"></param>
        private void ajustadorDeDescuentos(double dDiferenciaConTotal, ref M3Procesos oM3Procesos)
        {
            // Moves the discount of the first filtered item whose TOTALPROMO is above zero, then
            // stops. If no item has a discount, nothing changes.
            foreach (M3PEncItems enc in this.filtrarListaM3Enc(oM3Procesos.M3ENC))
            {
                var descuento = enc.DetalleItems.Find(d => d.NombreConcepto == "TOTALPROMO");

                // Parsing and formatting here use the current culture, not the invariant culture
                // used elsewhere.
                if (descuento != null && double.Parse(descuento.Valor) > 0)
                {//Ajustando descuento
                    // A positive gap means the total falls short, so the discount shrinks by 0.01;
                    // a negative gap grows it.
                    if (dDiferenciaConTotal > 0)
                    {
                        descuento.Valor = (double.Parse(descuento.Valor) - 0.01).ToString();
                    }
                    else
                    {
                        descuento.Valor = (double.Parse(descuento.Valor) + 0.01).ToString();
                    }
                    break;
                }
            }
        }

        /// <summary>
        /// Obtiene del Objeto oM3Procesos el total de impuestos en los productos
        /// </summary>
        /// <param name="oM3Procesos">Objeto M3Procesos a calcular</param>
        /// <returns>Total de impuestos sumados en los productos</returns>
        public double GetTotalImpuestos(M3Procesos oM3Procesos)
        {
            // Sums the tax values of all items, not only filtered ones, and rounds by formatting
            // to two decimals and parsing back: 8.954 plus 1.6 gives 10.55. Any exception, such as
            // a null tax list, yields 0.
            double dTotImpuesto;
            try
            {
                double dImp = 0;
                oM3Procesos.M3ENC.ForEach(enc =>
                {
                    enc.M3PImpuestos.ForEach(imp =>
                    {
                        dImp += imp.Valor;
                    });
                });
                dTotImpuesto = double.Parse(dImp.ToString("0.00", CultureInfo.InvariantCulture), CultureInfo.InvariantCulture);
            }
            catch
            {
                dTotImpuesto = 0.0;
            }
            return dTotImpuesto;
        }

        /// <summary>
        /// Obtiene del Objeto oM3Procesos el Subtotal de los productos
        /// </summary>
        /// <param name="oM3Procesos">Objeto M3Procesos a calcular</param>
        /// <returns>Subtotal de los productos</returns>
        public double GetSumaSubTotales(M3Procesos oM3Procesos)
        {
            // Sums SUBTOTAL over every item without filtering, parsing with the current culture,
            // and rounds to two decimals. A missing entry or a parse failure yields 0.
            double dSubTotal;
            try
            {
                double dSubTot = 0;
                oM3Procesos.M3ENC.ForEach(enc =>
                {
                    dSubTot += double.Parse(enc.DetalleItems.Find(x => x.NombreConcepto == "SUBTOTAL").Valor);
                });
                dSubTotal = Math.Round(dSubTot, 2);
            }
            catch
            {
                dSubTotal = 0.0;
            }
            return dSubTotal;
        }

        /// <summary>
        /// Obtiene el total de descuentos en el objeto oM3Procesos
        /// </summary>
        /// <param name="oM3Procesos">Objeto M3Procesos a calcular</param>
        /// <returns>Total de descuentos sumados en los productos</returns>
        public double GetDto(M3Procesos oM3Procesos)
        {
            double dTotDto;
            try
            {
                double dDto = 0;
                // This iterates only the items kept by filtrarListaM3Enc, the same ones that
                // become a Concepto.
                this.filtrarListaM3Enc(oM3Procesos.M3ENC).ForEach(enc =>
                {
                    // Each item discount is rounded before summing, so the header matches the
                    // Concepto attributes. Two discounts of 0.333 give 0.33 + 0.33 = 0.66, whereas
                    // rounding the raw sum 0.666 would give 0.67.
                    dDto += double.Parse(GetDtoPrd(enc).ToString("0.00", CultureInfo.InvariantCulture), CultureInfo.InvariantCulture);
                });
                dTotDto = Math.Round(dDto, 2);
            }
            catch
            {
                // Any exception makes the total 0 instead of propagating.
                dTotDto = 0.0;
            }
            return dTotDto;
        }

        /// <summary>
        /// Obtiene el descuento de un solo producto
        /// </summary>
        /// <param name="oReferencia">Producto a calcular</param>
        /// <returns>Descuento del parámetro</returns>
        public double GetDtoPrd(M3PEncItems oReferencia)
        {
            double dDto;
            try
            {
                // A missing TOTALPROMO or SUBTOTAL entry throws inside the try, and the discount
                // is then 0.
                double dTotProm = double.Parse(oReferencia.DetalleItems.Find(x => x.NombreConcepto == "TOTALPROMO").Valor, CultureInfo.InvariantCulture);
                double dSubtotProm = double.Parse(oReferencia.DetalleItems.Find(x => x.NombreConcepto == "SUBTOTAL").Valor, CultureInfo.InvariantCulture);
                // Cap: the discount never exceeds the item subtotal.
                if (dTotProm > dSubtotProm)
                {
                    dTotProm = dSubtotProm;
                }
                dDto = dTotProm;
            }
            catch
            {
                dDto = 0.0;
            }
            return dDto;
        }

        /// <summary>
        /// Retomar el valorUnitario del item, ya que este M3 no lo regresa en el DetalleItems
        /// </summary>
        /// <param name="oReferencia">contiene los datos necesarios para formar el nodo en cuestión</param>
        /// <returns>Regresa el valorUnitario del item</returns>
        public double getValorUnitarioPrd(M3PEncItems oReferencia)
        {
            double dValorUnitario;
            try
            {
                // SUBTOTAL divided by CANTIDAD; missing entries or parse failures give 0. A zero
                // quantity does not throw for doubles but yields infinity or NaN, and the filter
                // keeps such items out of the Conceptos built in this class.
                dValorUnitario = double.Parse(oReferencia.DetalleItems.Find(x => x.NombreConcepto == "SUBTOTAL").Valor, CultureInfo.InvariantCulture) /
                                       double.Parse(oReferencia.DetalleItems.Find(x => x.NombreConcepto == "CANTIDAD").Valor, CultureInfo.InvariantCulture);
            }
            catch
            {
                dValorUnitario = 0.0;
            }
            return dValorUnitario;
        }

        /// <summary>
        /// Función que genera facturas electronicas de tipo Nota de Crédito
        /// el tipoComprobante E será retornara Comprobante donde TipoDeComprobante="E" (Egreso) Y el nodo cfdi:Relacionados vendrá con el atributo TipoRelacion = "01"
        /// </summary>
        /// <param name="oM3Procesos">Objeto que contiene cargado el proceso M3 sobre el que se quiere generar una CFDI</param>
        /// <param name="oM3Ubicacion">Objeto que contiene cargado la ubicación de la que se quiere generar una CFDI</param>
        /// <param name="sTipoComprobante">Tipo de comprobante,en este caso será siempre E</param>
        /// <param name="xDocInfoReceptor">XML donde vendra el RFC, Nombre y Uso del comprobante</param>
        /// <param name="xDocElectronicoGenerado">Aqui se regresará el XmlDocument ya timbrado</param>
        /// <param name="sUUIDentificador">UUID del documento relacionado (Default vacío)</param>
        /// <param name="bGeneraGlobal">Define si la factura será global, Global = true Global = false si se ocupa el parametro</param>
        /// <param name="sFEFormaPago">Forma Pago default, para </param>
        /// <returns>oContendorRespuestas en XmlDocument donde si el XML regresado no tiene nodo ERROR quiere decir que no hubo error</returns>
        public XmlDocument GeneraNotaCreditoElectronica(M3Procesos oM3Procesos, M3Ubicacion oM3Ubicacion, string sTipoComprobante, XmlDocument xDocInfoReceptor, ref XmlDocument xDocElectronicoGenerado, string sUUIDentificador, string accionReporte,
            bool bGeneraGlobal = false, string sFEFormaPago = "")
        {
            // Report service for the final PDF step, as in the invoice path.
            ServGenerales.Negocio.RNStimulsoft.RNStimulsoft ogRNStimulsoft = new ServGenerales.Negocio.RNStimulsoft.RNStimulsoft(this.gsIdkatios);
            ConvertJson ogConvertJSON = new ConvertJson();
            string jsonData;
            XmlDocument oContenedorRespuestas = new XmlDocument();
            RNDiario ogRNDiario;
            XmlDocument xDocFEIdXEmpresaConfig;
            XmlDocument xDocInfoEmpresa;
            XmlDocument xDoc;
            XmlDocument xDocTimbrado;
            XmlDocument xDocElectronico;

            // As in the invoice path, any exception becomes 20001 with the exception message.
            try
            {
                ogRNDiario = new RNDiario(gsIdkatios);
                #region Cargado de variables en Xmls generales
                xDocFEIdXEmpresaConfig = new XmlDocument();
                // Credit notes read every series value from the TRX "E" entry.
                xDocFEIdXEmpresaConfig.LoadXml(oM3Ubicacion.FESeries.Find(x => x.TRX == "E").FEIdXEmpresa.XMLConfig.Trim());
                xDocInfoEmpresa = new XmlDocument();
                xDocInfoEmpresa.LoadXml(oM3Ubicacion.FESeries.Find(x => x.TRX == "E").FEIdXEmpresa.xDocumentos.Trim());
                string sTimbradoUsuario = xDocFEIdXEmpresaConfig.DocumentElement.SelectSingleNode("FACTURAMX/TimbradoUsuario").InnerText.Trim();
                string sTimbradoPassword = xDocFEIdXEmpresaConfig.DocumentElement.SelectSingleNode("FACTURAMX/TimbradoClave").InnerText.Trim();
                string sCodigoPostal = string.Empty;
                string sComplemento = string.Empty;
                string sDateTimeZoneId = xDocFEIdXEmpresaConfig.DocumentElement.SelectSingleNode("FACTURAMX/DateTimeZoneId").InnerText.Trim();
                string sCertificadoClave = xDocFEIdXEmpresaConfig.DocumentElement.SelectSingleNode("FACTURAMX/CertificadoClave").InnerText.Trim();
                string sFolioFactura = oM3Ubicacion.IDUbicacion + "-" + oM3Ubicacion.FESeries.Find(x => x.TRX == "E").Folio.ToString();
                #endregion

                #region Ajustador de UUID
                if (bGeneraGlobal == false) //en generacion de FacturaGlobal no será requerido el uuid (subverta)
                {
                    // With no UUID passed, the original ticket is found through the dynamic field
                    // _IdM3Retomado and its daily extras are loaded. The UUID is read from the
                    // DiarioAdicionales entry whose Atributo is UUID.
                    if (sUUIDentificador.Equals(string.Empty))
                    {
                        XmlDocument xDocUDD = null;
                        if (oM3Procesos.lM3PDinamicas.Find(x => x.Nombre == "_IdM3Retomado") != null)
                        {
                            xDocUDD = ogRNDiario.GetFeAdicionalesDiario(oM3Procesos.lM3PDinamicas.Find(x => x.Nombre == "_IdM3Retomado").Valor);

                            if (xDocUDD != null)
                            {
                                if (xDocUDD.DocumentElement.SelectSingleNode("DiarioAdicionales[@Atributo='UUID']/@Valor") != null)
                                    sUUIDentificador = xDocUDD.DocumentElement.SelectSingleNode("DiarioAdicionales[@Atributo='UUID']/@Valor").InnerText.Trim();
                            }
                            else
                            {
                                // A null result for an existing _IdM3Retomado returns 20004 naming
                                // that IdM3.
                                oContenedorRespuestas = new XmlDocument();
                                oContenedorRespuestas.LoadXml("<RESPUESTA>" +
                                                                    "<ERROR>" + 20004 + "</ERROR>" +
                                                                    "<DESCRIPCION>ERROR generando NC, Error al cargar informacion de AdicionalesDiario - IdM3-" + oM3Procesos.lM3PDinamicas.Find(x => x.Nombre == "_IdM3Retomado").Valor + "</DESCRIPCION>" +
                                                                "</RESPUESTA>");
                                return oContenedorRespuestas;
                            }
                        }
                    }
                    // The UUID is still empty when there is no _IdM3Retomado field or the extras
                    // lack a UUID entry. Both cases return 20004 before any file is written.
                    if (sUUIDentificador.Equals(string.Empty))
                    {
                        oContenedorRespuestas = new XmlDocument();
                        oContenedorRespuestas.LoadXml("<RESPUESTA>" +
                                                            "<ERROR>" + 20004 + "</ERROR>" +
                                                            "<DESCRIPCION>ERROR generando NC Electronica, NO se encuentra información del UUID de la transacción origen</DESCRIPCION>" +
                                                        "</RESPUESTA>");
                        return oContenedorRespuestas;
                    }
                }
                #endregion

                #region Proceso de inserción de información en Xml
                /// <cfdi:Comprobante 
                ///     xmlns:cfdi="http://www.sat.gob.mx/cfd/3" 
                ///     xmlns:xsi="http://www.w3.org/2001/XMLSchema-instance" 
                ///     xsi:schemaLocation="http://www.sat.gob.mx/cfd/3 http://www.sat.gob.mx/sitio_internet/cfd/3/cfdv33.xsd"
                ///>
                xDoc = new XmlDocument();
                xDoc.AppendChild(xDoc.CreateXmlDeclaration("1.0", "UTF-8", string.Empty));
                string sPrefix = "cfdi";
                string sTestNamespace = "http://www.sat.gob.mx/cfd/3";
                XmlNode oNodeComprobante = xDoc.AppendChild(xDoc.CreateElement(sPrefix, "Comprobante", sTestNamespace));
                XmlAttribute xAttClass = xDoc.CreateAttribute("Version");
                xAttClass.InnerText = "3.3";
                oNodeComprobante.Attributes.Append(xAttClass);
                xAttClass = xDoc.CreateAttribute("Serie");
                xAttClass.InnerText = oM3Ubicacion.FESeries.Find(x => x.TRX == "E").Serie.Trim();
                oNodeComprobante.Attributes.Append(xAttClass);
                xAttClass = xDoc.CreateAttribute("Folio");
                xAttClass.InnerText = oM3Ubicacion.FESeries.Find(x => x.TRX == "E").Folio.ToString();
                oNodeComprobante.Attributes.Append(xAttClass);
                xAttClass = xDoc.CreateAttribute("Fecha");
                // Credit notes always use the current time in the configured zone; this path has
                // no date override.
                xAttClass.InnerText = string.Format("{0:s}", TimeZoneInfo.ConvertTime(DateTimeOffset.UtcNow, TimeZoneInfo.FindSystemTimeZoneById(sDateTimeZoneId)));
                oNodeComprobante.Attributes.Append(xAttClass);
                xAttClass = xDoc.CreateAttribute("Sello");
                xAttClass.InnerText = "";
                oNodeComprobante.Attributes.Append(xAttClass);
                xAttClass = xDoc.CreateAttribute("NoCertificado");
                xAttClass.InnerText = oM3Ubicacion.FESeries.Find(x => x.TRX == "E").FEIdXEmpresa.Certificado.Trim();
                oNodeComprobante.Attributes.Append(xAttClass);
                xAttClass = xDoc.CreateAttribute("Certificado");
                xAttClass.InnerText = "";
                oNodeComprobante.Attributes.Append(xAttClass);
                xAttClass = xDoc.CreateAttribute("SubTotal");
                xAttClass.InnerText = oM3Procesos.Valor.ToString("0.00", CultureInfo.InvariantCulture);
                oNodeComprobante.Attributes.Append(xAttClass);
                xAttClass = xDoc.CreateAttribute("Total");
                xAttClass.InnerText = oM3Procesos.ValorNeto.ToString("0.00", CultureInfo.InvariantCulture);
                oNodeComprobante.Attributes.Append(xAttClass);
                xAttClass = xDoc.CreateAttribute("Descuento");
                xAttClass.InnerText = this.GetDto(oM3Procesos).ToString("0.00", CultureInfo.InvariantCulture);
                oNodeComprobante.Attributes.Append(xAttClass);
                xAttClass = xDoc.CreateAttribute("TipoDeComprobante");
                xAttClass.InnerText = sTipoComprobante;
                oNodeComprobante.Attributes.Append(xAttClass);
                // MetodoPago is derived from the comprobante type text. Only "PPD" maps to PPD, so
                // "E" yields PUE.
                string[] idMetodoPago = this.getMetodoPago(sTipoComprobante);
                xAttClass = xDoc.CreateAttribute("MetodoPago");
                xAttClass.InnerText = idMetodoPago[0];                
                oNodeComprobante.Attributes.Append(xAttClass);
                xAttClass = xDoc.CreateAttribute("Moneda");
                xAttClass.InnerText = "MXN";
                oNodeComprobante.Attributes.Append(xAttClass);
                xAttClass = xDoc.CreateAttribute("TipoCambio");
                xAttClass.InnerText = "1";
                oNodeComprobante.Attributes.Append(xAttClass);
                xAttClass = xDoc.CreateAttribute("FormaPago");
                // FormaPago is the caller's code as given. The default empty string gives an empty
                // attribute and the PDF label "Por definir".
                xAttClass.InnerText = sFEFormaPago;
                oNodeComprobante.Attributes.Append(xAttClass);
                xAttClass = xDoc.CreateAttribute("LugarExpedicion");
                xAttClass.InnerText = this.getValorCodPostal(xDocFEIdXEmpresaConfig, oM3Ubicacion.IDUbicacion);
                oNodeComprobante.Attributes.Append(xAttClass);

                //Agregando el schemaLocation
                xAttClass = xDoc.CreateAttribute("xmlns", "xsi", "http://www.w3.org/2000/xmlns/"); xAttClass.InnerText = "http://www.w3.org/2001/XMLSchema-instance"; oNodeComprobante.Attributes.Append(xAttClass);
                xAttClass = xDoc.CreateAttribute("xsi", "schemaLocation", "http://www.w3.org/2001/XMLSchema-instance"); xAttClass.InnerText = "http://www.sat.gob.mx/cfd/3 http://www.sat.gob.mx/sitio_internet/cfd/3/cfdv33.xsd"; oNodeComprobante.Attributes.Append(xAttClass);

                //Creando un namespace manager pera encontrar los nodos dentro del xml y poder asignarles atributos
                XmlNamespaceManager xNameSpaceManager = new XmlNamespaceManager(xDoc.NameTable);
                xNameSpaceManager.AddNamespace("cfdi", sTestNamespace);
                //Agregando el elemento CfdiRelacionados
                if (!bGeneraGlobal)//en generacion de FacturaGlobal no será requerido el uuid (subverta)
                {
                    // Non-global credit notes relate to the resolved UUID with TipoRelacion 01;
                    // global ones omit the block.
                    XmlNode oNodeCfdiRelacionados = oNodeComprobante.AppendChild(xDoc.CreateElement(sPrefix, "CfdiRelacionados", sTestNamespace));
                    xAttClass = xDoc.CreateAttribute("TipoRelacion"); xAttClass.InnerText = "01"; oNodeCfdiRelacionados.Attributes.Append(xAttClass);
                    XmlNode oNodeCfdiRelacionado = oNodeCfdiRelacionados.AppendChild(xDoc.CreateElement(sPrefix, "CfdiRelacionado", sTestNamespace));
                    xAttClass = xDoc.CreateAttribute("UUID"); xAttClass.InnerText = sUUIDentificador; oNodeCfdiRelacionado.Attributes.Append(xAttClass);
                }

                /// <cfdi:Emisor Rfc="AAA010101AAA" Nombre="EMPRESA EMISORA" RegimenFiscal="601"/> *** Se puede repetir RegimenFiscal
                XmlNode xNodeEmisor = oNodeComprobante.AppendChild(xDoc.CreateElement(sPrefix, "Emisor", sTestNamespace));
                xAttClass = xDoc.CreateAttribute("Rfc"); xAttClass.InnerText = oM3Ubicacion.FESeries.Find(x => x.TRX == "E").FEIdXEmpresa.Id.Trim(); xNodeEmisor.Attributes.Append(xAttClass);
                string sNombreEmisor = "";
                if (xDocFEIdXEmpresaConfig.DocumentElement.SelectSingleNode("FACTURAMX/EmisorNombre") != null)
                {
                    sNombreEmisor = xDocFEIdXEmpresaConfig.DocumentElement.SelectSingleNode("FACTURAMX/EmisorNombre").InnerText.Trim();
                }

                xAttClass = xDoc.CreateAttribute("Nombre"); xAttClass.InnerText = sNombreEmisor; xNodeEmisor.Attributes.Append(xAttClass);
                xAttClass = xDoc.CreateAttribute("RegimenFiscal"); xAttClass.InnerText = xDocFEIdXEmpresaConfig.DocumentElement.SelectSingleNode("FACTURAMX/RegimenFiscal").InnerText.Trim(); xNodeEmisor.Attributes.Append(xAttClass);

                /// <cfdi:Receptor Rfc="XXX010101XXX" Nombre="CLIENTE MOSTRADOR" UsoCFDI="G01"/>
                XmlNode xNodeReceptor = oNodeComprobante.AppendChild(xDoc.CreateElement(sPrefix, "Receptor", sTestNamespace));
                xAttClass = xDoc.CreateAttribute("Rfc"); xAttClass.InnerText = xDocInfoReceptor.DocumentElement.SelectSingleNode("RECEPTORRFC").InnerText.Trim(); xNodeReceptor.Attributes.Append(xAttClass);
                xAttClass = xDoc.CreateAttribute("Nombre"); xAttClass.InnerText = this.replaceAmpersand(xDocInfoReceptor.DocumentElement.SelectSingleNode("RECEPTORNOMBRE").InnerText.Trim()); xNodeReceptor.Attributes.Append(xAttClass);

                string sUsoCFDI = xDocInfoReceptor.DocumentElement.SelectSingleNode("RECEPTORUSOCFDI").InnerText.Trim();

                xAttClass = xDoc.CreateAttribute("UsoCFDI"); xAttClass.InnerText = sUsoCFDI; xNodeReceptor.Attributes.Append(xAttClass);

                /// <cfdi:Conceptos/>
                XmlNode xNodeConceptos = oNodeComprobante.AppendChild(xDoc.CreateElement(sPrefix, "Conceptos", sTestNamespace));

                double dTotalImpuestos = 0.0;
                // Same Concepto layout as the invoice, but taxes are not completed from the
                // defaults, and NoIdentificacion is written only for the one instance id.
                foreach (M3PEncItems oReferencia in this.filtrarListaM3Enc(oM3Procesos.M3ENC)) //SE ITERA DIRECTAMENTE EN EL LISTADO M3Enc
                    /* <cfdi:Concepto Cantidad="1" Unidad="No aplica" Descripcion="PP825_480_470_185 SP CG C40" ValorUnitario="55.9599514900862069" Importe="55.9599514900862069">
                     *   <cfdi:Impuestos>
                     *      <cfdi:Traslados>
                     *          <cfdi:Traslado Base="55.9599514900862069" Impuesto="002" TipoFactor="Tasa" TasaOCuota="0.16" Importe="8.9535922384137931"/>
                     *      </cfdi:Traslados>
                     *   </cfdi:Impuestos>
                     * </cfdi:Concepto>
                     */
                {
                    XmlNode xNodeConcepto = xNodeConceptos.AppendChild(xDoc.CreateElement(sPrefix, "Concepto", sTestNamespace));
                    xAttClass = xDoc.CreateAttribute("Cantidad"); xAttClass.InnerText = double.Parse((oReferencia.DetalleItems.Find(x => x.NombreConcepto == "CANTIDAD")).Valor, CultureInfo.InvariantCulture).ToString("0.000", CultureInfo.InvariantCulture); xNodeConcepto.Attributes.Append(xAttClass);
                    xAttClass = xDoc.CreateAttribute("Unidad"); xAttClass.InnerText = (oReferencia.DetalleItems.Find(x => x.NombreConcepto == "UNIDAD")).Valor; xNodeConcepto.Attributes.Append(xAttClass);
                    xAttClass = xDoc.CreateAttribute("Descripcion"); xAttClass.InnerText = oReferencia.Nombre; xNodeConcepto.Attributes.Append(xAttClass);
                    xAttClass = xDoc.CreateAttribute("ValorUnitario"); xAttClass.InnerText = this.getValorUnitarioPrd(oReferencia).ToString("0.00", CultureInfo.InvariantCulture); xNodeConcepto.Attributes.Append(xAttClass);
                    xAttClass = xDoc.CreateAttribute("Importe"); xAttClass.InnerText = double.Parse((oReferencia.DetalleItems.Find(x => x.NombreConcepto == "SUBTOTAL")).Valor, CultureInfo.InvariantCulture).ToString("0.00", CultureInfo.InvariantCulture); xNodeConcepto.Attributes.Append(xAttClass);
                    xAttClass = xDoc.CreateAttribute("Descuento"); xAttClass.InnerText = this.GetDtoPrd(oReferencia).ToString("0.00", CultureInfo.InvariantCulture); xNodeConcepto.Attributes.Append(xAttClass);
                    xAttClass = xDoc.CreateAttribute("ClaveProdServ"); xAttClass.InnerText = (oReferencia.DetalleItems.Find(x => x.NombreConcepto == "CLAVEPRODSERV")).Valor; xNodeConcepto.Attributes.Append(xAttClass);
                    xAttClass = xDoc.CreateAttribute("ClaveUnidad"); xAttClass.InnerText = (oReferencia.DetalleItems.Find(x => x.NombreConcepto == "CLAVEUNIDAD")).Valor; xNodeConcepto.Attributes.Append(xAttClass);
                    if (gsIdkatios.ToUpper() == "CLIENTEEJEMPLO")
                    {
                        xAttClass = xDoc.CreateAttribute("NoIdentificacion"); xAttClass.InnerText = oReferencia.IdProducto; xNodeConcepto.Attributes.Append(xAttClass);
                    }

                    //Creando los impuestos
                    XmlNode oNodeTraslados = null;
                    // Same positive-base rule and the same code mapping as the invoice path.
                    foreach (M3PImpuesto oM3PImpuesto in oReferencia.M3PImpuestos)
                    {
                        if (oM3PImpuesto.Base > 0)
                        {
                            if (oNodeTraslados == null)
                            {
                                var oNodeImpuestos = xNodeConcepto.AppendChild(xDoc.CreateElement(sPrefix, "Impuestos", sTestNamespace));
                                oNodeTraslados = oNodeImpuestos.AppendChild(xDoc.CreateElement(sPrefix, "Traslados", sTestNamespace));
                            }
                            var oNodeTraslado = oNodeTraslados.AppendChild(xDoc.CreateElement(sPrefix, "Traslado", sTestNamespace));
                            xAttClass = xDoc.CreateAttribute("Base"); xAttClass.InnerText = oM3PImpuesto.Base.ToString("0.00", CultureInfo.InvariantCulture); oNodeTraslado.Attributes.Append(xAttClass);
                            xAttClass = xDoc.CreateAttribute("Impuesto");
                            switch (oM3PImpuesto.CodImpuesto)
                            {
                                case "IVA10": xAttClass.InnerText = "001"; break;
                                case "IVA16": xAttClass.InnerText = "002"; break;
                                case "IEPS": xAttClass.InnerText = "003"; break;
                                default: break;
                            }
                            oNodeTraslado.Attributes.Append(xAttClass);
                            xAttClass = xDoc.CreateAttribute("TipoFactor"); xAttClass.InnerText = "Tasa"; oNodeTraslado.Attributes.Append(xAttClass);
                            xAttClass = xDoc.CreateAttribute("TasaOCuota"); xAttClass.InnerText = oM3PImpuesto.Porcentaje.ToString("0.000000", CultureInfo.InvariantCulture); oNodeTraslado.Attributes.Append(xAttClass);
                            xAttClass = xDoc.CreateAttribute("Importe"); xAttClass.InnerText = oM3PImpuesto.Valor.ToString("0.00", CultureInfo.InvariantCulture); oNodeTraslado.Attributes.Append(xAttClass);
                            dTotalImpuestos += oM3PImpuesto.Valor;
                        }
                    }
                    // Customs number lookup per item, after the taxes, as in the invoice.
                    this.crearNodoPedimento(ref xNodeConcepto, ref xDoc, sPrefix, sTestNamespace, oReferencia, oM3Procesos);
                }


                ///Realizando sumatoria de impuestos de conceptos para dejarla en el XML en el nodo Comprobante/Impuestos
                /*<cfdi:Impuestos TotalImpuestosTrasladados="8.95">
                 *  <cfdi:Traslados> 
                 *      <cfdi:Traslado Impuesto="002" TasaOCuota="0.160000" Importe="8.95"/>
                 *  </cfdi:Traslados>
                 *</cfdi:Impuestos>
                */
                XmlNode oNodeTotalTraslados = null;
                // Header tax groups are rebuilt from the printed Concepto Traslado values, exactly
                // as in the invoice path.
                XmlNodeList xSelectNodes = xDoc.DocumentElement.SelectNodes("cfdi:Conceptos/cfdi:Concepto/cfdi:Impuestos/cfdi:Traslados/cfdi:Traslado", xNameSpaceManager);
                foreach (XmlNode xSelectNode in xSelectNodes)
                {
                    //Creo nodo Comprobante/Impuestos del primer traslado para obtener el totalImpuestos
                    if (xSelectNodes.Item(0).Equals(xSelectNode))
                    {
                        var oNodeImpuestos = oNodeComprobante.AppendChild(xDoc.CreateElement(sPrefix, "Impuestos", sTestNamespace));
                        xAttClass = xDoc.CreateAttribute("TotalImpuestosTrasladados"); xAttClass.InnerText = xSelectNodes.Cast<XmlNode>().Sum(n => double.Parse(n.Attributes["Importe"].InnerText, CultureInfo.InvariantCulture)).ToString("0.00", CultureInfo.InvariantCulture); oNodeImpuestos.Attributes.Append(xAttClass);
                        oNodeTotalTraslados = oNodeImpuestos.AppendChild(xDoc.CreateElement(sPrefix, "Traslados", sTestNamespace));
                    }
                    var oNodeTraslado = oNodeTotalTraslados.SelectSingleNode("cfdi:Traslado[@Impuesto='" + xSelectNode.Attributes["Impuesto"].InnerText + "'  and @TasaOCuota='" + xSelectNode.Attributes["TasaOCuota"].InnerText + "']", xNameSpaceManager);
                    if (oNodeTraslado == null)
                    { //Creamos un node con el tipo de impuesto que obtuvimos de los conceptos
                        oNodeTraslado = oNodeTotalTraslados.AppendChild(xDoc.CreateElement(sPrefix, "Traslado", sTestNamespace));
                        xAttClass = xDoc.CreateAttribute("Impuesto"); xAttClass.InnerText = xSelectNode.Attributes["Impuesto"].InnerText; oNodeTraslado.Attributes.Append(xAttClass);
                        xAttClass = xDoc.CreateAttribute("TasaOCuota"); xAttClass.InnerText = xSelectNode.Attributes["TasaOCuota"].InnerText; oNodeTraslado.Attributes.Append(xAttClass);
                        xAttClass = xDoc.CreateAttribute("Importe"); xAttClass.InnerText = "0.00"; oNodeTraslado.Attributes.Append(xAttClass);
                        xAttClass = xDoc.CreateAttribute("TipoFactor"); xAttClass.InnerText = xSelectNode.Attributes["TipoFactor"].InnerText; oNodeTraslado.Attributes.Append(xAttClass);
                    }

                    oNodeTraslado.Attributes["Importe"].InnerText = (double.Parse(oNodeTraslado.Attributes["Importe"].InnerText, CultureInfo.InvariantCulture) + double.Parse(xSelectNode.Attributes["Importe"].InnerText, CultureInfo.InvariantCulture)).ToString("0.00", CultureInfo.InvariantCulture);
                }
                #endregion

                string sTicketID = oM3Procesos.IdM3.Trim();
                //Directorios de trabajo
                string sPathGeneracionFactura = gsPathBase + "\\Docs\\" + gsIdkatios + "\\FacturaElectronica\\Generacion\\" + sTicketID + "\\";
                if (!Directory.Exists(sPathGeneracionFactura))
                    Directory.CreateDirectory(sPathGeneracionFactura);

                //Path donde se dejara el XmlFactura sin timbrar
                string sNombreXmlFactura = "NotaCredito-" + sTicketID + "-" + oM3Ubicacion.FESeries.Find(x => x.TRX == "E").Folio.ToString() + "-" + xDoc.DocumentElement.Attributes["Fecha"].InnerText.Replace("-", "").Replace(":", "");
                string sNombreXmlTimbrado = "NCTimbrado-" + sTicketID;

                string sPathFacturaGenerada = sPathGeneracionFactura + sNombreXmlFactura + ".xml";
                xDoc.Save(sPathFacturaGenerada);

                //Path donde se dejara el XmlFactura firmado
                string sPathFacturaFirmada = sPathGeneracionFactura + sNombreXmlFactura + "-Signed.xml";

                //Path donde se dejara el XmlFactura Timbrado
                string sPathFacturaTimbrado = sPathGeneracionFactura + sNombreXmlTimbrado + ".xml";

                //Path de la llave Keyfile
                string sPathCertificateKeyFile = gsPathBase + "\\Docs\\" + gsIdkatios + "\\FacturaElectronica\\" + oM3Ubicacion.FESeries.Find(x => x.TRX == "E").FEIdXEmpresa.LLave.Trim();
                //Path del certificado
                string sPathCertificateFile = gsPathBase + "\\Docs\\" + gsIdkatios + "\\FacturaElectronica\\" + oM3Ubicacion.FESeries.Find(x => x.TRX == "E").FEIdXEmpresa.Certificado.Trim() + ".cer";
                //Path donde se dejara el XmlFactura Timbrado sin namespaces
                string sPathFacturaTimbradoSinNs = sPathGeneracionFactura + sNombreXmlFactura + "-Timbrado.xml";
                //Path de la plantilla Xsl
                string sPathFacturaEXsl = gsPathBase + "\\Docs\\" + gsIdkatios + "\\FacturaElectronica\\" + xDocInfoEmpresa.DocumentElement.SelectSingleNode("DOC[@Id='NCElectronica']/@Plantilla").InnerText.Trim() + ".xsl";
                //Path donde se creara el documento PDF
                string sPathFacturaEPdf = sPathGeneracionFactura + sNombreXmlTimbrado + ".pdf";

                //Path del archivo XML del Codigo QR 
                string sPathPngFacturaE = sPathGeneracionFactura + sNombreXmlFactura + "-Timbrado.png";

                #region Firmar XML con SAT.Firma
                // Same sign, validate and verify order on the signed file.
                oContenedorRespuestas = this.FirmarConFirmaSat(sPathFacturaFirmada, sPathFacturaGenerada, sPathCertificateKeyFile, sCertificadoClave, sPathCertificateFile);
                if (oContenedorRespuestas != null)
                {
                    return oContenedorRespuestas;
                }

                oContenedorRespuestas = this.ValidarConFirmaSat(sPathFacturaFirmada);
                if (oContenedorRespuestas != null)
                {
                    return oContenedorRespuestas;
                }

                //aqui check firma
                oContenedorRespuestas = this.VerificarConFirmaSat(sPathFacturaFirmada);
                if (oContenedorRespuestas != null)
                {
                    return oContenedorRespuestas;
                }
                #endregion

                #region Timbrado de Xml y agregacion de Xml Timbrado

                xDoc = new XmlDocument();
                xDoc.Load(sPathFacturaFirmada);
                TerceroCertificadorFE oTercCert;
                // Certifier choice follows the same TerceroCertificador rule and 20005 failure as
                // the invoice.
                if (xDocFEIdXEmpresaConfig.DocumentElement.SelectSingleNode("FACTURAMX/TerceroCertificador") != null)
                {
                    switch (xDocFEIdXEmpresaConfig.DocumentElement.SelectSingleNode("FACTURAMX/TerceroCertificador").InnerText.Trim().ToUpper())
                    {
                        case "FOLIOSDIGITALES":
                            oTercCert = new FoliosDigitales(this.gsIdkatios, sTimbradoUsuario, sTimbradoPassword, sFolioFactura);
                            break;

                        case "MASTEREDI":
                            oTercCert = new Masteredi(this.gsIdkatios, sTimbradoUsuario, sTimbradoPassword);
                            break;

                        default:
                            oContenedorRespuestas = new XmlDocument();
                            oContenedorRespuestas.LoadXml("<RESPUESTA>" +
                                                        "<ERROR>" + 20005 + "</ERROR>" +
                                                        "<DESCRIPCION>Error retomando nodo TerceroCertificador</DESCRIPCION>" +
                                                    "</RESPUESTA>");
                            return oContenedorRespuestas;
                    }
                }
                else
                {
                    oContenedorRespuestas = new XmlDocument();
                    oContenedorRespuestas.LoadXml("<RESPUESTA>" +
                                                "<ERROR>" + 20005 + "</ERROR>" +
                                                "<DESCRIPCION>Error retomando nodo TerceroCertificador</DESCRIPCION>" +
                                            "</RESPUESTA>");
                    return oContenedorRespuestas;
                }
                // Only ERROR "0" continues; any other certifier answer is returned as received.
                oContenedorRespuestas = oTercCert.TimbrarCFD(xDoc);
                if (oContenedorRespuestas.SelectSingleNode("RESPUESTA/ERROR").InnerText == "0")
                {
                    xDocTimbrado = oTercCert.XDocElectronico();
                    xDocTimbrado.Save(sPathFacturaTimbrado);
                }
                else {
                    return oContenedorRespuestas;
                }

                //Modificar Xml para insertar Tag Timbrado en Addenda.
                xDocTimbrado.Load(sPathFacturaTimbrado);
                var oNodeAddenda = xDocTimbrado.DocumentElement.AppendChild(xDocTimbrado.CreateElement(sPrefix, "Addenda", sTestNamespace));
                XmlNode oNodeTimbrado = oNodeAddenda.AppendChild(xDocTimbrado.CreateElement("TicketRelacionado"));
                xAttClass = xDocTimbrado.CreateAttribute("Ticket");
                xAttClass.InnerText = oM3Procesos.IdM3.Trim();
                oNodeTimbrado.Attributes.Append(xAttClass);
                xDocTimbrado.Save(sPathFacturaTimbrado);

                #endregion

                #region Transformacion de Xml a Pdf
                //Modificar Xml para retirar namespaces de comprobante, emisor....
                xDocTimbrado.LoadXml(xDocTimbrado.OuterXml.Replace("cfdi:", "").Replace("tfd:", ""));
                xDocTimbrado.Save(sPathFacturaTimbradoSinNs);

                //Llenando el documento Electronico a devolver por el function
                xDocElectronicoGenerado = xDocTimbrado;

                //Agregando Tag de apoyo para PDF
                oNodeTimbrado = xDocTimbrado.DocumentElement.AppendChild(xDocTimbrado.CreateElement("Adicionales"));
                xAttClass = xDocTimbrado.CreateAttribute("DescUsoCFDI"); xAttClass.InnerText = xDocFEIdXEmpresaConfig.DocumentElement.SelectSingleNode("CFDI/CFDI/CODIGO[text() = '" + sUsoCFDI + "']").ParentNode.SelectSingleNode("DESCRIPCION").InnerText.Trim(); oNodeTimbrado.Attributes.Append(xAttClass);
                xAttClass = xDocTimbrado.CreateAttribute("DescRegimenFiscal"); xAttClass.InnerText = xDocFEIdXEmpresaConfig.DocumentElement.SelectSingleNode("FACTURAMX/DescRegimenFiscal").InnerText.Trim(); oNodeTimbrado.Attributes.Append(xAttClass);
                // The amount in words uses the model's ValorNeto directly, not the stamped Total
                // attribute.
                xAttClass = xDocTimbrado.CreateAttribute("ValorLetras"); xAttClass.InnerText = precioNetoALetras_MX(oM3Procesos.ValorNeto); oNodeTimbrado.Attributes.Append(xAttClass);
                xAttClass = xDocTimbrado.CreateAttribute("DireccionTienda"); xAttClass.InnerText = getDireccionTienda(oM3Ubicacion); oNodeTimbrado.Attributes.Append(xAttClass);

                string sFormaPago = "";
                // Maps the caller's FormaPago code to a label for the PDF; an unknown or empty
                // code gives "Por definir". For example, "04" gives "04 - Tarjeta de crédito" and
                // "" gives " - Por definir".
                switch (sFEFormaPago)
                {
                    case "01":
                        sFormaPago = "Efectivo";
                        break;
                    case "02":
                        sFormaPago = "Cheque";
                        break;
                    case "03":
                        sFormaPago = "Transferencia";
                        break;
                    case "04":
                        sFormaPago = "Tarjeta de crédito";
                        break;
                    case "05":
                        sFormaPago = "Monedero electrónico";
                        break;
                    case "06":
                        sFormaPago = "Dinero electrónico";
                        break;
                    case "28":
                        sFormaPago = "Tarjeta de débito";
                        break;
                    case "99":
                        sFormaPago = "Por definir";
                        break;
                    default:
                        sFormaPago = "Por definir";
                        break;
                }

                xAttClass = xDocTimbrado.CreateAttribute("FormaPago"); xAttClass.InnerText = sFEFormaPago + " - " + sFormaPago; oNodeTimbrado.Attributes.Append(xAttClass);
                xAttClass = xDocTimbrado.CreateAttribute("MetodoPago"); xAttClass.InnerText = idMetodoPago[0] + " - " + idMetodoPago[1]; oNodeTimbrado.Attributes.Append(xAttClass);

                //substituyendo model con la info de proceso M3
                oNodeTimbrado = xDocTimbrado.DocumentElement.AppendChild(xDocTimbrado.CreateElement("PathDocs"));
                oNodeTimbrado.InnerText = (gsPathBase + "\\Docs\\" + gsIdkatios + "\\").Replace("\\", "/");
                oNodeTimbrado = xDocTimbrado.DocumentElement.AppendChild(xDocTimbrado.CreateElement("PathImagenes"));
                oNodeTimbrado.InnerText = (gsPathBase + "\\Images\\" + gsIdkatios + "\\").Replace("\\", "/");
                oNodeTimbrado = xDocTimbrado.DocumentElement.AppendChild(xDocTimbrado.CreateElement("PathCodigoQR"));
                oNodeTimbrado.InnerText = sPathPngFacturaE.Replace("\\", "/");

                XmlDocument xDocTmpObj = new XmlDocument();
                XmlSerializer xmlObjS = new XmlSerializer(oM3Procesos.GetType());
                using (MemoryStream stream = new MemoryStream())
                {
                    xmlObjS.Serialize(stream, oM3Procesos);
                    stream.Flush();
                    stream.Seek(0, SeekOrigin.Begin);
                    xDocTmpObj.Load(stream);
                }
                // The imported model is the last child added before saving and converting to JSON.
                xDocTimbrado.DocumentElement.AppendChild(xDocTimbrado.ImportNode(xDocTmpObj.DocumentElement, true));

                xDocTimbrado.Save(sPathFacturaTimbradoSinNs);
                jsonData = ogConvertJSON.convertXMLToJson(xDocTimbrado);

                System.IO.File.WriteAllText((sPathGeneracionFactura + sNombreXmlFactura + "-Data.json"), jsonData);

                // Report failure is detected the same way: an ERROR element is present and its
                // text is not "0".
                oContenedorRespuestas = ogRNStimulsoft.generate_html_from_report(accionReporte, jsonData, sPathFacturaEPdf);
                if (oContenedorRespuestas.DocumentElement.SelectSingleNode("ERROR") != null && oContenedorRespuestas.DocumentElement.SelectSingleNode("ERROR").InnerText != "0")
                {
                    return oContenedorRespuestas;
                }
                #endregion

                oContenedorRespuestas = new XmlDocument();
                oContenedorRespuestas.LoadXml("<RESPUESTA>" +
                                                "<ERROR>" + 0 + "</ERROR>" +
                                                "<DESCRIPCION></DESCRIPCION>" +
                                            "</RESPUESTA>");
                oNodeTimbrado = oContenedorRespuestas.DocumentElement.AppendChild(oContenedorRespuestas.CreateElement("UUID"));
                // The UUID is read from the stamped document after the prefixes were stripped.
                oNodeTimbrado.InnerText = xDocTimbrado.DocumentElement.SelectSingleNode("Complemento/TimbreFiscalDigital/@UUID").InnerText.Trim();
            }
            catch (Exception ex)
            {
                oContenedorRespuestas = new XmlDocument();
                oContenedorRespuestas.LoadXml("<RESPUESTA>" +
                                                    "<ERROR>" + 20001 + "</ERROR>" +
                                                    "<DESCRIPCION>ERROR NO CONTROLADO EN GeneraNotaCreditoElectronica | " + ex.Message + "</DESCRIPCION>" +
                                                "</RESPUESTA>");
                return oContenedorRespuestas;
            }
            return oContenedorRespuestas;
        }

        #region get_replace_texts_methods

        /// <summary>
        /// Sube los ampersand para que el caracter sea transformable en el nodo del nombre 
        /// en este caso solo aumenta 2 espacios en letras para que al ser tomado como codigo del 
        /// ampersand se pueda transformar a una &
        /// </summary>
        /// <param name="cadena">Caracter con información a modificar</param>
        /// <returns></returns>
        public string replaceAmpersand(string cadena)
        {
            // Only the literal text "&amp;" is collapsed to "&". XmlDocument escapes it again when
            // saving.
            return cadena.Replace("&amp;", "&");

        }
        #endregion
        #region validate_methods
        public XmlDocument FirmarConFirmaSat(string sFirmaSatSignedFileName, string sFirmaSatOriFileName, string sFirmaSatKeyFile, string sPassCertificado, string sFirmaSatCertFile)
        {
            //VAR-62039 Firma con Sello Digital rara vez falla, por eso se intenta hasta 2 veces.
            Trace.we7Trace.GetInstance.escribir(0, "FirmarConFirmaSat", "Entro");
            int iRes = -1;
            XmlDocument oContenedorRespuestas = new XmlDocument();
            for (int intento = 0; intento < 2; intento++)
            {
                Trace.we7Trace.GetInstance.escribir(0, "FirmarConFirmaSat", "Intento : " + intento);
                iRes = FirmaSAT.Sat.SignXml(sFirmaSatSignedFileName, sFirmaSatOriFileName, sFirmaSatKeyFile, sPassCertificado, sFirmaSatCertFile);
                if (iRes == 0)
                    break;
            }
            if (iRes != 0)
            {
                string errorCode = FirmaSAT.General.ErrorLookup(iRes);
                string errorMessage = FirmaSAT.Sat.LastError();
                Trace.we7Trace.GetInstance.escribir(0, "FirmarConFirmaSat", "Error : " + iRes);
                oContenedorRespuestas = new XmlDocument();
                oContenedorRespuestas.LoadXml("<RESPUESTA>" +
                                                    "<ERROR>" + 20004 + "</ERROR>" +
                                                    "<DESCRIPCION>ERROR generando FE, Sat.SignXml falló | General.ErrorLookup: " + errorCode + " | Sat.LastError: " + errorMessage + "</DESCRIPCION>" +
                                                "</RESPUESTA>");
                return oContenedorRespuestas;
            }
            return null;
        }

        public XmlDocument ValidarConFirmaSat(string sFirmaSatSignedFileName)
        {
            //VAR-62039 Firma con Sello Digital rara vez falla, por eso se intenta hasta 2 veces.
            Trace.we7Trace.GetInstance.escribir(0, "ValidarConFirmaSat", "Entro");
            int iRes = -1;
            XmlDocument oContenedorRespuestas = new XmlDocument();
            for (int intento = 0; intento < 2; intento++)
            {
                Trace.we7Trace.GetInstance.escribir(0, "ValidarConFirmaSat", "intento: " + intento);
                iRes = FirmaSAT.Sat.ValidateXml(sFirmaSatSignedFileName);
                if (iRes == 0)
                    break;
            }
            if (iRes != 0)
            {
                string errorCode = FirmaSAT.General.ErrorLookup(iRes);
                string errorMessage = FirmaSAT.Sat.LastError();
                Trace.we7Trace.GetInstance.escribir(0, "ValidarConFirmaSat", "Error: " + iRes);
                oContenedorRespuestas = new XmlDocument();
                oContenedorRespuestas.LoadXml("<RESPUESTA>" +
                                                    "<ERROR>" + 20004 + "</ERROR>" +
                                                    "<DESCRIPCION>ERROR generando FE, Sat.ValidateXml falló | General.ErrorLookup: " + errorCode + " | Sat.LastError: " + errorMessage + "</DESCRIPCION>" +
                                                "</RESPUESTA>");
                return oContenedorRespuestas;

            }
            return null;
        }

        public XmlDocument VerificarConFirmaSat(string sFirmaSatSignedFileName)
        {
            //VAR-62039 Firma con Sello Digital rara vez falla, por eso se intenta hasta 2 veces.
            Trace.we7Trace.GetInstance.escribir(0, "VerificarConFirmaSat", "Entro");
            int iRes = -1;
            XmlDocument oContenedorRespuestas = new XmlDocument();
            for (int intento = 0; intento < 2; intento++)
            {
                Trace.we7Trace.GetInstance.escribir(0, "VerificarConFirmaSat", "Intento: " + intento);
                iRes = FirmaSAT.Sat.VerifySignature(sFirmaSatSignedFileName);
                if (iRes == 0)
                    break;
            }
            if (iRes != 0)
            {
                string errorCode = FirmaSAT.General.ErrorLookup(iRes);
                string errorMessage = FirmaSAT.Sat.LastError();
                oContenedorRespuestas = new XmlDocument();
                oContenedorRespuestas.LoadXml("<RESPUESTA>" +
                                                    "<ERROR>" + 20004 + "</ERROR>" +
                                                    "<DESCRIPCION>ERROR generando FE, Sat.VerifySignature falló | General.ErrorLookup: " + errorCode + " | Sat.LastError: " + errorMessage + "</DESCRIPCION>" +
                                                "</RESPUESTA>");
                return oContenedorRespuestas;

            }
            return null;
        }
        #endregion

        /// <summary>
        /// Función que genera facturas electronicas de tipo Pago
        /// Es un CFDI de Ingreso donde el TipoDeComprobante es "P" y no se ligan productos, el concepto es generico y el FormaPago  y MetodoPago son default de acuerdo a la última forma de pago utilizada en las transacciones referenciadas.
        /// </summary>
        /// <param name="oM3Procesos">Objeto que contiene cargado el proceso M3 sobre el que se quiere generar una CFDI</param>
        /// <param name="oM3Ubicacion">Objeto que contiene cargado la ubicación de la que se quiere generar una CFDI</param>
        /// <param name="sTipoComprobante">Tipo de comprobante en este caso será siempre P</param>
        /// <param name="xDocInfoReceptor">XML donde vendra el RFC, Nombre y Uso del comprobante</param>
        /// <param name="xDocElectronicoGenerado">Aqui se regresará el XmlDocument ya timbrado</param>
        /// <returns>oContendorRespuestas en XmlDocument donde si el XML regresado no tiene nodo ERROR quiere decir que no hubo error</returns>
        public XmlDocument GeneraComplementoPagoElectronico(M3Procesos oM3Procesos, M3Ubicacion oM3Ubicacion, string sTipoComprobante, XmlDocument xDocInfoReceptor, ref XmlDocument xDocElectronicoGenerado, string accionReporte)
        {
            ServGenerales.Negocio.RNStimulsoft.RNStimulsoft ogRNStimulsoft = new ServGenerales.Negocio.RNStimulsoft.RNStimulsoft(this.gsIdkatios);
            ConvertJson ogConvertJSON = new ConvertJson();
            string jsonData;

            XmlDocument oContenedorRespuestas = new XmlDocument();
            RNDiario ogRNDiario;
            XmlDocument xDocFEIdXEmpresaConfig;
            XmlDocument xDocInfoEmpresa;
            XmlDocument xDoc;
            XmlDocument xDocTimbrado;
            XmlDocument xDocElectronico;

            try
            {
                // Used to read the daily extras of each referenced original ticket.
                ogRNDiario = new RNDiario(gsIdkatios);
                #region Cargado de variables en Xmls generales


                xDocFEIdXEmpresaConfig = new XmlDocument();
                // Every series value in this method comes from the TRX "P" entry.
                xDocFEIdXEmpresaConfig.LoadXml(oM3Ubicacion.FESeries.Find(x => x.TRX == "P").FEIdXEmpresa.XMLConfig.Trim());
                xDocInfoEmpresa = new XmlDocument();
                xDocInfoEmpresa.LoadXml(oM3Ubicacion.FESeries.Find(x => x.TRX == "P").FEIdXEmpresa.xDocumentos.Trim());
                string sTimbradoUsuario = xDocFEIdXEmpresaConfig.DocumentElement.SelectSingleNode("FACTURAMX/TimbradoUsuario").InnerText.Trim();
                string sTimbradoPassword = xDocFEIdXEmpresaConfig.DocumentElement.SelectSingleNode("FACTURAMX/TimbradoClave").InnerText.Trim();
                string sCodigoPostal = string.Empty;
                string sComplemento = string.Empty;
                string sUUID = string.Empty;
                string sDateTimeZoneId = xDocFEIdXEmpresaConfig.DocumentElement.SelectSingleNode("FACTURAMX/DateTimeZoneId").InnerText.Trim();
                string sCertificadoClave = xDocFEIdXEmpresaConfig.DocumentElement.SelectSingleNode("FACTURAMX/CertificadoClave").InnerText.Trim();
                string sFolioFactura = oM3Ubicacion.IDUbicacion + "-" + oM3Ubicacion.FESeries.Find(x => x.TRX == "P").Folio.ToString();
                #endregion

                /// <cfdi:Comprobante 
                ///     xmlns:cfdi="http://www.sat.gob.mx/cfd/3" 
                ///     xmlns:xsi="http://www.w3.org/2001/XMLSchema-instance" 
                ///     xsi:schemaLocation="http://www.sat.gob.mx/cfd/3 http://www.sat.gob.mx/sitio_internet/cfd/3/cfdv33.xsd http://www.sat.gob.mx/Pagos http://www.sat.gob.mx/sitio_internet/cfd/Pagos/Pagos10.xsd"
                /// >
                xDoc = new XmlDocument();
                xDoc.AppendChild(xDoc.CreateXmlDeclaration("1.0", "UTF-8", string.Empty));
                string sPrefix = "cfdi";
                string sTestNamespace = "http://www.sat.gob.mx/cfd/3";
                XmlNode oNodeComprobante = xDoc.AppendChild(xDoc.CreateElement(sPrefix, "Comprobante", sTestNamespace));
                // The pago10 namespace is declared on the root first, so the Pagos elements
                // created later share that prefix.
                XmlAttribute xAttClass = xDoc.CreateAttribute("xmlns", "pago10", "http://www.w3.org/2000/xmlns/"); xAttClass.InnerText = "http://www.sat.gob.mx/Pagos"; oNodeComprobante.Attributes.Append(xAttClass);
                xAttClass = xDoc.CreateAttribute("Version");
                xAttClass.InnerText = "3.3";
                oNodeComprobante.Attributes.Append(xAttClass);
                xAttClass = xDoc.CreateAttribute("Serie");
                xAttClass.InnerText = oM3Ubicacion.FESeries.Find(x => x.TRX == "P").Serie.Trim();
                oNodeComprobante.Attributes.Append(xAttClass);
                xAttClass = xDoc.CreateAttribute("Folio");
                xAttClass.InnerText = oM3Ubicacion.FESeries.Find(x => x.TRX == "P").Folio.ToString();
                oNodeComprobante.Attributes.Append(xAttClass);
                xAttClass = xDoc.CreateAttribute("Fecha");
                xAttClass.InnerText = string.Format("{0:s}", TimeZoneInfo.ConvertTime(DateTimeOffset.UtcNow, TimeZoneInfo.FindSystemTimeZoneById(sDateTimeZoneId)));
                oNodeComprobante.Attributes.Append(xAttClass);
                xAttClass = xDoc.CreateAttribute("Sello");
                xAttClass.InnerText = "";
                oNodeComprobante.Attributes.Append(xAttClass);
                xAttClass = xDoc.CreateAttribute("NoCertificado");
                xAttClass.InnerText = oM3Ubicacion.FESeries.Find(x => x.TRX == "P").FEIdXEmpresa.Certificado.Trim();
                oNodeComprobante.Attributes.Append(xAttClass);
                xAttClass = xDoc.CreateAttribute("Certificado");
                xAttClass.InnerText = "";
                oNodeComprobante.Attributes.Append(xAttClass);
                xAttClass = xDoc.CreateAttribute("SubTotal");
                // SubTotal and Total are fixed at 0 and Moneda at XXX; the paid amounts appear
                // only in the Pagos complement.
                xAttClass.InnerText = "0";
                oNodeComprobante.Attributes.Append(xAttClass);
                xAttClass = xDoc.CreateAttribute("Total");
                xAttClass.InnerText = "0";
                oNodeComprobante.Attributes.Append(xAttClass);
                xAttClass = xDoc.CreateAttribute("TipoDeComprobante");
                xAttClass.InnerText = sTipoComprobante;
                oNodeComprobante.Attributes.Append(xAttClass);
                xAttClass = xDoc.CreateAttribute("Moneda");
                xAttClass.InnerText = "XXX";
                oNodeComprobante.Attributes.Append(xAttClass);
                xAttClass = xDoc.CreateAttribute("LugarExpedicion");
                xAttClass.InnerText = this.getValorCodPostal(xDocFEIdXEmpresaConfig, oM3Ubicacion.IDUbicacion);
                oNodeComprobante.Attributes.Append(xAttClass);

                //Agregando el schemaLocation
                xAttClass = xDoc.CreateAttribute("xsi", "schemaLocation", "http://www.w3.org/2001/XMLSchema-instance"); xAttClass.InnerText = "http://www.sat.gob.mx/cfd/3 http://www.sat.gob.mx/sitio_internet/cfd/3/cfdv33.xsd http://www.sat.gob.mx/Pagos http://www.sat.gob.mx/sitio_internet/cfd/Pagos/Pagos10.xsd"; oNodeComprobante.Attributes.Append(xAttClass);
                xAttClass = xDoc.CreateAttribute("xmlns", "xsi", "http://www.w3.org/2000/xmlns/"); xAttClass.InnerText = "http://www.w3.org/2001/XMLSchema-instance"; oNodeComprobante.Attributes.Append(xAttClass);

                //Creando un namespace manager pera encontrar los nodos dentro del xml y poder asignarles atributos
                XmlNamespaceManager xNameSpaceManager = new XmlNamespaceManager(xDoc.NameTable);
                xNameSpaceManager.AddNamespace("cfdi", sTestNamespace);

                /// <cfdi:Emisor Rfc="AAA010101AAA" Nombre="EMPRESA EMISORA" RegimenFiscal="601"/> *** Se puede repetir RegimenFiscal
                XmlNode xNodeEmisor = oNodeComprobante.AppendChild(xDoc.CreateElement(sPrefix, "Emisor", sTestNamespace));
                xAttClass = xDoc.CreateAttribute("Rfc"); xAttClass.InnerText = oM3Ubicacion.FESeries.Find(x => x.TRX == "P").FEIdXEmpresa.Id.Trim(); xNodeEmisor.Attributes.Append(xAttClass);
                string sNombreEmisor = "";
                if (xDocFEIdXEmpresaConfig.DocumentElement.SelectSingleNode("FACTURAMX/EmisorNombre") != null)
                {
                    sNombreEmisor = xDocFEIdXEmpresaConfig.DocumentElement.SelectSingleNode("FACTURAMX/EmisorNombre").InnerText.Trim();
                }
                xAttClass = xDoc.CreateAttribute("Nombre"); xAttClass.InnerText = sNombreEmisor; xNodeEmisor.Attributes.Append(xAttClass);
                xAttClass = xDoc.CreateAttribute("RegimenFiscal"); xAttClass.InnerText = xDocFEIdXEmpresaConfig.DocumentElement.SelectSingleNode("FACTURAMX/RegimenFiscal").InnerText.Trim(); xNodeEmisor.Attributes.Append(xAttClass);

                /// <cfdi:Receptor Rfc="XXX010101XXX" Nombre="CLIENTE MOSTRADOR" UsoCFDI="G01"/>
                XmlNode xNodeReceptor = oNodeComprobante.AppendChild(xDoc.CreateElement(sPrefix, "Receptor", sTestNamespace));
                xAttClass = xDoc.CreateAttribute("Rfc"); xAttClass.InnerText = xDocInfoReceptor.DocumentElement.SelectSingleNode("RECEPTORRFC").InnerText.Trim(); xNodeReceptor.Attributes.Append(xAttClass);
                xAttClass = xDoc.CreateAttribute("Nombre"); xAttClass.InnerText = this.replaceAmpersand(xDocInfoReceptor.DocumentElement.SelectSingleNode("RECEPTORNOMBRE").InnerText.Trim()); xNodeReceptor.Attributes.Append(xAttClass);

                // UsoCFDI is fixed to P01, so the config must list that code in CFDI/CFDI for the
                // PDF description lookup.
                string sUsoCFDI = "P01";

                xAttClass = xDoc.CreateAttribute("UsoCFDI"); xAttClass.InnerText = sUsoCFDI; xNodeReceptor.Attributes.Append(xAttClass);

                /// <cfdi:Conceptos/>
                XmlNode xNodeConceptos = oNodeComprobante.AppendChild(xDoc.CreateElement(sPrefix, "Conceptos", sTestNamespace));

                /*  <cfdi:Concepto ClaveProdServ="84111506" Cantidad="1" ClaveUnidad="ACT" Descripcion="Pago" ValorUnitario="0" Importe="0" />
                */
                XmlNode xNodeConcepto = xNodeConceptos.AppendChild(xDoc.CreateElement(sPrefix, "Concepto", sTestNamespace));
                // A single generic Concepto with fixed keys and zero amounts is written whatever
                // the items are.
                xAttClass = xDoc.CreateAttribute("Cantidad"); xAttClass.InnerText = "1"; xNodeConcepto.Attributes.Append(xAttClass);
                xAttClass = xDoc.CreateAttribute("Descripcion"); xAttClass.InnerText = "Pago"; xNodeConcepto.Attributes.Append(xAttClass);
                xAttClass = xDoc.CreateAttribute("ValorUnitario"); xAttClass.InnerText = "0"; xNodeConcepto.Attributes.Append(xAttClass);
                xAttClass = xDoc.CreateAttribute("Importe"); xAttClass.InnerText = "0"; xNodeConcepto.Attributes.Append(xAttClass);
                xAttClass = xDoc.CreateAttribute("ClaveProdServ"); xAttClass.InnerText = "84111506"; xNodeConcepto.Attributes.Append(xAttClass);
                xAttClass = xDoc.CreateAttribute("ClaveUnidad"); xAttClass.InnerText = "ACT"; xNodeConcepto.Attributes.Append(xAttClass);

                /// Se crea el campo pago necesario para el complemento
                /// <cfdi:Complemento>
                ///     <pago10:Pagos Version="1.0">
                ///     ***** aquí van los nodos
                ///     ********      ***** Solo puede ser un nodo por pago
                ///     <pago10:Pago 
                ///         Monto="12.35" 
                ///         MonedaP="XXX" 
                ///         FormaDePagoP="99" 
                ///         FechaPago="2020-02-13T04:15:00"
                ///         >
                ///         aquí van los nodos
                ///         *****      ***** pueden ser varios
                ///         <pago10:DoctoRelacionado
                ///             Serie="P99" 
                ///             Folio="321451223" 
                ///             MonedaDR="MXN" 
                ///             MetodoDePagoDR="PPD" 
                ///             ImpSaldoInsoluto="0" 
                ///             ImpSaldoAnt="12.34" 
                ///             ImpPagado="12.34" 
                ///             IdDocumento="43B251B3-2DF5-4F7E-902C-4E62F438C32F" 
                ///         </pago10:DoctoRelacionado>
                ///     </pago10:Pago>
                /// </pago10:Pagos>
                /// </cfdi:Complemento>
                /// 

                XmlNode oNodeComplemento = oNodeComprobante.AppendChild(xDoc.CreateElement(sPrefix, "Complemento", sTestNamespace));
                // Pagos gets Version 1.0, its own schemaLocation and a repeated pago10
                // declaration.
                XmlNode oNodePagos = oNodeComplemento.AppendChild(xDoc.CreateElement("pago10", "Pagos", "http://www.sat.gob.mx/Pagos"));
                xAttClass = xDoc.CreateAttribute("Version"); xAttClass.InnerText = "1.0"; oNodePagos.Attributes.Append(xAttClass);
                xAttClass = xDoc.CreateAttribute("xsi", "schemaLocation", "http://www.w3.org/2001/XMLSchema-instance"); xAttClass.InnerText = "http://www.sat.gob.mx/Pagos http://www.sat.gob.mx/sitio_internet/cfd/Pagos/Pagos10.xsd"; oNodePagos.Attributes.Append(xAttClass);
                xAttClass = xDoc.CreateAttribute("xmlns", "pago10", "http://www.w3.org/2000/xmlns/"); xAttClass.InnerText = "http://www.sat.gob.mx/Pagos"; oNodePagos.Attributes.Append(xAttClass);

                // One Pago element holds every DoctoRelacionado.
                XmlNode oNodePago = oNodePagos.AppendChild(xDoc.CreateElement("pago10", "Pago", "http://www.sat.gob.mx/Pagos"));
                // Monto is the first payment line's Valor only; an empty payment list throws and
                // the method returns 20001.
                double dValor = double.Parse(oM3Procesos.lM3PEncFP[0].Valor, CultureInfo.InvariantCulture);
                xAttClass = xDoc.CreateAttribute("Monto"); xAttClass.InnerText = dValor.ToString("0.00", CultureInfo.InvariantCulture); oNodePago.Attributes.Append(xAttClass);
                xAttClass = xDoc.CreateAttribute("MonedaP"); xAttClass.InnerText = "MXN"; oNodePago.Attributes.Append(xAttClass);

                // The payment config also comes from the first line. The same null and Restringido
                // checks as in the invoice apply, with the CP message.
                JToken jFETipoPago = this.getConfigFETipoPago(oM3Procesos.lM3PEncFP[0].IdTipoPago, oM3Procesos);
                if (jFETipoPago == null)
                {
                    oContenedorRespuestas.LoadXml("<RESPUESTA>" +
                                                        "<ERROR>" + 20003 + "</ERROR>" +
                                                        "<DESCRIPCION>ERROR generando CP, ConfigFE de FormaPago mal configurado</DESCRIPCION>" +
                                                    "</RESPUESTA>");
                    return oContenedorRespuestas;
                }

                if (jFETipoPago["Restringido"] != null && bool.Parse(jFETipoPago["Restringido"].ToString()))
                {
                    oContenedorRespuestas.LoadXml("<RESPUESTA>" +
                                                        "<ERROR>" + 20005 + "</ERROR>" +
                                                        "<DESCRIPCION>El proceso tiene un tipo de pago restringido</DESCRIPCION>" +
                                                    "</RESPUESTA>");
                    return oContenedorRespuestas;
                }
                xAttClass = xDoc.CreateAttribute("FormaDePagoP"); xAttClass.InnerText = jFETipoPago["IdPagFe"].ToString(); oNodePago.Attributes.Append(xAttClass);
                // FechaPago repeats the comprobante Fecha.
                xAttClass = xDoc.CreateAttribute("FechaPago"); xAttClass.InnerText = xDoc.DocumentElement.Attributes["Fecha"].InnerText.Trim(); oNodePago.Attributes.Append(xAttClass);

                foreach (M3PEncItems oReferencia in filtrarListaM3Enc(oM3Procesos.M3ENC))
                {
                    if (double.Parse((oReferencia.DetalleItems.Find(x => x.NombreConcepto == "CANTIDAD")).Valor, CultureInfo.InvariantCulture) > 0)
                    {
                        // IdM3Retomado names the original ticket, and its daily extras must hold
                        // the SERIE, FOLIO and UUID of that ticket's stamped invoice. A null
                        // result or an empty RESPUESTA returns 20004.
                        XmlDocument xDocUDD = ogRNDiario.GetFeAdicionalesDiario(oReferencia.DetalleItems.Find(x => x.NombreConcepto == "IdM3Retomado").Valor);
                        if (xDocUDD == null || xDocUDD.SelectSingleNode("RESPUESTA").InnerXml == "")
                        {
                            oContenedorRespuestas.LoadXml("<RESPUESTA>" +
                                                                "<ERROR>" + 20004 + "</ERROR>" +
                                                                "<DESCRIPCION>ERROR generando CP, Error al cargar informacion de AdicionalesDiario - IdM3-" + (oReferencia.DetalleItems.Find(x => x.NombreConcepto == "IdM3Retomado").Valor) + " - Valide que se haya generado FE para este ticket</DESCRIPCION>" +
                                                            "</RESPUESTA>");
                            return oContenedorRespuestas;
                        }

                        double dSaldo;
                        // The previous balance is sxcSaldoActual when present, else PRECIOTOTAL;
                        // the amount paid is always PRECIOTOTAL. A balance of 500.00 with
                        // PRECIOTOTAL 200.00 gives ImpSaldoAnt 500.00, ImpPagado 200.00 and
                        // ImpSaldoInsoluto 300.00. Without sxcSaldoActual the remaining balance is
                        // 0.00.
                        if (oReferencia.DetalleItems.Find(x => x.NombreConcepto == "sxcSaldoActual") == null)
                            dSaldo = double.Parse((oReferencia.DetalleItems.Find(x => x.NombreConcepto == "PRECIOTOTAL")).Valor, CultureInfo.InvariantCulture); //el valor asignado en sxc es el neto del ticket.
                        else
                            dSaldo = double.Parse((oReferencia.DetalleItems.Find(x => x.NombreConcepto == "sxcSaldoActual")).Valor, CultureInfo.InvariantCulture); //el valor asignado en sxc es el neto del ticket

                        double dpago = double.Parse((oReferencia.DetalleItems.Find(x => x.NombreConcepto == "PRECIOTOTAL")).Valor, CultureInfo.InvariantCulture);
                        double dSaldoNuevo = double.Parse((dSaldo - dpago).ToString(), CultureInfo.InvariantCulture);

                        // The DoctoRelacionado is appended before the SERIE and FOLIO checks. On
                        // failure the method returns, and the partial document is discarded.
                        var oNodeDoctoRel = oNodePago.AppendChild(xDoc.CreateElement("pago10", "DoctoRelacionado", "http://www.sat.gob.mx/Pagos"));
                        if (xDocUDD.DocumentElement.SelectSingleNode("DiarioAdicionales[@Atributo='SERIE']/@Valor") == null)
                        {
                            oContenedorRespuestas.LoadXml("<RESPUESTA>" +
                                                                "<ERROR>" + 20004 + "</ERROR>" +
                                                                "<DESCRIPCION>ERROR generando CP, No se encontró SERIE en DiarioAdicionales - IdM3-" + (oReferencia.DetalleItems.Find(x => x.NombreConcepto == "IdM3Retomado").Valor) + " - Valide que se haya generado FE para este ticket</DESCRIPCION>" +
                                                            "</RESPUESTA>");
                            return oContenedorRespuestas;
                        }

                        xAttClass = xDoc.CreateAttribute("Serie"); xAttClass.InnerText = xDocUDD.DocumentElement.SelectSingleNode("DiarioAdicionales[@Atributo='SERIE']/@Valor").InnerText.Trim(); oNodeDoctoRel.Attributes.Append(xAttClass);

                        if (xDocUDD.DocumentElement.SelectSingleNode("DiarioAdicionales[@Atributo='FOLIO']/@Valor") == null)
                        {
                            oContenedorRespuestas.LoadXml("<RESPUESTA>" +
                                                                "<ERROR>" + 20004 + "</ERROR>" +
                                                                "<DESCRIPCION>ERROR generando CP, No se encontró FOLIO en DiarioAdicionales - IdM3-" + (oReferencia.DetalleItems.Find(x => x.NombreConcepto == "IdM3Retomado").Valor) + " - Valide que se haya generado FE para este ticket</DESCRIPCION>" +
                                                            "</RESPUESTA>");
                            return oContenedorRespuestas;
                        }
                        xAttClass = xDoc.CreateAttribute("Folio"); xAttClass.InnerText = xDocUDD.DocumentElement.SelectSingleNode("DiarioAdicionales[@Atributo='FOLIO']/@Valor").InnerText.Trim(); oNodeDoctoRel.Attributes.Append(xAttClass);
                        // Installment number from sxcNumPagos, copied as text, or 1 when that
                        // entry is absent.
                        xAttClass = xDoc.CreateAttribute("NumParcialidad");
                        if (oReferencia.DetalleItems.Find(x => x.NombreConcepto == "sxcNumPagos") == null)
                            xAttClass.InnerText = "1";
                        else
                            xAttClass.InnerText = (oReferencia.DetalleItems.Find(x => x.NombreConcepto == "sxcNumPagos")).Valor;
                        oNodeDoctoRel.Attributes.Append(xAttClass);
                        xAttClass = xDoc.CreateAttribute("MonedaDR"); xAttClass.InnerText = "MXN"; oNodeDoctoRel.Attributes.Append(xAttClass);
                        // MetodoDePagoDR is always PPD.
                        xAttClass = xDoc.CreateAttribute("MetodoDePagoDR"); xAttClass.InnerText = "PPD"; oNodeDoctoRel.Attributes.Append(xAttClass);
                        xAttClass = xDoc.CreateAttribute("ImpSaldoInsoluto"); xAttClass.InnerText = dSaldoNuevo.ToString("0.00", CultureInfo.InvariantCulture); oNodeDoctoRel.Attributes.Append(xAttClass);
                        xAttClass = xDoc.CreateAttribute("ImpSaldoAnt"); xAttClass.InnerText = dSaldo.ToString("0.00", CultureInfo.InvariantCulture); oNodeDoctoRel.Attributes.Append(xAttClass);
                        xAttClass = xDoc.CreateAttribute("ImpPagado"); xAttClass.InnerText = dpago.ToString("0.00", CultureInfo.InvariantCulture); oNodeDoctoRel.Attributes.Append(xAttClass);
                        // A missing UUID entry throws here and ends in 20001, unlike a missing
                        // SERIE or FOLIO, which returns 20004.
                        xAttClass = xDoc.CreateAttribute("IdDocumento"); xAttClass.InnerText = xDocUDD.DocumentElement.SelectSingleNode("DiarioAdicionales[@Atributo='UUID']/@Valor").InnerText.Trim(); oNodeDoctoRel.Attributes.Append(xAttClass);
                    }
                }

                string sTicketID = oM3Procesos.IdM3.Trim();
                //Directorios de trabajo
                string sPathGeneracionFactura = gsPathBase + "\\Docs\\" + gsIdkatios + "\\FacturaElectronica\\Generacion\\" + sTicketID + "\\";
                if (!Directory.Exists(sPathGeneracionFactura))
                    Directory.CreateDirectory(sPathGeneracionFactura);

                //Path donde se dejara el XmlFactura sin timbrar
                string sNombreXmlFactura = "ComplementoPago-" + sTicketID + "-" + oM3Ubicacion.FESeries.Find(x => x.TRX == "P").Folio.ToString() + "-" + xDoc.DocumentElement.Attributes["Fecha"].InnerText.Replace("-", "").Replace(":", "");
                string sNombreXmlTimbrado = "CPTimbrado-" + sTicketID;

                /// En este punto ya se termino de generar el xml en memoria y se firma para despues 
                /// guardar el documento generado en memoria y tenerlo actualizado, guardando un archivo
                /// actualizado tambien.
                ///

                string sPathFacturaGenerada = sPathGeneracionFactura + sNombreXmlFactura + ".xml";
                xDoc.Save(sPathFacturaGenerada);

                //Path donde se dejara el XmlFactura firmado
                string sPathFacturaFirmada = sPathGeneracionFactura + sNombreXmlFactura + "-Signed.xml";

                //Path donde se dejara el XmlFactura Timbrado
                string sPathFacturaTimbrado = sPathGeneracionFactura + sNombreXmlTimbrado + ".xml";

                //Path de la llave Keyfile
                string sPathCertificateKeyFile = gsPathBase + "\\Docs\\" + gsIdkatios + "\\FacturaElectronica\\" + oM3Ubicacion.FESeries.Find(x => x.TRX == "P").FEIdXEmpresa.LLave.Trim();
                //Path del certificado
                string sPathCertificateFile = gsPathBase + "\\Docs\\" + gsIdkatios + "\\FacturaElectronica\\" + oM3Ubicacion.FESeries.Find(x => x.TRX == "P").FEIdXEmpresa.Certificado.Trim() + ".cer";
                //Path donde se dejara el XmlFactura Timbrado sin namespaces
                string sPathFacturaTimbradoSinNs = sPathGeneracionFactura + sNombreXmlFactura + "-Timbrado.xml";
                //Path de la plantilla Xsl
                string sPathFacturaEXsl = gsPathBase + "\\Docs\\" + gsIdkatios + "\\FacturaElectronica\\" + xDocInfoEmpresa.DocumentElement.SelectSingleNode("DOC[@Id='FElectronica']/@Plantilla").InnerText.Trim() + ".xsl";
                //Path donde se creara el documento PDF
                string sPathFacturaEPdf = sPathGeneracionFactura + sNombreXmlTimbrado + ".pdf";

                //Path del archivo XML del Codigo QR 
                string sPathPngFacturaE = sPathGeneracionFactura + sNombreXmlFactura + "-Timbrado.png";

                #region Firmar XML con SAT.Firma
                // Same sign, validate and verify sequence.
                oContenedorRespuestas = this.FirmarConFirmaSat(sPathFacturaFirmada, sPathFacturaGenerada, sPathCertificateKeyFile, sCertificadoClave, sPathCertificateFile);
                if (oContenedorRespuestas != null)
                {
                    return oContenedorRespuestas;
                }

                oContenedorRespuestas = this.ValidarConFirmaSat(sPathFacturaFirmada);
                if (oContenedorRespuestas != null)
                {
                    return oContenedorRespuestas;
                }

                //aqui check firma
                oContenedorRespuestas = this.VerificarConFirmaSat(sPathFacturaFirmada);
                if (oContenedorRespuestas != null)
                {
                    return oContenedorRespuestas;
                }
                #endregion

                #region Timbrado de Xml y agregacion de Xml Timbrado

                xDoc = new XmlDocument();
                xDoc.Load(sPathFacturaFirmada);
                TerceroCertificadorFE oTercCert;
                // Same certifier selection as in the other generators.
                if (xDocFEIdXEmpresaConfig.DocumentElement.SelectSingleNode("FACTURAMX/TerceroCertificador") != null)
                {
                    switch (xDocFEIdXEmpresaConfig.DocumentElement.SelectSingleNode("FACTURAMX/TerceroCertificador").InnerText.Trim().ToUpper())
                    {
                        case "FOLIOSDIGITALES":
                            oTercCert = new FoliosDigitales(this.gsIdkatios, sTimbradoUsuario, sTimbradoPassword, sFolioFactura);
                            break;

                        case "MASTEREDI":
                            oTercCert = new Masteredi(this.gsIdkatios, sTimbradoUsuario, sTimbradoPassword);
                            break;

                        default:
                            oContenedorRespuestas = new XmlDocument();
                            oContenedorRespuestas.LoadXml("<RESPUESTA>" +
                                                        "<ERROR>" + 20005 + "</ERROR>" +
                                                        "<DESCRIPCION>Error retomando nodo TerceroCertificador</DESCRIPCION>" +
                                                    "</RESPUESTA>");
                            return oContenedorRespuestas;
                    }
                }
                else
                {
                    oContenedorRespuestas = new XmlDocument();
                    oContenedorRespuestas.LoadXml("<RESPUESTA>" +
                                                "<ERROR>" + 20005 + "</ERROR>" +
                                                "<DESCRIPCION>Error retomando nodo TerceroCertificador</DESCRIPCION>" +
                                            "</RESPUESTA>");
                    return oContenedorRespuestas;
                }
                oContenedorRespuestas = oTercCert.TimbrarCFD(xDoc);
                if (oContenedorRespuestas.SelectSingleNode("RESPUESTA/ERROR").InnerText == "0")
                {
                    xDocTimbrado = oTercCert.XDocElectronico();
                    xDocTimbrado.Save(sPathFacturaTimbrado);
                }
                else
                {
                    return oContenedorRespuestas;
                }

                //Modificar Xml para insertar Tag Timbrado en Addenda.
                xDocTimbrado.Load(sPathFacturaTimbrado);
                var oNodeAddenda = xDocTimbrado.DocumentElement.AppendChild(xDocTimbrado.CreateElement(sPrefix, "Addenda", sTestNamespace));
                XmlNode oNodeTimbrado = oNodeAddenda.AppendChild(xDocTimbrado.CreateElement("TicketRelacionado"));
                xAttClass = xDocTimbrado.CreateAttribute("Ticket");
                xAttClass.InnerText = oM3Procesos.IdM3.Trim();
                oNodeTimbrado.Attributes.Append(xAttClass);
                xDocTimbrado.Save(sPathFacturaTimbrado);
                #endregion

                #region Transformacion de Xml a Pdf
                //Modificar Xml para retirar namespaces de comprobante, emisor....
                xDocTimbrado.LoadXml(xDocTimbrado.OuterXml.Replace("cfdi:", "").Replace("tfd:", "").Replace("pago10:", ""));
                xDocTimbrado.Save(sPathFacturaTimbradoSinNs);

                //Llenando el documento Electronico a devolver por el function
                xDocElectronicoGenerado = xDocTimbrado;

                //Agregando Tag de apoyo para PDF
                oNodeTimbrado = xDocTimbrado.DocumentElement.AppendChild(xDocTimbrado.CreateElement("Adicionales"));
                // Looks up the description of P01 in the config list.
                xAttClass = xDocTimbrado.CreateAttribute("DescUsoCFDI"); xAttClass.InnerText = xDocFEIdXEmpresaConfig.DocumentElement.SelectSingleNode("CFDI/CFDI/CODIGO[text() = '" + sUsoCFDI + "']").ParentNode.SelectSingleNode("DESCRIPCION").InnerText.Trim(); oNodeTimbrado.Attributes.Append(xAttClass);
                xAttClass = xDocTimbrado.CreateAttribute("DescRegimenFiscal"); xAttClass.InnerText = xDocFEIdXEmpresaConfig.DocumentElement.SelectSingleNode("FACTURAMX/DescRegimenFiscal").InnerText.Trim(); oNodeTimbrado.Attributes.Append(xAttClass);
                // Amount in words from ValorNeto.
                xAttClass = xDocTimbrado.CreateAttribute("ValorLetras"); xAttClass.InnerText = precioNetoALetras_MX(oM3Procesos.ValorNeto); oNodeTimbrado.Attributes.Append(xAttClass);
                xAttClass = xDocTimbrado.CreateAttribute("DireccionTienda"); xAttClass.InnerText = getDireccionTienda(oM3Ubicacion); oNodeTimbrado.Attributes.Append(xAttClass);
                // The FormaPago label comes from the first payment line's config; the MetodoPago
                // label is fixed to PPD for the PDF.
                xAttClass = xDocTimbrado.CreateAttribute("FormaPago"); xAttClass.InnerText = jFETipoPago["IdPagFe"].ToString() + " - " + jFETipoPago["Descripcion"].ToString(); oNodeTimbrado.Attributes.Append(xAttClass);
                xAttClass = xDocTimbrado.CreateAttribute("MetodoPago"); xAttClass.InnerText = "PPD - Pago en parcialidades o diferido"; oNodeTimbrado.Attributes.Append(xAttClass);

                //substituyendo model con la info de proceso M3
                oNodeTimbrado = xDocTimbrado.DocumentElement.AppendChild(xDocTimbrado.CreateElement("PathDocs"));
                oNodeTimbrado.InnerText = (gsPathBase + "\\Docs\\" + gsIdkatios + "\\").Replace("\\", "/");
                oNodeTimbrado = xDocTimbrado.DocumentElement.AppendChild(xDocTimbrado.CreateElement("PathImagenes"));
                // Only the Docs and Images paths are added here; there is no QR path node and no
                // IdProducto pass.
                oNodeTimbrado.InnerText = (gsPathBase + "\\Images\\" + gsIdkatios + "\\").Replace("\\", "/");

                XmlDocument xDocTmpObj = new XmlDocument();
                XmlSerializer xmlObjS = new XmlSerializer(oM3Procesos.GetType());
                using (MemoryStream stream = new MemoryStream())
                {
                    xmlObjS.Serialize(stream, oM3Procesos);
                    stream.Flush();
                    stream.Seek(0, SeekOrigin.Begin);
                    xDocTmpObj.Load(stream);
                }
                xDocTimbrado.DocumentElement.AppendChild(xDocTimbrado.ImportNode(xDocTmpObj.DocumentElement, true));

                xDocTimbrado.Save(sPathFacturaTimbradoSinNs);
                jsonData = ogConvertJSON.convertXMLToJson(xDocTimbrado);

                System.IO.File.WriteAllText((sPathGeneracionFactura + sNombreXmlFactura + "-Data.json"), jsonData);

                // The report outcome is handled the same way as in the other generators.
                oContenedorRespuestas = ogRNStimulsoft.generate_html_from_report(accionReporte, jsonData, sPathFacturaEPdf);
                if (oContenedorRespuestas.DocumentElement.SelectSingleNode("ERROR") != null && oContenedorRespuestas.DocumentElement.SelectSingleNode("ERROR").InnerText != "0")
                {
                    return oContenedorRespuestas;
                }
                #endregion

                oContenedorRespuestas = new XmlDocument();
                oContenedorRespuestas.LoadXml("<RESPUESTA>" +
                                                "<ERROR>" + 0 + "</ERROR>" +
                                                "<DESCRIPCION></DESCRIPCION>" +
                                            "</RESPUESTA>");

                oNodeTimbrado = oContenedorRespuestas.DocumentElement.AppendChild(oContenedorRespuestas.CreateElement("UUID"));
                // Returns the UUID of the newly stamped complement.
                oNodeTimbrado.InnerText = xDocTimbrado.DocumentElement.SelectSingleNode("Complemento/TimbreFiscalDigital/@UUID").InnerText.Trim();

            }
            catch (Exception ex)
            {
                oContenedorRespuestas = new XmlDocument();
                oContenedorRespuestas.LoadXml("<RESPUESTA>" +
                                                    "<ERROR>" + 20001 + "</ERROR>" +
                                                    "<DESCRIPCION>ERROR NO CONTROLADO EN GeneraComplementoPagoElectronico | " + ex.Message + "</DESCRIPCION>" +
                                                "</RESPUESTA>");
                return oContenedorRespuestas;
            }
            return oContenedorRespuestas;
        }

        /// <summary>
        /// Función que cancela un CFDI
        /// </summary>
        /// <param name="oM3Procesos">Objeto Procesos con información de la factura a cancelar</param>
        /// <param name="oM3Ubicacion">Objeto Ubicacion con la información de la ubicación donde se ubica el mismo</param>
        /// <param name="xDocInfoReceptor">Xml donde vendra el RFC, Nombre y Uso del comprobante</param>
        /// <param name="sUUIDentificador">UUID del documento relacionado (Default vacío)</param>
        /// <returns>Xml con respuesta de Cancelación, contiene nodo ERROR y nodo VALIDACIONESCANCELACION</returns>
        public XmlDocument CancelacionCFDI(M3Procesos oM3Procesos, M3Ubicacion oM3Ubicacion, XmlDocument xDocInfoReceptor, string sUUIDentificador)
        {
            // Default response, replaced on every path.
            XmlDocument oRespuesta = new XmlDocument();
            String sPathPDFRespuesta = "";
            string sFolioRespuestaNC = "";
            
            try
            {
                XmlDocument xDocTimbradoConfig = new XmlDocument();
                // Cancellation reads its credentials and certificate settings from the TRX "E"
                // series.
                xDocTimbradoConfig.LoadXml(oM3Ubicacion.FESeries.Find(x => x.TRX == "E").FEIdXEmpresa.XMLConfig.Trim());
                string sTimbradoUsuario = xDocTimbradoConfig.DocumentElement.SelectSingleNode("FACTURAMX/TimbradoUsuario").InnerText.Trim();
                string sTimbradoPassword = xDocTimbradoConfig.DocumentElement.SelectSingleNode("FACTURAMX/TimbradoClave").InnerText.Trim();
                string sCerKeyPfxClave = xDocTimbradoConfig.DocumentElement.SelectSingleNode("FACTURAMX/CertificadoClave").InnerText.Trim();
                // CerKeyPfxB64File names a text file under FacturaElectronica whose content is
                // sent as the PFX in base64; CerKeyPfxClave is the password sent with it.
                string sCerKeyPfxB64File = xDocTimbradoConfig.DocumentElement.SelectSingleNode("FACTURAMX/CerKeyPfxB64File").InnerText.Trim();

                //Xml que contiene PFX y RFC64
                string sCerKeyPfxKeyClave = xDocTimbradoConfig.DocumentElement.SelectSingleNode("FACTURAMX/CerKeyPfxClave").InnerText.Trim();

                // The RFC sent to CancelarCFDI is the Id of the series FEIdXEmpresa.
                string sReceptorRfc = oM3Ubicacion.FESeries.Find(x => x.TRX == "E").FEIdXEmpresa.Id.Trim();
                string sIDReceptor = xDocInfoReceptor.DocumentElement.SelectSingleNode("RECEPTORRFC").InnerText.Trim();
                string sTotal = oM3Procesos.ValorNeto.ToString("0.00", System.Globalization.CultureInfo.InvariantCulture);

                // Response folder per ticket under Cancelacion. The file name adds the local time
                // as yyyyMMddTHHmmss, so attempts made in different seconds get separate files.
                sPathPDFRespuesta = gsPathBase + "\\Docs\\" + gsIdkatios + "\\FacturaElectronica\\Cancelacion\\" + oM3Procesos.IdM3.Trim() + "\\";
                sFolioRespuestaNC = "CancelacionElectronica-" + oM3Procesos.IdM3.Trim() + "-" + System.DateTime.Now.ToString("yyyyMMddTHHmmss");

                if (!Directory.Exists(sPathPDFRespuesta)) Directory.CreateDirectory(sPathPDFRespuesta);

                //Obteniendo el PFX del certificado
                String sPathCerKeyPfx = gsPathBase + "\\Docs\\" + gsIdkatios + "\\FacturaElectronica\\" + sCerKeyPfxB64File;
                // The file text is read whole and passed on without decoding.
                string sCerKeyPfxB64 = System.IO.File.ReadAllText(sPathCerKeyPfx);

                // The default endpoint is used unless the id appears in the
                // TimbradoProduccionIdLorrinix setting. That comparison trims and ignores case.
                string sServicio = "soapHttpEndpoint1";
                foreach (string sEmpresasTimbradoProduccion1 in sEmpresasTimbradoProduccion)
                {
                    if (sEmpresasTimbradoProduccion1.Trim().ToUpper().Equals(gsIdkatios.Trim().ToUpper()))
                    {
                        sServicio = "soapHttpEndpoint3Https";
                        break;
                    }
                }

                M3.WSCFDI33.WSCFDI33Client oClientTimbrado = new M3.WSCFDI33.WSCFDI33Client(sServicio); //mediante web.config se puede elegir entre PRODUCCION y  DESARROLLO
                M3.WSCFDI33.RespuestaTFD33 oRespTFD33 = new M3.WSCFDI33.RespuestaTFD33();
                M3.WSCFDI33.RespuestaCancelacion oRespCanc = new M3.WSCFDI33.RespuestaCancelacion();
                List<M3.WSCFDI33.DetalleCancelacion> oDetallesCancel = new List<M3.WSCFDI33.DetalleCancelacion>();
                List<String> ouuids = new List<string>();
                // Only one UUID is cancelled per call.
                ouuids.Add(sUUIDentificador);

                //Para cancelar con nueva versión de Folios Digitales se utilizará el método CancelarCFDI
                oRespCanc = oClientTimbrado.CancelarCFDI(sTimbradoUsuario, sTimbradoPassword, sReceptorRfc, ouuids.ToArray(), sCerKeyPfxB64, sCerKeyPfxKeyClave);

                // Detail lines are collected as code, message and UUID, each followed by a
                // newline.
                string sMensajeCancelacion = "";
                if (oRespCanc.OperacionExitosa)
                {
                    if (oRespCanc.DetallesCancelacion != null)
                    {
                        oDetallesCancel = oRespCanc.DetallesCancelacion.ToList();

                        foreach (M3.WSCFDI33.DetalleCancelacion oDetalles in oDetallesCancel) {
                            sMensajeCancelacion += oDetalles.CodigoResultado + Environment.NewLine;
                            sMensajeCancelacion += oDetalles.MensajeResultado + Environment.NewLine;
                            sMensajeCancelacion += oDetalles.UUID + Environment.NewLine;
                        }
                    }

                    oRespuesta = new XmlDocument();
                    oRespuesta.LoadXml("<RESPUESTA>" +
                                  "<ERROR>" + 0 + "</ERROR>" +
                                  "<DESCRIPCION></DESCRIPCION>" +
                              "</RESPUESTA>");

                    //Se trae el acuse para guardarlo
                    oRespTFD33 = oClientTimbrado.ObtenerAcuseCancelacion(sTimbradoUsuario, sTimbradoPassword, sUUIDentificador);
                    // When the acknowledgement is obtained, its XML root is imported under
                    // RESPUESTA. If it is not, the response still reports success without it.
                    if (oRespTFD33.OperacionExitosa)
                    {
                        XmlDocument xDocAcuse = new XmlDocument();
                        xDocAcuse.LoadXml(oRespTFD33.XMLResultado);
                        oRespuesta.DocumentElement.AppendChild(oRespuesta.ImportNode(xDocAcuse.DocumentElement, true));
                    }
                }
                else
                {
                    // The failure text starts with the service error and its detailed error,
                    // followed by any per-UUID details.
                    sMensajeCancelacion = oRespCanc.MensajeError + Environment.NewLine;
                    sMensajeCancelacion += oRespCanc.MensajeErrorDetallado + Environment.NewLine;
                    
                    if (oRespCanc.DetallesCancelacion != null)
                    {
                        oDetallesCancel = oRespCanc.DetallesCancelacion.ToList();

                        foreach (M3.WSCFDI33.DetalleCancelacion oDetalles in oDetallesCancel)
                        {
                            sMensajeCancelacion += oDetalles.CodigoResultado + Environment.NewLine;
                            sMensajeCancelacion += oDetalles.MensajeResultado + Environment.NewLine;
                            sMensajeCancelacion += oDetalles.UUID + Environment.NewLine;
                        }
                    }

                    oRespuesta = new XmlDocument();
                    oRespuesta.LoadXml("<RESPUESTA>" +
                                  "<ERROR>" + 20004 + "</ERROR>" +
                                  "<DESCRIPCION>ERROR realizando cancelacion, oClientTimbrado.CancelarCFDI falló | " + sMensajeCancelacion + " </DESCRIPCION>" +
                              "</RESPUESTA>");

                    // Returning here skips the save at the end, so only success responses and
                    // unexpected-exception responses are written to disk.
                    return oRespuesta;
                }
            }
            catch (Exception ex)
            {
                // Unexpected exceptions produce 20001 and fall through to the save attempt.
                oRespuesta = new XmlDocument();
                oRespuesta.LoadXml("<RESPUESTA>" +
                                    "<ERROR>" + 20001 + "</ERROR>" +
                                    "<DESCRIPCION>ERROR NO CONTROLADO EN CancelacionCFDI | " + ex.Message + "</DESCRIPCION>" +
                                "</RESPUESTA>");
            }

            try
            {
                // Save errors are swallowed. When the exception happened before the paths were
                // set, both are empty and the target is just ".xml" in the current directory.
                oRespuesta.Save(sPathPDFRespuesta + sFolioRespuestaNC + ".xml");
            }
            catch
            {
            }
            return oRespuesta;
        }

        #region Metodos auxiliares
        /// <summary>
        /// Comparador del bien entregado por parte del SAT 
        /// vs el generado por el usuario, obtenidos valores
        /// del cfdiDocumento tomando como padrón el estrucutura v1.0
        /// </summary>
        /// <param name="sPathXmlOriginal"></param>
        /// <returns></returns>
        private bool RecalculoFacturaAgrupada(String sPathXmlOriginal)
        {
            try
            {
                // Rewrites the amounts of the XML file from Cantidad and ValorUnitario, then saves
                // over the same path. It returns false on any exception; in that case nothing is
                // saved, because Save is the last step.
                XmlDocument xDocData = new XmlDocument();
                XmlNamespaceManager xNameSpaceManager;
                XmlNodeList xSelectNodes, xSelectNodes2;
                string sTestNamespace = "http://www.sat.gob.mx/cfd/3";
                string sImporte, sTipoImpuesto, sTasa, sTasaEvaluacion;


                decimal dcmSubTotal = 0, dcmDescuentos = 0, dcmImpuestosTrasladados = 0;
                decimal dcmImporte = 0,
                        dcmImporteImpuesto = 0,
                        dcmImpuestosTrasladadosTemp = 0,
                        iTasaDecimal = 0,
                        dcmImpuestoCalculado = 0;

                /// Carga del xml original para poder comparar cálculos del 
                /// generado con el resultado del bien entregado.
                xDocData.Load(sPathXmlOriginal);
                xNameSpaceManager = new XmlNamespaceManager(xDocData.NameTable);
                xNameSpaceManager.AddNamespace("cfdi", sTestNamespace);

                xSelectNodes = xDocData.DocumentElement.SelectNodes("cfdi:Conceptos/cfdi:Concepto", xNameSpaceManager);

                foreach (XmlNode xSelectNode1 in xSelectNodes)
                {
                    // Importe becomes Cantidad times ValorUnitario rounded to two decimals;
                    // decimal.Parse and ToString here use the current culture.
                    dcmImporte = decimal.Parse(xSelectNode1.Attributes.GetNamedItem("Cantidad").InnerText.Trim());
                    dcmImpuestoCalculado = decimal.Parse(xSelectNode1.Attributes.GetNamedItem("ValorUnitario").InnerText.Trim());
                    dcmImporteImpuesto = (dcmImporte * dcmImpuestoCalculado);

                    //Element Concepto Importe
                    decimal dcmImporteACalcular = Math.Round(dcmImporteImpuesto, 2);
                    xSelectNode1.Attributes.GetNamedItem("Importe").InnerText = dcmImporteACalcular.ToString();
                    // SubTotal accumulates the rounded Importe values, not the unrounded products.
                    dcmSubTotal = dcmSubTotal + dcmImporteACalcular;

                    //Element Concepto Descuento
                    dcmDescuentos = dcmDescuentos + decimal.Parse(xSelectNode1.Attributes.GetNamedItem("Descuento").InnerText.Trim());

                    xSelectNodes2 = xSelectNode1.SelectNodes("cfdi:Impuestos/cfdi:Traslados/cfdi:Traslado", xNameSpaceManager);

                    if (xSelectNodes2.Count > 0)
                    {
                        dcmImpuestosTrasladadosTemp = 0;

                        foreach (XmlNode xSelectNode2 in xSelectNodes2)
                        {
                            // Taxes cascade: the first Traslado's base is the Concepto Importe,
                            // and each later Traslado's base adds the taxes before it. With
                            // Importe 100.00, a first rate of 0.08 gives 8.00, and a second rate
                            // of 0.16 then applies to 108.00, giving 17.28.
                            if (xSelectNodes2.Item(0).Equals(xSelectNode2))
                                dcmImpuestosTrasladadosTemp = dcmImporteACalcular;

                            //Element Concepto/Impuestos/Traslados/Impuesto
                            sTasa = xSelectNode2.Attributes.GetNamedItem("TasaOCuota").InnerText.Trim();
                            iTasaDecimal = decimal.Parse(sTasa);
                            decimal dcmTotalImpuestosTrasladados = dcmImpuestosTrasladadosTemp * iTasaDecimal;

                            decimal dcmTotalImpuestosCalculado = Math.Round(dcmTotalImpuestosTrasladados, 2);
                            // Base and Importe of each Traslado are overwritten with the
                            // recalculated values.
                            xSelectNode2.Attributes.GetNamedItem("Base").InnerText = dcmImpuestosTrasladadosTemp.ToString();
                            xSelectNode2.Attributes.GetNamedItem("Importe").InnerText = dcmTotalImpuestosCalculado.ToString();

                            dcmImpuestosTrasladadosTemp = dcmImpuestosTrasladadosTemp + dcmTotalImpuestosCalculado;
                            dcmImpuestosTrasladados = dcmImpuestosTrasladados + dcmTotalImpuestosCalculado;
                        }
                    }
                }

                // Imprimit del cfdi:Comprobante/cfdi:Impuestos principal reemplazando el valor con el nodo calculado previamente.
                XmlNode xSelectNode_Node_cfdi_impuestos = xDocData.DocumentElement.SelectSingleNode("cfdi:Impuestos", xNameSpaceManager);


                if (xSelectNode_Node_cfdi_impuestos != null)
                {

                    // The header total is the sum of all recalculated tax amounts.
                    xSelectNode_Node_cfdi_impuestos.Attributes.GetNamedItem("TotalImpuestosTrasladados").InnerText = dcmImpuestosTrasladados.ToString();

                    xSelectNodes = xSelectNode_Node_cfdi_impuestos.SelectNodes("cfdi:Traslados/cfdi:Traslado", xNameSpaceManager);

                    foreach (XmlNode xSelectNode in xSelectNodes)
                    {
                        decimal dcmImporteACalcular = 0;

                        //Remplazar Impuesto
                        sTipoImpuesto = xSelectNode.Attributes.GetNamedItem("Impuesto").InnerText.Trim();
                        sTasaEvaluacion = xSelectNode.Attributes.GetNamedItem("TasaOCuota").InnerText.Trim();

                        // Each header group is re-summed from the Concepto Traslados with the same
                        // Impuesto and TasaOCuota text.
                        xSelectNodes2 = xDocData.DocumentElement.SelectNodes("cfdi:Conceptos/cfdi:Concepto/cfdi:Impuestos/cfdi:Traslados/cfdi:Traslado[@Impuesto='" + sTipoImpuesto + "' and @TasaOCuota='" + sTasaEvaluacion + "']", xNameSpaceManager);

                        foreach (XmlNode xSelectNode2 in xSelectNodes2)
                        {
                            //Element cfdi:Comprobante/cfdi:Impuestos/cfdi:Impuesto
                            sImporte = xSelectNode2.Attributes.GetNamedItem("Importe").InnerText.Trim();
                            dcmImporteACalcular = dcmImporteACalcular + decimal.Parse(sImporte);
                        }
                        xSelectNode.Attributes.GetNamedItem("Importe").InnerText = dcmImporteACalcular.ToString();
                    }
                }

                //Modificar cfdi:Comprobante
                xDocData.DocumentElement.Attributes.GetNamedItem("SubTotal").InnerText = dcmSubTotal.ToString();
                // Total is SubTotal minus the summed discounts plus the summed taxes.
                xDocData.DocumentElement.Attributes.GetNamedItem("Total").InnerText = (dcmSubTotal - dcmDescuentos + dcmImpuestosTrasladados).ToString();

                xDocData.Save(sPathXmlOriginal);
                return true;
            }
            catch (Exception)
            {
                return false;
            }
        }

        private static void XsdValidationEventHandler(object sender, ValidationEventArgs e)
        {
            // Warnings are only traced. The first error is traced and thrown as ArgumentException,
            // which stops the validation that raised it.
            switch (e.Severity)
            {
                case XmlSeverityType.Warning:
                    System.Diagnostics.Trace.WriteLine("Warning {0}", e.Message);
                    break;

                case XmlSeverityType.Error:
                    System.Diagnostics.Trace.WriteLine("Error: {0}", e.Message);
                    throw new ArgumentException("Error validando xml con xsd: " + e.Message, "XsdValidationEventHandler");
            }
        }

        private XmlDocument TransformarXml(XmlDocument xDocFuente, ref string sXslPath, ref string sPdfPath)
        {
            // The first argument disables the XSLT document() function; the second enables
            // embedded script blocks.
            XsltSettings oXslSettings = new XsltSettings(false, true);
            XmlUrlResolver oXmlResolver = new XmlUrlResolver();
            XmlDocument xDocRespuesta = new XmlDocument();
            try
            {
                Winnovative.PdfConverter oPdfConv = new Winnovative.PdfConverter();
                // Letter pages, normal compression, and no header or footer.
                oPdfConv.PdfDocumentOptions.PdfPageSize = PdfPageSize.Letter;
                oPdfConv.PdfDocumentOptions.PdfCompressionLevel = PdfCompressionLevel.Normal;
                oPdfConv.PdfDocumentOptions.ShowHeader = false;
                oPdfConv.PdfDocumentOptions.ShowFooter = false;
                oPdfConv.LicenseKey = "WINNOVATIVE_LICENSE_KEY";

                //Hace el llamado transformando el XML desde el XSLT (con unos valores, que no serán usados, resolver... renderizarlos en la forma).
                var xXslCompileTransformer = new XslCompiledTransform(true);

                // The transform is compiled with debug support from the template path, and files
                // it references are resolved through the default URL resolver.
                xXslCompileTransformer.Load(sXslPath, oXslSettings, oXmlResolver);
                System.IO.StringWriter stringWriter = new System.IO.StringWriter();
                xXslCompileTransformer.Transform(xDocFuente, null, stringWriter);

                string strTransform = stringWriter.GetStringBuilder().ToString();
                // Double quotes become single quotes before the declaration is removed. The order
                // matters: the declaration written by the StringWriter matches the single-quoted
                // text of the next replace only after this first replace.
                strTransform = strTransform.Replace("\"", "'");
                strTransform = strTransform.Replace("<?xml version='1.0' encoding='utf-16'?>", "");
                stringWriter.Close();

                // Converts the HTML string to a PDF at the given path.
                oPdfConv.SavePdfFromHtmlStringToFile(strTransform, sPdfPath);
                stringWriter.Dispose();
                oXslSettings = null;
                oXmlResolver = null;
                oPdfConv = null;
                strTransform = string.Empty;
                xXslCompileTransformer = null;
                xDocRespuesta.LoadXml("<RESPUESTA>" +
                                            "<ERROR>" + 0 + "</ERROR>" +
                                            "<DESCRIPCION>Generacion Exitosa</DESCRIPCION>" +
                                        "</RESPUESTA>");
            }
            catch
            {
                // Any failure yields 20001 without the exception message.
                xDocRespuesta.LoadXml("<RESPUESTA>" +
                                            "<ERROR>" + 20001 + "</ERROR>" +
                                            "<DESCRIPCION>ERROR NO CONTROLADO EN TransformarXml</DESCRIPCION>" +
                                        "</RESPUESTA>");

            }
            return xDocRespuesta;
        }

        /// <summary>
        /// Retorna el texto de M$ convirtiendo el valor del precio
        /// </summary>
        /// <param name="valor">Valor del monto a escribir</param>
        /// <returns>Monto en letras</returns>
        public string precioNetoALetras_MX(double valor)
        {
            ServGenerales.Negocio.RNGral ogRNGral = new ServGenerales.Negocio.RNGral(gsIdkatios);
            string numeroLetras = "";

            // Cents come from the value printed with two decimals: 1160.5 prints "1160.50" and
            // gives "50". For a finite value the split always yields two parts.
            string[] cents = valor.ToString("0.00", CultureInfo.InvariantCulture).Split('.');
            string center;
            if (cents.Length == 2)
            {
                center = cents[1];
            }
            else
            {
                center = "";
            }
            // The result is the Spanish words of the value, then " PESOS ", the cents and "/100
            // M.N.".
            numeroLetras = ogRNGral.toTextSpanish(valor).ToString() + " PESOS " + center + "/100 M.N.";
            return numeroLetras;
        }

        /// <summary>
        /// Obtiene el valor del adicional Direccion de la ubicación, en caso de que no exista devolvera vacio
        /// </summary>
        /// <param name="oM3Ubicacion">Objeto con la ubicación de la cual se quiere obtener la dirección</param>
        /// <returns>ubicación de la tienda</returns>
        public string getDireccionTienda(M3Ubicacion oM3Ubicacion)
        {
            string direccion = "";
            // Takes the first adicional whose Atributo is Direccion; with none, the result is
            // empty text.
            var adiccionales = oM3Ubicacion.M3UbiAdicionales.Find(x => x.Atributo == "Direccion");
            if (adiccionales != null)
            {
                direccion = adiccionales.Valor;
            }
            return direccion;
        }

        /// <summary>
        /// Retomará las configuraciones FE de la forma de pago seleccionada, se toma la correspondencia con el ticket en donde está almacenado 
        /// el idPagFe, todo el bloque descrito en m3FormasPagoConfigFE será devuelto como una cadena tipo json covertido en xml, mediante el XmlDocumento xDocmultiForPagoConfig
        /// Es un JToken ya que este nos permitirá trabajarlo en código como un XML y un JSON al mismo tiempo. 
        /// </summary>
        /// <param name="idFormaPago">Retoma el idFormaPago en cuestión necesario para realizar la busqueda en la tabla y obtener sus configuraciones</param>
        /// <returns>registro en m3FormasPagoConfigFE para una forma de pago en cuestión: por ejemplo 
        /// <[registro idFormaPAgo=14] {"id": " 04","descripcion": "Tarjeta de crédito", "tipoMoneda": {"emisor": "04","nacional": "001"}}>
        ///     <result>
        ///         <id>04</id>
        ///         <descripcion>Tarjeta de crédito</descripcion>
        ///         <MetodoPago>PUE</MetodoPago>
        ///         <tipoMoneda>
        ///             <emisor>04</emisor>
        ///             <nacional>001</nacional>
        ///         </tipoMoneda>
        ///     </result>
        /// </registro>
        /// </returns>
        public JToken getConfigFETipoPago(int idFormaPago, M3Procesos oM3Procesos)
        {
            RNM3Maestro rnm3Maestro = new RNM3Maestro(gsIdkatios);
            XmlDocument xDocmultiForPagoConfig = new XmlDocument();
            // FormasPago record for the id. A null record returns null, which callers report as
            // 20003.
            M3.Models.Maestro.M3FormasPago cFPReg = rnm3Maestro.m3_getFormaPago(idFormaPago);
            string IdDinamica;
            if (cFPReg != null)
            {
                // Without a PorCaptura key, the parsed ConfigFE is returned as is, so it must
                // itself carry IdPagFe and Descripcion, and optionally MetodoPago and Restringido.
                JToken m3FormasPago = JToken.Parse(cFPReg.ConfigFE);

                if (m3FormasPago["PorCaptura"] != null)
                {
                    ConvertJson ogConvertJSON = new ConvertJson();
                    // The JSON is converted to XML under a Respuesta root so the PorCaptura rules
                    // can be read with XPath; Tipo and IdDinamica must both exist.
                    xDocmultiForPagoConfig = ogConvertJSON.convertJsonToXML(cFPReg.ConfigFE, "Respuesta");

                    String sTipo = xDocmultiForPagoConfig.DocumentElement.SelectSingleNode("PorCaptura/Tipo").InnerText.Trim();
                    IdDinamica = xDocmultiForPagoConfig.DocumentElement.SelectSingleNode("PorCaptura/IdDinamica").InnerText.Trim();

                    switch (sTipo.ToUpper())
                    {
                        case "XACTIVIDAD":
                            try
                            {
                                // Reads the value captured for IdDinamica on the payment line with
                                // this IdTipoPago. Any missing step throws and falls back to the
                                // fixed answer in the catch.
                                String sActividad = oM3Procesos.lM3PEncFP.Find(x => x.IdTipoPago == idFormaPago).M3PDinamByActividad.Find(x => x.IdDinamica == IdDinamica).Valor;
                                XmlNodeList xDocParams = xDocmultiForPagoConfig.DocumentElement.SelectNodes("PorCaptura/Param");
                                foreach (XmlNode xDocParam in xDocParams)
                                {
                                    // The first Param whose DinValor is contained in the captured
                                    // text wins; e.g. captured "VENTA MOSTRADOR" matches DinValor
                                    // "MOSTRADOR", and an empty DinValor matches everything. If no
                                    // Param matches, the original ConfigFE token is returned.
                                    if (sActividad.Contains(xDocParam.SelectSingleNode("DinValor").InnerText.Trim()))
                                    {
                                        // The answer JSON is built by string concatenation. A
                                        // double quote in a configured value breaks parsing, and
                                        // that exception lands in the catch below.
                                        string data = "{\"IdPagFe\": \"" + xDocParam.SelectSingleNode("IdPagFe").InnerText.Trim() + "\", " +
                                                       "\"Descripcion\": \"" + xDocParam.SelectSingleNode("Descripcion").InnerText.Trim() + "\"";
                                        if (xDocParam.SelectSingleNode("MetodoPago") != null)
                                        {
                                            data += ", \"MetodoPago\": \"" + xDocParam.SelectSingleNode("MetodoPago").InnerText.Trim() + "\"";
                                        }
                                        data += "}";
                                        m3FormasPago = JToken.Parse(data);
                                        break;
                                    }
                                    else {
                                        continue;
                                    }
                                }
                            }
                            catch
                            {
                                // Fallback answer with IdPagFe 28 and its description but no
                                // MetodoPago, so getMetodoPago then yields PUE.
                                string data = "{\"IdPagFe\": \"28\"," +
                                               "\"Descripcion\": \"Tarjeta de débito\"}";
                                m3FormasPago = JToken.Parse(data);
                            }
                            break;
                        case "XPROCESO":
                            {
                                // XPROCESO always answers with the same fixed IdPagFe 28.
                                string data = "{\"IdPagFe\": \"28\"," +
                                               "\"Descripcion\": \"Tarjeta de débito\"}";
                                m3FormasPago = JToken.Parse(data);

                                break;
                            }

                        default:
                            // Any other Tipo returns null, which callers turn into 20003.
                            return null;
                    }
                }

                return m3FormasPago;
            }
            return null;
        }

        /// <summary>
        /// Genera un documento xMl con los datos provenientes de M3Generales de la emprea. Nótese el método utilizado para calcular los impuestos. 
        /// </summary>
        /// <returns></returns>
        private XmlDocument GetImpuestosFromM3GENERALES()
        {
            RNM3 ogRNM3 = new RNM3(this.gsIdkatios, "", "");
            XmlDocument xDoc = new XmlDocument();
            try
            {
                // Loads the tax set named DEFAULT. Any failure returns a RESPUESTA with 9999
                // instead of throwing, and completarImpuestos ignores that document.
                xDoc.LoadXml(ogRNM3.GetImpuestosFromM3GENERALESByName("DEFAULT"));
                return xDoc;
            }
            catch (Exception ex)
            {
                xDoc.LoadXml("<RESPUESTA><ERROR>9999</ERROR><DESCRIPCION>GetImpuestosFromM3GENERALES: " + ex.Message + "</DESCRIPCION></RESPUESTA>");
                return xDoc;
            }
        }

        /// <summary>
        /// Segun el TipoComprobante es el metodo de pago que redirige, siendo uno de -Ingreso:Pago -Egreso:Credito
        /// </summary>
        /// <param name="sMetodoPago">El cual se obtiene de los tipos de pago de M3, para el egreso sera siempre Credito</param>
        /// <returns>Realiza un arreglo de string que contiene el codigo y la descripcion</returns>
        private string[] getMetodoPago(string sMetodoPago)
        {
            string[] idMetodoPago;

            // Exact, case-sensitive match on "PPD". Every other input, including empty text or a
            // comprobante type, yields PUE with its description.
            switch (sMetodoPago)
            {
                case "PPD":
                    idMetodoPago = new string[] { "PPD", "Pago en parcialidades o diferido" };
                    break;

                default:
                    idMetodoPago = new string[] { "PUE", "Pago en una sola exhibición" };
                    
                    break;

            }
            return idMetodoPago;
            
        }

        #endregion
    }
}
