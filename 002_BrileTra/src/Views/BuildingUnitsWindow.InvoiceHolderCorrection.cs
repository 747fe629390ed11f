/*
 * Runs the invoice-holder correction flow for one building unit as a loop of modal dialogs. Each
 * round rebuilds a HolderCorrectionRound from the current registry data, shows the dialog, and
 * then reads what the user did. A save ends the loop, and a plain close also ends it. A requested
 * correction opens the party or lease editor and then reopens the dialog. The
 * HolderCorrectionSession object outlives the rounds and carries the unit id and the last selected
 * party. The _holderCorrectionOpen flag keeps a second flow from starting while one is active.
 */
namespace BrileTra.Views;

public sealed partial class BuildingUnitsWindow : Microsoft.UI.Xaml.Window
{
    private async System.Threading.Tasks.Task CorrectInvoiceHolderAsync(int unitId)
    {
        BrileTra.Views.BuildingUnitsWindow.HolderCorrectionSession session = new BrileTra.Views.BuildingUnitsWindow.HolderCorrectionSession();
        session.unitId = unitId;
        session.window = this;
        // A second call made while a flow is open or after the window closed returns at once,
        // before the flag is set, so it never clears the running flow's flag.
        if (_holderCorrectionOpen || _isClosed)
            return;
        _holderCorrectionOpen = true;
        session.selectedPartyId = null;
        System.Nullable<System.DateTime> chosenFrom = null;

        try
        {
            // Each pass rebuilds every control and re-reads the unit, so the dialog reflects edits
            // made in the previous pass.
            while (!_isClosed)
            {
                BrileTra.Views.BuildingUnitsWindow.HolderCorrectionRound round = new BrileTra.Views.BuildingUnitsWindow.HolderCorrectionRound();
                round.session = session;
                // SingleOrDefault throws if more than one unit matches. If the unit is no longer
                // in the registry, the flow ends silently.
                round.unit = System.Linq.Enumerable.SingleOrDefault(_registry.Units, new System.Func<BrileTra.Models.BuildingUnitRecord, bool>(session.IsCorrectedUnit));
                if (round.unit == null)
                    return;
                SelectUnitById(session.unitId);

                // With a billing period the check date is the last day of that month. For example,
                // 2024-03-01 becomes 2024-04-01 and then 2024-03-31. Without a period the check
                // date is today.
                round.periodEnd = _holderBillingPeriod.HasValue
                    ? _holderBillingPeriod.Value.AddMonths(1).AddDays(-1.0).Date
                    : (System.DateTime?)null;
                round.checkDate = round.periodEnd ?? System.DateTime.Today;

                round.people = new Microsoft.UI.Xaml.Controls.ComboBox()
                {
                    Header = T(
                    "1. Кој ќе ја добива фактурата?",
                    "1. Who will receive the invoice?"),
                    HorizontalAlignment = Microsoft.UI.Xaml.HorizontalAlignment.Stretch
                };
                // Only non-archived owners and tenants are offered. If there are none, the combo
                // stays empty and the selected person is null.
                foreach (BrileTra.Models.BuildingUnitPartyRecord person in System.Linq.Enumerable.Where(round.unit.Parties, (BrileTra.Models.BuildingUnitPartyRecord candidate) =>
                    !candidate.IsArchived && (candidate.Role == "owner" || candidate.Role == "tenant")))
                {
                    round.people.Items.Add(new Microsoft.UI.Xaml.Controls.ComboBoxItem()
                    {
                        Tag = person,
                        Content = person.DisplayName + " · " + (person.Role == "tenant" ? T(
                        "Закупец",
                        "Tenant") : T(
                        "Сопственик",
                        "Owner"))
                    });
                }

                round.existingHolder = System.Linq.Enumerable.FirstOrDefault(round.unit.InvoiceHolders, new System.Func<BrileTra.Models.BuildingUnitInvoiceHolderRecord, bool>(round.IsHolderOnCheckDate));
                // Falls back to the first item when no item matches the preselection rule. This
                // gives null when the list is empty.
                round.people.SelectedItem = System.Linq.Enumerable.FirstOrDefault(System.Linq.Enumerable.OfType<Microsoft.UI.Xaml.Controls.ComboBoxItem>(round.people.Items), new System.Func<Microsoft.UI.Xaml.Controls.ComboBoxItem, bool>(round.IsPreselectedPerson)) ?? System.Linq.Enumerable.FirstOrDefault(round.people.Items);
                // Captures the person selected before any user change. The default start date and
                // currentHolder are derived from it.
                round.personAtOpen = round.SelectedPerson();
                BrileTra.Models.BuildingUnitInvoiceHolderRecord currentHolder = System.Linq.Enumerable.FirstOrDefault(round.unit.InvoiceHolders, new System.Func<BrileTra.Models.BuildingUnitInvoiceHolderRecord, bool>(round.IsHolderOfPersonAtOpen));

                // Precedence: the date kept from an earlier round, then the current holder's
                // ValidFrom, then the person's ValidFrom, then today.
                round.from = DateBox(T(
                "2. Носител на фактури од",
                "2. Invoice holder from"), chosenFrom ?? currentHolder?.ValidFrom ?? round.personAtOpen?.ValidFrom ?? System.DateTime.Today);
                // Future start dates cannot be picked.
                round.from.MaxDate = System.DateTimeOffset.Now;
                round.instructions = new Microsoft.UI.Xaml.Controls.TextBlock()
                {
                    TextWrapping = Microsoft.UI.Xaml.TextWrapping.Wrap
                };
                round.errors = ValidationText();
                round.actions = new Microsoft.UI.Xaml.Controls.StackPanel()
                {
                    Spacing = 8.0
                };
                Microsoft.UI.Xaml.Controls.StackPanel d = new Microsoft.UI.Xaml.Controls.StackPanel()
                {
                    Spacing = 14.0,
                    MinWidth = 440.0,
                    MaxWidth = 640.0
                };
                d.Children.Add(LegalBasisPanel(T(
                "Носител за избраниот период",
                "Holder for the selected period"), T(
                "Членови 15 и 33: фактурата се поврзува со лицето што важи за пресметковниот месец. Изборот подолу се зачувува само со „Постави носител“.",
                "Articles 15 and 33: the invoice is linked to the person valid for the billing month. The selection below is saved only with Set holder.")));
                // The billing month is shown only when a period is set. It is formatted in the
                // server language culture rather than the UI one.
                if (_holderBillingPeriod.HasValue)
                {
                    d.Children.Add(new Microsoft.UI.Xaml.Controls.TextBlock()
                    {
                        Text = T(
                        "Фактурирање за: ",
                        "Billing for: ") + _holderBillingPeriod.Value.ToString("MMMM yyyy", System.Globalization.CultureInfo.GetCultureInfo(_localization.ServerLanguageCode)),
                        FontWeight = Microsoft.UI.Text.FontWeights.SemiBold
                    });
                }

                d.Children.Add(round.people);
                d.Children.Add(round.from);
                d.Children.Add(round.instructions);
                d.Children.Add(round.actions);
                d.Children.Add(round.errors);

                round.dialog = new Microsoft.UI.Xaml.Controls.ContentDialog()
                {
                    XamlRoot = WindowRoot.XamlRoot,
                    Title = T(
                    "Постави носител на фактура",
                    "Set invoice holder") + " · " + round.unit.UnitNumber,
                    PrimaryButtonText = T(
                    "Постави носител",
                    "Set holder"),
                    CloseButtonText = T(
                    "Затвори",
                    "Close"),
                    Content = new Microsoft.UI.Xaml.Controls.ScrollViewer()
                    {
                        Content = d,
                        MaxHeight = 570.0,
                        HorizontalScrollBarVisibility = Microsoft.UI.Xaml.Controls.ScrollBarVisibility.Disabled
                    }
                };

                // Both outcome fields are reset before the handlers are attached. After the dialog
                // closes, they are the only signal of what happened.
                round.action = null;
                round.saved = false;
                round.people.SelectionChanged += new Microsoft.UI.Xaml.Controls.SelectionChangedEventHandler(round.OnPersonChanged);
                round.from.DateChanged += new Windows.Foundation.TypedEventHandler<Microsoft.UI.Xaml.Controls.CalendarDatePicker, Microsoft.UI.Xaml.Controls.CalendarDatePickerDateChangedEventArgs>(round.OnDateChanged);
                // Runs once before the dialog opens so the instructions and actions match the
                // initial selection.
                round.RefreshMissing();
                round.dialog.Opened += new Windows.Foundation.TypedEventHandler<Microsoft.UI.Xaml.Controls.ContentDialog, Microsoft.UI.Xaml.Controls.ContentDialogOpenedEventArgs>(round.OnOpened);
                round.dialog.PrimaryButtonClick += new Windows.Foundation.TypedEventHandler<Microsoft.UI.Xaml.Controls.ContentDialog, Microsoft.UI.Xaml.Controls.ContentDialogButtonClickEventArgs>(round.OnSaveClick);

                await round.dialog.ShowAsync();

                // The choice and date are kept even when nothing was saved, so the next round
                // reopens with the same person and start date.
                session.selectedPartyId = round.SelectedPerson()?.ID;
                chosenFrom = round.from.Date?.Date;

                if (round.saved)
                {
                    // After a successful save, the registry is reloaded with this unit before the
                    // status message is shown. The flow then ends.
                    await LoadRegistryAsync(session.unitId);
                    SetStatus(T(
                    "Носителот на фактури е зачуван: ",
                    "Invoice holder saved: ") + round.SelectedPerson()?.DisplayName);
                    return;
                }

                // No save and no requested correction means the user simply closed the dialog.
                if (round.action == null)
                    return;

                string t = round.action;
                if (t == "person" || t == "owner" || t == "owner_period")
                {
                    // An "owner" correction focuses the editor's name field. "person" and
                    // "owner_period" focus the valid-from field.
                    _editorCorrectionField = round.action == "owner" ? "name" : "valid_from";
                    // "person" edits the selected party, and "owner_period" edits the first
                    // non-archived owner. "owner" passes null.
                    BrileTra.Models.BuildingUnitPartyRecord u = round.action == "person" ? round.SelectedPerson() : round.action == "owner_period" ? System.Linq.Enumerable.FirstOrDefault(round.unit.Parties, (BrileTra.Models.BuildingUnitPartyRecord candidate) =>
                    {
                        return !candidate.IsArchived && candidate.Role == "owner";
                    }
                    ) : null;

                    try
                    {
                        await EditPartyAsync(u);
                    }
                    finally
                    {
                        // Cleared in finally so a failed or cancelled edit does not leave the
                        // field focus set for later editor calls.
                        _editorCorrectionField = null;
                    }
                }
                else if (round.action == "lease")
                {
                    BrileTra.Views.BuildingUnitsWindow.LeaseCorrection leaseScope = new BrileTra.Views.BuildingUnitsWindow.LeaseCorrection();
                    leaseScope.round = round;
                    leaseScope.tenant = round.SelectedPerson();
                    // With no selected tenant, nothing is edited and the loop simply reopens the
                    // dialog.
                    if (leaseScope.tenant != null)
                    {
                        BrileTra.Views.BuildingUnitsWindow.LeaseCorrectionSave mutation = new BrileTra.Views.BuildingUnitsWindow.LeaseCorrectionSave();
                        mutation.correction = leaseScope;

                        // Picks the tenant's lease with the latest StartDate. It is null when the
                        // tenant has none, which hands the editor no existing lease.
                        BrileTra.Models.BuildingUnitLeaseRecord x = System.Linq.Enumerable.FirstOrDefault(System.Linq.Enumerable.OrderByDescending(System.Linq.Enumerable.Where(round.unit.Leases, new System.Func<BrileTra.Models.BuildingUnitLeaseRecord, bool>(leaseScope.IsTenantLease)), (BrileTra.Models.BuildingUnitLeaseRecord lease) =>
                        {
                            return lease.StartDate;
                        }
                        ));

                        mutation.lease = await ShowLeaseEditorAsync(leaseScope.tenant, x);
                        // A null editor result means the edit was cancelled. Only a returned lease
                        // is saved, and it is saved through the shared mutation runner.
                        if (mutation.lease != null)
                            await ExecuteMutationAsync(new System.Func<System.Threading.Tasks.Task>(mutation.SaveAsync));
                    }
                }
            }
        }
        finally
        {
            // Always released, including on early returns and exceptions, so the flow can be
            // started again.
            _holderCorrectionOpen = false;
        }
    }
}
