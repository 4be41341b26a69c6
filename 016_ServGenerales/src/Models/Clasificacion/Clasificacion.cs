/*
 * Models a classification tree read from XML. A CLASIFICACIONES root holds CATEGORIA elements, and
 * each CATEGORIA carries parent, child, description, attribute and type as attributes. Each
 * CATEGORIA may nest more CATEGORIA elements to any depth. serializarFromXML turns a loaded
 * XmlDocument into this tree.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Text;
using System.Xml;
using System.Xml.Serialization;

namespace ServGenerales.Models.Clasificacion
{
    [XmlRoot("CATEGORIA")]
    public class Clasificacion
    {       
        [System.Runtime.Serialization.DataMember]
        [XmlAttribute("PADRE")] 
        public String PADRE { get; set; }

        [System.Runtime.Serialization.DataMember]
        [XmlAttribute("HIJO")] 
        public String HIJO { get; set; }

        [System.Runtime.Serialization.DataMember]
        [XmlAttribute("DESCRIPCION")] 
        public String DESCRIPCION { get; set; }

        [System.Runtime.Serialization.DataMember]
        [XmlAttribute("ATRIBUTO")] 
        public String ATRIBUTO { get; set; }

        [System.Runtime.Serialization.DataMember]
        [XmlAttribute("TIPO")] 
        public String TIPO { get; set; }

        /// <summary>
        /// This list makes the type recursive, because the nested CATEGORIA elements of a category
        /// are read into it.
        /// </summary>
        [System.Runtime.Serialization.DataMember]
        [XmlElement("CATEGORIA")]
        public List<Clasificacion> CATEGORIA { get; set;}
    }

    [XmlRoot("CLASIFICACIONES")]
    public class Clasificaciones
    {
        [System.Runtime.Serialization.DataMember]
        [XmlElement("CATEGORIA")] 
        public List<Clasificacion> CATEGORIA { get; set; }

        /// <summary>
        /// The instance this is called on goes unused, and a new object is returned. It is built
        /// from the document's OuterXml, re-encoded as UTF-8 bytes for the serializer. The document
        /// root must be CLASIFICACIONES or Deserialize throws.
        /// </summary>
        public Clasificaciones serializarFromXML(XmlDocument xM3PrdGrp)
        { 
            Clasificaciones objeto = new Clasificaciones();
            using (var stream = new System.IO.MemoryStream(Encoding.UTF8.GetBytes(xM3PrdGrp.OuterXml)))
            {
                XmlSerializer xmlSerializer = new XmlSerializer(objeto.GetType());
                objeto = (Clasificaciones)xmlSerializer.Deserialize(stream);
            }

            return objeto;
        }

    }

}
