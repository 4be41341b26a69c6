/*
 * Models a user's saved simulator configuration. The SEC header carries user ID, configuration ID
 * and description and owns a list of SDC detail values. cargarDesdeXML turns an XmlDocument into
 * this object, and GetXmlObjeto turns the object back into a document.
 */
using Newtonsoft.Json;
using System.Collections.Generic;
using System.IO;
using System.Text;
using System.Xml;
using System.Xml.Serialization;

namespace ServGenerales.Models.Simulador
{
    [XmlRoot("SEC")]
    public class SimEncConfiguraciones
    {
        public SimEncConfiguraciones()
        {
            this.descripcion = "";
            this.configuraciones = new List<SimDetConfiguraciones>();
        }

        [XmlAttribute("ID_usuario")]
        [JsonProperty(PropertyName = "idUsuario")]
        public ulong idUsuario { get; set; }

        [XmlAttribute("ID_Configuracion")]
        [JsonProperty(PropertyName = "idConfiguracion")]
        public ulong idConfiguracion { get; set; }

        /// <summary>
        /// The XML attribute name DescripcionConf differs from the JSON name descripcion, so the
        /// two formats do not share a field name here.
        /// </summary>
        [XmlAttribute("DescripcionConf")]
        [JsonProperty(PropertyName = "descripcion")]
        public string descripcion { get; set; }

        [XmlElement("SDC")]
        [JsonProperty(PropertyName = "SimDetConfiguraciones")]
        public List<SimDetConfiguraciones> configuraciones { get; set; }

        /// <summary>
        /// Reads the OuterXml text directly through a StringReader instead of byte encoding. The
        /// calling instance is not used, and the root must be SEC.
        /// </summary>
        public SimEncConfiguraciones cargarDesdeXML(XmlDocument xData)
        {
            SimEncConfiguraciones sEC = new SimEncConfiguraciones();
            using (var stream = new System.IO.StringReader(xData.OuterXml))
            {
                XmlSerializer xmlSerializer = new XmlSerializer(sEC.GetType());
                sEC = (SimEncConfiguraciones)xmlSerializer.Deserialize(stream);
            }
            return sEC;
        }

        /// <summary>
        /// Serializes this object to a string and loads it into a new XmlDocument. The result is an
        /// SEC element with its SDC details nested, detached from later changes to the object.
        /// </summary>
        public XmlDocument GetXmlObjeto()
        {
            XmlDocument xdoc = new XmlDocument();
            StringWriter sww = new StringWriter();
            XmlSerializer xsww = new XmlSerializer(GetType());
            xsww.Serialize(sww, this);
            xdoc.LoadXml(sww.ToString());
            return xdoc;
        }
    }
}
