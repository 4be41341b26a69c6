/*
 * Maps M3DinByActividad records, each linking an activity (IDActividad, Actividad) to an
 * IDDinamica entry, between XML attributes and JSON, with the same names in both. A single record
 * loads from a document whose root is M3DinByActividad, and a batch loads from a RESPUESTA root
 * holding repeated M3DinByActividad children. Both loaders re-encode the document's OuterXml as
 * UTF-8 bytes and hand that stream to XmlSerializer.
 */
using System.Collections.Generic;
using System.Xml;
using System.Xml.Serialization;
using System.IO;
using Newtonsoft.Json;

namespace M3.Models.Maestro
{
    [XmlRoot("M3DinByActividad")]
    public class M3DinByActividad
    {
        [XmlAttribute("IDActividad")]
        [JsonProperty(PropertyName = "IDActividad")]
        public string IDActividad { get; set; }

        [XmlAttribute("Actividad")]
        [JsonProperty(PropertyName = "Actividad")]
        public string Actividad { get; set; }

        [XmlAttribute("IDDinamica")]
        [JsonProperty(PropertyName = "IDDinamica")]
        public string IDDinamica { get; set; }

        [XmlAttribute("TipoDinamica")]
        [JsonProperty(PropertyName = "TipoDinamica")]
        public string TipoDinamica { get; set; }

        [XmlAttribute("Nombre")]
        [JsonProperty(PropertyName = "Nombre")]
        public string Nombre { get; set; }

        [XmlAttribute("Configuracion")]
        [JsonProperty(PropertyName = "Configuracion")]
        public string Configuracion { get; set; }

        /// <summary>
        /// In XML, Requerido must be in xsd:boolean form ("true", "false", "1" or "0"), and a
        /// missing attribute leaves it false.
        /// </summary>
        [XmlAttribute("Requerido")]
        [JsonProperty(PropertyName = "Requerido")]
        public bool Requerido { get; set; }

        [XmlAttribute("VDefault")]
        [JsonProperty(PropertyName = "VDefault")]
        public string VDefault { get; set; }

        /// <summary>
        /// The new instance only supplies the type to XmlSerializer and is then replaced by the
        /// result, so the called instance is left unchanged.
        /// </summary>
        public M3DinByActividad cargarDesdeXML(XmlDocument xData)
        {
            M3DinByActividad loM3DinByActividad = new M3DinByActividad();
            using (MemoryStream stream = new MemoryStream(System.Text.Encoding.UTF8.GetBytes(xData.OuterXml)))
            {
                XmlSerializer serializer = new XmlSerializer(loM3DinByActividad.GetType());
                loM3DinByActividad = (M3DinByActividad)serializer.Deserialize(stream);
            }
            return loM3DinByActividad;
        }
    }

    [XmlRoot("RESPUESTA")]
    public class ListM3DinByActividad
    {
        [XmlElement("M3DinByActividad")]
        [JsonProperty(PropertyName = "M3DinByActividad")]
        public List<M3DinByActividad> M3DinByActividad { get; set; }

        /// <summary>
        /// Items come back in document order; a root other than RESPUESTA makes Deserialize throw
        /// InvalidOperationException.
        /// </summary>
        public ListM3DinByActividad cargarDesdeXML(XmlDocument xData)
        {
            ListM3DinByActividad loM3DinByActividad = new ListM3DinByActividad();
            using (MemoryStream stream = new MemoryStream(System.Text.Encoding.UTF8.GetBytes(xData.OuterXml)))
            {
                XmlSerializer serializer = new XmlSerializer(loM3DinByActividad.GetType());
                loM3DinByActividad = (ListM3DinByActividad)serializer.Deserialize(stream);
            }
            return loM3DinByActividad;
        }
    }
}
