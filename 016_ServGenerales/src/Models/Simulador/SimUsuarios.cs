/*
 * Top of the simulator hierarchy: an SU element with ID and email attributes owns SEC
 * configuration headers. Each header owns SDC details, so one deserialization loads the whole
 * tree.
 */
using Newtonsoft.Json;
using System.Collections.Generic;
using System.IO;
using System.Text;
using System.Xml;
using System.Xml.Serialization;

namespace ServGenerales.Models.Simulador
{
    [XmlRoot("SU")]
    public class SimUsuarios
    {
        public SimUsuarios()
        {
            this.encConfiguraciones = new List<SimEncConfiguraciones>();
        }

        [XmlAttribute("ID")]
        [JsonProperty(PropertyName = "ID")]
        public ulong id { get; set; }

        [XmlAttribute("Correo")]
        [JsonProperty(PropertyName = "Correo")]
        public string correo { get; set; }

        [XmlElement("SEC")]
        [JsonProperty(PropertyName = "SimEncConfiguraciones")]
        public List<SimEncConfiguraciones> encConfiguraciones { get; set; }

        /// <summary>
        /// Static, unlike the sibling loaders, so it is called on the type. It re-encodes the
        /// document's OuterXml as UTF-8 and requires an SU root.
        /// </summary>
        public static SimUsuarios cargarDesdeXML(XmlDocument xData)
        {
            SimUsuarios sU = new SimUsuarios();
            using (var stream = new System.IO.MemoryStream(Encoding.UTF8.GetBytes(xData.OuterXml)))
            {
                XmlSerializer xmlSerializer = new XmlSerializer(sU.GetType());
                sU = (SimUsuarios)xmlSerializer.Deserialize(stream);
            }
            return sU;
        }
    }
}
