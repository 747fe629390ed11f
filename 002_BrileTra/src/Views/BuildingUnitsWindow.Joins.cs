using BrileTra.Models;
using BrileTra.Services;
using System.Globalization;

namespace BrileTra.Views;

/// <summary>
/// The names the registry window's parts call under another name than the one their definition
/// carries (ShowUnitEditorAsync → EditUnitAsync, ShowHolderCorrectionAsync →
/// CorrectInvoiceHolderAsync, SelectTenantForLeaseAsync → SelectTenantAsync), the small dialog
/// helpers of the first party and holder dialogs (BuildingUnitsWindow.PartyDialogs.cs), and the state of the
/// party removal, the unit editor's checks and the holder correction.
/// </summary>
public sealed partial class BuildingUnitsWindow
{
    /// <summary>Text colour of validation messages in the first party and holder dialogs.</summary>
    private Brush CriticalRed => ThemePalette.Brush(WindowRoot, "VelriMexErrorBrush");

    /// <summary>
    /// The buttons the first party dialog disables while it saves: adding a person and refreshing,
    /// the two commands that would start another change of the same unit.
    /// </summary>
    private Button okButton => AddPartyButton;
    private Button backButton => RefreshButton;

    private Task<BuildingUnitRecord?> ShowUnitEditorAsync(BuildingUnitRecord? unit = null, BuildingFloorRecord? draftFloor = null, int? draftEntranceId = null)
        => EditUnitAsync(unit, draftEntranceId, draftFloor);

    private Task ShowHolderCorrectionAsync(int unitId) => CorrectInvoiceHolderAsync(unitId);

    private Task<BuildingUnitPartyRecord?> SelectTenantForLeaseAsync(BuildingUnitRecord unit) => SelectTenantAsync(unit);

    private Task<bool> ConfirmHistoricalRoleChangeAsync() => ConfirmAsync(T(
        "Улогата на сопственикот се менува. Досегашниот запис ќе остане во историјата, а лицето продолжува со новата улога од избраниот датум. Да продолжам?",
        "The owner's role changes. The current record stays in history and the person continues in the new role from the chosen date. Continue?"));

    /// <summary>The entrance of the unit an accessory part belongs to.</summary>
    private BuildingEntranceRecord? ParentEntranceForUnit(int unitId)
        => _registry.Units.FirstOrDefault(unit => unit.ID == unitId)?.EntranceID is int entranceId
            ? _entrances.FirstOrDefault(entrance => entrance.ID == entranceId)
            : null;

    private static void SelectByTag(ComboBox box, string? tag)
        => box.SelectedItem = box.Items.OfType<ComboBoxItem>().FirstOrDefault(item => string.Equals(item.Tag as string, tag, StringComparison.Ordinal))
                              ?? box.Items.OfType<ComboBoxItem>().FirstOrDefault();

    private static string Blank(string? value, string fallback) => string.IsNullOrWhiteSpace(value) ? fallback : value;

    /// <summary>A stored date (or date text) for a date picker; false when there is none.</summary>
    private static bool TryParseDate(object? value, out DateTimeOffset date)
    {
        switch (value)
        {
            case DateTime day:
                date = new DateTimeOffset(day.Date);
                return true;
            case DateTimeOffset offset:
                date = offset;
                return true;
            case string text when DateTime.TryParse(text, CultureInfo.InvariantCulture, DateTimeStyles.None, out var parsed):
                date = new DateTimeOffset(parsed.Date);
                return true;
            default:
                date = default;
                return false;
        }
    }

    private ContentDialog NewDialog(string title, StackPanel panel, string primaryText) => new()
    {
        XamlRoot = WindowRoot.XamlRoot,
        Title = title,
        Content = new ScrollViewer { Content = panel, MaxHeight = 640, HorizontalScrollBarVisibility = ScrollBarVisibility.Disabled },
        PrimaryButtonText = primaryText,
        CloseButtonText = T("Откажи", "Cancel"),
        DefaultButton = ContentDialogButton.Primary
    };

    private async Task<ContentDialogResult> ShowDialogAsync(ContentDialog dialog)
    {
        dialog.XamlRoot ??= WindowRoot.XamlRoot;
        return await dialog.ShowAsync();
    }

    private async void ShowErrorDialog(string title, string message)
    {
        try
        {
            await new ContentDialog { XamlRoot = WindowRoot.XamlRoot, Title = title, Content = message, CloseButtonText = T("Затвори", "Close") }.ShowAsync();
        }
        catch (Exception)
        {
            // Another dialog is open: the message goes to the message bar instead.
            ShowError(title + ": " + message);
        }
    }

    /// <summary>
    /// The first holder dialog's lease step: the lease editor opens for the lease's tenant, and
    /// what it returns is written into the lease before the caller's save runs.
    /// </summary>
    private async void ShowLeaseDialog(BuildingUnitRecord unit, BuildingUnitLeaseRecord lease, Func<Task> save)
    {
        var tenant = unit.Parties.FirstOrDefault(party => party.ID == lease.TenantPartyID);
        if (tenant is null)
        {
            ShowError(T("Закупецот поврзан со договорот не е пронајден.", "The tenant linked to this agreement was not found."));
            return;
        }
        var edited = await ShowLeaseEditorAsync(tenant, lease.ID > 0 ? lease : null);
        if (edited is null) return;
        lease.ContractNumber = edited.ContractNumber;
        lease.StartDate = edited.StartDate;
        lease.EndDate = edited.EndDate;
        lease.DocumentReference = edited.DocumentReference;
        lease.Note = edited.Note;
        lease.MunicipalSubmissionStatus = edited.MunicipalSubmissionStatus;
        lease.MunicipalSubmissionDate = edited.MunicipalSubmissionDate;
        lease.MunicipalSubmissionReference = edited.MunicipalSubmissionReference;
        await ExecuteMutationAsync(save);
    }

    // ---- party removal, unit editor checks, holder correction ------------------------------

    /// <summary>The party removal's state (RemovePartyAsync): the window, the party and its unit.</summary>
    private sealed partial class PartyRemoval
    {
        public BuildingUnitsWindow window = null!;
        public BuildingUnitPartyListItem item = null!;
        public int unitId;
    }

    /// <summary>The unit editor's checks: toNumberedUnit ranks a unit by floor and number for the numbering check.</summary>
    private sealed partial class UnitEditorChecks
    {
        public Func<BuildingUnitRecord, NumberedUnit>? toNumberedUnit;
    }

    /// <summary>The unit editor's checks that need no state: a ticked box, a floor from the ground up, a unit's floor and position.</summary>
    private sealed class StatelessUnitChecks
    {
        public static readonly StatelessUnitChecks Instance = new();
        public static Func<CheckBox, bool>? isTickedFilter;
        public static Func<NumberedUnit, bool>? fromGroundUpFilter;
        public static Func<NumberedUnit, int>? floorKey;
        public static Func<NumberedUnit, int?>? positionKey;

        internal bool IsTicked(CheckBox check) => check.IsChecked == true;
        /// <summary>Only floors from the ground up take part in the numbering order, as in the deficiency audit.</summary>
        internal bool IsFromGroundUp(NumberedUnit item) => item.Floor >= 0;
        internal int FloorOf(NumberedUnit item) => item.Floor;
        internal int? PositionOf(NumberedUnit item) => item.Unit.PositionFromLeft;
    }

    /// <summary>The holder correction's session: the unit and the person chosen in the previous round.</summary>
    private sealed class HolderCorrectionSession
    {
        public int unitId;
        public BuildingUnitsWindow window = null!;
        public int? selectedPartyId;

        internal bool IsCorrectedUnit(BuildingUnitRecord unit) => unit.ID == unitId;
    }

    /// <summary>One round of the holder correction dialog: its controls, what it checks and its save.</summary>
    private sealed class HolderCorrectionRound
    {
        public HolderCorrectionSession session = null!;
        public BuildingUnitRecord? unit;
        public DateTime? periodEnd;
        public DateTime checkDate;
        public ComboBox people = null!;
        public BuildingUnitInvoiceHolderRecord? existingHolder;
        public BuildingUnitPartyRecord? personAtOpen;
        public CalendarDatePicker from = null!;
        public TextBlock instructions = null!;
        public TextBlock errors = null!;
        public StackPanel actions = null!;
        public ContentDialog dialog = null!;
        public string? action;
        public bool saved;

        private BuildingUnitsWindow Window => session.window;

        /// <summary>The holder valid on the checked date.</summary>
        internal bool IsHolderOnCheckDate(BuildingUnitInvoiceHolderRecord holder) => !holder.IsArchived && CoversDate(holder.ValidFrom, holder.ValidTo, checkDate);

        /// <summary>The person to preselect: the previous round's choice, else the holder.</summary>
        internal bool IsPreselectedPerson(ComboBoxItem item) => item.Tag is BuildingUnitPartyRecord party && party.ID == (session.selectedPartyId ?? existingHolder?.PartyID);

        internal BuildingUnitPartyRecord? SelectedPerson() => (people.SelectedItem as ComboBoxItem)?.Tag as BuildingUnitPartyRecord;

        /// <summary>The holder period of the person selected when the round opened.</summary>
        internal bool IsHolderOfPersonAtOpen(BuildingUnitInvoiceHolderRecord holder)
            => !holder.IsArchived && holder.PartyID == personAtOpen?.ID && CoversDate(holder.ValidFrom, holder.ValidTo, checkDate);

        private void AddAction(string text, string code)
        {
            var button = new Button { Content = text, HorizontalAlignment = HorizontalAlignment.Stretch };
            // Only one ContentDialog can be open: the action is recorded and the dialog closes; the
            // correction loop opens the editor and then this dialog again.
            button.Click += (_, _) => { action = code; dialog.Hide(); };
            actions.Children.Add(button);
        }

        /// <summary>Lists what still stands in the way of the change and offers the editor that fixes it.</summary>
        internal void RefreshMissing()
        {
            actions.Children.Clear();
            var unit = this.unit!;
            var person = SelectedPerson();
            DateTime? start = from.Date?.Date;
            var missing = new List<string>();
            if (person == null)
            {
                missing.Add(Window.T("Прво внесете сопственик или закупец.", "First add an owner or tenant."));
                AddAction(Window.T("Додај сопственик / лице", "Add owner / person"), "owner");
            }
            if (start == null || start > DateTime.Today || (periodEnd != null && start > periodEnd))
                missing.Add(Window.T(
                    "Изберете вистински почетен датум, најдоцна до крајот на месецот што го фактурирате.",
                    "Select the actual start date, no later than the end of the billing month."));
            if (person != null && (start == null || !CoversDate(person.ValidFrom, person.ValidTo, start.Value) || !CoversDate(person.ValidFrom, person.ValidTo, checkDate)))
            {
                missing.Add(Window.T(
                    "Важноста на лицето не го опфаќа избраниот период. Проверете го датумот „Важи од“.",
                    "The person's validity does not cover the selected period. Check Valid from."));
                AddAction(Window.T("Исправи важност на лицето: ", "Correct person validity: ") + person.DisplayName, "person");
            }
            if (person?.Role == "tenant" && (start == null || !unit.Leases.Any(lease => !lease.IsArchived &&
                    lease.TenantPartyID == person.ID && CoversDate(lease.StartDate, lease.EndDate, start.Value) && CoversDate(lease.StartDate, lease.EndDate, checkDate))))
            {
                missing.Add(Window.T("За овој закупец недостига договор што важи за избраниот период.", "This tenant needs a lease valid for the selected period."));
                AddAction(Window.T("Внеси / измени закуп за: ", "Add / edit lease for: ") + person.DisplayName, "lease");
            }
            if (person != null && person.Role != "owner" && !unit.Parties.Any(owner => !owner.IsArchived && owner.Role == "owner" && CoversDate(owner.ValidFrom, owner.ValidTo, checkDate)))
            {
                missing.Add(Window.T("За станот недостига сопственик-должник за месецот.", "The unit needs an owner debtor for the month."));
                var activeOwner = unit.Parties.FirstOrDefault(candidate => !candidate.IsArchived && candidate.Role == "owner");
                if (activeOwner == null)
                    AddAction(Window.T("Додај сопственик на станот", "Add the unit owner"), "owner");
                else
                    AddAction(Window.T("Исправи важност на сопственикот: ", "Correct owner validity: ") + activeOwner.DisplayName, "owner_period");
            }
            instructions.Text = missing.Count == 0
                ? Window.T("Податоците се подготвени. Кликнете „Постави носител“.", "The information is ready. Choose Set holder.")
                : Window.T("Што треба да завршите:", "What needs completing:") + "\n• " + string.Join("\n• ", missing);
            dialog.IsPrimaryButtonEnabled = missing.Count == 0;
        }

        internal void OnPersonChanged(object sender, SelectionChangedEventArgs e) { errors.Text = ""; RefreshMissing(); }

        internal void OnDateChanged(CalendarDatePicker sender, CalendarDatePickerDateChangedEventArgs e) { errors.Text = ""; RefreshMissing(); }

        internal void OnOpened(ContentDialog sender, ContentDialogOpenedEventArgs e) => HousingCorrectionFocus.Focus(people.Items.Count == 1 ? from : people);

        /// <summary>Validates the change with the registry service and stores it; the dialog stays open on failure.</summary>
        internal async void OnSaveClick(ContentDialog sender, ContentDialogButtonClickEventArgs args)
        {
            args.Cancel = true;
            var person = SelectedPerson();
            if (person == null || from.Date == null || unit == null) return;
            var deferral = args.GetDeferral();
            Window.SetBusy(true);
            dialog.IsPrimaryButtonEnabled = false;
            people.IsEnabled = from.IsEnabled = false;
            try
            {
                await Window._service.ValidateInvoiceHolderChangeAsync(Window._building.ID, unit, person, from.Date.Value.Date);
                await Window._service.SetInvoiceHolderAsync(Window._building.ID, unit, person, default, from.Date.Value.Date);
                saved = true;
                args.Cancel = false;
            }
            catch (Exception error)
            {
                errors.Text = error.GetBaseException().Message;
                HousingCorrectionFocus.Focus(from);
            }
            finally
            {
                Window.SetBusy(false);
                people.IsEnabled = from.IsEnabled = true;
                if (!saved) RefreshMissing();
                deferral.Complete();
            }
        }
    }

    /// <summary>The lease step of the holder correction: the tenant whose lease is edited.</summary>
    private sealed class LeaseCorrection
    {
        public HolderCorrectionRound round = null!;
        public BuildingUnitPartyRecord? tenant;

        internal bool IsTenantLease(BuildingUnitLeaseRecord lease) => !lease.IsArchived && lease.TenantPartyID == tenant?.ID;
    }

    /// <summary>The lease save of the holder correction; a lease makes the unit rented.</summary>
    private sealed class LeaseCorrectionSave
    {
        public LeaseCorrection correction = null!;
        public BuildingUnitLeaseRecord? lease;

        internal async Task SaveAsync()
        {
            var window = correction.round.session.window;
            var unit = correction.round.unit!;
            lease!.UnitID = unit.ID;
            lease.TenantPartyID = correction.tenant!.ID;
            await window._service.SaveLeaseAsync(window._building.ID, lease);
            if (unit.UsageStatus != "rented")
            {
                unit.UsageStatus = "rented";
                await window._service.UpdateUnitAsync(unit);
            }
            await window.LoadRegistryAsync(unit.ID);
        }
    }
}
