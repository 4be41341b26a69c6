/*
 * Models process data exchanged as XML and JSON. M3_DinXProcesos links a process and subprocess to
 * an IdDinamica entry; its XML attribute names differ from its snake_case JSON names, and it can
 * write an instance to an XmlDocument, load one from a document or load a list from a RESPUESTA
 * root. M3_ProcEncItems is a header carrying a list of M3_ProcDetalle lines, and ListM3ProcEnc
 * loads many headers from a RESPUESTA document in one XmlSerializer pass. Both item types offer a
 * shallow Clone.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Web;
using System.Xml;
using System.Xml.Serialization;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using System.Data;
using System.Data.Common;
using System.Runtime.Serialization;
using System.ServiceModel;
using M3.Models.Registro;

namespace M3.Models.Procesamiento
{
    [XmlRoot("M3DinXP")]
    public class M3_DinXProcesos
    {
        /// <summary>
        /// XML and JSON names differ: &lt;M3DinXP IdProceso="7"/&gt; sets id_proceso to "7", which
        /// JSON then writes as "id_proceso":"7".
        /// </summary>
        [XmlAttribute("IdProceso")]
        [JsonProperty(PropertyName = "id_proceso")]
        public string id_proceso { get; set; }

        [XmlAttribute("IdSubProceso")]
        [JsonProperty(PropertyName = "id_sub_proceso")]
        public string id_sub_proceso { get; set; }

        [XmlAttribute("IdDinamica")]
        [JsonProperty(PropertyName = "id_dinamica")]
        public string id_dinamica { get; set; }

        [XmlAttribute("TipoDinam")]
        [JsonProperty(PropertyName = "tipo_dinam")]
        public string tipo_dinam { get; set; }

        [XmlAttribute("Titulo")]
        [JsonProperty(PropertyName = "titulo")]
        public string titulo { get; set; }

        [XmlAttribute("EstructuraDestino")]
        [JsonProperty(PropertyName = "estructura_destino")]
        public string estructura_destino { get; set; }

        [XmlAttribute("VDefault")]
        [JsonProperty(PropertyName = "VDefault")]
        public string VDefault { get; set; }

        /// <summary>
        /// XML needs xsd:boolean text ("true", "false", "1" or "0"); a missing attribute leaves
        /// false.
        /// </summary>
        [XmlAttribute("Requerido")]
        [JsonProperty(PropertyName = "Requerido")]
        public bool Requerido { get; set; }

        /// <summary>
        /// Serializes the argument, not the called instance, into a new document whose root is
        /// M3DinXP with each property as an attribute; null strings are left out, and XmlSerializer
        /// adds its xsi and xsd namespace declarations to the root.
        /// </summary>
        public XmlDocument serializar(M3_DinXProcesos oM3Procesos)
        {
            XmlSerializer serializer;
            XmlDocument lxdRespuesta = new XmlDocument();
            serializer = new XmlSerializer(typeof(M3_DinXProcesos));

            using (var ms = new MemoryStream())
            {
                serializer.Serialize(ms, oM3Procesos);
                ms.Flush();
                // Serialize leaves the stream position at its end, so Load would read nothing
                // without rewinding to the start.
                ms.Seek(0, System.IO.SeekOrigin.Begin); //Esta linea soluciona el problema que el XML creado estaba en blanco       
                lxdRespuesta.Load(ms);
            }

            return lxdRespuesta;
        }

        /// <summary>
        /// Expects the root element M3DinXP and returns a new object; the called instance is not
        /// changed.
        /// </summary>
        public M3_DinXProcesos cargarDesdeXML(XmlDocument xData)
        {
            M3_DinXProcesos odinxp = new M3_DinXProcesos();
            using (MemoryStream stream = new MemoryStream(System.Text.Encoding.UTF8.GetBytes(xData.OuterXml)))
            {
                XmlSerializer serializer = new XmlSerializer(odinxp.GetType());
                odinxp = (M3_DinXProcesos)serializer.Deserialize(stream);
            }
            return odinxp;
        }

        /// <summary>
        /// The XPath is relative to the document, so only M3DinXP children of a RESPUESTA root are
        /// read and any other root gives an empty list. Each node's OuterXml is deserialized on its
        /// own, and reassigning loM3_DinXProcesos on every pass makes each added item a distinct
        /// object.
        /// </summary>
        public List<M3_DinXProcesos> cargarListaDesdeXML(XmlDocument xData)
        {
            M3_DinXProcesos loM3_DinXProcesos = new M3_DinXProcesos();
            List<M3_DinXProcesos> loGenerales = new List<M3_DinXProcesos>();
            foreach (XmlNode node in xData.SelectNodes("RESPUESTA/M3DinXP"))
            {
                using (MemoryStream stream = new MemoryStream(System.Text.Encoding.UTF8.GetBytes(node.OuterXml)))
                {
                    XmlSerializer serializer = new XmlSerializer(loM3_DinXProcesos.GetType());
                    loM3_DinXProcesos = (M3_DinXProcesos)serializer.Deserialize(stream);
                }
                loGenerales.Add(loM3_DinXProcesos);
            }
            return loGenerales;
        }

    }

    [XmlRoot("M3_ProcDetalle")]
    public class M3_ProcDetalle
    {
        [JsonProperty(PropertyName = "IdDetalle")]
        [DataMember]
        [XmlAttribute("IdDetalle")]
        public double IdDetalle { get; set; }

        [JsonProperty(PropertyName = "NombreConcepto")]
        [DataMember]
        [XmlAttribute("NombreConcepto")]
        public string NombreConcepto { get; set; }

        [JsonProperty(PropertyName = "Valor")]
        [DataMember]
        [XmlAttribute("Valor")]
        public string Valor { get; set; }

        [JsonProperty(PropertyName = "Debito")]
        [DataMember]
        [XmlAttribute("Debito")]
        public string Debito { get; set; }

        [JsonProperty(PropertyName = "Credito")]
        [DataMember]
        [XmlAttribute("Credito")]
        public string Credito { get; set; }

        [JsonProperty(PropertyName = "Memo")]
        [DataMember]
        [XmlAttribute("Memo")]
        public string Memo { get; set; }

        [JsonProperty(PropertyName = "Accion")]
        [DataMember]
        [XmlAttribute("Accion")]
        public string Accion { get; set; }

        [JsonProperty(PropertyName = "TMAccion")]
        [DataMember]
        [XmlAttribute("TMAccion")]
        public string TMAccion { get; set; }

        [JsonProperty(PropertyName = "IdTrxSaldos")]
        [DataMember]
        [XmlAttribute("IdTrxSaldos")]
        public int IdTrxSaldos { get; set; }

        /// <summary>
        /// MemberwiseClone makes a shallow copy; every field here is a string or number, so the
        /// copy shares no mutable state. It returns object, so callers cast it to M3_ProcDetalle.
        /// </summary>
        public Object Clone()
        {
            return this.MemberwiseClone();

        }
    }

    [XmlRoot("M3_ProcEncItems")]
    public class M3_ProcEncItems
    {
        [JsonProperty(PropertyName = "IdEncabezado")]
        [DataMember]
        [XmlAttribute("IdEncabezado")]
        public double IdEncabezado { get; set; }

        [JsonProperty(PropertyName = "IdDiario")]
        [DataMember]
        [XmlAttribute("IdDiario")]
        public string IdDiario { get; set; }

        /// <summary>
        /// Valor here is a double, while M3_ProcDetalle keeps its Valor, Debito and Credito as
        /// strings.
        /// </summary>
        [JsonProperty(PropertyName = "Valor")]
        [DataMember]
        [XmlAttribute("Valor")]
        public double Valor { get; set; }

        [JsonProperty(PropertyName = "Referencia")]
        [DataMember]
        [XmlAttribute("Referencia")]
        public string Referencia { get; set; }

        [JsonProperty(PropertyName = "IdEntidad")]
        [DataMember]
        [XmlAttribute("IdEntidad")]
        public string IdEntidad { get; set; }

        [JsonProperty(PropertyName = "IdM3")]
        [DataMember]
        [XmlAttribute("IdM3")]
        public string IdM3 { get; set; }

        [JsonProperty(PropertyName = "IdProceso")]
        [DataMember]
        [XmlAttribute("IdProceso")]
        public string IdProceso { get; set; }

        [JsonProperty(PropertyName = "Ubic")]
        [DataMember]
        [XmlAttribute("Ubic")]
        public string Ubic { get; set; }


        /// <summary>
        /// Details appear as repeated M3_ProcDetalle child elements directly inside the
        /// M3_ProcEncItems element, with no wrapper.
        /// </summary>
        [JsonProperty(PropertyName = "Detalles")]
        [DataMember]
        [XmlElement("M3_ProcDetalle")]
        public List<M3_ProcDetalle> Detalles { get; set; }


        /// <summary>
        /// Starting with an empty list lets details be added without a null check.
        /// </summary>
        public M3_ProcEncItems()
        {
            Detalles = new List<M3_ProcDetalle>();
        }

        /// <summary>
        /// The copy is shallow and shares the same Detalles list, so adding or removing a detail
        /// through the clone also changes the original.
        /// </summary>
        public Object Clone()
        {
            return this.MemberwiseClone();

        }

    }

    #region List<M3EncItems>
    [XmlRoot("RESPUESTA")]
    public class ListM3ProcEnc
    {
        #region M3_ProcEncItems
        /// <summary>
        /// Headers appear as repeated M3_ProcEncItems children of RESPUESTA, and the JSON property
        /// uses the same name.
        /// </summary>
        [JsonProperty(PropertyName = "M3_ProcEncItems")]
        [DataMember]
        [XmlElement("M3_ProcEncItems")]
        public List<M3_ProcEncItems> M3_ProcEncItems { get; set; }
        #endregion M3_ProcEncItems

        #region ListaGeneralProductos

        public ListM3ProcEnc()
        {
            this.M3_ProcEncItems = new List<M3_ProcEncItems>();
        }

        /// <summary>
        /// Deserializes the whole RESPUESTA tree at once, including each header's nested
        /// M3_ProcDetalle lines; the called instance is left unchanged, and another root name makes
        /// Deserialize throw InvalidOperationException.
        /// </summary>
        public ListM3ProcEnc serializarFromXML(XmlDocument xM3PrdGrp)
        {
            ListM3ProcEnc loM3PEnc = new ListM3ProcEnc();
            using (MemoryStream stream = new MemoryStream(System.Text.Encoding.UTF8.GetBytes(xM3PrdGrp.OuterXml)))
            {
                XmlSerializer serializer = new XmlSerializer(loM3PEnc.GetType());
                loM3PEnc = (ListM3ProcEnc)serializer.Deserialize(stream);
            }
            return loM3PEnc;
        }
        #endregion
    }
    #endregion

}
