/*
 * A data holder for one Trx element or JSON object; every member is a string bound to an attribute
 * or property of the same name, so values pass through without numeric or boolean parsing.
 */
using System.Xml;
using System.Xml.Serialization;
using Newtonsoft.Json;

namespace ServGenerales.Models.BPM
{
    [XmlRoot("Trx")]
    public class Trx
    {
        [XmlAttribute("IdTrx")]
        [JsonProperty(PropertyName = "IdTrx")]
        public string IdTrx { get; set; }

        [XmlAttribute("Descripcion")]
        [JsonProperty(PropertyName = "Descripcion")]
        public string Descripcion { get; set; }

        [XmlAttribute("PIN1")]
        [JsonProperty(PropertyName = "PIN1")]
        public string PIN1 { get; set; }

        [XmlAttribute("CtivoDefault")]
        [JsonProperty(PropertyName = "CtivoDefault")]
        public string CtivoDefault { get; set; }

        [XmlAttribute("Xsl")]
        [JsonProperty(PropertyName = "Xsl")]
        public string Xsl { get; set; }

        [XmlAttribute("Sigla")]
        [JsonProperty(PropertyName = "Sigla")]
        public string Sigla { get; set; }

        [XmlAttribute("Tipo")]
        [JsonProperty(PropertyName = "Tipo")]
        public string Tipo { get; set; }

        [XmlAttribute("TRXCuentas")]
        [JsonProperty(PropertyName = "TRXCuentas")]
        public string TRXCuentas { get; set; }

        [XmlAttribute("TRXDefinicion")]
        [JsonProperty(PropertyName = "TRXDefinicion")]
        public string TRXDefinicion { get; set; }

        /// <summary>
        /// Stored as plain attribute text, so any markup inside is escaped on write and unescaped
        /// on read, and a missing attribute leaves null.
        /// </summary>
        [XmlAttribute("XmlCtivosxFond")]
        [JsonProperty(PropertyName = "XmlCtivosxFond")]
        public string XmlCtivosxFond { get; set; }
    }
}
