namespace ERacunConnector.Models;

/// <summary>
/// Kanonski status eRačun transakcije koji koristi aplikacija.
/// </summary>
public enum InvoiceStatus
{
    /// <summary>
    /// Račun je poslan ili još čeka isporuku/ishod kod provider-a.
    /// </summary>
    Pending = 0,

    /// <summary>
    /// Račun je prihvaćen ili zaprimljen od provider-a/primatelja.
    /// </summary>
    Accepted = 1,

    /// <summary>
    /// Račun je odbijen, nije isporučen ili ima grešku kod provider-a/primatelja.
    /// </summary>
    Rejected = 2,

    /// <summary>
    /// Račun je evidentiran kao isporučen.
    /// </summary>
    Delivered = 3,

    /// <summary>
    /// Provider je vratio status koji projekt trenutno ne prepoznaje.
    /// </summary>
    Unknown = 4,
}
