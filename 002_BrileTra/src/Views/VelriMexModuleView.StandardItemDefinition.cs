/*
 * Part of the module view that reads JSON rows with defaults for missing values and builds the
 * controls for editing standard items. The row readers feed small invoice tests and the scope
 * button and definition dialog, which save through the shared gateway and connection and then
 * reload the view. The dialog shows each price with VAT and divides VAT back out before saving, so
 * stored prices are net. Loading and unloading pair a XamlRoot.Changed subscription for three
 * sections. Static cache fields and small records for option lists and editor results follow.
 */
using Microsoft.UI.Text;
using Microsoft.UI.Xaml;
using Microsoft.UI.Xaml.Controls;
using Microsoft.UI.Xaml.Input;
using Newtonsoft.Json.Linq;
using root;
using System;
using System.Collections.Generic;
using System.Data;
using System.Globalization;
using System.Linq;
using System.Runtime.InteropServices.WindowsRuntime;
using System.Security.Cryptography;
using System.Threading;
using System.Threading.Tasks;
using Windows.ApplicationModel.DataTransfer;
using Windows.Foundation;
using Windows.Storage;
using Windows.System;
using WinRT.Interop;

namespace BrileTra.Views;

public sealed partial class VelriMexModuleView : UserControl
{
    /// <summary>
    /// A missing or null field reads as 0, so callers cannot tell an absent amount from a zero one.
    /// </summary>
    private static decimal Decimal(JObject row, string name) => row.Value<decimal?>(name) ?? 0m;

    /// <summary>
    /// The IgnoreCase readers match keys with ordinal case-insensitive lookup, so "Price" finds
    /// "price"; a missing key yields 0 instead of a null.
    /// </summary>
    private static int IntegerIgnoreCase(JObject row, string name) =>
        row.GetValue(name, StringComparison.OrdinalIgnoreCase)?.Value<int?>() ?? 0;

    private static decimal DecimalIgnoreCase(JObject row, string name) =>
        row.GetValue(name, StringComparison.OrdinalIgnoreCase)?.Value<decimal?>() ?? 0m;

    /// <summary>
    /// A missing or null flag counts as false.
    /// </summary>
    private static bool Boolean(JObject row, string name) => row.Value<bool?>(name) ?? false;

    /// <summary>
    /// Any one sign marks the invoice posted: a positive paid amount, a statement date, or a
    /// statement id of zero or more. For example, paid 0, no date and statement_id 0 still count as
    /// posted, while a null statement_id does not.
    /// </summary>
    private static bool IsPostedInvoice(JObject invoice) =>
        Decimal(invoice, "paid_amount") > 0m ||
        invoice.Value<DateTime?>("statement_date") != null ||
        invoice.Value<int?>("statement_id") is not null and >= 0;

    /// <summary>
    /// Paid either by a "paid" status in any letter case, or by amounts when the total is positive.
    /// For example, total 100 and paid 100 is paid, but a total of 0 relies on the status alone.
    /// </summary>
    private static bool IsPaidInvoice(JObject invoice) =>
        string.Equals(Text(invoice, "payment_status"), "paid", StringComparison.OrdinalIgnoreCase) ||
        (Decimal(invoice, "total_amount") > 0m && Decimal(invoice, "paid_amount") >= Decimal(invoice, "total_amount"));

    private static string Text(JObject row, string name) => row.Value<string>(name) ?? "";

    private static string TextIgnoreCase(JObject row, string name) =>
        row.GetValue(name, StringComparison.OrdinalIgnoreCase)?.Value<string>() ?? "";

    /// <summary>
    /// A missing date becomes DateTime.MinValue, which callers can use as a "no date" marker.
    /// </summary>
    private static DateTime Date(JObject row, string name) => row.Value<DateTime?>(name) ?? DateTime.MinValue;

    /// <summary>
    /// Uses the invariant culture, so the year-month-day text does not depend on the user's
    /// regional settings.
    /// </summary>
    private static string SqlDate(DateTime value) => value.ToString("yyyy-MM-dd", CultureInfo.InvariantCulture);

    /// <summary>
    /// Doubles each single quote so the value can sit inside a single-quoted filter literal; O'Neil
    /// becomes O''Neil.
    /// </summary>
    private static string EscapeFilter(string value) => value.Replace("'", "''", StringComparison.Ordinal);

    /// <summary>
    /// The label shows the item's current scope, and each click saves the opposite scope and
    /// refreshes the view.
    /// </summary>
    private Button CreateStandardItemScopeButton(JObject item)
    {
        var button = new Button
        {
            Content = Services.StandardItemAmountScope.PerUnit(_standardItemScopeSettings, Integer(item, "id"))
                ? T("По стан/фактура", "Per unit/invoice")
                : T("За целиот влез", "Entire entrance"),
            Padding = new Thickness(6),
            HorizontalAlignment = HorizontalAlignment.Stretch
        };
        ToolTipService.SetToolTip(button, T("Промени за што се однесува дефинираниот износ", "Change what the defined amount applies to"));
        button.Click += async (_, _) =>
        {
            int standardItemId = Integer(item, "id");
            // Negating the current scope flips it: an item now per unit is saved as "entrance",
            // and an item now for the whole entrance is saved as "per_unit".
            bool perUnit = !Services.StandardItemAmountScope.PerUnit(_standardItemScopeSettings, standardItemId);
            try
            {
                await Services.StandardItemAmountScope.SaveAsync(_gateway, _connection, standardItemId, perUnit ? "per_unit" : "entrance");
                // The cached scope settings are cleared before the refresh so the saved change is
                // not shadowed by the old values.
                _standardItemScopeSettings = null;
                await RefreshAsync();
            }
            catch (Exception exception)
            {
                SetStatus(T("Одредите не можат да се зачуваат:", "Work entries cannot be saved:") + "\n" + exception.Message, true);
            }
        };
        return button;
    }

    /// <summary>
    /// Creates a standard item (no item given) or updates one: name, VAT group, price and measure.
    /// The VAT group sets the item's tax rate; the price is entered with VAT and stored without it.
    /// </summary>
    private async Task EditStandardItemDefinitionAsync(JObject? item = null)
    {
        var fields = StandardItemPrice.Fields(this);
        var name = new TextBox { Header = T("Назив *", "Name *"), Text = item == null ? "" : Text(item, "name") };
        var vatGroup = FormField(T("ДДВ група", "VAT group"), fields.RateGroup);
        var price = FormField(T("Цена", "Price"), fields.Price);
        var meter = FormField(T("Метерење", "Measure"), fields.Meter);
        // A new item starts in the exempt group; an existing one gets its group from the stored
        // tax percentage.
        int rateGroup = item == null ? VatRates.ExemptGroup : VatRates.Group(Decimal(item, "tax"));
        var rate = VatRates.Rate(rateGroup);
        // The stored net price is shown with VAT, rounded half away from zero to two decimals. For
        // example, a stored price of 100 at a rate of 0.18 shows as 118.
        fields.Price.Text = Math.Round((item == null ? 0m : Decimal(item, "price")) * (1 + rate), 2, MidpointRounding.AwayFromZero).ToString(CultureInfo.CurrentCulture);
        // If no option's tag matches the group, nothing is selected, and the closure and the save
        // below fall back to other groups.
        fields.RateGroup.SelectedItem = fields.RateGroup.Items.Cast<ComboBoxItem>().FirstOrDefault(option => (int)option.Tag == rateGroup);
        fields.Meter.SelectedItem = item == null ? null : Text(item, "unit");
        var panel = new StackPanel { Spacing = 10 };
        // The hint is set once from the starting rate: the VAT group field gets it when that rate
        // is zero, otherwise the price field. It does not move when the group changes later.
        ToolTipService.SetToolTip(rate == 0m.ToStorageDecimal() ? vatGroup : price, T("За избраната ДДВ група не е потребна цена", "Price is not required for the selected VAT group"));
        vatGroup.Header = null;
        price.Header = null;
        meter.Header = null;
        fields.RateGroup.Width = 160;
        fields.Price.Width = 110;
        fields.Meter.Width = 115;
        fields.Price.HorizontalAlignment = HorizontalAlignment.Left;
        fields.Meter.HorizontalAlignment = HorizontalAlignment.Left;
        panel.Children.Add(name);
        panel.Children.Add(new StackPanel { Orientation = Orientation.Horizontal, Spacing = 8, Children = { vatGroup, price, meter } });
        // This closure reads the rate of the group currently selected in the combo box, so changing
        // the group updates the price field.
        Action updatePriceState = () => fields.Price.IsEnabled = PriceEditorRequirement.Allowed(
            VatRates.Rate(fields.RateGroup.SelectedItem is ComboBoxItem selected ? (int)selected.Tag : rateGroup));
        // Runs once for the opening state; the handler below repeats it on each group change.
        updatePriceState();
        fields.RateGroup.SelectionChanged += (_, _) => updatePriceState();

        // The same panel is reused each time the dialog reopens, so values entered so far are kept
        // after a validation or save error. Cancel ends the loop, and a successful save breaks out
        // of it.
        while (await new ContentDialog
        {
            Title = item == null ? T("Нова стандардна ставка", "New standard item") : T("Промени / дополни услуга", "Update service"),
            Content = panel,
            PrimaryButtonText = T("Зачувај", "Save"),
            CloseButtonText = T("Откажи", "Cancel"),
            XamlRoot = XamlRoot
        }.ShowAsync() == ContentDialogResult.Primary)
        {
            // The name is checked first, and the other fields are validated only when a name is
            // present; an empty result means the form is valid.
            string validation = string.IsNullOrWhiteSpace(name.Text) ? T("Внесете назив.", "Enter a name.") : fields.Validate();
            if (validation.Length != 0)
            {
                SetStatus(validation, true);
                continue;
            }

            try
            {
                // The price is stored without VAT at the rate of the chosen group, so the table's
                // price and VAT columns add up to the price entered here.
                var group = fields.RateGroup.SelectedItem is ComboBoxItem option ? (int)option.Tag : VatRates.ExemptGroup;
                var values = new Dictionary<string, object?>
                {
                    ["name"] = name.Text.Trim(),
                    ["tax"] = VatRates.Rate(group) * 100m,
                    ["vat_code"] = group.ToString(CultureInfo.InvariantCulture),
                    ["price"] = (StandardItemPrice.Parse(fields.Price.Text) / (1 + VatRates.Rate(group))).ToStorageDecimal(),
                    ["unit"] = fields.Meter.SelectedItem?.ToString() ?? ""
                };
                if (item == null)
                {
                    // New items start unarchived and undocumented.
                    values["archived"] = 0;
                    values["is_documented"] = 0;
                    var inserted = await _gateway.InsertAsync(_connection, "common_invoice_items", values);
                    // A null or non-positive insert ID is treated as failure. The error text warns
                    // that the row may already exist, so the user refreshes before adding it
                    // again.
                    if ((inserted.Last_Insert_ID ?? 0) <= 0) throw new InvalidOperationException(T("Ставката е креирана без потврден ID. Освежете пред повторно внесување.", "Item created without a confirmed ID. Refresh before adding again."));
                }
                else await _gateway.UpdateStandardItemAsync(_connection, Integer(item, "id"), values,
                    T("Дефиницијата е променета и бара повторна прегледба по зградите.", "The definition changed and needs building review."));
                SetStatus(T("Ставката е зачувана.", "The item was saved."), false);
                // The list is reloaded before the loop ends so the saved item shows right away.
                await LoadStandardItemsAsync();
                break;
            }
            catch (Exception exception)
            {
                SetStatus(T("Дефиницијата не може да се зачува:", "Definition cannot be saved:") + "\n" + exception.Message, true);
            }
        }
    }

    private async void VelriMexModuleView_OnLoaded(object sender, RoutedEventArgs e)
    {
        UpdateInvoiceTablesHeight();
        // `is` binds tighter than &&, so this reads as "section is one of the three, and XamlRoot
        // is set".
        if (_section is "Invoices" or "IncomingDocuments" or "StandardItems" && XamlRoot != null)
        {
            XamlRoot.Changed += XamlRoot_Changed;
        }

        await RefreshAsync();
    }

    private void VelriMexModuleView_OnUnloaded(object sender, RoutedEventArgs e)
    {
        // Mirrors the Loaded condition so that each subscription made there is removed here.
        if (_section is "Invoices" or "IncomingDocuments" or "StandardItems" && XamlRoot != null)
        {
            XamlRoot.Changed -= XamlRoot_Changed;
        }
    }

    internal static void SelectAllText(TextBox target)
    {
        // Focus is taken programmatically before selecting, so the selection lands in the focused
        // box.
        target.Focus(FocusState.Programmatic);
        target.SelectAll();
    }

    /// <summary>
    /// Both fields are static, so every instance of the view shares one single-holder lock and one
    /// set of database names, matched without regard to case.
    /// </summary>
    private static readonly System.Threading.SemaphoreSlim FundCacheInitializationLock = new(1, 1);
    private static readonly System.Collections.Generic.HashSet<string> FundCacheInitializedDatabases = new(StringComparer.OrdinalIgnoreCase);

    /// <summary>
    /// ToString returns the label for list display. A query of "12" or "#12" matches the option
    /// with ID 12 through the ID test.
    /// </summary>
    private sealed record FinanceFilterOption(int ID, string Label)
    {
        public override string ToString() => Label;

        /// <summary>The text shown for the option in the filter list.</summary>
        public string Display => Label;

        /// <summary>An empty query matches every option; otherwise the label or the exact ID.</summary>
        public bool Matches(string query) => string.IsNullOrWhiteSpace(query)
            || SearchMatches(Label, query.Trim())
            || ID.ToString(CultureInfo.InvariantCulture) == query.Trim().TrimStart('#');
    }
    /// <summary>
    /// Pairs an invoice with its display label and remaining amount; lists show the label.
    /// </summary>
    private sealed record PostingInvoiceOption(JObject Invoice, string Label, decimal Remaining)
    {
        public override string ToString() => Label;
    }
    internal sealed record BuildingFieldsResult(string Address, string Number, string Country, string City, int Floors,
        int ConstructionYear, string ContactPerson, string Phone, string Email)
    {
        /// <summary>The building form fills the fields one by one; counts it leaves unset stay 0.</summary>
        public BuildingFieldsResult() : this("", "", "", "", 0, 0, "", "", "") { }

        /// <summary>The building form gives the country and city as catalogue codes.</summary>
        public string CountryCode { get => Country; init => Country = value; }

        /// <summary>
        /// Like CountryCode, this reads and writes the positional City value, so setting either
        /// name sets the same value.
        /// </summary>
        public string CityCode { get => City; init => City = value; }
    }
    /// <summary>
    /// Wraps a building so that list controls show its name.
    /// </summary>
    private sealed class BuildingChoice(Managed_Object building)
    {
        public Managed_Object Building { get; } = building;
        public override string ToString() => Building.Name;
    }
    private sealed class ResidentEditorResult(Managed_Object? building, string[] values)
    {
        /// <summary>The resident form without a building choice: seven empty values to fill.</summary>
        public ResidentEditorResult() : this(null, new string[7]) { }

        public Managed_Object? Building { get; } = building;
        /// <summary>
        /// The getter returns the array itself, so the form can fill its elements in place.
        /// </summary>
        public string[] Values { get; } = values;

        /// <summary>Whether the sensitive fields were unlocked (with a recorded reason) in the form.</summary>
        public bool SensitiveUnlocked { get; set; }
    }
}
