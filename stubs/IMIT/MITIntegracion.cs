// Stand-in for the in-house MIT card-payment wrapper (IMIT), which talks to the MIT payment
// gateway. A payment service is not rebuilt here: every payment answers unpaid.
using System.Xml;

namespace IMIT
{
    public class MITIntegracion
    {
        public MITIntegracion() { }

        public MITIntegracion(string sIdLorrinix) { }

        /// <summary>Asks the gateway for a card-payment link: the stand-in answers that no payment can be made.</summary>
        public XmlDocument CrearPagoTarjeta(XmlDocument xReqParam)
        {
            XmlDocument xResp = new XmlDocument();
            xResp.LoadXml("<P_RESPONSE><cd_response>error</cd_response><nb_response>Pago en linea no disponible</nb_response></P_RESPONSE>");
            return xResp;
        }

        /// <summary>
        /// Reads the gateway's payment notice. The stand-in's cipher is Base64: the notice is a
        /// CENTEROFPAYMENTS document in Base64 (or plain XML), and the payment is reported as
        /// denied.
        /// </summary>
        public XmlDocument descifrarMensaje(string sMensaje)
        {
            XmlDocument xDoc = new XmlDocument();
            try { xDoc.LoadXml(sMensaje.TrimStart().StartsWith("<") ? sMensaje : System.Text.Encoding.UTF8.GetString(System.Convert.FromBase64String(sMensaje))); }
            catch (System.FormatException) { xDoc.LoadXml("<CENTEROFPAYMENTS><reference></reference><response></response></CENTEROFPAYMENTS>"); }
            catch (XmlException) { xDoc.LoadXml("<CENTEROFPAYMENTS><reference></reference><response></response></CENTEROFPAYMENTS>"); }
            XmlNode xResponse = xDoc.SelectSingleNode("/CENTEROFPAYMENTS/response");
            if (xResponse == null && xDoc.DocumentElement != null)
                xResponse = xDoc.DocumentElement.AppendChild(xDoc.CreateElement("response"));
            if (xResponse != null)
                xResponse.InnerText = "denied";
            return xDoc;
        }

        /// <summary>A payment notice for the given company, ticket and process, as the gateway sends it.</summary>
        public XmlDocument getXMLTest(string sIdkatios, string sIdM3, string sIdProceso)
        {
            XmlDocument xDoc = new XmlDocument();
            xDoc.LoadXml("<CENTEROFPAYMENTS><reference></reference><response></response><datos_adicionales>" +
                "<data id=\"1\"><label>IDKATIOS</label><value></value></data>" +
                "<data id=\"1\"><label>IDPROCESO</label><value></value></data></datos_adicionales></CENTEROFPAYMENTS>");
            xDoc.SelectSingleNode("/CENTEROFPAYMENTS/reference").InnerText = sIdM3;
            xDoc.SelectSingleNode("/CENTEROFPAYMENTS/response").InnerText = "denied";
            xDoc.SelectSingleNode("//data[label='IDKATIOS']/value").InnerText = sIdkatios;
            xDoc.SelectSingleNode("//data[label='IDPROCESO']/value").InnerText = sIdProceso;
            return xDoc;
        }
    }
}
