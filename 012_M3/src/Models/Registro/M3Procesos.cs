/*
 * Models a whole process record (M3P) with its headers, payments, shipments, receptions, people
 * and transaction log, and moves it between objects and XML. serializar turns a record into an
 * XmlDocument rooted at M3P, serializarNodoRespuesta wraps that root under RESPUESTA, and
 * M3ListProcesos reads that RESPUESTA shape back as a list. The two cargarDesdeXML overloads read
 * a single M3P record and absorb deserialization errors by returning a default record, while
 * M3ListProcesos lets errors propagate. Apart from Clone, the methods work on their argument or a
 * new object, not on the instance.
 */
using System.Xml;
using System.Xml.Serialization;
using Newtonsoft.Json;
using System;
using System.Collections.Generic;
using System.IO;
using Trace;
using M3.Models.Registro;

namespace M3.Models.Registro
{
    [XmlRoot("M3P")]
    public class M3Procesos
    {
        /// <summary>
        /// Lists and M3FTrabajo start non-null, and six id and state strings start empty so their
        /// attributes are written even when unset. M3OtClasificaciones, TDoc, NDoc, IDDiarioCierre,
        /// TMIdProceso, TipoTRX, NombreArchivo and FechaHoraEstado start null, and XmlSerializer
        /// leaves null attributes and lists out.
        /// </summary>
        public M3Procesos()
        {
            M3ENC = new List<M3PEncItems>();
            lM3PDinamicas = new List<M3PDinamicas>();
            lM3PEncFP = new List<M3PEncFP>();
            M3FTrabajo = new M3FTrabajo();
            M3PEnvios = new List<M3PEnvios>();
            M3PRecepcion = new List<M3PRecepcion>();
            M3PerXProceso = new List<M3PerXProceso>();
            lM3RegistroTrx = new List<M3RegistroTrx>();
            IdM3 = "";
            IDDiario = "";
            EstadoAnt = "";
            SubEstadoAnt = "";
            EstadoDes = "";
            SubEstadoDes = "";
        }

        [XmlAttribute("IdM3")]
        [JsonProperty(PropertyName = "IdM3")]
        public string IdM3 { get; set; }

        [XmlAttribute("Fecha")]
        [JsonProperty(PropertyName = "Fecha")]
        public DateTime Fecha { get; set; }

        [XmlAttribute("TipoTercero")]
        [JsonProperty(PropertyName = "TipoTercero")]
        public int TipoTercero { get; set; }

        [XmlAttribute("TDoc")]
        [JsonProperty(PropertyName = "TDoc")]
        public string TDoc { get; set; }

        [XmlAttribute("NDoc")]
        [JsonProperty(PropertyName = "NDoc")]
        public string NDoc { get; set; }

        [XmlAttribute("Ubic1")]
        [JsonProperty(PropertyName = "Ubic1")]
        public double Ubic1 { get; set; }

        [XmlAttribute("Ubic2")]
        [JsonProperty(PropertyName = "Ubic2")]
        public double Ubic2 { get; set; }

        [XmlAttribute("ValorNeto")]
        [JsonProperty(PropertyName = "ValorNeto")]
        public double ValorNeto { get; set; }

        [XmlAttribute("Valor")]
        [JsonProperty(PropertyName = "Valor")]
        public double Valor { get; set; }

        [XmlAttribute("ValOtraClasi")]
        [JsonProperty(PropertyName = "ValOtraClasi")]
        public double ValOtraClasi { get; set; }

        [XmlAttribute("IDDiario")]
        [JsonProperty(PropertyName = "IDDiario")]
        public string IDDiario { get; set; }

        [XmlAttribute("IDDiarioCierre")]
        [JsonProperty(PropertyName = "IDDiarioCierre")]
        public string IDDiarioCierre { get; set; }

        [XmlAttribute("SubEstadoDes")]
        [JsonProperty(PropertyName = "SubEstadoDes")]
        public string SubEstadoDes { get; set; }

        [XmlAttribute("EstadoDes")]
        [JsonProperty(PropertyName = "EstadoDes")]
        public string EstadoDes { get; set; }

        [XmlAttribute("SubEstadoAnt")]
        [JsonProperty(PropertyName = "SubEstadoAnt")]
        public string SubEstadoAnt { get; set; }

        [XmlAttribute("EstadoAnt")]
        [JsonProperty(PropertyName = "EstadoAnt")]
        public string EstadoAnt { get; set; }

        [XmlAttribute("TMIdProceso")]
        [JsonProperty(PropertyName = "TMIdProceso")]
        public string TMIdProceso { get; set; }

        [XmlAttribute("TipoTRX")]
        [JsonProperty(PropertyName = "TipoTRX")]
        public string TipoTRX { get; set; }

        [XmlAttribute("NombreArchivo")]
        [JsonProperty(PropertyName = "NombreArchivo")]
        public string NombreArchivo { get; set; }

        [XmlElement("M3FTrabajo")]
        [JsonProperty(PropertyName = "M3FTrabajo")]
        public M3FTrabajo M3FTrabajo { get; set; }

        [XmlElement("M3ENC")]
        [JsonProperty(PropertyName = "M3ENC")]
        public List<M3PEncItems> M3ENC { get; set; }

        /// <summary>
        /// Unlike the other lists, this one is not created by the constructor, so it stays null
        /// unless it is set or read from XML.
        /// </summary>
        [XmlElement("M3OtClasificaciones")]
        [JsonProperty(PropertyName = "M3OtClasificaciones")]
        public List<M3OtClasificaciones> M3OtClasificaciones { get; set; }

        [XmlElement("lM3PDinamicas")]
        [JsonProperty(PropertyName = "lM3PDinamicas")]
        public List<M3PDinamicas> lM3PDinamicas { get; set; }

        [XmlElement("lM3PEncFP")]
        [JsonProperty(PropertyName = "lM3PEncFP")]
        public List<M3PEncFP> lM3PEncFP { get; set; }

        [XmlElement("lM3RegistroTrx")]
        [JsonProperty(PropertyName = "lM3RegistroTrx")]
        public List<M3RegistroTrx> lM3RegistroTrx { get; set; }

        [XmlAttribute("AplPagoEnLinea")]
        [JsonProperty(PropertyName = "AplPagoEnLinea")]
        public bool AplPagoEnLinea { get; set; }

        [XmlAttribute("AplDesdeServer")]
        [JsonProperty(PropertyName = "AplDesdeServer")]
        public bool AplDesdeServer { get; set; }

        [XmlAttribute("IDHub")]
        [JsonProperty(PropertyName = "IDHub")]
        public double IDHub { get; set; }

        [XmlElement("M3PEnvios")]
        [JsonProperty(PropertyName = "M3PEnvios")]
        public List<M3PEnvios> M3PEnvios {get; set; }

        [XmlElement("M3PRecepcion")]
        [JsonProperty(PropertyName = "M3PRecepcion")]
        public List<M3PRecepcion> M3PRecepcion { get; set; }
        
        [XmlElement("M3PerXProceso")]
        [JsonProperty(PropertyName = "M3PerXProceso")]
        public List<M3PerXProceso> M3PerXProceso { get; set; }

        /// <summary>
        /// Kept as text rather than DateTime, so its format is whatever the producer writes.
        /// </summary>
        [XmlAttribute("FechaHoraEstado")]
        [JsonProperty(PropertyName = "FechaHoraEstado")]
        public string FechaHoraEstado { get; set; }


        /// <summary>
        /// Serializes the argument into memory and reloads it as a document. The rewind is needed
        /// because writing leaves the stream at its end; Load would then find no root element and
        /// throw.
        /// </summary>
        public System.Xml.XmlDocument serializar(M3Procesos oM3Procesos)
        {
            System.Xml.XmlDocument xmlReturn = new System.Xml.XmlDocument();
            System.Xml.Serialization.XmlSerializer oSerializador = new System.Xml.Serialization.XmlSerializer(typeof(M3Procesos));
            using (MemoryStream oStream = new System.IO.MemoryStream())
            {
                oSerializador.Serialize(oStream, oM3Procesos);
                oStream.Flush();
                oStream.Seek(0, System.IO.SeekOrigin.Begin);
                xmlReturn.Load(oStream);
            }
            return xmlReturn;
        }
        /// <summary>
        /// MemberwiseClone copies only the top level. The clone shares every list and the
        /// M3FTrabajo object with the original, so adding to a list in one also shows in the other.
        /// </summary>
        public M3Procesos Clone()
        {
            return (M3Procesos)this.MemberwiseClone();
        }

        /// <summary>
        /// Produces &lt;RESPUESTA&gt;&lt;M3P .../&gt;&lt;/RESPUESTA&gt;, the shape that
        /// M3ListProcesos.cargarDesdeXML reads. ImportNode copies the M3P root into the new
        /// document, because a node owned by one XmlDocument cannot be appended to another.
        /// </summary>
        public System.Xml.XmlDocument serializarNodoRespuesta(M3Procesos oM3Procesos)
        {
            System.Xml.XmlDocument xmlResp = new System.Xml.XmlDocument();
            System.Xml.XmlDocument xml = serializar(oM3Procesos);
            xmlResp.LoadXml("<RESPUESTA></RESPUESTA>");
            xmlResp.DocumentElement.AppendChild(xmlResp.ImportNode(xml.SelectSingleNode("M3P"), true));

            return xmlResp;
        }
        /// <summary>
        /// Traces the full input XML before parsing. On any deserialization error, including a root
        /// other than M3P, it traces the message and returns a freshly constructed M3Procesos
        /// instead of throwing, so a failure reaches the caller only as a default record.
        /// </summary>
        public M3Procesos cargarDesdeXML(System.Xml.XmlDocument xData)
        {
            we7Trace.GetInstance.escribir(0, "cargarDesdeXML", "ENTRO");
            M3Procesos oReturn = new M3Procesos();
            try
            {
                we7Trace.GetInstance.escribir(3, "cargarDesdeXML", "xml:" + xData.OuterXml);
                
                using (var stream = new System.IO.MemoryStream(System.Text.Encoding.UTF8.GetBytes(xData.OuterXml)))
                {
                    System.Xml.Serialization.XmlSerializer serializador = new System.Xml.Serialization.XmlSerializer(oReturn.GetType());
                    oReturn = (M3Procesos)serializador.Deserialize(stream);                   
                }
            }
            catch (Exception ex)
            {
                we7Trace.GetInstance.escribir(1, "cargarDesdeXML", "Catch v3 " + ex.Message);
            }
            we7Trace.GetInstance.escribir(0, "cargarDesdeXML", "SALIO");
            return oReturn;
        }

        /// <summary>
        /// LoadXml runs before the try, so malformed text throws XmlException to the caller.
        /// Deserialization failures are already absorbed by the XmlDocument overload, which returns
        /// a default record.
        /// </summary>
        public M3Procesos cargarDesdeXML(string sData)
        {
            XmlDocument xDataXML = new XmlDocument();
            xDataXML.LoadXml(sData);
            M3Procesos oReturn = new M3Procesos();
            try
            {
                oReturn = cargarDesdeXML(xDataXML);
            }
            catch (Exception ex)
            {
                we7Trace.GetInstance.escribir(1, "cargarDesdeXML", "Catch v3 " + ex.Message);
            }
            return oReturn;
        }
    }

    [XmlRoot("RESPUESTA")]
    public class M3ListProcesos
    {
        [XmlElement("M3P")]
        [JsonProperty(PropertyName = "M3P")]
        public List<M3Procesos> M3P { get; set; }
        
        /// <summary>
        /// Expects a RESPUESTA root with repeated M3P children and catches nothing, so a bad
        /// document throws here, unlike the single-record readers above.
        /// </summary>
        public M3ListProcesos cargarDesdeXML(System.Xml.XmlDocument xData)
        {
            M3ListProcesos oReturn = new M3ListProcesos();

            using (var stream = new System.IO.MemoryStream(System.Text.Encoding.UTF8.GetBytes(xData.OuterXml)))
            {
                System.Xml.Serialization.XmlSerializer serializador = new System.Xml.Serialization.XmlSerializer(oReturn.GetType());
                oReturn = (M3ListProcesos)serializador.Deserialize(stream);
            }
            return oReturn;
        }
    }
    /// <summary>
    /// There is no XmlRoot here: inside M3P each item of lM3RegistroTrx is written as its own
    /// lM3RegistroTrx element. With no constructor, its dynamic list stays null unless it is set or
    /// read from XML.
    /// </summary>
    public class M3RegistroTrx
    {
        [XmlAttribute("ID")]
        [JsonProperty(PropertyName = "ID")]
        public int ID { get; set; }

        [XmlAttribute("Actividad")]
        [JsonProperty(PropertyName = "Actividad")]
        public string Actividad { get; set; }
       
        [XmlElement("M3PDinamByActividad")]
        [JsonProperty(PropertyName = "M3PDinamByActividad")]
        public List<M3PDinamByActividad> M3PDinamByActividad { get; set; }
    }
}
