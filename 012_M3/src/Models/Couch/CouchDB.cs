/*
 * Holds the _id and _rev fields every CouchDB document carries.
 */
using System.Web;


namespace M3.Models.Couch
{
    public class CouchDB
    {
        public string _id { get; set; }
        public string _rev{ get; set; }
    }
}
