using System;
using ServGenerales;

namespace fenvaLioWin.Clases
{
    class VerificarClave
    {
        public string TraducirClave(string sClave)
        {
            try
            {
                Encripcion oencripcion = new Encripcion();
                string sClave2temp = oencripcion.Encrypt(sClave, "ENCRYPTION_KEY_PLACEHOLDER");
                return sClave2temp;
            }
            catch (Exception)
            {
                return "";
            }
        }

    }


}
