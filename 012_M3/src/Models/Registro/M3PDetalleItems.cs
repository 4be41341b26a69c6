/*
 * Pairs a concept name with its value, both kept as strings, serialized as attributes of an M3DET
 * element or as same-named JSON properties.
 */
using Newtonsoft.Json;
using System.Xml.Serialization;

namespace M3.Models.Registro
{
    [XmlRoot("M3DET")]
    public class M3PDetalleItems
    {

        [XmlAttribute("NombreConcepto")]
        [JsonProperty(PropertyName = "NombreConcepto")]
        public string NombreConcepto { get; set; }

        [XmlAttribute("Valor")]
        [JsonProperty(PropertyName = "Valor")]
        public string Valor { get; set; }


    }
}
