/*
 * Exposes loan operations over HTTP under the PRSTMS prefix. Each action takes an idKatios-style
 * key from the route, query string or JSON body, builds a fresh RNPrestamo (or FRNKatios or
 * RNGeneral) with it, passes on the other inputs and returns the result. Most results come back as
 * XmlDocument and ConvertJson turns them into JSON text. A few actions pass strings straight
 * through or return models that Web API serializes itself. Several actions compute rate
 * conversions and loan payments locally with no business object. No state is kept between calls,
 * and number parsing and formatting follow the current thread culture.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Net.Http;
using System.Web;
using System.Web.Http;
using System.Web.Script.Serialization;
using System.Xml;
using Newtonsoft.Json.Linq;
using WE8Generales;
using Prestamos.Negocio;
using RenveRex;
using PrisaDex;
using System.Web.Script.Services;
using Contable;
using System.Configuration;
using Prestamos.Models;
using ServGenerales.Models;
using Trace;
using Microsoft.VisualBasic;

namespace Prestamos.Controllers
{
    /// <summary>
    /// Every route here starts with PRSTMS/, so the amortization route, for example, is
    /// PRSTMS/get_Amortizacion/{idKatios}/{idPrestamo}.
    /// </summary>
    [RoutePrefix("PRSTMS")]
    public class PrstmsController : ApiController
    {
        /// <summary>
        /// Reads four keys from the posted JSON. A missing key makes the JObject indexer yield null
        /// and ToString throw, so every key is required. The oCreditos value is read as JSON text
        /// and converted to XML, and that XML plus the document type and number go to RNPrestamo,
        /// whose string result is returned unchanged.
        /// </summary>
        [HttpPost]
        [Route("add_PrestamosGARRIREX")]
        [ScriptMethod(ResponseFormat = ResponseFormat.Json)]
        public string add_PrestamosGARRIREX([FromBody] JObject jParams)
        {
            RNPrestamo prestamos;
            ConvertJson convert = new ConvertJson();
            HttpRequest request = HttpContext.Current.Request;
            string IdKatios = jParams["idKatios"].ToString();
            string nDocUActivo = jParams["nDocUActivo"].ToString();
            string tDocUActivo = jParams["tDocUActivo"].ToString();

            string oCreditos = jParams["oCreditos"].ToString();
            XmlDocument oCreditosXML = new XmlDocument();
            oCreditosXML = convert.convertJsonToXML(oCreditos);
            prestamos = new RNPrestamo(IdKatios);
         
            return prestamos.add_PrestamosGARRIREX(oCreditosXML, tDocUActivo, nDocUActivo);
        }
        /// <summary>
        /// Loads one loan's amortization as XML and returns it as JSON text via convertXMLToJson.
        /// get_OPrestamoXML and Prestamo_GetHomePrstmsP1 use the same converter, while other
        /// actions use convertToJson, so the JSON shape depends on which converter an action calls.
        /// </summary>
        [HttpGet]
        [Route("get_Amortizacion/{idKatios}/{idPrestamo}")]
        [ScriptMethod(ResponseFormat = ResponseFormat.Json)]
        public string get_Amortizacion(string idKatios, string idPrestamo)
        {
            RNPrestamo _objRNPrestamo;
            XmlDocument objXMLDocument;
            ConvertJson convert = new ConvertJson();

            _objRNPrestamo = new RNPrestamo(idKatios);
            objXMLDocument = _objRNPrestamo.get_AmortizacionReal(idPrestamo);

            return convert.convertXMLToJson(objXMLDocument);
        }
        /// <summary>
        /// Unlike the route-based actions, this one reads idkatios, producto and forma from
        /// Request.Params, which merges query string, form fields, cookies and server variables. If
        /// any of the three is missing, ToString throws on null.
        /// </summary>
        [HttpGet]
        [Route("getDocumentosxProducto")]
        [ScriptMethod(ResponseFormat = ResponseFormat.Json)]
        public string getDocumentosxProducto()
        {
            HttpRequest request;
            string idKatios, producto, forma;

            request = HttpContext.Current.Request;
            idKatios = request.Params["idkatios"].ToString();
            producto = request.Params["producto"].ToString();
            forma = request.Params["forma"].ToString();

            RNPrestamo _objRNPrestamo;
            XmlDocument objXMLDocument;
            ConvertJson convert = new ConvertJson();

            objXMLDocument = new XmlDocument();

            _objRNPrestamo = new RNPrestamo(idKatios);
            objXMLDocument = _objRNPrestamo.getDocumentosxForma(producto, forma);

            return convert.convertToJson(objXMLDocument);
        }
        /// <summary>
        /// Returns the string from RNPrestamo as is, with no XML-to-JSON step.
        /// </summary>
        [HttpGet]
        [Route("getFiltroXMLCC/{idKatios}/{producto}")]
        [ScriptMethod(ResponseFormat = ResponseFormat.Json)]
        public string getFiltroXMLCC(string idKatios, string producto)
        {
            RNPrestamo _objRNPrestamo;
            XmlDocument objXMLDocument;
            ConvertJson convert = new ConvertJson();

            objXMLDocument = new XmlDocument();

            _objRNPrestamo = new RNPrestamo(idKatios);
            return _objRNPrestamo.getFiltroXMLCC(producto);
        }

        /// <summary>
        /// Like getFiltroXMLCC, the string from RNPrestamo goes back unchanged.
        /// </summary>
        [HttpGet]
        [Route("DesembolsoconVenta/{idKatios}/{producto}")]
        [ScriptMethod(ResponseFormat = ResponseFormat.Json)]
        public string DesembolsoconVenta(string idKatios, string producto)
        {
            RNPrestamo _objRNPrestamo;
            XmlDocument objXMLDocument;
            ConvertJson convert = new ConvertJson();

            objXMLDocument = new XmlDocument();

            _objRNPrestamo = new RNPrestamo(idKatios);
            return _objRNPrestamo.DesembolsoconVenta(producto);
        }
        /// <summary>
        /// Computes a level loan payment with Financial.Pmt. The rate arrives in percent per period
        /// and is divided by 100, the capital is negated so the payment comes out positive, future
        /// value is 0, and payments fall at period end. Example: tasa 1, capital 1000, plazo 12
        /// gives 1000·0.01/(1−1.01^−12) ≈ 88.85, rounded to 89. Math.Round with 0 digits sends
        /// halves to the nearest even integer, and parsing follows the thread culture.
        /// </summary>
        [HttpGet]
        [Route("getValorCuotaByValor/{sTasa}/{sCapital}/{sPlazo}")]
        [ScriptMethod(ResponseFormat = ResponseFormat.Json)]
        public string getValorCuotaByValor(string sTasa, string sCapital, string sPlazo)
        {
            double dTasa = double.Parse(sTasa);
            double dPlazo = double.Parse(sPlazo);
            double dMonto = double.Parse(sCapital);

            return Math.Round(Financial.Pmt(dTasa / 100, dPlazo, -dMonto, 0, DueDate.EndOfPeriod), 0).ToString();
        }

        [HttpGet]
        [Route("getUsuraActual/{sIdKatios}")]
        [ScriptMethod(ResponseFormat = ResponseFormat.Json)]
        public string getUsuraActual(string sIdKatios)
        {
            DateTime currDate = System.DateTime.Now;
            // Selects the usury value whose FechaI–FechaF range contains today, with ISNULL
            // turning a null valor into 0. In the custom format each slash is replaced by the
            // current culture's date separator.
            string query = "select ISNULL(valor, 0) as valor from Usura where FechaI <= '" + currDate.ToString("yyyy/MM/dd") + "' and FechaF >= '" + currDate.ToString("yyyy/MM/dd") + "'";
            RNGeneral rnGeneral = new RNGeneral(sIdKatios);
            string valor = rnGeneral.ejecutarQueryGenerico(query, "2", "0").ToString();
            // The query result is parsed as a double and rounded to two decimals, so 25.456
            // becomes 25.46. Text that is not numeric makes double.Parse throw.
            valor = Math.Round(double.Parse(valor), 2).ToString();
            return valor;
        }

        [HttpGet]
        [Route("getEfectivaToNominal/{sTasaEfectivaAnual}/{sDecimal}")]
        [ScriptMethod(ResponseFormat = ResponseFormat.Json)]
        public string getEfectivaToNominal(string sTasaEfectivaAnual, string sDecimal)
        {
            ConvertJson cj = new ConvertJson();
            XmlDocument objXMLDoc = new XmlDocument();
            // sDecimal must parse to 0–15, the digit range Math.Round accepts, or rounding throws.
            // The same holds in the two conversions below.
            int iNroDecimales = int.Parse(sDecimal);

            double valor1 = double.Parse(sTasaEfectivaAnual);
            // 0.0833… is 1/12, so the effective annual rate becomes the monthly rate with the same
            // yearly growth, times 12 for the nominal annual rate. Example: 12.6825 gives
            // 1.126825^(1/12) − 1 = 0.01, so NOMINALA ≈ 12 and NOMINALM ≈ 1. Both are wrapped in a
            // RESPUESTA XML that ConvertJson turns into JSON.
            double nominal_a = (Math.Pow((1 + valor1 / 100), (0.083333333333333333)) - 1) * 12 * 100;
            double nominal_m = nominal_a / 12;
                        
            objXMLDoc.LoadXml("<RESPUESTA>" +
                                "<NOMINALA>" + Math.Round(nominal_a, iNroDecimales).ToString() + "</NOMINALA>" +
                                "<NOMINALM>" + Math.Round(nominal_m, iNroDecimales).ToString() + "</NOMINALM>" +
                                "</RESPUESTA>");

            return cj.convertToJson(objXMLDoc);
        }

        [HttpGet]
        [Route("getNominalMensualToEfectivaAnual/{sNominalMensual}/{sDecimal}")]
        [ScriptMethod(ResponseFormat = ResponseFormat.Json)]
        public string getNominalMensualToEfectivaAnual(string sNominalMensual, string sDecimal)
        {
            ConvertJson cj = new ConvertJson();
            XmlDocument objXMLDoc = new XmlDocument();
            int iNroDecimales = int.Parse(sDecimal);

            double valor1 = double.Parse(sNominalMensual);
            // valor1 * 12 / 100 / 12 reduces to valor1 / 100, so the monthly percent compounds 12
            // times: 1 gives 1.01^12 − 1, which is 12.6825% effective. The next line converts that
            // back with the 1/12 power, so NOMINALA comes out ≈ 12, the monthly rate times 12, up
            // to rounding.
            double efectivo_anual = (Math.Pow((1 + valor1 * 12 / 100 / 12), 12) - 1) * 100;
            double nominal_anual = (Math.Pow((1 + efectivo_anual / 100), (0.083333333333333333)) - 1) * 12 * 100;

            objXMLDoc.LoadXml("<RESPUESTA>" +
                                "<EFECTIVOANUAL>" + Math.Round(efectivo_anual, iNroDecimales) +"</EFECTIVOANUAL>" +
                                "<NOMINALA>" + Math.Round(nominal_anual, iNroDecimales).ToString() + "</NOMINALA>" +
                                "</RESPUESTA>");

            return cj.convertToJson(objXMLDoc);
        }

        [HttpGet]
        [Route("getNominalAnualToEfectivaAnual/{sNominalAnual}/{sDecimal}")]
        [ScriptMethod(ResponseFormat = ResponseFormat.Json)]
        public string getNominalAnualToEfectivaAnual(string sNominalAnual, string sDecimal)
        {
            ConvertJson cj = new ConvertJson();
            XmlDocument objXMLDoc = new XmlDocument();
            int iNroDecimales = int.Parse(sDecimal);

            double valor1 = double.Parse(sNominalAnual);
            // The nominal annual percent is split into 12 monthly periods and compounded, so 12
            // gives 12.6825% effective. Converting back yields about 12 again, and NOMINALM is
            // that divided by 12, about 1.
            double efectivo_anual = (Math.Pow((1 + valor1 / 100 / 12), 12) - 1) * 100;
            double nominal_anual = (Math.Pow((1 + efectivo_anual / 100), (0.083333333333333333)) - 1) * 12 * 100;
            double nominalMes = nominal_anual / 12;

            objXMLDoc.LoadXml("<RESPUESTA>" +
                                "<EFECTIVOANUAL>" + Math.Round(efectivo_anual, iNroDecimales) + "</EFECTIVOANUAL>" +
                                "<NOMINALM>" + Math.Round(nominalMes, iNroDecimales).ToString() + "</NOMINALM>" +
                                "</RESPUESTA>");

            return cj.convertToJson(objXMLDoc);
        }
        /// <summary>
        /// Returns the payout instructions for one request and process as JSON text built by
        /// convertToJson.
        /// </summary>
        [HttpGet]
        [Route("getInstruccionGirobySolicitud/{idKatios}/{idSolicitud}/{idProceso}")]
        [ScriptMethod(ResponseFormat = ResponseFormat.Json)]
        public string getInstruccionGirobySolicitud(string idKatios, string idSolicitud, string idProceso)
        {
            RNPrestamo objRNPrestamo;
            XmlDocument objXMLDoc;
            ConvertJson cj = new ConvertJson();

            objXMLDoc = new XmlDocument();
            objRNPrestamo = new RNPrestamo(idKatios);
            objXMLDoc = objRNPrestamo.getInstruccionGirobySolicitud(idSolicitud,idProceso);

            return cj.convertToJson(objXMLDoc);
        }


        /// <summary>
        /// The posted Desembolso object performs the operation itself through desembolsarPrestamo.
        /// The RNPrestamo built from idKatios is not handed to it.
        /// </summary>
        [HttpPost]
        [ScriptMethod(ResponseFormat = ResponseFormat.Json)]
        [Route("Desembolsar/{idKatios}")]
        public string Desembolsar([FromUri] string idKatios, [FromBody] Desembolso oDesembolso)
        {
            RNPrestamo objRNPrestamo;
            XmlDocument objXMLDoc;
            ConvertJson cj = new ConvertJson();

            objXMLDoc = new XmlDocument();
            objRNPrestamo = new RNPrestamo(idKatios);
            objXMLDoc = oDesembolso.desembolsarPrestamo();

            
            // Success means the RESPUESTA/ERROR text parses to 0. The success reply is the digit
            // zero followed by K, so clients must match that exact string. An ERROR text that is
            // not an integer makes int.Parse throw instead of returning ERROR.
            if (int.Parse(objXMLDoc.SelectSingleNode("RESPUESTA/ERROR").InnerText) == 0)
            {
                return "0K";
            }
            return "ERROR";
        }

        /// <summary>
        /// Reads the URLStorage app setting and passes it, with fixed literal arguments, to
        /// FRNKatios.get_OPrestamoXML. If the setting is absent, ToString on null throws before the
        /// lookup.
        /// </summary>
        [HttpGet]
        [Route("get_OPrestamoXML/{sIdKatios}/{isIdPrestamo}")]
        [ScriptMethod(ResponseFormat = ResponseFormat.Json)]
        public string get_OPrestamoXML(string sIdKatios, string isIdPrestamo)
        {
            FRNKatios rn;
            ConvertJson cj = new ConvertJson();
            XmlDocument objXMLDoc = new XmlDocument();

            rn = new FRNKatios(sIdKatios);
            objXMLDoc = rn.get_OPrestamoXML(isIdPrestamo, ConfigurationManager.AppSettings["URLStorage"].ToString(), "1", false, "", true);

            return cj.convertXMLToJson(objXMLDoc);


        }

        //- #### METODO QUE CAPTURA EL PRESTAMO CFM/GARRIREX ####################
        [HttpPost]
        [Route("prestamo_add/{sIdkatios}/{usuarioActivo}/{tipoAccion}")]
        [ScriptMethod(ResponseFormat = ResponseFormat.Json)]
        public string prestamo_add([FromUri] string sIdkatios,
            [FromUri] string usuarioActivo,
            [FromUri] string tipoAccion,
            [FromBody] JObject jParams)
        {
            // oSol and oPrestamo are deserialized into Solicitud and PRSTSM models, while the
            // other four keys are passed on as text. JToken.ToString gives the raw value for a
            // JSON string and indented JSON for an object or array, so either form reaches
            // prestamo_add. All six keys are required.
            RNPrestamo prestamos = new RNPrestamo(sIdkatios);
            string sAdicionales, sSolidarios, sGrupoADC;

            Solicitud solic = jParams["oSol"].ToObject<Solicitud>();
            PRSTSM prstsm = jParams["oPrestamo"].ToObject<PRSTSM>();

            sAdicionales = jParams["sAdicionales"].ToString();
            string sFechas = jParams["sFechas"].ToString();

            sGrupoADC = jParams["sGrupoADC"].ToString();

            sSolidarios = jParams["sSolidarios"].ToString();
            
            return prestamos.prestamo_add(sIdkatios,usuarioActivo,sAdicionales,prstsm, sSolidarios, sFechas,solic, tipoAccion, sGrupoADC);
        }


        /// <summary>
        /// The three home actions share one route shape and pass document number, document type and
        /// search text to matching RNPrestamo methods. This one converts with convertXMLToJson and
        /// the other two with convertToJson.
        /// </summary>
        [HttpGet]
        [Route("Prestamo_GetHomePrstmsP1/{idKatios}/{Ndoc}/{Tdoc}/{sBusqueda}")]
        [ScriptMethod(ResponseFormat = ResponseFormat.Json)]
        public string Prestamo_GetHomePrstmsP1(string idKatios, string Ndoc, string Tdoc,string sBusqueda)
        {
            RNPrestamo objRNPrestamo;
            XmlDocument objXMLDocument;
            ConvertJson convert = new ConvertJson();

            objXMLDocument = new XmlDocument();
            objRNPrestamo = new RNPrestamo(idKatios);
            objXMLDocument = objRNPrestamo.Prestamo_GetHomePrstmsP1(Ndoc, Tdoc,sBusqueda);

            return convert.convertXMLToJson(objXMLDocument);
        }

        [HttpGet]
        [Route("Prestamo_getEncabezadoHomeP1/{idKatios}/{Ndoc}/{Tdoc}/{sBusqueda}")]
        [ScriptMethod(ResponseFormat = ResponseFormat.Json)]
        public string Prestamo_getEncabezadoHomeP1(string idKatios, string Ndoc, string Tdoc, string sBusqueda)
        {
            RNPrestamo objRNPrestamo;
            XmlDocument objXMLDocument;
            ConvertJson convert = new ConvertJson();

            objXMLDocument = new XmlDocument();
            objRNPrestamo = new RNPrestamo(idKatios);
            objXMLDocument = objRNPrestamo.Prestamo_getEncabezadoHomeP1(Ndoc, Tdoc,sBusqueda);

            return convert.convertToJson(objXMLDocument);
        }

        [HttpGet]
        [Route("Prestamo_getEventosHomeP1/{idKatios}/{Ndoc}/{Tdoc}/{sBusqueda}")]
        [ScriptMethod(ResponseFormat = ResponseFormat.Json)]
        public string Prestamo_getEventosHomeP1(string idKatios, string Ndoc, string Tdoc, string sBusqueda)
        {
            RNPrestamo objRNPrestamo;
            XmlDocument objXMLDocument;
            ConvertJson convert = new ConvertJson();

            objXMLDocument = new XmlDocument();
            objRNPrestamo = new RNPrestamo(idKatios);
            objXMLDocument = objRNPrestamo.Prestamo_getEventosHomeP1(Ndoc, Tdoc, sBusqueda);

            return convert.convertToJson(objXMLDocument);
        }

        
        [HttpPost]
        [Route("calcularAmortizacionVar")]
        [ScriptMethod(ResponseFormat = ResponseFormat.Json)]
        public PRSTSM calcularAmortizacionVar([FromBody] JObject jParams)
        {
            // The loan's own IdKatios field, not a route value, selects the RNPrestamo.
            // calcularAmortizacionVar receives the model by ref, so whatever it changes or assigns
            // is what Web API serializes back as the response body.
            PRSTSM prstsm = jParams["oPrstms"].ToObject<PRSTSM>();
            
            string sFechas = jParams["sFechas"].ToString();
            RNPrestamo prestamo = new RNPrestamo(prstsm.IdKatios);
            prestamo.calcularAmortizacionVar(ref prstsm, sFechas);
            return prstsm;
        }



        [HttpPost]
        [Route("prestamo_simulacion/{sIdKatios}/{sUsuarioActivo}")]
        [ScriptMethod(ResponseFormat = ResponseFormat.Json)]
        public string prestamo_simulacion([FromUri] string sIdKatios,
            [FromUri] string sUsuarioActivo,
            [FromBody] PRSTSM oPrestamo)
        {
            RNPrestamo prestamos = new RNPrestamo(sIdKatios);
            string resp = "";

            // The posted PRSTSM and the active user go to prestamo_simulacion, and its string
            // comes back unchanged.
            resp = prestamos.prestamo_simulacion(sUsuarioActivo,oPrestamo);

            return resp;
        }


        [HttpPost]
        [Route("cambioCondicionesAmortVarible/{sIdKatios}/{sIdPrestamo}")]
        [ScriptMethod(ResponseFormat = ResponseFormat.Json)]
        public IHttpActionResult cambioCondicionesAmortVarible([FromUri] string sIdKatios,
            [FromUri] string sIdPrestamo,
            [FromBody] JObject jParams)
        {
            PRSTSM oPrstsm;
            RNPrestamo rnprstsm = new RNPrestamo(sIdKatios);
            oPrstsm = rnprstsm.cambioCondicionesAmortVarible(sIdPrestamo, jParams);

            
            // A null PRSTSM is the only failure signal and is answered with 400 and no message.
            // Otherwise the changed loan is returned with 200.
            if (oPrstsm != null)
            {

                return Ok(oPrstsm);
            }

            return BadRequest();



        }



        [HttpPost]

        [Route("cambioEstadoCredito")]
        [ScriptMethod(ResponseFormat = ResponseFormat.Json)]
        public string cambioEstadoCredito([FromBody] JObject jParams)
        {
            RNPrestamo prestamos;
            HttpRequest request = HttpContext.Current.Request;
            // The idKatios key inside the body picks the RNPrestamo, and the whole JObject, that
            // key included, goes to cambiarEstadoPrestamo.
            prestamos = new RNPrestamo(jParams["idKatios"].ToString());

            return prestamos.cambiarEstadoPrestamo(jParams);
        }

        [HttpPost]
        [Route("modificar_cap_garrirex/{idkatios}")]
        [ScriptMethod(ResponseFormat = ResponseFormat.Json)]
        public IHttpActionResult modificar_cap_garrirex([FromUri] string idkatios, [FromBody] JObject j_params)
        {
            RNPrestamo objRnPrestamo = new RNPrestamo(idkatios);           
           
            // Walks a fixed JSON shape: ENCABEZADO holds the active user in Ctivo and the
            // SOLIDARIOS token, and only the first ADICIONALESGRUPO element is read. A missing key
            // yields null so the next indexer throws, and a node that is not an array makes the
            // JArray casts throw.
            string sUsuarioActivo = j_params["ENCABEZADO"]["Ctivo"].ToString();
            JArray oAdcns;
            JToken oSolids = j_params["ENCABEZADO"]["SOLIDARIOS"];
            oAdcns =(JArray) j_params["ADICIONALESGRUPO"][0]["ADICIONALES"]["ESTRUCTURA"];
            JArray oADCGRUPO = (JArray)j_params["ADICIONALESGRUPO"][0]["ADICIONALES"]["GRUPO"]["ADCN"];


            /* Manejando tipos de Datos*/
            List<CapturaDinamica> caps = objRnPrestamo.get_list_capturas_from_json(oAdcns, sUsuarioActivo);
            // Order matters here. The list built from ESTRUCTURA goes into the second call
            // together with the ADCN array, and that call's result replaces caps before
            // au_cap_garrirex receives it.
            caps = objRnPrestamo.get_list_capturasSinEstructura_from_json(caps, oADCGRUPO, sUsuarioActivo);
            XmlDocument retorno = objRnPrestamo.au_cap_garrirex(caps, sUsuarioActivo, oSolids);
            // ERROR is compared as text, so only the exact string 0 means success. Any other value
            // returns 400 carrying the DESCRIPCION text.
            if (retorno.SelectSingleNode("RESPUESTA/ERROR").InnerText == "0")
            {
                return Ok();
            }
            else
            {
                return BadRequest(retorno.SelectSingleNode("RESPUESTA/DESCRIPCION").InnerText);
            }
        }



        /// <summary>
        /// Sets the current thread's culture to en-US with a dot decimal separator. This fixes how
        /// double.Parse reads and ToString writes numbers in the rate actions, but only when it
        /// runs first on the same thread.
        /// </summary>
        public void culture()
        {
            System.Globalization.CultureInfo customCulture = new System.Globalization.CultureInfo("en-US");
            customCulture.NumberFormat.NumberDecimalSeparator = ".";

            System.Threading.Thread.CurrentThread.CurrentCulture = customCulture;
        }
    }

}
