/*
 * A data holder for a MatrizProcesos element with string attributes and four kinds of children: a
 * nested LProcesos list of the same type, one SECProcesosXPerfil, M3TrxSaldos entries and
 * M3NotificacionesXHub entries. Since LProcesos holds MatrizProcesos, instances form a tree of any
 * depth, and the same shape is annotated for JSON.
 */
using System.Collections.Generic;
using System.Xml;
using System.Xml.Serialization;
using Newtonsoft.Json;

namespace ServGenerales.Models.BPM
{
    [XmlRoot("MatrizProcesos")]
    public class MatrizProcesos
    {
        /// <summary>
        /// Every child member is created here, so each node, nested ones built the same way
        /// included, starts with empty lists and its own SECProcesosXPerfil.
        /// </summary>
        public MatrizProcesos()
        {
            this.LProcesos = new List<MatrizProcesos>();
            this.oSECProcesosXPerfil = new SECProcesosXPerfil();
            this.M3TrxSaldos = new List<M3TrxSaldos>();
            this.lM3NotificacionesXHub = new List<ConfReportes.M3NotificacionesXHub>();
        }

        [XmlAttribute("SubEstado")]
        [JsonProperty(PropertyName = "SubEstado")]
        public string SubEstado { get; set; }

        [XmlAttribute("Estado")]
        [JsonProperty(PropertyName = "Estado")]
        public string Estado { get; set; }

        [XmlAttribute("SubEstadoDes")]
        [JsonProperty(PropertyName = "SubEstadoDes")]
        public string SubEstadoDes { get; set; }

        [XmlAttribute("EstadoDes")]
        [JsonProperty(PropertyName = "EstadoDes")]
        public string EstadoDes { get; set; }

        [XmlAttribute("Descripcion")]
        [JsonProperty(PropertyName = "Descripcion")]
        public string Descripcion { get; set; }

        [XmlAttribute("Accion")]
        [JsonProperty(PropertyName = "Accion")]
        public string Accion { get; set; }

        [XmlAttribute("Trx")]
        [JsonProperty(PropertyName = "Trx")]
        public string Trx { get; set; }

        [XmlAttribute("TMPValidaciones")]
        [JsonProperty(PropertyName = "TMPValidaciones")]
        public string TMPValidaciones { get; set; }

        [XmlAttribute("TMPMensaje")]
        [JsonProperty(PropertyName = "TMPMensaje")]
        public string TMPMensaje { get; set; }

        /// <summary>
        /// Each repeated LProcesos child element becomes a nested MatrizProcesos, which can hold
        /// further LProcesos in turn.
        /// </summary>
        [XmlElement("LProcesos")]
        [JsonProperty(PropertyName = "LProcesos")]
        public List<MatrizProcesos> LProcesos { get; set; }

        [XmlElement("oSECProcesosXPerfil")]
        [JsonProperty(PropertyName = "oSECProcesosXPerfil")]
        public SECProcesosXPerfil oSECProcesosXPerfil { get; set; }

        [XmlElement("M3TrxSaldos")]
        [JsonProperty(PropertyName = "M3TrxSaldos")]
        public List<M3TrxSaldos> M3TrxSaldos { get; set; }

        [XmlElement("lM3NotificacionesXHub")]
        [JsonProperty(PropertyName = "lM3NotificacionesXHub")]
        public List<ConfReportes.M3NotificacionesXHub> lM3NotificacionesXHub { get; set; }

        /// <summary>
        /// MemberwiseClone is shallow: the copy shares LProcesos, oSECProcesosXPerfil, M3TrxSaldos
        /// and lM3NotificacionesXHub with the original, so adding to a list on the copy also
        /// changes the source.
        /// </summary>
        public object Clone()
        {
            return this.MemberwiseClone();
        }
    }
}
