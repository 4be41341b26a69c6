/*
 * Holds one process action as a transition from an origin state and sub-state to a destination
 * state and sub-state. It reads from XML attributes under a TAccionesProceso root and from JSON
 * properties with the same names. Extra per-action data comes in as repeated TAccProcAdicionales
 * child elements.
 */
using Newtonsoft.Json;
using System;
using System.Collections.Generic;
using System.Runtime.Serialization;
using System.Xml.Serialization;

namespace ServGenerales.Models.BPM
{
    [XmlRoot("TAccionesProceso")]
    public class AccionesProceso
    {
        [XmlAttribute("IdAccion")]
        [JsonProperty(PropertyName = "IdAccion")]
        public int IdAccion { get; set; }

        [XmlAttribute("IDProceso")]
        [JsonProperty(PropertyName = "IDProceso")]
        public String IDProceso { get; set; }

        [XmlAttribute("EstOrigen")]
        [JsonProperty(PropertyName = "EstOrigen")]
        public String EstOrigen { get; set; }

        [XmlAttribute("SubEstadoOri")]
        [JsonProperty(PropertyName = "SubEstadoOri")]
        public String SubEstadoOri { get; set; }

        [XmlAttribute("EstDestino")]
        [JsonProperty(PropertyName = "EstDestino")]
        public String EstDestino { get; set; }

        [XmlAttribute("SubEstadoDes")]
        [JsonProperty(PropertyName = "SubEstadoDes")]
        public String SubEstadoDes { get; set; }

        [XmlAttribute("Accion")]
        [JsonProperty(PropertyName = "Accion")]
        public String Accion { get; set; }

        /// <summary>
        /// Each TAccProcAdicionales element becomes one list item, with no wrapper element around
        /// them. With no JsonProperty here, JSON uses the name AdicAccionesProc.
        /// </summary>
        [System.Runtime.Serialization.DataMember]
        [XmlElement("TAccProcAdicionales")]
        public List<AdicAccionesProc> AdicAccionesProc { get; set; }
    }
}
