/*
 * Loan business logic for one tenant, over the company database whose connection string the
 * constructor resolves. Creating a loan (prestamo_add, then prestamos_addWE8) runs several steps
 * on one SQL transaction from GSQL.crearTransaccion: the account, the diary transaction, the plan,
 * the accounting and the process-state moves; it commits only when those steps report zero errors.
 * Updates (prestamos_upd) follow the same pattern around SP_UPDPRESTAMO, the charge rewrites and
 * the additional captures. Helper methods that take an SqlCommand run on the caller's transaction
 * and leave commit or rollback to it. Many outcomes come back as RESPUESTA XML with an ERROR
 * element rather than as exceptions. loParametros and OCPrestamo carry state between calls on the
 * same instance.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Data;
using System.Xml;
using System.Xml.Serialization;
using System.Configuration;
using System.Data.SqlClient;
using Newtonsoft.Json;
using Newtonsoft;
using System.Globalization;
using System.Threading;
using PrisaDex;
using WE8Persistencia;
using GSQL = WE8Persistencia.GSQL;
using RenveRex;
using WE8Generales;
using Contable.Negocio;
using Trace;
using Cuenta = RenveRex.Cuenta;
using Newtonsoft.Json.Linq;
using System.IO;
namespace Prestamos.Negocio
{
    /// <summary>
    /// Each instance is tied to the tenant id given to its constructor. Methods build a fresh GSQL
    /// on gsConexion unless they are handed a command, so the only state shared between calls lives
    /// in the fields below.
    /// </summary>
    public class RNPrestamo
    {
        /// <summary>
        /// Tenant key. It is sent as the tenant parameter of the stored procedures, used in the
        /// SELECTs that filter by tenant, and given to each collaborator built here, such as
        /// RNGeneral, FRNLorrinix, RNDiario and PRSTSM.
        /// </summary>
        private string gsIdLorrinix;
        /// <summary>
        /// Used by the constructor to obtain the company connection string.
        /// </summary>
        private conectBD goConectBD;
        /// <summary>
        /// Connection string for the GSQL and Cuenta objects built here; insertFNZXCredito is the
        /// exception and builds its own string from configuration.
        /// </summary>
        private string gsConexion;
        private Parametros oloParametros;

        /// <summary>
        /// Null until prestamos_addWE8 assigns a new Parametros. prestamos_upd and
        /// prestamos_Simulacion pass this.loParametros to PRSTSM, so they receive whatever an
        /// earlier call on this instance left there, or null.
        /// </summary>
        public Parametros loParametros
        {
            get { return oloParametros; }
            set { oloParametros = value; }
        }

        private PRSTSM goPrestamo;
        /// <summary>
        /// When non-null, procesarGenCXPCXC works on this loan object instead of building one from
        /// its xDoc argument. prestamos_upd assigns it just before each CXC/CXP call, and nothing
        /// in this class clears it afterwards.
        /// </summary>
        public PRSTSM OCPrestamo
        {
            get { return goPrestamo; }
            set { goPrestamo = value; }
        }
        /// <summary>
        /// conectBD resolves the company database for the tenant. The resulting string stays fixed
        /// for the life of the instance, so working with another tenant means building a new
        /// RNPrestamo.
        /// </summary>
        public RNPrestamo(string sIdLorrinix)
        {
            gsIdLorrinix = sIdLorrinix;
            goConectBD = new conectBD(sIdLorrinix);
            gsConexion = goConectBD.getEmpresaBDat();
        }
        /// <summary>
        /// Stores the XML as a process row with state PROCESO, service IMPORTAR and type GARRIREX;
        /// no loan is created here. tdoc and ndoc are stored as TDoc and NDoc, and the returned
        /// string is whatever InsertProceso reports.
        /// </summary>
        public string add_PrestamosGARRIREX(XmlDocument xPrestamos, string tdoc, string ndoc)
        {
            WE8Generales.ProcesosEA oProceso = new WE8Generales.ProcesosEA(gsIdLorrinix);
            oProceso.Data1 = xPrestamos.OuterXml;
            oProceso.NombreArchivoE = "Creación cuota externa";
            oProceso.IdPlantilla = "0008";
            oProceso.TDoc = tdoc;
            oProceso.NDoc = ndoc;
            oProceso.Estado = "PROCESO";
            oProceso.TipoServicio = "IMPORTAR";
            oProceso.TipoProceso = "GARRIREX";
            return oProceso.InsertProceso(oProceso);
        }
        /// <summary>
        /// jParams must hold idPrestamo, tDocUActivo and nDocUActivo, plus the CONSECUTIVO, ESTADO
        /// and SUBESTADO keys that getxParametro reads. A missing key yields a null JToken and a
        /// NullReferenceException on ToString. The stored loan's plan XML and the parameter XML go
        /// to cambioEstadoPresentacion, and the method returns an empty string in every case.
        /// </summary>
        public string cambiarEstadoPrestamo(JObject jParams)
        {
            FRNLorrinix oLorrinix = new FRNLorrinix(gsIdLorrinix);
            PRSTSM oPrstm = oLorrinix.get_OPrestamo(jParams["idPrestamo"].ToString(), "1");
            XmlDocument xParametros = new XmlDocument();
            XmlDocument xResultado = new XmlDocument();
            xParametros = getxParametro(jParams);
            xResultado = oLorrinix.cambioEstadoPresentacion(oPrstm.TraerPlanXML(false).OuterXml, jParams["tDocUActivo"].ToString(), jParams["nDocUActivo"].ToString(), "", xParametros.OuterXml, "");
            return "";
        }
        /// <summary>
        /// Builds the parameter document for a state change. For CONSECUTIVO "7", ESTADO "A" and
        /// SUBESTADO "B", the result is a PARAMETROS root with six ATRIBUTO children, in this
        /// order: ID=FPG (today as yyyy/MM/dd), ID=REF (empty), ID=MANUAL (1), ID=CONSECUTIVO (7),
        /// ID=ESTADO (A) and ID=SUBESTADO (B).
        /// </summary>
        public XmlDocument getxParametro(JObject jParams)
        {
            XmlDocument xDoc = new XmlDocument();
            //DECLARACION
            //Create the XML Declaration, and append it to XML document
            XmlDeclaration xmldecl;
            // The document is still empty here, so DocumentElement is null. InsertBefore with a
            // null reference appends the declaration, and the root added next lands after it.
            xmldecl = xDoc.CreateXmlDeclaration("1.0", "UTF-8", null);
            XmlElement root = xDoc.DocumentElement;
            xDoc.InsertBefore(xmldecl, root);
            //CUERPO
            XmlNode nRoot, nNew;
            XmlAttribute oAtributo;
            //NODO PRINCIPAL
            nRoot = xDoc.CreateElement(string.Empty, "PARAMETROS", string.Empty);
            xDoc.AppendChild(nRoot);
            // INICIO ATRIBUTOS VIENE DESDE EL FRONT
            nNew = xDoc.CreateElement(string.Empty, "ATRIBUTO", string.Empty);
            oAtributo = xDoc.CreateAttribute("ID");
            oAtributo.Value = "FPG";
            nNew.Attributes.Append(oAtributo);
            // In a custom format the slash stands for the culture's date separator, so this text
            // follows the current thread culture; under the en-US culture set by culture() it is a
            // slash.
            XmlText nTextF = xDoc.CreateTextNode(DateTime.Now.ToString("yyyy/MM/dd"));
            nNew.AppendChild(nTextF);
            nRoot.AppendChild(nNew);
            nNew = xDoc.CreateElement(string.Empty, "ATRIBUTO", string.Empty);
            oAtributo = xDoc.CreateAttribute("ID");
            oAtributo.Value = "REF";
            nNew.Attributes.Append(oAtributo);
            XmlText nTextR = xDoc.CreateTextNode("");
            nNew.AppendChild(nTextR);
            nRoot.AppendChild(nNew);
            nNew = xDoc.CreateElement(string.Empty, "ATRIBUTO", string.Empty);
            oAtributo = xDoc.CreateAttribute("ID");
            oAtributo.Value = "MANUAL";
            nNew.Attributes.Append(oAtributo);
            XmlText nTextMA = xDoc.CreateTextNode("1");
            nNew.AppendChild(nTextMA);
            nRoot.AppendChild(nNew);
            nNew = xDoc.CreateElement(string.Empty, "ATRIBUTO", string.Empty);
            oAtributo = xDoc.CreateAttribute("ID");
            oAtributo.Value = "CONSECUTIVO";
            nNew.Attributes.Append(oAtributo);
            // CONSECUTIVO, ESTADO and SUBESTADO must be present in jParams. ToString on a string
            // JValue gives the raw text, without JSON quotes.
            XmlText nTextCON = xDoc.CreateTextNode(jParams["CONSECUTIVO"].ToString());
            nNew.AppendChild(nTextCON);
            nRoot.AppendChild(nNew);
            nNew = xDoc.CreateElement(string.Empty, "ATRIBUTO", string.Empty);
            oAtributo = xDoc.CreateAttribute("ID");
            oAtributo.Value = "ESTADO";
            nNew.Attributes.Append(oAtributo);
            XmlText nTextE = xDoc.CreateTextNode(jParams["ESTADO"].ToString());
            nNew.AppendChild(nTextE);
            nRoot.AppendChild(nNew);
            nNew = xDoc.CreateElement(string.Empty, "ATRIBUTO", string.Empty);
            oAtributo = xDoc.CreateAttribute("ID");
            oAtributo.Value = "SUBESTADO";
            nNew.Attributes.Append(oAtributo);
            XmlText nTextSE = xDoc.CreateTextNode(jParams["SUBESTADO"].ToString());
            nNew.AppendChild(nTextSE);
            nRoot.AppendChild(nNew);

            return xDoc;
        }

        public XmlDocument get_AmortizacionReal(string idPrestamo)
        {
            FRNLorrinix oLorrinix = new FRNLorrinix(gsIdLorrinix);
            // new DateTime() is DateTime.MinValue; it is passed as the date argument of
            // getAmortizacionReal.
            return oLorrinix.getAmortizacionReal(idPrestamo, new DateTime());
        }

        /// <summary>
        /// Returns the rows of SP_GetInstruccionIdGiro for a request. idProceso is compared after
        /// ToUpper and Trim, so " prestamo " counts as PRESTAMO. In that case the id is a loan id
        /// and is first replaced by that loan's SOLICITUD column. The procedure is then called with
        /// entity type and process both set to SOLICITUD. A null idProceso throws before any query
        /// runs.
        /// </summary>
        public XmlDocument getInstruccionGirobySolicitud(string idSolicitud, string idProceso)
        {
            WE8Persistencia.GSQL oSQL = new WE8Persistencia.GSQL(gsConexion);
            long lError = 0;
            string sError = string.Empty;

            if (idProceso.ToUpper().Trim() == "PRESTAMO")
            {
                // escaparSQL doubles single quotes in the caller's id so the value stays inside
                // its literal.
                string sQuery = "SELECT SOLICITUD FROM PRSTMS WHERE IDKATIOS='" + gsIdLorrinix + "' AND IDPRESTAMO='" + escaparSQL(idSolicitud) + "'";
                idSolicitud = oSQL.sql_SeleccionValor(sQuery, ref lError, ref sError);
            }

            SqlCommand oCmdEjecutar = oSQL.crearComando(ref lError, ref sError);
            SqlParameter oParam = new SqlParameter();
            oCmdEjecutar.Parameters.Clear();
            oCmdEjecutar.CommandType = CommandType.StoredProcedure;
            oCmdEjecutar.CommandText = "SP_GetInstruccionIdGiro";
            oParam = oCmdEjecutar.Parameters.Add("@IdLorrinix", SqlDbType.VarChar);
            oParam.Value = gsIdLorrinix;
            oParam = oCmdEjecutar.Parameters.Add("@TipoEntidad", SqlDbType.VarChar);
            oParam.Value = "SOLICITUD";
            oParam = oCmdEjecutar.Parameters.Add("@IdEntidad", SqlDbType.VarChar);
            oParam.Value = idSolicitud;
            oParam = oCmdEjecutar.Parameters.Add("@Proceso", SqlDbType.VarChar);
            oParam.Value = "SOLICITUD";

            XmlDocument xRata = oSQL.sql_SeleccionRegistrosXMLExplicit(oCmdEjecutar, ref lError, ref sError, false, false);
            // The connection is closed before returning; the rows are already held in the xRata
            // document.
            oSQL.closeConnection();
            return xRata;
        }

        public string getFiltroXMLCC(string producto)
        {
            FRNLorrinix oLorrinix = new FRNLorrinix(gsIdLorrinix);
            XmlDocument xDefinition = oLorrinix.empresa_ProductosxFondo(producto);
            XmlDocument xXMLCC = new XmlDocument();
            // The placeholder root keeps xXMLCC valid when the product has no XMLCC; the LoadXml
            // below replaces it entirely.
            xXMLCC.LoadXml("<RESPUESTA/>");
            XmlDocument xAux = new XmlDocument();
            string consulta = "";
            if (xDefinition.SelectSingleNode("RESPUESTA/row/@XMLCC")!= null)
            {
                xXMLCC.LoadXml(xDefinition.SelectSingleNode("RESPUESTA/row/@XMLCC").InnerText);

                if(xXMLCC.SelectSingleNode("DEFINICION/DESEMBOLSO/CUENTAS/@FILTRO")!= null)
                {
                    consulta = xXMLCC.SelectSingleNode("DEFINICION/DESEMBOLSO/CUENTAS/@FILTRO").InnerText;
                }
            }
            return consulta;
        }
        public string DesembolsoconVenta(string producto)
        {
            FRNLorrinix oLorrinix = new FRNLorrinix(gsIdLorrinix);
            XmlDocument xDefinition = oLorrinix.empresa_ProductosxFondo(producto);
            XmlDocument xXMLCC = new XmlDocument();
            xXMLCC.LoadXml("<RESPUESTA/>");
            XmlDocument xAux = new XmlDocument();
            string consulta = "false";
            if (xDefinition.SelectSingleNode("RESPUESTA/row/@XMLCC") != null)
            {
                xXMLCC.LoadXml(xDefinition.SelectSingleNode("RESPUESTA/row/@XMLCC").InnerText);

                if (xXMLCC.SelectSingleNode("DEFINICION/DESEMBOLSO/CUENTAS/@VENDER") != null)
                {
                    // The value is read from CUENTAS/@VENDER, the same attribute whose existence
                    // is checked.
                    consulta = xXMLCC.SelectSingleNode("DEFINICION/DESEMBOLSO/CUENTAS/@VENDER").InnerText;
                }
            }
            return consulta;
        }

        /// <summary>
        /// Filters the product's Documentos XML by form. With Documentos = &lt;RESPUESTA&gt;&lt;DOC
        /// FORMA='A'/&gt;&lt;DOC FORMA='B'/&gt;&lt;DOC FORMA='A'/&gt;&lt;/RESPUESTA&gt; and forma
        /// "A", the result is a RESPUESTA holding the two A elements in document order. No
        /// Documentos attribute, or no match, gives an empty &lt;RESPUESTA/&gt;.
        /// </summary>
        public XmlDocument getDocumentosxForma(string producto, string forma)
        {
            FRNLorrinix oLorrinix = new FRNLorrinix(gsIdLorrinix);
            XmlDocument xDefinition = oLorrinix.empresa_ProductosxFondo(producto);

            XmlDocument xDocumentos = new XmlDocument();
            xDocumentos.LoadXml("<RESPUESTA/>");
            XmlDocument xAux = new XmlDocument();

            if (xDefinition.SelectSingleNode("RESPUESTA/row/@Documentos") != null)
            {
                xAux.LoadXml(xDefinition.SelectSingleNode("RESPUESTA/row/@Documentos").InnerText);
                // The XPath is evaluated again for the count and for each element. forma is placed
                // inside single quotes, so a value containing an apostrophe makes the expression
                // invalid and SelectNodes throws.
                for(int i=0; i<xAux.SelectNodes("RESPUESTA/DOC[@FORMA='"+forma+"']").Count; i++) {
                    // ImportNode with deep=true copies each DOC and its children into xDocumentos.
                    // This is needed because a node belonging to xAux cannot be appended to
                    // another document directly.
                    XmlNode newDoc = xDocumentos.ImportNode(xAux.SelectNodes("RESPUESTA/DOC[@FORMA='" + forma + "']")[i],true);
                    xDocumentos.DocumentElement.AppendChild(newDoc);
                }
            }
            else
            {
                xDocumentos.LoadXml("<RESPUESTA/>");
            }
            return xDocumentos;
        }

        public XmlDocument get_VentaPrestamo(string isIdCuenta, string idProyecto)
        {
            try
            {
                WE8Persistencia.GSQL oSQL = new WE8Persistencia.GSQL(gsConexion);
                long lError = 0;
                string sError = "";
                SqlParameter oParam = new SqlParameter();
                SqlCommand oCmdEjecutar = oSQL.crearComando(ref lError, ref sError);
                if (oCmdEjecutar == null)
                {
                    oSQL.closeConnection();
                    return null;
                }
                oCmdEjecutar.Parameters.Clear();
                oCmdEjecutar.CommandType = CommandType.StoredProcedure;
                oCmdEjecutar.CommandText = "SP_GetVentaPrestamo";
                oParam = oCmdEjecutar.Parameters.Add("@IDKATIOS", SqlDbType.VarChar);
                oParam.Value = gsIdLorrinix;
                oParam = oCmdEjecutar.Parameters.Add("@IDPRESTAMO", SqlDbType.VarChar);
                oParam.Value = isIdCuenta;
                oParam = oCmdEjecutar.Parameters.Add("@Proyecto", SqlDbType.VarChar);
                oParam.Value = idProyecto;

                XmlDocument xVentaPrestamo = new XmlDocument();
                xVentaPrestamo = oSQL.sql_SeleccionRegistrosXMLExplicit(oCmdEjecutar, ref lError, ref sError, false, false);
                if (lError == 0)
                    return xVentaPrestamo;

                // Reloading xVentaPrestamo replaces whatever XML the failed query produced with
                // the fixed error document.
                xVentaPrestamo.LoadXml("<RESPUESTA><ERROR>NO SE PUDO TRAER LA INFORMACION </ERROR></RESPUESTA>");
                return xVentaPrestamo;
            }
            catch (Exception)
            {
                XmlDocument Error = new XmlDocument();
                Error.LoadXml("<RESPUESTA><ERROR>NO SE PUDO TRAER LA INFORMACION </ERROR></RESPUESTA>");
                return Error;
            }
        }

        /// <summary>
        /// Returns the loan's PrestamosCargos rows as raw XML. On failure, DESCRIPCION joins the
        /// error number and the message with no separator: lError 5 and sError "timeout" give
        /// "5timeout".
        /// </summary>
        public XmlDocument getPagos(string sIdprestamo)
        {
            XmlDocument xResultado = new XmlDocument();
            string sSQL = "";
            sSQL = " select * from PrestamosCargos WITH NOLOCK where IdLorrinix='" + gsIdLorrinix + "' and IdPrestamo='" + escaparSQL(sIdprestamo) + "' for xml raw,type ";
            WE8Persistencia.GSQL oSQL = new WE8Persistencia.GSQL(gsConexion);
            long lError = 0;
            string sError = "";
            XmlDocument xRata = oSQL.sql_SeleccionRegistrosXML(sSQL, ref lError, ref sError);
            if (lError == 0)
            {
                return xRata;
            }
            else
            {
                xResultado.LoadXml("<RESPUESTA><ERROR>10003</ERROR><DESCRIPCION>" + lError.ToString() + sError + "</DESCRIPCION></RESPUESTA>");
                return xResultado;
            }
        }
        /// <summary>
        /// Creates a loan inside one transaction. The order is: validate the debtor, build PRSTSM
        /// from the plan XML, open the transaction, assign Ctivo, read the product's CREARPRESTAMO
        /// IDTRX, create or attach the account, open the diary transaction, run addPrestamo (plus
        /// the variable installments for VAR loans), apply the product's accounting, then move the
        /// loan's process state and, if linked, the request's. A step that throws after the
        /// transaction exists rolls back and returns null. On success the result carries ERROR,
        /// CTIVO and IDPRESTAMO.
        /// </summary>
        public XmlDocument prestamos_addWE8(string sTDocUsuarioActivo, string sNDocUsuarioActivo, string sUrlStorage, string xDoc, XmlDocument xSolicitud, bool bIncorporacion, string sCuotas, string sAdministrativos, string sIdCuenta, string sIdDiario, string sNPagaduria, XmlDocument xProcesos, string sCtivoUsuario, Solicitud oSolicitud, List<DetalleVar> olDetalleVar)
        {
            XmlDocument xRetorno = new XmlDocument();
            FRNLorrinix oLorrinix = new FRNLorrinix(gsIdLorrinix);
            XmlDocument xDetalle = new XmlDocument();
            WE8Persistencia.GSQL oSQL = new WE8Persistencia.GSQL(gsConexion);
            string sError = "";
            decimal idComecial = 0;
            SqlParameter oParam = new SqlParameter();
            XmlDocument xDiasIncorporacion = new XmlDocument();
            string sIdAccion = "CREARPRESTAMO";
            string sNoDiario = "";
            long l_Cf = 0;
            string sCodCtivo = "";
            XmlDocument xFactoring = new XmlDocument();
            XmlNode xNodetrxs;
            XmlDocument xFactoringProceso = new XmlDocument();
            string sTrxFactoringTmp;
            XmlDocument xTTrxFact = new XmlDocument();
            XmlDocument xResultadoCreacionCuenta = new XmlDocument();
            XmlDocument xContable = new XmlDocument();
            XmlDocument xResultadoContable = new XmlDocument();
            long l_Ctivo = 0;
            XmlDocument xContableTotal = new XmlDocument();
            SqlCommand oCmdEjecutar = null;
            RNGeneral oRNGeneral = new RNGeneral(gsIdLorrinix);
            try
            {
                // Runs before the transaction is opened, so a badly formed debtor surfaces as an
                // exception from this method, through the catch's rethrow, rather than as a null
                // result.
                validacionPersona(xDoc);
                // The same Parametros instance goes into PRSTSM and stays in loParametros, so
                // later prestamos_upd or prestamos_Simulacion calls on this object receive it.
                loParametros = new Parametros();
                PRSTSM oPrstm = new PRSTSM(gsIdLorrinix, sTDocUsuarioActivo, sNDocUsuarioActivo, sUrlStorage, xDoc, false, bIncorporacion, sCuotas, sAdministrativos, "", this.loParametros, false, "");
                oPrstm.CrearCuenta = 1; // the plan XML does not carry the CrearCuenta that prestamo_add, the one caller, sets
                // l_Cf starts as the transaction's error code. Later steps also write to it, and
                // the check after the VAR step throws on any non-zero value they left.
                oCmdEjecutar = oSQL.crearTransaccion(ref l_Cf, ref sError);
                if (oCmdEjecutar == null)
                {
                    oSQL.closeConnection();
                    return null;
                }
                /// llamado al SP para sacar los consecutivos y almacenar sobre los nodos 
                if (sCtivoUsuario != "-1")
                {
                    // A user-supplied number takes precedence. decimal.TryParse leaves idComecial
                    // at 0 for text that does not parse, so "abc" gives Ctivo 0 rather than an
                    // error.
                    decimal.TryParse(sCtivoUsuario, out idComecial);
                    oPrstm.Ctivo = idComecial;
                }
                else
                {
                    // Otherwise the number comes from the product. Its ctivo (or -1, see
                    // empresa_GetCtivoxProducto) goes to get_CtivoFondondeador, and the part after
                    // the first hyphen of the answer is converted: an answer of "X-17" gives Ctivo
                    // 17. An answer without a hyphen makes GetValue(1) throw.
                    oPrstm.Ctivo = Convert.ToDecimal(oRNGeneral.get_CtivoFondondeador(empresa_GetCtivoxProducto(oPrstm.Producto).ToString(), oCmdEjecutar).Split('-').GetValue(1));
                }
                oPrstm.DetalleVar = olDetalleVar;
                // Prefixes the description with Ctivo padded to five digits: Ctivo 42 and " Auto "
                // give "00042 Auto". A Ctivo longer than five digits is written in full.
                oPrstm.Descripcion = oPrstm.Ctivo.ToString("00000") + " " + oPrstm.Descripcion.Trim().Trim();
                XmlDocument xProceso = new XmlDocument();
                xProceso.LoadXml("<CATEGORIAS></CATEGORIAS>");
                string sCat = "";
                // The product row supplies both TrxsPPal, which picks the IDTRX that opens the
                // diary, and Trxs, which picks the accounting to apply. If the product is not
                // found, xr is null and the next line throws, rolling everything back.
                xContableTotal = empresa_DProductosxFondo(oPrstm.Producto);
                XmlNode xr = xContableTotal.SelectSingleNode("/RESPUESTA/row");
                // "//TrxsPPal" searches the whole product document, not only below xr. Its inner
                // XML is loaded as a new document, so it must consist of a single root element.
                xFactoring.LoadXml(xr.SelectSingleNode("//TrxsPPal").InnerXml);
                // These three checks require a CREARPRESTAMO entry, an IDTRX on it, and an IDTRX
                // that is not blank after trimming. Each failure throws and rolls the transaction
                // back through the catch.
                if (xFactoring.SelectSingleNode("//TRX[@TRX='" + sIdAccion.Trim().ToUpper() + "']") == null)
                    throw (new Exception("Error: No existe transaccion principal configurada en TrxsPPal"));
                if (xFactoring.SelectSingleNode("//TRX[@TRX='" + sIdAccion.Trim().ToUpper() + "' and @IDTRX]") == null)
                    throw (new Exception("Error: No existe IDTRX configurado en TrxsPPal"));
                sTrxFactoringTmp = xFactoring.SelectSingleNode("//TRX[@TRX='" + sIdAccion.Trim().ToUpper() + "']").Attributes.GetNamedItem("IDTRX").Value.Trim();
                if (sTrxFactoringTmp.Trim().Equals(string.Empty))
                    throw (new Exception("Error: IDTRX  es vacio en la configuracion de TrxsPPal"));

                string sCtivoFondondeador = "";

                // Category for the new account: CATEGORIAPRESTAMO/@VALOR from the product's Trxs,
                // else its Clasificacion attribute, else "".
                sCat = getCategoriaParaCuentaPrestamo(ref oPrstm);

                // There are two ways to get the account. With an empty sIdCuenta, which is what
                // prestamo_add sends, CrearCuenta is 1 here and the id comes from
                // get_CtivoFondo("0804") on this transaction. With a supplied sIdCuenta, that id
                // is used, and get_CtivoFondo("0804", true) is called without the transaction to
                // fill sCtivoFondondeador. Either way Cuenta receives gsConexion, not
                // oCmdEjecutar, and IdPrestamo becomes the account's IdCuenta.
                if (sIdCuenta.Trim().Equals(String.Empty))
                {
                    if (oPrstm.CrearCuenta == 1)
                    {
                        // Only the part before the first hyphen of the answer is kept, so "15-3"
                        // gives account id "15".
                        sIdCuenta = oRNGeneral.get_CtivoFondo("0804", oCmdEjecutar, ref l_Cf).Split('-')[0];
                        Cuenta oCuentaTmp = new Cuenta(gsConexion, gsIdLorrinix, sCtivoFondondeador, oPrstm.Descripcion.TrimEnd(), sCat, 0, oPrstm.FechaCreacion, oPrstm.CapitalSolicitado, oPrstm.IdTipoPrestamo, "", oPrstm.IdPrestamo, "COPESO", "", oPrstm.IdTipoPrestamo, 1, "", "", "", oPrstm.TDoc, oPrstm.NDoc, true, sCat, "", sIdCuenta, "Abierta");
                        oPrstm.IdPrestamo = oCuentaTmp.IdCuenta.ToString();
                        // CrearCuenta goes back to 0 once IdPrestamo has been taken from the
                        // account.
                        oPrstm.CrearCuenta = 0;
                    }
                } else
                {
                    sCtivoFondondeador = oRNGeneral.get_CtivoFondo("0804", true).Split('-')[0];
                    Cuenta oCuentaTmp = new Cuenta(gsConexion, gsIdLorrinix, sCtivoFondondeador, oPrstm.Descripcion.TrimEnd(), sCat, 0, oPrstm.FechaCreacion, oPrstm.CapitalSolicitado, oPrstm.IdTipoPrestamo, "", oPrstm.IdPrestamo, "COPESO", "", oPrstm.IdTipoPrestamo, 1, "", "", "", oPrstm.TDoc, oPrstm.NDoc, true, sCat, "", sIdCuenta, "Abierta");
                    oPrstm.IdPrestamo = oCuentaTmp.IdCuenta.ToString();
                    oPrstm.CrearCuenta = 0;
                }

                RNDiario oDiario = new RNDiario(gsIdLorrinix);
                RNContable oContable = new RNContable(gsIdLorrinix, sTDocUsuarioActivo, sNDocUsuarioActivo);
                /// obtener idTipo diario y trx de la transaccion a aplicar (diario + crear transaccion por contabilidad)
                xResultadoContable = oDiario.crearTransaccionDiario(sTrxFactoringTmp, 0, oPrstm.TDoc.Trim() + "-" + oPrstm.NDoc.Trim(), oPrstm.Descripcion, oPrstm.IdPrestamo, string.Empty, string.Empty, oCmdEjecutar, "P");
                if (xResultadoContable.SelectSingleNode("//ERROR").InnerText != "0")
                    throw (new Exception("Error creando transaccion en el diario"));
                if (xResultadoContable.SelectSingleNode("//TRANSACCION/@IdDiario") == null)
                    throw (new Exception("Error al crear la transaccion"));
                if (xResultadoContable.SelectSingleNode("//TRANSACCION/@CodCtivo") == null)
                    throw (new Exception("Error al crear la transaccion"));
                if (xResultadoContable.SelectSingleNode("//TRANSACCION/@Ctivo") == null)
                    throw (new Exception("Error al crear la transaccion"));
                // Whatever the caller passed in sIdDiario is replaced by the id of the diary
                // transaction just created.
                sIdDiario = xResultadoContable.SelectSingleNode("//TRANSACCION/@IdDiario").InnerText;
                sCodCtivo = xResultadoContable.SelectSingleNode("//TRANSACCION/@CodCtivo").InnerText;
                sNoDiario = xResultadoContable.SelectSingleNode("//TRANSACCION/@Ctivo").InnerText;
                // Procesar línea de amortización
                XmlDocument xParams = new XmlDocument();
                string sXMLParams = "";
                // For sNPagaduria "7" this yields <PARAMETROS><PARAMETRO
                // ID='NPAGADURIA'>7</PARAMETRO></PARAMETROS>. The value is not escaped, so a '<'
                // or '&' in it makes LoadXml throw and the creation rolls back.
                sXMLParams = "<PARAMETROS>";
                sXMLParams = sXMLParams + "<PARAMETRO ID='NPAGADURIA'>" + sNPagaduria;
                sXMLParams += "</PARAMETRO>";
                sXMLParams += "</PARAMETROS>";
                xParams.LoadXml(sXMLParams);
                // Convert.ToInt64 requires the diary id to be numeric. addPrestamo runs on the
                // shared command and returns a document whose DIARIO element is merged into the
                // accounting input below.
                xDiasIncorporacion = oPrstm.addPrestamo(Convert.ToInt64(sIdDiario), oCmdEjecutar, xSolicitud, xParams);
                // Only VAR loans get their installments from DetalleVar, the list prestamo_add
                // takes from the caller's PRSTSM; other loan types need nothing extra at this
                // point.
                switch (oPrstm.IdTipoPrestamo.Trim().ToUpper())
                {
                    case "VAR":
                        oPrstm.addAmortizacionVarFromDetalleVar(ref l_Cf, oCmdEjecutar, oLorrinix);
                        break;
                }
                // l_Cf has been written by crearTransaccion, by get_CtivoFondo when a new account
                // was made, and by addAmortizacionVarFromDetalleVar. A non-zero code from any of
                // them stops the creation here.
                if (l_Cf != 0)
                {
                    throw (new Exception("Error al cargar la informacion variable"));
                }
                xContableTotal = oPrstm.TraerPlanXML(false); // a new document: the product row came in an XmlDataDocument, which loads once
                try
                {
                    // Adds the DIARIO element from addPrestamo to the plan document that
                    // accounting reads. If addPrestamo returned no DIARIO, ImportNode(null) throws
                    // and the empty catch lets accounting run on the plan alone.
                    xContableTotal.DocumentElement.AppendChild(xContableTotal.ImportNode(xDiasIncorporacion.SelectSingleNode("DIARIO"), true));
                }
                catch (Exception)
                {
                }
                //-- Factoring 
                xFactoringProceso.LoadXml(xr.Attributes["Trxs"].InnerText);
                // Trxs is a TRXS document of accounting rules, and xr must carry it or the line
                // above throws. With a CREARPRESTAMO entry, accounting runs and its answer is
                // extended with CTIVO and IDPRESTAMO. Without one, a success document with ERROR
                // 00000 is built directly and no accounting runs.
                if (xFactoringProceso.SelectSingleNode("/TRXS/TRX[@TRX='" + sIdAccion.Trim().ToUpper() + "']") != null)
                {
                    // Reloading the document with just the matching TRX makes that element the
                    // root; this is the shape AplicarContabilidadTotal receives here.
                    xFactoringProceso.LoadXml(xFactoringProceso.SelectSingleNode("/TRXS/TRX[@TRX='" + sIdAccion.Trim().ToUpper() + "']").OuterXml);
                    xResultadoContable = oContable.AplicarContabilidadTotal(xFactoringProceso, sIdAccion, xContableTotal, oCmdEjecutar, ref l_Cf, 0, oPrstm.Descripcion.Trim(), 0, string.Empty, string.Empty, sIdDiario, oPrstm.IdPrestamo, oPrstm.TDoc.Trim() + "-" + oPrstm.NDoc.Trim());
                    // Convert.ToInt64 and long.Parse require numeric ERROR and LACUM values. A
                    // missing node or non-numeric text throws and rolls back.
                    l_Cf = Convert.ToInt64(xResultadoContable.SelectSingleNode("RESPUESTA/ERROR").InnerText);
                    l_Ctivo = long.Parse(xResultadoContable.SelectSingleNode("RESPUESTA/LACUM").InnerText);
                    // The answer is copied through OuterXml, so adding CTIVO and IDPRESTAMO leaves
                    // xResultadoContable unchanged.
                    xResultadoCreacionCuenta.LoadXml(xResultadoContable.OuterXml);
                    XmlNode xCtivo = xResultadoCreacionCuenta.CreateElement("CTIVO");
                    xCtivo.InnerText = oPrstm.Ctivo.ToString();
                    xResultadoCreacionCuenta.DocumentElement.AppendChild(xResultadoCreacionCuenta.ImportNode(xCtivo, true));
                    xCtivo = xResultadoCreacionCuenta.CreateElement("IDPRESTAMO");
                    xCtivo.InnerText = oPrstm.IdPrestamo.ToString();
                    xResultadoCreacionCuenta.DocumentElement.AppendChild(xResultadoCreacionCuenta.ImportNode(xCtivo, true));
                }
                else
                {
                    // No tiene contabilidad
                    xResultadoCreacionCuenta.LoadXml("<RESPUESTA><ERROR>00000</ERROR>" + "<CTIVO>" + oPrstm.Ctivo + "</CTIVO>" + "<IDPRESTAMO>" + oPrstm.IdPrestamo + "</IDPRESTAMO>" + "<DESCRIPCION>" + "" + "</DESCRIPCION>" + "</RESPUESTA>");
                }
                /// Se guarda el plan en el diario y en error si todo sale bien en la aplicacion de contabilidad retorna 0
                if (l_Cf == 0 && l_Ctivo == 0)
                {
                    // The process move happens only when a TRAMITE definition was passed and it
                    // has a DESTINO with an empty SORIGEN; that entry's TRX, EstDestino and
                    // SubEstadoDes give the transition. Without such an entry the loan is
                    // committed with no state change.
                    if (xProcesos != null && xProcesos.SelectSingleNode("RESPUESTA/PRO/ESTADO/SUBESTADO/DESTINO[@SORIGEN='']") != null)
                    {
                        //Llamado cambio estado proceso prestamo
                        string sTrxP, sNextEstado, sNextSubEstado;

                        sTrxP = (xProcesos.SelectSingleNode("RESPUESTA/PRO/ESTADO/SUBESTADO/DESTINO[@SORIGEN='']")).Attributes["TRX"].Value;
                        sNextEstado = (xProcesos.SelectSingleNode("RESPUESTA/PRO/ESTADO/SUBESTADO/DESTINO[@SORIGEN='']")).Attributes["EstDestino"].Value;
                        sNextSubEstado = (xProcesos.SelectSingleNode("RESPUESTA/PRO/ESTADO/SUBESTADO/DESTINO[@SORIGEN='']")).Attributes["SubEstadoDes"].Value;
                        // cambiarEstadoProceso runs on the shared command with empty origin state
                        // and sub-state. Its answer is a string, and any occurrence of "Error" in
                        // it rolls back and yields ERROR 9999 with CTIVO.
                        string sRetorno = oRNGeneral.cambiarEstadoProceso(oPrstm.IdPrestamo, sNextEstado, sNextSubEstado, "", "", sTDocUsuarioActivo + "-" + sNDocUsuarioActivo, sTrxP, "TRAMITE", oCmdEjecutar);
                        if (sRetorno.Contains("Error"))
                        {
                            //rollback
                            oCmdEjecutar.Transaction.Rollback();
                            xResultadoCreacionCuenta = new XmlDocument();
                            xResultadoCreacionCuenta.LoadXml("<RESPUESTA><ERROR>9999</ERROR>" + "<CTIVO>" + oPrstm.Ctivo + "</CTIVO>" + "<DESCRIPCION>ERROR CREANDO PROCESO DE TRAMITE</DESCRIPCION>" + "</RESPUESTA>");
                        }
                        else
                        {
                            // The request moves only when both the caller's Solicitud and the loan
                            // reference one. prestamo_add passes an empty Solicitud when the loan
                            // has no request or the request lookup failed.
                            if (oSolicitud != null && oSolicitud.IdSolicitud != null && oPrstm.Solicitud != null && oPrstm.Solicitud != "")
                            {
                                // Mueve la solicitud a desembolso
                                XmlDocument xProceso2 = new XmlDocument();
                                xProceso2 = oRNGeneral.empresa_ProcesosV2("SOLICITUDES");
                                // The SOLICITUDES transition is chosen from the request's current
                                // sub-state EstadoA: the DESTINO with Accion CTPD if present, else
                                // the one with CTPDM. If neither exists, the else branch
                                // dereferences null, the catch rolls back, and the method returns
                                // null.
                                if (xProceso2.SelectSingleNode("RESPUESTA/PRO/ESTADO/SUBESTADO[@SubEstadoOri='" + oSolicitud.EstadoA.Trim() + "']/DESTINO[@Accion='CTPD']") != null)
                                {
                                    oSolicitud.Estado = (xProceso2.SelectSingleNode("RESPUESTA/PRO/ESTADO/SUBESTADO[@SubEstadoOri='" + oSolicitud.EstadoA.Trim() + "']/DESTINO[@Accion='CTPD']"))
                                                            .Attributes.GetNamedItem("SubEstadoDes").Value;
                                    oSolicitud.EstadoP = (xProceso2.SelectSingleNode("RESPUESTA/PRO/ESTADO/SUBESTADO[@SubEstadoOri='" + oSolicitud.EstadoA.Trim() + "']/DESTINO[@Accion='CTPD']"))
                                                            .Attributes.GetNamedItem("EstDestino").Value;
                                }
                                else
                                {
                                    oSolicitud.Estado = (xProceso2.SelectSingleNode("RESPUESTA/PRO/ESTADO/SUBESTADO[@SubEstadoOri='" + oSolicitud.EstadoA.Trim() + "']/DESTINO[@Accion='CTPDM']"))
                                                            .Attributes.GetNamedItem("SubEstadoDes").Value;
                                    oSolicitud.EstadoP = (xProceso2.SelectSingleNode("RESPUESTA/PRO/ESTADO/SUBESTADO[@SubEstadoOri='" + oSolicitud.EstadoA.Trim() + "']/DESTINO[@Accion='CTPDM']"))
                                                            .Attributes.GetNamedItem("EstDestino").Value;
                                }
                                // The request moves with the loan's TRX (sTrxP), taking its
                                // previous states EstadoPA and EstadoA as the origin.
                                string sRetornoA = oRNGeneral.cambiarEstadoProceso(oSolicitud.IdSolicitud, oSolicitud.EstadoP, oSolicitud.Estado, oSolicitud.EstadoPA, oSolicitud.EstadoA, sTDocUsuarioActivo + "-" + sNDocUsuarioActivo, sTrxP, "SOLICITUDES", oCmdEjecutar);
                                if (sRetornoA.Contains("Error"))
                                {
                                    //rollback
                                    oCmdEjecutar.Transaction.Rollback();
                                    xResultadoCreacionCuenta = new XmlDocument();
                                    xResultadoCreacionCuenta.LoadXml("<RESPUESTA><ERROR>9999</ERROR>" + "<CTIVO>" + oPrstm.Ctivo + "</CTIVO>" + "<DESCRIPCION>ERROR ACTUALIZANDO PROCESO DE SOLICITUD</DESCRIPCION>" + "</RESPUESTA>");
                                }
                                else
                                {
                                    //Commit
                                    oCmdEjecutar.Transaction.Commit();
                                }
                            }
                            else
                            {
                                // Se deja el commit por fuera del llamado a cambiarEstadoProceso dado que hace
                                // llamados a SPs con otra conexión.
                                oCmdEjecutar.Transaction.Commit();
                            }
                        }
                    }
                    else
                    {
                        //Commit
                        oCmdEjecutar.Transaction.Commit();
                    }
                }
                else
                {
                    // Reached when accounting reported a non-zero ERROR or LACUM. After the
                    // rollback, the accounting answer with CTIVO and IDPRESTAMO is still returned,
                    // so callers must read ERROR rather than expect null.
                    oCmdEjecutar.Transaction.Rollback();
                }
                oSQL.closeConnection();
                return xResultadoCreacionCuenta;
            }
            catch (Exception e)
            {
                // Failures after the transaction exists roll back and return null. Earlier
                // failures, such as validacionPersona, are rethrown as a new Exception that
                // carries only the message, so the original type and stack trace do not reach the
                // caller.
                if (oCmdEjecutar != null && oCmdEjecutar.Transaction != null)
                {
                    oCmdEjecutar.Transaction.Rollback();
                    oSQL.closeConnection();
                    return null;
                } else
                    throw new Exception(e.Message);
            }
        }
        /// <summary>
        /// JSON-facing entry for creating or modifying a loan. It collects the request XML,
        /// charges, solidarios, additional data and dates into both the loan and a Solicitud. Then
        /// it dispatches on tipoAccion: ADD calls prestamos_addWE8 and MOD calls prestamos_upd,
        /// each followed by modificarSolicitudWE8. Any other action returns the JSON of an empty
        /// document. usuarioActivo must have the form "TDoc-NDoc", or the Split indexing throws.
        /// </summary>
        public string prestamo_add(string sIdkatios,
            string usuarioActivo,
            string sAdicionales,
            PRSTSM oPrestamo,
            string sSolidarios,
            string sFechas,
            Solicitud oSol,
            string tipoAccion,
            string sGrupoADC)
        {
            RNSolicitud oRNSol = new RNSolicitud(sIdkatios);
            WE8Generales.RNGeneral oRNGeneral = new WE8Generales.RNGeneral(sIdkatios);            
            XmlDocument xSol = new XmlDocument();
            XmlDocument xSolidarios = new XmlDocument();
            XmlDocument xAdicionales = new XmlDocument();            
            ConvertJson cv = new ConvertJson();
            // The culture stays set on the current thread after this method returns.
            culture();//Llama a la configuración de la cultura, necesario para que envíe las fechas con formato americano y no con formato colombiano
            if((oPrestamo.Solicitud != null) && oPrestamo.Solicitud != "")
            {
                // The request is looked up with the NDoc half of usuarioActivo. If the answer
                // contains RESPUESTA/ERROR, both the XML and oSol are replaced with empty objects,
                // so the caller's oSol is dropped.
                xSol = oRNSol.getXmlSolicitudCompleta(oPrestamo.Solicitud, sIdkatios, (usuarioActivo.Split('-'))[1], "");
                if (xSol.SelectSingleNode("RESPUESTA/ERROR") != null)
                {
                    xSol = new XmlDocument();
                    oSol = new Solicitud();
                }
            }
            else
            {
                xSol = new XmlDocument();
                oSol = new Solicitud();
            }
            

            // The same PrestamosCargos list is converted twice, with selectors 1 and 2, and the
            // two results are merged into oSol.Cargos.
            xAdicionales = oRNSol.convertObject_cargoToXML(1, oPrestamo.PrestamosCargos);
            xSolidarios = oRNSol.convertObject_cargoToXML(2, oPrestamo.PrestamosCargos);
            XmlDocument xTmp = oRNSol.convertCargoToXMLSolicitud(oPrestamo.PrestamosCargos, xAdicionales, xSolidarios);
            oSol.Cargos = xTmp.OuterXml;
            // From this point xSolidarios holds the XML built from sSolidarios, and that is what
            // reaches prestamos_addWE8 and prestamos_upd as sAdministrativos.
            xSolidarios = cv.converJsonToXMLSolidarios(sSolidarios);
            oPrestamo.Solidarios = xSolidarios.OuterXml;
            oSol.Solidarios = xSolidarios.OuterXml;
            // sAdicionales is compared with the literal text "null", which is how a JSON null
            // arrives. Otherwise xAdicionales is rebuilt from the JSON, with the groups from
            // sGrupoADC. In the "null" case xAdicionales keeps the selector-1 charge XML, which is
            // then sent as sCuotas, and the loan gets an empty <ADICIONALES/>.
            if (sAdicionales != "null")
            {
                xAdicionales = cv.convertJsonToXmlAdicionales(sAdicionales);
                cv.adicionarGruposAAdicionales(ref xAdicionales, sGrupoADC);

                oPrestamo.Adicionales = xAdicionales;
            } else
            {
                // LoadXml on the existing object requires oPrestamo.Adicionales to be non-null.
                oPrestamo.Adicionales.LoadXml("<ADICIONALES/>");
            }
            oSol.Adicionales = oPrestamo.Adicionales.OuterXml;
            // Dates are set on the loan before its plan XML is taken for ADD or MOD, and
            // oSol.Fecha copies FechaInicial.
            setFechasPrstms(sFechas, ref oPrestamo);
            oSol.Fecha = oPrestamo.FechaInicial;
            XmlDocument xProceso = new XmlDocument();
            // The TRAMITE process definition is what allows prestamos_addWE8 to move the new loan
            // to its first state.
            xProceso = oRNGeneral.empresa_ProcesosV2("TRAMITE");

            oPrestamo.CrearCuenta = 1;//Crea la cuenta antes del processPRSTS
            oPrestamo.IdLorrinix = sIdkatios;
            XmlDocument xRetorno;
            switch (tipoAccion.ToUpper().Trim())
            {
                case "ADD":
                    // sCtivoUsuario "-1" makes prestamos_addWE8 take the number from the product.
                    // The request is updated afterwards whenever the loan references one, whatever
                    // the creation returned.
                    xRetorno = prestamos_addWE8(usuarioActivo.Split('-')[0], //in:  string sTDocUsuarioActivo
                        usuarioActivo.Split('-')[1], //in:  string sNDocUsuarioActivo,
                        "",//string sUrlStorage,
                        oPrestamo.TraerPlanXML(false).OuterXml, //string xDoc,
                        xSol, //XmlDocument xSolicitud, 
                        true, //bool bIncorporacion = true, 
                        xAdicionales.OuterXml, //string sCuotas = "", 
                        xSolidarios.OuterXml,//string sAdministrativos = "", 
                        "", //string sIdCuenta = "", 
                        "",//string sIdDiario = "", 
                        "",//string sNPagaduria = "", 
                        xProceso, //XmlDocument xProcesos = null, 
                        "-1", //string sCtivoUsuario = "-1"
                        oSol,
                        oPrestamo.DetalleVar);
                    if((oPrestamo.Solicitud != null) && oPrestamo.Solicitud != "")
                    {
                        oRNSol.modificarSolicitudWE8(oSol,
                                                        (usuarioActivo.Split('-'))[0],
                                                        (usuarioActivo.Split('-'))[1],
                                                        null);
                    }
                    break;
                case "MOD":
                    // setDataSolicitud copies the description and states from the stored request
                    // onto oSol before the update. modificarSolicitudWE8 then runs whatever the
                    // update returned, and whether or not the loan has a request.
                    setDataSolicitud(ref oSol, xSol);
                    xRetorno = prestamos_upd(usuarioActivo.Split('-')[0], //in: string sTDocUsuarioActivo
                        usuarioActivo.Split('-')[1],//in: string sNDocUsuarioActivo
                        "", //in: string sUrlStorage
                        oPrestamo.TraerPlanXML(false).OuterXml, //in: string xDoc, 
                        true, //in: bool bIncorporacion = true, 
                        xAdicionales.OuterXml, //in: string sCuotas = "", 
                        xSolidarios.OuterXml); //in:  string sAdministrativos = "")
                    oRNSol.modificarSolicitudWE8(oSol,
                                                    (usuarioActivo.Split('-'))[0],
                                                    (usuarioActivo.Split('-'))[1],
                                                    null);
                    break;
                default:
                    xRetorno = new XmlDocument();
                    break;
            }
            return cv.convertXMLToJson(xRetorno);
        }
        /// <summary>
        /// Installs an en-US culture with short date pattern yyyy/MM/dd on the current thread.
        /// DateTime.Parse and DateTime.ToString use it from then on, for example in setFechasPrstms
        /// and in the date texts built by transaccionDiarioUPD. DateTime.ToString() then gives the
        /// short date plus the en-US long time, shaped like "yyyy/MM/dd h:mm:ss tt".
        /// </summary>
        public void culture()
        {
            CultureInfo ci = new CultureInfo("en-US");
            ci.DateTimeFormat.ShortDatePattern = "yyyy/MM/dd";
            Thread.CurrentThread.CurrentCulture = ci;
        }
        /// <summary>
        /// Copies only the attributes present on the SolicitudesxFondo root: Descripcion; Estado
        /// into both Estado and EstadoA; EstadoP into both EstadoP and EstadoPA. Absent attributes,
        /// an empty document or null leave oSol unchanged. prestamos_addWE8 reads EstadoA and
        /// EstadoPA as the origin of the request's state change.
        /// </summary>
        public void setDataSolicitud(ref Solicitud oSol, XmlDocument xSolOriginal)
        {
            if (xSolOriginal != null &&
                        xSolOriginal.SelectSingleNode("/SolicitudesxFondo/@Descripcion") != null)
            {
                oSol.Descripcion = xSolOriginal.SelectSingleNode("/SolicitudesxFondo/@Descripcion").Value;
            }
            if (xSolOriginal != null &&
                        xSolOriginal.SelectSingleNode("/SolicitudesxFondo/@Estado") != null)
            {
                oSol.Estado = xSolOriginal.SelectSingleNode("/SolicitudesxFondo/@Estado").Value;
                oSol.EstadoA = xSolOriginal.SelectSingleNode("/SolicitudesxFondo/@Estado").Value;
            }
            if (xSolOriginal != null &&
                        xSolOriginal.SelectSingleNode("/SolicitudesxFondo/@EstadoP") != null)
            {
                oSol.EstadoP = xSolOriginal.SelectSingleNode("/SolicitudesxFondo/@EstadoP").Value;
                oSol.EstadoPA = xSolOriginal.SelectSingleNode("/SolicitudesxFondo/@EstadoP").Value;
            }
        }
        /// <summary>
        /// Reads only the properties FechaCreacion and FechaInicial (exact, case-sensitive names).
        /// Others are ignored, and absent ones leave the loan's dates unchanged. Values go through
        /// DateTime.Parse under the thread culture, so prestamo_add calls culture() first. sFechas
        /// must be a JSON object, or JObject.Parse throws.
        /// </summary>
        public void setFechasPrstms(string sFechas, ref PRSTSM oPrestamo)
        {
            JObject jFechas = JObject.Parse(sFechas);
            foreach (var fechasPrestamo in jFechas.Properties())
            {
                if(fechasPrestamo.Name == "FechaCreacion")
                {
                    oPrestamo.FechaCreacion = DateTime.Parse(fechasPrestamo.Value.ToString());
                }
                else if (fechasPrestamo.Name == "FechaInicial")
                {
                    oPrestamo.FechaInicial = DateTime.Parse(fechasPrestamo.Value.ToString());
                }
            }
        }
        /// <summary>
        /// The plan must be well-formed XML with a non-empty /PRESTAMO/ENCABEZADO/DEUDOR/TDoc. A
        /// missing node and an empty one give the same exception; malformed XML throws an
        /// XmlException from LoadXml.
        /// </summary>
        public void validacionPersona(string sDoc)
        {
            XmlDocument xDoc = new XmlDocument();
            xDoc.LoadXml(sDoc);
            if (xDoc.SelectSingleNode("/PRESTAMO/ENCABEZADO/DEUDOR/TDoc") == null)
            {
                throw (new Exception("El deudor registrado, está mal creado. Por favor verificar campos."));
            }
            if (xDoc.SelectSingleNode("/PRESTAMO/ENCABEZADO/DEUDOR/TDoc").InnerText == string.Empty)
            {
                throw (new Exception("El deudor registrado, está mal creado. Por favor verificar campos."));
            }
        }
        /// <summary>
        /// Reads the product's ctivo, then queries Prestamos for a loan of that product with the
        /// same ctivo. ndata equals nValor only when the second query reports lError 0, and in that
        /// case the method returns -1; otherwise it returns the product's ctivo. The text in sTmp
        /// is not part of the decision. A non-numeric ctivo text makes Convert.ToInt64 throw.
        /// </summary>
        public decimal empresa_GetCtivoxProducto(string isNombre)
        {
            XmlDocument xResultado = new XmlDocument();
            XmlDocument xRata = new XmlDocument();
            WE8Persistencia.GSQL oSQL = new WE8Persistencia.GSQL(gsConexion);
            long lError = 0;
            string sError = "";
            string sSQL_Ctivo;
            string sTmp = "";
            sSQL_Ctivo = "SELECT ctivo FROM ProductosxFondo WHERE IdLorrinix='" + gsIdLorrinix + "' AND Nombre ='" + escaparSQL(isNombre) + "'";
            decimal nValor = Convert.ToInt64(oSQL.sql_SeleccionValor(sSQL_Ctivo, ref lError, ref sError));
            sSQL_Ctivo = "SELECT ctivo FROM Prestamos WHERE IdLorrinix='" + gsIdLorrinix + "' AND Producto ='" + escaparSQL(isNombre) + "' and Ctivo=" + nValor;
            decimal ndata;
            ndata = 0;
            sTmp = oSQL.sql_SeleccionValor(sSQL_Ctivo, ref lError, ref sError);
            if (lError == 0) ndata = nValor;
            if (ndata == nValor)
                return -1;
            return nValor;
        }

        /// <summary>
        /// Returns the product row as raw XML; callers select /RESPUESTA/row from it. On error the
        /// document is replaced by RESPUESTA/ERROR 10003, which has no row, so those callers get
        /// null. Failures while closing the connection are ignored.
        /// </summary>
        public XmlDocument empresa_DProductosxFondo(string sTipo)
        {
            XmlDocument xResultado = new XmlDocument();
            string sSQL = "";
            sSQL = " SELECT * from ProductosxFondo WITHNOLOCK where IdLorrinix='" + gsIdLorrinix + "' and Nombre='" + escaparSQL(sTipo) + "' for xml raw,type ";
            WE8Persistencia.GSQL oSQL = new WE8Persistencia.GSQL(gsConexion);
            long lError = 0;
            string sError = "";
            XmlDocument xRata = oSQL.sql_SeleccionRegistrosXML(sSQL, ref lError, ref sError);
            if (lError != 0)
            {
                xRata.LoadXml("<RESPUESTA><ERROR>10003</ERROR><DESCRIPCION>" + lError.ToString() + sError + "</DESCRIPCION></RESPUESTA>");
            }
            try
            {
                oSQL.closeConnection();
                oSQL = null;
            }
            catch (Exception)
            {
            }
            return xRata;
        }
        public string getCategoriaParaCuentaPrestamo(ref PRSTSM prestamo)
        {
            string categoria = "";
            try
            {
                XmlDocument p_xProductoO = new XmlDocument();
                XmlNode xr;
                XmlDocument xTmp = new XmlDocument();
                p_xProductoO = empresa_DProductosxFondo(prestamo.Producto);
                xr = p_xProductoO.SelectSingleNode("/RESPUESTA/row");
                xTmp.LoadXml(xr.Attributes["Trxs"].InnerText);
                if (xTmp.SelectSingleNode("/TRXS/TRX[@TRX='CATEGORIAPRESTAMO']/@VALOR") != null)
                {
                    categoria = xTmp.SelectSingleNode("/TRXS/TRX[@TRX='CATEGORIAPRESTAMO']/@VALOR").Value;
                }

                if (categoria.Trim() == "" && xr.Attributes["Clasificacion"] != null)
                {
                    categoria = xr.Attributes["Clasificacion"].Value;
                }
                return categoria;
            }
            catch (Exception)
            { return categoria; }
        }
        /// <summary>
        /// Updates an existing loan in one transaction. First comes the conditions step or the
        /// audit-diary step, then SP_UPDPRESTAMO with the header fields. When the loan has charges,
        /// PrestamosCargos is deleted and reinserted, CXC/CXP concepts are generated for ADMIN
        /// charges, and fianza rows and additional captures follow. Returns ERROR 0 after commit,
        /// ERROR 10004 with code and message after rollback, or null when no transaction could be
        /// opened.
        /// </summary>
        public XmlDocument prestamos_upd(string sTDocUsuarioActivo,
                                        string sNDocUsuarioActivo,
                                        string sUrlStorage,
                                        string xDoc,
                                        bool bIncorporacion = true,
                                        string sCuotas = "",
                                        string sAdministrativos = "",
                                        string sXmlDiasIncorporacion = "")
        {
            XmlDocument xDatlleSaldos = new XmlDocument();
            string sSQL_DetalleSaldo;
            XmlDocument xResultado = new XmlDocument();
            WE8Persistencia.GSQL oSQL = new WE8Persistencia.GSQL(gsConexion);
            long lError = 0;
            string sError = "";
            bool bResultado;
            SqlParameter oParam = new SqlParameter();
            string sIdAccion = "CAMBIODECONDICIONES";
            XmlDocument xParams;
            string sCat;
            XmlDocument xProductoO = new XmlDocument();
            XmlNode xr;
            string sParam;
            string sNoDiario, sCtivo, sCodCtivo;
            long l_Cf = 0;
            XmlDocument xTTrx = new XmlDocument();
            string sTrxDBCay;
            XmlDocument xTTrxDB = new XmlDocument();
            XmlDocument xRD = new XmlDocument();
            XmlDocument xResultadoContable = new XmlDocument();
            XmlDocument xProceso = new XmlDocument();
            long l_Ctivo = 0;
            decimal dIdEncabezado;
            ADetalle oDetalle = new ADetalle();
            XmlDocument xParametrosPrestamo = new XmlDocument();
            SqlCommand oCmdEjecutar = oSQL.crearTransaccion(ref lError, ref sError);
            RNDiario oDiario = new RNDiario(gsIdLorrinix);
            RNGeneral oRNGeneral = new RNGeneral(gsIdLorrinix);

            if (oCmdEjecutar == null)
            {
                oSQL.closeConnection();
                return null;
            }
            double dSC = 0;
            try
            {

                // The second flag is true here, unlike in creation; loParametros is whatever this
                // instance currently holds.
                PRSTSM oPrestLocal = new PRSTSM(gsIdLorrinix, sTDocUsuarioActivo, sNDocUsuarioActivo, sUrlStorage, xDoc, true, bIncorporacion, sCuotas, sAdministrativos, sXmlDiasIncorporacion, this.loParametros, false, "");
                try
                {
                    // No Condiciones text, or no CAMBIO attribute, leads to transaccionDiarioUPD.
                    // A CAMBIO that parses as true runs the change-of-conditions flow; false runs
                    // neither. Boolean.Parse accepts only true/false (any case, spaces trimmed),
                    // so "1" or "0" throw and the empty catch below skips the whole step. A
                    // document without a CONDICIONES root also ends in that catch.
                    if (oPrestLocal.Condiciones != null && oPrestLocal.Condiciones != "")
                    {
                        xParametrosPrestamo.LoadXml(oPrestLocal.Condiciones);
                    }
                    else
                        xParametrosPrestamo = null;
                    if (xParametrosPrestamo != null && xParametrosPrestamo.SelectSingleNode("CONDICIONES").Attributes["CAMBIO"] != null)
                    {
                        if (Boolean.Parse(xParametrosPrestamo.SelectSingleNode("CONDICIONES").Attributes["CAMBIO"].Value))
                        {
                            xProductoO = empresa_DProductosxFondo(oPrestLocal.Producto);
                            xr = xProductoO.SelectSingleNode("/RESPUESTA/row");
                            // Same TrxsPPal lookup as in creation, but for CAMBIODECONDICIONES.
                            xTTrx.LoadXml(xr.SelectSingleNode("//TrxsPPal").InnerXml);
                            if (xTTrx.SelectSingleNode("//TRX[@TRX='" + sIdAccion.Trim().ToUpper() + "']") == null)
                                throw (new Exception("Error: No existe transaccion principal configurada en TrxsPPal"));
                            if (xTTrx.SelectSingleNode("//TRX[@TRX='" + sIdAccion.Trim().ToUpper() + "' and @IDTRX]") == null)
                                throw (new Exception("Error: No existe IDTRX configurado en TrxsPPal"));
                            sTrxDBCay = xTTrx.SelectSingleNode("//TRX[@TRX='" + sIdAccion.Trim().ToUpper() + "']").Attributes.GetNamedItem("IDTRX").Value.Trim();
                            if (sTrxDBCay.Trim().Equals(string.Empty))
                                throw (new Exception("Error: IDTRX  es vacio en la configuracion de TrxsPPal"));

                            sCat = oRNGeneral.get_CtivoFondo("0804", oCmdEjecutar, ref lError).Split('-')[0];
                            XmlDocument xResultadoContableCambio = new XmlDocument();
                            // Opens the diary transaction for the change, with the same response
                            // checks as in prestamos_addWE8.
                            xResultadoContableCambio = oDiario.crearTransaccionDiario(sTrxDBCay, 0, oPrestLocal.TDoc.Trim() + "-" + oPrestLocal.NDoc.Trim(), oPrestLocal.Descripcion, oPrestLocal.IdPrestamo, string.Empty, string.Empty, oCmdEjecutar, "P");
                            if (xResultadoContableCambio.SelectSingleNode("//ERROR").InnerText != "0")
                                throw (new Exception("Error creando transaccion en el diario"));
                            if (xResultadoContableCambio.SelectSingleNode("//TRANSACCION/@IdDiario") == null)
                                throw (new Exception("Error al crear la transaccion"));
                            if (xResultadoContableCambio.SelectSingleNode("//TRANSACCION/@CodCtivo") == null)
                                throw (new Exception("Error al crear la transaccion"));
                            if (xResultadoContableCambio.SelectSingleNode("//TRANSACCION/@Ctivo") == null)
                                throw (new Exception("Error al crear la transaccion"));
                            sNoDiario = xResultadoContableCambio.SelectSingleNode("//TRANSACCION/@IdDiario").InnerText;
                            sCodCtivo = xResultadoContableCambio.SelectSingleNode("//TRANSACCION/@CodCtivo").InnerText;
                            sCtivo = xResultadoContableCambio.SelectSingleNode("//TRANSACCION/@Ctivo").InnerText;
                            // The code-5008 answer is split on hyphens: the first part is parsed
                            // as the fondo ctivo and the second as the line ctivo, so "12-3" gives
                            // 12 and 3. Fewer than two parts, or non-numeric parts, throw.
                            // addEValor receives the line part before the fondo part.
                            sParam = oRNGeneral.get_CtivoFondo("5008", oCmdEjecutar, ref lError);
                            long lCtivoFondo = long.Parse(sParam.Split('-')[0]);
                            long lCtivoLinea = long.Parse(sParam.Split('-')[1]);
                            oDetalle.addEValor("1", "5008", "0", 0, oPrestLocal.PRSTMSSALDOS.Cpagadas, "CAMBIOCONDICIONES", sNoDiario, oPrestLocal.IdPrestamo, lCtivoLinea.ToString(), lCtivoFondo.ToString());

                            // Each CONDICION marked CAMBIO='1' becomes an ACTUALIZACION detail of
                            // its NOMBRE, with VALORACTUAL as the new value and VALORINICIAL as
                            // the old one. Conditions use '1', while the CONDICIONES root uses a
                            // boolean. Missing attributes throw into the empty catch.
                            foreach (XmlNode xCond in xParametrosPrestamo.SelectNodes("CONDICIONES/CONDICION[@CAMBIO='1']"))
                            {
                                oDetalle.addValor(xCond.Attributes["NOMBRE"].Value, "ACTUALIZACION", xCond.Attributes["VALORACTUAL"].Value, xCond.Attributes["VALORINICIAL"].Value, xCond.Attributes["VALORACTUAL"].Value, oPrestLocal.IdPrestamo, oPrestLocal.NDoc, oPrestLocal.TDoc, "0", "");
                            }
                            oPrestLocal.oDetalle = oDetalle;
                            // When the detail has ENCABEZADO entries, their XML is stored through
                            // SP_ADDEncabezadoPRSTMS on the same command.
                            if (!oPrestLocal.oDetalle.isEmpty("ENCABEZADO"))
                            {
                                XmlDocument xEncabezado = new XmlDocument();
                                xEncabezado = oPrestLocal.oDetalle.getXMLEncabezado();
                                if (xEncabezado.SelectSingleNode("ENCABEZADOS/ENCABEZADO").Attributes["IdEncabezado"] != null)
                                {
                                    dIdEncabezado = decimal.Parse(xEncabezado.SelectSingleNode("ENCABEZADOS/ENCABEZADO").Attributes["IdEncabezado"].Value);
                                }
                                EncabezadoPrstms_add(xEncabezado.OuterXml, oPrestLocal.IdPrestamo, oCmdEjecutar, ref lError);
                            }

                            XmlDocument xpActualizacion = new XmlDocument();
                            xpActualizacion = oPrestLocal.oDetalle.getXMLActualizacion();

                            // The command was last set up as a stored procedure, so it is reset to
                            // text before the balance query runs on the transaction.
                            oCmdEjecutar.Parameters.Clear();
                            oCmdEjecutar.CommandType = CommandType.Text;
                            sSQL_DetalleSaldo = " select SaldoCapital from PrstmsSaldos WITH(NOLOCK) where IdPrestamo ='" + escaparSQL(oPrestLocal.IdPrestamo) + "' ";

                            // A balance that does not parse leaves dSC at 0, and the in-memory
                            // SaldoCapital is then kept.
                            double.TryParse(oSQL.sql_SeleccionValor(sSQL_DetalleSaldo, oCmdEjecutar, ref lError, ref sError), out dSC);

                            if (dSC != 0)
                            { // es si la consulta en tabla saldos por ende es el valor que quedo despues de un pago el cual puede no ser igual al saldo de out dSC asi que para que no se guarde en cero el saldo toca actualizar con lo que tiene la tabla
                                oPrestLocal.PRSTMSSALDOS.SaldoCapital = dSC;
                            }

                            // procesar receives the detail built above, under code 5008, together
                            // with the diary id.
                            oPrestLocal.procesar("5008", sNoDiario, oCmdEjecutar, ref lError, true, true, "", "", null, false);

                            // CAMBIO is written back as "0", both in memory and in
                            // Prstms.Condiciones. A later update then calls Boolean.Parse("0"),
                            // which throws into the empty catch, so that update neither repeats
                            // the change nor writes an audit diary.
                            xParametrosPrestamo.SelectSingleNode("CONDICIONES").Attributes["CAMBIO"].Value = "0";
                            oPrestLocal.Condiciones = xParametrosPrestamo.OuterXml;

                            // The XML is escaped because it is concatenated inside a quoted SQL
                            // literal.
                            sSQL_DetalleSaldo = " UPDATE Prstms SET Condiciones ='" + escaparSQL(xParametrosPrestamo.OuterXml) + "'  WHERE  IdPrestamo='" + escaparSQL(oPrestLocal.IdPrestamo) + "'";

                            oSQL.SQL_EjecutaSentencia(sSQL_DetalleSaldo, oCmdEjecutar, ref lError, ref sError);
                        }
                    }
                    else
                    {
                        transaccionDiarioUPD(oPrestLocal, oCmdEjecutar);
                    }

                }
                catch (Exception)
                { }
                // Any failure in the conditions or diary step above is swallowed, and writes that
                // step already made stay on the transaction. The command is then cleared and
                // reused for SP_UPDPRESTAMO, whose result decides commit or rollback.
                oCmdEjecutar.Parameters.Clear();
                oCmdEjecutar.CommandType = CommandType.StoredProcedure;
                oCmdEjecutar.CommandText = "SP_UPDPRESTAMO";
                oParam = oCmdEjecutar.Parameters.Add("@IdLorrinix", SqlDbType.VarChar);
                oParam.Value = gsIdLorrinix;
                oParam = oCmdEjecutar.Parameters.Add("@NDoc", SqlDbType.VarChar);
                oParam.Value = oPrestLocal.NDoc;
                oParam = oCmdEjecutar.Parameters.Add("@TDoc", SqlDbType.VarChar);
                oParam.Value = oPrestLocal.TDoc;
                // IdPrestamo is a string sent as BigInt. SqlClient converts it at execution, and a
                // non-numeric id throws into the outer catch, which rolls back with ERROR 10004.
                oParam = oCmdEjecutar.Parameters.Add("@IdPrestamo", SqlDbType.BigInt);
                oParam.Value = oPrestLocal.IdPrestamo;
                oParam = oCmdEjecutar.Parameters.Add("@Descripcion", SqlDbType.VarChar);
                oParam.Value = oPrestLocal.Descripcion.TrimEnd();
                oParam = oCmdEjecutar.Parameters.Add("@IdTipoPrestamo", SqlDbType.VarChar);
                oParam.Value = oPrestLocal.IdTipoPrestamo;
                oParam = oCmdEjecutar.Parameters.Add("@PIncoporacion", SqlDbType.Decimal);
                oParam.Value = oPrestLocal.PIncorporacion;
                //Fecha
                oParam = oCmdEjecutar.Parameters.Add("@FechaCreacion", SqlDbType.Date);
                oParam.Value = oPrestLocal.FechaCreacion;
                oParam = oCmdEjecutar.Parameters.Add("@FechaInicial", SqlDbType.Date);
                oParam.Value = oPrestLocal.FechaInicial;
                oParam = oCmdEjecutar.Parameters.Add("@FechaDesembolso", SqlDbType.Date);
                oParam.Value = oPrestLocal.FechaDesembolso;
                oParam = oCmdEjecutar.Parameters.Add("@CapitalSolicitado", SqlDbType.Decimal);
                oParam.Value = oPrestLocal.CapitalSolicitado;
                oParam = oCmdEjecutar.Parameters.Add("@CapitalInicial", SqlDbType.Decimal);
                oParam.Value = oPrestLocal.CapitalInicial;
                oParam = oCmdEjecutar.Parameters.Add("@Interes", SqlDbType.Decimal);
                oParam.Value = oPrestLocal.Interes;
                oParam = oCmdEjecutar.Parameters.Add("@Plazo", SqlDbType.Int);
                oParam.Value = oPrestLocal.Plazo;
                oParam = oCmdEjecutar.Parameters.Add("@ValorCuotaCorriente", SqlDbType.Decimal);
                oParam.Value = oPrestLocal.ValorCuotaCorriente;
                oParam = oCmdEjecutar.Parameters.Add("@ValorCuotaTotal", SqlDbType.Decimal);
                oParam.Value = oPrestLocal.ValorCuotaTotal;
                oParam = oCmdEjecutar.Parameters.Add("@IdEstado", SqlDbType.VarChar);
                oParam.Value = oPrestLocal.IdEstado;
                oParam = oCmdEjecutar.Parameters.Add("@Solidarios", SqlDbType.Text);
                oParam.Value = oPrestLocal.Solidarios;
                oParam = oCmdEjecutar.Parameters.Add("@Producto", SqlDbType.Text);
                oParam.Value = oPrestLocal.Producto;
                oParam = oCmdEjecutar.Parameters.Add("@Ctivo", SqlDbType.Decimal);
                oParam.Value = oPrestLocal.Ctivo;
                oParam = oCmdEjecutar.Parameters.Add("@TDocEmpresa", SqlDbType.VarChar);
                oParam.Value = oPrestLocal.TDocEmpresa;
                oParam = oCmdEjecutar.Parameters.Add("@NDocEmpresa", SqlDbType.VarChar);
                oParam.Value = oPrestLocal.NDocEmpresa;
                oParam = oCmdEjecutar.Parameters.Add("@Linea", SqlDbType.VarChar);
                oParam.Value = "";
                oParam = oCmdEjecutar.Parameters.Add("@CExtras", SqlDbType.Text);
                oParam.Value = "<RESPUESTA />";
                oParam = oCmdEjecutar.Parameters.Add("@Empresa", SqlDbType.VarChar);
                // SqlClient does not send a parameter whose Value is null; SQL NULL needs
                // DBNull.Value. The null-to-"" mappings here keep each of these parameters
                // present.
                if (oPrestLocal.Empresa == null)
                {
                    oParam.Value = "";
                }
                else
                {
                    oParam.Value = oPrestLocal.Empresa;
                }

                oParam = oCmdEjecutar.Parameters.Add("@Asociado1", SqlDbType.VarChar);
                if (oPrestLocal.Asociado1 == null)
                {
                    oParam.Value = "";
                }
                else
                {
                    oParam.Value = oPrestLocal.Asociado1;
                }
                oParam = oCmdEjecutar.Parameters.Add("@Asociado2", SqlDbType.VarChar);
                if (oPrestLocal.Asociado2 == null)
                {
                    oParam.Value = "";
                }
                else
                {
                    oParam.Value = oPrestLocal.Asociado2;
                }
                oParam = oCmdEjecutar.Parameters.Add("@Asociado3", SqlDbType.VarChar);
                if (oPrestLocal.Asociado3 == null)
                {
                    oParam.Value = "";
                }
                else
                {
                    oParam.Value = oPrestLocal.Asociado3;
                }
                oParam = oCmdEjecutar.Parameters.Add("@TDocPagaduria", SqlDbType.VarChar);
                if (oPrestLocal.TDocPagaduria == null)
                {
                    oParam.Value = "";
                }
                else
                {
                    oParam.Value = oPrestLocal.TDocPagaduria;
                }
                oParam = oCmdEjecutar.Parameters.Add("@NDocPagaduria", SqlDbType.VarChar);
                if (oPrestLocal.NDocPagaduria == null)
                {
                    oParam.Value = "";
                }
                else
                {
                    oParam.Value = oPrestLocal.NDocPagaduria;
                }
                oParam = oCmdEjecutar.Parameters.Add("@TDocFondeador", SqlDbType.VarChar);
                if (oPrestLocal.TDocFondeador == null)
                {
                    oParam.Value = "";
                }
                else
                {
                    oParam.Value = oPrestLocal.TDocFondeador;
                }
                oParam = oCmdEjecutar.Parameters.Add("@NDocForndedador", SqlDbType.VarChar);
                if (oPrestLocal.NDocFondeador == null)
                {
                    oParam.Value = "";
                }
                else
                {
                    oParam.Value = oPrestLocal.NDocFondeador;
                }
                oParam = oCmdEjecutar.Parameters.Add("@Solicitud", SqlDbType.VarChar);
                if (oPrestLocal.Solicitud == null)
                {
                    oParam.Value = "";
                }
                else
                {
                    oParam.Value = oPrestLocal.Solicitud;
                }
                oParam = oCmdEjecutar.Parameters.Add("@SubEstado", SqlDbType.VarChar);
                if (oPrestLocal.SubEstadoPR == null)
                {
                    oParam.Value = "";
                }
                else
                {
                    oParam.Value = oPrestLocal.SubEstadoPR;
                }
                oParam = oCmdEjecutar.Parameters.Add("@PGCodigo", SqlDbType.VarChar);
                if (oPrestLocal.PGCodigo == null)
                {
                    oParam.Value = "";
                }
                else
                {
                    oParam.Value = oPrestLocal.PGCodigo;
                }
                oParam = oCmdEjecutar.Parameters.Add("@OFCodigo", SqlDbType.Decimal);
                oParam.Value = oPrestLocal.OFCodigo;
                oParam.Value = oPrestLocal.OFCodigo;
                oParam = oCmdEjecutar.Parameters.Add("@KAsociada", SqlDbType.VarChar);
                if (oPrestLocal.KAsociada == null)
                {
                    oParam.Value = "";
                }
                else
                {
                    oParam.Value = oPrestLocal.KAsociada;
                }
                oParam = oCmdEjecutar.Parameters.Add("@Comercial", SqlDbType.VarChar);
                if (oPrestLocal.Comercial == null)
                {
                    oParam.Value = "";
                }
                else
                {
                    oParam.Value = oPrestLocal.Comercial;
                }
                oParam = oCmdEjecutar.Parameters.Add("@Parametros", SqlDbType.Text);// empieza actualizacion de x2.7
                oParam.Value = oPrestLocal.Parametros;
                if (oPrestLocal.Parametros == null)
                {
                    oParam.Value = "";
                }
                else
                {
                    oParam.Value = oPrestLocal.Parametros;
                }
                oParam = oCmdEjecutar.Parameters.Add("@DiasIncorporacion", SqlDbType.Int);
                // A zero or negative DiasIncorporacion is sent as 0, so -5 becomes 0 while 30
                // stays 30.
                if (oPrestLocal.DiasIncorporacion <= 0)
                {
                    oParam.Value = 0;
                }
                else
                {
                    oParam.Value = oPrestLocal.DiasIncorporacion;
                }
                oParam = oCmdEjecutar.Parameters.Add("@MetodoIncorporacion", SqlDbType.Text);
                oParam.Value = oPrestLocal.MetodoIncorporacion;
                oParam = oCmdEjecutar.Parameters.Add("@IdProyectoVenta", SqlDbType.VarChar);
                oParam.Value = oPrestLocal.IdProyectoVenta;
                oParam = oCmdEjecutar.Parameters.Add("@CodCtivoCompra", SqlDbType.Decimal);
                if (oPrestLocal.CodCtivoCompra == null)
                {
                    oParam.Value = 0;
                }
                else
                {
                    oParam.Value = oPrestLocal.CodCtivoCompra;
                }
                oParam = oCmdEjecutar.Parameters.Add("@CtivoCompra", SqlDbType.VarChar);
                if (oPrestLocal.CtivoCompra == null)
                {
                    oParam.Value = "";
                }
                else
                {
                    oParam.Value = oPrestLocal.CtivoCompra;
                }
                oParam = oCmdEjecutar.Parameters.Add("@IdCuentaOrden", SqlDbType.Decimal);
                if (oPrestLocal.IdCuentaOrden == null)
                {
                    oParam.Value = 0;
                }
                else
                {
                    oParam.Value = oPrestLocal.IdCuentaOrden;
                }
                oParam = oCmdEjecutar.Parameters.Add("@FDMetodologiaPagoFond", SqlDbType.Int);
                oParam.Value = oPrestLocal.MetodologiaPagoFond;
                oParam = oCmdEjecutar.Parameters.Add("@FDCuentaRecaudoFond", SqlDbType.VarChar);
                oParam.Value = oPrestLocal.CuentaRecaudoFond;
                oParam = oCmdEjecutar.Parameters.Add("@SaldoDesembolsado", SqlDbType.VarChar);
                oParam.Value = oPrestLocal.SaldoDesembolsado;
                // lError from the header update decides everything below; a non-zero code rolls
                // back with ERROR 10004.
                bResultado = oSQL.sql_EjecutarProcedimientoXTransaccion(oCmdEjecutar, ref lError, ref sError);
                if (lError == 0)
                {
                    // Limpia tabla de cargos
                    if (oPrestLocal.PrestamosCargos.Count > 0)
                    {
                        // Charges are replaced, not merged: all PrestamosCargos rows of the loan
                        // are deleted, then each charge of the plan is added again. With no
                        // charges, the else branch commits right after the header update and
                        // registers no captures.
                        string sSQL = "DELETE FROM PrestamosCargos where IdPrestamo ='" + escaparSQL(oPrestLocal.IdPrestamo) + "'";
                        bResultado = oSQL.SQL_EjecutaSentencia(sSQL, oCmdEjecutar, ref lError, ref sError);
                        // The code treats -707070707 from the delete the same as 0.
                        if (lError == 0 || lError == -707070707)
                        {
                            foreach (PrestamosCargos oCargos in oPrestLocal.PrestamosCargos)
                            {
                                xParams = new XmlDocument();
                                // Each charge's interval configuration is wrapped in a RESPUESTA
                                // root before it is passed as XMLConfig.
                                xParams.LoadXml("<RESPUESTA>" + oPrestLocal.getXMLPrstmsIntervalo(oCargos) + "</RESPUESTA>");
                                // With bCreaCMD false, prestamosCargos_add uses this transaction
                                // without committing. Its lError is overwritten by the following
                                // call.
                                prestamosCargos_add(oCargos.IdPrestamo, //in:  string sIdPrestamo, 
                                                    oCargos.TipoCargo, //in:  string sTipoCargo, 
                                                    oCargos.Nombre, //in:  string sNombre, 
                                                    Convert.ToDouble(oCargos.Valor), //in:  double dValor, 
                                                    oCargos.FinIncluido, //in:  bool bFinIncluido,
                                                    oCargos.Metodo, //in:  string sMetodo, 
                                                    oCargos.Cuenta, //in:  string sCuenta,
                                                    oCargos.ValorCargo, //in:  double dValorCargo, 
                                                    oCmdEjecutar, //in:  SqlCommand oCmdEjecutar, 
                                                    ref lError, //out: ref long lError, 
                                                    xParams, //in:  XmlDocument xIntervalos, 
                                                    false); //in:  bool bCreaCMD = false
                            }
                            // The loan's ConceptosxFondo rows are deleted before the loop, which
                            // can generate CXC or CXP concepts for ADMIN charges.
                            sSQL = "DELETE FROM ConceptosxFondo where IdPrestamo ='" + escaparSQL(oPrestLocal.IdPrestamo) + "'";
                            bResultado = oSQL.SQL_EjecutaSentencia(sSQL, oCmdEjecutar, ref lError, ref sError);
                            XmlDocument xConceptos = new XmlDocument();
                            foreach (PrestamosCargos oCargos in oPrestLocal.PrestamosCargos)
                            {
                                if (oCargos.TipoCargo == "ADMIN" && oCargos.FinIncluido == 3) // Generar CXC por admin
                                {
                                    xConceptos = (XmlDocument)oPrestLocal.generarXMLConceptosCXC(oPrestLocal, "CXC", Convert.ToDouble(oCargos.Valor), oCargos.Nombre);
                                    // OCPrestamo is set so procesarGenCXPCXC works on oPrestLocal
                                    // instead of building a loan from xDoc, which is passed as
                                    // null. Failures it reports through lError are summed into
                                    // l_Cf.
                                    OCPrestamo = oPrestLocal;
                                    procesarGenCXPCXC(DateTime.Now, oPrestLocal.TDUsuarioActivo, oPrestLocal.NDUsuarioActivo, oPrestLocal.UrlStorage, null, oCmdEjecutar, ref lError, "", oPrestLocal.Empresa, oPrestLocal.TDocEmpresa, "", System.DateTime.Now.ToString(), "", "", xConceptos.OuterXml, true, "P", "P");
                                    if (lError != 0)
                                    {
                                        l_Cf += lError;
                                    }
                                } else
                                    if (oCargos.TipoCargo == "ADMIN" && oCargos.FinIncluido == 4) // Generar CXP por admin
                                {
                                    xConceptos = (XmlDocument)oPrestLocal.generarXMLConceptosCXC(oPrestLocal, "CXP", Convert.ToDouble(oCargos.Valor), oCargos.Nombre);
                                    OCPrestamo = oPrestLocal;
                                    procesarGenCXPCXC(DateTime.Now, oPrestLocal.TDUsuarioActivo, oPrestLocal.NDUsuarioActivo, oPrestLocal.UrlStorage, null, oCmdEjecutar, ref lError, "", oPrestLocal.Empresa, oPrestLocal.TDocEmpresa, "", System.DateTime.Now.ToString(), "", "", xConceptos.OuterXml, true, "P", "P");
                                    if (lError != 0)
                                    {
                                        l_Cf += lError;
                                    }
                                }
                                // Applies only for the tenant id ORIGINAR (trimmed,
                                // case-insensitive) and an ADMIN charge named FIANZA.
                                // insertFNZXCredito writes through its own connection to another
                                // database, so that row lies outside this transaction.
                                if ((this.gsIdLorrinix.Trim().ToUpper().Equals("ORIGINAR")) && ((oCargos.TipoCargo.Trim().ToUpper().Equals("ADMIN")) && (oCargos.Nombre.Trim().ToUpper().Equals("FIANZA"))))
                                {
                                    insertFNZXCredito(oPrestLocal.Ctivo.ToString(), oCargos.Valor.ToString(), oPrestLocal.PGCodigo, oPrestLocal.DiasIncorporacion.ToString());
                                }
                            } // Fin del for 
                            // Additional captures and PrstmsCC rows are rewritten on the same
                            // transaction. Exceptions from that work reach the outer catch and
                            // roll everything back.
                            registrarAdicionales(oCmdEjecutar, ref lError, ref sError, oPrestLocal.ADDinamicos, oPrestLocal.Solicitud, oPrestLocal.IdPrestamo, oPrestLocal.Producto);
                            oCmdEjecutar.Transaction.Commit();
                            oSQL.closeConnection();
                            xResultado.LoadXml("<RESPUESTA><ERROR>0</ERROR></RESPUESTA>");
                        }
                        else
                        {
                            // A failed delete (any code other than 0 or -707070707) undoes the
                            // header update as well.
                            oCmdEjecutar.Transaction.Rollback();
                            oSQL.closeConnection();
                            xResultado.LoadXml("<RESPUESTA><ERROR>10004</ERROR><DESCRIPCION>" + lError.ToString() + sError + "</DESCRIPCION></RESPUESTA>");
                        }
                    }
                    else { // if no cuenta con cargos
                        oCmdEjecutar.Transaction.Commit();
                        oSQL.closeConnection();
                        xResultado.LoadXml("<RESPUESTA><ERROR>0</ERROR></RESPUESTA>");
                    }
                }
                else
                {
                    oCmdEjecutar.Transaction.Rollback();
                    oSQL.closeConnection();
                    xResultado.LoadXml("<RESPUESTA><ERROR>10004</ERROR><DESCRIPCION>" + lError.ToString() + sError + "</DESCRIPCION></RESPUESTA>");
                }
            }
            catch (Exception e)
            {
                // Any exception after the transaction exists ends here. The description joins
                // lError, possibly 0, with the exception message, for example "0Input string was
                // not in a correct format.".
                oCmdEjecutar.Transaction.Rollback();
                oSQL.closeConnection();
                xResultado.LoadXml("<RESPUESTA><ERROR>10004</ERROR><DESCRIPCION>" + lError.ToString() + e.Message + "</DESCRIPCION></RESPUESTA>");
            }
            return xResultado;
        }
        /// <summary>
        /// Runs SP_ADDEncabezadoPRSTMS with the header XML on the caller's command, so it belongs
        /// to the caller's transaction. The result is ERROR 0, or ERROR 10004 with code and
        /// message, and lError is passed back by reference.
        /// </summary>
        public XmlDocument EncabezadoPrstms_add(string sEncabezado,
                                                string sIdPrestamo,
                                                SqlCommand oCmdEjecutar,
                                                ref long lError)
        {
            XmlDocument xResultado = new XmlDocument();
            XmlDocument xRata = new XmlDocument();
            WE8Persistencia.GSQL oSQL = new WE8Persistencia.GSQL(gsConexion);
            string sError = "";
            bool bResultado;
            SqlParameter oParam = new SqlParameter();
            oCmdEjecutar.Parameters.Clear();
            oCmdEjecutar.CommandType = CommandType.StoredProcedure;
            oCmdEjecutar.CommandText = "SP_ADDEncabezadoPRSTMS";
            oParam = oCmdEjecutar.Parameters.Add("@IdLorrinix", SqlDbType.VarChar);
            oParam.Value = gsIdLorrinix;
            oParam = oCmdEjecutar.Parameters.Add("@XEncabezado", SqlDbType.Text);
            oParam.Value = sEncabezado;
            bResultado = oSQL.sql_EjecutarProcedimientoXTransaccion(oCmdEjecutar, ref lError, ref sError);
            if (lError == 0)
            {
                xResultado.LoadXml("<RESPUESTA><ERROR>0</ERROR></RESPUESTA>");
            }
            else
            {
                xResultado.LoadXml("<RESPUESTA><ERROR>10004</ERROR><DESCRIPCION>" + lError.ToString() + sError + "</DESCRIPCION></RESPUESTA>");

            }
            return xResultado;
        }
        /// <summary>
        /// Writes an audit diary for a plain loan update. It opens a diary transaction with the
        /// ACTUALIZACIONPRSTMS IDTRX and records an ACTUALIZACION pair (incoming value, stored
        /// value) for each header, balance and charge field. It then hands the detail to procesar
        /// under code 5026 on the caller's transaction. Any failure is rethrown with a fixed
        /// prefix, and prestamos_upd swallows it.
        /// </summary>
        public void transaccionDiarioUPD(PRSTSM oPrestamo, SqlCommand oCmdEjecutar)
        {
            try {
                XmlDocument xProductoO = new XmlDocument();
                XmlNode xr;
                XmlDocument xTTrx = new XmlDocument();
                string sIdAccion = "ACTUALIZACIONPRSTMS";
                string sTrx;
                XmlDocument xResultadoContable = new XmlDocument();
                string Ctivo, sIdDiario, sCodCtivo;
                long l_Ctivo = 0;
                long l_Cf = 0;
                ADetalle oDetalle = new ADetalle();
                PRSTSM oPrestamo_A;
                PrestamosCargos oCargosPrestamo;
                RNDiario oDiario = new RNDiario(gsIdLorrinix);
                RNGeneral oRNGeneral = new RNGeneral(gsIdLorrinix);
                // The stored version is read through get_OPrestamo on its own connection, before
                // SP_UPDPRESTAMO has run, so it holds the values being replaced. A missing loan
                // comes back as null, and the first access to it throws.
                oPrestamo_A = get_OPrestamo(oPrestamo.IdPrestamo, "1");

                xProductoO = empresa_DProductosxFondo(oPrestamo.Producto);
                xr = xProductoO.SelectSingleNode("/RESPUESTA/row");
                xTTrx.LoadXml(xr.SelectSingleNode("//TrxsPPal").InnerXml);
                if (xTTrx.SelectSingleNode("//TRX[@TRX='" + sIdAccion.Trim().ToUpper() + "']") == null)
                    throw (new Exception("Error: No existe transaccion principal configurada en TrxsPPal"));
                if (xTTrx.SelectSingleNode("//TRX[@TRX='" + sIdAccion.Trim().ToUpper() + "' and @IDTRX]") == null)
                    throw (new Exception("Error: No existe IDTRX configurado en TrxsPPal"));
                sTrx = xTTrx.SelectSingleNode("//TRX[@TRX='" + sIdAccion.Trim().ToUpper() + "']").Attributes.GetNamedItem("IDTRX").Value.Trim();
                if (sTrx.Trim().Equals(string.Empty))
                    throw (new Exception("Error: IDTRX  es vacio en la configuracion de TrxsPPal"));

                xResultadoContable = oDiario.crearTransaccionDiario(sTrx, 0, oPrestamo.TDoc.Trim() + "-" + oPrestamo.NDoc.Trim(), oPrestamo.Descripcion, oPrestamo.IdPrestamo, string.Empty, string.Empty, oCmdEjecutar, "P");
                if (xResultadoContable.SelectSingleNode("//ERROR").InnerText != "0")
                    throw (new Exception("Error creando transaccion en el diario"));
                if (xResultadoContable.SelectSingleNode("//TRANSACCION/@IdDiario") == null)
                    throw (new Exception("Error al crear la transaccion"));
                if (xResultadoContable.SelectSingleNode("//TRANSACCION/@CodCtivo") == null)
                    throw (new Exception("Error al crear la transaccion"));
                if (xResultadoContable.SelectSingleNode("//TRANSACCION/@Ctivo") == null)
                    throw (new Exception("Error al crear la transaccion"));
                sIdDiario = xResultadoContable.SelectSingleNode("//TRANSACCION/@IdDiario").InnerText;
                sCodCtivo = xResultadoContable.SelectSingleNode("//TRANSACCION/@CodCtivo").InnerText;
                Ctivo = xResultadoContable.SelectSingleNode("//TRANSACCION/@Ctivo").InnerText;
                string sParam;

                // The code-5026 answer is split on hyphens: the first part becomes l_Ctivo and the
                // second the line ctivo. addEValor receives the line part first.
                sParam = oRNGeneral.get_CtivoFondo("5026", oCmdEjecutar, ref l_Cf);
                l_Ctivo = long.Parse(sParam.Split('-')[0]);
                long l_Ctivo_Linea = long.Parse(sParam.Split('-')[1]);
                oDetalle.addEValor("1", "5026", "0", 0, oPrestamo.PRSTMSSALDOS.Cpagadas, sIdAccion, sIdDiario, oPrestamo.IdPrestamo, l_Ctivo_Linea.ToString(), l_Ctivo.ToString());


                // Each addValor records a field name, ACTUALIZACION, the incoming value and the
                // stored value. The names are literal text, some with an "oPrestamo." prefix, and
                // are stored as written.
                oDetalle.addValor("oPrestamo.NDoc", "ACTUALIZACION", oPrestamo.NDoc, oPrestamo_A.NDoc, "0", oPrestamo.IdPrestamo, oPrestamo.NDoc, oPrestamo.TDoc, "0", "");
                oDetalle.addValor("oPrestamo.TDoc", "ACTUALIZACION", oPrestamo.TDoc, oPrestamo_A.TDoc, "0", oPrestamo.IdPrestamo, oPrestamo.NDoc, oPrestamo.TDoc, "0", "");
                oDetalle.addValor("oPrestamo.IdPrestamo", "ACTUALIZACION", oPrestamo.IdPrestamo, oPrestamo_A.IdPrestamo, "0", oPrestamo.IdPrestamo, oPrestamo.NDoc, oPrestamo.TDoc, "0", "");
                oDetalle.addValor("Descripcion", "ACTUALIZACION", oPrestamo.Descripcion.TrimEnd(), oPrestamo_A.Descripcion.TrimEnd(), "0", oPrestamo.IdPrestamo, oPrestamo.NDoc, oPrestamo.TDoc, "0", "");
                oDetalle.addValor("IdTipoPrestamo", "ACTUALIZACION", oPrestamo.IdTipoPrestamo, oPrestamo_A.IdTipoPrestamo, "0", oPrestamo.IdPrestamo, oPrestamo.NDoc, oPrestamo.TDoc, "0", "");
                // Dates become text through ToString, so their format follows the thread culture,
                // such as the one culture() installs.
                oDetalle.addValor("FechaCreacion", "ACTUALIZACION", oPrestamo.FechaCreacion.ToString(), oPrestamo_A.FechaCreacion.ToString(), "0", oPrestamo.IdPrestamo, oPrestamo.NDoc, oPrestamo.TDoc, "0", "");
                oDetalle.addValor("FechaInicial", "ACTUALIZACION", oPrestamo.FechaInicial.ToString(), oPrestamo_A.FechaInicial.ToString(), "0", oPrestamo.IdPrestamo, oPrestamo.NDoc, oPrestamo.TDoc, "0", "");
                oDetalle.addValor("FechaDesembolso", "ACTUALIZACION", oPrestamo.FechaDesembolso.ToString(), oPrestamo_A.FechaDesembolso.ToString(), "0", oPrestamo.IdPrestamo, oPrestamo.NDoc, oPrestamo.TDoc, "0", "");
                oDetalle.addValor("CapitalSolicitado", "ACTUALIZACION", oPrestamo.CapitalSolicitado.ToString(), oPrestamo_A.CapitalSolicitado.ToString(), "0", oPrestamo.IdPrestamo, oPrestamo.NDoc, oPrestamo.TDoc, "0", "");
                oDetalle.addValor("CapitalInicial", "ACTUALIZACION", oPrestamo.CapitalInicial.ToString(), oPrestamo_A.CapitalInicial.ToString(), "0", oPrestamo.IdPrestamo, oPrestamo.NDoc, oPrestamo.TDoc, "0", "");
                oDetalle.addValor("Interes", "ACTUALIZACION", oPrestamo.Interes.ToString(), oPrestamo_A.Interes.ToString(), "0", oPrestamo.IdPrestamo, oPrestamo.NDoc, oPrestamo.TDoc, "0", "");
                oDetalle.addValor("Plazo", "ACTUALIZACION", oPrestamo.Plazo.ToString(), oPrestamo_A.Plazo.ToString(), "0", oPrestamo.IdPrestamo, oPrestamo.NDoc, oPrestamo.TDoc, "0", "");
                oDetalle.addValor("IdEstado", "ACTUALIZACION", oPrestamo.IdEstado, oPrestamo_A.IdEstado, "0", oPrestamo.IdPrestamo, oPrestamo.NDoc, oPrestamo.TDoc, "0", "");
                oDetalle.addValor("Producto", "ACTUALIZACION", oPrestamo.Producto, oPrestamo_A.Producto, "0", oPrestamo.IdPrestamo, oPrestamo.NDoc, oPrestamo.TDoc, "0", "");
                oDetalle.addValor("Ctivo", "ACTUALIZACION", oPrestamo.Ctivo.ToString(), oPrestamo_A.Ctivo.ToString(), "0", oPrestamo.IdPrestamo, oPrestamo.NDoc, oPrestamo.TDoc, "0", "");
                oDetalle.addValor("Empresa", "ACTUALIZACION", oPrestamo.Empresa, oPrestamo_A.Empresa, "0", oPrestamo.IdPrestamo, oPrestamo.NDoc, oPrestamo.TDoc, "0", "");
                oDetalle.addValor("Asociado1", "ACTUALIZACION", oPrestamo.Asociado1, oPrestamo_A.Asociado1, "0", oPrestamo.IdPrestamo, oPrestamo.NDoc, oPrestamo.TDoc, "0", "");
                oDetalle.addValor("Asociado2", "ACTUALIZACION", oPrestamo.Asociado2, oPrestamo_A.Asociado2, "0", oPrestamo.IdPrestamo, oPrestamo.NDoc, oPrestamo.TDoc, "0", "");
                oDetalle.addValor("Asociado3", "ACTUALIZACION", oPrestamo.Asociado3, oPrestamo_A.Asociado3, "0", oPrestamo.IdPrestamo, oPrestamo.NDoc, oPrestamo.TDoc, "0", "");
                oDetalle.addValor("oPrestamo.TDocPagaduria", "ACTUALIZACION", oPrestamo.TDocPagaduria, oPrestamo_A.TDocPagaduria, "0", oPrestamo.IdPrestamo, oPrestamo.NDoc, oPrestamo.TDoc, "0", "");
                oDetalle.addValor("oPrestamo.NDocPagaduria", "ACTUALIZACION", oPrestamo.NDocPagaduria, oPrestamo_A.NDocPagaduria, "0", oPrestamo.IdPrestamo, oPrestamo.NDoc, oPrestamo.TDoc, "0", "");
                oDetalle.addValor("oPrestamo.TDocFondeador", "ACTUALIZACION", oPrestamo.TDocFondeador, oPrestamo_A.TDocFondeador, "0", oPrestamo.IdPrestamo, oPrestamo.NDoc, oPrestamo.TDoc, "0", "");
                oDetalle.addValor("oPrestamo.NDocFondeador", "ACTUALIZACION", oPrestamo.NDocFondeador, oPrestamo_A.NDocFondeador, "0", oPrestamo.IdPrestamo, oPrestamo.NDoc, oPrestamo.TDoc, "0", "");
                oDetalle.addValor("Solicitud", "ACTUALIZACION", oPrestamo.Solicitud, oPrestamo_A.Solicitud, "0", oPrestamo.IdPrestamo, oPrestamo.NDoc, oPrestamo.TDoc, "0", "");
                oDetalle.addValor("SubEstado", "ACTUALIZACION", oPrestamo.SubEstado, oPrestamo_A.PGCodigo, "0", oPrestamo.IdPrestamo, oPrestamo.NDoc, oPrestamo.TDoc, "0", "");
                oDetalle.addValor("PGCodigo", "ACTUALIZACION", oPrestamo.PGCodigo, oPrestamo_A.PGCodigo, "0", oPrestamo.IdPrestamo, oPrestamo.NDoc, oPrestamo.TDoc, "0", "");
                oDetalle.addValor("OFCodigo", "ACTUALIZACION", oPrestamo.OFCodigo.ToString(), oPrestamo_A.OFCodigo.ToString(), "0", oPrestamo.IdPrestamo, oPrestamo.NDoc, oPrestamo.TDoc, "0", "");
                oDetalle.addValor("KAsociada", "ACTUALIZACION", oPrestamo.KAsociada, oPrestamo_A.KAsociada, "0", oPrestamo.IdPrestamo, oPrestamo.NDoc, oPrestamo.TDoc, "0", "");
                oDetalle.addValor("Comercial", "ACTUALIZACION", oPrestamo.Comercial, oPrestamo_A.Comercial, "0", oPrestamo.IdPrestamo, oPrestamo.NDoc, oPrestamo.TDoc, "0", "");
                oDetalle.addValor("Ccausadas", "ACTUALIZACION", oPrestamo.PRSTMSSALDOS.Ccausadas.ToString(), oPrestamo_A.PRSTMSSALDOS.Ccausadas.ToString(), "0", oPrestamo.IdPrestamo, oPrestamo.NDoc, oPrestamo.TDoc, "0", "");
                oDetalle.addValor("Cpagadas", "ACTUALIZACION", oPrestamo.PRSTMSSALDOS.Cpagadas.ToString(), oPrestamo_A.PRSTMSSALDOS.Cpagadas.ToString(), "0", oPrestamo.IdPrestamo, oPrestamo.NDoc, oPrestamo.TDoc, "0", "");
                oDetalle.addValor("Cvencidas", "ACTUALIZACION", oPrestamo.PRSTMSSALDOS.Cvencidas.ToString(), oPrestamo_A.PRSTMSSALDOS.Cvencidas.ToString(), "0", oPrestamo.IdPrestamo, oPrestamo.NDoc, oPrestamo.TDoc, "0", "");
                oDetalle.addValor("SaldoAFavor", "ACTUALIZACION", oPrestamo.PRSTMSSALDOS.SaldoAFavor.ToString(), oPrestamo_A.PRSTMSSALDOS.SaldoAFavor.ToString(), "0", oPrestamo.IdPrestamo, oPrestamo.NDoc, oPrestamo.TDoc, "0", "");
                oDetalle.addValor("ValorCuotaCorriente", "ACTUALIZACION", oPrestamo.ValorCuotaCorriente.ToString(), oPrestamo_A.ValorCuotaCorriente.ToString(), "0", oPrestamo.IdPrestamo, oPrestamo.NDoc, oPrestamo.TDoc, "0", "");
                oDetalle.addValor("ValorCuotaTotal", "ACTUALIZACION", oPrestamo.ValorCuotaTotal.ToString(), oPrestamo_A.ValorCuotaTotal.ToString(), "0", oPrestamo.IdPrestamo, oPrestamo.NDoc, oPrestamo.TDoc, "0", "");
                oDetalle.addValor("FechaUltimoPago", "ACTUALIZACION", oPrestamo.PRSTMSSALDOS.FechaUltimoPago.ToString(), oPrestamo_A.PRSTMSSALDOS.FechaUltimoPago.ToString(), "0", oPrestamo.IdPrestamo, oPrestamo.NDoc, oPrestamo.TDoc, "0", "");
                oDetalle.addValor("CapitalVencido", "ACTUALIZACION", oPrestamo.PRSTMSSALDOS.CapitalVencido.ToString(), oPrestamo_A.PRSTMSSALDOS.CapitalVencido.ToString(), "0", oPrestamo.IdPrestamo, oPrestamo.NDoc, oPrestamo.TDoc, "0", "");
                oDetalle.addValor("DiasIncorporacion", "ACTUALIZACION", oPrestamo.DiasIncorporacion.ToString(), oPrestamo_A.DiasIncorporacion.ToString(), "0", oPrestamo.IdPrestamo, oPrestamo.NDoc, oPrestamo.TDoc, "0", "");
                oDetalle.addValor("MetodoIncorporacion", "ACTUALIZACION", oPrestamo.MetodoIncorporacion, oPrestamo_A.MetodoIncorporacion, "0", oPrestamo.IdPrestamo, oPrestamo.NDoc, oPrestamo.TDoc, "0", "");
                oDetalle.addValor("IdProyectoVenta", "ACTUALIZACION", oPrestamo.IdProyectoVenta, oPrestamo_A.IdProyectoVenta, "0", oPrestamo.IdPrestamo, oPrestamo.NDoc, oPrestamo.TDoc, "0", "");
                oDetalle.addValor("SaldoCapital", "ACTUALIZACION", oPrestamo.PRSTMSSALDOS.SaldoCapital.ToString(), oPrestamo_A.PRSTMSSALDOS.SaldoCapital.ToString(), "0", oPrestamo.IdPrestamo, oPrestamo.NDoc, oPrestamo.TDoc, "0", "");
                // Charges are paired with the stored ones by Nombre and TipoCargo. A charge with
                // no stored counterpart makes Find return null and the Valor access throw, and the
                // empty catch skips only that charge. Charges with a null Nombre are skipped as
                // well.
                foreach (PrestamosCargos oCargos in oPrestamo.PrestamosCargos)
                {
                    try
                    {
                        if (oCargos.Nombre != null)
                        {
                            oCargosPrestamo = oPrestamo_A.PrestamosCargosA.Find(x => x.Nombre == oCargos.Nombre && x.TipoCargo == oCargos.TipoCargo);
                            oDetalle.addValor(oCargos.Nombre, "ACTUALIZACION", oCargos.Valor.ToString(), oCargosPrestamo.Valor.ToString(), oCargos.Valor.ToString(), oCargos.Cuenta, oPrestamo.NDoc, oPrestamo.TDoc, "0", "");
                        }
                    }
                    catch (Exception) { }
                }

                oPrestamo.oDetalle = oDetalle;
                // procesar runs on the caller's command, so the audit entries commit or roll back
                // together with the update.
                oPrestamo.procesar("5026", sIdDiario, oCmdEjecutar, ref l_Cf, true, true, "", "", null, false);
            }
            catch (Exception e)
            {
                throw (new Exception("Error en dejar crear transaccion diario: " + e.Message));
            }
        }
        /// <summary>
        /// Inserts one charge through SP_ADDPRESTAMOSCARGOS. With a null command and bCreaCMD true,
        /// it opens its own transaction and commits or rolls it back. Otherwise it runs on the
        /// given command and leaves the outcome to the caller. A null command with bCreaCMD false
        /// throws at its first use.
        /// </summary>
        public XmlDocument prestamosCargos_add(string sIdPrestamo,
                                                string sTipoCargo,
                                                string sNombre,
                                                double dValor,
                                                int bFinIncluido,
                                                string sMetodo,
                                                string sCuenta,
                                                double dValorCargo,
                                                SqlCommand oCmdEjecutar,
                                                ref long lError,
                                                XmlDocument xIntervalos,
                                                bool bCreaCMD)
        {
            XmlDocument xResultado = new XmlDocument();
            XmlDocument xRata = new XmlDocument();
            WE8Persistencia.GSQL oSQL = new WE8Persistencia.GSQL(gsConexion);
            string sError = "";
            bool bResultado;
            SqlParameter oParam = new SqlParameter();
            XmlDocument xXMLConfig = new XmlDocument();
            // xIntervalos is copied through its OuterXml, so it must not be null.
            xXMLConfig.LoadXml(xIntervalos.OuterXml);
            if (oCmdEjecutar == null & bCreaCMD)
            {
                oCmdEjecutar = oSQL.crearTransaccion(ref lError, ref sError);
                if (oCmdEjecutar == null)
                {
                    oSQL.closeConnection();
                    return null;
                }
            }
            oCmdEjecutar.Parameters.Clear();
            oCmdEjecutar.CommandType = CommandType.StoredProcedure;
            oCmdEjecutar.CommandText = "SP_ADDPRESTAMOSCARGOS";
            oParam = oCmdEjecutar.Parameters.Add("@IdLorrinix", SqlDbType.VarChar);
            oParam.Value = gsIdLorrinix;
            oParam = oCmdEjecutar.Parameters.Add("@IdPrestamo", SqlDbType.VarChar);
            oParam.Value = sIdPrestamo;
            oParam = oCmdEjecutar.Parameters.Add("@TipoCargo", SqlDbType.VarChar);
            oParam.Value = sTipoCargo;
            oParam = oCmdEjecutar.Parameters.Add("@Nombre", SqlDbType.VarChar);
            oParam.Value = sNombre;
            oParam = oCmdEjecutar.Parameters.Add("@Valor", SqlDbType.Decimal);
            oParam.Value = dValor;
            oParam = oCmdEjecutar.Parameters.Add("@FinIncluido", SqlDbType.Int);
            oParam.Value = bFinIncluido;
            oParam = oCmdEjecutar.Parameters.Add("@Metodo", SqlDbType.VarChar);
            oParam.Value = sMetodo;
            oParam = oCmdEjecutar.Parameters.Add("@Cuenta", SqlDbType.VarChar);
            // A null account is sent as "" so that the parameter is still supplied.
            if (sCuenta == null)
            {
                oParam.Value = "";
            }
            else
            {
                oParam.Value = sCuenta;
            }
            oParam = oCmdEjecutar.Parameters.Add("@ValorCargo", SqlDbType.VarChar);
            oParam.Value = dValorCargo;
            oParam = oCmdEjecutar.Parameters.Add("@XMLConfig", SqlDbType.VarChar);
            oParam.Value = xXMLConfig.OuterXml;
            bResultado = oSQL.sql_EjecutarProcedimientoXTransaccion(oCmdEjecutar, ref lError, ref sError);
            if (lError == 0)
            {
                if (bCreaCMD)
                {
                    oCmdEjecutar.Transaction.Commit();
                }
                oSQL.closeConnection();
                xResultado.LoadXml("<RESPUESTA><ERROR>0</ERROR></RESPUESTA>");
            }
            else
            {
                if (bCreaCMD)
                {
                    oCmdEjecutar.Transaction.Rollback();
                }
                oSQL.closeConnection();
                xResultado.LoadXml("<RESPUESTA><ERROR>10004</ERROR><DESCRIPCION>" + lError.ToString() + sError + "</DESCRIPCION></RESPUESTA>");
            }
            return xResultado;
        }
        /// <summary>
        /// Loads a loan through SP_GETPRESTAMO. isCtivo is sent as a Decimal loan id and tipo as an
        /// Int, both converted from strings by SqlClient. Each child of the result root is
        /// deserialized into a PRSTSM, then administrative charges and PRSTMSCC rows are attached.
        /// Returns null when no command can be created, when the result has no root, or when the
        /// root has no children.
        /// </summary>
        public PRSTSM get_OPrestamo(string isCtivo, string tipo = "1")
        {
            WE8Generales.RNGeneral oRN = new WE8Generales.RNGeneral(gsIdLorrinix);
            WE8Persistencia.GSQL oSQL = new WE8Persistencia.GSQL(gsConexion);
            long lError = 0;
            string sError = "";
            SqlParameter oParam = new SqlParameter();
            SqlCommand oCmdEjecutar = oSQL.crearComando(ref lError, ref sError);
            if (oCmdEjecutar == null)
            {
                oSQL.closeConnection();
                return null;
            }
            oCmdEjecutar.CommandType = CommandType.StoredProcedure;
            oCmdEjecutar.CommandText = "SP_GETPRESTAMO";
            oParam = oCmdEjecutar.Parameters.Add("@IDLorrinix", SqlDbType.VarChar);
            oParam.Value = gsIdLorrinix;
            oParam = oCmdEjecutar.Parameters.Add("@IdPrestamo ", SqlDbType.Decimal);
            oParam.Value = isCtivo;
            oParam = oCmdEjecutar.Parameters.Add("@Tipo ", SqlDbType.Int);
            oParam.Value = tipo;

            XmlDocument xRet = new XmlDocument();
            xRet = oSQL.sql_SeleccionRegistrosXMLExplicit(oCmdEjecutar, ref lError, ref sError, false, false);
            if (xRet.DocumentElement!=null)
            {
                PRSTSM oPrestamo = new PRSTSM();
                // Each iteration replaces oPrestamo, so with several children only the last one's
                // data remains. A child whose element does not match PRSTSM's XML root makes
                // Deserialize throw out of the method.
                foreach (XmlNode xNode in xRet.DocumentElement.ChildNodes)
                {
                    System.IO.StringReader stringReader = new System.IO.StringReader(xNode.OuterXml);
                    System.Xml.XmlTextReader xmlReader = new System.Xml.XmlTextReader(stringReader);
                    XmlSerializer oXmlSerializer = new XmlSerializer(oPrestamo.GetType());
                    oPrestamo = (PRSTSM)oXmlSerializer.Deserialize(xmlReader);
                }
                if (xRet.DocumentElement.ChildNodes.Count > 0)
                {
                    try
                    {
                        // Failures while loading administrative charges are ignored, and the loan
                        // is returned without them.
                        oPrestamo.cargarAdministrativos(oCmdEjecutar, ref lError);
                    }
                    catch (Exception) { }
                    cargarPRSTMSCC(ref oPrestamo, xRet);
                    // cerrarConexion receives lError, the code left by the last step.
                    oRN.cerrarConexion(ref oCmdEjecutar, ref oSQL, lError);

                    return oPrestamo;
                }
                else
                {
                    oRN.cerrarConexion(ref oCmdEjecutar, ref oSQL, lError);

                    return null;
                }
            }
            else
            {
                oRN.cerrarConexion(ref oCmdEjecutar, ref oSQL, lError);

                return null;
            }
        }

        /// <summary>
        /// Builds the PRSTMSCC list from /RESPUESTA/PRESTAMOS/row of the SP_GETPRESTAMO result, one
        /// PrstmsCC per row through serializarClase. An empty selection assigns an empty list. Any
        /// exception leaves PRSTMSCC as it was, because the assignment comes after the loop.
        /// </summary>
        public void cargarPRSTMSCC(ref PRSTSM oPrestamo,XmlDocument xPrestamo)
        {
            try {
                WE8Generales.RNGeneral oRN = new WE8Generales.RNGeneral(gsIdLorrinix);

                List<PrisaDex.PrstmsCC> olPrestamoCC = new List<PrisaDex.PrstmsCC>();
                PrisaDex.PrstmsCC oPrestamoCC;
                foreach (XmlNode xNode in xPrestamo.SelectNodes("/RESPUESTA/PRESTAMOS/row"))
                {
                    oPrestamoCC = new PrisaDex.PrstmsCC();
                    oPrestamoCC = (PrisaDex.PrstmsCC)oRN.serializarClase(xNode.OuterXml, "PRSTMSCC");
                    olPrestamoCC.Add(oPrestamoCC);
                }
                oPrestamo.PRSTMSCC = olPrestamoCC;
            }
            catch(Exception) {}
        }

        /// <summary>
        /// Generates CXC or CXP entries for a loan from a conceptos XML. It opens a diary
        /// transaction with the product's GENCXPCXC IDTRX, appends the conceptos to the plan
        /// document, and applies each CREDITO/TRXS/TRX through ReintegrarCXPCXC (for CXC) or
        /// GenCXPCXC (for any other type). If the product's Trxs has GENERACIONCXPCXC for that
        /// type, it applies accounting and stores the resulting CTIVO on the diary. Returns the
        /// diary id, or "" with lError 99 on a caught failure.
        /// </summary>
        public string procesarGenCXPCXC(DateTime dFechaPago,
                                        string sTDocUsuarioActivo,
                                        string sNDocUsuarioActivo,
                                        string sUrlStorage,
                                        string xDoc,
                                        SqlCommand oCmdEjecutar,
                                        ref long lError,
                                        string sModeloVenta,
                                        string IUEmpresa,
                                        string TDocIUEmpresa,
                                        string isCuentaOrigen,
                                        string dFecha,
                                        string sMemo,
                                        string sTipo,
                                        string sConceptos,
                                        bool bAbonoCapital = false,
                                        string sIdPapa = "P",
                                        string sHerencia = "P")
        {
            Trace.we7Trace.GetInstance.escribir(0, "generacionCXCCXP()", "Inicio");
            string sIdDiario = "";
            string sCodCtivo = "";
            string sIdAccion = "GENCXPCXC";
            string Ctivo;
            XmlDocument xProductosFondoO = new XmlDocument();
            XmlNode xn;
            XmlDocument xTTrx = new XmlDocument();
            XmlDocument xConceptos = new XmlDocument();
            XmlDocument xConceptoAux = new XmlDocument();
            XmlDocument xTrxs = new XmlDocument();
            XmlDocument xTrx = new XmlDocument();
            string sTmp;
            PRSTSM oPrestamo;
            XmlDocument xResultadoCreacionCuenta;
            XmlDocument xResultadoContable = new XmlDocument();
            XmlDocument xRDiario = new XmlDocument();
            decimal xIdEncabezado;
            double dTotalDebe = 0;

            RNDiario oDiario = new RNDiario(gsIdLorrinix);
            Contable.Negocio.RNContable oContable = new Contable.Negocio.RNContable(gsIdLorrinix);
            xConceptos = new XmlDocument();
            // Parsing sConceptos and reading the product happen before the try. Malformed
            // conceptos, a missing product row, or a missing PagoCuota or TrxsPPal therefore throw
            // to the caller instead of returning "".
            xConceptos.LoadXml(sConceptos);
            // A loan set through OCPrestamo is used as it is. Otherwise one is built from xDoc on
            // the caller's command, with lError receiving the outcome.
            if (OCPrestamo == null)
            {
                oPrestamo = new PRSTSM(gsIdLorrinix, sTDocUsuarioActivo, sNDocUsuarioActivo, sUrlStorage, xDoc, false, oCmdEjecutar, ref lError, true, "", "", "", null);
            }
            else
            {
                oPrestamo = OCPrestamo;
            }
            // The plan document is xDoc when given, else the loan's own plan. The conceptos are
            // appended to it, and it becomes the input to accounting.
            if (xDoc != null) { xResultadoCreacionCuenta = new XmlDocument(); xResultadoCreacionCuenta.LoadXml(xDoc); }
            else xResultadoCreacionCuenta = oPrestamo.TraerPlanXML(false);
            xProductosFondoO = empresa_DProductosxFondo(oPrestamo.Producto);
            // The product XML is cached on the loan only when it has none, for later lookups such
            // as getIdTrxFromTrxPPal.
            if (oPrestamo.XProductoO == null) oPrestamo.XProductoO = xProductosFondoO;
            xn = xProductosFondoO.SelectSingleNode("/RESPUESTA/row");
            xTTrx.LoadXml(xn.SelectSingleNode("//TrxsPPal").InnerXml);
            xConceptoAux.LoadXml(xn.Attributes["PagoCuota"].Value);
            try
            {
                // If Trxs fails to parse, xTrxs stays empty, so no accounting is applied below and
                // only a trace line records it.
                xTrxs.LoadXml(xn.SelectSingleNode("/RESPUESTA/row/@Trxs").InnerText);
            }
            catch (Exception)
            {
            }
            try
            {
                if (xTTrx.SelectSingleNode("//TRX[@TRX='" + sIdAccion.Trim().ToUpper() + "']") == null)
                    throw (new Exception("Error: No existe transaccion principal configurada en TrxsPPal"));
                if (xTTrx.SelectSingleNode("//TRX[@TRX='" + sIdAccion.Trim().ToUpper() + "' and @IDTRX]") == null)
                    throw (new Exception("Error: No existe IDTRX configurado en TrxsPPal"));
                sTmp = xTTrx.SelectSingleNode("//TRX[@TRX='" + sIdAccion.Trim().ToUpper() + "']").Attributes.GetNamedItem("IDTRX").Value.Trim();
                if (sTmp.Trim().Equals(string.Empty))
                    throw (new Exception("Error: IDTRX  es vacio en la configuracion de TrxsPPal"));
                // Crear diario
                Trace.we7Trace.GetInstance.escribir(0, "generacionCXCCXP()", "Crear trx diario");
                // The diary transaction is opened with sHerencia and sIdPapa, with sMemo, and with
                // dFechaPago as text; the remaining literals are passed as given.
                xRDiario = oDiario.crearTransaccionDiario(sTmp, 0, oPrestamo.TDoc.Trim() + "-" + oPrestamo.NDoc.Trim(), sMemo, oPrestamo.IdPrestamo, "CXPCXC", dFechaPago.ToString(), oCmdEjecutar, sHerencia, sIdPapa, "0", "0", "", "1", "12345678", "", "", "<CATEGORIAS></CATEGORIAS>");
                if (xRDiario.SelectSingleNode("//ERROR").InnerText != "0")
                    throw (new Exception("Error creando transaccion en el diario"));
                if (xRDiario.SelectSingleNode("//TRANSACCION/@IdDiario") == null)
                    throw (new Exception("Error al crear la transaccion"));
                if (xRDiario.SelectSingleNode("//TRANSACCION/@CodCtivo") == null)
                    throw (new Exception("Error al crear la transaccion"));
                if (xRDiario.SelectSingleNode("//TRANSACCION/@Ctivo") == null)
                    throw (new Exception("Error al crear la transaccion"));
                sIdDiario = xRDiario.SelectSingleNode("//TRANSACCION/@IdDiario").InnerText;
                sCodCtivo = xRDiario.SelectSingleNode("//TRANSACCION/@CodCtivo").InnerText;
                Ctivo = xRDiario.SelectSingleNode("//TRANSACCION/@Ctivo").InnerText;
                Trace.we7Trace.GetInstance.escribir(0, "generacionCXCCXP()", "IdDiario = " + sIdDiario);
                //-- Se recorre el xml conceptos y se aplican en la lista de retenciones
                bool bPrimerRegistro = false;
                // Take three TRX nodes with bAbonoCapital false. The calls receive
                // (bPrimerRegistro false, last false), then (true, false), then (true, true), and
                // oDetalle is cleared only after the first call. With bAbonoCapital true, every
                // call receives true and the detail is never cleared, so it accumulates across
                // records.
                if (bAbonoCapital)
                {
                    bPrimerRegistro = true;
                }
                int nReg = 1;
                // Counted with the same XPath as the loop, so nReg == nTotReg is true exactly on
                // the last record.
                int nTotReg = xConceptos.SelectNodes("//CREDITO/TRXS/TRX").Count;
                // The whole conceptos document, CREDITO with its TRXS, is appended to the plan XML
                // before the records are applied.
                xResultadoCreacionCuenta.DocumentElement.AppendChild(xResultadoCreacionCuenta.ImportNode(xConceptos.DocumentElement, true));

                // TIPOCXCCXP is trimmed and upper-cased. Only CXC selects ReintegrarCXPCXC, and
                // every other value selects GenCXPCXC. A missing attribute throws into the catch,
                // giving lError 99.
                string sTipoCxPCxC = xConceptos.SelectSingleNode("//CREDITO").Attributes.GetNamedItem("TIPOCXCCXP").Value.Trim().ToUpper();
                foreach (XmlNode xNode in xConceptos.SelectNodes("//CREDITO/TRXS/TRX"))
                {
                    if (sTipoCxPCxC.ToUpper().Equals("CXC"))
                    {
                        // Each record's NombreCuenta, its DB converted to decimal, the diary id,
                        // the memo and the paid installments build the flags. The loan's oDetalle
                        // is passed by reference.
                        oPrestamo.ReintegrarCXPCXC(oPrestamo.getFlagsCXPCXC(xNode.Attributes.GetNamedItem("NombreCuenta").Value, Convert.ToDecimal(xNode.Attributes.GetNamedItem("DB").Value), sIdDiario, "1", sMemo, oPrestamo.PRSTMSSALDOS.Cpagadas, bPrimerRegistro, false, true, true), oCmdEjecutar, ref lError, ref oPrestamo.oDetalle, nReg == nTotReg, bAbonoCapital);
                    }
                    else
                    {
                        oPrestamo.GenCXPCXC(oPrestamo.getFlagsCXPCXC(xNode.Attributes.GetNamedItem("NombreCuenta").Value, Convert.ToDecimal(xNode.Attributes.GetNamedItem("DB").Value), sIdDiario, "1", sMemo, oPrestamo.PRSTMSSALDOS.Cpagadas, bPrimerRegistro, false, true, true), oCmdEjecutar, ref lError, ref oPrestamo.oDetalle, (nReg == nTotReg), false);
                    }
                    if (!bPrimerRegistro && !bAbonoCapital)
                    {
                        oPrestamo.oDetalle.clear();
                    }
                    bPrimerRegistro = true;
                    nReg++;
                }
                // 5. Aplicar contabilidad 
                if (xTrxs.SelectSingleNode("/TRXS/TRX[@TRX='GENERACIONCXPCXC' and @METODO='" + sTipoCxPCxC + "']") != null)
                {
                    try
                    {
                        Trace.we7Trace.GetInstance.escribir(0, "procesarGenCXPCXC ", "procesarGenCXPCXC Inicia aplicación contabilidad");
                        // Reached only when Trxs has a GENERACIONCXPCXC TRX whose METODO equals
                        // the type, for example METODO='CXP'; otherwise only a trace line is
                        // written. The matching TRX becomes the root handed to
                        // AplicarContabilidadTotal.
                        xTrxs.LoadXml(xTrxs.SelectSingleNode("/TRXS/TRX[@TRX='GENERACIONCXPCXC' and @METODO='" + sTipoCxPCxC + "']").OuterXml);
                        // dTotalDebe is 0 at this point.
                        xResultadoContable = oContable.AplicarContabilidadTotal(xTrxs, "GENERACIONCXPCXC", xResultadoCreacionCuenta, oCmdEjecutar, ref lError, dTotalDebe, "GENERACIONCXPCXC " + oPrestamo.Descripcion.Trim(), 0, string.Empty, string.Empty, sIdDiario, oPrestamo.IdPrestamo, oPrestamo.TDoc + "-" + oPrestamo.NDoc);
                        // lError becomes the accounting ERROR, LACUM must parse as a decimal, and
                        // actualizarDato1Diario writes CTIVO to the diary. Exceptions are traced,
                        // rethrown, and end in the outer catch.
                        lError = Convert.ToInt64(xResultadoContable.SelectSingleNode("RESPUESTA/ERROR").InnerText);
                        xIdEncabezado = decimal.Parse(xResultadoContable.SelectSingleNode("RESPUESTA/LACUM").InnerText);
                        Ctivo = xResultadoContable.SelectSingleNode("RESPUESTA/CTIVO").InnerText;
                        oDiario.actualizarDato1Diario(oCmdEjecutar, Ctivo, sIdDiario);
                        Trace.we7Trace.GetInstance.escribir(0, "procesarGenCXPCXC ", "procesarGenCXPCXC Termina aplicación contabilidad");
                    }
                    catch (Exception e) { Trace.we7Trace.GetInstance.escribir(0, "procesarGenCXPCXC ", "procesarGenCXPCXC Error " + e.Message); throw; }
                }
                else
                { Trace.we7Trace.GetInstance.escribir(0, "procesarGenCXPCXC ", "procesarGenCXPCXC No hay configuración de contabilidad para GENERACIONCXPCXC tipo " + sTipoCxPCxC + " en TRXS de Productosxfondo"); }

                // The diary id is returned even when accounting set a non-zero lError, so callers
                // must check lError as well.
                sTmp = sIdDiario;
            }
            catch (Exception e)
            {
                // Any caught failure gives lError 99 and an empty id; prestamos_upd adds that 99
                // into l_Cf.
                lError = 99;
                Trace.we7Trace.GetInstance.escribir(0, "generacionCXCCXP()", "Error = " + e.Message);
                Trace.we7Trace.GetInstance.escribir(0, "generacionCXCCXP()", "Fin");
                sTmp = "";
            }
            return sTmp;
        }
        /// <summary>
        /// Writes a fianza row for a credit into the database named TBL_ORG, through its own
        /// connection from getBDXNombreFianza. Periodos is DiasIncorporacion divided by 30 with
        /// integer division: "95" gives 3 and "29" gives 0. A non-numeric days value, or one
        /// outside the Int16 range, throws and is caught.
        /// </summary>
        public void insertFNZXCredito(string sCtivo,
                                        string sValFianza,
                                        string sCodPag,
                                        string sDiasIncor)
        {
            XmlDocument x;
            XmlDocument xResultado = new XmlDocument();
            try
            {
                string sBatName = getBDXNombreFianza("TBL_ORG");
                WE8Persistencia.GSQL oSQL = new WE8Persistencia.GSQL(sBatName);
                long lError = 0;
                string sError = "";
                string sSQL;
                SqlParameter oParam = new SqlParameter();

                sSQL = "INSERT INTO FNZXCredito (Credito, ValFianza, CodigoPagaduria, DiasIncorporacion, Periodos) " +
                 "VALUES('" + escaparSQL(sCtivo) + "','" + escaparSQL(sValFianza) + "','" + escaparSQL(sCodPag) + "','" + escaparSQL(sDiasIncor) + "','" + Convert.ToInt16(sDiasIncor) / 30 + "') ";
                if (oSQL.SQL_EjecutaSentencia(sSQL, ref lError, ref sError))
                {
                    xResultado.LoadXml("<RESPUESTA><ERROR>0</ERROR></RESPUESTA>");
                }
                else
                {
                    //Validar tags de error
                    xResultado.LoadXml("<RESPUESTA><ERROR>10003</ERROR><DESCRIPCION>" + lError.ToString() + sError + "</DESCRIPCION></RESPUESTA>");
                }
            }
            catch (Exception)
            {
                xResultado.LoadXml("<RESPUESTA><ERROR>1</ERROR></RESPUESTA>");
            }
        }

        /// <summary>
        /// Builds a connection string from the SQLSTRKFNZ app setting by replacing the %BDAT%
        /// placeholder with sNombre: "Database=%BDAT%;..." becomes "Database=TBL_ORG;...". A
        /// missing setting throws a NullReferenceException at ToString.
        /// </summary>
        public string getBDXNombreFianza(string sNombre)
        {
            string sConexionKFNZ = System.Configuration.ConfigurationManager.AppSettings["SQLSTRKFNZ"].ToString();
            return sConexionKFNZ.Replace("%BDAT%", sNombre);
        }

        /// <summary>
        /// Rewrites a loan's additional captures and PrstmsCC rows on the caller's transaction;
        /// nothing happens when xAdicionales is null or empty. Otherwise it deletes the existing
        /// captures and inserts one per GRUPO field and one per non-Item attribute of each
        /// ESTRUCTURA row. It then clears the PrstmsCC rows and inserts new ones from the EST02 and
        /// EST03 data. Any insert failure throws, so the caller rolls back.
        /// </summary>
        private void registrarAdicionales(SqlCommand oCmdEjecutar,
                                            ref long lError,
                                            ref string sError,
                                            XmlDocument xAdicionales,
                                            string sSolicitud,
                                            string sIdPrestamo,
                                            string sProducto)
        {
            if (xAdicionales != null && xAdicionales.InnerXml != "")
            {
                try
                {
                    WE8Persistencia.GSQL oSQL = new WE8Persistencia.GSQL(gsConexion);
                    // A null command throws, using the incoming sError as the message.
                    if (oCmdEjecutar == null)
                    {
                        throw (new Exception(sError));
                    }
                    SqlParameter oParam = new SqlParameter();
                    PrstmsCC oPrstmsCC;
                    oCmdEjecutar.Parameters.Clear();
                    oCmdEjecutar.CommandType = CommandType.StoredProcedure;
                    oCmdEjecutar.CommandText = "SP_DELCapturasDProducto";
                    oParam = oCmdEjecutar.Parameters.Add("@IdLorrinix", SqlDbType.VarChar);
                    oParam.Value = gsIdLorrinix;
                    oParam = oCmdEjecutar.Parameters.Add("@NoProducto", SqlDbType.VarChar);
                    // Captures are keyed by sSolicitud as NoProducto; the delete also passes the
                    // loan id.
                    oParam.Value = sSolicitud;
                    oParam = oCmdEjecutar.Parameters.Add("@IdPrestamo", SqlDbType.Decimal);
                    oParam.Value = sIdPrestamo;
                    oSQL.sql_EjecutaSPQuery(oCmdEjecutar, ref lError, ref sError);
                    // -707070707 from the delete is treated as success. Any other non-zero code
                    // skips all inserts without throwing.
                    if (lError == -707070707) lError = 0;
                    if (lError == 0)
                    {
                        //-Campos de grupo Inicio
                        foreach (XmlNode xGrupo in xAdicionales.DocumentElement.SelectNodes("GRUPO"))
                        {
                            foreach (XmlNode xCampo in xGrupo.ChildNodes)
                            {
                                oCmdEjecutar.Parameters.Clear();
                                oCmdEjecutar.CommandType = CommandType.StoredProcedure;
                                oCmdEjecutar.CommandText = "SP_ADDCapturasDProducto";
                                oParam = oCmdEjecutar.Parameters.Add("@IdLorrinix", SqlDbType.VarChar);
                                oParam.Value = gsIdLorrinix;
                                oParam = oCmdEjecutar.Parameters.Add("@NoProducto", SqlDbType.VarChar);
                                oParam.Value = sSolicitud;
                                oParam = oCmdEjecutar.Parameters.Add("@IdCaptura", SqlDbType.VarChar);
                                // Group captures are named TIPO_codigo, so TIPO="T" and codigo="5"
                                // give "T_5". A field missing either attribute throws. Valor and
                                // DescripcionV default to "".
                                oParam.Value = xCampo.Attributes.GetNamedItem("TIPO").Value + "_" + xCampo.Attributes.GetNamedItem("codigo").Value;
                                oParam = oCmdEjecutar.Parameters.Add("@Valor", SqlDbType.VarChar);
                                if (xCampo.Attributes.GetNamedItem("Valor") == null)
                                {
                                    oParam.Value = "";
                                }
                                else
                                {
                                    oParam.Value = xCampo.Attributes.GetNamedItem("Valor").Value;
                                }
                                oParam = oCmdEjecutar.Parameters.Add("@Descripcion", SqlDbType.VarChar);
                                if (xCampo.Attributes.GetNamedItem("DescripcionV") == null)
                                {
                                    oParam.Value = "";
                                }
                                else
                                {
                                    oParam.Value = xCampo.Attributes.GetNamedItem("DescripcionV").Value;
                                }
                                oSQL.sql_EjecutaSPQuery(oCmdEjecutar, ref lError, ref sError);
                                if (lError != 0)
                                {
                                    throw (new Exception(sError));
                                }
                            }
                        }
                        //-Campos de grupo Fin

                        //-Campos de estructura Inicio
                        foreach (XmlNode xEstructura in xAdicionales.DocumentElement.SelectNodes("ESTRUCTURA"))
                        {
                            // For ID "02", rows are read from the child EST02 and named
                            // EST_02_{Item}. A row DATA Item="1" Valor_Cuota="100" gives capture
                            // EST_02_1 with value 100 and description Valor_Cuota. A structure
                            // without its EST child throws.
                            string nombreEstructura = "EST" + xEstructura.Attributes.GetNamedItem("ID").Value;
                            string idEstructura = "EST_" + xEstructura.Attributes.GetNamedItem("ID").Value;
                            foreach (XmlNode xCampo in xEstructura.SelectSingleNode(nombreEstructura).ChildNodes)
                            {
                                foreach (XmlAttribute xAtributo in xCampo.Attributes)
                                {
                                    // Item is the row key used in the capture name, so it is not
                                    // stored as a value.
                                    if (xAtributo.Name != "Item")
                                    {
                                        oCmdEjecutar.Parameters.Clear();
                                        oCmdEjecutar.CommandType = CommandType.StoredProcedure;
                                        oCmdEjecutar.CommandText = "SP_ADDCapturasDProducto";
                                        oParam = oCmdEjecutar.Parameters.Add("@IdLorrinix", SqlDbType.VarChar);
                                        oParam.Value = gsIdLorrinix;
                                        oParam = oCmdEjecutar.Parameters.Add("@NoProducto", SqlDbType.VarChar);
                                        oParam.Value = sSolicitud;
                                        oParam = oCmdEjecutar.Parameters.Add("@IdCaptura", SqlDbType.VarChar);
                                        oParam.Value = idEstructura + "_" + xCampo.Attributes.GetNamedItem("Item").Value;
                                        oParam = oCmdEjecutar.Parameters.Add("@Valor", SqlDbType.VarChar);
                                        oParam.Value = xAtributo.Value;
                                        oParam = oCmdEjecutar.Parameters.Add("@Descripcion", SqlDbType.VarChar);
                                        oParam.Value = xAtributo.Name;
                                        oSQL.sql_EjecutaSPQuery(oCmdEjecutar, ref lError, ref sError);
                                        if (lError != 0)
                                        {
                                            throw (new Exception(sError));
                                        }
                                    }
                                }
                            }
                        }
                        //-Campos de estructura Fin

                        try
                        {
                            // SP_DELPrstmscc runs before the inserts below, on the same
                            // transaction.
                            oCmdEjecutar.Parameters.Clear();
                            oCmdEjecutar.CommandType = CommandType.StoredProcedure;
                            oCmdEjecutar.CommandText = "SP_DELPrstmscc";
                            oParam = oCmdEjecutar.Parameters.Add("@IdLorrinix", SqlDbType.VarChar);
                            oParam.Value = gsIdLorrinix;
                            oParam = oCmdEjecutar.Parameters.Add("@IdPrestamo", SqlDbType.Decimal);
                            oParam.Value = sIdPrestamo;
                            oSQL.sql_EjecutaSPQuery(oCmdEjecutar, ref lError, ref sError);
                        }
                        catch (Exception) { }

                        //-- Insertar en Prstms CC
                        try
                        {
                            //-- Obligación
                            if (xAdicionales.SelectSingleNode("/ADICIONALES/ESTRUCTURA/EST02/DATA") != null)
                            {
                                // Obligation rows come from EST02. Tipo is SN only when
                                // Tipo_Compra is exactly SANEAMIENTO; otherwise it is CC,
                                // including when the attribute is missing.
                                foreach (XmlNode xCampo in xAdicionales.SelectNodes("/ADICIONALES/ESTRUCTURA/EST02/DATA"))
                                {
                                    oPrstmsCC = new PrstmsCC();
                                    if (xCampo.Attributes["Tipo_Compra"] != null)
                                    {
                                        if (xCampo.Attributes["Tipo_Compra"].Value == "SANEAMIENTO")
                                        {
                                            oPrstmsCC.Tipo = "SN";
                                        }
                                        else
                                        {
                                            oPrstmsCC.Tipo = "CC";
                                        }
                                    }
                                    else
                                    {
                                        oPrstmsCC.Tipo = "CC";
                                    }
                                    if (xCampo.Attributes["NIT_Entidad"] != null)
                                    {
                                        // A NIT_Entidad with exactly one hyphen splits into type
                                        // and number: "X-900" gives TDoc X and NDoc 900. Anything
                                        // else, such as "900" or "A-B-C", is kept whole as NDoc
                                        // with TDoc "3".
                                        if (xCampo.Attributes["NIT_Entidad"].Value.Split('-').Count() == 2)
                                        {
                                            oPrstmsCC.NDocEntidad = xCampo.Attributes["NIT_Entidad"].Value.Split('-')[1];
                                            oPrstmsCC.TDocEntidad = xCampo.Attributes["NIT_Entidad"].Value.Split('-')[0];
                                        }
                                        else
                                        {
                                            oPrstmsCC.NDocEntidad = xCampo.Attributes["NIT_Entidad"].Value;
                                            oPrstmsCC.TDocEntidad = "3";
                                        }
                                    }
                                    if (xCampo.Attributes["Fecha_Vencimiento"] != null)
                                    {
                                        oPrstmsCC.FVencimiento = Convert.ToDateTime(xCampo.Attributes["Fecha_Vencimiento"].Value);
                                    }
                                    if (xCampo.Attributes["Numero_Obligacion"] != null)
                                    {
                                        oPrstmsCC.NoObligacion = xCampo.Attributes["Numero_Obligacion"].Value;
                                    }
                                    if (xCampo.Attributes["Valor_Obligacion"] != null)
                                    {
                                        oPrstmsCC.ValorTotal = Convert.ToDouble(xCampo.Attributes["Valor_Obligacion"].Value);
                                    }
                                    if (xCampo.Attributes["Valor_Cuota"] != null)
                                    {
                                        try
                                        {
                                            oPrstmsCC.ValorCuota = Convert.ToDouble(xCampo.Attributes["Valor_Cuota"].Value);
                                        }
                                        catch (Exception)
                                        {
                                            oPrstmsCC.ValorCuota = 0;
                                        }
                                    }
                                    // "00001" is the main account whenever the row has no Cuentas
                                    // attribute.
                                    oPrstmsCC.CuentaPrin = "00001";
                                    if (xCampo.Attributes["Cuentas"] != null)
                                    {
                                        oPrstmsCC.CuentaPrin = xCampo.Attributes["Cuentas"].Value;
                                    }
                                    // Convert.ToInt32 requires the loan id to fit in an Int32.
                                    oPrstmsCC.IdPrestamo = Convert.ToInt32(sIdPrestamo);
                                    registrarPrstmsCCTransaccional(oPrstmsCC, oCmdEjecutar, "1");
                                }
                            }
                            //-- Cuota Pendiente
                            if (xAdicionales.SelectSingleNode("/ADICIONALES/ESTRUCTURA/EST03/DATA") != null)
                            {
                                // Pending-installment rows come from EST03 and get Tipo CP and the
                                // product name. A missing or unparsable Fecha_Vencimiento falls
                                // back to the current time instead of failing.
                                foreach (XmlNode xCampoCuota in xAdicionales.SelectNodes("/ADICIONALES/ESTRUCTURA/EST03/DATA"))
                                {
                                    oPrstmsCC = new PrstmsCC();
                                    oPrstmsCC.Tipo = "CP";
                                    if (xCampoCuota.Attributes["Numero_Obligacion"] != null)
                                    {
                                        oPrstmsCC.NoObligacion = xCampoCuota.Attributes["Numero_Obligacion"].Value;
                                    }
                                    oPrstmsCC.Producto = sProducto;
                                    if (xCampoCuota.Attributes["Valor_Cuota"] != null)
                                    {
                                        try
                                        {
                                            oPrstmsCC.ValorCuota = Convert.ToDouble(xCampoCuota.Attributes["Valor_Cuota"].Value);
                                        }
                                        catch (Exception)
                                        {
                                            oPrstmsCC.ValorCuota = 0;
                                        }
                                    }
                                    oPrstmsCC.CuentaPrin = "00001";
                                    if (xCampoCuota.Attributes["Cuentas"] != null)
                                    {
                                        oPrstmsCC.CuentaPrin = xCampoCuota.Attributes["Cuentas"].Value;
                                    }
                                    DateTime dFecha;
                                    if (xCampoCuota.Attributes["Fecha_Vencimiento"] != null && DateTime.TryParse(xCampoCuota.Attributes["Fecha_Vencimiento"].Value, out dFecha))
                                    {
                                        oPrstmsCC.FVencimiento = dFecha;
                                    }
                                    else
                                    {
                                        oPrstmsCC.FVencimiento = DateTime.Now;
                                    }
                                    oPrstmsCC.IdPrestamo = Convert.ToInt32(sIdPrestamo);
                                    if (xCampoCuota.Attributes["Valor_Obligacion"] != null)
                                    {
                                        oPrstmsCC.ValorTotal = Convert.ToDouble(xCampoCuota.Attributes["Valor_Obligacion"].Value);
                                    }
                                    registrarPrstmsCCTransaccional(oPrstmsCC, oCmdEjecutar, "1");
                                }
                            }
                        }
                        catch (Exception) { throw; }
                    }
                }
                catch (Exception e)
                {
                    throw (e);
                }
            }
        }
        /// <summary>
        /// Inserts one PrstmsCC row through APRSMTSCC on the caller's command. A blank CuentaPrin
        /// is replaced by "00001" on the object itself. Returns ERROR 0, or ERROR 10004 with code
        /// and message, and does not throw on a procedure error.
        /// </summary>
        public XmlDocument registrarPrstmsCCTransaccional(PrstmsCC oPrstmsCC,
                                                        SqlCommand oCmdEjecutar,
                                                        String isTipoAdd)
        {
            XmlDocument xResultado = new XmlDocument();
            XmlDocument xRata = new XmlDocument();
            WE8Persistencia.GSQL oSQL = new WE8Persistencia.GSQL(gsConexion);
            long lError = 0;
            string sError = "";
            bool bResultado;
            SqlParameter oParam = new SqlParameter();
            oCmdEjecutar.Parameters.Clear();
            oCmdEjecutar.CommandType = CommandType.StoredProcedure;
            oCmdEjecutar.CommandText = "APRSMTSCC";
            oParam = oCmdEjecutar.Parameters.Add("@IdLorrinix", SqlDbType.VarChar);
            oParam.Value = gsIdLorrinix;
            oParam = oCmdEjecutar.Parameters.Add("@Tipo", SqlDbType.VarChar);
            oParam.Value = oPrstmsCC.Tipo;
            oParam = oCmdEjecutar.Parameters.Add("@TDocEntidad", SqlDbType.VarChar);
            oParam.Value = oPrstmsCC.TDocEntidad;
            oParam = oCmdEjecutar.Parameters.Add("@NDocEntidad", SqlDbType.VarChar);
            oParam.Value = oPrstmsCC.NDocEntidad;
            oParam = oCmdEjecutar.Parameters.Add("@IdPrestamo", SqlDbType.Int);
            oParam.Value = oPrstmsCC.IdPrestamo;
            oParam = oCmdEjecutar.Parameters.Add("@FVencimiento", SqlDbType.Date);
            oParam.Value = oPrstmsCC.FVencimiento;
            oParam = oCmdEjecutar.Parameters.Add("@Producto", SqlDbType.VarChar);
            oParam.Value = oPrstmsCC.Producto;
            oParam = oCmdEjecutar.Parameters.Add("@NoObligacion", SqlDbType.VarChar);
            oParam.Value = oPrstmsCC.NoObligacion;
            oParam = oCmdEjecutar.Parameters.Add("@ValorCuota", SqlDbType.Decimal);
            oParam.Value = oPrstmsCC.ValorCuota;
            oParam = oCmdEjecutar.Parameters.Add("@ValorTotal", SqlDbType.Decimal);
            oParam.Value = oPrstmsCC.ValorTotal;
            oParam = oCmdEjecutar.Parameters.Add("@FDesembolso", SqlDbType.Date);
            oParam.Value = oPrstmsCC.FDesembolso;
            oParam = oCmdEjecutar.Parameters.Add("@VDesembolso", SqlDbType.Decimal);
            oParam.Value = oPrstmsCC.VDesembolso;
            oParam = oCmdEjecutar.Parameters.Add("@CuentaPrin", SqlDbType.VarChar);
            if (oPrstmsCC.CuentaPrin == null || oPrstmsCC.CuentaPrin.Trim().Equals(string.Empty))
            {
                oPrstmsCC.CuentaPrin = "00001";
            }
            oParam.Value = oPrstmsCC.CuentaPrin;
            oParam = oCmdEjecutar.Parameters.Add("@TipoAdd", SqlDbType.VarChar);
            oParam.Value = isTipoAdd;
            bResultado = oSQL.sql_EjecutarProcedimientoXTransaccion(oCmdEjecutar, ref lError, ref sError);
            if (lError == 0)
            {
                xResultado.LoadXml("<RESPUESTA><ERROR>0</ERROR></RESPUESTA>");
            }
            else
            {
                xResultado.LoadXml("<RESPUESTA><ERROR>10004</ERROR><DESCRIPCION>" + lError.ToString() + sError + "</DESCRIPCION></RESPUESTA>");
            }
            return xResultado;
        }


        /// <summary>
        /// Home-page rows from GET_INFOHOMEPRSRTMSP1 for a document and a search text. The
        /// signature takes Ndoc before Tdoc, the reverse of the order in which the parameters are
        /// sent.
        /// </summary>
        public XmlDocument Prestamo_GetHomePrstmsP1(string Ndoc, string Tdoc, string sBusqueda)
        {
            WE8Persistencia.GSQL oSQL = new WE8Persistencia.GSQL(gsConexion);
            long lError = 0;
            string sError = String.Empty;

            SqlCommand oCmdEjecutar = oSQL.crearComando(ref lError, ref sError);
            SqlParameter oParam = new SqlParameter();

            oCmdEjecutar.Parameters.Clear();
            oCmdEjecutar.CommandType = CommandType.StoredProcedure;
            oCmdEjecutar.CommandText = "GET_INFOHOMEPRSRTMSP1";
            oParam = oCmdEjecutar.Parameters.Add("@IDKATIOS", SqlDbType.VarChar);
            oParam.Value = gsIdLorrinix;
            oParam = oCmdEjecutar.Parameters.Add("@TDOC", SqlDbType.VarChar);
            oParam.Value = Tdoc;
            oParam = oCmdEjecutar.Parameters.Add("@NDOC", SqlDbType.VarChar);
            oParam.Value = Ndoc;
            oParam = oCmdEjecutar.Parameters.Add("@BUSQUEDA", SqlDbType.VarChar);
            oParam.Value = sBusqueda;

            XmlDocument xResultado;
            xResultado = oSQL.sql_SeleccionRegistrosXMLExplicit(oCmdEjecutar, ref lError, ref sError, false, false);
            oSQL.closeConnection();

            return xResultado;
        }

        /// <summary>
        /// Same pattern as Prestamo_GetHomePrstmsP1, using GET_SALDOSENCABEZADOSTCI.
        /// </summary>
        public XmlDocument Prestamo_getEncabezadoHomeP1(string Ndoc, string Tdoc, string sBusqueda)
        {
            WE8Persistencia.GSQL oSQL = new WE8Persistencia.GSQL(gsConexion);
            long lError = 0;
            string sError = String.Empty;

            SqlCommand oCmdEjecutar = oSQL.crearComando(ref lError, ref sError);
            SqlParameter oParam = new SqlParameter();

            oCmdEjecutar.Parameters.Clear();
            oCmdEjecutar.CommandType = CommandType.StoredProcedure;
            oCmdEjecutar.CommandText = "GET_SALDOSENCABEZADOSTCI";
            oParam = oCmdEjecutar.Parameters.Add("@IDKATIOS", SqlDbType.VarChar);
            oParam.Value = gsIdLorrinix;
            oParam = oCmdEjecutar.Parameters.Add("@TDOC", SqlDbType.VarChar);
            oParam.Value = Tdoc;
            oParam = oCmdEjecutar.Parameters.Add("@NDOC", SqlDbType.VarChar);
            oParam.Value = Ndoc;
            oParam = oCmdEjecutar.Parameters.Add("@BUSQUEDA", SqlDbType.VarChar);
            oParam.Value = sBusqueda;

            XmlDocument xResultado;
            xResultado = oSQL.sql_SeleccionRegistrosXMLExplicit(oCmdEjecutar, ref lError, ref sError, false, false);
            oSQL.closeConnection();

            return xResultado;
        }

        /// <summary>
        /// Same pattern as Prestamo_GetHomePrstmsP1, using GET_EVENTOSHOMETCI.
        /// </summary>
        public XmlDocument Prestamo_getEventosHomeP1(string Ndoc, string Tdoc, string sBusqueda)
        {
            WE8Persistencia.GSQL oSQL = new WE8Persistencia.GSQL(gsConexion);
            long lError = 0;
            string sError = String.Empty;

            SqlCommand oCmdEjecutar = oSQL.crearComando(ref lError, ref sError);
            SqlParameter oParam = new SqlParameter();

            oCmdEjecutar.Parameters.Clear();
            oCmdEjecutar.CommandType = CommandType.StoredProcedure;
            oCmdEjecutar.CommandText = "GET_EVENTOSHOMETCI";
            oParam = oCmdEjecutar.Parameters.Add("@IDKATIOS", SqlDbType.VarChar);
            oParam.Value = gsIdLorrinix;
            oParam = oCmdEjecutar.Parameters.Add("@TDOC", SqlDbType.VarChar);
            oParam.Value = Tdoc;
            oParam = oCmdEjecutar.Parameters.Add("@NDOC", SqlDbType.VarChar);
            oParam.Value = Ndoc;
            oParam = oCmdEjecutar.Parameters.Add("@BUSQUEDA", SqlDbType.VarChar);
            oParam.Value = sBusqueda;

            XmlDocument xResultado;
            xResultado = oSQL.sql_SeleccionRegistrosXMLExplicit(oCmdEjecutar, ref lError, ref sError, false, false);
            oSQL.closeConnection();

            return xResultado;
        }

        /// <summary>
        /// JSON form of the plan returned by prestamo_simulacionXML.
        /// </summary>
        public string prestamo_simulacion(string sUsuarioActivo,
            PRSTSM oPrestamo)
        {
            ConvertJson cv = new ConvertJson();
            return cv.convertXMLToJson(prestamo_simulacionXML(sUsuarioActivo, oPrestamo));
        }
        // The simulated plan as XML, which CausacionMX builds its promoter credit from.
        public XmlDocument prestamo_simulacionXML(string sUsuarioActivo,
            PRSTSM oPrestamo)
        {
            // Modifies the caller's loan before its plan XML is taken: Adicionales becomes an
            // empty document, the tenant is set, and PrestamosCargosA is emptied. Charges are
            // converted with selectors 1 and 2 into the cuotas XML and the admin XML.
            RNSolicitud oRN = new RNSolicitud(gsIdLorrinix);
            XmlDocument xSol = new XmlDocument();
            XmlDocument xPrestamo = new XmlDocument();
            XmlDocument xCuotas = new XmlDocument();
            XmlDocument xAdmin = new XmlDocument();
            oPrestamo.Adicionales = new XmlDocument();
            oPrestamo.IdLorrinix = gsIdLorrinix;
            oPrestamo.PrestamosCargosA = new List<PrestamosCargos>();
            xPrestamo = oPrestamo.TraerPlanXML(false);
            xCuotas = oRN.convertObject_cargoToXML(1, oPrestamo.PrestamosCargos);
            xAdmin = oRN.convertObject_cargoToXML(2, oPrestamo.PrestamosCargos);
            XmlDocument xRetorno = prestamos_Simulacion(sUsuarioActivo.Split('-')[0], //in:  string sTDocUsuarioActivo
                                sUsuarioActivo.Split('-')[1], //in:  string sNDocUsuarioActivo,
                                "",//string sUrlStorage,
                                xPrestamo.OuterXml, //string xDoc,
                                xCuotas.OuterXml, //in: string sCuotas = "", 
                                // Without the caller's administrative charges, the product's apply (PRSTSM.calcularAdminitrativos).
                                oPrestamo.PrestamosCargos.Exists(c => c.TipoCargo == "ADMIN") ? xAdmin.OuterXml : "");//string sAdministrativos = "");
            return xRetorno;
        }
        /// <summary>
        /// Builds a PRSTSM from the plan XML and returns its plan. When CambiaValorCuota is false,
        /// the loan's normalizacion of the same xDoc is returned instead. loParametros is whatever
        /// this instance holds.
        /// </summary>
        public XmlDocument prestamos_Simulacion(string sTDocUsuarioActivo,
                                        string sNDocUsuarioActivo,
                                        string sUrlStorage,
                                        string xDoc,
                                        string sCuotas = "",
                                        string sAdministrativos = "")
        {
            XmlDocument xAmortizacion = new XmlDocument();
            PRSTSM oPrestamo;
            String sResultado = string.Empty;
            string sValorCuota;

            oPrestamo = new PRSTSM(gsIdLorrinix,
                                                    sTDocUsuarioActivo,
                                                    sNDocUsuarioActivo,
                                                    sUrlStorage,
                                                    xDoc,
                                                    false,
                                                    true,
                                                    sCuotas,
                                                    sAdministrativos,
                                                    "",
                                                     this.loParametros,
                                                     false,
                                                     "");
            xAmortizacion = oPrestamo.TraerPlanXML(false);
            if (!oPrestamo.CambiaValorCuota)
            {
                xAmortizacion = new XmlDocument();
                xAmortizacion = oPrestamo.normalizacion(xDoc);
            }
            
            return xAmortizacion;
        }

        /// <summary>
        /// Sets FechaInicial when Respuesta/FECHAS/FechaInicial exists in the XML form of the JSON,
        /// parsing it under the thread culture. It then recalculates the variable amortization on
        /// the same object, which is both modified through ref and returned.
        /// </summary>
        public PRSTSM calcularAmortizacionVar(ref PRSTSM oPrstms, string sFechas)
        {
            ConvertJson cv = new ConvertJson();
            XmlDocument xFechasPrestamo = cv.convertJsonToXML(sFechas);
            if(xFechasPrestamo.SelectSingleNode("Respuesta/FECHAS/FechaInicial") != null)
            {
                oPrstms.FechaInicial = DateTime.Parse(xFechasPrestamo.SelectSingleNode("Respuesta/FECHAS/FechaInicial").InnerText);
            }
            
            oPrstms.calcularAmortizacionVariable();
            return oPrstms;
        }

        /// <summary>
        /// Changes the conditions of a variable-amortization loan. The stored loan is cloned with
        /// the new Plazo, Fecha and TipoPago, and the stored term becomes the new Plazo plus the
        /// paid installments: Plazo 8 with 4 paid gives 12. A partial-installment row is added when
        /// SCAK is positive, followed by the clone's recalculated installments, and everything is
        /// processed in one transaction. Returns the updated stored loan, or null on any failure,
        /// including an empty diary id.
        /// </summary>
        public PRSTSM cambioCondicionesAmortVarible(string sIdPrestamo, JObject jParams)
        {
            List<DetalleVar> olDetalleVarCC = new List<DetalleVar>();
            PRSTSM oPrstms;
            FRNLorrinix oLorrinix = new FRNLorrinix(gsIdLorrinix);
            PRSTSM oPrstmsOriginal = oLorrinix.get_OPrestamo(sIdPrestamo, "1");
            string sErrorCC = "";
            string sConceptosCXC = "";

            try
            {
                oPrstms = clonarPrstmsCambioCond(oPrstmsOriginal, jParams);
                // Recorded before the assignment, so the detail keeps the old term as its previous
                // value.
                oPrstmsOriginal.oDetalle.addValor("Plazo", "ACTUALIZACION", (oPrstms.Plazo + oPrstmsOriginal.PRSTMSSALDOS.Cpagadas).ToString(), oPrstmsOriginal.Plazo.ToString(), "0", oPrstmsOriginal.IdPrestamo, oPrstmsOriginal.NDoc, oPrstmsOriginal.TDoc, "0", "");
                oPrstmsOriginal.Plazo = oPrstms.Plazo + oPrstmsOriginal.PRSTMSSALDOS.Cpagadas;
                if (oPrstmsOriginal.PRSTMSSALDOS.SCAK > 0)
                {
                    // sConceptosCXC stays "" when no partial capital is pending; it is the
                    // concepts XML that procesar receives.
                    sConceptosCXC = armarDetalleCuotaParcialCC(ref olDetalleVarCC, ref oPrstmsOriginal);
                }
                armarDetalleVarCambioCond(ref olDetalleVarCC, oPrstms);
                oPrstmsOriginal.DetalleVar = olDetalleVarCC;
                // The installment values come from the clone's recalculation.
                oPrstmsOriginal.ValorCuotaTotal = oPrstms.ValorCuotaTotal;
                oPrstmsOriginal.ValorCuotaCorriente = oPrstms.ValorCuotaCorriente;
                // procesarCambioCondiciones returns "" only after it rolls back. An empty answer
                // is therefore turned into an exception, and the method returns null.
                sErrorCC = procesarCambioCondiciones(oPrstmsOriginal, sConceptosCXC);
                if (sErrorCC == "")
                {
                    throw (new Exception("Error procesandop Cambio de Condiciones"));
                }
            }
            catch (Exception)
            {
                oPrstmsOriginal = null;
            }
            return oPrstmsOriginal;
        }
        /// <summary>
        /// Builds the first DetalleVar of the new schedule from installment number Cpagadas. It
        /// keeps the due date and number, adds a FECHA concept of 0, and adds each fund concept's
        /// paid amount: its detail value minus SC, so 300 and 120 give 180. Each of these is
        /// recorded as SCA+SIGLA with type CR, and its SC is reset to "0". SCAK returns to
        /// SaldoCapital (1000 and 200 give 1200), and SCActual, SCAK and SCAI become 0. Returns the
        /// concepts as CONCEPTOS XML.
        /// </summary>
        public string armarDetalleCuotaParcialCC(ref List<DetalleVar> olDetalleVarCC, ref PRSTSM oPrstms)
        {
            List<Prestamos.Models.ConceptoXFondo> olConceptos;
            DetalleVar oDetalleVar;
            DetalleVar oDetalleVarCC = new DetalleVar();
            olConceptos = deserializarConceptosXFondo(oPrstms.IdPrestamo);
            oDetalleVar = getAmortizacionVarByNoCuota(oPrstms.IdPrestamo, oPrstms.PRSTMSSALDOS.Cpagadas);
            oDetalleVarCC.FechaVencimiento = oDetalleVar.FechaVencimiento;
            oDetalleVarCC.NoCuota = oDetalleVar.NoCuota;
            ConceptoDetalle oConcepto = new ConceptoDetalle();
            oConcepto.concepto = "FECHA";
            oConcepto.valor = "0";
            oDetalleVarCC.conceptos.Add(oConcepto);
            foreach (Prestamos.Models.ConceptoXFondo oConceptoXFondo in olConceptos)
            {
                oConcepto = new ConceptoDetalle();
                oConcepto.concepto = oConceptoXFondo.NOMBRE;
                oConcepto.valor = getValorPagadoAmortVariable(oConceptoXFondo, oDetalleVar.conceptos).ToString();
                // -1 marks a concept missing from the installment or not numeric. Such a concept
                // is left out and keeps its SC.
                if (oConcepto.valor != "-1")
                {
                    oDetalleVarCC.conceptos.Add(oConcepto);
                    oPrstms.oDetalle.addValor("SCA"+oConceptoXFondo.SIGLA, "CR", oConceptoXFondo.SC.ToString(), "0", oConceptoXFondo.SC.ToString(), oPrstms.IdPrestamo, oPrstms.NDoc, oPrstms.TDoc, "0", "");
                    oConceptoXFondo.SC = "0";
                }
            }
            olDetalleVarCC.Add(oDetalleVarCC);
            string sRetorno = serializarConceptosXFondo(olConceptos);
            oPrstms.PRSTMSSALDOS.SaldoCapital = oPrstms.PRSTMSSALDOS.SaldoCapital + oPrstms.PRSTMSSALDOS.SCAK;
            oPrstms.oDetalle.addValor("SaldoCapital", "DB", oPrstms.PRSTMSSALDOS.SCAK.ToString(), "0", oPrstms.PRSTMSSALDOS.SCAK.ToString(), oPrstms.IdPrestamo, oPrstms.NDoc, oPrstms.TDoc, "0", "");
            oPrstms.oDetalle.addValor("SCActual", "ACTUALIZACION", "0", oPrstms.PRSTMSSALDOS.SCActual.ToString(), "0", oPrstms.IdPrestamo, oPrstms.NDoc, oPrstms.TDoc, "0", "");
            oPrstms.PRSTMSSALDOS.SCActual = "0";
            oPrstms.PRSTMSSALDOS.SCAK = 0;
            oPrstms.PRSTMSSALDOS.SCAI = 0;
            return sRetorno;
        }
        /// <summary>
        /// Serializes the concept list and renames its elements. ArrayOfConceptoXFondo becomes
        /// CONCEPTOS first, because replacing ConceptoXFondo first would turn it into
        /// ArrayOfCONCEPTO. The utf-16 declaration that a StringWriter produces is then removed.
        /// The xsi and xsd namespace declarations that XmlSerializer adds to the root remain.
        /// </summary>
        private string serializarConceptosXFondo(List<Prestamos.Models.ConceptoXFondo> olConceptos)
        {
            XmlSerializer ser = new
            XmlSerializer(typeof(List<Prestamos.Models.ConceptoXFondo>));
            string utf16;
            using (StringWriter writer = new System.IO.StringWriter())
            {
                using (XmlWriter xwriter = XmlWriter.Create(writer))
                {
                    ser.Serialize(xwriter, olConceptos);
                    utf16 = writer.ToString();
                }
            }
            utf16 = utf16.Replace("ArrayOfConceptoXFondo", "CONCEPTOS").Replace("ConceptoXFondo", "CONCEPTO").Replace("<?xml version=\"1.0\" encoding=\"utf-16\"?>", "");
            return utf16;
        }
        /// <summary>
        /// The clone keeps the stored loan's data, except for these overrides when given: Plazo as
        /// an int, FechaInicial parsed as exact yyyy-MM-dd in the invariant culture, and TipoPago
        /// cast from int to AmortizacionVar. Capital becomes SaldoCapital + SCAK, so 800 and 50
        /// give 850, and CapitalSolicitado equals it. A Fecha in another format throws
        /// FormatException.
        /// </summary>
        public PRSTSM clonarPrstmsCambioCond(PRSTSM oPrstms, JObject jParams)
        {
            PRSTSM oPrstmsRetorno = oPrstms.Clonar();
            if (jParams["Plazo"] != null)
            { oPrstmsRetorno.Plazo = (int)jParams["Plazo"]; }
            if (jParams["Fecha"] != null)
            { oPrstmsRetorno.FechaInicial = DateTime.ParseExact(jParams["Fecha"].ToString(), "yyyy-MM-dd", CultureInfo.InvariantCulture); }
            if (jParams["TipoPago"] != null)
            { oPrstmsRetorno.TipoPago = (AmortizacionVar)((int)jParams["TipoPago"]); }
            oPrstmsRetorno.CapitalInicial = oPrstms.PRSTMSSALDOS.SaldoCapital + oPrstms.PRSTMSSALDOS.SCAK;
            oPrstmsRetorno.CapitalSolicitado = oPrstmsRetorno.CapitalInicial;
            return oPrstmsRetorno;
        }
        /// <summary>
        /// Reads the loan's concepts through get_VConceptosPrestamo and deserializes each
        /// /RESPUESTA/CONCEPTOSXFONDO element. Any failure returns null rather than a partial list.
        /// </summary>
        public List<Prestamos.Models.ConceptoXFondo> deserializarConceptosXFondo(string IdPrestamo)
        {
            List<Prestamos.Models.ConceptoXFondo> olConceptos = new List<Prestamos.Models.ConceptoXFondo>();
            XmlDocument oXmlConceptos;
            FRNLorrinix oLorrinix = new FRNLorrinix(gsIdLorrinix);
            XmlDocument oXmlDocument = new XmlDocument();
            Prestamos.Models.ConceptoXFondo oConcepto = new Prestamos.Models.ConceptoXFondo();

            StringReader stringReader;
            System.Xml.XmlTextReader xmlReader;
            XmlSerializer oXmlSerializer = new XmlSerializer(oConcepto.GetType());
            try
            {
                oXmlConceptos = (XmlDocument)oLorrinix.get_VConceptosPrestamo(IdPrestamo, null);
                foreach (XmlNode xNode in oXmlConceptos.SelectNodes("/RESPUESTA/CONCEPTOSXFONDO"))
                {
                    if (xNode != null)
                    {
                        stringReader = new System.IO.StringReader(xNode.OuterXml);
                        xmlReader = new System.Xml.XmlTextReader(stringReader);
                        oConcepto = (Prestamos.Models.ConceptoXFondo)oXmlSerializer.Deserialize(xmlReader);
                        olConceptos.Add(oConcepto);
                    }
                }
            }
            catch
            {
                olConceptos = null;
            }

            return olConceptos;
        }
        /// <summary>
        /// Reads one installment of the variable schedule through GetAmortizacionVarByNoCuota and
        /// deserializes RESPUESTA/DetalleVar. A missing node, a failed query or a non-matching
        /// element all return null.
        /// </summary>
        public DetalleVar getAmortizacionVarByNoCuota(string sIdPrestamo, int iNoCuota)
        {
            DetalleVar oDetalleVar = new DetalleVar();

            try
            {
                WE8Persistencia.GSQL oSQL = new WE8Persistencia.GSQL(gsConexion);
                long lError = 0;
                string sError = "";
                XmlDocument xResultado = new XmlDocument();
                XmlNode xDetalle;

                System.IO.StringReader stringReader;
                System.Xml.XmlTextReader xmlReader;
                XmlSerializer oXmlSerializer = new XmlSerializer(oDetalleVar.GetType());
                SqlParameter oParam = new SqlParameter();

                SqlCommand oCmdEjecutar = oSQL.crearComando(ref lError, ref sError);
                if (oCmdEjecutar == null)
                {
                    oSQL.closeConnection();
                    return null;
                }
                oCmdEjecutar.CommandType = CommandType.StoredProcedure;
                oCmdEjecutar.CommandText = "GetAmortizacionVarByNoCuota";
                oParam = oCmdEjecutar.Parameters.Add("@IDLorrinix", SqlDbType.VarChar);
                oParam.Value = gsIdLorrinix;
                oParam = oCmdEjecutar.Parameters.Add("@IDPrestamo", SqlDbType.VarChar);
                oParam.Value = sIdPrestamo;
                oParam = oCmdEjecutar.Parameters.Add("@NoCuota", SqlDbType.Int);
                oParam.Value = iNoCuota;

                XmlDocument xRet = new XmlDocument();
                xRet = oSQL.sql_SeleccionRegistrosXMLExplicit(oCmdEjecutar, ref lError, ref sError, false, false);
                oSQL.closeConnection();
                xDetalle = xRet.SelectSingleNode("RESPUESTA/DetalleVar");
                stringReader = new System.IO.StringReader(xDetalle.OuterXml);
                xmlReader = new System.Xml.XmlTextReader(stringReader);
                oDetalleVar = (DetalleVar)oXmlSerializer.Deserialize(xmlReader);
            }
            catch (Exception)
            {
                oDetalleVar = null;
            }

            return oDetalleVar;
        }
        /// <summary>
        /// Paid amount of a concept: the detail value with the same name, compared
        /// case-insensitively, minus the concept's SC, so "300" and "120" give 180. If the concept
        /// is missing from the detail (Find returns null) or either value fails to parse, the
        /// result is -1. Parsing uses the thread culture.
        /// </summary>
        public double getValorPagadoAmortVariable(Prestamos.Models.ConceptoXFondo oConcepto, List<ConceptoDetalle> olConceptoDetalle)
        {
            double dValor = -1;
            double capitalActualOConcepto = 0;
            double sCAOConcepto = 0;
            try
            {
                if (Double.TryParse(olConceptoDetalle.Find(x => x.concepto.ToUpper() == oConcepto.NOMBRE.ToUpper()).valor, out capitalActualOConcepto))
                {
                    if (Double.TryParse(oConcepto.SC, out sCAOConcepto))
                    {
                        dValor = capitalActualOConcepto - sCAOConcepto;
                    }
                }
            }
            catch (Exception)
            {
                dValor = -1;
            }
            return dValor;
        }
        /// <summary>
        /// Recalculates the clone's schedule and renumbers it after the paid installments. With
        /// Cpagadas 4 the rows become 5, 6, 7 and so on, appended after any partial row already in
        /// the list. The DetalleVar objects themselves are added, not copies.
        /// </summary>
        public void armarDetalleVarCambioCond(ref List<DetalleVar> olDetalleVarCC, PRSTSM oPrstms)
        {
            int noCuota = oPrstms.PRSTMSSALDOS.Cpagadas + 1;
            oPrstms.calcularAmortizacionVariable();
            foreach (DetalleVar oDetalleVar in oPrstms.DetalleVar)
            {
                oDetalleVar.NoCuota = noCuota;
                olDetalleVarCC.Add(oDetalleVar);
                noCuota++;
            }
        }
        /// <summary>
        /// Applies a change of conditions in its own transaction. It opens a diary transaction with
        /// the CAMBIODECONDICIONES IDTRX and today's date, adds the code-5008 detail, runs procesar
        /// with the concepts XML, and records the new variable installments. Then it commits and
        /// returns the diary id, or rolls back and returns "".
        /// </summary>
        public string procesarCambioCondiciones(PRSTSM oPrstms, string sConceptos)
        {
            WE8Persistencia.GSQL oSQL = new WE8Persistencia.GSQL(gsConexion);
            string sCtivo;
            string sNoDiario = "";
            string sCodCtivo;
            string sError = "";
            long l_Cf = 0;
            XmlDocument xResultadoContable = new XmlDocument();

            RNDiario oDiario = new RNDiario(gsIdLorrinix);
            RNGeneral oRNGeneral = new RNGeneral(gsIdLorrinix);
            SqlCommand oCmdEjecutar = oSQL.crearTransaccion(ref l_Cf, ref sError);
            try
            {
                string sTrx = getIdTrxFromTrxPPal(oPrstms, "CAMBIODECONDICIONES");

                // The date is written as yyyy-MM-dd with hyphens, and the memo carries the loan's
                // Ctivo.
                xResultadoContable = oDiario.crearTransaccionDiario(sTrx, 0, oPrstms.TDoc + "-" + oPrstms.NDoc, "Cambio de Condiciones al crédito:" + oPrstms.Ctivo, oPrstms.IdPrestamo, "", System.DateTime.Now.ToString("yyyy-MM-dd"), oCmdEjecutar, "P");
                if (xResultadoContable.SelectSingleNode("//ERROR").InnerText != "0")
                    throw (new Exception("Error creando transaccion en el diario"));
                if (xResultadoContable.SelectSingleNode("//TRANSACCION/@IdDiario") == null)
                    throw (new Exception("Error al crear la transaccion"));
                if (xResultadoContable.SelectSingleNode("//TRANSACCION/@CodCtivo") == null)
                    throw (new Exception("Error al crear la transaccion"));
                if (xResultadoContable.SelectSingleNode("//TRANSACCION/@Ctivo") == null)
                    throw (new Exception("Error al crear la transaccion"));
                sNoDiario = xResultadoContable.SelectSingleNode("//TRANSACCION/@IdDiario").InnerText;
                string sParam;
                sParam = oRNGeneral.get_CtivoFondo("5008", oCmdEjecutar, ref l_Cf);

                // The first hyphen-separated part of the code-5008 answer is passed here before
                // the second.
                oPrstms.oDetalle.addEValor("1", "5008", "0", 0, oPrstms.PRSTMSSALDOS.Cpagadas, "CAMBIOCONDICIONES", sNoDiario, oPrstms.IdPrestamo, sParam.Split('-')[0], sParam.Split('-')[1]);
                oPrstms.procesar("5008", sNoDiario, oCmdEjecutar, ref l_Cf, true, true, sConceptos, "", null, false);
                // The new variable installments (DetalleVar) are recorded with the change.
                oPrstms.addAmortizacionVarFromDetalleVar(ref l_Cf, oCmdEjecutar, new FRNLorrinix(gsIdLorrinix));

                oCmdEjecutar.Transaction.Commit();
                oCmdEjecutar.Connection.Close();
            }
            catch (Exception)
            {
                oCmdEjecutar.Transaction.Rollback();
                oCmdEjecutar.Connection.Close();
                sNoDiario = "";
            }
            oSQL.closeConnection();
            return sNoDiario;
        }
        /// <summary>
        /// Returns the trimmed IDTRX of the TrxsPPal entry whose TRX matches sOperacion after Trim
        /// and ToUpper, so "cambiodecondiciones" matches. It loads the product XML and caches it on
        /// the loan when absent. It throws a specific message when the entry, its IDTRX, or a
        /// non-blank IDTRX value is missing.
        /// </summary>
        public string getIdTrxFromTrxPPal(PRSTSM oPrstms, string sOperacion)
        {
            string sTrxFactoringTmp;
            XmlNode xNodetrxs;
            XmlDocument xTTrx = new XmlDocument();
            XmlDocument xTTrxDB = new XmlDocument();
            if (oPrstms.XProductoO == null)
            {
                oPrstms.XProductoO = empresa_DProductosxFondo(oPrstms.Producto);
            }
            xNodetrxs = oPrstms.XProductoO.SelectSingleNode("/RESPUESTA/row");
            xTTrx.LoadXml(xNodetrxs.SelectSingleNode("//TrxsPPal").InnerXml);
            if (xTTrx.SelectSingleNode("//TRX[@TRX='" + sOperacion.Trim().ToUpper() + "']") == null)
                throw (new Exception("Error: No existe transaccion principal configurada en TrxsPPal"));
            if (xTTrx.SelectSingleNode("//TRX[@TRX='" + sOperacion.Trim().ToUpper() + "' and @IDTRX]") == null)
                throw (new Exception("Error: No existe IDTRX configurado en TrxsPPal"));
            sTrxFactoringTmp = xTTrx.SelectSingleNode("//TRX[@TRX='" + sOperacion.Trim().ToUpper() + "']").Attributes.GetNamedItem("IDTRX").Value.Trim();
            if (sTrxFactoringTmp.Trim().Equals(string.Empty))
                throw (new Exception("Error: IDTRX  es vacio en la configuracion de TrxsPPal"));
            return sTrxFactoringTmp;
        }

        /* Capturas Dinamicas */
        public List<ServGenerales.Models.CapturaDinamica> get_list_capturasSinEstructura_from_json(
                                            List<ServGenerales.Models.CapturaDinamica> list_capturas,
                                            JArray json_list_estructuras, // capturas de las estructuras dinamicas
                                            string no_producto)
        {
            // Adds to the list passed in and returns that same list. Each row must have codigo,
            // TIPO, descripcion and Valor, and its capture id is TIPO_codigo, the same form
            // registrarAdicionales uses for group fields.
            foreach (JToken row in json_list_estructuras.Children())
            {
                string id = row["codigo"].ToString();
                string tipo = row["TIPO"].ToString();
                list_capturas.Add(new ServGenerales.Models.CapturaDinamica(tipo + "_" + id, no_producto, row["descripcion"].ToString(), row["Valor"].ToString()));
            }
            return list_capturas;
        }
        /// <summary>
        /// Flattens structure captures from JSON. For a row with ID "02", the object under EST02
        /// holds DATA, which is either an array or a single object; a failed cast wraps the object
        /// into a one-element array. Each property except Item becomes a capture EST_02_{Item},
        /// matching registrarAdicionales. A missing EST key makes HasValues throw, and a missing
        /// DATA leaves a null array that throws on Children.
        /// </summary>
        public List<ServGenerales.Models.CapturaDinamica> get_list_capturas_from_json(
                                            JArray json_list_estructuras, // capturas de las estructuras dinamicas
                                            string no_producto)
        {
            List<ServGenerales.Models.CapturaDinamica> list_capturas = new List<ServGenerales.Models.CapturaDinamica>();

            JArray jList_EvasDin;
            foreach (JToken row in json_list_estructuras.Children())
            {
                string sNoEstructura = row["ID"].ToString();
                JToken jListaDinamica;
                jListaDinamica = row["EST" + sNoEstructura];
                if (jListaDinamica.HasValues)
                {
                    try
                    {
                        jList_EvasDin = (JArray)jListaDinamica["DATA"];
                    }
                    catch
                    {
                        jList_EvasDin = new JArray();
                        jList_EvasDin.Add(jListaDinamica["DATA"]);
                    }

                    foreach (JToken row2 in jList_EvasDin.Children())
                    {
                        JObject jDetalleDinamico = row2.Value<JObject>();
                        foreach (var campos in jDetalleDinamico.Properties())
                        {
                            if (campos.Name != "Item")
                            {
                                list_capturas.Add(new ServGenerales.Models.CapturaDinamica("EST_" + sNoEstructura + "_" + jDetalleDinamico["Item"], no_producto, campos.Name, campos.Value.ToString()));
                            }
                        }
                    }
                }

            }
            return list_capturas;
        }

        /// <summary>
        /// Replaces the solidarios and captures of ctivo in one transaction: upd_solidarios, then
        /// del_cap_garrirex, then au_captura_dinamica for each capture, stopping at the first
        /// non-zero lError. A non-zero code rolls back and is returned with sError; otherwise the
        /// transaction commits and the answer is ERROR 0. Unexpected exceptions give ERROR 9999.
        /// </summary>
        public XmlDocument au_cap_garrirex(List<ServGenerales.Models.CapturaDinamica> list_capturas, string ctivo, JToken j_solidarios)
        {
            XmlDocument xmlProceso;
            WE8Persistencia.GSQL oSQL = new WE8Persistencia.GSQL(gsConexion);
            try
            {
                long lError = 0;
                string sError = "";
                // The JSON is converted before the transaction opens, so bad JSON goes straight to
                // the 9999 answer.
                XmlDocument solidarios = solidarios_json_to_xml(j_solidarios);
                SqlCommand oCmdEjecutar = oSQL.crearTransaccion(ref lError, ref sError);

                upd_solidarios(ctivo, solidarios, oCmdEjecutar, oSQL, ref lError, ref sError);
                if (lError == 0)
                    del_cap_garrirex(ctivo, oCmdEjecutar, oSQL, ref lError, ref sError);

                if (lError == 0)
                    foreach (ServGenerales.Models.CapturaDinamica cap_dinamica in list_capturas)
                    {
                        au_captura_dinamica(cap_dinamica, oCmdEjecutar, oSQL, ref lError, ref sError);
                        if (lError != 0)
                            break;
                    }

                if (lError != 0)
                {
                    oCmdEjecutar.Transaction.Rollback();
                    xmlProceso = new XmlDocument();
                    xmlProceso.LoadXml("<RESPUESTA><ERROR>" + lError + "</ERROR><DESCRIPCION>" + sError + "</DESCRIPCION></RESPUESTA>");
                }
                else
                {
                    oCmdEjecutar.Transaction.Commit();
                    xmlProceso = new XmlDocument();
                    xmlProceso.LoadXml("<RESPUESTA><ERROR>0</ERROR><DESCRIPCION>Operacion realizada exitosamente</DESCRIPCION></RESPUESTA>");
                }
            }
            catch
            {
                xmlProceso = new XmlDocument();
                xmlProceso.LoadXml("<RESPUESTA><ERROR>9999</ERROR><DESCRIPCION>ERROR NO CONTROLADO M3_AUM3PRDADICIONALES</DESCRIPCION></RESPUESTA>");
            }
            oSQL.closeConnection();
            return xmlProceso;
        }

        /// <summary>
        /// Row may be an array or a single object, and each row needs TDoc, NDoc, Tipo and Nombre.
        /// NDoc fills both Documento and IdUsuario, while CiuDocumento and Edad are fixed.
        /// SecurityElement.Escape keeps characters such as &amp; and &lt; from breaking the XML:
        /// "A&amp;B" becomes "A&amp;amp;B".
        /// </summary>
        public XmlDocument solidarios_json_to_xml(JToken json)
        {
            XmlDocument xmlProceso = new XmlDocument();
            JArray jArrayRow;
            string sXMLSolidarios = "<SOLIDARIOS>";
            try
            {
                jArrayRow = (JArray)json["Row"];
            }
            catch
            {
                jArrayRow = new JArray();
                jArrayRow.Add(json["Row"]);
            }

            foreach (JToken jRow in jArrayRow.Children())
            {
                sXMLSolidarios = sXMLSolidarios +
                    "<Row>" +
                        "<TipoDoc>" + System.Security.SecurityElement.Escape(jRow["TDoc"].ToString()) + "</TipoDoc>" +
                        "<Documento>" + System.Security.SecurityElement.Escape(jRow["NDoc"].ToString()) + "</Documento>" +
                        "<IdUsuario>" + System.Security.SecurityElement.Escape(jRow["NDoc"].ToString()) + "</IdUsuario>" +
                        "<Tipo>" + System.Security.SecurityElement.Escape(jRow["Tipo"].ToString()) + "</Tipo>" +
                        "<Nombre>" + System.Security.SecurityElement.Escape(jRow["Nombre"].ToString()) + "</Nombre>" +
                        "<CiuDocumento />" +
                        "<Edad>0</Edad>" +
                    "</Row>";
            }
            sXMLSolidarios = sXMLSolidarios + "</SOLIDARIOS>";
            xmlProceso.LoadXml(sXMLSolidarios);
            return xmlProceso;
        }

        public XmlDocument upd_solidarios(string ctivo, XmlDocument solidarios, SqlCommand oCmdEjecutar, WE8Persistencia.GSQL loSQL, ref long lError, ref string sError)
        {
            XmlDocument xmlProceso;
            string tDocProp = "";
            string nDocProp = "";
            try
            {
                foreach (XmlNode xDet in solidarios.SelectNodes("SOLIDARIOS/Row"))
                {
                    if (xDet.SelectSingleNode("Tipo").InnerText.ToUpper() == "PROPIETARIO")
                    {
                        tDocProp = xDet.SelectSingleNode("TipoDoc").InnerText;
                        nDocProp = xDet.SelectSingleNode("Documento").InnerText;
                        break;
                    }
                }
                SqlParameter oParam = new SqlParameter();
                oCmdEjecutar.Parameters.Clear();
                oCmdEjecutar.CommandType = CommandType.StoredProcedure;
                oCmdEjecutar.CommandText = "upd_solidarios";
                oParam = oCmdEjecutar.Parameters.Add("@IDKATIOS", SqlDbType.VarChar);
                oParam.Value = gsIdLorrinix;
                oParam = oCmdEjecutar.Parameters.Add("@CTIVO", SqlDbType.VarChar);
                oParam.Value = ctivo;
                oParam = oCmdEjecutar.Parameters.Add("@SOLIDARIOS", SqlDbType.Text);
                oParam.Value = solidarios.OuterXml;
                oParam = oCmdEjecutar.Parameters.Add("@TDOC", SqlDbType.VarChar);
                oParam.Value = tDocProp;
                oParam = oCmdEjecutar.Parameters.Add("@NDOC", SqlDbType.VarChar);
                oParam.Value = nDocProp;
                loSQL.sql_EjecutarProcedimientoXTransaccion(oCmdEjecutar, ref lError, ref sError);
                if (lError != 0)
                {
                    xmlProceso = new XmlDocument();
                    xmlProceso.LoadXml("<RESPUESTA><ERROR>1000</ERROR><DESCRIPCION>Error del_cap_garrirex - sError:" + sError + "</DESCRIPCION></RESPUESTA>");
                }
                else
                {
                    xmlProceso = new XmlDocument();
                    xmlProceso.LoadXml("<RESPUESTA><ERROR>0</ERROR><DESCRIPCION>OK</DESCRIPCION></RESPUESTA>");
                }
            }
            catch
            {
                lError = 9999;
                sError = "ERROR NO CONTROLADO del_cap_garrirex";
                xmlProceso = new XmlDocument();
                xmlProceso.LoadXml("<RESPUESTA><ERROR>9999</ERROR><DESCRIPCION>" + sError + "</DESCRIPCION></RESPUESTA>");
            }
            return xmlProceso;
        }

        /// <summary>
        /// Deletes the captures whose NOPRODUCTO is ctivo, on the caller's transaction; lError is
        /// passed back for the caller to act on.
        /// </summary>
        public XmlDocument del_cap_garrirex(string ctivo, SqlCommand oCmdEjecutar, WE8Persistencia.GSQL loSQL, ref long lError, ref string sError)
        {
            XmlDocument xmlProceso;
            try
            {
                SqlParameter oParam = new SqlParameter();
                oCmdEjecutar.Parameters.Clear();
                oCmdEjecutar.CommandType = CommandType.StoredProcedure;
                oCmdEjecutar.CommandText = "del_cap_garrirex";
                oParam = oCmdEjecutar.Parameters.Add("@IDKATIOS", SqlDbType.VarChar);
                oParam.Value = gsIdLorrinix;
                oParam = oCmdEjecutar.Parameters.Add("@NOPRODUCTO", SqlDbType.VarChar);
                oParam.Value = ctivo;
                loSQL.sql_EjecutarProcedimientoXTransaccion(oCmdEjecutar, ref lError, ref sError);
                if (lError != 0)
                {
                    xmlProceso = new XmlDocument();
                    xmlProceso.LoadXml("<RESPUESTA><ERROR>1000</ERROR><DESCRIPCION>Error del_cap_garrirex - sError:" + sError + "</DESCRIPCION></RESPUESTA>");
                }
                else
                {
                    xmlProceso = new XmlDocument();
                    xmlProceso.LoadXml("<RESPUESTA><ERROR>0</ERROR><DESCRIPCION>OK</DESCRIPCION></RESPUESTA>");
                }
            }
            catch
            {
                lError = 9999;
                sError = "ERROR NO CONTROLADO del_cap_garrirex";
                xmlProceso = new XmlDocument();
                xmlProceso.LoadXml("<RESPUESTA><ERROR>9999</ERROR><DESCRIPCION>" + sError + "</DESCRIPCION></RESPUESTA>");
            }
            return xmlProceso;
        }

        /// <summary>
        /// Sends one capture to au_captura_dinamica on the caller's transaction. The rows the
        /// procedure returns are replaced by a status document, and lError carries the outcome.
        /// </summary>
        public XmlDocument au_captura_dinamica(ServGenerales.Models.CapturaDinamica cap_dinamica, SqlCommand oCmdEjecutar, WE8Persistencia.GSQL loSQL, ref long lError, ref string sError)
        {
            XmlDocument xmlProceso;
            try
            {
                SqlParameter oParam = new SqlParameter();
                oCmdEjecutar.Parameters.Clear();
                oCmdEjecutar.CommandType = CommandType.StoredProcedure;
                oCmdEjecutar.CommandText = "au_captura_dinamica";
                oParam = oCmdEjecutar.Parameters.Add("@IDKATIOS", SqlDbType.VarChar);
                oParam.Value = gsIdLorrinix;
                oParam = oCmdEjecutar.Parameters.Add("@IDCAPTURA", SqlDbType.VarChar);
                oParam.Value = cap_dinamica.IdCaptura;
                oParam = oCmdEjecutar.Parameters.Add("@NOPRODUCTO", SqlDbType.VarChar);
                oParam.Value = cap_dinamica.NoProducto;
                oParam = oCmdEjecutar.Parameters.Add("@DESCRIPCION", SqlDbType.VarChar);
                oParam.Value = cap_dinamica.Descripcion;
                oParam = oCmdEjecutar.Parameters.Add("@VALOR", SqlDbType.VarChar);
                oParam.Value = cap_dinamica.Valor;
                xmlProceso = loSQL.sql_SeleccionRegistrosXMLExplicit(oCmdEjecutar, ref lError, ref sError, false, false);
                if (lError != 0)
                {
                    xmlProceso = new XmlDocument();
                    xmlProceso.LoadXml("<RESPUESTA><ERROR>1000</ERROR><DESCRIPCION>Error au_captura_dinamica - sError:" + sError + "</DESCRIPCION></RESPUESTA>");
                }
                else
                {
                    xmlProceso = new XmlDocument();
                    xmlProceso.LoadXml("<RESPUESTA><ERROR>0</ERROR><DESCRIPCION>OK</DESCRIPCION></RESPUESTA>");
                }
            }
            catch
            {
                lError = 9999;
                sError = "ERROR NO CONTROLADO au_captura_dinamica";
                xmlProceso = new XmlDocument();
                xmlProceso.LoadXml("<RESPUESTA><ERROR>9999</ERROR><DESCRIPCION>" + sError + "</DESCRIPCION></RESPUESTA>");
            }
            return xmlProceso;
        }

        /// <summary>
        /// Doubles single quotes for values placed inside quoted SQL literals, so "a'b" becomes
        /// "a''b". Null stays null, and concatenating null into a string adds nothing, so the
        /// literal becomes ''.
        /// </summary>
        private static string escaparSQL(string sValor)
        {
            return sValor == null ? null : sValor.Replace("'", "''");
        }
    }
}
