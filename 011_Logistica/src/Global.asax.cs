/*
 * Registers the Web API routes through WebApiConfig.Register once, when the application starts.
 */
using System.Web;
using System.Web.Http;
using System.Web.Routing;

namespace Logistica
{
    public class WebApiApplication : System.Web.HttpApplication
    {
        protected void Application_Start()
        {
            GlobalConfiguration.Configure(WebApiConfig.Register);
        }
    }
}
