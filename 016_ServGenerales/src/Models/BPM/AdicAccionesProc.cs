/*
 * A data holder read from a TAccProcAdicionales XML element or a JSON object, with three string
 * members bound to XML attributes and JSON properties of the same name.
 */
using System.Xml;
using System.Xml.Serialization;
using Newtonsoft.Json;

namespace ServGenerales.Models.BPM
{
    [XmlRoot("TAccProcAdicionales")]
    public class AdicAccionesProc
    {
        [XmlAttribute("Atributo")]
        [JsonProperty(PropertyName = "Atributo")]
        public string Atributo { get; set; }

        [XmlAttribute("Valor")]
        [JsonProperty(PropertyName = "Valor")]
        public string Valor { get; set; }

        [XmlAttribute("Estructura")]
        [JsonProperty(PropertyName = "Estructura")]
        public string Estructura { get; set; }
    }
}
