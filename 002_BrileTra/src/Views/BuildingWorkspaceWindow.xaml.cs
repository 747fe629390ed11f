/*
 * Hosts the workspace for one building. The constructor builds the entrance, floor and
 * unit-registry services from one shared gateway, connection and user, then wires the title bar,
 * theme, language and form-change handlers. Deficiency corrections are routed by section:
 * building-data and technical fixes are focused in this window's own editors, and governance goes
 * to the governance view. Other sections open a maximized child window while this window hides
 * until the child closes. Required-field markers are rebuilt after each form edit, and the
 * municipal-register status decides whether the submission fields count as required.
 */
using BrileTra.Controls;
using BrileTra.Infrastructure;
using BrileTra.Models;
using BrileTra.Services;
using Microsoft.UI.Text;
using Microsoft.UI.Windowing;
using Microsoft.UI.Xaml;
using Microsoft.UI.Xaml.Automation;
using Microsoft.UI.Xaml.Documents;
using Microsoft.UI.Xaml.Controls;
using Microsoft.UI.Xaml.Controls.Primitives;
using TranslateX;
using Windows.Foundation;
using Windows.UI;
using Windows.UI.ViewManagement;

namespace BrileTra.Views;

public sealed partial class BuildingWorkspaceWindow : Window
{
    /// <summary>
    /// Kept in a field because the constructor subscribes to its ColorValuesChanged event.
    /// </summary>
    private readonly UISettings _uiSettings = new();
    private readonly AccessibilitySettings _accessibilitySettings = new();
    /// <summary>
    /// The cached lists start empty instead of null, so lookups made before any load simply find
    /// nothing.
    /// </summary>
    private IReadOnlyList<BuildingEntranceRecord> _entrances = [];
    private IReadOnlyList<BuildingFloorRecord> _floors = [];
    private IReadOnlyList<BuildingUnitRecord> _floorElements = [];
    /// <summary>
    /// Keyed by field code with ordinal comparison; a technical correction looks up its target
    /// field here after the selected element's details have loaded.
    /// </summary>
    private readonly Dictionary<string, FrameworkElement> _detailEditors = new(StringComparer.Ordinal);
    private readonly Dictionary<IncomingDocumentsSection, BuildingIncomingDocumentsView> _incomingDocumentViews = [];
    /// <summary>
    /// Holds the child correction windows that are open; PresentCorrection adds each one and
    /// removes it when that window closes.
    /// </summary>
    private readonly HashSet<Window> _correctionWindows = [];

    public BuildingWorkspaceWindow(LocalizationService localization, RootGateway gateway, root.User user, root.User_Connection connection, root.Managed_Object building)
    {
        _localization = localization;
        _gateway = gateway;
        _user = user;
        _connection = connection;
        _building = building;
        _entranceService = new BuildingEntranceService(_gateway, _connection, _user);
        _floorService = new BuildingFloorService(_gateway, _connection, _user);
        _unitRegistryService = new BuildingUnitRegistryService(_gateway, _connection, _user);
        InitializeComponent();
        ExtendsContentIntoTitleBar = true;
        SetTitleBar(AppTitleBar.DragRegion);
        AppTitleBar.LanguageChanged += AppTitleBar_LanguageChanged;
        var iconPath = Path.Combine(AppContext.BaseDirectory, "Assets", "AppIcon.ico");
        // The icon is set only when the asset file exists, so a missing file leaves the default
        // icon.
        if (File.Exists(iconPath)) AppWindow.SetIcon(iconPath);
        ApplySystemTheme();
        ApplyLanguage();
        // A status change can turn the submission date and reference into required fields, so the
        // markers are recomputed.
        MunicipalRegisterStatusBox.SelectionChanged += (_, _) => UpdateRequiredBuildingFields();
        WireRequiredBuildingFieldChanges();
        EnsureHostedRegistryView();
        BuildingNavigation.SelectedItem = StructureNavigationItem;
        AddAboveGroundFloorButton.Click += AddAboveGroundFloorButton_Click;
        AddBelowGroundFloorButton.Click += AddBelowGroundFloorButton_Click;
        WorkspaceContent.Loaded += WorkspaceContent_Loaded;
        FloorDesignerScrollViewer.SizeChanged += FloorDesignerScrollViewer_SizeChanged;
        AppWindow.Changed += AppWindow_Changed;
        _uiSettings.ColorValuesChanged += UISettings_ColorValuesChanged;
        Closed += BuildingWorkspaceWindow_Closed;
    }

    public int BuildingId => _building.ID;

    /// <summary>
    /// Does nothing if the governance view has not been created yet.
    /// </summary>
    public void RequestGovernanceCorrection(string code) => _governanceView?.RequestCorrectionFocus(code);

    /// <summary>
    /// Compares the tag ordinally; an unknown section leaves the current selection unchanged.
    /// </summary>
    public void NavigateToSection(string section)
    {
        var option = BuildingNavigation.MenuItems.OfType<NavigationViewItem>().FirstOrDefault(item => item.Tag as string == section);
        if (option is not null) BuildingNavigation.SelectedItem = option;
    }

    public void Maximize()
    {
        // Only an overlapped presenter can be maximized; with any other presenter the call does
        // nothing.
        if (AppWindow.Presenter is OverlappedPresenter presenter) presenter.Maximize();
    }

    private async Task OpenDeficiencyCorrectionAsync(BuildingDeficiency issue)
    {
        var target = BuildingCorrectionTarget.From(issue);
        if (target.Section == "building")
        {
            // The flag is raised only while navigating and loading the details section, and the
            // finally block clears it even if loading throws.
            _openingBuildingDataCorrection = true;
            try { BuildingNavigation.SelectedItem = BuildingDataNavigationItem; await ShowBuildingDetailsSectionAsync(); }
            finally { _openingBuildingDataCorrection = false; }
            // Unlisted field codes fall back to the first empty address field. Example: address
            // "Main" with a blank number focuses BuildingNumberBox; if both are filled, the city
            // box gets focus.
            Control editor = target.Field switch
            {
                "construction_year" => BuildingYearBox,
                "manager_register" => ManagerRegisterReferenceBox,
                "management_mode" => ManagementModeBox,
                "municipality" => MunicipalRegisterStatusBox,
                _ => string.IsNullOrWhiteSpace(BuildingAddressBox.Text)
                    ? BuildingAddressBox
                    : string.IsNullOrWhiteSpace(BuildingNumberBox.Text) ? BuildingNumberBox : BuildingCityBox
            };
            HousingCorrectionFocus.Focus(editor);
            return;
        }

        if (target.Section == "governance")
        {
            NavigateToSection("Governance");
            _governanceView!.RequestDeficiencyCorrection(target);
            return;
        }

        if (target.Section == "technical")
        {
            NavigateToSection("Structure");
            // Floors are reloaded so the unit lookup sees current data; SingleOrDefault also
            // throws if two parts share the ID.
            await LoadFloorsAsync();
            var unit = _floorElements.SingleOrDefault(u => u.ID == target.UnitId)
                ?? throw new InvalidOperationException(T("Делот повеќе не постои.", "The part no longer exists."));
            // Entrance, floor and element are selected before RenderFloors and before the details
            // load, because that load fills the editors read below.
            _selectedEntranceId = unit.EntranceID; _selectedFloorId = unit.FloorID; _selectedElementId = unit.ID;
            _hostedRegistryWindow?.SelectUnitById(unit.ID);
            RenderFloors();
            await LoadSelectedElementDetailsAsync();
            // If the field has no editor, the first editor control is focused instead; with no
            // editors at all, the user is told to complete the classification first.
            var editor = _detailEditors.GetValueOrDefault(target.Field) as Control
                ?? _detailEditors.Values.OfType<Control>().FirstOrDefault()
                ?? throw new InvalidOperationException(T("За овој дел прво дополнете ја класификацијата во регистарот.", "Complete this part's registry classification first."));
            HousingCorrectionFocus.Focus(editor);
            return;
        }

        if (target.Section is "units" or "party" or "lease")
        {
            // A new registry window is created for each correction.
            var registry = new BuildingUnitsWindow(_localization, _gateway, _user, _connection, _building, null, false);
            registry.RequestDeficiencyCorrection(target);
            PresentCorrection(registry);
            return;
        }

        if (target.Section == "accounts")
        {
            var accounts = new BuildingBankAccountsWindow(_localization, _gateway, _user, _connection, _building);
            accounts.RequestDeficiencyCorrection(target.Kind);
            PresentCorrection(accounts);
            return;
        }

        // Maps the section to a mode: settings to settings, payout to ledger, cost or document to
        // expense, and any other section to records.
        var housingMode = target.Section == "settings" ? "settings"
            : target.Section == "payout" ? "ledger" : target.Section is "cost" or "document" ? "expense" : "records";
        var housing = new HousingOperationsWindow(_localization, _gateway, _connection, _building, housingMode);
        housing.RequestDeficiencyCorrection(target);
        PresentCorrection(housing);
    }

    /// <summary>
    /// Only one of the two windows is visible at a time: this window hides after the child is
    /// activated and comes back when the child closes.
    /// </summary>
    private void PresentCorrection(Window child)
    {
        _correctionWindows.Add(child);
        if (child.AppWindow.Presenter is OverlappedPresenter presenter) presenter.Maximize();
        // The re-show is queued at low priority on this window's dispatcher, and it is skipped if
        // this window has closed in the meantime.
        child.Closed += (_, _) => DispatcherQueue.TryEnqueue(Microsoft.UI.Dispatching.DispatcherQueuePriority.Low, () =>
        {
            _correctionWindows.Remove(child);
            if (_isClosed) return;
            AppWindow.Show();
            Activate();
        });
        child.Activate();
        AppWindow.Hide();
    }

    private void WireRequiredBuildingFieldChanges()
    {
        // Every edit reruns the whole marker update, not just the marker of the edited field.
        foreach (var box in new[] { BuildingAddressBox, BuildingNumberBox, BuildingContactBox, BuildingPhoneBox, MutualRelationsContractNumberBox, MutualRelationsDocumentBox, MunicipalRegisterReferenceBox })
            box.TextChanged += (_, _) => UpdateRequiredBuildingFields();
        foreach (var number in new[] { BuildingFloorsBox, BuildingYearBox })
            number.ValueChanged += (_, _) => UpdateRequiredBuildingFields();
        foreach (var combo in new[] { BuildingCountryBox, BuildingCityBox })
            combo.SelectionChanged += (_, _) => UpdateRequiredBuildingFields();
        foreach (var picker in new[] { MutualRelationsContractDateBox, MunicipalSubmissionDateBox })
            picker.DateChanged += (_, _) => UpdateRequiredBuildingFields();
    }

    private void UpdateRequiredBuildingFields()
    {
        RequiredFieldsLegend.Text = T("* Црвено: условот не е исполнет. Зелено: условот е исполнет. Ознаките важат за задолжителните полиња според избраниот статус.",
            "* Red: requirement not met. Green: requirement met. Markers apply to required fields for the selected status.");
        // Municipal fields become required only for the submitted or accepted status;
        // "not_submitted" is passed as the fallback tag.
        var submitted = SelectedTag(MunicipalRegisterStatusBox, "not_submitted") is "submitted" or "accepted";
        foreach (var (label, editor, baselineRequired) in new (TextBlock Label, Control Editor, bool Required)[]
        {
            (BuildingAddressLabel, BuildingAddressBox, true),
            (BuildingNumberLabel, BuildingNumberBox, true),
            (BuildingFloorsLabel, BuildingFloorsBox, true),
            (BuildingYearLabel, BuildingYearBox, true),
            (BuildingCountryLabel, BuildingCountryBox, true),
            (BuildingCityLabel, BuildingCityBox, true),
            (BuildingContactLabel, BuildingContactBox, true),
            (BuildingPhoneLabel, BuildingPhoneBox, true),
            (MutualRelationsContractNumberLabel, MutualRelationsContractNumberBox, false),
            (MutualRelationsContractDateLabel, MutualRelationsContractDateBox, false),
            (MutualRelationsDocumentLabel, MutualRelationsDocumentBox, false),
            (MunicipalSubmissionDateLabel, MunicipalSubmissionDateBox, submitted),
            (MunicipalRegisterReferenceLabel, MunicipalRegisterReferenceBox, submitted)
        })
        {
            // Labels are rebuilt on each call. Trailing spaces and stars are trimmed first, so
            // repeated calls never stack markers.
            var rawLabel = label.Text.TrimEnd(' ', '*');
            label.Inlines.Clear();
            label.Inlines.Add(new Run { Text = rawLabel });
            // Floors must be a whole number from 1 to 200. The year must be a whole number from
            // 1000 to the current year, so 1987.5 or a future year fails. Combos need a tagged
            // item, and the submission date may not lie in the future.
            var is_valid = editor switch
            {
                TextBox box => !string.IsNullOrWhiteSpace(box.Text),
                NumberBox number => double.IsFinite(number.Value)
                    && number.Value == double.Truncate(number.Value)
                    && (number == BuildingFloorsBox ? number.Value is >= 1 and <= 200 : number.Value >= 1000 && number.Value <= DateTime.Today.Year),
                ComboBox comboBox => comboBox.SelectedItem is ComboBoxItem { Tag: not null },
                CalendarDatePicker picker => picker.Date is not null
                    && (picker != MunicipalSubmissionDateBox || picker.Date.Value.Date <= DateTime.Today),
                _ => false
            };
            // Only required fields get the star, colored by whether the field's condition is met.
            if (baselineRequired) label.Inlines.Add(new Run
            {
                Text = " *",
                Foreground = ThemePalette.Brush(WindowRoot, is_valid ? "VelriMexSuccessBrush" : "VelriMexErrorBrush"),
                FontWeight = FontWeights.SemiBold
            });
            var help = baselineRequired
                ? (is_valid ? T("Задолжително — условот е исполнет.", "Required — requirement met.") : T("Задолжително — условот не е исполнет.", "Required — requirement not met."))
                : T("Не е задолжително за тековниот статус.", "Not required for the current status.");
            // The same text is set as tooltip and automation help text, so screen readers report
            // the same status.
            ToolTipService.SetToolTip(label, help);
            AutomationProperties.SetHelpText(editor, help);
        }
    }

    internal void SetAuditResult(BuildingAuditResult result, DateTime? captured)
    {
        // The result is stored for later, and forwarded at once only if the deficiencies view
        // already exists.
        _initialAudit = result; _initialAuditCaptured = captured;
        _deficienciesView?.SetResult(result, captured);
    }
}
