/*
 * Stamps a CFDI through the Masteredi SOAP service. The production endpoint is used when the
 * tenant id appears in TimbradoProduccionIdLorrinix, and the test endpoint otherwise. The reply is
 * parsed, and a non-empty Mensaje element means failure. On success, the reply's second top-level
 * node is grafted into a new Complemento element on the caller's own document. That modified input
 * object is what XDocElectronico then returns.
 */
using System;
using System.Xml;
using System.Configuration;
using M3.WSMasteredi;

namespace M3.Negocio.FE.TercerosCertif
{
    public class Masteredi : TerceroCertificadorFE
    {
        string gsIdkatios;
        string usuarioTimbrado;
        string claveTimbrado;
        XmlDocument xDocElectronico;

        public XmlDocument XDocElectronico()
        {
            return xDocElectronico;
        }

        /// <summary>
        /// Read when each instance is built. A missing key makes ToString throw before the
        /// constructor body runs.
        /// </summary>
        readonly string[] sEmpresasTimbradoProduccion = ConfigurationManager.AppSettings["TimbradoProduccionIdLorrinix"].ToString().Split(',');

        public Masteredi(string idkatios, string usuario, string clave)
        {
            gsIdkatios = idkatios;
            usuarioTimbrado = usuario;
            claveTimbrado = clave;

        }


        public string getEndPoint()
        {
            string sEndPoint = "TimbradoCFDServiceExternalSoapTest";

            // Matching is trimmed and case-insensitive, so " ABC " in the setting matches an id of
            // "abc".
            foreach (string idLorrinixProduccion in sEmpresasTimbradoProduccion)
            {
                if (idLorrinixProduccion.Trim().ToUpper().Equals(gsIdkatios.Trim().ToUpper()))
                {
                    sEndPoint = "TimbradoCFDServiceExternalSoap";
                    break;
                }
            }

            return sEndPoint;
        }


        public XmlDocument TimbrarCFD(XmlDocument docElectronicoIn)
        {
            XmlDocument xDoc = new XmlDocument();
            XmlDocument xDocTimbrado = new XmlDocument();
            TimbradoCFDServiceExternalSoapClient oClientTimbrado = new TimbradoCFDServiceExternalSoapClient(getEndPoint());

            string sMensajeError = "";
            // No try/catch here, so service faults and unparsable replies propagate to the caller.
            string sRespuesta = oClientTimbrado.TimbradoCFDStrXML(docElectronicoIn.InnerXml, usuarioTimbrado, claveTimbrado);


            xDocTimbrado.LoadXml(sRespuesta);

            // Mensaje is searched in the namespace of the reply's root element. A Mensaje element
            // with empty text leaves sMensajeError empty and counts as success.
            var vMensajeError = xDocTimbrado.GetElementsByTagName("Mensaje",
                                                                xDocTimbrado.DocumentElement.NamespaceURI);

            if (vMensajeError.Count > 0)
            {
                sMensajeError = vMensajeError[0].InnerText;
            }



            if (sMensajeError == "")
            {
                xDoc.LoadXml("<RESPUESTA><ERROR>0</ERROR><DESCRIPCION></DESCRIPCION></RESPUESTA>");
                xDocElectronico = new XmlDocument();
                docElectronicoIn.DocumentElement.AppendChild(docElectronicoIn.CreateElement("cfdi", "Complemento", ""));
                // ChildNodes[1] is the reply's second top-level node, so the reply must have at
                // least two. The node is imported deep into the input document, which is modified
                // in place.
                docElectronicoIn.DocumentElement.SelectSingleNode("Complemento").AppendChild(docElectronicoIn.ImportNode(xDocTimbrado.ChildNodes[1], true));
                xDocElectronico = docElectronicoIn;
            }
            else
            {
                xDoc.LoadXml("<RESPUESTA><ERROR>20004</ERROR><DESCRIPCION>ERROR generando FE, Masterdi.TimbrarCFD falló | | .CodigoRespuesta: " +
                    System.Security.SecurityElement.Escape(sMensajeError) +
                "</DESCRIPCION></RESPUESTA>");
            }

            return xDoc;




        }
    }
}
