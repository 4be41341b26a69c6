/*
 * Holds one address record tied to a person by TDoc and NDoc. It has two lines, a type, CodPais,
 * CodDane, CodEstado and CodCiudad codes, a phone, Barrio and a contract number, all written as
 * XML attributes. ListPDirecciones writes its items as elements with this same PDirecciones name.
 */
using System;
using System.Web;
using System.Runtime.Serialization;
using System.Xml.Serialization;
using Newtonsoft.Json;

namespace Personas.Models
{
    [Serializable()]
    [DataContract()]
    [XmlRoot("PDirecciones")]
    public class PDirecciones
    {
        [DataMember()]
        [XmlAttribute("TDoc")]
        public string TDoc { get; set; }

        [DataMember()]
        [XmlAttribute("NDoc")]
        public string NDoc { get; set; }

        [DataMember()]
        [XmlAttribute("TDireccion")]
        public string TDireccion { get; set; }

        [DataMember()]
        [XmlAttribute("Linea1")]
        public string Linea1 { get; set; }

        [DataMember()]
        [XmlAttribute("Linea2")]
        public string Linea2 { get; set; }

        [DataMember()]
        [XmlAttribute("CodPais")]
        public string CodPais { get; set; }

        [DataMember()]
        [XmlAttribute("CodDane")]
        public string CodDane { get; set; }

        [DataMember()]
        [XmlAttribute("Telefono")]
        public string Telefono { get; set; }

        [DataMember()]
        [XmlAttribute("CodEstado")]
        public string CodEstado { get; set; }

        [DataMember()]
        [XmlAttribute("CodCiudad")]
        public string CodCiudad { get; set; }

        /// <summary>
        /// This is the only member that is not a string. A missing PCNoContrato attribute leaves it
        /// at 0, while text that is not an integer makes XML deserialization fail.
        /// </summary>
        [DataMember()]
        [XmlAttribute("PCNoContrato")]
        public int PCNoContrato { get; set; }

        [DataMember()]
        [XmlAttribute("Barrio")]
        public string Barrio { get; set; }
    }
}
