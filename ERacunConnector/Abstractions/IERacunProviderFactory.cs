namespace ERacunConnector.Abstractions;

/// <summary>
/// Stvara provider implementaciju prema vrsti i postavkama.
/// </summary>
public interface IERacunProviderFactory
{
    /// <summary>
    /// Stvara provider zadane vrste.
    /// </summary>
    IERacunProvider Create(ProviderType providerType, ProviderOptions options);
}
