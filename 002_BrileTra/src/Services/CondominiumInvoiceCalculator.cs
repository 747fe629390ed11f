namespace BrileTra.Services;

/// <summary>Figures of the condominium invoice calculation.</summary>
public static class CondominiumInvoiceCalculator
{
    /// <summary>
    /// A building-wide expense is charged to an entrance whose owners are late only when its actual
    /// charge reaches this amount (MKD); nothing in the project sets another value, so every
    /// non-negative charge counts.
    /// </summary>
    public const decimal LateFeeThreshold = 0m;
}
