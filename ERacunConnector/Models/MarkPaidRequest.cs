using System;

namespace ERacunConnector.Models;

/// <summary>
/// Podaci za označavanje postojećeg računa plaćenim.
/// </summary>
public sealed class MarkPaidRequest
{
    /// <summary>
    /// eRačun ID postojećeg dokumenta. Koristite uz <see cref="SupplierPartyId"/> i <see cref="CustomerPartyId"/>.
    /// </summary>
    public string? ElectronicId { get; set; }

    /// <summary>
    /// Broj postojećeg dokumenta. Koristite uz <see cref="IssueDate"/>, <see cref="SupplierPartyId"/> i <see cref="CustomerPartyId"/>.
    /// </summary>
    public string? DocumentId { get; set; }

    /// <summary>Datum izdavanja postojećeg dokumenta.</summary>
    public DateTime? IssueDate { get; set; }

    /// <summary>PartyIdentification ID izdavatelja postojećeg dokumenta.</summary>
    public string? SupplierPartyId { get; set; }

    /// <summary>PartyIdentification ID primatelja postojećeg dokumenta.</summary>
    public string? CustomerPartyId { get; set; }

    /// <summary>Datum plaćanja.</summary>
    public DateTime PaymentDate { get; set; }

    /// <summary>Ukupni plaćeni iznos.</summary>
    public decimal PaymentAmount { get; set; }

    /// <summary>Kod načina plaćanja.</summary>
    public int PaymentType { get; set; }

    /// <summary>Datum fiskalizacije postojećeg računa.</summary>
    public DateTime? DateOfFiscalization { get; set; }

    /// <summary>Interna oznaka računa.</summary>
    public string? InternalMark { get; set; }

    /// <summary>Identifikator pošiljatelja.</summary>
    public string? SenderIdentifierValue { get; set; }

    /// <summary>Identifikator primatelja.</summary>
    public string? RecipientIdentifierValue { get; set; }
}
