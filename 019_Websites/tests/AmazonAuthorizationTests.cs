using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Net;
using System.Threading;
using Amazon.Runtime.Internal.Auth;
using Newtonsoft.Json.Linq;
using RestSharp;
using Websites.Negocio;
using Xunit;
using Authorization = Websites.Negocio.Authorization;

namespace Websites.Tests
{
    public class AmazonAuthorizationTests
    {
        [Fact]
        public void SignsAListingCallWithTheAccessTokenAndTheAssumedRoleKeys()
        {
            List<string> lLlamadas = new List<string>();
            HttpListener oServidor = new HttpListener();
            oServidor.Prefixes.Add("http://127.0.0.1:18913/");
            oServidor.Start();
            Thread oHilo = new Thread(() =>
            {
                while (oServidor.IsListening)
                {
                    HttpListenerContext ctx;
                    try { ctx = oServidor.GetContext(); } catch { return; }
                    string sCuerpo = new StreamReader(ctx.Request.InputStream).ReadToEnd();
                    lLlamadas.Add(ctx.Request.Url.AbsolutePath + " " + ctx.Request.Headers["Authorization"] + " " + sCuerpo);
                    string sRespuesta = ctx.Request.Url.AbsolutePath == "/auth/o2/token"
                        ? "{\"access_token\":\"Atza|tok\",\"token_type\":\"bearer\",\"expires_in\":3600}"
                        : "<AssumeRoleResponse xmlns=\"https://sts.amazonaws.com/doc/2011-06-15/\"><AssumeRoleResult><Credentials>" +
                          "<AccessKeyId>ASIATEMP</AccessKeyId><SecretAccessKey>secretTemp</SecretAccessKey><SessionToken>sessionTok</SessionToken>" +
                          "<Expiration>2030-01-01T00:00:00Z</Expiration></Credentials><AssumedRoleUser><AssumedRoleId>AROA:ApiFenvalio</AssumedRoleId>" +
                          "<Arn>arn:aws:sts::1:assumed-role/sp/ApiFenvalio</Arn></AssumedRoleUser></AssumeRoleResult>" +
                          "<ResponseMetadata><RequestId>1</RequestId></ResponseMetadata></AssumeRoleResponse>";
                    byte[] aBytes = System.Text.Encoding.UTF8.GetBytes(sRespuesta);
                    ctx.Response.ContentType = sRespuesta.StartsWith("{") ? "application/json" : "text/xml";
                    ctx.Response.OutputStream.Write(aBytes, 0, aBytes.Length);
                    ctx.Response.Close();
                }
            });
            oHilo.Start();
            Environment.SetEnvironmentVariable("AWS_ENDPOINT_URL_STS", "http://127.0.0.1:18913/");
            try
            {
                Authorization oAutorizacion = new Authorization(JObject.Parse(
                    "{\"ClientId\":\"app1\",\"ClientSecret\":\"s1\",\"refreshToken\":\"Atzr|ref\",\"RoleArn\":\"arn:aws:iam::1:role/sp\",\"UserKey\":\"AKIAUSER\",\"UserSecret\":\"userSecret\"}"));
                IRestRequest oRequest = new RestRequest("/listings/2021-08-01/items/SELLER1/SKU1", Method.GET);
                oRequest.AddQueryParameter("marketplaceIds", "A1AM78C64UM0Y8");
                oRequest.AddQueryParameter("includedData", "summaries, attributes");

                oRequest = oAutorizacion.SignWithAccessToken(oRequest);
                oRequest = oAutorizacion.SignWithSTSKeysAndSecurityTokenn(oRequest, "sellingpartnerapi-na.amazon.com");

                Assert.Contains(lLlamadas, s => s.StartsWith("/auth/o2/token ") && s.Contains("\"refresh_token\": \"Atzr|ref\"") && s.Contains("\"client_id\": \"app1\""));
                Assert.Contains(lLlamadas, s => s.Contains("Credential=AKIAUSER/") && s.Contains("Action=AssumeRole") && s.Contains("RoleSessionName=ApiFenvalio") && s.Contains("DurationSeconds=950"));
                Dictionary<string, string> dHeaders = new Dictionary<string, string>();
                foreach (Parameter p in oRequest.Parameters)
                    if (p.Type == ParameterType.HttpHeader) dHeaders[p.Name] = p.Value.ToString();
                Assert.Equal("Atza|tok", dHeaders["x-amz-access-token"]);
                Assert.Equal("sessionTok", dHeaders["x-amz-security-token"]);

                string sFecha = dHeaders["x-amz-date"];
                string sCanonica = "GET\n/listings/2021-08-01/items/SELLER1/SKU1\n" +
                    "includedData=summaries%2C%20attributes&marketplaceIds=A1AM78C64UM0Y8\n" +
                    "host:sellingpartnerapi-na.amazon.com\nx-amz-access-token:Atza|tok\nx-amz-date:" + sFecha + "\nx-amz-security-token:sessionTok\n\n" +
                    "host;x-amz-access-token;x-amz-date;x-amz-security-token\n" +
                    "e3b0c44298fc1c149afbf4c8996fb92427ae41e4649b934ca495991b7852b855";
                DateTime dFirma = DateTime.ParseExact(sFecha, "yyyyMMdd'T'HHmmss'Z'", CultureInfo.InvariantCulture, DateTimeStyles.AdjustToUniversal | DateTimeStyles.AssumeUniversal);
                string sFirma = AWS4Signer.ComputeSignature("ASIATEMP", "secretTemp", "us-east-1", dFirma, "execute-api",
                    "host;x-amz-access-token;x-amz-date;x-amz-security-token", sCanonica).Signature;
                Assert.Equal("AWS4-HMAC-SHA256 Credential=ASIATEMP/" + sFecha.Substring(0, 8) + "/us-east-1/execute-api/aws4_request, " +
                    "SignedHeaders=host;x-amz-access-token;x-amz-date;x-amz-security-token, Signature=" + sFirma, dHeaders["Authorization"]);
            }
            finally
            {
                Environment.SetEnvironmentVariable("AWS_ENDPOINT_URL_STS", null);
                oServidor.Stop();
            }
        }
    }
}
