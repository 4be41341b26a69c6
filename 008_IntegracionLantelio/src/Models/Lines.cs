/*
 * Holds one document line as flat values that XmlSerializer writes as attributes of a single Lines
 * element, so the line has no child elements. String properties left null are omitted from the
 * output, while numeric ones are always written, with zero appearing as 0.
 */
using System.Xml.Serialization;
using System.Runtime.Serialization;

namespace IntegracionLantelio.Models
{
    [XmlRoot("Lines")]
    public class Lines
    {
        [DataMember]
        [XmlAttribute("LineNum")]
        public int LineNum { get; set; }
        [DataMember]
        [XmlAttribute("ItemCode")]
        public string ItemCode { get; set; }
        [DataMember]
        [XmlAttribute("ItemDescription")]
        public string ItemDescription { get; set; }
        [DataMember]
        [XmlAttribute("Quantity")]
        public double Quantity { get; set; }
        [DataMember]
        [XmlAttribute("PriceAfterVAT")]
        public double PriceAfterVAT { get; set; }
        /// <summary>
        /// Nothing here derives UnitPrice or PriceAfterVAT from each other or from the tax and
        /// discount percentages; callers set each one.
        /// </summary>
        [DataMember]
        [XmlAttribute("UnitPrice")]
        public double UnitPrice { get; set; }
        [DataMember]
        [XmlAttribute("TaxCode")]
        public string TaxCode { get; set; }
        [DataMember]
        [XmlAttribute("DiscountPercent")]
        public double DiscountPercent { get; set; }
        [DataMember]
        [XmlAttribute("TaxPercentage")]
        public double TaxPercentage { get; set; }
        [DataMember]
        [XmlAttribute("WarehouseCode")]
        public string WarehouseCode { get; set; }
        [DataMember]
        [XmlAttribute("FromWarehouseCode")]
        public string FromWarehouseCode { get; set; }
        [DataMember]
        [XmlAttribute("BaseEntry")]
        public string BaseEntry { get; set; }
        /// <summary>
        /// Unlike the int LineNum, this stays a string, so leaving it null drops the attribute
        /// entirely.
        /// </summary>
        [DataMember]
        [XmlAttribute("BaseLineNum")]
        public string BaseLineNum { get; set; }
        [DataMember]
        [XmlAttribute("BaseType")]
        public string BaseType { get; set; }
    }
}
