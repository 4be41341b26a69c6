/*
 * Turns XML request documents into calls on a BbvaAPI client's ChargeService and turns the replies
 * back into XmlDocument objects. Each public method reads credentials and a production flag,
 * builds a client, calls get, create or refund, and wraps the reply under a named root element.
 * crearArchivoRequest and GetCustomer map fixed child element names of the request's root to a
 * list of parameters, with the customer and its nested address added last. Exceptions inside the
 * public methods' try blocks become a RESPUESTA document with error code 20001 and the escaped
 * message, so failures come back as XML instead of as an exception.
 */
using System.Collections.Generic;
using System.Globalization;
using System.Security;
using System.Xml;
using Newtonsoft.Json;
using Bbva.Entities.Request;

namespace Bbva
{
    public class BbvaIntegracion
    {
        private readonly string gsIdkatios;

        public BbvaIntegracion(string sIdKatios)
        {
            gsIdkatios = sIdKatios;
        }

        /// <summary>
        /// Looks up one charge by its id with the given credentials; bProduccionON goes straight to
        /// the BbvaAPI constructor and defaults to false.
        /// </summary>
        public XmlDocument VerificarPagoTarjeta(string IdPagoTarjeta,string ApiKey,string MerchantId, bool bProduccionON = false)
        {
            var rptNode = new XmlDocument();
            try
            {
                var BBVA = new BbvaAPI(ApiKey,MerchantId, bProduccionON);
                var chargeDic = BBVA.ChargeService.xGet(IdPagoTarjeta);
                // xGet's result is JSON text; DeserializeXNode places it under a RespVerificaPago
                // root so it loads as one XML document whatever the JSON's top-level keys are.
                rptNode.LoadXml(JsonConvert.DeserializeXNode(chargeDic,"RespVerificaPago").ToString());
            }
            catch (System.Exception ex)
            {
                rptNode = new XmlDocument();
                // SecurityElement.Escape replaces <, >, &, quotes and apostrophes in the message,
                // so text such as "a < b" becomes "a &lt; b" and cannot break the literal markup
                // passed to LoadXml.
                rptNode.LoadXml("<RESPUESTA><ERROR>20001</ERROR><DESCRIPCION>ERROR NO CONTROLADO EN VerificarPagoTarjeta | " + SecurityElement.Escape(ex.Message) + "</DESCRIPCION></RESPUESTA>");
            }

            return rptNode;
        }

        /// <summary>
        /// Each name is looked up with SelectSingleNode as a direct child of the root element. A
        /// missing required child makes InnerText throw on null, and the catch turns that into a
        /// null return instead of an exception. All values are trimmed strings, so no type
        /// conversion happens here.
        /// </summary>
        public List<IParameter> crearArchivoRequest(XmlDocument xDocRequestParams)
        {
            //Request
            try
            {
                // Required top-level fields, added in this fixed order.
                var requestBody = new List<IParameter>
              {
                  new SingleParameter("affiliation_bbva", xDocRequestParams.DocumentElement.SelectSingleNode("affiliation_bbva").InnerText.Trim()),
                  new SingleParameter("amount", xDocRequestParams.DocumentElement.SelectSingleNode("amount").InnerText.Trim()),
                  new SingleParameter("description", xDocRequestParams.DocumentElement.SelectSingleNode("description").InnerText.Trim()),
                  new SingleParameter("currency", xDocRequestParams.DocumentElement.SelectSingleNode("currency").InnerText.Trim()),
                  new SingleParameter("order_id", xDocRequestParams.DocumentElement.SelectSingleNode("order_id").InnerText.Trim()),
                  new SingleParameter("use_3d_secure", xDocRequestParams.DocumentElement.SelectSingleNode("use_3d_secure").InnerText.Trim()),
                  new SingleParameter("redirect_url", xDocRequestParams.DocumentElement.SelectSingleNode("redirect_url").InnerText.Trim()),
              };

                // The payment plan is optional as a whole, but once PaymentPlan exists its
                // payments and payments_type children are required and deferred_months is
                // optional.
                if (xDocRequestParams.DocumentElement.SelectSingleNode("PaymentPlan") != null)
                {
                    ParameterContainer paymentPlan = new ParameterContainer("payment_plan");
                    paymentPlan.AddValue("payments", xDocRequestParams.DocumentElement.SelectSingleNode("PaymentPlan/payments").InnerText.Trim());
                    paymentPlan.AddValue("payments_type", xDocRequestParams.DocumentElement.SelectSingleNode("PaymentPlan/payments_type").InnerText.Trim());
                    if (xDocRequestParams.DocumentElement.SelectSingleNode("PaymentPlan/deferred_months") != null)
                        paymentPlan.AddValue("deferred_months", xDocRequestParams.DocumentElement.SelectSingleNode("PaymentPlan/deferred_months").InnerText.Trim());

                    requestBody.Add(paymentPlan);
                }

                // The customer block, with its nested address, always comes last in the list.
                requestBody.Add(this.GetCustomer(xDocRequestParams));
                return requestBody;
            }
            catch (System.Exception)
            {
                return null;
            }
        }

        /// <summary>
        /// Reads ApiKey, MerchantId and Produccion from the same document that supplies the charge
        /// fields, so one XML carries both credentials and request data.
        /// </summary>
        public XmlDocument CrearPagoTarjeta(XmlDocument xDocRequestParams)
        {
            var rptNode = new XmlDocument();
            bool bProduccionON = false;
            try
            {
                var requestBody = crearArchivoRequest(xDocRequestParams);

                    // Only the text TRUE in any letter case, after trimming, turns production on;
                    // any other text leaves it false, while a missing Produccion element throws
                    // and ends in the error document.
                    if (xDocRequestParams.DocumentElement.SelectSingleNode("Produccion").InnerText.Trim().ToUpper().Equals("TRUE"))
                        bProduccionON = true;

                var BBVA = new BbvaAPI(xDocRequestParams.DocumentElement.SelectSingleNode("ApiKey").InnerText.Trim(), xDocRequestParams.DocumentElement.SelectSingleNode("MerchantId").InnerText.Trim(), bProduccionON);;
                var chargeDic = BBVA.ChargeService.xCreate(requestBody);
                rptNode.LoadXml(JsonConvert.DeserializeXNode(chargeDic,"RespCrearPago").ToString());
            }
            catch (System.Exception ex)
            {
               rptNode = new XmlDocument();
                rptNode.LoadXml("<RESPUESTA><ERROR>20001</ERROR><DESCRIPCION>ERROR NO CONTROLADO EN CrearPagoTarjeta | " + SecurityElement.Escape(ex.Message) + "</DESCRIPCION></RESPUESTA>"); 
            }

            return rptNode;
        }

        /// <summary>
        /// Refunds the charge identified by id using description and amount from the document plus
        /// the same ApiKey, MerchantId and Produccion elements as CrearPagoTarjeta. With the
        /// invariant culture an amount of 150.50 parses to 150.50, while 150,50 reads the comma as
        /// a group separator and parses to 15050.
        /// </summary>
        public XmlDocument DevolucionPagoTarjeta(XmlDocument xDocRequestParams,string id)
        {
            var rptNode = new XmlDocument();
            bool bProduccionON = false;
            try
            {
                var requestBody = crearArchivoRequest(xDocRequestParams);

                if (xDocRequestParams.DocumentElement.SelectSingleNode("Produccion").InnerText.Trim().ToUpper().Equals("TRUE"))
                    bProduccionON = true;

                var BBVA = new BbvaAPI(xDocRequestParams.DocumentElement.SelectSingleNode("ApiKey").InnerText.Trim(), xDocRequestParams.DocumentElement.SelectSingleNode("MerchantId").InnerText.Trim(), bProduccionON); ;
                // decimal.Parse uses the invariant culture's separators. Unlike the other fields,
                // the amount text is not trimmed first.
                var chargeDic = BBVA.ChargeService.Refund(id, xDocRequestParams.DocumentElement.SelectSingleNode("description").InnerText.Trim(), decimal.Parse(xDocRequestParams.DocumentElement.SelectSingleNode("amount").InnerText, CultureInfo.InvariantCulture));

                // Refund's result is serialized to JSON first, and only then wrapped under a
                // RespCrearPago root like the create path.
                rptNode.LoadXml(JsonConvert.DeserializeXNode(JsonConvert.SerializeObject(chargeDic), "RespCrearPago").ToString());
            }
            catch (System.Exception ex)
            {
                rptNode = new XmlDocument();
                rptNode.LoadXml("<RESPUESTA><ERROR>20001</ERROR><DESCRIPCION>ERROR NO CONTROLADO EN CrearPagoTarjeta | " + SecurityElement.Escape(ex.Message) + "</DESCRIPCION></RESPUESTA>");
            }

            return rptNode;
        }

        /// <summary>
        /// Builds the customer parameter: line1, city, postal_code, state, country_code, name,
        /// last_name, email and phone_number are required children of the root, while line2 and
        /// line3 are added only when present. In the request XML these fields sit flat at the
        /// root's level; the nesting exists only in the returned parameters.
        /// </summary>
        private ParameterContainer GetCustomer(XmlDocument xDocRequestParams)
        {
            ParameterContainer address = new ParameterContainer("address");
            address.AddValue("line1",xDocRequestParams.DocumentElement.SelectSingleNode("line1").InnerText.Trim());
            if (xDocRequestParams.DocumentElement.SelectSingleNode("line2") != null)
                address.AddValue("line2", xDocRequestParams.DocumentElement.SelectSingleNode("line2").InnerText.Trim());

            if (xDocRequestParams.DocumentElement.SelectSingleNode("line3") != null)
                address.AddValue("line3", xDocRequestParams.DocumentElement.SelectSingleNode("line3").InnerText.Trim());

                address.AddValue("city", xDocRequestParams.DocumentElement.SelectSingleNode("city").InnerText.Trim());
                address.AddValue("postal_code", xDocRequestParams.DocumentElement.SelectSingleNode("postal_code").InnerText.Trim());
                address.AddValue("state", xDocRequestParams.DocumentElement.SelectSingleNode("state").InnerText.Trim());
                address.AddValue("country_code", xDocRequestParams.DocumentElement.SelectSingleNode("country_code").InnerText.Trim());

            ParameterContainer customer = new ParameterContainer("customer");
            customer.AddValue("name", xDocRequestParams.DocumentElement.SelectSingleNode("name").InnerText.Trim());
            customer.AddValue("last_name", xDocRequestParams.DocumentElement.SelectSingleNode("last_name").InnerText.Trim());
            customer.AddValue("email", xDocRequestParams.DocumentElement.SelectSingleNode("email").InnerText.Trim());
            customer.AddValue("phone_number", xDocRequestParams.DocumentElement.SelectSingleNode("phone_number").InnerText.Trim());
            // The address container is placed inside customer rather than added to the top-level
            // request list.
            customer.AddMultiValue(address);
            return customer;
        }
    }
}
