using System.Globalization;

namespace BrileTra.Views;

public sealed partial class VelriMexModuleView
{
    /// <summary>
    /// The price fields of the standard-item dialog: VAT group, price with VAT, and the measure the
    /// price is given per.
    /// </summary>
    private sealed class StandardItemPrice
    {
        private readonly VelriMexModuleView _view;

        private StandardItemPrice(VelriMexModuleView view) => _view = view;

        internal ComboBox RateGroup { get; } = new();
        internal TextBox Price { get; } = new() { TextAlignment = TextAlignment.Right };
        internal ComboBox Meter { get; } = new();

        internal static StandardItemPrice Fields(VelriMexModuleView view)
        {
            var fields = new StandardItemPrice(view);
            foreach (var group in VatRates.All)
                fields.RateGroup.Items.Add(new ComboBoxItem
                {
                    Tag = group,
                    Content = group == VatRates.ExemptGroup
                        ? view.T("Ослободено (0%)", "Exempt (0%)")
                        : (VatRates.Rate(group) * 100m).ToString("0.##", CultureInfo.CurrentCulture) + "%"
                });
            foreach (var unit in new[] { "pcs", "unit", "person", "m2", "m3", "kWh" }) fields.Meter.Items.Add(unit);
            fields.Price.BeforeTextChanging += (_, args) => args.Cancel = !IsDecimalInput(args.NewText);
            return fields;
        }

        /// <summary>A price typed with a comma or a dot; empty reads as 0.</summary>
        internal static decimal Parse(string text)
            => decimal.TryParse(text.Trim().Replace(',', '.'), NumberStyles.Number, CultureInfo.InvariantCulture, out var value) ? value : 0m;

        /// <summary>Empty when the fields can be saved, otherwise what to correct.</summary>
        internal string Validate()
        {
            if (RateGroup.SelectedItem is not ComboBoxItem)
                return _view.T("Изберете ДДВ група.", "Select a VAT group.");
            if (Price.IsEnabled && (string.IsNullOrWhiteSpace(Price.Text) || Parse(Price.Text) < 0m))
                return _view.T("Внесете ненегативна цена.", "Enter a nonnegative price.");
            return string.Empty;
        }
    }

    /// <summary>Sets a dialog field's header and returns the field.</summary>
    private static TField FormField<TField>(string label, TField field) where TField : Control
    {
        if (field is TextBox text) text.Header = label;
        else if (field is ComboBox combo) combo.Header = label;
        return field;
    }
}
