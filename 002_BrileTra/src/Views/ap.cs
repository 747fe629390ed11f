namespace BrileTra.Views;

/// <summary>
/// A combo box choice: the id it selects and the label it shows (a supplier's id and name).
/// </summary>
internal sealed record ap<TId, TLabel>(TId Id, TLabel Label);
