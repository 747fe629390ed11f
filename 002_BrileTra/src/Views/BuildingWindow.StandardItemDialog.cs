/*
 * Shows modal dialogs on this window for confirming an archive step, adding a standard invoice
 * item and cancelling the selected invoice. Each dialog is built in code, attached to WindowRoot's
 * XamlRoot and awaited. Confirmed input is then passed to _gateway with _connection. The add
 * method returns whether a row was inserted. Cancelling clears _selectedInvoice and reloads the
 * invoice list.
 */
using BrileTra.Controls;
using BrileTra.Models;
using BrileTra.Services;
using Microsoft.UI;
using Microsoft.UI.Windowing;
using Microsoft.UI.Text;
using Microsoft.UI.Xaml;
using Microsoft.UI.Xaml.Controls;
using Microsoft.UI.Xaml.Media;
using Microsoft.UI.Xaml.Input;
using Microsoft.UI.Xaml.Hosting;
using Newtonsoft.Json.Linq;
using System;
using System.Collections.Generic;
using System.Runtime.InteropServices;
using System.Threading.Tasks;
using Windows.Graphics;
using Windows.Storage;
using Windows.Storage.Pickers;
using Windows.UI.Core;
using Windows.UI;
using Windows.UI.Text;
using Windows.UI.ViewManagement;
using WinRT.Interop;
using WP = Windows.UI.Text;

namespace BrileTra.Views;

public sealed partial class BuildingWindow : Window
{
    async Task<bool> ConfirmArchiveAsync(string message)
    {
        // Close is the default button, so pressing Enter answers No; only an explicit Yes returns
        // true.
        ContentDialog dialog = new()
        {
            XamlRoot = WindowRoot.XamlRoot,
            Title = "VelriMex 2",
            Content = message,
            PrimaryButtonText = T("Да", "Yes"),
            CloseButtonText = T("Не", "No"),
            DefaultButton = ContentDialogButton.Close
        };
        return await dialog.ShowAsync() == ContentDialogResult.Primary;
    }

    async Task<bool> AddStandardItemAsync()
    {
        // Save stays disabled until the name has non-blank text, and every Enter shortcut below
        // checks that same flag.
        TextBox nameBox = new() { Header = T("Назив", "Name"), MinWidth = 360 };
        NumberBox priceBox = new() { Header = T("Цена", "Price"), Value = 0, Minimum = 0, SpinButtonPlacementMode = NumberBoxSpinButtonPlacementMode.Compact };
        NumberBox taxBox = new() { Header = T("ДДВ %", "Tax %"), Value = 0, Minimum = 0, SpinButtonPlacementMode = NumberBoxSpinButtonPlacementMode.Compact };
        ComboBox documentationBox = new()
        {
            Header = T("Влезен документ", "Incoming document"),
            ItemsSource = new[] { T("Само ставка", "Item only"), T("Со документ", "Documented") },
            SelectedIndex = 0,
            HorizontalAlignment = HorizontalAlignment.Stretch
        };
        Grid priceGrid = new() { ColumnSpacing = 10 };
        priceGrid.ColumnDefinitions.Add(new ColumnDefinition { Width = new GridLength(1, GridUnitType.Star) });
        priceGrid.ColumnDefinitions.Add(new ColumnDefinition { Width = new GridLength(1, GridUnitType.Star) });
        priceGrid.Children.Add(priceBox);
        priceGrid.Children.Add(taxBox);
        Grid.SetColumn(taxBox, 1);
        StackPanel panel = new() { Spacing = 10 };
        panel.Children.Add(nameBox);
        panel.Children.Add(priceGrid);
        panel.Children.Add(documentationBox);

        ContentDialog dialog = new()
        {
            XamlRoot = WindowRoot.XamlRoot,
            Title = T("Нова стандардна ставка", "New standard item"),
            Content = panel,
            PrimaryButtonText = T("Зачувај", "Save"),
            CloseButtonText = T("Откажи", "Cancel"),
            DefaultButton = ContentDialogButton.Primary,
            IsPrimaryButtonEnabled = false
        };
        // Hide() closes the dialog with ContentDialogResult.None, so this flag is the only record
        // that Enter meant Save.
        bool submittedWithEnter = false;
        nameBox.TextChanged += (_, _) => { dialog.IsPrimaryButtonEnabled = !string.IsNullOrWhiteSpace(nameBox.Text); };
        nameBox.KeyDown += (_, e) =>
        {
            if (e.Key != Windows.System.VirtualKey.Enter || !dialog.IsPrimaryButtonEnabled) return;
            submittedWithEnter = true;
            dialog.Hide();
        };
        // Attached to the price, tax and document fields so Enter submits from any of them, under
        // the same rule as the name field.
        KeyEventHandler closeOnEnter = (_, e) =>
        {
            if (e.Key != Windows.System.VirtualKey.Enter || !dialog.IsPrimaryButtonEnabled) return;
            submittedWithEnter = true;
            dialog.Hide();
        };
        priceBox.KeyDown += closeOnEnter;
        taxBox.KeyDown += closeOnEnter;
        documentationBox.KeyDown += closeOnEnter;
        // Focus is set on Opened because the controls are not in the visual tree until the dialog
        // is shown.
        dialog.Opened += (_, _) => nameBox.Focus(FocusState.Programmatic);

        // && binds tighter than ||, so this returns false when neither Save nor Enter closed the
        // dialog, or when the name is blank.
        if (await dialog.ShowAsync() != ContentDialogResult.Primary &&
            !submittedWithEnter ||
            string.IsNullOrWhiteSpace(nameBox.Text))
        {
            return false;
        }

        // A cleared NumberBox reports NaN, so an empty price or tax is stored as 0 rather than
        // failing the decimal cast.
        decimal price = double.IsNaN(priceBox.Value) ? 0 : (decimal)priceBox.Value;
        decimal tax = double.IsNaN(taxBox.Value) ? 0 : (decimal)taxBox.Value;
        // New items start unarchived; is_documented is 1 only when "Documented" (index 1) is
        // chosen. The saved name is trimmed.
        await _gateway.InsertAsync(_connection, "common_invoice_items", new Dictionary<string, object?>
        {
            ["name"] = nameBox.Text.Trim(),
            ["price"] = price,
            ["tax"] = tax,
            ["archived"] = 0,
            ["is_documented"] = documentationBox.SelectedIndex == 1 ? 1 : 0
        });
        return true;
    }

    async Task CancelSelectedInvoiceAsync()
    {
        // With no invoice selected the method does nothing.
        if (_selectedInvoice is not null)
        {
            // Posted invoices are refused with a message and no dialog; they must be unposted
            // first.
            if (IsPostedInvoice(_selectedInvoice))
            {
                await ShowMessageAsync(T("Прокнижена фактура не може да се архивира. Прво раскнижете го документот.", "A posted invoice cannot be archived. Unpost the document first."));
                return;
            }

            // AcceptsReturn makes Enter add a new line here, so the reason can span several lines
            // and Enter never confirms.
            TextBox reason = new()
            {
                Header = T("Причина за сторнирање", "Cancellation reason"),
                PlaceholderText = T("Задолжително образложение", "Required explanation"),
                AcceptsReturn = true,
                TextWrapping = TextWrapping.Wrap,
                MinWidth = 420
            };
            ContentDialog dialog = new()
            {
                XamlRoot = WindowRoot.XamlRoot,
                Title = T("Сторнирај фактура", "Cancel invoice"),
                Content = reason,
                PrimaryButtonText = T("Сторнирај", "Cancel invoice"),
                CloseButtonText = T("Назад", "Back")
            };
            reason.TextChanged += (_, _) => { dialog.IsPrimaryButtonEnabled = !string.IsNullOrWhiteSpace(reason.Text); };
            // Disabled before showing, so an empty or whitespace-only reason can never be
            // submitted.
            dialog.IsPrimaryButtonEnabled = false;
            if (await dialog.ShowAsync() != ContentDialogResult.Primary) return;
            // The invoice is cancelled by its uid together with the reason text as typed.
            await _gateway.DeleteInvoiceAsync(_connection, Integer(_selectedInvoice, "uid"), reason.Text);
            // The selection is cleared before reloading, so the reloaded list does not keep the
            // cancelled invoice selected.
            _selectedInvoice = null;
            await LoadInvoicesAsync();
        }
    }
}
