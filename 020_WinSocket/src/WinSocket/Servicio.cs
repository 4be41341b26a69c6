using System.Collections.Generic;
using System.Linq;

namespace WinSocket
{
    /// <summary>
    /// A message from the point-of-sale page: {"Servicio":{"operacion":"MPOS/x","parametros":{"parametro":[{"nombre":"...","valor":"..."}]}}}.
    /// </summary>
    public class Servicio
    {
        public string operacion { get; set; }
        public Parametros parametros { get; set; }

        /// <summary>Returns the parameter with that name, or null when the message has none.</summary>
        public Parametro encontrarParametro(string nombre)
        {
            return parametros?.parametro?.FirstOrDefault(p => p != null && p.nombre == nombre);
        }
    }

    public class Parametros
    {
        public List<Parametro> parametro { get; set; }
    }

    public class Parametro
    {
        public string nombre { get; set; }
        public string valor { get; set; }
    }
}
