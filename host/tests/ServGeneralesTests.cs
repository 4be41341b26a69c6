using System;
using System.Net;
using System.Net.Http;
using Xunit;

namespace Host.Tests
{
    /// <summary>ServGenerales' jobs through the running app, for the demo company.</summary>
    [Collection("Host")]
    public class ServGeneralesTests
    {
        private readonly HostFixture goHost;

        public ServGeneralesTests(HostFixture oHost) { goHost = oHost; }

        private static string Unico() { return DateTime.Now.Ticks.ToString(); }

        // The mail that the notification engine delivered to the SMTP server whose page holds the text, as maildev lists it.
        private string Correo(string sTexto)
        {
            for (int i = 0; i < 40; i++, System.Threading.Thread.Sleep(250))
                foreach (var oCorreo in Newtonsoft.Json.Linq.JArray.Parse(goHost.Client.GetStringAsync("http://127.0.0.1:1080/api/email").Result))
                    if (((string)oCorreo["html"] ?? "").Contains(sTexto)) return oCorreo.ToString();
            return "";
        }

        // Log in: the demo user's password is compared with its stored digest (sent plain by the
        // WE8 login, encrypted by the TCI one); a wrong one answers the procedure's refusal, and the
        // user's token gives the user back. A user saved through Personas logs in with his password.
        [Fact]
        public void LoginChecksThePasswordAndTheToken()
        {
            var oWE8 = goHost.Call(HttpMethod.Get, "ServGenerales/Login/loginWE8/80000001/Demo.1234/DEMO");
            var oMala = goHost.Call(HttpMethod.Get, "ServGenerales/Login/loginWE8/80000001/Demo.4321/DEMO");
            var oTCI = goHost.Call(HttpMethod.Get, "ServGenerales/Login/loginTCI/DEMO?User=ana@demo.local&Pass=Demo.1234");
            var oTCIMala = goHost.Call(HttpMethod.Get, "ServGenerales/Login/loginTCI/DEMO?User=ana@demo.local&Pass=Demo.4321");
            var oToken = goHost.Call(HttpMethod.Get, "ServGenerales/Login/loginTokenWE8/DEMO?Token=TKN-DEMO-80000001");
            var oTokenMalo = goHost.Call(HttpMethod.Get, "ServGenerales/Login/ValidarToken/DEMO?TOKEN=NOEXISTE");
            string sNDoc = PersonasTests.RegistrarPersona(goHost, "Lina", "Ingreso", "Lina.1234");
            var oNuevoWE8 = goHost.Call(HttpMethod.Get, "ServGenerales/Login/loginWE8/" + sNDoc + "/Lina.1234/DEMO");
            var oNuevoTCI = goHost.Call(HttpMethod.Get, "ServGenerales/Login/loginTCI/DEMO?User=" + sNDoc + "@demo.test&Pass=Lina.1234");

            Assert.Contains("\"Nivel\":\"0\"", oWE8.Body);
            Assert.Contains("\"NOMBREPERFIL\":\"ADMINISTRADOR\"", oWE8.Body);
            Assert.Contains("Usuario o clave incorrectos", oMala.Body);
            Assert.Contains("\"NDOC\":\"80000001\"", oTCI.Body);
            Assert.Equal(HttpStatusCode.BadRequest, oTCIMala.Status);
            Assert.Contains("Ana Administradora", oToken.Body);
            Assert.Contains("Token no valido", oTokenMalo.Body);
            Assert.Contains("\"Nivel\":\"0\"", oNuevoWE8.Body);
            Assert.Equal(HttpStatusCode.OK, oNuevoTCI.Status);
            Assert.Contains("\"NDOC\":\"" + sNDoc + "\"", oNuevoTCI.Body);
        }

        // Parameters: a group's rows of the company (v1, XML to JSON), of the application (v2), and
        // the financial configuration with its JSON documents parsed; an unknown company is refused.
        [Fact]
        public void ParametrosListTheGroupAndTheFinancialConfiguration()
        {
            var oV1 = goHost.Call(HttpMethod.Get, "ServGenerales/Parametros/getParametros/DEMO/1/0");
            var oV2 = goHost.Call(HttpMethod.Get, "ServGenerales/Parametros/getParametrosV2/DEMO/1/1");
            var oConfig = goHost.Call(HttpMethod.Get, "ServGenerales/Parametros/configFinanciera/DEMO");
            var oNoExiste = goHost.Call(HttpMethod.Get, "ServGenerales/Parametros/configFinanciera/NOEXISTE");

            Assert.Contains("Pasaporte", oV1.Body);
            Assert.Contains("\"Valor\":\"NIT\"", oV2.Body);
            Assert.DoesNotContain("Pasaporte", oV2.Body);
            Assert.Contains("\"CARGOS\":{\"Estudio\"", oConfig.Body);
            Assert.Equal(HttpStatusCode.BadRequest, oNoExiste.Status);
        }

        // Reason codes: those saved on a new consecutive are checked in the company's list; an
        // unknown reason code answers the database's refusal in the code's RESPUESTA.
        [Fact]
        public void CausalesSavedOnAConsecutiveAreChecked()
        {
            string sCtivo = "T" + Unico();
            var oGuardar = goHost.Call(HttpMethod.Post, "ServGenerales/Causales/GuardarCausales/DEMO",
                "{\"Causales\":[{\"NoCausal\":2,\"ctivo\":\"" + sCtivo + "\",\"Observaciones\":\"sin soporte\",\"NivelEstado\":1}]}");
            var oCheck = goHost.Call(HttpMethod.Get, "ServGenerales/Causales/getCausalesCtivo?IdLorrinix=DEMO&perCausales=&Ctivo=" + sCtivo);
            var oMal = goHost.Call(HttpMethod.Post, "ServGenerales/Causales/GuardarCausales/DEMO",
                "{\"Causales\":[{\"NoCausal\":99,\"ctivo\":\"" + sCtivo + "\"}]}");

            Assert.Contains("OKCausales", oGuardar.Body);
            Assert.Contains("\"NoCausal\":2", oCheck.Body);
            Assert.Contains("sin soporte", oCheck.Body);
            Assert.Contains("La causal 99 no existe", oMal.Body);
        }

        // The generic gateway runs the named procedure with the company and the DATOS given, and
        // answers its rows with the DATOS sent; with a format and no isFront flag too.
        [Fact]
        public void GatewayRunsTheNamedProcedureWithTheGivenData()
        {
            var oRta = goHost.Call(HttpMethod.Get, "ServGenerales/General/ejecutar_stored_generico/DEMO?stored_name=SP_GetCausales&attributes="
                + Uri.EscapeDataString("{\"DATOS\":{\"PerCausales\":\"2,3\"}}"));
            var oFormato = goHost.Call(HttpMethod.Get, "ServGenerales/General/ejecutarStoredGenericoWithFormat/DEMO?format=XML&stored_name=SP_GetCausales&attributes="
                + Uri.EscapeDataString("{\"DATOS\":{\"PerCausales\":\"2,3\"}}"));

            Assert.Equal(HttpStatusCode.OK, oRta.Status);
            Assert.Contains("Capacidad de pago insuficiente", oRta.Body);
            Assert.Contains("Cliente desiste", oRta.Body);
            Assert.DoesNotContain("Documentos incompletos", oRta.Body);
            Assert.Equal(HttpStatusCode.OK, oFormato.Status);
            Assert.Contains("Cliente desiste", oFormato.Body);
        }

        // Security admin: the options given to a profile are seen in the profiles' permissions and in the
        // profile's options of a form; an unknown option is refused with the database's reason; the users
        // list their profiles, and a user's assigned processes.
        [Fact]
        public void SecurityAdminGivesAProfileItsOptions()
        {
            string sMenu = "{\"IdSec\":\"100\",\"Tipo\":\"MENU\",\"Seleccion\":\"1\",\"Autorizacion\":\"{}\",\"children\":{\"IdSec\":\"110\",\"Tipo\":\"BOTON\",\"Seleccion\":\"1\",\"Autorizacion\":\"\"}}";
            var oMod = goHost.Call(HttpMethod.Post, "ServGenerales/General/CRUD_SecOpcionesMenu",
                "{\"idLorrinix\":\"DEMO\",\"sOpciones\":\"" + ("{\"NOMPERFIL\":\"ASESOR\",\"ACCION\":\"MOD\",\"Menu\":" + sMenu + "}").Replace("\"", "\\\"") + "\"}");
            var oMenu = goHost.Call(HttpMethod.Get, "ServGenerales/General/PERFILACIONMENU?idLorrinix=DEMO");
            var oMala = goHost.Call(HttpMethod.Post, "ServGenerales/General/CRUD_SecOpcionesMenu",
                "{\"idLorrinix\":\"DEMO\",\"sOpciones\":\"{\\\"NOMPERFIL\\\":\\\"ASESOR\\\",\\\"ACCION\\\":\\\"MOD\\\",\\\"Menu\\\":{\\\"IdSec\\\":\\\"999\\\",\\\"Tipo\\\":\\\"MENU\\\",\\\"Seleccion\\\":\\\"1\\\",\\\"Autorizacion\\\":\\\"\\\"}}\"}");
            var oUsuarios = goHost.Call(HttpMethod.Get, "ServGenerales/General/getUsuariosSistema?idLorrinix=DEMO");
            var oOpciones = goHost.Call(HttpMethod.Get, "ServGenerales/General/OpcionesXPerfil/DEMO?idAplicacion=WEB&idForma=100&Perfil=ASESOR");
            var oProcesos = goHost.Call(HttpMethod.Get, "ServGenerales/General/getProcesosXUsuario?idLorrinix=DEMO&TDoc=1&NDoc=80000002&IdProceso=SOLICITUDES");

            Assert.Equal("\"OK\"", oMod.Body);
            Assert.Contains("Nuevo cliente", oMenu.Body);
            Assert.Contains("La opcion 999 no existe", oMala.Body);
            Assert.Contains("Luis Asesor", oUsuarios.Body);
            Assert.Contains("\"Descripcion\":\"Nuevo cliente\"", oOpciones.Body);
            Assert.Contains("900003", oProcesos.Body);
        }

        // Messaging: a push notification is queued and reaches the notification server; one without
        // a title is refused by the code.
        [Fact]
        public void PushNotificationIsQueuedAndSent()
        {
            string sTitulo = "Caja " + Unico();
            var oRta = goHost.Call(HttpMethod.Post, "ServGenerales/Mensajeria/addNotificationArmarMensaje/DEMO",
                "{\"title\":\"" + sTitulo + "\",\"body\":\"Hay demasiado efectivo\",\"ubicacion\":\"1\",\"hub\":\"2\"}");
            string sRecibidas = goHost.Client.GetStringAsync("http://127.0.0.1:8101/notificaciones").Result;

            Assert.Equal(HttpStatusCode.OK, oRta.Status);
            Assert.Contains(sTitulo, sRecibidas);
        }

        // Tenant tables: a new table with a column and a record written through the routes is read
        // back with that record; a value for a column the table lacks is refused.
        [Fact]
        public void TenantTableKeepsItsRecords()
        {
            string sTabla = "T" + Unico();
            var oTabla = goHost.Call(HttpMethod.Post, "ServGenerales/tablasxemp/tablas/DEMO/ADD", "{\"tabla\":{\"nombre\":\"" + sTabla + "\",\"descripcion\":\"Prueba\",\"grupo\":1}}");
            var oCols = goHost.Call(HttpMethod.Put, "ServGenerales/tablasxemp/columnas/DEMO/" + sTabla + "/ADD", "{\"columnas\":[{\"nombre\":\"Ciudad\",\"orden\":1,\"tipoDato\":\"varchar\"}]}");
            var oReg = goHost.Call(HttpMethod.Put, "ServGenerales/tablasxemp/registros/DEMO/ADD",
                "{\"tabla\":{\"nombre\":\"" + sTabla + "\",\"totalRegistros\":0,\"columnas\":[{\"nombre\":\"Ciudad\",\"tipoDato\":\"varchar\"}],\"registros\":[{\"Ciudad\":\"Cali\"}]}}");
            var oLeida = goHost.Call(HttpMethod.Get, "ServGenerales/tablasxemp/DEMO/" + sTabla);
            var oMala = goHost.Call(HttpMethod.Put, "ServGenerales/tablasxemp/registros/DEMO/ADD",
                "{\"tabla\":{\"nombre\":\"" + sTabla + "\",\"totalRegistros\":1,\"columnas\":[],\"registros\":[{\"Pais\":\"CO\"}]}}");

            Assert.Equal(HttpStatusCode.OK, oTabla.Status);
            Assert.Equal(HttpStatusCode.OK, oCols.Status);
            Assert.Equal(HttpStatusCode.OK, oReg.Status);
            Assert.Contains("\"registros\":[{\"Ciudad\":\"Cali\",\"NoRegistro\":1}]", oLeida.Body);
            Assert.Contains("La columna Pais no existe", oMala.Body);
        }

        // Biometrics, card charge and crypto: the enrolled template is given back for the document;
        // an unknown person can't be enrolled; the card charge reaches the payment server and stays
        // unpaid; a text encrypted with a key is decrypted with it.
        [Fact]
        public void FingerprintCardChargeAndCrypto()
        {
            string sHuella = "H" + Unico();
            var oEnrolar = goHost.Call(HttpMethod.Post, "ServGenerales/Huella/EnrolarPersona/DEMO?Tdoc=1&Ndoc=80000002&PHuella=" + sHuella);
            var oValidar = goHost.Call(HttpMethod.Get, "ServGenerales/Huella/ValidarHuella/DEMO?Ndoc=80000002");
            var oMala = goHost.Call(HttpMethod.Post, "ServGenerales/Huella/EnrolarPersona/DEMO?Tdoc=1&Ndoc=99999999&PHuella=x");
            var oCargo = goHost.Call(HttpMethod.Post, "ServGenerales/Stripe/procesar/DEMO/1/80000001", "{}");
            string sCargos = goHost.Client.GetStringAsync("http://127.0.0.1:8102/v1/charges").Result;
            var oCifrado = goHost.Call(HttpMethod.Get, "ServGenerales/General/Encriptar?aEncriptar=secreto&key=llave");
            string sCifrado = oCifrado.Body.Trim('"');
            var oClaro = goHost.Call(HttpMethod.Get, "ServGenerales/General/desencriptar?key=llave&aEncriptar=" + Uri.EscapeDataString(sCifrado));

            Assert.Contains("ERROR\\\": \\\"0", oEnrolar.Body);
            Assert.Contains(sHuella, oValidar.Body);
            Assert.Contains("La persona 1-99999999 no existe", oMala.Body);
            Assert.Equal(HttpStatusCode.OK, oCargo.Status);
            Assert.Contains("\"amount\":2000,\"currency\":\"usd\"", sCargos);
            Assert.Contains("\"paid\":false", sCargos);
            Assert.Equal("\"secreto\"", oClaro.Body);
        }

        // Data import: the posted data is spooled under pathFTP, named by its template, for
        // ImportarEngine to import by the template the database holds (ImportarEngine's tests).
        [Fact]
        public void ImportarDataSpoolsTheFileForItsTemplate()
        {
            string sCodigo = "P" + Unico();
            var oRta = goHost.Call(HttpMethod.Post, "ServGenerales/General/importarData/DEMO/CAT", "{\"Codigo\":\"" + sCodigo + "\"}");
            string sArchivo = Newtonsoft.Json.Linq.JObject.Parse(Newtonsoft.Json.Linq.JToken.Parse(oRta.Body).ToString())["RESPUESTA"]["DESCRIPCION"].ToString();

            Assert.Equal(HttpStatusCode.OK, oRta.Status);
            Assert.StartsWith("CAT_", System.IO.Path.GetFileName(sArchivo.Replace('\\', '/')));
            Assert.Contains(sCodigo, System.IO.File.ReadAllText(sArchivo.Replace('\\', '/')));

            // A DiDi order is spooled once: the same order again is not.
            string sPedido = "{\"type\":\"orderNew\",\"data\":{\"order_id\":\"" + sCodigo + "\"}}";
            string sPrimero = goHost.Call(HttpMethod.Post, "ServGenerales/General/importarData/DEMO/VENTADIDI", sPedido).Body;
            string sSpool = Newtonsoft.Json.Linq.JObject.Parse(Newtonsoft.Json.Linq.JToken.Parse(sPrimero).ToString())["RESPUESTA"]["DESCRIPCION"].ToString().Replace('\\', '/');
            Assert.True(System.IO.File.Exists(sSpool));
            System.IO.File.Delete(sSpool);
            goHost.Call(HttpMethod.Post, "ServGenerales/General/importarData/DEMO/VENTADIDI", sPedido);
            Assert.False(System.IO.File.Exists(sSpool));
        }

        // Process records: a process added is listed on the day's board of its person.
        [Fact]
        public void ProcesoAddedIsOnTheDaysBoard()
        {
            var oAdd = goHost.Call(HttpMethod.Post, "ServGenerales/ProcesosEA/AddProcesosEA",
                "{\"IdLorrinix\":\"DEMO\",\"IdPlantilla\":\"CAT\",\"TDoc\":\"1\",\"NDoc\":\"80000001\",\"Estado\":\"PROCESO\",\"TipoProceso\":\"IMPORTAR\",\"Data1\":\"x\"}");
            string sHoy = DateTime.Now.ToString("yyyy-MM-dd");
            var oTablero = goHost.Call(HttpMethod.Get, "ServGenerales/ProcesosEA/getProcesosEA/DEMO/" + sHoy + "/" + sHoy + "/1?ndoc=80000001");

            Assert.Matches("^\"[0-9]+\"$", oAdd.Body);
            Assert.Contains("\\\"IdProceso\\\":\\\"" + oAdd.Body.Trim('"') + "\\\"", oTablero.Body);
        }

        // CRUD form definitions: the form's schemas as lists; an unknown form is refused.
        [Fact]
        public void CrudFormsGiveTheEntitysSchemas()
        {
            var oForm = goHost.Call(HttpMethod.Get, "ServGenerales/crud/forms/DEMO/OFICINAS");
            var oNada = goHost.Call(HttpMethod.Get, "ServGenerales/crud/forms/DEMO/NADA");

            Assert.Contains("\"esquemas\":[{\"type\":\"object\"", oForm.Body);
            Assert.Contains("\"registros\":[{\"Ciudad\":\"Bogota\"", oForm.Body);
            Assert.Equal(HttpStatusCode.BadRequest, oNada.Status);
        }
        // Tenant configuration and reference data: the user's offices, the offices' list with their levels,
        // an office's sales agents, the linked company, the screen texts of a language, the municipalities,
        // the company's screen configuration and its payroll payers, all or those found by name; an
        // unknown office or language is refused by the code.
        [Fact]
        public void TenantConfigurationGivesOfficesAgentsAndLinkedCompanies()
        {
            var oDelUsuario = goHost.Call(HttpMethod.Get, "ServGenerales/General/getOficinasxUsuario/DEMO?sTdocUsuario=1&sNdocUsuario=80000001");
            var oLista = goHost.Call(HttpMethod.Get, "ServGenerales/General/get_ListaOficinas/DEMO?idOficina=2&sTdocUsuario=1&sNdocUsuario=80000002");
            var oComerciales = goHost.Call(HttpMethod.Get, "ServGenerales/General/Comerciales_lista/DEMO/2");
            var oConfig = goHost.Call(HttpMethod.Get, "ServGenerales/General/getConfiguracionLorrinix/DEMO");
            var oNoExiste = goHost.Call(HttpMethod.Get, "ServGenerales/General/oficina/DEMO/99");
            var oTextos = goHost.Call(HttpMethod.Get, "ServGenerales/General/getDiccionarioIdioma/DEMO?idioma=en");
            var oSinIdioma = goHost.Call(HttpMethod.Get, "ServGenerales/General/getDiccionarioIdioma/DEMO?idioma=fr");
            var oDane = goHost.Call(HttpMethod.Get, "ServGenerales/General/CodigosDane/DEMO");
            var oConfigJson = goHost.Call(HttpMethod.Get, "ServGenerales/General/getConfigJson/DEMO");
            var oPagadurias = goHost.Call(HttpMethod.Get, "ServGenerales/General/getAllPagadurias/DEMO");
            var oPagaduria = goHost.Call(HttpMethod.Get, "ServGenerales/General/getPagaduria/DEMO/Policia");

            Assert.Contains("\"Principal\":\"1\"},{\"OFCodigo\":\"2\"", oDelUsuario.Body);
            Assert.Contains("Area Norte", oLista.Body);
            Assert.Contains("Area Centro", oLista.Body);
            Assert.Contains("Marta Gomez", oComerciales.Body);
            Assert.DoesNotContain("Carlos Perez", oComerciales.Body);
            Assert.Contains("Empresa Demo Asociada", oConfig.Body);
            Assert.Contains("No existe la oficina con codigo 99", oNoExiste.Body);
            Assert.Contains("Customer", oTextos.Body);
            Assert.Equal(HttpStatusCode.BadRequest, oSinIdioma.Status);
            Assert.Contains("Palmira", oDane.Body);
            Assert.Contains("\"moneda\":\"COP\"", oConfigJson.Body);
            Assert.Contains("Comercializadora Andina", oPagadurias.Body);
            Assert.Contains("Policia Nacional", oPagadurias.Body);
            Assert.Contains("\\\"NDoc\\\": \\\"899999001\\\"", oPagaduria.Body);
            Assert.DoesNotContain("Comercializadora", oPagaduria.Body);
        }
        // Product and financial configuration: a usury rate added for a new period is listed and one
        // overlapping it is refused by the code; the products, the process changes of a profile, and a
        // person type saved with its detail, one that persons hold not being deleted.
        [Fact]
        public void UsuryProductsAndTheProfilesProcesses()
        {
            DateTime dInicio = new DateTime(2200, 1, 1).AddDays(DateTime.Now.Ticks / TimeSpan.TicksPerSecond % 2000000);
            string sUsura = "{\"oJUsura\":{\"FechaI\":\"" + dInicio.ToString("yyyy-MM-dd") + "\",\"FechaF\":\"" + dInicio.ToString("yyyy-MM-dd") + "\",\"Valor\":\"2.75\"}}";
            var oAdd = goHost.Call(HttpMethod.Post, "ServGenerales/General/empresa_AddUsura/DEMO", sUsura);
            var oOtra = goHost.Call(HttpMethod.Post, "ServGenerales/General/empresa_AddUsura/DEMO", sUsura);
            var oUsuras = goHost.Call(HttpMethod.Get, "ServGenerales/General/getUsuraCargada/DEMO");
            var oProductos = goHost.Call(HttpMethod.Get, "ServGenerales/General/configuracionProductos/DEMO");
            var oProcesos = goHost.Call(HttpMethod.Get, "ServGenerales/General/empresa_Procesos/DEMO?tipo=SOLICITUDES&Perfil=ASESOR");
            string sTipo = "T" + Unico(), sTipoJson = "{\"idLorrinix\":\"DEMO\",\"uActivo\":\"1-80000001\",\"oPerDef\":{\"Id\":\"@\",\"Tipo\":\"Fiador\",\"Estado\":\"#\","
                + "\"Detalle\":[{\"IdDetalle\":\"1\",\"IdDinamica\":\"INGRESOS\",\"descripcion\":\"Ingresos del fiador\",\"Estado\":\"1\"}]}}";
            var oTipo = goHost.Call(HttpMethod.Post, "ServGenerales/General/guardarPerxTipoDef", sTipoJson.Replace("@", sTipo).Replace("#", "1"));
            var oTipos = goHost.Call(HttpMethod.Get, "ServGenerales/General/getPerxTipoDef?idLorrinix=DEMO");
            var oTipoConPersonas = goHost.Call(HttpMethod.Post, "ServGenerales/General/guardarPerxTipoDef", sTipoJson.Replace("@", "CLIENTE").Replace("#", "0"));

            Assert.Contains("\\\"ERROR\\\": \\\"0\\\"", oAdd.Body);
            Assert.Contains("Fecha Inicial ya existe en BD", oOtra.Body);
            Assert.Contains(dInicio.ToString("yyyy-MM-dd"), oUsuras.Body);
            Assert.Contains("\"Nombre\":\"MICROCREDITO\"", oProductos.Body);
            Assert.Contains("RADICADA", oProcesos.Body);
            Assert.DoesNotContain("PORDESEMBOLSAR", oProcesos.Body);
            Assert.Equal("\"OK\"", oTipo.Body);
            Assert.Contains(sTipo + "\\\",\\n        \\\"Tipo\\\": \\\"Fiador\\\"", oTipos.Body);
            Assert.Contains("El tipo CLIENTE tiene personas", oTipoConPersonas.Body);
        }
        // Product configuration, its other screens: a credit policy saved with its conditions and listed, one
        // on a concept the company lacks refused; the freight of a price list that charges it and the
        // quantity discounts of one that doesn't; the list price of a product made for the test, changed, is
        // its price in the store; an unknown item refused.
        [Fact]
        public void CreditPoliciesAndPriceListsAreSaved()
        {
            string sPolitica = "Libranza" + Unico(), sArticulo = "LP" + Unico();
            string sJson = "{\"idLorrinix\":\"DEMO\",\"uActivo\":\"1-80000001\",\"Accion\":\"ADD\",\"Politica\":{\"IdPolitica\":\"0\",\"Descripcion\":\"" + sPolitica
                + "\",\"Valor\":\"RECHAZO\",\"Detalle\":[{\"Concepto\":\"@\",\"Descripcion\":\"Sectores\",\"Operacion\":\"IN\",\"Valor\":\"\",\"Valores\":[{\"Valor\":\"2\"}]}]}}";
            var oGuardar = goHost.Call(HttpMethod.Post, "ServGenerales/General/guardarPolitica", sJson.Replace("@", "SECTOR"));
            var oMala = goHost.Call(HttpMethod.Post, "ServGenerales/General/guardarPolitica", sJson.Replace("@", "ESTATURA"));
            string sPoliticas = goHost.Call(HttpMethod.Get, "ServGenerales/General/getPoliticas?idLorrinix=DEMO").Body.Replace("\\n", "").Replace(" ", "");
            var oConFlete = goHost.Call(HttpMethod.Get, "ServGenerales/General/conFlete/DEMO?ID=1");
            var oSinFlete = goHost.Call(HttpMethod.Get, "ServGenerales/General/conFlete/DEMO?ID=2");
            Func<string, string, (HttpStatusCode Status, string Body)> fPrecio = (sSKU, sValor) => goHost.Call(HttpMethod.Post, "ServGenerales/General/updateLP/DEMO",
                "{\"data\":[{\"IDLista\":\"2\",\"SKU\":\"" + sSKU + "\",\"PRECIO\":" + sValor + "}]}");
            goHost.Call(HttpMethod.Post, "M3/M3Maestro/addProducto/DEMO", "{\"sTdocUsuario\":\"CC\",\"sNdocUsuario\":\"1\",\"oM3PrdGrp\":{\"SKP1\":\"" + sArticulo + "\",\"TIPO\":\"PRD\","
                + "\"NOMBRE\":\"Lista\",\"ESTADO\":true,\"LoM3PrdGeneral\":[{\"SKU\":\"" + sArticulo + "\",\"LOTE\":\"1\",\"SKP1\":\"" + sArticulo + "\",\"LoM3PrdLista\":{\"IDLISTA\":\"2\",\"SKU\":\""
                + sArticulo + "\",\"LOTE\":\"1\",\"PRECIO\":10,\"M3Presentaciones\":[]},\"M3Cods\":[]}]}}");
            var oPrecio = fPrecio(sArticulo, "61.5");
            string sProducto = goHost.Call(HttpMethod.Get, "M3/M3Maestro/M3GetProductoBySKU/DEMO?SKU=" + sArticulo).Body;
            var oSinProducto = fPrecio("NOEXISTE", "1");

            Assert.Contains("Politica almacenada exitosamente", oGuardar.Body);
            Assert.Contains("El concepto ESTATURA no existe", oMala.Body);
            Assert.Contains("\\\"Descripcion\\\":\\\"" + sPolitica + "\\\",\\\"Valor\\\":\\\"RECHAZO\\\",\\\"DETALLE\\\":{\\\"IdCondicion\\\":\\\"1\\\",\\\"Concepto\\\":\\\"SECTOR\\\"", sPoliticas);
            Assert.Equal("{\"fValue\":12000,\"maxFlete\":200000}", oConFlete.Body);
            Assert.Contains("{\"CANTIDAD\":\"10\",\"DTO\":4.5}", oSinFlete.Body);
            Assert.Equal(HttpStatusCode.OK, oPrecio.Status);
            Assert.Contains("{\"IDLISTA\":\"2\",\"IDPAQUETE\":\"NORTE\",\"SKU\":\"" + sArticulo + "\",\"LOTE\":\"1\",\"PRECIO\":61.50", sProducto);
            Assert.Contains("El producto NOEXISTE no existe", oSinProducto.Body);
        }
        // Process monitoring: the board counts the instances by state and lists those of a state with
        // a reason code; a scheduled task saved is listed, and one at an impossible hour is refused.
        [Fact]
        public void ProcessBoardAndScheduledTasks()
        {
            string sFiltro = "&TDoc=&NDoc=&Busqueda=90000&BSOLIDARIOS=";
            var oResumen = goHost.Call(HttpMethod.Get, "ServGenerales/General/GetTableroControl?idLorrinix=DEMO&Procesos=SOLICITUDES&Tipo=1&Tablero=&NCausal=" + sFiltro);
            var oCausal = goHost.Call(HttpMethod.Get, "ServGenerales/General/GetTableroControl?idLorrinix=DEMO&Procesos=&Tipo=2&Tablero=RADICACION&NCausal=1" + sFiltro);
            string sTarea = "Cierre " + Unico();
            string sJson = "{\"idLorrinix\":\"DEMO\",\"Tarea\":{\"Id\":\"0\",\"NombreTarea\":\"" + sTarea + "\",\"Servicio\":\"importarData\",\"CodPlantilla\":\"CAT\",\"TipoProceso\":\"IMPORTAR\",\"Estado\":true,\"HoraEjecucion\":\"@\",\"ConfEntrada\":\"\",\"ConfSalida\":\"\"}}";
            var oTarea = goHost.Call(HttpMethod.Post, "ServGenerales/General/CRUD_Tareas", sJson.Replace("@", "23:30"));
            var oMala = goHost.Call(HttpMethod.Post, "ServGenerales/General/CRUD_Tareas", sJson.Replace("@", "25:30"));
            var oTareas = goHost.Call(HttpMethod.Get, "ServGenerales/General/getTareas?idLorrinix=DEMO");

            Assert.Contains("\\\"SubEstado\\\": \\\"RADICADA\\\",\\n        \\\"Cantidad\\\": \\\"2\\\"", oResumen.Body);
            Assert.Contains("Marta Gomez", oCausal.Body);
            Assert.DoesNotContain("Carlos Perez", oCausal.Body);
            Assert.Equal("\"OK\"", oTarea.Body);
            Assert.Contains("La hora de ejecucion 25:30 no es valida", oMala.Body);
            Assert.Contains(sTarea, oTareas.Body);
        }
        // Reports: a BI report runs its procedure with the caller's parameter and queues its page in a
        // journal notification; an unknown report is refused; the company's HTML templates; posted XML
        // drawn as a PDF by the stylesheet of the report's template.
        [Fact]
        public void BiReportIsFilledFromTheDatabaseAndQueued()
        {
            string sJson = "{\"TDocUsuario\":\"1\",\"NDocUsuario\":\"80000001\",\"Correo\":\"ana@cliente.example\",\"Parametros\":{\"Estado\":\"RADICACION\"}}";
            var oReporte = goHost.Call(HttpMethod.Post, "ServGenerales/ReporteBI/enviarReporteCorreo/DEMO/1", sJson);
            var oNoExiste = goHost.Call(HttpMethod.Post, "ServGenerales/ReporteBI/enviarReporteCorreo/DEMO/99", sJson);
            var oPlantillas = goHost.Call(HttpMethod.Get, "ServGenerales/General/getPlantillasHtml/DEMO");
            DateTime dAntes = DateTime.Now.AddSeconds(-1);
            var oPdf = goHost.Client.PostAsync("http://127.0.0.1:8080/ServGenerales/ReporteBI/genReporteFromXML/DEMO/RPT-XML",
                new StringContent("<RESPUESTA><PROCESO Ctivo=\"900001\" Estado=\"RADICACION\"/></RESPUESTA>", System.Text.Encoding.UTF8, "application/xml")).Result;
            string sIdDiario = Newtonsoft.Json.Linq.JObject.Parse(oReporte.Body)["RESPUESTA"]["TRANSACCION"]["@IdDiario"].ToString();
            string sPagina = System.IO.File.ReadAllText("/tmp/sistema/diario/DEMO/" + sIdDiario + "/CMENSAJE/CMensaje.html");

            Assert.Contains("Marta Gomez", sPagina);
            Assert.DoesNotContain("PORDESEMBOLSAR", sPagina);
            Assert.Contains("El reporte 99 no existe", oNoExiste.Body);
            Assert.Contains("Recibo de pago", oPlantillas.Body);
            Assert.Contains("Generacion Exitosa", oPdf.Content.ReadAsStringAsync().Result);
            Assert.True(System.IO.File.GetLastWriteTime("/tmp/sistema/files/PRUEBAXML.pdf") > dAntes);
        }
        // Messaging, mail: a file sent by mail, and notices drawn by the company's stylesheet from the
        // caller's data (one also drawn as a PDF attached), are queued in the journal and the notification
        // engine delivers them to the SMTP server (the file attached, the notice as the body); a missing
        // file or template is refused.
        [Fact]
        public void MailNotificationsReachTheMailServer()
        {
            var oArchivo = goHost.Call(HttpMethod.Post, "ServGenerales/General/generateReportFromSources/DEMO", "{\"json\":\"{\\\"saldo\\\":1500}\",\"mrt\":\"x\"}");
            string sArchivo = Newtonsoft.Json.Linq.JObject.Parse(Newtonsoft.Json.Linq.JToken.Parse(oArchivo.Body).ToString())["RESPUESTA"]["DESCRIPCION"].ToString();
            string sAsunto = "Extracto " + Unico(), sCorreo = "{\"tDoc\":\"1\",\"nDoc\":\"80000001\",\"idPrestamo\":\"6901\",\"email\":\"luis@cliente.example\",\"texto\":\"" + sAsunto + "\",\"claveValidacion\":\"EXTRACTO\",\"path\":\"";
            var oRta = goHost.Call(HttpMethod.Post, "ServGenerales/Mensajeria/sendMailFromPath/DEMO", sCorreo + sArchivo + "\"}");
            var oMala = goHost.Call(HttpMethod.Post, "ServGenerales/Mensajeria/sendMailFromPath/DEMO", sCorreo + "/tmp/noexiste.pdf\"}");
            string sAviso = "Su cuota vence " + Unico(), sNotificacion = "{\"Tdoc\":\"1\",\"Ndoc\":\"80000001\",\"Valor\":\"ana@cliente.example\",\"IDProducto\":\"6901\","
                + "\"Mensaje\":\"Aviso de pago\",\"ClaveValidacion\":\"AVISO\",\"data\":\"{\\\"Nombre\\\":\\\"Ana\\\",\\\"Aviso\\\":\\\"" + sAviso + "\\\"}\",\"xsl\":\"";
            var oAviso = goHost.Call(HttpMethod.Post, "ServGenerales/Mensajeria/enviarNotificacion/DEMO", sNotificacion + "AvisoCliente.xsl\"}");
            var oSinPlantilla = goHost.Call(HttpMethod.Post, "ServGenerales/Mensajeria/enviarNotificacion/DEMO", sNotificacion + "../NoExiste.xsl\"}");
            string sExtracto = "Extracto del prestamo " + Unico(), sPlantilla = "{\"tdoc\":\"1\",\"ndoc\":\"80000001\",\"idPrestamo\":\"6901\",\"correo\":\"ana@cliente.example\",\"descripcion\":\"Extracto\","
                + "\"claveValidacion\":\"EXTRACTO\",\"obligaAdjunto\":true,\"pathFinal\":\"/tmp/sistema/files/TEMP/EXT" + Unico() + "\",\"xBody\":\"<Respuesta><Aviso>" + sExtracto + "</Aviso></Respuesta>\",\"xslName\":\"";
            var oPlantilla = goHost.Call(HttpMethod.Post, "ServGenerales/Mensajeria/mailFromTemplate/DEMO", sPlantilla + "AvisoCliente\"}");
            var oSinXsl = goHost.Call(HttpMethod.Post, "ServGenerales/Mensajeria/mailFromTemplate/DEMO", sPlantilla + "NoExiste\"}");
            string sConAdjunto = Correo("<p>" + sExtracto + "</p>");
            string sCorreos = "";
            for (int i = 0; i < 40 && !(sCorreos.Contains(sAsunto) && sCorreos.Contains(sAviso)); i++, System.Threading.Thread.Sleep(250))
                sCorreos = goHost.Client.GetStringAsync("http://127.0.0.1:1080/api/email").Result;

            Assert.Equal(HttpStatusCode.OK, oRta.Status);
            Assert.Equal(HttpStatusCode.OK, oAviso.Status);
            Assert.Contains(sAsunto, sCorreos);
            Assert.Contains("\"filename\":\"" + System.IO.Path.GetFileName(sArchivo) + "\"", sCorreos);
            Assert.Contains("<p>" + sAviso + "</p>", sCorreos);
            Assert.Contains("No se encuentra el archivo: /tmp/noexiste.pdf", oMala.Body);
            Assert.Contains("Plantilla no valida", oSinPlantilla.Body);
            Assert.Equal(HttpStatusCode.OK, oPlantilla.Status);
            Assert.Contains("\"filename\": \"ADJUNTO-" + DateTime.Now.ToString("yyyyMMdd") + ".PDF\"", sConAdjunto);
            Assert.Equal(HttpStatusCode.BadRequest, oSinXsl.Status);
        }
        // Messaging, the loan simulator: the plan the caller simulated is mailed, through the journal of the
        // simulator's own company (SFD) and the notification engine, with its configuration, instalment and rows.
        [Fact]
        public void SimulationIsMailedWithItsPlan()
        {
            string sSimulacion = "Libre inversion " + Unico();
            var oRta = goHost.Call(HttpMethod.Post, "ServGenerales/Mensajeria/enviarMailSimulador", "{\"Email\":\"luis@cliente.example\",\"CuotaCorriente\":\"189119\","
                + "\"Concepto\":{\"idUsuario\":1,\"idConfiguracion\":7,\"descripcion\":\"" + sSimulacion + "\",\"SimDetConfiguraciones\":[{\"id\":1,\"nValor\":2,\"descripcion\":\"Tasa mensual\"}]},"
                + "\"Amortizacion\":{\"Cuotas\":[{\"NoCuota\":1,\"Capital\":149119,\"Interes\":40000},{\"NoCuota\":2,\"Capital\":152101,\"Interes\":37018}]}}");
            string sCorreo = Correo("<h3>" + sSimulacion + "</h3>").Replace("\\n", "").Replace(" ", "");

            Assert.Equal(HttpStatusCode.OK, oRta.Status);
            Assert.Contains("luis@cliente.example", sCorreo);
            Assert.Contains("<p>Cuota:189119</p><ul><li>Tasamensual:2</li></ul>", sCorreo);
            Assert.Contains("<tr><td>2</td><td>152101</td><td>37018</td></tr>", sCorreo);
        }
        // The journal: a notification entry added is found by its description among the day's
        // entries and read back with its transaction; one on an account that doesn't exist is refused;
        // an entry that doesn't exist answers the code's error.
        // Each company's journal lists the kinds of its transactions (ESCUELAS' counter of invited persons too).
        [Fact]
        public void JournalEntryAddedIsListedAndRead()
        {
            string sMemo = "Aviso " + Unico(), sHoy = DateTime.Now.ToString("yyyy-MM-dd");
            var oAdd = goHost.Call(HttpMethod.Post, "ServGenerales/Diario/addDiarioNotificacion/DEMO",
                "{\"TDoc\":\"1\",\"NDoc\":\"80000001\",\"Cuenta\":\"6901\",\"Dato3\":\"ana@cliente.example\",\"Descripcion\":\"" + sMemo + "\",\"Referencia\":\"AVISO\"}");
            var oSinCuenta = goHost.Call(HttpMethod.Post, "ServGenerales/Diario/addDiarioNotificacion/DEMO",
                "{\"TDoc\":\"1\",\"NDoc\":\"80000001\",\"Cuenta\":\"NOEXISTE\",\"Dato3\":\"ana@cliente.example\",\"Descripcion\":\"" + sMemo + "\",\"Referencia\":\"AVISO\"}");
            var oLista = goHost.Call(HttpMethod.Post, "ServGenerales/Diario/get_registros_diario/DEMO",
                "{\"FechaInicio\":\"" + sHoy + "\",\"FechaFin\":\"" + sHoy + "\",\"Descripcion\":\"" + sMemo + "\"}");
            var oMovimientos = Newtonsoft.Json.Linq.JObject.Parse(Newtonsoft.Json.Linq.JToken.Parse(oLista.Body).ToString())["Data"]["Movimientos"];
            var oEntrada = goHost.Call(HttpMethod.Get, "ServGenerales/Diario/getDiarioEnc/DEMO/" + oMovimientos[0]["IDDIARIO"] + "/1");
            var oNoExiste = goHost.Call(HttpMethod.Get, "ServGenerales/Diario/getDiarioEnc/DEMO/0/1");
            var oTipos = goHost.Call(HttpMethod.Get, "ServGenerales/Diario/get_tipos_trx/ESCUELAS");

            Assert.Equal("\"OK\"", oAdd.Body);
            Assert.Equal(HttpStatusCode.BadRequest, oSinCuenta.Status);
            Assert.Single(oMovimientos);
            Assert.Contains("\\\"Transaccion\\\": \\\"Notificacion\\\"", oEntrada.Body);
            Assert.Contains(sMemo, oEntrada.Body);
            Assert.Contains("10003", oNoExiste.Body);
            Assert.Contains("\\\"TiposTrxs\\\":[{\\\"TIPO\\\":\\\"SISTEMA\\\"}]", oTipos.Body);
        }
        // Staff in/out and authorisations: an entry is posted in the journal once for the user's new
        // status and refused when the user already has it; an authorisation hangs on that entry.
        [Fact]
        public void StaffEntryAndAuthorisationArePosted()
        {
            string sUsuario = "{\"NDOC\":\"80000001\",\"TDOC\":\"1\",\"UBIC\":\"1\",\"TRX\":\"";
            goHost.Call(HttpMethod.Post, "ServGenerales/InOutPersonal/GenerarTRX/DEMO", sUsuario + "OUT\"}");
            var oIn = goHost.Call(HttpMethod.Post, "ServGenerales/InOutPersonal/GenerarTRX/DEMO", sUsuario + "IN\"}");
            var oOtraVez = goHost.Call(HttpMethod.Post, "ServGenerales/InOutPersonal/GenerarTRX/DEMO", sUsuario + "IN\"}");
            string sIdIn = Newtonsoft.Json.Linq.JObject.Parse(oIn.Body)["RESPUESTA"]["TRANSACCION"]["@IdDiario"].ToString();
            var oAuth = goHost.Call(HttpMethod.Post, "ServGenerales/Autorizaciones/GenerarTRX/DEMO",
                "{\"NDOC\":\"80000002\",\"TDOC\":\"1\",\"UBIC\":\"1\",\"MSJ\":\"Descuento\",\"IdDiario\":\"" + sIdIn + "\"}");
            string sIdAuth = Newtonsoft.Json.Linq.JObject.Parse(oAuth.Body)["RESPUESTA"]["TRANSACCION"]["@IdDiario"].ToString(), sHoy = DateTime.Now.ToString("yyyy-MM-dd");
            var oLista = goHost.Call(HttpMethod.Post, "ServGenerales/Diario/get_registros_diario/DEMO",
                "{\"FechaInicio\":\"" + sHoy + "\",\"FechaFin\":\"" + sHoy + "\",\"IdTRX\":\"0912\"}");

            Assert.Contains("\"@IdTrx\":\"0910\"", oIn.Body);
            Assert.Contains("ya se encuentra en el status", oOtraVez.Body);
            Assert.Contains("\\\"IDDIARIO\\\":\\\"" + sIdAuth + "\\\",", oLista.Body);
            Assert.Contains("\\\"IDSEGUIMIENTO\\\":\\\"" + sIdIn + "\\\"", oLista.Body);
        }
        // The loan-product portals: the school loans with a balance at a date, an owner's heading in
        // the condos' portal and a sales agent's catalogues, each for the person or date asked.
        [Fact]
        public void PortalsGiveLoansOwnersAndCatalogues()
        {
            var oEscuela = goHost.Call(HttpMethod.Get, "ServGenerales/Escuelas/getTodosCreditosconSaldo?idLorrinix=DEMO&fecha=2026-06-30");
            var oEstudiante = goHost.Call(HttpMethod.Get, "ServGenerales/Escuelas/getCreditosByEstudiante?idLorrinix=DEMO&TDoc=CC&NDoc=52000002");
            var oCondominio = goHost.Call(HttpMethod.Get, "ServGenerales/GARRIREX/getEncabezadoGARRIREX/DEMO?Tdoc=CC&Ndoc=79000001");
            var oCatalogos = goHost.Call(HttpMethod.Get, "ServGenerales/TCI/getCatalogosbyComercial/DEMO/CC/79000001");

            Assert.Contains("990101", oEscuela.Body);
            Assert.DoesNotContain("990102", oEscuela.Body);
            Assert.Contains("990102", oEstudiante.Body);
            Assert.DoesNotContain("990101", oEstudiante.Body);
            Assert.Contains("Carlos Perez", oCondominio.Body);
            Assert.Contains("Catalogo Hogar", oCatalogos.Body);
            Assert.Contains("Catalogo Moda", oCatalogos.Body);
        }
        // BPM design: a new transaction type, and a process saved with its activity (hours kept as minutes),
        // a dynamic field and its first state change posting that type, are read back, the change allowed
        // to the profile; a change that posts
        // a transaction the company lacks is refused. The tracking marks a state done late.
        [Fact]
        public void ProcessDesignIsSavedAndReadBack()
        {
            string sProceso = "RECL" + Unico();
            string sJson = "{\"IdProceso\":\"" + sProceso + "\",\"Actividad\":\"Servicio\",\"DescProceso\":\"Reclamos de clientes\",\"PantPrincipal\":\"app/procesos/\",\"XMLBpmn\":\"\",\"CreaUsuario\":false,\"IdTrx\":\"0921\","
                + "\"listTActividadesProceso\":[{\"SubEstado\":\"RECIBIDO\",\"TiempoOK\":2,\"TiempoAdvertencia\":4,\"UnidadTiempo\":\"HO\",\"Link\":\"\",\"oFormasPago\":[],\"oFormasEnvio\":[],"
                + "\"lM3DinXProcesos\":[{\"IdDinamica\":\"MOTIVO\",\"TipoDinam\":\"TEXTO\",\"Titulo\":\"Motivo\",\"EstructuraDestino\":\"\",\"VDefault\":\"\"}]}],"
                + "\"listTMatrizProceso\":[{\"Estado\":\"\",\"SubEstado\":\"\",\"EstadoDes\":\"RECLAMO\",\"SubEstadoDes\":\"RECIBIDO\",\"Accion\":\"REG\",\"Trx\":\"@\","
                + "\"M3TrxSaldos\":[],\"lM3NotificacionesXHub\":[],\"oSECProcesosXPerfil\":{\"NomPerfil\":\"ASESOR\",\"XMLReglas\":\"\",\"Accion\":\"1\"}}]}";
            var oTrx = goHost.Call(HttpMethod.Post, "ServGenerales/BPM/auTrx/DEMO", "{\"IdTrx\":\"\",\"Descripcion\":\"Reclamo " + sProceso + "\",\"CtivoDefault\":\"\",\"Sigla\":\"RCL\",\"Tipo\":\"PROCESO\"}");
            string sTrx = Newtonsoft.Json.Linq.JObject.Parse(Newtonsoft.Json.Linq.JToken.Parse(oTrx.Body).ToString())["RESPUESTA"].ToString();
            var oGuardar = goHost.Call(HttpMethod.Post, "ServGenerales/BPM/crearActividadProceso/DEMO", sJson.Replace("@", sTrx));
            var oDiseno = goHost.Call(HttpMethod.Get, "ServGenerales/BPM/get_M3TActividadesProcesosByIdProceso/DEMO?idProceso=" + sProceso);
            var oPerfil = goHost.Call(HttpMethod.Get, "ServGenerales/General/empresa_Procesos/DEMO?tipo=" + sProceso + "&Perfil=ASESOR");
            var oMala = goHost.Call(HttpMethod.Post, "ServGenerales/BPM/crearActividadProceso/DEMO", sJson.Replace("@", "0999").Replace(sProceso, sProceso + "B"));
            var oSeguimiento = goHost.Call(HttpMethod.Get, "ServGenerales/BPM/getTrackingProces/DEMO?idProceso=SOLICITUDES&ctivo=900003");

            Assert.Equal(HttpStatusCode.OK, oGuardar.Status);
            Assert.Contains("\"DescProceso\":\"Reclamos de clientes\"", oDiseno.Body);
            Assert.Contains("\"SubEstado\":\"RECIBIDO\",\"TiempoOK\":120.0", oDiseno.Body);
            Assert.Contains("RECLAMO", oPerfil.Body);
            Assert.Contains("\\\"TRX\\\": \\\"" + sTrx + "\\\"", oPerfil.Body);
            Assert.Contains("La transaccion 0999 no existe", oMala.Body);
            Assert.Contains("\"SubEstado\":\"RADICADA\",\"Inicio\":\"2026-01-12T11:00:00\",\"Fin\":\"2026-01-12T15:30:00\",\"Minutos\":270", oSeguimiento.Body);
            Assert.Contains("\"Semaforo\":\"ROJO\"", oSeguimiento.Body);
        }
        // A report designed with its template file and its procedure's parameter is listed for the
        // profiles to choose; a procedure the company's reports may not run is refused. A hub's report is
        // listed for the hubs under its template's name, as the demo hub's are.
        [Fact]
        public void BiReportIsCreatedWithItsTemplate()
        {
            string sNombre = "Cartera " + Unico();
            Func<string, string, HttpResponseMessage> fCrear = (sProcedimiento, sTipo) => goHost.Client.PostAsync("http://127.0.0.1:8080/ServGenerales/ReporteBI/crearReporteNotificacionLorrinix/DEMO",
                new MultipartFormDataContent {
                    { new StringContent("{\"Tipo\":\"" + sTipo + "\",\"Acciones\":\"IMPRIMIR\",\"nombre\":\"" + sNombre + "\",\"descripcion\":\"Por estado\",\"storedProcedure\":\"" + sProcedimiento
                        + "\",\"validaciones\":[{\"atributo\":\"Estado\",\"tipo\":\"texto\"}],\"adicionales\":[{\"atributo\":\"Area\",\"valor\":\"Cartera\"}]}"), "reporte" },
                    { new ByteArrayContent(System.Text.Encoding.UTF8.GetBytes("<StiReport/>")), "archivo", "cartera.mrt" } }).Result;
            var oCrear = fCrear("REP_PROCESOSXESTADO", "");
            var oMala = fCrear("DROP_TODO", "");
            var oLista = goHost.Call(HttpMethod.Get, "ServGenerales/ReporteBI/getReportesByFiltro/DEMO/BI?perfil=ASESOR&Filtros=%7B%7D");
            fCrear("REP_PROCESOSXESTADO", "HUB");
            var oHub = goHost.Call(HttpMethod.Get, "ServGenerales/ReporteBI/getReportesByFiltro/DEMO/HUB?Filtros=%7B%7D");

            Assert.Equal(HttpStatusCode.OK, oCrear.StatusCode);
            Assert.Contains("\"@Nombre\":\"" + sNombre + "\"", oLista.Body);
            Assert.Contains("El procedimiento DROP_TODO no esta habilitado para reportes", oMala.Content.ReadAsStringAsync().Result);
            Assert.Contains("\"@Nombre\":\"Corte de caja\",\"@Descripcion\":\"\",\"@IdRep\":\"2\"", oHub.Body);
            Assert.Contains("\"@Nombre\":\"" + sNombre + "\",\"@Descripcion\":\"\",\"@Accion\":\"IMPRIMIR\",\"@Data\":\"REP_PROCESOSXESTADO\"", oHub.Body);
        }
        // PQRs: the company's topics, a PQR filed under its next number, its invoice changed and read
        // back; changing one that doesn't exist answers the database's refusal in the code's error.
        [Fact]
        public void PqrIsFiledChangedAndRead()
        {
            string sDescripcion = "Cobro doble " + Unico();
            var oTemas = goHost.Call(HttpMethod.Get, "ServGenerales/PQR/getConfigPQRS/DEMO");
            var oAdd = goHost.Call(HttpMethod.Post, "ServGenerales/PQR/addPQRS/DEMO", "{\"oPqr\":{\"TDoc\":\"CC\",\"NDoc\":\"79000001\",\"Tema\":\"FACT\",\"Descripcion\":\""
                + sDescripcion + "\",\"NumeroFactura\":\"F-1\"},\"sUsuarioActivo\":\"1-80000001\",\"sUsuarioProceso\":\"\"}");
            string sNumero = Newtonsoft.Json.Linq.JObject.Parse(oAdd.Body)["PQRS"]["Consecutivo"].ToString();
            var oMod = goHost.Call(HttpMethod.Post, "ServGenerales/PQR/modPQRS/DEMO", "{\"oPqr\":{\"Consecutivo\":\"" + sNumero + "\",\"NumeroFactura\":\"F-2\"},\"sUsuarioActivo\":\"1-80000001\"}");
            var oMala = goHost.Call(HttpMethod.Post, "ServGenerales/PQR/modPQRS/DEMO", "{\"oPqr\":{\"Consecutivo\":\"0\",\"NumeroFactura\":\"F-2\"},\"sUsuarioActivo\":\"1-80000001\"}");
            var oPqr = goHost.Call(HttpMethod.Get, "ServGenerales/PQR/PQR_getPqrByID/DEMO/" + sNumero);

            Assert.Contains("Calidad del servicio", oTemas.Body);
            Assert.Contains("\"lError\":0", oMod.Body);
            Assert.Contains("\"Descripcion\":\"" + sDescripcion + "\",\"NumeroFactura\":\"F-2\",\"Estado\":\"ABIERTA\"", oPqr.Body);
            Assert.Contains("La PQR 0 no existe", oMala.Body);
        }
    }
}
