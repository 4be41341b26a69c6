/*
 * Starts the Web API through WebApiConfig.Register, and answers CORS preflight OPTIONS requests
 * before any routing happens.
 */
using System;
using System.Web;
using System.Web.Http;

namespace ServGenerales
{
    public class WebApiApplication : HttpApplication
    {
        protected void Application_Start()
        {
            GlobalConfiguration.Configure(WebApiConfig.Register);
        }

        protected void Application_BeginRequest(Object sender, EventArgs e)
        {
            if (HttpContext.Current.Request.HttpMethod == "OPTIONS")
            {
                HttpContext.Current.Response.AddHeader("Access-Control-Allow-Methods", "GET, POST, PUT, DELETE");
                HttpContext.Current.Response.AddHeader("Access-Control-Allow-Headers", "Content-Type, Accept");
                // Ending the response here stops the pipeline, so OPTIONS requests never reach a
                // controller.
                HttpContext.Current.Response.End();
            }
        }
    }
}
