/*
 * Links one office code and a Principal value, kept as a string, to a person identified by TDoc
 * and NDoc. Comercial holds a list of these and writes them as repeated XML elements.
 */
using System;
using System.Web;
using System.Runtime.Serialization;
using System.Xml.Serialization;
using Newtonsoft.Json;

namespace Personas.Models
{
    [Serializable()]
    [DataContract()]
    [XmlRoot("OficinasXComercial")]
    public class OficinasXComercial
    {
        [DataMember]
        [XmlAttribute("OfCodigo")]
        [JsonProperty(PropertyName = "OfCodigo")]
        public string OfCodigo { get; set; }

        [DataMember]
        [XmlAttribute("Principal")]
        [JsonProperty(PropertyName = "Principal")]
        public string Principal { get; set; }

        [DataMember]
        [XmlAttribute("TDoc")]
        [JsonProperty(PropertyName = "TDoc")]
        public string TDoc { get; set; }

        [DataMember]
        [XmlAttribute("NDoc")]
        [JsonProperty(PropertyName = "NDoc")]
        public string NDoc { get; set; }
    }
}
