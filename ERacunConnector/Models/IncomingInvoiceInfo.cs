/*
 * Holds the summary of one incoming invoice returned by a provider query. String fields start as
 * empty strings and are never null unless set that way, while dates, amount, status and import
 * flag stay null when unset.
 */
using System;

namespace ERacunConnector.Models;

/// <summary>
/// Sažeti podaci o ulaznom računu vraćeni upitom prema provider-u.
/// </summary>
public sealed class IncomingInvoiceInfo
{
    public string ElectronicId { get; set; } = string.Empty;


    public string InvoiceNumber { get; set; } = string.Empty;

    public DateTime? ReceivedAt { get; set; }

    public DateTime? IssuedAt { get; set; }

    public string SenderName { get; set; } = string.Empty;

    public string SenderVatId { get; set; } = string.Empty;

    public string ReceiverName { get; set; } = string.Empty;

    public string ReceiverVatId { get; set; } = string.Empty;

    public decimal? Amount { get; set; }

    public string Currency { get; set; } = string.Empty;

    public string? ProviderStatusCode { get; set; }

    public string? ProviderStatusName { get; set; }

    /// <summary>
    /// Null means not set, which is different from false.
    /// </summary>
    public bool? Imported { get; set; }
}
