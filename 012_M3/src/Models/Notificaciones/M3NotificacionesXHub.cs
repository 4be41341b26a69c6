/*
 * Carries per-hub notification settings and app notifications between XML, JSON and objects.
 * M3NotificacionesXHub maps one M3NotificacionesXHub element, whose attribute and JSON property
 * names match, and ListM3NotificacionesXHub loads many of them either from a RESPUESTA root by
 * XmlSerializer or from JSON with Newtonsoft. NotificacionAPP and ListNotificacionAPP hold
 * Descripcion, Fecha and IdDiario strings, declare only their XML and JSON names and have no
 * loaders.
 */
using System.Collections.Generic;
using System.Xml;
using System.Xml.Serialization;
using System.IO;
using System.Text;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using System.Data;
using System.Data.Common;
using System.ServiceModel;

namespace M3.Models.Notificaciones
{
    [XmlRoot("M3NotificacionesXHub")]
    public class M3NotificacionesXHub
    {
        [XmlAttribute("Descripcion")]
        [JsonProperty(PropertyName = "Descripcion")]
        public string Descripcion { get; set; }

        [XmlAttribute("IdRep")]
        [JsonProperty(PropertyName = "IdRep")]
        public string IdRep { get; set; }

        [XmlAttribute("IDUbicacion")]
        [JsonProperty(PropertyName = "IDUbicacion")]
        public string IDUbicacion { get; set; }

        [XmlAttribute("IdHub")]
        [JsonProperty(PropertyName = "IdHub")]
        public string IdHub { get; set; }

        [XmlAttribute("Correr")]
        [JsonProperty(PropertyName = "Correr")]
        public string Correr { get; set; }

        /// <summary>
        /// Tipo is the only numeric field, so a non-integer Tipo attribute makes Deserialize throw
        /// InvalidOperationException.
        /// </summary>
        [XmlAttribute("Tipo")]
        [JsonProperty(PropertyName = "Tipo")]
        public int Tipo { get; set; }

        [XmlAttribute("Condiciones")]
        [JsonProperty(PropertyName = "Condiciones")]
        public string Condiciones { get; set; }

        [XmlAttribute("Data")]
        [JsonProperty(PropertyName = "Data")]
        public string Data { get; set; }

        [XmlAttribute("ConfImp")]
        [JsonProperty(PropertyName = "ConfImp")]
        public string ConfImp { get; set; }

        /// <summary>
        /// Expects the root element M3NotificacionesXHub and returns a new object; attributes
        /// absent from the document stay null, or 0 for Tipo.
        /// </summary>
        public M3NotificacionesXHub cargarDesdeXML(XmlDocument xData)
        {
            M3NotificacionesXHub loM3NotificacionesXHub = new M3NotificacionesXHub();
            using (MemoryStream stream = new MemoryStream(System.Text.Encoding.UTF8.GetBytes(xData.OuterXml)))
            {
                XmlSerializer serializer = new XmlSerializer(loM3NotificacionesXHub.GetType());
                loM3NotificacionesXHub = (M3NotificacionesXHub)serializer.Deserialize(stream);
            }
            return loM3NotificacionesXHub;
        }
    }

    [XmlRoot("RESPUESTA")]
    public class ListM3NotificacionesXHub
    {
        [XmlElement("M3NotificacionesXHub")]
        [JsonProperty(PropertyName = "M3NotificacionesXHub")]
        public List<M3NotificacionesXHub> M3NotificacionesXHub { get; set; }

        /// <summary>
        /// Starting with an empty list keeps M3NotificacionesXHub non-null on a new instance.
        /// </summary>
        public ListM3NotificacionesXHub()
        {
            this.M3NotificacionesXHub = new List<M3NotificacionesXHub>();
        }

        /// <summary>
        /// Each M3NotificacionesXHub child of the RESPUESTA root becomes one item in document
        /// order; a root with another name makes XmlSerializer throw InvalidOperationException.
        /// </summary>
        public ListM3NotificacionesXHub cargarDesdeXML(XmlDocument xData)
        {
            ListM3NotificacionesXHub loM3NotificacionesXHub = new ListM3NotificacionesXHub();
            using (MemoryStream stream = new MemoryStream(System.Text.Encoding.UTF8.GetBytes(xData.OuterXml)))
            {
                XmlSerializer serializer = new XmlSerializer(loM3NotificacionesXHub.GetType());
                loM3NotificacionesXHub = (ListM3NotificacionesXHub)serializer.Deserialize(stream);
            }
            return loM3NotificacionesXHub;
        }
        
        /// <summary>
        /// Reads by JSON property names: {"M3NotificacionesXHub":[{"IdHub":"H1","Tipo":2}]} yields
        /// one item with IdHub "H1" and Tipo 2, added by Newtonsoft to the list the constructor
        /// created. As with the XML loader, the called instance is not changed.
        /// </summary>
        public ListM3NotificacionesXHub cargarDesdeJSON(string json)
        {
            return JsonConvert.DeserializeObject<ListM3NotificacionesXHub>(json);
        }

    }


    [XmlRoot("NotificacionAPP")]
    public class NotificacionAPP
    { 
        [XmlAttribute("Descripcion")]
        [JsonProperty(PropertyName = "Descripcion")]
        public string Descripcion { get; set; }

        /// <summary>
        /// Fecha is kept as text and is not parsed as a date here.
        /// </summary>
        [XmlAttribute("Fecha")]
        [JsonProperty(PropertyName = "Fecha")]
        public string Fecha { get; set; }

        [XmlAttribute("IdDiario")]
        [JsonProperty(PropertyName = "IdDiario")]
        public string IdDiario { get; set; }
       
    }

    public class ListNotificacionAPP
    {
        [XmlAttribute("NotificacionAPP")]
        [JsonProperty(PropertyName = "NotificacionAPP")]
        public List<NotificacionAPP> NotificacionAPP { get; set; }

        /// <summary>
        /// The list is created empty so it is not null on a new instance.
        /// </summary>
        public ListNotificacionAPP()
        {
            this.NotificacionAPP = new List<NotificacionAPP>();
        }
    }
}
