/*
 * Handles the workspace window's event-driven work: it validates and saves the building details
 * form through the gateway, then copies the saved values onto the in-memory building. It also
 * opens a single bank-accounts window, reacts to the hosted unit registry's change and selection
 * events, and follows system theme, caption inset and language changes. Floor reloads and
 * element-detail loads both pass through RunFloorActionAsync, which runs one operation at a time
 * and replays a deferred floor reload. The _isClosed flag, set on close, stops handlers and queued
 * dispatcher work from touching the UI afterwards. T and TF pick the text for the current
 * language.
 */
using BrileTra.Infrastructure;
using BrileTra.Models;
using BrileTra.Services;
using Microsoft.UI.Windowing;
using System.Globalization;
using System.Text.Json;
using System.Text.Json.Nodes;
using TranslateX;
using Windows.UI.ViewManagement;
using WinRT;

namespace BrileTra.Views;

public sealed partial class BuildingWorkspaceWindow : global::Microsoft.UI.Xaml.Window
{
    /// <summary>
    /// The _buildingDetailsBusy flag guards against a second save while one is running. Every
    /// validation rule runs before the gateway is called, and the first rule that fails sets a
    /// localized status and returns. _building is overwritten only after UpdateAsync completes, so
    /// a failed save leaves the cached building unchanged.
    /// </summary>
    private async void SaveBuildingDetailsButton_Click(object sender, global::Microsoft.UI.Xaml.RoutedEventArgs e)
    {
        if (_buildingDetailsBusy) return;

        // Country and city come from the selected item's Tag. If nothing is selected or the Tag
        // has another type, the value is null and the required-field check below rejects the form.
        var country = (BuildingCountryBox.SelectedItem as global::Microsoft.UI.Xaml.Controls.ComboBoxItem)?.Tag as global::root.Root_Country;
        var city = (BuildingCityBox.SelectedItem as global::Microsoft.UI.Xaml.Controls.ComboBoxItem)?.Tag as global::root.Root_City;
        // An empty box reads as NaN and becomes 0 here, which the range checks below then reject.
        // The cast truncates, so 3.7 becomes 3.
        var floorCount = double.IsNaN(BuildingFloorsBox.Value) ? 0 : (int)BuildingFloorsBox.Value;
        var constructionYear = double.IsNaN(BuildingYearBox.Value) ? 0 : (int)BuildingYearBox.Value;
        // The renovation year is optional, so NaN maps to null rather than 0, and the renovation
        // check below is skipped.
        var renovationYear = double.IsNaN(BuildingLastRenovationYearBox.Value)
            ? (int?)null
            : (int)BuildingLastRenovationYearBox.Value;
        var address = BuildingAddressBox.Text.Trim();
        var number = BuildingNumberBox.Text.Trim();
        var contact = BuildingContactBox.Text.Trim();
        var phone = BuildingPhoneBox.Text.Trim();
        var email = BuildingEmailBox.Text.Trim();
        var municipalStatus = SelectedTag(MunicipalRegisterStatusBox, "not_submitted");
        // Email is not required; it is validated further down only when it is not blank.
        if (string.IsNullOrWhiteSpace(address) || string.IsNullOrWhiteSpace(number) ||
            string.IsNullOrWhiteSpace(contact) || string.IsNullOrWhiteSpace(phone) || country is null || city is null)
        {
            BuildingDetailsStatusText.Text = T("Сите задолжителни полиња треба да бидат пополнети.", "All required fields must be completed.");
            return;
        }

        // Both bounds are inclusive. 1 and 200 pass, while 0 (an empty box) and 201 fail.
        if (floorCount is < 1 or > 200)
        {
            BuildingDetailsStatusText.Text = T("Катови мора да биде број од 1 до 200.", "Floors must be a number from 1 to 200.");
            return;
        }

        // The upper bound is the current year at the moment of saving, so next year is rejected.
        if (constructionYear < 1000 || constructionYear > DateTime.Now.Year)
        {
            BuildingDetailsStatusText.Text = _localization.Format(
                "Година на градба мора да биде од 1000 до {0}.",
                "Construction year must be from 1000 to {0}.",
                DateTime.Now.Year);
            return;
        }

        // Only a year strictly before construction fails. Construction 1990 with renovation 1990
        // passes; with renovation 1989 it fails.
        if (renovationYear is { } year &&
            (year < constructionYear || year > DateTime.Now.Year))
        {
            BuildingDetailsStatusText.Text = T("Последното реновирање мора да биде по годината на градба и не подоцна од тековната година.", "The last renovation must be after construction and no later than the current year.");
            return;
        }
        // Runs only when both dates are set. Comparing the .Date parts ignores time of day, so an
        // end on the same day as the start passes.
        if (ManagementContractDateBox.Date is { } start &&
            ManagementContractEndDateBox.Date is { } endDate &&
            endDate.Date < start.Date)
        {
            BuildingDetailsStatusText.Text = T("Крајот на договорот за управување не може да биде пред почетокот.", "The management agreement end cannot precede its start.");
            return;
        }
        // Only the submitted and accepted statuses need a submission date that is not after today
        // and a non-blank reference. Any other status skips this check.
        if ((municipalStatus is "submitted" or "accepted") &&
            (MunicipalSubmissionDateBox.Date is not { Date: { } submissionDate } || submissionDate.Date > DateTime.Today ||
             string.IsNullOrWhiteSpace(MunicipalRegisterReferenceBox.Text)))
        {
            BuildingDetailsStatusText.Text = T(
                "За доставена евиденција внесете вистински датум, најдоцна денес, и општинска/архивска референца.",
                "Enter the actual submission date, no later than today, and the municipal/archive reference for a submitted record.");
            return;
        }
        if (!string.IsNullOrWhiteSpace(email) && !global::root.Main_Modul.IsValidEmail(email))
        {
            BuildingDetailsStatusText.Text = _localization.Text("InvalidEmail");
            return;
        }

        // The flag and the disabled button are set before the await, so a click during the save
        // returns at the top. The finally block restores both on success and on failure.
        _buildingDetailsBusy = true;
        SaveBuildingDetailsButton.IsEnabled = false;
        BuildingDetailsStatusText.Text = T("Се зачувуваат промените...", "Saving changes...");
        try
        {
            var countryName = _localization.CountryName(country);
            var cityName = _localization.CityName(city);
            // Both "name" and "address" receive the address text. City and country are stored as
            // localized names rather than catalog objects. Dates are reduced to their .Date part,
            // and an unset picker stores null.
            await _gateway.UpdateAsync(_connection, "managed_objects", _building.ID, new Dictionary<string, object?>
            {
                ["name"] = address,
                ["address"] = address,
                ["number"] = number,
                ["city"] = cityName,
                ["country"] = countryName,
                ["floors"] = floorCount,
                ["construction_year"] = constructionYear,
                ["last_renovation_year"] = renovationYear,
                ["last_renovation_scope"] = BuildingLastRenovationScopeBox.Text.Trim(),
                ["building_usage_type"] = SelectedTag(BuildingUsageTypeBox, "residential"),
                ["mutual_relations_contract_number"] = MutualRelationsContractNumberBox.Text.Trim(),
                ["mutual_relations_contract_date"] = MutualRelationsContractDateBox.Date is { } mutualDate ? mutualDate.Date : null,
                ["mutual_relations_document_reference"] = MutualRelationsDocumentBox.Text.Trim(),
                ["management_mode"] = SelectedTag(ManagementModeBox, "manager"),
                ["management_contract_number"] = ManagementContractNumberBox.Text.Trim(),
                ["management_contract_date"] = ManagementContractDateBox.Date is { } startDate ? startDate.Date : null,
                ["management_contract_end_date"] = ManagementContractEndDateBox.Date is { } end ? end.Date : null,
                ["manager_register_reference"] = ManagerRegisterReferenceBox.Text.Trim(),
                ["municipal_register_status"] = municipalStatus,
                ["municipal_submission_date"] = MunicipalSubmissionDateBox.Date is { } submittedDate ? submittedDate.Date : null,
                ["municipal_register_reference"] = MunicipalRegisterReferenceBox.Text.Trim(),
                ["contact_person"] = contact,
                ["phone"] = phone,
                ["email"] = email
            });
            // Copies the values just sent onto the cached building, so the window's own copy
            // matches the saved record.
            _building.Name = address;
            _building.Address = address;
            _building.Number = number;
            _building.City = cityName;
            _building.Country = countryName;
            _building.Floors = floorCount;
            _building.Construction_Year = constructionYear;
            _building.Last_Renovation_Year = renovationYear;
            _building.Last_Renovation_Scope = BuildingLastRenovationScopeBox.Text.Trim();
            _building.Building_Usage_Type = SelectedTag(BuildingUsageTypeBox, "residential");
            _building.Mutual_Relations_Contract_Number = MutualRelationsContractNumberBox.Text.Trim();
            _building.Mutual_Relations_Contract_Date = MutualRelationsContractDateBox.Date is { } mutualDateValue ? mutualDateValue.Date : null;
            _building.Mutual_Relations_Document_Reference = MutualRelationsDocumentBox.Text.Trim();
            _building.Management_Mode = SelectedTag(ManagementModeBox, "manager");
            _building.Management_Contract_Number = ManagementContractNumberBox.Text.Trim();
            _building.Management_Contract_Date = ManagementContractDateBox.Date is { } startDateValue ? startDateValue.Date : null;
            _building.Management_Contract_End_Date = ManagementContractEndDateBox.Date is { } endValue ? endValue.Date : null;
            _building.Manager_Register_Reference = ManagerRegisterReferenceBox.Text.Trim();
            _building.Municipal_Register_Status = municipalStatus;
            _building.Municipal_Submission_Date = MunicipalSubmissionDateBox.Date is { } submittedDateValue ? submittedDateValue.Date : null;
            _building.Municipal_Register_Reference = MunicipalRegisterReferenceBox.Text.Trim();
            _building.Contact_Person = contact;
            _building.Phone = phone;
            _building.Email = email;
            // Once the details change, _initialAudit is dropped and the deficiencies view, if
            // created, is flagged stale. ApplyLanguage is then called to refresh the window's
            // text.
            _initialAudit = null;
            _deficienciesView?.MarkStale();
            ApplyLanguage();
            BuildingDetailsStatusText.Text = T("Податоците се зачувани.", "Building details were saved.");
        }
        catch (Exception exception) { BuildingDetailsStatusText.Text = exception.Message; }
        finally { _buildingDetailsBusy = false; SaveBuildingDetailsButton.IsEnabled = true; }
    }

    /// <summary>
    /// Keeps at most one bank-accounts window. An open one is re-activated, and the Closed handler
    /// clears the field so the next click creates a fresh window.
    /// </summary>
    private void ManageFundAccountsButton_Click(object sender, global::Microsoft.UI.Xaml.RoutedEventArgs e)
    {
        if (_bankAccountsWindow is not null)
        {
            _bankAccountsWindow.Activate();
            return;
        }
        _bankAccountsWindow = new BuildingBankAccountsWindow(
            _localization, _gateway, _user, _connection, _building);
        _bankAccountsWindow.Closed += (_, _) => _bankAccountsWindow = null;
        _bankAccountsWindow.Activate();
    }

    /// <summary>
    /// Compares trimmed values without regard to case, so " Skopje " matches "skopje". A blank
    /// saved value never matches, and a null catalog entry cannot match a non-blank saved value.
    /// </summary>
    private static bool CatalogNameMatches(string? savedValue, params string?[] catalogValues)
    {
        if (string.IsNullOrWhiteSpace(savedValue)) return false;
        return catalogValues.Any(value =>
            string.Equals(savedValue.Trim(), value?.Trim(), StringComparison.OrdinalIgnoreCase));
    }

    /// <summary>
    /// Re-renders at once with the data already loaded, then reloads. If a floor operation is
    /// running, the reload is only flagged, and RunFloorActionAsync's finally block performs it
    /// afterwards.
    /// </summary>
    private void BuildingUnitsWindow_RegistryChanged(object? sender, EventArgs e)
    {
        if (_isClosed) return;
        RenderFloors();
        if (_floorOperationInProgress) { _floorRefreshPending = true; return; }
        RunFloorActionAsync(LoadFloorsAsync);
    }

    /// <summary>
    /// Repeated notifications for the same unit are ignored. Cached details are cleared before the
    /// new scope is pushed to the registry window, and the new details are loaded last.
    /// </summary>
    private void BuildingUnitsWindow_SelectedUnitChanged(int? unitId)
    {
        if (_isClosed || _selectedElementId == unitId) return;
        _selectedElementId = unitId;
        _selectedElementDetails = null;
        // A unit not found in _floorElements gives a null floor. The entrance keeps its previous
        // value when no unit is found or the unit has no entrance.
        var selected = unitId is null ? null : _floorElements.FirstOrDefault(item => item.ID == unitId.Value);
        _selectedFloorId = selected?.FloorID;
        _selectedEntranceId = selected?.EntranceID ?? _selectedEntranceId;
        _hostedRegistryWindow?.SetScopeContext(_selectedEntranceId, _selectedFloorId);
        RenderFloors();
        RenderSelectionDetails();
        RunFloorActionAsync(LoadSelectedElementDetailsAsync);
    }

    /// <summary>
    /// A call made while another action runs, or after closing, returns without running and is not
    /// queued. Callers that need a later reload set _floorRefreshPending instead. Both add-floor
    /// buttons stay disabled while the action runs, and an exception is shown in a dialog unless
    /// the window has closed.
    /// </summary>
    private async Task RunFloorActionAsync(Func<Task> action)
    {
        if (_floorOperationInProgress || _isClosed) return;
        _floorOperationInProgress = true;
        AddAboveGroundFloorButton.IsEnabled = false; AddBelowGroundFloorButton.IsEnabled = false;
        try { await action(); }
        catch (Exception exception) { if (!_isClosed) await ShowMessageAsync(exception.Message); }
        finally
        {
            _floorOperationInProgress = false;
            if (!_isClosed) { AddAboveGroundFloorButton.IsEnabled = true; AddBelowGroundFloorButton.IsEnabled = true; }
            // The flag is cleared before the recursive call. A refresh requested during that
            // replay therefore triggers one more round.
            if (_floorRefreshPending && !_isClosed) { _floorRefreshPending = false; await RunFloorActionAsync(LoadFloorsAsync); }
        }
    }

    private async Task ShowMessageAsync(string message)
    {
        // ContentDialog needs the XamlRoot of the window's content in order to be shown in this
        // window.
        var dialog = new global::Microsoft.UI.Xaml.Controls.ContentDialog
        {
            Title = _localization.Text("Building"), Content = message,
            CloseButtonText = _localization.Text("Close"), XamlRoot = Content.XamlRoot
        };
        await dialog.ShowAsync();
    }

    private void AppTitleBar_LanguageChanged(object? sender, LanguageX language)
    {
        // The language is set before ApplyLanguage so the refreshed text uses the new language.
        _localization.SetLanguage(language);
        ApplyLanguage();
    }

    private void ApplySystemTheme()
    {
        // High contrast keeps the Default theme. Otherwise, if the system background's R+G+B
        // exceeds 382, the theme is Light, else Dark. White sums to 765 and gives Light, black
        // sums to 0 and gives Dark, and gray 127,127,127 sums to 381 and gives Dark.
        WindowRoot.RequestedTheme = _accessibilitySettings.HighContrast
            ? global::Microsoft.UI.Xaml.ElementTheme.Default
            : _uiSettings.GetColorValue(UIColorType.Background) is { R: var r, G: var g, B: var b }
              && (int)r + g + b > 382 ? global::Microsoft.UI.Xaml.ElementTheme.Light : global::Microsoft.UI.Xaml.ElementTheme.Dark;
        // The floors are drawn again, presumably because their colors depend on the theme just
        // chosen.
        RenderFloors();
        var foreground = _uiSettings.GetColorValue(UIColorType.Foreground);
        var titleBar = AppWindow.TitleBar;
        // Caption button backgrounds are transparent, and the system foreground sets their glyph
        // color. Inactive glyphs use alpha 155, and hover and pressed backgrounds use that color
        // at alpha 24 and 42.
        titleBar.ButtonBackgroundColor = Windows.UI.Color.FromArgb(0, 0, 0, 0);
        titleBar.ButtonInactiveBackgroundColor = Windows.UI.Color.FromArgb(0, 0, 0, 0);
        titleBar.ButtonForegroundColor = foreground;
        titleBar.ButtonInactiveForegroundColor = Windows.UI.Color.FromArgb(155, foreground.R, foreground.G, foreground.B);
        titleBar.ButtonHoverBackgroundColor = Windows.UI.Color.FromArgb(24, foreground.R, foreground.G, foreground.B);
        titleBar.ButtonPressedBackgroundColor = Windows.UI.Color.FromArgb(42, foreground.R, foreground.G, foreground.B);
        titleBar.ButtonHoverForegroundColor = foreground;
        titleBar.ButtonPressedForegroundColor = foreground;
        UpdateCaptionInset();
    }

    private void UpdateCaptionInset()
    {
        // Passes the system caption buttons' right inset to the title bar so its content can leave
        // room for them.
        if (!_isClosed) AppTitleBar.UpdateCaptionInset(AppWindow.TitleBar.RightInset);
    }

    private void AppWindow_Changed(AppWindow sender, AppWindowChangedEventArgs args)
    {
        // Posts the inset update to the window's dispatcher queue instead of running it inside the
        // event.
        if (!_isClosed) DispatcherQueue.TryEnqueue(UpdateCaptionInset);
    }

    private void UISettings_ColorValuesChanged(UISettings sender, object args)
    {
        // UISettings raises ColorValuesChanged off the UI thread, so the theme update is posted to
        // the window's dispatcher.
        if (!_isClosed) DispatcherQueue.TryEnqueue(ApplySystemTheme);
    }

    private void BuildingWorkspaceWindow_Closed(object sender, global::Microsoft.UI.Xaml.WindowEventArgs args)
    {
        // _isClosed is set first so queued dispatcher work and pending floor actions see it before
        // the handlers are detached. The registry window's events are removed before it is closed,
        // and the building and bank-accounts windows are closed too.
        _isClosed = true;
        AddAboveGroundFloorButton.Click -= AddAboveGroundFloorButton_Click;
        AddBelowGroundFloorButton.Click -= AddBelowGroundFloorButton_Click;
        WorkspaceContent.Loaded -= WorkspaceContent_Loaded;
        FloorDesignerScrollViewer.SizeChanged -= FloorDesignerScrollViewer_SizeChanged;
        AppTitleBar.LanguageChanged -= AppTitleBar_LanguageChanged;
        AppWindow.Changed -= AppWindow_Changed;
        _uiSettings.ColorValuesChanged -= UISettings_ColorValuesChanged;
        if (_hostedRegistryWindow is not null)
        {
            _hostedRegistryWindow.RegistryChanged -= BuildingUnitsWindow_RegistryChanged;
            _hostedRegistryWindow.SelectedUnitChanged -= BuildingUnitsWindow_SelectedUnitChanged;
            _hostedRegistryWindow.Close();
        }
        _hostedBuildingWindow?.Close();
        _bankAccountsWindow?.Close();
    }

    private string LocalizeUserRole(global::root.User user)
    {
        // A blank role or "operator" in any case maps to the localized "Operator" text. Any other
        // role is shown as its trimmed raw text.
        var role = user.Type?.Trim();
        return string.IsNullOrWhiteSpace(role) || role.Equals("operator", StringComparison.OrdinalIgnoreCase)
            ? _localization.Text("Operator")
            : role;
    }

    private static string DisplayName(global::root.User user)
    {
        // Joins name and surname. If both are blank, the username is used, or an empty string when
        // that is null.
        var name = $"{user.Name} {user.Surname}".Trim();
        return string.IsNullOrWhiteSpace(name) ? user.Username ?? string.Empty : name;
    }

    private static string GetCompanyName(global::root.User_Connection connection)
    {
        // Prefers the short name, then the database name, and falls back to a fixed literal when
        // both are blank.
        if (!string.IsNullOrWhiteSpace(connection.Short_Name)) return connection.Short_Name;
        if (!string.IsNullOrWhiteSpace(connection.Database)) return connection.Database;
        return "VelriMex";
    }

    private string T(string macedonian, string english)
    {
        // Macedonian and English return the matching argument directly. Other languages look up
        // the English text in the workspace catalog.
        if (_localization.CurrentLanguage == LanguageX.Macedonian) return macedonian;
        if (_localization.CurrentLanguage == LanguageX.English) return english;
        var translated = BuildingWorkspaceTranslationCatalog.Translate(_localization.CurrentLanguage, english);
        // A catalog result identical to the English input is treated as untranslated, so
        // _localization.Translate is tried instead.
        return string.Equals(translated, english, StringComparison.Ordinal)
            ? _localization.Translate(macedonian, english)
            : translated;
    }

    private string TF(string macedonianFormat, string englishFormat, params object[] arguments)
    {
        // Chooses a template with T, then formats it with the current culture. Both language
        // templates must use the same placeholders as the arguments passed in.
        return string.Format(
            CultureInfo.CurrentCulture,
            T(macedonianFormat, englishFormat),
            arguments);
    }
}
