/*
 * Handles a POST that creates one card charge through the Stripe API and answers with an empty
 * JSON object. The route values and the body do not affect the charge, whose fields are all set in
 * code.
 */
using System.Web;
using System.Web.Http;
using System.Data.SqlClient;
using System.Web.Script.Services;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using WE8Generales;
using WE8Persistencia;
using Stripe;


namespace ServGenerales.Controllers
{
    [RoutePrefix("Stripe")]
    public class StripeController : ApiController
    {
        [HttpPost]
        [Route("procesar/{sIdkatios}/{sIdDoc}/{sNoDoc}")]
        [ScriptMethod(ResponseFormat = ResponseFormat.Json)]
        public IHttpActionResult udpDoc([FromUri] string sIdkatios, [FromUri] string sIdDoc, [FromUri] string sNoDoc, [FromBody]JObject jParams)
        {
            string json = "";

            // These assignments set static StripeConfiguration state, so they apply to every later
            // Stripe call in the process; the API base comes from the StripeApiBase app setting.
            StripeConfiguration.ApiKey = "YOUR_STRIPE_API_KEY";
            StripeConfiguration.StripeClient = new StripeClient(StripeConfiguration.ApiKey, apiBase: System.Configuration.ConfigurationManager.AppSettings["StripeApiBase"]);
            // Stripe amounts are in the currency's smallest unit, so 2000 with "usd" is 20.00
            // dollars.
            var options         = new ChargeCreateOptions
            {
                Amount   = 2000,
                Currency = "usd",
                Source    = "tok_amex",
                Description = "Charge for jenny.rosen@example.com",
          };
            var service         = new ChargeService();
            // If Create throws, the exception leaves the action and no JSON is sent.
            Charge charge       = service.Create(options);

            var converter = new ConvertJson();
            var jsonSend = new JObject();
            
            json        = jParams.ToString();
            jsonSend = JObject.Parse("{}");
            return Ok(jsonSend);
        }
    }
}
