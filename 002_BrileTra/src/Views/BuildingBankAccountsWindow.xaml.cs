/*
 * Shows one building's bank accounts, read through the gateway from managed_object_bank_accounts
 * with archived rows left out, and lets the user add, edit or archive them. Adding and editing go
 * through a single editor window, and each save there reloads the list. Loads start when the root
 * element has loaded, and the _isLoading flag stops two loads from overlapping. Outside callers
 * can ask for a deficiency correction or a focus hint: the request is stored and applied at once
 * when the window is loaded and idle, or otherwise at the end of the next load. A language change
 * from the title bar translates all texts again and rebuilds each item's labels.
 */
using BrileTra.Controls;
using BrileTra.Infrastructure;
using BrileTra.Services;
using Microsoft.UI.Dispatching;
using Microsoft.UI.Xaml;
using Microsoft.UI.Xaml.Controls;
using Microsoft.UI.Xaml.Input;
using Newtonsoft.Json.Linq;
using root;
using System.Collections.ObjectModel;
using System.Globalization;
using TranslateX;
using Windows.Graphics;
using WinRT.Interop;

namespace BrileTra.Views
{
    public sealed partial class BuildingBankAccountsWindow : Window
    {
        /// <summary>
        /// Pending purpose from RequestDeficiencyCorrection, or null when nothing is pending;
        /// ApplyDeficiencyCorrection clears it so each request is used once.
        /// </summary>
        private string? _deficiencyPurpose;
        /// <summary>
        /// Pending focus request, cleared by ApplyCorrectionFocus once applied.
        /// </summary>
        private bool _correctionFocusRequested;
        private readonly LocalizationService _localization;
        private readonly RootGateway _gateway;
        private readonly User _user;
        private readonly User_Connection _connection;
        private readonly Managed_Object _building;
        /// <summary>
        /// The single open editor, or null; its Closed handler sets this back to null so the next
        /// OpenEditor creates a new one.
        /// </summary>
        private BuildingBankAccountEditorWindow? _editorWindow;
        /// <summary>
        /// True while LoadAccountsAsync runs; it also keeps the Request methods from acting on a
        /// list that is half filled.
        /// </summary>
        private bool _isLoading;

        /// <summary>
        /// Applies at once only if idle and loaded; otherwise the finally block of
        /// LoadAccountsAsync applies it, so the lookup by purpose sees the loaded accounts.
        /// </summary>
        internal void RequestDeficiencyCorrection(string purpose)
        {
            _deficiencyPurpose = purpose;
            if (!_isLoading && WindowRoot.IsLoaded)
            {
                ApplyDeficiencyCorrection();
            }
        }

        private void ApplyDeficiencyCorrection()
        {
            if (_deficiencyPurpose is not { } purpose)
            {
                return;
            }
            _deficiencyPurpose = null;
            // Queued on the dispatcher, so the editor opens after the current handler returns;
            // with no account of that purpose, a new domestic editor opens with no item.
            DispatcherQueue.TryEnqueue(() =>
            {
                var account = _accounts.FirstOrDefault(a => a.Purpose == purpose);
                OpenEditor(account?.IsForeign ?? false, account);
                // If an editor was already open, OpenEditor only activated it, and that existing
                // editor gets the request.
                _editorWindow?.RequestDeficiencyCorrection(purpose);
            });
        }

        public void RequestCorrectionFocus()
        {
            _correctionFocusRequested = true;
            if (!_isLoading && WindowRoot.IsLoaded)
            {
                ApplyCorrectionFocus();
            }
        }

        private void ApplyCorrectionFocus()
        {
            if (!_correctionFocusRequested)
            {
                return;
            }
            _correctionFocusRequested = false;
            HousingCorrectionFocus.Focus(AddDomesticButton);
        }
        /// <summary>
        /// Bound to AccountsList in the constructor, so Clear and Add update the list shown on
        /// screen.
        /// </summary>
        private readonly ObservableCollection<BuildingBankAccountItem> _accounts = [];
        /// <summary>
        /// Raised only after a successful load, with the count of non-archived accounts; a failed
        /// load does not raise it.
        /// </summary>
        public event EventHandler<int>? AccountCountChanged;

        public BuildingBankAccountsWindow(LocalizationService localization, RootGateway gateway, User user, User_Connection connection, Managed_Object building)
        {
            _localization = localization;
            _gateway = gateway;
            _user = user;
            _connection = connection;
            _building = building;

            // InitializeComponent must run first, since every named element used below is created
            // by it.
            InitializeComponent();
            ExtendsContentIntoTitleBar = true;
            SetTitleBar(AppTitleBar.DragRegion);
            AppTitleBar.LanguageChanged += AppTitleBar_LanguageChanged;
            var iconPath = Path.Combine(AppContext.BaseDirectory, "Assets", "AppIcon.ico");
            if (File.Exists(iconPath))
            {
                AppWindow.SetIcon(iconPath);
            }
            // Fixed initial size of 1080 by 760.
            AppWindow.Resize(new SizeInt32(1080, 760));
            AccountsList.ItemsSource = _accounts;
            ApplyLanguage();
            // Loading waits for Loaded, so that IsLoaded in the Request methods and
            // WindowRoot.XamlRoot for dialogs are ready.
            WindowRoot.Loaded += async (_, _) => await LoadAccountsAsync();
            Closed += BuildingBankAccountsWindow_Closed;
        }

        private void ApplyLanguage()
        {
            WindowRoot.FlowDirection = _localization.IsRightToLeft ? FlowDirection.RightToLeft : FlowDirection.LeftToRight;
            Title = T("Обработка на жиро сметки", "Bank account management");
            AppTitleBar.Title = Title;
            AppTitleBar.Subtitle = _building.Name;
            AppTitleBar.SetLanguage(_localization.CurrentLanguage);
            AppTitleBar.SetLoggedUser(_user, DisplayName(_user), LocalizeUserRole(_user));
            PageTitleText.Text = T("Жиро сметки", "Bank accounts");
            BuildingNameText.Text = _building.Name;
            RefreshButtonText.Text = T("Освежи", "Refresh");
            AddDomesticButtonText.Text = T("Нова денарска сметка", "Add domestic account");
            AddForeignButtonText.Text = T("Нова девизна сметка", "Add foreign account");
            EmptyText.Text = T("Нема внесени жиро сметки.", "No bank accounts have been entered.");
            LegalBasisText.Text = T(
                "Членови 42–45 од Законот за домување: редовниот и резервниот фонд и нивните сметки се водат одделно. Не бришете сметки што биле употребени на издадена фактура; системот ги архивира.",
                "Housing Law Arts. 42–45: regular and reserve funds and their accounts are kept separately. Accounts used on issued invoices are archived, not deleted.");
            // Labels on existing items are rebuilt too, because they hold text made in the
            // previous language.
            ApplyAccountLabels();
            UpdateStatus();
        }

        private async Task LoadAccountsAsync()
        {
            // A call made while a load runs is dropped, not queued.
            if (_isLoading)
            {
                return;
            }
            _isLoading = true;
            SetBusy(true);
            try
            {
                // Filters by this building's ID; coalesce treats a null status as 'ok', so only
                // rows marked 'archived' are left out.
                var rows = await _gateway.ReadRowsAsync(
                    _connection,
                    "managed_object_bank_accounts",
                    $"object_id = {_building.ID} and coalesce(status,'ok') <> 'archived'",
                    "purpose, bank, account",
                    "");
                // Cleared only after the awaited read, so the old list stays visible while the
                // rows are fetched.
                _accounts.Clear();
                foreach (var row in rows)
                {
                    _accounts.Add(CreateItem(row));
                }
                EmptyText.Visibility = _accounts.Count == 0 ? Visibility.Visible : Visibility.Collapsed;
                AccountCountChanged?.Invoke(this, _accounts.Count);
                UpdateStatus();
            }
            catch (Exception ex)
            {
                // On failure EmptyText shows the exception message, and it keeps that text until
                // ApplyLanguage sets it again.
                _accounts.Clear();
                EmptyText.Text = ex.Message;
                EmptyText.Visibility = Visibility.Visible;
                StatusText.Text = T("Не успеа вчитувањето на жиро сметките.", "Bank accounts could not be loaded.");
            }
            finally
            {
                SetBusy(false);
                _isLoading = false;
                // Pending requests are applied after _isLoading is reset, whether the load worked
                // or failed.
                ApplyCorrectionFocus();
                ApplyDeficiencyCorrection();
            }
        }

        /// <summary>
        /// Missing numbers become 0, missing strings become empty, and a missing purpose becomes
        /// "reserve_fund".
        /// </summary>
        private BuildingBankAccountItem CreateItem(JObject row)
        {
            var item = new BuildingBankAccountItem
            {
                ID = row.Value<int?>("id") ?? 0,
                ObjectID = row.Value<int?>("object_id") ?? 0,
                Bank = row.Value<string>("bank") ?? string.Empty,
                Account = row.Value<string>("account") ?? string.Empty,
                Note = row.Value<string>("note") ?? string.Empty,
                IBAN = row.Value<string>("iban") ?? string.Empty,
                Swift = row.Value<string>("swift") ?? string.Empty,
                IsForeign = ReadBoolean(row, "is_foreign"),
                Purpose = row.Value<string>("purpose") ?? "reserve_fund"
            };
            SetItemLabels(item);
            return item;
        }

        private void ApplyAccountLabels()
        {
            // BuildingBankAccountItem raises no change notifications, so each item is removed and
            // added again to make the list show its new labels.
            var items = _accounts.ToList();
            _accounts.Clear();
            foreach (var item in items)
            {
                SetItemLabels(item);
                _accounts.Add(item);
            }
        }

        private void SetItemLabels(BuildingBankAccountItem item)
        {
            // Any purpose other than "regular_fund" is labelled reserve fund; a foreign reserve
            // account in English reads "Foreign account · Reserve fund".
            var purpose = item.Purpose == "regular_fund"
                ? T("Редовен фонд", "Regular fund")
                : T("Резервен фонд", "Reserve fund");
            item.TypeLabel = (item.IsForeign ? T("Девизна сметка", "Foreign account") : T("Денарска сметка", "Domestic account"))
                + " · " + purpose;
            item.EditLabel = T("Измени жиро сметка", "Edit bank account");
            item.DeleteLabel = T("Избриши жиро сметка", "Delete bank account");
        }

        private void OpenEditor(bool isForeign, BuildingBankAccountItem? item = null)
        {
            // Only one editor at a time: if one is open it is brought forward, and isForeign and
            // item are ignored.
            if (_editorWindow is not null)
            {
                _editorWindow.Activate();
                return;
            }
            _editorWindow = new BuildingBankAccountEditorWindow(_localization, _gateway, _connection, _building, isForeign, item);
            // Each save in the editor reloads the list from the database.
            _editorWindow.AccountSaved += async (_, _) => await LoadAccountsAsync();
            _editorWindow.Closed += (_, _) => _editorWindow = null;
            _editorWindow.Activate();
        }

        private async Task DeleteAccountAsync(BuildingBankAccountItem item)
        {
            var dialog = new ContentDialog
            {
                XamlRoot = WindowRoot.XamlRoot,
                Title = T("Избриши жиро сметка", "Delete bank account"),
                Content = T("Да се избрише избраната жиро сметка?", "Delete the selected bank account?"),
                PrimaryButtonText = T("Избриши", "Delete"),
                CloseButtonText = T("Откажи", "Cancel"),
                DefaultButton = ContentDialogButton.Close
            };
            // Close is the default button, so pressing Enter cancels; only the primary Delete
            // button goes on.
            if (await dialog.ShowAsync() != ContentDialogResult.Primary)
            {
                return;
            }
            SetBusy(true);
            try
            {
                // Archives rather than deletes, and records the current user and local time; the
                // load filter then hides the row.
                await _gateway.UpdateAsync(_connection, "managed_object_bank_accounts", item.ID, new Dictionary<string, object?>
                {
                    ["status"] = "archived",
                    ["updated_user_id"] = _user.ID,
                    ["updated_time"] = DateTime.Now
                });
            }
            catch (Exception ex)
            {
                StatusText.Text = ex.Message;
                // On failure the message goes to the status text and the list is not reloaded; the
                // finally block still clears the busy state.
                return;
            }
            finally
            {
                SetBusy(false);
            }
            // Reloaded only after SetBusy(false), since LoadAccountsAsync sets the busy state
            // itself.
            await LoadAccountsAsync();
        }

        private void SetBusy(bool busy)
        {
            BusyRing.IsActive = busy;
            BusyRing.Visibility = busy ? Visibility.Visible : Visibility.Collapsed;
            // While busy the list and the three buttons are disabled, which blocks edits and
            // deletes during a load or an archive.
            AccountsList.IsEnabled = !busy;
            RefreshButton.IsEnabled = !busy;
            AddDomesticButton.IsEnabled = !busy;
            AddForeignButton.IsEnabled = !busy;
        }

        /// <summary>
        /// With three accounts in English this shows "Bank accounts: 3".
        /// </summary>
        private void UpdateStatus() => StatusText.Text = string.Format(CultureInfo.CurrentCulture,
            T("Жиро сметки: {0}", "Bank accounts: {0}"), _accounts.Count);

        private async void RefreshButton_Click(object sender, RoutedEventArgs e) => await LoadAccountsAsync();
        private void AddDomesticButton_Click(object sender, RoutedEventArgs e) => OpenEditor(false);
        private void AddForeignButton_Click(object sender, RoutedEventArgs e) => OpenEditor(true);
        private void EditButton_Click(object sender, RoutedEventArgs e)
        {
            // The Edit and Delete buttons carry their item in Tag.
            if (sender is Button button && button.Tag is BuildingBankAccountItem item)
            {
                OpenEditor(item.IsForeign, item);
            }
        }
        private async void DeleteButton_Click(object sender, RoutedEventArgs e)
        {
            if (sender is Button button && button.Tag is BuildingBankAccountItem item)
            {
                await DeleteAccountAsync(item);
            }
        }
        private void AccountsList_DoubleTapped(object sender, DoubleTappedRoutedEventArgs e)
        {
            // Uses the DataContext of the tapped element; a tap outside a row finds no item and
            // does nothing.
            if ((e.OriginalSource as FrameworkElement)?.DataContext is BuildingBankAccountItem item)
            {
                OpenEditor(item.IsForeign, item);
            }
        }

        private void AppTitleBar_LanguageChanged(object? sender, LanguageX language)
        {
            _localization.SetLanguage(language);
            ApplyLanguage();
        }
        private void BuildingBankAccountsWindow_Closed(object sender, WindowEventArgs args)
        {
            AppTitleBar.LanguageChanged -= AppTitleBar_LanguageChanged;
            // Closing this window also closes any open editor.
            _editorWindow?.Close();
        }
        /// <summary>
        /// Passes the Macedonian and the English text to the localization service, which returns
        /// the one for the current language.
        /// </summary>
        private string T(string mk, string en) => _localization.Translate(mk, en);
        private string LocalizeUserRole(User user)
        {
            var role = user.Type?.Trim();
            // A blank role or "operator" in any letter case shows the localized "Operator"; any
            // other role is shown trimmed, untranslated.
            return string.IsNullOrWhiteSpace(role) || role.Equals("operator", StringComparison.OrdinalIgnoreCase)
                ? _localization.Text("Operator")
                : role;
        }
        /// <summary>
        /// A JSON boolean is used as it is; a number counts as true when nonzero; a missing key
        /// counts as true. So 0 gives false, 1 gives true, and an absent "is_foreign" gives true.
        /// </summary>
        private static bool ReadBoolean(JObject row, string key)
        {
            var token = row[key];
            return token?.Type == Newtonsoft.Json.Linq.JTokenType.Boolean
                ? token.Value<bool>()
                : token is null || (token.Value<int?>() ?? 0) != 0;
        }
        private static string DisplayName(User user)
        {
            // Trim removes the joining space when one part is empty; if both are empty the
            // username is used, or an empty string.
            var fullName = (user.Name + " " + user.Surname).Trim();
            return string.IsNullOrWhiteSpace(fullName) ? user.Username ?? string.Empty : fullName;
        }
    }

    /// <summary>
    /// One non-archived account row, plus display labels that the window sets for the current
    /// language.
    /// </summary>
    public sealed class BuildingBankAccountItem
    {
        public int ID { get; init; }
        public int ObjectID { get; init; }
        public string Bank { get; set; } = string.Empty;
        public string Account { get; set; } = string.Empty;
        public string Note { get; set; } = string.Empty;
        public string IBAN { get; set; } = string.Empty;
        public string Swift { get; set; } = string.Empty;
        public bool IsForeign { get; set; }
        public string Purpose { get; set; } = "reserve_fund";
        /// <summary>
        /// Currency follows only IsForeign: EUR for foreign accounts, MKD for domestic ones.
        /// </summary>
        public string Currency => IsForeign ? "EUR" : "MKD";
        /// <summary>
        /// For foreign accounts, joins only the non-blank IBAN and Swift with " · ", so an account
        /// with only an IBAN shows just the IBAN; domestic accounts show nothing.
        /// </summary>
        public string InternationalInfo => IsForeign
            ? string.Join(" · ", new[] { IBAN, Swift }.Where(value => !string.IsNullOrWhiteSpace(value)))
            : string.Empty;
        public string TypeLabel { get; set; } = string.Empty;
        public string EditLabel { get; set; } = string.Empty;
        public string DeleteLabel { get; set; } = string.Empty;
    }
}
