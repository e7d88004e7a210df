namespace ERacunConnector;

/// <summary>
/// Podržani eRačun provideri.
/// </summary>
public enum ProviderType
{
    /// <summary>
    /// FINA servis.
    /// </summary>
    Fina = 0,

    /// <summary>
    /// MojERačun servis.
    /// </summary>
    MojERacun = 1,

    /// <summary>
    /// ePoslovanje servis.
    /// </summary>
    EPoslovanje = 2,
}
