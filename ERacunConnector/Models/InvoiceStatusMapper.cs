namespace ERacunConnector.Models;

/// <summary>
/// Mapiranje kanonskih statusa na FINA-ine unificirane kodove.
/// </summary>
public static class InvoiceStatusMapper
{
    /// <summary>
    /// FINA status 10 označava račun u pripremi.
    /// </summary>
    public const int InPreparation = 10;

    /// <summary>
    /// FINA status 30 označava poslani račun.
    /// </summary>
    public const int Sent = 30;

    /// <summary>
    /// FINA status 40 označava isporučeni račun.
    /// </summary>
    public const int Delivered = 40;

    /// <summary>
    /// FINA status 45 označava isporučeni i ispisani račun.
    /// </summary>
    public const int Printed = 45;

    /// <summary>
    /// FINA status 50 označava neuspjelo isporučeni račun.
    /// </summary>
    public const int Failed = 50;

    /// <summary>
    /// FINA status 60 označava stornirani račun.
    /// </summary>
    public const int Canceled = 60;

    /// <summary>
    /// Pretvara kanonski provider status u FINA unificirani status koji aplikacije mogu zapisati.
    /// </summary>
    public static int? ToUnifiedStatusCode(InvoiceStatus status)
    {
        // Pending maps to Sent (30), Accepted to Printed (45) and Rejected to Failed (50). Unknown
        // and any other value give null, so callers must handle a missing code; InPreparation and
        // Canceled are never produced here.
        return status switch
        {
            InvoiceStatus.Pending => Sent,
            InvoiceStatus.Delivered => Delivered,
            InvoiceStatus.Accepted => Printed,
            InvoiceStatus.Rejected => Failed,
            _ => null,
        };
    }
}
