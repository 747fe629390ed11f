/*
 * Shows and edits a company's settings in three sections chosen from a navigation view: general
 * data, contact data and building requirements. The text fields are filled from the connection and
 * its company object, with connection values preferred. The country and city lists are filled only
 * after the root element has loaded and the location catalog has arrived from the gateway. Saving
 * checks the input, sends one update through the gateway and, only on success, copies the values
 * back into the connection and raises CompanySaved. Requirements load the first time their section
 * opens and reload after the single editor window saves one; every subscription is dropped on
 * close, and _isClosed stops callbacks that were queued earlier.
 */
using System.Collections.ObjectModel;
using Microsoft.UI;
using Microsoft.UI.Dispatching;
using Microsoft.UI.Windowing;
using BrileTra.Infrastructure;
using BrileTra.Services;
using Microsoft.UI.Xaml;
using Microsoft.UI.Xaml.Controls;
using root;
using System;
using System.IO;
using System.Linq;
using System.Threading.Tasks;
using Windows.UI.ViewManagement;

namespace BrileTra.Views;

public sealed partial class CompanySettingsWindow : Window
{
    private readonly LocalizationService _localization;
    /// <summary>
    /// Bound to RequirementsList in the constructor, so clearing and refilling this collection
    /// updates the list on screen.
    /// </summary>
    private readonly ObservableCollection<BuildingRequirementItem> _requirementItems = [];
    private readonly RootGateway _gateway;
    private readonly User _user;
    private readonly User_Connection _connection;
    private readonly UISettings _uiSettings = new();
    private readonly AccessibilitySettings _accessibilitySettings = new();
    /// <summary>
    /// Stays null until WindowRoot_Loaded gets the catalog; PopulateLocations and RebuildCities do
    /// nothing while it is null.
    /// </summary>
    private Country_City_Data_Out? _locationCatalog;
    /// <summary>
    /// Holds at most one open editor; it is set back to null when that editor closes or this window
    /// closes.
    /// </summary>
    private BuildingRequirementEditorWindow? _requirementEditorWindow;
    /// <summary>
    /// Set while PopulateLocations fills the combo boxes, so CountryBox_SelectionChanged does not
    /// rebuild the cities without the preferred city.
    /// </summary>
    private bool _isPopulatingLocations;
    /// <summary>
    /// Set only after a successful load, so returning to the section does not fetch again unless
    /// the call is forced.
    /// </summary>
    private bool _requirementsLoaded;
    /// <summary>
    /// Stops loads from overlapping; a request that arrives during a load is dropped, even a forced
    /// one.
    /// </summary>
    private bool _isLoadingRequirements;
    /// <summary>
    /// Set first in the Closed handler; queued dispatcher callbacks and window events check it
    /// before touching the title bar.
    /// </summary>
    private bool _isClosed;

    public CompanySettingsWindow(LocalizationService localization, RootGateway gateway, User user,
        User_Connection connection)
    {
        _localization = localization;
        _gateway = gateway;
        _user = user;
        _connection = connection;

        // Named elements exist only after InitializeComponent, so every step below must run after
        // it.
        InitializeComponent();
        ExtendsContentIntoTitleBar = true;
        SetTitleBar(AppTitleBar.DragRegion);
        AppTitleBar.LanguageChanged += AppTitleBar_LanguageChanged;

        var iconPath = Path.Combine(AppContext.BaseDirectory, "Assets", "AppIcon.ico");
        if (File.Exists(iconPath))
        {
            AppWindow.SetIcon(iconPath);
        }

        // General is the first section; ApplyLanguage below shows the matching panel and titles
        // through UpdateSelectedSection.
        SettingsNavigation.SelectedItem = GeneralItem;
        RequirementsList.ItemsSource = _requirementItems;
        // Only text fields are filled here; country and city can be chosen only after the catalog
        // loads in WindowRoot_Loaded.
        LoadCompanyData();
        ApplySystemTheme();
        ApplyLanguage();

        // Every handler attached here is removed in CompanySettingsWindow_Closed, and the Loaded
        // handler also removes itself on its first run.
        WindowRoot.Loaded += WindowRoot_Loaded;
        AppWindow.Changed += AppWindow_Changed;
        _uiSettings.ColorValuesChanged += UISettings_ColorValuesChanged;
        Closed += CompanySettingsWindow_Closed;
    }

    /// <summary>
    /// Raised only after the server reports success and the local connection has been updated.
    /// </summary>
    public event EventHandler? CompanySaved;

    public void Maximize()
    {
        // Does nothing unless the window uses an overlapped presenter.
        if (AppWindow.Presenter is OverlappedPresenter presenter) presenter.Maximize();
    }

    /// <summary>
    /// For short name, phone, email and address a blank connection value falls back to the company
    /// value through FirstText; whole name, number, PID and tax number exist only on the company,
    /// so they stay empty when Company is null.
    /// </summary>
    private void LoadCompanyData()
    {
        var company = _connection.Company;
        ShortNameBox.Text = FirstText(_connection.Short_Name, company?.Short_Name);
        WholeNameBox.Text = company?.Whole_Name ?? string.Empty;
        PhoneBox.Text = FirstText(_connection.Phone, company?.Phone);
        EmailBox.Text = FirstText(_connection.Mail, company?.EMail);
        AddressBox.Text = FirstText(_connection.Address, company?.Address);
        NumberBox.Text = company?.Number ?? string.Empty;
        PidBox.Text = company?.PID ?? string.Empty;
        TaxNumberBox.Text = company?.Tax_Number ?? string.Empty;
    }

    private void ApplyLanguage()
    {
        // Runs again after a language switch, after a save (the subtitle may show a new short
        // name) and after the editor window closes.
        WindowRoot.FlowDirection = _localization.IsRightToLeft
            ? FlowDirection.RightToLeft
            : FlowDirection.LeftToRight;
        Title = T("Подесувања на фирмата", "Company settings");
        AppTitleBar.Title = Title;
        AppTitleBar.Subtitle = GetCompanyName(_connection);
        AppTitleBar.SetLanguage(_localization.CurrentLanguage);
        AppTitleBar.SetLoggedUser(_user, BuildDisplayName(_user), LocalizeUserRole(_user));
        GeneralItem.Content = T("Општо", "General");
        ContactItem.Content = T("Контакт", "Contact");
        RequirementsItem.Content = T("Обврски", "Requirements");
        ShortNameBox.Header = _localization.Text("ShortName");
        WholeNameBox.Header = _localization.Text("WholeName");
        PhoneBox.Header = _localization.Text("Phone");
        EmailBox.Header = _localization.Text("Email");
        AddressBox.Header = _localization.Text("Address");
        NumberBox.Header = _localization.Text("Number");
        CountryBox.Header = _localization.Text("Country");
        CityBox.Header = _localization.Text("City");
        PidBox.Header = _localization.Text("Pid");
        TaxNumberBox.Header = _localization.Text("TaxNumber");
        PhoneVerificationText.Text = T("Не е потврден", "Not verified");
        EmailVerificationText.Text = T("Не е потврдена", "Not verified");
        AddRequirementButton.Content = T("Нова обврска", "New requirement");
        RequirementsListHeaderText.Text = T("Дефинирани обврски", "Defined requirements");
        NoRequirementsText.Text = T("Сè уште нема дефинирани обврски за зградите.",
            "No building requirements have been defined yet.");
        SaveButton.Content = T("Зачувај", "Save");
        CloseButton.Content = _localization.Text("Close");
        // Page titles depend on the section and the language, so they are set again after every
        // language pass.
        UpdateSelectedSection();
    }

    private async void SettingsNavigation_SelectionChanged(NavigationView sender,
        NavigationViewSelectionChangedEventArgs args)
    {
        // The status is cleared on every section switch; requirements are fetched only for their
        // own section, and LoadRequirementsAsync skips the fetch once they are loaded.
        UpdateSelectedSection();
        SetStatus(string.Empty, false);

        if (ReferenceEquals(SettingsNavigation.SelectedItem, RequirementsItem)) await LoadRequirementsAsync();
    }

    private void UpdateSelectedSection()
    {
        // Returns early if the panels do not exist yet.
        if (GeneralPanel is null || ContactPanel is null) return;

        var requirementsSelected = ReferenceEquals(SettingsNavigation.SelectedItem, RequirementsItem);
        // Requirements take priority; any other item, including no selection, leaves
        // contactSelected false and shows General.
        var contactSelected = !requirementsSelected && ReferenceEquals(SettingsNavigation.SelectedItem, ContactItem);
        GeneralPanel.Visibility = contactSelected || requirementsSelected
            ? Visibility.Collapsed
            : Visibility.Visible;
        ContactPanel.Visibility = contactSelected ? Visibility.Visible : Visibility.Collapsed;
        RequirementsPanel.Visibility = requirementsSelected ? Visibility.Visible : Visibility.Collapsed;
        // Save and Close act on the company fields, so they are hidden in the requirements
        // section, where changes go through the editor window; the footer widens to fit the list.
        SaveButton.Visibility = requirementsSelected ? Visibility.Collapsed : Visibility.Visible;
        CloseButton.Visibility = requirementsSelected ? Visibility.Collapsed : Visibility.Visible;
        FooterGrid.Width = requirementsSelected ? 760 : 520;

        if (requirementsSelected)
        {
            PageTitleText.Text = T("Обврски за зградите", "Building requirements");
            PageSubtitleText.Text = T("Дефинирајте општа обврска што треба да ја исполни секоја зграда.",
                "Define a common requirement that every building must complete.");
            return;
        }

        if (contactSelected)
        {
            PageTitleText.Text = T("Контакт", "Contact");
            PageSubtitleText.Text = T("Телефон и е-пошта за контакт со станбената фирма.",
                "Phone and email for contacting the residential company.");
            return;
        }

        PageTitleText.Text = T("Општи подесувања", "General settings");
        PageSubtitleText.Text = T("Основни податоци за станбената фирма.", "Basic information for the residential company.");
    }

    private void AddRequirementButton_Click(object sender, RoutedEventArgs e)
    {
        // Only one editor is kept: a second click brings the open one to the front instead of
        // creating another.
        if (_requirementEditorWindow is not null)
        {
            _requirementEditorWindow.Activate();
            return;
        }

        _requirementEditorWindow = new BuildingRequirementEditorWindow(_localization, _gateway, _connection);
        // Both subscriptions are removed again when the editor closes or when this window closes.
        _requirementEditorWindow.RequirementSaved += RequirementEditorWindow_RequirementSaved;
        _requirementEditorWindow.Closed += RequirementEditorWindow_Closed;
        _requirementEditorWindow.Activate();
    }

    private async void RequirementEditorWindow_RequirementSaved(object? sender, EventArgs e)
    {
        // Forced, because _requirementsLoaded would otherwise skip the fetch; the message is set
        // after the await, so it replaces the status the load leaves behind.
        await LoadRequirementsAsync(true);
        SetStatus(T("Обврската е додадена за сите згради.", "The requirement was added for all buildings."), false);
    }

    private void RequirementEditorWindow_Closed(object sender, WindowEventArgs args)
    {
        // Unsubscribing and clearing the field lets the next click create a fresh editor.
        if (_requirementEditorWindow is not null)
        {
            _requirementEditorWindow.RequirementSaved -= RequirementEditorWindow_RequirementSaved;
            _requirementEditorWindow.Closed -= RequirementEditorWindow_Closed;
            _requirementEditorWindow = null;
        }

        ApplyLanguage();
    }

    private async Task LoadRequirementsAsync(bool force = false)
    {
        // Example: with _requirementsLoaded true and force false, the method returns at once and
        // keeps the current list.
        if (_isLoadingRequirements || (_requirementsLoaded && !force)) return;

        _isLoadingRequirements = true;
        // The add button stays disabled during the fetch and is turned back on in finally, even
        // when the fetch fails.
        AddRequirementButton.IsEnabled = false;
        SetStatus(T("Се вчитуваат обврските...", "Loading requirements..."), false);
        try
        {
            var requirements = await _gateway.ReadBuildingRequirementsAsync(_connection);
            // Clearing happens only after the fetch succeeds, so on failure the old rows stay and
            // _requirementsLoaded keeps its old value, which lets a later visit retry.
            _requirementItems.Clear();
            // Row texts are fixed in the current language when the row is built, which is why a
            // language switch forces a reload. The date uses the short-date pattern "d" of the
            // current culture. Completed_Count 3 with Building_Count 10 gives "Buildings: 3 of 10
            // completed".
            foreach (var requirement in requirements)
                _requirementItems.Add(new BuildingRequirementItem
                {
                    Title = requirement.Title ?? string.Empty,
                    Description = requirement.Description ?? string.Empty,
                    DueDateDisplay = requirement.Due_Date is null
                        ? T("Без зададен рок", "No deadline")
                        : T("Рок: ", "Due: ") + requirement.Due_Date.Value.ToString("d"),
                    ProgressDisplay = T($"Згради: {requirement.Completed_Count} од {requirement.Building_Count} завршени",
                        $"Buildings: {requirement.Completed_Count} of {requirement.Building_Count} completed")
                });

            _requirementsLoaded = true;
            // Either the empty-state text or the list is shown, never both.
            NoRequirementsText.Visibility = _requirementItems.Count == 0 ? Visibility.Visible : Visibility.Collapsed;
            RequirementsList.Visibility = _requirementItems.Count == 0 ? Visibility.Collapsed : Visibility.Visible;
            SetStatus(string.Empty, false);
        }
        catch (Exception exception)
        {
            SetStatus(exception.Message, true);
        }
        finally
        {
            _isLoadingRequirements = false;
            AddRequirementButton.IsEnabled = true;
        }
    }

    private async void SaveButton_Click(object sender, RoutedEventArgs e)
    {
        // Checks run in order: a short name is required, the email is optional but must pass
        // IsValidEmail when given, and country and city must be items whose Tag is a catalog
        // record. The first failure shows a message and stops. The combo boxes are empty until the
        // catalog loads, so saving before then stops at the country check.
        var shortName = ShortNameBox.Text.Trim();
        var email = EmailBox.Text.Trim();
        if (string.IsNullOrWhiteSpace(shortName))
        {
            SetStatus(_localization.Text("EnterShortName"), true);
            return;
        }

        if (!string.IsNullOrWhiteSpace(email) && !Main_Modul.IsValidEmail(email))
        {
            SetStatus(_localization.Text("InvalidEmail"), true);
            return;
        }

        if ((CountryBox.SelectedItem as ComboBoxItem)?.Tag is not Root_Country selectedCountry)
        {
            SetStatus(_localization.Text("SelectCountry"), true);
            return;
        }

        if ((CityBox.SelectedItem as ComboBoxItem)?.Tag is not Root_City selectedCity)
        {
            SetStatus(_localization.Text("SelectCity"), true);
            return;
        }

        // Disabled while the request runs and turned back on in finally on every path.
        SaveButton.IsEnabled = false;
        SetStatus(T("Се зачувува...", "Saving..."), false);
        try
        {
            // A null Company_ID is sent as an empty string, and the logo is sent back unchanged
            // from the connection. Country and city are sent as names in the current UI language,
            // not as IDs.
            var result = await _gateway.UpdateCompanyAsync(_user, new Update_Company_Data
            {
                Company_GUID = _connection.Company_ID ?? string.Empty,
                Company_Row_ID = _connection.Company_Row_ID,
                Short_Name = shortName,
                Whole_Name = WholeNameBox.Text.Trim(),
                Phone = PhoneBox.Text.Trim(),
                Email = email,
                Address = AddressBox.Text.Trim(),
                Number = NumberBox.Text.Trim(),
                Country = _localization.CountryName(selectedCountry),
                City = _localization.CityName(selectedCity),
                PID = PidBox.Text.Trim(),
                Tax_Number = TaxNumberBox.Text.Trim(),
                Logo = _connection.Logo ?? string.Empty
            });

            // A null result, or a Success that is not true, counts as failure; the server message
            // is shown when there is one, otherwise a generic text.
            if (result?.Success != true)
            {
                SetStatus(string.IsNullOrWhiteSpace(result?.Message)
                    ? T("Фирмата не е зачувана.", "The company was not saved.")
                    : result.Message, true);
                return;
            }

            // The local update must come before ApplyLanguage, because GetCompanyName reads the
            // new short name from the connection for the subtitle.
            UpdateLocalCompany(selectedCountry, selectedCity);
            ApplyLanguage();
            CompanySaved?.Invoke(this, EventArgs.Empty);
            SetStatus(T("Податоците за фирмата се зачувани.", "Company details were saved."), false);
        }
        catch (Exception exception)
        {
            SetStatus(exception.Message, true);
        }
        finally
        {
            SaveButton.IsEnabled = true;
        }
    }

    /// <summary>
    /// Writes the trimmed box values into both the connection and its company object, so later
    /// windows and a reopened settings window see the saved data.
    /// </summary>
    private void UpdateLocalCompany(Root_Country selectedCountry, Root_City selectedCity)
    {
        // Names are stored in the current UI language; PopulateLocations later matches them
        // against every language variant of the catalog name.
        var country = _localization.CountryName(selectedCountry);
        var city = _localization.CityName(selectedCity);
        _connection.Short_Name = ShortNameBox.Text.Trim();
        _connection.Phone = PhoneBox.Text.Trim();
        _connection.Mail = EmailBox.Text.Trim();
        _connection.Address = AddressBox.Text.Trim();
        _connection.Country = country;
        _connection.City = city;

        // The connection fields are always updated, and so are the fields only the company holds
        // (whole name, number, PID, tax number), so they show again when the settings are reopened.
        _connection.Company ??= new Company();
        _connection.Company.Short_Name = ShortNameBox.Text.Trim();
        _connection.Company.Whole_Name = WholeNameBox.Text.Trim();
        _connection.Company.Phone = PhoneBox.Text.Trim();
        _connection.Company.EMail = EmailBox.Text.Trim();
        _connection.Company.Address = AddressBox.Text.Trim();
        _connection.Company.Number = NumberBox.Text.Trim();
        _connection.Company.Country = country;
        _connection.Company.City = city;
        _connection.Company.PID = PidBox.Text.Trim();
        _connection.Company.Tax_Number = TaxNumberBox.Text.Trim();
    }

    private async void AppTitleBar_LanguageChanged(object? sender, TranslateX.LanguageX language)
    {
        // The selected IDs are captured before the switch because PopulateLocations rebuilds the
        // items with new names; the IDs bring back the same selection.
        var selectedCountryId = SelectedCountry()?.ID;
        var selectedCityId = SelectedCity()?.ID;
        _localization.SetLanguage(language);
        ApplyLanguage();
        PopulateLocations(selectedCountryId, selectedCityId);
        // Requirement texts are fixed when the rows are built, so a list that was already loaded
        // is fetched again in the new language.
        if (_requirementsLoaded)
            await LoadRequirementsAsync(true);

        try
        {
            // The new language is stored on the server for the user, but _user.Language_ID changes
            // only on success; on failure the status shows the error while the UI stays in the new
            // language.
            var result = await _gateway.UpdateUserAsync(_user, new Update_User_Data
            {
                Language_ID = GetLanguageId(language)
            });
            if (result?.Success == true) _user.Language_ID = GetLanguageId(language);
        }
        catch (Exception exception)
        {
            SetStatus(exception.Message, true);
        }
    }

    private void CloseButton_Click(object sender, RoutedEventArgs e)
    {
        Close();
    }

    private void SetStatus(string message, bool error)
    {
        StatusText.Text = message;
        // The error flag picks one of two theme brushes looked up through ThemePalette.
        StatusText.Foreground = ThemePalette.Brush(WindowRoot, error ? "VelriMexErrorBrush" : "VelriMexMutedTextBrush");
    }

    private void ApplySystemTheme()
    {
        // In high contrast the system theme is kept; otherwise the light or dark theme is chosen
        // from the system background color.
        if (_accessibilitySettings.HighContrast)
        {
            WindowRoot.RequestedTheme = ElementTheme.Default;
        }
        else
        {
            // A sum of the background channels above 382 means Light. White gives 765 (Light) and
            // black gives 0 (Dark); mid gray 128 gives 384 (Light), while 127 gives 381 (Dark).
            var background = _uiSettings.GetColorValue(UIColorType.Background);
            WindowRoot.RequestedTheme = background.R + background.G + background.B > 382
                ? ElementTheme.Light
                : ElementTheme.Dark;
        }

        ConfigureSystemCaptionButtons();
    }

    private void ConfigureSystemCaptionButtons()
    {
        // When customization is not supported, nothing is set and the caption inset is not
        // refreshed from here.
        if (!AppWindowTitleBar.IsCustomizationSupported()) return;

        var foreground = _uiSettings.GetColorValue(UIColorType.Foreground);
        var titleBar = AppWindow.TitleBar;
        // Button backgrounds are transparent; the inactive foreground uses alpha 155, and the
        // hover and pressed backgrounds use the foreground color at alpha 24 and 42.
        titleBar.ButtonBackgroundColor = Windows.UI.Color.FromArgb(0, 0, 0, 0);
        titleBar.ButtonInactiveBackgroundColor = Windows.UI.Color.FromArgb(0, 0, 0, 0);
        titleBar.ButtonForegroundColor = foreground;
        titleBar.ButtonInactiveForegroundColor =
            Windows.UI.Color.FromArgb(155, foreground.R, foreground.G, foreground.B);
        titleBar.ButtonHoverBackgroundColor =
            Windows.UI.Color.FromArgb(24, foreground.R, foreground.G, foreground.B);
        titleBar.ButtonPressedBackgroundColor =
            Windows.UI.Color.FromArgb(42, foreground.R, foreground.G, foreground.B);
        titleBar.ButtonHoverForegroundColor = foreground;
        titleBar.ButtonPressedForegroundColor = foreground;
        UpdateCaptionInset();
    }

    private void UpdateCaptionInset()
    {
        // Passes the system's right inset so the custom title bar content keeps clear of the
        // caption buttons; skipped after the window has closed.
        if (!_isClosed) AppTitleBar.UpdateCaptionInset(AppWindow.TitleBar.RightInset);
    }

    private void AppWindow_Changed(AppWindow sender, AppWindowChangedEventArgs args)
    {
        // The inset changes with window size and state, so the update is queued to the window's
        // dispatcher.
        if (!_isClosed) DispatcherQueue.TryEnqueue(UpdateCaptionInset);
    }

    private void UISettings_ColorValuesChanged(UISettings sender, object args)
    {
        // ColorValuesChanged is raised off the UI thread, so the theme update is queued to the
        // window's dispatcher rather than run here.
        if (!_isClosed) DispatcherQueue.TryEnqueue(ApplySystemTheme);
    }

    /// <summary>
    /// A read-only row for the requirements list; rows are created anew on each load.
    /// </summary>
    private sealed class BuildingRequirementItem
    {
        public string Title { get; init; } = string.Empty;
        public string Description { get; init; } = string.Empty;
        public string DueDateDisplay { get; init; } = string.Empty;
        public string ProgressDisplay { get; init; } = string.Empty;
    }

    private void CompanySettingsWindow_Closed(object sender, WindowEventArgs args)
    {
        // Set first so work queued earlier skips the title bar.
        _isClosed = true;
        if (_requirementEditorWindow is not null)
        {
            // The editor's handlers are removed before closing it, so its Closed event does not
            // run ApplyLanguage on this closing window.
            _requirementEditorWindow.RequirementSaved -= RequirementEditorWindow_RequirementSaved;
            _requirementEditorWindow.Closed -= RequirementEditorWindow_Closed;
            _requirementEditorWindow.Close();
            _requirementEditorWindow = null;
        }

        AppTitleBar.LanguageChanged -= AppTitleBar_LanguageChanged;
        WindowRoot.Loaded -= WindowRoot_Loaded;
        AppWindow.Changed -= AppWindow_Changed;
        _uiSettings.ColorValuesChanged -= UISettings_ColorValuesChanged;
    }

    private async void WindowRoot_Loaded(object sender, RoutedEventArgs e)
    {
        // Runs once: the handler removes itself on its first call.
        WindowRoot.Loaded -= WindowRoot_Loaded;
        // Both lists stay disabled until the catalog arrives; if loading fails they stay disabled
        // and the catalog stays null, so a save cannot pass the country check.
        CountryBox.IsEnabled = false;
        CityBox.IsEnabled = false;
        SetStatus(_localization.Text("LoadingCountries"), false);
        try
        {
            // The catalog is requested in the server language that is current now; a later
            // language switch does not fetch it again and only renames entries through CountryName
            // and CityName.
            _locationCatalog = await _gateway.LoadCountryCatalogAsync(_user, _localization.ServerLanguageCode);
            PopulateLocations();
            CountryBox.IsEnabled = true;
            CityBox.IsEnabled = true;
            SetStatus(string.Empty, false);
        }
        catch (Exception exception)
        {
            SetStatus(exception.Message, true);
        }
    }

    private void PopulateLocations(int? preferredCountryId = null, int? preferredCityId = null)
    {
        if (_locationCatalog is null) return;

        var savedCountry = FirstText(_connection.Country, _connection.Company?.Country);
        var savedCity = FirstText(_connection.City, _connection.Company?.City);
        // Countries are ordered by Sort_Order, then by localized name; a null list gives an empty
        // combo box.
        var countries = (_locationCatalog.Countries ?? [])
            .OrderBy(item => item.Sort_Order)
            .ThenBy(item => _localization.CountryName(item))
            .ToList();

        // Suppresses CountryBox_SelectionChanged while the items change; the cities are rebuilt
        // below with the preferred values, and finally resets the flag even if an exception is
        // thrown.
        _isPopulatingLocations = true;
        try
        {
            CountryBox.Items.Clear();
            foreach (var country in countries)
                CountryBox.Items.Add(new ComboBoxItem
                {
                    Content = _localization.CountryName(country),
                    Tag = country
                });

            // Selection order: the preferred ID, then the saved name matched against any name
            // variant, then the country coded "MK", then the first item; it is null only when
            // there are no countries.
            var selectedItem = CountryBox.Items.OfType<ComboBoxItem>().FirstOrDefault(item =>
                                   (item.Tag as Root_Country) is { } value &&
                                   preferredCountryId.HasValue &&
                                   value.ID == preferredCountryId.Value) ??
                               CountryBox.Items.OfType<ComboBoxItem>().FirstOrDefault(item =>
                                   (item.Tag as Root_Country) is { } value &&
                                   CatalogNameMatches(savedCountry, _localization.CountryName(value), value.Name,
                                       value.Name_MK, value.Name_EN, value.Name_SQ)) ??
                               CountryBox.Items.OfType<ComboBoxItem>().FirstOrDefault(item =>
                                   (item.Tag as Root_Country) is { } value &&
                                   string.Equals(value.Code, "MK", StringComparison.OrdinalIgnoreCase)) ??
                               CountryBox.Items.OfType<ComboBoxItem>().FirstOrDefault();
            CountryBox.SelectedItem = selectedItem;
            RebuildCities(selectedItem?.Tag as Root_Country, preferredCityId, savedCity);
        }
        finally
        {
            _isPopulatingLocations = false;
        }
    }

    /// <summary>
    /// When the user picks a country, its cities are listed and the first one is selected, since no
    /// preference is passed.
    /// </summary>
    private void CountryBox_SelectionChanged(object sender, SelectionChangedEventArgs e)
    {
        if (_isPopulatingLocations) return;
        RebuildCities(SelectedCountry());
    }

    private void RebuildCities(Root_Country? selectedCountry, int? preferredCityId = null, string? preferredCity = null)
    {
        // Cleared first, so a null country or a missing catalog leaves the city list empty.
        CityBox.Items.Clear();
        if (selectedCountry is null || _locationCatalog is null) return;

        foreach (var city in (_locationCatalog.Cities ?? [])
                     .Where(item => item.Country_ID == selectedCountry.ID)
                     .OrderBy(item => item.Sort_Order)
                     .ThenBy(item => _localization.CityName(item)))
            CityBox.Items.Add(new ComboBoxItem
            {
                Content = _localization.CityName(city),
                Tag = city
            });

        // Cities are filtered by Country_ID. Selection order: the preferred ID, then a name match,
        // then the first item; it is null when the country has no cities.
        var selected = CityBox.Items.OfType<ComboBoxItem>().FirstOrDefault(item =>
                           (item.Tag as Root_City) is { } value &&
                           preferredCityId.HasValue && value.ID == preferredCityId.Value) ??
                       CityBox.Items.OfType<ComboBoxItem>().FirstOrDefault(item =>
                           (item.Tag as Root_City) is { } value &&
                           CatalogNameMatches(preferredCity, _localization.CityName(value), value.Name, value.Name_MK,
                               value.Name_EN, value.Name_SQ));
        CityBox.SelectedItem = selected ?? CityBox.Items.FirstOrDefault();
    }

    private Root_Country? SelectedCountry()
    {
        return (CountryBox.SelectedItem as ComboBoxItem)?.Tag as Root_Country;
    }

    private Root_City? SelectedCity()
    {
        return (CityBox.SelectedItem as ComboBoxItem)?.Tag as Root_City;
    }

    private static bool CatalogNameMatches(string? savedValue, params string?[] catalogValues)
    {
        // Returns false for a null or blank saved value. Otherwise it compares trimmed,
        // case-insensitive, with each non-blank variant, so a saved " north " matches a catalog
        // "North".
        return !string.IsNullOrWhiteSpace(savedValue) && catalogValues.Any(value =>
            !string.IsNullOrWhiteSpace(value) &&
            string.Equals(savedValue.Trim(), value.Trim(), StringComparison.OrdinalIgnoreCase));
    }

    private int GetLanguageId(TranslateX.LanguageX language)
    {
        // The language ID is the 1-based position in SupportedLanguages, so the third entry gives
        // 3; an unknown language falls back to the user's current ID, or 1 if that is null.
        for (var index = 0; index < _localization.SupportedLanguages.Count; index++)
            if (_localization.SupportedLanguages[index].Value == language)
                return index + 1;

        return _user.Language_ID ?? 1;
    }

    private string T(string macedonian, string english)
    {
        // Both texts are passed on, and the localization service picks one for the current
        // language.
        return _localization.Translate(macedonian, english);
    }

    private string LocalizeUserRole(User user)
    {
        // A blank role, or "operator" in any letter case, shows the localized operator text; any
        // other role is shown trimmed, as stored.
        var role = user.Type?.Trim();
        if (string.IsNullOrWhiteSpace(role)) return _localization.Text("Operator");
        return role.Equals("operator", StringComparison.OrdinalIgnoreCase)
            ? _localization.Text("Operator")
            : role;
    }

    private static string BuildDisplayName(User user)
    {
        // When one part is missing, Trim leaves only the other; when both are empty the result is
        // blank and the username is shown.
        var fullName = $"{user.Name} {user.Surname}".Trim();
        return string.IsNullOrWhiteSpace(fullName) ? user.Username : fullName;
    }

    private static string GetCompanyName(User_Connection connection)
    {
        // "VelriMex" is the last fallback when no short name or database name is set.
        return FirstText(connection.Short_Name, connection.Company?.Short_Name, connection.Database, "VelriMex");
    }

    private static string FirstText(params string?[] values)
    {
        // Returns the first value that is not null or blank, untrimmed; when every value is blank
        // the result is an empty string.
        foreach (var value in values)
            if (!string.IsNullOrWhiteSpace(value))
                return value;

        return string.Empty;
    }
}
