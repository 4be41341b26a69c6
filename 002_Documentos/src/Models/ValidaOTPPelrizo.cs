/*
 * Carries an OTP identifier and the code to check; Json.NET serializes every public property in
 * opt-out mode.
 */
using System.Web;
using Newtonsoft.Json;

namespace Documentos.Models
{
    [JsonObject(MemberSerialization.OptOut)]
    public class ValidaOTPPelrizo
    {
        public string IdOtp { get; set; }
        public string NumeroOtp { get; set; }
    }
}
