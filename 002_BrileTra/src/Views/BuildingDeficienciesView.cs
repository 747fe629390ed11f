/*
 * Shows the deficiencies found for one building as a searchable table, with an inline editor and a
 * "Find form" link on each row. LoadAsync prepares the registry on the first load, fetches a
 * portfolio snapshot and runs the audit on a background thread. It then passes the result to
 * SetResult, which discards older captures and calls Render. Render rebuilds the rows only when
 * the result object or the server language has changed; otherwise it only shows or hides rows to
 * match the search text. All inline editors share one cached snapshot task, which is cleared after
 * a save, and a save marks the view stale instead of reloading it.
 */
using Microsoft.UI;
using Microsoft.UI.Text;
using Microsoft.UI.Xaml;
using Microsoft.UI.Xaml.Controls;
using BrileTra.Services;
using BrileTra.Infrastructure;
using WinRT.Interop;
using Windows.Storage.Pickers;
using Windows.Storage;
namespace BrileTra.Views;

internal sealed class BuildingDeficienciesView : UserControl
{
    private readonly LocalizationService _language; private readonly RootGateway _gateway; private readonly root.User_Connection _connection; private readonly root.Managed_Object _building; private readonly root.User _user; private readonly Window _owner;
    /// <summary>
    /// Snapshot task shared by every inline editor; null means the next editor request starts a new
    /// fetch.
    /// </summary>
    private Task<BuildingAuditSnapshot>? _editorSnapshot;
    /// <summary>
    /// Both dictionaries are keyed by deficiency Key and are refilled together whenever Render
    /// rebuilds the rows.
    /// </summary>
    private readonly Dictionary<string, FrameworkElement> _editors = []; private readonly Dictionary<string, ListViewItem> _rows = [];
    /// <summary>
    /// Record which result and language the current list items were built from, so Render can tell
    /// when it must rebuild.
    /// </summary>
    private BuildingAuditResult? _renderedResult; private string? _renderedLanguage; private ListViewItem? _emptyRow; private readonly TextBlock _title = new() { FontSize = 24, FontWeight = FontWeights.SemiBold };
    private readonly TextBlock _law = new() { TextWrapping = TextWrapping.Wrap }; private readonly TextBlock _summary = new() { TextWrapping = TextWrapping.Wrap }; private readonly TextBlock _status = new() { TextWrapping = TextWrapping.Wrap };
    private readonly Button _refresh = new(); private readonly AutoSuggestBox _search = new() { Width = 300, QueryIcon = new SymbolIcon(Symbol.Find) }; private readonly ListView _list = new() { SelectionMode = ListViewSelectionMode.None };
    /// <summary>
    /// One header cell per column laid out by Row, filled in by Relocalize.
    /// </summary>
    private readonly TextBlock[] _headers = [new(), new(), new(), new(), new()];
    /// <summary>
    /// _captured holds the snapshot time in UTC and is used by SetResult to reject results captured
    /// earlier.
    /// </summary>
    private BuildingAuditResult? _result; private DateTime? _captured;
    private bool _loading, _prepared, _needsRefresh, _openingCorrection;
    internal event Action? DataSaved;
    internal void MarkStale() => _needsRefresh = true;
    /// <summary>
    /// Loads when the view was marked stale or nothing has been loaded yet; otherwise returns at
    /// once.
    /// </summary>
    internal Task RefreshIfNeededAsync() => _needsRefresh || _result is null ? LoadAsync() : Task.CompletedTask;
    /// <summary>
    /// Supplied by the host; while it is null the "Find form" links do nothing.
    /// </summary>
    internal Func<BuildingDeficiency, Task>? OpenCorrectionAsync { get; set; }
    internal BuildingDeficienciesView(LocalizationService language, RootGateway gateway, root.User_Connection connection, root.Managed_Object building, root.User user, Window owner)
    { _language = language; _gateway = gateway; _connection = connection; _building = building; _user = user; _owner = owner; var root = new Grid { Padding = new Thickness(18), RowSpacing = 12 };
        // Four auto-height rows (title, law text, actions, status), then a star row that gives the
        // table the remaining height.
        for (var i = 0; i < 4; i++) root.RowDefinitions.Add(new() { Height = GridLength.Auto }); root.RowDefinitions.Add(new());
        root.Children.Add(_title);
        var lawDisclosure = new Border { Child = _law, Padding = new(12), CornerRadius = new(8), Background = ThemePalette.Brush(this, "VelriMexSurfaceRaisedBrush") }; Grid.SetRow(lawDisclosure, 1);
        root.Children.Add(lawDisclosure);
        var actions = new Grid { ColumnSpacing = 12 }; actions.ColumnDefinitions.Add(new() { Width = GridLength.Auto }); actions.ColumnDefinitions.Add(new()); actions.ColumnDefinitions.Add(new() { Width = GridLength.Auto });
        actions.Children.Add(_refresh); Grid.SetColumn(_summary, 1); _summary.VerticalAlignment = VerticalAlignment.Center; actions.Children.Add(_summary); Grid.SetColumn(_search, 2); actions.Children.Add(_search); Grid.SetRow(actions, 2); root.Children.Add(actions);
        Grid.SetRow(_status, 3); root.Children.Add(_status);
        // The table never gets narrower than 1120 pixels, so narrow windows scroll sideways
        // instead of squeezing the columns.
        const double contentWidth = 1120; var table = new Grid { MinWidth = contentWidth }; table.RowDefinitions.Add(new() { Height = GridLength.Auto }); table.RowDefinitions.Add(new());
        var header = Row(_headers); foreach (var h in _headers) h.FontWeight = FontWeights.SemiBold;
        table.Children.Add(new Border { Child = header, Background = ThemePalette.Brush(this, "VelriMexSurfaceRaisedBrush"), BorderThickness = new(0, 0, 0, 1), BorderBrush = ThemePalette.Brush(this, "VelriMexBorderBrush") });
        var itemStyle = new Style(typeof(ListViewItem)); itemStyle.Setters.Add(new Setter(Control.HorizontalContentAlignmentProperty, HorizontalAlignment.Stretch)); itemStyle.Setters.Add(new Setter(Control.PaddingProperty, new Thickness(0))); _list.ItemContainerStyle = itemStyle; Grid.SetRow(_list, 1); table.Children.Add(_list);
        // Vertical scrolling is disabled here so the ListView inside handles vertical scrolling
        // itself.
        var scroller = new ScrollViewer { Content = table, HorizontalScrollMode = ScrollMode.Auto, HorizontalScrollBarVisibility = ScrollBarVisibility.Auto, VerticalScrollMode = ScrollMode.Disabled, VerticalScrollBarVisibility = ScrollBarVisibility.Disabled, HorizontalContentAlignment = HorizontalAlignment.Stretch };
        // For example, a 900-pixel viewport keeps the table at 1120 with a horizontal scrollbar,
        // while a 1400-pixel viewport widens it to 1400.
        scroller.SizeChanged += (_, args) => table.Width = Math.Max(contentWidth, args.NewSize.Width);
        var listBorder = new Border { Child = scroller, CornerRadius = new(8), BorderThickness = new(1), BorderBrush = ThemePalette.Brush(this, "VelriMexBorderBrush") }; Grid.SetRow(listBorder, 4); root.Children.Add(listBorder); Content = root;
        // Loaded fetches only when no result exists yet, so a result already passed to SetResult
        // is not fetched again.
        _refresh.Click += async (_, _) => await LoadAsync(); _search.TextChanged += (_, _) => Render(); Loaded += async (_, _) => { if (_result is null) await LoadAsync(); }; Relocalize();
    }
    private string T(string mk, string en) => _language.Translate(mk, en);
    /// <summary>
    /// For example, if the current capture is 10:05 and the incoming one is 10:00, the call is
    /// ignored; if either time is null, the result is accepted. Clearing _renderedResult forces
    /// Render to rebuild, and clearing _editorSnapshot stops editors from using a snapshot from
    /// another capture.
    /// </summary>
    internal void SetResult(BuildingAuditResult result, DateTime? captured)
    { if (_captured is not null && captured is not null && captured < _captured) return; _renderedResult = null; _editorSnapshot = null; _result = result; _captured = captured; _prepared = true; _needsRefresh = false; _status.Text = ""; Render(); }
    /// <summary>
    /// Render runs at the end so the row texts are rebuilt in the new language, because
    /// _renderedLanguage no longer matches.
    /// </summary>
    internal void Relocalize()
    { _title.Text = T("Недостатоци", "Deficiencies") + " · " + _building.Name; _refresh.Content = T("Освежи", "Refresh"); _search.PlaceholderText = T("Пребарај недостатоци", "Search deficiencies"); _headers[0].Text = T("Дел / документ", "Part / document"); _headers[1].Text = T("Недостаток", "Deficiency"); _headers[2].Text = T("Правна основа", "Legal basis"); _headers[3].Text = T("Внес / корекција", "Entry / correction"); _headers[4].Text = T("Форма", "Form"); _law.Text = T("Закон за домување: чл. 3–8, 10–12, 15–24, 27–33, 42–47, 66–68 и 113–114; Правилник за проектирање, чл. 1–3. Списокот ги опфаќа применливите недостатоци во заведените податоци и докази за оваа зграда. Не е потврда за целосна правна или техничка усогласеност.", "Housing Law: Arts. 3–8, 10–12, 15–24, 27–33, 42–47, 66–68 and 113–114; Design Rulebook, Arts. 1–3. The list covers applicable deficiencies in this building's recorded data and evidence. It is not a certificate of complete legal or technical compliance."); Render(); }
    private async Task LoadAsync() {
        // A call made while a load is running returns immediately without waiting for that load.
        if (_loading) return; _loading = true; _refresh.IsEnabled = false; _status.Text = T("Вчитување…", "Loading…");
        try {
            // The three preparation calls run in order before the first snapshot. If any of them
            // fails, _prepared stays false and the next load repeats all three.
            if (!_prepared)
            {
                await _gateway.EnsureBuildingRegistryAsync(_connection);
                await _gateway.EnsureGovernanceAsync(_connection);
                await _gateway.HousingAsync(_connection, "portfolio_prepare");
                _prepared = true;
            }
            var raw = await _gateway.HousingAsync(_connection, "portfolio_snapshot");
            // Parsing and analysis run on the thread pool, which keeps the UI responsive for large
            // portfolios.
            var loaded = await Task.Run(() =>
            {
                var snapshot = new BuildingAuditSnapshot(raw, _connection.Database);
                // If no building has this id, the localized exception below is thrown; if several
                // match, SingleOrDefault throws. Either way the catch block shows the message.
                var selected = snapshot.Buildings.SingleOrDefault(b => BuildingAuditSnapshot.Int(b, "id") == _building.ID)
                    ?? throw new InvalidOperationException(T("Зградата не е во активниот регистар.", "Building is not in the active register."));
                return (Result: BuildingDeficiencyAudit.Analyze(snapshot, selected), Captured: snapshot.CapturedAtUtc, Snapshot: snapshot);
            });
            // The capture time is marked as UTC so that ToLocalTime in Render converts it
            // correctly.
            SetResult(loaded.Result, DateTime.SpecifyKind(loaded.Captured, DateTimeKind.Utc));
            // Set after SetResult, which clears the cache, so editors reuse this snapshot instead
            // of fetching a second one.
            _editorSnapshot = Task.FromResult(loaded.Snapshot);
        }
        catch (Exception ex) { _result = null; Render(); _status.Text = T("Читањето не успеа: ", "Read failed: ") + ex.GetBaseException().Message; }
        finally { _loading = false; _refresh.IsEnabled = true; }
    }
    private void Render()
    {
        // Without a result, every row and editor is dropped, so any unsaved editor input is lost.
        if (_result is null)
        {
            _list.Items.Clear();
            _rows.Clear(); _editors.Clear();
            _renderedResult = null; _emptyRow = null;
            _summary.Text = T("Вкупно: —", "Total: —");
            return;
        }
        // Matches the search text against the subject, the localized text and the legal basis,
        // ignoring case; an empty query matches every deficiency.
        var query = _search.Text?.Trim() ?? ""; var shown = _result.Deficiencies.Where(d => query.Length == 0 || $"{d.Subject} {T(d.Mk, d.En)} {d.Legal}".Contains(query, StringComparison.CurrentCultureIgnoreCase)).ToList();
        _summary.Text = T("Вкупно: ", "Total: ") + _result.Deficiencies.Count + T(" · Прикажани: ", " · Shown: ") + shown.Count + (_captured is null ? "" : T(" · Вчитано: ", " · Loaded: ") + _captured.Value.ToLocalTime().ToString("dd.MM.yyyy HH:mm"));
        // A search change alone never reaches the rebuild, so filtering keeps the existing editors
        // and their unsaved input.
        if (!ReferenceEquals(_renderedResult, _result) || _renderedLanguage != _language.ServerLanguageCode)
        {
            _list.Items.Clear();
            _rows.Clear(); _editors.Clear();
            var stripe = 0;
            foreach (var issue in _result.Deficiencies)
            {
                var openForm = new HyperlinkButton { Content = T("Најди форма", "Find form"), Padding = new Thickness(0, 6, 0, 6), VerticalAlignment = VerticalAlignment.Top };
                openForm.Click += async (_, _) =>
                {
                    // The flag is shared by all rows, so only one correction opens at a time and
                    // clicks made meanwhile are ignored.
                    if (_openingCorrection || OpenCorrectionAsync is null) return;
                    _openingCorrection = true;
                    try { await OpenCorrectionAsync(issue); }
                    catch (Exception ex) { _status.Text = T("Корекцијата не се отвори: ", "Correction could not open: ") + ex.GetBaseException().Message; }
                    finally { _openingCorrection = false; }
                };
                // _editors was cleared above, so this lookup can only find an editor created
                // earlier in the same loop.
                if (!_editors.TryGetValue(issue.Key, out var editor))
                    _editors[issue.Key] = editor = new BuildingDeficiencyInlineEditor(_language, _gateway, _connection, _building, _user, _owner, issue, EditorSnapshotAsync, () =>
                    {
                        _editorSnapshot = null;
                        _needsRefresh = true;
                        DataSaved?.Invoke();
                        _status.Text = T("Промената е зачувана. „Освежи“ повторно ги пресметува недостатоците; незачуваниот внес во другите редови останува до освежување.", "Change saved. Refresh recalculates deficiencies; unsaved entries in other rows remain until refresh.");
                    });
                var row = Row(Label(issue.Subject), Label(Description(T(issue.Mk, issue.En))), Label(issue.Legal), editor, openForm); row.Tag = issue;
                // Rows at even positions get no background and rows at odd positions get the
                // raised surface, producing stripes.
                var content = new Border { Child = row, BorderThickness = new(0, 0, 0, 1), BorderBrush = ThemePalette.Brush(this, "VelriMexBorderBrush"), Background = stripe++ % 2 == 0 ? null : ThemePalette.Brush(this, "VelriMexSurfaceRaisedBrush") };
                var item = new ListViewItem { Content = content, Tag = issue};
                _list.Items.Add(item); _rows.Add(issue.Key, item);
            }
            // Placed after every deficiency row and made visible only when the filter leaves no
            // rows.
            _emptyRow = new ListViewItem();
            _list.Items.Add(_emptyRow);
            _renderedResult = _result; _renderedLanguage = _language.ServerLanguageCode;
        }
        var visible = shown.Select(issue => issue.Key).ToHashSet();
        // Rows are collapsed rather than removed, so their editors survive a change of search
        // text.
        foreach (var row in _rows) row.Value.Visibility = visible.Contains(row.Key) ? Visibility.Visible : Visibility.Collapsed;
        if (_emptyRow is not null)
        {
            _emptyRow.Visibility = shown.Count == 0 ? Visibility.Visible : Visibility.Collapsed;
            // The message is rebuilt on each Render so it matches whether a query is active.
            _emptyRow.Content = Label(query.Length == 0 ? T("Нема евидентирани недостатоци.", "No recorded deficiencies.") : T("Нема резултати за пребарувањето.", "No search results."));
        }
    }
    private static TextBlock Label(string text) => new() { Text = text, TextWrapping = TextWrapping.Wrap, VerticalAlignment = VerticalAlignment.Center, IsTextSelectionEnabled = false };
    /// <summary>
    /// The ??= operator starts a single fetch that concurrent callers share. If the fetch fails,
    /// the cache is cleared so the next call retries, and the exception is rethrown to the editor.
    /// </summary>
    private async Task<BuildingAuditSnapshot> EditorSnapshotAsync() { try { return await (_editorSnapshot ??= FetchEditorSnapshotAsync()); } catch { _editorSnapshot = null; throw; } }
    /// <summary>
    /// Removes the listed words and the whitespace after them, ignoring case; for example, "missing
    /// roof plan" becomes "roof plan".
    /// </summary>
    private static string Description(string text) => System.Text.RegularExpressions.Regex.Replace(text, @"\b(?:недостигаат|недостига|missing)\b\s*", "", System.Text.RegularExpressions.RegexOptions.IgnoreCase).Trim();
    /// <summary>
    /// The header and every data row use these same five column widths (155, star with a 220
    /// minimum, 145, 1.25 star with a 370 minimum, 110), so the columns line up; cells are placed
    /// left to right in the order given.
    /// </summary>
    private static Grid Row(params FrameworkElement[] cells)
    {
        var grid = new Grid { Padding = new Thickness(12), ColumnSpacing = 16 };
        grid.ColumnDefinitions.Add(new() { Width = new GridLength(155) }); grid.ColumnDefinitions.Add(new() { Width = new GridLength(1, GridUnitType.Star), MinWidth = 220 }); grid.ColumnDefinitions.Add(new() { Width = new GridLength(145) }); grid.ColumnDefinitions.Add(new() { Width = new GridLength(1.25, GridUnitType.Star), MinWidth = 370 }); grid.ColumnDefinitions.Add(new() { Width = new GridLength(110) });
        for (var i = 0; i < cells.Length; i++) { Grid.SetColumn(cells[i], i); cells[i].VerticalAlignment = VerticalAlignment.Top; grid.Children.Add(cells[i]); } return grid;
    }
    /// <summary>
    /// Fetches and parses a fresh snapshot for editors without running the deficiency analysis.
    /// </summary>
    private async Task<BuildingAuditSnapshot> FetchEditorSnapshotAsync() => new BuildingAuditSnapshot(await _gateway.HousingAsync(_connection, "portfolio_snapshot"), _connection.Database);
}
