using System;
using System.Net.Http;
using System.Net.Http.Headers;
using System.Text;

namespace M3.Negocio
{
    /// <summary>
    /// Connection to the document database (CouchDB's HTTP API; pouchdb-server serves it here).
    /// The url may carry the credentials as user:password@host; they go in every request of Client.
    /// </summary>
    public class RNM3Couch
    {
        /// <summary>Database that holds the shopping carts of the points of sale.</summary>
        private const string sNameCouchDBCarritos = "carritos";

        public HttpClient Client { get; private set; }
        public string Username { get; private set; }
        public string Password { get; private set; }

        public RNM3Couch(string sUrl)
        {
            UriBuilder oUri = new UriBuilder(sUrl);
            Username = Uri.UnescapeDataString(oUri.UserName);
            Password = Uri.UnescapeDataString(oUri.Password);
            oUri.UserName = "";
            oUri.Password = "";

            Client = new HttpClient();
            Client.BaseAddress = oUri.Uri;
            Client.DefaultRequestHeaders.Accept.Add(new MediaTypeWithQualityHeaderValue("application/json"));
            if (Username != "")
            {
                Client.DefaultRequestHeaders.Authorization = new AuthenticationHeaderValue("Basic",
                    Convert.ToBase64String(Encoding.UTF8.GetBytes(Username + ":" + Password)));
            }
        }

        /// <summary>Id of the cart document that a person keeps at a location and hub.</summary>
        public string GetKeyCarritoCompras(string sIdkatios, string sTDoc, string sNDoc, string sUbicacion, string sHub)
        {
            return sIdkatios + "?CARRITO?" + sTDoc + "?" + sNDoc + "?" + sUbicacion + "?" + sHub;
        }

        /// <summary>Deletes the cart document at its current revision; a missing cart is not an error.</summary>
        public void DeleteCarrito(string sIDDocument)
        {
            string sUrlDoc = "/" + sNameCouchDBCarritos + "/" + Uri.EscapeDataString(sIDDocument);
            HttpResponseMessage oResponse = Client.GetAsync(sUrlDoc).Result;
            if (!oResponse.IsSuccessStatusCode)
                return;
            string sRev = Newtonsoft.Json.Linq.JObject.Parse(oResponse.Content.ReadAsStringAsync().Result)["_rev"].ToString();
            Client.DeleteAsync(sUrlDoc + "?rev=" + Uri.EscapeDataString(sRev)).Wait();
        }
    }
}
