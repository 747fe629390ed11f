/*
 * Shows the active suppliers (labelled clients) of one building in a modal window, lets the user
 * filter them, pick one, or create a new one. LoadAsync reads the rows through the gateway into
 * _suppliers. ApplyFilter turns the matching rows into _visibleRows, which the list is bound to.
 * CommitSelection stores the chosen ID in SelectedSupplierId, sets SelectionCommitted and closes
 * the window, so a caller reads both after the window closes. The _busy flag is shared by loading,
 * creating, filtering and the text-changed handler so they do not overlap.
 */
using System.Collections.ObjectModel;
using BrileTra.Controls;
using BrileTra.Infrastructure;
using BrileTra.Services;
using Microsoft.UI.Xaml;
using Microsoft.UI.Xaml.Controls;
using Microsoft.UI.Xaml.Input;
using Newtonsoft.Json.Linq;
using root;
using System.Linq;
using Windows.System;

namespace BrileTra.Views;

/// <summary>Модален избор/креирање на клиент за избрана зграда.</summary>
public sealed partial class BuildingSupplierPickerWindow : Window
{
    /// <summary>
    /// Bound as the list's ItemsSource in the constructor; ApplyFilter clears and refills it on
    /// every filter pass.
    /// </summary>
    private readonly ObservableCollection<SupplierPickerRow> _visibleRows = new();
    private readonly LocalizationService _localization;
    private readonly RootGateway _gateway;
    private readonly User_Connection _connection;
    private readonly Managed_Object _building;
    private readonly int _initialSupplierId;
    /// <summary>
    /// Full, unfiltered result of the last read; filtering always starts from this list, never from
    /// _visibleRows.
    /// </summary>
    private List<JObject> _suppliers = new();
    /// <summary>
    /// While set, LoadAsync and CreateSupplierAsync return at once and SearchBox_TextChanged skips
    /// refiltering.
    /// </summary>
    private bool _busy;
    /// <summary>
    /// Supplier ID for the next non-busy TextChanged to select; that handler resets it to 0 after
    /// one use.
    /// </summary>
    private int _selectAfterClear;

    public BuildingSupplierPickerWindow(LocalizationService localization, RootGateway gateway, User_Connection connection, Managed_Object building, int initialSupplierId)
    {
        _localization = localization;
        _gateway = gateway; _connection = connection; _building = building; _initialSupplierId = initialSupplierId;
        InitializeComponent();
        ExtendsContentIntoTitleBar = true;
        SetTitleBar(AppTitleBar.DragRegion);
        AppTitleBar.LanguageChanged += AppTitleBar_LanguageChanged;
        var icon = Path.Combine(AppContext.BaseDirectory, "Assets", "AppIcon.ico");
        if (File.Exists(icon)) AppWindow.SetIcon(icon);
        AppWindow.Resize(new Windows.Graphics.SizeInt32(1240, 720));
        SuppliersList.ItemsSource = _visibleRows;
        ApplyLanguage();
        // Loading waits for Loaded because LoadAsync ends by focusing SearchBox.
        WindowRoot.Loaded += async (_, _) => await LoadAsync(_initialSupplierId);
        // Detaches the language handler when the window closes.
        Closed += (_, _) => AppTitleBar.LanguageChanged -= AppTitleBar_LanguageChanged;
    }

    /// <summary>
    /// Set only by CommitSelection; stays 0 when the window is closed without a selection.
    /// </summary>
    public int SelectedSupplierId { get; private set; }
    public bool SelectionCommitted { get; private set; }

    /// <summary>
    /// A second call while a load or create is running is dropped, so repeated F5 presses do not
    /// stack reads. Errors appear only in StatusText, and the finally block always re-enables the
    /// controls and puts focus back in the search box with its text selected.
    /// </summary>
    private async Task LoadAsync(int supplierIdToSelect = 0)
    {
        if (_busy) return;
        SetBusy(true);
        try
        {
            await _gateway.EnsureFundCacheAsync(_connection);
            // Reads only this building's rows whose status is active.
            var rows = await _gateway.ReadRowsAsync(_connection, "managed_object_suppliers", $"object_id={_building.ID} and status='active'", "name,id");
            _suppliers = rows.ToList();
            ApplyFilter(supplierIdToSelect);
            StatusText.Text = F("Клиенти: {0}", "Clients: {0}", _suppliers.Count);
        }
        catch (Exception ex)
        {
            StatusText.Text = ex.Message;
        }
        finally
        {
            SetBusy(false);
            SearchBox.Focus(FocusState.Programmatic);
            SearchBox.SelectAll();
        }
    }

    /// <summary>
    /// Rebuilds the visible rows from _suppliers and picks the row to select. Example:
    /// supplierIdToSelect 42 is hidden by the filter, so FindIndex gives -1 and Math.Max selects
    /// row 0; with no rows the index is -1 and Select is disabled.
    /// </summary>
    private void ApplyFilter(int supplierIdToSelect = 0)
    {
        var filter = SearchBox.Text.Trim();
        // A blank or whitespace-only filter shows every supplier without copying the list.
        var filtered = string.IsNullOrWhiteSpace(filter)
            ? _suppliers
            : _suppliers.Where(row => Matches(row, filter)).ToList();
        _visibleRows.Clear();
        foreach (var row in filtered) _visibleRows.Add(ToPreview(row));
        EmptyText.Visibility = _visibleRows.Count == 0 ? Visibility.Visible : Visibility.Collapsed;
        SelectButton.IsEnabled = _visibleRows.Count > 0;
        var index = supplierIdToSelect > 0 ? _visibleRows.ToList().FindIndex(row => row.Id == supplierIdToSelect) : 0;
        SuppliersList.SelectedIndex = _visibleRows.Count == 0 ? -1 : Math.Max(0, index);
        if (SuppliersList.SelectedItem is not null) SuppliersList.ScrollIntoView(SuppliersList.SelectedItem);
    }

    /// <summary>
    /// A numeric filter matches an exact ID and also any text field containing those digits, so
    /// "12" finds ID 12 and a phone number containing 12. Text matching is a case-insensitive
    /// substring test under the current culture.
    /// </summary>
    private static bool Matches(JObject row, string filter)
    {
        if (int.TryParse(filter, out var id) && Integer(row, "id") == id) return true;
        return new[] { "name", "tax_number", "address", "contact_person", "phone", "email", "bank_account" }
            .Any(field => Text(row, field).Contains(filter, StringComparison.CurrentCultureIgnoreCase));
    }

    /// <summary>
    /// Missing or null fields become 0 or an empty string through Integer and Text.
    /// </summary>
    private static SupplierPickerRow ToPreview(JObject row) => new(Integer(row, "id"), Text(row, "name"), Text(row, "tax_number"), Text(row, "contact_person"), Text(row, "phone"), Text(row, "address"), Text(row, "email"), Text(row, "bank_account"));

    private void CommitSelection()
    {
        // Does nothing when no row is selected, so Enter on an empty list leaves the window open.
        if (SuppliersList.SelectedItem is not SupplierPickerRow row) return;
        SelectedSupplierId = row.Id;
        SelectionCommitted = true;
        Close();
    }

    /// <summary>
    /// Builds the new-supplier form in code and shows it as a ContentDialog. The name is prefilled
    /// from the current search text. After a valid save it inserts the row, reloads the list and
    /// selects the new supplier.
    /// </summary>
    private async Task CreateSupplierAsync()
    {
        if (_busy) return;
        var typeBox = new ComboBox { Header = T("Тип", "Type"), MinWidth = 440 };
        typeBox.Items.Add(new ComboBoxItem { Content = T("Правно лице", "Company"), Tag = "company" });
        typeBox.Items.Add(new ComboBoxItem { Content = T("Физичко лице", "Individual"), Tag = "individual" });
        typeBox.SelectedIndex = 0;
        var name = Box(T("Назив/име", "Name"), SearchBox.Text.Trim());
        var tax = Box(T("Даночен број", "Tax number"));
        var address = Box(T("Адреса", "Address"));
        var contact = Box(T("Контакт лице", "Contact person"));
        var phone = Box(T("Телефон", "Phone"));
        var email = Box(T("Е-пошта", "Email"));
        var bank = Box(T("Сметка", "Account"));
        var note = Box(T("Забелешка", "Note"));
        var panel = new StackPanel { Spacing = 10, MinWidth = 440 };
        foreach (var child in new Control[] { typeBox, name, tax, address, contact, phone, email, bank, note }) panel.Children.Add(child);
        // DefaultButton None keeps Enter from being bound to Save, so the KeyDown handler below
        // decides what Enter does.
        var dialog = new ContentDialog { XamlRoot = WindowRoot.XamlRoot, Title = T("Нов клиент", "New client"), Content = new ScrollViewer { Content = panel, MaxHeight = 540, Padding = new Thickness(0, 0, 18, 0), HorizontalScrollBarVisibility = ScrollBarVisibility.Disabled }, PrimaryButtonText = T("Зачувај", "Save"), CloseButtonText = T("Откажи", "Cancel"), DefaultButton = ContentDialogButton.None };
        var validationText = new TextBlock { TextWrapping = TextWrapping.Wrap };
        panel.Children.Add(validationText);

        // Only the name is required; every other field may be left empty.
        bool Validate()
        {
            if (!string.IsNullOrWhiteSpace(name.Text))
            {
                validationText.Text = string.Empty;
                return true;
            }
            validationText.Text = T("Внесете назив/име на клиент.", "Enter the client name.");
            FocusAndSelect(name);
            name.StartBringIntoView(new BringIntoViewOptions { AnimationDesired = true, VerticalAlignmentRatio = 0.5 });
            return false;
        }

        dialog.PrimaryButtonClick += (_, args) =>
        {
            // Cancelling the click keeps the dialog open after a failed check.
            if (!Validate()) args.Cancel = true;
        };
        var controls = new Control[] { typeBox, name, tax, address, contact, phone, email, bank, note };
        var enterSubmitted = false;
        // Enter moves focus to the next control in the controls array. On the last control (note)
        // it validates and hides the dialog.
        KeyEventHandler enterMover = (sender, args) =>
        {
            if (args.Key != VirtualKey.Enter || sender is not Control current) return;
            args.Handled = true;
            var index = Array.IndexOf(controls, current);
            if (index >= 0 && index < controls.Length - 1)
            {
                FocusAndSelect(controls[index + 1]);
                return;
            }
            // Hiding a ContentDialog from code makes ShowAsync return None rather than Primary, so
            // enterSubmitted is how the code after ShowAsync recognises a save by Enter.
            if (!enterSubmitted && Validate())
            {
                // INVARIANT: в последното поле Enter го користи истиот валидиран Save пат како копчето.
                enterSubmitted = true;
                dialog.Hide();
            }
        };
        // The handler is attached only while the dialog is showing and is removed once ShowAsync
        // returns.
        foreach (var control in controls) control.KeyDown += enterMover;
        var result = await dialog.ShowAsync();
        foreach (var control in controls) control.KeyDown -= enterMover;
        if (!enterSubmitted && result != ContentDialogResult.Primary) return;
        // The insert only proceeds with a non-blank name, whichever way the dialog was closed.
        if (string.IsNullOrWhiteSpace(name.Text))
        {
            StatusText.Text = T("Внесете назив/име на клиент.", "Enter the client name.");
            return;
        }

        // The insert result is not read, so the new row is found after the reload as the highest
        // ID above this maximum whose name matches. Example: max ID 57, save "Acme", reload
        // contains 58 "Acme", so created is row 58. With no match, created is null and the first
        // row is selected.
        var beforeId = _suppliers.Count == 0 ? 0 : _suppliers.Max(row => Integer(row, "id"));
        // Setting busy here also makes SearchBox_TextChanged ignore the search reset below.
        SetBusy(true);
        try
        {
            await _gateway.InsertAsync(_connection, "managed_object_suppliers", new Dictionary<string, object?>
            {
                ["object_id"] = _building.ID,
                ["supplier_type"] = ((typeBox.SelectedItem as ComboBoxItem)?.Tag?.ToString()) ?? "company",
                ["name"] = name.Text.Trim(),
                ["tax_number"] = tax.Text.Trim(),
                ["address"] = address.Text.Trim(),
                ["contact_person"] = contact.Text.Trim(),
                ["phone"] = phone.Text.Trim(),
                ["email"] = email.Text.Trim(),
                ["bank_account"] = bank.Text.Trim(),
                ["note"] = note.Text.Trim(),
                ["status"] = "active",
                ["created_user_id"] = _connection.User.ID,
                ["created_time"] = DateTime.Now,
                ["updated_user_id"] = _connection.User.ID,
                ["updated_time"] = DateTime.Now
            });
            var refreshed = await _gateway.ReadRowsAsync(_connection, "managed_object_suppliers", $"object_id={_building.ID} and status='active'", "name,id");
            _suppliers = refreshed.ToList();
            var created = _suppliers.Where(row => Integer(row, "id") > beforeId && Text(row, "name").Equals(name.Text.Trim(), StringComparison.CurrentCultureIgnoreCase)).OrderByDescending(row => Integer(row, "id")).FirstOrDefault();
            // Clearing the search raises TextChanged later, after _busy is cleared, so that handler
            // reapplies the filter with the ID kept in _selectAfterClear. This call selects it now.
            _selectAfterClear = SearchBox.Text.Length > 0 && created is not null ? Integer(created, "id") : 0;
            SearchBox.Text = string.Empty; ApplyFilter(created is null ? 0 : Integer(created, "id"));
            StatusText.Text = T("Клиентот е внесен.", "The client was created.");
        }
        catch (Exception ex) { StatusText.Text = ex.Message; }
        finally { SetBusy(false); }
    }

    /// <summary>
    /// Runs in the constructor and on every language change, and resets every visible label. When
    /// the user's Type is blank, a translated "Operator" is shown instead.
    /// </summary>
    private void ApplyLanguage()
    {
        WindowRoot.FlowDirection = _localization.IsRightToLeft ? FlowDirection.RightToLeft : FlowDirection.LeftToRight;
        Title = T("Селекција на клиент", "Client selection");
        AppTitleBar.Title = Title;
        AppTitleBar.Subtitle = _building.Name;
        AppTitleBar.SetLanguage(_localization.CurrentLanguage);
        AppTitleBar.SetLoggedUser(_connection.User, _connection.User.Display_Name,
            string.IsNullOrWhiteSpace(_connection.User.Type) ? T("Оператор", "Operator") : _connection.User.Type);
        SearchHeaderText.Text = T("Пребарувај клиенти", "Search clients");
        NewSupplierButton.Content = T("Нов клиент (Insert)", "New client (Insert)");
        IdHeaderText.Text = "ID";
        NameHeaderText.Text = T("Клиент", "Client");
        TaxHeaderText.Text = T("Даночен број", "Tax number");
        ContactHeaderText.Text = T("Контакт", "Contact");
        PhoneHeaderText.Text = T("Телефон", "Phone");
        AddressHeaderText.Text = T("Адреса", "Address");
        EmailHeaderText.Text = T("Е-пошта", "Email");
        AccountHeaderText.Text = T("Сметка", "Account");
        EmptyText.Text = T("Нема клиенти што одговараат на пребарувањето.", "No clients match the search.");
        SelectButton.Content = T("Избери (Enter)", "Select (Enter)");
        CancelButton.Content = T("Откажи", "Cancel");
        ToolTipService.SetToolTip(RefreshButton, T("Освежи (F5)", "Refresh (F5)"));
    }

    /// <summary>
    /// Updates the shared localization service before re-reading the labels through it.
    /// </summary>
    private void AppTitleBar_LanguageChanged(object? sender, TranslateX.LanguageX language)
    {
        _localization.SetLanguage(language);
        ApplyLanguage();
    }

    /// <summary>
    /// Clamps the move to the list bounds. Example: 5 rows with index 4 selected and offset +1 stay
    /// on index 4; index 0 with offset -1 stays on 0.
    /// </summary>
    private void MoveSelection(int offset)
    {
        if (_visibleRows.Count == 0) return;
        SuppliersList.SelectedIndex = Math.Clamp(SuppliersList.SelectedIndex + offset, 0, _visibleRows.Count - 1);
        SuppliersList.ScrollIntoView(SuppliersList.SelectedItem);
    }

    /// <summary>
    /// Select is enabled only when the window is not busy and at least one row is visible.
    /// </summary>
    private void SetBusy(bool value)
    {
        _busy = value;
        BusyRing.IsActive = value;
        BusyRing.Visibility = value ? Visibility.Visible : Visibility.Collapsed;
        RefreshButton.IsEnabled = SuppliersList.IsEnabled = NewSupplierButton.IsEnabled = SearchBox.IsEnabled = !value;
        SelectButton.IsEnabled = !value && _visibleRows.Count > 0;
    }
    /// <summary>
    /// Filters on every keystroke unless busy, passing any pending _selectAfterClear ID and then
    /// clearing it.
    /// </summary>
    private void SearchBox_TextChanged(object sender, TextChangedEventArgs e) { if (!_busy) { ApplyFilter(_selectAfterClear); _selectAfterClear = 0; } }
    /// <summary>
    /// Marking each key handled stops it from reaching WindowRoot_KeyDown. This gives Escape two
    /// steps: the first press clears a non-empty search and the second closes the window.
    /// </summary>
    private void SearchBox_KeyDown(object sender, KeyRoutedEventArgs e)
    {
        switch (e.Key)
        {
            case VirtualKey.Enter:
                e.Handled = true; CommitSelection(); break;
            case VirtualKey.Down:
                e.Handled = true; MoveSelection(1); break;
            case VirtualKey.Up:
                e.Handled = true; MoveSelection(-1); break;
            case VirtualKey.Insert:
                // Started without awaiting; failures inside the insert are reported through
                // StatusText.
                e.Handled = true; _ = CreateSupplierAsync(); break;
            case VirtualKey.F5:
                e.Handled = true; _ = LoadAsync(); break;
            case VirtualKey.Escape:
                e.Handled = true;
                if (string.IsNullOrWhiteSpace(SearchBox.Text)) Close();
                else { SearchBox.Text = string.Empty; }
                break;
        }
    }
    /// <summary>
    /// In the list, Escape returns focus to the search box instead of closing the window.
    /// </summary>
    private void SuppliersList_KeyDown(object sender, KeyRoutedEventArgs e)
    {
        if (e.Key == VirtualKey.Enter) { e.Handled = true; CommitSelection(); }
        else if (e.Key == VirtualKey.Escape) { e.Handled = true; SearchBox.Focus(FocusState.Programmatic); }
        else if (e.Key == VirtualKey.Insert) { e.Handled = true; _ = CreateSupplierAsync(); }
    }
    /// <summary>
    /// Receives F5 and Escape only when a child has not already handled them; here Escape closes
    /// the window directly.
    /// </summary>
    private void WindowRoot_KeyDown(object sender, KeyRoutedEventArgs e)
    {
        if (e.Key == VirtualKey.F5) { e.Handled = true; _ = LoadAsync(); }
        else if (e.Key == VirtualKey.Escape) { e.Handled = true; Close(); }
    }
    private void SuppliersList_DoubleTapped(object sender, Microsoft.UI.Xaml.Input.DoubleTappedRoutedEventArgs e) => CommitSelection();
    private void SelectButton_Click(object sender, RoutedEventArgs e) => CommitSelection();
    private void CancelButton_Click(object sender, RoutedEventArgs e) => Close();
    /// <summary>
    /// Async void is used only at these event-handler boundaries; the work stays in the
    /// Task-returning methods.
    /// </summary>
    private async void NewSupplierButton_Click(object sender, RoutedEventArgs e) => await CreateSupplierAsync();
    private async void RefreshButton_Click(object sender, RoutedEventArgs e) => await LoadAsync();

    /// <summary>
    /// Builds a form field of the same width as the dialog panel.
    /// </summary>
    private static TextBox Box(string header, string text = "") => new() { Header = header, Text = text, MinWidth = 440 };
    private static void FocusAndSelect(Control control)
    {
        control.Focus(FocusState.Programmatic);
        // Selecting the existing text lets typing replace it, as in the search box.
        if (control is TextBox box) box.SelectAll();
    }
    /// <summary>
    /// Passes the Macedonian and English text pair to the localization service, which picks the
    /// text for the current language.
    /// </summary>
    private string T(string mk, string en) => _localization.Translate(mk, en);
    private string F(string mk, string en, params object[] args) => _localization.Format(mk, en, args);
    /// <summary>
    /// A missing, null or non-numeric field gives 0 and a missing field gives an empty string, so
    /// ID comparisons and filtering never meet null.
    /// </summary>
    private static int Integer(JObject? row, string name) => row?.Value<int?>(name) ?? 0;
    private static string Text(JObject? row, string name) => row?.Value<string>(name) ?? string.Empty;
}
