/*
 * Maps an FEPaqFolio element whose numeric values are xs:double attributes. The Fecha attribute
 * must be in xs:dateTime (ISO 8601) form; text in another format makes deserialization throw.
 */
using System;
using System.Web;
using System.Xml.Serialization;
using System.Runtime.Serialization;
using System.Xml;


namespace M3.Models.FE
{
    [XmlRoot("FEPaqFolio")]
    public class FEPaqFolio
    {
        [DataMember]
        [XmlAttribute("IdPaquete")]
        public double IdPaquete { get; set; }

        [DataMember]
        [XmlAttribute("TimbreAct")]
        public double TimbreAct { get; set; }

        [DataMember]
        [XmlAttribute("TimbreInic")]
        public double TimbreInic { get; set; }

        [DataMember]
        [XmlAttribute("TimbreFin")]
        public double TimbreFin { get; set; }

        [DataMember]
        [XmlAttribute("Fecha")]
        public DateTime Fecha { get; set; }
    }
}
