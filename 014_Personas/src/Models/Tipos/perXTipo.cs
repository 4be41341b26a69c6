/*
 * Defines the XML shape of per-type records. PerXTipo holds a document, an owner and a location as
 * attributes, plus repeated ADICIONALES children with detail id/value pairs. ListPerXTipo wraps
 * repeated PERXTIPO elements under a RESPUESTA root. Both serializarFromXML methods write the
 * given XmlDocument out as UTF-8 text and deserialize it with XmlSerializer into a new instance.
 * Because of this, the document's root must match the target type.
 */
using Personas.Models.Tipos;
using System.Collections.Generic;
using System.Data;
using System.IO;
using System.Linq;
using System.Net.Http;
using System.Runtime.Serialization;
using System.Text;
using System.Web;
using System.Web.Http;

using System.Xml;
using System.Xml.Serialization;



namespace Personas.Models.Tipos
{
    [XmlRoot("PERXTIPO")]
    public class PerXTipo
    {
        [DataMember]
        [XmlAttribute("TDoc")]
        public string TDoc { get; set; }
        [DataMember]
        [XmlAttribute("NDoc")]
        public string NDoc { get; set; }
        [DataMember]
        [XmlAttribute("Id")]
        public string Id { get; set; }
        [DataMember]
        [XmlAttribute("Descripcion")]
        public string Descripcion { get; set; }
        [DataMember]
        [XmlAttribute("tdocOwner")]
        public string tdocOwner { get; set; }
        [DataMember]
        [XmlAttribute("ndocOwner")]
        public string ndocOwner { get; set; }
        [DataMember]
        [XmlAttribute("IDUbicacionOwner")]
        public string IDUbicacionOwner { get; set; }
        /// <summary>
        /// Because XmlElement sits on a list, each item is an ADICIONALES element placed directly
        /// under PERXTIPO, with no wrapper element.
        /// </summary>
        [DataMember]
        [XmlElement("ADICIONALES")]
        public List<PerXTipoAdicionales> ADICIONALES { get; set; }
        [DataMember]
        [XmlAttribute("Nombres")]
        public string Nombres { get; set; }


        //serializar from xml
        public PerXTipo serializarFromXML(XmlDocument xM3PrdGrp)
        {
            PerXTipo res = new PerXTipo();
            // The caller's document is re-read from its OuterXml text. Its root must be PERXTIPO,
            // or Deserialize throws InvalidOperationException.
            using (MemoryStream memStream = new MemoryStream(UTF8Encoding.UTF8.GetBytes(xM3PrdGrp.OuterXml)))
            {
                XmlSerializer serializer = new XmlSerializer(res.GetType());
                // A fresh object is returned; the instance the method is called on is not filled
                // in.
                res = (PerXTipo)serializer.Deserialize(memStream);
            }
            return res;
        }   

    }
    [XmlRoot("RESPUESTA")]
    public class ListPerXTipo
    {
        [DataMember]
        [XmlElement("PERXTIPO")]
        public List<PerXTipo> PERXTIPO { get; set; }

        //serializar from xml
        public ListPerXTipo serializarFromXML(XmlDocument xM3PrdGrp)
        {
            // The same round trip as PerXTipo, except the root must be RESPUESTA. Each PERXTIPO
            // child becomes one list item.
            ListPerXTipo res = new ListPerXTipo();
            using (MemoryStream memStream = new MemoryStream(UTF8Encoding.UTF8.GetBytes(xM3PrdGrp.OuterXml)))
            {
                XmlSerializer serializer = new XmlSerializer(res.GetType());
                res = (ListPerXTipo)serializer.Deserialize(memStream);
            }
            return res;
        }
    }

    /// <summary>
    /// This XmlRoot only applies when the type is serialized on its own; inside PerXTipo, the
    /// element name comes from the property's XmlElement.
    /// </summary>
    [XmlRoot("ADICIONALES")]
    public class PerXTipoAdicionales
    {
        [DataMember]
        [XmlAttribute("IdDetalle")]
        public string IdDetalle { get; set; }
        [DataMember]
        [XmlAttribute("Valor")]
        public string Valor { get; set; }
    }
}
