using System.Web.Http;

namespace Personas
{
    public static class WebApiConfig
    {
        public static void Register(HttpConfiguration config)
        {
            // Configuración y servicios de API web
            // Web API routes
            config.MapHttpAttributeRoutes();
            // XML responses use XmlSerializer instead of DataContractSerializer, so returned types
            // need public members and a parameterless constructor.
            config.Formatters.XmlFormatter.UseXmlSerializer = true;
            config.Routes.MapHttpRoute(
                name: "DefaultApi",
                routeTemplate: "api/{controller}/{id}",
                defaults: new { id = RouteParameter.Optional }
            );
        }
    }
}
