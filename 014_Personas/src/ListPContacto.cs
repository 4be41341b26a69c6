/*
 * Models a RESPUESTA XML root whose PContacto children repeat directly, with no wrapper element.
 * It rebuilds an instance from an XmlDocument by deserializing that document's own markup.
 */
using Newtonsoft.Json;
using System;
using System.Collections.Generic;
using System.Data;
using System.IO;
using System.Runtime.Serialization;
using System.Text;
using System.Web;
using System.Xml;
using System.Xml.Serialization;


namespace Personas
{
    [Serializable, DataContract]
    [XmlRoot("RESPUESTA")]
    public class ListPContacto
    {

        [XmlElement("PContacto")]
        [JsonProperty(PropertyName = "PContacto")]
        public List<PContacto> PContacto { get; set; }

        public ListPContacto cargarDesdeXML(XmlDocument xData)
        {
            ListPContacto clsReturn = new ListPContacto();
            // The document is turned back into text and UTF-8 bytes so XmlSerializer can read it
            // as a stream; the blank instance above only supplies the type.
            using (MemoryStream strSrc = new MemoryStream(Encoding.UTF8.GetBytes(xData.OuterXml)))
            {
                XmlSerializer ser = new XmlSerializer(clsReturn.GetType());
                clsReturn = (ListPContacto)ser.Deserialize(strSrc);
            }
            return clsReturn;

        }

    }


}
