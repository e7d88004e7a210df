using System;

namespace ERacunConnector.Models;

/// <summary>
/// Podaci za odbijanje dokumenta.
/// </summary>
public sealed class RejectInvoiceRequest
{
    /// <summary>
    /// eRačun ID dokumenta.
    /// </summary>
    public string? ElectronicId { get; set; }

    /// <summary>
    /// Broj dokumenta; koristite uz <see cref="IssueDate"/>, <see cref="SupplierPartyId"/> i <see cref="CustomerPartyId"/>.
    /// </summary>
    public string? DocumentId { get; set; }

    /// <summary>
    /// Datum izdavanja dokumenta.
    /// </summary>
    public DateTime? IssueDate { get; set; }

    /// <summary>
    /// party-identification prodavača računa.
    /// </summary>
    public string? SupplierPartyId { get; set; }

    /// <summary>
    /// party-identification kupca računa.
    /// </summary>
    public string? CustomerPartyId { get; set; }

    /// <summary>
    /// Datum i vrijeme odbijanja računa.
    /// </summary>
    public DateTime RejectionDate { get; set; }

    /// <summary>
    /// Razlog odbijanja; MojERačun koristi N, U i O kao protokolne vrijednosti.
    /// </summary>
    public RejectionType RejectionType { get; set; }

    /// <summary>
    /// Opis razloga odbijanja.
    /// </summary>
    public string? RejectionReason { get; set; }

    /// <summary>
    /// Datum fiskalizacije ako je račun fiskaliziran.
    /// </summary>
    public DateTime? DateOfFiscalization { get; set; }

    /// <summary>
    /// Interna oznaka računa.
    /// </summary>
    public string? InternalMark { get; set; }

    /// <summary>
    /// Identifikator pošiljatelja.
    /// </summary>
    public string? SenderIdentifierValue { get; set; }
    /// <summary>
    /// Identifier of the recipient. The document may be identified either by ElectronicId alone or
    /// by DocumentId with IssueDate, SupplierPartyId and CustomerPartyId; this class does not check
    /// which set is filled, so that rule is left to the provider call.
    /// </summary>
    public string? RecipientIdentifierValue { get; set; }
}
