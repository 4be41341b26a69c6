/*
 * Boots Web API by running WebApiConfig.Register once at start. It also answers every CORS
 * preflight OPTIONS request itself, replying with the allowed methods and headers.
 */
using System;
using System.Web;
using System.Web.Http;


namespace Personas
{
    public class WebApiApplication : System.Web.HttpApplication
    {
        protected void Application_Start()
        {
            GlobalConfiguration.Configure(WebApiConfig.Register);
        }

        protected void Application_BeginRequest(object sender, EventArgs e)
            // Se agrega esta función para que funcione el CORS, para aceptar requests cross domain 
        {
            if (HttpContext.Current.Request.HttpMethod == "OPTIONS")
            {
                HttpContext.Current.Response.AddHeader("Access-Control-Allow-Methods", "GET, POST, PUT, DELETE");
                HttpContext.Current.Response.AddHeader("Access-Control-Allow-Headers", "Content-Type, Accept");
                // Ending here stops the pipeline, so preflight requests never reach routing or a
                // controller.
                HttpContext.Current.Response.End();
            }
        }
    }
}
