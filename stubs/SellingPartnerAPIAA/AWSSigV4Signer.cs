// Stand-in for the marketplace's request-signing library (Amazon.SellingPartnerAPIAA), which no
// registry serves. Signs a RestSharp request with AWS Signature Version 4 (service execute-api):
// adds x-amz-date, host and Authorization headers.
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using System.Security.Cryptography;
using System.Text;
using RestSharp;

namespace Amazon.SellingPartnerAPIAA
{
    public class AWSAuthenticationCredentials
    {
        public string AccessKeyId { get; set; }
        public string SecretKey { get; set; }
        public string Region { get; set; }
    }

    public class AWSSigV4Signer
    {
        private const string Algorithm = "AWS4-HMAC-SHA256";
        private const string ServiceName = "execute-api";

        private readonly AWSAuthenticationCredentials Credentials;

        public AWSSigV4Signer(AWSAuthenticationCredentials credentials)
        {
            Credentials = credentials;
        }

        public IRestRequest Sign(IRestRequest request, string host)
        {
            DateTime now = DateTime.UtcNow;
            string amzDate = now.ToString("yyyyMMdd'T'HHmmss'Z'", CultureInfo.InvariantCulture);
            string date = now.ToString("yyyyMMdd", CultureInfo.InvariantCulture);
            request.AddOrUpdateParameter("x-amz-date", amzDate, ParameterType.HttpHeader);
            request.AddOrUpdateParameter("host", host, ParameterType.HttpHeader);

            SortedDictionary<string, string> headers = new SortedDictionary<string, string>(StringComparer.Ordinal);
            foreach (Parameter p in request.Parameters.Where(p => p.Type == ParameterType.HttpHeader))
                headers[p.Name.ToLowerInvariant()] = TrimHeader(Convert.ToString(p.Value, CultureInfo.InvariantCulture));
            string signedHeaders = string.Join(";", headers.Keys);

            string canonicalRequest = string.Join("\n",
                request.Method.ToString().ToUpperInvariant(),
                CanonicalUri(request),
                CanonicalQuery(request),
                string.Concat(headers.Select(h => h.Key + ":" + h.Value + "\n")),
                signedHeaders,
                Hex(Sha256(Encoding.UTF8.GetBytes(Body(request)))));

            string scope = date + "/" + Credentials.Region + "/" + ServiceName + "/aws4_request";
            string stringToSign = Algorithm + "\n" + amzDate + "\n" + scope + "\n" + Hex(Sha256(Encoding.UTF8.GetBytes(canonicalRequest)));

            byte[] key = Hmac(Encoding.UTF8.GetBytes("AWS4" + Credentials.SecretKey), date);
            key = Hmac(key, Credentials.Region);
            key = Hmac(key, ServiceName);
            key = Hmac(key, "aws4_request");
            string signature = Hex(Hmac(key, stringToSign));

            request.AddOrUpdateParameter("Authorization", Algorithm + " Credential=" + Credentials.AccessKeyId + "/" + scope
                + ", SignedHeaders=" + signedHeaders + ", Signature=" + signature, ParameterType.HttpHeader);
            return request;
        }

        private static string TrimHeader(string value)
        {
            // Header values are trimmed and inner runs of spaces collapse to one.
            return System.Text.RegularExpressions.Regex.Replace((value ?? "").Trim(), " +", " ");
        }

        private static string CanonicalUri(IRestRequest request)
        {
            string resource = request.Resource ?? "";
            foreach (Parameter p in request.Parameters.Where(p => p.Type == ParameterType.UrlSegment))
                resource = resource.Replace("{" + p.Name + "}", Convert.ToString(p.Value, CultureInfo.InvariantCulture));
            resource = resource.Split('?')[0];
            if (!resource.StartsWith("/")) resource = "/" + resource;
            return string.Join("/", resource.Split('/').Select(s => Encode(Uri.UnescapeDataString(s))));
        }

        private static string CanonicalQuery(IRestRequest request)
        {
            IEnumerable<Parameter> query = request.Parameters.Where(p => p.Type == ParameterType.QueryString
                || p.Type == ParameterType.QueryStringWithoutEncode
                || (p.Type == ParameterType.GetOrPost && request.Method == Method.GET));
            return string.Join("&", query
                .Select(p => Encode(p.Name) + "=" + Encode(Convert.ToString(p.Value, CultureInfo.InvariantCulture)))
                .OrderBy(s => s, StringComparer.Ordinal));
        }

        private static string Body(IRestRequest request)
        {
            Parameter body = request.Parameters.FirstOrDefault(p => p.Type == ParameterType.RequestBody);
            return body == null || body.Value == null ? "" : body.Value.ToString();
        }

        /// <summary>RFC 3986 encoding: every byte but A-Z a-z 0-9 - _ . ~ becomes %XX.</summary>
        private static string Encode(string value)
        {
            StringBuilder sb = new StringBuilder();
            foreach (byte b in Encoding.UTF8.GetBytes(value ?? ""))
            {
                char c = (char)b;
                if ((c >= 'A' && c <= 'Z') || (c >= 'a' && c <= 'z') || (c >= '0' && c <= '9') || c == '-' || c == '_' || c == '.' || c == '~')
                    sb.Append(c);
                else
                    sb.Append('%').Append(b.ToString("X2"));
            }
            return sb.ToString();
        }

        private static byte[] Sha256(byte[] data)
        {
            using (SHA256 sha = SHA256.Create()) return sha.ComputeHash(data);
        }

        private static byte[] Hmac(byte[] key, string data)
        {
            using (HMACSHA256 h = new HMACSHA256(key)) return h.ComputeHash(Encoding.UTF8.GetBytes(data));
        }

        private static string Hex(byte[] data)
        {
            return string.Concat(data.Select(b => b.ToString("x2")));
        }
    }
}
