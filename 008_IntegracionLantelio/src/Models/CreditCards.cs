/*
 * Maps one card payment line, carried as an XML element whose values are all attributes, for a
 * Payment document. The Sum attribute is read in invariant XML number format, so "125.50" parses
 * and "125,50" makes deserialization throw.
 */
using System.Xml.Serialization;
using System.Runtime.Serialization;

namespace IntegracionLantelio.Models
{
    [XmlRoot("CreditCards")]
    public class CreditCards
    {
        [DataMember]
        [XmlAttribute("CreditcardNumber")]
        public string CreditcardNumber { get; set; }
        [DataMember]
        [XmlAttribute("CreditCardId")]
        public int CreditCardId { get; set; }
        [DataMember]
        [XmlAttribute("Fecha")]
        public string Fecha { get; set; }
        [DataMember]
        [XmlAttribute("VoucherNum")]
        public string VoucherNum { get; set; }
        [DataMember]
        [XmlAttribute("CardValidUntil")]
        public string CardValidUntil { get; set; }
        [DataMember]
        [XmlAttribute("Tipo")]
        public string Tipo { get; set; }
        [DataMember]
        [XmlAttribute("Sum")]
        public double Sum { get; set; }
    }
}
