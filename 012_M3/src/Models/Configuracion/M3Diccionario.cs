/*
 * Maps an olM3DicProcesamiento XML document that holds repeated M3TrxSaldos child elements, each
 * made only of attributes.
 */
using System.Collections.Generic;
using Newtonsoft.Json;
using System.Runtime.Serialization;
using System.Xml.Serialization;
using System.Xml;

namespace M3.Models.Configuracion
{
    [XmlRoot("olM3DicProcesamiento")]
    public class encM3DicOLD
    {
        /// <summary>
        /// Creating the list here means an instance built in code starts with an empty list rather
        /// than null.
        /// </summary>
        public encM3DicOLD()
        {
            this.M3TrxSaldos = new List<M3TrxSaldosOLD>();
        }

        /// <summary>
        /// XmlElement on the list places each item directly under the root, with no wrapper
        /// element.
        /// </summary>
        [DataMember]
        [XmlElement("M3TrxSaldos")]
        public List<M3TrxSaldosOLD> M3TrxSaldos { get; set; }
    }

    [XmlRoot("M3TrxSaldos")]
    public class M3TrxSaldosOLD
    {
        [DataMember]
        [XmlAttribute("Concepto")]
        public string Concepto { get; set; }

        [DataMember]
        [XmlAttribute("Tabla")]
        public string Tabla { get; set; }

        [DataMember]
        [XmlAttribute("Accion")]
        public string Accion { get; set; }

        [DataMember]
        [XmlAttribute("TMAccion")]
        public string TMAccion { get; set; }

        [DataMember]
        [XmlAttribute("Valor")]
        public string Valor { get; set; }

        /// <summary>
        /// Id must be integer text, or deserialization fails.
        /// </summary>
        [DataMember]
        [XmlAttribute("Id")]
        public int Id { get; set; }
    }
}
