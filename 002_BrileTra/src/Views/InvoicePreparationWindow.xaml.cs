/*
 * Reviews a building's readiness for invoicing a chosen month. It reads units, unit parties,
 * invoice holders, bank accounts, item mappings, standard items, expense documents and existing
 * invoices through the gateway, and turns them into rows marked ready, warning or blocker, with
 * counts. RefreshAsync is the single path for this and is started on load, by the refresh button,
 * by a month or year change and by a language change; _busy and _refreshPending make sure only one
 * run is active at a time. Continue is enabled only after a run with zero blockers, and clicking
 * it raises PreparationAccepted with the year and month, then closes the window.
 */
using System.Collections.ObjectModel;
using System.Globalization;
using System.Text.Json.Serialization;
using BrileTra.Controls;
using BrileTra.Infrastructure;
using BrileTra.Models;
using BrileTra.Services;
using Microsoft.UI;
using Microsoft.UI.Text;
using Microsoft.UI.Xaml;
using Microsoft.UI.Xaml.Controls;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using root;
using Windows.Graphics;
using WinRT.Interop;

namespace BrileTra.Views;

/// <summary>
/// Read-only review of the prerequisites for generating invoices for a building.
/// It writes nothing; continuing is allowed only when no blocker remains.
/// </summary>
public sealed partial class InvoicePreparationWindow : Window
{
    /// <summary>
    /// Bound to ChecksList; it is cleared and refilled as a whole at the end of each run.
    /// </summary>
    private readonly ObservableCollection<PreparationCheckItem> _checks = new();
    private readonly LocalizationService _localization;
    private readonly RootGateway _gateway;
    private readonly User _user;
    private readonly User_Connection _connection;
    private readonly Managed_Object _building;
    private readonly IReadOnlyList<Resident> _residents;
    /// <summary>
    /// Null means the whole building; a value narrows recipient resolution and the
    /// duplicate-invoice check to that client and changes the page subtitle.
    /// </summary>
    private readonly int? _targetResidentId;
    /// <summary>
    /// True while RefreshAsync is running; calls that arrive meanwhile only set _refreshPending.
    /// </summary>
    private bool _busy;
    /// <summary>
    /// True only after a completed run found no blockers; ContinueButton_Click reads it again
    /// before raising the event.
    /// </summary>
    private bool _ready;
    private bool _refreshPending;

    public InvoicePreparationWindow(LocalizationService localization, RootGateway gateway, User user,
        User_Connection connection, Managed_Object building, IReadOnlyList<Resident> residents,
        int? targetResidentId)
    {
        _localization = localization;
        _gateway = gateway;
        _user = user;
        _connection = connection;
        _building = building;
        _residents = residents;
        _targetResidentId = targetResidentId;
        InitializeComponent();
        ExtendsContentIntoTitleBar = true;
        SetTitleBar(AppTitleBar.DragRegion);
        AppTitleBar.LanguageChanged += AppTitleBar_LanguageChanged;
        var iconPath = Path.Combine(AppContext.BaseDirectory, "Assets", "AppIcon.ico");
        if (File.Exists(iconPath)) AppWindow.SetIcon(iconPath);
        AppWindow.Resize(new SizeInt32(1160, 820));
        ChecksList.ItemsSource = _checks;
        // The default period is the previous month; in January this gives December of the previous
        // year, because AddMonths carries the year.
        var acquisition = DateTime.Today.AddMonths(-1);
        MonthBox.Value = acquisition.Month;
        YearBox.Value = acquisition.Year;
        ApplyLanguage();
        // The first check runs once the root is loaded, so the month and year set above do not
        // start a run from the constructor.
        WindowRoot.Loaded += async (_, _) => await RefreshAsync();
        // Detaches from the title bar on close so the title bar no longer calls into a closed
        // window.
        Closed += (_, _) => AppTitleBar.LanguageChanged -= AppTitleBar_LanguageChanged;
    }

    /// <summary>Raised only when the operator explicitly continues after a blocker-free review.</summary>
    public event EventHandler<InvoicePreparationAcceptedEventArgs>? PreparationAccepted;

    private async Task RefreshAsync()
    {
        // Both NumberBoxes report NaN while they are empty, so no check runs until a full month
        // and year are entered. The _busy flag keeps a second refresh from starting while one is
        // still in progress; that call marks a refresh as pending, which runs when the current one ends.
        if (_busy || double.IsNaN(MonthBox.Value) || double.IsNaN(YearBox.Value))
        {
            // Only a call that collides with a running refresh is queued; an empty month or year
            // just disables Continue until a value is entered.
            if (_busy) _refreshPending = true;
            _ready = false;
            ContinueButton.IsEnabled = false;
            return;
        }
        // Continue stays disabled for the whole run, so a stale ready result cannot be accepted
        // while data is being reread.
        _busy = true;
        _ready = false;
        BusyRing.IsActive = true;
        BusyRing.Visibility = Visibility.Visible;
        ChecksList.IsEnabled = false;
        ContinueButton.IsEnabled = false;
        StatusText.Text = T("Се проверуваат предусловите...", "Checking prerequisites...");
        try
        {
            // Awaited before any rows are read; if it throws, the outer catch replaces the whole
            // list with a single data-check blocker.
            await _gateway.EnsureFundCacheAsync(_connection);
            // The checked casts throw on values outside the int range, and the DateTime
            // constructor throws on a month such as 13; the outer catch reports both.
            var month = checked((int)MonthBox.Value);
            var year = checked((int)YearBox.Value);
            var periodFrom = new DateTime(year, month, 1);
            // The last day of the month: month 2 of a leap year gives the 1st to the 29th.
            var periodTo = periodFrom.AddMonths(1).AddDays(-1);
            // Invariant yyyy-MM-dd text, so the date bounds in the holder and account filters
            // compare as plain date strings.
            var today = DateTime.Today.ToString("yyyy-MM-dd", CultureInfo.InvariantCulture);

            // Unit layer.
            var units = (await _gateway.ReadRowsAsync(_connection, "managed_object_units",
                $"object_id={_building.ID} and status='active' and legal_part_kind='special'",
                "unit_number,id")).ToList();
            // Rows without an id read as 0 and are dropped here.
            var unitIds = units.Select(row => Integer(row, "id")).Where(id => id > 0).ToList();
            // "1=0" makes the party query return nothing when there are no units, instead of
            // building an empty IN list.
            var unitIdList = unitIds.Count == 0 ? "1=0" : "unit_id in (" + string.Join(',', unitIds) + ")";
            var parties = (await _gateway.ReadRowsAsync(_connection, "managed_object_unit_parties",
                $"{unitIdList} and status='active' and role in ('owner','tenant')", "unit_id,role,id")).ToList();
            var holders = (await _gateway.ReadRowsAsync(_connection, "managed_object_unit_invoice_holders",
                $"object_id={_building.ID} and status='active' and (valid_from is null or valid_from<='{today}') " +
                $"and (valid_to is null or valid_to>='{today}')", "unit_id,id")).ToList();

            // Operational buckets and standard items.
            var accounts = (await _gateway.ReadRowsAsync(_connection, "managed_object_bank_accounts",
                $"object_id={_building.ID} and status='ok' and (valid_from is null or valid_from<='{today}') " +
                $"and (valid_to is null or valid_to>='{today}')", "purpose,id")).ToList();
            var maps = (await _gateway.ReadRowsAsync(_connection, "common_invoice_items_map",
                $"object_id={_building.ID}", "id")).ToList();
            // Distinct ids feed the IN list; when there are none, the standard-item read below is
            // skipped.
            var mappedItemIds = maps.Select(map => Integer(map, "item_id")).Where(id => id > 0).Distinct().ToList();
            var standardItems = mappedItemIds.Count == 0 ? new List<JObject>() : (await _gateway.ReadRowsAsync(
                _connection, "common_invoice_items",
                "id in (" + string.Join(',', mappedItemIds) + ") and coalesce(archived,0)=0", "id")).ToList();

            var checks = new List<PreparationCheckItem>();

            // 1. Units exist.
            Add(checks, units.Count > 0 ? CheckState.Ready : CheckState.Blocker,
                T("Активни посебни делови", "Active special units"),
                units.Count > 0
                    ? F("Регистрирани делови: {0}.", "Registered units: {0}.", units.Count)
                    : T("Нема активни посебни делови. Отворете „Структура на зграда“.",
                        "No active special units. Open Building structure."));

            // 2. Areas for allocation.
            var missingAreas = units.Where(unit => Decimal(unit, "area_m2") <= 0).Select(UnitLabel).ToList();
            // With zero units the missing list is also empty, so the unit count is tested as well;
            // otherwise an empty building would pass. In that case the detail shows the
            // missing-area text with no labels.
            Add(checks, missingAreas.Count == 0 && units.Count > 0 ? CheckState.Ready : CheckState.Blocker,
                T("Површина и основа за удел", "Area and share basis"),
                missingAreas.Count == 0 && units.Count > 0
                    ? T("Сите делови имаат површина за распределба по членови 15–17.",
                        "All units have an area basis for Arts. 15–17 allocation.")
                    : F("Недостига површина за: {0}", "Missing area for: {0}", JoinLabels(missingAreas)));

            // 3. Every unit has an owner.
            var ownerUnitIds = new HashSet<int>(parties.Where(row => Text(row, "role").Equals("owner", StringComparison.OrdinalIgnoreCase))
                .Select(row => Integer(row, "unit_id")));
            // Only an active party with role owner counts; a unit that has only a tenant is listed
            // as missing an owner.
            var missingOwners = units.Where(unit => !ownerUnitIds.Contains(Integer(unit, "id"))).Select(UnitLabel).ToList();
            Add(checks, missingOwners.Count == 0 && units.Count > 0 ? CheckState.Ready : CheckState.Blocker,
                T("Сопственици-должници", "Owner debtors"),
                missingOwners.Count == 0 && units.Count > 0
                    ? T("Секој дел има активен сопственик.", "Every unit has an active owner.")
                    : F("Недостига сопственик за: {0}", "Missing owner for: {0}", JoinLabels(missingOwners)));

            // 4. Every unit has an invoice holder.
            var holderUnitIds = new HashSet<int>(holders.Select(row => Integer(row, "unit_id")));
            // Holders are filtered by validity on today's date, not on the selected period.
            var missingHolders = units.Where(unit => !holderUnitIds.Contains(Integer(unit, "id"))).Select(UnitLabel).ToList();
            Add(checks, missingHolders.Count == 0 && units.Count > 0 ? CheckState.Ready : CheckState.Blocker,
                T("Носители на фактури", "Invoice holders"),
                missingHolders.Count == 0 && units.Count > 0
                    ? T("Секој дел има важечки носител на фактура.", "Every unit has a valid invoice holder.")
                    : F("Недостига носител за: {0}", "Missing holder for: {0}", JoinLabels(missingHolders)));

            // 5. Recipients resolved through holders.
            IReadOnlyList<Resident> recipients = Array.Empty<Resident>();
            string? recipientError = null;
            // Only InvalidOperationException becomes a blocker row with the gateway's message; any
            // other exception reaches the outer catch and replaces every check.
            try
            {
                recipients = await _gateway.ResolveInvoiceRecipientsAsync(_connection, _building,
                    _residents, _targetResidentId);
            }
            catch (InvalidOperationException failure)
            {
                recipientError = failure.Message;
            }
            // On success the detail gives the number of resolved recipients.
            Add(checks, recipientError == null ? CheckState.Ready : CheckState.Blocker,
                T("Важечки лица и закупи", "Valid parties and leases"),
                recipientError ?? F("Проверени носители: {0}.", "Verified holders: {0}.", recipients.Count));

            // 6. Separate fund accounts.
            var hasRegular = accounts.Any(row => Text(row, "purpose").Equals("regular_fund", StringComparison.OrdinalIgnoreCase));
            var hasReserve = accounts.Any(row => Text(row, "purpose").Equals("reserve_fund", StringComparison.OrdinalIgnoreCase));
            // The missing part lists only the absent funds: with just a regular account the text
            // reads "Missing: reserve fund".
            Add(checks, hasRegular && hasReserve ? CheckState.Ready : CheckState.Blocker,
                T("Одделни сметки на фондовите", "Separate fund accounts"),
                hasRegular && hasReserve
                    ? T("Има активна сметка за редовен и резервен фонд.", "Active regular and reserve fund accounts are available.")
                    : F("Недостига: {0}", "Missing: {0}", string.Join(", ",
                        new[] { hasRegular ? null : T("редовен фонд", "regular fund"), hasReserve ? null : T("резервен фонд", "reserve fund") }
                            .Where(value => value != null))));

            // 7-9. Standard items, allocation validity and supporting documents.
            Add(checks, maps.Count > 0 ? CheckState.Ready : CheckState.Warning,
                T("Стандардни ставки", "Standard items"),
                maps.Count > 0
                    ? F("Мапирани ставки: {0}.", "Mapped items: {0}.", maps.Count)
                    : T("Нема стандардни ставки; ќе остане само резервниот фонд.", "There are no standard items; only the reserve fund will remain."));

            // Built once from the unit rows and reused for every mapping.
            var domainUnits = HousingExpenseAllocation.Units(units);
            var allocationIssues = new List<string>();
            foreach (var map in maps)
            {
                try
                {
                    // A blank fund_kind is reported in the same way as a calculation failure, with
                    // a message of the same exception type.
                    if (string.IsNullOrWhiteSpace(Text(map, "fund_kind"))) throw new InvalidOperationException(
                        T("Недостига категорија.", "Missing category."));
                    // The result is discarded; the calculation runs only to see whether it throws.
                    // Each InvalidOperationException is recorded with the mapping's id, e.g. "#12:
                    // Missing category.", and other exception types reach the outer catch.
                    HousingExpenseAllocation.Calculate(map.ToObject<HousingExpenseMap>()!, domainUnits, T);
                }
                catch (InvalidOperationException failure)
                {
                    allocationIssues.Add($"#{Integer(map, "id")}: {failure.Message}");
                }
            }
            Add(checks, allocationIssues.Count == 0 ? CheckState.Ready : CheckState.Blocker,
                T("Распределба и документација", "Allocation and evidence"),
                allocationIssues.Count == 0
                    ? T("Внесени се метод, опфат и потребните референци. Содржината на договорот ја проверува операторот.",
                        "Method, scope and required references are entered. The operator verifies the agreement's contents.")
                    : string.Join("\n", allocationIssues));

            // Boolean accepts a JSON true or false, or an integer where 1 means true.
            var documentedItems = standardItems.Where(item => Boolean(item, "is_documented")).ToList();
            var documentedItemIds = documentedItems.Select(item => Integer(item, "id")).ToHashSet();
            // A document counts when its service period overlaps the selected month; when a
            // service bound is null, the document date is used in its place. A service period from
            // the 10th of the selected month to the 9th of the next month overlaps.
            var expenseDocuments = documentedItemIds.Count == 0
                ? new List<JObject>() : (await _gateway.ReadRowsAsync(_connection, "managed_object_incoming_documents",
                    $"object_id={_building.ID} and document_kind='expense' and status='active' " +
                    $"and standard_item_id in ({string.Join(',', documentedItemIds)}) " +
                    $"and coalesce(service_period_from,document_date)<='{periodTo:yyyy-MM-dd}' " +
                    $"and coalesce(service_period_to,document_date)>='{periodFrom:yyyy-MM-dd}'", "document_date desc,id desc")).ToList();
            // An item is covered by at least one matching document; which document is used is
            // picked in the next step, not here.
            var coveredItemIds = expenseDocuments.Select(document => Integer(document, "standard_item_id")).ToHashSet();
            var missingDocumentItems = documentedItems.Where(item =>
                !coveredItemIds.Contains(Integer(item, "id"))).Select(item => Text(item, "name")).ToList();
            Add(checks, missingDocumentItems.Count == 0 ? CheckState.Ready : CheckState.Blocker,
                T("Расходни документи за периодот", "Expense documents for the period"),
                missingDocumentItems.Count == 0
                    ? F("Ставки со документ: {0}. Во следниот чекор се избира конкретниот месечен документ; од него се преземаат бројот, добавувачот и износот.",
                        "Document-required items: {0}. Select the specific monthly document in the next step; its number, supplier and amount will be used.", documentedItems.Count)
                    : F("Недостига влезен расходен документ за: {0}", "Missing incoming expense document for: {0}", JoinLabels(missingDocumentItems)));

            // A null or zero M2_Price counts as missing. When recipient resolution failed,
            // recipients is empty, so this row states that the check waits for the holder fix.
            var missingRatePerson = recipients.Where(resident => (resident.M2_Price ?? 0) <= 0)
                .Select(resident => resident.Display_Name).ToList();
            Add(checks, recipientError == null && missingRatePerson.Count == 0 ? CheckState.Ready : CheckState.Blocker,
                T("Стапка за резервен фонд", "Reserve fund rate"),
                recipientError != null ? T("Ќе се провери откако ќе се средат носителите.", "Will be checked after invoice holders are fixed.")
                    : missingRatePerson.Count == 0
                    ? T("Сите носители имаат внесена стапка по m².", "All holders have a rate per m².")
                    : F("Недостига стапка за: {0}", "Missing rate for: {0}", JoinLabels(missingRatePerson)));

            // 10, 11. Statement period and duplicate accounting event.
            var periodValid = periodTo < new DateTime(DateTime.Today.Year, DateTime.Today.Month, 1);
            // Only a month that ended before the first day of the current month is valid; the
            // current month and any later month are blockers.
            Add(checks, periodValid ? CheckState.Ready : CheckState.Blocker,
                T("Период на пресметка", "Statement period"),
                periodValid
                    ? F("Период: {0:dd.MM.yyyy}–{1:dd.MM.yyyy}.", "Period: {0:dd.MM.yyyy}–{1:dd.MM.yyyy}.", periodFrom, periodTo)
                    : T("Може да се фактурира само завршен претходен месец (член 33).", "Only a completed previous month can be invoiced (Art. 33)."));
            // Counts invoices for this building with exactly the same period bounds, optionally
            // for the target client only; a null status counts as active, and archived or
            // cancelled invoices are ignored. Only the row count is used.
            var duplicates = (await _gateway.ReadRowsAsync(_connection, "outgoing_invoices",
                $"subject_id={_building.ID} and period_from='{periodFrom:yyyy-MM-dd}' and period_to='{periodTo:yyyy-MM-dd}'" +
                (_targetResidentId.HasValue ? $" and client_id={_targetResidentId.Value}" : string.Empty) +
                " and coalesce(status,'') not in ('archived','cancelled')", string.Empty, "1")).Count;
            Add(checks, duplicates == 0 ? CheckState.Ready : CheckState.Blocker,
                T("Проверка за дупликат", "Duplicate check"),
                duplicates == 0
                    ? T("Нема активна фактура за истиот период.", "No active invoice exists for the same period.")
                    : T("Веќе има активна фактура за избраниот период.", "An active invoice already exists for the selected period."));

            // The bound list is filled only after every read has finished, so it never shows a
            // partial set of checks.
            _checks.Clear();
            foreach (var check in checks) _checks.Add(check);
            var blockers = checks.Count(item => item.State == CheckState.Blocker);
            var warnings = checks.Count(item => item.State == CheckState.Warning);
            var ready = checks.Count(item => item.State == CheckState.Ready);
            ReadyValue.Text = ready.ToString(CultureInfo.CurrentCulture);
            WarningValue.Text = warnings.ToString(CultureInfo.CurrentCulture);
            BlockerValue.Text = blockers.ToString(CultureInfo.CurrentCulture);
            // Warnings do not affect readiness; only blockers do.
            _ready = blockers == 0;
            ContinueButton.IsEnabled = _ready;
            StatusText.Text = _ready
                ? T("Подготовката е целосна. Може да продолжите кон преглед на ставките и креирање.",
                    "Preparation is complete. You can continue to item review and creation.")
                : F("Фактурирањето е блокирано додека не се поправат {0} предуслови.",
                    "Invoicing is blocked until {0} prerequisites are fixed.", blockers);
        }
        catch (Exception failure)
        {
            // Any failure leaves one blocker row with the exception message and fixed counts;
            // Continue remains disabled from the start of the run.
            _checks.Clear();
            Add(_checks, CheckState.Blocker, T("Проверка на податоци", "Data check"), failure.Message);
            _ready = false;
            ReadyValue.Text = "0";
            WarningValue.Text = "0";
            BlockerValue.Text = "1";
            StatusText.Text = failure.Message;
        }
        finally
        {
            // _busy is cleared before the queued rerun, so that rerun passes the guard at the top.
            _busy = false;
            BusyRing.IsActive = false;
            BusyRing.Visibility = Visibility.Collapsed;
            ChecksList.IsEnabled = true;
            RefreshButton.IsEnabled = true;
            // A queued request runs once after the current one, however many calls arrived during
            // the run.
            if (_refreshPending)
            {
                _refreshPending = false;
                await RefreshAsync();
            }
        }
    }

    private void ApplyLanguage()
    {
        // Only the layout direction follows the language; the texts come from T.
        WindowRoot.FlowDirection = _localization.IsRightToLeft ? FlowDirection.RightToLeft : FlowDirection.LeftToRight;
        Title = T("Подготовка на фактури", "Invoice preparation");
        AppTitleBar.Title = Title;
        AppTitleBar.Subtitle = _building.Name;
        AppTitleBar.SetLanguage(_localization.CurrentLanguage);
        // Falls back to the translated word for operator when the user has no type.
        AppTitleBar.SetLoggedUser(_user, _user.Display_Name, string.IsNullOrWhiteSpace(_user.Type) ? T("Оператор", "Operator") : _user.Type);
        LegalBasisText.Text = T("Пред издавање системот ги проверува распределбата и должниците по членови 15–17, проверливата документација по член 32, месечната пресметка по член 33 и одделните сметки и средства по членови 42–45 од Законот за домување. Правилникот за проектирање не е основ за фактура.",
            "Before issue, the system checks allocation and debtors under Arts. 15–17, verifiable evidence under Art. 32, the monthly statement under Art. 33 and separate accounts and funds under Arts. 42–45 of the Housing Law. The design rulebook is not an invoice basis.");
        PageTitleText.Text = T("Подготвителни работи за фактури", "Invoice preparation checks");
        // The subtitle states whether the review covers one holder or the whole building, matching
        // how _targetResidentId narrows the queries.
        PageSubtitleText.Text = _targetResidentId.HasValue
            ? T("Проверка за избраниот носител и неговите посебни делови.", "Check for the selected holder and their special units.")
            : T("Проверка за сите активни посебни делови во зградата.", "Check for all active special units in the building.");
        MonthBox.Header = T("Месец", "Month");
        YearBox.Header = T("Година", "Year");
        ReadyLabel.Text = T("Исполнети", "Ready");
        WarningLabel.Text = T("Предупредувања", "Warnings");
        BlockerLabel.Text = T("Блокади", "Blockers");
        CloseButton.Content = T("Затвори", "Close");
        ContinueButton.Content = T("Продолжи кон фактури", "Continue to invoices");
        ToolTipService.SetToolTip(RefreshButton, T("Провери повторно", "Check again"));
    }

    /// <summary>
    /// Static so it can fill both the local list built during a run and the bound collection in the
    /// catch path.
    /// </summary>
    private static void Add(ICollection<PreparationCheckItem> target, CheckState state, string title, string detail)
        => target.Add(new PreparationCheckItem(state, title, detail));

    /// <summary>
    /// Uses the unit number, or "ID 7" style text when the number is blank.
    /// </summary>
    private string UnitLabel(JObject unit)
    {
        var number = Text(unit, "unit_number");
        return string.IsNullOrWhiteSpace(number) ? $"ID {Integer(unit, "id")}" : number;
    }

    /// <summary>
    /// Shows at most six labels: eight labels give "a, b, c, d, e, f (+2)".
    /// </summary>
    private static string JoinLabels(IReadOnlyList<string> labels)
        => labels.Count > 6 ? $"{string.Join(", ", labels.Take(6))} (+{labels.Count - 6})" : string.Join(", ", labels);

    /// <summary>
    /// Missing or null fields read as 0, false or an empty string, so the checks treat them like
    /// absent data instead of throwing.
    /// </summary>
    private static int Integer(JObject row, string name) => row.Value<int?>(name) ?? 0;
    private static decimal Decimal(JObject row, string name) => row.Value<decimal?>(name) ?? 0m;
    private static bool Boolean(JObject row, string name) => row.Value<bool?>(name) ?? (row.Value<int?>(name) ?? 0) == 1;
    private static string Text(JObject row, string name) => row.Value<string>(name) ?? string.Empty;
    /// <summary>
    /// Every visible text passes a Macedonian and an English form to the localization service,
    /// which picks the one to show.
    /// </summary>
    private string T(string mk, string en) => _localization.Translate(mk, en);
    private string F(string mk, string en, params object[] args) => _localization.Format(mk, en, args);

    private async void RefreshButton_Click(object sender, RoutedEventArgs e) => await RefreshAsync();

    /// <summary>
    /// XamlRoot is null until the window is in a live tree; the Loaded handler runs the first check
    /// instead.
    /// </summary>
    private async void PeriodBox_ValueChanged(NumberBox sender, NumberBoxValueChangedEventArgs args)
    {
        if (WindowRoot?.XamlRoot != null) await RefreshAsync();
    }

    private void CloseButton_Click(object sender, RoutedEventArgs e) => Close();

    private void ContinueButton_Click(object sender, RoutedEventArgs e)
    {
        // Checked again because the month or year may have been cleared after the last run enabled
        // the button.
        if (!_ready || double.IsNaN(MonthBox.Value) || double.IsNaN(YearBox.Value)) return;
        PreparationAccepted?.Invoke(this, new InvoicePreparationAcceptedEventArgs(
            checked((int)YearBox.Value), checked((int)MonthBox.Value)));
        Close();
    }

    /// <summary>
    /// The check rows were built in the previous language, so a full rerun is needed after the
    /// static texts are reapplied.
    /// </summary>
    private async void AppTitleBar_LanguageChanged(object? sender, TranslateX.LanguageX language)
    {
        _localization.SetLanguage(language);
        ApplyLanguage();
        await RefreshAsync();
    }
}
