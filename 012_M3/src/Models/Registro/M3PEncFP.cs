/*
 * Describes a payment-form header: value, description, state, payment type, id, two double
 * amounts, and a list of per-activity dynamic values written as repeated M3PDinamByActividad child
 * elements.
 */
using Newtonsoft.Json;
using System.Collections.Generic;
using System.Xml.Serialization;

namespace M3.Models.Registro
{
    public class M3PEncFP
    {

        [XmlAttribute("Valor")]
        [JsonProperty(PropertyName = "Valor")]
        public string Valor { get; set; }

        [XmlAttribute("Descripcion")]
        [JsonProperty(PropertyName = "Descripcion")]
        public string Descripcion { get; set; }

        [XmlAttribute("Estado")]
        [JsonProperty(PropertyName = "Estado")]
        public string Estado { get; set; }


        [XmlAttribute("IdTipoPago")]
        [JsonProperty(PropertyName = "IdTipoPago")]
        public int IdTipoPago { get; set; }


        [XmlAttribute("ID")]
        [JsonProperty(PropertyName = "ID")]
        public int ID { get; set; }

        [XmlAttribute("ValCambio")]
        [JsonProperty(PropertyName = "ValCambio")]
        public double ValCambio { get; set; }

        [XmlAttribute("ValOtraClasi")]
        [JsonProperty(PropertyName = "ValOtraClasi")]
        public double ValOtraClasi { get; set; }

        /// <summary>
        /// XmlElement without a wrapper makes each list entry its own element directly under the
        /// payment element instead of nesting them in a container.
        /// </summary>
        [XmlElement("M3PDinamByActividad")]
        [JsonProperty(PropertyName = "M3PDinamByActividad")]
        public List<M3PDinamByActividad> M3PDinamByActividad { get; set; }


        public M3PEncFP()
        {
            // Starting with an empty list lets callers add entries without a null check.
            this.M3PDinamByActividad = new List<M3PDinamByActividad>();
        }

        public object Clone()
        {
            // MemberwiseClone makes a shallow copy, so the clone shares the same
            // M3PDinamByActividad list instance and an entry added through one shows in the other.
            return this.MemberwiseClone();
        }

    }
}
