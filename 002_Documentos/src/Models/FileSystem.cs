/*
 * Describes one stored document or image record, with identifiers, dates, path, extension, state
 * and physical-location fields, serialized by XmlSerializer as a FileSystem element whose
 * properties all become attributes. String properties left null are omitted from the output, while
 * the DateTime and decimal properties are always written, as DateTime.MinValue or 0 when never
 * set. AdminImagenesM3.actualizarDB fills one for each image it registers.
 */
using System.ComponentModel.DataAnnotations;
using System.Runtime.Serialization;
using System.Xml.Serialization;
using Newtonsoft.Json;

namespace Documentos.Models
{
    [XmlRoot("FileSystem")]
    public class FileSystem
    {
      
        [DataMember]
        [XmlAttribute("NDoc")]
        public string NDoc { get; set; }

        [DataMember]
        [XmlAttribute("Tipo")]
        public string Tipo { get; set; }

        [DataMember]
        [XmlAttribute("Memo")]
        public string Memo { get; set; }

        /// <summary>
        /// Fecha, FechaSubida and FechaMod are non-nullable, so an unset date serializes as
        /// DateTime.MinValue rather than being skipped.
        /// </summary>
        [DataMember]
        [XmlAttribute("Fecha")]
        public System.DateTime Fecha { get; set; }

        [DataMember]
        [XmlAttribute("FechaSubida")]
        public System.DateTime FechaSubida { get; set; }

        [DataMember]
        [XmlAttribute("Path")]
        public string Path { get; set; }

        [DataMember]
        [XmlAttribute("NInterno")]
        public string NInterno { get; set; }

        [DataMember]
        [XmlAttribute("Extension")]
        public string Extension { get; set; }

        [DataMember]
        [XmlAttribute("TDoc")]
        public string TDoc { get; set; }

        [DataMember]
        [XmlAttribute("FechaMod")]
        public System.DateTime FechaMod { get; set; }

        [DataMember]
        [XmlAttribute("Nombre")]
        public string Nombre { get; set; }

        [DataMember]
        [XmlAttribute("Tag")]
        public string Tag { get; set; }

        [DataMember]
        [XmlAttribute("TipoProd")]
        public string TipoProd { get; set; }

        [DataMember]
        [XmlAttribute("IdProducto")]
        public string IdProducto { get; set; }

        /// <summary>
        /// Codigo, fileSize and Cons are decimals; actualizarDB sets fileSize and Cons to 0 and
        /// leaves Codigo at its default of 0.
        /// </summary>
        [DataMember]
        [XmlAttribute("Codigo")]
        public decimal Codigo { get; set; }

        [DataMember]
        [XmlAttribute("Origen")]
        public string Origen { get; set; }

       [DataMember]
        [XmlAttribute("TipoEjecucion")]
        public string TipoEjecucion { get; set; }

        [DataMember]
        [XmlAttribute("KASOCIADA")]
        public string KASOCIADA { get; set; }

        [DataMember]
        [XmlAttribute("Estado")]
        public string Estado { get; set; }

        /// <summary>
        /// The attribute name keeps the lowercase fileSize spelling, unlike the other attributes of
        /// this element.
        /// </summary>
        [DataMember]
        [XmlAttribute("fileSize")]
        public decimal fileSize { get; set; }

        [DataMember]
        [XmlAttribute("EstadoFisico")]
        public string EstadoFisico { get; set; }

        [DataMember]
        [XmlAttribute("Cons")]
        public decimal Cons { get;set; }

        [DataMember]
        [XmlAttribute("UbicFisica")]
        public string UbicFisica { get;set; }

       
    }
}
