using System;
using System.IO;
using System.Linq;
using System.Security.Cryptography;
using System.Security.Cryptography.X509Certificates;
using System.Security.Cryptography.Xml;
using System.Xml;

namespace Fiskalizacija.PopratneFunkcije
{
    /// <summary>
    /// XML signatures of CIS messages (enveloped, RSA-SHA1, exclusive canonicalisation) and the
    /// loading of the signing certificate.
    /// </summary>
    public static class Potpisivanje
    {
        /// <summary>
        /// Appends an enveloped signature of the root element (referenced by its Id) to the root,
        /// with the certificate in KeyInfo. Exclusive canonicalisation keeps it valid after the
        /// root is moved into the SOAP envelope.
        /// </summary>
        public static void PotpisiXmlDokument(XmlDocument zahtjev, X509Certificate2 certifikat)
        {
            XmlElement korijen = zahtjev.DocumentElement;
            var potpis = new SignedXml(zahtjev) { SigningKey = certifikat.GetRSAPrivateKey() };
            potpis.SignedInfo.CanonicalizationMethod = SignedXml.XmlDsigExcC14NTransformUrl;
            potpis.SignedInfo.SignatureMethod = SignedXml.XmlDsigRSASHA1Url;

            var referenca = new Reference("#" + korijen.GetAttribute("Id")) { DigestMethod = SignedXml.XmlDsigSHA1Url };
            referenca.AddTransform(new XmlDsigEnvelopedSignatureTransform());
            referenca.AddTransform(new XmlDsigExcC14NTransform());
            potpis.AddReference(referenca);

            var podaci = new KeyInfoX509Data(certifikat);
            podaci.AddIssuerSerial(certifikat.Issuer, certifikat.SerialNumber);
            potpis.KeyInfo = new KeyInfo();
            potpis.KeyInfo.AddClause(podaci);

            potpis.ComputeSignature();
            korijen.AppendChild(zahtjev.ImportNode(potpis.GetXml(), true));
        }

        /// <summary>
        /// Checks the one signature of a reply with the certificate it carries. It must sign the
        /// element that holds it. False when there is none, several, or it does not verify.
        /// </summary>
        public static bool ProvjeriPotpis(XmlDocument odgovor)
        {
            XmlNodeList potpisi = odgovor?.GetElementsByTagName("Signature", SignedXml.XmlDsigNamespaceUrl);
            if (potpisi == null || potpisi.Count != 1) return false;
            var potpis = (XmlElement)potpisi[0];
            var roditelj = potpis.ParentNode as XmlElement;
            try
            {
                var signedXml = new SignedXml(odgovor);
                signedXml.LoadXml(potpis);
                if (roditelj == null || signedXml.SignedInfo.References.Count != 1
                    || ((Reference)signedXml.SignedInfo.References[0]).Uri != "#" + roditelj.GetAttribute("Id"))
                    return false;
                X509Certificate2 certifikat = signedXml.KeyInfo.OfType<KeyInfoX509Data>()
                    .SelectMany(d => d.Certificates.Cast<X509Certificate2>()).FirstOrDefault();
                return certifikat != null && signedXml.CheckSignature(certifikat, true);
            }
            catch (CryptographicException)
            {
                return false;
            }
        }

        /// <summary>
        /// Loads a .pfx/.p12 file and returns its certificate with a private key, or null for a
        /// wrong password, an unreadable file or a file without a private key.
        /// </summary>
        public static X509Certificate2 DohvatiCertifikat(string putanja, string lozinka)
        {
            try
            {
                var certifikati = new X509Certificate2Collection();
                certifikati.Import(putanja, lozinka, X509KeyStorageFlags.DefaultKeySet);
                return certifikati.Cast<X509Certificate2>().FirstOrDefault(c => c.HasPrivateKey);
            }
            catch (Exception ex) when (ex is CryptographicException || ex is IOException || ex is UnauthorizedAccessException)
            {
                return null;
            }
        }
    }
}
