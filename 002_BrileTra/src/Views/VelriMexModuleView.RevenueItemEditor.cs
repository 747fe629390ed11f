/*
 * Builds two modal editors for the view. One creates a standard revenue item or changes its amount
 * scope: it validates input inside the Save click, inserts new rows through the gateway, saves the
 * scope and reloads the list. The other shows an ordered column of labelled text boxes, filters
 * typing in decimal and integer fields, and returns the trimmed texts or null on cancel. Both take
 * their host from the view's XamlRoot and pass every label through T.
 */
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using System.Threading;
using System.Threading.Tasks;
using BrileTra.Services;
using Microsoft.UI.Xaml;
using Microsoft.UI.Xaml.Controls;
using Microsoft.UI.Xaml.Input;
using Newtonsoft.Json.Linq;
using Windows.Foundation;

namespace BrileTra.Views;


public sealed partial class VelriMexModuleView : UserControl
{
    /// <summary>
    /// A null item means create. For an existing item, name, amount and VAT are read-only and no
    /// row is written, so only the amount scope is saved.
    /// </summary>
    async Task EditRevenueItemAsync(JObject? item)
    {
        var isNew = item == null;
        var name = new TextBox { Header = T("Назив", "Name"), Text = item == null ? "" : Text(item, "name") };
        var price = new TextBox { Header = T("Износ", "Amount"), Text = (item == null ? 0 : Decimal(item, "price")).ToString(CultureInfo.CurrentCulture) };
        var tax = new TextBox { Header = T("ДДВ %", "VAT %"), Text = (item == null ? 0 : Decimal(item, "tax")).ToString(CultureInfo.CurrentCulture) };
        name.IsReadOnly = price.IsReadOnly = tax.IsReadOnly = !isNew;
        var scope = new ComboBox
        {
            Header = T("Износот се однесува", "Amount applies to"),
            HorizontalAlignment = HorizontalAlignment.Stretch
        };
        scope.Items.Add(new ComboBoxItem { Content = T("По станар — еднаш по стан/фактура", "Per resident — once per unit/invoice"), Tag = "per_unit" });
        scope.Items.Add(new ComboBoxItem { Content = T("За целиот влез — се распределува", "Entire entrance — allocated across units"), Tag = "entrance" });
        // A new item starts on "entrance" (index 1). An existing one shows "per unit" only when
        // the stored scope settings say so for its id.
        scope.SelectedIndex = item != null && StandardItemAmountScope.PerUnit(_standardItemScopeSettings, Integer(item, "id")) ? 0 : 1;
        var scopeHelp = new TextBlock { Text = T("По стан/фактура: 113 MKD значи 113 MKD за секој стан. За целиот влез: 113 MKD се распределуваат на становите. Кога ставката користи влезен документ, неговиот вкупен износ се распределува како изворен трошок.", "Per unit/invoice: 113 MKD means 113 MKD for each unit. Entire entrance: 113 MKD is allocated across units. When an incoming document is used, its total is allocated as the source expense."), TextWrapping = TextWrapping.Wrap };
        var error = new TextBlock { TextWrapping = TextWrapping.Wrap, Foreground = ThemePalette.Brush(this, "VelriMexErrorBrush") };
        var panel = new StackPanel { Spacing = 12, MinWidth = 380, MaxWidth = 520 };
        foreach (FrameworkElement child in new FrameworkElement[] { name, price, tax, scope, scopeHelp, error }) panel.Children.Add(child);
        var dialog = new ContentDialog
        {
            XamlRoot = XamlRoot,
            Title = isNew ? T("Нова стандардна ставка", "New standard item") : T("Стандардна ставка", "Standard item"),
            Content = panel,
            PrimaryButtonText = T("Зачувај", "Save"),
            CloseButtonText = T("Откажи", "Cancel")
        };
        // The click handler fills these captured locals. It cancels the close on any failure, so a
        // Primary result means both parsed successfully. For example, "12,5" becomes "12.5" and
        // parses as 12.5 under the invariant culture.
        decimal parsedPrice = 0, parsedTax = 0;
        dialog.PrimaryButtonClick += (_, eventArgs) =>
        {
            if (string.IsNullOrWhiteSpace(name.Text)) { eventArgs.Cancel = true; error.Text = T("Внесете назив.", "Enter a name."); return; }
            if (!decimal.TryParse(price.Text.Trim().Replace(',', '.'), NumberStyles.Number, CultureInfo.InvariantCulture, out parsedPrice) || !decimal.TryParse(tax.Text.Trim().Replace(',', '.'), NumberStyles.Number, CultureInfo.InvariantCulture, out parsedTax)) { eventArgs.Cancel = true; error.Text = T("Износот и ДДВ мора да бидат броеви.", "Amount and VAT must be numbers."); return; }
        };
        // Cancel or dismiss returns without writing anything.
        if (await dialog.ShowAsync() != ContentDialogResult.Primary) return;
        var values = new Dictionary<string, object?> { ["name"] = name.Text.Trim(), ["price"] = parsedPrice, ["tax"] = parsedTax };
        var itemId = item == null ? 0 : Integer(item, "id");
        if (isNew)
        {
            // New rows start unarchived and with is_documented set to 0.
            values["archived"] = 0;
            values["is_documented"] = 0;
            var inserted = await _gateway.InsertAsync(_connection, "common_invoice_items", values, CancellationToken.None);
            // A missing or non-positive id throws after the insert has run, so the row may already
            // exist. The scope is then not saved, and the message asks for a refresh before
            // retrying.
            itemId = inserted.Last_Insert_ID ?? 0;
            if (itemId <= 0) throw new InvalidOperationException(T("Ставката е креирана без потврден ID. Освежете пред повторно внесување.", "Item created without a confirmed ID. Refresh before adding again."));
        }
        // SelectedIndex is always set to 0 or 1 above, so the Tag read here is "per_unit" or
        // "entrance".
        await StandardItemAmountScope.SaveAsync(_gateway, _connection, itemId, (string)((ComboBoxItem)scope.SelectedItem).Tag!);
        // Reloading the list makes a new row or changed scope visible.
        await LoadStandardItemsAsync();
    }

    /// <summary>
    /// Shows a canonical modal with ordered touch-friendly text boxes in the
    /// current application language.
    /// </summary>
    /// <param name="title">Dialog title.</param>
    /// <param name="definitions">Left-to-right, top-to-bottom ordered field labels and initial values.</param>
    /// <param name="decimalFieldIndexes">Indexes that accept decimals.</param>
    /// <param name="integerFieldIndexes">Indexes that accept digits only and show the numeric keyboard.</param>
    async Task<string[]?> EditValuesAsync(
        string title,
        (string Label, string Value)[] definitions,
        IReadOnlySet<int>? decimalFieldIndexes,
        IReadOnlySet<int>? integerFieldIndexes = null)
    {
        // Boxes keep the order of the definitions, so each returned value has the same index as
        // its definition.
        var fields = definitions
            .Select(item => new TextBox
            {
                Header = item.Label,
                Text = item.Value,
                MinWidth = 390
            })
            .ToArray();

        if (decimalFieldIndexes is not null)
        {
            // Indexes outside the field range are skipped. Any edit whose resulting text
            // IsDecimalInput rejects is cancelled as a whole, which covers typing and paste alike.
            foreach (var fieldIndex in decimalFieldIndexes.Where(index => index >= 0 && index < fields.Length))
                fields[fieldIndex].BeforeTextChanging += (_, args) =>
                    args.Cancel = !IsDecimalInput(args.NewText);
        }

        if (integerFieldIndexes is not null)
        {
            // An empty text passes, because Any finds no characters. char.IsDigit also accepts
            // non-ASCII decimal digits.
            foreach (var fieldIndex in integerFieldIndexes.Where(index => index >= 0 && index < fields.Length))
            {
                // Prevent invalid pasted or IME input while configuring the
                // numeric field. This keeps the dialog touch-friendly: operators
                // get the number keyboard and cannot enter separators or letters.
                fields[fieldIndex].BeforeTextChanging += (_, args) =>
                    args.Cancel = args.NewText.Any(character => !char.IsDigit(character));
                // The Number input scope asks a touch keyboard for its numeric layout. The check
                // above still enforces digits only.
                fields[fieldIndex].InputScope = new InputScope
                {
                    Names = { new InputScopeName(InputScopeNameValue.Number) }
                };
            }
        }

        var panel = new StackPanel { Spacing = 10 };
        foreach (var field in fields) panel.Children.Add(field);
        var dialog = new ContentDialog
        {
            XamlRoot = XamlRoot,
            Title = title,
            Content = new ScrollViewer { Content = panel, MaxHeight = 560 },
            PrimaryButtonText = T("Зачувај", "Save"),
            CloseButtonText = T("Откажи", "Cancel"),
            DefaultButton = ContentDialogButton.Primary
        };

        // Returning null lets callers tell a cancel apart from a save with empty fields.
        if (await dialog.ShowAsync() != ContentDialogResult.Primary) return null;
        var values = fields.Select(item => item.Text.Trim()).ToArray();
        // Commas in decimal fields become periods, for example "3,5" → "3.5". Integer and plain
        // fields are returned only trimmed.
        if (decimalFieldIndexes is not null)
        {
            foreach (var fieldIndex in decimalFieldIndexes.Where(index => index >= 0 && index < values.Length))
                values[fieldIndex] = values[fieldIndex].Replace(',', '.');
        }

        return values;
    }
}
