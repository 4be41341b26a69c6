using System;
using ServGenerales;


namespace fenvaLioWin.Clases
{
    public class ValidarClave
    {
        public string ValidacionClave(string sClave1, string sClave2, string sPersona)
        {
            try
            {
                Codec oCodec = new Codec();
                Encripcion oencripcion = new Encripcion();
                string sClave2Dec = oCodec.DecryptStringAES(sClave1);
                string sClave2temp = oencripcion.Encrypt(sClave2Dec, "ENCRYPTION_KEY_PLACEHOLDER");
                if (sClave2 == sClave2temp)
                {   
                    return sPersona.ToUpper();             
                }

            }
            catch (Exception)
            {


            }
            return "";

        }
    }
}
