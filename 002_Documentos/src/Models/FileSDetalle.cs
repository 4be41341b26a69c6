/*
 * Models one detail entry, a Valor and its previous ValorAnt keyed by IdDiario, IdFileSystem and
 * IdDetalle, which XmlSerializer writes as a FileSDetalle element with every property as an
 * attribute.
 */
using System.ComponentModel.DataAnnotations;
using System.Runtime.Serialization;
using System.Xml.Serialization;
using Newtonsoft.Json;

namespace Documentos.Models
{
    [XmlRoot("FileSDetalle")]
    public class FileSDetalle
    {
        [DataMember]
        [XmlAttribute("IdDiario")]
        public decimal IdDiario { get; set; }

        [DataMember]
        [XmlAttribute("IdFileSystem")]
        public string IdFileSystem { get; set; }

        [DataMember]
        [XmlAttribute("IdDetalle")]
        public int IdDetalle { get; set; }

        [DataMember]
        [XmlAttribute("Valor")]
        public string Valor { get; set; }

        [DataMember]
        [XmlAttribute("ValorAnt")]
        public string ValorAnt { get; set; }
    }

}
