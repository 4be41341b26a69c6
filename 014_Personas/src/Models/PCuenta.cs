/*
 * Holds the values of one PCUENTA record for DataContract, XmlSerializer and binary serialization.
 * These are the account id, bank id and name, account number, type and type description, a
 * reference, an alias, a Principal flag, and document type and number for both the holder and a
 * third party, with that party's name. Each property only reads and writes its own private backing
 * field.
 */
using System;
using System.Web;
using System.Runtime.Serialization;
using System.Xml.Serialization;

namespace Personas.Models
{
    [Serializable()]
    [DataContract()]
    [XmlRoot("PCUENTA")]
    public class PCuenta
    {
        [DataMember()]
        [XmlAttribute("PCIdCuenta")]
        public string PCIdCuenta { get { return gsPCIdCuenta; } set { gsPCIdCuenta = value; } }
        private string gsPCIdCuenta;

        /// <summary>
        /// Principal is a byte, so its XML attribute must be a whole number from 0 to 255. The text
        /// "1" reads back as 1, while "true" or "256" makes deserialization fail.
        /// </summary>
        [DataMember()]
        [XmlAttribute("Principal")]
        public byte Principal { get { return gsPrincipal; } set { gsPrincipal = value; } }
        private byte gsPrincipal;

        [DataMember()]
        [XmlAttribute("tDocumentoTercero")]
        public string tDocumentoTercero { get { return gstDocumentoTercero; } set { gstDocumentoTercero = value; } }
        private string gstDocumentoTercero;

        [DataMember()]
        [XmlAttribute("tDocumento")]
        public string tDocumento { get { return gstDocumento; } set { gstDocumento = value; } }
        private string gstDocumento;

        /// <summary>
        /// The XML attribute names keep the nDococumento spelling. Documents made or read elsewhere
        /// must use exactly these names for the values to bind.
        /// </summary>
        [DataMember()]
        [XmlAttribute("nDococumentoTercero")]
        public string nDococumentoTercero {
            get { return gsnDococumentoTercero; }
            set { gsnDococumentoTercero = value; }
        }
        private string gsnDococumentoTercero;

        [DataMember()]
        [XmlAttribute("nDococumento")]
        public string nDococumento {
            get { return gsnDococumento; }
            set { gsnDococumento = value; }
        }
        private string gsnDococumento;

        [DataMember()]
        [XmlAttribute("Referencia")]
        public string Referencia { get { return gsReferencia; } set { gsReferencia = value; } }
        private string gsReferencia;

        [DataMember()]
        [XmlAttribute("PCTipoCuenta")]
        public string PCTipoCuenta {
            get { return gsPCTipoCuenta; }
            set { gsPCTipoCuenta = value; }
        }
        private string gsPCTipoCuenta;

        [DataMember()]
        [XmlAttribute("PCNombreBanco")]
        public string PCNombreBanco {
            get { return gsPCNombreBanco; }
            set { gsPCNombreBanco = value; }
        }
        private string gsPCNombreBanco;

        [DataMember()]
        [XmlAttribute("PCNoCuenta")]
        public string PCNoCuenta {
            get { return gsPCNoCuenta; }
            set { gsPCNoCuenta = value; }
        }
        private string gsPCNoCuenta;

        [DataMember()]
        [XmlAttribute("PCIdBanco")]
        public string PCIdBanco {
            get { return gsPCIdBanco; }
            set { gsPCIdBanco = value; }
        }
        private string gsPCIdBanco;

        [DataMember()]
        [XmlAttribute("PCDescTipoCuenta")]
        public string PCDescTipoCuenta {
            get { return gsPCDescTipoCuenta; }
            set { gsPCDescTipoCuenta = value; }
        }
        private string gsPCDescTipoCuenta;

        [DataMember()]
        [XmlAttribute("NombreTercero")]
        public string NombreTercero { get { return gsNombreTercero; } set { gsNombreTercero = value; } }
        private string gsNombreTercero;

        /// <summary>
        /// The XML attribute is named AliasC, matching the property rather than its gsAlias field.
        /// </summary>
        [DataMember()]
        [XmlAttribute("AliasC")]
        public string AliasC { get { return gsAlias; } set { gsAlias = value; } }
        private string gsAlias;

    }
}
