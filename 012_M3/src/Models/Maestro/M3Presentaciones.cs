/*
 * Defines XML mappings for several master-data record types, most of them flat elements made of
 * attributes. M3Ubicacion is the richest: it nests lists of FESeries, extra attribute pairs and
 * hubs, and ListUbicaciones wraps many of them under a RESPUESTA root. The deserialize helpers
 * build a fresh object from an XmlDocument's OuterXml through XmlSerializer and leave the instance
 * they are called on unchanged.
 */
using System;
using System.Collections.Generic;
using System.Web;
using System.Xml.Serialization;
using System.Runtime.Serialization;
using System.IO;
using System.Xml;

namespace M3.Models.Maestro
{
    [XmlRoot("M3Presentaciones")]
    public class M3Presentaciones
    {
        [DataMember]
        [XmlAttribute("NIVELPRS")]
        public string NIVELPRS { get; set; }

        /// <summary>
        /// VALOR is parsed as xs:double and TOPE as an integer, so non-numeric text in either makes
        /// deserialization fail.
        /// </summary>
        [DataMember]
        [XmlAttribute("VALOR")]
        public double VALOR { get; set; }

        [DataMember]
        [XmlAttribute("TOPE")]
        public int TOPE { get; set; }

    }

    [XmlRoot("M3PUnidMedida")]
    public class M3PUnidMedida
    {
        [DataMember]
        [XmlAttribute("Unidad")]
        public string Unidad { get; set; }

        /// <summary>
        /// These bool attributes are read only from true, false, 1 or 0.
        /// </summary>
        [DataMember]
        [XmlAttribute("APLDecimales")]
        public bool APLDecimales { get; set; }

        [DataMember]
        [XmlAttribute("APLBalanza")]
        public bool APLBalanza { get; set; }
    }

    /// <summary>
    /// The root name Saldos differs from the class name and applies only when this type is the
    /// document root. Valor is a string, so no numeric parsing happens here.
    /// </summary>
    [XmlRoot("Saldos")]
    public class M3SaldosItemUb
    {
        [DataMember]
        [XmlAttribute("Ubicacion")]
        public string Ubicacion { get; set; }

        [DataMember]
        [XmlAttribute("Item")]
        public string Item { get; set; }

        [DataMember]
        [XmlAttribute("Lote")]
        public string Lote { get; set; }

        [DataMember]
        [XmlAttribute("Concepto")]
        public string Concepto { get; set; }

        [DataMember]
        [XmlAttribute("Valor")]
        public string Valor { get; set; }
    }


    [XmlRoot("M3Plantilla")]
    public class M3Plantilla
    {
        /// <summary>
        /// Items are M3SKPlantilla elements placed directly under M3Plantilla. The element name,
        /// not the property name loM3SKPlantilla, must match the XML.
        /// </summary>
        [DataMember]
        [XmlElement("M3SKPlantilla")]
        public List<M3SKPlantilla> loM3SKPlantilla { get; set; }
        /// <summary>
        /// Starting with an empty list keeps an instance built in code from exposing null.
        /// </summary>
        public M3Plantilla()
        {
            this.loM3SKPlantilla = new List<M3SKPlantilla>();
        }

        /// <summary>
        /// Expects an M3Plantilla root element and returns a new object, leaving the called
        /// instance unchanged.
        /// </summary>
        public M3Plantilla serializarFromXML(XmlDocument xM3SKPlantilla)
        {
            M3Plantilla r = new M3Plantilla();

            using (MemoryStream stream = new MemoryStream(System.Text.Encoding.UTF8.GetBytes(xM3SKPlantilla.OuterXml)))
            {
                XmlSerializer serializer = new XmlSerializer(r.GetType());
                r = (M3Plantilla)serializer.Deserialize(stream);
            }
            return r;
        }
    }

    [XmlRoot("M3SKPlantilla")]
    public class M3SKPlantilla
    {
        [DataMember]
        [XmlAttribute("SKUID")]
        public string SKUID { get; set; }
        [DataMember]
        [XmlAttribute("Plantilla")]
        public string Plantilla { get; set; }
        [DataMember]
        [XmlAttribute("Descripcion")]
        public string Descripcion { get; set; }
        /// <summary>
        /// Caracteres must be integer text, or deserialization fails.
        /// </summary>
        [DataMember]
        [XmlAttribute("Caracteres")]
        public int Caracteres { get; set; }
        [DataMember]
        [XmlAttribute("CLAImagenes")]
        public string CLAImagenes { get; set; }
        [DataMember]
        [XmlAttribute("DEFSKU")]
        public string DEFSKU { get; set; }

    }


    /// <summary>
    /// With DataContract on the class, DataContractSerializer includes only members marked
    /// DataMember, which covers all four properties here. XmlSerializer ignores both markers and
    /// uses the XmlRoot and XmlAttribute names.
    /// </summary>
    [Serializable()]
    [DataContract]
    [XmlRoot("TECLASRAPIDAS")]
    public class M3TeclasRapidas
    {
        [DataMember]
        [XmlAttribute("Componente")]
        public string Componente { get; set; }

        [DataMember]
        [XmlAttribute("Tecla")]
        public string Tecla { get; set; }

        [DataMember]
        [XmlAttribute("Funcion")]
        public string Funcion { get; set; }

        [DataMember]
        [XmlAttribute("IdElemento")]
        public string IdElemento { get; set; }
    }


    /// <summary>
    /// Carries one extra name and value pair for a location, both as string attributes.
    /// </summary>
    [XmlRoot("M3UbiAdicionales")]
    public class M3UbiAdicionales
    {
        [DataMember]
        [XmlAttribute("Atributo")]
        public string Atributo { get; set; }

        [DataMember]
        [XmlAttribute("Valor")]
        public string Valor { get; set; }
    }

    [Serializable()]
    [DataContract]
    [XmlRoot("M3UBICACION")]
    public class M3Ubicacion
    {
        /// <summary>
        /// XmlSerializer builds objects through this constructor. String fields absent from the XML
        /// therefore stay "" rather than null, and the two lists start empty so parsed items are
        /// added to them. FESeries is not created here and stays null unless the XML holds FESeries
        /// elements.
        /// </summary>
        public M3Ubicacion()
        {
            this.IDUbicacion = "";
            this.Nombre = "";
            this.TDocAdmin = "";
            this.NDocAdmin = "";
            this.JConfiguracion = "";
            this.M3UbiAdicionales = new List<M3UbiAdicionales>();
            this.M3HUBS = new List<M3Hubs>();
        }

        /// <summary>
        /// This overload sets only the six given values. Estado, DocumentoID, FechaTrabajo and
        /// APLUbicExternas keep their type defaults, and all three lists stay null, unlike with the
        /// parameterless constructor.
        /// </summary>
        public M3Ubicacion(string sIDUbicacion, string sNombre,int iTipoUbicacion,string sTDocAdmin, string sNDocAdmin, string sJConfiguracion)
        {
            this.IDUbicacion = sIDUbicacion;
            this.Nombre = sNombre;
            this.TipoUbicacion = iTipoUbicacion;
            this.TDocAdmin = sTDocAdmin;
            this.NDocAdmin = sNDocAdmin;
            this.JConfiguracion = sJConfiguracion;
        }

        [DataMember]
        [XmlAttribute("IDUbicacion")]
        public string IDUbicacion { get; set; }

        [DataMember]
        [XmlAttribute("Nombre")]
        public string Nombre { get; set; }

        [DataMember]
        [XmlAttribute("TipoUbicacion")]
        public int TipoUbicacion { get; set; }

        [DataMember]
        [XmlAttribute("TDocAdmin")]
        public string TDocAdmin { get; set; }

        [DataMember]
        [XmlAttribute("NDocAdmin")]
        public string NDocAdmin { get; set; }

        [DataMember]
        [XmlAttribute("JConfiguracion")]
        public string JConfiguracion { get; set; }

        [DataMember]
        [XmlAttribute("Estado")]
        public int Estado { get; set; }

        [DataMember]
        [XmlAttribute("DocumentoID")]
        public string DocumentoID { get; set; }

        [DataMember]
        [XmlElement("FESeries")]
        public List<FE.FESeries> FESeries { get; set; }

        [DataMember]
        [XmlElement("M3UbiAdicionales")]
        public List<M3UbiAdicionales> M3UbiAdicionales { get; set; }

        [DataMember]
        [XmlElement("M3HUBS")]
        public List<M3Hubs> M3HUBS { get; set; }

        /// <summary>
        /// FechaTrabajo must be xs:dateTime text. An absent attribute leaves DateTime.MinValue.
        /// </summary>
        [DataMember]
        [XmlAttribute("FechaTrabajo")]
        public DateTime FechaTrabajo { get; set; }

        [DataMember]
        [XmlAttribute("APLUbicExternas")]
        public bool APLUbicExternas { get; set; }


        /// <summary>
        /// Expects an M3UBICACION root element; any other root makes Deserialize throw
        /// InvalidOperationException.
        /// </summary>
        public M3Ubicacion desSerializarM3Ubicacion(XmlDocument datos)
        {
            M3Ubicacion r = new M3Ubicacion();

            using (MemoryStream stream = new MemoryStream(System.Text.Encoding.UTF8.GetBytes(datos.OuterXml)))
            {
                XmlSerializer serializer = new XmlSerializer(r.GetType());
                r = (M3Ubicacion)serializer.Deserialize(stream);
            }
            return r;
        }

    }

    /// <summary>
    /// Reads a RESPUESTA document whose repeated M3UBICACION children each go through M3Ubicacion's
    /// own mapping and constructor defaults.
    /// </summary>
    [XmlRoot("RESPUESTA")]
    public class ListUbicaciones
    {
        [DataMember]
        [XmlElement("M3UBICACION")]
        public List<M3Ubicacion> M3UBICACION { get; set; }

        /// <summary>
        /// Uses the same stream-based deserialization as M3Ubicacion, but the root element must be
        /// RESPUESTA.
        /// </summary>
        public ListUbicaciones desSerializarM3Ubicacion(XmlDocument datos)
        {
            ListUbicaciones r = new ListUbicaciones();

            using (MemoryStream stream = new MemoryStream(System.Text.Encoding.UTF8.GetBytes(datos.OuterXml)))
            {
                XmlSerializer serializer = new XmlSerializer(r.GetType());
                r = (ListUbicaciones)serializer.Deserialize(stream);
            }
            return r;
        }
    }
}
