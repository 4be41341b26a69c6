/*
 * Reads a RESPUESTA document into a list of code records, each an M3CodsXPRD element whose
 * IdCodigo, SKU, LOTE, Valor and Cantidad attributes map to string properties.
 * ListCods.serializarFromXML does the whole conversion in one XmlSerializer pass, and M3CodsXPRD
 * has no loader of its own.
 */
using System.Runtime.Serialization;
using System.Collections.Generic;
using System.IO;
using System.Xml;
using System.Xml.Serialization;

namespace M3.Models.Maestro
{
    [XmlRoot("M3CodsXPRD")]
    public class M3CodsXPRD
    {
        [DataMember]
        [XmlAttribute("IdCodigo")]
        public string IdCodigo { get; set; }
        [DataMember]
        [XmlAttribute("SKU")]
        public string SKU { get; set; }
        [DataMember]
        [XmlAttribute("LOTE")]
        public string LOTE { get; set; }
        [DataMember]
        [XmlAttribute("Valor")]
        public string Valor { get; set; }
        [DataMember]
        [XmlAttribute("Cantidad")]
        public string Cantidad { get; set; }
    }


    [XmlRoot("RESPUESTA")]
    public class ListCods
    {
        /// <summary>
        /// XmlElement on a list means the items sit as repeated M3CodsXPRD children directly under
        /// RESPUESTA, with no wrapping element.
        /// </summary>
        [DataMember]
        [XmlElement("M3CodsXPRD")]
        public List<M3CodsXPRD> M3CodsXPRD { get; set; }

        /// <summary>
        /// Ignores the instance it is called on and returns a new object; a root other than
        /// RESPUESTA makes Deserialize throw InvalidOperationException.
        /// </summary>
        public ListCods serializarFromXML(XmlDocument xM3PrdGrp)
        {
            ListCods loM3CodsXPRD = new ListCods();
            using (MemoryStream stream = new MemoryStream(System.Text.Encoding.UTF8.GetBytes(xM3PrdGrp.OuterXml)))
            {
                XmlSerializer serializer = new XmlSerializer(loM3CodsXPRD.GetType());
                loM3CodsXPRD = (ListCods)serializer.Deserialize(stream);
            }

            return loM3CodsXPRD;
        }

    }
}
