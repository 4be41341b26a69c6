/*
 * Wraps a RESPUESTA XML response whose repeated TAccionesProceso child elements become items of
 * one list, and turns an XmlDocument into that wrapper.
 */
namespace ServGenerales.Models.BPM
{
    using System.Collections.Generic;
    using System.Data;
    using System.IO;
    using System.Runtime.Serialization;
    using System.Text;
    using System.Xml;
    using System.Xml.Serialization;

    [XmlRoot("RESPUESTA")]
    public class ListAccionesProceso
    {
        /// <summary>
        /// An empty list at construction keeps AccionesProceso non-null on a new instance.
        /// </summary>
        public ListAccionesProceso()
        {
            this.AccionesProceso = new List<AccionesProceso>();
        }

        [DataMember]
        [XmlElement("TAccionesProceso")]
        public List<AccionesProceso> AccionesProceso { get; set; }

        /// <summary>
        /// Ignores this instance: the document's OuterXml is re-encoded as UTF-8 and deserialized
        /// into a new object, so a root other than RESPUESTA throws InvalidOperationException.
        /// </summary>
        public ListAccionesProceso serializarFromXML(XmlDocument xM3PrdGrp)
        {
            ListAccionesProceso listAccionesproceso = new ListAccionesProceso();

            using (MemoryStream MyMemoryStream = new MemoryStream(Encoding.UTF8.GetBytes(xM3PrdGrp.OuterXml)))
            {
                XmlSerializer serializer = new XmlSerializer(listAccionesproceso.GetType());
                listAccionesproceso = (ListAccionesProceso)serializer.Deserialize(MyMemoryStream);
            }

            return listAccionesproceso;
        }
    }
}
