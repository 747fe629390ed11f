/*
 * Validates the lease editor dialog and saves edits to the parties of a building unit.
 * `LeaseEditorContext` reads its input boxes, re-runs its registered indicator actions on every
 * edit and checks the form when the primary button is clicked. The check runs in order: required
 * fields, end not before start, no overlap with the unit's other leases, and at least one lease
 * active today for an invoice-holding tenant. The first failure cancels the close and focuses the
 * offending field. Small helper classes carry the state that the LINQ predicates need.
 * `PartySaveContext.SaveAsync` writes a party, its related leases and its invoice-holder status in
 * a fixed sequence, then reloads the registry.
 */
using BrileTra.Services;
using Microsoft.UI;
using Microsoft.UI.Xaml;
using Microsoft.UI.Xaml.Automation;
using Microsoft.UI.Xaml.Controls;
using Microsoft.UI.Xaml.Controls.Primitives;
using Microsoft.UI.Xaml.Documents;
using Microsoft.UI.Xaml.Input;
using Microsoft.UI.Xaml.Markup;
using Microsoft.UI.Xaml.Media;
using Newtonsoft.Json.Linq;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Runtime.CompilerServices;
using System.Runtime.InteropServices;
using System.Threading;
using System.Threading.Tasks;
using Windows.ApplicationModel.DataTransfer;
using Windows.Foundation;
using Windows.Graphics.Imaging;
using Windows.Storage;
using Windows.Storage.Pickers;
using Windows.Storage.Streams;
// ReSharper disable UnusedParameter.Local
// ReSharper disable CheckNamespace
namespace BrileTra.Views
{
    public sealed partial class BuildingUnitsWindow : Window
    {
        private sealed partial class LeaseEditorContext
        {
            internal bool IsSubmitted()
            {
                // Only the exact code "submitted" counts, compared ordinally and case-sensitively;
                // that alone makes the submission date and municipal reference required.
                return SelectedCode(this.municipalStatusBox, "pending") == "submitted";
            }

            internal bool HasContractNumber()
            {
                // Whitespace-only input counts as missing, the same test `OnPrimaryButtonClick`
                // uses for the contract number.
                return !string.IsNullOrWhiteSpace(this.contractNumberBox.Text);
            }

            internal bool HasLeaseStart()
            {
                return this.leaseStartBox.Date.HasValue;
            }

            internal bool HasMunicipalDate()
            {
                return this.municipalDateBox.Date.HasValue;
            }

            internal bool HasMunicipalReference()
            {
                return !string.IsNullOrWhiteSpace(this.municipalReferenceBox.Text);
            }

            internal void RefreshIndicators()
            {
                // Runs the actions in list order; with an empty list nothing is updated.
                foreach (Action action in this.indicators)
                {
                    action();
                }
            }

            internal void OnTextChanged(object sender, TextChangedEventArgs e)
            {
                // The handlers ignore their arguments and refresh every indicator, because a
                // status change can switch other fields between required and optional.
                this.RefreshIndicators();
            }

            internal void OnLeaseDateChanged(CalendarDatePicker sender, CalendarDatePickerDateChangedEventArgs e)
            {
                this.RefreshIndicators();
            }

            internal void OnMunicipalDateChanged(CalendarDatePicker sender, CalendarDatePickerDateChangedEventArgs e)
            {
                this.RefreshIndicators();
            }

            internal void OnStatusChanged(object sender, SelectionChangedEventArgs e)
            {
                this.RefreshIndicators();
            }

            internal void UpdateReferenceStatus()
            {
                // A missing document reference only changes this status line;
                // `OnPrimaryButtonClick` never checks `documentReferenceBox`, so saving is not
                // blocked.
                bool referenceMissing = string.IsNullOrWhiteSpace(this.documentReferenceBox.Text);
                this.referenceStatus.Text = (referenceMissing ? this.window.T("Недостига поврзан документ/архивски број. Ќе остане во недостатоците; закупот може да се зачува и да се користи за фактурирање.", "The linked document/archive reference is missing. It remains a deficiency; the lease can be saved and used for billing.") : this.window.T("Поврзаниот документ/архивски број е внесен.", "The linked document/archive reference is entered."));
                this.referenceStatus.Foreground = ThemePalette.Brush(this.window.WindowRoot, referenceMissing ? "VelriMexErrorBrush" : "VelriMexSuccessBrush");
            }

            internal void OnDocumentReferenceChanged(object sender, TextChangedEventArgs e)
            {
                this.UpdateReferenceStatus();
            }

            internal void ShowValidationError(ContentDialogButtonClickEventArgs args, Control field, string message)
            {
                this.validationText.Text = message;
                this.validationPanel.Visibility = Visibility.Visible;
                // Setting `Cancel` keeps the dialog open so the user can correct the field that
                // gets focus next.
                args.Cancel = true;
                HousingCorrectionFocus.Focus(field);
            }

            internal void OnPrimaryButtonClick(ContentDialog sender, ContentDialogButtonClickEventArgs args)
            {
                // Holds this context and the proposed period so that `Overlaps` can be used as a
                // LINQ predicate.
                OverlapCheck overlap = new OverlapCheck();
                overlap.context = this;
                // Clears any earlier message before re-validating, so a corrected form does not
                // still show an old error.
                this.validationText.Text = string.Empty;
                this.validationPanel.Visibility = Visibility.Collapsed;
                this.RefreshIndicators();
                // Collects missing fields in form order; the first one gets focus and all of them
                // are listed in the message.
                List<ValueTuple<Control, string>> list = new List<ValueTuple<Control, string>>();
                if (string.IsNullOrWhiteSpace(this.contractNumberBox.Text))
                {
                    list.Add(new ValueTuple<Control, string>(this.contractNumberBox, this.window.T("Број на договор за закуп", "Lease agreement number")));
                }
                DateTimeOffset? date = this.leaseStartBox.Date;
                if (date == null)
                {
                    list.Add(new ValueTuple<Control, string>(this.leaseStartBox, this.window.T("Почеток на закуп", "Lease start")));
                }
                // The submission date and municipal reference are required only while the status
                // is submitted.
                bool submitted = this.IsSubmitted();
                if (submitted)
                {
                    date = this.municipalDateBox.Date;
                    if (date == null)
                    {
                        list.Add(new ValueTuple<Control, string>(this.municipalDateBox, this.window.T("Датум на доставување", "Submission date")));
                    }
                    if (string.IsNullOrWhiteSpace(this.municipalReferenceBox.Text))
                    {
                        list.Add(new ValueTuple<Control, string>(this.municipalReferenceBox, this.window.T("Општинска/архивска референца", "Municipal/archive reference")));
                    }
                }
                if (list.Count > 0)
                {
                    // For example, with the contract number and lease start both empty, the
                    // message lists both labels as bullet lines under the heading, and focus goes
                    // to the contract number box.
                    this.ShowValidationError(args, list[0].Item1, this.window.T("Пополнете ги задолжителните полиња:", "Complete the required fields:") + "\n• " + string.Join("\n• ", from item in list
                    select item.Item2));
                }
                else
                {
                    // Reached only when every required field is filled, so the lease start is
                    // known to have a value from here on.
                    date = this.leaseEndBox.Date;
                    if (date.HasValue)
                    {
                        date = this.leaseEndBox.Date;
                        DateTimeOffset? date2 = this.leaseStartBox.Date;
                        bool bothDates = date.HasValue & date2.HasValue;
                        // Compares full `DateTimeOffset` values, so an end on the same instant as
                        // the start is accepted.
                        if (bothDates && date.GetValueOrDefault() < date2.GetValueOrDefault())
                        {
                            this.ShowValidationError(args, this.leaseEndBox, this.window.T("Крајот на закупот не може да биде пред почетокот.", "The lease end cannot precede its start."));
                            return;
                        }
                    }
                    date = this.leaseStartBox.Date;
                    // `.Value` cannot fail here because a missing start would have been reported
                    // above; `.Date` drops the time part so periods compare by whole days.
                    overlap.proposedStart = date.Value.Date;
                    date = this.leaseEndBox.Date;
                    // A lease without an end is treated as open until `DateTime.MaxValue.Date`, so
                    // it overlaps every later period.
                    overlap.proposedEnd = ((date != null) ? date.GetValueOrDefault().Date : DateTime.MaxValue.Date);
                    BrileTra.Models.BuildingUnitRecord? selectedUnit = this.window._selectedUnit;
                    IEnumerable<BrileTra.Models.BuildingUnitLeaseRecord>? source = selectedUnit != null ? selectedUnit.Leases.AsEnumerable<BrileTra.Models.BuildingUnitLeaseRecord>() : null;
                    // With no selected unit the sequence is empty, so no overlap is found and no
                    // other lease counts as active today.
                    if (source == null)
                    {
                        IEnumerable<BrileTra.Models.BuildingUnitLeaseRecord> enumerable = Enumerable.Empty<BrileTra.Models.BuildingUnitLeaseRecord>();
                        source = enumerable;
                    }
                    IEnumerable<BrileTra.Models.BuildingUnitLeaseRecord> leases = source;
                    // Sorts by start date with undated leases first (`MinValue`), so the earliest
                    // conflicts are the ones shown.
                    List<BrileTra.Models.BuildingUnitLeaseRecord> overlapping = (from existing in leases
                    where overlap.Overlaps(existing)
                    orderby existing.StartDate ?? DateTime.MinValue
                    select existing).ToList<BrileTra.Models.BuildingUnitLeaseRecord>();
                    if (overlapping.Count > 0)
                    {
                        // Lists at most three conflicts; the method-group delegate is cached in
                        // `describeLease` so it is created only once per context.
                        IEnumerable<string> values = overlapping.Take(3).Select(this.describeLease ?? (this.describeLease = this.DescribeLease));
                        this.ShowValidationError(args, this.leaseStartBox, this.window.T("Периодот се преклопува со постоечки договор:", "The period overlaps an existing lease:") + Environment.NewLine + string.Join(Environment.NewLine, values));
                    }
                    else
                    {
                        // Inclusive on both ends. For example, a lease starting tomorrow with no
                        // end has `coversToday` false.
                        bool coversToday = overlap.proposedStart <= DateTime.Today && overlap.proposedEnd >= DateTime.Today;
                        bool otherLeaseActiveToday = leases.Any(this.activeTodayFilter ?? (this.activeTodayFilter = this.IsActiveTodayForTenant));
                        // An invoice holder needs this lease or another of their leases to be
                        // active today. Focus goes to the start box when the period begins in the
                        // future, otherwise to the end box because the period ended before today.
                        if (this.tenant.IsInvoiceHolder && !coversToday && !otherLeaseActiveToday)
                        {
                            this.ShowValidationError(args, (overlap.proposedStart > DateTime.Today) ? this.leaseStartBox : this.leaseEndBox, this.window.T("Овој закупец е носител на фактури и мора да има барем еден договор активен на денешен датум.", "This tenant is the invoice holder and must have at least one lease active today."));
                        }
                    }
                }
            }

            /// <summary>
            /// Builds one bullet line for the overlap message, in the form "• contract — tenant
            /// (start – end)". Dates use the dd.MM.yyyy format, and a missing date or a blank or
            /// unknown tenant name is replaced by a fallback text.
            /// </summary>
            internal string DescribeLease(BrileTra.Models.BuildingUnitLeaseRecord existing)
            {
                TenantLookup lookup = new TenantLookup();
                lookup.existing = existing;
                BrileTra.Models.BuildingUnitRecord? selectedUnit = this.window._selectedUnit;
                // Matches the unit party whose ID equals the lease's `TenantPartyID`; if several
                // match, the first one is used.
                BrileTra.Models.BuildingUnitPartyRecord? buildingUnitPartyRecord = (selectedUnit != null) ? selectedUnit.Parties.FirstOrDefault(lookup.IsTenant) : null;
                string arg = string.IsNullOrWhiteSpace((buildingUnitPartyRecord != null) ? buildingUnitPartyRecord.DisplayName : null) ? this.window.T("Непознат закупец", "Unknown tenant") : buildingUnitPartyRecord!.DisplayName;
                DateTime? startDate = existing.StartDate;
                string startText = ((startDate != null) ? startDate.GetValueOrDefault().ToString("dd.MM.yyyy") : null) ?? this.window.T("без почеток", "no start date");
                startDate = existing.EndDate;
                string endText = ((startDate != null) ? startDate.GetValueOrDefault().ToString("dd.MM.yyyy") : null) ?? this.window.T("без крај", "no end date");
                return string.Format("• {0} — {1} ({2} – {3})", new object[]
                {
                    existing.ContractNumber,
                    arg,
                    startText,
                    endText
                });
            }

            internal bool IsActiveTodayForTenant(BrileTra.Models.BuildingUnitLeaseRecord existing)
            {
                // Skips archived leases and the lease being edited (same ID), and counts only
                // leases of the same tenant.
                if (!existing.IsArchived && existing.ID != this.lease.ID && existing.TenantPartyID == this.tenant.ID)
                {
                    // A lease without a start counts as already started, and one without an end
                    // counts as still running.
                    if (!existing.StartDate.HasValue || existing.StartDate.Value.Date <= DateTime.Today)
                    {
                        if (existing.EndDate.HasValue)
                        {
                            return existing.EndDate.Value.Date >= DateTime.Today;
                        }
                        return true;
                    }
                }
                return false;
            }
        }

        /// <summary>
        /// Marks one editor field as required or optional and colours its star by validity. Every
        /// public field, including `context`, must be set before `Refresh` runs, or it fails with a
        /// null reference.
        /// </summary>
        private sealed class RequiredFieldIndicator
        {
            
            #pragma warning disable 649
            public Func<bool> valid;
            #pragma warning restore 649
            
            #pragma warning disable 649
            public Func<bool> required;
            #pragma warning restore 649
            
            #pragma warning disable 649
            public Run star;
            #pragma warning restore 649
            
            #pragma warning disable 649
            public TextBlock header;
            #pragma warning restore 649
            
            #pragma warning disable 649
            public Control field;
            #pragma warning restore 649
            internal void Refresh()
            {
                bool isRequired = this.required();
                // A field that is not required shows no star, but the star's brush is still set
                // from `valid()`.
                this.star.Text = (isRequired ? " *" : "");
                this.star.Foreground = ThemePalette.Brush(this.context.window.WindowRoot, this.valid() ? "VelriMexSuccessBrush" : "VelriMexErrorBrush");
                // The same text goes into the header tooltip and the field's automation help text,
                // so mouse and screen-reader users get the same hint.
                string text = isRequired ? this.context.window.T("Задолжително поле", "Required field") : this.context.window.T("Незадолжително за избраниот статус", "Optional for the selected status");
                ToolTipService.SetToolTip(this.header, text);
                AutomationProperties.SetHelpText(this.field, text);
            }
            
            #pragma warning disable 649
            public LeaseEditorContext context;
            #pragma warning restore 649
        }

        /// <summary>
        /// Tests whether an existing lease shares at least one day with the proposed period, using
        /// inclusive bounds on both sides.
        /// </summary>
        private sealed class OverlapCheck
        {
            public DateTime proposedStart;
            public DateTime proposedEnd;
            
            #pragma warning disable 649
            public LeaseEditorContext context;
            #pragma warning restore 649
            internal bool Overlaps(BrileTra.Models.BuildingUnitLeaseRecord existing)
            {
                // Archived leases and the lease being edited (matched by ID) never count as
                // conflicts.
                if (!existing.IsArchived && existing.ID != this.context.lease.ID)
                {
                    DateTime proposedStart = this.proposedStart;
                    DateTime? endDate = existing.EndDate;
                    // A missing existing end means MaxValue and a missing start means MinValue.
                    // For example, an existing lease ending on the same day the proposed one
                    // starts does overlap, because both tests use `<=`.
                    if (proposedStart <= ((endDate != null) ? endDate.GetValueOrDefault().Date : DateTime.MaxValue.Date))
                    {
                        endDate = existing.StartDate;
                        DateTime date = (endDate != null) ? endDate.GetValueOrDefault().Date : DateTime.MinValue.Date;
                        return date <= this.proposedEnd;
                    }
                }
                return false;
            }
        }

        /// <summary>
        /// Gives `DescribeLease` a predicate that matches the party referenced as the tenant of one
        /// lease.
        /// </summary>
        private sealed class TenantLookup
        {
            
            #pragma warning disable 649
            public BrileTra.Models.BuildingUnitLeaseRecord existing;
            #pragma warning restore 649
            internal bool IsTenant(BrileTra.Models.BuildingUnitPartyRecord party)
            {
                return party.ID == this.existing.TenantPartyID;
            }
        }

        /// <summary>
        /// Carries one party edit through `SaveAsync`. `originalRole` and `wasInvoiceHolder` hold
        /// the state from before the edit, so the save can tell what changed.
        /// </summary>
        private sealed class PartySaveContext
        {
            public BrileTra.Models.BuildingUnitPartyEditorResult result;
            
            #pragma warning disable 649
            public BuildingUnitsWindow window;
            #pragma warning restore 649
            public string originalRole;
            public bool wasInvoiceHolder;
            public int selectedUnitId;
            
            #pragma warning disable 649
            public Func<BrileTra.Models.BuildingUnitPartyRecord, bool> otherPrimaryFilter;
            #pragma warning restore 649

            /// <summary>
            /// Each step is awaited before the next one starts, so an exception stops the sequence
            /// and skips all later writes and the reload.
            /// </summary>
            internal async Task SaveAsync()
            {
                PartyLeaseFilter leaseFilter = new PartyLeaseFilter();
                if (this.result.Party.IsInvoiceHolder)
                {
                    // Runs before any write, so if it throws, nothing in this save is stored;
                    // without a from date, today is used.
                    await this.window._service.ValidateInvoiceHolderChangeAsync(this.window._building.ID, this.window._selectedUnit, this.result.Party, this.result.InvoiceHolderFrom ?? DateTime.Today, default(CancellationToken));
                }
                if (this.result.Party.IsPrimary)
                {
                    // Clears and saves every other non-archived primary party of the unit before
                    // the edited party is saved as primary.
                    IEnumerable<BrileTra.Models.BuildingUnitPartyRecord> otherPrimaries = this.window._selectedUnit.Parties.Where(this.otherPrimaryFilter ?? (this.otherPrimaryFilter = this.IsOtherPrimary));
                    foreach (BrileTra.Models.BuildingUnitPartyRecord party in otherPrimaries)
                    {
                        party.IsPrimary = false;
                        await this.window._service.SavePartyAsync(this.window._building.ID, party, default(CancellationToken));
                    }
                }
                // The ID returned by the save is used both to find the party's leases and as the
                // tenant of the new lease.
                leaseFilter.partyId = await this.window._service.SavePartyAsync(this.window._building.ID, this.result.Party, default(CancellationToken));
                // Only a change away from the "tenant" role archives the party's non-archived
                // leases; an unchanged role leaves them untouched.
                if (this.originalRole == "tenant" && this.result.Party.Role != "tenant")
                {
                    IEnumerable<BrileTra.Models.BuildingUnitLeaseRecord> openLeases = this.window._selectedUnit.Leases.Where(leaseFilter.filter ?? (leaseFilter.filter = leaseFilter.IsOpenLease));
                    foreach (BrileTra.Models.BuildingUnitLeaseRecord lease in openLeases)
                    {
                        await this.window._service.ArchiveLeaseAsync(this.window._building.ID, lease, default(CancellationToken));
                    }
                }
                if (this.result.Lease != null)
                {
                    // Saved after the party, so the lease points at the ID that `SavePartyAsync`
                    // returned.
                    this.result.Lease.TenantPartyID = leaseFilter.partyId;
                    await this.window._service.SaveLeaseAsync(this.window._building.ID, this.result.Lease, default(CancellationToken));
                    // The unit is updated only when its usage status is not already "rented",
                    // which avoids a redundant update.
                    if (this.window._selectedUnit.UsageStatus != "rented")
                    {
                        this.window._selectedUnit.UsageStatus = "rented";
                        await this.window._service.UpdateUnitAsync(this.window._selectedUnit, default(CancellationToken));
                    }
                }
                if (this.result.Party.IsInvoiceHolder)
                {
                    await this.window._service.SetInvoiceHolderAsync(this.window._building.ID, this.window._selectedUnit, this.result.Party, default(CancellationToken), this.result.InvoiceHolderFrom);
                }
                else if (this.wasInvoiceHolder)
                {
                    await this.window._service.SetInvoiceHolderAsync(this.window._building.ID, this.window._selectedUnit, null, default(CancellationToken), null);
                }
                // Reloads with the current unit ID so the same unit is selected again after the
                // refresh.
                await this.window.LoadRegistryAsync(new int?(this.selectedUnitId));
            }

            internal bool IsOtherPrimary(BrileTra.Models.BuildingUnitPartyRecord party)
            {
                // Excludes the edited party by ID, so it is not demoted together with the others.
                return !party.IsArchived && party.IsPrimary && party.ID != this.result.Party.ID;
            }
        }

        private sealed class PartyLeaseFilter
        {
            /// <summary>
            /// Set from `SavePartyAsync` before `IsOpenLease` is used; `filter` caches the
            /// predicate delegate.
            /// </summary>
            public int partyId;
            public Func<BrileTra.Models.BuildingUnitLeaseRecord, bool> filter;
            internal bool IsOpenLease(BrileTra.Models.BuildingUnitLeaseRecord lease)
            {
                // "Open" here means not archived and rented by this party, regardless of the lease
                // dates.
                return !lease.IsArchived && lease.TenantPartyID == this.partyId;
            }
        }

        private sealed partial class PartyListContext
        {
            
            #pragma warning disable 649
            public BuildingUnitPartyListItem item;
            #pragma warning restore 649
            
            #pragma warning disable 649
            public BuildingUnitsWindow window;
            #pragma warning restore 649
            
            #pragma warning disable 649
            public int unitId;
            #pragma warning restore 649
            
            #pragma warning disable 649
            public Func<BrileTra.Models.BuildingUnitLeaseRecord, bool> leaseFilter;
            #pragma warning restore 649

            internal bool IsOpenLeaseOfParty(BrileTra.Models.BuildingUnitLeaseRecord lease)
            {
                // Same test as `PartyLeaseFilter.IsOpenLease`, but the party ID is read from the
                // list item's record.
                return !lease.IsArchived && lease.TenantPartyID == this.item.Record.ID;
            }
        }
    }
}
