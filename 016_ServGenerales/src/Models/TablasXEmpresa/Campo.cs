/*
 * Holds one cell value paired with its column name, both as strings.
 */
using System.Web;

namespace ServGenerales.Models.TablasXEmpresa
{
    public class Campo
    {
       public string valor { get; set; }
       public string columna { get; set; }
    }
}
