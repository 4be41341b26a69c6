/*
 * Maps an FEIdXEmpresa element in which every value, including Certificado, LLave and XMLConfig,
 * is a string attribute. Any XML placed in XMLConfig therefore travels as escaped attribute text,
 * not as child elements.
 */
using System.Web;
using System.Xml.Serialization;
using System.Runtime.Serialization;
using System.Xml;


namespace M3.Models.FE
{
    [XmlRoot("FEIdXEmpresa")]
    public class FEIdXEmpresa
    {
        [DataMember]
        [XmlAttribute("Id")]
        public string Id { get; set; }

        [DataMember]
        [XmlAttribute("Certificado")]
        public string Certificado { get; set; }

        [DataMember]
        [XmlAttribute("LLave")]
        public string LLave { get; set; }

        [DataMember]
        [XmlAttribute("XMLConfig")]
        public string XMLConfig { get; set; }

        [DataMember]
        [XmlAttribute("xDocumentos")]
        public string xDocumentos { get; set; }

    }
}
