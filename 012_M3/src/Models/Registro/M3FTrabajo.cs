/*
 * Carries four numeric identifiers, a hub and location pair plus a matching pair suffixed Pre,
 * written as XML attributes or JSON properties under the same names.
 */
using Newtonsoft.Json;
using System.Xml.Serialization;

namespace M3.Models.Registro
{
    [XmlRoot("M3FTrabajo")]
    public class M3FTrabajo
    {
        /// <summary>
        /// Typed double, so both serializers read and write these identifiers as floating-point
        /// numbers rather than integers.
        /// </summary>
        [XmlAttribute("IdHub")]
        [JsonProperty(PropertyName = "IdHub")]
        public double IdHub{ get; set; }

        [XmlAttribute("IdUbic")]
        [JsonProperty(PropertyName = "IdUbic")]
        public double IdUbic { get; set; }

        [XmlAttribute("IdHubPre")]
        [JsonProperty(PropertyName = "IdHubPre")]
        public double IdHubPre { get; set; }

        [XmlAttribute("IdUbicPre")]
        [JsonProperty(PropertyName = "IdUbicPre")]
        public double IdUbicPre { get; set; }

    }
}
