namespace ERacunConnector.Models;

/// <summary>
/// Razlozi odbijanja računa u strukturiranoj formi vidljivoj izdavatelju.
/// </summary>
public enum RejectionType
{
    /// <summary>
    /// Odbijanje bez utjecaja na porezna knjigovodstva (N).
    /// </summary>
    DataMismatchWithoutTaxImpact = 1,

    /// <summary>
    /// Odbijanje s utjecajem na porezna knjigovodstva (U).
    /// </summary>
    DataMismatchWithTaxImpact,

    /// <summary>
    /// Drugo (O).
    /// </summary>
    Other,
}
