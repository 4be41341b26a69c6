/*
 * Carries user-defined document fields as XML attributes and is shared by GenericProcess and
 * Payment through their UserFields element. Every value is a string, including the date-like
 * fields, so no format is enforced when reading. The constructor gives every field a non-null
 * default. When XmlSerializer reads the element, it runs this constructor first and then
 * overwrites only the attributes that are present in the XML.
 */
using System.Runtime.Serialization;
using System.Xml.Serialization;

namespace IntegracionLantelio.Models
{
    public class UserFields
    {
        [DataMember]
        [XmlAttribute("U_B1SYS_Confirm")]
        public string U_B1SYS_Confirm { get; set; }
        [DataMember]
        [XmlAttribute("U_B1SYS_MainUsage")]
        public string U_B1SYS_MainUsage { get; set; }
        [DataMember]
        [XmlAttribute("U_UDF_UUID")]
        public string U_UDF_UUID { get; set; }
        [DataMember]
        [XmlAttribute("U_CVM_MetodoPago")]
        public string U_CVM_MetodoPago { get; set; }
        [DataMember]
        [XmlAttribute("U_CVM_FormaPago")]
        public string U_CVM_FormaPago { get; set; }
        [DataMember]
        [XmlAttribute("U_CVM_BCERTEMISOR")]
        public string U_CVM_BCERTEMISOR { get; set; }
        [DataMember]
        [XmlAttribute("U_CVM_BCERTSAT")]
        public string U_CVM_BCERTSAT { get; set; }
        [DataMember]
        [XmlAttribute("U_CVM_BFOLIOUUID")]
        public string U_CVM_BFOLIOUUID { get; set; }
        [DataMember]
        [XmlAttribute("U_CVM_BCADENAORIG")]
        public string U_CVM_BCADENAORIG { get; set; }
        [DataMember]
        [XmlAttribute("U_CVM_BCADTIMBRADA")]
        public string U_CVM_BCADTIMBRADA { get; set; }
        [DataMember]
        [XmlAttribute("U_CVM_BCADCANCELA")]
        public string U_CVM_BCADCANCELA { get; set; }
        [DataMember]
        [XmlAttribute("U_CVM_BSELLCFD")]
        public string U_CVM_BSELLCFD { get; set; }
        [DataMember]
        [XmlAttribute("U_CVM_BSELLSAT")]
        public string U_CVM_BSELLSAT { get; set; }
        [DataMember]
        [XmlAttribute("U_CVM_BSELLSATCAN")]
        public string U_CVM_BSELLSATCAN { get; set; }
        [DataMember]
        [XmlAttribute("U_CVM_BCODBID")]
        public string U_CVM_BCODBID { get; set; }
        [DataMember]
        [XmlAttribute("U_CVM_BTIMBRADO")]
        public string U_CVM_BTIMBRADO { get; set; }
        [DataMember]
        [XmlAttribute("U_CVM_BCANCELADO")]
        public string U_CVM_BCANCELADO { get; set; }
        [DataMember]
        [XmlAttribute("U_CVM_BFECHATIMB")]
        public string U_CVM_BFECHATIMB { get; set; }
        [DataMember]
        [XmlAttribute("U_CVM_BFECHACRE")]
        public string U_CVM_BFECHACRE { get; set; }
        [DataMember]
        [XmlAttribute("U_CVM_BGENCFDI")]
        public string U_CVM_BGENCFDI { get; set; }
        [DataMember]
        [XmlAttribute("U_CVM_BERROR")]
        public string U_CVM_BERROR { get; set; }
        [DataMember]
        [XmlAttribute("U_CVM_BUUIDRELAC")]
        public string U_CVM_BUUIDRELAC { get; set; }
        [DataMember]
        [XmlAttribute("U_CVM_BSEGUCRE")]
        public string U_CVM_BSEGUCRE { get; set; }

        /// <summary>
        /// All 23 fields start non-null, so a UserFields read from XML or built in code never holds
        /// null in any of them. When serialized, every attribute is written, and the defaulted ones
        /// appear as empty strings. If the parent XML has no UserFields element at all, this
        /// constructor does not run and the parent property stays null.
        /// </summary>
        public UserFields()
        {
            U_B1SYS_Confirm = "";
            U_B1SYS_MainUsage = "";
            U_UDF_UUID = "";
            U_CVM_MetodoPago = "";
            U_CVM_FormaPago = "";
            U_CVM_BCERTEMISOR = "";
            U_CVM_BCERTSAT = "";
            U_CVM_BFOLIOUUID = "";
            U_CVM_BCADENAORIG = "";
            U_CVM_BCADTIMBRADA = "";
            U_CVM_BCADCANCELA = "";
            U_CVM_BSELLCFD = "";
            U_CVM_BSELLSAT = "";
            U_CVM_BSELLSATCAN = "";
            U_CVM_BCODBID = "";
            // Three fields default to a non-empty value: U_CVM_BTIMBRADO and U_CVM_BGENCFDI to
            // "Y", and U_CVM_BCANCELADO to "N". An incoming element that omits these attributes
            // therefore reads as "Y", "Y" and "N", not as empty.
            U_CVM_BTIMBRADO = "Y";
            U_CVM_BCANCELADO = "N";
            U_CVM_BFECHATIMB = "";
            U_CVM_BFECHACRE = "";
            U_CVM_BGENCFDI = "Y";
            U_CVM_BERROR = "";
            U_CVM_BUUIDRELAC = "";
            U_CVM_BSEGUCRE = "";
        }
    }
}
