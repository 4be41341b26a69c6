/*
 * Carries one concept row per fund for a loan, with every value, including PAGADO and TOTAL, held
 * as a string and written as an attribute of a CONCEPTOSXFONDO element.
 */
using System;
using System.Runtime.Serialization;
using System.Xml.Serialization;

namespace Prestamos.Models
{
    [Serializable]
    [DataContract]
    [XmlRoot("CONCEPTOSXFONDO")]
    public class ConceptoXFondo

    {
        [DataMember]
        [XmlAttribute("IdPrestamo")]
        public string IdPrestamo { get; set; }

        [DataMember]
        [XmlAttribute("NOMBRE")]
        public string NOMBRE { get; set; }

        [DataMember]
        [XmlAttribute("SIGLA")]
        public string SIGLA { get; set; }

        [DataMember]
        [XmlAttribute("SC")]
        public string SC { get; set; }

        /// <summary>
        /// PAGADO and TOTAL are not parsed, so any numeric formatting comes from whoever fills
        /// them.
        /// </summary>
        [DataMember]
        [XmlAttribute("PAGADO")]
        public string PAGADO { get; set; }

        [DataMember]
        [XmlAttribute("TOTAL")]
        public string TOTAL { get; set; }
    }
}
