/*
 * Edits one bank account row of a building. The constructor fills the fields from the optional
 * item, or leaves them blank for a new account, and shows IBAN and SWIFT only for foreign
 * accounts. Once the root element has loaded, the stored validity dates are read in. Saving checks
 * that bank and account are filled (plus IBAN and SWIFT when foreign) and that the dates are in
 * order. It then updates the row when the item has a positive ID and inserts one otherwise,
 * raising AccountSaved before the window closes. Language changes from the title bar re-run
 * ApplyLanguage.
 */
using BrileTra.Infrastructure;
using BrileTra.Services;
using root;
using System.Globalization;
using TranslateX;

namespace BrileTra.Views
{
    /// <summary>
    /// Adds or edits one bank account of a building (managed_object_bank_accounts): a domestic
    /// (MKD) or foreign (EUR, with IBAN and SWIFT) account of the regular or the reserve fund.
    /// </summary>
    public sealed partial class BuildingBankAccountEditorWindow : Window
    {
        private readonly LocalizationService _localization;
        private readonly RootGateway _gateway;
        private readonly User_Connection _connection;
        private readonly Managed_Object _building;
        private readonly bool _isForeign;
        /// <summary>
        /// Null for a new account. An item with ID &gt; 0 is updated on save; any other item leads
        /// to an insert.
        /// </summary>
        private readonly BuildingBankAccountItem? _item;
        /// <summary>
        /// Set while a save runs so that a second click on Save returns at once instead of starting
        /// another write.
        /// </summary>
        private bool _saving;

        /// <summary>Raised after a successful save, before the window closes.</summary>
        public event EventHandler? AccountSaved;

        public BuildingBankAccountEditorWindow(LocalizationService localization, RootGateway gateway, User_Connection connection,
            Managed_Object building, bool isForeign, BuildingBankAccountItem? item)
        {
            _localization = localization;
            _gateway = gateway;
            _connection = connection;
            _building = building;
            _isForeign = isForeign;
            _item = item;

            InitializeComponent();
            ExtendsContentIntoTitleBar = true;
            SetTitleBar(AppTitleBar.DragRegion);
            AppTitleBar.LanguageChanged += AppTitleBar_LanguageChanged;
            AppWindow.Resize(new SizeInt32(640, 720));

            PurposeBox.Items.Add(new ComboBoxItem { Tag = "regular_fund" });
            PurposeBox.Items.Add(new ComboBoxItem { Tag = "reserve_fund" });
            // A new account starts on the reserve fund.
            SelectPurpose(item?.Purpose ?? "reserve_fund");
            BankBox.Text = item?.Bank ?? "";
            AccountBox.Text = item?.Account ?? "";
            IbanBox.Text = item?.IBAN ?? "";
            SwiftBox.Text = item?.Swift ?? "";
            NoteBox.Text = item?.Note ?? "";
            // Domestic accounts never show IBAN and SWIFT, and saving writes empty strings for
            // both.
            IbanBox.Visibility = SwiftBox.Visibility = isForeign ? Visibility.Visible : Visibility.Collapsed;
            ApplyLanguage();
            // The dates are read only after the root has loaded, because the list item does not
            // carry them.
            WindowRoot.Loaded += async (_, _) => await LoadValidityAsync();
            // Detaches the title bar handler when the window closes, so the window is not kept
            // alive by it.
            Closed += (_, _) => AppTitleBar.LanguageChanged -= AppTitleBar_LanguageChanged;
        }

        /// <summary>Opened from a deficiency: the account of this purpose is the one to complete.</summary>
        internal void RequestDeficiencyCorrection(string purpose)
        {
            SelectPurpose(purpose);
            // Focuses the bank field when it is empty; otherwise it focuses the account field,
            // which is the other required field.
            HousingCorrectionFocus.Focus(string.IsNullOrWhiteSpace(BankBox.Text) ? BankBox : AccountBox);
        }

        /// <summary>
        /// An unknown purpose code falls back to Items[1], the reserve fund, by the order the
        /// constructor adds the items.
        /// </summary>
        private void SelectPurpose(string purpose)
            => PurposeBox.SelectedItem = PurposeBox.Items.OfType<ComboBoxItem>().FirstOrDefault(item => (string)item.Tag == purpose)
                                         ?? PurposeBox.Items[1];

        private string SelectedPurpose => (PurposeBox.SelectedItem as ComboBoxItem)?.Tag as string ?? "reserve_fund";

        private void ApplyLanguage()
        {
            // A new account is titled by its currency kind; an existing one gets the same edit
            // title whatever its kind.
            Title = _item is null
                ? (_isForeign ? T("Нова девизна сметка", "New foreign account") : T("Нова денарска сметка", "New domestic account"))
                : T("Измени жиро сметка", "Edit bank account");
            AppTitleBar.Title = Title;
            AppTitleBar.Subtitle = _building.Name;
            AppTitleBar.SetLanguage(_localization.CurrentLanguage);
            AppTitleBar.SetLoggedUser(_connection.User, (_connection.User.Name + " " + _connection.User.Surname).Trim(), _localization.Text("Operator"));
            PageTitleText.Text = Title + (_isForeign ? " · EUR" : " · MKD");
            ((ComboBoxItem)PurposeBox.Items[0]).Content = T("Редовен фонд", "Regular fund");
            ((ComboBoxItem)PurposeBox.Items[1]).Content = T("Резервен фонд", "Reserve fund");
            PurposeBox.Header = T("Намена", "Purpose");
            BankBox.Header = T("Банка", "Bank");
            AccountBox.Header = T("Жиро сметка", "Bank account");
            IbanBox.Header = "IBAN";
            SwiftBox.Header = "SWIFT";
            ValidFromBox.Header = T("Важи од", "Valid from");
            ValidToBox.Header = T("Важи до", "Valid until");
            NoteBox.Header = T("Забелешка", "Note");
            SaveButton.Content = T("Зачувај", "Save");
            CancelButton.Content = T("Откажи", "Cancel");
        }

        /// <summary>The list does not carry the validity dates, so an edited account reads them from its row.</summary>
        private async Task LoadValidityAsync()
        {
            // A new account has no stored row to read.
            if (_item is null || _item.ID <= 0) return;
            try
            {
                // The filter also requires the building's object_id, so only a row of this
                // building can be read.
                var row = (await _gateway.ReadRowsAsync(_connection, "managed_object_bank_accounts", $"id = {_item.ID} and object_id = {_building.ID}")).FirstOrDefault();
                // Null dates leave the pickers empty.
                if (row?.Value<DateTime?>("valid_from") is { } from) ValidFromBox.Date = from;
                if (row?.Value<DateTime?>("valid_to") is { } to) ValidToBox.Date = to;
            }
            catch (Exception ex) { ShowError(ex.Message); }
        }

        private async void SaveButton_Click(object sender, RoutedEventArgs e)
        {
            if (_saving) return;
            ErrorText.Visibility = Visibility.Collapsed;
            var bank = BankBox.Text.Trim();
            var account = AccountBox.Text.Trim();
            if (bank.Length == 0 || account.Length == 0)
            {
                ShowError(T("Внесете банка и жиро сметка.", "Enter bank and bank account."));
                HousingCorrectionFocus.Focus(bank.Length == 0 ? BankBox : AccountBox);
                return;
            }
            if (_isForeign && (IbanBox.Text.Trim().Length == 0 || SwiftBox.Text.Trim().Length == 0))
            {
                ShowError(T("За девизна сметка внесете IBAN и SWIFT.", "Enter IBAN and SWIFT for a foreign account."));
                HousingCorrectionFocus.Focus(IbanBox.Text.Trim().Length == 0 ? IbanBox : SwiftBox);
                return;
            }
            // Time parts are dropped. The order is only checked when both dates are set, so either
            // date may stay empty.
            var from = ValidFromBox.Date?.Date;
            var to = ValidToBox.Date?.Date;
            if (from is not null && to is not null && from > to)
            {
                ShowError(T("Крајот не може да е пред почетокот.", "End cannot precede start."));
                return;
            }

            // Status is always written as "ok". The timestamp is local time.
            var values = new Dictionary<string, object?>
            {
                ["object_id"] = _building.ID, ["bank"] = bank, ["account"] = account,
                ["iban"] = _isForeign ? IbanBox.Text.Trim() : "", ["swift"] = _isForeign ? SwiftBox.Text.Trim() : "",
                ["purpose"] = SelectedPurpose, ["status"] = "ok", ["is_foreign"] = _isForeign,
                ["valid_from"] = from, ["valid_to"] = to, ["note"] = NoteBox.Text.Trim(),
                ["updated_user_id"] = _connection.User.ID, ["updated_time"] = DateTime.Now
            };
            _saving = true;
            BusyRing.IsActive = true;
            SaveButton.IsEnabled = false;
            try
            {
                // A positive ID updates the existing row; otherwise a new row is inserted.
                var result = _item is { ID: > 0 }
                    ? await _gateway.UpdateAsync(_connection, "managed_object_bank_accounts", _item.ID, values)
                    : await _gateway.InsertAsync(_connection, "managed_object_bank_accounts", values);
                // A null result or Success other than true becomes an exception, so the catch
                // below shows the gateway message or a generic one.
                if (result?.Success != true)
                    throw new InvalidOperationException(string.IsNullOrWhiteSpace(result?.Message) ? T("Сметката не е зачувана.", "The account was not saved.") : result.Message);
                // Listeners hear of the save while the window is still open.
                AccountSaved?.Invoke(this, EventArgs.Empty);
                Close();
            }
            catch (Exception ex)
            {
                ShowError(ex.Message);
            }
            finally
            {
                // Runs on success too, after Close has been called, and on failure re-enables Save
                // so the user can retry.
                _saving = false;
                BusyRing.IsActive = false;
                SaveButton.IsEnabled = true;
            }
        }

        private void CancelButton_Click(object sender, RoutedEventArgs e) => Close();

        private void ShowError(string message)
        {
            ErrorText.Text = message;
            ErrorText.Foreground = ThemePalette.Brush(WindowRoot, "VelriMexErrorBrush");
            ErrorText.Visibility = Visibility.Visible;
        }

        private void AppTitleBar_LanguageChanged(object? sender, LanguageX language)
        {
            _localization.SetLanguage(language);
            ApplyLanguage();
        }

        /// <summary>
        /// Picks the Macedonian or the English text through the localization service.
        /// </summary>
        private string T(string mk, string en) => _localization.Translate(mk, en);
    }
}
