/*
 * Carries credit data as a serializable set of five values, each exposed both as a [DataMember]
 * and as an attribute of a CREDITO element; the setters store values unchanged.
 */
using System;
using System.Runtime.Serialization;
using System.Xml.Serialization;
using PrisaDex;

namespace Prestamos.Models
{
    [Serializable]
    [DataContract]
    [XmlRoot("CREDITO")]
    public class Credito
    {
        #region Atributos
        /// <summary>
        /// XMLPlan holds XML text as a plain string, so when serialized it becomes an attribute
        /// value whose markup is escaped by the serializer rather than nested as elements.
        /// </summary>
        private string gsXMLPlan;
        /// <summary>
        /// Incorporacion defaults to false when not supplied.
        /// </summary>
        private Boolean gbIncorporacion;
        /// <summary>
        /// Cuota and Administrativos are strings, not numbers, so no arithmetic or format checking
        /// happens here.
        /// </summary>
        private string gsCuota;
        private string gsAdministrativos;
        private string gsURLStorage;
        #endregion
        #region Propiedades

        [DataMember]
        [XmlAttribute("XMLPlan")]
        public string XMLPlan
        {
            get
            {
                return gsXMLPlan;
            }
            set
            {
                gsXMLPlan = value;
            }
        }

        [DataMember]
        [XmlAttribute("Cuota")]
        public string Cuota
        {
            get
            {
                return gsCuota;
            }
            set
            {
                gsCuota = value;
            }
        }

        [DataMember]
        [XmlAttribute("URLStorage")]
        public string URLStorage
        {
            get
            {
                return gsURLStorage;
            }
            set
            {
                gsURLStorage = value;
            }
        }

        [DataMember]
        [XmlAttribute("Administrativos")]
        public string Administrativos
        {
            get
            {
                return gsAdministrativos;
            }
            set
            {
                gsAdministrativos = value;
            }
        }

        [DataMember]
        [XmlAttribute("Incorporacion")]
        public Boolean Incorporacion
        {
            get
            {
                return gbIncorporacion;
            }
            set
            {
                gbIncorporacion = value;
            }
        }
        #endregion
    }
}
