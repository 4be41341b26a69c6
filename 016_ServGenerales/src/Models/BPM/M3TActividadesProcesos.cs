/*
 * Models an M3TActividadesProcesos element with process-level string attributes, a CreaUsuario
 * flag, and two lists of repeated child elements, one of MatrizProcesos and one of
 * TActividadesProcesos. desSerializarM3TActividadesProcesos builds a fresh instance from an
 * XmlDocument through XmlSerializer, and the same shape is also annotated for JSON.
 */
using System.Collections.Generic;
using System.Data;
using System.IO;
using System.Text;
using System.Xml;
using System.Xml.Serialization;
using Newtonsoft.Json;

namespace ServGenerales.Models.BPM
{
    [XmlRoot("M3TActividadesProcesos")]
    public class M3TActividadesProcesos
    {
        /// <summary>
        /// Both child lists start empty, so a new instance, or one read from XML with no matching
        /// child elements, can be iterated without null checks.
        /// </summary>
        public M3TActividadesProcesos()
        {
            this.listTMatrizProceso = new List<MatrizProcesos>();
            this.listTActividadesProceso = new List<TActividadesProcesos>();
        }

        [XmlAttribute("Actividad")]
        [JsonProperty(PropertyName = "Actividad")]
        public string Actividad { get; set; }

        [XmlAttribute("IdProceso")]
        [JsonProperty(PropertyName = "IdProceso")]
        public string IdProceso { get; set; }

        [XmlAttribute("DescProceso")]
        [JsonProperty(PropertyName = "DescProceso")]
        public string DescProceso { get; set; }

        [XmlAttribute("IdTrx")]
        [JsonProperty(PropertyName = "IdTrx")]
        public string IdTrx { get; set; }

        [XmlAttribute("PantPrincipal")]
        [JsonProperty(PropertyName = "PantPrincipal")]
        public string PantPrincipal { get; set; }

        [XmlAttribute("JConfiguracion")]
        [JsonProperty(PropertyName = "JConfiguracion")]
        public string JConfiguracion { get; set; }
        
        /// <summary>
        /// XMLBpmn is an attribute, so any markup it carries is stored as escaped attribute text,
        /// not as nested elements.
        /// </summary>
        [XmlAttribute("XMLBpmn")]
        [JsonProperty(PropertyName = "XMLBpmn")]
        public string XMLBpmn { get; set; }
        
        [XmlAttribute("CreaUsuario")]
        [JsonProperty(PropertyName = "CreaUsuario")]
        public bool CreaUsuario { get; set; }
        

        #region Child Objects
        /// <summary>
        /// XmlElement on a list makes each child element named listTMatrizProceso one item, with no
        /// wrapping element around them.
        /// </summary>
        [XmlElement("listTMatrizProceso")]
        [JsonProperty(PropertyName = "listTMatrizProceso")]
        public List<MatrizProcesos> listTMatrizProceso { get; set; }

        [XmlElement("listTActividadesProceso")]
        [JsonProperty(PropertyName = "listTActividadesProceso")]
        public List<TActividadesProcesos> listTActividadesProceso { get; set; }
        #endregion

        #region Deserializar desde XML
        /// <summary>
        /// Does not touch this instance; it re-encodes the document's OuterXml as UTF-8 and
        /// deserializes a new object, and throws if the root is not M3TActividadesProcesos.
        /// </summary>
        public M3TActividadesProcesos desSerializarM3TActividadesProcesos(XmlDocument datos)
        {
            M3TActividadesProcesos M3ActProcesos = new M3TActividadesProcesos();

            using (MemoryStream MyMemoryStream = new MemoryStream(Encoding.UTF8.GetBytes(datos.OuterXml)))
            {
                XmlSerializer serializer = new XmlSerializer(M3ActProcesos.GetType());
                M3ActProcesos = (M3TActividadesProcesos)serializer.Deserialize(MyMemoryStream);
            }

            return M3ActProcesos;
        }
        #endregion
    }
}
