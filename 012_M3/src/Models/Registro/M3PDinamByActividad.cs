/*
 * Describes one dynamic value by id, value and name, all strings; M3PEncFP carries a list of these
 * as repeated child elements.
 */
using Newtonsoft.Json;

using System.Xml.Serialization;

namespace M3.Models.Registro
{
    [XmlRoot("M3PDinamByActividad")]
    public class M3PDinamByActividad
    {
        [XmlAttribute("IdDinamica")]
        [JsonProperty(PropertyName = "IdDinamica")]
        public string IdDinamica { get; set; }

        [XmlAttribute("Valor")]
        [JsonProperty(PropertyName = "Valor")]
        public string Valor { get; set; }

        [XmlAttribute("Nombre")]
        [JsonProperty(PropertyName = "Nombre")]
        public string Nombre { get; set; }

    }
}
