using System;
using System.Collections.Generic;
using System.Linq;
using System.Web;
using System.Runtime.Serialization;
using System.Xml.Serialization;
using System.IO;
using System.Xml;
using System.Text;
using Newtonsoft.Json;

namespace Personas.Models
{
    /// <summary>
    /// Root element RESPUESTA; each PDirecciones child element becomes one item in PContacto.
    /// </summary>
    [Serializable()]
    [DataContract()]
    [XmlRoot("RESPUESTA")]
    public class ListPDirecciones
    {
        /// <summary>
        /// Only the wire name is PDirecciones; the C# property is named PContacto.
        /// </summary>
        [XmlElement("PDirecciones")]
        [JsonProperty(PropertyName = "PDirecciones")]
        public List<PDirecciones> PContacto { get; set; }

        /// <summary>
        /// cargarDesdeXML
        /// Carga en el objeto la información del XML enviado como parámetro
        /// </summary>
        /// <param name="xData">variable que contiene el XML con la información de las direcciones</param>
        public ListPDirecciones cargarDesdeXML(XmlDocument xData)
        {
            ListPDirecciones loItem = new ListPDirecciones();

            // The document is serialized to text and read back as UTF-8 bytes, so a null xData
            // throws before deserializing starts.
            using (Stream stream = new System.IO.MemoryStream(Encoding.UTF8.GetBytes(xData.OuterXml)))
            {
                // Create an instance of the XmlSerializer class;
                // specify the type of object to be deserialized.
                XmlSerializer serializer = new XmlSerializer(loItem.GetType());

                // Use the Deserialize method to restore the object's state with
                // data from the XML document. 
                loItem = (ListPDirecciones)serializer.Deserialize(stream);
            }
            // A RESPUESTA element with no PDirecciones children yields a null PContacto, not an
            // empty list.
            return loItem;
        }//fin de cargarDesdeXML
    }//fin de la clase ListPDirecciones
}//fin del Namespace Personas.Models
