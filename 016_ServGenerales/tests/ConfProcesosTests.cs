using System.Collections.Generic;
using System.Web.Http.Results;
using Newtonsoft.Json.Linq;
using ServGenerales.Controllers.Procesos;
using ServGenerales.Models.BPM;
using Xunit;

namespace ServGenerales.Tests
{
    public class ConfProcesosTests
    {
        [Fact]
        public void ConvertXMLToEstruct_ReadsEachTransitionWithItsNestedOnes()
        {
            JObject jParams = new JObject();
            jParams["xml"] = "<Procesos><MatrizProcesos Estado=\"SOL\" SubEstado=\"1\" Accion=\"Radicar\">" +
                "<LProcesos Estado=\"APR\" SubEstado=\"2\" Trx=\"6901\"/></MatrizProcesos>" +
                "<MatrizProcesos Estado=\"APR\" SubEstado=\"2\"/></Procesos>";

            var respuesta = new ConfProcesosController().ConvertXMLToEstruct("KATIOS", jParams);

            List<MatrizProcesos> lMatriz = Assert.IsType<OkNegotiatedContentResult<List<MatrizProcesos>>>(respuesta).Content;
            Assert.Equal(2, lMatriz.Count);
            Assert.Equal("Radicar", lMatriz[0].Accion);
            Assert.Equal("6901", Assert.Single(lMatriz[0].LProcesos).Trx);
            Assert.Empty(lMatriz[1].LProcesos);
        }

        [Fact]
        public void ConvertXMLToEstruct_RefusesAnEmptyXml()
        {
            JObject jParams = new JObject();
            jParams["xml"] = "";

            var respuesta = new ConfProcesosController().ConvertXMLToEstruct("KATIOS", jParams);

            Assert.Equal("No hay informacion para procesar", Assert.IsType<BadRequestErrorMessageResult>(respuesta).Message);
        }
    }
}
