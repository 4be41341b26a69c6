/*
 * Represents one interval of a charge, running from Inicio to Fin with a Valor and an IdSeguro
 * string, as a serializable object whose four properties become attributes of a
 * PrstmsCargoIntervalo element.
 */
using System;
using System.Runtime.Serialization;
using System.Xml.Serialization;

namespace Prestamos.Models
{
    [Serializable]
    [DataContract]
    [XmlRoot("PrstmsCargoIntervalo")]
    public class PrstmsCargoIntervalo
    {
        #region Atributos

        /// <summary>
        /// Nothing here checks that Inicio is not greater than Fin, so an interval of 5 to 3 is
        /// stored as given.
        /// </summary>
        private Int32 giInicio;
        private Int32 giFin;
        /// <summary>
        /// Valor is a Double, so amounts are held in binary floating point and may not match
        /// decimal values exactly.
        /// </summary>
        private Double gdValor;
        private string gsIdSeguro;

        #endregion

        #region Propiedades

        /// <summary>
        /// Like the other properties, Inicio is emitted by both the data contract serializer
        /// and the XML serializer.
        /// </summary>
        [DataMember]
        [XmlAttribute("INICIO")]
        public Int32 Inicio
        {
            get
            {
                return giInicio;
            }
            set
            {
                giInicio = value;
            }
        }

        [DataMember]
        [XmlAttribute("FIN")]
        public Int32 Fin
        {
            get
            {
                return giFin;
            }
            set
            {
                giFin = value;
            }
        }

        [DataMember]
        [XmlAttribute("VALOR")]
        public Double Valor
        {
            get
            {
                return gdValor;
            }
            set
            {
                gdValor = value;
            }
        }

        [DataMember]
        [XmlAttribute("IDSEGURO")]
        public string IdSeguro
        {
            get
            {
                return gsIdSeguro;
            }
            set
            {
                gsIdSeguro = value;
            }
        }
        #endregion
    }
}
