using System.Globalization;
using BrileTra.Infrastructure;
using BrileTra.Services;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using root;

namespace BrileTra.Views;

/// <summary>
/// Suppliers, party combo boxes and the view state that the expense and personal-item actions
/// share with the panel on screen.
/// </summary>
public sealed partial class BillingView
{
    // The action controls of the entrance panel on screen (set by RenderDetails).
    Button addStandard = null!, addExpense = null!, deleteExpense = null!;
    ListView oneOffList = null!;
    bool _expenseActionRunning;

    // The personal-item panel on screen (set by CreatePersonalItemsPanel).
    JObject entrance = new();
    HashSet<int> unitIds = new();
    IReadOnlyList<JObject> invoices = Array.Empty<JObject>();
    ListView personalList = null!;
    Button add = null!, delete = null!;
    bool personalActionRunning;

    /// <summary>The month's expense documents, as the standard-document choice names them.</summary>
    IReadOnlyList<JObject> _documents => _expenseDocuments;
    IReadOnlyList<JObject> _standardMaps => _standardItemMaps;
    IReadOnlyList<JObject> _suppliers = Array.Empty<JObject>();

    /// <summary>Combo boxes that list parties by id, with the ids in their item order.</summary>
    readonly Dictionary<ComboBox, List<int>> _autoPartyCombos = new();
    Flyout? _autoFlyout;
    int _objectId;
    readonly int _userId;
    int expenseSeriesId;
    DateTime expenseMonth;

    /// <summary>A labelled field.</summary>
    static FrameworkElement Txt(string label, FrameworkElement field)
    {
        var panel = new StackPanel { Spacing = 2 };
        panel.Children.Add(new TextBlock { Text = label, FontSize = 12 });
        panel.Children.Add(field);
        return panel;
    }

    /// <summary>Editors for the lines of a document being edited.</summary>
    void RenderExpenseCommodityEditor(Panel panel, JArray items, JObject? document, List<Action> readers)
    {
        if (panel is StackPanel stack && document?["items"] is JArray lines) AddExpenseItemEditors(stack, lines, readers);
    }

    /// <summary>The catalogue's one-off expense item, else its first active item.</summary>
    static int? DefaultExpenseItemId(JArray items)
    {
        var active = items.OfType<JObject>().Where(item => I(item, "archived") == 0 && I(item, "id") > 0).ToList();
        var chosen = active.FirstOrDefault(item => S(item, "name") == "Еднократни трошоци") ?? active.FirstOrDefault();
        return chosen is null ? null : I(chosen, "id");
    }

    static bool IsSaveOk(JObject result) => result.Value<bool?>("success") == true;

    /// <summary>Keeps the number typed for a new document of the kind, for the next one.</summary>
    void PersistInvoiceNumberFallback(string kind, string number)
        => _ = SaveSettingAsync($"velrimex.billing.number_fallback.{kind}", number);

    /// <summary>
    /// Stores a party used on a document as an account item of the company for the unit, unless
    /// one already matches.
    /// </summary>
    async Task SaveCompanyAccountItemAsync(string kind, Func<JObject, bool> matches, Func<JObject?, JObject> item, int unitId)
    {
        var key = $"velrimex.billing.account_item.{kind}.{unitId}";
        var rows = await _gateway.ReadRowsAsync(_connection, "my_settings", "key0='" + key + "'");
        var list = rows.Count == 0 ? new JArray() : JToken.Parse(S(rows[0], "value")) as JArray ?? new JArray();
        if (list.OfType<JObject>().Any(matches)) return;
        list.Add(item(null));
        await SaveSettingAsync(key, list.ToString(Formatting.None));
    }

    async Task SaveSettingAsync(string key, string value)
    {
        var rows = await _gateway.ReadRowsAsync(_connection, "my_settings", "key0='" + key.Replace("'", "''") + "'");
        if (rows.Count == 0) await _gateway.InsertAsync(_connection, "my_settings", new Dictionary<string, object?> { ["section"] = "velrimex.billing", ["key0"] = key, ["value"] = value });
        else await _gateway.UpdateAsync(_connection, "my_settings", I(rows[0], "id"), new Dictionary<string, object?> { ["value"] = value });
    }

    /// <summary>Shows the month of the period in the selector and loads it.</summary>
    void SetPeriodPickerDate(DateTime period)
    {
        _period = new DateTime(period.Year, period.Month, 1);
        RefreshTexts();
        QueueMonthReload();
    }

    static string SupplierOptionText(JObject party)
        => string.Join(" • ", new[] { S(party, "name"), S(party, "tax_number") }.Where(value => value.Length > 0));

    bool AutoEditCombo(DependencyObject element) => element is ComboBox combo && _autoPartyCombos.ContainsKey(combo);

    /// <summary>Refills a party combo box from its id list, keeping the selected position.</summary>
    void ApplyPartyChanges(ComboBox combo, bool keepSelection)
    {
        if (!_autoPartyCombos.TryGetValue(combo, out var ids)) return;
        var selected = keepSelection ? combo.SelectedIndex : -1;
        combo.Items.Clear();
        combo.Items.Add("—");
        foreach (var id in ids) combo.Items.Add(_parties.Concat(_suppliers).FirstOrDefault(party => I(party, "id") == id) is { } party ? SupplierOptionText(party) : "#" + id);
        combo.SelectedIndex = Math.Min(selected, combo.Items.Count - 1);
    }

    void ClearRows()
    {
        _rows = Array.Empty<JObject>();
        _entrances.Items.Clear();
    }

    /// <summary>Asks for the building's first entrance to be selected after the next load.</summary>
    void SelectBuilding(int buildingId)
    {
        var first = _units.Concat(_rows).Where(row => I(row, "object_id") == buildingId).Select(row => I(row, "entrance_id") > 0 ? I(row, "entrance_id") : I(row, "id")).FirstOrDefault();
        if (first > 0) _requestedSelection = (buildingId, first);
    }

    /// <summary>Reloads the month and shows the building's entrance.</summary>
    async Task Workspace(int buildingId, int? entranceId, bool reload, string section)
    {
        if (entranceId is int id) _requestedSelection = (buildingId, id);
        if (reload) { _loadedPeriod = null; await LoadAsync(); }
    }

    void ShowBillingMessage(string message, InfoBarSeverity severity)
    {
        _status.Text = message;
        _status.Foreground = severity is InfoBarSeverity.Error or InfoBarSeverity.Warning ? new SolidColorBrush(Colors.IndianRed) : ThemePalette.Brush(this, "VelriMexTextBrush");
        _status.Visibility = Visibility.Visible;
    }

    /// <summary>Owners and directors administer the company.</summary>
    bool Admin() => _connection.Role is User_Role.Owner or User_Role.Direktor;

    /// <summary>A module is open while the user's and the company's access are not revoked.</summary>
    bool CanAccessModule(ModuleFunctionTag module) => _connection.User_OK != false && _connection.Company_OK != false && _connection.Archived != true;

    /// <summary>
    /// Supplier actions sent by list name: "insert" adds the model to the list's table,
    /// "save_supplier" links a supplier (in the column named) to the building's billing settings.
    /// </summary>
    async Task Gateway(string action, JObject request)
    {
        switch (action)
        {
            case "insert":
                var model = request["model"] as JObject ?? throw new InvalidOperationException("Недостасуваат податоци.");
                await _gateway.InsertAsync(_connection, S(request, "table_alias"), new Dictionary<string, object?>
                {
                    ["object_id"] = I(model, "object_id"), ["supplier_type"] = S(model, "type") == "natural" ? "individual" : "company",
                    ["name"] = S(model, "name"), ["tax_number"] = S(model, "tax_number"), ["address"] = S(model, "address"),
                    ["contact_person"] = S(model, "contact_person"), ["phone"] = S(model, "phone_number"), ["email"] = S(model, "email"),
                    ["bank_account"] = S(model, "giro_account"), ["note"] = S(model, "note"), ["status"] = "active",
                    ["created_user_id"] = _connection.User.ID, ["created_time"] = DateTime.Now
                });
                break;
            case "save_supplier":
                await SaveSettingAsync($"velrimex.building.{_objectId}.{S(request, "column_name")}", I(request, "value").ToString(CultureInfo.InvariantCulture));
                break;
            default:
                throw new InvalidOperationException("Непозната постапка: " + action);
        }
    }

    /// <summary>The supplier register the supplier flyout works with.</summary>
    BillingPartyService Service => new(this);

    private sealed class BillingPartyService(BillingView view)
    {
        public Task<int> SaveIndividualAsync(int id, string name, string contact, string address, string phone, string email, string account, string note)
            => SaveAsync(id, "individual", name, string.Empty, address, contact, phone, email, account, note);

        public Task<int> SaveCompanyAsync(int id, string name, string tax, string address, string contact, string phone, string email, string account, string note)
            => SaveAsync(id, "company", name, tax, address, contact, phone, email, account, note);

        /// <summary>The building's active suppliers and the month's invoices.</summary>
        public async Task<(IReadOnlyList<JObject>, IReadOnlyList<JObject>)> BillingPartyListAsync(int year, int month, int buildingId)
        {
            var from = new DateTime(year, month, 1);
            var read = await view._gateway.ReadTablesAsync(view._connection,
                new TableReadQuery("managed_object_suppliers", $"object_id={buildingId} and status='active'", "name,id"),
                new TableReadQuery("outgoing_invoices", $"subject_id={buildingId} and coalesce(period_from,date)>='{from:yyyy-MM-dd}' and coalesce(period_from,date)<'{from.AddMonths(1):yyyy-MM-dd}'", "id"));
            return (read.Rows(0), read.Rows(1));
        }

        private async Task<int> SaveAsync(int id, string type, string name, string tax, string address, string contact, string phone, string email, string account, string note)
        {
            if (string.IsNullOrWhiteSpace(name)) return 0;
            var values = new Dictionary<string, object?>
            {
                ["supplier_type"] = type, ["name"] = name.Trim(), ["tax_number"] = tax.Trim(), ["address"] = address.Trim(), ["contact_person"] = contact.Trim(),
                ["phone"] = phone.Trim(), ["email"] = email.Trim(), ["bank_account"] = account.Trim(), ["note"] = note.Trim(),
                ["updated_user_id"] = view._connection.User.ID, ["updated_time"] = DateTime.Now
            };
            if (id > 0) { await view._gateway.UpdateAsync(view._connection, "managed_object_suppliers", id, values); return id; }
            values["object_id"] = view._objectId; values["status"] = "active"; values["created_user_id"] = view._connection.User.ID; values["created_time"] = DateTime.Now;
            return (await view._gateway.InsertAsync(view._connection, "managed_object_suppliers", values)).Last_Insert_ID ?? 0;
        }
    }
}
