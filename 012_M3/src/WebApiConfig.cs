using System.Web.Http;

namespace M3
{
    public static class WebApiConfig
    {
        public static void Register(HttpConfiguration config)
        {
            // Configuración y servicios de API web
            // Only this app's controllers: the web apps whose libraries M3 uses (ServGenerales,
            // Personas, ...) lie in its bin too, and a controller name met twice (CRUD/Crud) drops
            // the routes of both.
            config.Services.Replace(typeof(System.Web.Http.Dispatcher.IHttpControllerTypeResolver),
                new System.Web.Http.Dispatcher.DefaultHttpControllerTypeResolver(t => t != null && t.IsClass && t.IsVisible && !t.IsAbstract
                    && typeof(System.Web.Http.Controllers.IHttpController).IsAssignableFrom(t)
                    && t.Name.EndsWith("Controller", System.StringComparison.OrdinalIgnoreCase)
                    && t.Assembly == typeof(WebApiConfig).Assembly));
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
