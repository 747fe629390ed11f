/*
 * Builds and shows a building fund ledger for a chosen date period, and shows the items of the
 * selected outgoing invoice. BuildFundDetails turns invoices, invoice items, payments and payouts
 * into `_fundCharges` and `_fundMovements`. The render methods turn those lists into row controls
 * in the same order, so the selection helpers can map a list index straight back to a backing row.
 * Deleting a payout asks for confirmation, calls the gateway and then reloads the fund through
 * LoadFundAsync. LoadSelectedInvoiceItemsAsync reads the selected invoice's items and keeps the
 * earlier item selection by id before rendering and retitling.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Globalization;
using System.Linq;
using System.Threading.Tasks;
using BrileTra.Services;
using Microsoft.UI.Text;
using Microsoft.UI.Xaml;
using Microsoft.UI.Xaml.Controls;
using Microsoft.UI.Xaml.Media;
using Microsoft.UI.Xaml.Media.Imaging;
using Newtonsoft.Json.Linq;
using Application = Microsoft.UI.Xaml.Application;
using ApplicationTheme = Microsoft.UI.Xaml.ApplicationTheme;
using Button = Microsoft.UI.Xaml.Controls.Button;
using ComboBox = Microsoft.UI.Xaml.Controls.ComboBox;

namespace BrileTra.Views;

public sealed partial class BuildingWindow
{
    /// <summary>
    /// Only saved payouts (IsPayout with a positive Id) can be deleted. Payment rows and unsaved
    /// rows return without prompting.
    /// </summary>
    private async Task DeleteSelectedFundPayoutAsync()
    {
        var payout = SelectedFundMovement();
        if (payout is null || !payout.IsPayout || payout.Id <= 0) return;
        // The amount is shown with Math.Abs because payouts are stored as negative amounts in the
        // movement list.
        var confirmText = string.Format(
            CultureInfo.CurrentCulture,
            T("Да се избрише исплатата од {0:dd.MM.yyyy}, документ {1}, намена {2}, износ {3:N2}?", "Delete the payout dated {0:dd.MM.yyyy}, document {1}, purpose {2}, amount {3:N2}?"),
            payout.Date,
            payout.Document,
            payout.PartyOrPurpose,
            Math.Abs(payout.Amount));
        if (!await ConfirmAsync(confirmText)) return;
        await _gateway.DeleteFundPayoutAsync(_connection, payout.Id);
        // Reloading rebuilds the fund lists and totals so the deleted payout disappears from both.
        await LoadFundAsync();
    }

    /// <summary>
    /// Maps the list's SelectedIndex onto `_fundMovements`, which holds because ItemsSource is
    /// built from that list in the same order. The result is null when nothing is selected (-1) or
    /// the index is stale.
    /// </summary>
    private FundMovementRow? SelectedFundMovement() =>
        FundMovementsList.SelectedIndex is >= 0 and var index && index < _fundMovements.Count
            ? _fundMovements[index]
            : null;

    /// <summary>
    /// The delete button is enabled only when the selected row is a payout with a database id above
    /// zero.
    /// </summary>
    private void UpdateFundPayoutActions() =>
        DeleteFundPayoutButton.IsEnabled = SelectedFundMovement() is { IsPayout: true, Id: > 0 };

    /// <summary>
    /// Fund amounts are invoice items whose article_id is -1. Charges are taken from invoices dated
    /// within the period. Movements are the period's payments (fund share only) plus the payouts
    /// passed in.
    /// </summary>
    private void BuildFundDetails(
        DateTime fromDate,
        DateTime toDate,
        IReadOnlyList<JObject> payouts)
    {
        // Invoices with a uid of zero or less are dropped. When several invoices share a uid, only
        // the first is kept.
        var invoiceByUid = _allBuildingInvoices
            .Where(i => Integer(i, "uid") > 0)
            .GroupBy(i => Integer(i, "uid"))
            .ToDictionary(group => group.Key, group => group.First());
        // Only the date part is compared, so an invoice timed late on toDate still counts.
        var periodInvoiceUids = invoiceByUid
            .Where(entry =>
            {
                var date = Date(entry.Value, "date").Date;
                return date >= fromDate && date <= toDate;
            })
            .Select(entry => entry.Key)
            .ToHashSet();

        // One charge row per invoice in the period. Its amount is the sum of quantity × price_out
        // over that invoice's fund items. Rows are ordered newest first, then by descending
        // invoice number.
        _fundCharges = _buildingInvoiceItems
            .Where(item => Integer(item, "article_id") == -1 &&
                           periodInvoiceUids.Contains(Integer(item, "uid")))
            .GroupBy(item => Integer(item, "uid"))
            .Select(group =>
            {
                var invoice = invoiceByUid[group.Key];
                var residentId = Integer(invoice, "client_id");
                return new FundChargeRow(
                    group.Key,
                    Date(invoice, "date").Date,
                    Integer(invoice, "number"),
                    ResidentDisplayName(residentId),
                    group.Sum(item => Decimal(item, "quantity") *
                                       Decimal(item, "price_out")));
            })
            .OrderByDescending(item => item.Date)
            .ThenByDescending(item => item.InvoiceNumber)
            .ToList();

        // Unlike the charges, these sums are not limited to the period, because a payment inside
        // the period may settle an older invoice.
        var invoiceFund = _buildingInvoiceItems
            .Where(item => Integer(item, "uid") > 0 && Integer(item, "article_id") == -1)
            .GroupBy(item => Integer(item, "uid"))
            .ToDictionary(group => group.Key, group => group.Sum(item =>
                Decimal(item, "quantity") * Decimal(item, "price_out")));
        // This is the invoice's full item total across all articles, used as the denominator for
        // the fund share.
        var invoiceGrossFund = _buildingInvoiceItems
            .Where(item => Integer(item, "uid") > 0)
            .GroupBy(item => Integer(item, "uid"))
            .ToDictionary(group => group.Key, group => group.Sum(item =>
                Decimal(item, "quantity") * Decimal(item, "price_out")));
        var movements = new List<FundMovementRow>();

        foreach (var payment in _buildingPayments)
        {
            var payDate = Date(payment, "date").Date;
            if (payDate < fromDate || payDate > toDate) continue;
            var invoiceUid = Integer(payment, "uid");
            var invoiceTotal = invoiceGrossFund.GetValueOrDefault(invoiceUid);
            var invoiceFundPart = invoiceFund.GetValueOrDefault(invoiceUid);
            // Skips payments on invoices with no positive total or no fund item, which also keeps
            // the division below from dividing by zero.
            if (invoiceTotal <= 0 || invoiceFundPart == 0) continue;
            var invoice = invoiceByUid.GetValueOrDefault(invoiceUid);
            var residentId = Integer(payment, "resident_id");
            // When the payment carries no resident, the invoice's client is used instead.
            if (residentId <= 0) residentId = Integer(invoice, "client_id");
            var invoiceNumber = Integer(invoice, "number");
            if (invoiceNumber <= 0) invoiceNumber = Integer(payment, "invoice_number");
            // Only the fund's share of each payment counts. For example, a payment of 600 on an
            // invoice totalling 1200, of which 100 is fund, gives 600 × 100 / 1200 = 50.
            var paidShare = Decimal(payment, "amount") * invoiceFundPart / invoiceTotal;
            movements.Add(new FundMovementRow(
                Integer(payment, "id"), payDate, false,
                invoiceNumber > 0 ? invoiceNumber.ToString(CultureInfo.InvariantCulture) : "—",
                ResidentDisplayName(residentId), paidShare));
        }

        // Payouts go in negative so they subtract. The purpose text falls back to the note when it
        // is blank.
        foreach (var payout in payouts)
        {
            var date = Date(payout, "date").Date;
            var party = Text(payout, "purpose");
            if (string.IsNullOrWhiteSpace(party)) party = Text(payout, "note");
            movements.Add(new FundMovementRow(
                Integer(payout, "id"),
                date,
                true,
                string.IsNullOrWhiteSpace(Text(payout, "document_number")) ? "—" : Text(payout, "document_number"),
                party,
                -Decimal(payout, "amount")));
        }

        // Payments and payouts are merged and ordered by date descending, then by Id descending
        // across both kinds.
        _fundMovements = movements
            .OrderByDescending(item => item.Date)
            .ThenByDescending(item => item.Id)
            .ToList();
    }

    private void RenderFundCharges()
    {
        // The method does nothing while the list control is not yet available.
        if (FundChargesList is null) return;
        FundChargesList.ItemsSource = _fundCharges.Select(item =>
        {
            var row = NewFundChargeRow();
            AddCell(row, item.Date.ToString("dd.MM.yyyy", CultureInfo.CurrentCulture), 0);
            AddCell(row, item.InvoiceNumber.ToString(CultureInfo.InvariantCulture), 1);
            AddCell(row, item.ResidentName, 2);
            AddCell(row, item.Amount.ToString("N2", CultureInfo.CurrentCulture), 3, alignment: TextAlignment.Right);
            return row;
        }).ToList();
    }

    private void RenderFundMovements()
    {
        if (FundMovementsList is null) return;
        FundMovementsList.ItemsSource = _fundMovements.Select(item =>
        {
            var row = NewFundMovementRow();
            // Payouts are coloured with the error brush and payments with the success brush.
            var valueBrush = ThemePalette.Brush(
                WindowRoot,
                item.IsPayout ? "VelriMexErrorBrush" : "VelriMexSuccessBrush");
            AddCell(row, item.Date.ToString("dd.MM.yyyy", CultureInfo.CurrentCulture), 0);
            AddCell(row, item.IsPayout ? T("Исплата", "Payout") : T("Уплата", "Payment"), 1);
            AddCell(row, item.Document, 2);
            AddCell(row, item.PartyOrPurpose, 3);
            AddCell(row, item.Amount.ToString("N2", CultureInfo.CurrentCulture), 4,
                valueBrush, TextAlignment.Right);
            return row;
        }).ToList();
        // Replacing ItemsSource can change the selection, so the delete button state is recomputed
        // here.
        UpdateFundPayoutActions();
    }

    private void UpdateFundSummary()
    {
        // The summary fields are only formatted here; the totals themselves are held in fields.
        if (FundAvailableValueText is null) return;
        var (fromDate, toDate) = SelectedInvoicePeriod();
        FundSummaryPeriodText.Text = $"{fromDate:dd.MM.yyyy} – {toDate:dd.MM.yyyy}";
        FundChargedValueText.Text = _fundCharged.ToString("N2", CultureInfo.CurrentCulture);
        FundPaidValueText.Text = _fundPaid.ToString("N2", CultureInfo.CurrentCulture);
        FundUnpaidValueText.Text = _fundUnpaid.ToString("N2", CultureInfo.CurrentCulture);
        FundPayoutValueText.Text = _fundPayout.ToString("N2", CultureInfo.CurrentCulture);
        FundAvailableValueText.Text = _fundAvailable.ToString("N2", CultureInfo.CurrentCulture);
        // The available amount turns green above zero, red below zero and muted at exactly zero.
        FundAvailableValueText.Foreground = ThemePalette.Brush(WindowRoot, _fundAvailable > 0
            ? "VelriMexSuccessBrush"
            : _fundAvailable < 0 ? "VelriMexErrorBrush" : "VelriMexMutedTextBrush");
    }

    /// <summary>
    /// An unset start date becomes 1900-01-01 and an unset end date becomes 2100-12-31, so the
    /// period is open-ended. If the two dates are reversed they are swapped; for example, 10.05 to
    /// 01.05 becomes 01.05 to 10.05.
    /// </summary>
    private (DateTime From, DateTime To) SelectedInvoicePeriod()
    {
        var fromDate = InvoiceFromDateButton.HasSelectedDate
            ? InvoiceFromDateButton.SelectedDate.Date
            : new DateTime(1900, 1, 1);
        var toDate = InvoiceToDateButton.HasSelectedDate
            ? InvoiceToDateButton.SelectedDate.Date
            : new DateTime(2100, 12, 31);
        return fromDate <= toDate ? (fromDate, toDate) : (toDate, fromDate);
    }

    /// <summary>
    /// Falls back to the id as text when no resident matches, and to an empty string for ids of
    /// zero or less.
    /// </summary>
    private string ResidentDisplayName(int residentId) =>
        _residents.FirstOrDefault(item => item.ID == residentId)?.Display_Name ??
        (residentId > 0 ? residentId.ToString(CultureInfo.InvariantCulture) : string.Empty);


    private async Task LoadSelectedInvoiceItemsAsync()
    {
        // The selected item's id is captured before reloading, so the same item can be reselected
        // after the list is replaced.
        var selectedItemId = _selectedInvoiceItem is null ? 0 : Integer(_selectedInvoiceItem, "id");
        // An invalid list index leaves the previously chosen `_selectedInvoice` in place.
        if (InvoicesList.SelectedIndex is >= 0 and var selectedIndex && selectedIndex < _visibleInvoices.Count)
            _selectedInvoice = _visibleInvoices[selectedIndex];
        if (_selectedInvoice is null)
        {
            _invoiceItems.Clear();
            _selectedInvoiceItem = null;
            RenderInvoiceItems();
            UpdateInvoiceTitles();
            return;
        }
        // Reads the invoice's items ordered by id, leaving out archived rows (archived null or 0).
        var rows = await _gateway.ReadRowsAsync(_connection, "outgoing_invoice_items",
            $"uid = {Integer(_selectedInvoice, "uid")} and (archived is null or archived = 0)", "id");
        _invoiceItems = rows.ToList();
        _selectedInvoiceItem = _invoiceItems.FirstOrDefault(item => Integer(item, "id") == selectedItemId);
        RenderInvoiceItems();
        UpdateInvoiceTitles();
    }

    private void InvoicePrintWindow_ClosedByUser(object sender, EventArgs e)
    {
        // Unsubscribing and clearing the field means the closed window is no longer referenced by
        // this window.
        if (_invoicePrintWindow is null) return;
        _invoicePrintWindow.ClosedByUser -= InvoicePrintWindow_ClosedByUser;
        _invoicePrintWindow = null;
    }

    private void UpdateInvoiceTitles()
    {
        var resident = _invoiceScope == InvoiceScopeResident ? SelectedResident() : null;
        InvoicesTitleText.Text = _invoiceScope == InvoiceScopeBuilding
            ? $"{T("Излезни фактури", "Outgoing invoices")} - {T("сите", "all")}"
            : $"{T("Излезни фактури", "Outgoing invoices")} - {resident?.Display_Name ?? T("станар", "resident")}";
        if (_selectedInvoice is null)
        {
            InvoiceItemsTitleText.Text = T("Ставки во фактура", "Invoice items");
            return;
        }
        var selectedResident = _residents.FirstOrDefault(item => item.ID == Integer(_selectedInvoice, "client_id"));
        var number = Integer(_selectedInvoice, "number");
        // TrimEnd drops the trailing separator when there is no resident name. For example,
        // "Invoice items - 12 - " becomes "Invoice items - 12".
        InvoiceItemsTitleText.Text = $"{T("Ставки во фактура", "Invoice items")} - {number} - {selectedResident?.Display_Name}".TrimEnd(' ', '-');
    }

    private void RenderInvoiceItems()
    {
        if (InvoiceItemsList is null) return;
        InvoiceItemsList.ItemsSource = _invoiceItems.Select(item =>
        {
            var quantity = Decimal(item, "quantity"); var price = Decimal(item, "price_out");
            var articleId = Integer(item, "article_id"); var name = Text(item, "name");
            // The displayed name falls back in order: the item's own name, "Building fund" for
            // article -1, the catalogue article's name, and finally "Item" followed by the article
            // id.
            if (string.IsNullOrWhiteSpace(name)) name = articleId == -1 ? T("Фонд за згради", "Building fund") : Text(FindItem(articleId), "name");
            if (string.IsNullOrWhiteSpace(name)) name = $"{T("Ставка", "Item")} {articleId}";
            var row = NewInvoiceItemRow();
            AddCell(row, name, 0);
            AddCell(row, quantity.ToString("N2", CultureInfo.CurrentCulture), 1, alignment: TextAlignment.Right);
            AddCell(row, price.ToString("N2", CultureInfo.CurrentCulture), 2, alignment: TextAlignment.Right);
            AddCell(row, (quantity * price).ToString("N2", CultureInfo.CurrentCulture), 3, alignment: TextAlignment.Right);
            return row;
        }).ToList();
        // The earlier item is reselected by id. FindIndex returns -1, which clears the selection,
        // when that item is gone.
        InvoiceItemsList.SelectedIndex = _selectedInvoiceItem is null ? -1 : _invoiceItems.FindIndex(item => Integer(item, "id") == Integer(_selectedInvoiceItem, "id"));
        UpdateInvoiceItemActions();
    }

    private JObject? SelectedInvoiceItem() => InvoiceItemsList.SelectedIndex is >= 0 and var index && index < _invoiceItems.Count ? _invoiceItems[index] : null;

    private void UpdateInvoiceItemActions()
    {
        if (AddInvoiceItemButton is null) return;
        // Adding, editing and deleting items are allowed only on draft invoices. Editing and
        // deleting also need a selected item.
        var draft = _selectedInvoice is not null && IsDraftInvoice(_selectedInvoice);
        AddInvoiceItemButton.IsEnabled = draft;
        var selectedItem = draft && _selectedInvoiceItem is not null;
        EditInvoiceItemButton.IsEnabled = selectedItem;
        DeleteInvoiceItemButton.IsEnabled = selectedItem;
    }
}
