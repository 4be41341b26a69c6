/*
 * Maps a typed definition record from XML. PerTipoDEF carries state, ID and type as attributes and
 * repeats Detalle child elements, each read into a PerTipoDefDetalle.
 */
using System;
using System.Collections.Generic;
using System.Xml.Serialization;

namespace ServGenerales.Models.PerTipoDEF
{
    [XmlRoot("PerTipoDEF")]
    public class PerTipoDEF
    {
        [System.Runtime.Serialization.DataMember]
        [XmlAttribute("Estado")]
        public String Estado { get; set; }

        [System.Runtime.Serialization.DataMember]
        [XmlAttribute("Id")]
        public String Id { get; set; }

        [System.Runtime.Serialization.DataMember]
        [XmlAttribute("Tipo")]
        public String Tipo { get; set; }

        [System.Runtime.Serialization.DataMember]
        [XmlElement("Detalle")]
        public List<PerTipoDefDetalle> Detalle { get; set; }
    }

    /// <summary>
    /// This XmlRoot only applies when a detail is serialized by itself. Inside PerTipoDEF, each
    /// item uses the Detalle element name instead.
    /// </summary>
    [XmlRoot("PerTipoDEF")]
    public class PerTipoDefDetalle
    {
        [System.Runtime.Serialization.DataMember]
        [XmlAttribute("Estado")]
        public String Estado { get; set; }

        [System.Runtime.Serialization.DataMember]
        [XmlAttribute("IdDetalle")]
        public String IdDetalle { get; set; }

        /// <summary>
        /// IdDinamica and descripcion are read as child elements; the other detail fields are
        /// attributes.
        /// </summary>
        [System.Runtime.Serialization.DataMember]
        [XmlElement("IdDinamica")]
        public String IdDinamica { get; set; }

        [System.Runtime.Serialization.DataMember]
        [XmlAttribute("Valor")]
        public String Valor { get; set; }

        [System.Runtime.Serialization.DataMember]
        [XmlElement("descripcion")]
        public string descripcion { get; set; }

    }
}
