namespace ServGenerales
{
    /// <summary>
    /// WE8Generales.Encripcion (PrisaDex's encryption through an instance) under the name that
    /// WinSocket's classes reach through ServGenerales.
    /// </summary>
    public class Encripcion : WE8Generales.Encripcion
    {
    }
}
