/*
 * Holds one commercial's document type and number, office code, active flag, role code, commission
 * value and two office lists, ready for three serializers: DataContract, XmlSerializer under a
 * COMERCIAL root, and Json.NET. Scalar members become XML attributes, while the lists become
 * repeated child elements built from OficinasXComercial and OficinasXUsuario items.
 */
using System;
using System.Collections.Generic;
using System.Web;
using System.Runtime.Serialization;
using System.Xml.Serialization;
using Newtonsoft.Json;

namespace Personas.Models
{
    [Serializable()]
    [DataContract()]
    [XmlRoot("COMERCIAL")]
    public class Comercial
    {
        /// <summary>
        /// Both office lists are left null, so code that reads OficinasXComercial or
        /// OficinasXUsuario after this constructor must check for null before looping over them.
        /// </summary>
        public Comercial()
        {
            this.TDoc = "";
            this.NDoc = "";
            this.CodOficina = 0;
            this.Estado = false;
            this.Cargo = 0;
            this.PComision = 0;
        }

        /// <summary>
        /// The OficinasXUsuario list comes before the OficinasXComercial list in the parameters,
        /// the reverse of the property order, so positional callers must pass them in this order.
        /// Both lists default to null.
        /// </summary>
        public Comercial(string sTDoc, string sNDoc, int iCodOficina, Boolean bEstado, int iCargo, double dPComision, List<OficinasXUsuario> lOficinaXUsuario = null, List<OficinasXComercial> lOficinaXComercial = null)
        {
            this.TDoc = sTDoc;
            this.NDoc = sNDoc;
            this.CodOficina = iCodOficina;
            this.Estado = bEstado;
            this.Cargo = iCargo;
            this.PComision = dPComision;
            this.OficinasXComercial = lOficinaXComercial;
            this.OficinasXUsuario = lOficinaXUsuario;
        }

        [DataMember]
        [XmlAttribute("TDoc")]
        [JsonProperty(PropertyName = "TDoc")]
        public string TDoc { get; set; }

        [DataMember]
        [XmlAttribute("NDoc")]
        [JsonProperty(PropertyName = "NDoc")]
        public string NDoc { get; set; }

        [DataMember]
        [XmlAttribute("CodOficina")]
        [JsonProperty(PropertyName = "CodOficina")]
        public int CodOficina { get; set; }

        [DataMember]
        [XmlAttribute("Estado")]
        [JsonProperty(PropertyName = "Estado")]
        public Boolean Estado { get; set; }

        [DataMember]
        [XmlAttribute("Cargo")]
        [JsonProperty(PropertyName = "Cargo")]
        public int Cargo { get; set; }

        [DataMember]
        [XmlAttribute("PComision")]
        [JsonProperty(PropertyName = "PComision")]
        public double PComision { get; set; }

        /// <summary>
        /// A generic List cannot be an XML attribute, so the office lists are written as XML
        /// elements.
        /// </summary>
        [DataMember]
        [XmlElement("OficinasXComercial")]
        [JsonProperty(PropertyName = "OficinasXComercial")]
        public List<OficinasXComercial> OficinasXComercial { get; set; }

        /// <summary>
        /// Because XmlElement is on a list, each item is written as its own OficinasXUsuario
        /// element directly under COMERCIAL, with no wrapping element. A null list writes no
        /// elements.
        /// </summary>
        [DataMember]
        [XmlElement("OficinasXUsuario")]
        [JsonProperty(PropertyName = "OficinasXUsuario")]
        public List<OficinasXUsuario> OficinasXUsuario { get; set; }
    }
}
