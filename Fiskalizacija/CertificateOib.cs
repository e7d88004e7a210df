/*
 * Extracts a single OIB from a certificate's Subject by walking the DER bytes of the distinguished
 * name itself rather than its string form. Each attribute's OID decides how strict the match is,
 * its value is decoded by ASN.1 string type, and every regex hit must pass the OIB check digit.
 * Distinct valid numbers are collected in a set, and a result is returned only when exactly one
 * remains. Any malformed structure, undecodable value or exception yields an empty string.
 */
using System;
using System.Collections.Generic;
using System.Security.Cryptography.X509Certificates;
using System.Text;
using System.Text.RegularExpressions;

namespace Fiskalizacija
{
    /// <summary>
    /// Čita OIB iz X.509 Subject polja. Iz atributa organizationName (2.5.4.10),
    /// organizationIdentifier (2.5.4.97) i serialNumber (2.5.4.5) prihvaća i sam broj,
    /// a iz ostalih atributa samo broj s prefiksom HR, OIB ili VATHR.
    /// </summary>
    public static class CertificateOib
    {
        /// <summary>
        /// Captures 11 digits not touching other letters or digits, with an optional VATHR, OIB or
        /// HR prefix and separators; e.g. "HR:12345678901" matches with length 14 while a bare
        /// number has length 11.
        /// </summary>
        private static readonly Regex OibPattern = new Regex(
            @"(?<![A-Za-z0-9])(?:(?:VATHR|OIB|HR)[\s:\-=]*)?([0-9]{11})(?![A-Za-z0-9])",
            RegexOptions.IgnoreCase | RegexOptions.CultureInvariant);

        public static string GetFromSubject(X500DistinguishedName subject)
        {
            if (subject == null) return string.Empty;

            var kandidati = new HashSet<string>(StringComparer.Ordinal);
            try
            {
                byte[] raw = subject.RawData;
                int i = 0;
                // The name must be one SEQUENCE spanning all bytes; trailing or truncated data
                // rejects the whole subject.
                if (!ReadElement(raw, ref i, raw.Length, 0x30, out int imenikEnd) || imenikEnd != raw.Length)
                    return string.Empty;

                while (i < imenikEnd)
                {
                    // Each RDN is a SET (0x31) holding one or more attribute SEQUENCEs.
                    if (!ReadElement(raw, ref i, imenikEnd, 0x31, out int rdnEnd)) return string.Empty;
                    while (i < rdnEnd)
                    {
                        if (!ReadElement(raw, ref i, rdnEnd, 0x30, out int atrEnd)) return string.Empty;
                        if (!ReadElement(raw, ref i, atrEnd, 0x06, out int oidEnd)) return string.Empty;
                        bool fiskalniAtribut = oidEnd - i == 3 &&
                            raw[i] == 0x55 && raw[i + 1] == 0x04 &&
                            (raw[i + 2] == 0x0A || raw[i + 2] == 0x61 || raw[i + 2] == 0x05);
                        i = oidEnd;
                        // The attribute must still hold a value after the OID; its first byte is
                        // taken as the tag, whatever string type it is.
                        if (i >= atrEnd) return string.Empty;
                        byte tag = raw[i];
                        if (!ReadElement(raw, ref i, atrEnd, tag, out int valueEnd) || valueEnd != atrEnd)
                            return string.Empty;

                        string vrijednost = DecodeValue(raw, i, valueEnd, tag);
                        if (vrijednost != null)
                        {
                            foreach (Match match in OibPattern.Matches(vrijednost))
                            {
                                string oib = match.Groups[1].Value;
                                // In a non-fiscal attribute only a prefixed hit counts, because a
                                // bare match has length exactly 11.
                                if ((fiskalniAtribut || match.Length > 11) && IsValidOib(oib))
                                    kandidati.Add(oib);
                            }
                        }
                        i = atrEnd;
                    }
                    // The last attribute must end exactly at the RDN boundary, otherwise the
                    // structure is rejected.
                    if (i != rdnEnd) return string.Empty;
                }
            }
            catch (Exception)
            {
                // Invalid UTF-8 in a UTF8String throws in DecodeValue and lands here, so one bad
                // value empties the whole result.
                return string.Empty;
            }

            // Zero or several different OIBs are ambiguous and give an empty string; the same OIB
            // found twice counts once.
            if (kandidati.Count == 1)
            {
                foreach (string oib in kandidati) return oib;
            }
            return string.Empty;
        }

        /// <summary>
        /// Reads one DER tag and length at index, leaves index at the content start and sets end
        /// past the content; e.g. bytes 30 82 01 00 give a 256-byte SEQUENCE.
        /// </summary>
        private static bool ReadElement(byte[] data, ref int index, int limit, byte tag, out int end)
        {
            end = 0;
            if (index + 2 > limit || data[index] != tag) return false;
            index++;
            int length = data[index++];
            if ((length & 0x80) != 0)
            {
                int bytes = length & 0x7F;
                // Long-form lengths may use 1 to 4 bytes; the indefinite form (0x80) is rejected.
                if (bytes == 0 || bytes > 4 || index + bytes > limit) return false;
                length = 0;
                for (int i = 0; i < bytes; i++)
                {
                    // Stops before the shift could overflow int when a fourth length byte would
                    // push the value past its range.
                    if (length > 0x7FFFFF) return false;
                    length = (length << 8) + data[index++];
                }
            }
            // Content may not run past limit, which keeps nested elements inside their parent.
            if (length > limit - index) return false;
            end = index + length;
            return true;
        }

        /// <summary>
        /// Maps ASN.1 string tags to encodings: UTF8String is strict UTF-8, BMPString is big-endian
        /// UTF-16 and needs an even length, T61String is read as Latin-1, the other listed types as
        /// ASCII; other tags give null and are skipped.
        /// </summary>
        private static string DecodeValue(byte[] data, int start, int end, byte tag)
        {
            int length = end - start;
            switch (tag)
            {
                case 0x0C:
                    return new UTF8Encoding(encoderShouldEmitUTF8Identifier: false, throwOnInvalidBytes: true)
                        .GetString(data, start, length);
                case 0x12:
                case 0x13:
                case 0x16:
                case 0x1A:
                    return Encoding.ASCII.GetString(data, start, length);
                case 0x1E:
                    if (length % 2 != 0) return null;
                    return Encoding.BigEndianUnicode.GetString(data, start, length);
                case 0x14:
                    return Encoding.GetEncoding("iso-8859-1").GetString(data, start, length);
                default:
                    return null;
            }
        }

        /// <summary>
        /// Check digit over the first ten digits: add the digit to a, take mod 10 with 0 turned
        /// into 10, then double mod 11; e.g. a first digit 5 gives (10+5)%10=5, then 10%11=10. The
        /// last digit must equal 11 minus the final a, with 10 mapped to 0.
        /// </summary>
        private static bool IsValidOib(string oib)
        {
            if (oib == null || oib.Length != 11) return false;
            int a = 10;
            for (int i = 0; i < 10; i++)
            {
                if (oib[i] < '0' || oib[i] > '9') return false;
                a = (a + oib[i] - '0') % 10;
                if (a == 0) a = 10;
                a = (a * 2) % 11;
            }
            int c = 11 - a;
            if (c == 10) c = 0;
            return oib[10] == '0' + c;
        }
    }
}
