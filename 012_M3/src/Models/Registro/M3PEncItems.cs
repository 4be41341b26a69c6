/*
 * Describes one item header (M3ENC) of a process record, with its detail, coupon, tax and
 * dynamic-activity lists, named the same for XmlSerializer and Json.NET. A RESPUESTA wrapper reads
 * a list of these headers from an XmlDocument. getCantidad pulls the quantity out of the detail
 * list, and cargarDesdeXML traces and rethrows any deserialization failure.
 */
using M3.Models.Promociones;
using System.Collections.Generic;
using System.Xml.Serialization;
using Newtonsoft.Json;
using System;
using Trace;

namespace M3.Models.Registro
{
    [XmlRoot("M3ENC")]
    public class M3PEncItems
    {
        /// <summary>
        /// Lists start empty so callers can add without null checks. CodigoBarras starts as an
        /// empty string so XmlSerializer still writes the attribute, since a null string attribute
        /// is left out.
        /// </summary>
        public M3PEncItems()
        {
            DetalleItems = new List<M3PDetalleItems>();
            M3DetCupones = new List<M3PDetalleCupon>();
            M3PImpuestos = new List<M3PImpuesto>();
            M3PDinamByActividad = new List<M3PDinamByActividad>();
            this.CodigoBarras = "";
            this.M3Asociados = new List<double>();
        }

        [XmlAttribute("IdProducto")]
        [JsonProperty(PropertyName = "IdProducto")]
        public string IdProducto { get; set; }

        [XmlAttribute("Lote")]
        [JsonProperty(PropertyName = "Lote")]
        public string Lote { get; set; }

        [XmlAttribute("ID")]
        [JsonProperty(PropertyName = "ID")]
        public double ID { get; set; }

        [XmlAttribute("Orden")]
        [JsonProperty(PropertyName = "Orden")]
        public double Orden { get; set; }

        [XmlAttribute("Nombre")]
        [JsonProperty(PropertyName = "Nombre")]
        public string Nombre { get; set; }

        [XmlAttribute("CodigoBarras")]
        [JsonProperty(PropertyName = "CodigoBarras")]
        public string CodigoBarras { get; set; }

        /// <summary>
        /// Each double is written as its own repeated M3ASOCIADOS element under M3ENC.
        /// </summary>
        [XmlElement("M3ASOCIADOS")]
        [JsonProperty(PropertyName = "M3ASOCIADOS")]
        public List<double> M3Asociados { get; set; }

        [XmlElement("M3DET")]
        [JsonProperty(PropertyName = "M3DET")]
        public List<M3PDetalleItems> DetalleItems { get; set; }

        [XmlElement("M3DetCupones")]
        [JsonProperty(PropertyName = "M3DetCupones")]
        public List<M3PDetalleCupon> M3DetCupones { get; set; }

        [XmlElement("M3PImpuestos")]
        [JsonProperty(PropertyName = "M3PImpuestos")]
        public List<M3PImpuesto> M3PImpuestos { get; set; }
        
        [XmlElement("M3PDinamByActividad")]
        [JsonProperty(PropertyName = "M3PDinamByActividad")]
        public List<M3PDinamByActividad> M3PDinamByActividad { get; set;}
        
        [XmlAttribute("IdEnvio")]
        [JsonProperty(PropertyName = "IdEnvio")]
        public double IdEnvio { get; set; }

        [XmlAttribute("IdEncPadre")]
        [JsonProperty(PropertyName = "IdEncPadre")]
        public double IdEncPadre { get; set; }

        /// <summary>
        /// Reads the header passed in, not this instance. The first detail whose NombreConcepto is
        /// CANTIDAD, in any letter case, supplies Valor parsed as int, so "3" gives 3. No match, a
        /// null NombreConcepto, or a Valor such as "3.5" or "" leaves the -1 result, because the
        /// catch swallows every error.
        /// </summary>
        public int getCantidad(M3PEncItems oM3PEncItems)
        {
            int iCantidad = -1;
            try
            {
                M3PDetalleItems det = oM3PEncItems.DetalleItems.Find(x => x.NombreConcepto.ToUpper() == "CANTIDAD");
                if (det != null)
                    iCantidad = int.Parse(det.Valor);
            }
            catch { }
            return iCantidad;
        }

    }
      
    [XmlRoot("RESPUESTA")]
    public class ListM3PEncItems
    {
        [XmlElement("M3ENC")]
        [JsonProperty(PropertyName = "M3ENC")]
        public List<M3PEncItems> M3PEncItems { get; set; }

        /// <summary>
        /// Deserializes a document with a RESPUESTA root and M3ENC children. On failure it traces
        /// the full XML, the message and the inner exception, then throws a new plain Exception
        /// carrying only the message; the original exception type and inner details reach only the
        /// trace.
        /// </summary>
        public ListM3PEncItems cargarDesdeXML(System.Xml.XmlDocument xData)
        {
            ListM3PEncItems oDetPromo = new ListM3PEncItems();
            try
            {
                using (var stream = new System.IO.MemoryStream(System.Text.Encoding.UTF8.GetBytes(xData.OuterXml)))
                {
                    System.Xml.Serialization.XmlSerializer serializador = new System.Xml.Serialization.XmlSerializer(oDetPromo.GetType());
                    oDetPromo = (ListM3PEncItems)serializador.Deserialize(stream);
                }
            }
            catch (Exception ex)
            {
                we7Trace.GetInstance.escribir(1, "ListM3PEncItems.cargarDesdeXML", "XML Error: " + xData.OuterXml);
                we7Trace.GetInstance.escribir(1, "ListM3PEncItems.cargarDesdeXML", ex.Message + " -- " + ex.InnerException);
                throw new Exception(ex.Message);
            }
            return oDetPromo;
        }
    }
}
