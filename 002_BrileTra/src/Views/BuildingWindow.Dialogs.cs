/*
 * Prints a selected invoice and collects resident and meter-reading input through modal dialogs
 * for the building window. An invoice with a "period_from" date is first sent to the gateway's
 * "statements" request for that year and month. If that returns invoices, the user picks a printer
 * and a copy count and the batch goes to the housing statement print service. Otherwise the
 * invoice's active item rows are read and turned into a print session shown in a separate print
 * window. The resident and reading dialogs return the entered values, or null when the user
 * cancels or the input is incomplete.
 */
using BrileTra.Services;
using Microsoft.UI.Xaml;
using Microsoft.UI.Xaml.Controls;
using root;
using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.Data;
using System.Globalization;
using System.Linq;
using System.Drawing.Printing;
using System.Text.Json;
using System.Threading.Tasks;
using Windows.Storage.Pickers;
using Newtonsoft.Json.Linq;
using WinRT.Interop;
namespace BrileTra.Views;

public sealed partial class BuildingWindow
{
    private async Task PrintInvoiceAsync()
    {
        // SelectedIndex is -1 when nothing is selected, and the list can hold more rows than
        // _visibleInvoices, so both bounds are checked before indexing.
        if (InvoicesList.SelectedIndex < 0 || InvoicesList.SelectedIndex >= _visibleInvoices.Count)
        {
            await ShowMessageAsync(T("Изберете фактура за печатење.", "Select an invoice to print."));
            return;
        }

        _selectedInvoice = _visibleInvoices[InvoicesList.SelectedIndex];
        // An absent or null "period_from" gives no DateTime, so such invoices skip the statement
        // route and go straight to the item-based print below.
        if (_selectedInvoice.Value<DateTime?>("period_from") is DateTime period)
        {
            var response = await _gateway.HousingAsync(
                _connection,
                "statements",
                _building!.ID,
                new JObject
                {
                    ["year"] = period.Year,
                    ["month"] = period.Month,
                    ["invoice_uid"] = Integer(_selectedInvoice, "uid")
                });
            // A missing or non-array "invoices" value becomes an empty list, which sends control
            // on to the item-based print.
            var invoices = (response["invoices"] as JArray)?.OfType<JObject>().ToList() ?? [];
            if (invoices.Count > 0)
            {
                var printerCombo = new ComboBox
                {
                    Header = T("Печатач", "Printer"),
                    HorizontalAlignment = HorizontalAlignment.Stretch
                };
                foreach (var printerName in PrinterSettings.InstalledPrinters)
                {
                    printerCombo.Items.Add(printerName);
                }
                // A new PrinterSettings starts out on the system default printer, so that printer
                // is preselected.
                printerCombo.SelectedItem = new PrinterSettings().PrinterName;
                var copiesBox = new NumberBox
                {
                    Header = T("Копии", "Copies"),
                    Minimum = 1,
                    Maximum = 100,
                    Value = 1
                };
                var printPanel = new StackPanel { Spacing = 12 };
                printPanel.Children.Add(printerCombo);
                printPanel.Children.Add(copiesBox);

                var printDialog = new ContentDialog
                {
                    XamlRoot = WindowRoot.XamlRoot,
                    Title = T("Печатење месечна пресметка", "Print monthly statement"),
                    Content = printPanel,
                    PrimaryButtonText = T("Печати", "Print"),
                    CloseButtonText = T("Откажи", "Cancel")
                };

                // Pressing Cancel prints nothing.
                if (await printDialog.ShowAsync() == ContentDialogResult.Primary)
                {
                    // Convert.ToString turns a null selection into an empty printer name. The cast
                    // to int drops any fraction in the copy count.
                    HousingStatementPrintService.Print(
                        invoices,
                        Convert.ToString(printerCombo.SelectedItem) ?? "",
                        (int)copiesBox.Value,
                        _connection,
                        _localization,
                        null);
                }
                // The method returns whether or not the user printed, so cancelling the statement
                // dialog never opens the item-based print window as well.
                return;
            }
        }

        // The filter puts the invoice uid, read as an integer, into the condition and keeps only
        // rows whose archived flag is null or 0.
        var items = await _gateway.ReadRowsAsync(
            _connection,
            "outgoing_invoice_items",
            $"uid = {Integer(_selectedInvoice, "uid")} and (archived is null or archived = 0)",
            "id",
            "");
        // Resident stays null when the invoice's resident_id matches no loaded resident, and it is
        // passed on that way.
        var resident = _residents.FirstOrDefault(candidate => candidate.ID == Integer(_selectedInvoice, "resident_id"));
        // Task.Run builds the print session off the UI thread, and the result is awaited before
        // any window is touched.
        var session = await Task.Run(() => OutgoingInvoiceService.CreatePrintSession(
            _selectedInvoice,
            items,
            _connection,
            _config,
            resident));

        // Any earlier print window is closed first, so the field only ever tracks the window that
        // was opened last.
        _invoicePrintWindow?.Close();
        _invoicePrintWindow = new InvoicePrintWindow(_localization, session);
        _invoicePrintWindow.ClosedByUser += InvoicePrintWindow_ClosedByUser;
        _invoicePrintWindow.Activate();
    }

    /// <summary>
    /// On save, returns seven trimmed strings in the order of the fields below, with area and fund
    /// per m² normalized. On cancel, returns null. Empty strings stand in for a missing resident or
    /// missing values.
    /// </summary>
    private async Task<string[]?> ShowResidentDialogAsync(Resident? resident)
    {
        var fields = new[]
        {
            ("Име", "Name", resident?.Name ?? ""),
            ("Презиме", "Surname", resident?.Surname ?? ""),
            ("ЕМБГ", "Personal ID", resident?.PID ?? ""),
            ("Стан", "Apartment", resident?.House_Number ?? ""),
            ("Телефон", "Phone", resident?.Phone ?? ""),
            ("Површина m²", "Area m²", resident?.M2?.ToString(CultureInfo.InvariantCulture) ?? ""),
            ("Фонд по m²", "Fund per m²", resident?.M2_Price?.ToString(CultureInfo.InvariantCulture) ?? "")
        };
        // Box indexes follow the field order, so index 5 is the area and index 6 is the fund per
        // m². The code below depends on those positions.
        var boxes = fields.Select(item => new TextBox
        {
            Header = T(item.Item1, item.Item2),
            Text = item.Item3,
            MinWidth = 390
        }).ToArray();
        // Cancelling BeforeTextChanging rejects the edit, so the text stays as it was whenever
        // IsDecimalInput refuses the new text.
        boxes[5].BeforeTextChanging += (_, args) => args.Cancel = !IsDecimalInput(args.NewText);
        boxes[6].BeforeTextChanging += (_, args) => args.Cancel = !IsDecimalInput(args.NewText);
        var panel = new StackPanel { Spacing = 10 };
        // Only the first five boxes are stacked one under another. The two numeric boxes share one
        // row below them.
        for (var index = 0; index < 5; index++)
        {
            panel.Children.Add(boxes[index]);
        }
        // The 390 minimum width is removed so the two equal star columns can split the row between
        // the numeric boxes.
        boxes[5].MinWidth = 0;
        boxes[6].MinWidth = 0;
        boxes[5].HorizontalAlignment = HorizontalAlignment.Stretch;
        boxes[6].HorizontalAlignment = HorizontalAlignment.Stretch;
        var numericGrid = new Grid { ColumnSpacing = 10 };
        numericGrid.ColumnDefinitions.Add(new ColumnDefinition { Width = new GridLength(1, GridUnitType.Star) });
        numericGrid.ColumnDefinitions.Add(new ColumnDefinition { Width = new GridLength(1, GridUnitType.Star) });
        numericGrid.Children.Add(boxes[5]);
        numericGrid.Children.Add(boxes[6]);
        // Box 5 keeps the default column 0.
        Grid.SetColumn(boxes[6], 1);
        panel.Children.Add(numericGrid);
        var dialog = new ContentDialog
        {
            XamlRoot = WindowRoot.XamlRoot,
            Title = resident == null ? T("Нов станар", "New resident") : T("Измени станар", "Edit resident"),
            Content = new ScrollViewer { MaxHeight = 570, Content = panel },
            PrimaryButtonText = T("Зачувај", "Save"),
            CloseButtonText = T("Откажи", "Cancel"),
            DefaultButton = ContentDialogButton.Primary
        };
        // Hide makes ShowAsync return None rather than Primary, so this flag is what lets Enter
        // count as a save.
        bool submittedWithEnter = false;
        for (var index = 0; index < boxes.Length; index++)
        {
            // A C# for loop has one shared variable, so each handler needs its own copy. Without
            // it, every handler would see the final value 7.
            var fieldIndex = index;
            boxes[index].KeyDown += (_, args) =>
            {
                // Enter in any box except the last one closes the dialog as a save. Enter in the
                // last box is not handled here.
                if (args.Key != Windows.System.VirtualKey.Enter ||
                    fieldIndex >= boxes.Length - 1)
                {
                    return;
                }

                args.Handled = true;
                submittedWithEnter = true;
                dialog.Hide();
            };
        }
        // The first field gets focus once the dialog is open.
        dialog.Opened += (_, _) => boxes[0].Focus(FocusState.Programmatic);
        if (await dialog.ShowAsync() != ContentDialogResult.Primary && !submittedWithEnter)
        {
            return null;
        }
        var values = boxes.Select(item => item.Text.Trim()).ToArray();
        values[5] = NormalizeNumericValue(values[5]);
        values[6] = NormalizeNumericValue(values[6]);
        return values;
    }

    /// <summary>
    /// Returns a JObject holding item_id, reading, note and a year/month/day date object, or null
    /// when the list is empty, the dialog is cancelled or the input is incomplete.
    /// </summary>
    private async Task<JObject?> ShowReadingDialogAsync(
        IReadOnlyList<JObject> items,
        Func<ISet<int>>? excludedItemIdsProvider = null)
    {
        if (items.Count == 0)
        {
            await ShowMessageAsync(T("Нема достапни мерни апарати.", "No available meters."));
            return null;
        }

        var device = new ComboBox
        {
            Header = T("Мерен апарат", "Meter"),
            ItemsSource = items.Select(item => ItemLabel(item, "item_number", "service_name")).ToArray(),
            SelectedIndex = 0,
            MinWidth = SingleLineEditorMinWidth
        };
        var reading = new TextBox { Header = T("Очитување", "Reading") };
        reading.BeforeTextChanging += (_, args) => args.Cancel = !IsDecimalInput(args.NewText);
        var note = new TextBox { Header = T("Забелешка", "Note"), Text = T("Внесено рачно", "Entered manually") };
        var date = new DatePicker { Header = T("Датум", "Date"), Date = DateTime.Today };
        var panel = new StackPanel { Spacing = 10 };
        panel.Children.Add(device);
        panel.Children.Add(reading);
        panel.Children.Add(note);
        panel.Children.Add(date);
        var dialog = new ContentDialog
        {
            XamlRoot = WindowRoot.XamlRoot,
            Title = T("Нова пресметка од очитување", "New reading calculation"),
            Content = panel,
            PrimaryButtonText = T("Зачувај", "Save"),
            CloseButtonText = T("Откажи", "Cancel")
        };
        if (await dialog.ShowAsync() != ContentDialogResult.Primary)
        {
            return null;
        }
        // Normalization happens before the emptiness check, so input that normalizes to an empty
        // string is treated as missing.
        reading.Text = NormalizeNumericValue(reading.Text);
        if (device.SelectedIndex < 0 || reading.Text.Length == 0)
        {
            await ShowMessageAsync(T("Изберете мерен апарат и внесете очитување.", "Select a meter and enter a reading."));
            return null;
        }
        // The reading is parsed with the invariant culture, so "12.5" becomes 12.5. The date is
        // split into separate year, month and day numbers rather than sent as one value.
        return new JObject
        {
            ["item_id"] = Integer(items[device.SelectedIndex], "ID"),
            ["reading"] = double.Parse(NormalizeNumericValue(reading.Text), NumberStyles.Float, CultureInfo.InvariantCulture),
            ["note"] = note.Text.Trim(),
            ["date"] = new JObject
            {
                ["year"] = date.Date.Year,
                ["month"] = date.Date.Month,
                ["day"] = date.Date.Day
            }
        };
    }

}
