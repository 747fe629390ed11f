namespace BrileTra;

/// <summary>
/// An incoming expense document read from a supplier's invoice, in the form it is registered.
/// </summary>
public sealed class NormalizedExpenseDocument
{
    public bool IsValid { get; set; }
    public bool IsValidCondominiumExpense { get; set; }
    public List<IncomingDocumentItem> Items { get; set; } = new();
    public string Currency { get; set; } = "MKD";
    public string File { get; set; } = string.Empty;
    public string FileType { get; set; } = string.Empty;
    public string OriginalText { get; set; } = string.Empty;
    public string TextData { get; set; } = string.Empty;
    public string Note { get; set; } = string.Empty;
    public string SourceDocumentId { get; set; } = string.Empty;
    public string DocumentKind { get; set; } = "expense";
    public decimal OriginalTotalAmount { get; set; }
}
