/*
 * Maps a ProviderType to a newly constructed provider, giving the same options to whichever
 * constructor is picked, and returns a new instance on every call.
 */
using System;
using ERacunConnector.Abstractions;
using ERacunConnector.Models;

namespace ERacunConnector.Providers
{
    public sealed class DefaultProviderFactory : IERacunProviderFactory
    {
        public IERacunProvider Create(ProviderType providerType, ProviderOptions options)
        {
            switch (providerType)
            {
                case ProviderType.Fina:
                    return new FinaProvider(options);
                case ProviderType.MojERacun:
                    return new MojERacunProvider(options);
                case ProviderType.EPoslovanje:
                    return new EPoslovanjeProvider(options);
                default:
                    // Any other value ends here, including an integer cast to ProviderType that
                    // names no member.
                    throw new ArgumentOutOfRangeException(nameof(providerType), providerType, "Unsupported provider type");
            }
        }
    }
}
