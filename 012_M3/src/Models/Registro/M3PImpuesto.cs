/*
 * Holds one tax line of an item header: percentage, amount, code and base. These are written as
 * attributes of an M3PImpuestos element and as same-named JSON properties, and the class has no
 * logic.
 */
using System.Xml.Serialization;
using Newtonsoft.Json;

namespace M3.Models.Registro
{
    [XmlRoot("M3PImpuestos")]
    public class M3PImpuesto
    {
        [XmlAttribute("Porcentaje")]
        [JsonProperty(PropertyName = "Porcentaje")]
        public double Porcentaje{ get; set; }

        [XmlAttribute("Valor")]
        [JsonProperty(PropertyName = "Valor")]
        public double Valor { get; set; }

        [XmlAttribute("CodImpuesto")]
        [JsonProperty(PropertyName = "CodImpuesto")]
        public string CodImpuesto { get; set; }

        [XmlAttribute("Base")]
        [JsonProperty(PropertyName = "Base")]
        public double Base { get; set; }
    }
}
