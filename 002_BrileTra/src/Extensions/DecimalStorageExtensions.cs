namespace BrileTra;

/// <summary>
/// Amounts as the database keeps them: DECIMAL(18,2), rounded half away from zero.
/// </summary>
internal static class DecimalStorageExtensions
{
    internal static decimal ToStorageDecimal(this decimal value) => Math.Round(value, 2, MidpointRounding.AwayFromZero);
}
