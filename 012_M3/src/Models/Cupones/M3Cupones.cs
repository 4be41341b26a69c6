/*
 * Maps a coupon header element M3EncCupon with repeated M3DetCupon detail elements, using the same
 * names for XmlSerializer and Json.NET. Each class has a serializarFromXML helper. The helper
 * writes an XmlDocument's OuterXml as UTF-8 into a memory stream and deserializes a fresh object
 * from it. It neither reads nor changes the instance it is called on.
 */
using System.Collections.Generic;
using System.Web;
using System.Xml.Serialization;
using System.IO;
using System.Xml;
using Newtonsoft.Json;
using System.Text;


namespace M3.Models.Cupones
{
    [XmlRoot("M3EncCupon")]
    public class M3EncCupon
    {
        [XmlAttribute("IdCupon")]
        [JsonProperty(PropertyName = "IdCupon")]
        public string IdCupon { get; set; }

        [XmlAttribute("IdPromoRedencion")]
        [JsonProperty(PropertyName = "IdPromoRedencion")]
        public int IdPromoRedencion { get; set; }

        /// <summary>
        /// XmlSerializer accepts only true, false, 1 or 0 for bool attributes.
        /// </summary>
        [XmlAttribute("AplMultiples")]
        [JsonProperty(PropertyName = "AplMultiples")]
        public bool AplMultiples { get; set; }
        
        [XmlAttribute("IdReporte")]
        [JsonProperty(PropertyName = "IdReporte")]
        public string IdReporte { get; set; }

        /// <summary>
        /// Detail rows sit directly under the header element without a wrapper. No constructor here
        /// creates the list, so code that builds a header by hand must assign it.
        /// </summary>
        [XmlElement("M3DetCupon")]
        [JsonProperty(PropertyName = "M3DetCupon")]
        public List<M3DetCupon> M3DetCupon { get; set; }

        public M3EncCupon serializarFromXML(XmlDocument xml)
        {
            M3EncCupon r = new M3EncCupon();

            // The document root must be M3EncCupon, or Deserialize throws
            // InvalidOperationException. The new instance created above serves only for its type
            // and is replaced by the result.
            using (MemoryStream stream = new MemoryStream(System.Text.Encoding.UTF8.GetBytes(xml.OuterXml)))
            {
                XmlSerializer serializer = new XmlSerializer(r.GetType());
                r = (M3EncCupon)serializer.Deserialize(stream);
            }
            return r;
        }
    }

    [XmlRoot("M3DetCupon")]
    public class M3DetCupon
    {
        [XmlAttribute("IdDetCupon")]
        [JsonProperty(PropertyName = "IdDetCupon")]
        public string IdDetCupon { get; set; }

        [XmlAttribute("Redimido")]
        [JsonProperty(PropertyName = "Redimido")]
        public bool Redimido { get; set; }

        [XmlAttribute("IdM3Generacion")]
        [JsonProperty(PropertyName = "IdM3Generacion")]
        public string IdM3Generacion { get; set; }

        [XmlAttribute("IdProcesoGeneracion")]
        [JsonProperty(PropertyName = "IdProcesoGeneracion")]
        public string IdProcesoGeneracion { get; set; }

        [XmlAttribute("Estado")]
        [JsonProperty(PropertyName = "Estado")]
        public int Estado { get; set; }

        /// <summary>
        /// Follows the header helper's pattern, but expects an M3DetCupon root element.
        /// </summary>
        public M3DetCupon serializarFromXML(XmlDocument xml)
        {
            M3DetCupon r = new M3DetCupon();

            using (MemoryStream stream = new MemoryStream(System.Text.Encoding.UTF8.GetBytes(xml.OuterXml)))
            {
                XmlSerializer serializer = new XmlSerializer(r.GetType());
                r = (M3DetCupon)serializer.Deserialize(stream);
            }
            return r;
        }
    }

}
