namespace BrileTra.Pdf;

/// <summary>One service line of a PDF invoice; DetailText is printed only by the consumption-table layout.</summary>
public sealed class InvoiceServiceLine
{
    public string Name { get; set; } = "";
    public decimal Quantity { get; set; }
    public decimal Price { get; set; }
    public string? DetailText { get; set; }
    public decimal Amount => Math.Round(Quantity * Price, 2, MidpointRounding.AwayFromZero);
}
