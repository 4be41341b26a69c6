using System;
using System.Collections.Generic;
using System.IO;
using Documentos.Models;
using iTextSharp.text;
using iTextSharp.text.pdf;
using Org.BouncyCastle.Asn1.X509;
using Org.BouncyCastle.Crypto;
using Org.BouncyCastle.Crypto.Generators;
using Org.BouncyCastle.Crypto.Operators;
using Org.BouncyCastle.Math;
using Org.BouncyCastle.Pkcs;
using Org.BouncyCastle.Security;
using Org.BouncyCastle.X509;
using Xunit;

namespace Documentos.Tests
{
    public class SingPDFDocsTests : IDisposable
    {
        private readonly string gsDir = Path.Combine(Path.GetTempPath(), "docs-tests-" + Guid.NewGuid().ToString("N"));

        public SingPDFDocsTests() { Directory.CreateDirectory(gsDir); }

        public void Dispose() { Directory.Delete(gsDir, true); }

        private string NuevoPdf(string sNombre, bool bConCampo)
        {
            string sPath = Path.Combine(gsDir, sNombre);
            var doc = new Document(PageSize.A4);
            var writer = PdfWriter.GetInstance(doc, new FileStream(sPath, FileMode.Create));
            doc.Open();
            doc.Add(new Paragraph("Contrato de prueba"));
            if (bConCampo)
            {
                var campo = new TextField(writer, new Rectangle(100, 700, 300, 720), "Nombre");
                campo.Text = "Ana";
                writer.AddAnnotation(campo.GetTextField());
            }
            doc.Close();
            return sPath;
        }

        private string NuevoCertificado(string sClave)
        {
            var gen = new RsaKeyPairGenerator();
            gen.Init(new KeyGenerationParameters(new SecureRandom(), 2048));
            AsymmetricCipherKeyPair par = gen.GenerateKeyPair();
            var certGen = new X509V3CertificateGenerator();
            var nombre = new X509Name("CN=Firmante de prueba");
            certGen.SetSerialNumber(BigInteger.One);
            certGen.SetIssuerDN(nombre);
            certGen.SetSubjectDN(nombre);
            certGen.SetNotBefore(DateTime.UtcNow.AddDays(-1));
            certGen.SetNotAfter(DateTime.UtcNow.AddDays(1));
            certGen.SetPublicKey(par.Public);
            X509Certificate cert = certGen.Generate(new Asn1SignatureFactory("SHA256WITHRSA", par.Private));
            var store = new Pkcs12StoreBuilder().Build();
            store.SetKeyEntry("firma", new AsymmetricKeyEntry(par.Private), new[] { new X509CertificateEntry(cert) });
            string sPath = Path.Combine(gsDir, "cert.p12");
            using (var fs = new FileStream(sPath, FileMode.Create))
                store.Save(fs, sClave.ToCharArray(), new SecureRandom());
            return sPath;
        }

        [Fact]
        public void SignPdfLeavesAValidSignatureOverTheWholeDocument()
        {
            string sOrigen = NuevoPdf("origen.pdf", false);
            string sFirmado = Path.Combine(gsDir, "firmado.pdf");
            new SingPDFDocs().SignPdf(sOrigen, sFirmado, NuevoCertificado("clave"), "clave", "2024-05-10 10:00:00");

            var reader = new PdfReader(sFirmado);
            AcroFields campos = reader.AcroFields;
            var firmas = campos.GetSignatureNames();
            Assert.Equal(new[] { "s1" }, firmas);
            Assert.True(campos.SignatureCoversWholeDocument("s1"));
            PdfPkcs7 pkcs7 = campos.VerifySignature("s1");
            Assert.True(pkcs7.Verify());
            Assert.Equal("Obrilio", pkcs7.Reason);
            reader.Close();
        }

        [Fact]
        public void SignPdfWithAWrongPasswordWritesNothing()
        {
            string sOrigen = NuevoPdf("origen.pdf", false);
            string sFirmado = Path.Combine(gsDir, "firmado.pdf");
            string sCert = NuevoCertificado("clave");
            Assert.ThrowsAny<Exception>(() => new SingPDFDocs().SignPdf(sOrigen, sFirmado, sCert, "otra", "2024-05-10 10:00:00"));
            Assert.False(File.Exists(sFirmado));
        }

        [Fact]
        public void DisableEditFlattensTheFormFields()
        {
            string sOrigen = NuevoPdf("formulario.pdf", true);
            string sPlano = Path.Combine(gsDir, "plano.pdf");
            Assert.NotNull(new PdfReader(sOrigen).AcroFields.GetField("Nombre"));

            new SingPDFDocs().DisableEdit(sOrigen, sPlano);

            var reader = new PdfReader(sPlano);
            Assert.Empty(reader.AcroFields.Fields);
            reader.Close();
        }
    }
}
