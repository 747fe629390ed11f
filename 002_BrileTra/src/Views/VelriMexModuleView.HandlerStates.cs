/*
 * Nested helper types for VelriMexModuleView's input fields, search flyouts, building picker and
 * building edit dialog. The input filters cancel a TextBox change by checking the whole proposed
 * text. Each flyout or picker state object holds references to its own controls and callbacks. It
 * rebuilds its visible list whenever the search text changes, using SearchMatches.
 * BuildingDialogState refills cities when the country changes, and its Validate checks every field
 * before it fills validatedValues. Callers should read validatedValues only after Validate returns
 * true.
 */
using System.Globalization;
using BrileTra.Services;
using Microsoft.UI.Xaml;
using Newtonsoft.Json.Linq;
using root;

namespace BrileTra.Views;

public sealed partial class VelriMexModuleView : Microsoft.UI.Xaml.Controls.UserControl
{
    private sealed partial class InputHandlers
    {
        /// <summary>
        /// Returns true only when the item's Tag is a Root_Country whose Code is "MK", ignoring
        /// case. Any other tag, including a null tag, gives false.
        /// </summary>
        internal bool IsMacedoniaItem(Microsoft.UI.Xaml.Controls.ComboBoxItem item) => item.Tag is Root_Country country && string.Equals(country.Code, "MK", StringComparison.OrdinalIgnoreCase);
        internal void FilterFloorsInput(Microsoft.UI.Xaml.Controls.TextBox _, Microsoft.UI.Xaml.Controls.TextBoxBeforeTextChangingEventArgs args)
        {
            // Cancels when the proposed text has any non-digit or parses to more than 200, so
            // "201" is refused and "20" is kept. Empty text passes, because Any finds nothing and
            // TryParse fails, so the box can be cleared. Zero is allowed while typing; Validate
            // rejects values outside 1 to 200 later.
            args.Cancel = args.NewText.Any(character => !char.IsDigit(character)) ||
                          (int.TryParse(args.NewText, NumberStyles.None, CultureInfo.InvariantCulture, out var floors) && floors > 200);
        }
        internal void FilterYearInput(Microsoft.UI.Xaml.Controls.TextBox _, Microsoft.UI.Xaml.Controls.TextBoxBeforeTextChangingEventArgs args)
        {
            // The upper bound is the current year from the local clock. The lower bound of 1000 is
            // enforced only in Validate, so partial entries such as "19" can still be typed on the
            // way to "1985".
            args.Cancel = args.NewText.Any(character => !char.IsDigit(character)) ||
                          (int.TryParse(args.NewText, NumberStyles.None, CultureInfo.InvariantCulture, out var year) && year > DateTime.Now.Year);
        }
        /// <summary>
        /// Builds a TextBox with the label as header and the value as initial text.
        /// CreateDetailTextBox builds the same box.
        /// </summary>
        internal Microsoft.UI.Xaml.Controls.TextBox CreateFieldTextBox((string Label, string Value) item) => new()
        {
            Header = item.Label,
            Text = item.Value,
            MinWidth = 390
        };
        /// <summary>
        /// Cancels whenever IsDecimalInput rejects the full proposed text. FilterSecondDecimalInput
        /// and FilterThirdDecimalInput apply the same test.
        /// </summary>
        internal void FilterFirstDecimalInput(Microsoft.UI.Xaml.Controls.TextBox _, Microsoft.UI.Xaml.Controls.TextBoxBeforeTextChangingEventArgs args) => args.Cancel = !IsDecimalInput(args.NewText);
        internal void FilterSecondDecimalInput(Microsoft.UI.Xaml.Controls.TextBox _, Microsoft.UI.Xaml.Controls.TextBoxBeforeTextChangingEventArgs args) => args.Cancel = !IsDecimalInput(args.NewText);
        internal string TrimFieldText(Microsoft.UI.Xaml.Controls.TextBox field) => field.Text.Trim();
        /// <summary>
        /// Accepts ASCII 0 to 9 only. FilterDigitInput uses char.IsDigit instead, which also passes
        /// other Unicode decimal digits.
        /// </summary>
        internal void FilterAsciiDigitInput(Microsoft.UI.Xaml.Controls.TextBox _, Microsoft.UI.Xaml.Controls.TextBoxBeforeTextChangingEventArgs args) => args.Cancel = args.NewText.Any(character => !char.IsAsciiDigit(character));
        internal Microsoft.UI.Xaml.Controls.TextBox CreateDetailTextBox((string Label, string Value) item) => new()
        {
            Header = item.Label,
            Text = item.Value,
            MinWidth = 390
        };
        internal void FilterThirdDecimalInput(Microsoft.UI.Xaml.Controls.TextBox _, Microsoft.UI.Xaml.Controls.TextBoxBeforeTextChangingEventArgs args) => args.Cancel = !IsDecimalInput(args.NewText);
        internal void FilterDigitInput(Microsoft.UI.Xaml.Controls.TextBox _, Microsoft.UI.Xaml.Controls.TextBoxBeforeTextChangingEventArgs args) => args.Cancel = args.NewText.Any(character => !char.IsDigit(character));
        internal string TrimItemText(Microsoft.UI.Xaml.Controls.TextBox item) => item.Text.Trim();
    }

    /// <summary>
    /// State for one searchable option flyout. optionsProvider is called again on every rebuild, so
    /// the list reflects the options current at that moment.
    /// </summary>
    private sealed class FinanceFilterFlyoutState
    {
        public Microsoft.UI.Xaml.Controls.AutoSuggestBox search;
        public Func<IReadOnlyList<FinanceFilterOption>> optionsProvider;
        public Microsoft.UI.Xaml.Controls.StackPanel itemsPanel;
        public string glyph;
        public Action<FinanceFilterOption> selectOption;
        public Microsoft.UI.Xaml.Controls.Flyout flyout;
        public string placeholder;
        internal void RebuildOptions()
        {
            // A null Text gives a null query, which is treated like a blank one: no filtering.
            var query = search.Text?.Trim();
            IReadOnlyList<FinanceFilterOption> options = optionsProvider();
            if (!string.IsNullOrWhiteSpace(query))
                options = options.Where(option => SearchMatches(option.Label, query)).ToList();

            // At most 100 buttons are shown, counted after the search filter is applied.
            options = options.Take(100).ToList();
            // Clearing first keeps repeated rebuilds from stacking old buttons under new ones.
            itemsPanel.Children.Clear();
            foreach (var option in options)
            {
                // Each row gets its own icon instance, captured by the hover handlers below.
                // Hovering brightens only that row's icon, from 0.55 to full accent.
                var icon = new Microsoft.UI.Xaml.Controls.FontIcon { Glyph = glyph, FontSize = 16, Foreground = ThemePalette.AccentBrush(0.55) };
                var button = new Microsoft.UI.Xaml.Controls.Button
                {
                    Width = 280,
                    Height = 34,
                    MinHeight = 34,
                    Padding = new Thickness(10, 0, 10, 0),
                    HorizontalContentAlignment = Microsoft.UI.Xaml.HorizontalAlignment.Left,
                    Background = new Microsoft.UI.Xaml.Media.SolidColorBrush(Microsoft.UI.Colors.Transparent),
                    BorderThickness = new Thickness(0)
                };
                button.Content = new Microsoft.UI.Xaml.Controls.StackPanel
                {
                    Orientation = Microsoft.UI.Xaml.Controls.Orientation.Horizontal,
                    Spacing = 9,
                    Children =
                    {
                        icon,
                        new Microsoft.UI.Xaml.Controls.TextBlock
                        {
                            Text = option.Label,
                            VerticalAlignment = Microsoft.UI.Xaml.VerticalAlignment.Center,
                            TextTrimming = Microsoft.UI.Xaml.TextTrimming.CharacterEllipsis
                        }
                    }
                };
                button.PointerEntered += (_, _) => icon.Foreground = ThemePalette.AccentBrush(1);
                button.PointerExited += (_, _) => icon.Foreground = ThemePalette.AccentBrush(0.55);
                // The chosen option is passed to selectOption before the flyout closes. The loop
                // variable is captured fresh for each row, so each button reports its own option.
                button.Click += (_, _) => { selectOption(option); flyout.Hide(); };
                itemsPanel.Children.Add(button);
            }
        }
        internal void OnSearchTextChanged(Microsoft.UI.Xaml.Controls.AutoSuggestBox _, Microsoft.UI.Xaml.Controls.AutoSuggestBoxTextChangedEventArgs __) => RebuildOptions();
        internal void OnFlyoutOpening(object _, object __)
        {
            // Resets the placeholder and clears old search text on every open, so the list built
            // next is unfiltered. Focus then goes to the search box so typing filters at once.
            search.PlaceholderText = placeholder;
            search.Text = string.Empty;
            RebuildOptions();
            search.Focus(Microsoft.UI.Xaml.FocusState.Programmatic);
        }
    }

    /// <summary>
    /// Same pattern as FinanceFilterFlyoutState, but it reads the view's _buildings directly and
    /// shows every match with no cap. A building matches on name, address, or "#" followed by its
    /// ID, so a query such as "#12" is compared against "#12" for the building with ID 12.
    /// </summary>
    private sealed class BuildingFlyoutState
    {
        public Microsoft.UI.Xaml.Controls.AutoSuggestBox search;
        public VelriMexModuleView view;
        public Microsoft.UI.Xaml.Controls.StackPanel itemsPanel;
        public Action<Managed_Object> selectBuilding;
        public Microsoft.UI.Xaml.Controls.Flyout flyout;
        internal void RebuildBuildings()
        {
            var query = search.Text?.Trim();
            // With no query, the view's own list is enumerated rather than a filtered copy.
            var buildings = string.IsNullOrWhiteSpace(query)
                ? view._buildings
                : view._buildings.Where(building =>
                    SearchMatches(building.Name, query) ||
                    SearchMatches(building.Address, query) ||
                    SearchMatches($"#{building.ID}", query)).ToList();

            itemsPanel.Children.Clear();
            foreach (var building in buildings)
            {
                var buildingIcon = new Microsoft.UI.Xaml.Controls.FontIcon
                {
                    Glyph = "\uE80F",
                    FontSize = 16,
                    Foreground = ThemePalette.AccentBrush(0.55)
                };
                var button = new Microsoft.UI.Xaml.Controls.Button
                {
                    Width = 220,
                    Height = 32,
                    MinHeight = 32,
                    Padding = new Thickness(10, 0, 10, 0),
                    HorizontalContentAlignment = Microsoft.UI.Xaml.HorizontalAlignment.Left,
                    Background = new Microsoft.UI.Xaml.Media.SolidColorBrush(Microsoft.UI.Colors.Transparent),
                    BorderThickness = new Thickness(0),
                    CornerRadius = new CornerRadius(3)
                };
                button.Content = new Microsoft.UI.Xaml.Controls.StackPanel
                {
                    Orientation = Microsoft.UI.Xaml.Controls.Orientation.Horizontal,
                    Spacing = 9,
                    VerticalAlignment = Microsoft.UI.Xaml.VerticalAlignment.Center,
                    Children =
                    {
                        buildingIcon,
                        new Microsoft.UI.Xaml.Controls.TextBlock
                        {
                            Text = building.Name,
                            VerticalAlignment = Microsoft.UI.Xaml.VerticalAlignment.Center,
                            TextTrimming = Microsoft.UI.Xaml.TextTrimming.CharacterEllipsis
                        }
                    }
                };
                button.PointerEntered += (_, _) => buildingIcon.Foreground = ThemePalette.AccentBrush(1);
                button.PointerExited += (_, _) => buildingIcon.Foreground = ThemePalette.AccentBrush(0.55);
                button.Click += (_, _) => { selectBuilding(building); flyout.Hide(); };
                itemsPanel.Children.Add(button);
            }
        }
        internal void OnSearchTextChanged(Microsoft.UI.Xaml.Controls.AutoSuggestBox _, Microsoft.UI.Xaml.Controls.AutoSuggestBoxTextChangedEventArgs __) => RebuildBuildings();
        internal void OnFlyoutOpening(object _, object __)
        {
            // view.T chooses between the Macedonian and English placeholder.
            search.PlaceholderText = view.T("Пребарај згради", "Search buildings");
            search.Text = string.Empty;
            RebuildBuildings();
            search.Focus(Microsoft.UI.Xaml.FocusState.Programmatic);
        }
    }

    /// <summary>
    /// Links one documentation toggle button to its JObject item.
    /// </summary>
    private sealed class DocumentationToggleState
    {
        public VelriMexModuleView view;
        public JObject item;
        public Func<Task> toggleAction;
        /// <summary>
        /// On the first click, ??= stores ToggleDocumentationAsync unless a toggleAction was
        /// already assigned. Every click then runs through view.RunAsync.
        /// </summary>
        internal async void OnToggleClick(object _, RoutedEventArgs __) => await view.RunAsync(toggleAction ??= ToggleDocumentationAsync);
        internal Task ToggleDocumentationAsync() => view.ToggleStandardItemDocumentationAsync(item);
    }

    /// <summary>
    /// State for the building picker dialog. visibleBuildings stays in the same order as the list's
    /// items, so a SelectedIndex maps straight to a building. acceptedByDoubleClick tells the
    /// caller the dialog was closed by a double-click on a row.
    /// </summary>
    private sealed class BuildingPickerState
    {
        public Microsoft.UI.Xaml.Controls.AutoSuggestBox search;
        public List<Managed_Object> visibleBuildings;
        public IReadOnlyList<Managed_Object> buildings;
        public Microsoft.UI.Xaml.Controls.ListView list;
        public VelriMexModuleView view;
        public Microsoft.UI.Xaml.Controls.ContentDialog dialog;
        public bool acceptedByDoubleClick;
        internal void RebuildList()
        {
            // A new factory per rebuild carries the current query. It is used both to filter and
            // to highlight matches in each row.
            var itemFactory = new BuildingListItemFactory { picker = this, query = search.Text?.Trim() };
            visibleBuildings = string.IsNullOrWhiteSpace(itemFactory.query)
                ? buildings.ToList()
                : buildings.Where(itemFactory.Matches).ToList();
            // The list holds Grids, not buildings, so the selected building must be looked up in
            // visibleBuildings by index.
            list.ItemsSource = visibleBuildings.Select(itemFactory.CreateItem).ToList();
            // Clears the selection and disables the primary button after every rebuild, because an
            // old index would point at a different building once the filter changes.
            list.SelectedIndex = -1;
            dialog.IsPrimaryButtonEnabled = false;
        }
        internal void OnSearchTextChanged(Microsoft.UI.Xaml.Controls.AutoSuggestBox _, Microsoft.UI.Xaml.Controls.AutoSuggestBoxTextChangedEventArgs __) => RebuildList();
        /// <summary>
        /// The primary button is enabled only while a row is selected.
        /// </summary>
        internal void OnSelectionChanged(object _, Microsoft.UI.Xaml.Controls.SelectionChangedEventArgs __) => dialog.IsPrimaryButtonEnabled = list.SelectedIndex >= 0;
        internal void OnListDoubleTapped(object _, Microsoft.UI.Xaml.Input.DoubleTappedRoutedEventArgs __)
        {
            // Ignores double-taps that leave no valid selection, so the flag is never set without
            // a building to return.
            if (list.SelectedIndex < 0 || list.SelectedIndex >= visibleBuildings.Count) return;
            // The flag is set before Hide so it is already true when the dialog's result is
            // handled.
            acceptedByDoubleClick = true;
            dialog.Hide();
        }
    }

    private sealed class BuildingListItemFactory
    {
        public string query;
        public BuildingPickerState picker;
        /// <summary>
        /// A building matches if its name, its address, or "#" plus its ID satisfies SearchMatches.
        /// RebuildList calls this only when the query is non-blank.
        /// </summary>
        internal bool Matches(Managed_Object building) =>
            SearchMatches(building.Name, query) ||
            SearchMatches(building.Address, query) ||
            SearchMatches($"#{building.ID}", query);
        /// <summary>
        /// Builds a two-column row. The auto-width column holds the icon, and the rest holds the
        /// name in 14pt semibold above the address in 12pt muted text. A null query becomes an
        /// empty string before highlighting.
        /// </summary>
        internal Microsoft.UI.Xaml.Controls.Grid CreateItem(Managed_Object building)
        {
            var labels = new Microsoft.UI.Xaml.Controls.StackPanel { Spacing = 2 };
            labels.Children.Add(picker.view.HighlightedText(
                building.Name,
                query ?? string.Empty,
                14,
                Microsoft.UI.Text.FontWeights.SemiBold));
            labels.Children.Add(picker.view.HighlightedText(
                building.Address,
                query ?? string.Empty,
                12,
                Microsoft.UI.Text.FontWeights.Normal,
                ThemePalette.Brush(picker.view, "VelriMexMutedTextBrush")));
            var content = new Microsoft.UI.Xaml.Controls.Grid { Padding = new Thickness(8, 7, 8, 7), ColumnSpacing = 10 };
            content.ColumnDefinitions.Add(new Microsoft.UI.Xaml.Controls.ColumnDefinition { Width = Microsoft.UI.Xaml.GridLength.Auto });
            content.ColumnDefinitions.Add(new Microsoft.UI.Xaml.Controls.ColumnDefinition());
            content.Children.Add(new Microsoft.UI.Xaml.Controls.FontIcon
            {
                Glyph = "\uE80F",
                FontSize = 20,
                Foreground = ThemePalette.AccentBrush(0.65),
                VerticalAlignment = Microsoft.UI.Xaml.VerticalAlignment.Center
            });
            // The labels go in column 1; the icon keeps the default column 0.
            Microsoft.UI.Xaml.Controls.Grid.SetColumn(labels, 1);
            content.Children.Add(labels);
            return content;
        }
    }

    /// <summary>
    /// Bundles localization with the building being edited. building may be null, which the
    /// null-conditional access in MatchesBuildingCountry allows for.
    /// </summary>
    private sealed class BuildingDialogContext
    {
        public BrileTra.Services.LocalizationService localization;
        public Managed_Object building;
        public Func<Root_City, string> cityNameSelector;
        internal string Translate(string macedonian, string english) => localization.Translate(macedonian, english);
        internal string Format(string macedonian, string english, params object[] arguments) => localization.Format(macedonian, english, arguments);
        internal string CountryName(Root_Country item) => localization.CountryName(item);
        internal string CityName(Root_City candidate) => localization.CityName(candidate);
        /// <summary>
        /// A country item matches when the building's stored country agrees, through
        /// CatalogNameMatches, with the localized name or any stored name of that country.
        /// </summary>
        internal bool MatchesBuildingCountry(Microsoft.UI.Xaml.Controls.ComboBoxItem item) => item.Tag is Root_Country picked &&
               CatalogNameMatches(building?.Country, localization.CountryName(picked), picked.Name, picked.Name_MK, picked.Name_EN, picked.Name_SQ);
    }

    private sealed partial class BuildingDialogState
    {
        public Microsoft.UI.Xaml.Controls.ComboBox city;
        public List<Root_City> cities;
        public Microsoft.UI.Xaml.Controls.ComboBox country;
        /// <summary>
        /// Set only by Validate: null on any failure, filled only after every check passes.
        /// </summary>
        public BuildingFieldsResult validatedValues;
        public Microsoft.UI.Xaml.Controls.TextBlock validationMessage;
        public Microsoft.UI.Xaml.Controls.TextBox address;
        public Microsoft.UI.Xaml.Controls.TextBox number;
        public Microsoft.UI.Xaml.Controls.TextBox contactPerson;
        public Microsoft.UI.Xaml.Controls.TextBox phone;
        public Microsoft.UI.Xaml.Controls.TextBox floors;
        public Microsoft.UI.Xaml.Controls.TextBox constructionYear;
        public Microsoft.UI.Xaml.Controls.TextBox email;
        public bool submittedWithEnter;
        public Microsoft.UI.Xaml.Controls.ContentDialog dialog;
        public VelriMexModuleView.BuildingDialogContext context;
        /// <summary>
        /// Always empties the city box first. A null country leaves it empty. Cities of the chosen
        /// country are sorted by Sort_Order, then by cityNameSelector, which defaults to the
        /// localized city name and keeps that default once set.
        /// </summary>
        internal void FillCities(Root_Country selectedCountry, string preferredCity = null)
        {
            city.Items.Clear();
            if (selectedCountry is null) return;
            foreach (var candidate in cities
                .Where(item => item.ID_Country == selectedCountry.ID)
                .OrderBy(item => item.Sort_Order)
                .ThenBy(context.cityNameSelector ??= context.CityName))
            {
                city.Items.Add(new Microsoft.UI.Xaml.Controls.ComboBoxItem
                {
                    Content = context.localization.CityName(candidate),
                    Tag = candidate
                });
            }

            // Finds the first city whose localized or stored names match preferredCity. If none
            // matches, the first city is selected; with no cities, the selection is null.
            var selectedCity = city.Items.OfType<Microsoft.UI.Xaml.Controls.ComboBoxItem>().FirstOrDefault(item =>
                VelriMexModuleView.CatalogNameMatches(preferredCity, context.localization.CityName((Root_City)item.Tag), ((Root_City)item.Tag).Name, ((Root_City)item.Tag).Name_MK, ((Root_City)item.Tag).Name_EN, ((Root_City)item.Tag).Name_SQ));
            city.SelectedItem = selectedCity ?? city.Items.FirstOrDefault();
        }
        /// <summary>
        /// A country change refills the cities with no preferred city, so the first city of the new
        /// country is selected.
        /// </summary>
        internal void OnCountryChanged(object _, Microsoft.UI.Xaml.Controls.SelectionChangedEventArgs __) => FillCities((country.SelectedItem as Microsoft.UI.Xaml.Controls.ComboBoxItem)?.Tag as Root_Country);
        /// <summary>
        /// Checks fields in order and stops at the first failure, reporting it through ShowValidationError with the
        /// offending control. validatedValues stays null unless every check passes.
        /// </summary>
        internal bool Validate()
        {
            validatedValues = null;
            // Required text fields are checked in this order. The empty field's Header is inserted
            // into the message, so the first blank field is the one reported.
            foreach (var field in new[] { address, number, contactPerson, phone })
            {
                if (string.IsNullOrWhiteSpace(field.Text))
                {
                    ShowValidationError(context.Format("Внесете: {0}.", "Enter: {0}.", field.Header), field);
                    return false;
                }
            }

            var selectedCountry = (country.SelectedItem as Microsoft.UI.Xaml.Controls.ComboBoxItem)?.Tag as Root_Country;
            var selectedCity = (city.SelectedItem as Microsoft.UI.Xaml.Controls.ComboBoxItem)?.Tag as Root_City;
            // If both are missing, the error points at the country box.
            if (selectedCountry is null || selectedCity is null)
            {
                ShowValidationError(context.Translate("Изберете држава и град.", "Select a country and city."),
                    selectedCountry is null ? country : city);
                return false;
            }

            // NumberStyles.None rejects signs and spaces, and the range is 1 to 200. For example,
            // "0" and "250" fail and "12" passes.
            if (!int.TryParse(floors.Text, NumberStyles.None, CultureInfo.InvariantCulture, out var floorValue) ||
                floorValue <= 0 || floorValue > 200)
            {
                ShowValidationError(context.Translate("Катови мора да биде цел број од 1 до 200.", "Floors must be a whole number from 1 to 200."), floors);
                return false;
            }

            // The year must lie from 1000 to the current year, so "999" fails and "1985" passes.
            if (!int.TryParse(constructionYear.Text, NumberStyles.None, CultureInfo.InvariantCulture, out var yearValue) ||
                yearValue < 1000 || yearValue > DateTime.Now.Year)
            {
                ShowValidationError(context.Format("Година на градба мора да биде цел број од 1000 до {0}.", "Construction year must be a whole number from 1000 to {0}.", DateTime.Now.Year), constructionYear);
                return false;
            }

            // Email is optional. A blank entry skips the format check and is stored as an empty
            // string.
            var normalizedEmail = email.Text.Trim();
            if (!string.IsNullOrWhiteSpace(normalizedEmail) && !Main_Modul.IsValidEmail(normalizedEmail))
            {
                ShowValidationError(context.localization.Text("InvalidEmail"), email);
                return false;
            }

            // The message is hidden only after all checks pass. Text values are trimmed, and
            // country and city are stored as localized names, not IDs.
            validationMessage.Visibility = Microsoft.UI.Xaml.Visibility.Collapsed;
            validatedValues = new BuildingFieldsResult(
                address.Text.Trim(),
                number.Text.Trim(),
                context.localization.CountryName(selectedCountry),
                context.localization.CityName(selectedCity),
                floorValue,
                yearValue,
                contactPerson.Text.Trim(),
                phone.Text.Trim(),
                normalizedEmail);
            return true;
        }
    }
}
