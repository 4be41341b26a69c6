using System;
using System.IO;
using System.Net;
using System.Net.Http;
using System.Text.RegularExpressions;
using Xunit;

namespace Host.Tests
{
    /// <summary>Personas' jobs through the running app, for the demo company; each test writes
    /// persons with a document number of its own.</summary>
    [Collection("Host")]
    public class PersonasTests
    {
        private readonly HostFixture goHost;

        public PersonasTests(HostFixture oHost) { goHost = oHost; }

        /// <summary>A document number no earlier run has used.</summary>
        internal static string NuevoDoc() { return (DateTime.UtcNow.Ticks / 1000 % 10000000000).ToString(); }

        /// <summary>Registers a natural person through CRU_PERSONAS and answers its document; with a
        /// password, the person is a system user (ASESOR) who logs in with it.</summary>
        internal static string RegistrarPersona(HostFixture oHost, string sNombre1, string sApellido1, string sClave = "")
        {
            string sNDoc = NuevoDoc();
            var oAnswer = oHost.Call(HttpMethod.Post, "Personas/Personas/CRU_PERSONAS",
                "{IdLorrinix:'DEMO',TDOC:'1',oPersona:{TipoDoc:'1',NoDoc:'" + sNDoc + "',Nombre1:'" + sNombre1 + "',Nombre2:'',Apellido1:'" + sApellido1 +
                "',Apellido2:'',Celular:'300" + sNDoc.Substring(3) + "',Email:'" + sNDoc + "@demo.test',Clave:'" + sClave + "',FechaNac:'1990-05-01',Sexo:'F'," + (sClave == "" ? "" : "UsuarioSistema:{NOMBREPERFIL:'ASESOR',Estado:1},") +
                "PContactoList:[{Tipo:'CORREO',Nombre:'CORREO',Valor1:'" + sNDoc + "@demo.test',Principal:'1'}],PerXTipo:[{Id:'CLIENTE',ADICIONALES:[]}]}}");
            Assert.Equal(HttpStatusCode.OK, oAnswer.Status);
            return sNDoc;
        }

        [Fact]
        public void CruPersonasGuardaLaPersonaYSusDatosYSeLee()
        {
            string sNDoc = RegistrarPersona(goHost, "Ana", "Lopez");

            var oAnswer = goHost.Call(HttpMethod.Get, "Personas/Personas/DEMO/1/" + sNDoc);

            Assert.Equal(HttpStatusCode.OK, oAnswer.Status);
            Assert.Contains("\"Nombre1\":\"Ana\"", oAnswer.Body);
            Assert.Contains("\"FechaNac\":\"1990-05-01\"", oAnswer.Body);
            Assert.Contains("\"Email\":\"" + sNDoc + "@demo.test\"", oAnswer.Body);
            // A person without a document is the procedure's own error.
            oAnswer = goHost.Call(HttpMethod.Post, "Personas/Personas/CRU_PERSONAS",
                "{IdLorrinix:'DEMO',TDOC:'1',oPersona:{TipoDoc:'',NoDoc:'12345',Nombre1:'X',Clave:'',PerXTipo:[]}}");
            Assert.Equal(HttpStatusCode.BadRequest, oAnswer.Status);
            Assert.Contains("obligatorios", oAnswer.Body);
            // A contact whose principal flag is neither yes nor no fails the whole person.
            Assert.Equal(HttpStatusCode.BadRequest, goHost.Call(HttpMethod.Post, "Personas/Personas/CRU_PERSONAS", "{IdLorrinix:'DEMO',TDOC:'1',oPersona:{TipoDoc:'1',NoDoc:'" + NuevoDoc() +
                "',Nombre1:'Eva',Apellido1:'Rechazada',Clave:'',PContactoList:[{Tipo:'CORREO',Nombre:'CORREO',Valor1:'eva@demo.test',Principal:'si'}],PerXTipo:[]}}").Status);
        }

        [Fact]
        public void BuscaPersonasPorNombreYDocumento()
        {
            string sNDoc = RegistrarPersona(goHost, "Zoila", "Buscada");
            RegistrarPersona(goHost, "Zoila", "Otra");

            var oParcial = goHost.Call(HttpMethod.Get, "Personas/Personas/getPersonas/DEMO?busqueda=Zoila");
            var oExacto = goHost.Call(HttpMethod.Get, "Personas/Personas/getPersonasExactoNombre?idLorrinix=DEMO&sBusqueda=" + sNDoc);

            Assert.True(oParcial.Body.Split(new[] { "Zoila" }, StringSplitOptions.None).Length > 2, oParcial.Body);
            Assert.Contains(sNDoc, oExacto.Body);
            Assert.Contains("Zoila", oExacto.Body);
        }

        [Fact]
        public void LaEmpresaSeRegistraSeActualizaYSeLee()
        {
            string sNDoc = NuevoDoc();
            Assert.Equal(HttpStatusCode.OK, goHost.Call(HttpMethod.Post, "Personas/Personas/CRU_PERSONAS", "{IdLorrinix:'DEMO',TDOC:'3',oPersona:{TipoDoc:'3',NoDoc:'" +
                sNDoc + "',RazonSocial:'ACME SAS',Celular:'6015551234',Email:'acme@demo.test',Clave:'',TipoEntidad:'SAS',ActividaEconomica:'Comercio',PerXTipo:[]}}").Status);

            var oAnswer = goHost.Call(HttpMethod.Put, "Personas/Personas/PJuridica", "{IdKatios:'DEMO',TipoDoc:'3',NoDoc:'" + sNDoc + "',TipoEntidad:'SA',ActividaEconomica:'Industria'}");
            Assert.Equal(HttpStatusCode.OK, oAnswer.Status);
            oAnswer = goHost.Call(HttpMethod.Get, "Personas/Personas/getPJuridicaSimple/DEMO?TDoc=3&NDoc=" + sNDoc);
            Assert.Contains("\"TipoEntidad\":\"SA\",\"ActividaEconomica\":\"Industria\"", oAnswer.Body);
            Assert.Contains("\"RazonSocial\":\"ACME SAS\"", oAnswer.Body);
            // A company that was never registered is not updated.
            Assert.Equal(HttpStatusCode.BadRequest, goHost.Call(HttpMethod.Put, "Personas/Personas/PJuridica", "{IdKatios:'DEMO',TipoDoc:'3',NoDoc:'0000',TipoEntidad:'SA'}").Status);
        }

        [Fact]
        public void ContactosYDireccionesSeAgreganListanYBorran()
        {
            string sNDoc = RegistrarPersona(goHost, "Ana", "Contactos");
            goHost.Call(HttpMethod.Post, "Personas/Personas/addPContacto/DEMO", "{TDoc:'1',NDoc:'" + sNDoc + "',Tipo:'MOVIL',Nombre:'CELULAR',Valor1:'3109998877',Principal:'0'}");
            goHost.Call(HttpMethod.Post, "Personas/Personas/addPDirecciones/DEMO", "{TDoc:'1',NDoc:'" + sNDoc + "',TDireccion:'CASA',Linea1:'Calle 1 # 2-3',PCNoContrato:0}");
            goHost.Call(HttpMethod.Post, "Personas/Personas/addPDirecciones/DEMO", "{TDoc:'1',NDoc:'" + sNDoc + "',TDireccion:'OFICINA',Linea1:'Carrera 7 # 8-9',PCNoContrato:0}");

            Assert.Contains("\"Valor1\":\"3109998877\"", goHost.Call(HttpMethod.Get, "Personas/Personas/getPContactoByTipo/DEMO?NDOC=" + sNDoc + "&TDOC=1&TIPO=MOVIL").Body);
            Assert.Contains("\"Linea1\":\"Carrera 7 # 8-9\"", goHost.Call(HttpMethod.Get, "Personas/Personas/getPDirecciones/DEMO?NDOC=" + sNDoc + "&TDOC=1").Body);

            goHost.Call(HttpMethod.Post, "Personas/Personas/delPContacto/DEMO", "{TDoc:'1',NDoc:'" + sNDoc + "',Tipo:'MOVIL',Principal:'0',IdContacto:2}");
            Assert.Equal("[]", goHost.Call(HttpMethod.Get, "Personas/Personas/getPContactoByTipo/DEMO?NDOC=" + sNDoc + "&TDOC=1&TIPO=MOVIL").Body);
            Assert.Equal(HttpStatusCode.OK, goHost.Call(HttpMethod.Post, "Personas/Personas/delPDireccion/DEMO", "{TDoc:'1',NDoc:'" + sNDoc + "',PCNoContrato:1}").Status);
            var oOtraVez = goHost.Call(HttpMethod.Post, "Personas/Personas/delPDireccion/DEMO", "{TDoc:'1',NDoc:'" + sNDoc + "',PCNoContrato:1}");
            Assert.Equal(HttpStatusCode.BadRequest, oOtraVez.Status);
            Assert.Contains("Error al eliminar direccion", oOtraVez.Body);
        }

        [Fact]
        public void LasCuentasBancariasSeRegistranListanYBorran()
        {
            string sNDoc = RegistrarPersona(goHost, "Ana", "Cuentas");
            foreach (string sCuenta in new[] { "PCIdBanco:'07',PCNombreBanco:'Bancolombia',PCTipoCuenta:'1',PCNoCuenta:'123',Principal:1", "PCIdBanco:'51',PCNombreBanco:'Davivienda',PCTipoCuenta:'2',PCNoCuenta:'987',Principal:0" })
                Assert.Equal(HttpStatusCode.OK, goHost.Call(HttpMethod.Post, "Personas/Personas/registrarCuentaV2/DEMO", "{pCuenta:{tDocumento:'1',nDococumento:'" + sNDoc + "',PCIdCuenta:''," + sCuenta + "}}").Status);

            Assert.Contains("Davivienda", goHost.Call(HttpMethod.Get, "Personas/Personas/getCuentasxTNDoc/DEMO/1/" + sNDoc + "/0").Body);
            Assert.Equal(HttpStatusCode.OK, goHost.Call(HttpMethod.Post, "Personas/Personas/delCuenta/DEMO", "{pCuentas:[{TDoc:'1',NDoc:'" + sNDoc + "',PCIdCuenta:'2'}]}").Status);
            string sCuentas = goHost.Call(HttpMethod.Get, "Personas/Personas/getCuentasxTNDoc/DEMO/1/" + sNDoc + "/0").Body;
            Assert.Contains("Bancolombia", sCuentas);
            Assert.DoesNotContain("Davivienda", sCuentas);
            Assert.Equal(HttpStatusCode.BadRequest, goHost.Call(HttpMethod.Post, "Personas/Personas/delCuenta/DEMO", "{pCuentas:[{TDoc:'1',NDoc:'" + sNDoc + "',PCIdCuenta:'2'}]}").Status);
        }

        [Fact]
        public void ElComercialQuedaEnSusOficinas()
        {
            string sNDoc = RegistrarPersona(goHost, "Carlos", "Comercial");
            var oAnswer = goHost.Call(HttpMethod.Post, "Personas/Personas/addComercial/DEMO", "{TDoc:'1',NDoc:'" + sNDoc + "',CodOficina:1,Estado:true,Cargo:1,PComision:1.5," +
                "OficinasXComercial:[{OfCodigo:'2',Principal:'true',TDoc:'1',NDoc:'" + sNDoc + "'}],OficinasXUsuario:[{OfCodigo:'1',Principal:'true',TDoc:'1',NDoc:'" + sNDoc + "'}]}");
            Assert.Contains("Comercial Creado", oAnswer.Body);
            // The agent now holds the COMERCIAL type.
            Assert.Contains("Asesor comercial", goHost.Call(HttpMethod.Get, "Personas/PerXTipos/getBusquedaPersonaXTipo/DEMO?NDOC=" + sNDoc + "&TDOC=1&TIPO=COMERCIAL").Body);
            // An office the company does not have is refused, also ahead of one it has.
            Assert.Equal(HttpStatusCode.BadRequest, goHost.Call(HttpMethod.Post, "Personas/Personas/addComercial/DEMO", "{TDoc:'1',NDoc:'" + sNDoc + "',CodOficina:99,Estado:true,OficinasXComercial:[],OficinasXUsuario:[]}").Status);
            string Oficinas(string sOficina) => "[{OfCodigo:'99',Principal:'false',TDoc:'1',NDoc:'" + sNDoc + "'},{OfCodigo:'" + sOficina + "',Principal:'true',TDoc:'1',NDoc:'" + sNDoc + "'}]";
            Assert.Equal(HttpStatusCode.BadRequest, goHost.Call(HttpMethod.Post, "Personas/Personas/addComercial/DEMO", "{TDoc:'1',NDoc:'" + sNDoc + "',CodOficina:1,Estado:true,OficinasXComercial:" + Oficinas("2") + ",OficinasXUsuario:[]}").Status);
            Assert.Equal(HttpStatusCode.BadRequest, goHost.Call(HttpMethod.Post, "Personas/Personas/addComercial/DEMO", "{TDoc:'1',NDoc:'" + sNDoc + "',CodOficina:1,Estado:true,OficinasXComercial:[],OficinasXUsuario:" + Oficinas("1") + "}").Status);
        }

        [Fact]
        public void LasReferenciasSeReemplazanYSeLeen()
        {
            string sNDoc = RegistrarPersona(goHost, "Ana", "Referencias");
            goHost.Call(HttpMethod.Post, "Personas/Personas/auReferencia/DEMO", "{TDoc:1,NDoc:'" + sNDoc + "',Nombre:'Pedro Perez',CelularReferencia:'3005551111',TipoReferencia:1}");
            var oAnswer = goHost.Call(HttpMethod.Post, "Personas/Referencia/DEMO", "{TDoc:'1',NDoc:'" + sNDoc + "',Referencias:[{Ndoc:'111',Nombre:'Luisa Gomez',Celular:'3001112233',tiempoconocer:'5'}]," +
                "Referenciasc:[{Ndoc:'900',Nombre:'Almacen X',Celular:'6015550000',tiempoconocer:'2'}]}");
            Assert.Equal(HttpStatusCode.OK, oAnswer.Status);

            string sLista = goHost.Call(HttpMethod.Get, "Personas/Personas/getPerReferencias/DEMO/1/" + sNDoc + "/1").Body;
            Assert.Contains("Luisa Gomez", sLista);
            Assert.Contains("Almacen X", sLista);
            Assert.DoesNotContain("Pedro Perez", sLista);
            // A reference of a person that was never registered is refused.
            Assert.Equal(HttpStatusCode.BadRequest, goHost.Call(HttpMethod.Post, "Personas/Referencia/DEMO", "{TDoc:'1',NDoc:'0000',Referencias:[{Ndoc:'1',Nombre:'X',tiempoconocer:'1'}]}").Status);
        }

        [Fact]
        public void LaJornadaSeGuardaYSeLeeConSusClasesDeHoras()
        {
            string sNDoc = RegistrarPersona(goHost, "Julio", "Turnos");
            string sId = sNDoc.Substring(2);
            var oAnswer = goHost.Call(HttpMethod.Post, "Personas/Jornadas/postJornadas/DEMO", "{Jornadas:[{idjornada:'" + sId + "',fhinicio:'2024-03-04 07:00',fhfin:'2024-03-04 17:00',rol:'CAJA'," +
                "detalle:[{tdoc:'1',ndoc:'" + sNDoc + "',detallehoras:[{fhentrada:'2024-03-04 07:00',fhsalida:'2024-03-04 17:00',difhoras:'10'}]}]}]}");
            Assert.Equal(HttpStatusCode.OK, oAnswer.Status);

            oAnswer = goHost.Call(HttpMethod.Get, "Personas/Jornadas/jornada/DEMO/" + sId);
            Assert.Contains("\"ndoc\":\"" + sNDoc + "\",\"nombres\":\"Julio\",\"HL\":8.5,\"HED\":1.5", oAnswer.Body);
            Assert.Contains("\"idjornada\"", goHost.Call(HttpMethod.Get, "Personas/Jornadas/getLastIdJornadas/DEMO").Body);
            // A range from a day that does not exist is the lookup's error.
            Assert.Equal(HttpStatusCode.BadRequest, goHost.Call(HttpMethod.Get, "Personas/Jornadas/jornadas/DEMO/2024-02-30/2024-03-31").Status);
        }

        [Fact]
        public void LosTiposDeUnaPersonaSeAsignanLeenYQuitan()
        {
            string sNDoc = RegistrarPersona(goHost, "Pablo", "Proveedor");
            Assert.Equal(HttpStatusCode.OK, goHost.Call(HttpMethod.Post, "Personas/PerXTipos/auPerXTipo/DEMO", "{TDoc:'1',NDoc:'" + sNDoc + "',Id:'PROVEEDOR',ADICIONALES:[{IdDetalle:'PLAZOPAGO',Valor:'30'}]}").Status);

            var oAnswer = goHost.Call(HttpMethod.Get, "Personas/PerXTipos/getBusquedaPersonaXTipo/DEMO?NDOC=" + sNDoc + "&TDOC=1&TIPO=PROVEEDOR");
            Assert.Contains("\"ADICIONALES\":[{\"IdDetalle\":\"PLAZOPAGO\",\"Valor\":\"30\"}],\"Nombres\":\"Pablo\"", oAnswer.Body);
            Assert.Contains("CLIENTE", goHost.Call(HttpMethod.Get, "Personas/Personas/getPerTipoDefByNdoc/DEMO/" + sNDoc).Body);

            Assert.Equal(HttpStatusCode.OK, goHost.Call(HttpMethod.Post, "Personas/PerXTipos/delPerXTipo/DEMO", "{TDoc:'1',NDoc:'" + sNDoc + "',Id:'PROVEEDOR'}").Status);
            oAnswer = goHost.Call(HttpMethod.Get, "Personas/PerXTipos/getBusquedaPersonaXTipo/DEMO?NDOC=" + sNDoc + "&TDOC=1&TIPO=PROVEEDOR");
            Assert.Equal(HttpStatusCode.BadRequest, oAnswer.Status);
            // A type the company does not define is refused.
            Assert.Contains("NOEXISTE no existe", goHost.Call(HttpMethod.Post, "Personas/PerXTipos/auPerXTipo/DEMO", "{TDoc:'1',NDoc:'" + sNDoc + "',Id:'NOEXISTE',ADICIONALES:[]}").Body);
        }

        [Fact]
        public void LaIdentidadSeValidaConElCuestionarioDelGateway()
        {
            string sNDoc = NuevoDoc();
            goHost.Call(HttpMethod.Post, "Personas/Personas/CRU_PERSONAS", "{IdLorrinix:'DEMO',TDOC:'1',oPersona:{TipoDoc:'1',NoDoc:'" + sNDoc +
                "',Nombre1:'Ivan',Apellido1:'Valida',Celular:'3001112222',Email:'ivan@demo.test',Clave:'',PerFechaExp:'2010-03-15',PerXTipo:[]}}");

            string sPaso1 = goHost.Call(HttpMethod.Post, "Personas/Identidad/ValidaStep1/DEMO", "{Proveedor:'Evidente',TDoc:'1',NDoc:'" + sNDoc + "'}").Body;
            Assert.Contains("\"resultado\":\"01\"", sPaso1);
            string Id(string sClave) => Regex.Match(sPaso1, "\"" + sClave + "\":\"(\\w+)\"").Groups[1].Value;
            string Respuesta(string sTexto) => Regex.Match(sPaso1, "\"id\":\"(\\d)\",\"texto\":\"" + sTexto + "\"").Groups[1].Value;
            string sRespuestas(string sAnio) => "{idCuestionario:'" + Regex.Match(sPaso1, "Cuestionario\":\\{\"id\":\"(\\w+)").Groups[1].Value + "',regCuestionario:'" + Id("regValidacion") +
                "',identificacion:{tipo:'1',numero:'" + sNDoc + "'},respuesta:[{idPregunta:'1',idRespuesta:'" + Respuesta("VALIDA") + "'},{idPregunta:'2',idRespuesta:'" +
                Respuesta(sAnio) + "'},{idPregunta:'3',idRespuesta:'" + Respuesta(sNDoc.Substring(sNDoc.Length - 3)) + "'}]}";

            // A wrong year fails the check; the right answers pass it, and the person keeps the result.
            Assert.Contains("\"aprobacion\":\"false\"", goHost.Call(HttpMethod.Post, "Personas/Identidad/ValidaStep2/DEMO", sRespuestas("2011")).Body);
            Assert.Contains("\"aprobacion\":\"true\"", goHost.Call(HttpMethod.Post, "Personas/Identidad/ValidaStep2/DEMO", sRespuestas("2010")).Body);
            Assert.Contains("aprobacion\\\": \\\"true", goHost.Call(HttpMethod.Post, "Personas/Identidad/GetStatusIdentidad/DEMO", "{oDataSend:[{Documento:'" + sNDoc + "'}]}").Body);

            // A check that needs a person's eye: the form and the recognizer's answer, as the recognizer leaves them.
            Directory.CreateDirectory("/tmp/sistema/identidad/DEMO/ERROR");
            Directory.CreateDirectory("/tmp/sistema/reconocer/ERROR");
            File.WriteAllText("/tmp/sistema/identidad/DEMO/ERROR/" + sNDoc + "_formulario.json", "{Documento:'" + sNDoc + "'}");
            File.WriteAllText("/tmp/sistema/reconocer/ERROR/rec_" + sNDoc + "_1.xml", "<RECONOCER><SCORE>0.4</SCORE></RECONOCER>");
            Assert.Contains("\"Documento\":\"" + sNDoc + "\"},\"Path\"", goHost.Call(HttpMethod.Get, "Personas/Identidad/GetIdentidadManual/DEMO").Body);
        }

        [Fact]
        public void LaInvitacionRegistraALaPersonaConSuUsuarioYNoSeRepite()
        {
            string sMarca = NuevoDoc();
            string sInvitacion = "{IdLorrinix:'DEMO',Nombre:'Invitada " + sMarca + "',Apellido:'Portal',Celular:'31" + sMarca.Substring(2) + "',Email:'i" + sMarca +
                "@demo.test',PERFIL:'CLIENTE',Usuario:'1-admin',URL:'registro'}";
            var oAnswer = goHost.Call(HttpMethod.Post, "Personas/Personas/invitarPersona", sInvitacion);
            Assert.Equal(HttpStatusCode.OK, oAnswer.Status);

            string sNDoc = Regex.Match(goHost.Call(HttpMethod.Get, "Personas/Personas/getPersonas/DEMO?busqueda=" + sMarca).Body, "\"ID\":\"(\\d+)\"").Groups[1].Value;
            Assert.Contains("i" + sMarca + "@demo.test", goHost.Call(HttpMethod.Get, "Personas/Personas/getPContactoByTipo/DEMO?NDOC=" + sNDoc + "&TDOC=8&TIPO=CORREO").Body);
            // The invitation mail, with the person's verification code, reaches the SMTP server (maildev).
            string sCorreos = "";
            for (int i = 0; i < 30 && !sCorreos.Contains("Hola INVITADA " + sMarca); i++, System.Threading.Thread.Sleep(500))
                sCorreos = goHost.Client.GetStringAsync("http://127.0.0.1:1080/api/email").Result;
            Assert.Contains("Hola INVITADA " + sMarca + ": DEMO te invita a registrarte", sCorreos);
            // Invited again with the same contacts: the person has a user already.
            oAnswer = goHost.Call(HttpMethod.Post, "Personas/Personas/invitarPersona", sInvitacion);
            Assert.Equal(HttpStatusCode.BadRequest, oAnswer.Status);
            Assert.Contains("Ya se envio invitación", oAnswer.Body);
            // The invitation is pending, for who invited and by the person's contacts, until she registers with a password of her own.
            string sPendientes = "ServGenerales/Escuelas/getInvitacionesPendientes/DEMO?Usuario=1-admin", sPersona = "\\\"NDoc\\\":\\\"" + sNDoc + "\\\"",
                sBusqueda = "ServGenerales/Escuelas/buscarInvitacion?idkatios=DEMO&email=i" + sMarca + "@demo.test&celular=31" + sMarca.Substring(2);
            Assert.Contains(sPersona, goHost.Call(HttpMethod.Get, sPendientes).Body);
            Assert.Contains("\\\"Pendiente\\\": \\\"1\\\"", goHost.Call(HttpMethod.Get, sBusqueda).Body);
            Assert.Equal("\"0{OK\"", goHost.Call(HttpMethod.Post, "Personas/Personas/registrarPersona/DEMO/4", "{oPersona:{TipoDoc:'8',NoDoc:'" + sNDoc + "',Nombre1:'Invitada'," +
                "Apellido1:'Portal',Celular:'31" + sMarca.Substring(2) + "',Email:'i" + sMarca + "@demo.test',Clave:'Registro.1234',PerXTipo:[],PContactoList:[]},sUrl:''}").Body);
            Assert.DoesNotContain(sPersona, goHost.Call(HttpMethod.Get, sPendientes).Body);
            string sInvitacionVista = goHost.Call(HttpMethod.Get, sBusqueda).Body;
            Assert.Contains("\\\"Pendiente\\\": \\\"0\\\"", sInvitacionVista);
            Assert.DoesNotContain("\\\"Pendiente\\\": \\\"1\\\"", sInvitacionVista);
        }

        [Fact]
        public void ElCorreoYElCelularSeVerificanConSusClaves()
        {
            string sNDoc = NuevoDoc();
            goHost.Call(HttpMethod.Post, "Personas/Personas/CRU_PERSONAS", "{IdLorrinix:'DEMO',TDOC:'1',oPersona:{TipoDoc:'1',NoDoc:'" + sNDoc + "',Nombre1:'Vera',Apellido1:'Verifica'," +
                "Celular:'300" + sNDoc.Substring(3) + "',Email:'v" + sNDoc + "@demo.test',Clave:'',KeyMail:'M" + sNDoc + "',KeySMS:'S" + sNDoc + "',PerXTipo:[]," +
                "PContactoList:[{Tipo:'CORREO',Nombre:'CORREO',Valor1:'v" + sNDoc + "@demo.test',Principal:'1'},{Tipo:'MOVIL',Nombre:'CELULAR',Valor1:'300" + sNDoc.Substring(3) + "',Principal:'1'}]}}");

            // The mail's key verifies the mail and gives the mobile to verify next.
            Assert.Contains("S" + sNDoc, goHost.Call(HttpMethod.Get, "Personas/Personas/verificarCorreo/DEMO/M" + sNDoc).Body);
            Assert.Contains("Validacion Exitosa", goHost.Call(HttpMethod.Post, "Personas/Personas/verificarCelular/DEMO/S" + sNDoc + "/" + sNDoc + "/1").Body);
            Assert.Contains("Validacion Exitosa", goHost.Call(HttpMethod.Post, "Personas/Personas/verificarPContacto/DEMO/M" + sNDoc + "/" + sNDoc + "/1").Body);
            Assert.DoesNotContain("\"Verificacion\":\"0\"", goHost.Call(HttpMethod.Get, "Personas/Personas/getPContactoByTipo/DEMO?NDOC=" + sNDoc + "&TDOC=1&TIPO=").Body);
            // A key the person was not sent is refused.
            Assert.Equal(HttpStatusCode.BadRequest, goHost.Call(HttpMethod.Post, "Personas/Personas/verificarCelular/DEMO/X" + sNDoc + "/" + sNDoc + "/1").Status);

            // A new code for the mobile goes by SMS (the SMS provider's stand-in) and verifies it again.
            string sCelular = "300" + sNDoc.Substring(3);
            Assert.Equal(HttpStatusCode.OK, goHost.Call(HttpMethod.Post, "Personas/Personas/reenviarNotificacion/DEMO", "{sNombre:'Vera',oPContacto:{TDoc:'1',NDoc:'" + sNDoc +
                "',Tipo:'MOVIL',Valor1:'" + sCelular + "',IdContacto:2}}").Status);
            string sCodigo = "";
            for (int i = 0; i < 30 && sCodigo == ""; i++, System.Threading.Thread.Sleep(500))
                sCodigo = Regex.Match(goHost.Client.GetStringAsync("http://127.0.0.1:8131/messages?telefono=" + sCelular).Result, "verificaci\\S+ (\\d{4})").Groups[1].Value;
            Assert.Contains("Validacion Exitosa", goHost.Call(HttpMethod.Post, "Personas/Personas/verificarCelular/DEMO/" + sCodigo + "/" + sNDoc + "/1").Body);
        }

        [Fact]
        public void LaRecuperacionDeClaveGuardaSuCodigoParaElCorreoDeLaPersona()
        {
            string sNDoc = RegistrarPersona(goHost, "Rosa", "Recupera", "Vieja.1234"), sRuta = "Personas/Personas/personas_RecuperarContrasenaGeneracion/DEMO";
            // apl_celular is on by default: the code goes by mail (maildev) and by SMS to the contact's mobile (the SMS stand-in).
            var oAnswer = goHost.Call(HttpMethod.Post, sRuta, "{sEmail:'" + sNDoc + "@demo.test'}");
            Assert.Equal(HttpStatusCode.OK, oAnswer.Status);
            Assert.Contains("\"OK\"", oAnswer.Body);
            string sCodigo = "", sSms = "";
            for (int i = 0; i < 40 && (sCodigo == "" || sSms == ""); i++, System.Threading.Thread.Sleep(250))
            {
                sCodigo = Regex.Match(goHost.Client.GetStringAsync("http://127.0.0.1:1080/api/email").Result, "clave de " + sNDoc + "@demo\\.test\\.[^\"]*?es <b>(\\d{4})").Groups[1].Value;
                sSms = Regex.Match(goHost.Client.GetStringAsync("http://127.0.0.1:8131/messages?telefono=300" + sNDoc.Substring(3)).Result, "clave: (\\d{4})").Groups[1].Value;
            }
            Assert.NotEqual("", sCodigo);
            Assert.Equal(sCodigo, sSms);
            // The code sets the new password: the person logs in with it, no longer with the old one.
            Assert.Contains("Contraseña actualizada", goHost.Call(HttpMethod.Post, "Personas/Personas/personas_RCCambiarContraseña/DEMO", "{sEmail:'" + sNDoc + "@demo.test',sNewKey:'Nueva.1234',sCodigo:'" + sCodigo + "'}").Body);
            Assert.Contains("\"Nivel\":\"0\"", goHost.Call(HttpMethod.Get, "ServGenerales/Login/loginWE8/" + sNDoc + "/Nueva.1234/DEMO").Body);
            Assert.Contains("Usuario o clave incorrectos", goHost.Call(HttpMethod.Get, "ServGenerales/Login/loginWE8/" + sNDoc + "/Vieja.1234/DEMO").Body);
            // The demo user's password (the seed's PERCLVENC) is changed from the current one, which is then refused; it is put back before the checks.
            string Cambiar(string sPass, string sNueva) => goHost.Call(HttpMethod.Post, "Personas/Personas/cambiarContrasena/DEMO", "{TDoc:'1',NDoc:'80000001',Pass:'" + sPass + "',NewPass:'" + sNueva + "'}").Body;
            string sCambio = Cambiar("Demo.1234", "Ana.5678"), sIngreso = goHost.Call(HttpMethod.Get, "ServGenerales/Login/loginWE8/80000001/Ana.5678/DEMO").Body,
                sMala = Cambiar("Demo.1234", "Otra.5678"), sVuelta = Cambiar("Ana.5678", "Demo.1234");
            Assert.Contains("Contraseña actualizada", sCambio);
            Assert.Contains("\"Nivel\":\"0\"", sIngreso);
            Assert.Contains("La contraseña actual no es correcta", sMala);
            Assert.Contains("Contraseña actualizada", sVuelta);
            Assert.Contains("No se encontró correo.", goHost.Call(HttpMethod.Post, sRuta, "{sEmail:'x" + sNDoc + "@demo.test'}").Body);
        }

        [Fact]
        public void LaPersonaConSusDatosDeFacturaSeEncuentraPorSuRfc()
        {
            string sRfc = "XAXX" + NuevoDoc();
            Assert.Equal(HttpStatusCode.OK, goHost.Call(HttpMethod.Post, "Personas/Personas/add_persona_valmebex/DEMO", "{oPersona:{TipoDoc:'1',NoDoc:'" + sRfc +
                "',Nombre1:'Rita',Apellido1:'Factura',Celular:'3005550101',Email:'r" + sRfc + "@demo.test',Clave:'',FechaNac:'1990-01-01',PerXTipo:[],PContactoList:[]},uso_CFDI:'G03'}").Status);
            Assert.Equal("\"Rita\"", goHost.Call(HttpMethod.Get, "Personas/Personas/get_nombre_persona_RFC/DEMO?RFC=" + sRfc).Body);
            Assert.Equal(HttpStatusCode.BadRequest, goHost.Call(HttpMethod.Get, "Personas/Personas/get_nombre_persona_RFC/DEMO?RFC=1" + sRfc).Status);
        }

        [Fact]
        public void ElComercialDelPortalQuedaConSusCatalogosYLosCambiaEnSuPerfil()
        {
            string sNDoc = NuevoDoc(), sPersona = "TipoDoc:'1',NoDoc:'" + sNDoc + "',Nombre1:'Tina',Apellido1:'Catalogo',Celular:'301" + sNDoc.Substring(3) +
                "',Email:'t" + sNDoc + "@demo.test',FechaNac:'1990-01-01',PerXTipo:[],PContactoList:[]";
            string Catalogo(string sNombre) => "{Tdoc:'1',Ndoc:'" + sNDoc + "',IdCatalogo:0,Nombre:'" + sNombre + "',Adicionales:[{Id:'1',Valor:'M'}]}";
            Assert.Equal(HttpStatusCode.OK, goHost.Call(HttpMethod.Post, "Personas/Personas/registrarPersonaTCI/DEMO", "{oPersona:{" + sPersona +
                ",Clave:'Demo.1234',UsuarioSistema:{NOMBREPERFIL:'COMERCIAL'}},sUrl:'',olCatalogos:[" + Catalogo("Catalogo Moda") + "," + Catalogo("Catalogo Hogar") + "]}").Status);
            string sCatalogos = goHost.Call(HttpMethod.Get, "ServGenerales/TCI/getCatalogosbyComercial/DEMO/1/" + sNDoc).Body;
            Assert.Contains("Catalogo Moda", sCatalogos);
            Assert.Contains("Catalogo Hogar", sCatalogos);
            // The profile's catalogues take the place of the ones it had.
            Assert.Equal(HttpStatusCode.OK, goHost.Call(HttpMethod.Post, "Personas/Personas/upd_MiPerfil/DEMO", "{oPersona:{" + sPersona + ",Clave:''},sUrl:'',olCatalogos:[" + Catalogo("Catalogo Tecnologia") + "]}").Status);
            sCatalogos = goHost.Call(HttpMethod.Get, "ServGenerales/TCI/getCatalogosbyComercial/DEMO/1/" + sNDoc).Body;
            Assert.Contains("Catalogo Tecnologia", sCatalogos);
            Assert.DoesNotContain("Catalogo Moda", sCatalogos);
        }

        [Fact]
        public void LaEmpresaSeCreaConSusPuntosDeVenta()
        {
            string sNit = NuevoDoc();
            Assert.Equal(HttpStatusCode.OK, goHost.Call(HttpMethod.Post, "Personas/Personas/crearEmpresa/DEMO", "{IdEmpresa:'" + sNit + "',RazonSocial:'Tiendas " + sNit +
                "',Contacto_Celular:'6015550101',Contacto_Mail:'e" + sNit + "@demo.test',Ciudad:'Bogota',Direccion:'Calle 1',Celular:'3001234567',Cupo_Total:'5000000'," +
                "Datos_Punto_de_Venta:[{Nombre_Punto:'Punto Norte',Cupo_parcial:'2000000',Direccion:'Calle 100',Ciudad:'Bogota',Celular:'3001110000'}," +
                "{Nombre_Punto:'Punto Sur',Cupo_parcial:'3000000',Direccion:'Calle 1 Sur',Ciudad:'Cali',Celular:'3002220000'}]}").Status);
            string sUbicaciones = goHost.Call(HttpMethod.Get, "Personas/Personas/getUbicsByNdoc/DEMO?NDoc=" + sNit).Body;
            Assert.Contains("\"Nombre\":\"Punto Sur\"", sUbicaciones);
            Assert.Contains("\"CupoParcial\":\"3000000\"", sUbicaciones);
            string sUbicacion = Regex.Match(sUbicaciones, "\"IdUbicacion\":\"(\\w+)\",\"Nombre\":\"Punto Norte\"").Groups[1].Value;
            Assert.Contains("\"RazonSocial\":\"Tiendas " + sNit + "\"", goHost.Call(HttpMethod.Get, "Personas/Personas/getCompanyDetail/DEMO/" + sUbicacion).Body);
            Assert.Contains("No data found", goHost.Call(HttpMethod.Get, "Personas/Personas/getCompanyDetail/DEMO/X" + sNit).Body);
            // Without points of sale, the company gets its main location, with its contact mobile.
            string sSola = NuevoDoc();
            Assert.Equal(HttpStatusCode.OK, goHost.Call(HttpMethod.Post, "Personas/Personas/crearEmpresa/DEMO", "{IdEmpresa:'" + sSola + "',RazonSocial:'Tienda " + sSola +
                "',Contacto_Celular:'6015550102',Contacto_Mail:'e" + sSola + "@demo.test',Ciudad:'Cali',Direccion:'Calle 2',Cupo_Total:'1000000',Datos_Punto_de_Venta:[]}").Status);
            Assert.Contains("\"Nombre\":\"Ubicacion Principal\"", goHost.Call(HttpMethod.Get, "Personas/Personas/getUbicsByNdoc/DEMO?NDoc=" + sSola).Body);
        }
    }
}
