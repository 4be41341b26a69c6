/*
 * Two XML-serializable shapes: encM3Dic is the olM3DicProcesamiento root that holds repeated
 * M3TrxSaldos elements, and each M3TrxSaldos carries string attributes plus an integer Id.
 */
namespace ServGenerales.Models.BPM
{
    using System.Collections.Generic;
    using System.Xml;
    using System.Xml.Serialization;

    [XmlRoot("olM3DicProcesamiento")]
    public class encM3Dic
    {
        public encM3Dic()
        {
            // An empty list at construction keeps M3TrxSaldos non-null for callers that add to it
            // or iterate it.
            this.M3TrxSaldos = new List<M3TrxSaldos>();
        }

        [System.Runtime.Serialization.DataMemberAttribute]
        [XmlElement("M3TrxSaldos")]
        public List<M3TrxSaldos> M3TrxSaldos { get; set; }
    }
    
    [XmlRoot("M3TrxSaldos")]
    public class M3TrxSaldos
    {
        [System.Runtime.Serialization.DataMemberAttribute]
        [XmlAttribute("Concepto")]
        public string Concepto { get; set; }

        [System.Runtime.Serialization.DataMemberAttribute]
        [XmlAttribute("Tabla")]
        public string Tabla { get; set; }

        [System.Runtime.Serialization.DataMemberAttribute]
        [XmlAttribute("Accion")]
        public string Accion { get; set; }

        [System.Runtime.Serialization.DataMemberAttribute]
        [XmlAttribute("TMAccion")]
        public string TMAccion { get; set; }

        [System.Runtime.Serialization.DataMemberAttribute]
        [XmlAttribute("Valor")]
        public string Valor { get; set; }

        /// <summary>
        /// Non-numeric Id text makes XmlSerializer throw, and an absent attribute leaves 0.
        /// </summary>
        [System.Runtime.Serialization.DataMemberAttribute]
        [XmlAttribute("Id")]
        public int Id { get; set; }

        /// <summary>
        /// MemberwiseClone copies every member, and all of them are strings or an int, so assigning
        /// a property on the copy never changes the original; the result is typed object and must
        /// be cast.
        /// </summary>
        public object Clone()
        {
            return this.MemberwiseClone();
        }
    }
}
