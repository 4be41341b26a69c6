// Stand-in for the marketplace's request-signing library (Amazon.SellingPartnerAPIAA), which no
// registry serves. Login With Amazon: trades the refresh token for an access token at the
// credentials' Endpoint and puts it on the request as x-amz-access-token.
using System;
using Newtonsoft.Json.Linq;
using RestSharp;

namespace Amazon.SellingPartnerAPIAA
{
    public class LWAAuthorizationCredentials
    {
        public string ClientId { get; set; }
        public string ClientSecret { get; set; }
        public string RefreshToken { get; set; }
        public Uri Endpoint { get; set; }
    }

    public class LWAAuthorizationSigner
    {
        private const string AccessTokenHeaderName = "x-amz-access-token";

        private readonly LWAAuthorizationCredentials Credentials;

        public LWAAuthorizationSigner(LWAAuthorizationCredentials credentials)
        {
            Credentials = credentials;
        }

        public IRestRequest Sign(IRestRequest restRequest)
        {
            restRequest.AddHeader(AccessTokenHeaderName, GetAccessToken());
            return restRequest;
        }

        /// <summary>
        /// POSTs the refresh_token grant as JSON and returns access_token; a refused grant throws.
        /// </summary>
        private string GetAccessToken()
        {
            var client = new RestClient(Credentials.Endpoint.GetLeftPart(UriPartial.Authority));
            var request = new RestRequest(Credentials.Endpoint.AbsolutePath, Method.POST);
            JObject body = new JObject(
                new JProperty("grant_type", "refresh_token"),
                new JProperty("refresh_token", Credentials.RefreshToken),
                new JProperty("client_id", Credentials.ClientId),
                new JProperty("client_secret", Credentials.ClientSecret));
            request.AddParameter("application/json", body.ToString(), ParameterType.RequestBody);
            IRestResponse response = client.Execute(request);
            if (!response.IsSuccessful)
                throw new SystemException("Error getting LWA Access Token: " + response.StatusCode + " " + response.Content);
            return JObject.Parse(response.Content)["access_token"].ToString();
        }
    }
}
