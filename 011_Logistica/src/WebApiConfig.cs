/*
 * Turns on the Route attributes of controllers such as LogisticaController and adds the
 * conventional api/{controller}/{id} route, where id may be omitted.
 */
using System.Web;
using System.Web.Http;

namespace Logistica
{
    public static class WebApiConfig
    {
        public static void Register(HttpConfiguration config)
        {
            // Rutas de API web
            config.MapHttpAttributeRoutes();

            config.Routes.MapHttpRoute(
                name: "DefaultApi",
                routeTemplate: "api/{controller}/{id}",
                defaults: new { id = RouteParameter.Optional }
            );
        }
    }
}
