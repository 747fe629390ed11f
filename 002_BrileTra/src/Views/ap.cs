namespace BrileTra.Views;

/// <summary>
/// The decompiler's name for the anonymous type { Id, Label } of a combo box choice.
/// </summary>
internal sealed record ap<TId, TLabel>(TId Id, TLabel Label);
