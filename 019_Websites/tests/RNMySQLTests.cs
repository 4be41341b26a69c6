using Newtonsoft.Json.Linq;
using Websites.Negocio;
using Xunit;

namespace Websites.Tests
{
    // RNMySQL as POST Websites/funcionaMySQL uses it, against the store database that
    // db/mariadb/019_Websites.sql loads into MariaDB (tools/services/start.sh).
    public class RNMySQLTests
    {
        [Fact]
        public void ExecuteSelect_DaUnProductoPorFilaConSuClave()
        {
            JObject jProductos = RNMySQL.Instance().executeSelect(
                "SELECT id, nombre, SKU, cantidad, regular_price, sale_price, status, fbid, post_parent, atributo1, atributo2 FROM productos ORDER BY id");

            Assert.Equal(new[] { "101", "102" }, new[] { ((JProperty)jProductos.First).Name, ((JProperty)jProductos.Last).Name });
            Assert.Equal("Camisa manga larga", jProductos["101"]["nombre"].ToString());
            Assert.Equal("49900.00", jProductos["101"]["sale_price"].ToString());
            Assert.Equal("PAN-002", jProductos["102"]["SKU"].ToString());
        }
    }
}
