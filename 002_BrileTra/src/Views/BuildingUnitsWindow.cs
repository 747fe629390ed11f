/*
 * Lets a user browse a building's register of unit parts and jump straight to the editor that
 * corrects a reported problem. Correction requests (deficiencies, readiness codes, invoice
 * holders) are stored in fields. They are applied only once the registry is loaded and the window
 * is not busy, usually through the dispatcher queue. Each one selects a unit and opens the
 * matching editor, with _editorCorrectionField naming the control that WireCorrectionFocus focuses
 * when the dialog opens. Inserts and saves run through ExecuteMutationAsync and then reload the
 * registry with the affected unit selected. The window runs either standalone or hosted, in which
 * case its root is moved into another view.
 */
using System.Collections.ObjectModel;
using Microsoft.UI.Dispatching;
using Microsoft.UI.Xaml;
using Microsoft.UI.Xaml.Controls;
using Windows.UI.ViewManagement;
using BrileTra.Infrastructure;
using BrileTra.Models;
using BrileTra.Services;

namespace BrileTra.Views;

public sealed partial class BuildingUnitsWindow
{
    /// <summary>
    /// The guards are checked again inside the callback because the window may close or become busy
    /// before the low-priority work runs. The request is cleared before any await, so a later call
    /// cannot apply the same correction twice.
    /// </summary>
    private void QueueDeficiencyCorrection()
    {
        if (_isClosed || _isBusy || !WindowRoot.IsLoaded || _deficiencyCorrection is null) return;
        DispatcherQueue.TryEnqueue(DispatcherQueuePriority.Low, async () =>
        {
            if (_isClosed || _isBusy || _deficiencyCorrection is not { } target) return;
            _deficiencyCorrection = null;
            // The finally block resets _editorCorrectionField even when an editor throws, so
            // dialogs opened later in the normal way do not try to focus a correction field.
            try
            {
                // A positive UnitId targets one specific unit. Otherwise the first non-archived
                // "special" part is used, and the "new" paths below can still run without any
                // unit.
                var unit = target.UnitId > 0
                    ? _registry.Units.SingleOrDefault(u => u.ID == target.UnitId && !u.IsArchived)
                    : _registry.Units.FirstOrDefault(u => !u.IsArchived && u.LegalPartKind == "special");
                if (target.UnitId > 0 && unit is null) throw new InvalidOperationException(T("Делот повеќе не постои во регистарот.", "The part no longer exists in the register."));
                if (unit is not null) SelectUnitById(unit.ID);
                _editorCorrectionField = target.Field;
                // Creation paths: a "new_common" request opens a prefilled common-space draft and
                // focuses "new_common". Any other case here, such as "new" or no unit at all,
                // opens an empty editor focused on "numbering".
                if (target.Field is "new" or "new_common" || unit is null)
                {
                    _editorCorrectionField = target.Field == "new_common" ? "new_common" : "numbering";
                    var draft = target.Field == "new_common" ? new BuildingUnitRecord { ObjectID = _building.ID, UnitType = "common_space", LegalPartKind = "common" } : null;
                    var created = await ShowUnitEditorAsync(draft);
                    if (created is not null) await ExecuteMutationAsync(async () => { var id = await _service.InsertUnitAsync(created); await LoadRegistryAsync(id); });
                    return;
                }
                if (target.Field == "holder") { await ShowHolderCorrectionAsync(unit.ID); return; }
                if (target.Section == "party" || target.Field is "owners" or "owner_shares")
                {
                    // Without a record id, the current owner on today's date is edited. If none
                    // exists, person stays null and EditPartyAsync receives null.
                    var person = target.RecordId > 0
                        ? unit.Parties.SingleOrDefault(p => p.ID == target.RecordId)
                        : unit.Parties.FirstOrDefault(p => !p.IsArchived && p.Role == "owner" && BuildingRecordValidity.Current(p, DateTime.Today));
                    if (target.RecordId > 0 && person is null) throw new InvalidOperationException(T("Лицето повеќе не е во овој дел.", "The person no longer belongs to this part."));
                    // Deficiency field names are mapped to the editor's field keys, so "owners"
                    // focuses "name" and "owner_shares" focuses "share"; any other field name
                    // passes through unchanged.
                    _editorCorrectionField = target.Field switch { "owners" => "name", "owner_shares" => "share", _ => target.Field };
                    await EditPartyAsync(person);
                    return;
                }
                if (target.Section == "lease" || target.Field == "lease")
                {
                    var lease = target.RecordId > 0
                        ? unit.Leases.FirstOrDefault(l => l.ID == target.RecordId)
                        : unit.Leases.FirstOrDefault(l => !l.IsArchived && BuildingRecordValidity.Current(l, DateTime.Today));
                    if (target.RecordId > 0 && lease is null) throw new InvalidOperationException(T("Закупот повеќе не постои. Освежете ги недостатоците.", "The lease no longer exists. Refresh deficiencies."));
                    // The tenant must match the lease's TenantPartyID when a lease exists. With no
                    // tenant, a new tenant party is opened instead, because a lease cannot be
                    // edited without one.
                    var tenant = unit.Parties.FirstOrDefault(p => !p.IsArchived && p.Role == "tenant" && (lease is null || p.ID == lease.TenantPartyID));
                    if (tenant is null) { _editorCorrectionField = "name"; await EditPartyAsync(new BuildingUnitPartyRecord { UnitID = unit.ID, Role = "tenant" }); return; }
                    var edited = await ShowLeaseEditorAsync(tenant, lease);
                    if (edited is not null) await ExecuteMutationAsync(async () => { await _service.SaveLeaseAsync(_building.ID, edited); await LoadRegistryAsync(unit.ID); });
                    return;
                }
                await EditSelectedUnitAsync();
            }
            catch (Exception exception) { ShowError(exception.GetBaseException().Message); }
            finally { _editorCorrectionField = null; }
        });
    }

    /// <summary>
    /// Throws when the requested key has no control in the dialog. Focus is deferred to Opened
    /// because the dialog's controls are not ready to take focus before then.
    /// </summary>
    private void WireCorrectionFocus(ContentDialog dialog, Dictionary<string, Control> fields)
    {
        if (_editorCorrectionField is null) return;
        if (!fields.TryGetValue(_editorCorrectionField, out var target)) throw new InvalidOperationException(T("Нема поле за корекција: ", "No correction field: ") + _editorCorrectionField);
        dialog.Opened += (_, _) => Services.HousingCorrectionFocus.Focus(target);
    }

    /// <summary>
    /// Null bounds are open-ended and both ends are inclusive, comparing dates only. For example,
    /// from null and to equal to the checked day gives true.
    /// </summary>
    private static bool CoversDate(DateTime? from, DateTime? to, DateTime date) => (from is null || from.Value.Date <= date.Date) && (to is null || to.Value.Date >= date.Date);

    /// <summary>
    /// A unit counts as having a holder only when exactly one holder record covers the date, so
    /// zero or two overlapping holders both give false. That holder's party must be valid on the
    /// date and be an owner, or a tenant with a lease covering the date.
    /// </summary>
    private static bool HasHolderOn(BuildingUnitRecord unit, DateTime date)
    {
        var holders = unit.InvoiceHolders.Where(holder => CoversDate(holder.ValidFrom, holder.ValidTo, date)).ToList();
        if (holders.Count != 1) return false;
        var party = unit.Parties.FirstOrDefault(person => person.ID == holders[0].PartyID && CoversDate(person.ValidFrom, person.ValidTo, date));
        return party is not null && (party.Role == "owner" ||
            (party.Role == "tenant" && unit.Leases.Any(lease => lease.TenantPartyID == party.ID && CoversDate(lease.StartDate, lease.EndDate, date))));
    }

    private void QueueHolderCorrection(int unitId)
    {
        // _holderCorrectionOpen stops a second holder dialog from opening while one is already
        // shown.
        DispatcherQueue.TryEnqueue(async () =>
        {
            if (_isClosed || _isBusy || _holderCorrectionOpen) return;
            try { await ShowHolderCorrectionAsync(unitId); }
            catch (Exception exception) { ShowError(exception.GetBaseException().Message); }
        });
    }

    private void SetInvoiceHolderButton_Click(object sender, Microsoft.UI.Xaml.RoutedEventArgs e)
    {
        if (_selectedUnit is { IsArchived: false } unit) QueueHolderCorrection(unit.ID);
    }

    /// <summary>
    /// Parameters are kept in fields. The correction is applied at once only if the registry has
    /// units and no operation is running; otherwise it stays stored until ApplyReadinessCorrection
    /// runs.
    /// </summary>
    public void RequestReadinessCorrection(string code, DateTime? billingPeriod = null, int? entranceId = null, int? unitId = null)
    {
        _readinessCorrection = code;
        _holderBillingPeriod = billingPeriod;
        _holderEntranceId = entranceId;
        _holderRequestedUnitId = unitId;
        if (!_isBusy && _registry.Units.Count > 0) ApplyReadinessCorrection();
    }

    private void ApplyReadinessCorrection()
    {
        if (_readinessCorrection is not { } code) return;
        var candidates = _registry.Units.Where(unit => !unit.IsArchived && unit.LegalPartKind == "special").ToList();
        if (code == "holders")
        {
            // The holder check date is the day before the same day of the next month. For a period
            // given as the first day of a month, that is the month's last day; for example, day 1
            // of March gives 31 March. Without a period, today is used.
            var holderDate = _holderBillingPeriod is { } period ? period.AddMonths(1).AddDays(-1) : DateTime.Today;
            candidates = candidates.Where(candidate => _holderEntranceId is null || candidate.EntranceID == _holderEntranceId).ToList();
            // Priority is the explicitly requested unit, then the first candidate without a valid
            // holder on that date, then any candidate. A null requested id matches nothing.
            var holderUnit = candidates.FirstOrDefault(candidate => candidate.ID == _holderRequestedUnitId)
                ?? candidates.FirstOrDefault(candidate => !HasHolderOn(candidate, holderDate))
                ?? candidates.FirstOrDefault();
            _readinessCorrection = null;
            if (holderUnit is not null)
            {
                SelectUnitById(holderUnit.ID);
                QueueHolderCorrection(holderUnit.ID);
            }
            return;
        }
        // For "area", the target is the first unit lacking area and building share. Every other
        // code looks for missing technical evidence, and the first candidate is the fallback.
        var target = candidates.FirstOrDefault(candidate => code switch
            {
                "area" => !Evaluate(candidate).HasAreaAndBuildingShare,
                _ => !Evaluate(candidate).HasTechnicalEvidence
            }) ?? candidates.FirstOrDefault();
        if (target is null) { Services.HousingCorrectionFocus.Focus(UnitsList); return; }
        SelectUnitById(target.ID);
        _readinessCorrection = null;
        // Focus is queued so the selection and its detail panels can update first. Tags "area" and
        // "compliance" locate the detail control to focus, with UnitsList as the fallback.
        DispatcherQueue.TryEnqueue(() =>
        {
            Control focusTarget;
            if (code != "holders")
            {
                var tag = code == "area" ? "area" : "compliance";
                focusTarget = Services.HousingCorrectionFocus.Controls(WindowRoot).FirstOrDefault(control => control.Tag as string == tag) ?? UnitsList;
            }
            else if (PartiesList.Items.Count > 0) focusTarget = PartiesList;
            else focusTarget = AddPartyButton;
            Services.HousingCorrectionFocus.Focus(focusTarget);
        });
    }

    /// <summary>
    /// The three collections are bound as ItemsSource in the constructor and hold the filtered rows
    /// shown in the lists.
    /// </summary>
    private readonly ObservableCollection<BuildingUnitListItem> _visibleUnits = [];
    private readonly ObservableCollection<BuildingUnitPartyListItem> _visibleParties = [];
    private readonly ObservableCollection<BuildingUnitLeaseListItem> _visibleLeases = [];
    private readonly UISettings _uiSettings = new();
    private readonly AccessibilitySettings _accessibilitySettings = new();
    private BuildingUnitRegistryData _registry = new();
    private IReadOnlyList<BuildingEntranceRecord> _entrances = [];
    private IReadOnlyList<BuildingFloorRecord> _floors = [];
    /// <summary>
    /// The default filter "active" is also restored by SelectUnitById so the selected unit is
    /// visible.
    /// </summary>
    private string _activeFilter = "active";
    private string _activeScope = "building";
    /// <summary>
    /// Each entry pairs a marker TextBlock with a brush.
    /// </summary>
    private readonly List<(TextBlock Mark, Microsoft.UI.Xaml.Media.Brush Brush)> _correctionHighlights = [];

    /// <summary>
    /// The three services share the same gateway, connection and user. In hosted mode the title
    /// bar, icon, size, centering, system theme and window-change handlers are skipped, because
    /// another view owns the surface.
    /// </summary>
    public BuildingUnitsWindow(
        LocalizationService localization,
        RootGateway gateway,
        root.User user,
        root.User_Connection connection,
        root.Managed_Object building,
        BuildingFloorRecord? initialFloor = null,
        bool hosted = false)
    {
        _localization = localization;
        _user = user;
        _connection = connection;
        _building = building;
        _isHosted = hosted;
        _initialFloor = initialFloor;
        _service = new BuildingUnitRegistryService(gateway, connection, user);
        _entranceService = new BuildingEntranceService(gateway, connection, user);
        _floorService = new BuildingFloorService(gateway, connection, user);
        // Must run before any named control such as UnitsList or AppTitleBar is touched.
        InitializeComponent();
        if (!_isHosted)
        {
            ExtendsContentIntoTitleBar = true;
            SetTitleBar(AppTitleBar.DragRegion);
            AppTitleBar.LanguageChanged += AppTitleBar_LanguageChanged;
            var icon = Path.Combine(AppContext.BaseDirectory, "Assets", "AppIcon.ico");
            if (File.Exists(icon)) AppWindow.SetIcon(icon);
        }
        UnitsList.ItemsSource = _visibleUnits;
        PartiesList.ItemsSource = _visibleParties;
        LeasesList.ItemsSource = _visibleLeases;
        if (!_isHosted) ApplySystemTheme();
        ApplyLanguage();
        if (!_isHosted)
        {
            AppWindow.Resize(new Windows.Graphics.SizeInt32(1320, 860));
            CenterWindow();
        }
        WindowRoot.Loaded += WindowRoot_Loaded;
        if (!_isHosted)
        {
            AppWindow.Changed += AppWindow_Changed;
            _uiSettings.ColorValuesChanged += UISettings_ColorValuesChanged;
        }
        Closed += BuildingUnitsWindow_Closed;
    }

    public event EventHandler? RegistryChanged;
    public event Action<int?>? SelectedUnitChanged;

    /// <summary>
    /// The inputs are copied into lists, so later changes to the caller's collections do not reach
    /// this window.
    /// </summary>
    public void SetStructureData(IReadOnlyList<BuildingEntranceRecord> entrances, IReadOnlyList<BuildingFloorRecord> floors)
    {
        _entrances = entrances.ToList();
        _floors = floors.ToList();
    }

    /// <summary>
    /// The filter is re-applied only when the active scope depends on the id that changed. The
    /// "building" scope is never affected. The _isApplyingUnitFilter check avoids re-entering a
    /// filter pass that is already running.
    /// </summary>
    public void SetScopeContext(int? entranceId, int? floorId)
    {
        var entranceChanged = _scopeEntranceId != entranceId;
        var floorChanged = _scopeFloorId != floorId;
        _scopeEntranceId = entranceId; _scopeFloorId = floorId;
        bool affected = _activeScope switch { "entrance" => entranceChanged, "floor" => floorChanged,
            _ => false };
        if (ScopeBox is not null && affected && !_isApplyingUnitFilter) ApplyUnitFilter(_selectedUnit?.ID);
    }

    /// <summary>
    /// Hosted only. This hides the page header, fixes column widths and puts the checks panel at
    /// index 2, or at the end if there are fewer children. The Contains check keeps repeated calls
    /// from inserting the panel twice.
    /// </summary>
    public void AttachStructurePanels(FrameworkElement structurePanel, FrameworkElement checksPanel)
    {
        if (!_isHosted) throw new InvalidOperationException("The merged structure layout is available only for hosted registry views.");
        PageHeader.Visibility = Visibility.Collapsed;
        RegistryLayoutGrid.RowDefinitions[0].Height = new GridLength(0); RegistryLayoutGrid.Padding = new Thickness(0);
        RegistryBodyGrid.ColumnDefinitions[0].Width = new GridLength(380); RegistryBodyGrid.ColumnDefinitions[1].Width = new GridLength(360);
        structurePanel.ClearValue(Grid.ColumnProperty); checksPanel.ClearValue(Grid.ColumnProperty);
        StructureHost.Content = structurePanel; StructureHost.Visibility = Visibility.Visible;
        if (!RegistryDetailsStack.Children.Contains(checksPanel))
            RegistryDetailsStack.Children.Insert(Math.Min(2, RegistryDetailsStack.Children.Count), checksPanel);
    }

    /// <summary>
    /// Before the first load, the id is parked in _pendingUnitId. Re-selecting the current unit
    /// refreshes it. Otherwise the filter is reset to "active" and the search is cleared so the
    /// target is not filtered out.
    /// </summary>
    public void SelectUnitById(int unitId)
    {
        if (_registry.Units.Count == 0) { _pendingUnitId = unitId; return; }
        if (_selectedUnit?.ID == unitId) { SelectUnit(_selectedUnit); return; }
        _activeFilter = "active";
        if (!string.IsNullOrEmpty(SearchBox.Text)) SearchBox.Text = string.Empty;
        RebuildFilterItems();
        ApplyUnitFilter(unitId);
    }

    /// <summary>
    /// WindowRoot is detached from the window with Content = null so it can be placed into another
    /// parent, since an element can have only one parent.
    /// </summary>
    public FrameworkElement TakeHostedContent()
    {
        if (!_isHosted) throw new InvalidOperationException("The registry view was not created for hosting.");
        WindowRoot.RowDefinitions[0].Height = new GridLength(0);
        AppTitleBar.Visibility = Visibility.Collapsed;
        Content = null;
        return WindowRoot;
    }

    public void SetLanguage(TranslateX.LanguageX language)
    {
        _localization.SetLanguage(language);
        ApplyLanguage();
    }

    /// <summary>
    /// The handler unsubscribes itself so the initial load happens once. A floor passed to the
    /// constructor is handled only after the registry has loaded.
    /// </summary>
    private async void WindowRoot_Loaded(object sender, RoutedEventArgs e)
    {
        WindowRoot.Loaded -= WindowRoot_Loaded;
        await LoadRegistryAsync();
        if (_initialFloor is { } floor) { _initialFloor = null; await BeginAddForFloorAsync(floor); }
    }

    public async Task BeginAddForFloorAsync(BuildingFloorRecord floor)
    {
        if (!_isHosted) Activate();
        // Dialogs need a XamlRoot. Before the root is in the visual tree, the floor is stored and
        // the Loaded handler starts the add later.
        if (WindowRoot.XamlRoot is null) { _initialFloor = floor; return; }
        await AddElementAsync(floor);
    }

    /// <summary>
    /// The button is disabled during the dialog to block double clicks, and re-enabled only if no
    /// mutation is still running.
    /// </summary>
    private async void AddElementButton_Click(object sender, RoutedEventArgs e)
    {
        if (_isBusy) return;
        AddElementButton.IsEnabled = false;
        try
        {
            // Uses the current scope floor and entrance as the draft's defaults. The floor is null
            // when no scope floor is set or it is not in _floors.
            var floor = _floors.FirstOrDefault(item => item.ID == _scopeFloorId);
            await AddElementAsync(floor, _scopeEntranceId);
        }
        catch (Exception exception) { ShowError(exception.Message); }
        finally { AddElementButton.IsEnabled = !_isBusy; }
    }

    private async Task AddElementAsync(BuildingFloorRecord? floor, int? entranceId = null)
    {
        var unit = await ShowUnitEditorAsync(draftFloor: floor, draftEntranceId: entranceId);
        if (unit is null) return;
        await ExecuteMutationAsync(async () => { var id = await _service.InsertUnitAsync(unit); await LoadRegistryAsync(id); });
    }

    /// <summary>
    /// Reloads without a preferred unit id, for callers outside this class.
    /// </summary>
    internal Task RefreshRegistryAsync() => LoadRegistryAsync();
}
