/*
 * Pairs a location ID with a hub ID as strings, mapped to identically named XML attributes and
 * JSON properties; M3NotificacionesXHub keeps a list of these pairs.
 */
using System;
using System.Xml.Serialization;
using Newtonsoft.Json;

namespace ServGenerales.Models.ConfReportes
{
    [XmlRoot("EstructUbicYHub")]
    public class EstructUbicYHub
    {
        [XmlAttribute("IDUbicacion")]
        [JsonProperty(PropertyName = "IDUbicacion")]
        public String IDUbicacion { get; set; }

        [XmlAttribute("IdHub")]
        [JsonProperty(PropertyName = "IdHub")]
        public String IdHub { get; set; }
    }
}
