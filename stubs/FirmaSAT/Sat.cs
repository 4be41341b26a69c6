// Stand-in for the FirmaSAT library (signing of Mexican CFDI invoices), which no registry
// serves. Only the members the code calls: Sat.SignXml, Sat.ValidateXml, Sat.VerifySignature,
// Sat.LastError and General.ErrorLookup. It signs for real with the certificate and private key
// it is given: the original string ("cadena original") is taken here as every attribute value
// of the invoice in document order, whitespace collapsed, joined by "|" between "||" marks
// (Sello and Certificado left out), and signed RSA-SHA256. The SAT's own XSLT is not applied.
using System;
using System.Collections.Generic;
using System.IO;
using System.Security.Cryptography.X509Certificates;
using System.Text;
using System.Text.RegularExpressions;
using System.Xml;
using Org.BouncyCastle.Crypto;
using Org.BouncyCastle.Crypto.Parameters;
using Org.BouncyCastle.Security;

namespace FirmaSAT
{
    public static class Sat
    {
        [ThreadStatic] private static string sLastError;

        /// <summary>Last error text of this thread's last call; empty after a success.</summary>
        public static string LastError()
        {
            return sLastError ?? "";
        }

        /// <summary>
        /// Signs the invoice in inFile with the key (encrypted PKCS#8, as the SAT issues it) and the
        /// certificate, writing it with NoCertificado, Certificado and Sello to outFile. 0 on success.
        /// </summary>
        public static int SignXml(string outFile, string inFile, string keyFile, string password, string certFile)
        {
            XmlDocument xDoc;
            int iRes = Cargar(inFile, out xDoc);
            if (iRes != 0) return iRes;

            X509Certificate2 oCert;
            try { oCert = new X509Certificate2(File.ReadAllBytes(certFile)); }
            catch (Exception ex) { return Fallo(General.CERT_ERROR, ex.Message); }

            AsymmetricKeyParameter oKey;
            try { oKey = PrivateKeyFactory.DecryptKey(password.ToCharArray(), File.ReadAllBytes(keyFile)); }
            catch (Exception ex) { return Fallo(General.KEY_ERROR, ex.Message); }

            RsaKeyParameters oPublica = (RsaKeyParameters)DotNetUtilities.GetRsaPublicKey(oCert.GetRSAPublicKey());
            if (!((RsaKeyParameters)oKey).Modulus.Equals(oPublica.Modulus))
                return Fallo(General.KEY_ERROR, "La llave privada no corresponde al certificado");

            XmlElement xRaiz = xDoc.DocumentElement;
            xRaiz.SetAttribute("NoCertificado", NumeroCertificado(oCert));
            xRaiz.SetAttribute("Certificado", Convert.ToBase64String(oCert.RawData));
            xRaiz.RemoveAttribute("Sello");

            ISigner oFirma = SignerUtilities.GetSigner("SHA256WITHRSA");
            oFirma.Init(true, oKey);
            byte[] bCadena = Encoding.UTF8.GetBytes(CadenaOriginal(xDoc));
            oFirma.BlockUpdate(bCadena, 0, bCadena.Length);
            xRaiz.SetAttribute("Sello", Convert.ToBase64String(oFirma.GenerateSignature()));

            try { xDoc.Save(outFile); }
            catch (Exception ex) { return Fallo(General.OPEN_ERROR, ex.Message); }
            return Fallo(0, "");
        }

        /// <summary>Checks that the file is an invoice carrying NoCertificado, Certificado and Sello. 0 when it is.</summary>
        public static int ValidateXml(string xmlFile)
        {
            XmlDocument xDoc;
            int iRes = Cargar(xmlFile, out xDoc);
            if (iRes != 0) return iRes;
            if (xDoc.DocumentElement.LocalName != "Comprobante")
                return Fallo(General.XML_ERROR, "El elemento raiz no es Comprobante");
            foreach (string sAtributo in new[] { "NoCertificado", "Certificado", "Sello" })
            {
                if (xDoc.DocumentElement.GetAttribute(sAtributo) == "")
                    return Fallo(General.XML_ERROR, "Falta el atributo " + sAtributo);
            }
            return Fallo(0, "");
        }

        /// <summary>Checks the Sello against the invoice's own Certificado. 0 when it matches.</summary>
        public static int VerifySignature(string xmlFile)
        {
            int iRes = ValidateXml(xmlFile);
            if (iRes != 0) return iRes;
            XmlDocument xDoc;
            Cargar(xmlFile, out xDoc);
            try
            {
                X509Certificate2 oCert = new X509Certificate2(Convert.FromBase64String(xDoc.DocumentElement.GetAttribute("Certificado")));
                ISigner oFirma = SignerUtilities.GetSigner("SHA256WITHRSA");
                oFirma.Init(false, DotNetUtilities.GetRsaPublicKey(oCert.GetRSAPublicKey()));
                byte[] bCadena = Encoding.UTF8.GetBytes(CadenaOriginal(xDoc));
                oFirma.BlockUpdate(bCadena, 0, bCadena.Length);
                if (!oFirma.VerifySignature(Convert.FromBase64String(xDoc.DocumentElement.GetAttribute("Sello"))))
                    return Fallo(General.SIGNATURE_ERROR, "El sello no corresponde al comprobante");
            }
            catch (Exception ex) { return Fallo(General.CERT_ERROR, ex.Message); }
            return Fallo(0, "");
        }

        /// <summary>"||a|b|...||" from every attribute value in document order, without Sello and Certificado.</summary>
        private static string CadenaOriginal(XmlDocument xDoc)
        {
            List<string> lValores = new List<string>();
            Recorrer(xDoc.DocumentElement, lValores);
            return "||" + string.Join("|", lValores) + "||";
        }

        private static void Recorrer(XmlElement xElemento, List<string> lValores)
        {
            foreach (XmlAttribute xAtributo in xElemento.Attributes)
            {
                if (xAtributo.Prefix == "xmlns" || xAtributo.Name == "xmlns" || xAtributo.LocalName == "schemaLocation"
                    || (xElemento == xElemento.OwnerDocument.DocumentElement && (xAtributo.Name == "Sello" || xAtributo.Name == "Certificado")))
                    continue;
                string sValor = Regex.Replace(xAtributo.Value, @"\s+", " ").Trim();
                if (sValor != "") lValores.Add(sValor);
            }
            foreach (XmlNode xHijo in xElemento.ChildNodes)
            {
                if (xHijo is XmlElement) Recorrer((XmlElement)xHijo, lValores);
            }
        }

        /// <summary>The SAT's certificate number: the serial number's bytes read as ASCII digits.</summary>
        private static string NumeroCertificado(X509Certificate2 oCert)
        {
            string sSerie = oCert.SerialNumber;
            StringBuilder sbNumero = new StringBuilder();
            for (int i = 0; i + 1 < sSerie.Length; i += 2)
            {
                int iByte = Convert.ToInt32(sSerie.Substring(i, 2), 16);
                if (iByte < 0x30 || iByte > 0x39) return sSerie;
                sbNumero.Append((char)iByte);
            }
            return sbNumero.ToString();
        }

        private static int Cargar(string sArchivo, out XmlDocument xDoc)
        {
            xDoc = new XmlDocument();
            xDoc.PreserveWhitespace = true;
            if (!File.Exists(sArchivo)) return Fallo(General.OPEN_ERROR, "No existe el archivo " + sArchivo);
            try { xDoc.Load(sArchivo); }
            catch (Exception ex) { return Fallo(General.XML_ERROR, ex.Message); }
            return 0;
        }

        private static int Fallo(int iCodigo, string sMensaje)
        {
            sLastError = sMensaje;
            return iCodigo;
        }
    }

    public static class General
    {
        internal const int OPEN_ERROR = 1;
        internal const int XML_ERROR = 2;
        internal const int KEY_ERROR = 3;
        internal const int CERT_ERROR = 4;
        internal const int SIGNATURE_ERROR = 5;

        /// <summary>Short description of an error code returned by Sat.</summary>
        public static string ErrorLookup(int iCodigo)
        {
            switch (iCodigo)
            {
                case 0: return "OK";
                case OPEN_ERROR: return "No se pudo abrir o escribir el archivo";
                case XML_ERROR: return "XML invalido";
                case KEY_ERROR: return "Llave privada o clave invalida";
                case CERT_ERROR: return "Certificado invalido";
                case SIGNATURE_ERROR: return "Sello invalido";
                default: return "Error " + iCodigo;
            }
        }
    }
}
