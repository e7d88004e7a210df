/*
 * Enumerations for certificate details, certificate and content verification results, document
 * property types, and encryption cipher mode and provider details.
 */
using Microsoft.VisualBasic;

namespace LorviTia.MSOffice.Common
{
    public enum CertificateDetail
    {
        certdetAvailable,
        certdetSubject,
        certdetIssuer,
        certdetExpirationDate,
        certdetThumbprint
    }

    public enum CertificateVerificationResults
    {
        /// <summary>
        /// Counts from 0, so certverresError is 0 and certverresUntrusted is 7.
        /// </summary>
        certverresError,
        certverresVerifying,
        certverresUnverified,
        certverresValid,
        certverresInvalid,
        certverresExpired,
        certverresRevoked,
        certverresUntrusted
    }

    public enum ContentVerificationResults
    {
        /// <summary>
        /// Counts from 0 up to contverresModified, which is 4.
        /// </summary>
        contverresError,
        contverresVerifying,
        contverresUnverified,
        contverresValid,
        contverresModified
    }

    public enum DocProperties
    {
        /// <summary>
        /// Unlike its neighbours, this one counts from 1: number 1, Boolean 2, date 3, string 4,
        /// float 5.
        /// </summary>
        offPropertyTypeNumber = 1,
        offPropertyTypeBoolean,
        offPropertyTypeDate,
        offPropertyTypeString,
        offPropertyTypeFloat
    }

    public enum EncryptionCipherMode
    {
        cipherModeECB,
        cipherModeCBC
    }

    public enum EncryptionProviderDetail
    {
        encprovdetUrl,
        encprovdetAlgorithm,
        encprovdetBlockCipher,
        encprovdetCipherBlockSize,
        encprovdetCipherMode
    }
}
