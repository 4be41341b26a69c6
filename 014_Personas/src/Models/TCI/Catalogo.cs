/*
 * Defines the XML shape of a catalog entry. Catalogos carries document type and number, a numeric
 * id, a name, and a list of AdicionalesCatalogo id/value pairs, each written as a repeated
 * Adicionales element. Both constructors start strings as empty and numbers as 0.
 */
using System;
using System.Collections.Generic;
using System.Web;
using System.Xml;
using System.Xml.Serialization;
using System.Runtime.Serialization;

using Trace;
using WE8Generales;
using WE8Persistencia;

namespace Personas.Models.TCI
{
    [Serializable]
    [DataContract]
    [XmlRoot("AdicionalesCatalogo")]
    public class AdicionalesCatalogo
    {
        public AdicionalesCatalogo()
        {
            Id = "";
            Valor = "";
        }
        [DataMember]
        [XmlAttribute("Id")]
        public string Id { get; set; }
        [DataMember]
        [XmlAttribute("Valor")]
        public string Valor { get; set; }
    }

    [Serializable]
    [DataContract]
    [XmlRoot("CATALOGOS")]
    public class Catalogos
    {
        public Catalogos()
        {
            Tdoc = "";
            Ndoc = "";
            IdCatalogo = 0;
            Nombre = "";
            // The list is created up front so callers can add extras without a null check; an
            // empty list writes no Adicionales elements.
            Adicionales = new List<AdicionalesCatalogo>();
        }
        [DataMember]
        [XmlAttribute("Tdoc")]
        public string Tdoc { get; set; }

        [DataMember]
        [XmlAttribute("Ndoc")]
        public string Ndoc { get; set; }

        /// <summary>
        /// IdCatalogo is a long and defaults to 0 when not given.
        /// </summary>
        [DataMember]
        [XmlAttribute("IdCatalogo")]
        public long IdCatalogo { get; set; }

        [DataMember]
        [XmlAttribute("Nombre")]
        public string Nombre { get; set; }

        [DataMember]
        [XmlElement("Adicionales")]
        public List<AdicionalesCatalogo> Adicionales { get; set; }
    }
}
