/*
 * Starts Web API routing when the application starts. Each CORS preflight OPTIONS request is
 * answered here with the allowed methods and headers, and its response is ended at once.
 */
using System;
using System.Web;
using System.Web.Http;
using System.Web.Routing;

namespace Prestamos
{
    public class WebApiApplication : System.Web.HttpApplication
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
                // Ending the response stops the pipeline here, so no Web API controller ever sees
                // the OPTIONS request.
                HttpContext.Current.Response.End();
            }
        }
    }
}
