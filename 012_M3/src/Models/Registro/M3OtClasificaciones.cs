/*
 * Holds one classification row with ID, order, product id, value, name and quantity, serialized as
 * attributes of an M3OtClasificaciones element in XML or as same-named JSON properties.
 */
using Newtonsoft.Json;
using System.Xml.Serialization;

namespace M3.Models.Registro
{

    [XmlRoot("M3OtClasificaciones")]
    public class M3OtClasificaciones
    {

        [XmlAttribute("ID")]
        [JsonProperty(PropertyName = "ID")]
        public int ID { get; set; }

        [XmlAttribute("Orden")]
        [JsonProperty(PropertyName = "Orden")]
        public int Orden { get; set; }

        [XmlAttribute("IdProducto")]
        [JsonProperty(PropertyName = "IdProducto")]
        public string IdProducto { get; set; }

        /// <summary>
        /// Valor is a double, while ID, Orden and Cantidad are integers.
        /// </summary>
        [XmlAttribute("Valor")]
        [JsonProperty(PropertyName = "Valor")]
        public double Valor { get; set; }

        [XmlAttribute("Nombre")]
        [JsonProperty(PropertyName = "Nombre")]
        public string Nombre { get; set; }

        [XmlAttribute("Cantidad")]
        [JsonProperty(PropertyName = "Cantidad")]
        public int Cantidad { get; set; }
    }
}
