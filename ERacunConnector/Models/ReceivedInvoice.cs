using System;

namespace ERacunConnector.Models;

/// <summary>
/// Primljeni račun normaliziran kao lagan connector DTO. Aplikacija može mapirati ovo u interni domen DTO.
/// </summary>
public sealed class ReceivedInvoice
{
    /// <summary>
    /// eRačun identifikator računa.
    /// </summary>
    public string ElectronicId { get; set; } = string.Empty;

    /// <summary>
    /// Broj računa ili dokumenta vraćen od provider-a za primatelja/ERP import.
    /// </summary>
    public string InvoiceNumber { get; set; } = string.Empty;

    /// <summary>
    /// Ime pošiljatelja ili ugovaratelja koji je povezan s primljenim dokumentom.
    /// </summary>
    public string SenderName { get; set; } = string.Empty;

    /// <summary>
    /// Datum i vrijeme prijema ili dostave na strani provider-a.
    /// </summary>
    public DateTime ReceivedAt { get; set; }

    /// <summary>
    /// Sirovi eRačun XML dohvaćen iz provider transakcije ako je dostupan.
    /// </summary>
    public string? PayloadXml { get; set; }

    /// <summary>
    /// Binarni ili kodirani prilog dokumenta ako ga je izabrani provider response podržao i vratio.
    /// </summary>
    public byte[]? Attachment { get; set; }
}
