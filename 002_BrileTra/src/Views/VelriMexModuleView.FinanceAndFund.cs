/*
 * Loads payments, fund balances and period totals for the selected date range, then shows each as
 * a table or as overview cards, and handles building, charge, resident and standard-item edits.
 * Each load method reads rows through _gateway and stores them in a field. A render method sorts
 * those rows by the chosen column and direction and turns each one into a Grid row built with
 * AddTableCell. Rendering a table shows only that table's panel, hides the others, and points
 * _records at the displayed rows. Edit actions write through the gateway and then refresh or
 * reload the affected view.
 */
using Microsoft.UI.Text;
using Microsoft.UI.Xaml;
using Microsoft.UI.Xaml.Controls;
using Microsoft.UI.Xaml.Input;
using Newtonsoft.Json.Linq;
using BrileTra.Services;
using root;
using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Runtime.CompilerServices;
using System.Threading.Tasks;
using Windows.Graphics;
using Windows.Graphics.Printing;
using Windows.Storage;
using Windows.Storage.Pickers;
using WinRT.Interop;
using BrileTra.Infrastructure;
using Grid = Microsoft.UI.Xaml.Controls.Grid;

namespace BrileTra.Views;

public sealed partial class VelriMexModuleView : UserControl
{
    /// <summary>
    /// Builds one cell of a table row. A null query becomes an empty string after trimming and is
    /// passed to HighlightedText. Right-aligned cells hug the right edge of their column, while all
    /// other alignments stretch across it. Long values are cut with an ellipsis.
    /// </summary>
    private void AddTableCell(Grid row, string value, int column, bool accent = false, TextAlignment alignment = TextAlignment.Left, string? highlightQuery = null)
    {
        var text = HighlightedText(value, highlightQuery?.Trim() ?? string.Empty, 14, FontWeights.Normal, accent ? ThemePalette.Brush(this, "VelriMexAccentBrush") : ThemePalette.Brush(this, "VelriMexTextBrush"));
        text.TextTrimming = TextTrimming.CharacterEllipsis;
        text.TextAlignment = alignment;
        text.HorizontalAlignment = alignment == TextAlignment.Right ? HorizontalAlignment.Right : HorizontalAlignment.Stretch;
        Grid.SetColumn(text, column);
        row.Children.Add(text);
    }

    private async Task LoadFinanceAsync()
    {
        // An inverted range clears the list and sets an error status, so no query is sent.
        if (SelectedFromDate() > SelectedToDate())
        {
            Show(Array.Empty<object>(), static item => item.ToString() ?? string.Empty);
            SetStatus(T("Почетниот датум не може да биде по крајниот датум.", "The start date cannot be after the end date."), true);
            return;
        }

        // Reads at most 5000 non-archived payments, ordered newest first. The sort later applied
        // in ApplyFinanceFilter is stable, so rows with equal sort keys keep this server order.
        var payments = await _gateway.ReadRowsAsync(
            _connection,
            "managed_object_payments",
            $"date between '{SqlDate(SelectedFromDate())}' and '{SqlDate(SelectedToDate())}' and (archived is null or archived = 0)",
            "date desc, bank_statement_id desc, id desc",
            "5000");
        // The filter options are filled from the freshly loaded payments before the filter is
        // applied to them.
        _financePayments = payments.ToList();
        PopulateFinanceFilters();
        ApplyFinanceFilter();
    }

    private void ApplyFinanceFilter()
    {
        // When another section is active, _visibleFinancePayments and the finance table are left
        // unchanged.
        if (_section != "Finance")
        {
            return;
        }

        // A filter id of 0 means no filter. For example, building 3 with resident 0 keeps every
        // payment whose object_id is 3.
        var buildingId = _financeBuildingFilterId;
        var residentId = _financeResidentFilterId;
        var filtered = _financePayments.Where(item => buildingId == 0 || Integer(item, "object_id") == buildingId)
            .Where(item => residentId == 0 || Integer(item, "resident_id") == residentId);
        // The sort column numbers match the cell columns in RenderFinanceRows. Column 0 and any
        // unknown value sort by the statement date.
        filtered = _financeSortColumn switch
        {
            1 => OrderFinanceRows(filtered, item => Integer(item, "bank_statement_id")),
            2 => OrderFinanceRows(filtered, FinanceBuildingName, StringComparer.CurrentCultureIgnoreCase),
            3 => OrderFinanceRows(filtered, FinanceResidentName, StringComparer.CurrentCultureIgnoreCase),
            4 => OrderFinanceRows(filtered, item => Integer(item, "invoice_number")),
            5 => OrderFinanceRows(filtered, item => Decimal(item, "amount")),
            _ => OrderFinanceRows(filtered, FinanceStatementDate),
        };
        // The list is materialized once, so the rendered rows, the selection and the record count
        // all come from the same snapshot.
        _visibleFinancePayments = filtered.ToList();
        RenderFinanceRows();
    }

    /// <summary>
    /// The direction comes from _financeSortDescending. A null comparer falls back to the key
    /// type's default comparer.
    /// </summary>
    private IEnumerable<JObject> OrderFinanceRows<TKey>(IEnumerable<JObject> rows, Func<JObject, TKey> selector, IComparer<TKey>? comparer = null)
        => _financeSortDescending ? rows.OrderByDescending(selector, comparer ?? Comparer<TKey>.Default) : rows.OrderBy(selector, comparer ?? Comparer<TKey>.Default);

    private void RenderFinanceRows()
    {
        // Only the finance table stays visible, and every other panel in the view is collapsed.
        _list.Visibility = Visibility.Collapsed;
        _overviewCards.Visibility = Visibility.Collapsed;
        _buildingCards.Visibility = Visibility.Collapsed;
        _residentCards.Visibility = Visibility.Collapsed;
        _invoiceTables.Visibility = Visibility.Collapsed;
        _standardItemTables.Visibility = Visibility.Collapsed;
        _fundTable.Visibility = Visibility.Collapsed;
        _financeTable.Visibility = Visibility.Visible;
        // _records holds the same payments as the displayed rows, in the same order.
        _records = _visibleFinancePayments.Cast<object>().ToList();
        // Each payment becomes a 36-high Grid whose column layout comes from
        // AddFinanceTableColumns.
        _financeList.ItemsSource = _visibleFinancePayments.Select(payment =>
        {
            var row = new Grid { Height = 36, Padding = new Thickness(4, 0, 4, 0) };
            AddFinanceTableColumns(row);
            // The statement and invoice numbers get a "#" prefix. The amount uses N2 with the
            // current culture, so 1234.5 shows as "1,234.50" under en-US.
            AddTableCell(row, FinanceStatementDate(payment).ToString("dd.MM.yyyy", CultureInfo.CurrentCulture), 0);
            AddTableCell(row, $"#{Integer(payment, "bank_statement_id")}", 1);
            AddTableCell(row, FinanceBuildingName(payment), 2);
            AddTableCell(row, FinanceResidentName(payment), 3);
            AddTableCell(row, $"#{Integer(payment, "invoice_number")}", 4);
            AddTableCell(row, Decimal(payment, "amount").ToString("N2", CultureInfo.CurrentCulture), 5, alignment: TextAlignment.Right);
            // Centers every cell vertically within the fixed row height.
            foreach (var part in row.Children.OfType<TextBlock>())
            {
                part.VerticalAlignment = VerticalAlignment.Center;
            }
            return row;
        }).ToList();
        // Picks the first row only when there are rows and nothing is selected yet.
        if (_visibleFinancePayments.Count > 0 && _financeList.SelectedIndex < 0)
        {
            _financeList.SelectedIndex = 0;
        }
        SetStatus(F("Записи: {0}", "Records: {0}", _visibleFinancePayments.Count), false);
    }

    /// <summary>
    /// When bank_statement_date reads as DateTime.MinValue, the payment's own date is used instead.
    /// </summary>
    private DateTime FinanceStatementDate(JObject payment)
    {
        var date = Date(payment, "bank_statement_date");
        return date == DateTime.MinValue ? Date(payment, "date") : date;
    }

    /// <summary>
    /// Searches the loaded buildings by object_id, and falls back to the id as text. For example,
    /// an unknown object_id 12 shows as "12". Sorting by this column repeats the search for each
    /// comparison key.
    /// </summary>
    private string FinanceBuildingName(JObject payment) => _buildings.FirstOrDefault(value => value.ID == Integer(payment, "object_id"))?.Name
        ?? Integer(payment, "object_id").ToString(CultureInfo.CurrentCulture);

    /// <summary>
    /// Looks up the resident by resident_id the same way, falling back to the id as text.
    /// </summary>
    private string FinanceResidentName(JObject payment) => _residents.FirstOrDefault(value => value.ID == Integer(payment, "resident_id"))?.Display_Name
        ?? Integer(payment, "resident_id").ToString(CultureInfo.CurrentCulture);

    /// <summary>
    /// The fund rows come from ReadFundAsync for the selected range. Unlike the finance load, this
    /// method does not check the order of the dates.
    /// </summary>
    private async Task LoadFundAsync()
    {
        var rows = await _gateway.ReadFundAsync(_connection, SelectedFromDate(), SelectedToDate());
        _fundRows = rows.ToList();
        RenderFundRows();
    }

    private void RenderFundRows()
    {
        IEnumerable<JObject> rows = _fundRows;
        // Columns 1 to 4 sort by the fund amounts. Column 0 and any other value sort by object
        // name, using current culture and ignoring case.
        rows = _fundSortColumn switch
        {
            1 => OrderFundRows(rows, item => DecimalIgnoreCase(item, "charged_fund")),
            2 => OrderFundRows(rows, item => DecimalIgnoreCase(item, "paid_fund")),
            3 => OrderFundRows(rows, item => DecimalIgnoreCase(item, "payout_fund")),
            4 => OrderFundRows(rows, item => DecimalIgnoreCase(item, "available_fund")),
            _ => OrderFundRows(rows, item => TextIgnoreCase(item, "object_name"), StringComparer.CurrentCultureIgnoreCase)
        };
        // The sorted order is written back to _fundRows, so the next sort starts from it and ties
        // keep their current order.
        _fundRows = rows.ToList();
        _list.Visibility = Visibility.Collapsed;
        _overviewCards.Visibility = Visibility.Collapsed;
        _buildingCards.Visibility = Visibility.Collapsed;
        _residentCards.Visibility = Visibility.Collapsed;
        _invoiceTables.Visibility = Visibility.Collapsed;
        _standardItemTables.Visibility = Visibility.Collapsed;
        _financeTable.Visibility = Visibility.Collapsed;
        _fundTable.Visibility = Visibility.Visible;
        // _records holds the same fund rows as the displayed list, in the same order.
        _records = _fundRows.Cast<object>().ToList();

        _fundList.ItemsSource = _fundRows.Select(fund =>
        {
            var row = new Grid { Height = 36, Padding = new Thickness(4, 0, 4, 0) };
            AddFundTableColumns(row);
            AddTableCell(row, TextIgnoreCase(fund, "object_name"), 0);
            // All four amounts use N2 and are right-aligned to match the numeric columns.
            AddTableCell(row, DecimalIgnoreCase(fund, "charged_fund").ToString("N2", CultureInfo.CurrentCulture), 1, alignment: TextAlignment.Right);
            AddTableCell(row, DecimalIgnoreCase(fund, "paid_fund").ToString("N2", CultureInfo.CurrentCulture), 2, alignment: TextAlignment.Right);
            AddTableCell(row, DecimalIgnoreCase(fund, "payout_fund").ToString("N2", CultureInfo.CurrentCulture), 3, alignment: TextAlignment.Right);
            AddTableCell(row, DecimalIgnoreCase(fund, "available_fund").ToString("N2", CultureInfo.CurrentCulture), 4, alignment: TextAlignment.Right);
            foreach (var part in row.Children.OfType<TextBlock>())
            {
                part.VerticalAlignment = VerticalAlignment.Center;
            }
            return row;
        }).ToList();
        // Picks the first row only when there are rows and nothing is selected yet.
        if (_fundRows.Count > 0 && _fundList.SelectedIndex < 0)
        {
            _fundList.SelectedIndex = 0;
        }
        SetStatus(F("Записи: {0}", "Records: {0}", _fundRows.Count), false);
    }

    /// <summary>
    /// Same as OrderFinanceRows, but the direction comes from _fundSortDescending.
    /// </summary>
    private IEnumerable<JObject> OrderFundRows<TKey>(IEnumerable<JObject> rows, Func<JObject, TKey> selector, IComparer<TKey>? comparer = null)
        => _fundSortDescending ? rows.OrderByDescending(selector, comparer ?? Comparer<TKey>.Default) : rows.OrderBy(selector, comparer ?? Comparer<TKey>.Default);

    private async Task LoadReportsAsync()
    {
        // The balance card shows charged minus paid. For example, 1500 charged and 1200 paid gives
        // 300.00, and overpayment gives a negative balance.
        var (totalCharged, totalPaid, itemCount, paymentCount) = await PeriodTotalsAsync(_gateway, _connection, SelectedFromDate(), SelectedToDate());
        ShowOverviewCards(false,
            (T("Вкупно задолжено", "Total charged"), totalCharged.ToString("N2", CultureInfo.CurrentCulture), "\uE8A5"),
            (T("Вкупно наплатено", "Total paid"), totalPaid.ToString("N2", CultureInfo.CurrentCulture), "\uE8C7"),
            (T("Салдо", "Balance"), (totalCharged - totalPaid).ToString("N2", CultureInfo.CurrentCulture), "\uE9D2"),
            (T("Фактурни ставки", "Invoice items"), itemCount.ToString(CultureInfo.CurrentCulture), "\uEA37"),
            (T("Уплати", "Payments"), paymentCount.ToString(CultureInfo.CurrentCulture), "\uE8CB"));
    }

    /// <summary>
    /// The period's totals the Reports cards show.
    /// </summary>
    internal static async Task<(decimal Charged, decimal Paid, int Items, int Payments)> PeriodTotalsAsync(RootGateway gateway, User_Connection connection, DateTime from, DateTime to)
    {
        // ActiveRecordFilter narrows the invoices, and the date range is applied to the invoice
        // date.
        var invoices = await gateway.ReadRowsAsync(connection, "outgoing_invoices", $"date between '{SqlDate(from)}' and '{SqlDate(to)}' and {ActiveRecordFilter}");
        // Only positive, distinct invoice uids are used, and cancelled invoices are left out, as the
        // invoice list marks them. An empty list skips the second query, since "uid in ()" would be
        // invalid SQL.
        var invoiceIds = invoices.Where(invoice => Text(invoice, "status") != "cancelled").Select(invoice => Integer(invoice, "uid")).Where(uid => uid > 0).Distinct().ToList();
        var items = invoiceIds.Count == 0
            ? []
            : (await gateway.ReadRowsAsync(connection, "outgoing_invoice_items", $"uid in ({string.Join(',', invoiceIds)}) and (archived is null or archived = 0)")).ToList();
        // Unlike LoadFinanceAsync, this call passes no row limit, so every non-archived payment in
        // the range is counted.
        var payments = await gateway.ReadRowsAsync(connection, "managed_object_payments", $"date between '{SqlDate(from)}' and '{SqlDate(to)}' and (archived is null or archived = 0)");
        // The charged total is quantity times price_out per item. For example, 3 × 25.00 plus 1 ×
        // 10.00 gives 85.00.
        var totalCharged = items.Sum(item => Decimal(item, "quantity") * Decimal(item, "price_out"));
        var totalPaid = payments.Sum(item => Decimal(item, "amount"));
        // The counts are of the non-archived items and payments that were read, not of invoices.
        return (totalCharged, totalPaid, items.Count, payments.Count);
    }

    /// <summary>
    /// A null result from the dialog means nothing is inserted and the view is not refreshed.
    /// </summary>
    private async Task AddBuildingAsync()
    {
        var fields = await BuildingFieldsAsync(null);
        if (fields == null)
        {
            return;
        }
        // The dialog's Address value is stored as both name and address.
        await _gateway.InsertAsync(_connection, "managed_objects", new Dictionary<string, object?> { ["name"] = fields.Address, ["address"] = fields.Address, ["number"] = fields.Number, ["city"] = fields.City, ["country"] = fields.Country, ["floors"] = fields.Floors, ["construction_year"] = fields.ConstructionYear, ["contact_person"] = fields.ContactPerson, ["phone"] = fields.Phone, ["email"] = fields.Email });
        await RefreshAsync();
    }

    private async Task EditBuildingAsync()
    {
        // With no building selected, the method does nothing.
        if (Selected<Managed_Object>() is not { } building)
        {
            return;
        }
        var fields = await BuildingFieldsAsync(building);
        if (fields == null)
        {
            return;
        }
        // Writes the same field set as AddBuildingAsync, keyed by the selected building's ID.
        await _gateway.UpdateAsync(_connection, "managed_objects", building.ID, new Dictionary<string, object?> { ["name"] = fields.Address, ["address"] = fields.Address, ["number"] = fields.Number, ["city"] = fields.City, ["country"] = fields.Country, ["floors"] = fields.Floors, ["construction_year"] = fields.ConstructionYear, ["contact_person"] = fields.ContactPerson, ["phone"] = fields.Phone, ["email"] = fields.Email });
        await RefreshAsync();
    }

    /// <summary>
    /// Wraps SetStatus in the asynchronous callback that ShowBuildingFieldsAsync expects,
    /// completing at once.
    /// </summary>
    private async Task<BuildingFieldsResult?> BuildingFieldsAsync(Managed_Object? building) => await ShowBuildingFieldsAsync(XamlRoot, _localization, _gateway, _connection, building, (message, error) =>
    {
        SetStatus(message, error);
        return Task.CompletedTask;
    });

    /// <summary>
    /// Compares trimmed values, ignoring case, so " Skopje " matches "skopje". A blank saved value
    /// never matches, and a null catalog entry cannot match a non-blank value.
    /// </summary>
    private static bool CatalogNameMatches(string savedValue, params string[] catalogValues) =>
        !string.IsNullOrWhiteSpace(savedValue)
            && catalogValues.Any(value => string.Equals(savedValue.Trim(), value?.Trim(), StringComparison.OrdinalIgnoreCase));

    private async Task DeleteBuildingAsync()
    {
        // The building is archived rather than deleted. The method stops when nothing is selected
        // or the user declines.
        if (Selected<Managed_Object>() is not { } building || !await ConfirmAsync(T("Да се архивира објектот? Податоците ќе останат зачувани.", "Archive the building? Its data will remain stored.")))
        {
            return;
        }
        // Records the archiving user and the local time along with the archived status.
        await _gateway.UpdateAsync(_connection, "managed_objects", building.ID, new Dictionary<string, object?>
        {
            ["status"] = "archived",
            ["archived_user_id"] = _connection.User.ID,
            ["archived_time"] = DateTime.Now
        });
        await RefreshAsync();
    }

    private async Task AddChargeAsync()
    {
        // Charges attach to the selected building, so with no selection nothing is asked.
        if (Selected<Managed_Object>() is not { } building)
        {
            return;
        }

        var values = await FieldsAsync(
            T("Нова месечна ставка", "New monthly charge"),
            (T("Назив", "Name"), "Одржување"),
            (T("Вкупен износ за зградата", "Total building amount"), "1000"),
            (T("ДДВ %", "Tax %"), "0"),
            (T("Конто", "Account"), ""));
        // The total amount is parsed with the invariant culture after a comma becomes a dot, so
        // "1000.50" and "1000,50" are both read as 1000.50 regardless of UI locale. Any unparsable
        // amount or a cancelled dialog silently adds nothing.
        if (values is null || !decimal.TryParse(values[1].Replace(',', '.'), NumberStyles.Any, CultureInfo.InvariantCulture, out var price))
        {
            return;
        }

        // Creates the item definition first. The tax and account are stored exactly as typed, and
        // only the amount is parsed.
        var standardInsert = await _gateway.InsertAsync(_connection, "common_invoice_items", new Dictionary<string, object?>
        {
            ["name"] = values[0],
            ["price"] = price,
            ["tax"] = values[2],
            ["account"] = values[3],
            ["archived"] = 0,
            ["is_documented"] = 0
        });
        // If the insert reports no id, the newest row with the same name is read back. If that
        // also gives no id, the method throws and the building mapping is not written.
        var itemId = standardInsert.Last_Insert_ID.GetValueOrDefault();
        if (itemId <= 0)
        {
            var saved = await _gateway.ReadRowsAsync(_connection, "common_invoice_items", "name = '" + EscapeFilter(values[0]) + "'", "id desc", "1");
            itemId = saved.Count == 0 ? 0 : Integer(saved[0], "id");
        }
        if (itemId <= 0)
        {
            throw new InvalidOperationException(T("Ставката е креирана без ID.", "The charge was created without an ID."));
        }
        // The map row ties the new item to the building, repeating the parsed price and the
        // account.
        await _gateway.InsertAsync(_connection, "common_invoice_items_map", new Dictionary<string, object?> { ["object_id"] = building.ID, ["item_id"] = itemId, ["price"] = price, ["account"] = values[3] });
        SetStatus(T("Ставката е додадена.", "Charge added."), false);
    }

    private async Task AddResidentAsync()
    {
        // Needs a building chosen in the resident view and does nothing otherwise.
        if (_selectedResidentBuilding is not { } building)
        {
            return;
        }
        // Opens the building's unit registry with null! instead of a resident, and the status then
        // points the user to that registry.
        await OpenBuildingWindow(building).OpenUnitRegistryForResidentAsync(null!);
        SetStatus(T("Новите лица се внесуваат во законскиот регистар на посебни делови.", "New people are entered in the statutory unit registry."), false);
    }
    /// <summary>
    /// Adding a standard item runs the definition editor with no arguments.
    /// </summary>
    private async Task AddStandardItemAsync() => await EditStandardItemDefinitionAsync();
    /// <summary>
    /// Flips the selected item's archived flag between 0 and 1, then reloads the standard items.
    /// </summary>
    private async Task ToggleStandardItemAsync()
    {
        if (Selected<JObject>() is not { } item)
        {
            return;
        }
        await _gateway.UpdateAsync(_connection, "common_invoice_items", Integer(item, "id"), new Dictionary<string, object?> { ["archived"] = Boolean(item, "archived") ? 0 : 1 });
        await LoadStandardItemsAsync();
    }

    private async Task EditResidentAsync()
    {
        // Stops unless a resident is selected and that resident's Object_ID matches a loaded
        // building.
        if (Selected<Resident>() is not { } resident || _buildings.FirstOrDefault(candidate => candidate.ID == resident.Object_ID) is not { } building)
        {
            return;
        }
        await OpenBuildingWindow(building).OpenUnitRegistryForResidentAsync(resident);
        SetStatus(T("Измените се прават во единствениот регистар; фактурирањето се синхронизира автоматски.", "Changes are made in the single registry; billing is synchronized automatically."), false);
    }

}
