/*
 * Holds one error returned by the service as a code and a message.
 */
namespace Fiskalizacija.Schema
{
    public sealed class CisGreska
    {
        public string Sifra { get; set; }
        public string Poruka { get; set; }
    }
}
