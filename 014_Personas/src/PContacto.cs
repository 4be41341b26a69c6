/*
 * Holds one contact row of a person as XML attributes of a PContacto element, with each property
 * backed by a private field. It rebuilds an instance from an XmlDocument through XmlSerializer.
 * Lists of contacts arrive through ListPContacto, which reuses this class's attribute mapping for
 * each repeated element.
 */
using System;
using System.Data;
using System.IO;
using System.Runtime.Serialization;
using System.Text;
using System.Web;
using System.Xml;
using System.Xml.Serialization;

namespace Personas
{
    [Serializable, DataContract]
    [XmlRoot("PContacto")]
    public class PContacto
    {
        private string gsIdLorrinix;
        private string gsTDoc;
        private string gsNDoc;
        private string gsTipo;
        private string gsNombre;
        private string gsPais;
        private string gsCodArea;
        private string gsValor1;
        private string gsValor2;
        /// <summary>
        /// Kept as text rather than a bool and defaulted to "0" in the constructor, so the XML
        /// carries whatever flag text the sender wrote.
        /// </summary>
        private string gbPrincipal;
        private string gsVerificacion;
        private string gsidKey;
        private string gsUsuario;
        /// <summary>
        /// The constructor does not set this, so it starts at 0. A missing IdContacto attribute
        /// leaves 0, while non-numeric text makes deserialization fail.
        /// </summary>
        private int giIdCOntacto;

        /// <summary>
        /// Every string field starts as empty text rather than null, so XmlSerializer writes each
        /// attribute even when it is unset. The serializer calls this constructor before reading,
        /// so any attribute missing on input keeps its default here.
        /// </summary>
        public PContacto()
        {
            gsIdLorrinix = "";
            gsTDoc = "";
            gsNDoc = "";
            gsTipo = "";
            gsNombre = "";
            gsPais = "";
            gsCodArea = "";
            gsValor1 = "";
            gsValor2 = "";
            gbPrincipal = "0";
            gsVerificacion = "";
            gsidKey = "";
            gsUsuario = "";
        }
        [DataMember]
        [XmlAttribute("Usuario")]
        public string Usuario
        {
            get
            { return gsUsuario; }
            set
            { gsUsuario = value; }
        }
        [DataMember]
        [XmlAttribute("IdLorrinix")]
        public string IdLorrinix
        {
            get
            { return gsIdLorrinix; }
            set
            { gsIdLorrinix = value; }
        }
        [DataMember]
        [XmlAttribute("TDoc")]
        public string TDoc
        {
            get
            { return gsTDoc; }
            set
            { gsTDoc = value; }
        }
        [DataMember]
        [XmlAttribute("NDoc")]
        public string NDoc
        {
            get
            { return gsNDoc; }
            set
            { gsNDoc = value; }
        }
        [DataMember]
        [XmlAttribute("Tipo")]
        public string Tipo
        {
            get
            { return gsTipo; }
            set
            { gsTipo = value; }
        }
        [DataMember]
        [XmlAttribute("Nombre")]
        public string Nombre
        {
            get
            { return gsNombre; }
            set
            { gsNombre = value; }
        }
        [DataMember]
        [XmlAttribute("Pais")]
        public string Pais
        {
            get
            { return gsPais; }
            set
            { gsPais = value; }
        }
        [DataMember]
        [XmlAttribute("CodArea")]
        public string CodArea
        {
            get
            { return gsCodArea; }
            set
            { gsCodArea = value; }
        }
        /// <summary>
        /// The XML names this attribute Valor, not Valor1, so renaming the property changes nothing
        /// in the XML form.
        /// </summary>
        [DataMember]
        [XmlAttribute("Valor")]
        public string Valor1
        {
            get
            { return gsValor1; }
            set
            { gsValor1 = value; }
        }
        [DataMember]
        [XmlAttribute("Valor2")]
        public string Valor2
        {
            get
            { return gsValor2; }
            set
            { gsValor2 = value; }
        }
        [DataMember]
        [XmlAttribute("Verificacion")]
        public string Verificacion
        {
            get
            { return gsVerificacion; }
            set
            { gsVerificacion = value; }
        }
        [DataMember]
        [XmlAttribute("IdKey")]
        public string IdKey
        {
            get
            {
                return gsidKey;
            }
            set
            {
                gsidKey = value;
            }
        }
        [DataMember]
        [XmlAttribute("Principal")]
        public string Principal
        {
            get
            { return gbPrincipal; }
            set
            { gbPrincipal = value; }
        }
        /// <summary>
        /// Because this is an int, the attribute is always written, as 0 when no id was assigned.
        /// </summary>
        [DataMember]
        [XmlAttribute("IdContacto")]
        public int IdContacto
        {
            get => giIdCOntacto;
            set => giIdCOntacto = value;
        }







        /// <summary>
        /// Needs a PContacto root element; for a RESPUESTA list use ListPContacto instead. Returns
        /// a new object and leaves the one it is called on untouched.
        /// </summary>
        public PContacto cargarDesdeXML(XmlDocument xData)
        {
            PContacto clsReturn = new PContacto();
            using (MemoryStream strSrc = new MemoryStream(Encoding.UTF8.GetBytes(xData.OuterXml)))
            {
                XmlSerializer ser = new XmlSerializer(clsReturn.GetType());
                clsReturn = (PContacto)ser.Deserialize(strSrc);
            }
            return clsReturn;

        }
    }
}
