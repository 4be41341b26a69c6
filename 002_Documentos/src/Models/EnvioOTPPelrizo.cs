/*
 * Carries the mobile number, identification and email for an OTP send; Json.NET serializes every
 * public property in opt-out mode.
 */
using System.Web;
using Newtonsoft.Json;

namespace Documentos.Models
{
    [JsonObject(MemberSerialization.OptOut)]
    public class EnvioOTPPelrizo
    {
        public string NumeroCelular { get; set; }
        public string Identificacion { get; set; }

        public string Correo { get; set; }
    }
}
