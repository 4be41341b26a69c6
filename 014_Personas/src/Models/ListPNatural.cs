/*
 * Turns an XML document with a RESPUESTA root and repeated PNGENERAL children into a list of
 * PNatural objects, using XmlSerializer.
 */
using System.Collections.Generic;
using System.Data;
using System.IO;
using System.Linq;
using System.Text;
using System.Xml;
using System.Xml.Serialization;
using System.Runtime.Serialization;
using System.Web;
using System.Xml;
using Personas.Models;
namespace Personas.Models
{
    [XmlRoot("RESPUESTA")]
    public class ListPNatural
    {
        [DataMember]
        [XmlElement("PNGENERAL")]
        public List<PNatural> list_pnatural{ get; set; }
        //serializar from xml
        public ListPNatural serializarFromXML(XmlDocument xListPNatural)
        {
            ListPNatural res = new ListPNatural();
            // The document is written out through OuterXml as UTF-8 bytes and read back, so the
            // caller's XmlDocument is left untouched.
            using (MemoryStream memStream = new MemoryStream(UTF8Encoding.UTF8.GetBytes(xListPNatural.OuterXml)))
            {
                XmlSerializer serializer = new XmlSerializer(res.GetType());                        
                // Deserialize returns a new object, not the instance the method was called on. A
                // root other than RESPUESTA makes XmlSerializer throw InvalidOperationException.
                res = (ListPNatural)serializer.Deserialize(memStream);
            }
            return res;
        }
    }
}
