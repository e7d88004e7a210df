using System.Collections.Generic;

namespace ERacunConnector;

/// <summary>
/// Postavke za spajanje na eRačun provider.
/// </summary>
public sealed class ProviderOptions
{
    /// <summary>
    /// Osnovna adresa servisa; putanje poziva dodaju se iza nje.
    /// </summary>
    public string BaseUrl { get; set; }

    public string ApiKey { get; set; }

    public string Username { get; set; }

    public string Password { get; set; }

    /// <summary>
    /// Dodatne postavke provider-a (npr. CompanyId, SoftwareId).
    /// </summary>
    public IDictionary<string, string> AdditionalSettings { get; set; }
}
