/*
 * Builds the Billing section entirely in code and renders the selected entrance's month from JSON
 * rows the view has already loaded. The constructor places a toolbar, a status line and the
 * entrance list in the left column, with a details grid beside them. Loading starts on Loaded when
 * the loaded month differs from the selected one. An entrance's monthly state for each of its
 * building's standard-item maps lives in my_settings rows keyed by building, entrance, month and
 * map. A month's amount comes from a linked or single matching expense document, else the stored
 * amount, else the map's price. Changes go through the RootGateway and are followed by a full
 * LoadAsync. RenderDetails then rebuilds the page and hands per-render state to small nested scope
 * classes used by event handlers. Saved invoices take precedence over the draft wherever both are
 * considered.
 */
using System.Globalization;
using BrileTra.Infrastructure;
using BrileTra.Services;
using BrileTra.Views.Billing;
using Microsoft.UI.Text;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using root;

namespace BrileTra.Views;

/// <summary>
/// The dashboard's Billing section: the month, the entrances on the left, and the selected
/// entrance's month on the right (standard items, one-off expenses, residents with their invoice
/// draft and personal items). Built in code; the view has no markup.
/// </summary>
public sealed partial class BillingView
{
    /// <summary>
    /// Builds the whole control tree: a toolbar grid with month selector, search box, refresh
    /// button and busy ring; a status line and the entrance list below it; and the details grid in
    /// the right column. Nothing is loaded here.
    /// </summary>
    public BillingView(LocalizationService localization, User_Connection connection)
    {
        _localization = localization;
        _connection = connection;
        _gateway = new RootGateway();
        Loc.Localization = localization;
        _objectId = 0;
        // A connection without a user leaves the user id at 0 rather than failing.
        _userId = connection.User?.ID ?? 0;

        _monthSelector = new ComboBox { MinWidth = 190, Height = SearchHeight };
        _search = new TextBox { Height = SearchHeight, HorizontalAlignment = HorizontalAlignment.Stretch };
        var refresh = new Button { Content = new SymbolIcon(Symbol.Refresh), Height = SearchHeight, MinWidth = 40 };
        ToolTipService.SetToolTip(refresh, _localization.Translate("Освежи", "Refresh"));
        // The busy ring and status line start inactive and collapsed, so they take no space until
        // shown.
        _busy = new ProgressRing { IsActive = false, Visibility = Visibility.Collapsed, Width = 24, Height = 24 };
        _status = new TextBlock { TextWrapping = TextWrapping.Wrap, Margin = new Thickness(4, 6, 4, 6), Visibility = Visibility.Collapsed };
        _entrances = new ListView { SelectionMode = ListViewSelectionMode.Single };
        _details = new Grid { Padding = new Thickness(16, 0, 0, 0) };

        var tools = new Grid { ColumnSpacing = 8 };
        tools.ColumnDefinitions.Add(new ColumnDefinition { Width = GridLength.Auto });
        tools.ColumnDefinitions.Add(new ColumnDefinition { Width = new GridLength(1, GridUnitType.Star) });
        tools.ColumnDefinitions.Add(new ColumnDefinition { Width = GridLength.Auto });
        tools.ColumnDefinitions.Add(new ColumnDefinition { Width = GridLength.Auto });
        tools.Children.Add(_monthSelector);
        Grid.SetColumn(_search, 1); tools.Children.Add(_search);
        Grid.SetColumn(refresh, 2); tools.Children.Add(refresh);
        Grid.SetColumn(_busy, 3); tools.Children.Add(_busy);

        var left = new Grid { RowSpacing = 6 };
        left.RowDefinitions.Add(new RowDefinition { Height = GridLength.Auto });
        left.RowDefinitions.Add(new RowDefinition { Height = GridLength.Auto });
        left.RowDefinitions.Add(new RowDefinition { Height = new GridLength(1, GridUnitType.Star) });
        left.Children.Add(tools);
        Grid.SetRow(_status, 1); left.Children.Add(_status);
        Grid.SetRow(_entrances, 2); left.Children.Add(_entrances);

        var root = new Grid();
        // The left column is the only column kept in a field; it starts at a fixed 410 pixels, and
        // the details column takes the remaining width.
        _panelColumn = new ColumnDefinition { Width = new GridLength(410) };
        root.ColumnDefinitions.Add(_panelColumn);
        root.ColumnDefinitions.Add(new ColumnDefinition { Width = new GridLength(1, GridUnitType.Star) });
        root.Children.Add(left);
        Grid.SetColumn(_details, 1); root.Children.Add(_details);
        Content = root;

        _monthSelector.SelectionChanged += MonthSelector_SelectionChanged;
        _monthSelector.DropDownClosed += MonthSelector_DropDownClosed;
        _search.TextChanged += Search_TextChanged;
        _entrances.SelectionChanged += Rows_SelectionChanged;
        refresh.Click += Refresh_Click;
        SizeChanged += Panel_SizeChanged;
        // Loads only when the loaded month differs from the selected one. _loadedPeriod is
        // nullable, so while it is still null the first Loaded event loads. Showing the view again
        // for a month already loaded does not reload.
        Loaded += async (_, _) => { if (_loadedPeriod != _period) await LoadAsync(); };
        RefreshTexts();
    }

    // ---- small readers ----------------------------------------------------------------------

    static string Str(JObject row, string key) => S(row, key);

    /// <summary>An id read from an int or numeric text; null when absent or not a number.</summary>
    static int? TryId(JToken? token)
        => token is null || token.Type == JTokenType.Null ? null
            : token.Type == JTokenType.Integer ? token.Value<int>()
            : int.TryParse(token.ToString(), NumberStyles.Integer, CultureInfo.InvariantCulture, out var id) ? id : null;

    /// <summary>An empty object for blank or malformed JSON.</summary>
    static JObject ParseJsonObject(string json)
    {
        // Empty or whitespace-only text gives an empty object without parsing.
        if (string.IsNullOrWhiteSpace(json)) return new JObject();
        // Valid JSON that is not an object, such as an array or a number, also becomes an empty
        // object. Only reader errors are caught.
        try { return JToken.Parse(json) as JObject ?? new JObject(); }
        catch (JsonReaderException) { return new JObject(); }
    }

    /// <summary>Whether the row's list under key (a JSON array or its text) holds value.</summary>
    static bool JsonContains(JObject row, string key, int value)
    {
        var token = row[key];
        // The list may be stored as JSON text inside a string value, so it is parsed first. A null
        // string counts as an empty array, and unreadable text means the value is not contained.
        if (token is JValue { Type: JTokenType.String } text)
        {
            try { token = JToken.Parse(text.Value<string>() ?? "[]"); } catch (JsonReaderException) { return false; }
        }
        // Any other token, or a missing key, gives false. Items are compared through TryId, so
        // numbers and numeric strings both match. For value 7, the list [3, "7"] gives true and
        // ["7.0"] gives false, because "7.0" is not an integer.
        return token is JArray list && list.Any(item => TryId(item) == value);
    }

    static string ResidentStatus(JObject data) => S(data, "status");

    static int DocumentObjectId(JObject document) => I(document, "object_id");

    /// <summary>
    /// Both members only forward to LoadAsync.
    /// </summary>
    Task Load() => LoadAsync();
    Task LoadData() => LoadAsync();

    // ---- the entrance's month state ----------------------------------------------------------

    /// <summary>
    /// The my_settings key of a building map's state for the entrance and the loaded month; its
    /// value is JSON {map_id, item_id, amount, tax, enabled, document_id}.
    /// </summary>
    string StandardKey(JObject entrance, JObject map)
        => $"velrimex.building.{I(entrance, "object_id")}.entrance.{I(entrance, "id")}.month.{_period:yyyyMM}.standard_map.{I(map, "id")}";

    /// <summary>
    /// Returns null when the month has no state row for the map. Returns an empty object when the
    /// row's value is blank or not a JSON object. An empty state still counts as enabled in
    /// StandardEnabled, because only an explicit false switches a map off.
    /// </summary>
    JObject? StandardState(JObject entrance, JObject map)
    {
        // Scans the loaded settings rather than the server, matching key0 against the selected
        // month's key. If duplicate rows share the key, the last one in the list wins.
        var row = _allocationDefaults.LastOrDefault(setting => S(setting, "key0") == StandardKey(entrance, map));
        return row is null ? null : ParseJsonObject(S(row, "value"));
    }

    /// <summary>A map counts for the month once it has a month state that is not switched off.</summary>
    bool StandardEnabled(JObject entrance, JObject map) => StandardState(entrance, map) is { } state && state.Value<bool?>("enabled") != false;

    /// <summary>
    /// Matches the catalogue item by the map's item_id. A map whose item is absent from
    /// _standardItems gives null, which makes StandardRequiresDocument false.
    /// </summary>
    JObject? StandardItem(JObject map) => _standardItems.FirstOrDefault(item => I(item, "id") == I(map, "item_id"));

    /// <summary>A documented item is charged from the month's expense document.</summary>
    bool StandardRequiresDocument(JObject map) => StandardItem(map) is { } item && (item.Value<bool?>("is_documented") == true || I(item, "is_documented") == 1);

    /// <summary>
    /// Gives 0 when the month has no state for the map.
    /// </summary>
    int StandardDocumentId(JObject entrance, JObject map) => StandardState(entrance, map) is { } state ? I(state, "document_id") : 0;

    /// <summary>
    /// Unlike StandardDocumentId, this is true whenever the key is present with any non-null value,
    /// including 0. A stored 0 therefore counts as a selection, while an absent key does not.
    /// </summary>
    bool HasStandardDocumentSelection(JObject entrance, JObject map) => StandardState(entrance, map)?["document_id"] is { Type: not JTokenType.Null };

    /// <summary>
    /// An active expense document of the entrance's building, for the whole building or this
    /// entrance, covering the loaded month.
    /// </summary>
    bool StandardDocumentCandidate(JObject entrance, JObject document)
        => DocumentObjectId(document) == I(entrance, "object_id") && S(document, "document_kind") == "expense" && S(document, "status") == "active"
            && (I(document, "entrance_id") == 0 || I(document, "entrance_id") == I(entrance, "id"))
            && HousingExpenseDocuments.MatchesPeriod(document, _period.Year, _period.Month);

    /// <summary>
    /// The linked document, or else the item's candidate documents for the month; exactly one
    /// means the amount is settled.
    /// </summary>
    JObject[] StandardDocuments(JObject entrance, JObject map)
    {
        // A positive link wins over the candidate search. If the linked document is not among
        // _expenseDocuments, the result is empty.
        var linked = StandardDocumentId(entrance, map);
        if (linked > 0) return _expenseDocuments.Where(document => I(document, "id") == linked).Take(1).ToArray();
        // Without a link, every candidate document that names the map's item is returned. Zero or
        // several of them leave the amount unsettled.
        return _expenseDocuments.Where(document => I(document, "standard_item_id") == I(map, "item_id") && StandardDocumentCandidate(entrance, document)).ToArray();
    }

    /// <summary>The month's amount: the settled document's total, else the amount entered for the month.</summary>
    decimal StandardMonthAmount(JObject entrance, JObject map)
    {
        // For a documented item, exactly one document supplies total_amount; with none or several,
        // the code falls through to the entered amount. A non-documented item uses its linked
        // document only when that id is found among _expenseDocuments.
        if (StandardRequiresDocument(map)) { var documents = StandardDocuments(entrance, map); if (documents.Length == 1) return D(documents[0], "total_amount"); }
        else if (StandardDocumentId(entrance, map) is > 0 and var linked && _expenseDocuments.FirstOrDefault(document => I(document, "id") == linked) is { } document) return D(document, "total_amount");
        // Fallback order: the month state's amount, else the map's price. Example: a documented
        // map with two candidate documents, a state amount of 500 and a price of 450 gives 500;
        // with no state row it gives 450.
        return StandardState(entrance, map) is { } state ? D(state, "amount") : D(map, "price");
    }

    /// <summary>
    /// True when any enabled, documented map of the entrance's building lacks exactly one document
    /// for the month. Excluded maps and fixed-amount maps do not count.
    /// </summary>
    bool MissingRequiredStandardDocuments(JObject entrance)
        => _standardItemMaps.Any(map => I(map, "object_id") == I(entrance, "object_id") && StandardEnabled(entrance, map) && StandardRequiresDocument(map) && StandardDocuments(entrance, map).Length != 1);

    /// <summary>
    /// Switches a map on or off for the month. A map without a month state is added through the
    /// server with the map's price and tax.
    /// </summary>
    async Task ToggleStandardItemAsync(JObject entrance, JObject map, bool enabled)
    {
        // The row is read fresh from the server instead of from _allocationDefaults. Single quotes
        // are doubled so the key can sit inside the quoted filter.
        var key = StandardKey(entrance, map);
        var rows = await _gateway.ReadRowsAsync(_connection, "my_settings", "key0='" + key.Replace("'", "''") + "'");
        // The enabled argument is the map's current state, and the method writes its opposite.
        // With no row the map is off for the month, so a caller reporting it as on gets an early
        // return with no write and no reload.
        if (rows.Count == 0)
        {
            if (enabled) return;
            // Creating the month state goes through the billing_standard_map operation. It passes
            // the map's price and tax as the month's amount and tax, with the selected month's
            // year and month.
            await _gateway.HousingAsync(_connection, "billing_standard_map", I(entrance, "object_id"), new JObject { ["entrance_id"] = I(entrance, "id"), ["item_id"] = I(map, "item_id"), ["amount"] = D(map, "price"), ["tax"] = D(map, "tax"), ["year"] = _period.Year, ["month"] = _period.Month });
        }
        else
        {
            var state = ParseJsonObject(S(rows[0], "value"));
            // Only enabled changes; the stored amount, tax and document_id are kept. Example: a
            // map shown as included (enabled true) is written with enabled false and is then
            // excluded.
            state["enabled"] = !enabled;
            await _gateway.UpdateAsync(_connection, "my_settings", I(rows[0], "id"), new Dictionary<string, object?> { ["value"] = state.ToString(Formatting.None) });
        }
        // Both writing paths reload the whole view, so the page is rebuilt from the server's rows.
        await LoadAsync();
    }

    // ---- invoices -----------------------------------------------------------------------------

    /// <summary>The entrance's saved invoices of the month for the given parties' units.</summary>
    IReadOnlyList<JObject> UnitInvoices(JObject entrance, IEnumerable<JObject> parties)
    {
        // Unit ids of 0 or less are dropped, so parties without a unit add nothing.
        var units = parties.Select(party => I(party, "unit_id")).Where(id => id > 0).ToHashSet();
        // Resident ids come from every loaded party on those units, not only from the given
        // parties.
        var residents = _parties.Where(party => units.Contains(I(party, "unit_id")) && I(party, "legacy_resident_id") > 0).Select(party => I(party, "legacy_resident_id")).ToHashSet();
        // An invoice with a positive unit_id is matched by unit; otherwise its client_id is
        // matched against those resident ids. Example: given parties on unit 12 and another loaded
        // party on unit 12 with legacy_resident_id 88, an invoice with unit_id 0 and client_id 88
        // is included.
        return EntranceInvoices(entrance).Where(invoice => I(invoice, "unit_id") > 0 ? units.Contains(I(invoice, "unit_id")) : residents.Contains(I(invoice, "client_id"))).ToList();
    }

    /// <summary>The month a unit row was loaded for.</summary>
    DateTime UnitMonthKey(JObject unit) => _loadedPeriod ?? _period;

    /// <summary>The entrance's saved invoices, or else its draft total; null when the draft cannot be made.</summary>
    decimal? EntranceCombinedAmount(JObject entrance)
    {
        // Saved invoices take precedence: once any exists, the draft is not calculated.
        var invoices = EntranceInvoices(entrance);
        if (invoices.Count > 0) return invoices.Sum(InvoiceAmount);
        // The draft total adds every unit's amount on every line. Only InvalidOperationException
        // becomes null; other exceptions still propagate.
        try { return CalculateDraftLines(entrance, true).Sum(line => line.UnitAmounts.Values.Sum()); }
        catch (InvalidOperationException) { return null; }
    }

    /// <summary>
    /// Whether a document is the entrance's one-off expense for the loaded month: a document of
    /// the building not linked to a standard item of the month, with an entrance-wide allocation
    /// for exactly the month.
    /// </summary>
    bool IsEntranceOneOff(JObject entrance, JObject document)
    {
        // Each helper scope holds the state its predicate methods need; those methods are passed
        // as method groups to the LINQ calls below.
        var documents = new DocumentScope { entrance = entrance, view = this };
        // Sets the scope's building filter to IsBuildingMap unless one is already assigned. The
        // item ids of the maps it passes are collected as the recurring ids.
        documents.recurringIds = _standardItemMaps.Where(documents.buildingFilter ??= documents.IsBuildingMap).Select(map => I(map, "item_id")).ToHashSet();
        // The checks run in order and stop early: not a document of the building, then matched by
        // any map through IsDocumentMap, then no allocations.
        if (!documents.IsBuildingDocument(document)) return false;
        var mapped = new DocumentMapScope { document = document, documents = documents };
        if (_standardItemMaps.Any(mapped.IsDocumentMap)) return false;
        var allocations = new AllocationScope { structured = ParseJsonObject(S(document, "structured_json")), documentMap = mapped };
        // Blank or malformed structured_json, or JSON without an items array, yields no
        // allocations and so false.
        return (allocations.structured["items"] as JArray ?? new JArray()).OfType<JObject>().SelectMany(allocations.Allocations).Any();
    }

    // ---- the selected entrance ----------------------------------------------------------------

    void RenderDetails()
    {
        // The page is rebuilt from scratch on every call; no controls are reused between renders.
        _details.Children.Clear();
        // When no entrance row matches SelectedEntranceId, the hint is blank if the list is empty
        // and otherwise asks for a selection. Listeners are told that no entrance is selected.
        if (_rows.FirstOrDefault(row => I(row, "id") == SelectedEntranceId) is not JObject entrance)
        {
            _details.Children.Add(DetailText(_rows.Count == 0 ? string.Empty : T("Изберете влез.", "Select an entrance."), 14, true));
            EntranceSelectionChanged?.Invoke(false);
            return;
        }
        var scope = new EntranceBillingScope { owner = this, entrance = entrance };
        // Rendering also changes view-wide state: _objectId becomes the shown entrance's building.
        _objectId = I(entrance, "object_id");
        scope.objectFilter = row => I(row, "object_id") == I(entrance, "object_id");
        scope.units = _units.Where(scope.IsEntranceUnit).OrderBy(unit => I(unit, "id")).ToList();
        // A draft that cannot be calculated does not stop rendering. Its message is kept and shown
        // under the title, and draftLines is not assigned.
        try { scope.draftLines = CalculateDraftLines(entrance, true); }
        catch (InvalidOperationException exception) { scope.draftError = exception.Message; }
        // Invoice holders are grouped by BillingUnitKey. Each group's amount is computed once here
        // and kept on the scope, keyed by the group key.
        scope.people = InvoiceHoldersByUnit(entrance).GroupBy(BillingUnitKey).ToList();
        scope.residentAmounts = scope.people.ToDictionary(person => person.Key, scope.ResidentAmount);
        var invoices = EntranceInvoices(entrance);

        var page = new StackPanel { Spacing = 12, Padding = new Thickness(0, 0, 16, 16) };
        var title = DetailText($"{T("Влез", "Entrance")} {S(entrance, "code")} • {_buildings.GetValueOrDefault(I(entrance, "object_id"), string.Empty)}", 20);
        title.FontWeight = FontWeights.SemiBold;
        page.Children.Add(title);
        page.Children.Add(DetailText($"{_period.ToString("MMMM yyyy", CultureInfo.GetCultureInfo(_localization.ServerLanguageCode))} • {T("Распределба", "Allocation")}: {AllocationLabel(SelectedEntranceAllocationMethod)} • {T("Фактури", "Invoices")}: {invoices.Count}", 13, true));
        if (scope.draftError is not null) page.Children.Add(DetailText(scope.draftError, 13, true));

        // Standard items of the building and their state for the month.
        var actions = new StackPanel { Orientation = Orientation.Horizontal, Spacing = 8 };
        // Each button is stored both on the scope and in a view field. Adding is disabled as soon
        // as the month has any saved invoice, and delete starts disabled.
        scope.addStandard = addStandard = new Button { Content = T("Додај стандардна ставка", "Add standard item"), IsEnabled = invoices.Count == 0 };
        scope.addExpense = addExpense = new Button { Content = T("Додај еднократен трошок", "Add one-off expense"), IsEnabled = invoices.Count == 0 };
        scope.deleteExpense = deleteExpense = new Button { Content = T("Избриши трошок", "Delete expense"), IsEnabled = false };
        addStandard.Click += (sender, args) => AddStandardItem_click(sender, args, entrance);
        addExpense.Click += (sender, args) => AddExpense_click(sender, args, entrance);
        // Delete is handled through the scope, while the add buttons capture the entrance in
        // lambdas.
        deleteExpense.Click += scope.DeleteExpenseClick;
        actions.Children.Add(addStandard); actions.Children.Add(addExpense); actions.Children.Add(deleteExpense);
        page.Children.Add(actions);

        var standardHeader = DetailText(T("Стандардни ставки за месецот", "Standard items for the month"), 16);
        standardHeader.FontWeight = FontWeights.SemiBold;
        page.Children.Add(standardHeader);
        var maps = _standardItemMaps.Where(scope.IsSameObject).ToList();
        if (maps.Count == 0) page.Children.Add(DetailText(T("Зградата нема мапирани стандардни ставки.", "The building has no mapped standard items."), 13, true));
        foreach (var map in maps)
        {
            // The included flag is read once here and captured by the toggle's handler, so a click
            // passes the state as it was when the page was built.
            var enabled = scope.IsStandardMap(map);
            var item = StandardItem(map);
            var name = item is null ? S(map, "name") : S(item, "name");
            // Several candidate documents read as missing, just like none, because only exactly
            // one settles the amount.
            var documents = StandardRequiresDocument(map) ? StandardDocuments(entrance, map) : Array.Empty<JObject>();
            var state = !enabled ? T("исклучена за месецот", "excluded for the month")
                : StandardRequiresDocument(map) ? (documents.Length == 1 ? $"{T("док", "doc")} {S(documents[0], "document_number")}" : T("недостига документ", "document missing"))
                : T("фиксен износ", "fixed amount");
            var row = new Grid { ColumnSpacing = 8 };
            row.ColumnDefinitions.Add(new ColumnDefinition { Width = new GridLength(1, GridUnitType.Star) });
            row.ColumnDefinitions.Add(new ColumnDefinition { Width = new GridLength(130) });
            row.ColumnDefinitions.Add(new ColumnDefinition { Width = GridLength.Auto });
            row.ColumnDefinitions.Add(new ColumnDefinition { Width = GridLength.Auto });
            row.Children.Add(Lines(string.IsNullOrWhiteSpace(name) ? T("Стандардна ставка", "Standard item") : name, state));
            // Excluded maps show a dash instead of an amount.
            var amount = DetailText(enabled ? $"{scope.StandardAmount(map):N2} MKD" : "—", 14);
            amount.TextAlignment = TextAlignment.Right; amount.VerticalAlignment = VerticalAlignment.Center;
            Grid.SetColumn(amount, 1); row.Children.Add(amount);
            // Like the add buttons, the toggle is disabled once the month has an invoice.
            var toggle = new Button { Content = enabled ? T("Исклучи", "Exclude") : T("Вклучи", "Include"), IsEnabled = invoices.Count == 0 };
            toggle.Click += (sender, args) => DeleteStandardItem_click(sender, args, entrance, map, enabled);
            Grid.SetColumn(toggle, 2); row.Children.Add(toggle);
            // The document button is added only for included maps that need a document; otherwise
            // the fourth column stays empty.
            if (StandardRequiresDocument(map) && enabled)
            {
                var mapDocument = new Button { Content = T("Документ", "Document"), IsEnabled = invoices.Count == 0 };
                mapDocument.Click += (sender, args) => MapDocument_click(sender, args, entrance, map);
                Grid.SetColumn(mapDocument, 3); row.Children.Add(mapDocument);
            }
            page.Children.Add(row);
        }

        // One-off expenses of the entrance for the month.
        var oneOffHeader = DetailText(T("Еднократни трошоци", "One-off expenses"), 16);
        oneOffHeader.FontWeight = FontWeights.SemiBold;
        page.Children.Add(oneOffHeader);
        scope.oneOffList = oneOffList = new ListView { SelectionMode = ListViewSelectionMode.Single, MaxHeight = 220 };
        // Each row's Tag holds the document id as an int. A blank description falls back to a
        // generic label.
        foreach (var document in OneOffExpenses(entrance))
            oneOffList.Items.Add(new ListViewItem { Tag = I(document, "id"), Content = Lines(S(document, "description").Length > 0 ? S(document, "description") : T("Еднократен трошок", "One-off expense"), $"{S(document, "document_number")} • {D(document, "total_amount"):N2} MKD") });
        // The empty hint is added above the list, and the empty list is still placed on the page.
        if (oneOffList.Items.Count == 0) page.Children.Add(DetailText(T("Нема еднократни трошоци за месецот.", "No one-off expenses for the month."), 13, true));
        oneOffList.SelectionChanged += scope.OneOffSelectionChanged;
        oneOffList.DoubleTapped += scope.OneOffDoubleTapped;
        page.Children.Add(oneOffList);

        // Residents with their draft or invoice, and the invoice panel of the chosen one.
        var residentHeader = DetailText(T("Станари и фактури", "Residents and invoices"), 16);
        residentHeader.FontWeight = FontWeights.SemiBold;
        page.Children.Add(residentHeader);
        var people = new Grid { RowSpacing = 12 };
        // Fixed heights: 220 pixels for the searchable resident list and 620 for the invoice panel
        // below it.
        people.RowDefinitions.Add(new RowDefinition { Height = new GridLength(220) });
        people.RowDefinitions.Add(new RowDefinition { Height = new GridLength(620) });
        var list = new Grid { RowSpacing = 6 };
        list.RowDefinitions.Add(new RowDefinition { Height = GridLength.Auto });
        list.RowDefinitions.Add(new RowDefinition { Height = new GridLength(1, GridUnitType.Star) });
        // The search box starts with the text held in _residentQuery, or empty when that is null.
        scope.search = new TextBox { PlaceholderText = T("Пребарај станар или стан", "Search resident or unit"), Text = _residentQuery ?? string.Empty };
        scope.residents = new ListView { SelectionMode = ListViewSelectionMode.Single };
        scope.empty = DetailText(T("Нема станари за приказ.", "No residents to show."), 13, true);
        list.Children.Add(scope.search);
        // The resident list and its empty hint are placed in the same row, one on top of the
        // other.
        Grid.SetRow(scope.residents, 1); list.Children.Add(scope.residents);
        Grid.SetRow(scope.empty, 1); list.Children.Add(scope.empty);
        scope.residentInvoicePanel = new Grid();
        Grid.SetRow(scope.residentInvoicePanel, 1);
        people.Children.Add(list); people.Children.Add(scope.residentInvoicePanel);
        page.Children.Add(people);
        scope.residents.SelectionChanged += scope.ResidentsSelectionChanged;
        scope.search.TextChanged += scope.SearchTextChanged;

        _details.Children.Add(new ScrollViewer { Content = page, VerticalScrollBarVisibility = ScrollBarVisibility.Auto });
        // Residents are rendered last, after the page is placed in _details and every scope field
        // has been set.
        scope.RenderResidents();
    }

    private sealed partial class EntranceBillingScope
    {
        /// <summary>
        /// Binds the scope's entrance to the view's ExpenseActionAsync.
        /// </summary>
        internal Task RunExpenseActionAsync(bool delete) => owner.ExpenseActionAsync(entrance, delete);
    }

    /// <summary>Adds a standard item of the catalogue, not yet mapped to the building, for the month.</summary>
    Task AddPermanentStandardItemAsync(JObject entrance) => EditStandard(entrance, new JObject());

    // ---- the resident's invoice and personal items -------------------------------------------

    /// <summary>
    /// The chosen resident's saved invoice items, or else the draft lines of their units.
    /// </summary>
    FrameworkElement CreateResidentInvoicePanel(JObject entrance, string personKey)
    {
        var panel = new StackPanel { Spacing = 4, Padding = new Thickness(12) };
        // personKey is compared with BillingUnitKey, the key that groups people in RenderDetails,
        // so it selects one group of invoice holders.
        var holders = InvoiceHoldersByUnit(entrance).Where(party => BillingUnitKey(party) == personKey).ToList();
        var unitIds = holders.Select(party => I(party, "unit_id")).ToHashSet();
        // The title names the first matching holder; with no match, only the caption is shown.
        var title = DetailText(T("Фактура на станарот", "Resident's invoice") + (holders.Count > 0 ? ": " + PersonName(holders[0]) : string.Empty), 16);
        title.FontWeight = FontWeights.SemiBold;
        panel.Children.Add(title);
        panel.Children.Add(DetailRow(T("Ставка", "Item"), T("Кол.", "Qty"), T("Цена", "Price"), T("Износ", "Amount"), true));
        var saved = UnitInvoices(entrance, holders);
        decimal total = 0m;
        // Saved invoices win over the draft, and each invoice's items are joined to it by uid.
        if (saved.Count > 0)
        {
            foreach (var invoice in saved)
                foreach (var item in _items.Where(item => I(item, "uid") == I(invoice, "uid")))
                {
                    // Each line's amount is quantity times price_out, and the total adds these.
                    // Example: 2 × 150.00 gives 300.00.
                    var amount = D(item, "quantity") * D(item, "price_out");
                    total += amount;
                    panel.Children.Add(DetailRow(S(item, "name"), $"{D(item, "quantity"):0.##}", $"{D(item, "price_out"):N2}", $"{amount:N2}"));
                }
            panel.Children.Add(DetailText($"{T("Зачувана фактура", "Saved invoice")} {string.Join(", ", saved.Select(invoice => S(invoice, "number")))}", 12, true));
        }
        else
        {
            try
            {
                foreach (var line in CalculateDraftLines(entrance, true))
                {
                    // In the draft only the chosen units' share of each line counts, and lines
                    // where that share is zero are left out. Each row shows quantity 1 with the
                    // price equal to the amount.
                    var amount = SelectedMoneySum(line, unitIds);
                    if (amount == 0m) continue;
                    total += amount;
                    panel.Children.Add(DetailRow(SharedItemName(line.Name, line.SourceDocument), "1", $"{amount:N2}", $"{amount:N2}"));
                }
            }
            catch (InvalidOperationException exception) { panel.Children.Add(DetailText(exception.Message, 13, true)); }
            // The draft caption and the total follow whether or not the calculation failed; a
            // failure shows its message in the panel instead of throwing.
            panel.Children.Add(DetailText(T("Нацрт-пресметка", "Draft calculation"), 12, true));
        }
        var totalText = DetailText($"{T("Вкупно", "Total")}: {total:N2} MKD", 14);
        totalText.FontWeight = FontWeights.SemiBold; totalText.TextAlignment = TextAlignment.Right;
        panel.Children.Add(totalText);
        return new Border { Background = ThemePalette.Brush(this, "VelriMexSurfaceBrush"), Child = new ScrollViewer { Content = panel } };
    }

    /// <summary>
    /// The personal items of the chosen resident's units (of all the entrance's units when none is
    /// chosen); they can be added or removed while the month has no invoice.
    /// </summary>
    FrameworkElement CreatePersonalItemsPanel(JObject entrance, string? personKey)
    {
        // With no personKey the panel covers every unit of the entrance and all of its invoices.
        // With a key, it covers only the units of the matching invoice holders.
        var scope = new EntrancePersonalItems { entrance = entrance, personKey = personKey ?? string.Empty, view = this };
        scope.entranceUnitIds = _units.Where(scope.IsEntranceUnit).Select(unit => I(unit, "id")).ToHashSet();
        scope.unitIds = personKey is null ? scope.entranceUnitIds : InvoiceHoldersByUnit(entrance).Where(scope.IsEntranceParty).Select(party => I(party, "unit_id")).ToHashSet();
        // Unit ids are wrapped as minimal party objects, so UnitInvoices can match invoices both
        // by unit and by the units' legacy residents.
        scope.invoices = personKey is null ? EntranceInvoices(entrance) : UnitInvoices(entrance, scope.unitIds.Select(id => new JObject { ["unit_id"] = id }));
        var panel = new StackPanel { Spacing = 8, Padding = new Thickness(12) };
        var title = DetailText(T("Лични ставки", "Personal items"), 16);
        title.FontWeight = FontWeights.SemiBold;
        panel.Children.Add(title);
        var buttons = new StackPanel { Orientation = Orientation.Horizontal, Spacing = 8 };
        // Adding needs at least one unit and no saved invoice among those considered; removal
        // starts disabled.
        scope.add = new Button { Content = T("Додај лична ставка", "Add personal item"), IsEnabled = scope.unitIds.Count > 0 && scope.invoices.Count == 0 };
        scope.delete = new Button { Content = T("Отстрани", "Remove"), IsEnabled = false };
        buttons.Children.Add(scope.add); buttons.Children.Add(scope.delete);
        panel.Children.Add(buttons);
        scope.personalList = new ListView { SelectionMode = ListViewSelectionMode.Single, MaxHeight = 180 };
        foreach (var expense in PersonalExpenses(entrance).Where(scope.IsUnitExpense))
        {
            // A unit not found among _units shows an empty unit number.
            var unit = _units.FirstOrDefault(row => I(row, "id") == expense.UnitId);
            var row = new ListViewItem { Tag = expense, Content = Lines(expense.Name, $"{T("Стан", "Unit")} {S(unit ?? new JObject(), "unit_number")} • {expense.Amount:N2} MKD") };
            scope.personalList.Items.Add(row);
        }
        panel.Children.Add(scope.personalList);
        // The view's personal-item actions work on the panel on screen.
        this.entrance = entrance; unitIds = scope.unitIds; invoices = scope.invoices; personalList = scope.personalList; add = scope.add; delete = scope.delete; personalActionRunning = false;
        // Rows are registered with AddPersonalRow only after those fields are set.
        foreach (var row in scope.personalList.Items.OfType<ListViewItem>()) AddPersonalRow(row);
        scope.add.Click += scope.OnAddPersonalItem;
        scope.delete.Click += scope.OnDeletePersonalItem;
        scope.personalList.SelectionChanged += scope.OnPersonalSelectionChanged;
        return new Border { BorderBrush = ThemePalette.Brush(this, "VelriMexBorderBrush"), BorderThickness = new Thickness(0, 1, 0, 0), Child = new ScrollViewer { Content = panel } };
    }

    private sealed partial class EntrancePersonalItems
    {
        /// <summary>
        /// Forwards to the view's PersonalAction with the remove flag.
        /// </summary>
        internal Task ChangePersonalItemAsync(bool remove) => view.PersonalAction(remove);
    }

    // ---- the expense dialog ------------------------------------------------------------------

    /// <summary>
    /// Opens the expense dialog for a new one-off expense (documentId null), a personal item
    /// (personalUnitId), a standard item's document (standardItemId) or an existing document, and
    /// saves it through save_document. Returns the saved document's id, or null when cancelled.
    /// </summary>
    private async Task<int?> AddOneOffExpenseAsync(JObject entrance, DateTime period, int? documentId = null, int? personalUnitId = null, int? standardItemId = null, bool refreshAfterSave = true)
    {
        // The period is cut to the first day of its month. originalItems starts as an empty array,
        // so a new expense has no stored items.
        var editor = new ExpenseEditor
        {
            view = this, period = new DateTime(period.Year, period.Month, 1), entranceId = I(entrance, "id"), buildingId = I(entrance, "object_id"),
            personalUnitId = personalUnitId, standardItemId = standardItemId, itemReaders = new List<Action>(), originalItems = new JArray()
        };
        if (documentId is int id)
        {
            // When editing, the stored document is read and converted by ExpenseDocumentForSave
            // before any control is filled.
            editor.original = ExpenseDocumentForSave(await ReadOneOffDocumentAsync(entrance, id));
            editor.originalItems = editor.original["items"] as JArray ?? new JArray();
            var firstAllocations = (editor.originalItems.FirstOrDefault() as JObject)?["allocations"] as JArray;
            // The detailed editor is used unless the document has exactly one item with exactly
            // one allocation. Example: two items, one item with two allocations, or no allocations
            // array all mean detailed. One item with one allocation uses the plain amount and VAT
            // boxes.
            editor.detailedSource = editor.originalItems.Count != 1 || firstAllocations is null || firstAllocations.Count != 1;
            // An edited standard document keeps its standard item.
            if (editor.standardItemId is null && editor.original.Value<bool?>("billing_one_off") != true && firstAllocations?.FirstOrDefault() is JObject allocation && I(allocation, "standard_item_id") > 0)
                editor.standardItemId = I(allocation, "standard_item_id");
        }
        // source stays null for a new expense, so every field below falls back to its default.
        var source = editor.original;
        var firstItem = editor.originalItems.FirstOrDefault() as JObject;
        editor.supplier = new ComboBox { Header = T("Добавувач", "Supplier"), DisplayMemberPath = "Label", SelectedValuePath = "Id", HorizontalAlignment = HorizontalAlignment.Stretch };
        // Only the building's active suppliers are offered, read from the server each time the
        // dialog opens.
        foreach (var row in await _gateway.ReadRowsAsync(_connection, "managed_object_suppliers", $"object_id={editor.buildingId} and status='active'", "name,id"))
            editor.supplier.Items.Add(new SupplierChoice(I(row, "id"), S(row, "name")));
        // A stored supplier is preselected only when its id is positive.
        if (source is not null && I(source, "supplier_id") > 0) editor.supplier.SelectedValue = I(source, "supplier_id");
        var newSupplier = new Button { Content = new SymbolIcon(Symbol.Add), VerticalAlignment = VerticalAlignment.Bottom };
        ToolTipService.SetToolTip(newSupplier, T("Нов добавувач", "New supplier"));
        editor.description = new TextBox { Header = T("Опис", "Description"), Text = source is null ? string.Empty : S(source, "description") };
        editor.number = new TextBox { Header = T("Број на документ", "Document number"), Text = source is null ? string.Empty : S(source, "document_number") };
        // A new expense is dated today, but never after the month's last day, which is the first
        // day plus one month minus one day. A date earlier than the month is not moved forward.
        editor.date = new CalendarDatePicker { Header = T("Датум", "Date"), Date = source?.Value<DateTime?>("document_date") is { } documentDate ? new DateTimeOffset(documentDate) : new DateTimeOffset(DateTime.Today > editor.period.AddMonths(1).AddDays(-1) ? editor.period.AddMonths(1).AddDays(-1) : DateTime.Today) };
        // A new due date is today plus 15 days, independent of the month.
        editor.due = new CalendarDatePicker { Header = T("Доспевање", "Due date"), Date = source?.Value<DateTime?>("due_date") is { } dueDate ? new DateTimeOffset(dueDate) : new DateTimeOffset(DateTime.Today.AddDays(15)) };
        // The single amount is the first item's quantity times unit_price, converted to double for
        // the NumberBox. Example: 3 × 400 gives 1200.
        editor.amount = new NumberBox { Header = T("Износ со ДДВ (MKD)", "Amount incl. VAT (MKD)"), Minimum = 0, Value = firstItem is null ? 0 : (double)(D(firstItem, "quantity") * D(firstItem, "unit_price")), SpinButtonPlacementMode = NumberBoxSpinButtonPlacementMode.Hidden };
        // VAT is held to 0–100 percent by the box's range.
        editor.tax = new NumberBox { Header = T("ДДВ (%)", "VAT (%)"), Minimum = 0, Maximum = 100, Value = firstItem is null ? 0 : (double)D(firstItem, "tax_percent"), SpinButtonPlacementMode = NumberBoxSpinButtonPlacementMode.Hidden };
        editor.reference = new TextBox { Header = T("Референца до оригиналот", "Original document reference"), Text = source is null ? string.Empty : S(source, "attachment_reference") };
        editor.error = new TextBlock { Foreground = new SolidColorBrush(Colors.IndianRed), TextWrapping = TextWrapping.Wrap };
        var supplierRow = new Grid { ColumnSpacing = 8 };
        supplierRow.ColumnDefinitions.Add(new ColumnDefinition { Width = new GridLength(1, GridUnitType.Star) });
        supplierRow.ColumnDefinitions.Add(new ColumnDefinition { Width = GridLength.Auto });
        supplierRow.Children.Add(editor.supplier);
        Grid.SetColumn(newSupplier, 1); supplierRow.Children.Add(newSupplier);
        newSupplier.Flyout = CreateSupplierForm(editor.buildingId, editor.supplier);
        var panel = new StackPanel { Spacing = 8, Width = 440 };
        // A personal item shows its unit number; a unit missing from _units shows an empty number.
        if (personalUnitId is int unitId) panel.Children.Add(DetailText($"{T("Лична ставка за стан", "Personal item for unit")} {S(_units.FirstOrDefault(unit => I(unit, "id") == unitId) ?? new JObject(), "unit_number")}", 13, true));
        foreach (FrameworkElement element in new FrameworkElement[] { supplierRow, editor.description, editor.number, editor.date, editor.due })
            panel.Children.Add(element);
        // A detailed source gets editors for the stored items, with itemReaders passed along;
        // otherwise the single amount and VAT boxes are shown.
        if (editor.detailedSource) AddExpenseItemEditors(panel, editor.originalItems, editor.itemReaders);
        else { panel.Children.Add(editor.amount); panel.Children.Add(editor.tax); }
        panel.Children.Add(editor.reference);
        panel.Children.Add(editor.error);
        // The title depends on whether a document id or a personal unit was given.
        editor.dialog = new ContentDialog
        {
            XamlRoot = XamlRoot, Title = documentId is null ? (personalUnitId is null ? T("Нов трошок", "New expense") : T("Нова лична ставка", "New personal item")) : T("Измена на трошок", "Edit expense"),
            Content = new ScrollViewer { Content = panel, MaxHeight = 560 }, PrimaryButtonText = T("Зачувај", "Save"), CloseButtonText = T("Откажи", "Cancel"), DefaultButton = ContentDialogButton.Primary
        };
        // Saving runs in the editor's primary-button handler. After the dialog closes, its saved
        // flag and savedDocumentId decide the result.
        editor.dialog.PrimaryButtonClick += editor.OnSaveClick;
        await editor.dialog.ShowAsync();
        // Passing refreshAfterSave as false leaves reloading to the caller.
        if (editor.saved && refreshAfterSave) await LoadAsync();
        return editor.saved ? editor.savedDocumentId : null;
    }

    private sealed partial class ExpenseEditor
    {
        /// <summary>
        /// Filled in by AddOneOffExpenseAsync before the dialog is shown; null! only satisfies the
        /// nullable check.
        /// </summary>
        public BillingView view = null!;
        public ComboBox supplier = null!;
        public TextBox description = null!, number = null!, reference = null!;
        public CalendarDatePicker date = null!, due = null!;
        public NumberBox amount = null!, tax = null!;
        public TextBlock error = null!;
        public ContentDialog dialog = null!;
        /// <summary>
        /// detailedSource picks the per-item editors over the single amount and VAT boxes.
        /// </summary>
        public bool detailedSource, saved;
        public List<Action> itemReaders = null!;
        /// <summary>
        /// standardItemId may be taken from the edited document's first allocation. savedDocumentId
        /// is returned only when saved is true.
        /// </summary>
        public int? standardItemId, personalUnitId, savedDocumentId;
        public DateTime period;
        public int entranceId, buildingId;
        /// <summary>
        /// original is null for a new expense, and originalItems is then an empty array.
        /// </summary>
        public JObject? original;
        public JArray originalItems = null!;
        public Func<JObject, bool>? buildingMapFilter;
    }

    /// <summary>A flyout that registers a supplier of the building and selects it in the given list.</summary>
    private Flyout CreateSupplierForm(int buildingId, ComboBox supplier)
    {
        // previousIds and insertedName start empty; the form's controls are assigned below before
        // the flyout is returned.
        var form = new SupplierForm { owner = this, buildingId = buildingId, supplier = supplier, previousIds = new HashSet<int>(), insertedName = string.Empty };
        var panel = new StackPanel { Spacing = 8, Width = 300 };
        panel.Children.Add(DetailText(T("Нов добавувач", "New supplier"), 16));
        form.type = new ComboBox { Header = T("Тип", "Type"), HorizontalAlignment = HorizontalAlignment.Stretch };
        form.type.Items.Add(T("Правно лице", "Company"));
        form.type.Items.Add(T("Физичко лице", "Individual"));
        // Company is the default type.
        form.type.SelectedIndex = 0;
        panel.Children.Add(form.type);
        // Each Field call adds its box to the panel at once, so the form shows its fields in call
        // order.
        TextBox Field(string mk, string en) { var box = new TextBox { Header = T(mk, en) }; panel.Children.Add(box); return box; }
        form.name = Field("Назив/име", "Name"); form.tax = Field("Даночен број", "Tax number"); form.address = Field("Адреса", "Address");
        form.contact = Field("Контакт лице", "Contact person"); form.phone = Field("Телефон", "Phone"); form.email = Field("Е-пошта", "Email");
        form.account = Field("Сметка", "Account"); form.note = Field("Забелешка", "Note");
        form.error = DetailText(string.Empty, 13);
        panel.Children.Add(form.error);
        var buttons = new StackPanel { Orientation = Orientation.Horizontal, Spacing = 8 };
        form.save = new Button { Content = T("Зачувај", "Save") };
        form.cancel = new Button { Content = T("Откажи", "Cancel") };
        buttons.Children.Add(form.save); buttons.Children.Add(form.cancel);
        panel.Children.Add(buttons);
        form.flyout = new Flyout { Content = new ScrollViewer { Content = panel, MaxHeight = 480 } };
        // While saving is set, the flyout refuses to close, even through the Cancel button.
        form.flyout.Closing += (_, args) => { if (form.saving) args.Cancel = true; };
        form.save.Click += form.SaveClick;
        form.cancel.Click += (_, _) => form.flyout.Hide();
        return form.flyout;
    }

    private sealed partial class SupplierForm
    {
        public BillingView owner = null!;
        public int buildingId, insertedId;
        /// <summary>
        /// saving is the flag checked by the flyout's Closing handler.
        /// </summary>
        public bool saving, inserted;
        public string insertedName = string.Empty;
        public HashSet<int> previousIds = null!;
        public ComboBox type = null!, supplier = null!;
        public TextBox name = null!, tax = null!, address = null!, contact = null!, phone = null!, email = null!, account = null!, note = null!;
        public TextBlock error = null!;
        public Button save = null!, cancel = null!;
        public Flyout flyout = null!;
    }

    // ---- the draft's split -------------------------------------------------------------------

    private sealed partial class ExpenseSplit
    {
        public BillingView view = null!;
        public JObject entrance = null!;
        public List<JObject> units = null!;
        public List<DraftInvoiceLine> result = null!;
        public Func<JObject, decimal> weightOf = null!;
        public decimal denominator;
        public decimal equalTotal;
        public bool byShare;
    }

    /// <summary>
    /// Wraps one label. The standard property builds a new caption on every read instead of caching
    /// one.
    /// </summary>
    private sealed record StandardCaption(string Label);

    /// <summary>The caption of the standard-item dialogs.</summary>
    private StandardCaption standard => new(T("Стандардна ставка", "Standard item"));
}
