/*
 * Declares an empty class that has only a parameterless constructor.
 */
using System.Web;

namespace ServGenerales.Negocio
{
    public class RNHuella
    {
        public RNHuella()
        { }
    }
}
