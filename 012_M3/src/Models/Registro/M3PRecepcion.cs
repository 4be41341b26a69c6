/*
 * Holds one reception entry of a process record: ids, quantity, date, state and dynamic activity
 * values. Each is mapped under the same name for XmlSerializer and Json.NET.
 */
using System;
using System.Collections.Generic;
using System.Xml.Serialization;
using Newtonsoft.Json;

namespace M3.Models.Registro
{
    [XmlRoot("M3PRecepcion")]
    public class M3PRecepcion
    {
        public M3PRecepcion()
        {
            // Starting empty keeps the dynamic list non-null for entries built in code.
            M3PDinamByActividad = new List<M3PDinamByActividad>();
        }

        [XmlAttribute("IdRecepcion")]
        [JsonProperty(PropertyName = "IdRecepcion")]
        public double IdRecepcion { get; set; }

        [XmlAttribute("IdEnc")]
        [JsonProperty(PropertyName = "IdEnc")]
        public double IdEnc { get; set; }

        [XmlAttribute("Cantidad")]
        [JsonProperty(PropertyName = "Cantidad")]
        public double Cantidad { get; set; }

        /// <summary>
        /// As an XML attribute the date uses the xs:dateTime text form, and a missing attribute
        /// leaves DateTime.MinValue.
        /// </summary>
        [XmlAttribute("Fecha")]
        [JsonProperty(PropertyName = "Fecha")]
        public DateTime Fecha { get; set; }

        [XmlAttribute("Estado")]
        [JsonProperty(PropertyName = "Estado")]
        public string Estado { get; set; }

        [XmlElement("M3PDinamByActividad")]
        [JsonProperty(PropertyName = "M3PDinamByActividad")]
        public List<M3PDinamByActividad> M3PDinamByActividad { get; set; }

    }
}
