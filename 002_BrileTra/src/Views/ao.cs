namespace BrileTra.Views;

/// <summary>
/// The decompiler's name for the anonymous type { Id, Cents } of the per-unit cent split.
/// </summary>
internal sealed record ao<TId, TCents>(TId Id, TCents Cents);
