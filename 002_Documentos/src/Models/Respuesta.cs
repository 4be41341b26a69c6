/*
 * Pairs a numeric result code with its text description.
 */
using System.Web;

namespace Documentos.Models
{
    public class Respuesta
    {
        public  long Codigo { get; set; }
        public string Descripcion { get; set; }
    }
}
