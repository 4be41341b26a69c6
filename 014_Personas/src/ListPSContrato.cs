/*
 * Models a RESPUESTA XML root whose PSContrato children are read straight into a list, and
 * rebuilds an instance from an XmlDocument.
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
    public class ListPSContrato
    {
        [XmlElement("PSContrato")]
        [JsonProperty(PropertyName = "PSContrato")]
        public List<PSContrato> PSContrato { get; set; }
        // Función para recuperar desde un XML

        public ListPSContrato cargarDesdeXML(XmlDocument xData)
        {
            ListPSContrato clsReturn = new ListPSContrato();

            using (MemoryStream strSrc = new MemoryStream(Encoding.UTF8.GetBytes(xData.OuterXml)))
            {
                // The serializer expects a RESPUESTA root, and any other root makes Deserialize
                // throw InvalidOperationException. The instance this is called on is never
                // changed; only the returned one is filled.
                XmlSerializer ser = new XmlSerializer(clsReturn.GetType());
                clsReturn = (ListPSContrato)ser.Deserialize(strSrc);
            }

            return clsReturn;

        }
    }


}
