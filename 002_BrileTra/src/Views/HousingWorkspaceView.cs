/*
 * A WinUI control for one building's housing workspace, with a toolbar, a status line, a body and,
 * unless inline, a side panel of billing blockers. Loading ensures governance, fetches the
 * workspace JSON through the gateway, re-reads the open document and record by id, then rebuilds
 * the current section. Work launched through Run is serialized by a busy flag that disables the
 * control; afterwards Run rearranges the editors, refreshes the blockers when not inline, retries
 * correction focus and applies any deferred relocalization. Correction focus is requested by a
 * code and applied on a low-priority dispatcher pass once the editor is loaded, choosing a
 * registered field control or the first enabled input.
 */
using Microsoft.UI.Dispatching; using Microsoft.UI.Xaml; using Microsoft.UI.Xaml.Controls; using BrileTra.Infrastructure; using BrileTra.Services;
using Newtonsoft.Json.Linq; using System; using System.Collections.Generic; using System.Linq; using System.Threading.Tasks; using root; using Windows.Foundation;
namespace BrileTra.Views;

public sealed partial class HousingWorkspaceView : UserControl
{
    readonly StackPanel _blockers = new() { Spacing = 12 };
    bool _refreshSettingsAfterCorrection;
    /// <summary>
    /// Pending correction code; it stays set until a target control is found, so later
    /// QueueCorrectionFocus calls keep retrying it.
    /// </summary>
    string? _correctionCode;
    /// <summary>
    /// Becomes true after the first completed Load; focus requests before then are held back.
    /// </summary>
    bool _workspaceLoaded;
    readonly LocalizationService _localization; readonly RootGateway _gateway; readonly User_Connection _connection; readonly Managed_Object _building; readonly Window _window; readonly int? _resident; readonly bool _inline;
    JObject _workspace = new(); JObject _document = new(); JObject? _settingsDraft; JObject? _billingDraft; bool _relocalizePending;
    JObject? _preview; JObject? _lastSeries; string _section; string _requestId = Guid.NewGuid().ToString();
    readonly Grid _root = new(); readonly StackPanel _toolbar = new() { Orientation = Orientation.Horizontal, Spacing = 8 };
    readonly TextBlock _status = new() { TextWrapping = TextWrapping.Wrap }; readonly Grid _body = new() { ColumnSpacing = 18 };
    bool _busy;
    /// <summary>
    /// Readers copy control values back into the JSON drafts; the dictionary maps a field key to
    /// its control so correction focus can find it.
    /// </summary>
    readonly List<Action> _readers = new(); readonly Dictionary<string, Control> _correctionFields = new();
    readonly List<(JObject Target, string Field, Control Control)> _contextCorrectionFields = new();
    StackPanel _editor = new(); ListView _list = new(); readonly List<JObject> _displayed = new(); NumberBox? _year; NumberBox? _month; ComboBox? _entrance; Button? _issue;
    readonly List<Action> _itemReaders = new(); BuildingCorrectionTarget? _detailedCorrection; BuildingCorrectionTarget? _inlineTarget;
    ComboBox? _correctionLedgerAction; ComboBox? _correctionLedgerChoice;
    JObject _record = new();

    /// <summary>
    /// Appends the remaining _displayed rows in batches of 150, yielding between batches to keep
    /// the UI responsive; for example 320 rows arrive as 150, 300, then 320, with progress in the
    /// status line. It starts from the current item count, so a partly filled list only gets the
    /// rest.
    /// </summary>
    async Task AppendRemaining()
    {
        const int size = 150;
        while (_list.Items.Count < _displayed.Count)
        {
            int start = _list.Items.Count; int end = Math.Min(start + size, _displayed.Count);
            for (int i = start; i < end; i++) _list.Items.Add(_displayed[i]);
            _status.Text = T("Вчитани редови: ", "Rows loaded: ") + _list.Items.Count + " / " + _displayed.Count + ".";
            await Task.Yield();
        }
        if (_displayed.Count == 0) _status.Text = T("Нема записи за прикажување.", "No records to display.");
    }

    void InitializeBlockers()
    {
        var border = new Border { Padding = new(16), CornerRadius = new(8), BorderThickness = new(1), BorderBrush = ThemePalette.Brush(this, "VelriMexBorderBrush"), Background = ThemePalette.Brush(this, "VelriMexSurfaceRaisedBrush"), Child = new ScrollViewer { Content = _blockers, HorizontalScrollBarVisibility = ScrollBarVisibility.Disabled } };
        bool wasInactive = false;
        // On a change from deactivated to active while visible, governance is ensured on a
        // background thread with errors swallowed, then the blockers are refreshed and focus
        // retried on the UI thread.
        _window.Activated += (_, args) =>
        {
            var inactive = args.WindowActivationState == WindowActivationState.Deactivated;
            if (wasInactive && !inactive && Visibility == Visibility.Visible) _ = Task.Run(async () => { try { await _gateway.EnsureGovernanceAsync(_connection); } catch { } }).ContinueWith(_ => DispatcherQueue.TryEnqueue(async () => { await RefreshBlockersAsync(); QueueCorrectionFocus(); }));
            wasInactive = inactive;
        };
        // Column 1 is the 310-pixel side column, which the constructor adds only when not inline.
        Grid.SetColumn(border, 1); Grid.SetRowSpan(border, 4); _root.Children.Add(border);
    }

    async Task RefreshBlockersAsync()
    {
        _blockers.Children.Clear();
        Heading(_blockers, "Пречки за фактурирање", "Billing blockers");
        try
        {
            var x = await _gateway.HousingAsync(_connection, "readiness", _building.ID);
            // Keeps checks marked as billing requirements whose "ready" is not true; a missing or
            // null "ready" counts as not ready.
            var rows = A(x, "checks").OfType<JObject>().Where(row => row.Value<bool?>("billing_requirement") == true && row.Value<bool?>("ready") != true).ToList();
            Detail(_blockers, rows.Count == 0 ? T("Нема заведени пречки за фактурирање.", "No recorded billing blockers.") : T("Кликнете на недостаток за корекција.", "Select a missing requirement to correct it."));
            foreach (var row in rows)
            {
                string? code = S(row, "code");
                var button = new Button { HorizontalAlignment = HorizontalAlignment.Stretch, HorizontalContentAlignment = HorizontalAlignment.Left, Padding = new(12), Content = new TextBlock { Text = "• " + HousingReadinessNavigation.Label(row, _localization), TextWrapping = TextWrapping.Wrap } };
                button.Click += async (_, _) =>
                {
                    // When navigation yields a detailed target, the section is switched and the
                    // workspace reloaded before focusing; the unit registry and fund-account codes
                    // open their own windows; otherwise focus falls back to the code.
                    if (await HousingReadinessNavigation.OpenAsync(code, _connection, _gateway, _localization) is { } target)
                    {
                        _detailedCorrection = target;
                        _section = target.Section;
                        // Run ignores the call if other work is still busy, in which case the
                        // section may not switch its content.
                        await Run(Load);
                        QueueDetailedCorrection();
                    }
                    else if (code is "units" or "shares" or "owners" or "invoice_holders" or "holders" or "bank_accounts")
                        await Run(() => HousingReadinessNavigation.OpenAsync(_localization, _gateway, _connection, _building.ID, code, _window));
                    else RequestCorrectionFocus(code);
                };
                _blockers.Children.Add(button);
                if (!string.IsNullOrWhiteSpace(S(row, "legal_basis"))) Detail(_blockers, S(row, "legal_basis"));
            }
        }
        catch (Exception e) { Detail(_blockers, T("Проверката не успеа: ", "Check failed: ") + e.GetBaseException().Message); }
        // The work is a no-op because Run's finally block refreshes the blockers, so a click still
        // re-queries readiness.
        Button(_blockers, "Освежи недостатоци", "Refresh blockers", () => Task.CompletedTask);
    }

    /// <summary>
    /// Lists draft and final management contracts, keeping drafts visible but disabled; the reader
    /// writes the selected id back into settings, or 0 for "None".
    /// </summary>
    void ManagementContractChoice(StackPanel panel, JObject settings)
    {
        var choice = new ComboBox { Tag = "management_contract_id", Header = T("Потврден договор за управување", "Final management contract"), HorizontalAlignment = HorizontalAlignment.Stretch };
        choice.Items.Add(new ComboBoxItem { Content = T("Без избор", "None"), Tag = 0 });
        foreach (var row in Rows("managed_object_governance").Where(r => S(r, "kind") == "management_contract" && S(r, "status") is "draft" or "final"))
        {
            bool final = S(row, "status") == "final";
            choice.Items.Add(new ComboBoxItem { Tag = I(row, "id"), IsEnabled = final, Content = Label(row) + " · " + (final ? T("Потврден", "Final") : T("Нацрт — потребна е потврда", "Draft — finalization required")) });
        }
        // The saved id is restored only if it matches an enabled item; a draft or unknown id falls
        // back to "None".
        choice.SelectedItem = choice.Items.OfType<ComboBoxItem>().FirstOrDefault(x => x.IsEnabled && Convert.ToInt32(x.Tag) == I(settings, "management_contract_id")) ?? choice.Items[0];
        _correctionFields["management_contract_id"] = choice; panel.Children.Add(choice);
        _readers.Add(() => settings["management_contract_id"] = Convert.ToInt32((choice.SelectedItem as ComboBoxItem)?.Tag ?? 0));
    }

    public void RequestCorrectionFocus(string? code)
    {
        _correctionCode = code;
        QueueCorrectionFocus();
    }

    /// <summary>
    /// A detailed target takes precedence; otherwise nothing happens while busy, before the first
    /// load or without a code, and Run or window activation calls this again later.
    /// </summary>
    void QueueCorrectionFocus()
    {
        if (_detailedCorrection is not null) { QueueDetailedCorrection(); return; }
        if (_busy || !_workspaceLoaded || _correctionCode is null) return;
        DispatcherQueue.TryEnqueue(DispatcherQueuePriority.Low, () =>
        {
            // State is checked again because it can change between queuing and dispatch.
            if (_busy || !IsEnabled || _correctionCode is null || !IsLoaded) return;
            // If the editor is not yet in the visual tree, focus is retried from its Loaded event.
            if (!_editor.IsLoaded) { _editor.Loaded += (_, _) => QueueCorrectionFocus(); return; }
            // Maps the correction code to candidate field keys; unknown codes get no candidates.
            string[] locations = _correctionCode switch
            {
                "settings" => ["issuer_name", "issuer_address", "issuer_tax_number", "management_contract_id", "payment_due_days", "payment_due_clause", "construction_year", "construction_kind"],
                "license" => ["manager_license_number", "manager_license_until", "manager_license_reference"],
                "maintenance_plan" or "municipality" => ["number", "title", "document_reference"],
                "privacy" => ["retention_years", "data_basis"],
                _ => []
            };
            // A candidate equal to the code itself wins, otherwise the first candidate with a
            // registered control; with code "license" and only manager_license_until registered,
            // that field is chosen.
            string? key = locations.FirstOrDefault(field => field == _correctionCode) ?? locations.FirstOrDefault(_correctionFields.ContainsKey);
            // Without a matching key, the first enabled text, combo, number or date input in the
            // editor is used.
            Control? target = key is not null ? _correctionFields[key] : HousingCorrectionFocus.Controls(_editor).FirstOrDefault(control => control.IsEnabled && (control is TextBox or ComboBox or NumberBox or CalendarDatePicker));
            if (target is null) return;
            // Cleared only once a target exists, so a failed lookup leaves the request pending.
            _correctionCode = null;
            _status.Text = T("Корекција: ", "Correction: ") + Convert.ToString(target is TextBox t ? t.Header : target is NumberBox n ? n.Header : target is ComboBox combo ? combo.Header : target is CalendarDatePicker date ? date.Header : null);
            // In the settings section, the draft's validation message is appended so the user sees
            // why the field needs correcting.
            if (_section == "settings" && S(_settingsDraft, "validation_message").Length > 0) _status.Text += " — " + S(_settingsDraft, "validation_message");
            HousingCorrectionFocus.Focus(target);
        });
    }

    internal event Action? DataSaved;
    public HousingWorkspaceView(LocalizationService localization, RootGateway gateway, User_Connection connection, Managed_Object building, Window window, string section = "billing", int? residentId = null, bool inline = false)
    {
        _localization = localization; _gateway = gateway; _connection = connection; _building = building; _window = window; _section = section; _resident = residentId; _inline = inline;
        // Column 0 holds the main content; the blockers column and its activation handler exist
        // only when not inline.
        _root.Padding = new(18); _root.RowSpacing = 12; _root.ColumnSpacing = 16; _root.ColumnDefinitions.Add(new ColumnDefinition()); if (!_inline) { _root.ColumnDefinitions.Add(new ColumnDefinition { Width = new(310) }); InitializeBlockers(); }
        for (int i = 0; i < 3; i++) _root.RowDefinitions.Add(new RowDefinition { Height = GridLength.Auto });
        // Rows 0 to 2 size to content and row 3, the body, takes the remaining height.
        _root.RowDefinitions.Add(new RowDefinition());
        _root.Children.Add(new ScrollViewer { Content = _toolbar, HorizontalScrollBarVisibility = ScrollBarVisibility.Auto, VerticalScrollBarVisibility = ScrollBarVisibility.Disabled });
        Grid.SetRow(_status, 2); _root.Children.Add(_status);
        Grid.SetRow(_body, 3); _root.Children.Add(_body);
        Content = _root;
        // Inline mode drops the padding, lets the body size to content and hides the toolbar,
        // which is child 0 here because no blocker border was added.
        if (_inline) { _root.Padding = new(0); _root.RowDefinitions[3].Height = GridLength.Auto; _root.Children[0].Visibility = Visibility.Collapsed; }
        // Reloads every time the control is loaded into the tree, not just the first time.
        Loaded += async (_, _) => await Run(Load);
        Relocalize();
    }
    string T(string mk, string en) => _localization.Translate(mk, en);
    /// <summary>
    /// Readers return 0, an empty string or a new empty array for null tokens or missing keys, so
    /// callers never test for null.
    /// </summary>
    static int I(JToken? n, string k) => n?.Value<int?>(k) ?? 0; static decimal D(JToken? n, string k) => n?.Value<decimal?>(k) ?? 0M;
    static string S(JToken? n, string k) => n?.Value<string>(k) ?? ""; static JArray A(JToken? n, string k) => n?[k] as JArray ?? new();
    /// <summary>
    /// An empty string is read as no date rather than parsed.
    /// </summary>
    static DateTime? Dt(JToken? n, string k) => n?[k] is JValue { Value: "" } ? null : n?.Value<DateTime?>(k);
    IEnumerable<JObject> Rows(string name) => A(_workspace, name).OfType<JObject>();
    /// <summary>
    /// Rows with body_json are labelled from the parsed body plus the row status; others from their
    /// top-level fields, and empty parts are skipped.
    /// </summary>
    string Label(JToken n)
    {
        if (S(n, "body_json").Length > 0) { var b = JObject.Parse(S(n, "body_json")); return string.Join(" · ", new[] { S(b, "Number"), S(b, "Title"), S(b, "number"), S(b, "title"), S(b, "document_number"), S(b, "description"), S(n, "status") }.Where(x => x.Length > 0)); }
        return string.Join(" · ", new[] { S(n, "name"), S(n, "code"), S(n, "unit_number"), S(n, "recipient_name"), S(n, "surname"), S(n, "number"), S(n, "title"), S(n, "document_number") }.Where(x => x.Length > 0));
    }
    Button Button(StackPanel panel, string mk, string en, Func<Task> work)
    { var b = new Button { Content = T(mk, en) }; b.Click += async (_, _) => await Run(work); panel.Children.Add(b); return b; }

    /// <summary>
    /// Calls made while busy are dropped, not queued; an exception's base message goes to the
    /// status line.
    /// </summary>
    async Task Run(Func<Task> action)
    {
        if (_busy) return;
        _busy = true; IsEnabled = false;
        try { await action(); }
        catch (Exception e) { _status.Text = e.GetBaseException().Message; }
        finally
        {
            ArrangeWorkspaceEditors();
            if (!_inline) await RefreshBlockersAsync();
            _busy = false; IsEnabled = true; QueueCorrectionFocus();
            // Relocalization requested during work is applied only after the busy flag clears.
            if (_relocalizePending) { _relocalizePending = false; Relocalize(); }
        }
    }

    async Task Load()
    {
        // The settings draft is cleared so the next section build starts from the fresh workspace.
        await _gateway.EnsureGovernanceAsync(_connection); _workspace = await _gateway.HousingAsync(_connection, "workspace", _building.ID); _settingsDraft = null;
        if (I(_document, "id") > 0)
        {
            // The open document is looked up again by id; if it is gone, the previous object is
            // kept.
            var doc = Rows("managed_object_incoming_documents").FirstOrDefault(x => I(x, "id") == I(_document, "id"));
            if (doc is not null) _document = await ReadDocument(doc);
        }
        // _record is replaced by the parsed body_json of the matching row, not by the row itself.
        if (I(_record, "id") > 0) { var r = Rows("housing_records").FirstOrDefault(x => I(x, "id") == I(_record, "id")); if (r is not null) _record = JObject.Parse(S(r, "body_json")); }
        _workspaceLoaded = true;
        BuildSection(); _status.Text = T("Податоците се вчитани.", "Data loaded.");
    }
}
