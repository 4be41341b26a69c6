/*
 * Describes a table with its column definitions, group, total record count, description and name.
 * Its rows are kept as a JSON array. The previous-name fallback works the same as in Columna.
 */
using System.Collections.Generic;
using System.Web;
using Newtonsoft.Json.Linq;

namespace ServGenerales.Models.TablasXEmpresa
{
    public class TablaXEmpresa
    {
        public List<Columna> columnas { get; set; }
        public int grupo { get; set; }
        public int totalRegistros { get; set; }
        public string descripcion { get; set; }
        public string nombre { get; set; }
        public JArray registros { get; set; }
        public string oldNombre { get; set; }


        /// <summary>
        /// Scans every column and keeps the last exact, case-sensitive name match. It returns null
        /// when nothing matches and throws if columnas is null.
        /// </summary>
        public Columna getColumn(string columna)
        {
            Columna column = null;
            foreach (var item in this.columnas)
            {
                if (item.nombre == columna)
                {
                    column = item;
                }
            }
            return column;
        }

        public string getOldNombre()
        {
            if (oldNombre == null || oldNombre == string.Empty)
                return this.nombre;
            else return this.oldNombre;
        }
    }
}
