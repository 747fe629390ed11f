/*
 * Implements a WinUI view that lists one building's suppliers, material documents or expense
 * documents, depending on the section passed in, and edits them through dialogs. LoadAsync reads
 * suppliers, standard items and non-archived incoming documents through the gateway. In the
 * supplier section it also reads payments and turns fund payouts into extra payment rows. Render,
 * RenderClientRecap, LoadItemsAsync and RenderSupplierDetails turn these cached JObject lists into
 * the observable row collections that the constructor binds. Saves and archives write through the
 * gateway and then reload; material documents open in a separate window that hides the parent
 * until it closes.
 */
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Linq;
using System.Threading.Tasks;
using BrileTra.Infrastructure;
using BrileTra.Services;
using Microsoft.UI.Xaml;
using Microsoft.UI.Xaml.Controls;
using Newtonsoft.Json.Linq;
using root;
using TranslateX;

namespace BrileTra.Views;

public sealed partial class BuildingIncomingDocumentsView : UserControl
{
    private readonly RootGateway _gateway;
    private readonly User_Connection _connection;
    private readonly Managed_Object _building;
    private readonly IncomingDocumentsSection _section;
    private readonly Window _parentWindow;
    /// <summary>
    /// Mirrors _records one to one and in the same order, so SelectedRecord can map the list's
    /// selected index straight back into _records.
    /// </summary>
    private readonly ObservableCollection<IncomingArchiveRow> _rows = new();
    /// <summary>
    /// Mirrors _documentItems by index in the same way, which SelectedItem relies on.
    /// </summary>
    private readonly ObservableCollection<IncomingItemRow> _items = new();
    private readonly ObservableCollection<SupplierDocumentRow> _supplierDocumentRows = new();
    private readonly ObservableCollection<SupplierPaymentRow> _supplierPaymentRows = new();
    private readonly ObservableCollection<ClientDocumentRecapRow> _clientDocumentRecapRows = new();
    /// <summary>
    /// Holds the records shown in RecordsList: the suppliers themselves in the supplier section,
    /// otherwise only the incoming documents whose kind matches this section.
    /// </summary>
    private List<JObject> _records = new();
    private List<JObject> _suppliers = new();
    private List<JObject> _standardItems = new();
    private List<JObject> _documentItems = new();
    /// <summary>
    /// Every non-archived incoming document of the building, of any kind; supplier claims, supplier
    /// details and the supplier-section recap are computed from it.
    /// </summary>
    private List<JObject> _allIncomingDocuments = new();
    /// <summary>
    /// Combines rows from the payments table with rows built from fund payouts; it stays empty
    /// outside the supplier section.
    /// </summary>
    private List<JObject> _incomingDocumentPayments = new();
    private LocalizationService _localization;
    /// <summary>
    /// Guards LoadAsync against starting again while a load is still running.
    /// </summary>
    private bool _busy;
    /// <summary>
    /// Non-null while a material document window is open; at most one such window exists at a time.
    /// </summary>
    private BuildingMaterialDocumentWindow? _materialDocumentWindow;
    /// <summary>
    /// Set by the window's Registered event and read on close to decide whether the lists need
    /// reloading.
    /// </summary>
    private bool _materialDocumentChanged;

    /// <summary>
    /// Binds each observable collection, picks the row template and shows the panels that fit the
    /// section. The details row gets twice the height of the records row for material documents,
    /// equal height for suppliers and no height for expense documents. Data is not read here but on
    /// Loaded.
    /// </summary>
    public BuildingIncomingDocumentsView(LocalizationService localization, RootGateway gateway,
        User_Connection connection, Managed_Object building, IncomingDocumentsSection section, Window parentWindow)
    {
        _localization = localization;
        _gateway = gateway;
        _connection = connection;
        _building = building;
        _section = section;
        _parentWindow = parentWindow;
        InitializeComponent();
        RecordsList.ItemsSource = _rows;
        RecordsList.ItemTemplate = (DataTemplate)Resources[section == IncomingDocumentsSection.Suppliers ? "SupplierRowTemplate" : "DocumentRowTemplate"];
        ItemsList.ItemsSource = _items;
        SupplierDocumentsList.ItemsSource = _supplierDocumentRows;
        SupplierPaymentsList.ItemsSource = _supplierPaymentRows;
        ClientRecapList.ItemsSource = _clientDocumentRecapRows;
        ItemsPanel.Visibility = section == IncomingDocumentsSection.MaterialDocuments ? Visibility.Visible : Visibility.Collapsed;
        SupplierDetailsPanel.Visibility = section == IncomingDocumentsSection.Suppliers ? Visibility.Visible : Visibility.Collapsed;
        SupplierHeaderGrid.Visibility = section == IncomingDocumentsSection.Suppliers ? Visibility.Visible : Visibility.Collapsed;
        DocumentHeaderGrid.Visibility = section == IncomingDocumentsSection.Suppliers ? Visibility.Collapsed : Visibility.Visible;
        RecordsRow.Height = new GridLength(1, GridUnitType.Star);
        DetailsRow.Height = section switch
        {
            IncomingDocumentsSection.MaterialDocuments => new GridLength(2, GridUnitType.Star),
            IncomingDocumentsSection.Suppliers => new GridLength(1, GridUnitType.Star),
            _ => new GridLength(0)
        };
        ApplyLanguage();
        // Every Loaded event starts a reload; if one is already running, _busy makes the new call
        // return at once.
        Loaded += async (_, _) => await LoadAsync();
    }

    /// <summary>
    /// Rows are re-rendered because texts such as the supplier type and the Active status are
    /// translated when each row is built.
    /// </summary>
    public void SetLanguage(LanguageX language) { _localization.SetLanguage(language); ApplyLanguage(); Render(); }

    private async Task LoadAsync()
    {
        // A call made while a load is running returns without doing anything, so a refresh clicked
        // mid-load is dropped rather than queued.
        if (_busy) return; SetBusy(true);
        try
        {
            await _gateway.EnsureFundCacheAsync(_connection);
            // Only active suppliers and non-archived standard items are read, so documents of an
            // archived supplier show the No supplier text in the list and in the recap.
            _suppliers = (await _gateway.ReadRowsAsync(_connection, "managed_object_suppliers", $"object_id={_building.ID} and status='active'", "name,id")).ToList();
            _standardItems = (await _gateway.ReadRowsAsync(_connection, "common_invoice_items", "coalesce(archived,0)=0", "name,id")).ToList();
            // Both document kinds are read in one query, newest first with id as tie-breaker; the
            // section's kind filter is applied in memory below.
            _allIncomingDocuments = (await _gateway.ReadRowsAsync(_connection, "managed_object_incoming_documents",
                $"object_id={_building.ID} and status<>'archived'", "document_date desc,id desc")).ToList();
            _incomingDocumentPayments = _section == IncomingDocumentsSection.Suppliers
                ? (await _gateway.ReadRowsAsync(_connection, "managed_object_incoming_document_payments",
                    $"object_id={_building.ID} and status<>'archived'", "payment_date desc,id desc")).ToList()
                : new List<JObject>();
            if (_section == IncomingDocumentsSection.Suppliers)
            {
                // Each non-archived fund payout whose source_document_id matches a loaded document
                // becomes a payment row for that document's supplier, in that document's currency.
                // For example, a payout of 1200 against document 7 of supplier 3 in EUR adds
                // document_id 7, supplier_id 3, amount 1200 and currency EUR. Payouts that point
                // at archived or unknown documents are skipped.
                foreach (var payout in await _gateway.ReadRowsAsync(_connection, "managed_object_fund_payouts",
                             $"object_id={_building.ID} and coalesce(archived,0)=0", "date desc,id desc"))
                {
                    var document = _allIncomingDocuments.FirstOrDefault(row => Integer(row, "id") == Integer(payout, "source_document_id"));
                    if (document == null) continue;
                    _incomingDocumentPayments.Add(new JObject
                    {
                        ["document_id"] = Integer(document, "id"),
                        ["supplier_id"] = Integer(document, "supplier_id"),
                        ["payment_date"] = payout["date"]?.DeepClone(),
                        ["amount"] = Decimal(payout, "amount"),
                        ["currency"] = Currency(document),
                        ["payment_reference"] = Text(payout, "document_number"),
                        ["note"] = Text(payout, "note")
                    });
                }
                // Payout rows were appended after the already ordered payment rows, so the
                // combined list is sorted again, newest first. Rows without a date sort last as
                // DateTime.MinValue.
                _incomingDocumentPayments = _incomingDocumentPayments.OrderByDescending(row => Date(row, "payment_date")).ToList();
            }
            // In the supplier section _records is the same list object as _suppliers. Otherwise it
            // keeps only documents whose document_kind equals this section's kind, ignoring case.
            _records = _section == IncomingDocumentsSection.Suppliers
                ? _suppliers
                : _allIncomingDocuments.Where(row => Text(row, "document_kind").Equals(DocumentKind, StringComparison.OrdinalIgnoreCase)).ToList();
            // Render restores the selection first, so that LoadItemsAsync and
            // RenderSupplierDetails then work on the record that stays selected.
            Render();
            await LoadItemsAsync();
            RenderSupplierDetails();
            StatusText.Text = F("Записи: {0}", "Records: {0}", _records.Count);
        }
        catch (Exception ex) { StatusText.Text = ex.Message; }
        finally { SetBusy(false); }
    }

    /// <summary>
    /// Rebuilds _rows from _records and keeps the selection by record ID rather than by index, so a
    /// record that moved after a reload stays selected. If the record is gone, FindIndex returns -1
    /// and nothing is selected.
    /// </summary>
    private void Render()
    {
        // The selected record is read before the rows are cleared, since clearing the bound
        // collection empties the list.
        var selected = SelectedRecord();
        var selectedId = selected == null ? 0 : Integer(selected, "id");
        _rows.Clear();
        foreach (var row in _records)
        {
            // Supplier rows carry the computed claim text, and their status is always shown as
            // Active because only active suppliers are loaded.
            if (_section == IncomingDocumentsSection.Suppliers)
                _rows.Add(new IncomingArchiveRow(Integer(row, "id"),
                    LocalSupplierType(Text(row, "supplier_type")), Text(row, "name"),
                    SupplierClaimText(Integer(row, "id")),
                    Text(row, "tax_number"), Text(row, "address"),
                    Text(row, "contact_person"), Text(row, "phone"), Text(row, "email"),
                    Text(row, "bank_account"), Text(row, "note"), T("Активен", "Active")));
            else
            {
                // Document rows look up the supplier name among active suppliers. The trailing
                // empty strings fill the supplier-only columns of the shared row type.
                var supplier = _suppliers.FirstOrDefault(item => Integer(item, "id") == Integer(row, "supplier_id"));
                _rows.Add(new IncomingArchiveRow(Integer(row, "id"), Text(row, "document_number"),
                    supplier == null ? T("Без добавувач", "No supplier") : Text(supplier, "name"),
                    Date(row, "document_date").ToString("d"), Decimal(row, "total_amount").ToString("N2"),
                    "", "", "", "", "", "", ""));
            }
        }
        // The list index equals the index in _records because _rows was built in _records order.
        RecordsList.SelectedIndex = selectedId <= 0 ? -1 : _records.FindIndex(row => Integer(row, "id") == selectedId);
        EmptyText.Text = T("Нема внесени записи.", "No records have been entered.");
        EmptyText.Visibility = _rows.Count == 0 ? Visibility.Visible : Visibility.Collapsed;
        RenderClientRecap();
        UpdateActions();
    }

    /// <summary>
    /// Groups documents by supplier_id and sums total_amount per currency within each group,
    /// joining the sums as in "1,200.00 EUR; 5,000.00 MKD". The supplier section summarises all
    /// documents of the building; the other sections summarise only documents of their own kind.
    /// Suppliers with no match are grouped under the No supplier label.
    /// </summary>
    private void RenderClientRecap()
    {
        _clientDocumentRecapRows.Clear();
        var documents = _section == IncomingDocumentsSection.Suppliers ? _allIncomingDocuments : _records;
        foreach (var group in documents.GroupBy(row => Integer(row, "supplier_id")))
        {
            var supplier = _suppliers.FirstOrDefault(row => Integer(row, "id") == group.Key);
            var clientName = supplier == null ? T("Без добавувач", "No supplier") : Text(supplier, "name");
            // Currency already maps a blank value to MKD and upper-cases the rest, so "eur", "EUR"
            // and an empty value end up in the EUR, EUR and MKD groups.
            var totals = group.GroupBy(Currency, StringComparer.OrdinalIgnoreCase)
                .OrderBy(currencyGroup => currencyGroup.Key)
                .Select(currencyGroup => Money(currencyGroup.Sum(row => Decimal(row, "total_amount")), currencyGroup.Key));
            _clientDocumentRecapRows.Add(new ClientDocumentRecapRow(clientName, group.Count(), string.Join("; ", totals)));
        }
        // The rows are sorted by document count, highest first, then by name ignoring case. The
        // sort runs on a snapshot and the collection is then refilled, because
        // ObservableCollection cannot sort in place.
        var sortedRows = _clientDocumentRecapRows
            .OrderByDescending(row => row.DocumentCount)
            .ThenBy(row => row.ClientName, StringComparer.CurrentCultureIgnoreCase)
            .ToList();
        _clientDocumentRecapRows.Clear();
        foreach (var row in sortedRows)
            _clientDocumentRecapRows.Add(row);
    }

    /// <summary>
    /// Loads the non-archived items of the selected document, ordered by id, and only in the
    /// material section. Otherwise, or with no selection, both item lists are cleared.
    /// </summary>
    private async Task LoadItemsAsync()
    {
        var document = _section == IncomingDocumentsSection.MaterialDocuments ? SelectedRecord() : null;
        if (document == null)
        {
            _items.Clear(); _documentItems.Clear();
            UpdateActions();
            return;
        }
        var rows = await _gateway.ReadRowsAsync(_connection, "managed_object_incoming_document_items",
            $"document_id={Integer(document, "id")} and coalesce(archived,0)=0", "id");
        _items.Clear();
        _documentItems = rows.ToList();
        foreach (var row in _documentItems)
        {
            var qty = Decimal(row, "quantity");
            var price = Decimal(row, "unit_price");
            var taxPercent = Decimal(row, "tax_percent");
            var total = qty * price;
            // unit_price is treated as tax-inclusive: the line total qty × price is split into
            // base and tax by dividing by 1 + rate/100. Example: 2 × 59 at 18% gives a total of
            // 118, a base of 100 and a tax of 18. A zero or negative rate makes the base equal the
            // total.
            var baseAmount = taxPercent <= 0 ? total : total / (1 + taxPercent / 100m);
            _items.Add(new IncomingItemRow(Integer(row, "id"), Text(row, "name"),
                qty.ToString("N2"), Text(row, "unit"), baseAmount.ToString("N2"),
                taxPercent.ToString("N2"), (total - baseAmount).ToString("N2"), total.ToString("N2")));
        }
        UpdateActions();
    }

    /// <summary>
    /// Fills the documents and payments panels for the selected supplier, and only in the supplier
    /// section. For each document, the paid figure is the sum of the payment amounts that reference
    /// that document, and the open figure is the total minus paid, both shown in the document's
    /// currency. Example: a total of 1000 with payments of 300 and 200 shows 500 open.
    /// </summary>
    private void RenderSupplierDetails()
    {
        _supplierDocumentRows.Clear();
        _supplierPaymentRows.Clear();
        var supplier = _section == IncomingDocumentsSection.Suppliers ? SelectedRecord() : null;
        if (supplier == null) return;
        var supplierId = Integer(supplier, "id");
        var documents = _allIncomingDocuments.Where(row => Integer(row, "supplier_id") == supplierId).ToList();
        foreach (var document in documents)
        {
            var paid = _incomingDocumentPayments
                .Where(row => Integer(row, "document_id") == Integer(document, "id"))
                .Sum(row => Decimal(row, "amount"));
            var total = Decimal(document, "total_amount");
            var currency = Currency(document);
            _supplierDocumentRows.Add(new SupplierDocumentRow(Text(document, "document_number"),
                LocalDocumentKind(Text(document, "document_kind")), Date(document, "document_date").ToString("d"),
                Money(total, currency), Money(paid, currency), Money(total - paid, currency)));
        }
        // Lists every payment row of the supplier, whether it came from the payments table or from
        // a fund payout, in the newest-first order set by LoadAsync.
        foreach (var payment in _incomingDocumentPayments.Where(row => Integer(row, "supplier_id") == supplierId))
        {
            // The document number is looked up only among this supplier's documents; if the
            // payment's document is not found, the document column is left empty.
            var reference = documents.FirstOrDefault(row => Integer(row, "id") == Integer(payment, "document_id"));
            _supplierPaymentRows.Add(new SupplierPaymentRow(Date(payment, "payment_date").ToString("d"),
                reference == null ? "" : Text(reference, "document_number"),
                Text(payment, "payment_reference"), Decimal(payment, "amount").ToString("N2"),
                Currency(payment), Text(payment, "note")));
        }
    }

    /// <summary>
    /// Computes what is still owed to a supplier in each currency found in its documents or
    /// payments: document totals minus payment amounts. Example: documents of 1000 MKD and 200 EUR
    /// with one payment of 400 MKD give "200.00 EUR; 600.00 MKD". A supplier with no documents and
    /// no payments shows 0.00 MKD.
    /// </summary>
    private string SupplierClaimText(int supplierId)
    {
        var documents = _allIncomingDocuments.Where(row => Integer(row, "supplier_id") == supplierId);
        var payments = _incomingDocumentPayments.Where(row => Integer(row, "supplier_id") == supplierId);
        var currencies = documents.Select(Currency)
            .Concat(payments.Select(Currency)).Distinct(StringComparer.OrdinalIgnoreCase).OrderBy(value => value).ToList();
        if (currencies.Count == 0) return Money(0, "MKD");
        return string.Join("; ", currencies.Select(currency =>
            Money(documents.Where(row => Currency(row).Equals(currency, StringComparison.OrdinalIgnoreCase)).Sum(row => Decimal(row, "total_amount")) -
                  payments.Where(row => Currency(row).Equals(currency, StringComparison.OrdinalIgnoreCase)).Sum(row => Decimal(row, "amount")), currency)));
    }

    /// <summary>
    /// Builds an editor prefilled from source; when source is null, Text returns empty strings, so
    /// the fields start blank. A blank name is rejected inside the dialog. The method then inserts
    /// or updates the supplier row and reloads everything. Each save sets the status to active and
    /// stamps the updating user and time.
    /// </summary>
    private async Task EditSupplierAsync(JObject? source)
    {
        var type = Combo(T("Тип", "Type"), (T("Правно лице", "Company"), "company"), (T("Физичко лице", "Individual"), "individual"));
        SelectTag(type, Text(source, "supplier_type"), 0);
        var name = Box(T("Назив/име", "Name"), Text(source, "name"));
        var tax = Box(T("Даночен број", "Tax number"), Text(source, "tax_number"));
        var address = Box(T("Адреса", "Address"), Text(source, "address"));
        var contact = Box(T("Контакт лице", "Contact person"), Text(source, "contact_person"));
        var phone = Box(T("Телефон", "Phone"), Text(source, "phone"));
        var email = Box(T("Е-пошта", "Email"), Text(source, "email"));
        var account = Box(T("Сметка", "Account"), Text(source, "bank_account"));
        var note = Box(T("Забелешка", "Note"), Text(source, "note"));
        var panel = Panel(type, name, tax, address, contact, phone, email, account, note);
        // The note field is passed as the Enter field, so pressing Enter there validates and
        // closes the dialog as saved.
        if (!await ShowEditorAsync(source == null ? T("Нов добавувач", "New supplier") : T("Измени добавувач", "Edit supplier"), panel, note,
                () => string.IsNullOrWhiteSpace(name.Text) ? T("Внесете назив или име на добавувачот.", "Enter the supplier name.") : null)) return;
        var values = new Dictionary<string, object?>
        {
            ["object_id"] = _building.ID, ["supplier_type"] = Tag(type), ["name"] = name.Text.Trim(),
            ["tax_number"] = tax.Text.Trim(), ["address"] = address.Text.Trim(), ["contact_person"] = contact.Text.Trim(),
            ["phone"] = phone.Text.Trim(), ["email"] = email.Text.Trim(), ["bank_account"] = account.Text.Trim(),
            ["note"] = note.Text.Trim(), ["status"] = "active", ["updated_user_id"] = _connection.User.ID, ["updated_time"] = DateTime.Now
        };
        if (source == null)
        {
            // Creation stamps are added only for new rows, so an update never overwrites them.
            values["created_user_id"] = _connection.User.ID; values["created_time"] = DateTime.Now;
            await _gateway.InsertAsync(_connection, "managed_object_suppliers", values);
        }
        else await _gateway.UpdateAsync(_connection, "managed_object_suppliers", Integer(source, "id"), values);
        await LoadAsync();
    }

    /// <summary>
    /// Reached for sections other than suppliers and material documents, since the buttons send
    /// those elsewhere. Fields are prefilled from source, and missing dates default to today.
    /// </summary>
    private async Task EditDocumentAsync(JObject? source)
    {
        var supplier = new ComboBox { Header = T("Добавувач", "Supplier"), MinWidth = 420, DisplayMemberPath = "Label" };
        foreach (var row in _suppliers) supplier.Items.Add(new Choice(Integer(row, "id"), Text(row, "name")));
        // Math.Max(0, …) selects the first supplier when the document has no supplier or its
        // supplier is no longer among the active ones.
        supplier.SelectedIndex = Math.Max(0, _suppliers.FindIndex(row => Integer(row, "id") == Integer(source, "supplier_id")));
        var number = Box(T("Број на документ", "Document number"), Text(source, "document_number"));
        var date = DateBox(T("Датум на документ", "Document date"), DateOrToday(source, "document_date"));
        var from = DateBox(T("Период од", "Period from"), DateOrToday(source, "service_period_from"));
        var to = DateBox(T("Период до", "Period to"), DateOrToday(source, "service_period_to"));
        var due = DateBox(T("Рок за плаќање", "Due date"), DateOrToday(source, "due_date"));
        var standardItem = new ComboBox { Header = T("Стандардна ставка", "Standard item"), MinWidth = 420, DisplayMemberPath = "Label" };
        foreach (var item in _standardItems)
            standardItem.Items.Add(new Choice(Integer(item, "id"), Text(item, "name")));
        // As with the supplier box, a document with no matching standard item gets the first item
        // preselected.
        standardItem.SelectedIndex = Math.Max(0, _standardItems.FindIndex(item => Integer(item, "id") == Integer(source, "standard_item_id")));
        var amount = Number(T("Вкупен износ", "Total amount"), Decimal(source, "total_amount"));
        var tax = Number(T("ДДВ", "Tax amount"), Decimal(source, "tax_amount"));
        var currency = Box(T("Валута", "Currency"), string.IsNullOrWhiteSpace(Text(source, "currency")) ? "MKD" : Text(source, "currency"));
        var description = Box(T("Опис", "Description"), Text(source, "description"));
        var attachment = Box(T("Прилог/референца до документ", "Attachment/document reference"), Text(source, "attachment_reference"));
        // The service period and the standard item are shown only in the expense section and are
        // saved as null in any other section.
        to.Visibility = standardItem.Visibility = from.Visibility = _section == IncomingDocumentsSection.ExpenseDocuments ? Visibility.Visible : Visibility.Collapsed;
        var panel = Panel(supplier, number, date, from, to, due, standardItem, amount, tax, currency, description, attachment);
        // This dialog has no validator, so these checks run after it closes. Cancelling, having no
        // supplier selected or leaving the number blank returns without saving.
        if (!await ShowEditorAsync(source == null ? T("Нов влезен документ", "New incoming document") : T("Измени влезен документ", "Edit incoming document"), panel) ||
            supplier.SelectedItem is not Choice choice || string.IsNullOrWhiteSpace(number.Text)) return;
        // An expense document must have a standard item; the message appears in the status text,
        // and the dialog has already closed.
        if (_section == IncomingDocumentsSection.ExpenseDocuments && standardItem.SelectedItem is not Choice)
        {
            StatusText.Text = T("Изберете стандардна ставка.", "Select a standard item.");
            return;
        }
        // Dates are stored as date-only values. The currency is trimmed and upper-cased so it
        // groups the same way as Currency. total_amount and tax_amount are stored as entered and
        // are not derived from each other.
        var values = new Dictionary<string, object?>
        {
            ["object_id"] = _building.ID, ["supplier_id"] = choice.Id, ["document_kind"] = DocumentKind,
            ["document_number"] = number.Text.Trim(), ["document_date"] = date.Date?.DateTime.Date ?? DateTime.Today,
            ["service_period_from"] = _section == IncomingDocumentsSection.ExpenseDocuments ? from.Date?.DateTime.Date : null,
            ["service_period_to"] = _section == IncomingDocumentsSection.ExpenseDocuments ? to.Date?.DateTime.Date : null,
            ["due_date"] = due.Date?.DateTime.Date,
            ["standard_item_id"] = _section == IncomingDocumentsSection.ExpenseDocuments
                ? (standardItem.SelectedItem as Choice)?.Id
                : null,
            ["total_amount"] = Amount(amount), ["tax_amount"] = Amount(tax),
            ["currency"] = currency.Text.Trim().ToUpperInvariant(), ["description"] = description.Text.Trim(),
            ["attachment_reference"] = attachment.Text.Trim(), ["status"] = "active", ["updated_user_id"] = _connection.User.ID, ["updated_time"] = DateTime.Now
        };
        if (source == null)
        {
            values["created_user_id"] = _connection.User.ID; values["created_time"] = DateTime.Now;
            await _gateway.InsertAsync(_connection, "managed_object_incoming_documents", values);
        }
        else await _gateway.UpdateAsync(_connection, "managed_object_incoming_documents", Integer(source, "id"), values);
        await LoadAsync();
    }

    /// <summary>
    /// Adds or edits an item of the selected material document. New items default to a quantity of
    /// 1, and a blank name returns without saving. Afterwards only the items are reloaded, not the
    /// document list.
    /// </summary>
    private async Task EditItemAsync(JObject? source)
    {
        var document = SelectedRecord();
        if (document == null) return;
        var name = Box(T("Назив на ставка", "Item name"), Text(source, "name"));
        var qty = Number(T("Количина", "Quantity"), source == null ? 1 : Decimal(source, "quantity"));
        var unit = Box(T("Единица", "Unit"), Text(source, "unit"));
        var price = Number(T("Единечна цена", "Unit price"), Decimal(source, "unit_price"));
        var tax = Number(T("ДДВ %", "Tax %"), Decimal(source, "tax_percent"));
        var note = Box(T("Забелешка", "Note"), Text(source, "note"));
        if (!await ShowEditorAsync(source == null ? T("Нова материјална ставка", "New material item") : T("Измени материјална ставка", "Edit material item"),
                Panel(name, qty, unit, price, tax, note)) || string.IsNullOrWhiteSpace(name.Text)) return;
        var values = new Dictionary<string, object?>
        {
            ["document_id"] = Integer(document, "id"), ["object_id"] = _building.ID, ["name"] = name.Text.Trim(),
            ["quantity"] = Amount(qty), ["unit"] = unit.Text.Trim(), ["unit_price"] = Amount(price),
            ["tax_percent"] = Amount(tax), ["note"] = note.Text.Trim(), ["updated_user_id"] = _connection.User.ID,
            ["updated_time"] = DateTime.Now
        };
        if (source == null)
        {
            values["created_user_id"] = _connection.User.ID; values["created_time"] = DateTime.Now;
            await _gateway.InsertAsync(_connection, "managed_object_incoming_document_items", values);
        }
        else await _gateway.UpdateAsync(_connection, "managed_object_incoming_document_items", Integer(source, "id"), values);
        await LoadItemsAsync();
    }

    /// <summary>
    /// Archives by setting the status to archived, with user and time, in the table of the current
    /// section. LoadAsync then drops the row, because its queries exclude archived rows.
    /// </summary>
    private async Task ArchiveSelectedAsync()
    {
        var source = SelectedRecord();
        if (source == null || !await ConfirmAsync(T("Да се архивира избраниот запис?", "Archive the selected record?"))) return;
        var table = _section == IncomingDocumentsSection.Suppliers ? "managed_object_suppliers" : "managed_object_incoming_documents";
        await _gateway.UpdateAsync(_connection, table, Integer(source, "id"), new Dictionary<string, object?>
        { ["status"] = "archived", ["archived_user_id"] = _connection.User.ID, ["archived_time"] = DateTime.Now });
        await LoadAsync();
    }

    /// <summary>
    /// Items use an archived flag rather than a status, which matches the coalesce(archived,0)=0
    /// filter in LoadItemsAsync.
    /// </summary>
    private async Task ArchiveSelectedItemAsync()
    {
        var item = SelectedItem();
        if (item == null || !await ConfirmAsync(T("Да се архивира ставката?", "Archive the item?"))) return;
        await _gateway.UpdateAsync(_connection, "managed_object_incoming_document_items", Integer(item, "id"), new Dictionary<string, object?>
        { ["archived"] = 1, ["archived_user_id"] = _connection.User.ID, ["archived_time"] = DateTime.Now });
        await LoadItemsAsync();
    }

    /// <summary>
    /// At most one material window exists: a second request only activates the open window, even if
    /// a different document was asked for. The window gets its own LocalizationService set to the
    /// current language, so a later language change in this view does not reach it. The parent
    /// window stays hidden until the material window closes.
    /// </summary>
    private void OpenMaterialDocumentWindow(JObject? source)
    {
        if (_materialDocumentWindow != null) { _materialDocumentWindow.Activate(); return; }
        var language = new LocalizationService();
        language.SetLanguage(_localization.CurrentLanguage);
        // Reset here so that only registrations made in this window instance can trigger a reload.
        _materialDocumentChanged = false;
        _materialDocumentWindow = new BuildingMaterialDocumentWindow(language, _gateway, _connection, _building, source);
        _materialDocumentWindow.Registered += MaterialDocumentWindow_Registered;
        _materialDocumentWindow.Closed += MaterialDocumentWindow_Closed;
        _parentWindow.AppWindow.Hide();
        _materialDocumentWindow.Activate();
    }

    private void MaterialDocumentWindow_Registered(object? sender, EventArgs e) => _materialDocumentChanged = true;

    /// <summary>
    /// Unsubscribes and clears the field so that the next open creates a new window. It then shows
    /// and activates the parent again and reloads only if the window reported a registration.
    /// </summary>
    private async void MaterialDocumentWindow_Closed(object sender, WindowEventArgs args)
    {
        if (_materialDocumentWindow != null)
        {
            _materialDocumentWindow.Registered -= MaterialDocumentWindow_Registered;
            _materialDocumentWindow.Closed -= MaterialDocumentWindow_Closed;
            _materialDocumentWindow = null;
        }
        _parentWindow.AppWindow.Show();
        _parentWindow.Activate();
        if (_materialDocumentChanged)
            await LoadAsync();
        _materialDocumentChanged = false;
    }

    /// <summary>
    /// Sets the flow direction and all visible texts for the current language. Title, subtitle and
    /// legal note depend on the section, with the expense texts as the default case. Only the
    /// header set that the constructor made visible for the section is filled, while item,
    /// supplier-detail and recap headers are always set.
    /// </summary>
    private void ApplyLanguage()
    {
        ViewRoot.FlowDirection = _localization.IsRightToLeft ? FlowDirection.RightToLeft : FlowDirection.LeftToRight;
        (TitleText.Text, SubtitleText.Text, LegalBasisText.Text) = _section switch
        {
            IncomingDocumentsSection.Suppliers => (T("Добавувачи", "Suppliers"), T("Регистар на добавувачи што издаваат документи за оваа зграда.", "Suppliers issuing documents for this building."),
                T("Законот за домување и Правилникот за проектирање не пропишуваат посебен регистар на добавувачи ниту задолжителни полиња за него. Називот се бара како минимална идентификација, а другите податоци овозможуваат проверлива врска со договорите, сметководствените исправи и достасаните обврски од членовите 19 став (1) точка 7, 32, 50 и 53 од Законот за домување.",
                    "The Housing Law and Design Rulebook prescribe neither a separate supplier register nor mandatory fields for it. A name is required as minimum identification; the remaining data supports a verifiable link to contracts, accounting records and due obligations under Housing Law Art. 19(1)(7), Arts. 32, 50 and 53.")),
            IncomingDocumentsSection.MaterialDocuments => (T("Материјални документи", "Material documents"), T("Прием и архива на материјали за одржување на зградата.", "Receipt and archive of building maintenance materials."),
                T("Материјалниот документ ја чува набавката и артиклите како проверлива сметководствена исправа за зградата согласно член 19 став (1) точка 7, член 32 и член 53 од Законот за домување.",
                    "The material document preserves the purchase and articles as verifiable accounting evidence for the building under Housing Law Art. 19(1)(7), Arts. 32 and 53.")),
            _ => (T("Расходни документи", "Expense documents"), T("Сметки и други расходни документи поврзани со стандардна ставка и период.", "Bills and other expense documents linked to a standard item and period."),
                T("За ставка означена „потребен документ“, при подготовката на фактурите се проверува дали за истиот месец е евидентиран расходен документ. Документацијата останува достапна за увид согласно член 32.", "For an item marked document-required, invoice preparation checks whether an expense document is recorded for the same month. The documentation remains available for inspection under Art. 32."))
        };
        if (_section == IncomingDocumentsSection.Suppliers)
        {
            SupplierTypeHeaderText.Text = T("Тип", "Type");
            SupplierNameHeaderText.Text = T("Назив", "Name");
            SupplierClaimHeaderText.Text = T("Побарува", "Claim");
            SupplierTaxHeaderText.Text = T("Даночен број", "Tax number");
            SupplierAddressHeaderText.Text = T("Адреса", "Address");
            SupplierContactHeaderText.Text = T("Контакт лице", "Contact person");
            SupplierPhoneHeaderText.Text = T("Телефон", "Phone");
            SupplierEmailHeaderText.Text = T("Е-пошта", "Email");
            SupplierAccountHeaderText.Text = T("Сметка", "Account");
            SupplierNoteHeaderText.Text = T("Забелешка", "Note");
            SupplierStatusHeaderText.Text = T("Статус", "Status");
        }
        else
        {
            PrimaryHeaderText.Text = T("Број", "Number");
            SecondaryHeaderText.Text = T("Добавувач", "Supplier");
            DateHeaderText.Text = T("Датум", "Date");
            AmountHeaderText.Text = T("Износ", "Amount");
        }
        ItemsTitleText.Text = T("Ставки во материјален документ", "Material document items");
        ItemNameHeaderText.Text = T("Ставка", "Item");
        ItemQuantityHeaderText.Text = T("Количина", "Quantity");
        ItemUnitHeaderText.Text = T("Единица", "Unit");
        ItemBaseHeaderText.Text = T("Основа", "Base");
        ItemTaxHeaderText.Text = T("ДДВ %", "VAT %");
        ItemTaxAmountHeaderText.Text = T("ДДВ", "VAT");
        ItemAmountHeaderText.Text = T("Вкупно", "Total");
        SupplierDocumentsTitleText.Text = T("Документи", "Documents");
        SupplierPaymentsTitleText.Text = T("Исплати", "Payments");
        SupplierDocumentNumberHeaderText.Text = T("Број", "Number");
        SupplierDocumentKindHeaderText.Text = T("Вид", "Kind");
        SupplierDocumentDateHeaderText.Text = T("Датум", "Date");
        SupplierDocumentTotalHeaderText.Text = T("Износ", "Total");
        SupplierDocumentPaidHeaderText.Text = T("Исплатено", "Paid");
        SupplierDocumentOpenHeaderText.Text = T("Побарува", "Claim");
        SupplierPaymentDateHeaderText.Text = T("Датум", "Date");
        SupplierPaymentDocumentHeaderText.Text = T("Документ", "Document");
        SupplierPaymentReferenceHeaderText.Text = T("Референца", "Reference");
        SupplierPaymentAmountHeaderText.Text = T("Износ", "Amount");
        SupplierPaymentCurrencyHeaderText.Text = T("Валута", "Currency");
        SupplierPaymentNoteHeaderText.Text = T("Забелешка", "Note");
        ClientRecapTitleText.Text = T("Рекапитулар по клиенти", "Client document recap");
        ClientRecapClientHeaderText.Text = T("Клиент", "Client");
        ClientRecapDocumentsHeaderText.Text = T("Док.", "Docs");
        ClientRecapTotalHeaderText.Text = T("Вкупно", "Total");
        // Buttons show icons, so their labels go into tooltips.
        SetTip(AddButton, T("Нов запис", "New record")); SetTip(EditButton, T("Измени", "Edit"));
        SetTip(ArchiveButton, T("Архивирај", "Archive"));
        SetTip(RefreshButton, T("Освежи", "Refresh"));
        SetTip(AddItemButton, T("Нова ставка", "New item")); SetTip(EditItemButton, T("Измени ставка", "Edit item"));
        SetTip(ArchiveItemButton, T("Архивирај ставка", "Archive item"));
    }

    /// <summary>
    /// Edit, Archive and Add item need a selected record; Edit item and Archive item also need a
    /// selected item.
    /// </summary>
    private void UpdateActions()
    {
        var hasRecord = SelectedRecord() != null;
        EditButton.IsEnabled = ArchiveButton.IsEnabled = hasRecord;
        AddItemButton.IsEnabled = hasRecord;
        EditItemButton.IsEnabled = ArchiveItemButton.IsEnabled = hasRecord && SelectedItem() != null;
    }

    /// <summary>
    /// Both selectors index into the cached lists and return null for -1 or an out-of-range index.
    /// </summary>
    private JObject? SelectedRecord() => RecordsList.SelectedIndex >= 0 && RecordsList.SelectedIndex < _records.Count ? _records[RecordsList.SelectedIndex] : null;
    private JObject? SelectedItem() => ItemsList.SelectedIndex >= 0 && ItemsList.SelectedIndex < _documentItems.Count ? _documentItems[ItemsList.SelectedIndex] : null;
    /// <summary>
    /// The section is turned into the stored document_kind value, used both to filter records and
    /// to save new documents; every section other than material maps to expense.
    /// </summary>
    private string DocumentKind => _section == IncomingDocumentsSection.MaterialDocuments ? "material" : "expense";
    /// <summary>
    /// While busy, RecordsList is disabled, so the user cannot change the selection during a load.
    /// </summary>
    private void SetBusy(bool value) { _busy = value; BusyRing.IsActive = value; BusyRing.Visibility = value ? Visibility.Visible : Visibility.Collapsed; RecordsList.IsEnabled = !value; }
    private string LocalSupplierType(string value) => value.Equals("individual", StringComparison.OrdinalIgnoreCase) ? T("Физичко лице", "Individual") : T("Правно лице", "Company");
    private string LocalDocumentKind(string value) => value.Equals("material", StringComparison.OrdinalIgnoreCase) ? T("Материјален", "Material") : T("Расходен", "Expense");

    /// <summary>
    /// A blank currency counts as MKD and other values are upper-cased, so grouping and comparison
    /// always see one spelling.
    /// </summary>
    private static string Currency(JObject row)
        => string.IsNullOrWhiteSpace(Text(row, "currency")) ? "MKD" : Text(row, "currency").ToUpperInvariant();

    private static string Money(decimal value, string currency) => $"{value:N2} {currency}";
    private static TextBox Box(string header, string text) => new() { Header = header, Text = text, MinWidth = 420 };
    /// <summary>
    /// The box starts at the stored value converted to double, with a minimum of 0 and no spin
    /// buttons.
    /// </summary>
    private static NumberBox Number(string header, decimal value) => new() { Header = header, Value = (double)value, Minimum = 0, SpinButtonPlacementMode = NumberBoxSpinButtonPlacementMode.Hidden, MinWidth = 420 };
    // A cleared NumberBox reports NaN, which is stored as 0.
    private static decimal Amount(NumberBox box) => double.IsNaN(box.Value) ? 0m : (decimal)box.Value;
    /// <summary>
    /// The picker is seeded with a DateTimeOffset built from the given date.
    /// </summary>
    private static CalendarDatePicker DateBox(string header, DateTime value) => new() { Header = header, Date = new DateTimeOffset(value), MinWidth = 420 };
    /// <summary>
    /// Each option keeps its stored value in Tag, which Tag() later reads back.
    /// </summary>
    private static ComboBox Combo(string header, params (string Text, string Tag)[] values)
    {
        var box = new ComboBox { Header = header, MinWidth = 420 };
        foreach (var value in values) box.Items.Add(new ComboBoxItem { Content = value.Text, Tag = value.Tag });
        return box;
    }
    private static StackPanel Panel(params UIElement[] controls)
    {
        var panel = new StackPanel { Spacing = 10, MinWidth = 420 };
        foreach (var control in controls) panel.Children.Add(control);
        return panel;
    }
    /// <summary>
    /// Shows the content in a scrolling ContentDialog with Save and Cancel and returns true when
    /// the user saves with the button or with Enter. A collapsed validation TextBlock is placed at
    /// the top of StackPanel content, and the validator runs on Save; a returned message is shown
    /// and cancels the click. With enterSubmitField, Enter moves focus to the next control, and on
    /// that field or on the last control it submits.
    /// </summary>
    private async Task<bool> ShowEditorAsync(string title, UIElement content, Control? enterSubmitField = null, Func<string?>? validate = null)
    {
        var validationMessage = new TextBlock
        {
            TextWrapping = TextWrapping.Wrap,
            Visibility = Visibility.Collapsed
        };
        if (content is StackPanel panel)
            panel.Children.Insert(0, validationMessage);

        bool ValidateInput()
        {
            var message = validate?.Invoke();
            validationMessage.Text = message ?? string.Empty;
            validationMessage.Visibility = string.IsNullOrEmpty(message) ? Visibility.Collapsed : Visibility.Visible;
            return string.IsNullOrEmpty(message);
        }

        var dialog = new ContentDialog
        {
            XamlRoot = XamlRoot, Title = title,
            Content = new ScrollViewer { Content = content, MaxHeight = 560, Padding = new Thickness(0, 0, 18, 0), HorizontalScrollBarVisibility = ScrollBarVisibility.Disabled, HorizontalScrollMode = ScrollMode.Disabled },
            PrimaryButtonText = T("Зачувај", "Save"), CloseButtonText = T("Откажи", "Cancel"),
            DefaultButton = enterSubmitField == null ? ContentDialogButton.Primary : ContentDialogButton.None
        };
        dialog.PrimaryButtonClick += (_, args) =>
        {
            if (!ValidateInput()) args.Cancel = true;
        };

        // Records an Enter submit, because Hide makes ShowAsync return None rather than Primary.
        // The flag also blocks a second submit.
        var enterSubmitted = false;
        Microsoft.UI.Xaml.Input.KeyEventHandler? keyDown = null;
        // Captured once, before the dialog opens: only controls visible and enabled at this point
        // take part in Enter navigation. The inserted TextBlock is not a Control and is left out.
        var enterControls = content is StackPanel editorPanel
            ? editorPanel.Children.OfType<Control>().Where(control => control.Visibility == Visibility.Visible && control.IsEnabled).ToArray()
            : Array.Empty<Control>();
        if (enterSubmitField != null && enterControls.Length > 0)
        {
            keyDown = (sender, args) =>
            {
                if (args.Key != global::Windows.System.VirtualKey.Enter || sender is not Control control) return;
                args.Handled = true;
                // index is -1 when the sender is not among the captured controls; such a control
                // submits only if it is the Enter field and otherwise ignores Enter.
                var index = Array.IndexOf(enterControls, control);
                if (ReferenceEquals(control, enterSubmitField) || index == enterControls.Length - 1)
                {
                    if (!enterSubmitted && ValidateInput())
                    {
                        enterSubmitted = true;
                        dialog.Hide();
                    }
                    return;
                }
                if (index < 0) return;
                // Earlier returns have removed the last index and -1, so index + 1 is always in
                // range here.
                var next = (UIElement)enterControls[index + 1];
                next.Focus(FocusState.Programmatic);
                if (next is TextBox textBox) textBox.SelectAll();
            };
            foreach (var control in enterControls) control.KeyDown += keyDown;
        }

        var result = await dialog.ShowAsync();
        // The Enter handlers are detached from every captured control once the dialog has closed.
        if (keyDown != null)
            foreach (var control in enterControls) control.KeyDown -= keyDown;
        // Returns true for a Save click and for an Enter submit; Cancel and closing the dialog
        // return false.
        return enterSubmitted || result == ContentDialogResult.Primary;
    }
    /// <summary>
    /// No is the default button, so pressing Enter does not confirm an archive.
    /// </summary>
    private async Task<bool> ConfirmAsync(string text) => await new ContentDialog
    {
        XamlRoot = XamlRoot, Title = T("Потврда", "Confirmation"), Content = text,
        PrimaryButtonText = T("Да", "Yes"), CloseButtonText = T("Не", "No"), DefaultButton = ContentDialogButton.Close
    }.ShowAsync() == ContentDialogResult.Primary;
    /// <summary>
    /// Selects the item whose Tag equals value, ignoring case; Math.Max turns a missing match,
    /// including an empty value, into index 0, the first item.
    /// </summary>
    private static void SelectTag(ComboBox box, string value, int fallback)
    {
        box.SelectedIndex = Math.Max(0, box.Items.Cast<ComboBoxItem>().ToList().FindIndex(item => string.Equals(item.Tag?.ToString(), value, StringComparison.OrdinalIgnoreCase)));
        if (box.SelectedIndex < 0) box.SelectedIndex = fallback;
    }
    private static string Tag(ComboBox box) => (box.SelectedItem as ComboBoxItem)?.Tag?.ToString() ?? "";
    private static void SetTip(FrameworkElement element, string text) => ToolTipService.SetToolTip(element, text);
    /// <summary>
    /// These readers return 0, an empty string, DateTime.MinValue or today for a null row or a
    /// missing field, so callers need no null checks, and an ID of 0 stands for none.
    /// </summary>
    private static int Integer(JObject? row, string name) => row?.Value<int?>(name) ?? 0;
    private static decimal Decimal(JObject? row, string name) => row?.Value<decimal?>(name) ?? 0;
    private static string Text(JObject? row, string name) => row?.Value<string>(name) ?? "";
    private static DateTime Date(JObject? row, string name) => row?.Value<DateTime?>(name) ?? DateTime.MinValue;
    private static DateTime DateOrToday(JObject? row, string name) => row?.Value<DateTime?>(name) ?? DateTime.Today;
    /// <summary>
    /// T and F pass both the mk and en texts to the localization service, which returns the one for
    /// the current language.
    /// </summary>
    private string T(string mk, string en) => _localization.Translate(mk, en);
    private string F(string mk, string en, params object[] args) => _localization.Format(mk, en, args);
    /// <summary>
    /// Add, Edit and double-tap route the same way: suppliers to the supplier editor, material
    /// documents to the separate window and other sections to the document editor.
    /// </summary>
    private async void AddButton_Click(object sender, RoutedEventArgs e) { if (_section == IncomingDocumentsSection.Suppliers) await EditSupplierAsync(null); else if (_section == IncomingDocumentsSection.MaterialDocuments) OpenMaterialDocumentWindow(null); else await EditDocumentAsync(null); }
    private async void EditButton_Click(object sender, RoutedEventArgs e) { var source = SelectedRecord(); if (source == null) return; if (_section == IncomingDocumentsSection.Suppliers) await EditSupplierAsync(source); else if (_section == IncomingDocumentsSection.MaterialDocuments) OpenMaterialDocumentWindow(source); else await EditDocumentAsync(source); }
    private async void ArchiveButton_Click(object sender, RoutedEventArgs e) => await ArchiveSelectedAsync();
    private async void RefreshButton_Click(object sender, RoutedEventArgs e) => await LoadAsync();
    /// <summary>
    /// A new record selection reloads the items and supplier details for that record.
    /// </summary>
    private async void RecordsList_SelectionChanged(object sender, SelectionChangedEventArgs e) { await LoadItemsAsync(); RenderSupplierDetails(); UpdateActions(); }
    private async void RecordsList_DoubleTapped(object sender, Microsoft.UI.Xaml.Input.DoubleTappedRoutedEventArgs e) { var source = SelectedRecord(); if (source == null) return; if (_section == IncomingDocumentsSection.Suppliers) await EditSupplierAsync(source); else if (_section == IncomingDocumentsSection.MaterialDocuments) OpenMaterialDocumentWindow(source); else await EditDocumentAsync(source); }
    private void ItemsList_SelectionChanged(object sender, SelectionChangedEventArgs e) => UpdateActions();
    /// <summary>
    /// With no item selected, SelectedItem is null, so a double-tap opens the editor for a new
    /// item.
    /// </summary>
    private async void ItemsList_DoubleTapped(object sender, Microsoft.UI.Xaml.Input.DoubleTappedRoutedEventArgs e) => await EditItemAsync(SelectedItem());
    private async void AddItemButton_Click(object sender, RoutedEventArgs e) => await EditItemAsync(null);
    private async void EditItemButton_Click(object sender, RoutedEventArgs e) => await EditItemAsync(SelectedItem());
    private async void ArchiveItemButton_Click(object sender, RoutedEventArgs e) => await ArchiveSelectedItemAsync();
}
