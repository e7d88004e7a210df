using System;

namespace ERacunConnector.Models;

/// <summary>
/// Pretvara strongly-typed razlog odbijanja u protokolski kod koji API očekuje.
/// </summary>
internal static class RejectionTypeMapper
{
    /// <summary>
    /// Provjerava je li primljena <paramref name="rejectionType"/> definirana vrijednost.
    /// </summary>
    public static void EnsureDefined(RejectionType rejectionType, string parameterName)
    {
        // Enum.IsDefined is needed because a cast integer such as 0 or 4 still has type
        // RejectionType; 0 is the default value and is not a defined reason here, so an unset
        // property fails here.
        if (!Enum.IsDefined(typeof(RejectionType), rejectionType))
        {
            throw new ArgumentOutOfRangeException(parameterName, rejectionType, "RejectionType must be a defined rejection reason.");
        }
    }
    /// <summary>
    /// Returns the single-letter code: N, U or O.
    /// </summary>
    public static string ToMojERacunCode(RejectionType rejectionType)
    {
        EnsureDefined(rejectionType, nameof(rejectionType));

        // The default arm cannot be reached after EnsureDefined, but the switch expression
        // requires it.
        return rejectionType switch
        {
            RejectionType.DataMismatchWithoutTaxImpact => "N",
            RejectionType.DataMismatchWithTaxImpact => "U",
            RejectionType.Other => "O",
            _ => throw new ArgumentOutOfRangeException(nameof(rejectionType)),
        };
    }
}
