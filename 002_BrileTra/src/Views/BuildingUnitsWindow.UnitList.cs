/*
 * Loads a building's entrances, floors and unit registry, then turns the registry into the
 * filtered, sorted list of unit cards in the window and keeps the list selection and the detail
 * pane in step. LoadRegistryAsync stores the three loaded collections and hands the wanted unit ID
 * to ApplyUnitFilter. ApplyUnitFilter rebuilds _visibleUnits from _registry.Units by scope, status
 * filter and search text, refreshes the summary counters and reselects a card. ApplyLanguage
 * rewrites every label, rebuilds the filter and scope combo boxes under guard flags, and reapplies
 * the filter so the cards pick up the new language. Selection changes map a card back to its
 * registry record by ID and pass that record to SelectUnit.
 */
using BrileTra.Models;
using BrileTra.Services;
using Microsoft.UI;
using Microsoft.UI.Xaml;
using Microsoft.UI.Xaml.Automation;
using Microsoft.UI.Xaml.Controls;
using Microsoft.UI.Xaml.Media;
using Microsoft.UI.Text;
using Microsoft.UI.Xaml.Media.Imaging;
using System.Globalization;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;
using Windows.Storage;

namespace BrileTra.Views;

public sealed partial class BuildingUnitsWindow : Window
{
    /// <summary>
    /// Reloads all registry data for the current building and tries to keep or restore a unit
    /// selection afterwards.
    /// </summary>
    private async Task LoadRegistryAsync(int? selectUnitId = null)
    {
        // The unit to select comes from the argument first, then a pending ID, then the unit
        // already selected. For example, a call with no argument while _pendingUnitId is 7
        // reselects unit 7 after the reload.
        selectUnitId ??= _pendingUnitId ?? _selectedUnit?.ID;
        // The pending ID is used once; clearing it here stops a later reload from jumping back to
        // that unit.
        _pendingUnitId = null;
        SetBusy(true);
        try
        {
            // The three loads run one after another, and each field is replaced only after its own
            // await succeeds. If a later load throws, the earlier fields already hold the new data
            // and the rest keep their previous values.
            var loadedEntrances = await _entranceService.LoadAndMigrateAsync(_building.ID);
            _entrances = loadedEntrances;
            var loadedFloors = await _floorService.LoadAsync(_building.ID);
            _floors = loadedFloors;
            var loadedRegistry = await _service.LoadAsync(_building.ID);
            _registry = loadedRegistry;
            MessageBar.IsOpen = false;
            // The list is rebuilt only after entrances, floors and registry have all been
            // replaced, and subscribers are notified after that rebuild.
            ApplyUnitFilter(selectUnitId);
            RegistryChanged?.Invoke(this, EventArgs.Empty);
            SetStatus(T("Податоците се освежени.", "The data is up to date."));
        }
        catch (Exception ex)
        {
            // On failure the exception text is added to the localized message, and the list keeps
            // whatever registry data was already loaded.
            ShowError(T("Регистарот не може да се вчита. Проверете дали серверската надградба е применета. ", "The registry could not be loaded. Check whether the server upgrade has been applied. ") + ex.Message);
        }
        finally
        {
            // Runs after success and after failure, so the busy state is always cleared and both
            // corrections are always queued or applied.
            SetBusy(false);
            ApplyReadinessCorrection();
            QueueDeficiencyCorrection();
        }
    }

    /// <summary>
    /// Applies the current language to the window. Each T call takes the Macedonian text followed
    /// by the English text.
    /// </summary>
    private void ApplyLanguage()
    {
        // Layout direction follows the localization service, so right-to-left languages mirror the
        // whole window.
        WindowRoot.FlowDirection = _localization.IsRightToLeft ? FlowDirection.RightToLeft : FlowDirection.LeftToRight;
        Title = T("Регистар на делови и елементи", "Building parts and elements registry");
        AppTitleBar.Title = Title;
        AppTitleBar.Subtitle = _building.Name;
        AppTitleBar.SetLanguage(_localization.CurrentLanguage);
        AppTitleBar.SetLoggedUser(_user, DisplayName(_user), LocalizeUserRole(_user));
        PageTitleText.Text = T("Делови, елементи, сопственици и закупи", "Parts, elements, owners and leases");
        PageSubtitleText.Text = T("Единствен регистар за посебни, споредни, заеднички и ограничени заеднички делови, конструкции и инсталации.", "A single registry for special, accessory, common and limited common parts, structures and installations.");
        TotalUnitsLabel.Text = T("Активни делови", "Active units");
        CompleteUnitsLabel.Text = T("Комплетни", "Complete");
        MissingOwnerLabel.Text = T("Без сопственик", "Missing owner");
        RentedUnitsLabel.Text = T("Под закуп", "Rented");
        SearchBox.PlaceholderText = T("Барај по стан, сопственик или катастар...", "Search by unit, owner or cadastre...");
        ToolTipService.SetToolTip(RefreshButton, T("Освежи", "Refresh"));
        UnitsListTitleText.Text = T("Елементи", "Elements");
        var addElementLabel = T("Додај елемент", "Add element");
        ToolTipService.SetToolTip(AddElementButton, addElementLabel);
        AutomationProperties.SetName(AddElementButton, addElementLabel);
        // Scope items are rebuilt instead of relabelled, so the selected scope is restored by its
        // tag and not by its position.
        RebuildScopeItems();
        EmptyDetailsTitleText.Text = T("Изберете елемент", "Select an element");
        EmptyDetailsSubtitleText.Text = T("Од левата листа изберете стан или креирајте нов. Десно ќе се прикажат сопствениците, корисниците, закупите и што недостига.", "Select a unit from the list or create a new one. Owners, users, leases and missing data will appear here.");
        EditUnitButtonText.Text = T("Измени", "Edit");
        ArchiveUnitButtonText.Text = T("Архивирај", "Archive");
        LegalDataTitleText.Text = T("Законски податоци за делот или елементот", "Statutory part or element data");
        UnitTypeLabelText.Text = T("Вид", "Type");
        LegalPartKindLabelText.Text = T("Правна категорија", "Legal category");
        SubtypeLabelText.Text = T("Подвид", "Subtype");
        UnitNumberLabelText.Text = T("Број/ознака", "Number/label");
        EntranceLabelText.Text = T("Влез", "Entrance");
        FloorLabelText.Text = T("Кат", "Floor");
        PositionLabelText.Text = T("Редослед од лево", "Position from the left");
        UsageStatusLabelText.Text = T("Начин на користење", "Occupancy");
        ToolTipService.SetToolTip(UsageStatusButton, T("Кликнете за избор на начин на користење", "Click to select the occupancy"));
        AreaLabelText.Text = T("Површина", "Area");
        BuildingShareLabelText.Text = T("Удел во зградата (автоматски)", "Building share (automatic)");
        ToolTipService.SetToolTip(BuildingShareValueText, T("Површина на делот ÷ вкупна површина на сите активни посебни и споредни делови × 100", "Part area ÷ total area of all active special and accessory parts × 100"));
        TitleDeedLabelText.Text = T("Имотен лист", "Title deed");
        CadastralMunicipalityLabelText.Text = T("Катастарска општина", "Cadastral municipality");
        CadastralParcelLabelText.Text = T("Парцела/објект", "Parcel/building");
        UnitNoteLabelText.Text = T("Забелешка", "Note");
        ParentUnitLabelText.Text = T("Припаѓа на посебен дел", "Belongs to special unit");
        BeneficiariesLabelText.Text = T("Го користат посебни делови", "Used by special units");
        ComplianceStatusLabelText.Text = T("Статус на проверка", "Verification status");
        VerifiedTimeLabelText.Text = T("Датум на проверка", "Verification date");
        VerifiedByLabelText.Text = T("Проверил", "Verified by");
        VerificationSourceLabelText.Text = T("Документ/извор", "Document/source");
        PartiesTitleText.Text = T("Сопственици и корисници", "Owners and users");
        PartiesSubtitleText.Text = T("Изберете точно еден носител на фактури; примарниот контакт е независна улога за комуникација.", "Select exactly one invoice holder; the primary contact is a separate communication role.");
        ShowHistoryToggle.Header = T("Историја", "History");
        AddPartyButtonText.Text = T("Додај лице", "Add person");
        SetInvoiceHolderButton.Content = T("Постави носител на фактура", "Set invoice holder");
        NoPartiesText.Text = T("Нема внесени лица за овој посебен дел.", "No people have been entered for this unit.");
        LeasesTitleText.Text = T("Договори за закуп", "Lease agreements");
        LeasesSubtitleText.Text = T("Прво внесете лице со улога „Закупец“, потоа поврзете договор за закуп.", "First add a person with the Tenant role, then link a lease agreement.");
        AddTenantButtonText.Text = T("Нов договор", "New lease");
        NoLeasesText.Text = T("Нема активен договор за закуп.", "There is no active lease agreement.");
        CompletenessTitleText.Text = T("Проверка на комплетност", "Completeness check");
        CompletenessSubtitleText.Text = T("Ова е операторска контрола на задолжителните законски податоци.", "This operator check covers the required statutory data.");
        MessageBar.Title = Title;
        // Filter items are rebuilt for the same reason. The list is then reapplied because card
        // texts are localized only when each card is created.
        RebuildFilterItems();
        ApplyUnitFilter(_selectedUnit?.ID);
    }

    /// <summary>
    /// Replaces the filter combo items with localized labels. Each item's Tag holds the filter code
    /// that ApplyUnitFilterCore switches on.
    /// </summary>
    private void RebuildFilterItems()
    {
        // The flag is raised while items are cleared and re-added, because those steps change the
        // selection. It is lowered only after the active filter is reselected.
        _isUpdatingFilter = true;
        FilterBox.Items.Clear();
        AddFilterItem(T("Сите активни", "All active"), "active");
        AddFilterItem(T("Комплетни", "Complete"), "complete");
        AddFilterItem(T("Недостига сопственик", "Missing owner"), "missing_owner");
        AddFilterItem(T("Некомплетни", "Incomplete"), "incomplete");
        AddFilterItem(T("Под закуп", "Rented"), "rented");
        AddFilterItem(T("Архивирани", "Archived"), "archived");
        // Reselects by exact ordinal tag match with _activeFilter. If no tag matches, the combo
        // box is left with no selection.
        FilterBox.SelectedItem = FilterBox.Items.OfType<ComboBoxItem>().FirstOrDefault(item =>
            string.Equals(item.Tag as string, _activeFilter, StringComparison.Ordinal));
        _isUpdatingFilter = false;
    }

    private void AddFilterItem(string label, string code)
    {
        FilterBox.Items.Add(new ComboBoxItem { Content = label, Tag = code });
    }

    /// <summary>
    /// Rebuilds the scope combo box the same way, guarded by _isUpdatingScope and reselected by
    /// matching _activeScope.
    /// </summary>
    private void RebuildScopeItems()
    {
        _isUpdatingScope = true;
        ScopeBox.Items.Clear();
        ScopeBox.Items.Add(new ComboBoxItem { Content = T("Цела зграда", "Whole building"), Tag = "building" });
        ScopeBox.Items.Add(new ComboBoxItem { Content = T("Цел влез", "Whole entrance"), Tag = "entrance" });
        ScopeBox.Items.Add(new ComboBoxItem { Content = T("Кат", "Floor"), Tag = "floor" });
        ScopeBox.SelectedItem = ScopeBox.Items.OfType<ComboBoxItem>().FirstOrDefault(item =>
            string.Equals(item.Tag as string, _activeScope, StringComparison.Ordinal));
        _isUpdatingScope = false;
    }

    /// <summary>
    /// Reentrancy guard. Any nested call made while the core runs, for example from handlers fired
    /// when UnitsList.SelectedIndex changes, returns at once. The finally block resets the flag
    /// even if the core throws.
    /// </summary>
    private void ApplyUnitFilter(int? selectedUnitId = null)
    {
        if (_isApplyingUnitFilter)
            return;
        _isApplyingUnitFilter = true;
        try
        {
            ApplyUnitFilterCore(selectedUnitId);
        }
        finally
        {
            _isApplyingUnitFilter = false;
        }
    }

    /// <summary>
    /// Builds the visible list in a fixed order: scope, then status filter, then search, then sort,
    /// then selection. It returns early if the list control does not exist yet.
    /// </summary>
    private void ApplyUnitFilterCore(int? selectedUnitId = null)
    {
        if (UnitsList == null)
            return;
        var search = SearchBox?.Text?.Trim() ?? string.Empty;
        IEnumerable<BuildingUnitRecord> query = _registry.Units;
        // Any scope other than entrance or floor, including building, keeps every unit.
        query = _activeScope switch
        {
            "entrance" => query.Where(UnitIsInScopeEntrance),
            "floor" => query.Where(UnitIsOnScopeFloor),
            _ => query,
        };
        // Every code except archived excludes archived units, and an unknown code acts like
        // active. Evaluate is called again for each unit here, in UpdateSummary and in
        // CreateUnitListItem.
        query = _activeFilter switch
        {
            "complete" => query.Where(unit => !unit.IsArchived && Evaluate(unit).IsComplete),
            "missing_owner" => query.Where(unit => !unit.IsArchived && !Evaluate(unit).HasOwner),
            "incomplete" => query.Where(unit => !unit.IsArchived && !Evaluate(unit).IsComplete),
            "rented" => query.Where(unit => !unit.IsArchived && unit.UsageStatus == "rented"),
            "archived" => query.Where(unit => unit.IsArchived),
            _ => query.Where(unit => !unit.IsArchived),
        };
        // The search text is trimmed first, so text made only of spaces applies no search.
        if (!string.IsNullOrWhiteSpace(search))
            query = query.Where(unit => UnitMatchesSearch(unit, search));
        // Entrance and floor are ordered as culture-aware, case-insensitive text, so floor "10"
        // comes before floor "2". Unit numbers use natural ordering, so "2" comes before "10". The
        // ID is the last tiebreaker so that equal keys keep a stable order.
        var filtered = query
            .OrderBy(unit => unit.Entrance, StringComparer.CurrentCultureIgnoreCase)
            .ThenBy(unit => unit.Floor, StringComparer.CurrentCultureIgnoreCase)
            .ThenBy(unit => unit.UnitNumber, NaturalTextComparer.Instance)
            .ThenBy(unit => unit.ID)
            .ToList();
        _visibleUnits.Clear();
        foreach (var unit in filtered)
            _visibleUnits.Add(CreateUnitListItem(unit));
        // The counters describe the whole registry and ignore the current scope, filter and
        // search.
        UpdateSummary();
        VisibleCountText.Text = _localization.Format("Прикажани: {0}", "Showing: {0}", _visibleUnits.Count);
        // With a target ID, the card with that ID is looked up. If that unit is filtered out, the
        // index is -1 and the first card is selected instead. For example, a target of 15 that is
        // hidden by the archived filter leads to SelectedIndex 0. With no target, the first card
        // is chosen, and an empty list gives -1.
        var targetId = selectedUnitId ?? 0;
        var selectedIndex = targetId > 0
            ? _visibleUnits.ToList().FindIndex(item => item.UnitID == targetId)
            : (_visibleUnits.Count > 0 ? 0 : -1);
        UnitsList.SelectedIndex = selectedIndex >= 0 ? selectedIndex : (_visibleUnits.Count > 0 ? 0 : -1);
        // When nothing can be selected, the details are cleared directly instead of waiting for a
        // selection-change event.
        if (UnitsList.SelectedIndex < 0)
            SelectUnit(null);
    }

    /// <summary>
    /// A unit matches when any of these fields contains the search text, compared
    /// case-insensitively in the current culture. The fields include the localized type and usage
    /// texts and the names of all parties, archived parties too. Null values never match.
    /// </summary>
    private bool UnitMatchesSearch(BuildingUnitRecord unit, string search)
    {
        return new[] { unit.UnitNumber, unit.Entrance, unit.Floor, unit.TitleDeedNumber, unit.CadastralMunicipality, unit.CadastralParcel, UnitTypeText(unit.UnitType), UsageStatusText(unit.UsageStatus) }
            .Concat(unit.Parties.Select(party => party.DisplayName))
            .Any(value => value?.Contains(search, StringComparison.CurrentCultureIgnoreCase) == true);
    }

    /// <summary>
    /// Counts only non-archived units. The rented count compares the raw usage code, not the
    /// localized text.
    /// </summary>
    private void UpdateSummary()
    {
        var activeUnits = _registry.Units.Where(unit => !unit.IsArchived).ToList();
        TotalUnitsValue.Text = activeUnits.Count.ToString(CultureInfo.CurrentCulture);
        CompleteUnitsValue.Text = activeUnits.Count(unit => Evaluate(unit).IsComplete).ToString(CultureInfo.CurrentCulture);
        MissingOwnerValue.Text = activeUnits.Count(unit => !Evaluate(unit).HasOwner).ToString(CultureInfo.CurrentCulture);
        RentedUnitsValue.Text = activeUnits.Count(unit => unit.UsageStatus == "rented").ToString(CultureInfo.CurrentCulture);
    }

    /// <summary>
    /// Builds one list card. The invoice holder shown is the non-archived invoice-holder party with
    /// the lowest ID.
    /// </summary>
    private BuildingUnitListItem CreateUnitListItem(BuildingUnitRecord unit)
    {
        var evaluation = Evaluate(unit);
        var primary = unit.Parties.Where(party => !party.IsArchived && party.IsInvoiceHolder).OrderBy(party => party.ID).FirstOrDefault();
        // Colour priority is archived, then complete, then has an owner, then everything else,
        // which gets the error brush.
        var color = unit.IsArchived ? ThemePalette.Brush(WindowRoot, "VelriMexMutedTextBrush") :
            evaluation.IsComplete ? ThemePalette.Brush(WindowRoot, "VelriMexSuccessBrush") :
            evaluation.HasOwner ? ThemePalette.Brush(WindowRoot, "VelriMexAccentBrush") :
            ThemePalette.Brush(WindowRoot, "VelriMexErrorBrush");
        var colorBrush = color as SolidColorBrush;
        // If the theme brush is not a SolidColorBrush, a fixed opaque colour is used so the tint
        // below can still be computed.
        var colorValue = colorBrush?.Color ?? Windows.UI.Color.FromArgb(255, 91, 95, 199);
        // The status background is the same colour at alpha 32 of 255, about 12.5% opacity.
        var background = new SolidColorBrush(Windows.UI.Color.FromArgb((byte)32, colorValue.R, colorValue.G, colorValue.B));
        // The heading is trimmed, so a unit with no number shows only its type text. English
        // status text is uppercased with the invariant culture, while other languages use the
        // current culture. An incomplete unit shows its passed checks out of 11.
        return new BuildingUnitListItem
        {
            UnitID = unit.ID,
            Heading = $"{UnitTypeText(unit.UnitType)} {unit.UnitNumber}".Trim(),
            InvoiceHolderLine = primary == null ? T("Нема избран носител на фактури", "No invoice holder selected") : T("Фактури", "Invoices") + ": " + primary.DisplayName,
            MetaLine = BuildUnitMetaLine(unit),
            StatusText = unit.IsArchived ? T("АРХИВА", "ARCHIVED") : UsageStatusText(unit.UsageStatus).ToUpper(_localization.CurrentLanguage == TranslateX.LanguageX.en_US ? CultureInfo.InvariantCulture : CultureInfo.CurrentCulture),
            StatusForeground = color,
            StatusBackground = background,
            CompletenessText = evaluation.IsComplete ? T("Комплетно", "Complete") : _localization.Format("{0}/11", "{0}/11", evaluation.CompletedChecks),
            CompletenessBrush = evaluation.IsComplete ? ThemePalette.Brush(WindowRoot, "VelriMexSuccessBrush") : ThemePalette.Brush(WindowRoot, "VelriMexErrorBrush"),
            NormalBackground = ThemePalette.Brush(WindowRoot, "VelriMexSurfaceRaisedBrush"),
            NormalBorderBrush = ThemePalette.Brush(WindowRoot, "VelriMexBorderBrush"),
            SelectedBackground = ThemePalette.AccentBrush(0.14),
            SelectedBorderBrush = ThemePalette.AccentBrush(1.00),
        };
    }

    /// <summary>
    /// Joins entrance, floor, legal category and area with " · " into one line. Entrance and floor
    /// are skipped when blank. For example, entrance "A", floor "3" and an area of 54.5 give
    /// "Entrance A · Floor 3 · category · 54.50 m²", where the number format follows the current
    /// culture.
    /// </summary>
    private string BuildUnitMetaLine(BuildingUnitRecord unit)
    {
        var parts = new List<string>();
        if (!string.IsNullOrWhiteSpace(unit.Entrance))
            parts.Add(T("Влез", "Entrance") + " " + unit.Entrance);
        if (!string.IsNullOrWhiteSpace(unit.Floor))
            parts.Add(T("Кат", "Floor") + " " + unit.Floor);
        parts.Add(LegalPartKindText(unit.LegalPartKind));
        if (unit.AreaM2.HasValue)
            parts.Add($"{unit.AreaM2:N2} m²");
        return parts.Count == 0 ? T("Недостигаат основни податоци", "Basic data is missing") : string.Join(" · ", parts);
    }

    /// <summary>
    /// Maps the selected card back to its registry record by UnitID. A card whose ID is no longer
    /// in the registry clears the details.
    /// </summary>
    private void UnitsList_SelectionChanged(object sender, SelectionChangedEventArgs e)
    {
        var selected = UnitsList.SelectedItem as BuildingUnitListItem;
        if (selected == null)
        {
            SelectUnit(null);
            return;
        }
        SelectUnit(_registry.Units.FirstOrDefault(unit => unit.ID == selected.UnitID));
    }

    /// <summary>
    /// A double tap opens the editor only for a selected unit that is not archived.
    /// </summary>
    private async void UnitsList_DoubleTapped(object sender, Microsoft.UI.Xaml.Input.DoubleTappedRoutedEventArgs e)
    {
        if (_selectedUnit != null && !_selectedUnit.IsArchived)
            await EditSelectedUnitAsync();
    }
}
