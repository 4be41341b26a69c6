/*
 * Holds one causal record as a plain data object. Each private field backs exactly one public
 * property, and every property carries both [DataMember] and [XmlAttribute], so the data contract
 * serializer and the XmlSerializer see the same set of values. The XmlSerializer writes them all
 * as attributes of a single CAUSALES element with no child elements. No property validates or
 * transforms its value; the getters and setters only read and write the backing field.
 */
using System;
using System.Runtime.Serialization;
using System.Xml.Serialization;
using PrisaDex;

namespace Prestamos.Models
{
    /// <summary>
    /// [Serializable] makes runtime binary serialization copy the private fields rather than the
    /// properties, while [DataContract] limits the data contract serializer to the members marked
    /// [DataMember].
    /// </summary>
    [Serializable]
    [DataContract]
    [XmlRoot("CAUSALES")]
    public class Causales
    {
        #region Atributos

        /// <summary>
        /// Unset numeric fields stay at 0 and unset strings at null, so an instance that never
        /// received a value reads NoCausal as 0 and Descripcion as null rather than failing.
        /// </summary>
        private Int32 giNoCausal;
        private string gsDescripcion;
        private string gsObservaciones;
        private string gsDetalle;
        /// <summary>
        /// Defaults to false when not set.
        /// </summary>
        private Boolean gbChequeado;
        private string gsEstado;
        private Int32 giNivelEstado;
        private string gsTDocCreo;
        private string gsNDocCreo;
        /// <summary>
        /// DateTime fields are value types and default to DateTime.MinValue when never assigned, so
        /// a record that never set FechaC or FechaA still serializes that value.
        /// </summary>
        private DateTime gdFechaC;
        private DateTime gdFechaA;
        private string gsActividad;
        /// <summary>
        /// gsObligacion has no property of its own name; it is read and written only through the
        /// Ctivo property.
        /// </summary>
        private string gsObligacion;
        private string gsAccion;
        private string gsFuncionario;
        private string gsTipoDetalle;
        private string gsDescripcionTipoDetalle;
        #endregion

        #region Propiedades
        [DataMember]
        [XmlAttribute("Funcionario")]
        public string Funcionario
        {
            get
            {
                return gsFuncionario;
            }
            set
            {
                gsFuncionario = value;
            }
        }

        [DataMember]
        [XmlAttribute("Accion")]
        public string Accion
        {
            get
            {
                return gsAccion;
            }
            set
            {
                gsAccion = value;
            }
        }

        /// <summary>
        /// Ctivo stores into gsObligacion, so setting Ctivo and reading that field give the same
        /// value; the XML attribute name is Ctivo.
        /// </summary>
        [DataMember]
        [XmlAttribute("Ctivo")]
        public string Ctivo
        {
            get
            {
                return gsObligacion;
            }
            set
            {
                gsObligacion = value;
            }
        }

        [DataMember]
        [XmlAttribute("Actividad")]
        public string Actividad
        {
            get
            {
                return gsActividad;
            }
            set
            {
                gsActividad = value;
            }
        }

        [DataMember]
        [XmlAttribute("FechaC")]
        public DateTime FechaC
        {
            get
            {
                return gdFechaC;
            }
            set
            {
                gdFechaC = value;
            }
        }

        [DataMember]
        [XmlAttribute("FechaA")]
        public DateTime FechaA
        {
            get
            {
                return gdFechaA;
            }
            set
            {
                gdFechaA = value;
            }
        }

        [DataMember]
        [XmlAttribute("NDocCreo")]
        public string NDocCreo
        {
            get
            {
                return gsNDocCreo;
            }
            set
            {
                gsNDocCreo = value;
            }
        }

        [DataMember]
        [XmlAttribute("TDocCreo")]
        public string TDocCreo
        {
            get
            {
                return gsTDocCreo;
            }
            set
            {
                gsTDocCreo = value;
            }
        }

        [DataMember]
        [XmlAttribute("Estado")]
        public string Estado
        {
            get
            {
                return gsEstado;
            }
            set
            {
                gsEstado = value;
            }
        }

        /// <summary>
        /// NivelEstado is an Int32 kept separately from the Estado string, and nothing here keeps
        /// the two consistent, so callers set both.
        /// </summary>
        [DataMember]
        [XmlAttribute("NivelEstado")]
        public Int32 NivelEstado
        {
            get
            {
                return giNivelEstado;
            }
            set
            {
                giNivelEstado = value;
            }
        }

        [DataMember]
        [XmlAttribute("NoCausal")]
        public Int32 NoCausal
        {
            get
            {
                return giNoCausal;
            }
            set
            {
                giNoCausal = value;
            }
        }

        [DataMember]
        [XmlAttribute("Descripcion")]
        public string Descripcion
        {
            get
            {
                return gsDescripcion;
            }
            set
            {
                gsDescripcion = value;
            }
        }

        [DataMember]
        [XmlAttribute("Observaciones")]
        public string Observaciones
        {
            get
            {
                return gsObservaciones;
            }
            set
            {
                gsObservaciones = value;
            }
        }

        [DataMember]
        [XmlAttribute("Detalle")]
        public string Detalle
        {
            get
            {
                return gsDetalle;
            }
            set
            {
                gsDetalle = value;
            }
        }

        /// <summary>
        /// Chequeado is a plain Boolean, which XmlSerializer writes as the literal true or false.
        /// </summary>
        [DataMember]
        [XmlAttribute("Chequeado")]
        public Boolean Chequeado
        {
            get
            {
                return gbChequeado;
            }
            set
            {
                gbChequeado = value;
            }
        }

        /// <summary>
        /// TipoDetalle and DescripcionTipoDetalle are independent strings; neither setter derives
        /// one from the other.
        /// </summary>
        [DataMember]
        [XmlAttribute("TipoDetalle")]
        public string TipoDetalle
        {
            get
            {
                return gsTipoDetalle;
            }
            set
            {
                gsTipoDetalle = value;
            }
        }

        [DataMember]
        [XmlAttribute("DescripcionTipoDetalle")]
        public string DescripcionTipoDetalle
        {
            get
            {
                return gsDescripcionTipoDetalle;
            }
            set
            {
                gsDescripcionTipoDetalle = value;
            }
        }


        #endregion
    }
}
