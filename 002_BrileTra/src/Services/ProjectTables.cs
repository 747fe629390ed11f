namespace BrileTra.Services;

/// <summary>Company-database tables named from more than one place.</summary>
public static class ProjectTables
{
    /// <summary>The company's catalogue of standard (recurring) invoice items.</summary>
    public const string CommonInvoiceItems = "common_invoice_items";
}
