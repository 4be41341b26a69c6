/*
 * Fetches stock quantities for a product code from a remote inventory web page over HTTP and
 * writes them into XML documents supplied by the caller. GetInformacionInventarioBySKP builds a
 * query URL chosen by the identifier given to the constructor, downloads the HTML, and GetTableXML
 * cuts out the results table and parses it as XML. Merge and MergeAllPRD then find the table row
 * for each product by a cell id built from its codes and copy that row's fourth-cell label text
 * into an attribute. The constructor's identifier is the only shared state and selects both the
 * URL and how product codes are composed.
 */
using System;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Net;
using System.Web;
using System.Web.Http;
using System.Xml;

namespace M3.Negocio.Interfaz
{
    public class InterfazComerssia
    {
        /// <summary>
        /// Set once in the constructor; "NIETO" and "FM" each pick a URL template, and "NIETO" also
        /// makes every product match on the first code alone.
        /// </summary>
        private readonly string gsIdkatios;

        public InterfazComerssia(string sIdLorrinix)
		{
            gsIdkatios = sIdLorrinix;               
        }

        /// <summary>
        /// Fetches the table, then writes quantities into the M3PGL nodes of xPrds, returning that
        /// same document changed in place.
        /// </summary>
        public XmlDocument GetInventarioAllPRDS (string skp1, XmlDocument xPrds, string sInterfazID, string idUbicacion)
        {
            XmlDocument xTable = new XmlDocument();
            
            xTable = GetInformacionInventarioBySKP(skp1, sInterfazID, idUbicacion);
            return MergeAllPRD(xPrds, sInterfazID,xTable, skp1);
        }

        /// <summary>
        /// Same flow as GetInventarioAllPRDS, but updates the DISPONIBILIDAD nodes of
        /// xDisponibilidad and returns that document.
        /// </summary>
        public XmlDocument GetInventarioComerssia(string skp1, XmlDocument xDisponibilidad, string sInterfazID, string idUbicacion)
        {
            XmlDocument xTable = new XmlDocument();

            xTable = GetInformacionInventarioBySKP(skp1, sInterfazID, idUbicacion);
            return Merge(xDisponibilidad, xTable, skp1, sInterfazID);
        }

        public XmlDocument GetInformacionInventarioBySKP(string skp1, string sInterfazID, string idUbicacion)
        {
            string strResult= string.Empty;
            XmlDocument xTable = new XmlDocument();
            // If anything below throws, this root-only document is returned; it has no /table/tr
            // nodes, so the merge methods then change nothing.
            xTable.LoadXml("<RESPUESTA/>");
            
            string site;
            try
            {
                Trace.we7Trace.GetInstance.escribir(0, "GetInformacionInventarioBySKP", "entrO: prd" + skp1 + " IDUBICA " + idUbicacion);
                
                site = "";

                // For any other identifier, site stays empty, WebRequest.Create cannot build a
                // request from it, and the catch returns the default document.
                switch (gsIdkatios)
                {
                    case "NIETO":
                        // The location id builds both the warehouse and the cash register:
                        // idUbicacion "12" gives pi_sAlmacen=A12 and pi_sCaja=A1201. The product
                        // code is trimmed and escaped so characters such as spaces or & stay
                        // inside the parameter.
                        site = System.Configuration.ConfigurationManager.AppSettings["URLComerssia"] + "/pdpupload/webforms/wfConsultaInventarios.aspx" +
                                "?pi_sIdemp=NIETO" +
                                "&pi_sAlmacen=A" + idUbicacion +
                                "&pi_Tabla=Referencias" +
                                "&pi_sTexto=" + Uri.EscapeDataString(skp1.Trim()) +
                                "&pi_sTipo=1" +
                                "&pi_sLPrecio=PPUB" +
                                "&pi_sConvenio=" +
                                "&pi_sTerCli=" +
                                "&pi_sMostrarInv=TRUE" +
                                "&pi_sUsuario=DEMOUSR01" +
                                "&pi_sCaja=A"+idUbicacion+"01";
                        break;
                    case "FM":
                        // This variant ignores idUbicacion and always queries a fixed warehouse
                        // and register.
                        site = System.Configuration.ConfigurationManager.AppSettings["URLComerssia"] + "/pdpupload/webforms/wfConsultaInventarios.aspx" +
                                "?pi_sIdemp=BRATAVEX" +
                                "&pi_sAlmacen=001" +
                                "&pi_Tabla=Referencias" +
                                "&pi_sTexto=" + Uri.EscapeDataString(skp1.Trim()) +
                                "&pi_sTipo=1" +
                                "&pi_sLPrecio=PPUB" +
                                "&pi_sConvenio=" +
                                "&pi_sTerCli=" +
                                "&pi_sMostrarInv=TRUE" +
                                "&pi_sUsuario=DEMOUSR01" +
                                "&pi_sCaja=00101";
                        break;
                }

                Trace.we7Trace.GetInstance.escribir(1, "GetInformacionInventarioBySKP", site);

                HttpWebRequest request = (HttpWebRequest)WebRequest.Create(site);

                request.AutomaticDecompression = DecompressionMethods.GZip;
                request.Method = "GET";
                // This setting is process-wide and must be in place before GetResponse so the
                // HTTPS handshake may use TLS 1.0 to 1.2; it also affects every later request in
                // the process.
                System.Net.ServicePointManager.SecurityProtocol = System.Net.SecurityProtocolType.Tls | System.Net.SecurityProtocolType.Tls11 | System.Net.SecurityProtocolType.Tls12;
                // A non-success status makes GetResponse throw WebException, which lands in the
                // catch below.
                using (HttpWebResponse httpResponse = (HttpWebResponse)request.GetResponse())
                {
                    using (Stream stream = httpResponse.GetResponseStream())
                    using (StreamReader reader = new StreamReader(stream))
                    {
                        strResult = reader.ReadToEnd();
                    }
                }

                Trace.we7Trace.GetInstance.escribir(3, "GetInformacionInventarioBySKP", "HTML:");
                // A page without the expected table yields an empty document here rather than the
                // default root.
                xTable = GetTableXML(strResult);
                Trace.we7Trace.GetInstance.escribir(0, "GetInformacionInventarioBySKP", "SALIO:OK");
               

            }
            catch (Exception ex)
            {
                // The raw response is logged so parse failures can be diagnosed; it is empty if
                // the failure came before the body was read.
                Trace.we7Trace.GetInstance.escribir(3, "GetInformacionInventarioBySKP", "HTML:" + strResult);
                Trace.we7Trace.GetInstance.escribir(3, "GetInformacionInventarioBySKP", "ERROR:" + ex.Message);
            }
            
            return xTable;
        }

        /// <summary>
        /// Fetches the table and returns it; the loop reads each row's first-cell label id, and a
        /// row lacking one throws out of this method because nothing here catches it.
        /// </summary>
        public XmlDocument UpdateInventario(string skp1, string sInterfazID, string idUbicacion)
        {
            XmlDocument xTable = new XmlDocument();


            xTable = GetInformacionInventarioBySKP(skp1, sInterfazID, idUbicacion);

            foreach (XmlNode xProducto in xTable.SelectNodes("/table/tr"))
            {
                string skuProducto;
                skuProducto = xProducto.SelectSingleNode("td[1]/label/@id").InnerText;
            }
            return xTable;
        }

        /// <summary>
        /// Extraction is line-based: everything from the line containing "presentaDatos" through
        /// the line containing "&lt;/table&gt;" is concatenated without line breaks and must be
        /// well-formed XML, or LoadXml throws to the caller's catch.
        /// </summary>
        private XmlDocument GetTableXML(string sHtml)
        {
            XmlDocument xDocHtml = new XmlDocument();
            // Keeps LoadXml from fetching any external DTD or entity named in the HTML.
            xDocHtml.XmlResolver = null;
            bool Flag = false;
            string table = string.Empty;

            Trace.we7Trace.GetInstance.escribir(3, "GetTableXML", "ENTRO:");
            
            using (StringReader sr = new StringReader(sHtml))
            {
                string line;
                while ((line = sr.ReadLine()) != null)
                {
                    if (line.Contains("presentaDatos"))
                    {
                        Flag = true;
                    }
                    if (Flag)
                    {
                        table += line;
                    }
                    // Tested after appending, so the closing line is kept, and a table that opens
                    // and closes on one line is still captured whole.
                    if (line.Contains("</table>"))
                    {
                        Flag = false;
                    }
                }
            }
            // With no table found, the document stays empty; XPath queries on it return nothing.
            if (table != "")
                xDocHtml.LoadXml(table);

            Trace.we7Trace.GetInstance.escribir(3, "GetTableXML", "SALIO");
            return xDocHtml;
        }

        /// <summary>
        /// Each product's row is found through its td id: with sInterfazID "X", skp1 "100", SKP2
        /// "A" and SKP3 "7", skuGen is "X100A7" and the lookup targets td id "tdX100A7".
        /// </summary>
        private XmlDocument Merge(XmlDocument xDispKUNA, XmlDocument xTable, string skp1, string sInterfazID)
        {
            Trace.we7Trace.GetInstance.escribir(3, "Merge", "ENTRO");
            Trace.we7Trace.GetInstance.escribir(20, "Merge", "xTable: " + xTable.OuterXml);
            Trace.we7Trace.GetInstance.escribir(20, "Merge", "xDispKUNA: " + xDispKUNA.OuterXml);

            foreach (XmlNode xProducto in xDispKUNA.SelectNodes("/RESPUESTA/DISPONIBILIDAD"))
            {
                try
                {
                    string skuGen;
                    if (gsIdkatios == "NIETO")
                        skuGen = skp1.Trim();
                    else
                        skuGen = sInterfazID.Trim() + skp1 + xProducto.SelectSingleNode("@SKP2").Value.Trim() + xProducto.SelectSingleNode("@SKP3").Value.Trim();
                    Trace.we7Trace.GetInstance.escribir(3, "Merge", "skuGen: " + skuGen);
                    // The code is placed inside quotes in the XPath, so an apostrophe in it makes
                    // the expression invalid and the empty catch skips that product.
                    if (xTable.SelectSingleNode("/table/tr/td[@id='td" + skuGen + "']") != null)
                    {
                        // The quantity is the label in the fourth cell of the matched row; if the
                        // product has no CANTIDAD attribute the assignment throws and the product
                        // stays unchanged.
                        if (xTable.SelectSingleNode("/table/tr/td[@id='td" + skuGen + "']").ParentNode.SelectSingleNode("td[4]/label") != null)
                        {
                            //Se pone la cantidad obtenicda de la tienda
                            xProducto.SelectSingleNode("@CANTIDAD").Value = xTable.SelectSingleNode("/table/tr/td[@id='td" + skuGen + "']").ParentNode.SelectSingleNode("td[4]/label").InnerText;
                        }
                    }
                        
                }
                catch
                {
                }
            }

            Trace.we7Trace.GetInstance.escribir(3, "Merge", "SALIO");
            return xDispKUNA;
        }

        /// <summary>
        /// Same matching as Merge, but over M3GRP/M3PGL nodes, with no sInterfazID prefix and a
        /// trimmed first code, writing into DISPONIBLE.
        /// </summary>
        private XmlDocument MergeAllPRD(XmlDocument xProductos, string sInterfazID, XmlDocument xTable, string SKP1)
        {
            foreach (XmlNode xProducto in xProductos.SelectNodes("/RESPUESTA/M3GRP/M3PGL"))
            {
                // Each product has its own try, so one failing lookup leaves that product
                // unchanged and the loop continues.
                try
                {
                    string SKUGen;
                    if (gsIdkatios == "NIETO")
                        SKUGen = SKP1.Trim();
                    else
                        SKUGen = SKP1.Trim() + xProducto.SelectSingleNode("@SKP2").Value.Trim() + xProducto.SelectSingleNode("@SKP3").Value.Trim();

                    if (xTable.SelectSingleNode("/table/tr/td[@id='td" + SKUGen + "']") != null)
                    {
                        if (xTable.SelectSingleNode("/table/tr/td[@id='td" + SKUGen + "']").ParentNode.SelectSingleNode("td[4]/label") != null)
                        {
                            //Se pone la cantidad obtenicda de la tienda
                            xProducto.SelectSingleNode("@DISPONIBLE").Value = xTable.SelectSingleNode("/table/tr/td[@id='td" + SKUGen + "']").ParentNode.SelectSingleNode("td[4]/label").InnerText;
                        }

                    }

                }
                catch
                {
                }
            }
            // The input document itself is returned with its attributes updated.
            return xProductos;
        }

    }
}
