/*
 * Maps an FESeries element whose scalar values are attributes and which nests one FEIdXEmpresa and
 * one FEPaqFolio child element. Each child is read with that class's own mapping. A missing child
 * element leaves its property null, and IdPaquete and Folio must be valid xs:double text.
 */
using System.Web;
using System.Xml.Serialization;
using System.Runtime.Serialization;
using System.Xml;

namespace M3.Models.FE
{
    [XmlRoot("FESeries")]
    public class FESeries
    {
        [DataMember]
        [XmlAttribute("Serie")]
        public string Serie { get; set; }

        [DataMember]
        [XmlAttribute("IdPaquete")]
        public double IdPaquete { get; set; }

        [DataMember]
        [XmlAttribute("IdEmpresa")]
        public string IdEmpresa { get; set; }

        [DataMember]
        [XmlAttribute("TRX")]
        public string TRX { get; set; }

        [DataMember]
        [XmlElement("FEIdXEmpresa")]
        public FEIdXEmpresa FEIdXEmpresa { get; set; }

        [DataMember]
        [XmlElement("FEPaqFolio")]
        public FEPaqFolio FEPaqFolio { get; set; }

        [DataMember]
        [XmlAttribute("Folio")]
        public double Folio { get; set; }
    }
}
