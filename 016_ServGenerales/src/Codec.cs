using System;
using System.Configuration;
using System.Linq;
using System.IO;
using System.Security.Cryptography;
using System.Text;

namespace ServGenerales
{
    /// <summary>
    /// Opens what a client sent encrypted with AES (CBC, PKCS7, Base64 text), using the key of the
    /// ClaveAES setting, whose first 16 bytes are also the vector.
    /// </summary>
    public class Codec
    {
        public string DecryptStringAES(string sCifrado)
        {
            byte[] bClave = Encoding.UTF8.GetBytes(ConfigurationManager.AppSettings["ClaveAES"]);
            using (Aes oAes = Aes.Create())
            {
                oAes.Key = bClave;
                oAes.IV = bClave.Take(16).ToArray();
                using (ICryptoTransform oDescifrador = oAes.CreateDecryptor())
                using (StreamReader oLector = new StreamReader(new CryptoStream(new MemoryStream(Convert.FromBase64String(sCifrado)), oDescifrador, CryptoStreamMode.Read)))
                {
                    return oLector.ReadToEnd();
                }
            }
        }
    }
}
