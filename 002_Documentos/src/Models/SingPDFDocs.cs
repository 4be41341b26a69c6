/*
 * Signs a PDF with the first private key found in a PKCS#12 file, or flattens a PDF's form fields,
 * and in both cases writes the result to a new path. SignPdf loads the key and its certificate
 * chain with BouncyCastle, then has iTextSharp append a detached CMS signature made with SHA-256,
 * shown as a text box on the last page. Both methods trace entry and exit through we7Trace.
 * SignPdf returns without output when either input path is null, and returns after tracing the
 * message when the certificate or output file cannot be opened.
 */
using iTextSharp.text.pdf.security;
using iTextSharp.text.pdf;
using System;
using System.Collections.Generic;
using System.IO;
using Trace;
using Org.BouncyCastle.X509;
using Org.BouncyCastle.Pkcs;
using System.Linq;
using iTextSharp.text;
using Convert= System.Convert;

namespace Documentos.Models
{
    public class SingPDFDocs
    {
        //sign pdf 
        public void SignPdf(string folderPdf, string pathToNewSignFile, string pathToCert, string passCert, string sDateSign)
        {
            we7Trace.GetInstance.escribir(2, "SignCertificate", "entra");
            // A null certificate path ends the call with no output file.
            if (pathToCert == null) { return; }
            char[] passCert2 = passCert.ToCharArray();
            FileStream fs;
            try
            {
                #region llave publica
                fs = new FileStream(pathToCert, FileMode.Open);
            }
            catch (Exception ex)
            {
                we7Trace.GetInstance.escribir(2, "SignCertificate", "error " + ex.Message);
                return;
            }
            // Pkcs12Store reads the whole store from the stream in its constructor, so the file
            // can be closed right after.
            var pkcs12Store = new Pkcs12Store(fs, passCert2);
            fs.Close();
            string alias = "";
            // The first alias that is a key entry holding a private key is chosen, in the order
            // the store enumerates aliases; its certificate chain goes into the signature.
            foreach (string a in pkcs12Store.Aliases)
                if (pkcs12Store.IsKeyEntry(a) && pkcs12Store.GetKey(a).Key.IsPrivate)
                {
                    alias = a; break;
                }
            we7Trace.GetInstance.escribir(2, "SignCertificate", "alias: " + alias);
            var pk = pkcs12Store.GetKey(alias);
            List<X509Certificate> chain = pkcs12Store.GetCertificateChain(alias).Select(c => c.Certificate).ToList();
            // The as cast yields null when the key is not an RSA CRT private key.
            var rsa = (pk.Key as Org.BouncyCastle.Crypto.Parameters.RsaPrivateCrtKeyParameters);


            #endregion

            #region firma del documento
            // folderPdf is the path of the source PDF; it is checked only after the certificate
            // has already been loaded.
            if (folderPdf == null) { return; }

            PdfReader reader = new PdfReader(folderPdf);
            try
            {
                fs = new FileStream(pathToNewSignFile, FileMode.Create);
            }
            catch (Exception ex)
            {
                we7Trace.GetInstance.escribir(2, "SignCertificate", "error " + ex.Message);
                return;
            }
            //it has the advanced features.
            PdfStamper stamper = PdfStamper.CreateSignature(reader, fs, '\0', null, true);
            // The stamper above was created with '\0' to keep the PDF version, with no temp file
            // so the output is built in memory, and in append mode so existing content and earlier
            // signatures are kept as an incremental update.
            PdfSignatureAppearance appearance = stamper.SignatureAppearance;
            // sDateSign is parsed with Convert.ToDateTime under the current culture, so a string
            // it cannot parse throws FormatException.
            appearance.SignDate = Convert.ToDateTime(sDateSign);
            appearance.Reason = "Obrilio";
            appearance.Contact = "";
            appearance.Location = "Obrilio";
            appearance.Acro6Layers = true;
            //we can put an image of watermark or other.

            //only text in visible signature.
            //this is the option without the image.
            appearance.Image = null;
            // DESCRIPTION mode draws only the signature text in the visible box, with no image.
            appearance.SignatureRenderingMode = PdfSignatureAppearance.RenderingMode.DESCRIPTION;
            //restric document.


            //level zero, does not allow changes.
            appearance.CertificationLevel = PdfSignatureAppearance.NOT_CERTIFIED;
            //position of visible signature.
            appearance.SetVisibleSignature(new Rectangle(10, 10, 149, 69), reader.NumberOfPages, "s1");

            // This replaces the empty Contact value set earlier.
            appearance.Contact = "soporte@obrilio.example";
            IExternalSignature pks = new PrivateKeySignature(rsa, "SHA-256");
            // Signs as a detached CMS signature with no CRL, OCSP or timestamp client; an
            // estimated size of 0 lets iTextSharp work out how much space to reserve.
            MakeSignature.SignDetached(appearance, pks, chain, null, null, null, 0, CryptoStandard.CMS);
            //we must supplement both streams.
            reader.Close();
            stamper.Close();
            we7Trace.GetInstance.escribir(2, "SignCertificate", "sale");
            #endregion





        }
        // disable pdf file for edit
        public void DisableEdit(string folderPdf, string pathToNewSignFile)
        {
            // Rewrites the PDF at folderPdf to pathToNewSignFile with FormFlattening, turning form
            // fields into static page content so they can no longer be filled in.
            we7Trace.GetInstance.escribir(1, "DisableEdit", "Entra" + folderPdf);
            PdfReader reader2 = new PdfReader(folderPdf);
            PdfStamper pdfStamper1 = new PdfStamper(reader2, new FileStream(pathToNewSignFile, FileMode.Create));
            //this line is the disable Editing
            pdfStamper1.FormFlattening = true;
            // Closing the stamper writes the output file; the reader is closed afterwards because
            // the stamper reads from it while writing.
            pdfStamper1.Close();
            reader2.Close();
            we7Trace.GetInstance.escribir(1, "DisableEdit", "Sale con el pdf " + pathToNewSignFile + "deshabilitado");

        }
    }
}
