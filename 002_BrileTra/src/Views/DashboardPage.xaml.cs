/*
 * Immutable row for one material line that stores the quantity, gross unit price and tax percent,
 * derives the net base, tax and totals from them, and formats each value with two decimals in the
 * current culture.
 */
using System.Globalization;

namespace BrileTra.Views;

public sealed record MaterialEntryRow(
    int ArticleId,
    string Name,
    decimal Quantity,
    string Unit,
    decimal GrossUnitPrice,
    decimal TaxPercent)
{
    public decimal GrossTotal => Quantity * GrossUnitPrice;
    /// <summary>
    /// The tax is removed from the gross price; for example, 118 at 18% gives a base of 100. A tax
    /// of zero or less returns the gross price unchanged.
    /// </summary>
    public decimal BaseUnit => TaxPercent <= 0 ? GrossUnitPrice : GrossUnitPrice / (1 + TaxPercent / 100);
    public decimal BaseTotal => Quantity * BaseUnit;
    public decimal TaxTotal => GrossTotal - BaseTotal;
    public string QuantityText => Quantity.ToString("N2", CultureInfo.CurrentCulture);
    public string BaseText => BaseTotal.ToString("N2", CultureInfo.CurrentCulture);
    public string TaxText => TaxPercent.ToString("N2", CultureInfo.CurrentCulture);
    public string TaxAmountText => TaxTotal.ToString("N2", CultureInfo.CurrentCulture);
    public string TotalText => GrossTotal.ToString("N2", CultureInfo.CurrentCulture);
}
