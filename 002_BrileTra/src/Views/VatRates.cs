namespace BrileTra.Views;

/// <summary>
/// The VAT groups a standard item can belong to and their rates (as fractions): exempt 0 %, the
/// general rate 18 %, the preferential rate 5 % and the catering rate 10 %. Items store the rate
/// as a percentage in common_invoice_items.tax and the group number in vat_code.
/// </summary>
internal static class VatRates
{
    internal const int ExemptGroup = 0;

    private static readonly (int Group, decimal Rate)[] Groups = { (ExemptGroup, 0m), (1, 0.18m), (2, 0.05m), (3, 0.10m) };

    internal static IReadOnlyList<int> All => Groups.Select(group => group.Group).ToList();

    /// <summary>An unknown group has no VAT.</summary>
    internal static decimal Rate(int group) => Groups.FirstOrDefault(item => item.Group == group).Rate;

    /// <summary>The group of a stored percentage (18 → group 1); an unlisted percentage is exempt.</summary>
    internal static int Group(decimal percent)
        => Groups.Where(item => item.Rate * 100m == percent).Select(item => item.Group).DefaultIfEmpty(ExemptGroup).First();
}
