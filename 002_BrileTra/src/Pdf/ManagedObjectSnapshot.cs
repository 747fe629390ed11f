namespace BrileTra.Pdf;

/// <summary>
/// The building as it stood when an invoice PDF was made: issuer data, accounts and where the file
/// is stored.
/// </summary>
public sealed class ManagedObjectSnapshot
{
    public string Name { get; set; } = "";
    public string? TaxId { get; set; }
    public string Address { get; set; } = "";
    public int? CityId { get; set; }
    public int? OwnerResidentId { get; set; }
    public int? RepresentativeResidentId { get; set; }
    public int? BillingRepresentativeResidentId { get; set; }
    public string? BankName { get; set; }
    public string? BankAccount { get; set; }
    public string? BillingAccountNumber { get; set; }
    public string? CheckDigit { get; set; }
    public string? FiscalRegistrationNumber { get; set; }
    public decimal? TaxRate { get; set; }
    public string? InvoiceTemplate { get; set; }
    public string StorageFolderPath { get; set; } = "";
    public string PdfFileName { get; set; } = "";
    /// <summary>The PDF's full path, or null before a folder and file name are known.</summary>
    public string? InvoicePdfPath => string.IsNullOrWhiteSpace(StorageFolderPath) || string.IsNullOrWhiteSpace(PdfFileName)
        ? null : Path.Combine(StorageFolderPath, PdfFileName);
}
