// Stand-in for the in-house Mercado Pago wrapper (IMP), which asks Mercado Pago for a payment
// link. A payment service is not rebuilt here: every payment answers unpaid. Only a test's own
// call may set PagoAprobado.
using System.Xml;

namespace IMP
{
    public class IMercadoPago
    {
        /// <summary>Set only by a test's own call; the program never sets it.</summary>
        public static bool PagoAprobado = false;

        public IMercadoPago(string sIdLorrinix) { }

        /// <summary>Answers RESPUESTA/ERROR 0 with the payment link, or an error when no payment can be made.</summary>
        public XmlDocument CrearPagoTarjeta(XmlDocument xReqParam)
        {
            XmlDocument xResp = new XmlDocument();
            xResp.LoadXml(PagoAprobado
                ? "<RESPUESTA><ERROR>0</ERROR><DESCRIPCION>about:blank</DESCRIPCION></RESPUESTA>"
                : "<RESPUESTA><ERROR>1</ERROR><DESCRIPCION>Pago en linea no disponible</DESCRIPCION></RESPUESTA>");
            return xResp;
        }
    }
}
