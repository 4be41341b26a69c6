/*
 * Holds one employment contract of a person as XML attributes of a PSContrato element, with text,
 * integer and decimal values. It rebuilds an instance from an XmlDocument through XmlSerializer.
 * Only IdLorrinix and IdContrato read and write the private fields; the rest are auto-properties
 * with their own storage. ListPSContrato carries many of these under a RESPUESTA root.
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
    [XmlRoot("PSContrato")]
    public class PSContrato
    {
        private string gsIdLorrinix;
        private string gsTDoc;
        private string gsNDoc;
        private string gsPCEmail;
        private int gsPCNoContrato;
        private string gsPCTDocEmpresa;
        private string gsPCNDocEmpresa;
        private string gsPCNombreEmpresa;
        private int gsPCTipoContrato;
        private string gsPCCargo;
        private string gsPCFechaIngreso;
        private string gsPCEscalafonNivel1;
        private string gsPCEscalafonNivel2;
        private int gsPCTotalIngresos;
        private int gsPCTotalDeducciones;
        private string gsPCEstado;
        private decimal gsPCTipo1;
        private decimal gsPCTipo2;
        private int gsPCPagaduria;
        private string gsPCObservaciones;
        private string gsPCFechaSalida;
        private string gsFechaMod;
        private int giIdCOntrato;

        public PSContrato()
        {
            gsIdLorrinix = "";
            gsTDoc = "";
            gsNDoc = "";
            gsPCEmail = "";
            gsPCNoContrato = 0;
            gsPCTDocEmpresa = "";
            gsPCNDocEmpresa = "";
            gsPCNombreEmpresa = "";
            gsPCTipoContrato = 0;
            gsPCCargo = "";
            gsPCFechaIngreso = "";
            gsPCEscalafonNivel1 = "";
            gsPCEscalafonNivel2 = "";
            gsPCTotalIngresos = 0;
            gsPCTotalDeducciones = 0;
            gsPCEstado = "";
            gsPCTipo1 = 0;
            gsPCTipo2 = 0;
            gsPCPagaduria = 0;
            gsPCObservaciones = "";
            gsPCFechaSalida = "";
            gsFechaMod = "";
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
        /// <summary>
        /// Like the other string auto-properties, this starts as null. XmlSerializer omits a null
        /// attribute, so an unset value leaves the attribute out instead of writing it empty.
        /// </summary>
        [DataMember]
        [XmlAttribute("TDoc")]
        public string TDoc { get; set; }
        [DataMember]
        [XmlAttribute("NDoc")]
        public string NDoc { get; set; }
        [DataMember]
        [XmlAttribute("PCEmail")]
        public string PCEmail { get; set; }
        /// <summary>
        /// Integer attributes default to 0 and are always written. Input text that is not a whole
        /// number makes deserialization throw.
        /// </summary>
        [DataMember]
        [XmlAttribute("PCNoContrato")]
        public int PCNoContrato { get; set; }
        [DataMember]
        [XmlAttribute("PCTDocEmpresa")]
        public string PCTDocEmpresa { get; set; }
        [DataMember]
        [XmlAttribute("PCNDocEmpresa")]
        public string PCNDocEmpresa { get; set; }

        [DataMember]
        [XmlAttribute("PCNombreEmpresa")]
        public string PCNombreEmpresa { get; set; }
        [DataMember]
        [XmlAttribute("PCTipoContrato")]
        public int PCTipoContrato { get; set; }
        [DataMember]
        [XmlAttribute("PCCargo")]
        public string PCCargo { get; set; }
        /// <summary>
        /// Dates are kept as plain text, so no format is checked or parsed here.
        /// </summary>
        [DataMember]
        [XmlAttribute("PCFechaIngreso")]
        public string PCFechaIngreso { get; set; }
        [DataMember]
        [XmlAttribute("PCEscalafonNivel1")]
        public string PCEscalafonNivel1 { get; set; }
        [DataMember]
        [XmlAttribute("PCEscalafonNivel2")]
        public string PCEscalafonNivel2 { get; set; }
        /// <summary>
        /// Totals are whole numbers, so a value such as 1500.50 cannot be read into this attribute
        /// and makes deserialization fail.
        /// </summary>
        [DataMember]
        [XmlAttribute("PCTotalIngresos")]
        public int PCTotalIngresos { get; set; }
        [DataMember]
        [XmlAttribute("PCTotalDeducciones")]
        public int PCTotalDeducciones { get; set; }
        [DataMember]
        [XmlAttribute("PCEstado")]
        public string PCEstado { get; set; }
        /// <summary>
        /// Decimals are read and written in XML's invariant form with a dot, so 1.5 parses while
        /// 1,5 makes deserialization throw.
        /// </summary>
        [DataMember]
        [XmlAttribute("PCTipo1")]
        public decimal PCTipo1 { get; set; }
        [DataMember]
        [XmlAttribute("PCTipo2")]
        public decimal PCTipo2 { get; set; }
        [DataMember]
        [XmlAttribute("PCPagaduria")]
        public int PCPagaduria { get; set; }
        [DataMember]
        [XmlAttribute("PCObservaciones")]
        public string PCObservaciones { get; set; }
        /// <summary>
        /// Backed by giIdCOntrato, which no constructor sets, so an instance starts with 0.
        /// </summary>
        [DataMember]
        [XmlAttribute("IdContrato")]
        public int IdContrato
        {
            get => giIdCOntrato;
            set => giIdCOntrato = value;
        }


        /// <summary>
        /// Needs a PSContrato root element and returns a new object, leaving the instance it is
        /// called on as it was.
        /// </summary>
        public PSContrato cargarDesdeXML(XmlDocument xData)
        {
            PSContrato clsReturn = new PSContrato();
            using (MemoryStream strSrc = new MemoryStream(Encoding.UTF8.GetBytes(xData.OuterXml)))
            {
                XmlSerializer ser = new XmlSerializer(clsReturn.GetType());
                clsReturn = (PSContrato)ser.Deserialize(strSrc);
            }
            return clsReturn;
        }
    }
}
