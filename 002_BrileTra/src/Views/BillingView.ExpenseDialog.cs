/*
 * Builds and shows a modal dialog that creates or edits an expense document, held as a JObject,
 * and saves it through ApiService. The method assembles the input controls and adds one quantity
 * row for each qualifying service. Each row registers a closure in itemReaders that copies its
 * value into a line of a cloned line array when the user saves. The sacuvaj handler runs on the
 * primary button: it validates, runs the readers, checks or builds lines, sends the payload and,
 * on any failure, shows the message and keeps the dialog open. A pointer handler on the smoke
 * layer hides the dialog when the user presses outside it, and after a successful save the data
 * reloads.
 */
using Windows.Data.Pdf;
using Windows.Graphics.Imaging;
using Windows.Storage;
using Microsoft.UI;
using Microsoft.UI.Text;
using Microsoft.UI.Xaml;
using Microsoft.UI.Xaml.Controls;
using Microsoft.UI.Xaml.Input;
using Microsoft.UI.Xaml.Media;
using Microsoft.UI.Xaml.Media.Imaging;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using System.Globalization;
using System.Linq;
using BrileTra.Services;
using BrileTra.Views.Billing;

namespace BrileTra.Views;

public sealed partial class BillingView : UserControl
{
    #region Expense documents

    /// <summary>
    /// A null document means a new expense. The period sets every line's range from period to one
    /// day before the same day next month, so the 1st of a month covers through that month's last
    /// day.
    /// </summary>
    private async Task ShowExpenseDialogAsync(
        JObject? document,
        JArray companies,
        JArray items,
        JArray uslugi,
        List<JObject> units,
        int seriesId,
        DateTime period)
    {
        bool isNew = document is null;
        string[] currencies = ["MKD", "EUR", "RSD", "RON"];
        JObject original = document ?? new JObject { ["series_id"] = seriesId, ["currency"] = currencies[0] };
        // Lines are deep-cloned, so the readers and the personal-line logic edit the copy and
        // leave the caller's document untouched if the dialog is closed.
        JArray originalItems = document?["uslugi"] is JArray documentLines ? (JArray)documentLines.DeepClone() : new JArray();
        // New documents use entrance 0, and every line built here copies this value.
        int entranceId = document is null ? 0 : I(document, "entrance_id");

        var supplier = new ComboBox { Height = 36, Margin = new Thickness(0, 6, 0, 8) };
        var description = new TextBox { Height = 62, AcceptsReturn = true, TextWrapping = TextWrapping.Wrap, Margin = new Thickness(0, 6, 0, 8) };
        var number = new TextBox { Height = 36, Margin = new Thickness(0, 6, 0, 8) };

        var date = new CalendarDatePicker { DateFormat = "day month year", Height = 36, Width = 130, Margin = new Thickness(0, 6, 0, 8) };
        var due = new CalendarDatePicker { DateFormat = "day month year", Height = 36, Width = 130, Margin = new Thickness(0, 6, 0, 8) };
        // A detailed_accrual source disables the description box and suppresses the commodity
        // editor further down.
        bool detailedSource = document is not null && S(document, "source") == "detailed_accrual";
        var amount = new NumberBox
        {
            Value = document is null ? 0 : (double)D(document, "total_amount"),
            Minimum = 0,
            SpinButtonPlacementMode = NumberBoxSpinButtonPlacementMode.Inline,
            Margin = new Thickness(0, 6, 0, 8)
        };
        var tax = new NumberBox
        {
            Value = document is null ? 0 : (double)D(document, "tax_amount"),
            Minimum = 0,
            SpinButtonPlacementMode = NumberBoxSpinButtonPlacementMode.Inline,
            Margin = new Thickness(0, 6, 0, 8)
        };
        var error = new TextBlock { Foreground = new SolidColorBrush(Colors.Red), TextWrapping = TextWrapping.Wrap };
        // This picker is placed in the layout only for new documents; an existing document shows
        // its stored currency in a read-only box, and the save payload keeps that value.
        var currencyBox = new ComboBox { ItemsSource = currencies, SelectedItem = "MKD", Height = 36, Width = 130 };

        var dialogContent = new StackPanel
        {
            Spacing = 10,
            Width = 620,
            HorizontalAlignment = HorizontalAlignment.Center,
            Children =
            {
                new TextBlock { Text = isNew ? Loc.T("expense_new_title") : Loc.T("expense_edit_title"), FontSize = 20, FontWeight = FontWeights.Bold },
                Txt(Loc.T("supplier"), supplier),
                Txt(Loc.T("expense_commodity_description"), description),
                Txt(Loc.T("expense_document_no"), number),
                new StackPanel{Spacing=0,Children={Txt(Loc.T("date"),date),Txt(Loc.T("currency"),isNew?(FrameworkElement)currencyBox:new TextBox { Text=S(original, "currency"), IsReadOnly=true, Opacity=.72, Height=36, Width=130 }),Txt(Loc.T("total_amount"),amount)}},
                Txt(Loc.T("payment_deadline"),due),
                Txt(Loc.T("tax_amount"),tax),
                error
            }
        };

        var itemReaders = new List<Action>();
        int? standardItemId = DefaultExpenseItemId(items);
        // The default item id is dropped when no entry in items carries it, so the personal preset
        // quantity below never points at a missing item.
        if (standardItemId.HasValue && !items.OfType<JObject>().Any(item => I(item, "id") == standardItemId.Value)) standardItemId = null;
        // Multiplies by 100 and checks that nothing is left after the point: 12.34 gives 1234 and
        // passes, while 12.345 gives 1234.5 and fails.
        static bool exactlyTwoDecimals(decimal value, out decimal cents) { cents = value * 100m; return cents == decimal.Truncate(cents); }
        static bool hasTwoDecimals(decimal value) => exactlyTwoDecimals(value, out _);

        bool isPersonalExpense = document is not null && I(document, "personal") == 1;
        int? personalUnitId = isPersonalExpense ? I(document!, "unit_id") : null;
        // An id that matches no unit is cleared, and a personal save then fails with the
        // not_selected message.
        if (personalUnitId.HasValue && !units.Any(unit => I(unit, "id") == personalUnitId)) personalUnitId = null;

        // Only services with sistem_service_id 2 and ednoe_detail 1 get a quantity row.
        foreach (var u in uslugi.OfType<JObject>().Where(u => I(u, "sistem_service_id") == 2 && I(u, "ednoe_detail") == 1))
        {
            var serviceId = I(u, "id");
            var line = originalItems.OfType<JObject>().FirstOrDefault(l => I(l, "item_id") == serviceId);
            var row = new Grid { Margin = new Thickness(0, 5, 0, 0) };
            row.ColumnDefinitions.Add(new ColumnDefinition { Width = new GridLength(1, GridUnitType.Star) });
            row.ColumnDefinitions.Add(new ColumnDefinition { Width = GridLength.Auto });
            row.Children.Add(Txt(S(u, "usluga"), new TextBlock { FontWeight = FontWeights.SemiBold }));
            // The initial value is the existing line's kol_vo. Without a line it is 1 for a
            // personal expense whose service is the default item, and 0 otherwise.
            var n = new NumberBox { Value = line is not null ? (double)D(line, "kol_vo") : isPersonalExpense && standardItemId != null && serviceId == standardItemId ? 1 : 0, Minimum = 0, SpinButtonPlacementMode = NumberBoxSpinButtonPlacementMode.Inline };
            Grid.SetColumn(n, 1);
            row.Children.Add(n);
            dialogContent.Children.Add(row);
            // A missing line is created and appended immediately, so it travels in the payload
            // even if its quantity stays 0.
            if (line is null)
            {
                line = new JObject { ["item_id"] = serviceId, ["entrance_id"] = entranceId, ["period_from"] = period, ["period_to"] = period.AddMonths(1).AddDays(-1), ["izmerenie"] = 0, ["kol_vo_delova"] = 0m };
                originalItems.Add(line);
            }
            // The closure captures this row's line and box and writes the quantity only when the
            // save handler runs it.
            itemReaders.Add(() => line["kol_vo"] = Convert.ToDecimal(n.Value));
        }
        var itemsEditorPanel = isPersonalExpense ? null : new StackPanel { Name = "ItemsEditorPanel" };
        // The commodity editor shares the itemReaders list and is shown only for expenses that are
        // neither personal nor from a detailed source.
        if (!isPersonalExpense && !detailedSource && itemsEditorPanel is not null)
        {
            dialogContent.Children.Add(itemsEditorPanel);
            RenderExpenseCommodityEditor(itemsEditorPanel, items, document, itemReaders);
        }
        var reference = new TextBox { Height = 36, Margin = new Thickness(0, 6, 0, 8) };
        dialogContent.Children.Add(Txt(Loc.T("expense_reference"), reference));

        var dialog = new ContentDialog
        {
            Title = isNew ? Loc.T("expense_new_title") : Loc.T("expense_edit_title"),
            PrimaryButtonText = Loc.T("expense_save"), CloseButtonText = Loc.T("close"), DefaultButton = ContentDialogButton.Primary,
            XamlRoot = this.XamlRoot, RequestedTheme = this.ActualTheme, Content = dialogContent
        };

        Microsoft.UI.Xaml.UIElement? dismissLayer = null;
        PointerEventHandler? dismissOutside = null;
        // Presses are ignored while the dialog is disabled; otherwise the press is marked handled
        // and the dialog closes without saving.
        void DismissOutside(object? a, PointerRoutedEventArgs args)
        {
            if (!dialog.IsEnabled) return;
            args.Handled = true;
            dialog.Hide();
        }
        void OpenedTapped(ContentDialog a, ContentDialogOpenedEventArgs b)
        {
            // The smoke layer is looked up only after opening, because the template element does
            // not exist before then; the handler is registered with handledEventsToo set to true.
            dismissLayer = FindExpenseDialogElement(dialog, "SmokeLayerBackground");
            dismissLayer?.AddHandler(UIElement.PointerPressedEvent, dismissOutside!, true);
        }
        // Assigned after both local functions are declared; OpenedTapped reads it only once the
        // dialog has opened.
        dismissOutside = DismissOutside;
        int? savedDocumentId = null;
        var saved = false;

        // The deferral holds the dialog open across the awaits, and Complete in finally releases
        // it on every path.
        async void sacuvaj(ContentDialog a, ContentDialogButtonClickEventArgs args)
        {
            var def = args.GetDeferral();
            try
            {
                error.Text = "";
                if (supplier.SelectedItem is not JObject supplierItem) throw new InvalidOperationException(Loc.T("expense_supplier_required"));
                if (string.IsNullOrWhiteSpace(description.Text)) throw new InvalidOperationException(Loc.T("expense_commodity_required"));
                // The amount must be positive, within the decimal ceiling, at least the tax, and,
                // like the tax, have at most two decimals.
                if (Convert.ToDecimal(amount.Value) <= 0m) throw new InvalidOperationException(Loc.T("expense_total_required"));
                if (Convert.ToDecimal(amount.Value) > 999999999999999999.99m) throw new InvalidOperationException(Loc.T("expense_total_too_large"));
                if (Convert.ToDecimal(tax.Value) > Convert.ToDecimal(amount.Value)) throw new InvalidOperationException(Loc.T("expense_tax_exceeds_total"));
                if (!hasTwoDecimals(Convert.ToDecimal(amount.Value)) || !hasTwoDecimals(Convert.ToDecimal(tax.Value))) throw new InvalidOperationException(Loc.T("expense_total_too_large"));
                // Readers run only after the field checks pass, so the lines hold the current
                // quantities before they are summed.
                foreach (var reader in itemReaders) reader();
                bool newDocument = I(original, "id") == 0;
                bool personal = I(original, "personal") == 1;
                // A personal line is reused only if its unit, entrance, period_from date and
                // period_to date all match this dialog.
                var existingPersonal = personalUnitId.HasValue
                    ? originalItems.OfType<JObject>().FirstOrDefault(line =>
                        I(line, "unit_id") == personalUnitId.Value
                        && I(line, "entrance_id") == entranceId
                        && line.Value<DateTime?>("period_from")?.Date == period.Date
                        && line.Value<DateTime?>("period_to")?.Date == period.AddMonths(1).AddDays(-1).Date)
                    : null;
                decimal total = 0m;
                if (!personal)
                {
                    total = originalItems.OfType<JObject>().Sum(line => D(line, "kol_vo"));
                    // Non-personal totals allow a gap of up to 0.01: lines of 60.00 and 40.005 sum
                    // to 100.005, which passes against 100.00.
                    if (Math.Abs(total - Convert.ToDecimal(amount.Value)) > 0.01m) throw new InvalidOperationException(Loc.T("expense_total_mismatch"));
                }
                else if (personalUnitId == null)
                {
                    throw new InvalidOperationException(Loc.T("not_selected"));
                }
                // A personal expense carries its whole amount on one line with izmerenie 3, either
                // as a new line or by overwriting the matched line's kol_vo.
                if (personal && existingPersonal is null)
                {
                    originalItems.Add(new JObject { ["item_id"] = I(original, "item_id"), ["unit_id"] = personalUnitId, ["entrance_id"] = entranceId, ["period_from"] = period, ["period_to"] = period.AddMonths(1).AddDays(-1), ["kol_vo"] = Convert.ToDecimal(amount.Value), ["izmerenie"] = 3, ["kol_vo_delova"] = 0m });
                }
                else if (personal && existingPersonal is not null)
                {
                    existingPersonal["kol_vo"] = Convert.ToDecimal(amount.Value);
                }
                // The payload nests the fields under Data, wraps that under data, and places it in
                // a one-element array for SaveDocumentAsync.
                var payload = new JObject();
                payload["Data"] = new JObject
                {
                    ["object_id"] = _objectId, ["series_id"] = I(original, "series_id"),
                    ["id"] = I(original, "id"), ["supplier_id"] = I(supplierItem, "value"),
                    ["document_number"] = number.Text.Trim(), ["document_date"] = date.Date?.ToString("yyyy-MM-dd", CultureInfo.InvariantCulture),
                    ["currency"] = isNew ? (currencyBox.SelectedItem as string ?? S(original, "currency")) : S(original, "currency"), ["total_amount"] = Convert.ToDecimal(amount.Value), ["tax_amount"] = Convert.ToDecimal(tax.Value),
                    ["payment_due_date"] = due.Date?.ToString("yyyy-MM-dd", CultureInfo.InvariantCulture), ["status"] = newDocument ? "draft" : S(original, "status"),
                    ["reference"] = reference.Text.Trim(),
                    ["uslugi"] = originalItems,
                    ["created_by"] = _userId
                };
                var jarray = new JArray();
                jarray.Add(new JObject { ["data"] = payload });
                var saveResult = await ApiService.Instance.SaveDocumentAsync("SaveExpense", jarray);
                // An unsuccessful result throws its error text, which the catch shows in the
                // dialog.
                if (!IsSaveOk(saveResult)) throw new InvalidOperationException(S(saveResult, "error"));
                expenseSeriesId = 0;
                expenseMonth = period;
                // A new document takes its id from the result's data field; an existing one keeps
                // its own id.
                savedDocumentId = newDocument ? I(saveResult, "data") : I(original, "id");
                // When a new document's result has service_id 0, the typed number is stored
                // through PersistInvoiceNumberFallback.
                if (newDocument && I(saveResult, "service_id") == 0)
                    PersistInvoiceNumberFallback("expense", number.Text.Trim());
                // Only when mode is 0 is the supplier recorded through
                // SaveCompanyAccountItemAsync, matched on company_id.
                if (I(original, "mode") == 0)
                    await SaveCompanyAccountItemAsync("supplier", company => I(company, "company_id") == I(supplierItem, "value"),
                        _ => supplierItem, I(supplierItem, "unit_id"));
                // This flag is read after ShowAsync returns and decides whether the view reloads.
                saved = true;
            }
            catch (Exception ex) { error.Text = ex.Message; args.Cancel = true; }
            finally { def.Complete(); }
        }

        try
        {
            // The supplier is preselected by matching value to supplier_id; a new document looks
            // for value 0.
            supplier.ItemsSource = companies; supplier.DisplayMemberPath = "text"; supplier.Width = 300; supplier.SelectedItem = companies.OfType<JObject>().FirstOrDefault(c => I(c, "value") == (document is null ? 0 : I(document, "supplier_id")));
            description.IsEnabled = !detailedSource;
            // The description comes from the first line's item when lines exist, and from the
            // document's item otherwise.
            if (document is not null) { description.Text = document["uslugi"] is JArray lines && lines.Count > 0 ? S((JObject)lines[0], "item") : S(document, "item"); number.Text = S(document, "document_number"); date.Date = document.Value<DateTime?>("document_date"); due.Date = document.Value<DateTime?>("payment_due_date"); }
            else { number.Text = await ApiService.Instance.GetNextInvoiceNumberAsync(_objectId, seriesId); date.Date = period; due.Date = DateTime.Today.AddDays(30); }

            dialog.PrimaryButtonClick += sacuvaj;
            dialog.Opened += OpenedTapped;
            // Both handlers are detached once the dialog returns, even if ShowAsync throws.
            try { await dialog.ShowAsync(); } finally { dialog.Opened -= OpenedTapped; dialog.PrimaryButtonClick -= sacuvaj; }
            if (saved)
            {
                // Data reloads, and the period picker is set back to the dialog's period, only
                // after a successful save.
                await LoadData();
                SetPeriodPickerDate(period);
            }
        }
        finally
        {
            // The layer is null if the dialog never opened or the smoke element was not found, so
            // nothing is removed in that case.
            dismissLayer?.RemoveHandler(UIElement.PointerPressedEvent, dismissOutside!);
        }
    }

    #endregion
}
