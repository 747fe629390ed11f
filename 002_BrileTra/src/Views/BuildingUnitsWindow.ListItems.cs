/*
 * View-model row types for the building-unit window, plus a comparer for ordering unit labels. The
 * unit row holds fixed display text and brushes set at creation, and one mutable selection flag
 * from which its card background, border brush and border thickness are derived. The party and
 * lease rows wrap a required record with preformatted display lines and a CanChange flag. The
 * comparer trims labels, orders numeric ones by value and falls back to case-insensitive culture
 * text order.
 */
using System.Collections;
using System.ComponentModel;
using BrileTra.Models;
using BrileTra.Services;
using Microsoft.UI;
using Microsoft.UI.Input;
using Microsoft.UI.Windowing;
using Microsoft.UI.Xaml;
using Microsoft.UI.Xaml.Controls;
using Microsoft.UI.Xaml.Media;
using Windows.System;
using Windows.UI;

namespace BrileTra.Views;

public sealed partial class BuildingUnitsWindow : Window
{
}

public sealed class BuildingUnitListItem : INotifyPropertyChanged
{
    private bool _isSelected;

    public event PropertyChangedEventHandler? PropertyChanged;

    public int UnitID { get; init; }
    public string Heading { get; init; } = string.Empty;
    public string InvoiceHolderLine { get; init; } = string.Empty;
    public string MetaLine { get; init; } = string.Empty;
    public string StatusText { get; init; } = string.Empty;
    /// <summary>
    /// Each background default reuses its colour's RGB with alpha 32 of 255, so it appears as a
    /// faint tint.
    /// </summary>
    public Brush StatusForeground { get; init; } = new SolidColorBrush(Color.FromArgb(255, 91, 95, 199));
    public Brush StatusBackground { get; init; } = new SolidColorBrush(Color.FromArgb(32, 91, 95, 199));
    public string CompletenessText { get; init; } = string.Empty;
    public Brush CompletenessBrush { get; init; } = new SolidColorBrush(Color.FromArgb(255, 91, 95, 199));
    public Brush NormalBackground { get; init; } = new SolidColorBrush(Color.FromArgb(255, 38, 38, 38));
    public Brush NormalBorderBrush { get; init; } = new SolidColorBrush(Color.FromArgb(255, 75, 75, 75));
    public Brush SelectedBackground { get; init; } = new SolidColorBrush(Color.FromArgb(32, 91, 95, 199));
    public Brush SelectedBorderBrush { get; init; } = new SolidColorBrush(Color.FromArgb(255, 91, 95, 199));

    public bool IsSelected
    {
        get => _isSelected;
        set
        {
            // Setting the same value returns early, so no redundant notifications are raised.
            if (_isSelected == value)
            {
                return;
            }

            _isSelected = value;
            // Only the three derived Card* names are announced, never IsSelected itself, because
            // bindings read those getters; a new property derived from IsSelected needs its own
            // notification here.
            PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(nameof(CardBackground)));
            PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(nameof(CardBorderBrush)));
            PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(nameof(CardBorderThickness)));
        }
    }

    public Brush CardBackground => IsSelected ? SelectedBackground : NormalBackground;

    public Brush CardBorderBrush => IsSelected ? SelectedBorderBrush : NormalBorderBrush;

    /// <summary>
    /// Selected cards get a uniform 2-unit border on all sides, unselected cards 1.
    /// </summary>
    public Thickness CardBorderThickness => new(IsSelected ? 2 : 1);
}

public sealed class BuildingUnitPartyListItem
{
    /// <summary>
    /// Being required, every object initializer must set Record, so it is never left unassigned.
    /// </summary>
    public required BuildingUnitPartyRecord Record { get; init; }
    public string DisplayName { get; init; } = string.Empty;
    public string RoleText { get; init; } = string.Empty;
    public Brush RoleBrush { get; init; } = new SolidColorBrush(Color.FromArgb(255, 91, 95, 199));
    public string InvoiceHolderText { get; init; } = string.Empty;
    public string PrimaryText { get; init; } = string.Empty;
    public string DetailsLine { get; init; } = string.Empty;
    public string ValidityLine { get; init; } = string.Empty;
    public bool CanChange { get; init; }
}

public sealed class BuildingUnitLeaseListItem
{
    public required BuildingUnitLeaseRecord Record { get; init; }
    public string Heading { get; init; } = string.Empty;
    public string PeriodLine { get; init; } = string.Empty;
    public string DocumentLine { get; init; } = string.Empty;
    public bool CanChange { get; init; }
}

public sealed class NaturalTextComparer : IComparer<string?>
{
    /// <summary>
    /// The comparer keeps no state, so one shared instance serves every sort.
    /// </summary>
    public static NaturalTextComparer Instance { get; } = new();

    public int Compare(string? left, string? right)
    {
        // A null or whitespace-only label becomes empty, which fails to parse; for example ""
        // against "3" returns 1, placing the blank after the number.
        left = left?.Trim() ?? string.Empty;
        right = right?.Trim() ?? string.Empty;

        // Numeric order applies only when both labels parse under the current culture, so "10"
        // sorts after "9"; a label that parses sorts before one that does not, and two labels that
        // both fail fall back to text comparison.
        var leftIsNumber = decimal.TryParse(left, System.Globalization.NumberStyles.Number, System.Globalization.CultureInfo.CurrentCulture, out var leftNumber);
        var rightIsNumber = decimal.TryParse(right, System.Globalization.NumberStyles.Number, System.Globalization.CultureInfo.CurrentCulture, out var rightNumber);
        if (leftIsNumber && rightIsNumber)
        {
            return leftNumber.CompareTo(rightNumber);
        }

        if (leftIsNumber != rightIsNumber)
        {
            return leftIsNumber ? -1 : 1;
        }

        // Text order is character by character, so "a10" sorts before "A2".
        return StringComparer.CurrentCultureIgnoreCase.Compare(left, right);
    }
}
