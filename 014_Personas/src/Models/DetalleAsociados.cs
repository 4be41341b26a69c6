/*
 * Models a detail row for an associate, keyed by document type and number. It has a type code,
 * five decimal slots DN1 to DN5, five string slots DS1 to DS5, an active flag and an extra XML
 * document. Every value lives in a backing field behind a property that only reads and writes it,
 * with no checks or conversions.
 */
using System;
using System.Web;
using System.Xml;
using System.Xml.Serialization;
using System.Runtime.Serialization;

namespace Personas.Models
{
    /// <summary>
    /// There is no XmlRoot attribute, so the XmlSerializer names the root element DetalleAsociados.
    /// A new instance has null strings and a null Adicional, decimals at 0 and Estado false.
    /// </summary>
    public class DetalleAsociados
    {
        [DataMember()]
        [XmlAttribute("TDoc")]
        public string TDoc { get { return gsTDoc; } set { gsTDoc = value; } }
        private string gsTDoc;

        [DataMember()]
        [XmlAttribute("NDoc")]
        public string NDoc { get { return gsNDoc; } set { gsNDoc = value; } }
        private string gsNDoc;

        [DataMember()]
        [XmlAttribute("TipoAsociado")]
        public string TipoAsociado { get { return gsTipoAsociado; } set { gsTipoAsociado = value; } }
        /// <summary>
        /// Unlike the private fields behind TDoc and NDoc, this field and the ones after it are
        /// public. Setting the field or the property changes the same value.
        /// </summary>
        public string gsTipoAsociado;

        [DataMember()]
        [XmlAttribute("DN1")]
        public decimal DN1 { get { return gdDN1; } set { gdDN1 = value; } }
        public decimal gdDN1;

        [DataMember()]
        [XmlAttribute("DN2")]
        public decimal DN2 { get { return gdDN2; } set { gdDN2 = value; } }
        public decimal gdDN2;

        [DataMember()]
        [XmlAttribute("DN3")]
        public decimal DN3 { get { return gdDN3; } set { gdDN3 = value; } }
        public decimal gdDN3;
               
        [DataMember()]
        [XmlAttribute("DN4")]
        public decimal DN4 { get { return gdDN4; } set { gdDN4 = value; } }
        public decimal gdDN4;

        [DataMember()]
        [XmlAttribute("DN5")]
        public decimal DN5 { get { return gdDN5; } set { gdDN5 = value; } }
        public decimal gdDN5;

        [DataMember()]
        [XmlAttribute("DS1")]
        public string DS1 { get { return gsDS1; } set { gsDS1 = value; } }
        public string gsDS1;

        [DataMember()]
        [XmlAttribute("DS2")]
        public string DS2 { get { return gsDS2; } set { gsDS2 = value; } }
        public string gsDS2;

        [DataMember()]
        [XmlAttribute("DS3")]
        public string DS3 { get { return gsDS3; } set { gsDS3 = value; } }
        public string gsDS3;

        [DataMember()]
        [XmlAttribute("DS4")]
        public string DS4 { get { return gsDS4; } set { gsDS4 = value; } }
        public string gsDS4;

        [DataMember()]
        [XmlAttribute("DS5")]
        public string DS5 { get { return gsDS5; } set { gsDS5 = value; } }
        public string gsDS5;

        [DataMember()]
        [XmlAttribute("Estado")]
        public Boolean Estado { get { return gbEstado; } set { gbEstado = value; } }
        public Boolean gbEstado;

        /// <summary>
        /// An XmlDocument cannot be written as an attribute, so it is serialized as an element.
        /// </summary>
        [DataMember()]
        [XmlElement("Adicional")]
        public XmlDocument Adicional {
            get { return gxAdicionales; }
            set { gxAdicionales = value; }
        }
        /// <summary>
        /// Nothing in this class creates the document, so Adicional stays null until a caller
        /// assigns one.
        /// </summary>
        public XmlDocument gxAdicionales;

    }
}
