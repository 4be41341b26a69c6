/*
 * A data holder for a SECProcesosXPerfil element with only string members, where several XML
 * attribute names differ from the JSON property names.
 */
using System.Xml;
using System.Xml.Serialization;
using Newtonsoft.Json;

namespace ServGenerales.Models.BPM
{
    [XmlRoot("SECProcesosXPerfil")]
    public class SECProcesosXPerfil
    {
        [XmlAttribute("IdProceso")]
        [JsonProperty(PropertyName = "IdProceso")]
        public string IdProceso { get; set; }

        /// <summary>
        /// Read from the XML attribute SubEstadoOri but written to JSON as SubEstado, so XML and
        /// JSON payloads carry this value under different keys.
        /// </summary>
        [XmlAttribute("SubEstadoOri")]
        [JsonProperty(PropertyName = "SubEstado")]
        public string SubEstado { get; set; }

        /// <summary>
        /// EstOrigen in XML likewise appears as Estado in JSON, while EstDestino keeps one name in
        /// both.
        /// </summary>
        [XmlAttribute("EstOrigen")]
        [JsonProperty(PropertyName = "Estado")]
        public string Estado { get; set; }

        [XmlAttribute("SubEstadoDes")]
        [JsonProperty(PropertyName = "SubEstadoDes")]
        public string SubEstadoDes { get; set; }

        [XmlAttribute("EstDestino")]
        [JsonProperty(PropertyName = "EstDestino")]
        public string EstDestino { get; set; }

        [XmlAttribute("NomPerfil")]
        [JsonProperty(PropertyName = "NomPerfil")]
        public string NomPerfil { get; set; }

        [XmlAttribute("XMLReglas")]
        [JsonProperty(PropertyName = "XMLReglas")]
        public string XMLReglas { get; set; }

        [XmlAttribute("Accion")]
        [JsonProperty(PropertyName = "Accion")]
        public string Accion { get; set; }
    }
}
