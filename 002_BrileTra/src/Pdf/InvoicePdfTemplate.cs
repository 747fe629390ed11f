namespace BrileTra.Pdf;

/// <summary>Layout of a building's PDF invoice: plain service lines, or lines with their consumption detail.</summary>
public enum InvoicePdfTemplate
{
    Standard,
    ConsumptionTable
}
