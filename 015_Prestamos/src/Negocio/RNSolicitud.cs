/*
 * Handles the loan requests ("solicitudes") of the one tenant id given to the constructor: text
 * search, creation and modification inside a database transaction, saving each request's
 * disbursement instruction ("instrucción de giro"), building a full XML view of a request, and
 * queuing the mail and SMS notifications for a credit application. Most methods report through an
 * XmlDocument shaped as RESPUESTA/ERROR, where ERROR "0" means success. Creation runs
 * completarInfoSolicitud, caja_AdministrativoTrx, a process state change and
 * CRUDInstruccionGiroSolicitud on one SqlCommand, and commits only when all of them report no
 * error. The full view comes from getXmlSolicitudCompleta, which builds on empresa_SolicitudID;
 * that method uses armarXMLAdicionales, which in turn uses getAdicionalesxFondo to fill in the
 * dynamic capture fields. The tenant id and the connection string set in the constructor are the
 * state that the methods share.
 */
using System;
using System.Collections.Generic;
using System.Configuration;
using System.Data;
using System.Data.SqlClient;
using System.Linq;
using System.Runtime.CompilerServices;
using System.Runtime.InteropServices;
using System.Security.Cryptography;
using System.Security.Cryptography.X509Certificates;
using System.Text;
using System.Web;
using System.Web.Http;
using System.Web.Http.Description;
using System.Xml;
using PrisaDex;
using RenveRex;
using Microsoft.VisualBasic;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using Newtonsoft.Json.Serialization;
using Personas.Models;
using Personas.Negocio;
using PJuridica = Personas.Models.PJuridica;
using PNatural = Personas.Models.PNatural;
using Trace;
using WE8Generales;
using WE8Persistencia;
using GSQL = WE8Persistencia.GSQL;

namespace Prestamos.Negocio
{
    /// <summary>
    /// Business rules for requests of one tenant; each instance is tied to the tenant id passed to
    /// its constructor.
    /// </summary>
    public class RNSolicitud
    {
        /// <summary>
        /// Tenant id. It filters the SQL in this class and is handed to RNDiario, RNGeneral,
        /// RNProceso, Caja and the stored procedures.
        /// </summary>
        private string gsIdKatios;
        /// <summary>
        /// Source of the company database connection string, read in the constructor and again in
        /// getAdicionalesxFondo.
        /// </summary>
        private conectBD goConectBD;
        /// <summary>
        /// Company database connection string. Most GSQL and RNPersona instances in this class are
        /// built from it.
        /// </summary>
        private string gsConexion;
        /// <summary>
        /// Passed to the Caja constructor in caja_AdministrativoTrx.
        /// </summary>
        private string gsIPOrigen;
        private string gsUsuarioActual;
        private string TDocUsuarioActual;

        /// <summary>
        /// Fixes the tenant and resolves the company connection string once, so later calls do not
        /// look it up again (getAdicionalesxFondo is the exception).
        /// </summary>
        public RNSolicitud(string sIdKatios)
        {
            this.gsIdKatios = sIdKatios;
            this.goConectBD = new conectBD(sIdKatios);
            gsConexion = goConectBD.getEmpresaBDat();
        }

        /// <summary>
        /// Doubles every single quote so the value can sit inside a quoted SQL literal, for example
        /// d'x becomes d''x. A null input returns null, which concatenates as an empty string in
        /// the callers.
        /// </summary>
        private static string escaparTextoSQL(string sValor)
        {
            return sValor == null ? null : sValor.Replace("'", "''");
        }

        /// <summary>
        /// Returns the tenant's requests whose IdSolicitud or Descripcion contains the word. Each
        /// row is joined to PERSONAS on tenant, TDoc and NDoc, so a request with no matching person
        /// is left out, and the person's nombres column is added.
        /// </summary>
        public XmlDocument findSolicitud(string palabra)
        {
            /**Encontrar solicitud de acuerdo a la palabra que es tanto descripcion 
             * o nombre de persona*/
            XmlDocument xRpta = new XmlDocument();
            GSQL oGSQL = new GSQL(gsConexion);
            long lError = 0;
            string sMsg = string.Empty;
            // The word is escaped for quotes only. Any % or _ it contains keeps its LIKE wildcard
            // meaning.
            string sPalabra = escaparTextoSQL(palabra);
            // The join sits inside a derived table aliased SOLICITUD so that FOR XML AUTO emits
            // one SOLICITUD element per row, with the columns as attributes.
            string sqlText = " SELECT* FROM(select sol.*, per.nombres from SolicitudesxFondo SOL WITH(NOLOCK) ";
            sqlText = sqlText + " INNER JOIN PERSONAS PER WITH(NOLOCK) ON PER.IDKATIOS=SOL.IDKATIOS " +
                " AND SOL.TDOC=PER.TDOC AND SOL.NDOC=PER.NDOC";
            // Both LIKE patterns are wrapped in % on each side, so an empty word matches every
            // request of the tenant.
            sqlText = sqlText + " WHERE SOL.IdKatios= '" + this.gsIdKatios + "' " +
                "AND (SOL.IdSolicitud LIKE '%" + sPalabra + "%' OR SOL.Descripcion LIKE '%" + sPalabra + "%')) SOLICITUD";
            sqlText = sqlText + " FOR XML AUTO, TYPE";
            // lError and sMsg are filled by GSQL but are not checked here, so the caller gets
            // whatever document GSQL returns, error or not.
            xRpta = oGSQL.sql_SeleccionRegistrosXML(sqlText, ref lError, ref sMsg);
            return xRpta;
        }

        /// <summary>
        /// Builds &lt;RESPUESTA&gt;&lt;ROW CARGO="CUOTA"&gt;…&lt;/ROW&gt;&lt;ROW
        /// CARGO="ADMIN"&gt;…&lt;/ROW&gt;&lt;/RESPUESTA&gt;. xCuota and xAdmin are expected in the
        /// shape convertObject_cargoToXML produces, where the charge list is stored as escaped XML
        /// text inside an attribute of /RESPUESTA/row.
        /// </summary>
        public XmlDocument convertCargoToXMLSolicitud(List<PrestamosCargos> olCargos, XmlDocument xCuota, XmlDocument xAdmin)
        {
            XmlDocument xRpta = new XmlDocument();
            xRpta.LoadXml("<RESPUESTA/>");

            // A missing document is rebuilt from olCargos, mode 1 for installment charges and mode
            // 2 for administrative ones. olCargos must then be non-null.
            if (xCuota == null) { xCuota = convertObject_cargoToXML(1, olCargos); }
            if (xAdmin == null) { xAdmin = convertObject_cargoToXML(2, olCargos); }

            XmlNode nodeRow = xRpta.CreateElement("ROW");
            XmlAttribute attRow = xRpta.CreateAttribute("CARGO");
            XmlDocument xCargo;
            attRow.Value = "CUOTA";
            nodeRow.Attributes.Append(attRow);
            // The Cuota attribute holds serialized XML. It is parsed into its own document so that
            // its root (for example <Cuotas>) can be imported as a real child element.
            if (xCuota.SelectSingleNode("/RESPUESTA/row/@Cuota") != null)
            {
                xCargo = new XmlDocument();
                xCargo.LoadXml(xCuota.SelectSingleNode("/RESPUESTA/row/@Cuota").Value);
                // The CUOTA row is appended first, so SelectSingleNode("ROW") on the next line
                // finds that same row.
                xRpta.DocumentElement.AppendChild(xRpta.ImportNode(nodeRow, true));
                xRpta.DocumentElement.SelectSingleNode("ROW").AppendChild(xRpta.ImportNode(xCargo.DocumentElement, true));
            }
            else
            {
                // The row is added even with no data, so both ROW elements are in the output in
                // every case.
                xRpta.DocumentElement.AppendChild(xRpta.ImportNode(nodeRow, true));
            }

            XmlNode nodeRowAdmin = xRpta.CreateElement("ROW");
            attRow = xRpta.CreateAttribute("CARGO");
            attRow.Value = "ADMIN";
            nodeRowAdmin.Attributes.Append(attRow);

            if (xAdmin.SelectSingleNode("/RESPUESTA/row/@Administrativos") != null)
            {
                xCargo = new XmlDocument();
                xCargo.LoadXml(xAdmin.SelectSingleNode("/RESPUESTA/row/@Administrativos").Value);
                xRpta.DocumentElement.AppendChild(xRpta.ImportNode(nodeRowAdmin, true));
                // A predicate on CARGO is needed here because a plain "ROW" would return the CUOTA
                // row added earlier.
                xRpta.DocumentElement.SelectSingleNode("ROW[@CARGO='ADMIN']").AppendChild(xRpta.ImportNode(xCargo.DocumentElement, true));
            }
            else
            {
                xRpta.DocumentElement.AppendChild(xRpta.ImportNode(nodeRowAdmin, true));
            }
            return xRpta;
        }

        /// <summary>
        /// Turns the charges of one kind into &lt;RESPUESTA&gt;&lt;row
        /// Cuota="…"/&gt;&lt;/RESPUESTA&gt; or &lt;row Administrativos="…"/&gt;, with the attribute
        /// value being the OuterXml of &lt;Cuotas&gt; or &lt;Adms&gt;. For example, mode 1 with one
        /// CUOTA charge named "seguro" gives a Cuota attribute holding &lt;Cuotas&gt;&lt;Cuota
        /// Nombre="SEGURO" …/&gt;&lt;/Cuotas&gt;.
        /// </summary>
        public XmlDocument convertObject_cargoToXML(int tipoCargo, List<PrestamosCargos> olCargos)
        {
            XmlDocument xRpta = new XmlDocument();
            XmlDocument xRptaCargos = new XmlDocument();

            XmlNode nodeRoot, nodeRow;
            XmlAttribute attRow;
            string nodeRowName, attName;
            // Mode 1 selects the Cuotas/Cuota names and the Cuota attribute. Every other mode gets
            // the Adms/Adm names and the Administrativos attribute.
            if (tipoCargo == 1) // modo 1 cuotas
            {
                xRpta.LoadXml("<Cuotas/>");
                nodeRowName = "Cuota";
                attName = "Cuota";
            }
            else
            {
                xRpta.LoadXml("<Adms/>");
                nodeRowName = "Adm";
                attName = "Administrativos";
            }

            xRptaCargos.LoadXml("<RESPUESTA/>");
            foreach (PrestamosCargos cargoPresta in olCargos)
            {
                // Only TipoCargo "CUOTA" in mode 1 and "ADMIN" in mode 2 are kept. A mode such as
                // 3 gets the Adms root with no rows in it.
                if ((tipoCargo == 1 && cargoPresta.TipoCargo == "CUOTA") || (tipoCargo == 2 && cargoPresta.TipoCargo == "ADMIN")) //cuotas
                {
                    nodeRow = xRpta.CreateElement(nodeRowName);

                    attRow = xRpta.CreateAttribute("Nombre");
                    // The name is stored in upper case. A null Nombre throws here.
                    attRow.Value = cargoPresta.Nombre.ToUpper();
                    nodeRow.Attributes.Append(attRow);

                    attRow = xRpta.CreateAttribute("IncluidoC");
                    // The amounts and flags are written with ToString, so their text form depends
                    // on each property's type.
                    attRow.Value = cargoPresta.FinIncluido.ToString();
                    nodeRow.Attributes.Append(attRow);

                    attRow = xRpta.CreateAttribute("Metodo");
                    attRow.Value = cargoPresta.Metodo;
                    nodeRow.Attributes.Append(attRow);

                    attRow = xRpta.CreateAttribute("ValorCalculado");
                    attRow.Value = cargoPresta.ValorCargo.ToString();
                    nodeRow.Attributes.Append(attRow);

                    attRow = xRpta.CreateAttribute("Valor");
                    attRow.Value = cargoPresta.Valor.ToString();
                    nodeRow.Attributes.Append(attRow);

                    xRpta.DocumentElement.AppendChild(xRpta.ImportNode(nodeRow, true));
                }
            }

            // The list is kept as attribute text rather than as child nodes. Consumers such as
            // convertCargoToXMLSolicitud must parse the attribute value again.
            nodeRoot = xRptaCargos.CreateElement("row");
            attRow = xRptaCargos.CreateAttribute(attName);
            attRow.Value = xRpta.OuterXml;
            nodeRoot.Attributes.Append(attRow);

            xRptaCargos.DocumentElement.AppendChild(xRptaCargos.ImportNode(nodeRoot, true));

            return xRptaCargos;
        }

        /// <summary>
        /// Queues three notifications in a fixed order: a mail rendered with SolicitudCredito.xsl
        /// to the configured address, a mail rendered with SolicitudCredito_Solicitante.xsl to the
        /// applicant, and an SMS carrying the verification code. Each step runs only if the
        /// previous one returned ERROR 0. Any failure or exception is returned as ERROR 1 with the
        /// message, and on success the result of the SMS step is returned.
        /// </summary>
        public XmlDocument enviar_correos_solicitud_credito(JObject persona, JObject solicitud_credito)
        {
            RNDiario oRNDiario = new RNDiario(gsIdKatios);
            RNGeneral oRNGeneral = new RNGeneral(gsIdKatios);
            // The code comes from a cryptographic random generator. Four bytes give an unsigned
            // 32-bit value to reduce.
            byte[] bytesAleatorios = new byte[4];
            using (RNGCryptoServiceProvider oGenerador = new RNGCryptoServiceProvider())
            {
                oGenerador.GetBytes(bytesAleatorios);
            }
            // value % 999998 + 1 gives 1 to 999998, padded to six digits. For example, 1000000
            // gives 2 + 1 = 3, that is "000003", and 999997 gives 999998. "000000" and "999999"
            // are never produced.
            String codigo_verificacion = (BitConverter.ToUInt32(bytesAleatorios, 0) % 999998 + 1).ToString("000000");
            XmlDocument xResultado;

            String htlmMail = "";
            String htlmMailSolicitante = "";
            string rutaDocs, sCorreoSolCred;
            XmlDocument xSolicitudCredito;

            try { // Generar documento
                // Templates are read from the tenant's folder, pathBase/Docs/<tenant>. A missing
                // pathBase setting throws on ToString and ends as an ERROR 1 response.
                rutaDocs = ConfigurationManager.AppSettings["pathBase"].ToString() + "/Docs" + "/" + gsIdKatios;
                // The recipient of the internal mail is required configuration. Without it the
                // method stops before anything is sent.
                if (ConfigurationManager.AppSettings["correoSolicitudCredito"] != null)
                {
                    sCorreoSolCred = ConfigurationManager.AppSettings["correoSolicitudCredito"].ToString();
                }
                else
                {
                    throw new Exception("Falta configurar correoSolicitudCredito");
                }
                // One XML document feeds both templates. It holds the request, the person and the
                // CODIGO element with the verification code.
                xSolicitudCredito = armar_xml_solicitud_credito(persona, solicitud_credito, codigo_verificacion);

                htlmMail = oRNGeneral.transformXMLToHtml(xSolicitudCredito, rutaDocs + "/" + "SolicitudCredito.xsl");
                // persona must contain TipoDoc, NoDoc, Email and Celular. A missing key makes
                // ToString throw, and the catch below turns that into ERROR 1.
                xResultado = oRNDiario.AddDiarioNotificacion(persona["TipoDoc"].ToString(), persona["NoDoc"].ToString(), "6901",
                        sCorreoSolCred,
                        false, "Solicitud crédito", "", "MAILSOLICITUD", htlmMail);
                // The response must have a RESPUESTA/ERROR node. If it does not, the null
                // dereference is caught as a generic error.
                if (xResultado.SelectSingleNode("RESPUESTA/ERROR").InnerText == "0")
                {
                    // Enviar correo al solicitante
                    htlmMailSolicitante = oRNGeneral.transformXMLToHtml(xSolicitudCredito, rutaDocs + "/" + "SolicitudCredito_Solicitante.xsl");
                    xResultado = oRNDiario.AddDiarioNotificacion(persona["TipoDoc"].ToString(), persona["NoDoc"].ToString(), "6901",
                        persona["Email"].ToString(),
                        false, "Solicitud crédito", "", "MAILVERIFICACION", htlmMailSolicitante);
                    if (xResultado.SelectSingleNode("RESPUESTA/ERROR").InnerText == "0")
                    {
                        // Enviar SMS que contiene el codigo de verificacion
                        xResultado = oRNDiario.AddDiarioNotificacion(persona["TipoDoc"].ToString(), persona["NoDoc"].ToString(), "6901",
                            persona["Celular"].ToString(),
                            "Codigo de verificacion de solicitud de credito: " + codigo_verificacion, "SMSVERIFICACION");
                        if (xResultado.SelectSingleNode("RESPUESTA/ERROR").InnerText != "0")
                        {
                            throw new Exception("No se puede enviar SMS al solicitante");
                        }
                    }
                    else
                    {
                        throw new Exception("No se puede enviar correo al solicitante");
                    }
                }
                else
                {
                    throw new Exception("No se puede enviar correo a " + sCorreoSolCred);
                }
            }
            catch (Exception ex)
            {
                xResultado = new XmlDocument();
                // All failures in this method collapse to error code 1. Only DESCRIPCION tells
                // them apart.
                xResultado.LoadXml("<RESPUESTA><ERROR>1</ERROR><DESCRIPCION>" + ex.Message + "</DESCRIPCION></RESPUESTA>");
            }

            return xResultado;
        }

        /// <summary>
        /// Produces &lt;CORREO&gt; holding the converted request, the converted person and
        /// &lt;CODIGO&gt;. The text "Respuesta" in each converted XML is replaced by "Solicitud" or
        /// "Persona" so the XSL templates can tell the two parts apart.
        /// </summary>
        public XmlDocument armar_xml_solicitud_credito(JObject persona, JObject solicitud_credito, String codigo_verificacion)
        {
            String sXmlSolicitud, sXmlPersona;
            XmlDocument xCorreo = new XmlDocument();
            ConvertJson oConvertJson = new ConvertJson();

            // Replace works on the whole serialized text, so any occurrence of "Respuesta" inside
            // a value is renamed too.
            sXmlSolicitud = oConvertJson.convertJsonToXML(solicitud_credito.ToString()).OuterXml.Replace("Respuesta", "Solicitud");
            sXmlPersona = oConvertJson.convertJsonToXML(persona.ToString()).OuterXml.Replace("Respuesta", "Persona");

            // The code is inserted as plain text. It is six digits, so it never needs escaping.
            xCorreo.LoadXml("<CORREO>" + sXmlSolicitud + sXmlPersona + "<CODIGO>" + codigo_verificacion + "</CODIGO></CORREO>");
            return xCorreo;
        }





        /// <summary>
        /// Creates a new request in a single transaction. completarInfoSolicitud assigns the id and
        /// the initial state, caja_AdministrativoTrx records it with operation "CRSL", RNProceso
        /// moves it to "PROCESO", and CRUDInstruccionGiroSolicitud stores the disbursement
        /// instruction. The transaction is committed only when every step leaves lError at 0.
        /// Otherwise the response shows the failing step, or ERROR 99999 if something threw.
        /// </summary>
        public XmlDocument addSolicitudWE8(Solicitud oSolicitud, string isTDocUsu, string isNDocUsu)
        {
            /**Innsertar una solicitud propia de WE8*/
            we7Trace.GetInstance.escribir(1, "addSolicitudWE8", "Entro");
            GSQL oGSQL = new GSQL(gsConexion);
            long lError = 0;
            string sError = "";
            XmlDocument xRpta = new XmlDocument();
            string sIDTrx = "";
            XmlDocument xParametros = new XmlDocument();
            XmlNode nodoX;
            XmlDocument xRptaTrx = new XmlDocument();
            // "-1" marks that no diary id was obtained. The state change is allowed only once this
            // has been replaced.
            string sIdDiario = "-1";
            SqlCommand oSQlCommand = oGSQL.crearTransaccion(ref lError, ref sError);
            try
            {
                //Prepara parametros para la caja PO.
                xParametros.LoadXml("<PARAMETROS/>");
                nodoX = xParametros.CreateElement("TDOCCOMERCIAL");
                // Comercial must look like "TDoc-NDoc". For example, "1-123" gives TDOCCOMERCIAL 1
                // and NDOCCOMERCIAL 123. Without a hyphen, index [1] throws and the request is
                // rolled back as ERROR 99999.
                nodoX.InnerText = oSolicitud.Comercial.Split('-')[0];
                xParametros.DocumentElement.AppendChild(xParametros.ImportNode(nodoX, true));
                nodoX = xParametros.CreateElement("NDOCCOMERCIAL");
                nodoX.InnerText = oSolicitud.Comercial.Split('-')[1];
                xParametros.DocumentElement.AppendChild(xParametros.ImportNode(nodoX, true));
                nodoX = xParametros.CreateElement("TDOCUSUARIOACTIVO");
                nodoX.InnerText = isTDocUsu;
                xParametros.DocumentElement.AppendChild(xParametros.ImportNode(nodoX, true));
                nodoX = xParametros.CreateElement("NDOCUSUARIOACTIVO");
                nodoX.InnerText = isNDocUsu;
                xParametros.DocumentElement.AppendChild(xParametros.ImportNode(nodoX, true));

                //Parámetros necesarios para guardar el carecteristico de Oficina y Territorio
                nodoX = xParametros.CreateElement("OFCODIGO");
                nodoX.InnerText = oSolicitud.OFCodigo;
                xParametros.DocumentElement.AppendChild(xParametros.ImportNode(nodoX, true));

                // Must run before caja_AdministrativoTrx. It fills IdSolicitud, the expanded
                // Descripcion, the state fields and sIDTrx, which are all passed to that call, and
                // it throws on any failure so the catch rolls back.
                completarInfoSolicitud(ref oSolicitud, oSQlCommand, isTDocUsu, isNDocUsu, ref sIDTrx);

                // The administrative transaction gets an empty <CATEGORIAS/> document and a total
                // of 0.
                xRpta.LoadXml("<CATEGORIAS/>");
                xRptaTrx = caja_AdministrativoTrx(DateTime.Now, oSolicitud.TDoc, oSolicitud.NDoc, oSolicitud.Descripcion, xRpta, 0, "6901", "0", "CRSL", 0, sIDTrx, oSolicitud.IdSolicitud, xParametros, oSolicitud, oSQlCommand);

                // Validar que se pueda crear.
                if (xRptaTrx.SelectSingleNode("/RESPUESTA/TRANSACCION/@IdDiario") != null)
                {
                    sIdDiario = xRptaTrx.SelectSingleNode("/RESPUESTA/TRANSACCION/@IdDiario").Value;
                }
                else
                {
                    lError = 1;
                }

                // The state change runs only when the transaction reported ERROR 0 and a diary id
                // was read. When the id is missing, the lError of 1 set above is replaced by 2
                // here.
                if (xRptaTrx.SelectSingleNode("/RESPUESTA/ERROR") != null && xRptaTrx.SelectSingleNode("/RESPUESTA/ERROR").InnerText == "0" && sIdDiario != "-1")
                {
                    if (xRptaTrx.SelectSingleNode("/RESPUESTA/ERROR").InnerText == "0")
                    {
                        RNProceso oRNProceso = new RNProceso(gsIdKatios, isTDocUsu, isNDocUsu);
                        int nRespuestaCambio = 0;
                        string sIDExterno = oSolicitud.IdSolicitud,
                            estadoF = "PROCESO";

                        // Moves the request from the EstadoP/Estado pair set in
                        // completarInfoSolicitud to "PROCESO", tied to the diary id, on the same
                        // command so it shares the transaction.
                        nRespuestaCambio = oRNProceso.cambiarEstado(gsIdKatios,
                            "SOLICITUDES", sIDExterno,
                            oSolicitud.EstadoP, oSolicitud.Estado,
                            "", "", estadoF,
                            isTDocUsu, isNDocUsu, sIdDiario, false, false, false, "", "",
                            oSQlCommand, "");

                        if (nRespuestaCambio != 0)
                        {
                            // A non-zero result from cambiarEstado replaces the transaction
                            // response with an error response, and lError 3 forces the rollback.
                            xRptaTrx.LoadXml("<RESPUESTA><ERROR>" + nRespuestaCambio + "</ERROR><DESCRIPCION>Error no Esperado</DESCRIPCION></RESPUESTA>");
                            lError = 3;
                        }
                    }
                }
                else
                {
                    // For lError 1 or 2, xRptaTrx is left as the caja response, so the caller sees
                    // that response's own ERROR and description.
                    lError = 2;
                }

                if (lError == 0)
                {
                    // The disbursement instruction is saved only after the request exists. Its
                    // failure code and message replace the response.
                    CRUDInstruccionGiroSolicitud(oSolicitud, oSQlCommand, ref lError, ref sError);
                    if (lError != 0) xRptaTrx.LoadXml("<RESPUESTA><ERROR>" + lError + "</ERROR><DESCRIPCION>" + sError + "</DESCRIPCION></RESPUESTA>");
                }

                if (lError == 0)
                {
                    // Commit and rollback both close the command's connection. Then GSQL is closed
                    // as well.
                    oSQlCommand.Transaction.Commit();
                    oSQlCommand.Connection.Close();
                }
                else
                {
                    oSQlCommand.Transaction.Rollback();
                    oSQlCommand.Connection.Close();
                }
                oGSQL.closeConnection();
                we7Trace.GetInstance.escribir(1, "addSolicitudWE8", "Salio");

            }
            catch (Exception ex)
            {
                we7Trace.GetInstance.escribir(1, "addSolicitudWE8", "Salio error: " + ex.Message);
                // The transaction may not exist if the failure came before it was used, hence the
                // null check before rolling back.
                if (oSQlCommand.Transaction != null) oSQlCommand.Transaction.Rollback();
                if (oSQlCommand.Connection.State == ConnectionState.Open) oSQlCommand.Connection.Close();
                xRptaTrx.LoadXml("<RESPUESTA><ERROR>99999</ERROR><DESCRIPCION>" + ex.Message + "</DESCRIPCION></RESPUESTA>");
            }
            return xRptaTrx;

        }

        /// <summary>
        /// Gets the next consecutive from a "0055" diary transaction on the caller's command and
        /// turns it into the request id. For example, Ctivo "42" becomes "000042", and a
        /// Descripcion of "Solicitud {ctivo}" becomes "Solicitud 000042". It also sets the initial
        /// state from the SOLICITUDES process configuration and returns that entry's TRX code in
        /// sIDTrx. Every failure throws, so the caller's transaction can be rolled back.
        /// </summary>
        public void completarInfoSolicitud(ref Solicitud oSolicitd, SqlCommand oCmdEjecutar, string isTDocUsu, string isNDocUsu, ref string sIDTrx)
        {
            we7Trace.GetInstance.escribir(1, "completarInfoSolicitud", "Entro");
            string sIDTrxC;
            XmlDocument xRpta = new XmlDocument();
            XmlDocument xConfigEmpresaP = new XmlDocument();
            RNDiario oRNDiario = new RNDiario(gsIdKatios);
            RNGeneral oRNGeneral = new RNGeneral(gsIdKatios);

            // Runs on oCmdEjecutar, so the consecutive is part of the caller's transaction and is
            // released if that transaction rolls back. The date is passed as yyyy/MM/dd text.
            xRpta = oRNDiario.crearTransaccionDiario("0055", 0, "", "", "6901", "", DateTime.Now.ToString("yyyy/MM/dd"), oCmdEjecutar, isTDocUsu, isNDocUsu, "0", "", "", "", "", "", "", "<CATEGORIAS></CATEGORIAS>");
            // A response with no ERROR node throws a NullReferenceException here, which also ends
            // the request creation.
            if (xRpta.SelectSingleNode("//ERROR").InnerText != "0")
            {
                we7Trace.GetInstance.escribir(1, "completarInfoSolicitud", "Error al crear la transaccion");
                throw new Exception("Error creando transaccion en el diario");
            }
            if (xRpta.SelectSingleNode("//TRANSACCION/@IdDiario") == null)
            {
                we7Trace.GetInstance.escribir(1, "completarInfoSolicitud", "Error al crear la transaccion");
                throw new Exception("Error al crear la transaccion");
            }
            // CodCtivo is checked for presence, although only Ctivo is used below.
            if (xRpta.SelectSingleNode("//TRANSACCION/@CodCtivo") == null)
            {
                we7Trace.GetInstance.escribir(1, "completarInfoSolicitud", "Error al crear la transaccion");
                throw new Exception("Error al crear la transaccion");
            }
            if (xRpta.SelectSingleNode("//TRANSACCION/@Ctivo") == null)
            {
                we7Trace.GetInstance.escribir(1, "completarInfoSolicitud", "Error al crear la transaccion");
                throw new Exception("Error al crear la transaccion");
            }

            xConfigEmpresaP = oRNGeneral.empresa_ProcesosV2("SOLICITUDES");


            sIDTrxC = xRpta.SelectSingleNode("//TRANSACCION/@Ctivo").Value;
            // Parsing as long and formatting with "000000" pads short numbers. A number above
            // 999999 keeps all its digits.
            sIDTrxC = long.Parse(sIDTrxC).ToString("000000");
            // These fields are cleared on every new request, whatever the caller put in them.
            oSolicitd.ParteSolicitud = "";
            oSolicitd.CuentaDesembolso = "";
            oSolicitd.TipoDesembolso = "";
            oSolicitd.KAsociada = "";
            oSolicitd.Descripcion = oSolicitd.Descripcion.Replace("{ctivo}", sIDTrxC);
            oSolicitd.IdLorrinix = this.gsIdKatios;
            oSolicitd.IdSolicitud = sIDTrxC;
            // The DESTINO with a blank SORIGEN supplies Estado, EstadoP, EstadoGeneral and the TRX
            // code. If the configuration has no such entry, this line throws.
            oSolicitd.Estado = xConfigEmpresaP.SelectSingleNode("RESPUESTA/PRO/ESTADO/SUBESTADO/DESTINO[@SORIGEN='']").Attributes["SubEstadoDes"].Value;
            oSolicitd.EstadoP = xConfigEmpresaP.SelectSingleNode("RESPUESTA/PRO/ESTADO/SUBESTADO/DESTINO[@SORIGEN='']").Attributes["EstDestino"].Value;
            oSolicitd.EstadoGeneral = xConfigEmpresaP.SelectSingleNode("RESPUESTA/PRO/ESTADO/SUBESTADO/DESTINO[@SORIGEN='']").Attributes["EstadoGeneral"].Value;
            sIDTrx = xConfigEmpresaP.SelectSingleNode("RESPUESTA/PRO/ESTADO/SUBESTADO/DESTINO[@SORIGEN='']").Attributes["TRX"].Value;
            oSolicitd.EstadoA = String.Empty;
            oSolicitd.EstadoPA = String.Empty;



            //Actualizar información del funcionario que genera la asociacion y la funcionario asignado como el mismo del parámetro,
            //estado origen es proceso, la persona asiganda es el parámetro. tambien para el aoc.
            oSolicitd.NDocFuncionarioA = isNDocUsu;
            oSolicitd.TDocFuncionarioA = isTDocUsu;
            oSolicitd.NDocFuncionario = isNDocUsu;
            oSolicitd.TDocFuncionario = isTDocUsu;
            we7Trace.GetInstance.escribir(1, "completarInfoSolicitud", "Salio");
        }

        /**Instrucción de giro*/
        public void CRUDInstruccionGiroSolicitud(Solicitud oSolicitud, SqlCommand oCmdEjecutar, ref long lError, ref string sError)
        {
            // Saves the request's disbursement instruction under TipoEntidad and Proceso
            // "SOLICITUD" on the caller's command, together with every detail in
            // oSolicitud.InstruccionGiro. The outcome comes back through lError and sError, not
            // through an exception.
            InstruccionGiroBD oInstruccionGiro = new InstruccionGiroBD();
            XmlDocument xRpta = new XmlDocument();
            double vDouble = 0;

            oInstruccionGiro.Detalle = oSolicitud.InstruccionGiro;
            oInstruccionGiro.IdEntidad = oSolicitud.IdSolicitud;
            oInstruccionGiro.TipoEntidad = "SOLICITUD";
            oInstruccionGiro.Proceso = "SOLICITUD";
            oInstruccionGiro.Fecha = DateTime.Now;

            RNGeneral oRNGeneral = new RNGeneral(gsIdKatios);

            // An IdGiro on the first detail that parses as a non-zero number is reused. For
            // example, "15" is kept, while "0", "" or an empty list get a new id. A null
            // InstruccionGiro list throws.
            if (oSolicitud.InstruccionGiro.Count > 0 && double.TryParse(oSolicitud.InstruccionGiro[0].IdGiro, out vDouble)
                && vDouble != 0)
            {
                oInstruccionGiro.IdGiro = oSolicitud.InstruccionGiro[0].IdGiro;
            }
            else
            {
                // A new id is the part before the first '-' of the "0805" consecutive. Any lError
                // set by get_CtivoFondo is overwritten by the result of the insert below.
                oInstruccionGiro.IdGiro = oRNGeneral.get_CtivoFondo("0805", oCmdEjecutar, ref lError).Split('-')[0];
            }
            // ADDDETALLE inserts the header and then each detail, all on the same command.
            xRpta = addModDelInstruccionGiro(oInstruccionGiro, "ADDDETALLE", oCmdEjecutar);
            if (xRpta.SelectSingleNode("RESPUESTA/ERROR").InnerText == "0")
            {
                lError = 0;
                sError = "";
            }
            else
            {
                // addModDelInstruccionGiro only reports 0 or 1, so a failure sets lError to 1.
                lError = Convert.ToInt64(xRpta.SelectSingleNode("RESPUESTA/ERROR").InnerText);
                sError = "ERROR AL INSERTAR INSTRUCCION GIRO";
            }
        }

        /// <summary>
        /// Always runs SP_AddInstruccionGiro for the header first. Then ADDDETALLE adds each detail
        /// and DELDETALLE deletes each one. Any other value (case and surrounding spaces are
        /// ignored) runs only the header. Returns ERROR 0 or 1, or null when no command could be
        /// created.
        /// </summary>
        public XmlDocument addModDelInstruccionGiro(InstruccionGiroBD oInstruccionGiro,
            string sTipoInstruccion, SqlCommand ioCmdEjecutar = null)
        {
            XmlDocument xReturn = new XmlDocument();
            XmlDocument xRpta = new XmlDocument();
            GSQL oGSQL = new GSQL(gsConexion);
            SqlParameter oParametro = new SqlParameter();
            string sError = "";
            long lError = 0;

            // ¿Envio la transaccion de afuera?
            SqlCommand oSQLCommand;
            // Without an outer command the method owns its transaction and must commit or roll it
            // back. With one, that is left to the caller.
            if (ioCmdEjecutar == null)
            {
                oSQLCommand = oGSQL.crearTransaccion(ref lError, ref sError);
            }
            else
            {
                oSQLCommand = ioCmdEjecutar;
            }
            // Verificar si se creo la transaccion
            if (oSQLCommand == null)
            {
                oGSQL.closeConnection();
                return null;
            }


            // The command may be shared with earlier calls, so its old parameters must be cleared
            // before the procedure is redefined.
            oSQLCommand.Parameters.Clear();
            oSQLCommand.CommandType = CommandType.StoredProcedure;
            oSQLCommand.CommandText = "SP_AddInstruccionGiro";

            oParametro = oSQLCommand.Parameters.Add("@IdKatios", SqlDbType.VarChar);
            oParametro.Value = gsIdKatios;
            oParametro = oSQLCommand.Parameters.Add("@IdGiro", SqlDbType.VarChar);
            oParametro.Value = oInstruccionGiro.IdGiro;
            oParametro = oSQLCommand.Parameters.Add("@TipoEntidad", SqlDbType.VarChar);
            oParametro.Value = oInstruccionGiro.TipoEntidad;
            oParametro = oSQLCommand.Parameters.Add("@IdEntidad", SqlDbType.VarChar);
            oParametro.Value = oInstruccionGiro.IdEntidad;
            oParametro = oSQLCommand.Parameters.Add("@Valor", SqlDbType.Decimal);
            oParametro.Value = oInstruccionGiro.Valor;
            oParametro = oSQLCommand.Parameters.Add("@Fecha", SqlDbType.DateTime);
            oParametro.Value = oInstruccionGiro.Fecha;
            oParametro = oSQLCommand.Parameters.Add("@Proceso", SqlDbType.VarChar);
            oParametro.Value = oInstruccionGiro.Proceso;

            bool bValor = oGSQL.sql_EjecutarProcedimientoXTransaccion(oSQLCommand, ref lError, ref sError);
            // If the header fails, no detail is touched.
            if (lError == 0)
            {
                if (sTipoInstruccion.Trim().ToUpper().Equals("ADDDETALLE"))
                {
                    if (oInstruccionGiro.Detalle != null && oInstruccionGiro.Detalle.Count > 0)
                    {
                        // Stops at the first failing detail. Rows already written stay in the
                        // transaction until the owner rolls it back.
                        foreach (InstruccionGiroDetalleBD oInstGirDet in oInstruccionGiro.Detalle)
                        {
                            oSQLCommand.Parameters.Clear();
                            oSQLCommand.CommandType = CommandType.StoredProcedure;
                            oSQLCommand.CommandText = "SP_AddInstruccionGiroDetalle";


                            oParametro = oSQLCommand.Parameters.Add("@IdKatios", SqlDbType.VarChar);
                            oParametro.Value = gsIdKatios;
                            oParametro = oSQLCommand.Parameters.Add("@IdGiro", SqlDbType.VarChar);
                            oParametro.Value = oInstruccionGiro.IdGiro;

                            oParametro = oSQLCommand.Parameters.Add("@IdGiroDetalle", SqlDbType.VarChar);
                            oParametro.Value = oInstGirDet.IdGiroDetalle;
                            oParametro = oSQLCommand.Parameters.Add("@Valor", SqlDbType.Decimal);
                            oParametro.Value = oInstGirDet.Valor;
                            oParametro = oSQLCommand.Parameters.Add("@Canal", SqlDbType.VarChar);
                            oParametro.Value = oInstGirDet.Canal;
                            // The channel detail is sent as an XML-typed parameter, so its value
                            // must be well-formed XML.
                            oParametro = oSQLCommand.Parameters.Add("@DetalleCanal", SqlDbType.Xml);
                            oParametro.Value = oInstGirDet.DetalleCanal;

                            bValor = oGSQL.sql_EjecutarProcedimientoXTransaccion(oSQLCommand, ref lError, ref sError);
                            if (lError != 0)
                            {
                                break;
                            }
                        }
                    }
                }
                else if (sTipoInstruccion.Trim().ToUpper().Equals("DELDETALLE"))
                {
                    if (oInstruccionGiro.Detalle != null && oInstruccionGiro.Detalle.Count > 0)
                    {
                        foreach (InstruccionGiroDetalleBD oInstGirDet in oInstruccionGiro.Detalle)
                        {
                            oSQLCommand.Parameters.Clear();
                            oSQLCommand.CommandType = CommandType.StoredProcedure;
                            oSQLCommand.CommandText = "SP_DelInstruccionGiroDetalle";


                            oParametro = oSQLCommand.Parameters.Add("@IdKatios", SqlDbType.VarChar);
                            oParametro.Value = gsIdKatios;
                            oParametro = oSQLCommand.Parameters.Add("@IdGiro", SqlDbType.VarChar);
                            oParametro.Value = oInstruccionGiro.IdGiro;

                            oParametro = oSQLCommand.Parameters.Add("@IdGiroDetalle", SqlDbType.VarChar);
                            oParametro.Value = oInstGirDet.IdGiroDetalle;

                            bValor = oGSQL.sql_EjecutarProcedimientoXTransaccion(oSQLCommand, ref lError, ref sError);
                            if (lError != 0)
                            {
                                break;
                            }
                        }
                    }
                }
                // Only a transaction created here is committed or rolled back here.
                if (ioCmdEjecutar == null)
                {
                    if (lError == 0)
                    {
                        oSQLCommand.Transaction.Commit();
                        oGSQL.closeConnection();
                        xReturn.LoadXml("<RESPUESTA><ERROR>0</ERROR></RESPUESTA>");
                    }
                    else
                    {
                        oSQLCommand.Transaction.Rollback();
                        oGSQL.closeConnection();
                        xReturn.LoadXml("<RESPUESTA><ERROR>1</ERROR></RESPUESTA>");
                    }
                }
                else
                {
                    if (lError == 0)
                    {
                        xReturn.LoadXml("<RESPUESTA><ERROR>0</ERROR></RESPUESTA>");
                    }
                    else
                    {
                        xReturn.LoadXml("<RESPUESTA><ERROR>1</ERROR></RESPUESTA>");
                    }
                }
            }
            else
            {
                // A header failure rolls back only a transaction created here. Otherwise it just
                // reports ERROR 1.
                if (ioCmdEjecutar == null)
                {
                    oSQLCommand.Transaction.Rollback();
                    oGSQL.closeConnection();
                }
                xReturn.LoadXml("<RESPUESTA><ERROR>1</ERROR></RESPUESTA>");
            }
            return xReturn;
        }

        /// <summary>
        /// Updates an existing request through caja_AdministrativoTrx with operation "ADSL" and
        /// transaction "0041", keeping its IdSolicitud, then saves the disbursement instruction
        /// again. No state change is made. When a command is passed in, commit and rollback are
        /// left to the caller.
        /// </summary>
        public XmlDocument modificarSolicitudWE8(Solicitud oSolicitud, string isTDocUsu, string isNDocUsu, SqlCommand ioCmdEjecutar = null)
        {
            we7Trace.GetInstance.escribir(1, "modificarSolicitudWE8", "ENTRO");
            GSQL oGSQL = new GSQL(gsConexion);
            long lError = 0;
            string sError = "";
            XmlDocument xParametrosTrx = new XmlDocument(), xRpta = new XmlDocument();
            XmlDocument xParametros = new XmlDocument();
            XmlNode nodoX;


            SqlCommand oSQlCommand;
            bool bEsPropia;
            // bEsPropia records whether this call owns the transaction, which decides below who
            // commits, rolls back and closes.
            if (ioCmdEjecutar == null)
            {
                oSQlCommand = oGSQL.crearTransaccion(ref lError, ref sError);
                bEsPropia = true;
            }
            else
            {
                oSQlCommand = ioCmdEjecutar;
                bEsPropia = false;
            }
            try
            {
                //Prepara parametros para la caja PO.
                xParametros.LoadXml("<PARAMETROS/>");
                // Same Comercial "TDoc-NDoc" rule as in addSolicitudWE8. A value without a hyphen
                // ends as ERROR 99999.
                nodoX = xParametros.CreateElement("TDOCCOMERCIAL");
                nodoX.InnerText = oSolicitud.Comercial.Split('-')[0];
                xParametros.DocumentElement.AppendChild(xParametros.ImportNode(nodoX, true));
                nodoX = xParametros.CreateElement("NDOCCOMERCIAL");
                nodoX.InnerText = oSolicitud.Comercial.Split('-')[1];
                xParametros.DocumentElement.AppendChild(xParametros.ImportNode(nodoX, true));
                nodoX = xParametros.CreateElement("TDOCUSUARIOACTIVO");
                nodoX.InnerText = isTDocUsu;
                xParametros.DocumentElement.AppendChild(xParametros.ImportNode(nodoX, true));
                nodoX = xParametros.CreateElement("NDOCUSUARIOACTIVO");
                nodoX.InnerText = isNDocUsu;
                xParametros.DocumentElement.AppendChild(xParametros.ImportNode(nodoX, true));

                //Parámetros necesarios para guardar el carecteristico de Oficina y Territorio
                nodoX = xParametros.CreateElement("OFCODIGO");
                nodoX.InnerText = oSolicitud.OFCodigo;
                xParametros.DocumentElement.AppendChild(xParametros.ImportNode(nodoX, true));


                // Unlike creation, the category argument is an XmlDocument with no root element.
                xRpta = caja_AdministrativoTrx(DateTime.Now, oSolicitud.TDoc, oSolicitud.NDoc,
                    oSolicitud.Descripcion, xParametrosTrx, 0, "6901", "0",
                    "ADSL", 0, "0041", oSolicitud.IdSolicitud, xParametros, oSolicitud, oSQlCommand);

                // Validar que se pueda modificar.
                if (xRpta.SelectSingleNode("/RESPUESTA/ERROR") != null && xRpta.SelectSingleNode("/RESPUESTA/ERROR").InnerText == "0")
                {
                    // Runs on the same command, so the instruction is saved or lost together with
                    // the update.
                    CRUDInstruccionGiroSolicitud(oSolicitud, oSQlCommand, ref lError, ref sError);
                    if (lError != 0) xRpta.LoadXml("<RESPUESTA><ERROR>" + lError + "</ERROR><DESCRIPCION>" + sError + "</DESCRIPCION></RESPUESTA>");
                }
                else
                {
                    // On failure xRpta stays as the caja response, so the caller sees its ERROR
                    // text.
                    lError = 1;
                }

                if (lError == 0)
                {
                    if (bEsPropia == true)
                    {
                        oSQlCommand.Transaction.Commit();
                        oSQlCommand.Connection.Close();
                    }
                }
                else
                {
                    if (bEsPropia == true)
                    {
                        oSQlCommand.Transaction.Rollback();
                        oSQlCommand.Connection.Close();
                    }
                }
                oGSQL.closeConnection();
                we7Trace.GetInstance.escribir(1, "modificarSolicitudWE8", "SALIO");
                return xRpta;
            }
            catch (Exception ex)
            {
                we7Trace.GetInstance.escribir(1, "modificarSolicitudWE8", "Salio error: " + ex.Message);
                if (bEsPropia == true)
                {
                    if (oSQlCommand.Transaction != null) oSQlCommand.Transaction.Rollback();
                    if (oSQlCommand.Connection.State == ConnectionState.Open) oSQlCommand.Connection.Close();
                }
                // Every exception is reported as 99999 with a fixed description. The exception
                // message goes only to the trace.
                xRpta.LoadXml("<RESPUESTA><ERROR>99999</ERROR><DESCRIPCION>ERROR NO CONTROLADO</DESCRIPCION></RESPUESTA>");
                return xRpta;
            }
        }

        /// <summary>
        /// Returns the IdPrestamo of the loan whose Solicitud column matches the request id, as
        /// text from RNGeneral.ejecutarQueryGenerico. Any exception, such as a null result, returns
        /// "".
        /// </summary>
        public string TienePrestamoSolicitud(string sIDSol)
        {
            /* Retorna el ID del prestamo. */
            try
            {
                RNGeneral oRNGeneral = new RNGeneral(gsIdKatios);
                string sQueery = "", rpta = string.Empty;
                sQueery = "select IdPrestamo from prstms with(nolock) where Solicitud ='" + escaparTextoSQL(sIDSol) + "' and IDKatios ='" + gsIdKatios + "' ";
                rpta = oRNGeneral.ejecutarQueryGenerico(sQueery, "2", "0").ToString();
                return rpta;
            }
            catch (Exception)
            {
                return "";
            }
        }

        /// <summary>
        /// Creates a ListaCuentas and a Caja for the given person and forwards the call. Caja takes
        /// idTasa, idTrx and isRef2 before isDato1 and isDato2, so in addSolicitudWE8 "0" and
        /// "CRSL" arrive as the two data values.
        /// </summary>
        public XmlDocument caja_AdministrativoTrx(
            DateTime idfecha,
            String isTDoc, String isNDoc,
            String isDescripcion,
            XmlDocument ixCategoria,
            Double idTotal,
            String isCuentaOrigen,
            String isDato1, String isDato2,
            Decimal idTasa, String idTrx, String isRef2,
            XmlDocument xParametros,
            Solicitud ioSolicitud,
            SqlCommand iOCmdEjecutar)
        {
            ListaCuentas oListaCuentas = new ListaCuentas(gsConexion, gsIdKatios);
            Caja oBDCaja = new Caja(ref oListaCuentas, gsConexion, gsIdKatios, isTDoc, isNDoc, gsIPOrigen);
            XmlDocument xRpta = oBDCaja.AdministrativoTrx(idfecha, isTDoc, isNDoc,
                isDescripcion, ixCategoria, idTotal, isCuentaOrigen, idTasa, idTrx,
                isRef2, isDato1, isDato2, xParametros, ioSolicitud, iOCmdEjecutar);
            return xRpta;
        }

        /// <summary>
        /// Returns the request from empresa_SolicitudID with these added under its root: the
        /// solidarity unit, its persons, the documents to verify, Site, Carpeta, FREP and an ORIGEN
        /// block (company, representative, optional commercial, active user). Error responses from
        /// empresa_SolicitudID are returned unchanged.
        /// </summary>
        public XmlDocument getXmlSolicitudCompleta(string isSolicitud, string isIdkatios, string isUsuarioActivo, string sTipoEntidad = "")
        {
            RNGeneral oRNGeneral = new RNGeneral(gsIdKatios);
            XmlDocument oXmlSolicitud = new XmlDocument();
            oXmlSolicitud = empresa_SolicitudID(isSolicitud, sTipoEntidad);
            // With "//", the search covers the whole document, so a RESPUESTA root matches. This
            // also passes through the not-found response, which has ERROR 0.
            if (oXmlSolicitud.DocumentElement.SelectSingleNode("//RESPUESTA") != null
                && oXmlSolicitud.SelectSingleNode("RESPUESTA/ERROR") != null)
            {
                return oXmlSolicitud;
            }
            else
            {
                XmlDocument XmlPersonaxSol = new XmlDocument();
                XmlDocument xSolidarios = new XmlDocument();
                XmlDocument xDocumentosT = new XmlDocument();

                // Persons linked to the request are wrapped in <Personas> so they form one
                // element.
                XmlPersonaxSol.LoadXml("<Personas>" + empresa_get_PersonaxSol(isSolicitud, isIdkatios).OuterXml + "</Personas>");
                // The Solidarios attribute holds XML text that may have several top-level
                // elements. Wrapping it in <XMLSolidarios> makes it parse as one document. The
                // attribute must exist.
                xSolidarios.LoadXml("<XMLSolidarios>" + oXmlSolicitud.DocumentElement.Attributes.GetNamedItem("Solidarios").Value + "</XMLSolidarios>");
                // VerificacionT must hold a complete XML document, because its root is imported as
                // is.
                xDocumentosT.LoadXml(oXmlSolicitud.DocumentElement.Attributes.GetNamedItem("VerificacionT").Value);

                //Incorporar el XML de Unidad Solidaria
                oXmlSolicitud.DocumentElement.AppendChild(oXmlSolicitud.ImportNode(xSolidarios.DocumentElement.CloneNode(true), true));

                //Incorporar Personas
                oXmlSolicitud.DocumentElement.AppendChild(oXmlSolicitud.ImportNode(XmlPersonaxSol.DocumentElement.CloneNode(true), true));

                //Incorporar los documentos a Verificar
                oXmlSolicitud.DocumentElement.AppendChild(oXmlSolicitud.ImportNode(xDocumentosT.DocumentElement.CloneNode(true), true));

                XmlNode oXmlNodo = oXmlSolicitud.CreateElement("Site");
                oXmlNodo.InnerText = "";
                oXmlSolicitud.DocumentElement.AppendChild(oXmlNodo);

                oXmlNodo = oXmlSolicitud.CreateElement("Carpeta");
                oXmlNodo.InnerText = isIdkatios;
                oXmlSolicitud.DocumentElement.AppendChild(oXmlNodo);

                oXmlNodo = oXmlSolicitud.CreateElement("FREP");
                // FREP is the time the document was generated, not a stored value.
                oXmlNodo.InnerText = DateTime.Now.ToString("yyyy/MM/dd HH:mmm:ss");
                oXmlSolicitud.DocumentElement.AppendChild(oXmlNodo);

                //Asignar los datos de la Empresa
                XmlDocument XmlDocEmpresa = new XmlDocument();
                // The first child of the company configuration gives the representative and
                // company ids. A missing attribute leaves the id empty.
                XmlDocEmpresa = oRNGeneral.empresa_Configuracionv2();
                string sIdRepresentante = string.Empty;
                string sIDEmpresa = string.Empty;
                if (XmlDocEmpresa.DocumentElement.ChildNodes[0].Attributes["IURepresentante"] != null)
                {
                    sIdRepresentante = XmlDocEmpresa.DocumentElement.ChildNodes[0].Attributes["IURepresentante"].InnerText.Trim();
                }
                if (XmlDocEmpresa.DocumentElement.ChildNodes[0].Attributes["IUEmpresa"] != null)
                {
                    sIDEmpresa = XmlDocEmpresa.DocumentElement.ChildNodes[0].Attributes["IUEmpresa"].InnerText.Trim();
                }

                XmlDocument xOrigenVerificacion = new XmlDocument();
                string msgOrigen = "";

                PJuridica oPJuridcaEmpresa = new PJuridica();
                // The company is looked up with the type prefix "3-" and the representative with
                // "1-". The lookup splits the text on '-'.
                oPJuridcaEmpresa = empresa_getPersonaJGeneral("3-" + sIDEmpresa, isIdkatios);

                msgOrigen = msgOrigen + "<ORIGEN>";
                msgOrigen += "<Empresa>";
                msgOrigen += "<IdUsuario>" + isIdkatios + "</IdUsuario>";
                // Only names go through SecurityElement.Escape. The other values are concatenated
                // as they are, so they must be free of markup characters for the LoadXml below to
                // succeed.
                msgOrigen += "<Nombre>" + System.Security.SecurityElement.Escape(oPJuridcaEmpresa.Nombre.Trim()) + "</Nombre>";
                msgOrigen += "<Documento>" + sIDEmpresa.Trim() + "</Documento>";
                msgOrigen += "<DocTipo>" + oPJuridcaEmpresa.TipoDoc.Trim() + "</DocTipo>";
                msgOrigen += "<DocCiudad>" + oPJuridcaEmpresa.DDocDane.Trim() + "</DocCiudad>";
                msgOrigen += "<CELULAR>" + oPJuridcaEmpresa.Celular.Trim() + "</CELULAR>";
                msgOrigen += "</Empresa>";

                //Asignar los datos del Representante
                PNatural oPNaturalRepresentante = new PNatural();
                oPNaturalRepresentante = empresa_getPersonaNGeneral("1-" + sIdRepresentante, isIdkatios);
                msgOrigen += "<Representante>";
                msgOrigen += "<IdUsuario>" + sIdRepresentante + "</IdUsuario>";
                msgOrigen += "<Nombre>" + System.Security.SecurityElement.Escape(oPNaturalRepresentante.Nombre.Trim()) + "</Nombre>";
                msgOrigen += "<Documento>" + sIdRepresentante.Trim() + "</Documento>";
                msgOrigen += "<DocTipo>" + oPNaturalRepresentante.TipoDoc.Trim() + "</DocTipo>";
                msgOrigen += "<DocCiudad>" + oPNaturalRepresentante.DDocDane.Trim() + "</DocCiudad>";
                msgOrigen += "<CELULAR>" + oPNaturalRepresentante.Celular.Trim() + "</CELULAR>";
                msgOrigen += "</Representante>";

                //Datos del Comercial
                if (oXmlSolicitud.DocumentElement.Attributes.GetNamedItem("Comercial") != null
                    && oXmlSolicitud.DocumentElement.Attributes.GetNamedItem("Comercial").Value != string.Empty)
                {
                    string sComercial = oXmlSolicitud.DocumentElement.Attributes.GetNamedItem("Comercial").Value;
                    // A commercial whose document type starts with "3", for example "3-900", is
                    // read as a PJuridica. Any other, for example "1-55", is read as a PNatural.
                    // Both produce the same Comercial element.
                    if (!sComercial.Split('-')[0].ToString().StartsWith("3"))
                    {
                        PNatural oPNaturalComercial = new PNatural();
                        oPNaturalComercial = empresa_getPersonaNGeneral(sComercial, isIdkatios);
                        msgOrigen += "<Comercial>";
                        msgOrigen += "<IdUsuario>" + sComercial.Split('-').GetValue(1) + "</IdUsuario>";
                        msgOrigen += "<Nombre>" + System.Security.SecurityElement.Escape(oPNaturalComercial.Nombre.Trim()) + "</Nombre>";
                        msgOrigen += "<Documento>" + sComercial.Split('-').GetValue(1).ToString().Trim() + "</Documento>";
                        msgOrigen += "<DocTipo>" + oPNaturalComercial.TipoDoc.Trim() + "</DocTipo>";
                        msgOrigen += "<DocCiudad>" + oPNaturalComercial.DDocDane.Trim() + "</DocCiudad>";
                        msgOrigen += "<CELULAR>" + oPNaturalComercial.Celular.Trim() + "</CELULAR>";
                        msgOrigen += "</Comercial>";
                    }
                    else
                    {
                        PJuridica oPJuridcaComercial = new PJuridica();
                        oPJuridcaComercial = empresa_getPersonaJGeneral(sComercial, isIdkatios);
                        msgOrigen += "<Comercial>";
                        msgOrigen += "<IdUsuario>" + sComercial.Split('-').GetValue(1) + "</IdUsuario>";
                        msgOrigen += "<Nombre>" + System.Security.SecurityElement.Escape(oPJuridcaComercial.Nombre.Trim()) + "</Nombre>";
                        msgOrigen += "<Documento>" + sComercial.Split('-').GetValue(1).ToString().Trim() + "</Documento>";
                        msgOrigen += "<DocTipo>" + oPJuridcaComercial.TipoDoc.Trim() + "</DocTipo>";
                        msgOrigen += "<DocCiudad>" + oPJuridcaComercial.DDocDane.Trim() + "</DocCiudad>";
                        msgOrigen += "<CELULAR>" + oPJuridcaComercial.Celular.Trim() + "</CELULAR>";
                        msgOrigen += "</Comercial>";
                    }
                }

                //Datos de Quien esta Actualmente logueado
                PNatural oPNaturalUActivo = new PNatural();
                // The active user is always looked up with type "1".
                oPNaturalUActivo = empresa_getPersonaNGeneral("1-" + isUsuarioActivo, isIdkatios);
                msgOrigen += "<UActivo>";
                msgOrigen += "<IdUsuario>" + isUsuarioActivo + "</IdUsuario>";
                msgOrigen += "<Nombre>" + System.Security.SecurityElement.Escape(oPNaturalUActivo.Nombre.Trim()) + "</Nombre>";
                msgOrigen += "<Documento>" + isUsuarioActivo.Trim() + "</Documento>";
                msgOrigen += "<DocTipo>" + oPNaturalUActivo.TipoDoc.Trim() + "</DocTipo>";
                msgOrigen += "<DocCiudad>" + oPNaturalUActivo.DDocDane.Trim() + "</DocCiudad>";
                msgOrigen += "<CELULAR>" + oPNaturalUActivo.Celular.Trim() + "</CELULAR>";
                msgOrigen += "</UActivo>";
                msgOrigen += "</ORIGEN>";

                xOrigenVerificacion.LoadXml(msgOrigen);
                oXmlSolicitud.DocumentElement.AppendChild(oXmlSolicitud.ImportNode(xOrigenVerificacion.DocumentElement.CloneNode(true), true));

                XmlDocument xDocFinalSolicitud = new XmlDocument();
                // Reparsing InnerXml returns a separate document built from the assembled XML.
                xDocFinalSolicitud.LoadXml(oXmlSolicitud.InnerXml);
                return xDocFinalSolicitud;
            }
        }


        /// <summary>
        /// Runs SP_GETSolicitud for the id, the tenant and an optional TipoEntidad. On success it
        /// returns a document rooted at SolicitudesxFondo, with ADICIONALES and ADICIONALESGRUPO
        /// appended. When the request is not found it returns ERROR 0 with NO EXISTE, on a database
        /// error ERROR 10003, and null when no command could be created.
        /// </summary>
        public XmlDocument empresa_SolicitudID(string isSolicitud, string sTipoEntidad = "")
        {
            XmlDocument xRpta = new XmlDocument();
            XmlDocument xRptaDB = new XmlDocument();
            GSQL oGSQL = new GSQL(gsConexion);
            long lError = 0;
            string sError = "";
            SqlParameter oParametro = new SqlParameter();
            SqlCommand oSQLCommand = oGSQL.crearComando(ref lError, ref sError);
            if (oSQLCommand == null)
            {
                oGSQL.closeConnection();
                return null;
            }
            else
            {
                oSQLCommand.CommandType = CommandType.StoredProcedure;
                oSQLCommand.CommandText = "SP_GETSolicitud";
                // The parameter names are sent exactly as written, including their trailing space.
                oParametro = oSQLCommand.Parameters.Add("@IdSolicitud ", SqlDbType.VarChar);
                oParametro.Value = isSolicitud;
                oParametro = oSQLCommand.Parameters.Add("@IDKatios ", SqlDbType.VarChar);
                oParametro.Value = gsIdKatios;

                oParametro = oSQLCommand.Parameters.Add("@TipoEntidad", SqlDbType.VarChar);
                oParametro.Value = sTipoEntidad;

                XmlDocument xrpta = new XmlDocument();
                xrpta = oGSQL.sql_SeleccionRegistrosXMLExplicit(oSQLCommand, ref lError, ref sError, false, false);
                System.Xml.XmlNode nodoX = null;
                if (lError == 0)
                {
                    XmlDocument xRptaADCNProducto = new XmlDocument();
                    XmlDocument xRptaADCNGroup = new XmlDocument();
                    // Called before the existence check. When the SolicitudesxFondo element is
                    // absent, it does nothing, leaving nodoX as an empty ADICIONALES node and
                    // xRptaADCNProducto without a root.
                    armarXMLAdicionales(ref xrpta, "SolicitudesxFondo", ref xRptaADCNProducto, ref nodoX);
                    // An empty RESPUESTA means the procedure returned no row, which leads to the
                    // not-found response.
                    if (xrpta.DocumentElement.SelectSingleNode("//RESPUESTA") != null
                        && xrpta.DocumentElement.SelectSingleNode("//RESPUESTA").HasChildNodes)
                    {
                        // The SolicitudesxFondo element becomes the root of the new document, and
                        // the per-request captures (ADICIONALES) are placed under it.
                        xRptaADCNGroup.AppendChild(xRptaADCNGroup.ImportNode(xrpta.DocumentElement.SelectSingleNode("SolicitudesxFondo"), true));
                        xRptaADCNGroup.DocumentElement.SelectSingleNode("//SolicitudesxFondo").AppendChild(xRptaADCNGroup.ImportNode(nodoX, true));
                        nodoX = xRptaADCNGroup.CreateElement("ADICIONALESGRUPO");
                        // The product's capture definitions, already filled with this request's
                        // values, are wrapped in ADICIONALESGRUPO.
                        nodoX.AppendChild(xRptaADCNGroup.ImportNode(xRptaADCNProducto.DocumentElement, true));
                        xRptaADCNGroup.DocumentElement.SelectSingleNode("//SolicitudesxFondo").AppendChild(nodoX);
                    }
                    else
                    {
                        xRptaADCNGroup.LoadXml("<RESPUESTA><ERROR>0</ERROR><DESCRIPCION>NO EXISTE LA SOLICITUD CONSULTADA</DESCRIPCION></RESPUESTA>");
                    }
                    return xRptaADCNGroup;
                }
                else
                {
                    // The code and message are joined with no separator. For example, lError 5
                    // with "x" gives "5x".
                    xRpta.LoadXml("<RESPUESTA><ERROR>10003</ERROR><DESCRIPCION>" + lError + sError + "</DESCRIPCION></RESPUESTA>");
                    return xRpta;
                }
            }
        }

        /// <summary>
        /// Reads the VCD children of sNombrePadre. Rows with IdCaptura
        /// "EST_&lt;estructura&gt;_&lt;item&gt;" are grouped into ADICIONAL elements, which go into
        /// xNodeEnacezado. The product definitions from getAdicionalesxFondo are then loaded into
        /// xADCNProducto and filled with this request's VCD values. The VCD rows are assumed to
        /// carry IdCaptura, DescripcionVCD and ValorVCD.
        /// </summary>
        public void armarXMLAdicionales(ref XmlDocument xRpta, string sNombrePadre, ref XmlDocument xADCNProducto, ref System.Xml.XmlNode xNodeEnacezado)
        {
            XmlNode nodoTmpADCN, nodoRow;
            XmlAttribute xAttr;
            string Item, EST;
            //Capturar Campos Dinámicos
            xNodeEnacezado = xRpta.CreateElement("ADICIONALES");

            if (xRpta.DocumentElement.SelectSingleNode(sNombrePadre) != null)
            {
                foreach (XmlNode nodeADCNTable in xRpta.DocumentElement.SelectSingleNode(sNombrePadre).SelectNodes("VCD[starts-with(@IdCaptura,'EST')]"))
                {
                    // For example, "EST_7_2" gives EST "7" and Item "2". An IdCaptura with fewer
                    // than three '_' parts throws.
                    Item = nodeADCNTable.Attributes.GetNamedItem("IdCaptura").Value.Split('_').GetValue(2).ToString();
                    EST = nodeADCNTable.Attributes.GetNamedItem("IdCaptura").Value.Split('_').GetValue(1).ToString();
                    // An existing ADICIONAL with the same item and structure is reused, so all
                    // fields of one item end up together.
                    nodoTmpADCN = xNodeEnacezado.SelectSingleNode("ADICIONAL[@Indice='" + Item + "' and @Estructura='" + EST + "']");

                    if (nodoTmpADCN == null)
                    {
                        nodoTmpADCN = xRpta.CreateElement("ADICIONAL");
                        xAttr = xRpta.CreateAttribute("Indice");
                        xAttr.Value = Item;
                        nodoTmpADCN.Attributes.Append(xAttr);
                        xAttr = xRpta.CreateAttribute("Estructura");
                        xAttr.Value = EST;
                        nodoTmpADCN.Attributes.Append(xAttr);
                        xNodeEnacezado.AppendChild(nodoTmpADCN);

                    }
                    nodoRow = xRpta.CreateElement("row");
                    xAttr = xRpta.CreateAttribute("Descripcion");
                    xAttr.Value = nodeADCNTable.Attributes.GetNamedItem("DescripcionVCD").Value;
                    nodoRow.Attributes.Append(xAttr);
                    xAttr = xRpta.CreateAttribute("Valor");
                    xAttr.Value = nodeADCNTable.Attributes.GetNamedItem("ValorVCD").Value;
                    nodoRow.Attributes.Append(xAttr);
                    nodoTmpADCN.AppendChild(nodoRow);
                    // A value with a hyphen is split into TDoc and NDoc. For example, "1 - 123"
                    // gives "1" and "123". Only the first two parts are kept. A value without a
                    // hyphen gets empty TDoc and NDoc.
                    if (nodeADCNTable.Attributes.GetNamedItem("ValorVCD").Value.Contains("-"))
                    {
                        xAttr = xRpta.CreateAttribute("TDoc");
                        xAttr.Value = nodeADCNTable.Attributes.GetNamedItem("ValorVCD").Value.Split('-')[0].Trim();
                        nodoRow.Attributes.Append(xAttr);
                        xAttr = xRpta.CreateAttribute("NDoc");
                        xAttr.Value = nodeADCNTable.Attributes.GetNamedItem("ValorVCD").Value.Split('-')[1].Trim();
                        nodoRow.Attributes.Append(xAttr);
                    }
                    else
                    {
                        xAttr = xRpta.CreateAttribute("TDoc");
                        xAttr.Value = "";
                        nodoRow.Attributes.Append(xAttr);
                        xAttr = xRpta.CreateAttribute("NDoc");
                        xAttr.Value = "";
                        nodoRow.Attributes.Append(xAttr);
                    }
                }

                // The Producto attribute of the request chooses which capture definitions apply.
                xADCNProducto.LoadXml(getAdicionalesxFondo(
                        xRpta.DocumentElement.SelectSingleNode(sNombrePadre)
                            .Attributes.GetNamedItem("Producto").Value));
                //Ampliando el ADCNProducto para agregarle los datos de las capturas Dinamicas.
                foreach (XmlNode nodeADC in xADCNProducto.DocumentElement.SelectNodes("GRUPO"))
                {
                    foreach (XmlNode nodeADCN in nodeADC.ChildNodes)
                    {
                        // Each ADCN is matched to the VCD whose IdCaptura is TIPO_codigo. For
                        // example, TIPO "CAP" with codigo "5" looks up "CAP_5".
                        System.Xml.XmlNode nodoVCD = xRpta.DocumentElement.SelectSingleNode(sNombrePadre)
                                .SelectSingleNode("VCD[@IdCaptura='" +
                                    nodeADCN.Attributes.GetNamedItem("TIPO").Value + "_" +
                                    nodeADCN.Attributes.GetNamedItem("codigo").Value + "']");
                        // Both branches add Valor, DescripcionV, TDoc and NDoc, so every ADCN in a
                        // group has the same attributes, even when no value was captured.
                        if (nodoVCD == null)
                        {
                            xAttr = xADCNProducto.CreateAttribute("Valor");
                            xAttr.Value = "";
                            nodeADCN.Attributes.Append(xAttr);
                            xAttr = xADCNProducto.CreateAttribute("DescripcionV");
                            xAttr.Value = "";
                            nodeADCN.Attributes.Append(xAttr);
                            xAttr = xADCNProducto.CreateAttribute("TDoc");
                            xAttr.Value = "";
                            nodeADCN.Attributes.Append(xAttr);
                            xAttr = xADCNProducto.CreateAttribute("NDoc");
                            xAttr.Value = "";
                            nodeADCN.Attributes.Append(xAttr);
                        }
                        else
                        {
                            xAttr = xADCNProducto.CreateAttribute("Valor");
                            xAttr.Value = nodoVCD.Attributes.GetNamedItem("ValorVCD").Value;
                            nodeADCN.Attributes.Append(xAttr);
                            xAttr = xADCNProducto.CreateAttribute("DescripcionV");
                            xAttr.Value = nodoVCD.Attributes.GetNamedItem("DescripcionVCD").Value;
                            nodeADCN.Attributes.Append(xAttr);
                            if (nodoVCD.Attributes.GetNamedItem("ValorVCD").Value.Contains("-"))
                            {
                                xAttr = xADCNProducto.CreateAttribute("TDoc");
                                xAttr.Value = nodoVCD.Attributes.GetNamedItem("ValorVCD").Value.Split('-')[0].Trim();
                                nodeADCN.Attributes.Append(xAttr);
                                xAttr = xADCNProducto.CreateAttribute("NDoc");
                                xAttr.Value = nodoVCD.Attributes.GetNamedItem("ValorVCD").Value.Split('-')[1].Trim();
                                nodeADCN.Attributes.Append(xAttr);
                            }
                            else
                            {
                                xAttr = xADCNProducto.CreateAttribute("TDoc");
                                xAttr.Value = "";
                                nodeADCN.Attributes.Append(xAttr);
                                xAttr = xADCNProducto.CreateAttribute("NDoc");
                                xAttr.Value = "";
                                nodeADCN.Attributes.Append(xAttr);
                            }
                        }
                    }
                }

                // Each ESTRUCTURA gets an EST<ID> child with one DATA element per item number. The
                // loop counts from 1 and stops at the first missing number, so items 1, 2 and 4
                // yield DATA 1 and 2 only.
                foreach (XmlNode nodeADCN in xADCNProducto.DocumentElement.SelectNodes("ESTRUCTURA"))
                {
                    string estId = nodeADCN.Attributes.GetNamedItem("ID").Value;
                    bool Continuar = true;
                    int contar = 1;
                    System.Xml.XmlNodeList nodosCtoneo;
                    XmlNode nodoEST = xADCNProducto.CreateElement("EST" + estId);
                    nodeADCN.AppendChild(nodoEST);
                    while (Continuar)
                    {
                        nodosCtoneo = xRpta.DocumentElement.SelectSingleNode(sNombrePadre)
                                          .SelectNodes("VCD[@IdCaptura='EST_" + estId + "_" + contar + "']");
                        if (nodosCtoneo.Count > 0)
                        {
                            System.Xml.XmlNode XmlNodeadcionales = xADCNProducto.CreateElement("DATA");
                            XmlAttribute xAttrX = xADCNProducto.CreateAttribute("Item");
                            xAttrX.Value = contar.ToString();
                            XmlNodeadcionales.Attributes.Append(xAttrX);

                            foreach (XmlNode nodoDataADCN in nodosCtoneo)
                            {
                                // The field description becomes an attribute name, so it must be a
                                // valid XML name or CreateAttribute throws.
                                xAttrX = xADCNProducto.CreateAttribute(nodoDataADCN.Attributes.GetNamedItem("DescripcionVCD").Value);
                                xAttrX.Value = nodoDataADCN.Attributes.GetNamedItem("ValorVCD").Value;
                                XmlNodeadcionales.Attributes.Append(xAttrX);
                            }
                            nodoEST.AppendChild(XmlNodeadcionales);
                            contar = contar + 1;
                        }
                        else
                        {
                            Continuar = false;
                        }
                    }
                }
            }
        }

        /// <summary>
        /// Builds &lt;ADICIONALES&gt; for a product from CaptDinamicasXFondo, taking only rows that
        /// have a group code or a structure code and ordering them by Orden. Rows are gathered into
        /// GRUPO or ESTRUCTURA elements, each holding one ADCN per row, and the product's TEXTOS
        /// are appended. armarXMLAdicionales relies on the TIPO and codigo values to find captured
        /// values.
        /// </summary>
        public string getAdicionalesxFondo(string nombreP)
        {
            conectBD oConBD = new conectBD(gsIdKatios);
            // This local connection string hides the field of the same name and is read again from
            // the shared conectBD.
            string gsConexion = goConectBD.getEmpresaBDat();
            GSQL oGSQL = new GSQL(gsConexion);
            long lError = 0;
            string sError = "";
            // The product name is escaped because it is inserted into both queries.
            string sNombreP = escaparTextoSQL(nombreP);
            string sConsulta = " SELECT * FROM CaptDinamicasXFondo CDF " +
                " LEFT JOIN EstructuraXCapturas EXC ON CDF.ESCodigo =EXC.ESCodigo " +
                " WHERE CDF.idkatios='" + this.gsIdKatios + "' and (not CDF.CDGrupos is null or not CDF.ESCodigo is null) " +
                "and CDF.tipo='" + sNombreP + "' ORDER BY CDF.Orden FOR XML AUTO,TYPE";

            XmlDocument xrptaCaptDin = new XmlDocument();
            xrptaCaptDin = oGSQL.sql_SeleccionRegistrosXML(sConsulta, ref lError, ref sError);
            //Si hay datos organizar los tipos de captura, si no dejar el XML.
            //TABLA
            //ADCN
            //Estructuras
            //GRUPOS Capturas
            XmlDocument oXMLADCN = new XmlDocument();
            oXMLADCN.LoadXml("<ADICIONALES/>");

            System.Xml.XmlNode nodoTmpADCN = null;
            System.Xml.XmlNode nodoX;
            System.Xml.XmlAttribute xAttr;
            // FOR XML AUTO yields one CDF element per row. When a structure was joined, it is
            // nested as an EXC child.
            foreach (XmlNode nodoData in xrptaCaptDin.DocumentElement.ChildNodes)
            {
                // A row with a group code goes to GRUPO even if it also has a structure code. The
                // query guarantees that at least one of the two codes is set.
                if (nodoData.Attributes.GetNamedItem("CDGrupos") != null)
                {
                    string sGrupoCodigo = nodoData.Attributes.GetNamedItem("CDGrupos").Value;
                    string sGrupoNombreTablaRef = String.Empty;
                    if (nodoData.Attributes.GetNamedItem("TABNombre") != null)
                    {
                        sGrupoNombreTablaRef = nodoData.Attributes.GetNamedItem("TABNombre").Value;
                    }
                    // A group seen before is reused, so ADCN elements from several rows share one
                    // GRUPO. Its DESCRIPCION is just the group code.
                    if (oXMLADCN.DocumentElement.SelectSingleNode("GRUPO[@ID='" + sGrupoCodigo + "']") != null)
                    {
                        // El grupo ya existe así que solo lo selecciona
                        nodoTmpADCN = oXMLADCN.DocumentElement.SelectSingleNode("GRUPO[@ID='" + sGrupoCodigo + "']");
                    }
                    else
                    {
                        // Crear el grupo completo
                        nodoTmpADCN = oXMLADCN.CreateElement("GRUPO");
                        xAttr = oXMLADCN.CreateAttribute("DESCRIPCION");
                        xAttr.Value = sGrupoCodigo;
                        nodoTmpADCN.Attributes.Append(xAttr);
                        xAttr = oXMLADCN.CreateAttribute("ID");
                        xAttr.Value = sGrupoCodigo;
                        nodoTmpADCN.Attributes.Append(xAttr);
                        xAttr = oXMLADCN.CreateAttribute("TABNombre");
                        xAttr.Value = sGrupoNombreTablaRef;
                        nodoTmpADCN.Attributes.Append(xAttr);
                        oXMLADCN.DocumentElement.AppendChild(nodoTmpADCN);
                    }

                }
                else if (nodoData.Attributes.GetNamedItem("ESCodigo") != null)
                {
                    string sEstrCodigo = nodoData.Attributes.GetNamedItem("ESCodigo").Value;
                    // A structure row must have a joined EXC with ESLabel and ESMaxRegistros,
                    // which become DESCRIPCION and MREGISTROS.
                    string sEstrDescripcion = nodoData.SelectSingleNode("EXC").Attributes.GetNamedItem("ESLabel").Value;
                    string sEstrMaximo = nodoData.SelectSingleNode("EXC").Attributes.GetNamedItem("ESMaxRegistros").Value;
                    if (oXMLADCN.DocumentElement.SelectSingleNode("ESTRUCTURA[@ID='" + sEstrCodigo + "']") != null)
                    {
                        // La estructura ya existe así que solo lo selecciona
                        nodoTmpADCN = oXMLADCN.DocumentElement.SelectSingleNode("ESTRUCTURA[@ID='" + sEstrCodigo + "']");
                    }
                    else
                    {
                        nodoTmpADCN = oXMLADCN.CreateElement("ESTRUCTURA");
                        xAttr = oXMLADCN.CreateAttribute("ID");
                        xAttr.Value = sEstrCodigo;
                        nodoTmpADCN.Attributes.Append(xAttr);
                        xAttr = oXMLADCN.CreateAttribute("DESCRIPCION");
                        xAttr.Value = sEstrDescripcion;
                        nodoTmpADCN.Attributes.Append(xAttr);
                        xAttr = oXMLADCN.CreateAttribute("MREGISTROS");
                        xAttr.Value = sEstrMaximo;
                        nodoTmpADCN.Attributes.Append(xAttr);
                        oXMLADCN.DocumentElement.AppendChild(nodoTmpADCN);
                    }
                }
                nodoX = oXMLADCN.CreateElement("ADCN");

                xAttr = oXMLADCN.CreateAttribute("TIPO");
                // Nombre is split on '_' into TIPO and codigo. For example, "CAP_5" gives TIPO
                // "CAP" and codigo "5". A name without '_' throws.
                xAttr.Value = nodoData.Attributes.GetNamedItem("Nombre").Value.Split('_').GetValue(0).ToString();
                nodoX.Attributes.Append(xAttr);

                xAttr = oXMLADCN.CreateAttribute("codigo");
                xAttr.Value = nodoData.Attributes.GetNamedItem("Nombre").Value.Split('_').GetValue(1).ToString();
                nodoX.Attributes.Append(xAttr);

                xAttr = oXMLADCN.CreateAttribute("descripcion"); xAttr.Value = nodoData.Attributes.GetNamedItem("Descripcion").Value;
                nodoX.Attributes.Append(xAttr);

                xAttr = oXMLADCN.CreateAttribute("DataT"); xAttr.Value = nodoData.Attributes.GetNamedItem("TipoDato").Value;
                nodoX.Attributes.Append(xAttr);

                if (nodoData.Attributes.GetNamedItem("Opciones") != null)
                {
                    xAttr = oXMLADCN.CreateAttribute("Opciones");
                    xAttr.Value = nodoData.Attributes.GetNamedItem("Opciones").Value;
                    nodoX.Attributes.Append(xAttr);
                }

                if (nodoData.Attributes.GetNamedItem("ComOrd") != null)
                {
                    xAttr = oXMLADCN.CreateAttribute("ComOrd");
                    xAttr.Value = nodoData.Attributes.GetNamedItem("ComOrd").Value;
                    nodoX.Attributes.Append(xAttr);
                }
                if (nodoData.Attributes.GetNamedItem("CapHija") != null)
                {
                    xAttr = oXMLADCN.CreateAttribute("CapHija");
                    xAttr.Value = nodoData.Attributes.GetNamedItem("CapHija").Value;
                    nodoX.Attributes.Append(xAttr);
                }
                if (nodoData.Attributes.GetNamedItem("Accion") != null)
                {
                    xAttr = oXMLADCN.CreateAttribute("Accion");
                    xAttr.Value = nodoData.Attributes.GetNamedItem("Accion").Value;
                    nodoX.Attributes.Append(xAttr);
                }
                if (nodoData.Attributes.GetNamedItem("Habilitado") != null)
                {
                    xAttr = oXMLADCN.CreateAttribute("Habilitado");
                    xAttr.Value = nodoData.Attributes.GetNamedItem("Habilitado").Value;
                    nodoX.Attributes.Append(xAttr);
                }

                // CDRequerido is normalized through int.Parse. For example, "01" becomes "1", a
                // missing value becomes "0", and a non-integer throws.
                xAttr = oXMLADCN.CreateAttribute("CDRequerido");
                if (nodoData.Attributes.GetNamedItem("CDRequerido") != null)
                {
                    xAttr.Value = int.Parse(nodoData.Attributes.GetNamedItem("CDRequerido").Value).ToString();
                }
                else
                {
                    xAttr.Value = "0";
                }
                nodoX.Attributes.Append(xAttr);

                nodoTmpADCN.AppendChild(nodoX);
            }

            // ProductosxFondo.ADICIONALES must be XML text. When its root has children, it must
            // include a TEXTOS element, which is copied into the result.
            sConsulta = " SELECT ADICIONALES FROM ProductosxFondo WHERE IdKatios = '" + this.gsIdKatios + "' AND Nombre ='" + sNombreP + "'";
            xrptaCaptDin = new XmlDocument();
            xrptaCaptDin.LoadXml(oGSQL.sql_SeleccionValor(sConsulta, ref lError, ref sError));
            if (xrptaCaptDin.DocumentElement.HasChildNodes)
            {
                oXMLADCN.DocumentElement.AppendChild(oXMLADCN.ImportNode(xrptaCaptDin.DocumentElement.SelectSingleNode("TEXTOS"), true));
            }

            return oXMLADCN.OuterXml;
        }

        /// <summary>
        /// Persons linked to a request, read by RNPersona for the tenant given as argument rather
        /// than the instance's own.
        /// </summary>
        public XmlDocument empresa_get_PersonaxSol(string isIdSolicitud, string isIdKatios)
        {
            GSQL oGSQL = new GSQL(gsConexion);
            RNPersona oRNPersona = new RNPersona(gsConexion, isIdKatios);
            return oRNPersona.empresa_get_PersonaxSol(isIdSolicitud);
        }

        /// <summary>
        /// isIdUsuario must be "TDoc-NDoc". For example, "3-900" calls get_PersonaxIDGeneralJ("3",
        /// "900"). Text without a hyphen makes ElementAt(1) throw.
        /// </summary>
        public PJuridica empresa_getPersonaJGeneral(string isIdUsuario, string isIdKatios)
        {
            GSQL oGSQL = new GSQL(gsConexion);
            RNPersona ioBDPersona = new RNPersona(gsConexion, isIdKatios);
            return ioBDPersona.get_PersonaxIDGeneralJ(isIdUsuario.Split('-').ToArray().ElementAt(0), isIdUsuario.Split('-').ToArray().ElementAt(1));
        }

        /// <summary>
        /// Same "TDoc-NDoc" split as above, for a natural person through get_PersonaxIDGeneralN.
        /// </summary>
        public PNatural empresa_getPersonaNGeneral(string isIdUsuario, string isIdKatios)
        {
            GSQL oGSQL = new GSQL(gsConexion);
            RNPersona ioBDPersona = new RNPersona(gsConexion, isIdKatios);
            return ioBDPersona.get_PersonaxIDGeneralN(isIdUsuario.Split('-').ToArray().ElementAt(0), isIdUsuario.Split('-').ToArray().ElementAt(1));
        }
    }
}
