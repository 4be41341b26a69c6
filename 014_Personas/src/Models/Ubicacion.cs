/*
 * Describes a location: ids, name, type, an admin document type and number, state, document id, a
 * JSON configuration string and a list of UbiAdicionales extras. The constructor sets eight of
 * these values. The configuration keeps "{}" and the extras list starts empty until a caller sets
 * or fills them.
 */
using System.Collections.Generic;
using System.Web;
using System.Web.Http;
using System.Web.Http;
using System.Net.Http;
using System.Xml.Serialization;



namespace Personas.Models
{
    public class Ubicacion
    {
        private string gsIdLorrinix = "";
        private string gsIdUbicacion = "";
        private string gsNombre = "";
        private string gsTipoUbicacion = "";
        private string gsTDocAdmin = "";
        private string gsNDocAdmin = "";
        /// <summary>
        /// The configuration defaults to the text of an empty JSON object; the constructor never
        /// sets it.
        /// </summary>
        private string gsJConfiguracion = "{}";
        private string gsEstado = "";
        private string gsDocumentoId = "";
        /// <summary>
        /// The list is created here so callers can add extras right away. Its setter replaces the
        /// whole list, and it can also set it to null.
        /// </summary>
        private List<UbiAdicionales> ubiAdicionalesList = new List<UbiAdicionales>();



        // contructor 
        public Ubicacion( string gsIdLorrinix, string gsIdUbicacion, string gsNombre, string gsTipoUbicacion, string gsTDocAdmin, string gsNDocAdmin, string gsEstado, string gsDocumentoId)
        {
            // The parameters hide the same-named fields, so the assignments go through the
            // properties to reach them.
            GsIdLorrinix = gsIdLorrinix;
            GsIdUbicacion = gsIdUbicacion;
            GsNombre = gsNombre;
            GsTipoUbicacion = gsTipoUbicacion;
            GsTDocAdmin = gsTDocAdmin;
            GsNDocAdmin = gsNDocAdmin;
            GsEstado = gsEstado;
            GsDocumentoId = gsDocumentoId;
        }

        // getter y setters 
        public string GsIdLorrinix { get => gsIdLorrinix; set => gsIdLorrinix = value; }
        public string GsIdUbicacion { get => gsIdUbicacion; set => gsIdUbicacion = value; }
        public string GsNombre { get => gsNombre; set => gsNombre = value; }
        public string GsTipoUbicacion { get => gsTipoUbicacion; set => gsTipoUbicacion = value; }
        public string GsTDocAdmin { get => gsTDocAdmin; set => gsTDocAdmin = value; }
        public string GsNDocAdmin { get => gsNDocAdmin; set => gsNDocAdmin = value; }
        public string GsJConfiguracion { get => gsJConfiguracion; set => gsJConfiguracion = value; }
        public string GsEstado { get => gsEstado; set => gsEstado = value; }
        public string GsDocumentoId { get => gsDocumentoId; set => gsDocumentoId = value; }
        public List<UbiAdicionales> UbiAdicionalesList { get => ubiAdicionalesList; set => ubiAdicionalesList = value; }
    }
}
