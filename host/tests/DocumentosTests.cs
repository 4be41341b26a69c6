using System;
using System.Collections.Generic;
using System.IO;
using System.Net;
using System.Net.Http;
using System.Text;
using System.Text.RegularExpressions;
using Xunit;

namespace Host.Tests
{
    /// <summary>Documentos' jobs through the running app, for the demo company; the files land under
    /// the folders its Web.config names (SYNC and pathBase under /tmp/sistema/files).</summary>
    [Collection("Host")]
    public class DocumentosTests
    {
        private readonly HostFixture goHost;

        public DocumentosTests(HostFixture oHost) { goHost = oHost; }

        /// <summary>Posts a form with its fields, in order, and one file.</summary>
        private (HttpStatusCode Status, string Body) Subir(string sPath, string sArchivo, string sContenido, params KeyValuePair<string, string>[] aCampos)
        {
            return Subir(sPath, sArchivo, Encoding.UTF8.GetBytes(sContenido), aCampos);
        }

        private (HttpStatusCode Status, string Body) Subir(string sPath, string sArchivo, byte[] aContenido, params KeyValuePair<string, string>[] aCampos)
        {
            var oForm = new MultipartFormDataContent();
            foreach (var oCampo in aCampos) oForm.Add(new StringContent(oCampo.Value), oCampo.Key);
            oForm.Add(new ByteArrayContent(aContenido), "file_1", sArchivo);
            HttpResponseMessage oResponse = goHost.Client.PostAsync("http://127.0.0.1:8080/" + sPath, oForm).Result;
            return (oResponse.StatusCode, oResponse.Content.ReadAsStringAsync().Result);
        }

        private static KeyValuePair<string, string> Campo(string sNombre, string sValor) { return new KeyValuePair<string, string>(sNombre, sValor); }

        [Fact]
        public void ElDocumentoDeLaSolicitudQuedaEnSuCarpetaYSeLista()
        {
            string sNDoc = PersonasTests.RegistrarPersona(goHost, "Dora", "Documentos");
            var oAnswer = Subir("Documentos/Documentos/UploadFileSolicitud/DEMO", "cedula.pdf", "cedula de " + sNDoc,
                Campo("data", "{data:[{id:'1',ndoc:'" + sNDoc + "',tdoc:'1',documento:'CEDULA'}]}"));
            Assert.Contains("Documento guardado CEDULA_" + sNDoc + "_1", oAnswer.Body);
            Assert.Equal("cedula de " + sNDoc, File.ReadAllText("/tmp/sistema/files/SYNC/Imagenes/DEMO/Persona/1/" + sNDoc + "/Cliente/CEDULA/CEDULA_" + sNDoc + "_1.pdf"));

            // The folders of a client that the action shows, with the file in its folder.
            oAnswer = goHost.Call(HttpMethod.Get, "Documentos/AdminDocs/getCarptasByAccion?Accion=CARGAR&Entidad=PERSONA&IdKatios=DEMO&TDoc=1&NDoc=" + sNDoc + "&Solicitud=&perfilDocumentos=ASESOR");
            Assert.Contains("CEDULA_" + sNDoc + "_1.pdf", oAnswer.Body);
            Assert.Contains("RUT", oAnswer.Body);
            Assert.DoesNotContain("EXTRACTOS", oAnswer.Body);
        }

        private static byte[] Png(System.Drawing.Bitmap oImagen)
        {
            using (oImagen) using (var oStream = new MemoryStream()) { oImagen.Save(oStream, System.Drawing.Imaging.ImageFormat.Png); return oStream.ToArray(); }
        }

        [Fact]
        public void LaCedulaSeLeeDeSuCodigoDeBarrasYSeUneConSuFrente()
        {
            // The back's barcode holds the number; the front then joins it in one PDF, posted to the app's own upload.
            string sNDoc = PersonasTests.NuevoDoc(), sRuta = "Documentos/Documentos/saveFileToSystemURLStorageAnalizandoImagen/DEMO/identidad%7B";
            var oCodigo = new ZXing.BarcodeWriter { Format = ZXing.BarcodeFormat.PDF_417, Options = new ZXing.Common.EncodingOptions { Width = 400, Height = 120 } };
            Assert.Contains(sNDoc, Subir(sRuta, "REVERSO", Png(oCodigo.Write(sNDoc))).Body);
            Assert.Contains("Documento guardado CC_" + sNDoc + "_1", Subir(sRuta, "FRENTE.png", Png(new System.Drawing.Bitmap(300, 200)), Campo("ndoc", sNDoc)).Body);
            Assert.StartsWith("%PDF", File.ReadAllText("/tmp/sistema/files/SYNC/Imagenes/DEMO/Persona/1/" + sNDoc + "/Cliente/CC/CC_" + sNDoc + "_1.pdf"));
            // A back sent as a .png picture is read as a back too.
            string sOtro = PersonasTests.NuevoDoc();
            Subir(sRuta, "REVERSO.png", Png(oCodigo.Write(sOtro)));
            Assert.Contains("Documento guardado CC_" + sOtro + "_1", Subir(sRuta, "FRENTE.png", Png(new System.Drawing.Bitmap(300, 200)), Campo("ndoc", sOtro)).Body);
            // A front whose back was never read is refused.
            Assert.Contains("No ExisteReverso de documento", Subir(sRuta, "FRENTE.png", Png(new System.Drawing.Bitmap(300, 200)), Campo("ndoc", "1" + sNDoc)).Body);
        }

        /// <summary>Registers a person and a loan application of theirs; answers the application's number.</summary>
        private string NuevaSolicitud(string sNDoc)
        {
            var oAnswer = goHost.Call(HttpMethod.Post, "Prestamos/SOLICITUD/adicionarSolicitud/DEMO/1-80000001/ADD", "{oSol:{TDoc:'1',NDoc:'" + sNDoc +
                "',Descripcion:'Pagare {ctivo}',Comercial:'1-80000001',OFCodigo:'0',Producto:'LIBRANZA',Valor:3500000,Plazo:18,Interes:2,PGCodigo:'',KAsociada:''}," +
                "sAdicionales:'[]',sSolidarios:'[]',sGrupoADC:'',olCargos:[],oInstruccionGiro:[]}");
            return Regex.Match(oAnswer.Body, "Dato2\\\\\": \\\\\"(\\d+)").Groups[1].Value;
        }

        [Fact]
        public void ElPagareDeLaSolicitudSeCreaLlenaActualizaValidaYReinicia()
        {
            string sNDoc = PersonasTests.RegistrarPersona(goHost, "Paula", "Pagare"), sSol = NuevaSolicitud(sNDoc), sRuta = "Documentos/FrmPdfSign/";
            Assert.Contains("Documento Creado", goHost.Call(HttpMethod.Get, sRuta + "addDoc/DEMO/PAGARE/" + sSol).Body);
            // Its form is filled from the application and its debtor, then updated by the caller.
            Assert.Contains("Documento Actualizado", goHost.Call(HttpMethod.Get, sRuta + "queryDoc/DEMO/PAGARE/" + sSol).Body);
            Assert.Contains("\"NOMBRES\":\"Paula Pagare\",\"DOCUMENTO\":\"1-" + sNDoc + "\",\"VALOR\":\"3500000.00\",\"PLAZO\":\"18\"", goHost.Call(HttpMethod.Get, sRuta + "getDoc/DEMO/PAGARE/" + sSol).Body);
            goHost.Call(HttpMethod.Post, sRuta + "udpDoc/DEMO/PAGARE/" + sSol, "{PLAZO:'36'}");
            Assert.Contains("\"VALOR\":\"3500000.00\",\"PLAZO\":\"36\"", goHost.Call(HttpMethod.Get, sRuta + "getDoc/DEMO/PAGARE/" + sSol).Body);
            Assert.Contains("supera 50000000", goHost.Call(HttpMethod.Post, sRuta + "validacionDoc/DEMO/PAGARE/" + sSol, "{VALOR:'60000000'}").Body);
            // It starts again for its signer, keeping its data; a person who does not sign it is refused.
            Assert.Contains("Exito", goHost.Call(HttpMethod.Post, sRuta + "reiniciarForm/DEMO/PAGARE/" + sSol + "/1/" + sNDoc, "{}").Body);
            Assert.Contains("\"PLAZO\":\"36\"", goHost.Call(HttpMethod.Get, sRuta + "getDoc/DEMO/PAGARE/" + sSol).Body);
            Assert.Contains("no tiene al firmante", goHost.Call(HttpMethod.Post, sRuta + "reiniciarForm/DEMO/PAGARE/" + sSol + "/1/1" + sNDoc, "{}").Body);
        }

        [Fact]
        public void ElPagareSeFirmaConElCodigoQueLlegaPorSms()
        {
            string sNDoc = PersonasTests.RegistrarPersona(goHost, "Sara", "Firma"), sSol = NuevaSolicitud(sNDoc), sRuta = "Documentos/FrmPdfSign/";
            goHost.Call(HttpMethod.Get, sRuta + "addDoc/DEMO/PAGARE/" + sSol);
            goHost.Call(HttpMethod.Post, sRuta + "sendOTP/DEMO/PAGARE/" + sSol + "/1/" + sNDoc, "{tipoAutenticacion:'SMS',verficacion:''}");
            // The code goes through the journal and the notification engine to the SMS provider.
            string sCodigo = "";
            for (int i = 0; i < 30 && sCodigo == ""; i++, System.Threading.Thread.Sleep(500))
                sCodigo = Regex.Match(goHost.Client.GetStringAsync("http://127.0.0.1:8131/messages?telefono=300" + sNDoc.Substring(3)).Result, "Firma Documento: (\\d+)").Groups[1].Value;
            Assert.Contains("Codigo invalido", goHost.Call(HttpMethod.Post, sRuta + "valOTP/DEMO/PAGARE/" + sSol + "/1/" + sNDoc, "{tipoAutenticacion:'SMS',codigoVerificacion:'1" + sCodigo + "'}").Body);
            Assert.Contains("\"Codigo\":\"0\"", goHost.Call(HttpMethod.Post, sRuta + "valOTP/DEMO/PAGARE/" + sSol + "/1/" + sNDoc, "{tipoAutenticacion:'SMS',codigoVerificacion:'" + sCodigo + "'}").Body);
            Assert.Contains("FIRMADO", goHost.Call(HttpMethod.Get, "Documentos/Documentos/getDocsSign/DEMO/" + sSol).Body);
            Assert.Contains("Documento Firmado", goHost.Call(HttpMethod.Post, sRuta + "rchzOTP/DEMO/PAGARE/" + sSol + "/1/" + sNDoc, "{Comentario:'no'}").Body);
            // The link to sign it goes by mail, to this machine's signing page.
            Assert.Contains("EMAILS:1", goHost.Call(HttpMethod.Post, sRuta + "linkSignDoc/DEMO/PAGARE/" + sSol, "{}").Body);
        }

        [Fact]
        public void ElPagareDeVctSeFirmaConElOtpDelGateway()
        {
            // VCT's OTP is sent and checked by the identity gateway, which alone knows the code (its stand-in lists what it sent).
            string sRuta = "Documentos/FrmPdfSign/", sFirmante = "VCT/PAGAREVCT/930001/1/79300001";
            Assert.Contains("Documento Creado", goHost.Call(HttpMethod.Get, sRuta + "addDoc/VCT/PAGAREVCT/930001").Body);
            // Its form (VCT's own, under its company's folder) starts again for its signer (an earlier run signed it)
            // and is filled from the application and its debtor.
            Assert.Contains("Exito", goHost.Call(HttpMethod.Post, sRuta + "reiniciarForm/" + sFirmante, "{}").Body);
            Assert.Contains("Documento Actualizado", goHost.Call(HttpMethod.Get, sRuta + "queryDoc/VCT/PAGAREVCT/930001").Body);
            Assert.Contains("\"NOMBRES\":\"Victor Tovar Tovar\",\"DOCUMENTO\":\"1-79300001\"", goHost.Call(HttpMethod.Get, sRuta + "getDoc/VCT/PAGAREVCT/930001").Body);
            Assert.Contains("\"Codigo\":\"0\"", goHost.Call(HttpMethod.Post, sRuta + "sendOTP/" + sFirmante, "{tipoAutenticacion:'SMS',verficacion:''}").Body);
            var oEnviados = Regex.Matches(goHost.Client.GetStringAsync("http://127.0.0.1:8111/otps").Result, "\"codigo\":\"(\\d+)\",\"destino\":\"3009300001\"");
            string sCodigo = oEnviados[oEnviados.Count - 1].Groups[1].Value;
            Assert.Contains("Codigo invalido", goHost.Call(HttpMethod.Post, sRuta + "valOTP/" + sFirmante, "{tipoAutenticacion:'SMS',codigoVerificacion:'1" + sCodigo + "'}").Body);
            Assert.Contains("\"Codigo\":\"0\"", goHost.Call(HttpMethod.Post, sRuta + "valOTP/" + sFirmante, "{tipoAutenticacion:'SMS',codigoVerificacion:'" + sCodigo + "'}").Body);
            Assert.Contains("FIRMADO", goHost.Call(HttpMethod.Get, "Documentos/Documentos/getDocsSign/VCT/930001").Body);
        }

        [Fact]
        public void ElPdfSeFirmaConElCertificadoDado()
        {
            string sCarpeta = "/tmp/sistema/firmas/" + PersonasTests.NuevoDoc() + "/";
            Directory.CreateDirectory(sCarpeta);
            File.Copy("/tmp/sistema/files/SYNC/Imagenes/DEMO/xFirmar/PAGARE.pdf", sCarpeta + "Pagare.pdf");
            foreach (string sArgs in new[] { "req -x509 -newkey rsa:2048 -nodes -days 2 -subj /CN=Firma_Prueba -keyout k.pem -out c.pem",
                "pkcs12 -export -inkey k.pem -in c.pem -passout pass:clave -out c.p12" })
                using (var p = System.Diagnostics.Process.Start(new System.Diagnostics.ProcessStartInfo("openssl", sArgs) { WorkingDirectory = sCarpeta, UseShellExecute = false })) p.WaitForExit();
            goHost.Call(HttpMethod.Post, "Documentos/FrmPdfSign/SignCertificate/DEMO/", "{UrlOrigen:'" + sCarpeta + "',NombreArchivoOrigen:'Pagare',Certificado:'" +
                sCarpeta + "c.p12','Contraseña':'clave',Fecha:'2026-01-15'}");
            string sFirmado = File.ReadAllText(sCarpeta + "Pagare.pdf");
            Assert.Contains("/ByteRange", sFirmado);
            Assert.Contains("adbe.pkcs7.detached", sFirmado);
            // Its digest is SHA-256 (OID 2.16.840.1.101.3.4.2.1), not SHA-1.
            Assert.Contains("608648016503040201", sFirmado.ToUpperInvariant());
        }

        [Fact]
        public void LaCarpetaDeLaSolicitudYLaUltimaFacturacionDelPrestamoSeExportan()
        {
            string sNDoc = PersonasTests.RegistrarPersona(goHost, "Eva", "Exporta"), sSol = NuevaSolicitud(sNDoc);
            byte[] aPdf = File.ReadAllBytes("/tmp/sistema/files/SYNC/Imagenes/DEMO/xFirmar/PAGARE.pdf");
            foreach (string sDoc in new[] { "CEDULA", "CEDULA", "RUT" })
                Subir("Documentos/Documentos/UploadFileSolicitud/DEMO", "doc.pdf", aPdf, Campo("data", "{data:[{id:'1',ndoc:'" + sNDoc + "',tdoc:'1',documento:'" + sDoc + "'}]}"));
            // The first identity document is rejected: the company's export leaves it out.
            string sCarpetas = goHost.Call(HttpMethod.Get, "Documentos/AdminDocs/getCarptasByAccion?Accion=CARGAR&Entidad=PERSONA&IdKatios=DEMO&TDoc=1&NDoc=" + sNDoc + "&Solicitud=&perfilDocumentos=ASESOR").Body;
            goHost.Call(HttpMethod.Get, "Documentos/AdminDocs/updateEstadoFileSystemByCodigo?codigo=" + Regex.Match(sCarpetas, @"Codigo\D+(\d+)").Groups[1].Value + "&estado=rechazado&idKatios=DEMO");
            var oAnswer = goHost.Call(HttpMethod.Post, "Documentos/ExportarDocumentos/exportarCarpetaxSolicitud", "{idKatios:'DEMO',IdSolicitud:'" + sSol + "',IdProceso:'SOLICITUD'}");
            string sRutaZip = Regex.Match(oAnswer.Body, "DESCRIPCION\":\"(.+?\\.zip)").Groups[1].Value.Replace("\\\\", "\\");
            string sZip = File.ReadAllText(sRutaZip.Replace("\\", "/"));
            // The zip is handed out by the path that the export answered.
            Assert.StartsWith("PK", goHost.Call(HttpMethod.Get, "Documentos/Documentos/get_zip_from_path/DEMO?path_file=" + Uri.EscapeDataString(sRutaZip)).Body);
            Assert.Contains("Identidad/CEDULA_" + sNDoc + "_2.pdf", sZip);
            Assert.DoesNotContain("CEDULA_" + sNDoc + "_1.pdf", sZip);
            Assert.Contains("Tributario/RUT " + sNDoc + ".pdf", sZip);
            // The active identity documents merged in one, and the sheet made from the application's data.
            Assert.Contains("Identidad/CEDULAS " + sNDoc + ".pdf", sZip);
            Assert.Contains("Solicitud/Caratula " + sSol + ".pdf", sZip);

            // A sales project (the demo 7001, its file naming two loans' applications): each application's folder in the project's zip.
            string sSubido = Subir("Documentos/Documentos/UploadFileSolicitud/DEMO", "doc.pdf", aPdf, Campo("data", "{data:[{id:'1',ndoc:'10990302',tdoc:'CC',documento:'CEDULA'}]}")).Body;
            oAnswer = goHost.Call(HttpMethod.Post, "Documentos/ExportarDocumentos/exportarCarpetaxSolicitud", "{idKatios:'DEMO',IdSolicitud:'7001',IdProceso:'VENTAS'}");
            sZip = File.ReadAllText(Regex.Match(oAnswer.Body, "DESCRIPCION\":\"(.+?7001\\.zip)").Groups[1].Value.Replace("\\\\", "/"));
            Assert.Contains("10990302 920102/Identidad/" + Regex.Match(sSubido, "CEDULA_10990302_\\d+").Value + ".pdf", sZip);
            Assert.Contains("10990301 920101/Solicitud/Caratula 920101.pdf", sZip);
            Assert.Contains("nombre de archivo: ..", goHost.Call(HttpMethod.Post, "Documentos/ExportarDocumentos/exportarCarpetaxSolicitud", "{idKatios:'DEMO',IdSolicitud:'..',IdProceso:'VENTAS'}").Body);

            // The journal entry of the loan's last billing; a loan never billed answers the procedure's error.
            Assert.Contains("Causacion cuota 2 prestamo 990001", goHost.Call(HttpMethod.Post, "Documentos/ExportarDocumentos/exportarArchivo", "{idKatios:'DEMO',TIPOXML:'UF',idPrestamo:'990001'}").Body);
            Assert.Contains("No existe la transaccion", goHost.Call(HttpMethod.Post, "Documentos/ExportarDocumentos/exportarArchivo", "{idKatios:'DEMO',TIPOXML:'UF',idPrestamo:'990003'}").Body);
        }

        [Fact]
        public void ElEstadoDeUnArchivoSeActualiza()
        {
            string sNDoc = PersonasTests.RegistrarPersona(goHost, "Ema", "Estados");
            Subir("Documentos/Documentos/UploadFileSolicitud/DEMO", "rut.pdf", "rut", Campo("data", "{data:[{id:'1',ndoc:'" + sNDoc + "',tdoc:'1',documento:'RUT'}]}"));
            string sCarpetas = goHost.Call(HttpMethod.Get, "Documentos/AdminDocs/getCarptasByAccion?Accion=CARGAR&Entidad=PERSONA&IdKatios=DEMO&TDoc=1&NDoc=" + sNDoc + "&Solicitud=&perfilDocumentos=ASESOR").Body;
            string sCodigo = Regex.Match(sCarpetas, @"Codigo\D+(\d+)").Groups[1].Value;

            Assert.Equal(HttpStatusCode.OK, goHost.Call(HttpMethod.Get, "Documentos/AdminDocs/updateEstadoFileSystemByCodigo?codigo=" + sCodigo + "&estado=aprobado&idKatios=DEMO").Status);
            Assert.Contains("APROBADO", goHost.Call(HttpMethod.Get, "Documentos/AdminDocs/getCarptasByAccion?Accion=CARGAR&Entidad=PERSONA&IdKatios=DEMO&TDoc=1&NDoc=" + sNDoc + "&Solicitud=&perfilDocumentos=ASESOR").Body);
            // A file that is not there is the procedure's error.
            Assert.Contains("no existe", goHost.Call(HttpMethod.Get, "Documentos/AdminDocs/updateEstadoFileSystemByCodigo?codigo=999999&estado=aprobado&idKatios=DEMO").Body);
        }

        [Fact]
        public void LasImagenesDelProductoSeAgreganOrdenanYBorran()
        {
            string sProducto = "PRD" + PersonasTests.NuevoDoc();
            var aCodigos = new List<string>();
            foreach (string sCons in new[] { "1", "2" })
            {
                var oAnswer = Subir("Documentos/Documentos/newImgPrd/DEMO", "foto.png", "imagen " + sCons, Campo("SKP1", sProducto), Campo("SKP2", "ROJO"),
                    Campo("TIPO", "CUNA_PRD"), Campo("Extension", ".png"), Campo("KASOCIADA", ""), Campo("Cons", sCons));
                Assert.Equal(HttpStatusCode.OK, oAnswer.Status);
                aCodigos.Add(Regex.Match(oAnswer.Body, @"Codigo\D+(\d+)").Groups[1].Value);
            }
            Assert.Equal("imagen 2", File.ReadAllText("/tmp/sistema/files/SYNC/Imagenes/DEMO/Productos/" + sProducto + "/" + sProducto + "_ROJO_2.png"));

            Assert.Equal(HttpStatusCode.OK, goHost.Call(HttpMethod.Post, "Documentos/Documentos/procesarImagenesPorOrdenar/DEMO",
                "{images:[{Codigo:'" + aCodigos[0] + "',Orden:'2'},{Codigo:'" + aCodigos[1] + "',Orden:'1'}]}").Status);
            Assert.Equal(HttpStatusCode.OK, goHost.Call(HttpMethod.Post, "Documentos/Documentos/procesarImagenesPorBorrar/DEMO", "{images:[{Codigo:'" + aCodigos[0] + "'}]}").Status);
            // The deleted image is gone: ordering or deleting it again is refused.
            var oOtraVez = goHost.Call(HttpMethod.Post, "Documentos/Documentos/procesarImagenesPorBorrar/DEMO", "{images:[{Codigo:'" + aCodigos[0] + "'}]}");
            Assert.Equal(HttpStatusCode.BadRequest, oOtraVez.Status);
            Assert.Contains("no existe", oOtraVez.Body);
        }

        [Fact]
        public void LosArchivosSeSubenALaRutaYSeDescargan()
        {
            string sCarpeta = "crud/c" + PersonasTests.NuevoDoc();
            var oAnswer = Subir("Documentos/Documentos/uploadFileCRUD/DEMO", "nota.txt", "nota de prueba", Campo("ruta", sCarpeta));
            Assert.Contains("/tmp/sistema/files/SYNC/" + sCarpeta + "/nota.txt", oAnswer.Body);
            oAnswer = Subir("Documentos/Documentos/upload_file_to_path_base/DEMO", "base.txt", "en la base", Campo("ruta", sCarpeta));
            Assert.Contains("/tmp/sistema/files/" + sCarpeta + "/base.txt", oAnswer.Body);

            Assert.Equal("nota de prueba", goHost.Call(HttpMethod.Get, "Documentos/Documentos/getFilexPath?path=/tmp/sistema/files/SYNC/" + sCarpeta + "/nota.txt").Body);
            Assert.Equal("en la base", goHost.Call(HttpMethod.Get, "Documentos/Documentos/getFilexPath?path=/tmp/sistema/files/" + sCarpeta + "/base.txt").Body);
            Assert.Equal("file not found", goHost.Call(HttpMethod.Get, "Documentos/Documentos/getFilexPath?path=/tmp/sistema/files/" + sCarpeta + "/otro.txt").Body);
            // The route's own encoding of a path ('{' for each separator, '(' for the dot) reads it too, and the company's images by their path in its folder.
            Assert.Equal("en la base", goHost.Call(HttpMethod.Get, "Documentos/Documentos/getFilexPath/" + ("/tmp/sistema/files/" + sCarpeta + "/base.txt").Replace("/", "%7B").Replace(".", "(")).Body);
            Assert.StartsWith("%PDF", goHost.Call(HttpMethod.Get, "Documentos/Documentos/getFileSync?idKatios=DEMO&path=xFirmar/PAGARE.pdf").Body);
            // A file outside the apps' storage folder (pathBase) is not handed out, by its path, its encoding or as a zip.
            string sFuera = "/tmp/sistema/fuera" + PersonasTests.NuevoDoc() + ".txt";
            File.WriteAllText(sFuera, "fuera de la base");
            Assert.Contains("no pertenece a la carpeta base", goHost.Call(HttpMethod.Get, "Documentos/Documentos/getFilexPath?path=" + sFuera).Body);
            Assert.Contains("no pertenece a la carpeta base", goHost.Call(HttpMethod.Get, "Documentos/Documentos/getFilexPath/" + sFuera.Replace("/", "%7B").Replace(".", "(")).Body);
            Assert.Contains("no pertenece a la carpeta base", goHost.Call(HttpMethod.Get, "Documentos/Documentos/get_zip_from_path/DEMO?path_file=" + sFuera).Body);
            oAnswer = Subir("Documentos/Documentos/upload_fileTest/DEMO", "foto.png", "foto de prueba");
            Assert.Equal("foto de prueba", File.ReadAllText(Regex.Match(oAnswer.Body, @"PATH:(.+?\.jpg)").Groups[1].Value.Replace("\\\\", "/")));
            // upload_file takes images only.
            Assert.Contains("La extension no es permitida", Subir("Documentos/Documentos/upload_file/DEMO", "nota.txt", "x", Campo("ruta", sCarpeta)).Body);
        }

        [Fact]
        public void LasFirmasDeUnNumeroDeDocumentoSeListan()
        {
            // The demo loan 990001's promissory note: its holder signed, its co-signer has not.
            string sFirmas = goHost.Call(HttpMethod.Get, "Documentos/Documentos/getDocsSign/DEMO/990001").Body;
            Assert.Contains("Carlos Perez", sFirmas);
            Assert.Contains("FIRMADO", sFirmas);
            Assert.Contains("Marta Gomez", sFirmas);
            Assert.Contains("PENDIENTE", sFirmas);
            Assert.Contains("Marta Gomez", goHost.Call(HttpMethod.Get, "Documentos/Documentos/getDocsSignv2/DEMO/990001").Body);
            // A number with no documents answers the code's own error.
            Assert.Contains("No data found", goHost.Call(HttpMethod.Get, "Documentos/Documentos/getDocsSignv2/DEMO/000000").Body);
        }

        [Fact]
        public void LosDocumentosYReportesSeGeneran()
        {
            // The product of the demo loan 990001 (LIBRANZA) lists its documents of a form.
            string sLista = goHost.Call(HttpMethod.Get, "Documentos/Documentos/getReportesProducto/DEMO/990001/WEB").Body;
            Assert.Contains("CEDULA", sLista);
            Assert.Contains("DESPRENDIBLE", sLista);
            Assert.Contains("No se encontro informacion", goHost.Call(HttpMethod.Get, "Documentos/Documentos/getReportesProducto/DEMO/990001/NOEXISTE").Body);

            // A PDF from the company's template and the data given, and a book from a report's rows.
            string sArchivo = "reporte" + PersonasTests.NuevoDoc();
            var oAnswer = goHost.Call(HttpMethod.Post, "Documentos/Documentos/generarArchivos", "{rep:{IdKatios:'DEMO',Tipo:'DEMO',Plantilla:'VerificacionEmail'," +
                "Datos:'<DATOS><NOMBRE>Ana</NOMBRE><EMPRESA>DEMO</EMPRESA><CODIGO>4321</CODIGO></DATOS>',Carpeta:'',Archivo:'" + sArchivo + "'}}");
            Assert.Contains(sArchivo + ".pdf", oAnswer.Body);
            Assert.StartsWith("%PDF", File.ReadAllText("/tmp/sistema/files/LocalStorage/" + sArchivo + ".pdf"));
            oAnswer = goHost.Call(HttpMethod.Post, "Documentos/Documentos/generate_xlsx/DEMO", "{fila:[{Cliente:'Ana',Saldo:'1000'},{Cliente:'Luis',Saldo:'2500'}]}");
            Assert.StartsWith("PK", File.ReadAllText(oAnswer.Body.Trim('"')));
        }

        [Fact]
        public void LosDocumentosFisicosSeRegistranEnSuUbicacion()
        {
            // The barcode's characters 2-7 name the account it belongs to (the demo account 1001).
            string sCodigo = "02001001" + PersonasTests.NuevoDoc().Substring(5);
            string Registrar(string sCodebar, string sUbicacion) => "{sTDocActivo:'1',sNDocActivo:'80000001',jsonDocs:[{docFecha:'2024-03-04',docUbiDesc:'" + sUbicacion + "',docCodebar:'" + sCodebar + "'}]}";

            Assert.Equal(HttpStatusCode.OK, goHost.Call(HttpMethod.Post, "Documentos/FSDocumentos/UpdateFileSystem/DEMO", Registrar(sCodigo, "BOVEDA1")).Status);
            Assert.Equal(HttpStatusCode.OK, goHost.Call(HttpMethod.Post, "Documentos/FSDocumentos/UpdateFileSystem/DEMO", Registrar(sCodigo, "ARCHIVO2")).Status);
            // A barcode without its loan's digits, or without a location, is refused.
            Assert.Equal(HttpStatusCode.BadRequest, goHost.Call(HttpMethod.Post, "Documentos/FSDocumentos/UpdateFileSystem/DEMO", Registrar("0212", "BOVEDA1")).Status);
            Assert.Contains(sCodigo, goHost.Call(HttpMethod.Post, "Documentos/FSDocumentos/UpdateFileSystem/DEMO", Registrar(sCodigo, "")).Body);

            // A batch with titles (type 01) for the client: a title goes only once its loan paid its instalment (the demo
            // loan 990301 has paid 2 of its 6, 990302 none); any other document goes as it is.
            string Lote(params string[] aCodebar) => "{sTDocActivo:'1',sNDocActivo:'80000001',fecha_doc:'2026-03-04',jsonDocs:[" +
                string.Join(",", Array.ConvertAll(aCodebar, c => "{docUbiDesc:'CLIENTETIT',docCodebar:'" + c + "'}")) + "]}";
            Assert.Equal(HttpStatusCode.OK, goHost.Call(HttpMethod.Post, "Documentos/FSDocumentos/update_file_system/DEMO", Lote("01990301002", "02990302001")).Status);
            Assert.Contains("titulo: 01990301004 porque no se ha pagado la cuota", goHost.Call(HttpMethod.Post, "Documentos/FSDocumentos/update_file_system/DEMO", Lote("01990301004")).Body);
            Assert.Contains("no se han pagado cuotas a la fecha", goHost.Call(HttpMethod.Post, "Documentos/FSDocumentos/update_file_system/DEMO", Lote("01990302001")).Body);
        }
    }
}
