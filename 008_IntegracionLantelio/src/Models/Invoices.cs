/*
 * Carries a document entry and an applied sum, which XmlSerializer writes as attributes of one
 * Invoices element when this type is the serialization root.
 */
using System.Xml.Serialization;
using System.Runtime.Serialization;

namespace IntegracionLantelio.Models
{
    [XmlRoot("Invoices")]
    public class Invoices
    {
        [DataMember]
        [XmlAttribute("DocEntry")]
        public string DocEntry { get; set; }
        [DataMember]
        [XmlAttribute("SumApplied")]
        public double SumApplied { get; set; }
    }
}
