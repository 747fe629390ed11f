namespace BrileTra.Views;

/// <summary>
/// A combo box choice: the id it selects and the label it shows (a supplier's id and name).
/// </summary>
internal sealed record SupplierChoice(int Id, string Label);
