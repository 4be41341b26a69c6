using System.Xml;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;

namespace ServGenerales.Models
{
    /// <summary>
    /// The JSON envelope of a service answer: a code, a message, a description and the data, which
    /// is kept as JSON text.
    /// </summary>
    public class JSonResponse
    {
        public string Codigo { get; set; }
        public string Mensaje { get; set; }
        public string Descripcion { get; set; }
        public string Data { get; set; }

        /// <summary>
        /// One JSON member with a string value: "name":"value".
        /// </summary>
        public static string getJSon(string sNombre, string sValor)
        {
            return JsonConvert.ToString(sNombre) + ":" + JsonConvert.ToString(sValor);
        }

        /// <summary>
        /// One JSON member whose value is the JSON text given: "name":[...].
        /// </summary>
        public static string getJSonHijos(string sNombre, string sHijos)
        {
            return JsonConvert.ToString(sNombre) + ":" + sHijos;
        }

        /// <summary>
        /// Takes the code and description of a RESPUESTA/ERROR, RESPUESTA/DESCRIPCION answer.
        /// </summary>
        public void getRespuestafromXML(XmlDocument xRespuesta)
        {
            XmlNode xError = xRespuesta.SelectSingleNode("RESPUESTA/ERROR");
            XmlNode xDescripcion = xRespuesta.SelectSingleNode("RESPUESTA/DESCRIPCION");
            Codigo = xError == null ? "0" : xError.InnerText;
            Descripcion = xDescripcion == null ? "" : xDescripcion.InnerText;
            Mensaje = Descripcion;
        }

        public string toJSon()
        {
            JObject jRespuesta = new JObject();
            jRespuesta["Codigo"] = Codigo;
            jRespuesta["Mensaje"] = Mensaje;
            jRespuesta["Descripcion"] = Descripcion;
            jRespuesta["Data"] = string.IsNullOrEmpty(Data) ? null : JToken.Parse(Data);
            return jRespuesta.ToString(Newtonsoft.Json.Formatting.None);
        }
    }
}
