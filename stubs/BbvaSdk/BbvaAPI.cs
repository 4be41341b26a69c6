// Stand-in for the BBVA card-payment SDK, which no registry serves. It reaches no payment
// service: charges are kept in this process and stay unpaid.
using System;
using System.Collections.Generic;
using Bbva.Entities.Request;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;

namespace Bbva
{
    public class BbvaAPI
    {
        public BbvaAPI(string apiKey, string merchantId, bool production)
        {
            if (string.IsNullOrEmpty(apiKey) || string.IsNullOrEmpty(merchantId))
                throw new ArgumentException("apiKey and merchantId are required");
            ChargeService = new ChargeService(merchantId);
        }

        public ChargeService ChargeService { get; private set; }
    }

    public class ChargeService
    {
        private static readonly Dictionary<string, JObject> charges = new Dictionary<string, JObject>();
        private readonly string merchantId;

        internal ChargeService(string merchantId) { this.merchantId = merchantId; }

        public string xCreate(List<IParameter> request)
        {
            if (request == null) throw new ArgumentNullException(nameof(request));
            var charge = new JObject();
            foreach (var p in request) charge[p.Name] = p.ToJson();
            charge["id"] = Guid.NewGuid().ToString("N");
            charge["merchant_id"] = merchantId;
            charge["status"] = "unpaid";
            charge["creation_date"] = DateTime.Now.ToString("s");
            // A 3-D Secure charge sends the buyer to the bank's page, which returns to redirect_url.
            if (charge["redirect_url"] != null)
                charge["payment_method"] = new JObject { ["type"] = "redirect", ["url"] = (string)charge["redirect_url"] + "?id=" + charge["id"] };
            lock (charges) charges[(string)charge["id"]] = charge;
            return charge.ToString(Formatting.None);
        }

        public string xGet(string id)
        {
            lock (charges)
                if (id != null && charges.TryGetValue(id, out var charge)) return charge.ToString(Formatting.None);
            throw new InvalidOperationException("The requested resource doesn't exist: " + id);
        }

        public Dictionary<string, object> Refund(string id, string description, decimal amount)
        {
            var charge = JObject.Parse(xGet(id));
            if ((string)charge["status"] != "completed")
                throw new InvalidOperationException("The charge " + id + " is not paid and can't be refunded");
            return new Dictionary<string, object> { { "id", Guid.NewGuid().ToString("N") }, { "charge_id", id }, { "description", description }, { "amount", amount }, { "status", "completed" } };
        }
    }
}

namespace Bbva.Entities.Request
{
    public interface IParameter
    {
        string Name { get; }
        JToken ToJson();
    }

    public class SingleParameter : IParameter
    {
        private readonly string value;
        public SingleParameter(string name, string value) { Name = name; this.value = value; }
        public string Name { get; private set; }
        public JToken ToJson() { return value; }
    }

    public class ParameterContainer : IParameter
    {
        private readonly List<IParameter> values = new List<IParameter>();
        public ParameterContainer(string name) { Name = name; }
        public string Name { get; private set; }
        public void AddValue(string name, string value) { values.Add(new SingleParameter(name, value)); }
        public void AddMultiValue(ParameterContainer container) { values.Add(container); }
        public JToken ToJson()
        {
            var o = new JObject();
            foreach (var p in values) o[p.Name] = p.ToJson();
            return o;
        }
    }
}
