/*
 * Registers Web API routing at startup and answers browser CORS preflight OPTIONS requests before
 * routing sees them.
 */
using System;
using System.Web;
using System.Web.Http;

namespace M3
{
    public class WebApiApplication : System.Web.HttpApplication
    {
        protected void Application_Start()
        {
            GlobalConfiguration.Configure(WebApiConfig.Register);
        }

        protected void Application_BeginRequest(object sender, EventArgs e)
        {
            if (HttpContext.Current.Request.HttpMethod == "OPTIONS")
            {
                //These headers are handling the "pre-flight" OPTIONS call sent by the browser
                HttpContext.Current.Response.AddHeader("Access-Control-Allow-Methods", "GET, POST, PUT, DELETE");
                HttpContext.Current.Response.AddHeader("Access-Control-Allow-Headers", "Content-Type, Accept");
                // Ending the response here returns only the headers, so OPTIONS requests never
                // reach a controller.
                HttpContext.Current.Response.End();
            }
        }
    }
}
