/*
 * Defines the payment request body that the POST payment endpoints bind: one payment with its
 * loan, reference, date and amount, plus a list of per-account amounts. Every property is marked
 * for both data-contract and XML serialization, and the scalar values are written as XML
 * attributes.
 */
using System;
using System.Collections.Generic;
using System.Web;
using System.Runtime.Serialization;
using System.Xml.Serialization;

namespace Prestamos.Models.Pago
{
    [Serializable]
    [DataContract]
    [XmlRoot( ElementName = "AlistamientoPago")]
    public class AlistamientoPago
    {
        #region CONSTRUCTORES
        /// <summary>
        /// Starts oCuentas as an empty list, so a payment built in code or read without accounts
        /// can be iterated without first checking for null.
        /// </summary>
        public AlistamientoPago()
        {

            this.oCuentas = new List<CuentasAlisPago>();
        }
        #endregion

        [DataMember]
        [XmlAttribute("Descripcion")]
        public string Descripcion { get; set; }
        [DataMember]
        [XmlAttribute("CodigoML")]
        public string CodigoML { get; set; }
        [DataMember]
        [XmlAttribute("IdPrestamo")]
        public string IdPrestamo { get; set; }
        [DataMember]
        [XmlAttribute("Referencia")]
        public string Referencia { get; set; }
        [DataMember]
        [XmlAttribute("FechaPago")]
        public string FechaPago { get; set; }
        [DataMember]
        [XmlAttribute("ValorPago")]
        public double ValorPago { get; set; }
        /// <summary>
        /// In XML this becomes an oCuentas wrapper element with one child per account.
        /// </summary>
        [DataMember]
        [XmlArray("oCuentas")]
        public List<CuentasAlisPago> oCuentas { get; set; }
        [DataMember]
        [XmlAttribute("TDocUsuarioActivo")]
        public string TDocUsuarioActivo { get; set; }
        /// <summary>
        /// The XML attribute name NDocUsuarioActivo differs from the property name, so XML data
        /// must use NDocUsuarioActivo.
        /// </summary>
        [DataMember]
        [XmlAttribute("NDocUsuarioActivo")]
        public string IdUsuarioActivo { get; set; }
    }


    [Serializable]
    [DataContract]
    [XmlRoot(ElementName="CuentasAlisPago")]
    public  class CuentasAlisPago
    {
        [DataMember]
        [XmlAttribute("Idcuenta")]
        public string Idcuenta { get; set; }
        [DataMember]
        [XmlAttribute("NombreCuenta")]
        public string NombreCuenta { get; set; }
        [DataMember]
        [XmlAttribute("Valor")]
        public double Valor { get; set; }
    }
}
