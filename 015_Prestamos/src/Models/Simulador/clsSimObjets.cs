/*
 * Models a three-level simulator configuration tree: a user (SU) holds header configurations
 * (SEC), and each header holds detail values (SDC). Each type carries separate XML names, mostly
 * short attributes, and separate JSON names. Each cargarDesdeXML builds a new instance from an
 * XmlDocument through XmlSerializer, and SimEncConfiguraciones can also write itself back to an
 * XmlDocument.
 */
using Newtonsoft.Json;
using System.Collections.Generic;
using System.IO;
using System.Text;
using System.Web;
using System.Xml;
using System.Xml.Serialization;

namespace Prestamos.Models.Simulador
{
    /// <summary>
    /// One detail value of a configuration, stored in XML as a single SDC element whose data are
    /// all attributes, e.g. &lt;SDC ID="5" nValor="2.5" bActivo="false"/&gt;.
    /// </summary>
    [XmlRoot("SDC")]
    public class SimDetConfiguraciones
    {
        #region PUBLIC PROPERTIES
        //Variables 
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
        #endregion
        #region CONSTRUCTORES
        /// <summary>
        /// XmlSerializer runs this constructor before it reads attributes, so any attribute missing
        /// from the XML keeps these defaults. For example, a missing maxValor stays 2147483647
        /// (int.MaxValue) and a missing bActivo stays true.
        /// </summary>
        public SimDetConfiguraciones()
        {
            maxValor = 2147483647;
            sigla = "";
            metodologia = "";
            descripcion = "";
            bActivo = true;
        }
        #endregion

        #region METODOS PUBLICOS
        /// <summary>
        /// Reads nothing from this instance. The document's OuterXml is re-encoded as UTF-8 bytes
        /// and deserialized into a new object, which is returned. The root must be SDC to match
        /// XmlRoot, or XmlSerializer throws InvalidOperationException.
        /// </summary>
        public SimDetConfiguraciones cargarDesdeXML(XmlDocument xData)
        {
            SimDetConfiguraciones oSDC = new SimDetConfiguraciones();
            using (var stream = new MemoryStream(System.Text.Encoding.UTF8.GetBytes(xData.OuterXml)))
            {
                XmlSerializer serializer = new XmlSerializer(oSDC.GetType());
                oSDC = (SimDetConfiguraciones)serializer.Deserialize(stream);
            }//fin using 
            return oSDC;
        }
        #endregion
    }

    [XmlRoot("SEC")]
    public class SimEncConfiguraciones
    {
        #region CONSTRUCTORES
        public SimEncConfiguraciones()
        {
            descripcion = "";
            configuraciones = new List<SimDetConfiguraciones>();
        }
        #endregion
        #region PUBLIC PROPERTIES
        [XmlAttribute("ID_usuario")]
        [JsonProperty(PropertyName = "idUsuario")]
        public ulong idUsuario { get; set; }
        [XmlAttribute("ID_Configuracion")]
        [JsonProperty(PropertyName = "idConfiguracion")]
        public ulong idConfiguracion { get; set; }
        [XmlAttribute("DescripcionConf")]
        [JsonProperty(PropertyName = "descripcion")]
        public string descripcion { get; set; }
        /// <summary>
        /// XmlElement on a list writes the details as repeated SDC children directly inside SEC,
        /// with no wrapper element. JSON names the same array SimDetConfiguraciones.
        /// </summary>
        [XmlElement("SDC")]
        [JsonProperty(PropertyName = "SimDetConfiguraciones")]
        public List<SimDetConfiguraciones> configuraciones { get; set; }
        #endregion
        #region METODOS PUBLICOS
        /// <summary>
        /// Works like the SDC loader but expects an SEC root, and the nested SDC children are
        /// deserialized along with it.
        /// </summary>
        public SimEncConfiguraciones cargarDesdeXML(XmlDocument xData)
        {
            SimEncConfiguraciones oSEC = new SimEncConfiguraciones();
            using (var stream = new MemoryStream(System.Text.Encoding.UTF8.GetBytes(xData.OuterXml)))
            {
                XmlSerializer serializer = new XmlSerializer(oSEC.GetType());
                oSEC = (SimEncConfiguraciones)serializer.Deserialize(stream);
            }//fin using 
            return oSEC;
        }//fin modelar xml
        /// <summary>
        /// Serializes this instance to text through a StringWriter, then parses that text into a
        /// new XmlDocument. Later changes to the object are therefore not seen in the returned
        /// document.
        /// </summary>
        public XmlDocument GetXmlObjeto()
        {
            XmlDocument xmlDoc = new XmlDocument();

            System.IO.StringWriter sw = new System.IO.StringWriter();
            var xmlSerializer = new XmlSerializer(this.GetType());
            xmlSerializer.Serialize(sw, this);
            xmlDoc.LoadXml(sw.ToString());
            return xmlDoc;
        }
        #endregion
    }

    [XmlRoot("SU")]
    public class SimUsuarios
    {
        #region PUBLIC PROPERTIES
        [XmlAttribute("ID")]
        [JsonProperty(PropertyName = "ID")]
        public ulong id { get; set; }
        [XmlAttribute("Correo")]
        [JsonProperty(PropertyName = "Correo")]
        public string correo { get; set; }
        /// <summary>
        /// Header configurations appear as repeated SEC children of SU, and in JSON as
        /// SimEncConfiguraciones.
        /// </summary>
        [XmlElement("SEC")]
        [JsonProperty(PropertyName = "SimEncConfiguraciones")]
        public List<SimEncConfiguraciones> encConfiguraciones { get; set; }
        #endregion
        #region CONSTRUCTORES
        public SimUsuarios()
        {
            encConfiguraciones = new List<SimEncConfiguraciones>();
        }
        #endregion
        #region METODOS PUBLICOS
        /// <summary>
        /// Unlike the other two loaders this one is static, so it is called on the type. It expects
        /// an SU root and builds the whole tree of SEC and SDC children in one pass.
        /// </summary>
        public static SimUsuarios cargarDesdeXML(XmlDocument xData)
        {
            SimUsuarios oSDU = new SimUsuarios();
            using (var stream = new MemoryStream(System.Text.Encoding.UTF8.GetBytes(xData.OuterXml)))
            {
                XmlSerializer serializer = new XmlSerializer(oSDU.GetType());
                oSDU = (SimUsuarios)serializer.Deserialize(stream);
            }//fin using 
            return oSDU;
        }
        #endregion
    }//FIN CLASE SIM USUARIOS
}
