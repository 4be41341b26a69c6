namespace ServGenerales
{
    /// <summary>
    /// PrisaDex's encryption (PrisaDex.Encripcion), reached through an instance as its C# callers
    /// use it.
    /// </summary>
    public class Encripcion
    {
        public string Encrypt(string sTexto, string sClave)
        {
            return PrisaDex.Encripcion.Encrypt(sTexto, sClave);
        }
    }
}
