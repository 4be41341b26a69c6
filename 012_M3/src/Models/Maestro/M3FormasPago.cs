/*
 * Describes one payment method read from an M3FormasPago element, with a numeric ID and the
 * Nombre, Propiedades, Configuracion and ConfigFE strings as attributes. cargarDesdeXML builds
 * such an instance from a document through XmlSerializer.
 */
using System;
using System.Data;
using System.Xml;
using System.Xml.Serialization;
using System.IO;
using System.Text;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using System.Runtime.Serialization;
using System.ServiceModel;

namespace M3.Models.Maestro
{
    [Serializable]
    [DataContract]
    [XmlRoot("M3FormasPago")]
    public class M3FormasPago
    {
        /// <summary>
        /// The XML attribute is ID while the property is Id, and the value must parse as a 64-bit
        /// integer: ID="12" gives Id 12.
        /// </summary>
        [DataMember]
        [XmlAttribute("ID")]
        public long Id { get; set; }

        [DataMember]
        [XmlAttribute("Nombre")]
        public string Nombre { get; set; }

        [DataMember]
        [XmlAttribute("Propiedades")]
        public string Propiedades { get; set; }

        [DataMember]
        [XmlAttribute("Configuracion")]
        public string Configuracion { get; set; }

        [DataMember]
        [XmlAttribute("ConfigFE")]
        public string ConfigFE { get; set; }

      

        /// <summary>
        /// Returns a fresh object built from the document and leaves the called instance as it was.
        /// </summary>
        public M3FormasPago cargarDesdeXML(XmlDocument xData)
        {
            M3FormasPago loM3FormasPago = new M3FormasPago();
            using (MemoryStream stream = new MemoryStream(System.Text.Encoding.UTF8.GetBytes(xData.OuterXml)))
            {
                XmlSerializer serializer = new XmlSerializer(loM3FormasPago.GetType());
                loM3FormasPago = (M3FormasPago)serializer.Deserialize(stream);
            }
            return loM3FormasPago;
        }
    }

}
