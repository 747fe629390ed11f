namespace BrileTra.Views;

/// <summary>
/// A combo box choice: bind DisplayMemberPath to "Label" and SelectedValuePath to "Id".
/// </summary>
public sealed class KeyValue<TId, TLabel>(TId id, TLabel label)
{
    public TId Id { get; } = id;
    public TLabel Label { get; } = label;
    public override string? ToString() => Label?.ToString();
}
