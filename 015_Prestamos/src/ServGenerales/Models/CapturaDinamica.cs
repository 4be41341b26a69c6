/*
 * Holds one dynamic capture entry as four string values, serialized as XML attributes of a
 * CapturaDinamica element. The parameterless constructor sets every value to an empty string. The
 * other assigns the arguments as given, nulls included.
 */
using System.Xml.Serialization;
using System.Runtime.Serialization;

namespace ServGenerales.Models
{
    [XmlRoot("CapturaDinamica")]
    public class CapturaDinamica
    {

        [DataMember]
        [XmlAttribute("IdCaptura")]
        public string IdCaptura { get; set; }

        [DataMember]
        [XmlAttribute("NoProducto")]
        public string NoProducto { get; set; }

        [DataMember]
        [XmlAttribute("Descripcion")]
        public string Descripcion { get; set; }

        [DataMember]
        [XmlAttribute("Valor")]
        public string Valor { get; set; }

        public CapturaDinamica()
        {
            IdCaptura = "";
            NoProducto = "";
            Descripcion = "";
            Valor = "";
        }

        /// <summary>
        /// Null arguments are stored as null, and XmlSerializer then omits those attributes instead
        /// of writing them empty.
        /// </summary>
        public CapturaDinamica(string id_captura, string no_producto, string descripcion, string valor)
        {
            this.IdCaptura = id_captura;
            this.NoProducto = no_producto;
            this.Descripcion = descripcion;
            this.Valor = valor;
        }

    }
}
