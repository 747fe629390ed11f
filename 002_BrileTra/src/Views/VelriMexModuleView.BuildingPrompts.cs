/*
 * Builds code-only WinUI dialogs for registering a building, editing a list of text fields,
 * posting an invoice payment as a bank statement, and showing a building card with editable floors
 * and construction year. The dialog flows create their controls, wire event handlers to local
 * functions and captured variables, await ContentDialog.ShowAsync, and only then read the controls
 * and write through _gateway. Dialog variables are declared as null first, so key and change
 * handlers can capture them, and are assigned before the dialog is shown. Where Enter in the last
 * field submits, a local flag records it, because Hide makes ShowAsync return None rather than
 * Primary. Database writes come before the matching on-screen updates, and status text goes
 * through SetStatus.
 */
using Microsoft.UI;
using Microsoft.UI.Text;
using Microsoft.UI.Xaml;
using Microsoft.UI.Xaml.Controls;
using Microsoft.UI.Xaml.Controls.Primitives;
using Microsoft.UI.Xaml.Media;
using Newtonsoft.Json.Linq;
using root;
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Globalization;
using System.Linq;
using System.Threading;
using System.Threading.Tasks;
using Windows.Globalization.NumberFormatting;
using Windows.System;
using ComboBox = Microsoft.UI.Xaml.Controls.ComboBox;

namespace BrileTra.Views
{
    public sealed partial class VelriMexModuleView : UserControl
    {
        /// <summary>
        /// Shows the add-building dialog, inserts the record, selects the new building and
        /// refreshes; returns false when cancelled.
        /// </summary>
        public async Task<bool> AddManagedObjectAsync()
        {
            // The catalog is loaded outside any try block, so a load failure leaves this method
            // before any dialog is built. ConfigureAwait(true) resumes on the captured UI context,
            // which the control creation below needs.
            Country_City_Data_Out catalog = await _gateway.LoadCountryCatalogAsync(_connection.User, _localization.ServerLanguageCode).ConfigureAwait(true);
            // The country box binds Root_Country objects directly and shows their Name property,
            // so its SelectedItem is a Root_Country. The city box below holds ComboBoxItem
            // wrappers instead, whose Tag is the Root_City.
            ComboBox country = new()
            {
                Width = 280,
                DisplayMemberPath = "Name",
                ItemsSource = catalog.Countries.OrderBy(candidate => CatalogNameSort(candidate.Name)).ToList()
            };
            // The localized name is written into each catalog country object's Name, so the bound
            // text follows the UI language. After this point the catalog is read only for its
            // cities.
            foreach (Root_Country candidate in (IEnumerable<Root_Country>)country.ItemsSource)
            {
                candidate.Name = _localization.CountryName(candidate);
            }

            // The countries are sorted again after their names are localized, because the first
            // sort used the catalog names.
            if (country.ItemsSource is List<Root_Country> countries)
            {
                country.ItemsSource = countries.OrderBy(CountryDisplaySort).ToList();
            }
            // North Macedonia is selected first when found under any of its names; otherwise the
            // first country is selected.
            Root_Country domesticCountry = ((List<Root_Country>)country.ItemsSource).FirstOrDefault(candidate =>
                CatalogNameMatches("Северна Македонија", candidate.Name, candidate.Name_MK,
                    candidate.Name_EN, candidate.Name_SQ));
            // With an empty catalog both lookups give null, no country is selected, and the city
            // list stays empty.
            country.SelectedItem = domesticCountry ??
                ((List<Root_Country>)country.ItemsSource).FirstOrDefault();
            country.IsEditable = true;
            // Cities are added as items rather than bound, so each ComboBoxItem carries its
            // Root_City in Tag for Validate and for the saved record.
            ComboBox city = new() { Width = 280 };

            // Reloads the cities of the selected country; with no country selected the list stays
            // empty. A city name that matches no entry leaves no city selected.
            async Task LoadCitiesAsync(string preferredCity = null)
            {
                // Clearing comes first, so a country change with no matching cities, or with no
                // selected country, leaves no stale entries to pick.
                city.Items.Clear();
                if (country.SelectedItem is not Root_Country selectedCountry)
                {
                    return;
                }

                // Cities are matched to the country by numeric ID, not by code.
                List<Root_City> cities = catalog.Cities
                    .Where(candidate => candidate.Country_ID == selectedCountry.ID)
                    .ToList();
                await Task.CompletedTask;
                foreach (Root_City candidate in cities.OrderBy(CityDisplaySort))
                {
                    city.Items.Add(new ComboBoxItem { Content = _localization.CityName(candidate), Tag = candidate });
                }
                // The preferred name is compared with the localized name and with each catalog
                // name variant of every city; when nothing matches, SelectedItem becomes null.
                city.SelectedItem = city.Items.OfType<ComboBoxItem>().FirstOrDefault(item =>
                    item.Tag is Root_City candidate && CatalogNameMatches(
                        preferredCity, _localization.CityName(candidate), candidate.Name,
                        candidate.Name_MK, candidate.Name_EN, candidate.Name_SQ));
            }

            // The SelectionChanged handler is attached only further down, so setting the initial
            // country above did not load any cities. This explicit call fills them and passes a
            // preferred city name for the first fill.
            await LoadCitiesAsync("Скопје");
            // The object type is the building's use (managed_objects.building_usage_type);
            // residential is the standard one.
            ComboBox type = new() { Width = 280 };
            // Each entry pairs the stored tag with two labels; only the tag is saved in
            // building_usage_type.
            foreach (var (tag, mk, en) in new[] { ("residential", "Станбен", "Residential"), ("residential_business", "Станбено-деловен", "Residential-business"), ("business_residential", "Деловно-станбен", "Business-residential"), ("special_purpose", "Станбен објект за посебна намена", "Special-purpose residential") })
                type.Items.Add(new ComboBoxItem { Content = T(mk, en), Tag = tag });
            type.SelectedIndex = 0;
            type.IsEditable = true;
            // Stays collapsed until the first failed validation makes it visible, and nothing
            // hides it again while the dialog is open.
            TextBlock validationMessage = new()
            {
                Foreground = new SolidColorBrush(Microsoft.UI.Colors.IndianRed),
                TextWrapping = TextWrapping.Wrap,
                Visibility = Visibility.Collapsed
            };
            // Only the address is required; the other text boxes may be left empty and are saved
            // as typed.
            TextBox address = new() { Header = T("Улица и куќен број *", "Street and building number *"), Width = 280 };
            TextBox number = new() { Header = T("Воведете улица, за да избегнете обиди за дуплирање", "Enter a street to avoid duplicate attempts"), Width = 280 };
            TextBox floors = new() { Header = T("Број на катови", "Floors"), Width = 280 };
            TextBox constructionYear = new() { Header = T("Година на градба", "Construction year"), Width = 280 };
            TextBox contactPerson = new() { Header = T("Лице за контакт", "Contact person"), Width = 280 };
            TextBox phone = new() { Header = T("Телефон", "Phone"), Width = 280 };
            TextBox email = new() { Header = T("Е-пошта", "E-mail"), Width = 280 };
            // Set only by Enter in the email box, and only after validation passes.
            bool submittedWithEnter = false;
            // Declared before the key handlers so the email handler can capture it and call Hide;
            // it is assigned before ShowAsync, so no handler sees null.
            ContentDialog dialog = null;

            // A country change reloads the cities with no preferred city, so the user must choose
            // a city again.
            country.SelectionChanged += async (sender, args) =>
                await LoadCitiesAsync().ConfigureAwait(true);

            // The fields appear in the same order as the Enter chain below, so repeated Enter
            // walks down the form.
            StackPanel addObjectContent = new()
            {
                Spacing = 8,
                Children =
                {
                    new TextBlock { Text = T("2. Адреса на објектот", "2. Object address") },
                    address, number, floors, constructionYear,
                    new TextBlock { Text = T("3. Општина и место", "3. Municipality and place") },
                    country, city, type,
                    contactPerson, phone, email,
                    validationMessage
                }
            };

            // Shows the combined message and moves focus to the first failing control, so the user
            // can correct it at once.
            void ShowValidation(string message, Control target)
            {
                validationMessage.Text = message;
                validationMessage.Visibility = Visibility.Visible;
                target.Focus(FocusState.Programmatic);
            }

            // Shared by the Save button and by Enter in the email field, so both submit paths
            // apply the same checks. target records the first failing control in check order:
            // address, then city, then floors.
            bool Validate()
            {
                List<string> missing = [];
                List<string> invalid = [];
                Control target = null;
                // Whitespace-only text counts as missing.
                if (string.IsNullOrWhiteSpace(address.Text))
                {
                    missing.Add(T("Улица и куќен број", "Street and building number"));
                    target ??= address;
                }
                // Only a city picked from the list passes, because the selected item must carry a
                // Root_City tag.
                if (city.SelectedItem is not ComboBoxItem { Tag: Root_City })
                {
                    missing.Add(T("Општина и место", "Municipality and place"));
                    target ??= city;
                }
                // Floors may be empty; if given, they must be a whole number from 0 to 99. The
                // construction year is not checked here and is saved as null when it cannot be
                // parsed.
                if (!string.IsNullOrWhiteSpace(floors.Text) && (!int.TryParse(floors.Text, out int floorCount) || floorCount is < 0 or > 99))
                {
                    // Example: "12" passes, "-1" and "120" parse but fail the range, and "2a"
                    // fails parsing.
                    invalid.Add(T("Број катови мора да биде од 0 до 99", "Floor count must be from 0 to 99"));
                    target ??= floors;
                }
                // Only the first field that failed receives focus, but the message lists all
                // missing and invalid fields.
                if (target is null) return true;
                ShowValidation(MissingAndInvalidText(missing, invalid), target);
                return false;
            }

            // Enter in each field except the last moves focus to the next one; Handled marks the
            // routed key event as handled.
            address.KeyDown += (_, args) =>
            {
                if (args.Key != VirtualKey.Enter) return;
                args.Handled = true;
                FocusAndSelect(number);
            };
            number.KeyDown += (_, args) =>
            {
                if (args.Key != VirtualKey.Enter) return;
                args.Handled = true;
                FocusAndSelect(floors);
            };
            floors.KeyDown += (_, args) =>
            {
                if (args.Key != VirtualKey.Enter) return;
                args.Handled = true;
                FocusAndSelect(constructionYear);
            };
            constructionYear.KeyDown += (_, args) =>
            {
                if (args.Key != VirtualKey.Enter) return;
                args.Handled = true;
                country.Focus(FocusState.Programmatic);
            };
            country.KeyDown += (_, args) =>
            {
                if (args.Key != VirtualKey.Enter) return;
                args.Handled = true;
                city.Focus(FocusState.Programmatic);
            };
            city.KeyDown += (_, args) =>
            {
                if (args.Key != VirtualKey.Enter) return;
                args.Handled = true;
                FocusAndSelect(contactPerson);
            };
            contactPerson.KeyDown += (_, args) =>
            {
                if (args.Key != VirtualKey.Enter) return;
                args.Handled = true;
                FocusAndSelect(phone);
            };
            phone.KeyDown += (_, args) =>
            {
                if (args.Key != VirtualKey.Enter) return;
                args.Handled = true;
                FocusAndSelect(email);
            };
            // Enter in the last field runs the same validation as Save; the flag marks the close
            // as a submit, because Hide makes ShowAsync return None.
            email.KeyDown += (_, args) =>
            {
                if (args.Key != VirtualKey.Enter) return;
                args.Handled = true;
                // A failed check keeps the dialog open and shows the message; only a pass sets the
                // flag and closes.
                if (!Validate()) return;
                submittedWithEnter = true;
                dialog.Hide();
            };
            dialog = new ContentDialog
            {
                XamlRoot = XamlRoot,
                Title = T("Додај нов објект", "Add new object"),
                Content = addObjectContent,
                PrimaryButtonText = T("Зачувај", "Save"),
                CloseButtonText = T("Откажи", "Cancel")
            };
            // Setting Cancel keeps the dialog open when validation fails, so a Primary result
            // means the checks passed.
            dialog.PrimaryButtonClick += (_, args) => args.Cancel = !Validate();
            // Focus starts in the address field, the first required one.
            dialog.Opened += (_, _) => FocusAndSelect(address);
            ContentDialogResult result = await dialog.ShowAsync();
            // Both ways of submitting count: the Save button or Enter in the last field.
            if (result != ContentDialogResult.Primary && !submittedWithEnter) return false;
            // The city comes from the list item's tag; Validate has already required a tagged
            // item.
            Root_City selectedCity = (city.SelectedItem as ComboBoxItem)?.Tag as Root_City;
            // Text values are saved untrimmed, and the address fills both name and address. Floors
            // have already passed the 0 to 99 check. A construction year that is empty or not an
            // integer, such as "abc", becomes null. When the type box holds no tagged item, the
            // usage type falls back to residential.
            Dictionary<string, object?> record = new()
            {
                ["city"] = selectedCity?.Code ?? "",
                ["country"] = (country.SelectedItem as Root_Country)?.Code ?? "",
                ["name"] = address.Text,
                ["address"] = address.Text,
                ["number"] = number.Text,
                ["contact_person"] = contactPerson.Text,
                ["phone"] = phone.Text,
                ["building_usage_type"] = (type.SelectedItem as ComboBoxItem)?.Tag as string ?? "residential",
                ["email"] = email.Text,
                ["floors"] = int.TryParse(floors.Text, out int floorValue) ? floorValue : null,
                ["construction_year"] = int.TryParse(constructionYear.Text, out int year) ? year : null
            };
            // If the insert throws, the exception leaves the method before the fields are cleared
            // or the view refreshed.
            await _gateway.InsertAsync(_connection, "managed_objects", record).ConfigureAwait(true);
            // The fields are cleared after the insert; they belong to this call's dialog.
            address.Text = "";
            number.Text = "";
            contactPerson.Text = "";
            phone.Text = "";
            floors.Text = "";
            constructionYear.Text = "";
            email.Text = "";
            // The success status is set only after the refresh has completed.
            await RefreshAsync().ConfigureAwait(true);
            SetStatus(T("Објектот e успешно зачуван", "The object was saved successfully"), false);
            return true;
        }

        /// <summary>
        /// Returns the trimmed field values, or null when cancelled; missing values start blank.
        /// labels must not be empty, because focus goes to the first field.
        /// </summary>
        private async Task<string[]> PromptBuildingFieldsAsync(string title, string[] labels, string[] values, int? selectedBuildingId)
        {
            Managed_Object selectedBuilding = null;
            // Shows the name of the building matched by the initial ID and stays empty when none
            // matches.
            TextBlock selectedBuildingText = new() { FontWeight = FontWeights.SemiBold };
            // One text box per label; values fills them by position.
            TextBox[] fields = new TextBox[labels.Length];
            for (int index = 0; index < labels.Length; index++)
            {
                // Values beyond the number of labels are ignored, and missing ones start empty.
                fields[index] = new TextBox
                {
                    Header = labels[index],
                    Text = index < values.Length ? values[index] : "",
                    Width = 280
                };
            }
            // Set only by Enter in the last field.
            bool submittedWithEnter = false;
            // Declared before the key handlers so the last field's handler can call Hide; it is
            // assigned before ShowAsync.
            ContentDialog dialog = null;

            void SelectBuilding(Managed_Object building)
            {
                selectedBuilding = building;
                selectedBuildingText.Text = building.Name;
            }

            // When no building in _buildings has the given ID, no name is shown.
            Managed_Object initialBuilding = _buildings.FirstOrDefault(building => building.ID == selectedBuildingId);
            if (initialBuilding is not null) SelectBuilding(initialBuilding);
            for (int index = 0; index < fields.Length; index++)
            {
                // The index is copied per loop pass so that each handler moves focus to its own
                // next field.
                int fieldIndex = index;
                fields[fieldIndex].KeyDown += (_, args) =>
                {
                    if (args.Key != VirtualKey.Enter) return;
                    args.Handled = true;
                    // Every field except the last passes focus forward and selects the next
                    // field's text, so typing replaces it.
                    if (fieldIndex < fields.Length - 1)
                    {
                        fields[fieldIndex + 1].Focus(FocusState.Programmatic);
                        fields[fieldIndex + 1].SelectAll();
                        return;
                    }
                    // Enter in the last field submits; the flag is needed because Hide makes
                    // ShowAsync return None.
                    submittedWithEnter = true;
                    dialog.Hide();
                };
            }
            StackPanel content = new() { Spacing = 8 };
            content.Children.Add(selectedBuildingText);
            foreach (TextBox field in fields)
            {
                content.Children.Add(field);
            }
            dialog = new ContentDialog
            {
                XamlRoot = XamlRoot,
                Title = title,
                Content = content,
                PrimaryButtonText = T("Зачувај", "Save"),
                CloseButtonText = T("Откажи", "Cancel")
            };
            dialog.Opened += (_, _) =>
            {
                fields[0].Focus(FocusState.Programmatic);
                fields[0].SelectAll();
            };
            ContentDialogResult result = await dialog.ShowAsync();
            // Cancel or Escape returns null, so the caller can tell a cancelled prompt from an
            // empty one.
            if (result != ContentDialogResult.Primary && !submittedWithEnter) return null;
            // Values come back in label order and trimmed; for example "  Main 5 " becomes "Main
            // 5".
            return fields.Select(field => field.Text.Trim()).ToArray();
        }

        /// <summary>
        /// Opens the dialog that finds an unpaid invoice and records its payment as a bank
        /// statement; errors while creating the statement show up in the status bar.
        /// </summary>
        public async void PostInvoiceSearchToStatementAsync()
        {
            // The latest posted bank statement (managed_object_payments) gives the number and date.
            JObject statement = (await _gateway.ReadRowsAsync(_connection, "managed_object_payments",
                "bank_statement_id is not null and (archived is null or archived = 0)",
                "bank_statement_date desc, bank_statement_id desc", "1").ConfigureAwait(true)).FirstOrDefault();
            // The next statement number is one more than the number read from a single row; with
            // no rows the numbering starts at 1.
            int nextStatementNumber = statement is null ? 1 : ExtractStatementNumber(Text(statement, "bank_statement_id")) + 1;
            // Prefilled with the next number but still editable. Example: if the latest row's
            // number extracts as 41, the box shows 42.
            TextBox statementNumber = new()
            {
                Header = T("Бр. на извод *", "Statement no. *"),
                Text = nextStatementNumber.ToString(CultureInfo.InvariantCulture),
                Width = 280
            };
            // Selecting all on focus lets a typed number replace the suggestion.
            statementNumber.GotFocus += (_, _) => statementNumber.SelectAll();
            TextBlock searchStatus = new()
            {
                Text = T("Бараат сите неплатени фактури автоматски.", "Searching all unpaid invoices automatically."),
                Foreground = (Brush)Application.Current.Resources["TextFillColorSecondaryBrush"]
            };
            TextBlock selectedInvoiceHeader = new()
            {
                Text = T("Избрана фактура *", "Selected invoice *"),
                Style = (Style)Application.Current.Resources["CaptionTextBlockStyle"]
            };
            // Spins only while a search is running.
            ProgressRing searchBusy = new() { Width = 18, Height = 18, IsActive = false };
            TextBox searchBox = new() { Width = 250,
                PlaceholderText = T("Пребарај меѓу неплатени фактури...", "Search unpaid invoices...") };
            Button searchButton = new() { Content = new SymbolIcon(Symbol.Find) };
            // Minimum, Maximum and Value all start at 0, so no positive amount is possible until
            // selecting an invoice raises the maximum. The formatter shows two decimals and rounds
            // to steps of 0.01.
            NumberBox paymentAmount = new()
            {
                Header = T("Платена сума *", "Paid amount *"),
                Width = 280, Minimum = 0, Maximum = 0, Value = 0,
                SpinButtonPlacementMode = NumberBoxSpinButtonPlacementMode.Hidden,
                NumberFormatter = new DecimalFormatter
                {
                    FractionDigits = 2,
                    NumberRounder = new IncrementNumberRounder { Increment = 0.01 }
                }
            };
            // The payment date is used only in the note text of the posted payment.
            DatePicker paymentDate = new() { Header = T("Датум на уплата *", "Payment date *"), Width = 280 };
            // Required before Add statement is enabled; it is filled below from the latest
            // statement when one can be read.
            Root.WinUI.Controls.RootDatePickerButton statementDate = new()
            {
                Header = T("Датум на извод *", "Statement date *"),
                Width = 280
            };
            try
            {
                // With no earlier statement, or no date on it, the throw goes to the empty catch
                // below, which leaves the statement date unset.
                DateOnly latestStatementDate = DateOnly.FromDateTime(statement?.Value<DateTime?>("bank_statement_date") ?? throw new InvalidOperationException());
                // A blacked-out latest statement date is stepped back one day at a time until a
                // date that is not blacked out is found, and that date is used.
                if (Root.WinUI.Controls.RootCalendarDayOfWeekStyles.IsBlackedOutDate(latestStatementDate))
                {
                    // Example: when the latest date and the day before it are both blacked out,
                    // the loop ends two days back.
                    DateOnly previousBusinessDate = latestStatementDate;
                    do
                    {
                        previousBusinessDate = previousBusinessDate.AddDays(-1);
                    }
                    while (Root.WinUI.Controls.RootCalendarDayOfWeekStyles.IsBlackedOutDate(previousBusinessDate));
                    statementDate.SelectedDate = new DateTimeOffset(previousBusinessDate.ToDateTime(TimeOnly.MinValue));
                }
                else statementDate.SelectedDate = new DateTimeOffset(latestStatementDate.ToDateTime(TimeOnly.MinValue));
            }
            catch
            {
                // The statement date stays empty when it cannot be read.
            }
            // Each result row is a ListViewItem whose Tag holds its PostingInvoiceOption; single
            // selection keeps one invoice chosen at a time.
            ListView resultList = new() { Height = 178, BorderBrush = (Brush)Application.Current.Resources["CardStrokeColorDefaultBrush"], BorderThickness = new Thickness(1),
                SelectionMode = ListViewSelectionMode.Single };
            // Captured by UpdateButton, which runs only from handlers attached further down and
            // from Opened, after the dialog has been assigned.
            ContentDialog dialog = null;
            // NumberStyles.None accepts digits only, so signs, spaces, separators and decimals
            // leave the statement number invalid.
            bool StatementNumberValue(out int value) => int.TryParse(statementNumber.Text,
                NumberStyles.None, CultureInfo.InvariantCulture, out value);
            // Reads the Tag of the selected row, so it is null when nothing is selected or the
            // list has been cleared.
            PostingInvoiceOption SelectedOption() =>
                (resultList.SelectedItem as ListViewItem)?.Tag as PostingInvoiceOption;
            // The primary button is enabled only with a selected invoice, a whole statement
            // number, a statement date and an amount in (0, remaining]; NaN from an emptied
            // NumberBox blocks it.
            void UpdateButton() =>
                dialog.IsPrimaryButtonEnabled = SelectedOption() is not null && StatementNumberValue(out _) &&
                    statementDate.HasSelectedDate && !double.IsNaN(paymentAmount.Value) &&
                    paymentAmount.Value > 0 && paymentAmount.Value <= (double)(SelectedOption()?.Remaining ?? 0);
            // Runs from the search button and from Enter in the search box; each run replaces the
            // list with fresh results.
            async Task SearchAsync()
            {
                string text = searchBox.Text.Trim();
                // A blank search clears the list instead of querying, so the previous results
                // cannot stay selectable.
                if (string.IsNullOrWhiteSpace(text))
                {
                    resultList.Items.Clear();
                    searchStatus.Text = T("Внесете број на фактура, датум, објект или станар.", "Enter an invoice number, date, building or resident.");
                    UpdateButton();
                    return;
                }
                // The search button is disabled while a search runs and enabled again in the
                // finally block, so a failed search does not leave it disabled.
                searchBusy.IsActive = true; searchButton.IsEnabled = false;
                // Old rows are cleared before the query, so UpdateButton sees no selection and Add
                // statement stays off while searching.
                resultList.Items.Clear();
                searchStatus.Text = T("Се пребарува...", "Searching...");
                UpdateButton();
                try
                {
                    // The UI context is kept, so the list can be filled directly after the search
                    // returns.
                    List<PostingInvoiceOption> options = await SearchPostingInvoicesAsync(text).ConfigureAwait(true);
                    // The highlight query is derived from the search text once and reused for
                    // every row.
                    string query = PostingHighlightQuery(text);
                    foreach (PostingInvoiceOption option in options)
                    {
                        // Labels end in an ellipsis, so long invoice text stays on one 32-pixel
                        // row.
                        TextBlock label = HighlightedText(option.Label, query, 14, FontWeights.Normal, null);
                        label.TextTrimming = TextTrimming.CharacterEllipsis;
                        label.VerticalAlignment = VerticalAlignment.Center;
                        resultList.Items.Add(new ListViewItem
                        {
                            Tag = option,
                            Content = label,
                            Height = 32, MinHeight = 0, Margin = new Thickness(0),
                            Padding = new Thickness(8, 0, 8, 0),
                            HorizontalContentAlignment = HorizontalAlignment.Stretch,
                            VerticalContentAlignment = VerticalAlignment.Center
                        });
                    }
                    // A single match is selected at once, which also fills the paid amount; with
                    // several matches the user must pick one.
                    resultList.SelectedIndex = options.Count == 1 ? 0 : -1;
                    searchStatus.Text = options.Count == 0
                        ? T("Не е пронајдена неплатена фактура.", "No unpaid invoice was found.")
                        : F("Пронајдени резултати: {0} (најмногу 50)", "Results found: {0} (maximum 50)", options.Count);
                }
                catch (Exception exception) { searchStatus.Text = exception.Message; }
                finally
                {
                    searchBusy.IsActive = false; searchButton.IsEnabled = true;
                    UpdateButton();
                }
            }
            searchButton.Click += async (_, _) => await SearchAsync().ConfigureAwait(true);
            // Enter in the search box starts the same search as the button.
            searchBox.KeyDown += async (_, args) =>
            {
                if (args.Key != VirtualKey.Enter) return;
                args.Handled = true;
                await SearchAsync().ConfigureAwait(true);
            };
            // The amount's maximum and value follow the remaining balance of the selected invoice,
            // and fall back to 0 when nothing is selected, which keeps the primary button
            // disabled.
            resultList.SelectionChanged += (_, _) =>
            {
                // Maximum is set before Value, so the new remaining amount is not clamped by the
                // previous invoice's limit. Example: with 1500.00 remaining, both become 1500, and
                // any amount from 0.01 to 1500 enables the button.
                PostingInvoiceOption option = SelectedOption();
                paymentAmount.Maximum = (double)(option?.Remaining ?? 0);
                paymentAmount.Value = (double)(option?.Remaining ?? 0);
                UpdateButton();
            };
            // Each input change runs the button check again.
            statementNumber.TextChanged += (_, _) => UpdateButton();
            statementDate.SelectedDateChanged += (_, _) => UpdateButton();
            paymentAmount.ValueChanged += (_, _) => UpdateButton();
            dialog = new ContentDialog
            {
                XamlRoot = XamlRoot,
                Title = T("Статус за преноси во двоен запис", "Double-entry posting status"),
                FullSizeDesired = false,
                PrimaryButtonText = T("Додај извод", "Add statement"),
                CloseButtonText = T("Откажи", "Cancel"),
                Content = new ScrollViewer
                {
                    VerticalScrollBarVisibility = ScrollBarVisibility.Auto,
                    HorizontalScrollBarVisibility = ScrollBarVisibility.Disabled,
                    Margin = new Thickness(0, 0, 0, 12),
                    Content = new StackPanel
                    {
                        Width = 520,
                        Spacing = 10,
                        Children =
                        {
                            new TextBlock
                            {
                                Text = T("Пронајдете ја неплатената фактура претплатник или давател за да отворите класичен МК PAK извод и да го пренесете плаќањето во двоен запис.", "Find an unpaid subscriber or service-provider invoice to open a classic MK PAK statement and post the payment through double-entry accounting."),
                                TextWrapping = TextWrapping.Wrap,
                                Foreground = (Brush)Application.Current.Resources["TextFillColorSecondaryBrush"],
                                Margin = new Thickness(0, 0, 0, 4)
                            },
                            new StackPanel
                            {
                                Orientation = Orientation.Horizontal,
                                Spacing = 8,
                                Children = { searchBox, searchButton, searchBusy }
                            },
                            selectedInvoiceHeader,
                            resultList, searchStatus,
                            statementNumber, statementDate,
                            paymentAmount,
                            new TextBlock { Text = T("По внесувањето на бројот, платениот износ ќе се пополни автоматски.", "After the invoice number is entered, the paid amount is filled automatically."), TextWrapping = TextWrapping.Wrap, Foreground = (Brush)Application.Current.Resources["TextFillColorSecondaryBrush"] },
                            paymentDate
                        }
                    }
                }
            };
            // The button state is computed once the dialog exists, and focus goes to the search
            // box.
            dialog.Opened += (_, _) =>
            {
                UpdateButton();
                searchBox.Focus(FocusState.Programmatic);
            };
            // Disabled before showing, so Add statement cannot be pressed before the first check
            // runs.
            dialog.IsPrimaryButtonEnabled = false;
            // A dialog closed by Cancel, with no selected invoice or with an unparsable statement
            // number posts nothing and leaves no status.
            if (await dialog.ShowAsync() != ContentDialogResult.Primary || SelectedOption() is not PostingInvoiceOption selected || !StatementNumberValue(out int number)) return;
            try
            {
                // The statement date is copied as midnight UTC of the chosen day, so its day part
                // stays the same whatever the local time offset.
                DatePicker selectedStatementDate = new()
                {
                    Date = new DateTimeOffset(statementDate.SelectedDate.Year, statementDate.SelectedDate.Month, statementDate.SelectedDate.Day, 0, 0, 0, TimeSpan.Zero)
                };
                // The amount is converted from the NumberBox double to decimal, the statement date
                // is passed as its date part only, and the note carries the payment date in
                // day.month.year form.
                await _gateway.PostPaymentAsync(_connection, selected.Invoice, number, selectedStatementDate.Date.Date, (decimal)paymentAmount.Value,
                    note: F("Уплата од {0:dd.MM.yyyy}", "Paid on {0:dd.MM.yyyy}", paymentDate.Date)).ConfigureAwait(true);
                SetStatus(T("Бројот рачно е внесен во PAK Statement и статусот за преносот во двоен запис е празнен. Create Statement остана достапен за рачен повик од PAK. CreateAndSend од PAK останува исклучен.", "The number was manually filled in PAK Statement and the double-entry posting status was cleared. Create Statement remains available for manual PAK use. PAK CreateAndSend remains disabled."));
            }
            catch (Exception exception)
            {
                // Failures from posting are reported in the status bar instead of leaving this
                // async void method.
                SetStatus(F("Не можев да создадам извод: {0}", "Could not create the statement: {0}", exception.Message), true);
            }
        }

        /// <summary>
        /// Builds an edit button for one standard item; a click runs the edit of that item through
        /// RunAsync.
        /// </summary>
        private Button StandardItemEditButton(JObject item)
        {
            Button edit = new() { Content = new SymbolIcon(Symbol.Edit) };
            ToolTipService.SetToolTip(edit, T("Ажурирај стандардна ставка", "Update standard item"));
            edit.Click += async (_, _) => await RunAsync(() => EditStandardItemDefinitionAsync(item));
            return edit;
        }

        /// <summary>
        /// Opens the card for one building picked from its list row. Floors and construction year
        /// are edited in a flyout and saved straight to managed_objects, and the bank account
        /// button opens a separate window for the same building object.
        /// </summary>
        private async void OpenBuildingPrompt(JObject records)
        {
            int id = Integer(records, "id");
            int type = Integer(records, "mo_type_id");
            // The list row's name titles the dialog, even when the full record loads.
            string name = records["name"]?.ToString() ?? "";

            SetStatus(T("Се ги вчитуваат карактеристиките на зградата...", "Loading building characteristics..."));
            using CancellationTokenSource managedObjectCancellation = new(TimeSpan.FromSeconds(15));
            // The read is cancelled after 15 seconds; when no row is returned, the card is built
            // from the list row with only ID, name and type.
            IReadOnlyList<Managed_Object> selected = await _gateway.ReadTableAsync<Managed_Object>(
                _connection, "managed_objects", "id = " + id.ToString(CultureInfo.InvariantCulture), cancellationToken: managedObjectCancellation.Token).ConfigureAwait(true);
            // In the fallback record a list type of 1 stays 1, and any other value, such as 0 or
            // 3, becomes 2.
            Managed_Object building = selected.FirstOrDefault() ?? new Managed_Object
            {
                ID = id,
                Name = name,
                MO_Type_Name = records["type_name"]?.ToString(),
                MO_Type_ID = type == 1 ? 1 : 2
            };

            // Empty text means the building has no stored value.
            TextBlock cardFloorsValue = new()
            {
                Text = building.Floors?.ToString(CultureInfo.CurrentCulture) ?? "",
                FontWeight = FontWeights.SemiBold
            };
            TextBlock cardConstructionYearValue = new()
            {
                Text = building.Construction_Year?.ToString(CultureInfo.CurrentCulture) ?? "",
                FontWeight = FontWeights.SemiBold
            };
            // The current year is read once for the year limit below.
            DateTime now = DateTime.Now;
            // A missing floor count starts at 0; values are limited to 0 through 99 and shown
            // without decimals or grouping.
            NumberBox floors = new()
            {
                Header = T("Спратност", "Floors"),
                Value = building.Floors ?? 0,
                Minimum = 0,
                Maximum = 99,
                SpinButtonPlacementMode = NumberBoxSpinButtonPlacementMode.Inline,
                MinWidth = 260,
                MaxWidth = 260,
                NumberFormatter = new DecimalFormatter { FractionDigits = 0, IsGrouped = false }
            };
            // The year limit is the current year, or the stored year if that is later, so a stored
            // future year is not reduced by the clamp.
            double maxYear = Math.Max(now.Year, building.Construction_Year ?? 0);
            // A missing year starts at 1000, the minimum, and any stored year is clamped into the
            // range from 1000 to maxYear.
            NumberBox constructionYear = new()
            {
                Header = T("Година на градба", "Construction year"),
                Value = Math.Clamp((double)(building.Construction_Year ?? 1000), 1000, maxYear),
                Minimum = 1000,
                Maximum = maxYear,
                SpinButtonPlacementMode = NumberBoxSpinButtonPlacementMode.Inline,
                MinWidth = 260,
                MaxWidth = 260,
                NumberFormatter = new DecimalFormatter { FractionDigits = 0, IsGrouped = false }
            };
            // Declared before the save handler so that handler can hide the flyout, which is
            // assigned right after.
            Flyout flyout = null;
            Button saveFloors = new Button { Content = T("Зачувај", "Save"), Height = 40 };
            saveFloors.Click += async (_, _) => await RunAsync(async () =>
            {
                // An emptied NumberBox gives NaN; saving is refused so no NaN is rounded and
                // written.
                if (double.IsNaN(floors.Value) || double.IsNaN(constructionYear.Value))
                {
                    SetStatus(F("Година на градба мора да биде цел број од 1000 до {0}.", "Construction year must be a whole number from 1000 to {0}.", DateTime.Now.Year), true);
                    return;
                }
                // Math.Round uses banker's rounding by default, so 12.5 becomes 12 and 13.5
                // becomes 14.
                int newFloors = (int)Math.Round(floors.Value);
                int newConstructionYear = (int)Math.Round(constructionYear.Value);
                // The database is updated first, and the card and the in-memory building change
                // only after it succeeds.
                await _gateway.UpdateAsync(_connection, "managed_objects", building.ID,
                    new Dictionary<string, object> { ["floors"] = newFloors, ["construction_year"] = newConstructionYear }).ConfigureAwait(true);
                // The same building object is later passed to the bank account window, so it sees
                // the saved values.
                building.Floors = newFloors;
                building.Construction_Year = newConstructionYear;
                cardFloorsValue.Text = newFloors.ToString(CultureInfo.CurrentCulture);
                cardConstructionYearValue.Text = newConstructionYear.ToString(CultureInfo.CurrentCulture);
                SetStatus(T("Податоците за зградата се зачувани.", "Building details saved."), false);
                // The flyout closes only after the update and the card changes have all run.
                flyout?.Hide();
            });
            flyout = new Flyout
            {
                Placement = FlyoutPlacementMode.Bottom,
                Content = new StackPanel
                {
                    Orientation = Orientation.Vertical,
                    Spacing = 8,
                    Children =
                    {
                        floors,
                        constructionYear,
                        saveFloors
                    }
                }
            };
            // Clicking the button opens the flyout attached to it.
            Button editBuilding = new()
            {
                Content = T("Уреди 'Спратност' и 'Година'", "Edit 'Floors' and 'Year'"),
                Flyout = flyout
            };
            Button bankAccounts = new() { Content = T("Банкарска сметка", "Bank account") };
            bankAccounts.Click += (_, _) => OpenBuildingBankAccountsWindow(building);
            ContentDialog dialog = new()
            {
                XamlRoot = XamlRoot,
                Title = name,
                CloseButtonText = T("Затвори", "Close"),
                Content = new StackPanel
                {
                    Spacing = 8,
                    Children =
                    {
                        new StackPanel
                        {
                            Orientation = Orientation.Horizontal,
                            Spacing = 8,
                            Children = { new TextBlock { Text = T("Спратност", "Floors") }, cardFloorsValue }
                        },
                        new StackPanel
                        {
                            Orientation = Orientation.Horizontal,
                            Spacing = 8,
                            Children = { new TextBlock { Text = T("Година на градба", "Construction year") }, cardConstructionYearValue }
                        },
                        editBuilding,
                        bankAccounts
                    }
                }
            };
            // The card has only a Close button; floors and year changes have already been saved
            // from the flyout.
            await dialog.ShowAsync();
        }
    }
}
