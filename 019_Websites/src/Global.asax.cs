/*
 * Registers the Web API configuration at startup and answers every OPTIONS request before routing,
 * adding the allowed methods and headers and ending the response.
 */
using System;
using System.Web;
using System.Web.Http;

namespace Websites
{
    public class WebApiApplication : System.Web.HttpApplication
    {
        protected void Application_Start()
        {
            GlobalConfiguration.Configure(WebApiConfig.Register);
        }

        protected void Application_BeginRequest(object sender, EventArgs e)
        {
            // Only OPTIONS requests are cut short here, so Web API controllers never see them;
            // other verbs pass on to routing untouched.
            if (HttpContext.Current.Request.HttpMethod == "OPTIONS")
            {
                HttpContext.Current.Response.AddHeader("Access-Control-Allow-Methods", "GET, POST, PUT, DELETE");
                HttpContext.Current.Response.AddHeader("Access-Control-Allow-Headers", "Content-Type, Accept");
                HttpContext.Current.Response.End();
            }
        }
    }
}
