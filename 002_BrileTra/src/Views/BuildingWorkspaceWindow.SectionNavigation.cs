/*
 * Routes the building workspace's navigation selection to one of three content areas: the
 * structure (registry) workspace, a hosted section presenter, or the building details form.
 * Governance, deficiencies and per-section incoming-document views are created on first use and
 * kept in fields, while fund and expense views are built fresh on each selection. The registry and
 * building windows are created in hosted or embedded mode, and their content is taken out and
 * placed in this window. The details form is filled from the building record and checked against
 * the loaded floors and elements. The country and city catalog is loaded once, and the selected
 * country drives the city list.
 */
using BrileTra.Services;
using Microsoft.UI.Xaml.Controls;
using Microsoft.UI.Xaml.Navigation;
using System;
using System.Collections.Generic;
using System.Text.Json;
using System.Threading.Tasks;
using Microsoft.UI;
using Microsoft.UI.Xaml;
using Microsoft.UI.Xaml.Input;
using Microsoft.UI.Xaml.Media;
using Microsoft.UI.Xaml.Media.Imaging;
using WinRT.Interop;
using System.Linq;

namespace BrileTra.Views;

public sealed partial class BuildingWorkspaceWindow : Window
{
    /// <summary>
    /// Dispatches on the selected container's string Tag. Most branches end with exactly one of
    /// WorkspaceContent, HostedSectionContent or BuildingDetailsContent visible. Any tag not
    /// matched by name falls through to the embedded building window.
    /// </summary>
    private async void BuildingNavigation_SelectionChanged(NavigationView sender, NavigationViewSelectionChangedEventArgs args)
    {
        if (_isClosed || args.SelectedItemContainer is not FrameworkElement { Tag: string onTag })
        {
            return;
        }

        // While a building-data correction is being opened, this handler skips BuildingData, so it
        // does not refill the details form from _building during that time.
        if (_openingBuildingDataCorrection && onTag == "BuildingData")
        {
            return;
        }

        if (onTag == "Structure")
        {
            WorkspaceContent.Visibility = Visibility.Visible;
            HostedSectionContent.Visibility = Visibility.Collapsed;
            BuildingDetailsContent.Visibility = Visibility.Collapsed;
            // The registry refresh is deferred until Structure is shown again; the deficiencies
            // view's DataSaved sets the flag. Clearing the flag before the await means a second
            // selection during the refresh does not start another one.
            if (_registryRefreshPending && _hostedRegistryWindow is not null)
            {
                _registryRefreshPending = false;
                await _hostedRegistryWindow.RefreshRegistryAsync();
            }
            return;
        }

        if (onTag == "Governance")
        {
            // Created on the first visit and reused afterwards, so its state survives switching
            // sections.
            _governanceView ??= new BuildingGovernanceView(_localization, _gateway, _connection, _user, _building, this);
            ShowHostedContent(_governanceView);
            return;
        }

        if (onTag == "Deficiencies")
        {
            if (_deficienciesView is null)
            {
                _deficienciesView = new BuildingDeficienciesView(_localization, _gateway, _connection, _building, _user, this);
                // A save discards the cached initial audit, so an older result is not pushed into
                // the view later, and it marks the registry for refresh on the next Structure
                // visit.
                _deficienciesView.DataSaved += () => { _initialAudit = null; _registryRefreshPending = true; };
            }
            _deficienciesView.OpenCorrectionAsync = OpenDeficiencyCorrectionAsync;
            // A pending initial audit is handed over once and then cleared, so later visits rely
            // only on RefreshIfNeededAsync.
            if (_initialAudit is not null)
            {
                _deficienciesView.SetResult(_initialAudit, _initialAuditCaptured);
                _initialAudit = null;
            }
            ShowHostedContent(_deficienciesView);
            // The view is shown before the refresh is awaited, so the section switches at once and
            // fills in when the refresh completes.
            await _deficienciesView.RefreshIfNeededAsync();
            return;
        }

        // Runs for every remaining tag, including BuildingData, Fund and the document sections
        // that do not show its content, so the embedded building window exists from the first such
        // visit on.
        EnsureHostedBuildingView();
        if (onTag == "BuildingData")
        {
            await ShowBuildingDetailsSectionAsync();
        }
        else if (onTag == "Fund")
        {
            // Unlike the cached views, a new HousingWorkspaceView is constructed on every
            // selection of Fund or ExpenseDocuments.
            ShowHostedContent(new HousingWorkspaceView(
                _localization, _gateway, _connection, _building, this, "ledger"));
        }
        else if (onTag == "ExpenseDocuments")
        {
            // Трошковните документи со месечните распределби се на посебна вкоренета работна
            // површина; материјалните документи (прием на материјали со артикли) се во
            // регистарот на влезни документи подолу.
            ShowHostedContent(new HousingWorkspaceView(
                _localization, _gateway, _connection, _building, this, "expense", null));
        }
        else if (onTag == "Suppliers" || onTag == "MaterialDocuments")
        {
            // Suppliers and material documents (with their supplier and article pickers and the
            // material document window) share the incoming-documents view; expense documents
            // are handled above, so the last arm is not reached from here.
            var section = onTag switch
            {
                "Suppliers" => IncomingDocumentsSection.Suppliers,
                "MaterialDocuments" => IncomingDocumentsSection.MaterialDocuments,
                _ => IncomingDocumentsSection.ExpenseDocuments
            };
            // One view is cached per section. Suppliers and MaterialDocuments therefore each keep
            // their own instance and state across visits.
            if (!_incomingDocumentViews.TryGetValue(section, out var documentView))
            {
                documentView = new BuildingIncomingDocumentsView(
                    _localization, _gateway, _connection, _building, section, this);
                _incomingDocumentViews[section] = documentView;
            }
            ShowHostedContent(documentView);
        }
        else
        {
            // The embedded window switches to the section named by the tag before its content is
            // shown. If that content is null, ShowHostedContent leaves the previous area visible.
            _hostedBuildingWindow?.ShowHostedSection(onTag);
            ShowHostedContent(_hostedBuildingContent);
        }
    }

    /// <summary>
    /// Switches to the structure area from code. It selects the Structure item and also sets the
    /// three visibilities directly, so the layout is right even before any SelectionChanged
    /// handling runs.
    /// </summary>
    private void ShowRegistrySection()
    {
        EnsureHostedRegistryView();
        BuildingNavigation.SelectedItem = StructureNavigationItem;
        WorkspaceContent.Visibility = Visibility.Visible;
        HostedSectionContent.Visibility = Visibility.Collapsed;
        BuildingDetailsContent.Visibility = Visibility.Collapsed;
    }

    /// <summary>
    /// Builds the hosted registry window only once. Its events are subscribed before anything else
    /// so that registry and unit-selection changes reach this window. The current entrance and
    /// floor are passed in afterwards so that the first view matches this window's scope.
    /// </summary>
    private void EnsureHostedRegistryView()
    {
        if (_hostedRegistryWindow is not null)
        {
            return;
        }

        _hostedRegistryWindow = new BuildingUnitsWindow(
            _localization, _gateway, _user, _connection, _building,
            null, hosted: true);
        _hostedRegistryWindow.RegistryChanged += BuildingUnitsWindow_RegistryChanged;
        _hostedRegistryWindow.SelectedUnitChanged += BuildingUnitsWindow_SelectedUnitChanged;
        _hostedRegistryContent = _hostedRegistryWindow.TakeHostedContent();
        // Both panels are detached from WorkspaceContent before AttachStructurePanels hands them
        // to the registry window, because a XAML element can have only one parent. Reversing these
        // steps would fail when the registry window tries to parent them.
        WorkspaceContent.Children.Remove(FloorStructurePanel);
        WorkspaceContent.Children.Remove(SelectionChecksPanel);
        SelectionChecksPanel.Background = ThemePalette.Brush(WindowRoot, "VelriMexSurfaceRaisedBrush");
        SelectionChecksPanel.CornerRadius = new CornerRadius(10);
        SelectionDetailsScrollViewer.VerticalScrollMode = ScrollMode.Disabled;
        SelectionDetailsScrollViewer.VerticalScrollBarVisibility = ScrollBarVisibility.Hidden;
        _hostedRegistryWindow.AttachStructurePanels(FloorStructurePanel, SelectionChecksPanel);
        _hostedRegistryWindow.SetScopeContext(_selectedEntranceId, _selectedFloorId);
        MergedRegistryContent.Content = _hostedRegistryContent;
        MergedRegistryContent.Visibility = Visibility.Visible;
    }

    /// <summary>
    /// The embedded building window is created once. PresentationParent is set before its content
    /// is taken, so it is in place before the content is shown here.
    /// </summary>
    private void EnsureHostedBuildingView()
    {
        if (_hostedBuildingWindow is not null) return;
        _hostedBuildingWindow = new BuildingWindow(
            _localization, _gateway, _user, _connection, _building, embedded: true);
        _hostedBuildingWindow.PresentationParent = this;
        _hostedBuildingContent = _hostedBuildingWindow.TakeHostedContent();
    }

    /// <summary>
    /// A null content is ignored, which leaves whichever area was visible before unchanged.
    /// </summary>
    private void ShowHostedContent(FrameworkElement? content)
    {
        if (content is null)
        {
            return;
        }

        WorkspaceContent.Visibility = Visibility.Collapsed;
        BuildingDetailsContent.Visibility = Visibility.Collapsed;
        HostedSectionContent.Content = content;
        HostedSectionContent.Visibility = Visibility.Visible;
    }

    /// <summary>
    /// Reloads every field from _building on each visit, discarding unsaved edits in the form.
    /// Empty strings stand in for null text values.
    /// </summary>
    private async Task ShowBuildingDetailsSectionAsync()
    {
        WorkspaceContent.Visibility = Visibility.Collapsed;
        HostedSectionContent.Visibility = Visibility.Collapsed;
        BuildingDetailsContent.Visibility = Visibility.Visible;
        BuildingAddressBox.Text = _building.Address ?? string.Empty;
        BuildingNumberBox.Text = _building.Number ?? string.Empty;
        // A null, zero or negative floor count shows as an empty box (NaN) rather than 0; for
        // example, Floors = 0 displays blank. The year maximums are set before the values and
        // follow the current year.
        BuildingFloorsBox.Value = _building.Floors is > 0 ? _building.Floors.Value : double.NaN;
        BuildingYearBox.Maximum = DateTime.Now.Year;
        BuildingYearBox.Value = _building.Construction_Year is > 0 ? _building.Construction_Year.Value : double.NaN;
        BuildingLastRenovationYearBox.Maximum = DateTime.Now.Year;
        BuildingLastRenovationYearBox.Value = _building.Last_Renovation_Year is > 0 ? _building.Last_Renovation_Year.Value : double.NaN;
        BuildingLastRenovationScopeBox.Text = _building.Last_Renovation_Scope ?? string.Empty;
        // Relies on PopulateLegalProfileOptions having filled the boxes. A null or unknown stored
        // code selects the fallback; for example, a null usage type selects "residential".
        SelectTaggedOption(BuildingUsageTypeBox, _building.Building_Usage_Type, "residential");
        // Counts only non-archived elements of type "apartment", the same rule the consistency
        // check uses.
        BuildingApartmentCountText.Text = _floorElements.Count(item => !item.IsArchived && item.UnitType == "apartment")
            .ToString(System.Globalization.CultureInfo.CurrentCulture);
        MutualRelationsContractNumberBox.Text = _building.Mutual_Relations_Contract_Number ?? string.Empty;
        MutualRelationsContractDateBox.Date = ToDateOffset(_building.Mutual_Relations_Contract_Date);
        MutualRelationsDocumentBox.Text = _building.Mutual_Relations_Document_Reference ?? string.Empty;
        SelectTaggedOption(ManagementModeBox, _building.Management_Mode, "manager");
        ManagementContractNumberBox.Text = _building.Management_Contract_Number ?? string.Empty;
        ManagementContractDateBox.Date = ToDateOffset(_building.Management_Contract_Date);
        ManagementContractEndDateBox.Date = ToDateOffset(_building.Management_Contract_End_Date);
        ManagerRegisterReferenceBox.Text = _building.Manager_Register_Reference ?? string.Empty;
        SelectTaggedOption(MunicipalRegisterStatusBox, _building.Municipal_Register_Status, "not_submitted");
        MunicipalSubmissionDateBox.Date = ToDateOffset(_building.Municipal_Submission_Date);
        MunicipalRegisterReferenceBox.Text = _building.Municipal_Register_Reference ?? string.Empty;
        UpdateBuildingStructureConsistency();
        BuildingContactBox.Text = _building.Contact_Person ?? string.Empty;
        BuildingPhoneBox.Text = _building.Phone ?? string.Empty;
        BuildingEmailBox.Text = _building.Email ?? string.Empty;
        // The catalog is fetched only while it is still null; later visits rebuild the country
        // list from the cached catalog, which also reselects the stored country and city.
        if (_buildingCatalog is null)
        {
            await LoadBuildingCatalogAsync();
        }
        else
        {
            PopulateBuildingCountries();
        }
        BuildingAddressBox.Focus(FocusState.Programmatic);
        BuildingAddressBox.SelectAll();
    }

    /// <summary>
    /// Fills the three legal-profile boxes with fixed code/label pairs. Each call keeps the
    /// currently selected code if it is still offered.
    /// </summary>
    private void PopulateLegalProfileOptions()
    {
        SetTaggedOptions(BuildingUsageTypeBox,
            ("residential", T("Станбен", "Residential")),
            ("residential_business", T("Станбено-деловен", "Residential-business")),
            ("business_residential", T("Деловно-станбен", "Business-residential")),
            ("special_purpose", T("Станбен објект за посебна намена", "Special-purpose residential")));
        SetTaggedOptions(ManagementModeBox,
            ("manager", T("Лиценциран управител", "Licensed manager")),
            ("owners_association", T("Заедница на сопственици", "Owners association")),
            ("temporary_self_management", T("Привремено самоуправување", "Temporary self-management")));
        SetTaggedOptions(MunicipalRegisterStatusBox,
            ("not_submitted", T("Не е доставено", "Not submitted")),
            ("prepared", T("Подготвено за доставување", "Prepared for submission")),
            ("submitted", T("Доставено", "Submitted")),
            ("accepted", T("Прифатено/запишано", "Accepted/registered")),
            ("needs_update", T("Потребно е ажурирање", "Update required")));
    }

    /// <summary>
    /// The selected tag is captured before Items.Clear and restored afterwards, falling back to the
    /// first option's code. With no options, the fallback code is null and the box ends with no
    /// selection.
    /// </summary>
    private static void SetTaggedOptions(ComboBox box, params (string Code, string Label)[] options)
    {
        var selected = box.SelectedItem is ComboBoxItem { Tag: not null } item ? item.Tag.ToString() : null;
        box.Items.Clear();
        foreach (var option in options)
        {
            box.Items.Add(new ComboBoxItem { Content = option.Label, Tag = option.Code });
        }
        SelectTaggedOption(box, selected, options.FirstOrDefault().Code);
    }

    /// <summary>
    /// Tries three steps in order: the stored code, then the fallback code, then the first item.
    /// Tags are compared ignoring case, so a stored "MANAGER" selects the "manager" item; an
    /// unknown code such as "x" with fallback "manager" selects manager; if neither tag exists, the
    /// first item is used.
    /// </summary>
    private static void SelectTaggedOption(ComboBox box, string? code, string fallback)
    {
        box.SelectedItem = box.Items.OfType<ComboBoxItem>().FirstOrDefault(item =>
            string.Equals(item.Tag?.ToString(), code, StringComparison.OrdinalIgnoreCase))
            ?? box.Items.OfType<ComboBoxItem>().FirstOrDefault(item => string.Equals(item.Tag?.ToString(), fallback, StringComparison.OrdinalIgnoreCase))
            ?? box.Items.FirstOrDefault();
    }

    /// <summary>
    /// Returns the fallback when nothing is selected or the selected item has no Tag.
    /// </summary>
    private static string SelectedTag(ComboBox box, string fallback) =>
        (box.SelectedItem as ComboBoxItem)?.Tag?.ToString() ?? fallback;

    /// <summary>
    /// DateTimeOffset takes its offset from the DateTime's Kind: Utc gives a zero offset, while
    /// Local or Unspecified gives the local offset.
    /// </summary>
    private static DateTimeOffset? ToDateOffset(DateTime? value) =>
        value.HasValue ? new DateTimeOffset(value.Value) : null;

    /// <summary>
    /// Collects one message per failed check and shows the success line only when the list is
    /// empty. Floors whose status is "archived" (any case) are left out. Distinct floor numbers are
    /// counted, so floor 1 in two entrances counts once. A null Floors value counts as 0.
    /// </summary>
    private void UpdateBuildingStructureConsistency()
    {
        var live = _floors.Where(item => !string.Equals(item.Status, "archived", StringComparison.OrdinalIgnoreCase)).ToList();
        var distinctLevels = live.Select(item => item.FloorNumber).Distinct().Count();
        var reportedFloors = _building.Floors ?? 0;
        var apartments = _floorElements.Count(item => !item.IsArchived && item.UnitType == "apartment");
        var incomplete = _floorElements.Count(item => !item.IsArchived && (item.EntranceID is null || item.FloorID is null));
        var messages = new List<string>();
        if (_entrances.Count == 0) messages.Add(T("Нема регистриран активен влез.", "No active entrance is registered."));
        // The mismatch is reported only when the structure has levels; for example, Floors = 5
        // with live levels 0, 1, 2 and 3 gives "Entered floors: 5; levels registered in the
        // structure: 4."
        if (distinctLevels > 0 && reportedFloors != distinctLevels)
            messages.Add(TF("Внесени катови: {0}; регистрирани нивоа во структурата: {1}.", "Entered floors: {0}; levels registered in the structure: {1}.", reportedFloors, distinctLevels));
        if (apartments == 0) messages.Add(T("Нема регистрирани станови.", "No apartments are registered."));
        if (incomplete > 0) messages.Add(TF("{0} елементи немаат влез или кат.", "{0} elements have no entrance or floor.", incomplete));
        // All returns true on an empty list, so a building with no elements gets all three
        // common-part messages.
        if (_floorElements.All(item => item.IsArchived || item.UnitType != "common_land"))
            messages.Add(T("Не е евидентирано заедничкото земјиште под и околу зградата.", "The common land beneath and serving the building is not recorded."));
        if (_floorElements.All(item => item.IsArchived || item.UnitType != "structural_element"))
            messages.Add(T("Не се евидентирани заедничките градежни елементи.", "Common structural elements are not recorded."));
        if (_floorElements.All(item => item.IsArchived || item.UnitType != "common_installation"))
            messages.Add(T("Не се евидентирани заедничките инсталации и опрема.", "Common installations and equipment are not recorded."));
        // Any live floor numbered 3 or higher requires a non-archived common installation with
        // subtype "lift"; floor numbers are compared as stored.
        var hasFloorFrom3To9 = live.Any(item => item.FloorNumber >= 3);
        var hasLift = _floorElements.Any(item => !item.IsArchived && item.UnitType == "common_installation" && item.SubtypeCode == "lift");
        if (hasFloorFrom3To9 && !hasLift)
            messages.Add(T("Зградата има приземје и најмалку три нивоа, но нема евидентиран лифт.", "The building has a ground floor and at least three levels, but no lift is recorded."));
        var success = messages.Count == 0;
        if (success) messages.Add(T("Основната хиерархија влез-кат-елемент е конзистентна.", "The entrance-floor-element hierarchy is consistent."));
        BuildingStructureConsistencyText.Text = string.Join(" ", messages);
        BuildingStructureConsistencyText.Foreground = ThemePalette.Brush(WindowRoot, success ? "VelriMexSuccessBrush" : "VelriMexAccentBrush");
    }

    private async Task LoadBuildingCatalogAsync()
    {
        // Overlapping calls return at once while a load is in progress. The caller still continues
        // and focuses the address box.
        if (_buildingDetailsBusy) return;
        _buildingDetailsBusy = true;
        SaveBuildingDetailsButton.IsEnabled = false;
        BuildingDetailsStatusText.Text = T("Се вчитуваат држави и градови...", "Loading countries and cities...");
        try
        {
            _buildingCatalog = await _gateway.LoadCountryCatalogAsync(
                _connection.User, _localization.ServerLanguageCode);
            PopulateBuildingCountries();
            BuildingDetailsStatusText.Text = string.Empty;
        }
        catch (Exception exception)
        {
            BuildingDetailsStatusText.Text = _localization.Format(
                "Државите и градовите не се вчитаа: {0}", "Countries and cities could not be loaded: {0}", exception.Message);
        }
        finally
        {
            _buildingDetailsBusy = false;
            // The save button is re-enabled only when a catalog exists, so a failed first load
            // leaves saving disabled and the error text visible.
            SaveBuildingDetailsButton.IsEnabled = _buildingCatalog is not null;
        }
    }

    private void PopulateBuildingCountries()
    {
        if (_buildingCatalog is null) return;
        // Suppresses BuildingCountryBox_SelectionChanged while the items are cleared and
        // reselected. Otherwise that handler would rebuild the cities without the stored city, and
        // the preferred city would be lost.
        _suppressBuildingCountrySelection = true;
        BuildingCountryBox.Items.Clear();
        // A null country list is treated as empty. Countries are ordered by Sort_Order, with ties
        // broken by localized name.
        var countries = _buildingCatalog.Countries ?? new List<root.Root_Country>();
        foreach (var country in countries
                     .OrderBy(item => item.Sort_Order)
                     .ThenBy(item => _localization.CountryName(item)))
        {
            BuildingCountryBox.Items.Add(new ComboBoxItem { Content = _localization.CountryName(country), Tag = country });
        }

        // The stored country is a plain name or code, so it is compared with the localized name,
        // every catalog variant and the code. When nothing matches, no country is selected and the city list stays
        // empty.
        var selectedComboCountry = BuildingCountryBox.Items.OfType<ComboBoxItem>().FirstOrDefault(item =>
            item.Tag is root.Root_Country candidate &&
            CatalogNameMatches(_building.Country,
                _localization.CountryName(candidate), candidate.Name, candidate.Name_MK, candidate.Name_EN, candidate.Name_SQ,
                // The company dashboard's building dialog stores the country code ("MK").
                candidate.Code));
        BuildingCountryBox.SelectedItem = selectedComboCountry;
        RebuildBuildingCities(selectedComboCountry?.Tag as root.Root_Country, _building.City);
        _suppressBuildingCountrySelection = false;
    }

    private void BuildingCountryBox_SelectionChanged(object sender, SelectionChangedEventArgs e)
    {
        if (_suppressBuildingCountrySelection) return;
        // A country picked by the user rebuilds the city list without a preferred city, so no city
        // is selected until one is chosen.
        RebuildBuildingCities((BuildingCountryBox.SelectedItem as ComboBoxItem)?.Tag as root.Root_Country);
    }

    /// <summary>
    /// The city box is cleared first, so a missing catalog or country leaves it empty. Only cities
    /// whose Country_ID equals the country's ID are listed, ordered by Sort_Order and then by
    /// localized name.
    /// </summary>
    private void RebuildBuildingCities(root.Root_Country? selectedCountry, string? preferredCity = null)
    {
        BuildingCityBox.Items.Clear();
        if (_buildingCatalog is null || selectedCountry is null) return;
        var cities = _buildingCatalog.Cities ?? new List<root.Root_City>();
        foreach (var city in cities
                     .Where(item => item.Country_ID == selectedCountry.ID)
                     .OrderBy(item => item.Sort_Order)
                     .ThenBy(item => _localization.CityName(item)))
        {
            BuildingCityBox.Items.Add(new ComboBoxItem { Content = _localization.CityName(city), Tag = city });
        }
        // The preferred city is matched against the localized name and each catalog name variant.
        // When nothing matches, SelectedItem becomes null.
        var selectedCity = BuildingCityBox.Items.OfType<ComboBoxItem>().FirstOrDefault(item =>
            item.Tag is root.Root_City candidate &&
            CatalogNameMatches(preferredCity,
                _localization.CityName(candidate), candidate.Name, candidate.Name_MK, candidate.Name_EN, candidate.Name_SQ));
        BuildingCityBox.SelectedItem = selectedCity;
    }
}
