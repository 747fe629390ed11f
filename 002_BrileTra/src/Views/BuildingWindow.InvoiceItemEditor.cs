/*
 * Lets the building window add, edit and archive lines on a draft outgoing invoice, and builds the
 * resident and item-map list rows. An add or edit request opens a single editor window as a modal
 * child: the parent is disabled and blurred, and a callback passed to the editor runs either the
 * insert or the update depending on the mode chosen when it opened. Each write goes through the
 * gateway to the outgoing_invoice_items table. After each write the item list is reloaded and
 * resident debts are refreshed, so balances follow the change. The Closed handler undoes the modal
 * state and clears the shared editor field so that a later request builds a fresh window. The row
 * builders create fixed-width Grid layouts whose column indexes the render methods fill.
 */
using BrileTra.Services;
using Microsoft.UI;
using Microsoft.UI.Text;
using Microsoft.UI.Windowing;
using Microsoft.UI.Xaml;
using Microsoft.UI.Xaml.Controls;
using Microsoft.UI.Xaml.Media;
using Microsoft.UI.Xaml.Shapes;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using System.Net.Http;
using System.Security.Cryptography;
using System.Threading.Tasks;
using Windows.Foundation;
using Windows.Graphics;
using Windows.System;
using WinRT.Interop;
namespace BrileTra.Views;

public sealed partial class BuildingWindow : Window
{
    private void OpenInvoiceItemEditor(bool edit)
    {
        // At most one editor exists at a time. A repeated request only brings the open one
        // forward, even if it asks for the other mode.
        if (_invoiceItemEditorWindow != null)
        {
            _invoiceItemEditorWindow.Activate();
            return;
        }

        // Posted invoices are ignored silently here, while the save methods throw for the same
        // condition.
        if (_selectedInvoice == null || !IsDraftInvoice(_selectedInvoice))
            return;

        var existingItem = edit ? SelectedInvoiceItem() : null;
        // Edit mode needs a selected line. Without one, nothing opens.
        if (edit && existingItem == null)
            return;

        // Standard items become editor choices. Entries with id 0 or a blank name are dropped.
        var options = _standardItems.Select(item => new InvoiceItemEditorWindow.ItemOption(
            Integer(item, "id"),
            Text(item, "name"),
            Decimal(item, "tax")))
            .Where(item => item.Id != 0 && !string.IsNullOrWhiteSpace(item.Name))
            .ToList();

        // A building-fund choice with id -1 and zero tax is added unless a standard item already
        // uses -1.
        if (options.All(item => item.Id != -1))
        {
            options.Add(new InvoiceItemEditorWindow.ItemOption(
                -1,
                T("Фонд за згради", "Building fund"),
                0));
        }

        InvoiceItemEditorWindow.EditorValue? existingValue = null;
        if (existingItem != null)
        {
            var articleId = Integer(existingItem, "article_id");
            // When the edited line's article is not among the choices, a placeholder is added with
            // the line's own tax so the editor can still show it. For example, article 57 becomes
            // "Item 57".
            if (options.All(item => item.Id != articleId))
                options.Add(new InvoiceItemEditorWindow.ItemOption(articleId, $"{T("Ставка", "Item")} {articleId}", Decimal(existingItem, "tax_percent")));

            // The editor starts from the stored quantity, price_out and tax_percent.
            existingValue = new InvoiceItemEditorWindow.EditorValue(
                articleId,
                Decimal(existingItem, "quantity"),
                Decimal(existingItem, "price_out"),
                Decimal(existingItem, "tax_percent"));
        }

        // The row id is captured now, so the callback updates the line that was selected at
        // opening, even if the selection changes while the editor is open.
        var editedItemId = existingItem == null ? 0 : Integer(existingItem, "id");
        // The resident is matched by the invoice's client_id. When there is no match, the context
        // falls back to an unknown-resident label, "-" and zero area.
        var resident = _residents.FirstOrDefault(item => item.ID == Integer(_selectedInvoice, "client_id"));
        // The subtotal is quantity × price_out over all loaded lines, tax excluded, and it
        // includes the line being edited. For example, 2 × 150 + 1 × 300 gives 600.
        var subtotal = _invoiceItems.Sum(item => Decimal(item, "quantity") * Decimal(item, "price_out"));
        var context = new InvoiceItemEditorWindow.InvoiceContext(
            Integer(_selectedInvoice, "number"),
            Date(_selectedInvoice, "date"),
            IsPaidInvoice(_selectedInvoice),
            subtotal,
            resident?.Display_Name ?? T("Непознат станар", "Unknown resident"),
            resident?.House_Number ?? "-",
            resident?.M2 ?? 0,
            _building.Name ?? string.Empty,
            _building.Address ?? string.Empty);
        // The callback captures the edit flag and the row id, so one window type serves both
        // insert and update.
        _invoiceItemEditorWindow = new InvoiceItemEditorWindow(
            _localization.CurrentLanguage,
            context,
            options,
            existingValue,
            async value =>
            {
                if (edit)
                    await UpdateInvoiceItemAsync(editedItemId, value);
                else
                    await InsertInvoiceItemAsync(value);
            });
        // The handler is attached before the parent is disabled. That handler is what re-enables
        // the parent.
        _invoiceItemEditorWindow.Closed += InvoiceItemEditorWindow_Closed;

        // The parent is PresentationParent when it is set, otherwise this window. The same choice
        // is repeated in the Closed handler so that the same window is disabled and then
        // re-enabled.
        var hwnd = WindowNative.GetWindowHandle(PresentationParent ?? this);
        var childHwnd = WindowNative.GetWindowHandle(_invoiceItemEditorWindow);
        SetWindowLongPtr(childHwnd, -8, hwnd);
        ModalBlurOverlay.Visibility = Visibility.Visible;
        // With the parent disabled, input goes only to the editor until its Closed event fires.
        EnableWindow(hwnd, false);
        _invoiceItemEditorWindow.Activate();
        SetForegroundWindow(childHwnd);
    }

    private async Task InsertInvoiceItemAsync(InvoiceItemEditorWindow.EditorValue value)
    {
        // The draft check is repeated at save time, and here it throws rather than showing a
        // message.
        if (_selectedInvoice == null || !IsDraftInvoice(_selectedInvoice))
        {
            throw new InvalidOperationException(T(
                "Ставките на прокнижена фактура не може да се менуваат.",
                "Items on a posted invoice cannot be changed."));
        }

        // Invoice header fields (uid, client, number, date, subject) are copied onto the new line.
        // price_base and price_out both get the entered price, and the line starts unarchived.
        await _gateway.InsertAsync(_connection, "outgoing_invoice_items", new Dictionary<string, object>
        {
            ["uid"] = Integer(_selectedInvoice, "uid"),
            ["client_id"] = Integer(_selectedInvoice, "client_id"),
            ["number"] = Integer(_selectedInvoice, "number"),
            ["article_id"] = value.ArticleId,
            ["quantity"] = value.Quantity,
            ["price_base"] = value.Price,
            ["price_out"] = value.Price,
            ["tax_percent"] = value.Tax,
            ["date"] = Date(_selectedInvoice, "date"),
            ["user_id"] = _user.ID,
            ["pc_name"] = Environment.MachineName,
            ["subject_id"] = Integer(_selectedInvoice, "subject_id"),
            ["subject_type"] = Integer(_selectedInvoice, "subject_type"),
            ["archived"] = 0
        });
        // The selection is cleared before the reload. Afterwards the last reloaded line is
        // selected and the list is redrawn.
        _selectedInvoiceItem = null;
        await LoadSelectedInvoiceItemsAsync();
        _selectedInvoiceItem = _invoiceItems.LastOrDefault();
        RenderInvoiceItems();
        // Debts are refreshed because the invoice total changed.
        await RefreshResidentDebtsAsync();
    }

    private async Task UpdateInvoiceItemAsync(int itemId, InvoiceItemEditorWindow.EditorValue value)
    {
        // Same draft rule as insert. A posted invoice makes the update throw.
        if (_selectedInvoice == null || !IsDraftInvoice(_selectedInvoice))
        {
            throw new InvalidOperationException(T(
                "Ставките на прокнижена фактура не може да се менуваат.",
                "Items on a posted invoice cannot be changed."));
        }

        // Only quantity, both prices, tax and the editing machine name are written. The article
        // and the header fields keep their stored values.
        await _gateway.UpdateAsync(_connection, "outgoing_invoice_items", itemId, new Dictionary<string, object>
        {
            ["quantity"] = value.Quantity,
            ["price_base"] = value.Price,
            ["price_out"] = value.Price,
            ["tax_percent"] = value.Tax,
            ["pc_name_edited"] = Environment.MachineName
        });
        // The selection is pointed at the edited row by id, looked up in the list as it was before
        // the reload.
        _selectedInvoiceItem = _invoiceItems.FirstOrDefault(item => Integer(item, "id") == itemId);
        await LoadSelectedInvoiceItemsAsync();
        await RefreshResidentDebtsAsync();
    }

    private async Task DeleteInvoiceItemAsync()
    {
        // Unlike the save paths, a posted invoice is reported with a message instead of an
        // exception.
        if (_selectedInvoice == null || !IsDraftInvoice(_selectedInvoice))
        {
            await ShowMessageAsync(T("Ставките на прокнижена фактура не може да се менуваат.", "Items on a posted invoice cannot be changed."));
            return;
        }

        var item = SelectedInvoiceItem();
        // Nothing happens when no line is selected or the confirmation is declined.
        if (item == null || !await ConfirmAsync(T("Да се архивира селектираната ставка?", "Archive the selected invoice item?")))
            return;

        // Deletion is a soft archive. The row stays in the table, marked archived with the user
        // and the local time.
        await _gateway.UpdateAsync(_connection, "outgoing_invoice_items", Integer(item, "id"), new Dictionary<string, object>
        {
            ["archived"] = 1,
            ["archived_user_id"] = _user.ID,
            ["archived_time"] = DateTime.Now
        });
        _selectedInvoiceItem = null;
        await LoadSelectedInvoiceItemsAsync();
        await RefreshResidentDebtsAsync();
    }

    private void InvoiceItemEditorWindow_Closed(object sender, WindowEventArgs args)
    {
        // Unhooking and nulling the field lets the next open create a new editor instead of
        // activating a closed one.
        if (_invoiceItemEditorWindow != null)
        {
            _invoiceItemEditorWindow.Closed -= InvoiceItemEditorWindow_Closed;
            _invoiceItemEditorWindow = null;
        }

        // When the building window itself has closed, the parent handle and overlay are left
        // alone.
        if (!_isClosed)
        {
            var hwnd = WindowNative.GetWindowHandle(PresentationParent ?? this);
            EnableWindow(hwnd, true);
            ModalBlurOverlay.Visibility = Visibility.Collapsed;
            (PresentationParent ?? this).Activate();
            // The overlay is hidden and the parent is re-enabled before focus returns, so the
            // activated window accepts input.
            SetForegroundWindow(hwnd);
        }
    }

    private void RenderResidents()
    {
        if (ResidentsList == null)
            return;

        // The selected resident's ID is kept so the selection survives re-sorting. When that
        // resident is no longer listed, FindIndex gives -1 and the list shows no selection.
        var selectedId = SelectedResident()?.ID ?? 0;
        // Archived residents are excluded from the list.
        var query = _residents.Where(resident => !resident.Archived);
        // Sort keys: 1 is ID; 2 is name, then surname; 3 is surname, then name; 4 is area, with
        // missing areas last; 5 is debt ascending; anything else is house number with blanks last.
        // ID breaks every tie so the order is deterministic.
        query = _residentSortField switch
        {
            1 => query.OrderBy(resident => resident.ID),
            2 => query.OrderBy(resident => resident.Name, StringComparer.CurrentCultureIgnoreCase)
                .ThenBy(resident => resident.Surname, StringComparer.CurrentCultureIgnoreCase).ThenBy(resident => resident.ID),
            3 => query.OrderBy(resident => resident.Surname, StringComparer.CurrentCultureIgnoreCase)
                .ThenBy(resident => resident.Name, StringComparer.CurrentCultureIgnoreCase).ThenBy(resident => resident.ID),
            4 => query.OrderBy(resident => !resident.M2.HasValue).ThenBy(resident => resident.M2 ?? 0).ThenBy(resident => resident.ID),
            5 => query.OrderBy(resident => _residentDebts.GetValueOrDefault(resident.ID)).ThenBy(resident => resident.ID),
            _ => query.OrderBy(resident => string.IsNullOrWhiteSpace(resident.House_Number))
                .ThenBy(resident => (resident.House_Number ?? string.Empty).Trim(), ApartmentNumberComparer)
                .ThenBy(resident => resident.ID)
        };
        _visibleResidents = query.ToList();
        // The cells follow NewRow's columns: ID, status dot, name, house, area, area price and
        // debt. A resident with no debt entry shows 0.
        ResidentsList.ItemsSource = _visibleResidents.Select(resident =>
        {
            var row = NewRow();
            AddCell(
                row,
                resident.ID.ToString(CultureInfo.InvariantCulture),
                0,
                false,
                horizontalAlignment: TextAlignment.Left);
            // The dot is gray for archived residents and green for others, with a matching
            // tooltip.
            var status = new Ellipse
            {
                Width = 12,
                Height = 12,
                HorizontalAlignment = HorizontalAlignment.Center,
                VerticalAlignment = VerticalAlignment.Center,
                Fill = resident.Archived
                    ? new SolidColorBrush(Windows.UI.Color.FromArgb(255, 122, 122, 122))
                    : new SolidColorBrush(Windows.UI.Color.FromArgb(255, 39, 174, 96))
            };
            ToolTipService.SetToolTip(status, resident.Archived
                ? T("Архивиран", "Archived")
                : T("Активен", "Active"));
            Grid.SetColumn(status, 1);
            row.Children.Add(status);
            AddCell(row, resident.Display_Name, 2, resident.Archived, horizontalAlignment: TextAlignment.Left);
            AddCell(row, resident.House_Number, 3, resident.Archived, horizontalAlignment: TextAlignment.Left);
            AddCell(
                row,
                resident.M2.GetValueOrDefault().ToString("N0", CultureInfo.CurrentCulture),
                4,
                resident.Archived,
                horizontalAlignment: TextAlignment.Right);
            AddCell(
                row,
                resident.M2_Price.GetValueOrDefault().ToString("N2", CultureInfo.CurrentCulture),
                5,
                resident.Archived,
                horizontalAlignment: TextAlignment.Right);
            AddCell(
                row,
                _residentDebts.GetValueOrDefault(resident.ID).ToString("N0", CultureInfo.CurrentCulture),
                6,
                resident.Archived,
                horizontalAlignment: TextAlignment.Right);
            // Archived rows are dimmed and given the raised surface background.
            if (resident.Archived)
            {
                row.Opacity = 0.62;
                row.Background = ThemePalette.Brush(WindowRoot, "VelriMexSurfaceRaisedBrush");
            }

            return row;
        }).ToList();
        ResidentsList.SelectedIndex = _visibleResidents.FindIndex(item => item.ID == selectedId);
    }

    private void RenderItems()
    {
        if (ItemsList == null)
            return;

        // The selected map's id is kept so the selection can be restored after the rows are
        // rebuilt.
        var selectedMap = SelectedMap();
        var selectedMapId = selectedMap == null ? 0 : Integer(selectedMap, "id");
        // Each allocation map is paired with its item record, looked up by item_id.
        var rows = _itemMaps.Select(map =>
        {
            var item = FindItem(Integer(map, "item_id"));
            return (Map: map, Item: item);
        }).ToList();

        ItemsList.ItemsSource = rows.Select(entry =>
        {
            var row = NewItemRow();
            var itemId = Integer(entry.Map, "item_id");
            AddCell(
                row,
                itemId.ToString(CultureInfo.InvariantCulture),
                0,
                false,
                horizontalAlignment: TextAlignment.Left);
            // The row is taller than NewItemRow's 38 so the two-line name and settings panel fits.
            row.Height = 58;
            var itemPanel = new StackPanel
            {
                Spacing = 2,
                VerticalAlignment = VerticalAlignment.Center,
                Margin = new Thickness(5, 0, 5, 0)
            };
            var itemName = new TextBlock
            {
                Text = Text(entry.Item, "name"),
                TextTrimming = TextTrimming.CharacterEllipsis
            };
            itemPanel.Children.Add(itemName);
            // Known allocation methods get their own label. Any other value, including empty, is
            // labelled as by share.
            var method = Text(entry.Map, "allocation_method") switch
            {
                "per_unit" => T("Еднакво по посебен дел", "Equal per unit"),
                "area_m2" => T("По м²", "By m²"),
                _ => T("По удел", "By share")
            };
            var entranceId = Integer(entry.Map, "entrance_id");
            // A positive entrance_id shows that entrance's code. Zero or a negative id means the
            // whole building.
            var scope = entranceId > 0
                ? T("Влез ", "Entrance ") + Text(_expenseEntrances.FirstOrDefault(entrance => Integer(entrance, "id") == entranceId), "code")
                : T("Цела зграда", "Whole building");
            var settingsText = $"{scope} · {method}";
            var settings = new TextBlock
            {
                Text = settingsText,
                FontSize = 12,
                Opacity = 0.7,
                TextTrimming = TextTrimming.CharacterEllipsis
            };
            itemPanel.Children.Add(settings);
            Grid.SetColumn(itemPanel, 1);
            row.Children.Add(itemPanel);
            // The price comes from the map, not from the item record.
            AddCell(row, Decimal(entry.Map, "price").ToString("N2", CultureInfo.CurrentCulture), 2, false, horizontalAlignment: TextAlignment.Right);
            // The badge is accent-coloured with a "Required" label for documented items, and muted
            // with "No" otherwise.
            var documented = Boolean(entry.Item, "is_documented");
            var badge = new Border
            {
                Margin = new Thickness(5, 0, 5, 0),
                Padding = new Thickness(8, 2, 8, 2),
                CornerRadius = new CornerRadius(12),
                HorizontalAlignment = HorizontalAlignment.Center,
                VerticalAlignment = VerticalAlignment.Center,
                Background = documented
                    ? ThemePalette.AccentBrush(0.18)
                    : ThemePalette.Brush(WindowRoot, "VelriMexSurfaceRaisedBrush"),
                BorderBrush = documented ? ThemePalette.AccentBrush(0.7) : ThemePalette.Brush(WindowRoot, "VelriMexBorderBrush"),
                BorderThickness = new Thickness(1),
                Child = new TextBlock
                {
                    Text = documented ? T("Потребен", "Required") : T("Не", "No"),
                    FontSize = 11,
                    FontWeight = FontWeights.SemiBold,
                    Foreground = documented
                        ? ThemePalette.Brush(WindowRoot, "VelriMexAccentBrush")
                        : ThemePalette.Brush(WindowRoot, "VelriMexMutedTextBrush")
                }
            };
            Grid.SetColumn(badge, 3);
            row.Children.Add(badge);
            return row;
        }).ToList();
        // Rows are built in _itemMaps order, so an index found in _itemMaps matches the displayed
        // row.
        ItemsList.SelectedIndex = _itemMaps.FindIndex(item => Integer(item, "id") == selectedMapId);
    }

    /// <summary>
    /// Seven columns, indexed 0–6 in RenderResidents. Only the name column (index 2) stretches; the
    /// rest are fixed pixel widths.
    /// </summary>
    private static Grid NewRow()
    {
        var row = new Grid { Height = 38, Padding = new Thickness(8, 0, 8, 0) };
        row.ColumnDefinitions.Add(new ColumnDefinition { Width = new GridLength(36.0d, GridUnitType.Pixel) });
        row.ColumnDefinitions.Add(new ColumnDefinition { Width = new GridLength(30.0d, GridUnitType.Pixel) });
        row.ColumnDefinitions.Add(new ColumnDefinition { Width = new GridLength(1, GridUnitType.Star) });
        row.ColumnDefinitions.Add(new ColumnDefinition { Width = new GridLength(54.0d, GridUnitType.Pixel) });
        row.ColumnDefinitions.Add(new ColumnDefinition { Width = new GridLength(48.0d, GridUnitType.Pixel) });
        row.ColumnDefinitions.Add(new ColumnDefinition { Width = new GridLength(78.0d, GridUnitType.Pixel) });
        row.ColumnDefinitions.Add(new ColumnDefinition { Width = new GridLength(90.0d, GridUnitType.Pixel) });
        return row;
    }

    /// <summary>
    /// Four columns: ID, a stretching item panel, price and documentation badge. RenderItems raises
    /// the height to 58.
    /// </summary>
    private static Grid NewItemRow()
    {
        var row = new Grid { Height = 38, Padding = new Thickness(8, 0, 8, 0) };
        row.ColumnDefinitions.Add(new ColumnDefinition { Width = new GridLength(44.0d, GridUnitType.Pixel) });
        row.ColumnDefinitions.Add(new ColumnDefinition { Width = new GridLength(1, GridUnitType.Star) });
        row.ColumnDefinitions.Add(new ColumnDefinition { Width = new GridLength(90.0d, GridUnitType.Pixel) });
        row.ColumnDefinitions.Add(new ColumnDefinition { Width = new GridLength(105.0d, GridUnitType.Pixel) });
        return row;
    }

    /// <summary>
    /// Five columns, where the fourth takes the remaining width.
    /// </summary>
    private static Grid NewInvoiceRow()
    {
        var row = new Grid { Height = 38, Padding = new Thickness(8, 0, 8, 0) };
        row.ColumnDefinitions.Add(new ColumnDefinition { Width = new GridLength(65.0d, GridUnitType.Pixel) });
        row.ColumnDefinitions.Add(new ColumnDefinition { Width = new GridLength(90.0d, GridUnitType.Pixel) });
        row.ColumnDefinitions.Add(new ColumnDefinition { Width = new GridLength(90.0d, GridUnitType.Pixel) });
        row.ColumnDefinitions.Add(new ColumnDefinition { Width = new GridLength(1, GridUnitType.Star) });
        row.ColumnDefinitions.Add(new ColumnDefinition { Width = new GridLength(95.0d, GridUnitType.Pixel) });
        return row;
    }

    /// <summary>
    /// Four columns, where the first takes the remaining width and the other three are fixed.
    /// </summary>
    private static Grid NewInvoiceItemRow()
    {
        var row = new Grid { Height = 38, Padding = new Thickness(8, 0, 8, 0) };
        row.ColumnDefinitions.Add(new ColumnDefinition { Width = new GridLength(1, GridUnitType.Star) });
        row.ColumnDefinitions.Add(new ColumnDefinition { Width = new GridLength(70.0d, GridUnitType.Pixel) });
        row.ColumnDefinitions.Add(new ColumnDefinition { Width = new GridLength(90.0d, GridUnitType.Pixel) });
        row.ColumnDefinitions.Add(new ColumnDefinition { Width = new GridLength(100.0d, GridUnitType.Pixel) });
        return row;
    }
}
