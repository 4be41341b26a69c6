/*
 * Holds one shipment entry of a process record: ids, shipping-method name and address fields as
 * XML attributes, and dynamic activity values as repeated child elements. Each member has the same
 * name for XmlSerializer and Json.NET.
 */
using System.Collections.Generic;
using System.Xml.Serialization;
using Newtonsoft.Json;

namespace M3.Models.Registro
{
    [XmlRoot("M3PEnvios")]
    public class M3PEnvios
    {
        /// <summary>
        /// The dynamic list starts empty, so a shipment built in code, or read without
        /// M3PDinamByActividad children, does not have it null.
        /// </summary>
        public M3PEnvios()
        {
            M3PDinamByActividad = new List<M3PDinamByActividad>();
        }
     
        [XmlAttribute("IdEnvio")]
        [JsonProperty(PropertyName = "IdEnvio")]
        public double IdEnvio { get; set; }

        [XmlAttribute("IdFormaEnvio")]
        [JsonProperty(PropertyName = "IdFormaEnvio")]
        public double IdFormaEnvio { get; set; }

        [XmlAttribute("NombreFEnvio")]
        [JsonProperty(PropertyName = "NombreFEnvio")]
        public string NombreFEnvio { get; set; }

        [XmlAttribute("Direccion")]
        [JsonProperty(PropertyName = "Direccion")]
        public string Direccion { get; set; }
 
        [XmlAttribute("Pais")]
        [JsonProperty(PropertyName = "Pais")]
        public string Pais { get; set; }

        [XmlAttribute("Ciudad")]
        [JsonProperty(PropertyName = "Ciudad")]
        public string Ciudad { get; set; }

        [XmlElement("M3PDinamByActividad")]
        [JsonProperty(PropertyName = "M3PDinamByActividad")]
        public List<M3PDinamByActividad> M3PDinamByActividad { get; set; }
    }
}
