namespace BrileTra.Pdf;

/// <summary>Everything one building invoice PDF is made from.</summary>
public sealed class InvoicePdfInput
{
    public int InvoiceNumber { get; set; }
    public DateTime InvoiceDate { get; set; }
    public DateTime PeriodFrom { get; set; }
    public DateTime PeriodTo { get; set; }
    public ManagedObjectSnapshot ManagedObject { get; set; } = new();
    public int ResidentId { get; set; }
    public int ResidentInvoiceNumber { get; set; }
    public List<InvoiceServiceLine> Services { get; set; } = new();
    public decimal CurrentTotal { get; set; }
    /// <summary>The resident's balance carried into this invoice.</summary>
    public decimal SavedBalance { get; set; }
    public decimal TotalBeforeTax { get; set; }
    /// <summary>Set on a replacement invoice, which prints a duplicate notice.</summary>
    public bool AddDuplicateNotice { get; set; }
}
