/*
 * Three shapes: TActividadesProcesos holds timing and configuration attributes plus child lists,
 * RefsConfXProceso wraps a single idActividad, and ListTActividadesProcesos is a RESPUESTA root
 * whose repeated TActividadesProcesos elements form one list. cargarDesdeXML turns an XmlDocument
 * into that wrapper through XmlSerializer.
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
    [XmlRoot("TActividadesProcesos")]
    public class TActividadesProcesos
    {
        /// <summary>
        /// oFormasPago and oFormasEnvio start empty, and UnidadTiempo defaults to MIN, which stays
        /// when the attribute is absent; lM3DinXProcesos is not created here, so a new instance has
        /// it null.
        /// </summary>
        public TActividadesProcesos()
        {
            this.oFormasPago = new List<RefsConfXProceso>();
            this.oFormasEnvio = new List<RefsConfXProceso>();
            this.UnidadTiempo = "MIN";
        }

        #region Propiedades

        [XmlAttribute("IDProceso")]
        [JsonProperty(PropertyName = "IDProceso")]
        public string IDProceso { get; set; }

        /// <summary>
        /// The XML attribute Actividad maps to the JSON property SubEstado, so the same value
        /// travels under different keys.
        /// </summary>
        [XmlAttribute("Actividad")]
        [JsonProperty(PropertyName = "SubEstado")]
        public string Actividad { get; set; }

        /// <summary>
        /// Parsed as xs:double in invariant format, so 2.5 reads fine while 2,5 makes XmlSerializer
        /// throw.
        /// </summary>
        [XmlAttribute("TiempoOK")]
        [JsonProperty(PropertyName = "TiempoOK")]
        public double TiempoOK { get; set; }

        [XmlAttribute("TiempoAdvertencia")]
        [JsonProperty(PropertyName = "TiempoAdvertencia")]
        public double TiempoAdvertencia { get; set; }

        [XmlAttribute("UnidadTiempo")]
        [JsonProperty(PropertyName = "UnidadTiempo")]
        public string UnidadTiempo { get; set; }

        [XmlAttribute("Link")]
        [JsonProperty(PropertyName = "Link")]
        public string Link { get; set; }

        [XmlAttribute("Configuracion")]
        [JsonProperty(PropertyName = "Configuracion")]
        public string Configuracion { get; set; }
        #endregion


        #region Child Objects
        /// <summary>
        /// Each oFormasPago child element becomes one RefsConfXProceso, of which only the
        /// idActividad attribute is read.
        /// </summary>
        [XmlElement("oFormasPago")]
        [JsonProperty(PropertyName = "oFormasPago")]
        public List<RefsConfXProceso> oFormasPago { get; set; }

        [XmlElement("oFormasEnvio")]
        [JsonProperty(PropertyName = "oFormasEnvio")]
        public List<RefsConfXProceso> oFormasEnvio { get; set; }

        [XmlElement("lM3DinXProcesos")]
        [JsonProperty(PropertyName = "lM3DinXProcesos")]
        public List<M3DinXProcesos> lM3DinXProcesos { get; set; }
        #endregion

    }

    [XmlRoot("RefsConfXProceso")]
    public class RefsConfXProceso
    {

        [XmlAttribute("idActividad")]
        [JsonProperty(PropertyName = "idActividad")]
        public string idActividad { get; set; }

    }

    [XmlRoot("RESPUESTA")]
    public class ListTActividadesProcesos
    {
        [XmlElement("TActividadesProcesos")]
        [JsonProperty(PropertyName = "TActividadesProcesos")]
        public List<TActividadesProcesos> TActividadesProcesos { get; set; }
        /// <summary>
        /// Ignores this instance; the document's OuterXml is re-encoded as UTF-8 and deserialized
        /// into a new wrapper, and it throws if the root is not RESPUESTA.
        /// </summary>
        public ListTActividadesProcesos cargarDesdeXML(XmlDocument xData)
        {
            ListTActividadesProcesos listActividadesProcesos = new ListTActividadesProcesos();
            using (MemoryStream MyMemoryStream = new MemoryStream(Encoding.UTF8.GetBytes(xData.OuterXml)))
            {
                XmlSerializer serializer = new XmlSerializer(listActividadesProcesos.GetType());
                listActividadesProcesos = (ListTActividadesProcesos)serializer.Deserialize(MyMemoryStream);
            }
            return listActividadesProcesos;
        }
    }
}
