/*
 * Describes a table column by name, order and data type, plus an optional previous name.
 */
using System.Web;

namespace ServGenerales.Models.TablasXEmpresa
{
    public class Columna
    {
		public string nombre { get; set; }
        public int orden { get; set; }
        public string tipoDato { get; set; }
        public string oldNombre { get; set; }

        /// <summary>
        /// Returns nombre when oldNombre is null or empty, and otherwise returns oldNombre.
        /// </summary>
        public string getOldNombre()
        {
            if (oldNombre == null || oldNombre == string.Empty)
                return this.nombre;
            else return this.oldNombre;
        }

        public void setOldNombre(string oldNombre)
        {
            this.oldNombre = oldNombre;

        }

    }
}
