/*
 * Builds several sections of the module view from database rows held as JObject instances. It
 * totals each resident's invoiced charges and recorded payments, and it provides searchable
 * building pickers for the Residents, Invoices and IncomingDocuments sections. It also fills the
 * overview cards and filters and sorts resident cards. For standard items, LoadStandardItemsAsync
 * reads three tables in one batch, ApplyStandardItemFilter narrows them to a visible list and
 * keeps the selection, and RenderStandardItemRows turns that list into grid rows. Most methods
 * check the shared _section value first and do nothing outside their own section.
 */
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using System.Threading.Tasks;
using Microsoft.UI;
using Microsoft.UI.Text;
using Microsoft.UI.Xaml;
using Microsoft.UI.Xaml.Controls;
using Microsoft.UI.Xaml.Media;
using Microsoft.UI.Xaml.Media.Imaging;
using BrileTra.Infrastructure;
using BrileTra.Services;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using Windows.UI;
using root;

namespace BrileTra.Views
{
    public sealed partial class VelriMexModuleView
    {
        /// <summary>
        /// Replaces both balance dictionaries on every call, so residents with no items or payments
        /// get no entry rather than a zero.
        /// </summary>
        void ApplyResidentBalances(
            IReadOnlyList<JObject> invoices,
            IReadOnlyList<JObject> invoiceItems,
            IReadOnlyList<JObject> payments)
        {
            // Maps each positive invoice uid to the client_id of the first invoice with that uid;
            // grouping first keeps ToDictionary from failing on repeated uids.
            var invoiceResidents = invoices
                .Where(invoice => Integer(invoice, "uid") > 0)
                .GroupBy(invoice => Integer(invoice, "uid"))
                .ToDictionary(
                    group => group.Key,
                    group => Integer(group.First(), "client_id"));
            // Items whose uid is not among these invoices are dropped, which includes items of
            // invoices whose uid is zero, negative or absent.
            var activeInvoiceUids = invoiceResidents.Keys.ToHashSet();
            var activeInvoiceItems = invoiceItems
                .Where(item => activeInvoiceUids.Contains(Integer(item, "uid")))
                .ToList();
            _residentCharged = activeInvoiceItems
                .Select(item =>
                {
                    int clientId = Integer(item, "client_id");
                    // An item without its own client falls back to its invoice's client;
                    // GetValueOrDefault yields 0 when the uid is unknown, and the later filter
                    // removes that row.
                    if (clientId <= 0)
                        clientId = invoiceResidents.GetValueOrDefault(Integer(item, "uid"));
                    // Each item contributes quantity times price_out. For example, 3 × 12.50 gives
                    // 37.50, and all amounts for the same resident are summed.
                    return new
                    {
                        ResidentId = clientId,
                        Amount = Decimal(item, "quantity") * Decimal(item, "price_out")
                    };
                })
                .Where(item => item.ResidentId > 0)
                .GroupBy(item => item.ResidentId)
                .ToDictionary(group => group.Key, group => group.Sum(item => item.Amount));
            // Payments are grouped only by their own resident_id, with no link to invoices; rows
            // with a non-positive resident_id are ignored.
            _residentDischarged = payments
                .Where(payment => Integer(payment, "resident_id") > 0)
                .GroupBy(payment => Integer(payment, "resident_id"))
                .ToDictionary(
                    group => group.Key,
                    group => group.Sum(payment => Decimal(payment, "amount")));
        }

        void PopulateBuildingPicker()
        {
            // Sections other than these three leave the pickers untouched.
            if (_section != "Residents" && _section != "Invoices" && _section != "IncomingDocuments") return;
            if (_section == "Residents")
            {
                // Keeps the previous building if one with the same ID still exists; otherwise it
                // falls back to the first building, or null when there are none.
                var selectedId = _selectedResidentBuilding?.ID;
                _selectedResidentBuilding = _buildings.FirstOrDefault(item => item.ID == selectedId)
                                            ?? _buildings.FirstOrDefault();
                _buildingSelectorText.Text = _selectedResidentBuilding?.Name ?? T("Избери зграда", "Select building");
                // The flyout is rebuilt on each call. A resident-side pick reapplies the resident
                // filter at once, so the cards follow the new building.
                _buildingSelector.Flyout = CreateBuildingSearchFlyout(building =>
                {
                    _selectedResidentBuilding = building;
                    _buildingSelectorText.Text = building.Name;
                    ApplyResidentFilter();
                });
                return;
            }
            // Invoices and IncomingDocuments share the invoice selector and its selected building.
            var invoiceSelectedId = _selectedInvoiceBuilding?.ID;
            _selectedInvoiceBuilding = _buildings.FirstOrDefault(item => item.ID == invoiceSelectedId)
                                       ?? _buildings.FirstOrDefault();
            _invoiceBuildingSelectorText.Text = _selectedInvoiceBuilding?.Name ?? T("Избери зграда", "Select building");
            // An invoice-side pick only updates the field and the label; no list is refreshed
            // here.
            _invoiceBuildingSelector.Flyout = CreateBuildingSearchFlyout(building =>
            {
                _selectedInvoiceBuilding = building;
                _invoiceBuildingSelectorText.Text = building.Name;
            });
        }

        /// <summary>
        /// Returns a flyout containing a search box above a scrollable list of building buttons.
        /// Picking a button calls selectBuilding and then closes the flyout.
        /// </summary>
        Flyout CreateBuildingSearchFlyout(Action<Managed_Object> selectBuilding)
        {
            var search = new AutoSuggestBox
            {
                Width = 220,
                Height = 32,
                MinHeight = 32,
                PlaceholderText = T("Пребарај згради", "Search buildings"),
                QueryIcon = new SymbolIcon(Symbol.Find)
            };
            var itemsPanel = new StackPanel { Spacing = 0, Width = 220 };
            var scrollViewer = new ScrollViewer
            {
                Width = 220,
                MaxHeight = 260,
                Content = itemsPanel,
                VerticalScrollBarVisibility = ScrollBarVisibility.Auto,
                VerticalScrollMode = ScrollMode.Auto
            };
            var presenterStyle = new Style(typeof(FlyoutPresenter));
            presenterStyle.Setters.Add(new Setter(Control.PaddingProperty, new Thickness(6)));
            var flyout = new Flyout
            {
                FlyoutPresenterStyle = presenterStyle,
                Content = new StackPanel
                {
                    Spacing = 4,
                    Children = { search, scrollViewer }
                }
            };
            // Splits the query on spaces, and each term must satisfy SearchMatches against at
            // least one of the building's ID, name, address or city. An empty query yields no
            // terms, so All is true and every building is listed.
            void Refresh(string? values)
            {
                var terms = (values ?? "").Split(' ', StringSplitOptions.RemoveEmptyEntries);
                var matches = _buildings.Where(building => terms.All(term =>
                    SearchMatches(building.ID.ToString(CultureInfo.CurrentCulture), term)
                    || SearchMatches(building.Name, term)
                    || SearchMatches(building.Address, term)
                    || SearchMatches(building.City, term)));
                // The button list is rebuilt from scratch each time the search text changes.
                itemsPanel.Children.Clear();
                foreach (var building in matches)
                {
                    var button = new Button
                    {
                        Content = building.Name,
                        Width = 220,
                        Height = 34,
                        Padding = new Thickness(10, 7, 10, 7),
                        HorizontalContentAlignment = HorizontalAlignment.Stretch,
                        Background = ThemePalette.Brush(this, "VelriMexSurfaceRaisedBrush"),
                        Foreground = ThemePalette.Brush(this, "VelriMexPrimaryTextBrush"),
                        CornerRadius = new CornerRadius(8)
                    };
                    button.Click += (_, _) =>
                    {
                        selectBuilding(building);
                        flyout.Hide();
                    };
                    itemsPanel.Children.Add(button);
                }
            }
            search.TextChanged += (_, _) => Refresh(search.Text);
            // Each opening starts with an empty search and the full list, whatever was typed last
            // time.
            flyout.Opened += (_, _) =>
            {
                search.Text = "";
                Refresh("");
            };
            // Fills the list once up front so the flyout has content before its first opening.
            Refresh("");
            return flyout;
        }

        void ApplyOverview(
            IReadOnlyList<JObject> invoices,
            IReadOnlyList<JObject> standardItems,
            IReadOnlyList<JObject> bankAccounts)
        {
            // Counts an invoice as unpaid when IsPaidInvoice rejects it and its status is not
            // "cancelled", compared without regard to case.
            var unpaid = invoices.Count(item => !IsPaidInvoice(item)
                                         && !string.Equals(Text(item, "status"), "cancelled", StringComparison.OrdinalIgnoreCase));
            var activeStandardItems = standardItems.Count(item => !Boolean(item, "archived"));
            // The fund card sums Fund over all buildings and formats the total with two decimals
            // in the current culture.
            var fund = _buildings.Sum(building => building.Fund);
            ShowOverviewCards(
                (T("Активни објекти", "Active buildings"), _buildings.Count.ToString(CultureInfo.CurrentCulture), "\uE80F"),
                (T("Активни станари", "Active residents"),
                    _residents.Count(resident => !resident.Archived).ToString(CultureInfo.CurrentCulture), "\uE716"),
                (T("Неплатени фактури", "Unpaid invoices"), unpaid.ToString(CultureInfo.CurrentCulture), "\uE8A5"),
                (T("Состојба на фонд", "Fund balance"), fund.ToString("N2", CultureInfo.CurrentCulture), "\uE8C7"),
                (T("Стандардни ставки", "Standard items"), activeStandardItems.ToString(CultureInfo.CurrentCulture), "\uEA37"),
                (T("Жиро сметки", "Bank accounts"), bankAccounts.Count.ToString(CultureInfo.CurrentCulture), "\uE825"));
        }

        void ApplyResidentFilter()
        {
            // Without a selected building, which happens when the building list is empty,
            // residents from all buildings are shown.
            var residents = _selectedResidentBuilding is { } building ? _residents.Where(item => item.Object_ID == building.ID) : _residents;
            // Status index 0 shows active residents, 1 shows archived ones, and any other index
            // shows both.
            residents = _residentStatusFilter.SelectedIndex switch
            {
                0 => residents.Where(resident => !resident.Archived),
                1 => residents.Where(resident => resident.Archived),
                _ => residents
            };
            var query = _residentSearch.Text?.Trim();
            // A resident matches if the trimmed query matches "#" plus the ID, the bare ID, the
            // display name, the house number or the phone.
            if (!string.IsNullOrWhiteSpace(query))
                residents = residents.Where(resident => SearchMatches($"#{resident.ID}", query)
                                                       || SearchMatches(resident.ID.ToString(CultureInfo.InvariantCulture), query)
                                                       || SearchMatches(resident.Display_Name, query)
                                                       || SearchMatches(resident.House_Number, query)
                                                       || SearchMatches(resident.Phone, query));
            // Sort index 1 orders by display name using current-culture, case-insensitive
            // comparison; any other index orders by ID. Direction index 1 reverses the order.
            residents = _residentSort.SelectedIndex == 1
                ? _residentDirection.SelectedIndex == 1
                    ? residents.OrderByDescending(resident => resident.Display_Name, StringComparer.CurrentCultureIgnoreCase)
                    : residents.OrderBy(resident => resident.Display_Name, StringComparer.CurrentCultureIgnoreCase)
                : _residentDirection.SelectedIndex == 1
                    ? residents.OrderByDescending(resident => resident.ID)
                    : residents.OrderBy(resident => resident.ID);
            ShowResidentCards(residents.ToList());
        }

        async Task LoadStandardItemsAsync()
        {
            // The selected item's id is captured before the lists are replaced, so the same item
            // can be selected again after the reload; 0 stands for no selection.
            var selectedId = _selectedStandardItem == null ? 0 : Integer(_selectedStandardItem, "id");
            // Rows(n) is read by position, so the result indices follow the order of the queries
            // in this array.
            var batch = await _gateway.ReadTablesAsync(_connection, new[] {
                new TableReadQuery("common_invoice_items", Filter: "", Order: "name, id"),
                new TableReadQuery("common_invoice_items_map", Filter: "", Order: "object_id, item_id"),
                new TableReadQuery("my_settings",
                    Filter: "section='velrimex.billing' and key0 like 'velrimex.standard_item.%.amount_scope'") });
            _standardItems = batch.Rows(0).ToList();
            _standardItemMaps = batch.Rows(1).ToList();
            _standardItemScopeSettings = batch.Rows(2).ToList();
            _selectedStandardItem = _standardItems.FirstOrDefault(item => Integer(item, "id") == selectedId)
                                    ?? _standardItems.FirstOrDefault();
            // The filter may change the selection again if the restored item is hidden by the
            // current status or search.
            ApplyStandardItemFilter();
        }

        void ApplyStandardItemFilter()
        {
            if (_section != "StandardItems") return;
            IEnumerable<JObject> values = _standardItems;
            values = _standardItemStatusFilter.SelectedIndex switch
            {
                0 => values.Where(item => !Boolean(item, "archived")),
                1 => values.Where(item => Boolean(item, "archived")),
                _ => values
            };
            var query = _standardItemSearch.Text?.Trim();
            if (!string.IsNullOrWhiteSpace(query))
                values = values.Where(item => SearchMatches($"#{Integer(item, "id")}", query)
                    || SearchMatches(Text(item, "name"), query)
                    || SearchMatches(Text(item, "account"), query));
            _visibleStandardItems = values.ToList();

            // The selection survives only if the item is still visible; otherwise the first
            // visible item is selected, or null when nothing matches.
            int selectedId = _selectedStandardItem == null ? 0 : Integer(_selectedStandardItem, "id");
            _selectedStandardItem = _visibleStandardItems.FirstOrDefault(item => Integer(item, "id") == selectedId)
                                    ?? _visibleStandardItems.FirstOrDefault();
            // Rows are rendered before the buildings panel, which works from the selection just
            // settled.
            RenderStandardItemRows();
            RenderStandardItemBuildings();
        }

        void RenderStandardItemRows()
        {
            if (_section != "StandardItems") return;
            // Only the standard-item table stays visible; the other section panels are collapsed.
            _list.Visibility = Visibility.Collapsed;
            _overviewCards.Visibility = Visibility.Collapsed;
            _buildingCards.Visibility = Visibility.Collapsed;
            _residentCards.Visibility = Visibility.Collapsed;
            _invoiceTables.Visibility = Visibility.Collapsed;
            _standardItemTables.Visibility = Visibility.Visible;
            // _records holds the same visible items, stored as objects.
            _records = _visibleStandardItems.Cast<object>().ToList();
            // The flag stays true while ItemsSource and SelectedIndex are reset programmatically.
            // The finally block clears it even if building a row throws.
            _suppressStandardItemSelection = true;
            try
            {
                // Each row fills columns 0 to 7 in order: id, name with edit button, price, tax
                // percent, account, documentation button, scope button and status.
                _standardItemList.ItemsSource = _visibleStandardItems.Select(item =>
                {
                    var row = new Grid
                    {
                        Padding = new Thickness(8, 9, 8, 9)
                    };
                    AddStandardItemTableColumns(row);
                    // The id and name cells receive the raw search text as highlightQuery.
                    AddTableCell(row, Integer(item, "id").ToString(CultureInfo.InvariantCulture), 0, alignment: TextAlignment.Left, highlightQuery: _standardItemSearch.Text);
                    AddTableCell(
                        row,
                        Text(item, "name"),
                        1,
                        alignment: TextAlignment.Left,
                        highlightQuery: _standardItemSearch.Text);
                    // The item's definition (name, VAT group, price, measure) is edited from a
                    // button at the end of the name cell.
                    var editButton = StandardItemEditButton(item);
                    editButton.HorizontalAlignment = HorizontalAlignment.Right;
                    editButton.Padding = new Thickness(6, 2, 6, 2);
                    Grid.SetColumn(editButton, 1);
                    row.Children.Add(editButton);
                    AddTableCell(row, Decimal(item, "price").ToString("N2", CultureInfo.CurrentCulture), 2, alignment: TextAlignment.Right);
                    AddTableCell(row, Decimal(item, "tax").ToString("N2", CultureInfo.CurrentCulture) + "%", 3, alignment: TextAlignment.Right);
                    AddTableCell(row, Text(item, "account"), 4, alignment: TextAlignment.Center);
                    var documentationButton = CreateDocumentationButton(item);
                    Grid.SetColumn(documentationButton, 5);
                    row.Children.Add(documentationButton);
                    var scopeButton = CreateStandardItemScopeButton(item);
                    Grid.SetColumn(scopeButton, 6);
                    row.Children.Add(scopeButton);
                    AddTableCell(
                        row,
                        Boolean(item, "archived") ? T("Архивирана", "Archived") : T("Активна", "Active"),
                        7,
                        !Boolean(item, "archived"), alignment: TextAlignment.Left);
                    return row;
                }).ToList();
                // FindIndex returns -1 when the selected item is not in the visible list, which
                // leaves the list without a selection.
                _standardItemList.SelectedIndex = _selectedStandardItem == null
                    ? -1
                    : _visibleStandardItems.FindIndex(item => Integer(item, "id") == Integer(_selectedStandardItem, "id"));
            }
            finally
            {
                _suppressStandardItemSelection = false;
            }
            // The status line reports the count of visible items, not the total loaded.
            SetStatus(F("Записи: {0}", "Records: {0}", _visibleStandardItems.Count), false);
        }

        /// <summary>
        /// Builds a pill-shaped toggle whose colours, glyph, label and tooltip all depend on the
        /// is_documented flag. A click flips that flag.
        /// </summary>
        Button CreateDocumentationButton(JObject item)
        {
            var documented = Boolean(item, "is_documented");
            var button = new Button
            {
                MinHeight = 30,
                Margin = new Thickness(4, 0, 4, 0),
                Padding = new Thickness(10, 4, 10, 4),
                HorizontalAlignment = HorizontalAlignment.Stretch,
                HorizontalContentAlignment = HorizontalAlignment.Center,
                VerticalAlignment = VerticalAlignment.Center,
                CornerRadius = new CornerRadius(15),
                Background = documented ? ThemePalette.AccentBrush(0.18) : ThemePalette.Brush(this, "VelriMexSurfaceRaisedBrush"),
                BorderBrush = documented ? ThemePalette.AccentBrush(0.72) : ThemePalette.Brush(this, "VelriMexBorderBrush"),
                BorderThickness = new Thickness(1),
                Foreground = documented ? ThemePalette.Brush(this, "VelriMexAccentBrush") : ThemePalette.Brush(this, "VelriMexMutedTextBrush"),
                Content = new StackPanel
                {
                    Orientation = Orientation.Horizontal,
                    Spacing = 7,
                    Children =
                    {
                        new FontIcon
                        {
                            Glyph = documented ? "\uE8A5" : "\uE73E",
                            FontSize = 13
                        },
                        new TextBlock
                        {
                            Text = documented ? T("Со документ", "Documented") : T("Само ставка", "Item only"),
                            FontSize = 12,
                            FontWeight = FontWeights.SemiBold
                        }
                    }
                }
            };
            ToolTipService.SetToolTip(button, documented
                ? T("За оваа ставка е потребен влезен документ секој месец.", "This item requires an incoming document every month.")
                : T("Оваа ставка не бара влезен документ.", "This item does not require an incoming document."));
            button.Click += async (_, _) => await ToggleStandardItemDocumentationAsync(item);
            return button;
        }

        async Task ToggleStandardItemDocumentationAsync(JObject item)
        {
            // The flag is stored as 0 or 1 and inverted from the row's current value.
            var newValue = Boolean(item, "is_documented") ? 0 : 1;
            // The database is updated first; if UpdateAsync throws, the in-memory row is left
            // unchanged.
            await _gateway.UpdateAsync(
                _connection,
                "common_invoice_items",
                Integer(item, "id"),
                new Dictionary<string, object?> { ["is_documented"] = newValue });
            // Only the local JObject is patched and the rows are redrawn from memory, so no reload
            // from the database is needed.
            item["is_documented"] = newValue;
            RenderStandardItemRows();
        }
    }
}
