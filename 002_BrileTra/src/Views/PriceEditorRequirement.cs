namespace BrileTra.Views;

/// <summary>
/// Whether a standard item's price can be entered for a VAT rate. Every VAT group carries a price,
/// the exempt 0 % included (most housing charges are exempt); a negative rate is no VAT group.
/// </summary>
internal static class PriceEditorRequirement
{
    internal static bool Allowed(decimal rate) => rate >= 0m;
}
