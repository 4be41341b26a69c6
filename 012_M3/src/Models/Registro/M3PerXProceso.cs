/*
 * Holds one person linked to a process: person type, document type and number, name and type
 * description. These are string attributes of an M3PerXProceso element and same-named JSON
 * properties, and the class has no logic.
 */
using System.Xml.Serialization;
using Newtonsoft.Json;

namespace M3.Models.Registro
{
    [XmlRoot("M3PerXProceso")]
    public class M3PerXProceso
    {   
        [XmlAttribute("TipoPersona")]
        [JsonProperty(PropertyName = "TipoPersona")]
        public string TipoPersona { get; set; }

        [XmlAttribute("Tdoc")]
        [JsonProperty(PropertyName = "Tdoc")]
        public string Tdoc { get; set; }

        [XmlAttribute("Ndoc")]
        [JsonProperty(PropertyName = "Ndoc")]
        public string Ndoc { get; set; }

        [XmlAttribute("Nombre")]
        [JsonProperty(PropertyName = "Nombre")]
        public string Nombre { get; set; }

        [XmlAttribute("DescTipoP")]
        [JsonProperty(PropertyName = "DescTipoP")]
        public string DescTipoP { get; set; }
    }
}
