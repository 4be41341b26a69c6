/*
 * Reads promotion headers from XML. M3ENCPROMO maps one M3ENCPROMO element, with its scalar values
 * as attributes and its M3CONDIAGRUPACION children gathered into a list. M3ListENCPROMO holds many
 * headers under a RESPUESTA root and loads them through serializarFromXML, which skips
 * deserializing and returns an empty list when the document has no content.
 */
using System.Xml;
using System.Xml.Serialization;
using System.IO;
using System.Collections.Generic;
using System.Runtime.Serialization;

namespace M3.Models.Promociones
{
    [XmlRoot("M3ENCPROMO")]
    public class M3ENCPROMO
    {
        [DataMember]
        [XmlAttribute("IdPromocion")]
        public double IdPromocion { get; set; }

        [DataMember]
        [XmlAttribute("Nombre")]
        public string Nombre { get; set; }

        [DataMember]
        [XmlAttribute("Tipo")]
        public string Tipo { get; set; }

        [DataMember]
        [XmlAttribute("Tipo2")]
        public string Tipo2 { get; set; }

        /// <summary>
        /// Vigencia and Inicio are kept as text and are not parsed as dates here.
        /// </summary>
        [DataMember]
        [XmlAttribute("Vigencia")]
        public string Vigencia { get; set; }

        [DataMember]
        [XmlAttribute("Inicio")]
        public string Inicio { get; set; }

        /// <summary>
        /// Estado and the other bool attributes need xsd:boolean text; missing ones read as false.
        /// </summary>
        [DataMember]
        [XmlAttribute("Estado")]
        public bool Estado { get; set; }

        [DataMember]
        [XmlAttribute("JAdicionales")]
        public string JAdicionales { get; set; }

        [DataMember]
        [XmlElement("M3CONDIAGRUPACION")]
        public List<M3CONDIAGRUPACION> M3CONDIAGRUPACION { get; set; }

        [DataMember]
        [XmlAttribute("CargaOffLine")]
        public bool CargaOffLine { get; set; }
        [DataMember]
        [XmlAttribute("EsManual")]
        public bool EsManual { get; set; }
        [DataMember]
        [XmlAttribute("EsAplCupon")]
        public bool EsAplCupon { get; set; }
        
        /// <summary>
        /// The list starts empty, so a new header exposes an empty list rather than null.
        /// </summary>
        public M3ENCPROMO()
        {
            this.M3CONDIAGRUPACION = new List<M3CONDIAGRUPACION>();
        }
    }
    #region ListENCPROMO
    [XmlRoot("RESPUESTA")]
    public class M3ListENCPROMO
    {
        [DataMember]
        [XmlElement("M3ENCPROMO")]
        public List<M3ENCPROMO> M3ENCPROMO { get; set; }

        #region ListaGeneralProductos

        public M3ListENCPROMO()
        {
            this.M3ENCPROMO = new List<M3ENCPROMO>();
        }

        public M3ListENCPROMO serializarFromXML(XmlDocument xM3PrdGrp)
        {
            M3ListENCPROMO loPromociones = new M3ListENCPROMO();
            // Deserialize would throw on a document with no content, so that case keeps the
            // constructor's empty list; a freshly created XmlDocument, for example, yields zero
            // promotions.
            if (xM3PrdGrp.InnerXml != "")
            {
                using (MemoryStream stream = new MemoryStream(System.Text.Encoding.UTF8.GetBytes(xM3PrdGrp.OuterXml)))
                {
                    XmlSerializer serializer = new XmlSerializer(loPromociones.GetType());
                    loPromociones = (M3ListENCPROMO)serializer.Deserialize(stream);
                }
            }

            return loPromociones;
        }
        #endregion
    }
    #endregion
}
