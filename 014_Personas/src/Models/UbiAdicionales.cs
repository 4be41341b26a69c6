/*
 * Stores four strings behind get/set properties. The fields start as empty strings, but the
 * constructor overwrites all four with its arguments, so a null argument leaves that value null.
 */
using System.Web;
using System.Web.Http;
using System.Web.Http;
using System.Net.Http;
using System.Xml.Serialization;



namespace Personas.Models
{
    /// <summary>
    /// One extra attribute and value attached to a location identified by IdLorrinix and
    /// IdUbicacion.
    /// </summary>
    public class UbiAdicionales
    {
        private string gsIdLorrinix = "";
        private string gsIdUbicacion = "";
        private string gsAtributo = "";
        private string gsValor = "";




        // contructor 
        public UbiAdicionales(string gsIdLorrinix, string gsIdUbicacion, string gsAtributo, string gsValor)
        {
            // The parameters share the fields' names and hide them. Assigning through the
            // capitalized properties is what reaches the fields, whereas writing gsIdLorrinix =
            // gsIdLorrinix would only reassign the parameter.
            GsIdLorrinix = gsIdLorrinix;
            GsIdUbicacion = gsIdUbicacion;
            GsAtributo = gsAtributo;
            GsValor = gsValor;
        }

        // getter y setters 
        public string GsIdLorrinix { get => gsIdLorrinix; set => gsIdLorrinix = value; }
        public string GsIdUbicacion { get => gsIdUbicacion; set => gsIdUbicacion = value; }
        public string GsAtributo { get => gsAtributo; set => gsAtributo = value; }
        public string GsValor { get => gsValor; set => gsValor = value; }



    }
}
