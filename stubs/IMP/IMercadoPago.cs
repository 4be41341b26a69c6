// Stand-in for the in-house Mercado Pago wrapper (IMP), which asks Mercado Pago for a payment
// link. A payment service is not rebuilt here: every payment answers unpaid.
using System.Xml;

namespace IMP
{
    public class IMercadoPago
    {
        public IMercadoPago(string sIdLorrinix) { }

        /// <summary>Answers the error that no payment can be made.</summary>
        public XmlDocument CrearPagoTarjeta(XmlDocument xReqParam)
        {
            XmlDocument xResp = new XmlDocument();
            xResp.LoadXml("<RESPUESTA><ERROR>1</ERROR><DESCRIPCION>Pago en linea no disponible</DESCRIPCION></RESPUESTA>");
            return xResp;
        }
    }
}
