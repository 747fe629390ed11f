/*
 * Manages two sections of the module view: the buildings a standard invoice item is attached to,
 * and the outgoing invoices with their line items. Picking a standard item drives
 * RenderStandardItemBuildings, which joins _standardItemMaps to _buildings. The context menu adds
 * or deletes map rows through _gateway, then reloads every map and redraws. LoadInvoicesAsync
 * reads a date range into _invoiceRecords, ApplyInvoiceView filters and sorts them into
 * _visibleInvoiceRecords, and RenderInvoiceRows draws them. The selected invoice is matched by its
 * uid each time, and LoadSelectedInvoiceItemsAsync fetches its items behind a version counter so a
 * slower, older load cannot overwrite a newer one.
 */
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using System.Threading.Tasks;
using Microsoft.UI;
using Microsoft.UI.Xaml;
using Microsoft.UI.Xaml.Controls;
using Microsoft.UI.Xaml.Media;
using root;
using Newtonsoft.Json.Linq;

namespace BrileTra.Views
{
    public sealed partial class VelriMexModuleView
    {
        private void RenderStandardItemBuildings()
        {
            // Does nothing outside the StandardItems section, although ReloadStandardItemMapsAsync
            // still replaces _standardItemMaps before calling here.
            if (_section != "StandardItems")
                return;

            // An out-of-range index, such as -1 when the list has no selection, keeps the item
            // already stored in _selectedStandardItem instead of clearing it.
            if (_standardItemList.SelectedIndex >= 0 && _standardItemList.SelectedIndex < _visibleStandardItems.Count)
                _selectedStandardItem = _visibleStandardItems[_standardItemList.SelectedIndex];

            if (_selectedStandardItem is null)
            {
                // Clears both the backing map list and the rows, so a later remove cannot resolve
                // a stale map.
                _visibleStandardItemBuildingMaps.Clear();
                _standardItemBuildingsList.ItemsSource = null;
                return;
            }

            int itemId = Integer(_selectedStandardItem, "id");
            // Only maps whose building is loaded survive; with item id 5 and maps (5,12), (5,99),
            // (7,12), where building 99 is not in _buildings, only (5,12) yields a row.
            var maps = _standardItemMaps
                .Where(map => Integer(map, "item_id") == itemId)
                .Select(map => (Map: map, Building: _buildings.FirstOrDefault(building => building.ID == Integer(map, "object_id"))))
                .Where(entry => entry.Building is not null)
                .ToList();
            // Taken from the same filtered list as the rows, so entry i here is always the map
            // behind row i; RemoveStandardItemFromBuildingAsync depends on that alignment.
            _visibleStandardItemBuildingMaps = maps.Select(entry => entry.Map).ToList();
            _standardItemBuildingsList.ItemsSource = maps.Select(entry =>
            {
                var row = new Grid { Padding = new Thickness(8, 9, 8, 9) };
                AddStandardItemBuildingTableColumns(row);
                AddTableCell(row, entry.Building!.ID.ToString(CultureInfo.InvariantCulture), 0);
                AddTableCell(row, entry.Building.Name, 1);
                AddTableCell(row, entry.Building.Address, 2);
                // The price comes from the map row, not from the item, so each building can show
                // its own price.
                AddTableCell(row, Decimal(entry.Map, "price").ToString("N2", CultureInfo.CurrentCulture), 3, false, TextAlignment.Right);
                return row;
            }).ToList();
            // Starts with no row selected, so the remove menu entry stays disabled until the user
            // picks a building.
            _standardItemBuildingsList.SelectedIndex = -1;
        }

        /// <summary>
        /// Builds the context menu for the building table; enabled states are recomputed on every
        /// Opening so they follow the current selections.
        /// </summary>
        private MenuFlyout CreateStandardItemBuildingMenu()
        {
            var addItem = new MenuFlyoutItem
            {
                Text = T("Додај во зграда", "Add to building"),
                Icon = new FontIcon { Glyph = "\uE710" }
            };
            addItem.Click += async (_, _) => await RunAsync(AddStandardItemToBuildingAsync);

            var removeItem = new MenuFlyoutItem
            {
                Text = T("Извади од зграда", "Remove from building"),
                Icon = new FontIcon { Glyph = "\uE74D" }
            };
            removeItem.Click += async (_, _) => await RunAsync(RemoveStandardItemFromBuildingAsync);
            var menu = new MenuFlyout { Items = { addItem, removeItem } };
            menu.Opening += (_, _) =>
            {
                addItem.IsEnabled = _selectedStandardItem is not null;
                // Uses the same range check as RemoveStandardItemFromBuildingAsync, so an enabled
                // entry always maps to a real map row.
                removeItem.IsEnabled = _standardItemBuildingsList.SelectedIndex >= 0 && _standardItemBuildingsList.SelectedIndex < _visibleStandardItemBuildingMaps.Count;
            };
            return menu;
        }

        /// <summary>
        /// Collects the ids of buildings already linked to the item, offers the rest sorted by
        /// name, and inserts a map row that copies the item's price, tax and account.
        /// </summary>
        private async Task AddStandardItemToBuildingAsync()
        {
            if (_selectedStandardItem is null)
                return;

            int itemId = Integer(_selectedStandardItem, "id");
            var attachedBuildingIds = _standardItemMaps
                .Where(map => Integer(map, "item_id") == itemId)
                .Select(map => Integer(map, "object_id"))
                .ToHashSet();
            var availableBuildings = _buildings
                .Where(item => !attachedBuildingIds.Contains(item.ID))
                .OrderBy(item => item.Name, StringComparer.CurrentCultureIgnoreCase)
                .ToList();

            // With nothing left to offer, it reports the fact and returns without opening the
            // dialog.
            if (availableBuildings.Count == 0)
            {
                SetStatus(T("Ставката е веќе додадена во сите згради.", "The item is already added to every building."), false);
                return;
            }

            var building = await SelectBuildingForStandardItemAsync(availableBuildings);
            if (building is null)
                return;
            // Checks again after the awaited dialog, against whatever _standardItemMaps holds at
            // that point.
            if (_standardItemMaps.Any(map => Integer(map, "item_id") == itemId && Integer(map, "object_id") == building.ID))
            {
                SetStatus(T("Ставката веќе е внесена во зградата.", "The item is already added to the building."), true);
                return;
            }

            // A blank account is stored as "0"; for example "  " becomes "0" and " 4010 " becomes
            // "4010".
            string account = Text(_selectedStandardItem, "account").Trim();
            await _gateway.InsertAsync(
                _connection,
                "common_invoice_items_map",
                new Dictionary<string, object?>
                {
                    ["object_id"] = building.ID,
                    ["item_id"] = itemId,
                    ["price"] = Decimal(_selectedStandardItem, "price"),
                    ["tax"] = Decimal(_selectedStandardItem, "tax"),
                    ["account"] = string.IsNullOrWhiteSpace(account) ? "0" : account
                });
            // Rereads the maps rather than adding one locally, so the new row carries its database
            // id, which removal needs.
            await ReloadStandardItemMapsAsync();
            SetStatus(T("Ставката е додадена во зградата.", "The item was added to the building."));
        }

        private async Task RemoveStandardItemFromBuildingAsync()
        {
            int index = _standardItemBuildingsList.SelectedIndex;
            if (index < 0 || index >= _visibleStandardItemBuildingMaps.Count)
                return;
            var map = _visibleStandardItemBuildingMaps[index];
            // Falls back to the numeric object_id when the building is no longer among the loaded
            // buildings.
            string buildingName = _buildings.FirstOrDefault(item => item.ID == Integer(map, "object_id"))?.Name
                ?? Integer(map, "object_id").ToString(CultureInfo.CurrentCulture);
            if (!await ConfirmAsync(F("Да се извади ставката од зградата „{0}“?", "Remove the item from building \"{0}\"?", buildingName)))
                return;

            // Deletes only this one item-building link, by the map row's own id.
            await _gateway.DeleteAsync(_connection, "common_invoice_items_map", Integer(map, "id"));
            await ReloadStandardItemMapsAsync();
            SetStatus(T("Ставката е извадена од зградата.", "The item was removed from the building."));
        }

        private async Task ReloadStandardItemMapsAsync()
        {
            // An empty filter reads every map row, ordered by object_id and then item_id.
            _standardItemMaps = (await _gateway.ReadRowsAsync(_connection, "common_invoice_items_map", "", "object_id, item_id")).ToList();
            RenderStandardItemBuildings();
        }

        /// <summary>
        /// Returns the chosen building, or null on Cancel or when no row is selected; typing in the
        /// box narrows the list by name or address.
        /// </summary>
        private async Task<root.Managed_Object?> SelectBuildingForStandardItemAsync(IReadOnlyList<root.Managed_Object> buildings)
        {
            var panel = new StackPanel { Spacing = 8 };
            panel.Children.Add(new TextBlock { Text = T("Пребарај зграда", "Search building") });
            var search = new TextBox { PlaceholderText = T("Име или адреса", "Name or address"), MinWidth = 320 };
            var list = new ListView
            {
                Width = 360,
                Height = 260,
                DisplayMemberPath = "Name",
                ItemsSource = buildings,
                SelectedIndex = 0
            };
            search.TextChanged += (_, _) =>
            {
                string query = search.Text.Trim();
                list.ItemsSource = string.IsNullOrWhiteSpace(query)
                    ? buildings
                    : buildings.Where(item => SearchMatches(item.Name, query) || SearchMatches(item.Address, query)).ToList();
                // Selects the first match after each filter, or -1 when nothing matches, so
                // pressing Add then returns null.
                list.SelectedIndex = list.Items.Count == 0 ? -1 : 0;
            };
            panel.Children.Add(search);
            panel.Children.Add(list);

            var dialog = new ContentDialog
            {
                Title = T("Додај во зграда", "Add to building"),
                PrimaryButtonText = T("Додај", "Add"),
                CloseButtonText = T("Откажи", "Cancel"),
                DefaultButton = ContentDialogButton.Primary,
                Content = panel,
                XamlRoot = XamlRoot
            };
            // The cast yields null when the list has no selection.
            return await dialog.ShowAsync() == ContentDialogResult.Primary
                ? list.SelectedItem as root.Managed_Object
                : null;
        }

        /// <summary>
        /// Filters the loaded invoices in memory by date range and search text, sorts them, and
        /// keeps the previous selection by uid when it is still visible.
        /// </summary>
        private void ApplyInvoiceView()
        {
            if (_section != "Invoices")
                return;

            // A uid of 0 stands for no selection.
            int previousUid = _selectedInvoice is null ? 0 : Integer(_selectedInvoice, "uid");
            IEnumerable<JObject> query = _invoiceRecords
                .Where(invoice =>
                {
                    DateTime invoiceDate = Date(invoice, "date").Date;
                    // Compares date parts only, with both ends of the range inclusive.
                    return invoiceDate >= SelectedFromDate() && invoiceDate <= SelectedToDate();
                });
            string search = _invoiceSearch.Text?.Trim();
            if (!string.IsNullOrWhiteSpace(search))
            {
                // A search hit can be the number, the date as dd.MM.yyyy, the resident's name, or
                // the paid/unpaid label in the current language.
                query = query.Where(invoice =>
                {
                    var resident = _residents.FirstOrDefault(item => item.ID == Integer(invoice, "client_id"));
                    bool paid = IsPaidInvoice(invoice);
                    return SearchMatches(Integer(invoice, "number").ToString(CultureInfo.InvariantCulture), search)
                        || SearchMatches(Date(invoice, "date").ToString("dd.MM.yyyy", CultureInfo.CurrentCulture), search)
                        || SearchMatches(resident?.Display_Name, search)
                        || SearchMatches(paid ? T("Платена", "paid") : T("Неплатена", "unpaid"), search);
                });
            }

            // Sort index 1 is date, 2 is resident name, 3 is paid state (unpaid first when
            // ascending), and any other index sorts by number; direction index 1 means descending,
            // anything else ascending. Invoices without a known resident get a null name, which
            // the comparer places first.
            query = _invoiceSort.SelectedIndex switch
            {
                1 => _invoiceDirection.SelectedIndex == 1
                    ? query.OrderByDescending(invoice => Date(invoice, "date"))
                    : query.OrderBy(invoice => Date(invoice, "date")),
                2 => _invoiceDirection.SelectedIndex == 1
                    ? query.OrderByDescending(invoice => _residents.FirstOrDefault(item => item.ID == Integer(invoice, "client_id"))?.Display_Name, StringComparer.CurrentCultureIgnoreCase)
                    : query.OrderBy(invoice => _residents.FirstOrDefault(item => item.ID == Integer(invoice, "client_id"))?.Display_Name, StringComparer.CurrentCultureIgnoreCase),
                3 => _invoiceDirection.SelectedIndex == 1
                    ? query.OrderByDescending(IsPaidInvoice)
                    : query.OrderBy(IsPaidInvoice),
                _ => _invoiceDirection.SelectedIndex == 1
                    ? query.OrderByDescending(invoice => Integer(invoice, "number"))
                    : query.OrderBy(invoice => Integer(invoice, "number"))
            };

            // Materialises the deferred query once, so the filter and sort lambdas run here and
            // not again on later enumeration.
            _visibleInvoiceRecords = query.ToList();
            // If uid 42 was selected and is now filtered out, the first visible invoice becomes
            // selected; its uid differs, so its items are reloaded.
            _selectedInvoice = _visibleInvoiceRecords.FirstOrDefault(invoice => Integer(invoice, "uid") == previousUid)
                ?? _visibleInvoiceRecords.FirstOrDefault();
            RenderInvoiceRows();
            // Starts the item load without awaiting it, only when the selected uid actually
            // changed.
            if ((_selectedInvoice is null ? 0 : Integer(_selectedInvoice, "uid")) != previousUid)
                _ = RunAsync(LoadSelectedInvoiceItemsAsync);
        }

        private async Task LoadInvoicesAsync()
        {
            int selectedUid = _selectedInvoice is null ? 0 : Integer(_selectedInvoice, "uid");
            // Built from SqlDate output and ActiveRecordFilter; the read is ordered newest first
            // and passes "1000" as an extra argument.
            string where =
                $"date between '{SqlDate(SelectedFromDate())}' and '{SqlDate(SelectedToDate())}' and {ActiveRecordFilter}";
            var invoices = await _gateway.ReadRowsAsync(_connection, "outgoing_invoices", where, "date desc, number desc", "1000");
            _invoiceRecords = invoices.ToList();
            // Keeps the selection across the reload by uid, otherwise falls back to the newest
            // invoice.
            _selectedInvoice = _invoiceRecords.FirstOrDefault(invoice => Integer(invoice, "uid") == selectedUid)
                ?? _invoiceRecords.FirstOrDefault();
            ApplyInvoiceView();
            // ApplyInvoiceView may already have started a load; each call increments
            // _invoiceItemLoadVersion, so only the load that started last applies its result.
            await LoadSelectedInvoiceItemsAsync();
        }

        /// <summary>
        /// Empties all invoice state and shows the invoice tables with no rows, hiding every other
        /// panel, and reports zero records.
        /// </summary>
        private void RenderIncomingDocuments()
        {
            _invoiceRecords.Clear();
            _visibleInvoiceRecords.Clear();
            _selectedInvoiceItems.Clear();
            _selectedInvoice = null;
            _list.Visibility = Visibility.Collapsed;
            _overviewCards.Visibility = Visibility.Collapsed;
            _buildingCards.Visibility = Visibility.Collapsed;
            _residentCards.Visibility = Visibility.Collapsed;
            _standardItemTables.Visibility = Visibility.Collapsed;
            _financeTable.Visibility = Visibility.Collapsed;
            _fundTable.Visibility = Visibility.Collapsed;
            _invoiceTables.Visibility = Visibility.Visible;
            _invoiceList.ItemsSource = Array.Empty<Grid>();
            _invoiceItemsList.ItemsSource = Array.Empty<Grid>();
            _records.Clear();
            SetStatus(F("Записи: {0}", "Records: {0}", 0));
        }

        /// <summary>
        /// Rebuilds the invoice table; _records receives every loaded invoice, while the status
        /// count reflects only the visible ones.
        /// </summary>
        private void RenderInvoiceRows()
        {
            if (_section != "Invoices")
                return;

            _list.Visibility = Visibility.Collapsed;
            _overviewCards.Visibility = Visibility.Collapsed;
            _buildingCards.Visibility = Visibility.Collapsed;
            _residentCards.Visibility = Visibility.Collapsed;
            _invoiceTables.Visibility = Visibility.Visible;
            _records = _invoiceRecords.Cast<object>().ToList();
            // The flag is true only while the rows and selection are replaced; the finally block
            // resets it even if building a row throws.
            _suppressInvoiceSelection = true;
            try
            {
                _invoiceList.ItemsSource = _visibleInvoiceRecords.Select(invoice =>
                {
                    var resident = _residents.FirstOrDefault(item => item.ID == Integer(invoice, "client_id"));
                    bool paid = IsPaidInvoice(invoice);
                    var row = CreateTableRow(false);
                    AddTableCell(row, "#" + Integer(invoice, "number"), 0, highlightQuery: _invoiceSearch.Text);
                    AddTableCell(row, Date(invoice, "date").ToString("dd.MM.yyyy", CultureInfo.CurrentCulture), 1, highlightQuery: _invoiceSearch.Text);
                    AddTableCell(row, resident?.Display_Name ?? Integer(invoice, "client_id").ToString(CultureInfo.CurrentCulture), 2, highlightQuery: _invoiceSearch.Text);
                    // A cancelled ("archived") invoice stays in the list, marked as such.
                    AddTableCell(row, Text(invoice, "status") == "cancelled" ? T("Сторнирана", "cancelled") : paid ? T("Платена", "paid") : T("Неплатена", "unpaid"), 3, paid, highlightQuery: _invoiceSearch.Text);
                    return row;
                }).ToList();
                // FindIndex gives -1 when the selected invoice is not among the visible rows.
                _invoiceList.SelectedIndex = _selectedInvoice is null
                    ? -1
                    : _visibleInvoiceRecords.FindIndex(invoice => Integer(invoice, "uid") == Integer(_selectedInvoice, "uid"));
            }
            finally
            {
                _suppressInvoiceSelection = false;
            }
            SetStatus(F("Записи: {0}", "Records: {0}", _visibleInvoiceRecords.Count));
        }

        private async Task LoadSelectedInvoiceItemsAsync()
        {
            // Takes a version number before any await; a later call bumps the counter and makes
            // this load discard its result.
            int loadVersion = ++_invoiceItemLoadVersion;
            // Refreshes _selectedInvoice from the list when the index is in range, otherwise keeps
            // the current one.
            if (_invoiceList.SelectedIndex >= 0 && _invoiceList.SelectedIndex < _visibleInvoiceRecords.Count)
                _selectedInvoice = _visibleInvoiceRecords[_invoiceList.SelectedIndex];
            if (_selectedInvoice is null)
            {
                _selectedInvoiceItems.Clear();
                RenderInvoiceItemRows();
                return;
            }

            int selectedUid = Integer(_selectedInvoice, "uid");
            var items = (await _gateway.ReadRowsAsync(
                    _connection,
                    "outgoing_invoice_items",
                    $"uid = {selectedUid} and (archived is null or archived = 0)",
                    "id"))
                .ToList();
            // Drops the result if a newer load started, or the selection changed, while the read
            // was awaited; for example load 3 returning after load 4 began.
            if (loadVersion != _invoiceItemLoadVersion || _selectedInvoice is null || Integer(_selectedInvoice, "uid") != selectedUid)
                return;

            _selectedInvoiceItems = items;
            RenderInvoiceItemRows();
        }

        /// <summary>
        /// Draws the selected invoice's items with a line total of quantity times price_out; 2.5 at
        /// 100 shows 250.00.
        /// </summary>
        private void RenderInvoiceItemRows()
        {
            if (_section != "Invoices")
                return;

            _invoiceItemsList.ItemsSource = _selectedInvoiceItems.Select(item =>
            {
                decimal quantity = Decimal(item, "quantity");
                decimal price = Decimal(item, "price_out");
                var row = CreateTableRow(true);
                AddTableCell(row, Text(item, "name"), 0);
                AddTableCell(row, quantity.ToString("N2", CultureInfo.CurrentCulture), 1, false, TextAlignment.Right);
                AddTableCell(row, price.ToString("N2", CultureInfo.CurrentCulture), 2, false, TextAlignment.Right);
                AddTableCell(row, (quantity * price).ToString("N2", CultureInfo.CurrentCulture), 3, false, TextAlignment.Right);
                return row;
            }).ToList();
        }

        /// <summary>
        /// The itemTable flag decides which column layout AddTableColumns applies to the new row.
        /// </summary>
        private static Grid CreateTableRow(bool itemTable)
        {
            var row = new Grid { Padding = new Thickness(10, 9, 10, 9) };
            AddTableColumns(row, itemTable);
            return row;
        }
    }
}
