/*
 * Holds a name/value pair of dynamic process data; redimirCupon looks up the entry named CUPON and
 * sends its Valor as the coupon detail id.
 */
using System;

using Newtonsoft.Json;

using System.Xml.Serialization;

namespace M3.Models.Registro
{
    [XmlRoot("M3PDinamicas")]
   public class M3PDinamicas
    {
        /// <summary>
        /// Kept explicitly because declaring other constructors removes the implicit one, and
        /// XmlSerializer needs a public parameterless constructor.
        /// </summary>
        public M3PDinamicas()
        {      
        }

        /// <summary>
        /// Copies both strings from another instance; a null argument throws
        /// NullReferenceException.
        /// </summary>
        public M3PDinamicas(M3PDinamicas oM3PDinamicas)
        {
            this.Nombre = oM3PDinamicas.Nombre;
            this.Valor = oM3PDinamicas.Valor;            
        }

        public M3PDinamicas(String nombre, string valor)
        {
            this.Nombre = nombre;
            this.Valor = valor;
        }

        [XmlAttribute("Valor")]
        [JsonProperty(PropertyName = "Valor")]
        public string Valor { get; set; }

        [XmlAttribute("Nombre")]
        [JsonProperty(PropertyName = "Nombre")]
        public string Nombre { get; set; }


    }



}
