/*
 * A data holder for one M3DinXProcesos XML element or JSON object, with string attributes and a
 * Requerido flag.
 */
using System.Xml;
using System.Xml.Serialization;
using Newtonsoft.Json;

namespace ServGenerales.Models.BPM
{
    [XmlRoot("M3DinXProcesos")]
    public class M3DinXProcesos
    {
        [XmlAttribute("IdDinamica")]
        [JsonProperty(PropertyName = "IdDinamica")]
        public string IdDinamica { get; set; }

        [XmlAttribute("TipoDinam")]
        [JsonProperty(PropertyName = "TipoDinam")]
        public string TipoDinam { get; set; }

        [XmlAttribute("Titulo")]
        [JsonProperty(PropertyName = "Titulo")]
        public string Titulo { get; set; }

        [XmlAttribute("EstructuraDestino")]
        [JsonProperty(PropertyName = "EstructuraDestino")]
        public string EstructuraDestino { get; set; }

        [XmlAttribute("VDefault")]
        [JsonProperty(PropertyName = "VDefault")]
        public string VDefault { get; set; }

        /// <summary>
        /// XmlSerializer reads this as xs:boolean, so it accepts only true, false, 1 or 0, throws
        /// on other text, and leaves false when the attribute is missing.
        /// </summary>
        [XmlAttribute("Requerido")]
        [JsonProperty(PropertyName = "Requerido")]
        public bool Requerido { get; set; }
    }
}
