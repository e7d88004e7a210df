namespace ERacunConnector.Models;

/// <summary>
/// Određuje koje ulazne transakcije provider treba vratiti.
/// </summary>
public enum IncomingInvoiceQueryScope
{
    /// <summary>
    /// Vraća transakcije koje provider još nije isporučio interno primatelju.
    /// </summary>
    Undelivered = 0,

    /// <summary>
    /// Vraća sve ulazne transakcije u zadanom vremenskom rasponu, uključujući i već isporučene.
    /// </summary>
    All = 1,
}
