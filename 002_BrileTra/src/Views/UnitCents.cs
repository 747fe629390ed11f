namespace BrileTra.Views;

/// <summary>
/// A unit's id and its share of a billing line in cents, fraction kept, in the per-unit cent split.
/// </summary>
internal sealed record UnitCents(int UnitId, decimal Cents);
