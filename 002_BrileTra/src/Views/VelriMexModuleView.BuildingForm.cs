/*
 * Builds and shows a modal form for registering a new building or editing an existing one, and
 * returns the checked field values, or null when nothing should be saved. The method first loads
 * the country and city catalog through the gateway, then builds text boxes, dependent country and
 * city combo boxes and a legal note inside a ContentDialog. Key filters limit what can be typed
 * into the floors and year boxes. The Save handler validates the whole form on each attempt, and
 * Enter key handlers record whether a submission came from the keyboard. That flag and the checked
 * values decide what the method returns once the dialog closes.
 */
using System;
using System.Globalization;
using System.Linq;
using System.Threading.Tasks;
using Microsoft.UI;
using Microsoft.UI.Xaml;
using Microsoft.UI.Xaml.Controls;
using Microsoft.UI.Xaml.Input;
using Microsoft.UI.Xaml.Media;
using Windows.Storage;
using Windows.System;
using Windows.UI;
using Windows.ApplicationModel.DataTransfer;
using BrileTra.Services;
using BrileTra.Infrastructure;
using BrileTra.Workflows;
using root;

namespace BrileTra.Views;

public sealed partial class VelriMexModuleView : UserControl
{
    /// <summary>
    /// Passing a building pre-fills every field and switches the title to edit mode, while null
    /// opens an empty registration form. The method returns null when the catalog fails to load,
    /// when there are no countries, or when the dialog closes without checked values.
    /// </summary>
    private async Task<BuildingFieldsResult?> ShowBuildingDialogAsync(RootGateway gateway, Microsoft.UI.Xaml.XamlRoot xamlRoot, root.User_Connection connection, LocalizationService localization, Func<string, bool, Task> reportStatus, Managed_Object? building = null)
    {
        // Status is reported before the network call so the user sees progress. The empty,
        // non-error report after loading clears it again.
        await reportStatus(T("Се вчитуваат држави и градови...", "Loading countries and cities..."), false);
        Country_City_Data_Out? catalog;
        // A load failure is shown as an error status and ends the method with null, so the caller
        // cannot tell it apart from a cancel.
        try { catalog = await gateway.LoadCountryCatalogAsync(connection.User, localization.ServerLanguageCode); }
        catch (Exception catalogException)
        {
            await reportStatus(F("Државите и градовите не се вчитаа: {0}", "Countries and cities could not be loaded: {0}", catalogException.Message), true);
            return null;
        }
        // Countries are ordered by Sort_Order, with ties broken by the localized name. A null list
        // from the server is treated as empty.
        var countries = (catalog.Countries ?? []).OrderBy(item => item.Sort_Order).ThenBy(localization.CountryName).ToList();
        var cities = catalog.Cities ?? [];
        if (countries.Count == 0)
        {
            await reportStatus(T("Нема достапни држави за избор.", "No countries are available for selection."), true);
            return null;
        }
        await reportStatus(string.Empty, false);
        var address = new TextBox { Header = T("Адреса", "Address"), Text = building?.Address ?? string.Empty };
        var number = new TextBox { Header = T("Број на зграда", "Building number"), Text = building?.Number ?? string.Empty, MinWidth = 110 };
        var country = new ComboBox { Header = T("Држава", "Country"), MinWidth = 190, HorizontalAlignment = HorizontalAlignment.Stretch };
        var city = new ComboBox { Header = T("Град", "City"), MinWidth = 190, HorizontalAlignment = HorizontalAlignment.Stretch };
        foreach (var item in countries) country.Items.Add(new ComboBoxItem { Content = localization.CountryName(item), Tag = item });
        // The preselected country is the edited building's country if it is in the list, otherwise
        // the item with code "MK", otherwise the first item. All three lookups ignore case.
        var selectedCountry = country.Items.OfType<ComboBoxItem>().FirstOrDefault(item => string.Equals((item.Tag as Root_Country)?.Code, building?.Country, StringComparison.OrdinalIgnoreCase))
            ?? country.Items.OfType<ComboBoxItem>().FirstOrDefault(item => string.Equals((item.Tag as Root_Country)?.Code, "MK", StringComparison.OrdinalIgnoreCase))
            ?? country.Items.OfType<ComboBoxItem>().FirstOrDefault();
        country.SelectedItem = selectedCountry;
        // Rebuilds the city list for one country and selects the city whose code matches
        // selectedCity, or the first city. If the country has no cities, the selection ends up
        // null.
        void PopulateCities(Root_Country? selectedCountry, string? selectedCity)
        {
            city.Items.Clear();
            foreach (var item in cities.Where(item => string.Equals(item.Country, selectedCountry?.Code, StringComparison.OrdinalIgnoreCase)).OrderBy(item => item.Sort_Order).ThenBy(localization.CityName))
                city.Items.Add(new ComboBoxItem { Content = localization.CityName(item).Replace("Град ", string.Empty, StringComparison.OrdinalIgnoreCase).Replace("Општина ", string.Empty, StringComparison.OrdinalIgnoreCase), Tag = item });
            var selected = city.Items.OfType<ComboBoxItem>().FirstOrDefault(item => string.Equals((item.Tag as Root_City)?.Code, selectedCity, StringComparison.OrdinalIgnoreCase)) ?? city.Items.OfType<ComboBoxItem>().FirstOrDefault();
            city.SelectedItem = selected;
        }
        // The first fill passes the building's city, so edit mode keeps its stored city selected.
        PopulateCities(((selectedCountry as ComboBoxItem)?.Tag as Root_Country), building?.City);
        // A country change passes no preferred city, so the first city of the new country becomes
        // selected.
        country.SelectionChanged += (_, _) => PopulateCities((country.SelectedItem as ComboBoxItem)?.Tag as Root_Country, null);
        var location = new Grid { ColumnSpacing = 10 };
        location.ColumnDefinitions.Add(new ColumnDefinition());
        location.ColumnDefinitions.Add(new ColumnDefinition());
        Grid.SetColumn(country, 0); Grid.SetColumn(city, 1);
        location.Children.Add(country); location.Children.Add(city);
        // Floors and year of zero or less are shown as an empty box rather than "0".
        var floors = new TextBox { Header = T("Катови", "Floors"), Text = building?.Floors is > 0 ? building.Floors.Value.ToString(CultureInfo.CurrentCulture) : string.Empty, InputScope = new InputScope { Names = { new InputScopeName(InputScopeNameValue.Number) } } };
        // Cancels any edit whose resulting text contains a non-digit or parses above 200. For
        // example, "20" followed by "1" gives "201", which is blocked. Empty text passes because
        // Any is false and TryParse fails.
        floors.BeforeTextChanging += (_, args) => args.Cancel = args.NewText.Any(character => !char.IsDigit(character)) || (int.TryParse(args.NewText, NumberStyles.None, CultureInfo.InvariantCulture, out var parsed) && parsed > 200);
        var constructionYear = new TextBox { Header = T("Година на градба", "Construction year"), Text = building?.Construction_Year is > 0 ? building.Construction_Year.Value.ToString(CultureInfo.CurrentCulture) : string.Empty, InputScope = new InputScope { Names = { new InputScopeName(InputScopeNameValue.Number) } } };
        // The same digits-only filter applies here, with the current calendar year as the upper
        // bound, so a year in the future cannot be typed.
        constructionYear.BeforeTextChanging += (_, args) => args.Cancel = args.NewText.Any(character => !char.IsDigit(character)) || (int.TryParse(args.NewText, NumberStyles.None, CultureInfo.InvariantCulture, out var year) && year > DateTime.Now.Year);
        var addressGrid = new Grid { ColumnSpacing = 10, MinWidth = 390 };
        // The star widths split the row 3:1:1:1, giving the address half the width and the three
        // short fields a sixth each.
        addressGrid.ColumnDefinitions.Add(new ColumnDefinition { Width = new GridLength(3, GridUnitType.Star) });
        addressGrid.ColumnDefinitions.Add(new ColumnDefinition { Width = new GridLength(1, GridUnitType.Star) });
        addressGrid.ColumnDefinitions.Add(new ColumnDefinition { Width = new GridLength(1, GridUnitType.Star) });
        addressGrid.ColumnDefinitions.Add(new ColumnDefinition { Width = new GridLength(1, GridUnitType.Star) });
        Grid.SetColumn(address, 0); Grid.SetColumn(number, 1); Grid.SetColumn(floors, 2); Grid.SetColumn(constructionYear, 3);
        addressGrid.Children.Add(address); addressGrid.Children.Add(number); addressGrid.Children.Add(floors); addressGrid.Children.Add(constructionYear);
        var contactPerson = new TextBox { Header = T("Лице за контакт", "Contact person"), Text = building?.Contact_Person ?? string.Empty };
        var phone = new TextBox { Header = T("Телефон", "Phone"), Text = building?.Phone ?? string.Empty };
        var contactGrid = new Grid { ColumnSpacing = 10, MinWidth = 390 };
        contactGrid.ColumnDefinitions.Add(new ColumnDefinition { Width = new GridLength(3, GridUnitType.Star) });
        contactGrid.ColumnDefinitions.Add(new ColumnDefinition { Width = new GridLength(2, GridUnitType.Star) });
        Grid.SetColumn(contactPerson, 0); Grid.SetColumn(phone, 1);
        contactGrid.Children.Add(contactPerson); contactGrid.Children.Add(phone);
        var email = new TextBox { Header = localization.Text("Email"), Text = building?.Email ?? string.Empty, MinWidth = 390, InputScope = new InputScope { Names = { new InputScopeName(InputScopeNameValue.EmailSmtpAddress) } } };
        var legalNote = new Border { Padding = new Thickness(12), CornerRadius = new CornerRadius(8), Background = new SolidColorBrush(Color.FromArgb(22, 0, 120, 212)), Child = new TextBlock { Text = T("Правен основ — член 113 од Законот за домување: регистарот ја идентификува зградата со адреса и број и ги следи основните податоци за нејзината структура. Деталниот законски профил се дополнува во избраната зграда.", "Legal basis — Article 113 of the Housing Law: the register identifies the building by address and number and tracks the core data about its structure. The detailed legal profile is completed in the selected building."), TextWrapping = TextWrapping.Wrap } };
        var validationMessage = new TextBlock { TextWrapping = TextWrapping.Wrap, Foreground = new SolidColorBrush(Microsoft.UI.Colors.IndianRed), Visibility = Visibility.Collapsed };
        var content = new StackPanel { Spacing = 10, Children = { legalNote, addressGrid, location, contactGrid, email, validationMessage } };
        // The ScrollViewer caps the form at 560 pixels high so the dialog stays usable on small
        // windows.
        var dialog = new ContentDialog { XamlRoot = xamlRoot, Title = building == null ? T("Регистрација на зграда", "Building registration") : T("Измени зграда", "Edit building"), Content = new ScrollViewer { Content = content, MaxHeight = 560 }, PrimaryButtonText = T("Зачувај", "Save"), CloseButtonText = T("Откажи", "Cancel"), DefaultButton = ContentDialogButton.Primary };
        // Stays null until a Save attempt passes every check, and this value is what the method
        // finally returns.
        BuildingFieldsResult? validatedValues = null;
        bool submittedWithEnter = false;
        dialog.PrimaryButtonClick += (sender, args) =>
        {
            // Field error states are reset on every attempt so that earlier failures do not linger
            // after they are fixed.
            ClearError(address); ClearError(number); ClearError(city); ClearError(contactPerson); ClearError(phone); ClearError(email);
            var selectedCountry = (country.SelectedItem as ComboBoxItem)?.Tag as Root_Country;
            bool selectedCityFromSource = (city.SelectedItem as ComboBoxItem)?.Tag is Root_City;
            // A city picked from the list gives its catalog code. Otherwise the trimmed combo box
            // text is used instead.
            var cityCode = selectedCityFromSource ? ((city.SelectedItem as ComboBoxItem)!.Tag as Root_City)!.Code ?? string.Empty : city.Text.Trim();
            string contactPersonValue = PersonNameInput.Normalize(contactPerson.Text);
            string phoneValue = PhoneInput.Format(phone.Text);
            var fields = new BuildingFieldsResult { Address = address.Text.Trim(), Number = number.Text.Trim(), CountryCode = selectedCountry?.Code?.Trim().ToUpperInvariant() ?? string.Empty, CityCode = cityCode.Trim(), ContactPerson = contactPersonValue, Phone = phoneValue, Email = email.Text.Trim() };
            // The checks run in a fixed order: address, number, country, city, floors, year,
            // contact person, phone and email. The first failing check supplies the message.
            // BuildingNoError returns its own text directly, while the other checks only test for
            // a non-null result and map it to a local message. The country must be one of the
            // codes offered in the combo box. Floors may be 0 to 200, and the year 1 up to the
            // current year. Phone and email are checked only when they are non-empty.
            string error = Validation.RequiredTextError(fields.Address) != null ? T("Внесете адреса од најмалку два знаци.", "Enter an address with at least two characters.")
                : Validation.BuildingNoError(fields.Number) ?? (Validation.CountryCodeError(fields.CountryCode, country.Items.OfType<ComboBoxItem>().Select(item => (item.Tag as Root_Country)?.Code ?? string.Empty)) != null ? T("Изберете држава од списокот.", "Select a country from the list.")
                : Validation.CityCodeError(fields.CityCode, cityCode, cityCode => selectedCityFromSource || (selectedCountry == null && string.IsNullOrWhiteSpace(cityCode))) != null ? T("Одберете или внесете ја општината, градот или населеното место.", "Select or enter the municipality, city or settlement.")
                : null) ?? (floors.Text.Trim() is { Length: > 0 } floorsText && (!int.TryParse(floorsText, NumberStyles.None, CultureInfo.InvariantCulture, out var floorsValue) || floorsValue is < 0 or > 200) ? T("Внесете цел број на катови.", "Enter a whole number of floors.")
                : constructionYear.Text.Trim() is { Length: > 0 } yearText && (!int.TryParse(yearText, NumberStyles.None, CultureInfo.InvariantCulture, out var yearValue) || yearValue <= 0 || yearValue > DateTime.Now.Year) ? T("Изградбата мора да биде реална календарска година, не поново од максималната година од градските планови.", "Enter a realistic construction year, not later than the maximum city plan year.")
                : Validation.TextOrEmpty(fields.ContactPerson) != null ? PersonNameInput.LatinOnlyMessage
                : phoneValue.Length > 0 && Validation.PhoneError(phoneValue) != null ? T("Внесете важечки телефонски број од Македонија.", "Enter a valid Macedonian phone number.")
                : fields.Email.Length > 0 && Validation.EmailError(fields.Email) != null ? T("Внесете важечка email адреса.", "Enter a valid email address.")
                : null);
            // On failure, the message goes to the status reporter, and args.Cancel keeps the
            // dialog open for correction unless the attempt was recorded as an Enter submission.
            // validatedValues is left unchanged.
            if (error != null) { if (reportStatus != null) _ = reportStatus(error, true); args.Cancel = !submittedWithEnter; return; }
            // The floors and year were checked above; an empty box gives 0 (not set).
            validatedValues = fields with
            {
                Floors = int.TryParse(floors.Text.Trim(), NumberStyles.None, CultureInfo.InvariantCulture, out var floorCount) ? floorCount : 0,
                ConstructionYear = int.TryParse(constructionYear.Text.Trim(), NumberStyles.None, CultureInfo.InvariantCulture, out var builtYear) ? builtYear : 0
            };
        };
        // Each text box key handler records Enter only while Save is enabled. This keeps Enter from
        // submitting in cases where the Save button itself could not be used.
        address.KeyDown += (_, args) => { if (args.Key == VirtualKey.Enter) submittedWithEnter = dialog.IsPrimaryButtonEnabled; };
        number.KeyDown += (_, args) => { if (args.Key == VirtualKey.Enter) submittedWithEnter = dialog.IsPrimaryButtonEnabled; };
        floors.KeyDown += (_, args) => { if (args.Key == VirtualKey.Enter) submittedWithEnter = dialog.IsPrimaryButtonEnabled; };
        constructionYear.KeyDown += (_, args) => { if (args.Key == VirtualKey.Enter) submittedWithEnter = dialog.IsPrimaryButtonEnabled; };
        // The combo boxes use KeyUp, while the text boxes use KeyDown. Enter in a combo box only
        // confirms the dropdown choice, so it clears the recorded Enter state.
        country.KeyUp += (_, args) => { if (args.Key == VirtualKey.Enter) submittedWithEnter = false; };
        city.KeyUp += (_, args) => { if (args.Key == VirtualKey.Enter) submittedWithEnter = false; };
        contactPerson.KeyDown += (_, args) => { if (args.Key == VirtualKey.Enter) submittedWithEnter = dialog.IsPrimaryButtonEnabled; };
        submittedWithEnter = false;
        phone.KeyDown += (_, args) => { if (args.Key == VirtualKey.Enter) submittedWithEnter = dialog.IsPrimaryButtonEnabled; };
        email.KeyDown += (_, args) => { if (args.Key == VirtualKey.Enter) submittedWithEnter = dialog.IsPrimaryButtonEnabled; };
        // Once the dialog is shown, focus handling is passed these inputs.
        dialog.Opened += (_, _) => SelectFirstCreateDialogInput(address, country, constructionYear, contactPerson, phone);
        // A Save click or a recorded Enter both return validatedValues. Any other close returns
        // null. If no attempt passed validation, validatedValues is still null, so null is
        // returned.
        return await dialog.ShowAsync() == ContentDialogResult.Primary || submittedWithEnter ? validatedValues : null;
    }
    /// <summary>
    /// Shows a fixed notice with a single close button and waits until it is dismissed. It reads no
    /// data and returns nothing.
    /// </summary>
    private async System.Threading.Tasks.Task ShowInformationAsync() { var dialog = new ContentDialog { XamlRoot = XamlRoot, Title = T("Нов документ", "New document"), Content = T("Опцијата сè уште не е спремна.", "This option is not ready yet."), CloseButtonText = T("Во ред", "OK"), DefaultButton = ContentDialogButton.Close }; await dialog.ShowAsync(); }
}
