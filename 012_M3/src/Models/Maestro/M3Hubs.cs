/*
 * Describes one hub read from an M3HUBS element: string identifiers and settings as attributes, a
 * numeric Estado and Base, and any number of TECLASRAPIDAS child elements collected into a list.
 * No load method is defined here, so XmlSerializer is applied to the class directly.
 */
using System;
using System.Collections.Generic;
using System.Xml.Serialization;
using System.Runtime.Serialization;

namespace M3.Models.Maestro
{
    [Serializable]
    [DataContract]
    [XmlRoot("M3HUBS")]
    public class M3Hubs
    {
        [DataMember]
        [XmlAttribute("IdHub")]
        public string IdHub { get; set; }

        [DataMember]
        [XmlAttribute("APLPropios")]
        public string APLPropios { get; set; }


        [DataMember]
        [XmlAttribute("Configuracion")]
        public string Configuracion { get; set; }

        [DataMember]
        [XmlAttribute("Tipo")]
        public string Tipo { get; set; }


        [DataMember]
        [XmlAttribute("Estado")]
        public int Estado { get; set; }

        /// <summary>
        /// Base is parsed culture-invariantly, so a fraction uses a point, as in Base="1500.5".
        /// </summary>
        [DataMember]
        [XmlAttribute("Base")]
        public double Base { get; set; }


        [DataMember]
        [XmlAttribute("TdocActivo")]
        public string TdocActivo { get; set; }


        [DataMember]
        [XmlAttribute("NdocActivo")]
        public string NdocActivo { get; set; }

        [DataMember]
        [XmlElement("TECLASRAPIDAS")]
        public List<M3TeclasRapidas> TECLASRAPIDAS { get; set; }

    }

}
