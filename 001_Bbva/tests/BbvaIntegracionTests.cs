using System.Xml;
using Xunit;

namespace Bbva.Tests
{
    public class BbvaIntegracionTests
    {
        private const string Cliente = "<line1>Calle 1</line1><city>CDMX</city><postal_code>01000</postal_code><state>CDMX</state>" +
            "<country_code>MX</country_code><name>Ana</name><last_name>Ruiz</last_name><email>ana@demo.mx</email><phone_number>5550000000</phone_number>";

        private static XmlDocument Solicitud(string extra)
        {
            var x = new XmlDocument();
            x.LoadXml("<Pago><ApiKey>k</ApiKey><MerchantId>m</MerchantId><Produccion>false</Produccion><affiliation_bbva>7</affiliation_bbva>" +
                "<amount>150.50</amount><description>Compra</description><currency>MXN</currency><order_id>A1</order_id>" +
                "<use_3d_secure>true</use_3d_secure><redirect_url>http://127.0.0.1/ok</redirect_url>" + extra + Cliente + "</Pago>");
            return x;
        }

        [Fact]
        public void CrearPagoTarjeta_LeavesTheChargeUnpaidAndVerificarFindsIt()
        {
            var bbva = new BbvaIntegracion("1");
            var pago = bbva.CrearPagoTarjeta(Solicitud("<PaymentPlan><payments>3</payments><payments_type>WITHOUT_INTEREST</payments_type></PaymentPlan>"));

            Assert.Equal("RespCrearPago", pago.DocumentElement.Name);
            Assert.Equal("unpaid", pago.SelectSingleNode("/RespCrearPago/status").InnerText);
            Assert.Equal("3", pago.SelectSingleNode("/RespCrearPago/payment_plan/payments").InnerText);
            Assert.Equal("CDMX", pago.SelectSingleNode("/RespCrearPago/customer/address/city").InnerText);

            var id = pago.SelectSingleNode("/RespCrearPago/id").InnerText;
            var verificado = bbva.VerificarPagoTarjeta(id, "k", "m");
            Assert.Equal("unpaid", verificado.SelectSingleNode("/RespVerificaPago/status").InnerText);
        }

        [Fact]
        public void IncompleteRequests_AnswerTheErrorDocumentOrNoRequest()
        {
            var bbva = new BbvaIntegracion("1");
            var sinProduccion = Solicitud("");
            sinProduccion.DocumentElement.RemoveChild(sinProduccion.SelectSingleNode("/Pago/Produccion"));
            Assert.Equal("20001", bbva.CrearPagoTarjeta(sinProduccion).SelectSingleNode("/RESPUESTA/ERROR").InnerText);

            var sinCiudad = Solicitud("");
            sinCiudad.DocumentElement.RemoveChild(sinCiudad.SelectSingleNode("/Pago/city"));
            Assert.Null(bbva.crearArchivoRequest(sinCiudad));
        }
    }
}
