/*
 * Reads a RESPUESTA document of MULTIMEDIA elements into a list, each element carrying FullPath,
 * Codigo and an integer Orden as attributes. M3EncMultimedia.serializarFromXML performs the whole
 * conversion through XmlSerializer.
 */
using System.Collections.Generic;
using System.Xml;
using System.Xml.Serialization;
using System.IO;
using System.Runtime.Serialization;

namespace M3.Models.Maestro
{
    #region ListaMultimedia
    [XmlRoot("RESPUESTA")]
    public class M3EncMultimedia
    {
        [DataMember]
        [XmlElement("MULTIMEDIA")]
        public List<M3Multimedia> MULTIMEDIA { get; set; }

        /// <summary>
        /// Starting with an empty list means a new instance never exposes a null MULTIMEDIA before
        /// items are added.
        /// </summary>
        public M3EncMultimedia()
        {
            this.MULTIMEDIA = new List<M3Multimedia>();
        }

        public M3EncMultimedia serializarFromXML(XmlDocument xMultimedia)
        {
            M3EncMultimedia loMultimedia = new M3EncMultimedia();
            using (MemoryStream stream = new MemoryStream(System.Text.Encoding.UTF8.GetBytes(xMultimedia.OuterXml)))
            {
                XmlSerializer serializer = new XmlSerializer(loMultimedia.GetType());
                loMultimedia = (M3EncMultimedia)serializer.Deserialize(stream);
            }
            return loMultimedia;
        }
    }
    #endregion

    [XmlRoot("MULTIMEDIA")]
    public class M3Multimedia
    {
        [DataMember]
        [XmlAttribute("FullPath")]
        public string FullPath { get; set; }

        [DataMember]
        [XmlAttribute("Codigo")]
        public string Codigo { get; set; }

        /// <summary>
        /// Items keep document order; Orden is only stored here and is not used to sort them.
        /// </summary>
        [DataMember]
        [XmlAttribute("Orden")]
        public int Orden { get; set; }
    }
}
