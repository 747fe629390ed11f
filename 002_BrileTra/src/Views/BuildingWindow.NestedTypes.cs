/*
 * Nested data types for BuildingWindow: an immutable fund-movement row and a mutable invoice draft
 * line tied to a housing expense map.
 */
#pragma warning disable CA1416
using Microsoft.UI.Xaml;

namespace BrileTra.Views;

public sealed partial class BuildingWindow : Window
{
    private sealed record FundMovementRow(int Id, DateTime Date, bool IsPayout, string Document, string PartyOrPurpose, decimal Amount);

    /// <summary>
    /// Map and Name must be supplied at creation, and DefaultTotal and the flags are fixed then;
    /// amounts, tax and DocumentError remain editable.
    /// </summary>
    private sealed class InvoiceDraftItem
    {
        public required Models.HousingExpenseMap Map { get; init; }
        public required string Name { get; init; }
        public decimal PerResident { get; set; }
        public decimal Total { get; set; }
        public decimal DefaultTotal { get; init; }
        public string? DocumentError { get; set; }
        public decimal Tax { get; set; }
        public bool IsDocumented { get; init; }
        public bool IsTemporary { get; init; }
    }
}
