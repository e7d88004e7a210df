namespace ERacunConnector.Models;

/// <summary>
/// Generička ovojnica za račun/dokument koji se šalje preko provider API-ja prema eRačun formatu.
/// </summary>
public sealed class InvoicePayload
{
    /// <summary>
    /// Broj računa ili vanjski ID koji interni servis može mapirati iz payload DTO-a.
    /// </summary>
    public string InvoiceNumber { get; set; } = string.Empty;

    /// <summary>
    /// eRačun XML payload koji se šalje provider-u.
    /// </summary>
    public string? PayloadXml { get; set; }
}
