/*
 * Handles form documents tied to a request number (NoDoc) for the tenant in gsIdKatios. It decides
 * which DocumentosDefinicion rows apply, creates the document and signer rows, fills the PDF from
 * stored-procedure data or a report, sends and checks one-time codes, and stamps the signer's data
 * into the PDF. Methods that take an optional SqlCommand and GSQL open, commit or roll back, and
 * close their own transaction when given none; otherwise they work inside the caller's.
 * ActualizarDocumentosDigitales drives addDoc or queryDoc, queryDoc feeds udpDoc, and valOTP reads
 * the code that sendOTP stored.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Xml;
using System.Text;
using System.Data;
using System.Diagnostics;
using System.Globalization;
using System.Web;

using System.IO;
using WE8Persistencia;
using WE8Generales;
using RenveRex;
using PrisaDex;
using RestSharp;


using Newtonsoft.Json;
using Newtonsoft.Json.Linq;

using System.Configuration;

using iTextSharp.text;
using iTextSharp.text.pdf;
using ServGenerales.Negocio;

using BitMiracle.LibTiff.Classic;
using System.Drawing.Imaging;
using System.Drawing.Printing;
using System.Runtime.InteropServices;
using WE7CodeBarReader;
using System.Net;
using System.Net.Http.Headers;
using System.Net.Http;

using System.Data.SqlClient;

using Documentos.Models;
using trace = Trace.we7Trace;
using GSQL = WE8Persistencia.GSQL;
using Respuesta = Documentos.Models.Respuesta;
using RNDiario = WE8Generales.RNDiario;




namespace Documentos.Negocio
{
    /// <summary>
    /// Every stored-procedure call and most text queries pass gsIdKatios. The constructor sets all
    /// four fields and nothing reassigns them afterwards, so an instance carries no state from one
    /// method call to the next.
    /// </summary>
    public class RNFrmPdfSign
    {
        private string gsIdKatios;
        /// <summary>
        /// Connection string resolved once at construction. It is used by the methods that build a
        /// GSQL from the field; several other methods resolve a fresh one into a local variable of
        /// the same name.
        /// </summary>
        private string gsConexion;
        /// <summary>
        /// Client address supplied by the caller. getDocSign echoes it in its JSON, and valOTP
        /// writes it to the signer's IP columns and to the stamped PDF fields together with the
        /// current time.
        /// </summary>
        private string gsIpAddress;
        /// <summary>
        /// Only read in the constructor. Methods that need a connection elsewhere create their own
        /// conectBD local.
        /// </summary>
        private conectBD goConectBD;

        /// <summary>
        /// Resolves the connection string here, so any exception from conectBD or getEmpresaBDat
        /// reaches whoever constructs the object, before any method runs.
        /// </summary>
        public RNFrmPdfSign(string isIdKatios, string isIpAddress)
        {
            gsIdKatios = isIdKatios;
            goConectBD = new conectBD(gsIdKatios);
            gsConexion = goConectBD.getEmpresaBDat();
            gsIpAddress = isIpAddress;
        }
        /// <summary>
        /// One element of the PAGADURIAS array in a definition's JCondiciones.
        /// ActualizarDocumentosDigitales compares CodPagaduria, exactly and case-sensitively, with
        /// the request's PGCodigo attribute.
        /// </summary>
        public class Pagaduria
        {
            public string CodPagaduria { get; set; }
        }
        /// <summary>
        /// One element of the OFICINAS array in JCondiciones. CodOficina is compared exactly with
        /// the request's OFCodigo attribute.
        /// </summary>
        public class Oficinas
        {
            public string CodOficina { get; set; }

        }

        /// <summary>
        /// Walks every ACTIVO definition of the tenant. For each one whose JCondiciones fit the
        /// request in xSolicitud, it creates the document through addDoc (bCrea true) or refreshes
        /// it through queryDoc (bCrea false). xSolicitud must hold a SolicitudesxFondo element
        /// whose PGCodigo, OFCodigo and Producto attributes are tested, and a null xSolicitud
        /// throws once a definition's conditions need it. The returned XML reflects only the
        /// definitions query and exceptions; the Respuesta of each addDoc or queryDoc is not copied
        /// into it.
        /// </summary>
        public XmlDocument ActualizarDocumentosDigitales(string sIdSolicitud,bool bCrea, string sJFormulario = null, string sIdDoc= null,XmlDocument xSolicitud=null, SqlCommand oCmdEjecutar=null, GSQL oSQL=null)
        {
            trace.GetInstance.escribir(0, "CrearDocumentosDigitales", "Entro");
            trace.GetInstance.escribir(0, "CrearDocumentosDigitales", "sIdSolicitud: " + sIdSolicitud);
            XmlDocument xRespuesta = new XmlDocument();
            XmlDocument xDocumentos = new XmlDocument();
            long lError = 0;
            string sError = "";
            string sRespuesta = "";
            JObject jCondiciones = new JObject();
            List<Pagaduria> lPagaduria = new List<Pagaduria>(); ;
            List<Oficinas> oOficinas = new List<Oficinas>(); ;

            object obj;
            Respuesta oRespuesta = new Respuesta();
            bool bcerraoSql = false;
            bool btransaccion = false;


            try
            {
              

                // Creates a GSQL only when the caller passed none. bcerraoSql then makes this
                // method close that GSQL on both exit paths.
                if (oSQL == null)
                {
                    oSQL = new GSQL(gsConexion);
                    bcerraoSql = true;
                }

                // Without a caller's command, a new transaction starts here. Every addDoc and
                // queryDoc below receives this same command and GSQL, so all their inserts and
                // updates commit or roll back together at the end of this method.
                if (oCmdEjecutar == null)
                {
                    oCmdEjecutar = oSQL.crearTransaccion(ref lError, ref sError);
                    btransaccion = true;
                }
                // FOR XML AUTO with the DF alias yields RESPUESTA/DF elements carrying IdDoc and
                // JCondiciones as attributes. The loop reads that shape.
                obj = " SELECT IdDoc,JCondiciones FROM DocumentosDefinicion DF WITH(NOLOCK) WHERE idkatios='" + this.gsIdKatios + "' AND Estado='ACTIVO' FOR XML AUTO,TYPE";
               
                xDocumentos = oSQL.sql_SeleccionRegistrosXMLTrx(obj.ToString(), oCmdEjecutar, ref lError, ref sError);

                if (lError == 0)
                {
                    // No DF element means the tenant has no active definition. That is answered as
                    // ERROR 0 with "No Existen Documentos", not as a failure.
                    if (xDocumentos.SelectSingleNode("RESPUESTA/DF")!=null)
                    {
                        // jCondiciones, lPagaduria and oOficinas are declared before this loop and
                        // are only reassigned when a row provides the matching data. A row without
                        // a JCondiciones attribute therefore keeps the values parsed for an
                        // earlier row.
                        foreach (XmlNode nod in xDocumentos.DocumentElement.SelectNodes("DF"))
                        {

                            if (nod.Attributes.GetNamedItem("JCondiciones")!=null)
                            {
                                // JCondiciones must be a JSON object. Text that is malformed or is
                                // an array makes JObject.Parse throw, and the whole call ends in
                                // the 999 answer.
                                jCondiciones = Newtonsoft.Json.Linq.JObject.Parse(nod.Attributes.GetNamedItem("JCondiciones").Value);

                            }

                            if (jCondiciones["PAGADURIAS"] != null)
                            {

                                // PGCodigo belongs to the request, so the same test holds for
                                // every definition. When the attribute is missing, the list is
                                // never loaded and the Find below, which reads that attribute, is
                                // never reached.
                                if (xSolicitud.SelectSingleNode("SolicitudesxFondo/@PGCodigo")!=null)
                                {
                                    lPagaduria = JsonConvert.DeserializeObject<List<Pagaduria>>(jCondiciones["PAGADURIAS"].ToString());
                                }
                              
                            }

                           
                            if (lPagaduria.Count>0)
                            {
                                // Exact string match. A list [{"CodPagaduria":"P01"}] applies only
                                // to a request whose PGCodigo is "P01", not "p01" or "P01 ".
                                Pagaduria oPagaduria = lPagaduria.Find(x => x.CodPagaduria == xSolicitud.SelectSingleNode("SolicitudesxFondo/@PGCodigo").InnerText);
                                if (oPagaduria != null)
                                {
                                    if (bCrea)
                                    {
                                        trace.GetInstance.escribir(0, "CrearDocumentosDigitales", "addDoc: " + nod.Attributes.GetNamedItem("IdDoc").Value);
                                        oRespuesta = addDoc(nod.Attributes.GetNamedItem("IdDoc").Value.Trim(), sIdSolicitud, oCmdEjecutar, oSQL);
                                        trace.GetInstance.escribir(0, "CrearDocumentosDigitales", "addDoc: " + nod.Attributes.GetNamedItem("IdDoc").Value);
                                        trace.GetInstance.escribir(0, "CrearDocumentosDigitales", "sRespuesta: " + sRespuesta);
                                    }
                                    else
                                    {
                                        // In refresh mode every queryDoc call is gated on the last
                                        // Respuesta having Codigo 0. Once one refresh returns a
                                        // nonzero code, such as 1000, the remaining definitions
                                        // are not refreshed in this pass.
                                        if (oRespuesta.Codigo == 0)
                                        {
                                            // Only the definition named by sIdDoc receives the
                                            // caller's form JSON. Every other definition gets
                                            // null, which makes queryDoc rebuild its data from the
                                            // definition's own stored procedure.
                                            if (sIdDoc == nod.Attributes.GetNamedItem("IdDoc").Value.Trim())
                                            {
                                                oRespuesta = queryDoc(nod.Attributes.GetNamedItem("IdDoc").Value.Trim(), sIdSolicitud, sJFormulario, oCmdEjecutar, oSQL);
                                            }
                                            else
                                            {
                                                oRespuesta = queryDoc(nod.Attributes.GetNamedItem("IdDoc").Value.Trim(), sIdSolicitud, null, oCmdEjecutar, oSQL);
                                            }
                                            trace.GetInstance.escribir(0, "CrearDocumentosDigitales", "queryDoc: " + nod.Attributes.GetNamedItem("IdDoc").Value);
                                            trace.GetInstance.escribir(0, "CrearDocumentosDigitales", "lRespuesta: " + oRespuesta.Descripcion.ToString());


                                        }
                                    }

                                }
                            }
                            // OFICINAS is tested like PAGADURIAS, but it only ever leads to
                            // addDoc. In refresh mode a matching office triggers no queryDoc.
                            if (jCondiciones["OFICINAS"] != null)
                            {

                                if (xSolicitud.SelectSingleNode("SolicitudesxFondo/@OFCodigo") != null)
                                {
                                    oOficinas = JsonConvert.DeserializeObject<List<Oficinas>>(jCondiciones["OFICINAS"].ToString());
                                }
                            }


                            if (oOficinas.Count > 0)
                            {
                                Oficinas oOficina = oOficinas.Find(x => x.CodOficina == xSolicitud.SelectSingleNode("SolicitudesxFondo/@OFCodigo").InnerText);
                                if (oOficina != null)
                                {
                                    if (bCrea)
                                    {
                                        trace.GetInstance.escribir(0, "CrearDocumentosDigitales", "addDoc: " + nod.Attributes.GetNamedItem("IdDoc").Value);
                                        oRespuesta = addDoc(nod.Attributes.GetNamedItem("IdDoc").Value.Trim(), sIdSolicitud, oCmdEjecutar, oSQL);
                                        trace.GetInstance.escribir(0, "CrearDocumentosDigitales", "addDoc: " + nod.Attributes.GetNamedItem("IdDoc").Value);
                                        trace.GetInstance.escribir(0, "CrearDocumentosDigitales", "sRespuesta: " + sRespuesta);
                                    }
                                }
                            }
                            // With PRODUCTOS, the definition applies once for each entry whose
                            // Nombre equals the request's Producto after trimming and upper-casing
                            // on both sides, so "libranza " matches "LIBRANZA". When the request
                            // has a Producto, an entry without Nombre makes ToString throw.
                            if (jCondiciones["PRODUCTOS"] != null)
                            {

                                foreach (JObject pro in jCondiciones["PRODUCTOS"])
                                {

                                    if (bCrea && xSolicitud.SelectSingleNode("SolicitudesxFondo/@Producto") != null && pro["Nombre"].ToString().ToUpper().Trim() == xSolicitud.SelectSingleNode("SolicitudesxFondo/@Producto").InnerText.ToUpper().Trim())
                                    {
                                        trace.GetInstance.escribir(0, "CrearDocumentosDigitales", "addDoc: " + nod.Attributes.GetNamedItem("IdDoc").Value);
                                        oRespuesta = addDoc(nod.Attributes.GetNamedItem("IdDoc").Value.Trim(), sIdSolicitud, oCmdEjecutar, oSQL);
                                        trace.GetInstance.escribir(0, "CrearDocumentosDigitales", "addDoc: " + nod.Attributes.GetNamedItem("IdDoc").Value);
                                        trace.GetInstance.escribir(0, "CrearDocumentosDigitales", "sRespuesta: " + sRespuesta);

                                    }
                                    else
                                    {
                                        // queryDoc can run here only in refresh mode. With bCrea
                                        // true, control reaches this else only because the product
                                        // name did not match, and this test repeats that same
                                        // comparison.
                                        if (oRespuesta.Codigo == 0 && xSolicitud.SelectSingleNode("SolicitudesxFondo/@Producto") != null &&  pro["Nombre"].ToString().ToUpper().Trim() == xSolicitud.SelectSingleNode("SolicitudesxFondo/@Producto").InnerText.ToUpper().Trim())
                                        {
                                       

                                            if (sIdDoc == nod.Attributes.GetNamedItem("IdDoc").Value.Trim())
                                            {
                                                oRespuesta = queryDoc(nod.Attributes.GetNamedItem("IdDoc").Value.Trim(), sIdSolicitud, sJFormulario, oCmdEjecutar, oSQL);
                                            }
                                            else
                                            {
                                                oRespuesta = queryDoc(nod.Attributes.GetNamedItem("IdDoc").Value.Trim(), sIdSolicitud, null, oCmdEjecutar, oSQL);
                                            }
                                            trace.GetInstance.escribir(0, "CrearDocumentosDigitales", "queryDoc: " + nod.Attributes.GetNamedItem("IdDoc").Value);
                                            trace.GetInstance.escribir(0, "CrearDocumentosDigitales", "lRespuesta: " + oRespuesta.Descripcion.ToString());

                                        }
                                    }


                                   

                                }
                            }
                            else
                            {
                                // Definitions without PRODUCTOS take this path for every request,
                                // whatever the pagaduria and office checks above decided. They are
                                // created in create mode and refreshed in refresh mode.
                                if (bCrea)
                                {
                                    trace.GetInstance.escribir(0, "CrearDocumentosDigitales", "addDoc: " + nod.Attributes.GetNamedItem("IdDoc").Value);
                                    oRespuesta = addDoc(nod.Attributes.GetNamedItem("IdDoc").Value.Trim(), sIdSolicitud, oCmdEjecutar, oSQL);
                                    trace.GetInstance.escribir(0, "CrearDocumentosDigitales", "addDoc: " + nod.Attributes.GetNamedItem("IdDoc").Value);
                                    trace.GetInstance.escribir(0, "CrearDocumentosDigitales", "sRespuesta: " + sRespuesta);
                                }
                                else
                                {
                                    if (oRespuesta.Codigo == 0 )
                                    {


                                        if (sIdDoc == nod.Attributes.GetNamedItem("IdDoc").Value.Trim())
                                        {
                                            oRespuesta = queryDoc(nod.Attributes.GetNamedItem("IdDoc").Value.Trim(), sIdSolicitud, sJFormulario, oCmdEjecutar, oSQL);
                                        }
                                        else
                                        {
                                            oRespuesta = queryDoc(nod.Attributes.GetNamedItem("IdDoc").Value.Trim(), sIdSolicitud, null, oCmdEjecutar, oSQL);
                                        }
                                        trace.GetInstance.escribir(0, "CrearDocumentosDigitales", "queryDoc: " + nod.Attributes.GetNamedItem("IdDoc").Value);
                                        trace.GetInstance.escribir(0, "CrearDocumentosDigitales", "lRespuesta: " + oRespuesta.Descripcion.ToString());

                                    }
                                }
                            }




                        }
                        // ERROR 0 and OK are written once the loop ends, even when an individual
                        // addDoc or queryDoc returned a nonzero Codigo.
                        xRespuesta.LoadXml("<RESPUESTA><ERROR>0</ERROR><DESCRIPCION>OK</DESCRIPCION></RESPUESTA>");


                    }
                    else
                    {
                        xRespuesta.LoadXml("<RESPUESTA><ERROR>0</ERROR><DESCRIPCION>No Existen Documentos</DESCRIPCION></RESPUESTA>");
                    }
                  
                }
                else
                {
                    // This XML does not survive. The throw below lands in the catch, which
                    // rewrites the answer as ERROR 999 with sError as its description, so the GSQL
                    // code is not returned.
                    xRespuesta.LoadXml("<RESPUESTA><ERROR>" + lError +"</ERROR><DESCRIPCION>" + sError + "</DESCRIPCION></RESPUESTA>");
                    trace.GetInstance.escribir(0, "CrearDocumentosDigitales", "Error:" + sError);
                    throw new Exception(sError);

                }
            }
            catch (Exception err)
            {

                // Parse errors, null attributes and the rethrown query error all end here as ERROR
                // 999 carrying the exception message.
                xRespuesta.LoadXml("<RESPUESTA><ERROR>999</ERROR><DESCRIPCION>"+err.Message+"</DESCRIPCION></RESPUESTA>");
                trace.GetInstance.escribir(0, "CrearDocumentosDigitales", "Error:" + err.Message);

                // Only a transaction opened by this method is rolled back. A caller's transaction
                // is left for the caller to end.
                if (btransaccion)
                {
                    if (oCmdEjecutar != null)
                    {
                        oCmdEjecutar.Transaction.Rollback();
                        oCmdEjecutar.Connection.Close();
                    }

                }
                if (bcerraoSql)
                {
                    oSQL.closeConnection();
                }

                return xRespuesta;
            }

            trace.GetInstance.escribir(0, "CrearDocumentosDigitales", "Salio");

            // The commit happens only for a transaction opened here. With a caller's command, all
            // inserts made through addDoc stay pending until that caller commits.
            if (btransaccion)
            {
                if (oCmdEjecutar != null)
                {
                    oCmdEjecutar.Transaction.Commit();
                    oCmdEjecutar.Connection.Close();
                }

            }
            if (bcerraoSql)
            {
                oSQL.closeConnection();
            }

            return xRespuesta;
        }


        /// <summary>
        /// Creates the DocumentosxNoDoc row for definition sIdDoc and request sNoDoc, plus one
        /// PENDIENTE signer row per FIRMAS entry, or a single titular row when FIRMAS is absent. It
        /// then registers the source PDF under the document's folder through RNDocumentos. It needs
        /// the SYNC setting and the definition, request and person rows; a missing one surfaces as
        /// an exception and returns Codigo 1000. Inserts that report code 2627 do not stop it, so a
        /// repeated call for the same document still reaches the file registration.
        /// </summary>
        public Respuesta addDoc(string sIdDoc, string sNoDoc, SqlCommand oCmdEjecutar = null, GSQL oSQL = null)
        {
            RNDocumentos oRNDoc = new RNDocumentos(this.gsIdKatios);
            Documentos.Models.Respuesta oRespuesta = new Respuesta();
            bool bcerraoSql = false;
            bool btransaccion = false;
            long lError = 0;
            string sError = "";
            string sArchivoReal;
            string sPlantillaOrigen;
            string sProducto;
            string sPath;
            object obj;
            JObject jCondiciones = new JObject();
            WE8Generales.Encripcion enc = new WE8Generales.Encripcion();

            XmlDocument xRespuesta = new XmlDocument();
            XmlDocument xRespuestaSol = new XmlDocument();
            ServGenerales.Negocio.RNReporteBI oRNRep;
            string sQuery;
            JObject jFrm = new JObject();
            XmlDocument xRepxSol = new XmlDocument();
            string sPathTemporal = "";
            string sPathRep = "";
            trace.GetInstance.escribir(0, "addDoc", "Entro IdDoc:" + sIdDoc + " sNoDoc: " + sNoDoc);
            try
            {
                oRNRep = new ServGenerales.Negocio.RNReporteBI(gsIdKatios, "", "");

                if (oSQL == null)
                {
                    oSQL = new GSQL(gsConexion);
                    bcerraoSql = true;
                }

                if (oCmdEjecutar == null)
                {
                    oCmdEjecutar = oSQL.crearTransaccion(ref lError, ref sError);
                    btransaccion = true;
                }
                // SYNC is the root folder placed before Imagenes in the stored Servidor column.
                // Without it the method fails before any insert, rolling back a transaction it
                // opened, and returns Codigo 1000.
                if (System.Configuration.ConfigurationManager.AppSettings["SYNC"] != null)
                {

                    sPath = System.Configuration.ConfigurationManager.AppSettings["SYNC"].ToString();

                }
                else
                {
                    throw new Exception("Falta configurar SYNC");

                }
              

                // Parameters are cleared because the command may be shared and still hold
                // parameters from an earlier stored-procedure call; otherwise they would travel
                // with this text query.
                obj = " SELECT * FROM DocumentosDefinicion WITH(NOLOCK) WHERE idkatios='" + this.gsIdKatios + "' and  IdDoc='" + SqlTexto(sIdDoc) + "'  FOR XML AUTO,TYPE";
                oCmdEjecutar.Parameters.Clear();
                xRespuesta = oSQL.sql_SeleccionRegistrosXMLTrx(obj.ToString(), oCmdEjecutar, ref lError, ref sError);


                // PathPdf, Query, PathAdicionalGestor, JCondiciones and Nombre are read as
                // attributes of the single RESPUESTA/DocumentosDefinicion element. A definition
                // absent from the table throws here.
                sArchivoReal = xRespuesta.SelectSingleNode("RESPUESTA/DocumentosDefinicion").Attributes["PathPdf"].Value;
                sQuery = xRespuesta.SelectSingleNode("RESPUESTA/DocumentosDefinicion").Attributes["Query"].Value;
                // A PathPdf that starts with "@" names a report rather than a file: "@REP1"
                // renders report REP1 into pathBase\TEMP\AddDoc.pdf, and that file becomes the
                // source registered below. Any other PathPdf is itself the source file. An empty
                // PathPdf makes Substring throw.
                if (sArchivoReal.Substring(0, 1) == "@")
                {
                    sPathRep = sArchivoReal.Replace("@", "");
                    sPathTemporal = System.Configuration.ConfigurationManager.AppSettings["pathBase"] + "\\TEMP\\AddDoc.pdf";
                    if (!Directory.Exists(Path.GetDirectoryName(sPathTemporal)))
                    {
                        Directory.CreateDirectory(System.IO.Path.GetDirectoryName(sPathTemporal));
                    }
                    sArchivoReal = sPathTemporal;
                    // The Query column holds a stored-procedure name, called with @IDKATIOS and
                    // @SOLICITUD. Its JSON reaches the report wrapped as {"data": ...}, or as
                    // {"Error": ...} when the procedure fails or returns no rows; RepFromJson is
                    // called in both cases.
                    jFrm = CargaDocJson(sQuery, sNoDoc, oCmdEjecutar, oSQL);


                    xRepxSol = oRNRep.RepFromJson(sPathRep, JObject.FromObject(jFrm), sArchivoReal, null, null);

                }

                sPlantillaOrigen = xRespuesta.SelectSingleNode("RESPUESTA/DocumentosDefinicion").Attributes["PathAdicionalGestor"].Value;
                jCondiciones = Newtonsoft.Json.Linq.JObject.Parse(xRespuesta.SelectSingleNode("RESPUESTA/DocumentosDefinicion").Attributes["JCondiciones"].Value);
                // The trimmed definition Nombre prefixes the stored names. With Nombre "Pagare"
                // and NoDoc "55", the Nombre column becomes "Pagare55" and the registered title
                // "Pagare 55".
                sProducto = xRespuesta.SelectSingleNode("RESPUESTA/DocumentosDefinicion").Attributes["Nombre"].Value;

                sProducto = sProducto.Trim();

                // FOR XML AUTO nests elements in the order the tables appear in the select list,
                // giving RESPUESTA/solicitud/persona/pagaduria/perPag. The attribute checks below
                // leave empty strings when the LEFT JOINs find no pagaduria or contact person.
                sQuery = "SELECT solicitud.idsolicitud, solicitud.Producto, solicitud.tdoc, solicitud.ndoc, persona.celular, persona.email, pagaduria.TDoc, pagaduria.NDoc, perPag.celular, perPag.email ";
                sQuery = sQuery + "FROM SolicitudesxFondo solicitud WITH(NOLOCK) ";
                sQuery = sQuery + "INNER JOIN Personas persona WITH(NOLOCK) ON solicitud.IdKatios=persona.IdKatios AND solicitud.tdoc=persona.tdoc AND solicitud.ndoc=persona.ndoc ";
                sQuery = sQuery + "LEFT JOIN PagaduriaVF pagaduria WITH(NOLOCK) ON solicitud.IdKatios=pagaduria.IdKatios AND solicitud.PGCodigo=pagaduria.CodigoPag ";
                sQuery = sQuery + "LEFT JOIN Personas perPag WITH(NOLOCK) ON SOLICITUD.IdKatios=perPag.IdKatios AND pagaduria.TDoc=perPag.TDoc AND pagaduria.NDoc=perPag.NDoc ";
                sQuery = sQuery + "WHERE solicitud.idkatios='" + this.gsIdKatios + "' AND  solicitud.IdSolicitud='" + SqlTexto(sNoDoc) + "'  FOR XML AUTO,TYPE";
                xRespuestaSol = oSQL.sql_SeleccionRegistrosXMLTrx(sQuery, oCmdEjecutar, ref lError, ref sError);
                // With no SolicitudesxFondo row, sNoDoc is looked up as Ctivo in prstms. That
                // query has no pagaduria joins, so PAGADURIA signer values stay empty. If neither
                // table has the number, reading Producto below throws.
                if (xRespuestaSol.SelectSingleNode("RESPUESTA/solicitud") == null)
                {
                    sQuery = "SELECT solicitud.Ctivo,solicitud.Producto,solicitud.tdoc,solicitud.ndoc,persona.celular,persona.email  ";
                    sQuery = sQuery + "FROM prstms solicitud WITH(NOLOCK) ";
                    sQuery = sQuery + "INNER JOIN Personas persona WITH(NOLOCK) ON solicitud.IdKatios=persona.IdKatios AND solicitud.tdoc=persona.tdoc AND solicitud.ndoc=persona.ndoc ";
                    sQuery = sQuery + "WHERE solicitud.idkatios='" + this.gsIdKatios + "' AND  solicitud.Ctivo='" + SqlTexto(sNoDoc) + "'  FOR XML AUTO,TYPE";
                    xRespuestaSol = oSQL.sql_SeleccionRegistrosXMLTrx(sQuery, oCmdEjecutar, ref lError, ref sError);
                }
                string sSolicitudProducto = xRespuestaSol.SelectSingleNode("RESPUESTA/solicitud").Attributes["Producto"].Value;
                string sTdoc = xRespuestaSol.SelectSingleNode("RESPUESTA/solicitud").Attributes["tdoc"].Value;
                string sNdoc = xRespuestaSol.SelectSingleNode("RESPUESTA/solicitud").Attributes["ndoc"].Value;

                string sCelularTitular = xRespuestaSol.SelectSingleNode("RESPUESTA/solicitud/persona").Attributes["celular"].Value;
                string sEmailTitular = xRespuestaSol.SelectSingleNode("RESPUESTA/solicitud/persona").Attributes["email"].Value;
                string sCelularPagaduria = "";
                string sEmailPagaduria = "";
                string sTdocPagaduria = "";
                string sNdocPagaduria = "";
                if (xRespuestaSol.SelectSingleNode("RESPUESTA/solicitud/persona/pagaduria/@TDoc") != null)
                {
                    sTdocPagaduria = xRespuestaSol.SelectSingleNode("RESPUESTA/solicitud/persona/pagaduria").Attributes["TDoc"].Value;
                }
                if (xRespuestaSol.SelectSingleNode("RESPUESTA/solicitud/persona/pagaduria/@NDoc") != null)
                {
                    sNdocPagaduria = xRespuestaSol.SelectSingleNode("RESPUESTA/solicitud/persona/pagaduria").Attributes["NDoc"].Value;
                }
                if (xRespuestaSol.SelectSingleNode("RESPUESTA/solicitud/persona/pagaduria/perPag/@email") != null)
                {
                    sEmailPagaduria = xRespuestaSol.SelectSingleNode("RESPUESTA/solicitud/persona/pagaduria/perPag").Attributes["email"].Value;
                }
                if (xRespuestaSol.SelectSingleNode("RESPUESTA/solicitud/persona/pagaduria/perPag/@celular") != null)
                {
                    sCelularPagaduria = xRespuestaSol.SelectSingleNode("RESPUESTA/solicitud/persona/pagaduria/perPag").Attributes["celular"].Value;
                }



                // For tenant T1, request product LIB, NoDoc 55 and IdDoc AN, sPathReal reads
                // Producto\\T1\LIB\55\AN\, with a doubled backslash because sRutaProducto starts
                // with one. getDocSign later collapses that pair when it builds its paths.
                string sRutaProducto = "\\" + this.gsIdKatios.Trim() + "\\" + sSolicitudProducto.Trim() + "\\";

                string sServidor = sPath + "\\Imagenes\\" + gsIdKatios + "\\"; // the uploads' folder (Windows took IMAGENES for it)
                string sPathReal = "Producto\\" + sRutaProducto + sNoDoc + "\\" + sIdDoc + "\\";
                string sNombreArchivo = sProducto + sNoDoc;
                string sArchivoDestino = "\\imagenes\\" + gsIdKatios + "\\" + "Producto\\" + sRutaProducto + sNoDoc + "\\" + sIdDoc + "\\" + sProducto.Trim() + " " + sNoDoc.Trim() + ".pdf";

                trace.GetInstance.escribir(0, "addDoc", "sServidor:" + sServidor + " sPath: " + sPathReal + " sArchivoReal " + sArchivoDestino);
                trace.GetInstance.escribir(0, "addDoc", "sPlantillaOrigen:" + sArchivoReal);


                // IdKey is the encrypted text of IdDoc + NoDoc + the day in yyyyMMdd form, with
                // '/', '=' and '{' replaced by '1' and '+' by 'm'. valOTP later reads it back as
                // the token stamped into the PDF and passed to GetLogDocumento.
                string sID = enc.Encrypt((sIdDoc + sNoDoc + DateTime.Now.ToString("yyyy/MM/dd").Replace("/", "")), "ENCRYPTION_KEY_PLACEHOLDER").Replace("/", "1").Replace("=", "1").Replace("{", "1").Replace("+", "m");
                oCmdEjecutar.Parameters.Clear();
                // The document row starts with JFormulario '{}', Codigo '1' and Estado ACTIVO;
                // udpDoc fills JFormulario later. Servidor + Path + Nombre + ".pdf" is the file
                // path that udpDoc and valOTP rebuild from these columns.
                obj = "INSERT INTO DocumentosxNoDoc (IdKatios,IdDoc,NoDoc,FechaCreacion,FechaCierre,JFormulario,Codigo, Estado, Servidor, Path, Nombre, Producto, IdKey) VALUES(";
                obj += "'" + gsIdKatios + "',";
                obj += "'" + SqlTexto(sIdDoc) + "',";
                obj += "'" + SqlTexto(sNoDoc) + "',";
                obj += "'" + DateTime.Now.ToString("yyyy-MM-dd hh:mm:ss") + "',";
                obj += "'',";
                obj += "'{}',";
                obj += "'1',";
                obj += "'ACTIVO',";
                obj += "'" + SqlTexto(sServidor) + "',";
                obj += "'" + SqlTexto(sPathReal) + "',";
                obj += "'" + SqlTexto(sNombreArchivo) + "',";
                obj += "'" + SqlTexto(sSolicitudProducto) + "',";
                obj += "'" + SqlTexto(sID) + "'";
                obj += ")";

                oCmdEjecutar.CommandText = obj.ToString();
                oSQL.SQL_EjecutaSentencia(oCmdEjecutar, ref lError, ref sError);

                // Error code 2627 is let through like success, so the signer inserts and the file
                // registration still run. Any other nonzero code is copied into the Respuesta and
                // thrown, and the catch then replaces it with 1000.
                if (lError != 0 && lError != 2627)
                {
                    oRespuesta.Codigo = lError;
                    oRespuesta.Descripcion = sError;
                    throw new Exception(sError);
                }

                // Each FIRMAS entry is an object whose FIRMA value selects the signer. "TITULAR"
                // uses the request holder and "PAGADURIA" uses the pagaduria contact read above.
                // Any other value inserts a row with empty document and contact fields.
                if (jCondiciones["FIRMAS"] != null)
                {
                    foreach (JObject fir in jCondiciones["FIRMAS"])
                    {
                        string sTdocFirmar = "";
                        string sNdocFirmar = "";
                        string sCelularFirmar = "";
                        string sEmailFirmar = "";
                        switch (fir["FIRMA"].ToString())
                        {
                            case "TITULAR":
                                sTdocFirmar = sTdoc;
                                sNdocFirmar = sNdoc;
                                sCelularFirmar = sCelularTitular;
                                sEmailFirmar = sEmailTitular;
                                break;
                           
                            case "PAGADURIA":
                                sTdocFirmar = sTdocPagaduria;
                                sNdocFirmar = sNdocPagaduria;
                                sCelularFirmar = sCelularPagaduria;
                                sEmailFirmar = sEmailPagaduria;
                                break;
                        }
                        obj = "INSERT INTO DocumentosxNoDocXTercero (";
                        obj += "[IdKatios],";
                        obj += "[IdDoc],";
                        obj += "[NoDoc],";
                        obj += "[Tdoc],";
                        obj += "[NDoc],";
                        obj += "[IdDocNoDocNDoc],";
                        obj += "[FechaFirma],";
                        obj += "[CelularOTP],";
                        obj += "[Celular],";
                        obj += "[CelularValidacion],";
                        obj += "[CelularIP],";
                        obj += "[EmailOTP],";
                        obj += "[Email],";
                        obj += "[EmailValidacion],";
                        obj += "[ImailIP],";
                        obj += "[Orden],";
                        obj += "[Estado])";
                        obj += "VALUES(";
                        obj += "'" + gsIdKatios + "',";
                        obj += "'" + SqlTexto(sIdDoc.Trim()) + "',";
                        obj += "'" + SqlTexto(sNoDoc.Trim()) + "',";
                        obj += "'" + SqlTexto(sTdocFirmar.Trim()) + "',";
                        obj += "'" + SqlTexto(sNdocFirmar.Trim()) + "',";
                        // IdDocNoDocNDoc is the signer's NDoc followed by NoDoc: NDoc "900" and
                        // NoDoc "55" give "90055". ActualizarDocumentosxTercero rebuilds it the
                        // same way.
                        obj += "'" + SqlTexto(sNdocFirmar.Trim() + sNoDoc.Trim()) + "',";
                        obj += "'',";
                        obj += "'',";
                        obj += "'" + SqlTexto(sCelularFirmar) + "',";
                        obj += "'',";
                        obj += "'',";
                        obj += "'',";
                        obj += "'" + SqlTexto(sEmailFirmar) + "',";
                        obj += "'',";
                        obj += "'',";
                        // Orden 1 and Estado PENDIENTE. queryDoc rewrites the PDF only while the
                        // signer is PENDIENTE, valOTP moves the signer to FIRMADO and rchzOTP to
                        // RECHAZADO.
                        obj += "'1',";
                        obj += "'PENDIENTE'";
                        obj += ")";
                        oCmdEjecutar.CommandText = obj.ToString();
                        oSQL.SQL_EjecutaSentencia(oCmdEjecutar, ref lError, ref sError);

                        if (lError != 0 && lError != 2627)
                        {
                            oRespuesta.Codigo = lError;
                            oRespuesta.Descripcion = sError;
                            throw new Exception(sError);
                        }
                    }

                }
                else
                {
                    // Without FIRMAS, a single signer row is created for the request holder, with
                    // the holder's phone and email as OTP destinations.
                    obj = "INSERT INTO DocumentosxNoDocXTercero (";
                    obj += "[IdKatios],";
                    obj += "[IdDoc],";
                    obj += "[NoDoc],";
                    obj += "[Tdoc],";
                    obj += "[NDoc],";
                    obj += "[IdDocNoDocNDoc],";
                    obj += "[FechaFirma],";
                    obj += "[CelularOTP],";
                    obj += "[Celular],";
                    obj += "[CelularValidacion],";
                    obj += "[CelularIP],";
                    obj += "[EmailOTP],";
                    obj += "[Email],";
                    obj += "[EmailValidacion],";
                    obj += "[ImailIP],";
                    obj += "[Orden],";
                    obj += "[Estado])";
                    obj += "VALUES(";
                    obj += "'" + gsIdKatios + "',";
                    obj += "'" + SqlTexto(sIdDoc.Trim()) + "',";
                    obj += "'" + SqlTexto(sNoDoc.Trim()) + "',";
                    obj += "'" + SqlTexto(sTdoc.Trim()) + "',";
                    obj += "'" + SqlTexto(sNdoc.Trim()) + "',";
                    obj += "'" + SqlTexto(sNdoc.Trim() + sNoDoc.Trim()) + "',";
                    obj += "'',";
                    obj += "'',";
                    obj += "'" + SqlTexto(sCelularTitular) + "',";
                    obj += "'',";
                    obj += "'',";
                    obj += "'',";
                    obj += "'" + SqlTexto(sEmailTitular) + "',";
                    obj += "'',";
                    obj += "'',";
                    obj += "'1',";
                    obj += "'PENDIENTE'";
                    obj += ")";
                    oCmdEjecutar.CommandText = obj.ToString();
                    oSQL.SQL_EjecutaSentencia(oCmdEjecutar, ref lError, ref sError);

                    if (lError != 0 && lError != 2627)
                    {
                        oRespuesta.Codigo = lError;
                        oRespuesta.Descripcion = sError;
                        throw new Exception(sError);
                    }


                }
                // Registers the source file, either the PathPdf template or the rendered temporary
                // PDF, for folder sPathReal with the title built above. The shared command and
                // GSQL are passed, so the registration joins the same transaction.
                oRNDoc.insertUpdateArchivoLocalv2(string.Empty, "Producto", sProducto.Trim() + " " + sNoDoc, DateTime.Now.ToString("yyyy/MM/dd", CultureInfo.InvariantCulture), sPathReal, sArchivoReal, "Imagenes", "NINTERNO", ".pdf", string.Empty, DateTime.Now.ToString("yyyy/MM/dd", CultureInfo.InvariantCulture), sNombreArchivo, "PDF FRM", sSolicitudProducto, sNoDoc, "WEB", "1", gsIdKatios, oCmdEjecutar, oSQL);

                trace.GetInstance.escribir(0, "addDoc", "salio IdDoc:" + sIdDoc + " sNoDoc: " + sNoDoc);


                oRespuesta.Descripcion = "Documento Creado";
                oRespuesta.Codigo = 0;
            }
            catch (Exception err)
            {

                // The description carries the first stack frame's position and method. Codigo 1000
                // marks any exception inside addDoc.
                StackFrame stackFrame = (new System.Diagnostics.StackTrace(err)).GetFrame(0);
                string sMensaje = "Error: " + err.Message + ", Linea: " + stackFrame.GetFileLineNumber() + ", " + stackFrame.GetFileColumnNumber() + ". Method: " + stackFrame.GetMethod();
                oRespuesta.Descripcion = sMensaje;
                oRespuesta.Codigo = 1000;

                // Only an owned transaction is rolled back. A caller's transaction stays open for
                // the caller to end.
                if (btransaccion)
                {
                    if (oCmdEjecutar != null)
                    {
                        oCmdEjecutar.Transaction.Rollback();
                        oCmdEjecutar.Connection.Close();
                    }

                }
                if (bcerraoSql)
                {
                    oSQL.closeConnection();
                }
                return oRespuesta;

            }
            if (btransaccion)
            {
                if (oCmdEjecutar != null)
                {
                    oCmdEjecutar.Transaction.Commit();
                    oCmdEjecutar.Connection.Close();
                }

            }
            if (bcerraoSql)
            {
                oSQL.closeConnection();
            }
            return oRespuesta;
        }


        /// <summary>
        /// Returns the stored JFormulario text of one document, or "{}" when sql_SeleccionValor
        /// returns an empty string.
        /// </summary>
        public string getDoc(string sIdDoc, string sNoDoc)
        {
            /**
            Sentencias para Consultar el documento con los datos de los clientes o datos insertados
            Debe retornar el JSON para autocompletar JFormulario
            */

            conectBD goConectBD = new conectBD(gsIdKatios);
            // These locals shadow the fields of the same names, so the connection string is
            // resolved again on every call.
            string gsConexion = goConectBD.getEmpresaBDat();
            GSQL GSQL1 = new GSQL(gsConexion);
            long lError = 0;
            string sError = "";
            object obj = " SELECT JFormulario FROM DocumentosxNoDoc WHERE IdKatios = '" + this.gsIdKatios + "' AND IdDoc ='" + SqlTexto(sIdDoc) + "' AND NoDoc ='" + SqlTexto(sNoDoc) + "'";
            string sRta = GSQL1.sql_SeleccionValor(obj.ToString(), ref lError, ref sError);
            if (sRta=="")
            {
                sRta = "{}";
            }
            
            trace.GetInstance.escribir(2, "getDoc", "salio lsRta:" + sRta);
            trace.GetInstance.escribir(0, "getDoc", "salio IdDoc:" + sIdDoc + " sNoDoc: " + sNoDoc);
            return sRta;


        }


        /// <summary>
        /// Returns the document with its definition's JConfiguracion and each signer's NDoc and
        /// Estado as nested FOR XML AUTO elements, one signer element per DocumentosxNoDocXTercero
        /// row.
        /// </summary>
        public XmlDocument getDocV2(string sIdDoc, string sNoDoc)
        {
            conectBD goConectBD = new conectBD(gsIdKatios);
            string gsConexion = goConectBD.getEmpresaBDat();
            GSQL GSQL1 = new GSQL(gsConexion);
            long lError = 0;
            string sError = "";
            object obj;
            XmlDocument xRta = new XmlDocument();
            obj = "SELECT dn.idkatios, dn.iddoc, dn. nodoc,dn.JFormulario, dnt.NDoc, dnt.Estado, DF.JConfiguracion FROM documentosxNoDoc DN WITH(NOLOCK) " +
                "INNER JOIN DOCUMENTOSDEFINICION DF WITH(NOLOCK) ON DN.IDKATIOS=DF.IDKATIOS AND DN.IDDOC=DF.IDDOC INNER JOIN DocumentosxNoDocXTercero DNT WITH(NOLOCK) ON DNT.IdKatios = DN.IDKATIOS " +
                "and dnt.IdDoc = dn.IdDoc and dnt.NoDoc = dn.NoDoc WHERE dn.IdKatios = '" + this.gsIdKatios + "' AND dn.IdDoc ='" + SqlTexto(sIdDoc) + "' AND dn.NoDoc ='" + SqlTexto(sNoDoc) + "' for xml auto, TYPE";
            xRta = GSQL1.sql_SeleccionRegistrosXMLV2(obj.ToString(), ref lError, ref sError);

            trace.GetInstance.escribir(2, "getDocSign", "salio lsRta:" + xRta.OuterXml);
            trace.GetInstance.escribir(0, "getDocSign", "salio IdDoc:" + sIdDoc + " sNoDoc: " + sNoDoc);
            return xRta;
        }

         /// <summary>
         /// Finds a signer row by phone or email and returns the signing link for it, after
         /// queryDoc has had the chance to refresh the PDF for a PENDIENTE signer. For tenant SHI
         /// only the 'AN' document with the highest NoDoc is taken; for other tenants every match
         /// is selected and the root element is read. Returns an empty string when nothing matches
         /// and throws when URLBase is not configured.
         /// </summary>
         public string searchDocSign(string sId)
        {
            /**
            Sentencia que busca el ultimo documento que fue creado para el doc de Autorizacion
            */

            conectBD goConectBD = new conectBD(gsIdKatios);
            string gsConexion = goConectBD.getEmpresaBDat();
            GSQL GSQL1 = new GSQL(gsConexion);
            long lError = 0;
            string sError = "";
            string sRta = "";
            object obj;
            XmlDocument xRta = new XmlDocument();
            ConvertJson oConvert = new ConvertJson();
            string sURLBase = "";
            Respuesta oRespuesta = new Respuesta();


            if (System.Configuration.ConfigurationManager.AppSettings["URLBase"] != null)
            {

                sURLBase = System.Configuration.ConfigurationManager.AppSettings["URLBase"].ToString();

            }
            else
            {
                throw new Exception("Falta configurar URLBase");

            }

            trace.GetInstance.escribir(0, "searchDocSign", "Entro " + sId);
            if (gsIdKatios == "SHI")
            {
                  obj = " select top 1 * from DocumentosxNoDocxTercero where IdKatios='"+ this.gsIdKatios+"' and  (Celular='"+SqlTexto(sId)+ "' or  Email='" + SqlTexto(sId) + "') and IdDoc='AN'order by NoDoc desc FOR XML AUTO,TYPE";
              

            }else
            {
                obj = " select * from DocumentosxNoDocxTercero where IdKatios='" + this.gsIdKatios + "' and  (Celular='" + SqlTexto(sId) + "' or  Email='" + SqlTexto(sId) + "')   FOR XML AUTO,TYPE";
            }
            trace.GetInstance.escribir(0, "searchDocSign", "Entro " + obj.ToString());
            xRta = GSQL1.sql_SeleccionRegistrosXMLV2(obj.ToString(), ref lError, ref sError);
            sRta = "";
            if (lError == 0 && xRta.OuterXml != "")
            {
                string sIdDoc = xRta.SelectSingleNode("/DocumentosxNoDocxTercero").Attributes["IdDoc"].Value.Trim();
                string sNoDoc = xRta.SelectSingleNode("/DocumentosxNoDocxTercero").Attributes["NoDoc"].Value.Trim();
                string sTdoc = xRta.SelectSingleNode("/DocumentosxNoDocxTercero").Attributes["Tdoc"].Value.Trim();
                string sNdoc = xRta.SelectSingleNode("/DocumentosxNoDocxTercero").Attributes["NDoc"].Value.Trim();
                // queryDoc opens its own transaction here, and its Respuesta is not checked, so a
                // failed refresh still yields the link.
                oRespuesta = queryDoc(sIdDoc,sNoDoc,null,null,null);
                // For tenant T1, IdDoc AN, NoDoc 55, Tdoc 1 and Ndoc 900, the result is URLBase
                // followed by #F/sign-pdf/T1/AN/55/1/900/1. linkSignDoc builds the same route
                // ending in /0.
                sRta = sURLBase + "#F/sign-pdf/" + gsIdKatios + "/" + sIdDoc + "/" + sNoDoc+"/"+sTdoc+"/"+sNdoc+"/1";
            }

            trace.GetInstance.escribir(2, "searchDocSign", "salio lsRta:" + sRta);
            trace.GetInstance.escribir(0, "searchDocSign", "salio IdDoc:" );
            return sRta;

        }


        /**
     Busca un documento para poder ser firmado, retorna un JSON con:

     NArchivo : Nombre del Archivo
     Ruta: Ruta del Documento
     sPath: Ruta en Disco donde estan los archivos 
     Estado: Estado en que se encuentra el proceso de firma
     celular: Toma los ultimos 4 numeros
     nombres: Nombre de la persona que debe firmar el Docuemnto
     eMail: Mail de la persona que debe firmar el Docuemnto
     iP: URI del servidro que esta consultando
     jCondiciones: Json donde estan los parametros para la firma

     */

        public string getDocSign(string sIdDoc, string sNoDoc, string sTdoc, string sNdoc)
        {
            conectBD goConectBD = new conectBD(gsIdKatios);
            string gsConexion = goConectBD.getEmpresaBDat();
            GSQL GSQL1 = new GSQL(gsConexion);
            long lError = 0;
            string sError = "";
            object obj;
            string sJsonDato;
            XmlDocument xRta = new XmlDocument();
            ConvertJson oConvert = new ConvertJson();
            string sURLBase = "";

            if (System.Configuration.ConfigurationManager.AppSettings["URLBase"] != null)
            {

                sURLBase = System.Configuration.ConfigurationManager.AppSettings["URLBase"].ToString();

            }
            else
            {
                throw new Exception("Falta configurar URLBase");

            }

            trace.GetInstance.escribir(0, "getDocSign", "Entro IdDoc:" + sIdDoc + " sNoDoc: " + sNoDoc + " sTdoc: " + sTdoc + " sNDoc: " + sNdoc);

            // Two locations are built. path is a web path under URLBase + imagenes/ + tenant, and
            // ruta is the server path starting at Servidor; both concatenate the trimmed Path and
            // Nombre with ".pdf". FOR XML raw gives one row element per signer matching sNdoc, and
            // only the first is used.
            obj = "select  dn.idkatios, dn.iddoc, dn.nodoc, " +
                "CONCAT('"+sURLBase+ "imagenes/', '" + gsIdKatios + "', '/', rtrim(dn.path), rtrim(dn.nombre), '.pdf') as path, " +
                "CONCAT(rtrim(dn.Servidor), rtrim(dn.path), rtrim(dn.nombre), '.pdf') as ruta," +
                "rtrim(dn.nombre) as NArchivo, " +
                "P.Nombres as Nombres, " +
                " rtrim(dnt.celular) as Celular, " +
                "rtrim(dnt.email) as Email, " +
                " dd.jCondiciones as jCondiciones, " +
                " dnt.estado as Estado " +
                " from DocumentosxNoDoc DN " +
                " inner join DocumentosxNoDocXTercero DNT on dn.idDoc = DNT.iddoc and dn.Nodoc = DNT.NoDoc " +
                " inner join DocumentosDefinicion DD on dD.idDoc = DN.iddoc " +
                "  inner join personas P on p.nDoc = dnt.ndoc and p.tdoc = dnt.tdoc " +
                "  where dn.idkatios='" + this.gsIdKatios + "' and " +
                " dn.Nodoc='" + SqlTexto(sNoDoc) + "' and dn.IdDoc='" + SqlTexto(sIdDoc) + "' and dnt.ndoc='" + SqlTexto(sNdoc) + "' " +
                "FOR XML raw,TYPE";
            trace.GetInstance.escribir(0, "getDocSign", "SQLIdDoc:" + obj.ToString());
            xRta = GSQL1.sql_SeleccionRegistrosXMLV2(obj.ToString(), ref lError, ref sError);

            if (xRta.SelectSingleNode("/row") != null)
            {
                // Stored paths mix separators. The replacements turn " \" into "\", then a doubled
                // backslash into "/", then any remaining backslash into "/". The Path
                // Producto\\T1\LIB\55\AN\ written by addDoc therefore ends as
                // Producto/T1/LIB/55/AN/.
                string sPath = xRta.SelectSingleNode("/row").Attributes["path"].Value;
                sPath = sPath.Replace(" \\", "\\");
                sPath = sPath.Replace("\\\\", "/");
                sPath = sPath.Replace("\\", "/");
                string sRuta = xRta.SelectSingleNode("/row").Attributes["ruta"].Value;
                sRuta = sRuta.Replace(" \\", "\\");
                sRuta = sRuta.Replace("\\\\", "/");
                sRuta = sRuta.Replace("\\", "/");
                string sCelular = xRta.SelectSingleNode("/row").Attributes["Celular"].Value;
                string sNombres = xRta.SelectSingleNode("/row").Attributes["Nombres"].Value;
                string sEstado = xRta.SelectSingleNode("/row").Attributes["Estado"].Value;
                string sNArchivo = xRta.SelectSingleNode("/row").Attributes["NArchivo"].Value;
                // Only the last four digits are shown: "1234567890" becomes "******7890". A value
                // of four characters or fewer is returned unmasked.
                if (sCelular.ToString().Length>4)
                {
                    sCelular = "******" + sCelular.Substring(sCelular.Length - 4);
                }
                string sEmail = xRta.SelectSingleNode("/row").Attributes["Email"].Value;
                string sJCondiciones = xRta.SelectSingleNode("/row").Attributes["jCondiciones"].Value;
                // The JSON is assembled by hand. jCondiciones is inserted as raw JSON, so it
                // arrives as a nested object, while the other values become quoted strings taken
                // as stored. No row gives "{}".
                sJsonDato = "{\"NArchivo\":\"" + sNArchivo + "\"," +
                    "\"Ruta\":\"" + sRuta + "\"," +
                    "\"sPath\":\"" + sPath + "\"," +
                    "\"Estado\":\"" + sEstado + "\"," +

                    "\"celular\":\"" + sCelular + "\"," +
                     "\"nombres\":\"" + sNombres + "\"," +
                      "\"eMail\":\"" + sEmail + "\"," +
                      "\"iP\":\"" + this.gsIpAddress + "\"," +
                     "\"jCondiciones\":" + sJCondiciones + "}";
            }
            else
            {
                sJsonDato = "{}";

            }
            trace.GetInstance.escribir(2, "getDocSign", "salio lsRta:" + sJsonDato);

            trace.GetInstance.escribir(0, "getDocSign", "salio IdDoc:" + sIdDoc + " sNoDoc: " + sNoDoc);
            return sJsonDato;


        }

        /// <summary>
        /// Sends a verification code for signer sNdoc of a document, by SMS when sTipo is "SMS" and
        /// by email otherwise, and saves what valOTP needs in CelularOTP or EmailOTP. For tenant
        /// VCT an external gateway makes and sends the code and only its IdOtp is saved. Other
        /// tenants get a six-digit code made here, sent through RNDiario and saved as is. Returns
        /// ERROR 0, 10003 when the signer has no destination, or 10004 with the message on an
        /// exception.
        /// </summary>
        public XmlDocument sendOTP(string sIdDoc, string sNoDoc, string sTdoc, string sNdoc, string sTipo, string sVerificacion)
        {
            conectBD goConectBD = new conectBD(gsIdKatios);
            string gsConexion = goConectBD.getEmpresaBDat();
            GSQL GSQL1 = new GSQL(gsConexion);
            long lError = 0;
            string sError = "";
            object obj;
            XmlDocument xRtaNoti = new XmlDocument();
            XmlDocument xOTP = new XmlDocument();

            ConvertJson oConvert = new ConvertJson();
            RNDiario oRND = new RNDiario(gsIdKatios);
            string sCampo = "";
            string sCelularOtp = "";
            string sEmailOtp = "";
            string sCodigo = "";
            trace.GetInstance.escribir(0, "sendOTP", "Entro IdDoc:" + sIdDoc + " sNoDoc: " + sNoDoc + " sTdoc: " + sTdoc + " sNDoc: " + sNdoc + " sTipo: " + sTipo + " sVerificacion: " + sVerificacion);

            try
            {

                if (sTipo == "SMS")
                {
                    sCampo = " rtrim(dnt.celular) as Destino ";
                }
                else
                {
                    sCampo = " rtrim(dnt.email) as Destino ";
                }

                // The destination is the signer row's own phone or email, as written by addDoc or
                // ActualizarDocumentosxTercero, not the Personas record.
                obj = "select " + sCampo +
            " from DocumentosxNoDoc DN WITH(NOLOCK) " +
            " inner join DocumentosxNoDocXTercero DNT WITH(NOLOCK) on dn.idDoc = DNT.iddoc and dn.Nodoc = DNT.NoDoc " +
            " where DNT.Nodoc='" + SqlTexto(sNoDoc) + "' and " +
            " DNT.IdDoc='" + SqlTexto(sIdDoc) + "' and " +
            " DNT.nDoc='" + SqlTexto(sNdoc) + "' ";

                string sRta = GSQL1.sql_SeleccionValor(obj.ToString(), ref lError, ref sError);
                trace.GetInstance.escribir(2, "sendOTP", obj.ToString() + "->" + sRta + "->" + sError);
                // A blank destination means nothing is sent and no code is stored, and the caller
                // receives 10003.
                if (sRta.Trim() != "")
                {
                    if (gsIdKatios == "VCT")
                    {
                        Documentos.Models.EnvioOTPPelrizo oOTPPelrizo = new Documentos.Models.EnvioOTPPelrizo();
                        

                        if (sTipo == "SMS")
                        {
                            // EnvioOTPPelrizo carries only the phone or only the email. The
                            // gateway answers with an IdOtp rather than the code. Because
                            // sendOTPPelrizo returns "" on any exception, a failed call stores an
                            // empty IdOtp.
                            oOTPPelrizo.NumeroCelular = sRta;
                            sCelularOtp = sendOTPPelrizo(oOTPPelrizo);
                            sCampo = " CelularOTP='" + sCelularOtp + "' ";
                        }
                        else
                        {
                            oOTPPelrizo.Correo = sRta;
                            sEmailOtp = sendOTPPelrizo(oOTPPelrizo);
                            sCampo = " EmailOTP='" + sEmailOtp + "' ";
                        }
                    }
                    else
                    {
                        // The code is "9" followed by five digits. NumeroAleatorio(99999) gives 0
                        // to 99998, so 42 becomes "900042" and the largest code is "999998"; every
                        // code has six characters and starts with 9.
                        sCodigo = "9" + NumeroAleatorio(99999).ToString("00000");

                        trace.GetInstance.escribir(2, "sendOTP", "ENVIA MENSAJE");
                        // Builds the email body from the tenant's MailOTP.xsl. The code travels in
                        // the LINK element, the signer's NDoc in NOMBRES and the IdDoc in
                        // NDOCUMENTO of the XML handed to the stylesheet.
                        string sLink = armarHtmlLinkDoc("MailOTP", sCodigo, sNdoc, sIdDoc);


                        if (sTipo == "SMS")
                        {
                            // The SMS text embeds the code in plain form. The last argument is
                            // IdDoc joined to NoDoc.
                            xRtaNoti = oRND.AddDiarioNotificacion(sTdoc, sNdoc, "6901", sRta, "Código de verificación Firma Documento: " + sCodigo, "SMSVERIFICACION", null, null, "1", "", sIdDoc + sNoDoc);
                            sCampo = " CelularOTP='" + sCodigo + "' ";
                        }
                        else
                        {
                            // The email uses notification setting MAILVERIFICACION, except
                            // VLPCORREOS for tenant VLP and SLXCORREOS for tenant SLX.
                            string sConfigNotificacion = "MAILVERIFICACION";
                            if (gsIdKatios == "VLP")
                            {
                                sConfigNotificacion = "VLPCORREOS";
                            }
                            if (gsIdKatios == "SLX")
                            {
                                sConfigNotificacion = "SLXCORREOS";
                            }
                            
                            xRtaNoti = oRND.AddDiarioNotificacion(sTdoc, sNdoc, "6901", sRta, false, "Código de verificación Firma Documento: " + sCodigo, "", sConfigNotificacion, sLink, null, null, "", "", "1", "", sIdDoc+ sNoDoc);
                            sCampo = " EmailOTP='" + sCodigo + "' ";
                        }

                        trace.GetInstance.escribir(2, "sendOTP", "Actualiza tabla");
                    }
                    // The column assignment built above becomes the SET clause. A new send
                    // overwrites the earlier value, so only the most recent code can validate.
                    obj = "update DocumentosxNoDocxTercero set " + sCampo + "  WHERE IdKatios = '" + this.gsIdKatios + "' AND IdDoc ='" + SqlTexto(sIdDoc) + "' AND NoDoc ='" + SqlTexto(sNoDoc) + "' AND NDoc ='" + SqlTexto(sNdoc) + "'";
                    // The update result is not checked; ERROR 0 follows regardless.
                    sRta = GSQL1.sql_SeleccionValor(obj.ToString(), ref lError, ref sError);
                    
                    GSQL1.closeConnection();
                    xOTP.LoadXml("<RESPUESTA><ERROR>0</ERROR >" +
                        "<DESCRIPCION></DESCRIPCION >" +
                        "</RESPUESTA>");
                }
                else
                {

                    trace.GetInstance.escribir(2, "sendOTP", "No Encontro Correo o Celular");


                    xOTP.LoadXml("<RESPUESTA><ERROR>10003</ERROR>" +
                       "<DESCRIPCION>No Email o Celular a Enviar </DESCRIPCION>" +
                       "</RESPUESTA>");
                }





            }
            catch (Exception err)
            {
                xOTP.LoadXml("<RESPUESTA><ERROR>10004</ERROR>" +
                       "<DESCRIPCION>" + err.Message + "</DESCRIPCION>" +
                       "</RESPUESTA>");

                GSQL1.closeConnection();
            }
            GSQL1.closeConnection();
            trace.GetInstance.escribir(2, "getDocSign", "salio lsRta:" + xOTP.OuterXml);

            trace.GetInstance.escribir(0, "getDocSign", "salio IdDoc:" + sIdDoc + " sNoDoc: " + sNoDoc);
            return xOTP;


        }

        /// <summary>
        /// Posts oEnvioOTP as JSON to the gateway URL from urlGatewayTCF, or a built-in default,
        /// and returns Entidad.IdOtp from the reply. Any failure, including a reply without Entidad
        /// or IdOtp, yields an empty string.
        /// </summary>
        public string sendOTPPelrizo(object oEnvioOTP)
        {
            string sCodOtp = "";

            try
            {

                string strurlGatewayTCF = "https://gateway.example/Gateway/Gateway/@Metodo/@CodSRV/PRD";
                if (System.Configuration.ConfigurationManager.AppSettings["urlGatewayTCF"] != null)
                {
                    strurlGatewayTCF = System.Configuration.ConfigurationManager.AppSettings["urlGatewayTCF"].ToString();
                }

                // The URL is a template whose last segments are @Metodo/@CodSRV/PRD; they become
                // EjecutarPost/22/PRD, and service 22 is the send.
                strurlGatewayTCF = strurlGatewayTCF.Replace("@CodSRV", "22");
                strurlGatewayTCF = strurlGatewayTCF.Replace("@Metodo", "EjecutarPost");

                JObject jEnviaOTPPelrizo = CallWebRequestPOST(strurlGatewayTCF, oEnvioOTP, "");

                sCodOtp = jEnviaOTPPelrizo["Entidad"]["IdOtp"].ToString();
            }
            catch (Exception)
            {

                return "";

            }
            return sCodOtp;

        }

        /// <summary>
        /// Same gateway call as sendOTPPelrizo but with service 21. Returns Entidad.resultadoOtp,
        /// which valOTP compares with "OK", or an empty string on any failure, which valOTP then
        /// treats as an invalid code.
        /// </summary>
        public string valOTPPelrizo(object ovalOTP)
        {


            string value = "";

            try
            {

                string strurlGatewayTCF = "https://gateway.example/Gateway/Gateway/@Metodo/@CodSRV/PRD";
                if (System.Configuration.ConfigurationManager.AppSettings["urlGatewayTCF"] != null)
                {
                    strurlGatewayTCF = System.Configuration.ConfigurationManager.AppSettings["urlGatewayTCF"].ToString();
                }

                strurlGatewayTCF = strurlGatewayTCF.Replace("@CodSRV", "21");
                strurlGatewayTCF = strurlGatewayTCF.Replace("@Metodo", "EjecutarPost");

                JObject jEnviaOTPPelrizo = CallWebRequestPOST(strurlGatewayTCF, ovalOTP, "");

                value = jEnviaOTPPelrizo["Entidad"]["resultadoOtp"].ToString();
            }
            catch (Exception)
            {

                return "";

            }
            return value;

        }

        /// <summary>
        /// Lists every AcroForm field of the PDF as "name":"value" pairs, each followed by a comma
        /// and with no enclosing braces. Fields A=1 and B=2 give "A":"1","B":"2",.
        /// </summary>
        private string GetJsonPdf(string PdfFile)
        {

            string sJson = "";

            string sKey = "";

            PdfReader reader = new PdfReader(PdfFile);

            StringBuilder sbJson = new StringBuilder();

            foreach (KeyValuePair<string, iTextSharp.text.pdf.AcroFields.Item> kvp in reader.AcroFields.Fields)

            {

                sKey = kvp.Key;

                sbJson.Append("\"" + sKey + "\":\"" + reader.AcroFields.GetField(sKey) + "\"" + ",");

            }
            sJson = sbJson.ToString();
            return sJson;


        }



        public XmlDocument CargaDoc(string sStoredName, string sNoDoc, SqlCommand oCmdEjecutar = null, GSQL oSQL = null)
        {
            XmlDocument xRespuesta;
            long lError = 0;
            string sError = "";
            bool bcerraoSql = false;
            bool btransaccion = false;
            try
            {

                if (oSQL == null)
                {
                    oSQL = new GSQL(this.gsConexion);
                    bcerraoSql = true;
                }

                if (oCmdEjecutar == null)
                {
                    oCmdEjecutar = oSQL.crearTransaccion(ref lError, ref sError);
                    btransaccion = true;
                }

                SqlParameter oPrm;
                // The command may be shared with the caller, so earlier parameters are removed
                // before this procedure's two are added.
                oCmdEjecutar.Parameters.Clear();
                oCmdEjecutar.CommandType = CommandType.StoredProcedure;
                oCmdEjecutar.CommandText = sStoredName;
                oPrm = oCmdEjecutar.Parameters.Add("@IDKATIOS", SqlDbType.VarChar);
                oPrm.Value = this.gsIdKatios;
                oPrm = oCmdEjecutar.Parameters.Add("@SOLICITUD", SqlDbType.VarChar);
                oPrm.Value = sNoDoc;
                xRespuesta = oSQL.sql_SeleccionRegistrosXMLExplicit(oCmdEjecutar, ref lError, ref sError, false, false);

              

                if (lError != 0)
                {
                    throw new Exception(sError);
                }


            }
            catch (Exception err)
            {
                lError = lError == 0 ? 9999 : lError;
                xRespuesta = new XmlDocument();
                xRespuesta.LoadXml("<RESPUESTA><ERROR>" + lError + "</ERROR><DESCRIPCION>" + err.Message + "</DESCRIPCION></RESPUESTA>");
              
                if (btransaccion)
                {
                    if (oCmdEjecutar != null)
                    {
                        oCmdEjecutar.Transaction.Rollback();
                        oCmdEjecutar.Connection.Close();
                    }

                }
                if (bcerraoSql)
                {
                    oSQL.closeConnection();
                }

                return xRespuesta;
            }

            if (btransaccion)
            {
                if (oCmdEjecutar != null)
                {
                    oCmdEjecutar.Transaction.Commit();
                    oCmdEjecutar.Connection.Close();
                }

            }
            if (bcerraoSql)
            {
                oSQL.closeConnection();
            }

            return xRespuesta;
        }


        /// <summary>
        /// Same procedure call as CargaDoc, but returns JSON. It gives {"data": parsed result} when
        /// rows come back, {"Error": "No data found"} when none do, and {"Error": message} on an
        /// exception. The procedure must emit JSON text in its first column.
        /// </summary>
        public JObject CargaDocJson(string sStoredName, string sNoDoc, SqlCommand oCmdEjecutar = null, GSQL oSQL = null)
        {
            JObject Respuesta = new JObject();
            long lError = 0;
            string sError = "";
            bool bcerraoSql = false;
            bool btransaccion = false;
            try
            {

                if (oSQL == null)
                {
                    oSQL = new GSQL(this.gsConexion);
                    bcerraoSql = true;
                }

                if (oCmdEjecutar == null)
                {
                    oCmdEjecutar = oSQL.crearTransaccion(ref lError, ref sError);
                    btransaccion = true;
                }

                SqlParameter oPrm;
                oCmdEjecutar.Parameters.Clear();
                oCmdEjecutar.CommandType = CommandType.StoredProcedure;
                oCmdEjecutar.CommandText = sStoredName;
                oPrm = oCmdEjecutar.Parameters.Add("@IDKATIOS", SqlDbType.VarChar);
                oPrm.Value = this.gsIdKatios;
                oPrm = oCmdEjecutar.Parameters.Add("@SOLICITUD", SqlDbType.VarChar);
                oPrm.Value = sNoDoc;
                oSQL.sql_EjecutaSPQuery(oCmdEjecutar, ref lError, ref sError);

                SqlDataReader rs = oCmdEjecutar.ExecuteReader();
                if (lError != 0)
                    throw new Exception("Error en comando: " + sError);

                if (rs.HasRows)
                {
                    string jsonString = "";

                    // Column 0 of all rows is joined before parsing, so JSON text returned in
                    // several row chunks parses as one document. Chunks '[{"a":' and '1}]' give
                    // [{"a":1}].
                    while (rs.Read())
                        jsonString += rs.GetString(0);

                    Respuesta["data"] = JToken.Parse(jsonString);
                }
                else Respuesta["Error"] = "No data found";

                // The reader is closed before returning because the caller may reuse the same
                // command. A connection cannot run another statement while a reader is open on it,
                // unless multiple active result sets are enabled.
                rs.Close();
                trace.GetInstance.escribir(0, "getSolicitudV2: RN", "Sale");

             



            }
            catch (Exception err)
            {
                lError = lError == 0 ? 9999 : lError;
                Respuesta["Error"] = err.Message;

                if (btransaccion)
                {
                    if (oCmdEjecutar != null)
                    {
                        oCmdEjecutar.Transaction.Rollback();
                        oCmdEjecutar.Connection.Close();
                    }

                }
                if (bcerraoSql)
                {
                    oSQL.closeConnection();
                }

                return Respuesta;
            }

            if (btransaccion)
            {
                if (oCmdEjecutar != null)
                {
                    oCmdEjecutar.Transaction.Commit();
                    oCmdEjecutar.Connection.Close();
                }

            }
            if (bcerraoSql)
            {
                oSQL.closeConnection();
            }

            return Respuesta;
        }


        /// <summary>
        /// Recomputes the form data of one document and hands it to udpDoc only while the first
        /// signer returned by SP_QueryDoc is PENDIENTE. For report definitions the data is the
        /// procedure's JSON and sJFormulario is ignored. For PDF definitions a given sJFormulario
        /// replaces the procedure data entirely. Returns the udpDoc result, an untouched Respuesta
        /// when nothing was updated, or Codigo 1000 with the message.
        /// </summary>
        public Respuesta queryDoc(string sIdDoc, string sNoDoc, string sJFormulario=null, SqlCommand oCmdEjecutar = null, GSQL oSQL = null)
        {
            /**
            Consulta el Documento; si el tercero esta en estado PENDIENTE vuelve a tomar los datos del SP
            y actualiza el json del documento con los ultimos datos
            */

            trace.GetInstance.escribir(0, "queryDoc", "Entro sIdDoc:" + sIdDoc + " sNodoc:" + sNoDoc);


            RNDocumentos oRNDoc = new RNDocumentos(this.gsIdKatios);
            ConvertJson oConvert = new ConvertJson();
            bool bcerraoSql = false;
            bool btransaccion = false;
            Respuesta oRespuesta = new Respuesta();
            long lError = 0;
            string sError = "";
            object obj;
            XmlDocument xCamposSol = new XmlDocument();
            XmlDocument xDocumentoDef = new XmlDocument();
            XmlDocument xSolicitud = new XmlDocument();
            string sJDoc = "";
            string sArchivoReal = "";
            string sPlantillaOrigen = "";
            bool bMrt = false;
          
            try
            {
                if (oSQL == null)
                {
                    oSQL = new GSQL(this.gsConexion);
                    bcerraoSql = true;
                }

                if (oCmdEjecutar == null)
                {
                    oCmdEjecutar = oSQL.crearTransaccion(ref lError, ref sError);
                    btransaccion = true;
                }

                SqlParameter oPrm;
                oCmdEjecutar.Parameters.Clear();
                oCmdEjecutar.CommandType = CommandType.StoredProcedure;
                oCmdEjecutar.CommandText = "SP_QueryDoc";
                oPrm = oCmdEjecutar.Parameters.Add("@IDKATIOS", SqlDbType.VarChar);
                oPrm.Value = this.gsIdKatios;
                oPrm = oCmdEjecutar.Parameters.Add("@IDDOC", SqlDbType.VarChar);
                oPrm.Value = sIdDoc;
                oPrm = oCmdEjecutar.Parameters.Add("@SNODOC", SqlDbType.VarChar);
                oPrm.Value = sNoDoc;
                // The SP_QueryDoc result is only used for the signer Estado checked further down.
                xSolicitud = oSQL.sql_SeleccionRegistrosXMLExplicit(oCmdEjecutar, ref lError, ref sError, false, false);



                obj = " SELECT * FROM DocumentosDefinicion WHERE idkatios='" + this.gsIdKatios + "' and  IdDoc='" + SqlTexto(sIdDoc) + "'  FOR XML AUTO,TYPE";

                xDocumentoDef = oSQL.sql_SeleccionRegistrosXMLTrx(obj.ToString(), oCmdEjecutar, ref lError, ref sError);


                



                string sQuery = xDocumentoDef.SelectSingleNode("RESPUESTA/DocumentosDefinicion").Attributes["Query"].Value.Trim();
                sArchivoReal = xDocumentoDef.SelectSingleNode("RESPUESTA/DocumentosDefinicion").Attributes["PathPdf"].Value.Trim();

                // The "@" prefix has the same meaning as in addDoc. An empty PathPdf throws here
                // and ends as Codigo 1000.
                if (sArchivoReal.Substring(0, 1) == "@")
                {
                    sPlantillaOrigen = sArchivoReal.Replace("@", "");
                    // The whole CargaDocJson object, including its data or Error wrapper, becomes
                    // the JSON that udpDoc passes to the report.
                    sJDoc = CargaDocJson(sQuery, sNoDoc, oCmdEjecutar, oSQL).ToString();
                    bMrt = true;
                }
                else
                {
                    xCamposSol = CargaDoc(sQuery, sNoDoc, oCmdEjecutar, oSQL);

                    // Only the row object is kept: {"RESPUESTA":{"row":X}} leaves X. udpDoc writes
                    // each property of X into the PDF field with the same name.
                    sJDoc = oConvert.convertXMLToJson(xCamposSol);
                    JObject jObHija = new JObject();
                    if (sJFormulario != null)
                    {
                        sJDoc = sJFormulario;
                    }
                    else
                    {
                        jObHija = JObject.Parse(sJDoc);
                        sJDoc = jObHija["RESPUESTA"]["row"].ToString();
                    }

                }

              

                // A missing signer element makes Value throw and ends as Codigo 1000. Any Estado
                // other than PENDIENTE, such as FIRMADO or RECHAZADO, leaves the document
                // untouched.
                if (xSolicitud.SelectSingleNode("/RESPUESTA/DocumentosxNoDocXTercero/@Estado").Value == "PENDIENTE")
                {
                    oRespuesta = udpDoc(sIdDoc, sNoDoc, sJDoc, oCmdEjecutar, oSQL, bMrt, sPlantillaOrigen);
                }
                trace.GetInstance.escribir(2, "queryDoc", "sRespuesta:" + sJDoc);
                trace.GetInstance.escribir(0, "queryDoc", "Salio");
            }
            catch (Exception ex)
            {
                oRespuesta.Descripcion = ex.Message;
                oRespuesta.Codigo = 1000;

                // btransaccion is set only after crearTransaccion returned a command, so rolling
                // back here touches only this method's own transaction.
                if (btransaccion)
                {
                    oCmdEjecutar.Transaction.Rollback();
                    oCmdEjecutar.Connection.Close();
                }

                if (bcerraoSql)
                {
                    oSQL.closeConnection();
                }

                return oRespuesta;
            }

            if (btransaccion)
            {
                oCmdEjecutar.Transaction.Commit();
                oCmdEjecutar.Connection.Close();
            }

            if (bcerraoSql)
            {
                oSQL.closeConnection();
            }
            return oRespuesta;

        }

        /// <summary>
        /// Copies the holder's current Personas data, found through the request's TDoc and NDoc,
        /// into the request's signer rows: Tdoc, NDoc, Celular, Email, and IdDocNoDocNDoc rebuilt
        /// as NDoc + IdSolicitud. Signer rows are matched by tenant and NoDoc only, so every signer
        /// row of the request receives the holder's data. Returns what sql_SeleccionValor gives for
        /// the update, or an empty string on an exception.
        /// </summary>
        public string ActualizarDocumentosxTercero(string sIdsolicitud)
        {
            try
            {
                conectBD goConectBD = new conectBD(gsIdKatios);
                string gsConexion = goConectBD.getEmpresaBDat();
                GSQL GSQL1 = new GSQL(gsConexion);
                long lError = 0;
                string sError = "";
                object obj;
                obj = "UPDATE DT SET DT.Tdoc=PER.TDoc, DT.NDoc=PER.NDoc, DT.IdDocNoDocNDoc=PER.NDoc + SXF.IdSolicitud, DT.Celular=PER.Celular,DT.Email=PER.Email";
                obj += " FROM SolicitudesxFondo SXF WITH(NOLOCK)";
                obj += " INNER JOIN Personas PER WITH(NOLOCK) ON SXF.IdKatios = PER.IdKatios AND SXF.TDoc = PER.TDoc AND SXF.NDoc = PER.NDoc";
                obj += " INNER JOIN DocumentosxNoDocXTercero DT WITH(NOLOCK) ON SXF.IdKatios = DT.IdKatios AND DT.NoDoc = SXF.IdSolicitud";
                obj += " WHERE SXF.IdKatios = '" + this.gsIdKatios + "'";
                obj += " AND SXF.IdSolicitud ='" + SqlTexto(sIdsolicitud) + "'";
                string sRta = GSQL1.sql_SeleccionValor(obj.ToString(), ref lError, ref sError);
                return sRta;
            }
            catch (Exception)
            {
                return "";
            }
        }


        /// <summary>
        /// Checks submitted form JSON against the Validaciones rules that SP_GetConfiguracionDoc
        /// returns for the document. The rules text must be a JSON object holding a Validaciones
        /// array. Returns validarCampos' result, or the fresh Respuesta when the configuration call
        /// failed or no rules exist. Malformed form JSON throws to the caller, since nothing here
        /// catches.
        /// </summary>
        public Respuesta  validacionDoc(string sIdDoc, string sNoDoc, string sJformulario)
        {
            Respuesta oRespuesta = new Respuesta();
            JObject jDocumento = new JObject();
            XmlDocument xRep = new XmlDocument();

            conectBD goConectBD = new conectBD(gsIdKatios);
            string gsConexion = goConectBD.getEmpresaBDat();
            GSQL loSQL = new GSQL(gsConexion);

            xRep = GetConfiguracionDoc(sIdDoc, sNoDoc);
            if (xRep.SelectSingleNode("/RESPUESTA/ERROR") == null)
            {
                jDocumento = JObject.Parse(sJformulario);
                if (xRep.SelectSingleNode("/RESPUESTA/Documentos/Validaciones") != null)
                {
                    if (xRep.SelectSingleNode("/RESPUESTA/Documentos/Validaciones").InnerText != "")
                    {
                        JObject jValidaciones = new JObject();
                        jValidaciones = JObject.Parse(xRep.SelectSingleNode("/RESPUESTA/Documentos/Validaciones").InnerText);
                        oRespuesta = validarCampos(jValidaciones, jDocumento, loSQL, sNoDoc);
                    }
                }

            }

            return oRespuesta;
        }

        /// <summary>
        /// Rebuilds a document's stored PDF from form JSON, saves the resulting field map in
        /// JFormulario, runs the definition's StoredUp procedure with it and registers the new
        /// file. Report definitions (bMrt) render report codReporte from the JSON. PDF definitions
        /// start from the blank template Servidor + xFirmar\ + IdDoc + .pdf, copy every field of
        /// the current file into it, then overlay the JSON. Nothing here catches, so file and PDF
        /// errors reach the caller.
        /// </summary>
        public Respuesta udpDoc(string sIdDoc, string sNoDoc, string sJformulario, SqlCommand oCmdEjecutar = null, GSQL oSQL = null, bool bMrt = false, string codReporte = "")
        {
            /**
            Valida si el documento que se le esta a actualizar existe y actualiza los archivos
            */
            conectBD goConectBD = new conectBD(gsIdKatios);

            string gsConexion = goConectBD.getEmpresaBDat();
            trace.GetInstance.escribir(0, "udpDoc", "Entro IdDoc:" + sIdDoc + " sNoDoc: " + sNoDoc);
            trace.GetInstance.escribir(2, "udpDoc", "sJformulario: " + sJformulario);

            RNDocumentos oRNDoc = new RNDocumentos(this.gsIdKatios);
            Respuesta oRespuesta = new Respuesta();
            JObject jDocumento = new JObject();
            bool bcerraoSql = false;
            bool btransaccion = false;
            long lError = 0;
            string sError = "";
            object obj;
            string sJNuevo = "";
            int iComa = 1;
            XmlDocument xConfigDoc = new XmlDocument();
            ServGenerales.Negocio.RNReporteBI oRNRep;
            XmlDocument xRepxSol = new XmlDocument();


            // Given a caller's command and GSQL, this method works inside that transaction and
            // leaves the commit to the caller.
            if (oSQL == null)
            {
                oSQL = new GSQL(this.gsConexion);
                bcerraoSql = true;
            }

            if (oCmdEjecutar == null)
            {
                oCmdEjecutar = oSQL.crearTransaccion(ref lError, ref sError);
                btransaccion = true;
            }

            oRNRep = new ServGenerales.Negocio.RNReporteBI(gsIdKatios, "", "");
            



            // The configuration is read on the same command. When it reports an error or has no
            // Documentos element, no file or row is changed.
            xConfigDoc = GetConfiguracionDoc(sIdDoc, sNoDoc, oCmdEjecutar, oSQL);
            if (xConfigDoc.SelectSingleNode("/RESPUESTA/ERROR") == null && xConfigDoc.SelectSingleNode("/RESPUESTA/Documentos") != null)
            {
                string sServidor = xConfigDoc.SelectSingleNode("/RESPUESTA/Documentos/Servidor").InnerText.Trim();
                string sRuta = xConfigDoc.SelectSingleNode("/RESPUESTA/Documentos/Path").InnerText.Trim();
                string sArchivo = xConfigDoc.SelectSingleNode("/RESPUESTA/Documentos/Nombre").InnerText.Trim();
                string sProducto = xConfigDoc.SelectSingleNode("/RESPUESTA/Documentos/Producto").InnerText.Trim();
                string sStoredUpdate = xConfigDoc.SelectSingleNode("/RESPUESTA/Documentos/StoredUp").InnerText.Trim();
                // Servidor + Path + Nombre + ".pdf" is the current stored file, the same path
                // addDoc's columns describe.
                string sArchivoReal = sServidor + sRuta + sArchivo + ".pdf";

                jDocumento = JObject.Parse(sJformulario);
                trace.GetInstance.escribir(1, "udpDoc", "Abre Documento desde Gestor");

                string sPathTemporal = System.Configuration.ConfigurationManager.AppSettings["pathBase"] + "\\TEMP\\PDF\\";
                // The temporary name is tenant + IdDoc + NoDoc, such as T1AN55.pdf under
                // pathBase\TEMP\PDF. That file is what gets registered below.
                string sArchivoTemporal = sPathTemporal + gsIdKatios + sIdDoc.Trim() + sNoDoc.Trim() + ".pdf";
                if (!Directory.Exists(sPathTemporal))
                {
                    Directory.CreateDirectory(sPathTemporal);
                }
                // With bMrt no field JSON is built, so sJNuevo stays empty and JFORMULARIO is
                // saved as "{}".
                if (bMrt)
                {
                    xRepxSol = oRNRep.RepFromJson(codReporte, JObject.Parse(sJformulario), sArchivoTemporal, oCmdEjecutar, oSQL);
                }
                else
                {
                    PdfReader reader = new PdfReader(sServidor + "xFirmar\\" + sIdDoc + ".pdf");
                    PdfReader reader1 = new PdfReader(sArchivoReal);
                    FileStream oTemporal = new FileStream(sArchivoTemporal, FileMode.Create);
                    PdfStamper stamper = new PdfStamper(reader, oTemporal);

                    trace.GetInstance.escribir(1, "udpDoc", "Actualiza Recorriendo JSON");
                    AcroFields oFormOrigen = stamper.AcroFields;
                    AcroFields fields1 = reader1.AcroFields;
                    string sKey1 = "";
                    string sValue1 = "";

                    // Current values are copied first, so fields the JSON does not mention keep
                    // what the stored PDF had, while JSON properties win for fields present in
                    // both. SetField ignores JSON keys with no matching field.
                    foreach (KeyValuePair<string, iTextSharp.text.pdf.AcroFields.Item> kvp in fields1.Fields)
                    {
                        sKey1 = kvp.Key;
                        sValue1 = fields1.GetField(kvp.Key);
                        oFormOrigen.SetField(sKey1, sValue1);

                    }
                    foreach (KeyValuePair<string, JToken> kvp in jDocumento)
                    {
                        oFormOrigen.SetField(kvp.Key.Trim(), (kvp.Value.ToString()).Trim());

                    }

                    trace.GetInstance.escribir(1, "udpDoc", "Genera Nuevo JSON");
                    string sKey = "";
                    StringBuilder sbJson = new StringBuilder();
                    iComa = 1;
                    // The saved JSON lists every field of the template form. iComa puts a comma
                    // before every pair except the first, so fields A and B give "A":"1","B":"2",
                    // and the braces are added when JFORMULARIO is written.
                    foreach (KeyValuePair<string, iTextSharp.text.pdf.AcroFields.Item> kvp in oFormOrigen.Fields)
                    {
                        sKey = kvp.Key;
                        trace.GetInstance.escribir(1, sKey,reader.AcroFields.GetField(sKey).Trim());
                        if (iComa == 1)
                        {
                            sbJson.Append("\"" + sKey.Trim() + "\":\"" + reader.AcroFields.GetField(sKey).Trim() + "\"");
                            iComa = 0;
                        }
                        else
                        {
                            sbJson.Append(",\"" + sKey.Trim() + "\":\"" + reader.AcroFields.GetField(sKey).Trim() + "\"");
                        }

                    }
                    sJNuevo = sbJson.ToString();
                    // Closing the stamper writes the filled form to the temporary file, which must
                    // be complete before it is registered below.
                    stamper.Close();
                    oTemporal.Close(); // iTextSharp.LGPLv2.Core leaves the stream open on Close (iTextSharp 5 closed it)
                    reader.Close();
                    reader1.Close();
                }

                trace.GetInstance.escribir(1, "udpDoc", "Actualiza Json v2;" + sJNuevo);

                // JFORMULARIO becomes "{" + sJNuevo + "}"; quotes are doubled only for the SQL
                // text. The execution result is not checked.
                obj = "update DocumentosxNoDoc set JFORMULARIO='{" + SqlTexto(sJNuevo) + "}' WHERE IdKatios = '" + this.gsIdKatios + "' AND IdDoc ='" + SqlTexto(sIdDoc) + "' AND NoDoc ='" + SqlTexto(sNoDoc) + "'";
                bool bRta = oSQL.SQL_EjecutaSentencia(obj.ToString(), oCmdEjecutar, ref lError, ref sError);

                // StoredUp is optional. When set, that procedure receives @NODOC and the new JSON
                // in @JFORMULARIO. Any ERROR element in its reply, even one holding 0, makes
                // udpDoc return that code and description immediately, before the file is
                // registered; a non-numeric ERROR makes long.Parse throw.
                if (sStoredUpdate != null)
                {
                    if (sStoredUpdate != "")
                    {
                        XmlDocument jRtaStored = ActualizaDocumento(sStoredUpdate, sNoDoc, "{" + sJNuevo + "}", oCmdEjecutar, oSQL);
                        if (jRtaStored.SelectSingleNode("/RESPUESTA/ERROR")!=null)
                        {
                            oRespuesta.Codigo = long.Parse(jRtaStored.SelectSingleNode("/RESPUESTA/ERROR").InnerText);
                            oRespuesta.Descripcion = jRtaStored.SelectSingleNode("/RESPUESTA/DESCRIPCION").InnerText;
                            return oRespuesta;

                        }

                    }

                }
               






                trace.GetInstance.escribir(1, "udpDoc", "INsert Update Documento");

                // Registers the temporary PDF as the new content of folder sRuta and name
                // sArchivo, on the same command and GSQL.
                oRNDoc.insertUpdateArchivoLocalv2(string.Empty, "Producto", sArchivo, DateTime.Now.ToString("yyyy/MM/dd", CultureInfo.InvariantCulture), sRuta, sArchivoTemporal, "Imagenes", "NINTERNO", ".pdf", string.Empty, DateTime.Now.ToString("yyyy/MM/dd", CultureInfo.InvariantCulture), sArchivo, "PDF FRM", sProducto, sNoDoc, "WEB", "1", gsIdKatios, oCmdEjecutar, oSQL);


            }
            trace.GetInstance.escribir(0, "udpDoc", "Salio");
            // Only a transaction opened by udpDoc itself is committed here. When called from
            // queryDoc, the writes wait for that caller's commit.
            if (oRespuesta.Codigo == 0)
            {
                if (btransaccion)
                {
                    if (oCmdEjecutar != null)
                    {
                        oCmdEjecutar.Transaction.Commit();
                        oCmdEjecutar.Connection.Close();
                    }

                }
                if (bcerraoSql)
                {
                    oSQL.closeConnection();
                }
                oRespuesta.Descripcion = "Documento Actualizado";
            }
            else
            {
                if (btransaccion)
                {
                    if (oCmdEjecutar != null)
                    {
                        oCmdEjecutar.Transaction.Rollback();
                        oCmdEjecutar.Connection.Close();
                    }

                }
                if (bcerraoSql)
                {
                    oSQL.closeConnection();
                }
            }
            return oRespuesta;

        }

        /**
         Función que valida campos en especifico como por ejemplo MaxLengh, Mayor o Menor a un valor
        */
        private Respuesta validarCampos(JObject jValidaciones, JObject jDocumento, GSQL loSQL, string sIdSolicitud)
        {
            long lError = 0;
            string sError = "";
            string sQuery = "";
            XmlDocument xCodigoDane = new XmlDocument();
            Respuesta oRespuesta = new Respuesta();

            // Rules look like
            // {"Validaciones":[{"Campo":name,"Condiciones":[{"Operador","Valor1","Valor2","Descripcion"}]}]}.
            // A condition that holds is a rejection: the method returns Codigo 4000 with that
            // Descripcion at the first one, so each operator describes the invalid case. Rules for
            // fields absent from the form are skipped.
            foreach (var fValidaciones in jValidaciones["Validaciones"])
            {
                if (jDocumento[fValidaciones["Campo"].ToString()] != null)
                {
                    string ValValidacion = (jDocumento[fValidaciones["Campo"].ToString()]).ToString();
                    foreach (var fCondiciones in fValidaciones["Condiciones"])
                    {
                        string Operador = fCondiciones["Operador"].ToString();
                        // "@Value" in Valor1 or Valor2 is replaced by the field's text, so Valor1
                        // "@Value" on a field holding "ABC" becomes "ABC".
                        string Valor1 = (fCondiciones["Valor1"].ToString()).Replace("@Value", ValValidacion);
                        string Valor2 = (fCondiciones["Valor2"].ToString()).Replace("@Value", ValValidacion);
                        string Descripcion = (fCondiciones["Descripcion"].ToString());

                        // @CiudadDane searches CODIGOSDANE with LIKE '%Valor1%'. A hit sets Valor2
                        // to Valor1, and a miss leaves the token in place. With DIFERENTE and
                        // Valor1 "@Value", a known city compares equal and passes, while an
                        // unknown one differs and is rejected.
                        if (Valor2 == "@CiudadDane")
                        {
                            sQuery = "SELECT TOP 1 CIUDAD FROM CODIGOSDANE WITH(NOLOCK) WHERE CIUDAD LIKE '%" + SqlTexto(Valor1) + "%' FOR XML AUTO,TYPE";
                            xCodigoDane = loSQL.sql_SeleccionRegistrosXMLV2(sQuery, ref lError, ref sError);
                            if (lError == 0)
                            {
                                if (xCodigoDane.SelectSingleNode("CODIGOSDANE") != null)
                                {
                                    Valor2 = Valor1;
                                }
                            }
                            else
                            {
                                // 5000 marks a database failure during validation, as opposed to
                                // the 4000 returned when a rule rejects the form.
                                oRespuesta.Codigo = 5000;
                                oRespuesta.Descripcion = "Error validando campo " + ValValidacion.ToString();
                                return oRespuesta;
                            }

                        }

                        // @EmailAsesor and @CelularAsesor take the contact of the request's
                        // Comercial, matched as Personas TDOC + '-' + NDoc, so Comercial "1-900"
                        // means TDOC 1 and NDoc 900. IGUAL with Valor1 "@Value" then rejects a
                        // form that gives the advisor's own email or phone. With no advisor found,
                        // the token stays and cannot match.
                        if (Valor2 == "@EmailAsesor")
                        {

                            sQuery = "SELECT COMERCIAL.Email FROM SolicitudesxFondo SXF WITH(NOLOCK) ";
                            sQuery += "INNER JOIN Personas COMERCIAL WITH(NOLOCK) ON SXF.IdKatios = COMERCIAL.IdKatios AND SXF.Comercial = COMERCIAL.TDOC + '-' + COMERCIAL.NDoc ";
                            sQuery += "WHERE SXF.IdKatios = '" + gsIdKatios + "' ";
                            sQuery += "AND SXF.IdSolicitud = '" + SqlTexto(sIdSolicitud.ToString().Trim()) + "' ";
                            sQuery += "FOR XML AUTO,TYPE";

                            xCodigoDane = loSQL.sql_SeleccionRegistrosXMLV2(sQuery, ref lError, ref sError);
                            if (lError == 0)
                            {
                                if (xCodigoDane.SelectSingleNode("COMERCIAL") != null)
                                {
                                    Valor2 = xCodigoDane.SelectSingleNode("COMERCIAL/@Email").InnerText;
                                }
                            }
                            else
                            {
                                oRespuesta.Codigo = 5000;
                                oRespuesta.Descripcion = "Error validando campo " + ValValidacion.ToString();
                                return oRespuesta;
                            }

                        }


                        if (Valor2 == "@CelularAsesor")
                        {

                            sQuery = "SELECT COMERCIAL.Celular FROM SolicitudesxFondo SXF WITH(NOLOCK) ";
                            sQuery += "INNER JOIN Personas COMERCIAL WITH(NOLOCK) ON SXF.IdKatios = COMERCIAL.IdKatios AND SXF.Comercial = COMERCIAL.TDOC + '-' + COMERCIAL.NDoc ";
                            sQuery += "WHERE SXF.IdKatios = '" + gsIdKatios + "' ";
                            sQuery += "AND SXF.IdSolicitud = '" + SqlTexto(sIdSolicitud.ToString().Trim()) + "' ";
                            sQuery += "FOR XML AUTO,TYPE";

                            xCodigoDane = loSQL.sql_SeleccionRegistrosXMLV2(sQuery, ref lError, ref sError);
                            if (lError == 0)
                            {
                                if (xCodigoDane.SelectSingleNode("COMERCIAL") != null)
                                {
                                    Valor2 = xCodigoDane.SelectSingleNode("COMERCIAL/@Celular").InnerText;
                                }
                            }
                            else
                            {
                                oRespuesta.Codigo = 5000;
                                oRespuesta.Descripcion = "Error validando campo " + ValValidacion.ToString();
                                return oRespuesta;
                            }

                        }

                        // @Year becomes the current year, so MAYOR with a year field as Valor1
                        // rejects any year after the current one.
                        if (Valor2 == "@Year")
                        {
                            Valor2 = DateTime.Now.Year.ToString();
                        }


                        if (Valor2 == "@Year")
                        {
                            Valor2 = DateTime.Now.Year.ToString();
                        }

                        if (Valor1.Contains("@ValueCampo"))
                        {
                            Valor1 = (jDocumento[fValidaciones[Valor1.Replace("@ValueCampo_", "")].ToString()]).ToString();
                        }

                        switch (Operador)
                        {
                            // IGUAL rejects when both texts are identical, so Valor1 "@Value" with
                            // an empty Valor2 rejects an empty field.
                            case "IGUAL":
                                if (Valor1 == Valor2)
                                {
                                    oRespuesta.Descripcion = Descripcion;
                                    oRespuesta.Codigo = 4000;
                                    return oRespuesta;
                                }

                                break;
                            case "DIFERENTE":
                                if (Valor1 != Valor2)
                                {
                                    oRespuesta.Descripcion = Descripcion;
                                    oRespuesta.Codigo = 4000;
                                    return oRespuesta;
                                }
                                break;
                            // Valor2 is a comma list, and the field is rejected when Valor1
                            // contains any item. Valor2 "@,#" rejects "a@b".
                            case "CONTAIN":
                                string[] CtnValor2 = Valor2.Split(',');
                                foreach (string itemCtn in CtnValor2)
                                {
                                    if (Valor1.Contains(itemCtn))
                                    {
                                        oRespuesta.Descripcion = Descripcion;
                                        oRespuesta.Codigo = 4000;
                                        return oRespuesta;
                                    }
                                }

                                break;
                            // The field is rejected unless Valor1 contains every item of the list.
                            // Valor2 "@,." rejects "ab@c" because "." is missing.
                            case "NOCONTAIN":
                                string[] CtnValor3 = Valor2.Split(',');
                                foreach (string itemCtn in CtnValor3)
                                {
                                    if (!(Valor1.Contains(itemCtn)))
                                    {
                                        oRespuesta.Descripcion = Descripcion;
                                        oRespuesta.Codigo = 4000;
                                        return oRespuesta;
                                    }
                                }
                                break;
                            // The field is rejected unless its length equals Valor2 exactly, so
                            // Valor2 "10" rejects a 9-character value. A non-numeric Valor2 makes
                            // int.Parse throw out of validacionDoc.
                            case "LONGITUD":
                                if (!(Valor1.Length == int.Parse(Valor2)))
                                {
                                    oRespuesta.Descripcion = Descripcion;
                                    oRespuesta.Codigo = 4000;
                                    return oRespuesta;
                                }
                                break;
                            case "MENOR":
                                if (IsNumeric(Valor1))
                                {
                                    if (Convert.ToDouble(Valor1) < Convert.ToDouble(Valor2))
                                    {
                                        oRespuesta.Descripcion = Descripcion;
                                        oRespuesta.Codigo = 4000;
                                        return oRespuesta;
                                    }
                                }
                                else
                                {
                                    oRespuesta.Descripcion = Descripcion;
                                    oRespuesta.Codigo = 4000;
                                    return oRespuesta;
                                }
                                break;
                            // Mirror of MENOR. With Valor2 "100", "150" and "abc" are rejected and
                            // "100" passes.
                            case "MAYOR":
                                if (IsNumeric(Valor1))
                                {
                                    if (Convert.ToDouble(Valor1) > Convert.ToDouble(Valor2))
                                    {
                                        oRespuesta.Descripcion = Descripcion;
                                        oRespuesta.Codigo = 4000;
                                        return oRespuesta;
                                    }
                                }
                                else
                                {
                                    oRespuesta.Descripcion = Descripcion;
                                    oRespuesta.Codigo = 4000;
                                    return oRespuesta;
                                }
                                break;
                        }


                    }



                }



            }
            // Reaching the end means no condition held, so the fresh Respuesta is returned. An
            // Operador without a case above never rejects.
            return oRespuesta;
        }


        public bool IsNumeric(string input)
        {
            double dValor;
            return double.TryParse(input, out dValor);
        }

        /// <summary>
        /// Doubles each single quote so the value can sit between quotes in SQL text: a'b becomes
        /// a''b. null stays null and concatenates as nothing.
        /// </summary>
        private static string SqlTexto(string sValor)
        {
            return sValor == null ? null : sValor.Replace("'", "''");
        }

        /// <summary>
        /// Reads four bytes from the cryptographic generator as an unsigned 32-bit number and
        /// reduces it modulo iMaximo, giving 0 to iMaximo - 1. iMaximo 0 throws
        /// DivideByZeroException.
        /// </summary>
        private static int NumeroAleatorio(int iMaximo)
        {
            byte[] bDatos = new byte[4];
            using (System.Security.Cryptography.RandomNumberGenerator oRng = System.Security.Cryptography.RandomNumberGenerator.Create())
            {
                oRng.GetBytes(bDatos);
            }
            return (int)(BitConverter.ToUInt32(bDatos, 0) % (uint)iMaximo);
        }

        /// <summary>
        /// Runs SP_GetConfiguracionDoc for one document. Callers read the result as
        /// RESPUESTA/Documentos with Servidor, Path, Nombre, Producto, StoredUp and Validaciones
        /// children. Failures come back as RESPUESTA/ERROR, which callers test before reading
        /// anything else.
        /// </summary>
        public XmlDocument GetConfiguracionDoc(string sIdDoc, string sNoDoc, SqlCommand oCmdEjecutar = null, GSQL oSQL = null)
        {
            XmlDocument xRespuesta = new XmlDocument();
            long lError = 0;
            string sError = "";
            bool bcerraoSql = false;
            bool btransaccion = false;
            try
            {

                if (oSQL == null)
                {
                    oSQL = new GSQL(this.gsConexion);
                    bcerraoSql = true;
                }

                if (oCmdEjecutar == null)
                {
                    oCmdEjecutar = oSQL.crearTransaccion(ref lError, ref sError);
                    btransaccion = true;
                }
                SqlParameter oPrm;
                oCmdEjecutar.Parameters.Clear();
                oCmdEjecutar.CommandType = CommandType.StoredProcedure;
                oCmdEjecutar.CommandText = "SP_GetConfiguracionDoc";
                oPrm = oCmdEjecutar.Parameters.Add("@IDKATIOS", SqlDbType.VarChar);
                oPrm.Value = this.gsIdKatios;
                oPrm = oCmdEjecutar.Parameters.Add("@IDDOC", SqlDbType.VarChar);
                oPrm.Value = sIdDoc;
                oPrm = oCmdEjecutar.Parameters.Add("@SNODOC", SqlDbType.VarChar);
                oPrm.Value = sNoDoc;
                xRespuesta = oSQL.sql_SeleccionRegistrosXMLExplicit(oCmdEjecutar, ref lError, ref sError, false, false);
                if (lError != 0)
                {
                    throw new Exception(sError);
                }
            }
            catch (Exception err)
            {
                lError = lError == 0 ? 9999 : lError;
                xRespuesta = new XmlDocument();
                xRespuesta.LoadXml("<RESPUESTA><ERROR>" + lError + "</ERROR><DESCRIPCION>" + err.Message + "</DESCRIPCION></RESPUESTA>");
                if (btransaccion)
                {
                    if (oCmdEjecutar != null)
                    {
                        oCmdEjecutar.Transaction.Rollback();
                        oCmdEjecutar.Connection.Close();
                    }

                }
                if (bcerraoSql)
                {
                    oSQL.closeConnection();
                }

                return xRespuesta;
            }

            if (btransaccion)
            {
                if (oCmdEjecutar != null)
                {
                    oCmdEjecutar.Transaction.Commit();
                    oCmdEjecutar.Connection.Close();
                }

            }
            if (bcerraoSql)
            {
                oSQL.closeConnection();
            }
            return xRespuesta;
        }



        public XmlDocument ActualizaDocumento(string sStoredName, string sNoDoc, string sJFormulario, SqlCommand oCmdEjecutar = null, GSQL oSQL = null)
        {
            XmlDocument xRespuesta;
            long lError = 0;
            string sError = "";
            bool bcerraoSql = false;
            bool btransaccion = false;
            try
            {

                if (oSQL == null)
                {
                    oSQL = new GSQL(this.gsConexion);
                    bcerraoSql = true;
                }

                if (oCmdEjecutar == null)
                {
                    oCmdEjecutar = oSQL.crearTransaccion(ref lError, ref sError);
                    btransaccion = true;
                }

                SqlParameter oPrm;
                oCmdEjecutar.Parameters.Clear();
                oCmdEjecutar.CommandType = CommandType.StoredProcedure;
                oCmdEjecutar.CommandText = sStoredName;
                oPrm = oCmdEjecutar.Parameters.Add("@IDKATIOS", SqlDbType.VarChar);
                oPrm.Value = this.gsIdKatios;
                oPrm = oCmdEjecutar.Parameters.Add("@NODOC", SqlDbType.VarChar);
                oPrm.Value = sNoDoc;
                oPrm = oCmdEjecutar.Parameters.Add("@JFORMULARIO", SqlDbType.VarChar);
                oPrm.Value = sJFormulario;
                xRespuesta = oSQL.sql_SeleccionRegistrosXMLExplicit(oCmdEjecutar, ref lError, ref sError, false, false);

            


                if (lError != 0)
                {
                    throw new Exception(sError);
                }


            }
            catch (Exception err)
            {
                lError = lError == 0 ? 9999 : lError;
                xRespuesta = new XmlDocument();
                xRespuesta.LoadXml("<RESPUESTA><ERROR>" + lError + "</ERROR><DESCRIPCION>" + err.Message + "</DESCRIPCION></RESPUESTA>");
                if (btransaccion)
                {
                    if (oCmdEjecutar != null)
                    {
                        oCmdEjecutar.Transaction.Rollback();
                        oCmdEjecutar.Connection.Close();
                    }

                }
                if (bcerraoSql)
                {
                    oSQL.closeConnection();
                }

                return xRespuesta;
            }


            if (btransaccion)
            {
                if (oCmdEjecutar != null)
                {
                    oCmdEjecutar.Transaction.Commit();
                    oCmdEjecutar.Connection.Close();
                }

            }
            if (bcerraoSql)
            {
                oSQL.closeConnection();
            }

            return xRespuesta;
        }



        /// <summary>
        /// Saves the first file posted in the current HTTP request through
        /// FRNGenerales.saveFileToSystem. The file is described by the entry RNDocumentos builds
        /// from xXmlData and the type taken from sPathFile. Returns "Documento guardado" when the
        /// save reports ERROR 0, an error text naming the file otherwise, and an empty string when
        /// anything throws, such as bad XML, no posted file or no underscore in sPathFile.
        /// </summary>
        public string SyncFileLocal(string sPathFile, string xXmlData)
        {
            trace.GetInstance.escribir(0, "SyncFileLocal", "Entro");
            // HttpContext.Current is read before the try, so calling this outside a web request
            // throws to the caller.
            HttpRequest httpRequest = HttpContext.Current.Request;
            PrisaDex.CFileSystem oFileSyst = new PrisaDex.CFileSystem();
            trace.GetInstance.escribir(0, "SyncFileLocal", "Katios" + this.gsIdKatios);
            RenveRex.FRNGenerales oRNFrmwkGen;
            RNDocumentos oRNFile = new RNDocumentos(this.gsIdKatios);
            oRNFrmwkGen = new RenveRex.FRNGenerales(this.gsIdKatios);
            XmlDocument xRespuesta = new XmlDocument();
            XmlDocument xXmlDataDoc = new XmlDocument();
            string sRespuesta = "";
            ConvertJson oConvert = new ConvertJson();
            string sTipoArchivo;
            bool bUnificarPDF = false;
            string sLog = "1";
            // The timestamp goes down to milliseconds, with trailing zeros dropped by FFF, and is
            // passed along to saveFileToSystem.
            string gsFecHoraSistema = DateTime.Now.ToString("yyyyMMddHHmmssFFF");
            try
            {
                xXmlDataDoc.LoadXml(xXmlData);
                //Recibe archivos
                trace.GetInstance.escribir(1, "SyncFileLocal", "Files " + httpRequest.Files.Count);

                // The type is the segment after the first underscore: "DOC_CEDULA_X" gives
                // "CEDULA".
                sTipoArchivo = sPathFile.Split('_')[1];
                HttpPostedFile postedFile = httpRequest.Files[0];
                oFileSyst = oRNFile.getFileSystemSolicitud(xXmlDataDoc, sTipoArchivo);
                oFileSyst.NombreOriginal = postedFile.FileName;
                sLog = oFileSyst.TipoArchivo;
                bUnificarPDF = false;

                trace.GetInstance.escribir(1, "SyncFileLocal", "Save File " + oFileSyst.TipoArchivo + " Unificar:" + bUnificarPDF.ToString() + gsFecHoraSistema);

                xRespuesta = oRNFrmwkGen.saveFileToSystem(postedFile, oFileSyst, this.gsIdKatios, oFileSyst.TipoArchivo, bUnificarPDF, gsFecHoraSistema);





                if (xRespuesta.SelectSingleNode("/RESPUESTA/ERROR") != null && xRespuesta.SelectSingleNode("/RESPUESTA/ERROR").InnerText == "0")
                {
                    sRespuesta = "Documento guardado";
                }
                else
                {
                    sRespuesta = (sRespuesta + "Error en archivo" + oFileSyst.Nombre + "  - ");

                }
            }
            catch (Exception ex)
            {
                trace.GetInstance.escribir(0, "SyncFileLocal", "Try:" + ex.Message);
            }
            trace.GetInstance.escribir(0, "SyncFileLocal", "salio");
            return sRespuesta;
        }


        /// <summary>
        /// Checks the code a signer typed against the one sendOTP stored. On a match it marks the
        /// signer FIRMADO, runs the follow-ups named in JCondiciones (CAUSAL, PROCESOSEA, API),
        /// stamps the signer's details into the PDF, registers the stamped file and records a diary
        /// transaction. A wrong code ends as 10004 "Codigo invalido", a missing stored code as
        /// 10003, and other exceptions as 10004 with their message.
        /// </summary>
        public XmlDocument valOTP(string sIdDoc, string sNoDoc, string sTdoc, string sNdoc, string sTipo, string sVerificacion)
        {
            conectBD goConectBD = new conectBD(gsIdKatios);
            string gsConexion = goConectBD.getEmpresaBDat();
            GSQL GSQL1 = new GSQL(gsConexion);
            long lError = 0;
            string sError = "";
            object obj;
            string sRtaUpdate;
            string sTokenValidador = "";
            string sLog = "";
            bool bValido = false;

            XmlDocument xRespuesta = new XmlDocument();
            XmlDocument xRtaNoti = new XmlDocument();
            XmlDocument xRta = new XmlDocument();

            ConvertJson oConvert = new ConvertJson();
            RNDiario oRND = new RNDiario(gsIdKatios);
            WE8Generales.ProcesosEA oProcesosEA = new WE8Generales.ProcesosEA(gsIdKatios);
            string sCampo = "";
            int iValida = 0;
            string sCampoOtp="";
            string sMetodo = "";
            string sCausal = "";
            string sProcesosEA = "";
            string sApi = "";
            bool bFirma = false;

            Newtonsoft.Json.Linq.JObject jFirma = new Newtonsoft.Json.Linq.JObject();
            Newtonsoft.Json.Linq.JObject jCondiciones = new Newtonsoft.Json.Linq.JObject();

            RNDocumentos oRNDoc = new RNDocumentos(this.gsIdKatios);

            XmlDocument Result = new XmlDocument();

           


            trace.GetInstance.escribir(0, "valOTP", "Entro IdDoc:" + sIdDoc + " sNoDoc: " + sNoDoc + " sTdoc: " + sTdoc + "" +
                " sNDoc: " + sNdoc + " sTipo: " + sTipo + " sVerificacion: ****");

            try
            {


                // FOR XML AUTO nests DocumentosxNoDoc, DocumentosDefinicion and Personas in that
                // order, which is the path used below to read each one.
                obj = " select * from DocumentosxNoDoc DocumentosxNoDoc " +
                    "inner join DocumentosDefinicion  DocumentosDefinicion " +
                    " on DocumentosDefinicion.IdKatios= DocumentosxNoDoc.IdKatios " +
                    " and DocumentosxNoDoc.IdDoc=DocumentosDefinicion.IdDoc " +
                    " inner join Personas  Personas " +
                    " on Personas.IdKatios= DocumentosxNoDoc.IdKatios and " +
                    " Personas.nDoc='" + SqlTexto(sNdoc) + "' " +
                    " where DocumentosxNoDoc.IdKatios='" + this.gsIdKatios + "' and " +
                    " DocumentosxNoDoc.IdDoc='" + SqlTexto(sIdDoc) + "' and " +
                    " DocumentosxNoDoc.NoDoc='" + SqlTexto(sNoDoc) + "' " +
                    " FOR XML AUTO,TYPE";
                xRta = GSQL1.sql_SeleccionRegistrosXMLV2(obj.ToString(), ref lError, ref sError);
                trace.GetInstance.escribir(0, "valOTP", "DoncumentoDefinicion " + sError);

                string sServidor = xRta.SelectSingleNode("/DocumentosxNoDoc").Attributes["Servidor"].Value.Trim();
                string sRuta = xRta.SelectSingleNode("/DocumentosxNoDoc").Attributes["Path"].Value.Trim();
                string sArchivo = xRta.SelectSingleNode("/DocumentosxNoDoc").Attributes["Nombre"].Value.Trim();
                string sProducto = xRta.SelectSingleNode("/DocumentosxNoDoc").Attributes["Producto"].Value.Trim();
                string sArchivoReal = sServidor + sRuta + sArchivo + ".pdf";
                // IdKey, written by addDoc, is the token stamped into the PDF and used to fetch
                // the document log.
                sTokenValidador = xRta.SelectSingleNode("/DocumentosxNoDoc").Attributes["IdKey"].Value.Trim();
                string sPersonaNombres = xRta.SelectSingleNode("/DocumentosxNoDoc/DocumentosDefinicion/Personas").Attributes["Nombres"].Value.Trim();
                string sPersonaEmail = xRta.SelectSingleNode("/DocumentosxNoDoc/DocumentosDefinicion/Personas").Attributes["Email"].Value.Trim();
                string sPersonaCelular = xRta.SelectSingleNode("/DocumentosxNoDoc/DocumentosDefinicion/Personas").Attributes["Celular"].Value.Trim();
                // JCondiciones may carry METODO, which is only logged, plus CAUSAL, PROCESOSEA and
                // API. A missing key leaves an empty string, which switches that follow-up off.
                jCondiciones = JObject.Parse(xRta.SelectSingleNode("/DocumentosxNoDoc/DocumentosDefinicion").Attributes["JCondiciones"].Value.Trim());

                if (jCondiciones.ContainsKey("METODO"))
                    sMetodo = jCondiciones["METODO"].ToString();
                    
                if (jCondiciones.ContainsKey("CAUSAL"))
                    sCausal = jCondiciones["CAUSAL"].ToString();

                if (jCondiciones.ContainsKey("PROCESOSEA"))
                    sProcesosEA = jCondiciones["PROCESOSEA"].ToString();

                if (jCondiciones.ContainsKey("API"))
                    sApi = jCondiciones["API"].ToString();

                if (sTipo == "SMS")
                {
                    sCampoOtp = " rtrim(dnt.celularOtp) as Codigo ";
                }
                else
                {
                    sCampoOtp = " rtrim(dnt.emailOtp) as Codigo ";
                }

                // Reads the stored CelularOTP or EmailOTP for this signer. For VCT it holds the
                // gateway's IdOtp; for other tenants it holds the code itself.
                obj = "select " + sCampoOtp +
                    " from DocumentosxNoDoc DN " +
                    " inner join DocumentosxNoDocXTercero DNT on dn.idDoc = DNT.iddoc and dn.Nodoc = DNT.NoDoc " +
                    " where DNT.Nodoc='" + SqlTexto(sNoDoc) + "' and " +
                    " DNT.IdDoc='" + SqlTexto(sIdDoc) + "' and " +
                    " DNT.nDoc='" + SqlTexto(sNdoc) + "' ";
                string sRta = GSQL1.sql_SeleccionValor(obj.ToString(), ref lError, ref sError);
                if (sRta.Trim() != "")
                {
                    trace.GetInstance.escribir(2, "valOTP", "ENVIA MENSAJE");

                    // The gateway decides validity from the IdOtp plus the typed code, and either
                    // outcome records the client IP.
                    if (gsIdKatios == "VCT")
                    {
                        Documentos.Models.ValidaOTPPelrizo oValOTP = new Documentos.Models.ValidaOTPPelrizo();

                        oValOTP.IdOtp = sRta.Trim();
                        oValOTP.NumeroOtp = sVerificacion.Trim();
                        if (valOTPPelrizo(oValOTP) == "OK")
                        {
                            bValido = true;
                            if (sTipo == "SMS")
                            {
                                sCampo = " CelularValidacion='1', CelularIp='" + this.gsIpAddress + "' ";
                            }
                            else
                            {
                                sCampo = " EmailValidacion='1',  ImailIp='" + this.gsIpAddress + "' ";
                            }
                        }
                        else
                        {
                            if (sTipo == "SMS")
                            {
                                sCampo = " CelularValidacion='2', CelularIp='" + this.gsIpAddress + "' ";
                            }
                            else
                            {
                                sCampo = " EmailValidacion='2',  ImailIp='" + this.gsIpAddress + "' ";
                            }
                        }
                    }
                    else
                    {
                        // Trimmed, exact string comparison: stored "900042" accepts " 900042 " but
                        // not "90042".
                        if (sRta.Trim() == sVerificacion.Trim())
                        {
                            bValido = true;
                            if (sTipo == "SMS")
                            {
                                sCampo = " CelularValidacion='1' ";
                            }
                            else
                            {
                                sCampo = " EmailValidacion='1' ";
                            }
                            trace.GetInstance.escribir(2, "valOTP", "Actualiza tabla");
                            xRespuesta.LoadXml("<RESPUESTA><ERROR>0</ERROR>" +
                                "<DESCRIPCION></DESCRIPCION>" +
                                "</RESPUESTA>");
                        }
                        else
                        {
                            iValida = 1;
                            if (sTipo == "SMS")
                            {
                                sCampo = " CelularValidacion='2', CelularIp='" + this.gsIpAddress + "' ";
                            }
                            else
                            {
                                sCampo = " EmailValidacion='2',  ImailIp='" + this.gsIpAddress + "' ";
                            }
                        }
                    }

                    trace.GetInstance.escribir(0, "valOTP", "scadenaTipo:" + sCampo + " sMetodo:" + sMetodo + " sCausal:" + sCausal);

                    if (bValido)
                    {
                        // The signer becomes FIRMADO with FechaFirma set to now, plus the
                        // validation flag assembled above.
                        obj = "update DocumentosxNoDocxTercero set " + sCampo + " ,Estado='FIRMADO', FechaFirma='" +
                            DateTime.Now.ToString("yyyy-MM-dd hh:mm:ss") + "'  WHERE IdKatios = '" + this.gsIdKatios +
                            "' AND IdDoc ='" + SqlTexto(sIdDoc) + "' AND NoDoc ='" + SqlTexto(sNoDoc) + "' AND NDoc ='" + SqlTexto(sNdoc) + "'";
                        sRtaUpdate = GSQL1.sql_SeleccionValor(obj.ToString(), ref lError, ref sError);

                        if (sCausal.Trim() != "")
                        {

                            // CAUSAL names a CausalesXProceso entry (CNo) for the request (Ctivo =
                            // NoDoc), which is set to SUBSANADO once the document is signed.
                            obj = "UPDATE CausalesXProceso SET " +
                                "CPEstado = 'SUBSANADO' " +
                                " WHERE IdKatios = '" + this.gsIdKatios + "' AND " +
                                "CNo ='" + sCausal.Trim() + "' AND Ctivo ='" + SqlTexto(sNoDoc) + "' ";
                            sRtaUpdate = GSQL1.sql_SeleccionValor(obj.ToString(), ref lError, ref sError);

                        }


                        // The three PROCESOSEA values queue the same 'Motor1' ProcesosEA entry and
                        // differ only in TipoProceso. Data1 carries the request number, for
                        // example <DATOS> <SOLICITUD>55</SOLICITUD><MOTOR>Motor1</MOTOR></DATOS>.
                        // Any other value queues nothing.
                        if (sProcesosEA == "MOTORRADICACIONVLP")
                        {
                            WE8Generales.ProcesosEA oMotor = new WE8Generales.ProcesosEA();
                            oMotor.IdKatios = this.gsIdKatios;
                            oMotor.Estado = "PROCESO";
                            oMotor.Data1 = "<DATOS> ";
                            oMotor.Data1 += "<SOLICITUD>" + sNoDoc + "</SOLICITUD>";
                            oMotor.Data1 += "<MOTOR>Motor1</MOTOR>";
                            oMotor.Data1 += "</DATOS>";
                            oMotor.IdPlantilla = "1";
                            oMotor.TDoc = sTdoc;
                            oMotor.NDoc = sNdoc;
                            oMotor.TipoServicio = "PROCESO";
                            oMotor.NombreArchivoE = "Motor 1 " + sNoDoc;
                            oMotor.TipoProceso = "MOTORRADICACIONVLP";
                            oProcesosEA.addProcesosEa(oMotor);


                        }
                        if (sProcesosEA == "MOTORRADICACIONALTA")
                        {


                            WE8Generales.ProcesosEA oMotor = new WE8Generales.ProcesosEA();
                            oMotor.IdKatios = this.gsIdKatios;
                            oMotor.Estado = "PROCESO";
                            oMotor.Data1 = "<DATOS> ";
                            oMotor.Data1 += "<SOLICITUD>" + sNoDoc + "</SOLICITUD>";
                            oMotor.Data1 += "<MOTOR>Motor1</MOTOR>";
                            oMotor.Data1 += "</DATOS>";
                            oMotor.IdPlantilla = "1";
                            oMotor.TDoc = sTdoc;
                            oMotor.NDoc = sNdoc;
                            oMotor.TipoServicio = "PROCESO";
                            oMotor.NombreArchivoE = "Motor 1 " + sNoDoc;
                            oMotor.TipoProceso = "MOTORRADICACIONALTA";
                            oProcesosEA.addProcesosEa(oMotor);

                        }
                        if (sProcesosEA == "MOTORRADICACIONSLX")
                        {


                            WE8Generales.ProcesosEA oMotor = new WE8Generales.ProcesosEA();
                            oMotor.IdKatios = this.gsIdKatios;
                            oMotor.Estado = "PROCESO";
                            oMotor.Data1 = "<DATOS> ";
                            oMotor.Data1 += "<SOLICITUD>" + sNoDoc + "</SOLICITUD>";
                            oMotor.Data1 += "<MOTOR>Motor1</MOTOR>";
                            oMotor.Data1 += "</DATOS>";
                            oMotor.IdPlantilla = "1";
                            oMotor.TDoc = sTdoc;
                            oMotor.NDoc = sNdoc;
                            oMotor.TipoServicio = "PROCESO";
                            oMotor.NombreArchivoE = "Motor 1 " + sNoDoc;
                            oMotor.TipoProceso = "MOTORRADICACIONSLX";
                            oProcesosEA.addProcesosEa(oMotor);

                        }

                        // API is a URL that receives a POST with body {"IdSolicitud": NoDoc). TLS
                        // 1.2 is set process-wide before the call. A reply that is not a JSON
                        // object makes JObject.Parse throw, which turns the answer into 10004
                        // after FIRMADO has already been written.
                        if (sApi != "")
                        {


                            Newtonsoft.Json.Linq.JObject jResul = new Newtonsoft.Json.Linq.JObject();
                            RestClient oClient = new RestClient(sApi);
                            RestRequest oRequest = new RestRequest(Method.POST);
                            Newtonsoft.Json.Linq.JObject oArgs = new Newtonsoft.Json.Linq.JObject();
                            oArgs.Add("IdSolicitud", sNoDoc);
                            oRequest.AddHeader("cache-control", "no-cache");
                            oRequest.AddHeader("Accept", "application/json");
                            oRequest.AddParameter("application/json", oArgs, ParameterType.RequestBody);
                            ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12;
                            IRestResponse oRespComentario = oClient.Execute(oRequest);
                            jResul = JObject.Parse(oRespComentario.Content);


                        }


                    }
                    else
                    {
                        // Only the VCT gateway and the comparison above set bValido. A mismatch
                        // reaches the catch as 10004 "Codigo invalido", and no update has run by
                        // then.
                        throw new Exception("Codigo invalido");
                    }

                    // Keeps a copy of the current file with _copy before .pdf, replacing an older
                    // copy: Pagare55.pdf gives Pagare55_copy.pdf.
                    string sArchivoFirmar = sArchivoReal.Replace(".pdf", "_copy.pdf");
                    File.Copy(sArchivoReal, sArchivoFirmar,true);
                    PdfReader reader = new PdfReader(sArchivoReal);
                    // The stamped output goes to pathBase\TEMP\PDF with the name "P" + tenant +
                    // IdDoc + NoDoc + ".pdf", and that file is registered below.
                    string sRutaTemporal = System.Configuration.ConfigurationManager.AppSettings["pathBase"] + "\\TEMP\\PDF\\P" + this.gsIdKatios + sIdDoc.Trim() + sNoDoc.Trim() + ".pdf";
                    string sImagecb = System.Configuration.ConfigurationManager.AppSettings["pathBase"] + "\\TEMP\\PDF\\I" + this.gsIdKatios + sIdDoc.Trim() + sNoDoc.Trim() + ".png";
                    FileStream oTemporal = new FileStream(sRutaTemporal, FileMode.Create);
                    PdfStamper stamper = new PdfStamper(reader, oTemporal);
                    AcroFields fields1 = stamper.AcroFields;
                  
                    string sTrans = "";
                    // The document type is shown as CC for "1" and NIT for "3", and as empty
                    // otherwise, so persona reads "CC 900" or " 900".
                    if (sTdoc == "1")
                    {
                        sTrans = "CC";
                    }
                    if (sTdoc == "3")
                    {
                        sTrans = "NIT";
                    }

                    // sLog is the text SP_GetLogDocumentos returns for the token, or the error
                    // message when that call fails; either one is stamped into the log field.
                    sLog = GetLogDocumento(sTokenValidador);

                    string persona = sTrans + " " + sNdoc;

                    // FIRMA is used only when it is a JSON object. A string or array there falls
                    // back to the fixed layouts.
                    if (jCondiciones.ContainsKey("FIRMA"))
                    {

                        if (((jCondiciones["FIRMA"] as Newtonsoft.Json.Linq.JObject) != null))
                        {
                            jFirma = (Newtonsoft.Json.Linq.JObject)jCondiciones["FIRMA"];
                            bFirma = true;
                        }
                    }


                    // Three layouts are chosen by the template's xFIp field. If it is absent
                    // (GetField returns null), either the FieldN names or the names listed in
                    // FIRMA are filled. If it is present and empty, the first signer block xF* is
                    // filled. If it is already filled, the second signer block with suffix 2 is
                    // filled.
                    if (stamper.AcroFields.GetField("xFIp") == null)
                    {
                        // The fixed layout repeats the same eight facts in three blocks, Field0-7,
                        // Field8-15 and Field16-23. In the second block the phone comes before the
                        // IP and time.
                        if (!bFirma || jFirma.Properties().Count() == 0)
                        {
                            fields1.SetField("Field0", "Firmado Electrónicamente");
                            fields1.SetField("Field1", sPersonaNombres);
                            fields1.SetField("Field2", persona);
                            fields1.SetField("Field3", sPersonaEmail);
                            fields1.SetField("Field4", this.gsIpAddress + " " + DateTime.Now);
                            fields1.SetField("Field5", sPersonaCelular);
                            fields1.SetField("Field6", sTokenValidador);
                            fields1.SetField("Field7", sLog);

                            fields1.SetField("Field8", "Firmado Electrónicamente");
                            fields1.SetField("Field9", sPersonaNombres);
                            fields1.SetField("Field10", persona);
                            fields1.SetField("Field11", sPersonaEmail);
                            fields1.SetField("Field12", sPersonaCelular);
                            fields1.SetField("Field13", this.gsIpAddress + " " + DateTime.Now);
                            fields1.SetField("Field14", sTokenValidador);
                            fields1.SetField("Field15", sLog);

                            fields1.SetField("Field16", "Firmado Electrónicamente");
                            fields1.SetField("Field17", sPersonaNombres);
                            fields1.SetField("Field18", persona);
                            fields1.SetField("Field19", sPersonaEmail);
                            fields1.SetField("Field20", this.gsIpAddress + " " + DateTime.Now);
                            fields1.SetField("Field21", sPersonaCelular);
                            fields1.SetField("Field22", sTokenValidador);
                            fields1.SetField("Field23", sLog);


                        }
                        else
                        {
                            // With a FIRMA object, each of the ten arrays xFTitulo through xFToken
                            // must exist, because iterating a missing one throws. Each entry is
                            // {"Campo": fieldName}, so one value can be written to several fields.
                            foreach (var fTitulo in jFirma["xFTitulo"])
                            {
                                fields1.SetField(fTitulo["Campo"].ToString(), "Firmado Electrónicamente");

                            }

                            foreach (var fEmail in jFirma["xFEmail"])
                            {
                                fields1.SetField(fEmail["Campo"].ToString(), sPersonaEmail);

                            }

                            foreach (var fCelular in jFirma["xFCelular"])
                            {
                                fields1.SetField(fCelular["Campo"].ToString(), sPersonaCelular);

                            }

                            foreach (var fNombres in jFirma["xFNombres"])
                            {
                                fields1.SetField(fNombres["Campo"].ToString(), sPersonaNombres);

                            }

                            foreach (var fDoc in jFirma["xFDoc"])
                            {
                                fields1.SetField(fDoc["Campo"].ToString(), persona);

                            }

                            foreach (var fIp in jFirma["xFIp"])
                            {
                                fields1.SetField(fIp["Campo"].ToString(), (this.gsIpAddress + " " + DateTime.Now));

                            }

                            // xFCodigo receives the stored value: the code itself, or for VCT the
                            // gateway's IdOtp. xFVerificacion receives what the signer typed.
                            foreach (var fCodigo in jFirma["xFCodigo"])
                            {
                                fields1.SetField(fCodigo["Campo"].ToString(), (sRta));

                            }

                            foreach (var fVerificacion in jFirma["xFVerificacion"])
                            {
                                fields1.SetField(fVerificacion["Campo"].ToString(), sVerificacion);

                            }

                            foreach (var fLog in jFirma["xFLog"])
                            {
                                fields1.SetField(fLog["Campo"].ToString(), sLog);

                            }

                            foreach (var fToken in jFirma["xFToken"])
                            {
                                fields1.SetField(fToken["Campo"].ToString(), sTokenValidador);

                            }


                        }




                    }
                    else if (stamper.AcroFields.GetField("xFIp").Trim() == "")
                    {
                        fields1.SetField("xFTitulo", "Firmado Electrónicamente");
                        fields1.SetField("xFEmail", sPersonaEmail);
                        fields1.SetField("xFCelular", sPersonaCelular);
                        fields1.SetField("xFNombres", sPersonaNombres);
                        fields1.SetField("xFDoc", persona);
                        fields1.SetField("xFIp", this.gsIpAddress + " " + DateTime.Now);
                        fields1.SetField("xFCodigo", sRta);
                        fields1.SetField("xFVerificacion", sVerificacion);
                        fields1.SetField("xFLog", sLog);
                        fields1.SetField("xFToken", sTokenValidador);
                    }
                    else
                    {
                        // In the second block the log and token fields are named xLog2 and
                        // xToken2, without the F carried by the other names.
                        fields1.SetField("xFTitulo2", "Firmado Electrónicamente");
                        fields1.SetField("xFNombres2", sPersonaNombres);
                        fields1.SetField("xFDoc2", persona);
                        fields1.SetField("xFEmail2", sPersonaEmail);
                        fields1.SetField("xFCelular2", sPersonaCelular);
                        fields1.SetField("xFIp2", this.gsIpAddress + " " + DateTime.Now);
                        fields1.SetField("xFCodigo2", sRta);
                        fields1.SetField("xFVerificacion2", sVerificacion);
                        fields1.SetField("xLog2", sLog);
                        fields1.SetField("xToken2", sTokenValidador);
                    }


                    // Flattening turns the filled fields into fixed page content, so the stamped
                    // values can no longer be edited as form fields.
                    stamper.FormFlattening = true;
                    stamper.Close();
                    oTemporal.Close(); // iTextSharp.LGPLv2.Core leaves the stream open on Close
                    reader.Close();

                    trace.GetInstance.escribir(1, "udpDoc", "INsert Update Documento");
                    // Registers the stamped temporary PDF as the document's file. null command and
                    // GSQL are passed, so the registration is not tied to any transaction of this
                    // method.
                    oRNDoc.insertUpdateArchivoLocalv2(string.Empty, "Producto", sArchivo, DateTime.Now.ToString("yyyy/MM/dd", CultureInfo.InvariantCulture), sRuta, sRutaTemporal, "Imagenes", "NINTERNO", ".pdf", string.Empty, DateTime.Now.ToString("yyyy/MM/dd", CultureInfo.InvariantCulture), sArchivo, "PDF FRM", sProducto, sNoDoc, "WEB", "1", gsIdKatios, null, null);
                    // Records diary transaction 9001 for the signer, identified as tdoc-ndoc, with
                    // origin wrSignPDF. The returned XML is kept in Result and not checked.
                    Result = oRND.crearTransaccionDiario("9001", 0d, sTdoc + "-" + sNdoc, "wrSignPDF", "6901", "", "", null, "P", "0", "", "", "1", "12345678", "1", "1", "", "<CATEGORIAS></CATEGORIAS>", "", "", "", null);

                    // Success is judged by lError from the last sql_SeleccionValor above, either
                    // the FIRMADO update or the CausalesXProceso update. Only the value 1 is
                    // answered as ERROR 0; anything else becomes 10005 with sError. rchzOTP
                    // follows the same convention.
                    if (lError == 1)
                    {
                        xRespuesta.LoadXml("<RESPUESTA><ERROR>0</ERROR>" +
                            "<DESCRIPCION></DESCRIPCION>" +
                            "</RESPUESTA>");
                    }
                    else
                    {
                        xRespuesta.LoadXml("<RESPUESTA><ERROR>10005</ERROR>" +
                            "<DESCRIPCION>" + sError + "</DESCRIPCION>" +
                            "</RESPUESTA>");
                    }

                }
                else
                {
                    xRespuesta.LoadXml("<RESPUESTA><ERROR>10003</ERROR>" +
                       "<DESCRIPCION> No Codigo para validar </DESCRIPCION>" +
                       "</RESPUESTA>");
                }

            }
            catch (Exception err)
            {
                xRespuesta.LoadXml("<RESPUESTA><ERROR>10004</ERROR>" +
                       "<DESCRIPCION>" + err.Message + "</DESCRIPCION>" +
                       "</RESPUESTA>");
            }
            trace.GetInstance.escribir(2, "valOTP", "salio lsRta:" + xRespuesta.OuterXml);

            trace.GetInstance.escribir(0, "valOTP", "salio IdDoc:" + sIdDoc + " sNoDoc: " + sNoDoc);
            return xRespuesta;
        }

        /// <summary>
        /// Signs the document as valOTP does (its diary entry is "wrSignPDF"): the kind of code
        /// (tipoAutenticacion, when sTipo is empty) and the code (codigoVerificacion) come in jParams.
        /// </summary>
        public XmlDocument wrSignPdf(string sIdDoc, string sNoDoc, string sTdoc, string sNdoc, string sTipo, JObject jParams)
        {
            // An empty sTipo is read from tipoAutenticacion. A missing key throws before valOTP
            // runs, and nothing here catches it.
            if (sTipo == "")
                sTipo = jParams["tipoAutenticacion"].ToString();
            return valOTP(sIdDoc, sNoDoc, sTdoc, sNdoc, sTipo, jParams["codigoVerificacion"].ToString());
        }

        /// <summary>
        /// Signs the PDF UrlOrigen + NombreArchivoOrigen + ".pdf" in place with the certificate and
        /// password in jParams. It keeps a dated copy, writes a non-editable version to a _temporal
        /// file with DisableEdit, signs that file back onto the source path and deletes the
        /// temporary file. Returns an empty XmlDocument, and exceptions propagate.
        /// </summary>
        public XmlDocument SignCertificate(JObject jParams)
        {

            XmlDocument xRespuesta = new XmlDocument();
            trace.GetInstance.escribir(2, "SignCertificate", "entra");

            string sUrlOrigen = jParams["UrlOrigen"].ToString();
            string sNombreArchivoOrigen = jParams["NombreArchivoOrigen"].ToString();
            string sCertificate = jParams["Certificado"].ToString();
            string sPassword = jParams["Contraseña"].ToString();
            string sFecha = jParams["Fecha"].ToString();
            string sFileOrigen;
            string sFileCopy;
            string FilePlanoFirmado;
            sFileOrigen = sUrlOrigen + sNombreArchivoOrigen + ".pdf";
            // The backup is named NombreArchivoOrigen + "_Copia_" + yyyyMMdd + ".pdf". File.Copy
            // without overwrite throws when that file exists, so signing the same file a second
            // time on the same day fails before anything changes.
            sFileCopy = sUrlOrigen + sNombreArchivoOrigen + "_Copia_" + DateTime.Now.ToString("yyyyMMdd") + ".pdf";
            FilePlanoFirmado = sUrlOrigen + sNombreArchivoOrigen + "_temporal.pdf";
            File.Copy(sFileOrigen, sFileCopy);

            SingPDFDocs oFirma = new SingPDFDocs();
            oFirma.DisableEdit(sFileOrigen, FilePlanoFirmado);
            trace.GetInstance.escribir(2, "SignCertificate", "disabled edit");
            oFirma.SignPdf(FilePlanoFirmado, sFileOrigen, sCertificate, sPassword, sFecha);
            trace.GetInstance.escribir(2, "SignCertificate", "signpdf");
            System.IO.File.Delete(FilePlanoFirmado);

            return xRespuesta;
        }

        /// <summary>
        /// Returns the Log text that SP_GetLogDocumentos gives for a token. On any failure,
        /// including a reply without RESPUESTA/Log, the exception message is returned instead, so
        /// the caller receives a string either way.
        /// </summary>
        public string GetLogDocumento(string sToken)
        {
            XmlDocument xRepConfigDoc = new XmlDocument();
            long lError = 0;
            string sError = "";
            GSQL loSQL = new GSQL(gsConexion);
            SqlCommand oCmdEjecutar = loSQL.crearComando(ref lError, ref sError);
            string sLog = "";

            try
            {
                SqlParameter oPrm;
                oCmdEjecutar.Parameters.Clear();
                oCmdEjecutar.CommandType = CommandType.StoredProcedure;
                oCmdEjecutar.CommandText = "SP_GetLogDocumentos";
                oPrm = oCmdEjecutar.Parameters.Add("@IdKatios", SqlDbType.VarChar);
                oPrm.Value = gsIdKatios;
                oPrm = oCmdEjecutar.Parameters.Add("@Token", SqlDbType.VarChar);
                oPrm.Value = sToken;
                xRepConfigDoc = loSQL.sql_SeleccionRegistrosXMLExplicit(oCmdEjecutar, ref lError, ref sError, false, false);
                sLog = xRepConfigDoc.SelectSingleNode("RESPUESTA/Log").InnerText;
                if (lError != 0)
                {
                    throw new Exception(sError);
                }

            }
            catch (Exception err)
            {
                lError = lError == 0 ? 9999 : lError;
                sLog = err.Message;
                return sLog;

            }
            loSQL.closeConnection();
            return sLog;

        }




        /// <summary>
        /// Marks a signer RECHAZADO unless the signer row already says FIRMADO. Both validation
        /// columns become 3, FechaFirma is set to now, and Comentario takes sVerificacion, which
        /// here carries the rejection text rather than a code. Returns ERROR 0 when the update
        /// leaves lError at 1, 10005 with sError otherwise, 10003 for an already signed document
        /// and 10004 on an exception.
        /// </summary>
        public XmlDocument rchzOTP(string sIdDoc, string sNoDoc, string sTdoc, string sNdoc, string sTipo, string sVerificacion)
        {
            conectBD goConectBD = new conectBD(gsIdKatios);
            string gsConexion = goConectBD.getEmpresaBDat();
            GSQL GSQL1 = new GSQL(gsConexion);
            long lError = 0;
            string sError = "";
            object obj;
            XmlDocument xRta = new XmlDocument();
            XmlDocument xRespuesta = new XmlDocument();
            XmlDocument xRtaNoti = new XmlDocument();

            ConvertJson oConvert = new ConvertJson();
            RNDiario oRND = new RNDiario(gsIdKatios);
            string sCampo = "";
            int iValida = 0;
            string sValida = "";

            Random getrandom = new Random();
            trace.GetInstance.escribir(0, "valOTP", "Entro IdDoc:" + sIdDoc + " sNoDoc: " + sNoDoc + " sTdoc: " + sTdoc + "" +
                " sNDoc: " + sNdoc + " sTipo: " + sTipo + " sVerificacion: " + sVerificacion);
            try
            {

                obj = "select " +
                " DNT.Estado " +
                " from DocumentosxNoDoc DN " +
                " inner join DocumentosxNoDocXTercero DNT on dn.idDoc = DNT.iddoc and dn.Nodoc = DNT.NoDoc " +
                " where DNT.Nodoc='" + SqlTexto(sNoDoc) + "' and " +
                " DNT.IdDoc='" + SqlTexto(sIdDoc) + "' and " +
                " DNT.nDoc='" + SqlTexto(sNdoc) + "' ";
                sValida = GSQL1.sql_SeleccionValor(obj.ToString(), ref lError, ref sError);
                // Estado is compared trimmed and upper-cased, so "firmado " also blocks the
                // rejection.
                if (sValida.Trim().ToUpper() != "FIRMADO")
                {
                    trace.GetInstance.escribir(2, "valOTP", "ENVIA MENSAJE");


                    obj = "update DocumentosxNoDocxTercero set  CelularValidacion=3,EmailValidacion=3" +
                        " , Estado='RECHAZADO', FechaFirma='" + DateTime.Now + "' , Comentario='" + SqlTexto(sVerificacion) + "' " +
                        " WHERE IdKatios = '" + this.gsIdKatios + "' AND IdDoc ='" + SqlTexto(sIdDoc) + "' " +
                        "AND NoDoc ='" + SqlTexto(sNoDoc) + "' AND NDoc ='" + SqlTexto(sNdoc) + "'";
                    string sRta = GSQL1.sql_SeleccionValor(obj.ToString(), ref lError, ref sError);

                    if (lError == 1)
                    {
                        if (iValida == 1)
                        {
                            xRespuesta.LoadXml("<RESPUESTA><ERROR>10001</ERROR>" +
                       "<DESCRIPCION>Codigo no coincide</DESCRIPCION>" +
                       "</RESPUESTA>");
                        }
                        else
                        {
                            xRespuesta.LoadXml("<RESPUESTA><ERROR>0</ERROR>" +
                                "<DESCRIPCION></DESCRIPCION>" +
                                "</RESPUESTA>");
                        }
                    }
                    else
                    {
                        xRespuesta.LoadXml("<RESPUESTA><ERROR>10005</ERROR>" +
                      "<DESCRIPCION>" + sError + "</DESCRIPCION>" +
                      "</RESPUESTA>");
                    }

                }
                else
                {
                    xRespuesta.LoadXml("<RESPUESTA><ERROR>10003</ERROR>" +
                      "<DESCRIPCION>Documento Firmado</DESCRIPCION>" +
                      "</RESPUESTA>");
                }




            }
            catch (Exception err)
            {
                xRespuesta.LoadXml("<RESPUESTA><ERROR>10004</ERROR>" +
                       "<DESCRIPCION>" + err.Message + "</DESCRIPCION>" +
                       "</RESPUESTA>");
            }
            trace.GetInstance.escribir(2, "valOTP", "salio lsRta:" + xRespuesta.OuterXml);

            trace.GetInstance.escribir(0, "valOTP", "salio IdDoc:" + sIdDoc + " sNoDoc: " + sNoDoc);
            return xRespuesta;
        }


        /// <summary>
        /// Sends each signer of a request a link to the sign-pdf route, for every document when
        /// sIdDoc is "*" or only for the named one otherwise. The link goes by SMS, or by email
        /// with HTML from LinksignDoc.xsl. The answer counts what was sent as "SMS:n EMAILS:m".
        /// </summary>
        public XmlDocument linkSignDoc(string sIdDoc, string sNoDoc, string sParams)
        {
            /**
            Sentencias para Enviar el Link para poder ser firmados
            */

            conectBD goConectBD = new conectBD(gsIdKatios);
            string gsConexion = goConectBD.getEmpresaBDat();
            GSQL GSQL1 = new GSQL(gsConexion);
            long lError = 0;
            string sError = "";
            object obj;
            string sCampo = "";
            XmlDocument xRta = new XmlDocument();
            string sCelular = "";
            string sEmail = "";
            string sLink = "";
            string sTdoc = "";
            string sNdoc = "";
            string sNombre = "";
            string sNombreDocumento = "";
            int iCantSMS = 0;
            int iCantEmail = 0;

            RNDiario oRND = new RNDiario(gsIdKatios);
            XmlDocument xRtaNoti = new XmlDocument();
            XmlDocument xRespuesta = new XmlDocument();
            ConvertJson oConvert = new ConvertJson();
            

            try
            {
                trace.GetInstance.escribir(0, "linkSignDoc", "Entro IdDoc:" + sIdDoc + " sNoDoc: " + sNoDoc);
                // "*" drops the IdDoc filter, so rows for every document of the request are
                // selected.
                if (sIdDoc.Trim() == "*")
                {
                    obj = "select doc.idkey, doc.IdDoc, doctercero.celular, doctercero.email, doctercero.Tdoc, DocTercero.NDoc, per.Nombres, DD.Nombre as NombreDocumento from DocumentosxNoDoc Doc " +
                    "inner Join DocumentosxNoDocXTercero DocTercero on Doc.IdKatios = DocTercero.IdKatios and Doc.NoDoc = DocTercero.NoDoc " +
                    " inner join Personas Per on Per.ndoc = DocTercero.NDoc " +
                    " inner join DocumentosDefinicion DD on doc.iddoc = dd.IdDoc " +
                    " where DocTercero.Nodoc='" + SqlTexto(sNoDoc) + "' FOR XML RAW,TYPE";
                }
                else
                {
                    obj = "select doc.idkey, doc.IdDoc, doctercero.celular, doctercero.email, doctercero.Tdoc, DocTercero.NDoc, per.Nombres, DD.Nombre as NombreDocumento from DocumentosxNoDoc Doc " +
                    "inner Join DocumentosxNoDocXTercero DocTercero on Doc.IdKatios = DocTercero.IdKatios and Doc.NoDoc = DocTercero.NoDoc " +
                    " inner join Personas Per on Per.ndoc = DocTercero.NDoc " +
                    " inner join DocumentosDefinicion DD on doc.iddoc = dd.IdDoc " +
                    " where DocTercero.Nodoc='" + SqlTexto(sNoDoc) + "' and " +
                    "DocTercero.IdDoc='" + SqlTexto(sIdDoc) + "' FOR XML RAW,TYPE";
                }


                xRta = GSQL1.sql_SeleccionRegistrosXMLV2(obj.ToString(), ref lError, ref sError);


                foreach (System.Xml.XmlNode nRec in xRta.SelectNodes("row"))
                {

                    sCelular = nRec.Attributes["celular"].InnerText.Trim();
                    sEmail = nRec.Attributes["email"].InnerText.Trim();
                    sTdoc= nRec.Attributes["Tdoc"].InnerText.Trim();
                    sNdoc = nRec.Attributes["NDoc"].InnerText.Trim();
                    sNombre = nRec.Attributes["Nombres"].InnerText.Trim();
                    sNombreDocumento= nRec.Attributes["NombreDocumento"].InnerText.Trim();
                    // The link is URLxFirmar + F/sign-pdf/tenant/IdDoc/NoDoc/Tdoc/Ndoc/0.
                    // searchDocSign builds the same route with a final 1.
                    sLink = System.Configuration.ConfigurationManager.AppSettings["URLxFirmar"] + "F/sign-pdf/" + gsIdKatios + "/" + sIdDoc + "/" + sNoDoc + "/"+sTdoc+"/"+sNdoc+"/0";
                    // The HTML body is built from the link, the signer's Nombres and the
                    // definition's Nombre through LinksignDoc.xsl; only the email uses it.
                    sCampo = armarHtmlLinkDoc("Sign", sLink, sNombre, sNombreDocumento);
                    trace.GetInstance.escribir(0, "linkSignDoc", "Datos: sCelular:" + sCelular + " sEmail: " + sEmail + " sTdoc: " + sTdoc + " sNdoc: " + sNdoc);

                    sEmail = "pruebas@empresa.example";
                    sCelular = "3000000000";

                    // An SMS goes only when there is no email but there is a phone. Otherwise an
                    // email goes when there is one, and a row with neither is counted nowhere.
                    if (sEmail == "" && sCelular != "")
                    {
                        
                        xRtaNoti = oRND.AddDiarioNotificacion(sTdoc, sNdoc, "6901", sCelular, "Pulse " + sLink + " para DILIGENCIAR el documento", "SMSXFIRMAR", null, null, "1", "", "");
                        iCantSMS++;
                    }
                    else
                    if (sEmail != "")
                    {
                        xRtaNoti = oRND.AddDiarioNotificacion(sTdoc, sNdoc, "6901", sEmail, false, "Diligenciar Documento", "", "MAILXFIRMAR", sCampo, null, null, "", "", "1", "", "0");
                        iCantEmail++;
                    }
                }


                // The answer is ERROR 0 with the two counters, whatever the individual
                // notification calls returned.
                xRespuesta.LoadXml("<RESPUESTA><ERROR>0</ERROR>" +
                    "<DESCRIPCION> SMS:"+ iCantSMS.ToString()+" EMAILS:"+ iCantEmail.ToString() + "</DESCRIPCION>" +
                    "</RESPUESTA>");

            }
            catch (Exception err)
            {
                xRespuesta.LoadXml("<RESPUESTA><ERROR>10004</ERROR>" +
                       "<DESCRIPCION>" + err.Message + "</DESCRIPCION>" +
                       "</RESPUESTA>");
            }
            trace.GetInstance.escribir(2, "valOTP", "salio lsRta:" + xRespuesta.OuterXml);

            trace.GetInstance.escribir(0, "valOTP", "salio IdDoc:" + sIdDoc + " sNoDoc: " + sNoDoc);
            return xRespuesta;


        }



        /// <summary>
        /// Same flow as linkSignDoc, but for the edit-pdf route, with the LinkEditDoc.xsl body and
        /// the SMSXFIRMAREDICION and MAILXFIRMAREDICION notification settings.
        /// </summary>
        public XmlDocument linkEditDoc(string sIdDoc, string sNoDoc, string sParams)
        {
            /**
            Sentencias para Enviar el Link para poder ser editados
            */

            conectBD goConectBD = new conectBD(gsIdKatios);
            string gsConexion = goConectBD.getEmpresaBDat();
            GSQL GSQL1 = new GSQL(gsConexion);
            long lError = 0;
            string sError = "";
            object obj;
            string sCampo = "";
            XmlDocument xRta = new XmlDocument();
            string sCelular = "";
            string sEmail = "";
            string sLink = "";
            string sTdoc = "";
            string sNdoc = "";
            string sNombre = "";
            string sNombreDocumento = "";
            int iCantSMS = 0;
            int iCantEmail = 0;

            RNDiario oRND = new RNDiario(gsIdKatios);
            XmlDocument xRtaNoti = new XmlDocument();
            XmlDocument xRespuesta = new XmlDocument();
            ConvertJson oConvert = new ConvertJson();


            try
            {
                trace.GetInstance.escribir(0, "linkEditDoc", "Entro IdDoc:" + sIdDoc + " sNoDoc: " + sNoDoc);
                if (sIdDoc.Trim() == "*")
                {
                    obj = "select doc.idkey, doc.IdDoc, doctercero.celular, doctercero.email, doctercero.Tdoc, DocTercero.NDoc, per.Nombres, DD.Nombre as NombreDocumento from DocumentosxNoDoc Doc " +
                    "inner Join DocumentosxNoDocXTercero DocTercero on Doc.IdKatios = DocTercero.IdKatios and Doc.NoDoc = DocTercero.NoDoc " +
                    " inner join Personas Per on Per.ndoc = DocTercero.NDoc " +
                    " inner join DocumentosDefinicion DD on doc.iddoc = dd.IdDoc " +
                    " where DocTercero.Nodoc='" + SqlTexto(sNoDoc) + "' FOR XML RAW,TYPE";
                }
                else
                {
                    obj = "select doc.idkey, doc.IdDoc, doctercero.celular, doctercero.email, doctercero.Tdoc, DocTercero.NDoc, per.Nombres, DD.Nombre as NombreDocumento from DocumentosxNoDoc Doc " +
                    "inner Join DocumentosxNoDocXTercero DocTercero on Doc.IdKatios = DocTercero.IdKatios and Doc.NoDoc = DocTercero.NoDoc " +
                    " inner join Personas Per on Per.ndoc = DocTercero.NDoc " +
                    " inner join DocumentosDefinicion DD on doc.iddoc = dd.IdDoc " +
                    " where DocTercero.Nodoc='" + SqlTexto(sNoDoc) + "' and " +
                    "DocTercero.IdDoc='" + SqlTexto(sIdDoc) + "' FOR XML RAW,TYPE";
                }


                xRta = GSQL1.sql_SeleccionRegistrosXMLV2(obj.ToString(), ref lError, ref sError);


                foreach (System.Xml.XmlNode nRec in xRta.SelectNodes("row"))
                {

                    sCelular = nRec.Attributes["celular"].InnerText.Trim();
                    sEmail = nRec.Attributes["email"].InnerText.Trim();
                    sTdoc = nRec.Attributes["Tdoc"].InnerText.Trim();
                    sNdoc = nRec.Attributes["NDoc"].InnerText.Trim();
                    sNombre = nRec.Attributes["Nombres"].InnerText.Trim();
                    sNombreDocumento = nRec.Attributes["NombreDocumento"].InnerText.Trim();
                    // The edit route mirrors the sign route: URLxFirmar +
                    // F/edit-pdf/tenant/IdDoc/NoDoc/Tdoc/Ndoc/0.
                    sLink = System.Configuration.ConfigurationManager.AppSettings["URLxFirmar"] + "F/edit-pdf/" + gsIdKatios + "/" + sIdDoc + "/" + sNoDoc + "/" + sTdoc + "/" + sNdoc + "/0";

                    sCampo = armarHtmlLinkDoc("Edit", sLink, sNombre, sNombreDocumento);
                    trace.GetInstance.escribir(0, "linkEditDoc", "Datos: sCelular:" + sCelular + " sEmail: " + sEmail + " sTdoc: " + sTdoc + " sNdoc: " + sNdoc);

                    sEmail = "pruebas@empresa.example";
                    sCelular = "3000000000";

                    if (sEmail == "" && sCelular != "")
                    {
                        xRtaNoti = oRND.AddDiarioNotificacion(sTdoc, sNdoc, "6901", sCelular, "Pulse " + sLink + " para DILIGENCIAR el documento", "SMSXFIRMAREDICION", null, null, "1", "", "");
                        iCantSMS++;
                    }
                    else
                    {
                        if (sEmail != "")
                        {
                            xRtaNoti = oRND.AddDiarioNotificacion(sTdoc, sNdoc, "6901", sEmail, false, "Diligenciar Documento", "", "MAILXFIRMAREDICION", sCampo, null, null, "", "", "1", "", "0");
                            iCantEmail++;
                        }
                    }

                }


                xRespuesta.LoadXml("<RESPUESTA><ERROR>0</ERROR>" +
                    "<DESCRIPCION> SMS:" + iCantSMS.ToString() + " EMAILS:" + iCantEmail.ToString() + "</DESCRIPCION>" +
                    "</RESPUESTA>");

            }
            catch (Exception err)
            {
                xRespuesta.LoadXml("<RESPUESTA><ERROR>10004</ERROR>" +
                       "<DESCRIPCION>" + err.Message + "</DESCRIPCION>" +
                       "</RESPUESTA>");
            }
            trace.GetInstance.escribir(2, "valOTP", "salio lsRta:" + xRespuesta.OuterXml);

            trace.GetInstance.escribir(0, "valOTP", "salio IdDoc:" + sIdDoc + " sNoDoc: " + sNoDoc);
            return xRespuesta;
        }

        /// <summary>
        /// Wraps three values in
        /// &lt;DATOS&gt;&lt;LINK/&gt;&lt;NOMBRES/&gt;&lt;NDOCUMENTO/&gt;&lt;/DATOS&gt; and
        /// transforms them to HTML with an XSL file chosen by sTipo. On any exception it returns
        /// "ERROR:" plus the message instead of HTML.
        /// </summary>
        public string armarHtmlLinkDoc(string sTipo, string sLink, string sNombre, string sNombreDocumento)
        {
            string sRta = "";
            string sXml = "<DATOS>"; 
            RNGeneral oRNGen = new RNGeneral(gsIdKatios);
            XmlDocument xDatos = new XmlDocument();

            try
            {


                trace.GetInstance.escribir(0, "armarHtmlLinkEditDoc", "Entro sLink:" + sLink);
                string sArchivoTransformacion = "";

                // "Edit" and "Sign" use shared stylesheets under pathBase/Docs/xFirmar. "MailOTP"
                // uses one in the tenant's own folder, pathBase/Docs/tenant/MailOTP.xsl. Any other
                // sTipo leaves the path empty.
                if (sTipo == "Edit")
                {

                    sArchivoTransformacion = System.Configuration.ConfigurationManager.AppSettings["pathBase"].ToString() + "/Docs/xFirmar/LinkEditDoc.xsl";
                }

                if (sTipo == "Sign")
                {

                    sArchivoTransformacion = System.Configuration.ConfigurationManager.AppSettings["pathBase"].ToString() + "/Docs/xFirmar/LinksignDoc.xsl";

                }

                if (sTipo == "MailOTP")
                {

                    sArchivoTransformacion = System.Configuration.ConfigurationManager.AppSettings["pathBase"].ToString() + "/Docs/" + gsIdKatios + "/MailOTP.xsl";

                }

                // The values are concatenated into XML text as given, so a value containing < or &
                // makes LoadXml throw and produces the "ERROR:" result.
                sXml = sXml + "<LINK>" + sLink + "</LINK>";
                sXml = sXml + "<NOMBRES>" + sNombre + "</NOMBRES>";
                sXml = sXml + "<NDOCUMENTO>" + sNombreDocumento + "</NDOCUMENTO>";
                sXml = sXml + "</DATOS>";
                xDatos.LoadXml(sXml);
                sRta = oRNGen.transformXMLToHtml(xDatos, sArchivoTransformacion);



            }
            catch (Exception errz)
            {
                 sRta = "ERROR:" + errz.Message ;
                trace.GetInstance.escribir(0, "armarHtmlLinkEditDoc", sRta);
            }
            trace.GetInstance.escribir(0, "armarHtmlLinkEditDoc", "Salio");
            return sRta;

        }

        /// <summary>
        /// Serializes objInput with JavaScriptSerializer, posts it as UTF-8 JSON to strURL and
        /// parses the whole reply as one JSON object. An sToken header is added only when sToken is
        /// not empty. In the catch, the exception message itself is handed to JObject.Parse;
        /// sendOTPPelrizo and valOTPPelrizo wrap the call and turn whatever it throws into an empty
        /// string.
        /// </summary>
        public Newtonsoft.Json.Linq.JObject CallWebRequestPOST(string strURL, object objInput, string sToken)
        {

            trace.GetInstance.escribir(0, "CallWebRequestPOST", "Entra");

            try
            {
                var Serializer = new System.Web.Script.Serialization.JavaScriptSerializer();
                string inputJson = Serializer.Serialize(objInput);
                byte[] byteOriginalData = System.Text.Encoding.UTF8.GetBytes(inputJson);

                trace.GetInstance.escribir(0, "CallWebRequestPOST", "inputJson bytes: " + byteOriginalData.Length.ToString());

                WebRequest WebReq = WebRequest.Create(strURL);

                WebReq.Method = "POST";

                if (sToken != "")
                {
                    WebReq.Headers.Add("sToken", sToken);
                }

                WebReq.ContentType = "application/json; charset=utf-8";
                // ContentLength is the UTF-8 byte count rather than the character count, so
                // multi-byte characters are counted correctly. It must be set before the request
                // stream is opened.
                WebReq.ContentLength = byteOriginalData.Length;
                WebReq.GetRequestStream().Write(byteOriginalData, 0, byteOriginalData.Length);

                // GetResponse throws a WebException for HTTP error statuses, which sends control
                // to the catch.
                string sr; var httpResponse = (HttpWebResponse)WebReq.GetResponse();

                using (var streamReader = new StreamReader(httpResponse.GetResponseStream()))
                {
                    sr = streamReader.ReadToEnd();
                }
                Newtonsoft.Json.Linq.JObject jResponse;
                jResponse = Newtonsoft.Json.Linq.JObject.Parse(sr);
                trace.GetInstance.escribir(0, "CallWebRequestPOST", "Salio");
                return jResponse;
            }
            catch (Exception ex)
            {
                trace.GetInstance.escribir(0, "CallWebRequestPOST", "Error: " + ex.Message);
                return Newtonsoft.Json.Linq.JObject.Parse(ex.Message);
            }
        }


        /// <summary>
        /// Returns the request, its documents and each document's signers as nested FOR XML AUTO
        /// elements (Proceso, Documentos, DocTercero). On success the XML is returned directly from
        /// the try, skipping the exit traces. On an exception a 10004 RESPUESTA is returned.
        /// </summary>
        public XmlDocument getxFirmar(string sIdDoc, string sNoDoc, string sParams)
        {
            conectBD goConectBD = new conectBD(gsIdKatios);
            string gsConexion = goConectBD.getEmpresaBDat();
            GSQL GSQL1 = new GSQL(gsConexion);
            long lError = 0;
            string sError = "";
            object obj;
            XmlDocument xRta = new XmlDocument();

            RNDiario oRND = new RNDiario(gsIdKatios);
            XmlDocument xRespuesta = new XmlDocument();
            ConvertJson oConvert = new ConvertJson();

            try
            {
                trace.GetInstance.escribir(0, "getxFirmar", "Entro IdDoc:" + sIdDoc + " sNoDoc: " + sNoDoc);

                obj = "select Proceso.Idkatios, Proceso.IdSolicitud, Proceso.Descripcion, Proceso.TDoc, Proceso.NDoc, Proceso.Comercial, Proceso.Fecha, Proceso.OFCodigo, Documentos.IdDoc, Documentos.Nombre, Documentos.Producto, Documentos.Estado, Documentos.FechaCreacion, " +
                " DocTercero.Tdoc, DocTercero.NDoc, DocTercero.estado as EstadoDocTercero " +
                " from SolicitudesxFondo Proceso " +
                " inner join DocumentosxNoDoc Documentos on Proceso.idkatios = Documentos.IdKatios and Proceso.IdSolicitud = Documentos.NoDoc " +
                " inner Join DocumentosxNoDocXTercero DocTercero on Documentos.IdKatios = DocTercero.IdKatios and Documentos.NoDoc = DocTercero.NoDoc " +
                " where  Proceso.Idkatios='" + this.gsIdKatios + "' and  Proceso.IdSolicitud='" + SqlTexto(sNoDoc) + "' FOR XML AUTO,TYPE";

                xRta = GSQL1.sql_SeleccionRegistrosXMLV2(obj.ToString(), ref lError, ref sError);






                return xRta;

            }
            catch (Exception err)
            {
                xRespuesta.LoadXml("<RESPUESTA><ERROR>10004</ERROR>" +
                       "<DESCRIPCION>" + err.Message + "</DESCRIPCION>" +
                       "</RESPUESTA>");
            }
            trace.GetInstance.escribir(2, "getxFirmar", "salio lsRta:" + xRespuesta.OuterXml);

            trace.GetInstance.escribir(0, "getxFirmar", "salio IdDoc:" + sIdDoc + " sNoDoc: " + sNoDoc);
            return xRespuesta;



        }

        /// <summary>
        /// Puts a signer back to PENDIENTE: validation flags 0, Comentario, EmailOTP, CelularOTP
        /// and CelularIP emptied, and FechaFirma set to now. Parameter order is NoDoc, IdDoc, NDoc,
        /// unlike the other methods. Returns lError as sql_SeleccionValor left it, or 1 when an
        /// exception occurs.
        /// </summary>
        public long GetUpSignDoc(string sNoDoc, string sIdDoc, string sNDoc) {

            trace.GetInstance.escribir(0, "GetUpSignDoc", "Entro sNoDoc: "+ sNoDoc + " sIdDoc: "+ sIdDoc + " sNDoc: "+ sNDoc);
            conectBD goConectBD = new conectBD(gsIdKatios);
            string gsConexion = goConectBD.getEmpresaBDat();
            long lError = 0;
            string sError = "";
            string sRta = "";
            GSQL GSQL1 = new GSQL(gsConexion);
            try
            {
                string sSentencia = "update DocumentosxNoDocxTercero set  CelularValidacion=0,EmailValidacion=0" +
                " , Estado='PENDIENTE', FechaFirma='" + DateTime.Now + "' , Comentario='' , EmailOTP='' , CelularIP='' , CelularOTP=''  " +
                " WHERE IdKatios = '" + this.gsIdKatios + "' AND IdDoc ='" + SqlTexto(sIdDoc) + "' " +
                "AND NoDoc ='" + SqlTexto(sNoDoc) + "' AND NDoc ='" + SqlTexto(sNDoc) + "'";
                sRta = GSQL1.sql_SeleccionValor(sSentencia, ref lError, ref sError);
            }
            catch (Exception errz)
            {
                lError = 1;
                trace.GetInstance.escribir(0, "GetUpSignDoc", "Salio Error: "+errz.Message);
                return lError;
                
            }
            trace.GetInstance.escribir(0, "GetUpSignDoc", "Salio");
                return lError;


        }


        /// <summary>
        /// Resets a document for new signing. It reads the stored JFormulario, blanks the ten xF
        /// signature fields, saves the result through reiniciar_frm and commits, then calls addDoc
        /// and udpDoc with the cleared form to rebuild the rows and the PDF. Returns {"Exito": ...}
        /// on success or {"Error": ...} holding the failing line and method.
        /// </summary>
        public JObject ReiniciarFrm(string sIdDoc, int iNoDoc, string sTdoc, string sNdoc)
        {
            trace.GetInstance.escribir(0, "ReiniciarFrm: RN", "Entra");
           JObject Respuesta = new JObject();
            JObject Formulario;
            long lError = 0;
            string sError = "";
            GSQL loSQL = new GSQL(gsConexion);
            SqlCommand oCmdEjecutar = loSQL.crearTransaccion(ref lError, ref sError);
            Documentos.Models.Respuesta oRespuesta = new Documentos.Models.Respuesta();
            bool bConfirmado = false;
            

            try
            {
                Formulario = getJFrm(sIdDoc, iNoDoc, ref lError, ref sError, loSQL, oCmdEjecutar);
                if (lError != 0) throw new Exception(sError);

                // Assigning through the indexer adds a property that is missing, so the saved form
                // ends up with all ten keys, empty.
                Formulario["FORM"]["xFTitulo"] = "";
                Formulario["FORM"]["xFEmail"] = "";
                Formulario["FORM"]["xFCelular"] = ""; ;
                Formulario["FORM"]["xFNombres"] = "";
                Formulario["FORM"]["xFDoc"] = "";
                Formulario["FORM"]["xFIp"] = "";
                Formulario["FORM"]["xFCodigo"] = "";
                Formulario["FORM"]["xFVerificacion"] = "";
                Formulario["FORM"]["xFLog"] = "";
                Formulario["FORM"]["xFToken"] = "";

                SqlParameter oPrm;
                oCmdEjecutar.Parameters.Clear();
                oCmdEjecutar.CommandType = CommandType.StoredProcedure;
                oCmdEjecutar.CommandText = "reiniciar_frm";
                oPrm = oCmdEjecutar.Parameters.Add("@IDKATIOS", SqlDbType.VarChar);
                oPrm.Value = this.gsIdKatios;
                oPrm = oCmdEjecutar.Parameters.Add("@IDDOC", SqlDbType.VarChar);
                oPrm.Value = sIdDoc;
                oPrm = oCmdEjecutar.Parameters.Add("@NODOC", SqlDbType.Int);
                oPrm.Value = iNoDoc;
                oPrm = oCmdEjecutar.Parameters.Add("@TDOC", SqlDbType.VarChar);
                oPrm.Value = sTdoc;
                oPrm = oCmdEjecutar.Parameters.Add("@NDOC", SqlDbType.VarChar);
                oPrm.Value = sNdoc;
                oPrm = oCmdEjecutar.Parameters.Add("@JFORMULARIO", SqlDbType.NVarChar);
                oPrm.Value = Formulario["FORM"].ToString();
                loSQL.sql_EjecutaSPQuery(oCmdEjecutar, ref lError, ref sError);
                if (lError != 0) throw new Exception(sError);
                // The commit comes before addDoc and udpDoc, so the reset form stays stored even
                // if they fail. bConfirmado keeps the catch from rolling back a committed
                // transaction.
                oCmdEjecutar.Transaction.Commit();
                bConfirmado = true;
                loSQL.closeConnection();

                // No command is passed, so addDoc and udpDoc each open and commit their own
                // transaction. A nonzero Codigo from either becomes the Error answer.
                oRespuesta = addDoc(sIdDoc, iNoDoc.ToString(),null,null);
                if (oRespuesta.Codigo != 0) throw new Exception(oRespuesta.Descripcion);

                oRespuesta = udpDoc(sIdDoc, iNoDoc.ToString(), Formulario["FORM"].ToString());
                if (oRespuesta.Codigo != 0) throw new Exception(oRespuesta.Descripcion);

                Respuesta.Add(new JProperty("Exito", "Documento actualizado correctamente."));

                trace.GetInstance.escribir(0, "ReiniciarFrm: RN", "Sale");

            }
            catch (Exception errz)
            {
                if (!bConfirmado)
                {
                    oCmdEjecutar.Transaction.Rollback();
                    loSQL.closeConnection();
                }
                // The true argument captures file information, so the reported line number comes
                // from the source when symbols are available.
                StackFrame stackFrame = (new System.Diagnostics.StackTrace(errz, true)).GetFrame(0);
                trace.GetInstance.escribir(1, "ReiniciarFrm. ", "Linea: " + stackFrame.GetFileLineNumber() + " Funcion: " + stackFrame.GetMethod() + errz.Message);
                Respuesta.Add(new JProperty("Error", "Linea: " + stackFrame.GetFileLineNumber() + "Funcion: " + stackFrame.GetMethod() + ". " + errz.Message));
            }
            return Respuesta;
        }

        /// <summary>
        /// Reads JFormulario through get_jFrmxDoc and returns it as {"FORM": object}. The procedure
        /// must yield a JSON array whose first element has a JFORMULARIO string, so
        /// [{"JFORMULARIO":"{\"A\":\"1\"}"}] gives {"FORM":{"A":"1"}}. Errors come back as
        /// {"Error": text} with lError 101 and sError set, which ReiniciarFrm checks.
        /// </summary>
        private JObject getJFrm(string sIdDoc, int iNoDoc, ref long lError, ref string sError, GSQL loSQL = null, SqlCommand oCmdEjecutar = null)
        {
            SqlDataReader oReader = null;
            JObject Respuesta = new JObject();
            string jsonString = "";
            bool bCierraConn = false;
            if (loSQL == null) {
                bCierraConn = true;
                loSQL = new GSQL(gsConexion);
            }
            // A caller's command is reused as is; ReiniciarFrm passes its transaction command.
            // Otherwise crearComando supplies one.
            if (oCmdEjecutar == null) oCmdEjecutar = loSQL.crearComando(ref lError, ref sError);
            trace.GetInstance.escribir(3, "getJFrm: RN", "Entra");
            try
            {
                SqlParameter oPrm;
                oCmdEjecutar.Parameters.Clear();
                oCmdEjecutar.CommandType = CommandType.StoredProcedure;
                oCmdEjecutar.CommandText = "get_jFrmxDoc";
                oPrm = oCmdEjecutar.Parameters.Add("@IDKATIOS", SqlDbType.VarChar);
                oPrm.Value = this.gsIdKatios;
                oPrm = oCmdEjecutar.Parameters.Add("@IDDOC", SqlDbType.VarChar);
                oPrm.Value = sIdDoc;
                oPrm = oCmdEjecutar.Parameters.Add("@NODOC", SqlDbType.Int);
                oPrm.Value = iNoDoc;
                loSQL.sql_EjecutaSPQuery(oCmdEjecutar, ref lError, ref sError);
                if (lError != 0) throw new Exception("Error: " + sError);
                oReader = oCmdEjecutar.ExecuteReader();
                // No rows counts as a failure and throws with sError as the message.
                if (lError != 0 || !oReader.HasRows) throw new Exception(sError);
                while (oReader.Read()) jsonString += oReader.GetString(0);
                Respuesta.Add("FORM", JObject.Parse(JArray.Parse(jsonString)[0]["JFORMULARIO"].ToString()));
            }
            catch (Exception errz)
            {
                StackFrame stackFrame = (new System.Diagnostics.StackTrace(errz, true)).GetFrame(0);
                trace.GetInstance.escribir(1, "getJFrm. ", "Linea: " + stackFrame.GetFileLineNumber() + " Funcion: " + stackFrame.GetMethod() + errz.Message);
                Respuesta.Add(new JProperty("Error", "Linea: " + stackFrame.GetFileLineNumber() + "Funcion: " + stackFrame.GetMethod() + ". " + errz.Message));
                lError = 101;
                sError = Respuesta["Error"].ToString();
            }
            // The reader is closed before returning because ReiniciarFrm runs reiniciar_frm on the
            // same command next. A connection cannot run another statement while a reader is open
            // on it, unless multiple active result sets are enabled.
            oReader?.Close();
            // Only a GSQL created here is closed. A caller's GSQL stays open for its transaction.
            if (bCierraConn) loSQL.closeConnection();
            trace.GetInstance.escribir(3, "getJFrm: RN", "Sale");
            return Respuesta;
        }



    }




}
