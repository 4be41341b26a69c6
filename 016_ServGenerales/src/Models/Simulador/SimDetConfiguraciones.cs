/*
 * Describes one simulator configuration value with its current, minimum, maximum and step values.
 * It also carries precision, an abbreviation, a methodology, a charge value, a description and an
 * active flag. It maps to an SDC XML element and to JSON. cargarDesdeXML reads a standalone SDC
 * document, and SimEncConfiguraciones holds lists of these.
 */
using Newtonsoft.Json;
using System.IO;
using System.Text;
using System.Xml;
using System.Xml.Serialization;

namespace ServGenerales.Models.Simulador
{
    [XmlRoot("SDC")]
    public class SimDetConfiguraciones
    {
        /// <summary>
        /// XmlSerializer runs this constructor before it reads attributes. An SDC element that
        /// lacks maxValor, sigla, metodologia, descripcion or bActivo keeps these defaults, and
        /// maxValor becomes 2147483647.0. Numeric fields not set here start at 0.
        /// </summary>
        public SimDetConfiguraciones()
        {
            this.maxValor = int.MaxValue;
            this.sigla = "";
            this.metodologia = "";
            this.descripcion = "";
            this.bActivo = true;
        }

        /// <summary>
        /// Some XML attribute names differ from the property names: ID, nValor and nPrec map to id,
        /// valor and precision.
        /// </summary>
        [XmlAttribute("ID")]
        [JsonProperty(PropertyName = "id")]
        public ulong id { get; set; }

        [XmlAttribute("nValor")]
        [JsonProperty(PropertyName = "nValor")]
        public double valor { get; set; }

        [XmlAttribute("maxValor")]
        [JsonProperty(PropertyName = "maxValor")]
        public double maxValor { get; set; }

        [XmlAttribute("minValor")]
        [JsonProperty(PropertyName = "minValor")]
        public double minValor { get; set; }

        [XmlAttribute("stepValor")]
        [JsonProperty(PropertyName = "stepValor")]
        public double stepValor { get; set; }

        [XmlAttribute("sigla")]
        [JsonProperty(PropertyName = "sigla")]
        public string sigla { get; set; }

        [XmlAttribute("nPrec")]
        [JsonProperty(PropertyName = "nPrec")]
        public ulong precision { get; set; }

        [XmlAttribute("metodologia")]
        [JsonProperty(PropertyName = "metodologia")]
        public string metodologia { get; set; }

        [XmlAttribute("valorCargo")]
        [JsonProperty(PropertyName = "valorCargo")]
        public double valorCargo { get; set; }

        [XmlAttribute("descripcion")]
        [JsonProperty(PropertyName = "descripcion")]
        public string descripcion { get; set; }

       [XmlAttribute("bActivo")]
       [JsonProperty(PropertyName = "bActivo")]
       public bool bActivo { get; set; }

        /// <summary>
        /// The instance is not used. A new object is returned from the document's OuterXml
        /// re-encoded as UTF-8, and the root element must be SDC.
        /// </summary>
        public SimDetConfiguraciones cargarDesdeXML(XmlDocument xData)
        {
            SimDetConfiguraciones sdC = new SimDetConfiguraciones();
            using (var stream = new System.IO.MemoryStream(Encoding.UTF8.GetBytes(xData.OuterXml)))
            {
                XmlSerializer xmlSerializer = new XmlSerializer(sdC.GetType());
                sdC = (SimDetConfiguraciones)xmlSerializer.Deserialize(stream);
            }
            return sdC;
        }
    }
}
