/*
 * Holds one classification record whose PADRE, HIJO, DESCRIPCION, ATRIBUTO and TIPO values come as
 * strings from attributes of an M3CLASIFICA element; it has no load method, so XmlSerializer is
 * applied to it directly.
 */
using System.Xml;
using System.Xml.Serialization;
using System.Runtime.Serialization;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;

namespace M3.Models.Maestro
{
    [XmlRoot("M3CLASIFICA")]
    public class M3Clasifica
    {
        [DataMember]
        [XmlAttribute("PADRE")]
        public string PADRE { get; set; }
        [DataMember]
        [XmlAttribute("HIJO")]
        public string HIJO { get; set; }
        [DataMember]
        [XmlAttribute("DESCRIPCION")]
        public string DESCRIPCION { get; set; }
        [DataMember]
        [XmlAttribute("ATRIBUTO")]
        public string ATRIBUTO { get; set; }
        [DataMember]
        [XmlAttribute("TIPO")]
        public string TIPO { get; set; }

    }


}
