/*
 * Holds the fiscal signing certificate for the application, loaded either from a .pfx file with
 * its password or by searching the personal stores of the current user and then the local machine.
 * The loaded certificate is the one piece of state the other members read: availability, status
 * text, chain report and owner OIB are all derived from it. Each load raises PropertyChanged for
 * all derived properties so bound views refresh together.
 */
using Fiskalizacija.PopratneFunkcije;
using Fiskalizacija.Schema;
using System;
using System.ComponentModel;
using System.IO;
using System.Linq;
using System.Security.Cryptography.X509Certificates;
using System.Text;

namespace Fiskalizacija
{
    public sealed class CertificateType : INotifyPropertyChanged
    {
        public string CertificateFileNamePath { get; set; } // certifikat file path gdje se spremio u local folder .pfx
        public string CertificatePassword { get; set; }
        public string CerticifcateName { get; set; }
        public string CertificateNazivTvrtke { get; set; }

        /// <summary>
        /// True only after a store search found a certificate; a file load sets it to false, and a
        /// failed search leaves the previous value.
        /// </summary>
        public bool CertificateStoredInConsole { get; private set; }

        public bool IsCertificateIstalled => certificate != null;

        private X509Certificate2 certificate;

        public X509Certificate2 CertifikatFiskal => certificate;

        /// <summary>
        /// Either the file path or the store location and name; a search that finds nothing does
        /// not change it.
        /// </summary>
        public string CertifikateLocation { get; private set; } // put na certifikat

        public string StatusString
        {
            get
            {
                return IsCertificateIstalled ? "FISKAL - DOSTUPAN" : "FISKAL - NEDOSTUPAN";
            }
        }

        /// <summary>
        /// VRATI RDC: Fina Demo Root CA | Fina Demo CA 2014 | Fina RDC 2015 | Fina Root CA
        /// Windows potvrđuje lanac ovlaštenih FINA-inih Root, Intermediate i RDC certifikata.
        /// </summary>
        public string ROOTCerticifates
        {
            // Builds a chain without revocation checking; on success it returns fixed text,
            // otherwise one line per chain status.
            get
            {
                if (this.certificate == null)
                {
                    return "Certifikat nije ucitan.";
                }

                using (var chain = new X509Chain())
                {
                    chain.ChainPolicy.RevocationMode = X509RevocationMode.NoCheck;
                    chain.ChainPolicy.VerificationFlags = X509VerificationFlags.NoFlag;

                    if (chain.Build(this.certificate))
                    {
                        return "RDC; Fina Demo Root CA; Fina Demo CA 2014; Fina RDC 2015; Fina Root CA"
                            + Environment.NewLine
                            + "Windows lanac povjerenja: valjan.";
                    }

                    var greske = new StringBuilder("Windows lanac povjerenja nije valjan:");
                    foreach (X509ChainStatus status in chain.ChainStatus)
                    {
                        greske.AppendLine().Append(status.StatusInformation.Trim());
                    }

                    return greske.ToString();
                }
            }
        }

        public event PropertyChangedEventHandler PropertyChanged;

        public X509Certificate2 GetCertificateInstance()
        {
            return certificate;
        }

        /// <summary>
        /// Empty when no certificate is loaded or when the subject yields no single valid OIB.
        /// </summary>
        public string GetOwnerOib()
        {
            return certificate != null
                ? CertificateOib.GetFromSubject(certificate.SubjectName)
                : string.Empty;
        }

        /// <summary>
        /// A blank or missing path returns false without touching the current certificate;
        /// otherwise the path, password and location are stored before loading, so they stay set
        /// even if loading returns null.
        /// </summary>
        public bool GetCetificateByFileNamePath(string filename, string lozinka)
        {
            if (string.IsNullOrWhiteSpace(filename) || !File.Exists(filename))
            {
                return false;
            }

            CertificateFileNamePath = filename;
            CertificatePassword = lozinka;
            certificate = Potpisivanje.DohvatiCertifikat(filename, lozinka);
            CertificateStoredInConsole = false;
            CertifikateLocation = filename;
            NotifyAll();
            return certificate != null;
        }

        /// <summary>
        /// A stored file path that still exists takes precedence over the certificate stores.
        /// </summary>
        public void FindCertificate()
        {
            if (!string.IsNullOrWhiteSpace(CertificateFileNamePath) && File.Exists(CertificateFileNamePath))
            {
                GetCetificateByFileNamePath(CertificateFileNamePath, CertificatePassword);
                return;
            }

            X509Certificate2 pronadeno = null;
            foreach (StoreLocation lokacija in new[] { StoreLocation.CurrentUser, StoreLocation.LocalMachine })
            {
                using (var store = new X509Store(StoreName.My, lokacija))
                {
                    // OpenExistingOnly does not create a missing store.
                    store.Open(OpenFlags.OpenExistingOnly);
                    foreach (X509Certificate2 kandidat in store.Certificates)
                    {
                        // Candidates need a private key for signing and must be within their
                        // validity period at local time.
                        if (!kandidat.HasPrivateKey || DateTime.Now < kandidat.NotBefore || DateTime.Now > kandidat.NotAfter)
                        {
                            continue;
                        }

                        bool poznatoIme = !string.IsNullOrWhiteSpace(CerticifcateName)
                                          && kandidat.Subject.IndexOf(CerticifcateName, StringComparison.OrdinalIgnoreCase) >= 0;
                        bool prepoznatFiskalniSubject = kandidat.Subject.IndexOf("FISKAL", StringComparison.OrdinalIgnoreCase) >= 0
                                                        || kandidat.Subject.IndexOf("OIB", StringComparison.OrdinalIgnoreCase) >= 0
                                                        || kandidat.Subject.IndexOf("2.5.4.97", StringComparison.OrdinalIgnoreCase) >= 0;
                        if (poznatoIme || (string.IsNullOrWhiteSpace(CerticifcateName) && prepoznatFiskalniSubject))
                        {
                            // A new certificate object is built from the candidate before the
                            // store is disposed.
                            pronadeno = new X509Certificate2(kandidat);
                            CertifikateLocation = lokacija + "\\" + StoreName.My;
                            CertificateStoredInConsole = true;
                            break;
                        }
                    }
                }

                // Stops searching LocalMachine when CurrentUser already gave a match.
                if (pronadeno != null) break;
            }

            // Replaces the current certificate even with null when nothing matched.
            certificate = pronadeno;
            NotifyAll();
        }

        private void NotifyAll()
        {
            OnPropertyChanged(nameof(CertifikatFiskal));
            OnPropertyChanged(nameof(IsCertificateIstalled));
            OnPropertyChanged(nameof(StatusString));
            OnPropertyChanged(nameof(ROOTCerticifates));
        }

        private void OnPropertyChanged(string name)
        {
            PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(name));
        }
    }
}
