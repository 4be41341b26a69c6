using System.Xml;
using IntegracionLantelio.Models;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using Xunit;

namespace IntegracionLantelio.Tests
{
    // The webhook payload: the row that lantelio_GetGeneericProcess gives is loaded with
    // cargarDesdeXML and serialised to JSON as RNWebHooks posts it.
    public class PayloadTests
    {
        [Fact]
        public void ProcesoGenericoDelXmlAlJson()
        {
            XmlDocument xRow = new XmlDocument();
            xRow.LoadXml("<GenericProcess DocDate='2024-03-01T00:00:00' CardCode='C001' CardName='Cliente' DocRate='1' DocType='2' ReserveInvoice='true'>" +
                         "<Lines LineNum='0' ItemCode='SKU1' Quantity='3' PriceAfterVAT='116' WarehouseCode='100' />" +
                         "<Lines LineNum='1' ItemCode='SKU2' Quantity='-2' PriceAfterVAT='-50' />" +
                         "</GenericProcess>");

            GenericProcess oProceso = new GenericProcess().cargarDesdeXML(xRow);
            JObject jPayload = JObject.Parse(JsonConvert.SerializeObject(oProceso, Newtonsoft.Json.Formatting.Indented));

            Assert.Equal("C001", (string)jPayload["CardCode"]);
            Assert.Equal(2, (int)jPayload["DocType"]);
            Assert.True((bool)jPayload["ReserveInvoice"]);
            Assert.Equal(2, ((JArray)jPayload["Lines"]).Count);
            Assert.Equal("SKU2", (string)jPayload["Lines"][1]["ItemCode"]);
            Assert.Equal(-2, (double)jPayload["Lines"][1]["Quantity"]);
        }
    }
}
