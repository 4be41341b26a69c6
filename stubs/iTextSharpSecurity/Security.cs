// Stand-in for iTextSharp 5's signing API (iTextSharp.text.pdf.security: IExternalSignature,
// PrivateKeySignature, MakeSignature, CryptoStandard) and the few iTextSharp 5 members that the
// served iTextSharp.LGPLv2.Core (the 4.1.6 API) lacks: PdfSignatureAppearance.RenderingMode /
// SignatureRenderingMode and Image.GetInstance(System.Drawing.Image, ImageFormat). Only what
// Documentos calls. It is compiled into Documentos (see its project file), so that its types
// take the place of the package's same-named ones, which work on another BouncyCastle. The PDF
// side is the package's external-signature path (PreClose, RangeStream, Close); the CMS
// (PKCS#7 detached) signature is built with Portable.BouncyCastle.
using System;
using System.Collections.Generic;
using System.IO;
using iTextSharp.text.pdf;
using iTextSharp.text.pdf.security;
using Org.BouncyCastle.Asn1;
using Org.BouncyCastle.Asn1.Cms;
using Org.BouncyCastle.Asn1.Pkcs;
using Org.BouncyCastle.Asn1.X509;
using Org.BouncyCastle.Crypto;
using Org.BouncyCastle.Security;
using Org.BouncyCastle.Asn1.X9;
using Attribute = Org.BouncyCastle.Asn1.Cms.Attribute;
using IssuerAndSerialNumber = Org.BouncyCastle.Asn1.Cms.IssuerAndSerialNumber;
using SignedData = Org.BouncyCastle.Asn1.Cms.SignedData;
using Time = Org.BouncyCastle.Asn1.Cms.Time;
using ContentInfo = Org.BouncyCastle.Asn1.Cms.ContentInfo;
using SignerInfo = Org.BouncyCastle.Asn1.Cms.SignerInfo;
using X509Certificate = Org.BouncyCastle.X509.X509Certificate;

namespace iTextSharp.text.pdf.security
{
    public enum CryptoStandard { CMS }

    public interface IExternalSignature
    {
        string GetHashAlgorithm();
        string GetEncryptionAlgorithm();
        byte[] Sign(byte[] message);
    }

    public class PrivateKeySignature : IExternalSignature
    {
        private readonly ICipherParameters pk;
        private readonly string hashAlgorithm;
        private readonly string encryptionAlgorithm;

        public PrivateKeySignature(ICipherParameters pk, string hashAlgorithm)
        {
            this.pk = pk;
            this.hashAlgorithm = hashAlgorithm.Replace("-", "").ToUpperInvariant();
            var key = pk as AsymmetricKeyParameter;
            if (key is Org.BouncyCastle.Crypto.Parameters.RsaKeyParameters) encryptionAlgorithm = "RSA";
            else if (key is Org.BouncyCastle.Crypto.Parameters.DsaKeyParameters) encryptionAlgorithm = "DSA";
            else if (key is Org.BouncyCastle.Crypto.Parameters.ECKeyParameters) encryptionAlgorithm = "ECDSA";
            else throw new ArgumentException("Unknown key algorithm: " + pk);
        }

        public string GetHashAlgorithm() { return hashAlgorithm; }

        public string GetEncryptionAlgorithm() { return encryptionAlgorithm; }

        public byte[] Sign(byte[] message)
        {
            ISigner signer = SignerUtilities.GetSigner(hashAlgorithm + "with" + encryptionAlgorithm);
            signer.Init(true, pk);
            signer.BlockUpdate(message, 0, message.Length);
            return signer.GenerateSignature();
        }
    }

    public static class MakeSignature
    {
        // Signs the document that the appearance's stamper writes with a detached CMS signature.
        // CRLs, OCSP and time stamps are not added (the callers pass none).
        public static void SignDetached(PdfSignatureAppearance sap, IExternalSignature externalSignature,
            ICollection<X509Certificate> chain, object crlList, object ocspClient, object tsaClient,
            int estimatedSize, CryptoStandard sigtype)
        {
            var certs = new List<X509Certificate>(chain);
            if (estimatedSize == 0) estimatedSize = 8192;
            var dic = new PdfSignature(PdfName.AdobePpklite, PdfName.AdbePkcs7Detached);
            dic.Reason = sap.Reason;
            dic.Location = sap.Location;
            dic.Contact = sap.Contact;
            dic.Date = new PdfDate(sap.SignDate);
            dic.Name = certs[0].SubjectDN.ToString();
            sap.CryptoDictionary = dic;
            if (sap.Layer2Text == null)
            {
                // The served package words the visible signature from a chain handed to SetCrypto;
                // here the chain is the caller's, so the text is written from it.
                var cn = certs[0].SubjectDN.GetValueList(Org.BouncyCastle.Asn1.X509.X509Name.CN);
                string text = "Digitally signed by " + (cn.Count > 0 ? cn[0].ToString() : certs[0].SubjectDN.ToString())
                    + "\nDate: " + sap.SignDate.ToString("yyyy.MM.dd HH:mm:ss zzz");
                if (!string.IsNullOrEmpty(sap.Reason)) text += "\nReason: " + sap.Reason;
                if (!string.IsNullOrEmpty(sap.Location)) text += "\nLocation: " + sap.Location;
                sap.Layer2Text = text;
            }
            var exclusions = new System.util.NullValueDictionary<PdfName, int>();
            exclusions[PdfName.Contents] = estimatedSize * 2 + 2;
            sap.PreClose(exclusions);

            byte[] content;
            using (var ms = new MemoryStream())
            {
                // The package's range stream ends with -1, not 0, so Stream.CopyTo can't be used.
                Stream range = sap.RangeStream;
                var buffer = new byte[8192];
                int n;
                while ((n = range.Read(buffer, 0, buffer.Length)) > 0) ms.Write(buffer, 0, n);
                content = ms.ToArray();
            }
            byte[] pkcs7 = BuildCms(content, externalSignature, certs, sap.SignDate);
            if (pkcs7.Length > estimatedSize)
                throw new IOException("Not enough space for the signature");
            var padded = new byte[estimatedSize];
            Array.Copy(pkcs7, padded, pkcs7.Length);
            var update = new PdfDictionary();
            update.Put(PdfName.Contents, new PdfString(padded).SetHexWriting(true));
            sap.Close(update);
        }

        internal static byte[] BuildCms(byte[] content, IExternalSignature signature, List<X509Certificate> chain, DateTime signDate)
        {
            string hash = signature.GetHashAlgorithm();
            var digestOid = new DerObjectIdentifier(DigestUtilities.GetObjectIdentifier(hash).Id);
            var digestAlg = new AlgorithmIdentifier(digestOid, DerNull.Instance);
            byte[] digest = DigestUtilities.CalculateDigest(hash, content);

            var attributes = new Asn1EncodableVector(
                new Attribute(CmsAttributes.ContentType, new DerSet(CmsObjectIdentifiers.Data)),
                new Attribute(CmsAttributes.SigningTime, new DerSet(new Time(signDate.ToUniversalTime()))),
                new Attribute(CmsAttributes.MessageDigest, new DerSet(new DerOctetString(digest))));
            var signedAttributes = new DerSet(attributes);
            byte[] signed = signature.Sign(signedAttributes.GetEncoded(Asn1Encodable.Der));

            DerObjectIdentifier encryptionOid;
            switch (signature.GetEncryptionAlgorithm())
            {
                case "RSA": encryptionOid = PkcsObjectIdentifiers.RsaEncryption; break;
                case "DSA": encryptionOid = X9ObjectIdentifiers.IdDsa; break;
                default: encryptionOid = X9ObjectIdentifiers.IdECPublicKey; break;
            }
            X509Certificate signer = chain[0];
            var sid = new SignerIdentifier(new IssuerAndSerialNumber(signer.IssuerDN, signer.SerialNumber));
            var signerInfo = new SignerInfo(sid, digestAlg, signedAttributes,
                new AlgorithmIdentifier(encryptionOid, DerNull.Instance), new DerOctetString(signed), null);

            var certificates = new Asn1EncodableVector();
            foreach (X509Certificate c in chain)
                certificates.Add(X509CertificateStructure.GetInstance(Asn1Object.FromByteArray(c.GetEncoded())));
            var signedData = new SignedData(new DerSet(digestAlg), new ContentInfo(CmsObjectIdentifiers.Data, null),
                new BerSet(certificates), null, new DerSet(signerInfo));
            return new ContentInfo(CmsObjectIdentifiers.SignedData, signedData).GetEncoded(Asn1Encodable.Der);
        }
    }

    // iTextSharp 5 spells the rendering modes PdfSignatureAppearance.RenderingMode.X.
    public sealed class RenderingModes
    {
        public PdfSignatureAppearance.SignatureRender DESCRIPTION { get { return PdfSignatureAppearance.SignatureRender.Description; } }
    }
}

// Extension members, in the namespace that the callers import.
namespace iTextSharp.text
{
    public static class ITextSharp5Members
    {
        extension(PdfSignatureAppearance appearance)
        {
            public static RenderingModes RenderingMode => new RenderingModes();

            public PdfSignatureAppearance.SignatureRender SignatureRenderingMode
            {
                get => appearance.Render;
                set => appearance.Render = value;
            }
        }

        extension(iTextSharp.text.Image)
        {
            // The picture is written in the given format and read back by the served package; Mono's
            // TIFF writer leaves the resolution out, so the picture's own is kept.
            public static iTextSharp.text.Image GetInstance(System.Drawing.Image image, System.Drawing.Imaging.ImageFormat format)
            {
                using (var ms = new MemoryStream())
                {
                    image.Save(ms, format);
                    var oImagen = iTextSharp.text.Image.GetInstance(ms.ToArray());
                    if (oImagen.DpiX == 0) oImagen.SetDpi((int)image.HorizontalResolution, (int)image.VerticalResolution);
                    return oImagen;
                }
            }
        }
    }
}
