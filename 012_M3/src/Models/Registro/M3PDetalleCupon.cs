/*
 * Requests coupons: m3_generate_cupon creates Cantidad detail coupons under the header IdCupon;
 * the XML root is M3DetCupones.
 */
using Newtonsoft.Json;
using System.Xml.Serialization;

namespace M3.Models.Registro
{
    [XmlRoot("M3DetCupones")]
    public class M3PDetalleCupon
    {

        [XmlAttribute("IdCupon")]
        [JsonProperty(PropertyName = "IdCupon")]
        public string IdCupon { get; set; }

        [XmlAttribute("Cantidad")]
        [JsonProperty(PropertyName = "Cantidad")]
        public int Cantidad { get; set; }


    }
}
