namespace ERacunConnector.Models;

/// <summary>
/// Normalizirani rezultat slanja aplikativnog payload-a putem eRačun providera.
/// </summary>
public sealed class SendInvoiceResult
{
    /// <summary>
    /// Jedinstveni identifikator transakcije vraćen od odabranog provider-a, ako je dostupan.
    /// </summary>
    public string? ElectronicId { get; set; }

    /// <summary>
    /// Unificirani FINA status kada ga provider implementacija može normalizirati.
    /// </summary>
    public int? UnifiedStatusCode { get; set; }
}
