/*
 * A data holder for a CtivosXFondo XML element or JSON object, where each member maps to an
 * attribute or property of the same name.
 */
namespace ServGenerales.Models.BPM
{
    using System.Xml.Serialization;
    using Newtonsoft.Json;

    [XmlRoot("CtivosXFondo")]
    public class CtivosXFondo
    {
        /// <summary>
        /// Because this is an int, a non-numeric CodCtivo attribute makes XmlSerializer throw, and
        /// a missing one leaves 0.
        /// </summary>
        [XmlAttribute("CodCtivo")]
        [JsonProperty(PropertyName = "CodCtivo")]
        public int CodCtivo { get; set; }

        [XmlAttribute("Nombre")]
        [JsonProperty(PropertyName = "Nombre")]
        public string Nombre { get; set; }

        [XmlAttribute("Valor")]
        [JsonProperty(PropertyName = "Valor")]
        public string Valor { get; set; }

        [XmlAttribute("Sigla")]
        [JsonProperty(PropertyName = "Sigla")]
        public string Sigla { get; set; }

        [XmlAttribute("Tipo")]
        [JsonProperty(PropertyName = "Tipo")]
        public string Tipo { get; set; }
    }
}
