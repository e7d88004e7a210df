using System;

namespace ERacunConnector.Models;

/// <summary>
/// Rezultat dohvata statusa izlazne ili ulazne eRačun provider transakcije.
/// </summary>
public sealed class InvoiceStatusResult
{
    /// <summary>
    /// Kanonski transakcijski status koji aplikacija koristi nakon adaptiranja provider koda.
    /// </summary>
    public InvoiceStatus Status { get; set; }

    /// <summary>
    /// Izvorni provider kod statusa. Koristan za debugging i proširenja, ali ne za glavnu poslovnu logiku.
    /// </summary>
    public string? ProviderStatusCode { get; set; }

    /// <summary>
    /// Opcionalna provider poruka objašnjavajući status transakcije.
    /// </summary>
    public string? ProviderMessage { get; set; }

    /// <summary>
    /// Opcionalno vrijeme provider-ove evidencije o promjeni statusa.
    /// </summary>
    public DateTime? StatusTimestamp { get; set; }

    /// <summary>
    /// Broj računa iz statusnog odgovora ako je provider vraća za ulazni ili izlazni dokument.
    /// </summary>
    public string InvoiceNumber { get; set; } = string.Empty;
}
