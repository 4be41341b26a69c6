using System;
using System.Net.Http;
using System.Xml;
using M3.Negocio.Interfaz;
using Xunit;

namespace M3.Tests
{
    // The stock of the companies that sell through Comerssia (NIETO's stores): the
    // availability of a reference is the stock Comerssia's page holds for the store asked
    // (stubs/Comerssia on the URLComerssia host); a reference it doesn't hold keeps its own.
    public class InterfazComerssiaTests
    {
        private static XmlDocument Disponibilidad(string sCantidad)
        {
            var x = new XmlDocument();
            x.LoadXml("<RESPUESTA><DISPONIBILIDAD SKP2=\"\" SKP3=\"\" CANTIDAD=\"" + sCantidad + "\"/></RESPUESTA>");
            return x;
        }

        [Fact]
        public void GetInventarioComerssia_TomaLaCantidadDeLaTienda()
        {
            string sReferencia = "R" + Guid.NewGuid().ToString("N").Substring(0, 10).ToUpperInvariant();
            using (var oCliente = new HttpClient())
                oCliente.PostAsync("http://127.0.0.1:8142/_inventario", new StringContent("{\"empresa\":\"NIETO\",\"almacen\":\"A2\",\"referencia\":\"" + sReferencia + "\",\"cantidad\":17}")).Result.EnsureSuccessStatusCode();

            var oInterfaz = new InterfazComerssia("NIETO");
            Assert.Equal("17", oInterfaz.GetInventarioComerssia(sReferencia, Disponibilidad("3"), "", "2").SelectSingleNode("/RESPUESTA/DISPONIBILIDAD/@CANTIDAD").Value);
            Assert.Equal("3", oInterfaz.GetInventarioComerssia(sReferencia, Disponibilidad("3"), "", "5").SelectSingleNode("/RESPUESTA/DISPONIBILIDAD/@CANTIDAD").Value);
        }
    }
}
