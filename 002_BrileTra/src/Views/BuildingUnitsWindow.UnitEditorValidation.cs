/*
 * Checks the building-unit editor dialog before it closes, and holds the small predicate objects
 * its LINQ queries use, plus the state and handlers of the party editor. ValidateUnitDialog runs a
 * fixed sequence of rules; the first rule that fails writes a localized message to validationText
 * and sets args.Cancel so the dialog stays open. It copies the parsed selections into a
 * UnitValidationScope. The predicates of that scope, and of PositionValidationScope which wraps
 * it, compare each registry unit against those selections while skipping archived units and the
 * unit being edited. PartyEditorState keeps the party dialog's controls and recomputes which
 * fields are shown whenever the party type, role or invoice start date changes.
 */
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using BrileTra.Models;
using BrileTra.Services;
using Microsoft.UI.Xaml;
using Microsoft.UI.Xaml.Controls;
using Microsoft.UI.Xaml.Controls.Primitives;

namespace BrileTra.Views;

public sealed partial class BuildingUnitsWindow : Window
{
    private sealed partial class UnitEditorChecks
    {
        /// <summary>
        /// Only the first failing rule is reported. Later rules rely on earlier ones having passed:
        /// the position predicates cast position.Value to int only after it has been proven to be a
        /// positive whole number.
        /// </summary>
        internal void ValidateUnitDialog(ContentDialog a, ContentDialogButtonClickEventArgs args)
        {
            UnitValidationScope scope = new UnitValidationScope();
            scope.dialog = this;
            // In guidedCommon mode the subtype is required before anything else, and focus moves
            // to the subtype combo so the user lands on the missing field.
            if (guidedCommon && subtypeBox.SelectedItem == null)
            {
                validationText.Text = window.T("Изберете подвид на заедничкиот дел.", "Select the common-part subtype.");
                args.Cancel = true;
                BrileTra.Services.HousingCorrectionFocus.Focus(subtypeBox);
            }
            else if (string.IsNullOrWhiteSpace(numberBox.Text))
            {
                validationText.Text = window.T("Внесете број или ознака на посебниот дел.", "Enter the unit number or label.");
                args.Cancel = true;
            }
            else
            {
                string c = BuildingUnitsWindow.SelectedCode(typeBox, "apartment");
                scope.selectedLegalKind = BuildingUnitsWindow.SelectedCode(legalKindBox, "unclassified");
                scope.normalizedNumber = BuildingUnitsWindow.NormalizeUnitKey(numberBox.Text);
                RegistryOption d;
                int e;
                // The entrance ID is null when no option is selected or its code is not an
                // integer. In the scope predicates a null entrance then matches only units that
                // also have no entrance.
                scope.selectedEntranceId = ((d = entranceBox.SelectedItem as RegistryOption) == null || !int.TryParse(d.Code, out e)) ? null : ((int?)e);
                RegistryOption f;
                int g;
                scope.selectedFloorId = ((f = floorBox.SelectedItem as RegistryOption) == null || !int.TryParse(f.Code, out g)) ? null : ((int?)g);
                // A duplicate is another active unit with the same legal kind, the same normalized
                // number and the same entrance, where null equals null.
                if (window._registry.Units.Any(scope.IsDuplicateNumber))
                {
                    validationText.Text = window.T("Веќе постои активен посебен дел со истиот вид, влез и број.", "An active unit with the same type, entrance and number already exists.");
                    args.Cancel = true;
                    return;
                }
                if (scope.selectedLegalKind == "accessory" && !(parentBox.SelectedItem is RegistryOption))
                {
                    validationText.Text = window.T("Споредниот дел мора да биде поврзан со посебен дел.", "An accessory part must be linked to a special unit.");
                    args.Cancel = true;
                    return;
                }
                if (scope.selectedLegalKind == "accessory")
                {
                    RegistryOption h;
                    // TryParse writes straight into scope.selectedParentId, which IsSelectedParent
                    // reads. If the code does not parse or no unit has that ID, the label rule is
                    // skipped.
                    if ((h = parentBox.SelectedItem as RegistryOption) != null && int.TryParse(h.Code, out scope.selectedParentId))
                    {
                        BuildingUnitRecord i;
                        if ((i = window._registry.Units.FirstOrDefault(scope.IsSelectedParent)) != null && !BuildingUnitsWindow.IsAccessoryNumber(i.UnitNumber, numberBox.Text))
                        {
                            validationText.Text = window._localization.Format("Ознаката на споредниот дел мора да биде бројот {0} и една мала кирилична буква.", "The accessory-part label must be number {0} followed by one lowercase Cyrillic letter.", new object[]{i.UnitNumber});
                            args.Cancel = true;
                            return;
                        }
                    }
                }
                // A special_common part needs at least one ticked beneficiary. The delegate is
                // created once, cached in StatelessUnitChecks.isTickedFilter, and reused on later
                // calls.
                if (scope.selectedLegalKind == "special_common" && !beneficiaryChecks.Any(BuildingUnitsWindow.StatelessUnitChecks.isTickedFilter ?? (BuildingUnitsWindow.StatelessUnitChecks.isTickedFilter = new Func<CheckBox, bool>(BuildingUnitsWindow.StatelessUnitChecks.Instance.IsTicked))))
                {
                    validationText.Text = window.T("Изберете најмалку еден посебен дел што го користи ограничениот заеднички дел.", "Select at least one special unit using the limited common part.");
                    args.Cancel = true;
                    return;
                }
                if (ownershipShareLockedBox.IsChecked.GetValueOrDefault() && scope.selectedLegalKind != "special")
                {
                    validationText.Text = window.T("Потврден удел може да има само посебен дел.", "Only a special part can have a verified share.");
                    args.Cancel = true;
                    return;
                }
                decimal? m;
                // A verified share needs a positive percentage and a source. An empty share box
                // (null) and a zero value both fail.
                if (ownershipShareLockedBox.IsChecked.GetValueOrDefault() && ((m = BuildingUnitsWindow.DecimalValue(ownershipShareBox)) == null || !(m.GetValueOrDefault() > 0m) || string.IsNullOrWhiteSpace(ownershipShareSourceBox.Text)))
                {
                    validationText.Text = window.T("За потврден удел внесете процент и документ/извор.", "Enter the percentage and document/source for a verified share.");
                    args.Cancel = true;
                    return;
                }
                if (c == "garage" && scope.selectedLegalKind == "special" && (string.IsNullOrWhiteSpace(titleDeedBox.Text) || string.IsNullOrWhiteSpace(verificationSourceBox.Text)))
                {
                    validationText.Text = window.T("Самостојна гаража како посебен дел бара имотен лист и документ за правната класификација.", "A standalone garage classified as a special part requires a title deed and legal-classification document.");
                    args.Cancel = true;
                    return;
                }
                // Position and numbering rules apply only to apartment and business types.
                if (c is "apartment" or "business")
                {
                    PositionValidationScope l = new PositionValidationScope();
                    l.scope = scope;
                    l.position = BuildingUnitsWindow.DecimalValue(positionBox);
                    m = l.position;
                    decimal n = 0m;
                    // The position must be present, above zero and whole. For example, 2.5 fails
                    // because Truncate gives 2, while 0 and -3 fail the <= 0 test.
                    if (!l.position.HasValue || ((m.GetValueOrDefault() <= n) & m.HasValue) || decimal.Truncate(l.position.Value) != l.position.Value)
                    {
                        validationText.Text = window.T("Внесете целоброен редослед од лево на катот.", "Enter a whole-number position from the left on the floor.");
                        args.Cancel = true;
                        return;
                    }
                    // Another active unit in the same entrance and on the same floor with the same
                    // PositionFromLeft blocks the position; null entrance or floor matches null.
                    if (window._registry.Units.Any(l.OccupiesSamePosition))
                    {
                        validationText.Text = window.T("На овој кат веќе постои елемент на истата позиција од лево.", "Another element already uses this position from the left on this floor.");
                        args.Cancel = true;
                        return;
                    }
                    // The number is trimmed, then parsed with NumberStyles.None, so only plain
                    // digits pass. "12" is accepted, but "+12", "12a", "1 2" and values beyond int
                    // range are rejected.
                    if (!int.TryParse(numberBox.Text.Trim(), NumberStyles.None, CultureInfo.InvariantCulture, out var p))
                    {
                        validationText.Text = window.T("Становите и деловните простори мора да имаат цел број за законскиот редослед.", "Apartments and business units must use a whole number for the statutory sequence.");
                        args.Cancel = true;
                        return;
                    }
                    // The floor number is null when no floor is selected or none has that ID. The
                    // gap and ordering rules run only for floors numbered zero or higher.
                    l.selectedFloorNumber = window._floors.FirstOrDefault(l.scope.IsSelectedFloor)?.FloorNumber;
                    if (l.selectedFloorNumber.HasValue && l.selectedFloorNumber >= 0)
                    {
                        int o = window._registry.Units.Count(l.scope.IsNumberedUnitOnSameFloor);
                        // The count covers other active special apartments and business units on
                        // this entrance and floor. For example, with three such units, positions 1
                        // to 4 are allowed and 5 is rejected as a gap.
                        if ((int)l.position.Value > o + 1)
                        {
                            validationText.Text = window.T("Редоследот од лево не смее да прескокнува позиција.", "The left-to-right position may not contain gaps.");
                            args.Cancel = true;
                            return;
                        }
                        // This builds the entrance's numbered units, ordered by floor number and
                        // then by position from left, so the list runs bottom to top and left to
                        // right.
                        List<NumberedUnit> q = window._registry.Units.Where(l.scope.IsNumberedUnitInEntrance).Select(toNumberedUnit ?? (toNumberedUnit = new Func<BuildingUnitRecord, NumberedUnit>(ToNumberedUnit))).Where(BuildingUnitsWindow.StatelessUnitChecks.fromGroundUpFilter ?? (BuildingUnitsWindow.StatelessUnitChecks.fromGroundUpFilter = new Func<NumberedUnit, bool>(BuildingUnitsWindow.StatelessUnitChecks.Instance.IsFromGroundUp))).OrderBy(BuildingUnitsWindow.StatelessUnitChecks.floorKey ?? (BuildingUnitsWindow.StatelessUnitChecks.floorKey = new Func<NumberedUnit, int>(BuildingUnitsWindow.StatelessUnitChecks.Instance.FloorOf))).ThenBy(BuildingUnitsWindow.StatelessUnitChecks.positionKey ?? (BuildingUnitsWindow.StatelessUnitChecks.positionKey = new Func<NumberedUnit, int?>(BuildingUnitsWindow.StatelessUnitChecks.Instance.PositionOf))).ToList();
                        NumberedUnit r = q.LastOrDefault(l.PrecedesPosition);
                        NumberedUnit s = q.FirstOrDefault(l.FollowsPosition);
                        // r is the nearest unit before the new position and s the nearest after
                        // it. With r.Number 4 and s.Number 7, only 5 or 6 is accepted; a missing
                        // neighbour removes that bound.
                        if ((r != null && p <= r.Number) || (s != null && p >= s.Number))
                        {
                            validationText.Text = window.T("Бројот мора да се зголемува според позицијата од лево и катовите.", "The number must increase with the left-to-right position and floor sequence.");
                            args.Cancel = true;
                            return;
                        }
                    }
                }
                // Any compliance status other than "unverified" needs a document, a verifier and a
                // date. This is the last rule, so no return is needed.
                if (BuildingUnitsWindow.SelectedCode(complianceBox, "unverified") != "unverified" && (string.IsNullOrWhiteSpace(verificationSourceBox.Text) || string.IsNullOrWhiteSpace(verifiedByBox.Text) || !verifiedTimeBox.Date.HasValue))
                {
                    validationText.Text = window.T("За потврдена проверка внесете документ, проверувач и датум.", "For a verified status, enter the document, verifier and date.");
                    args.Cancel = true;
                }
            }
        }
        /// <summary>
        /// int.Parse cannot throw here because it is called only on units that passed
        /// IsNumberedUnitInEntrance's digits-only TryParse. A unit whose floor is not found gets
        /// int.MinValue as its floor number.
        /// </summary>
        internal NumberedUnit ToNumberedUnit(BuildingUnitRecord existing)
        {
            return new NumberedUnit(existing, window._floors.FirstOrDefault(floor => floor.ID == existing.FloorID)?.FloorNumber ?? int.MinValue, int.Parse(existing.UnitNumber, CultureInfo.InvariantCulture));
        }
        /// <summary>
        /// Handles the dialog's Opened event so typing starts in the number box.
        /// </summary>
        internal void FocusNumberBox(ContentDialog a, ContentDialogOpenedEventArgs b)
        {
            numberBox.Focus(FocusState.Programmatic);
        }
        /// <summary>
        /// Returns false when the unit has no entrance, because the result is combined with
        /// a.HasValue.
        /// </summary>
        internal bool MatchesUnitEntrance(BuildingEntranceRecord item)
        {
            int b = item.ID;
            int? a = unit.EntranceID;
            return b == a.GetValueOrDefault() & a.HasValue;
        }
        /// <summary>
        /// Returns false when the unit has no floor, for the same reason as the entrance match.
        /// </summary>
        internal bool MatchesUnitFloor(BuildingFloorRecord item)
        {
            int b = item.ID;
            int? a = unit.FloorID;
            return b == a.GetValueOrDefault() & a.HasValue;
        }
    }
    /// <summary>
    /// Predicate that matches a registry option whose code string equals the stored
    /// selectedFloorId.
    /// </summary>
    private sealed class FloorOptionMatch
    {
        public string selectedFloorId;
        public FloorOptionMatch()
        {
        }
        internal bool Matches(RegistryOption option)
        {
            return option.Code == selectedFloorId;
        }
    }
    /// <summary>
    /// Holds the values parsed once in ValidateUnitDialog so its predicate methods can be passed to
    /// LINQ without reparsing the controls.
    /// </summary>
    private sealed class UnitValidationScope
    {
        public string selectedLegalKind;
        public string normalizedNumber;
        public int? selectedEntranceId;
        /// <summary>
        /// Stays 0 unless the accessory branch parses a parent code into it.
        /// </summary>
        public int selectedParentId;
        public int? selectedFloorId;
        /// <summary>
        /// Back-reference used to exclude the unit being edited, by ID, from every comparison.
        /// </summary>
        public UnitEditorChecks dialog;
        public UnitValidationScope()
        {
        }
        internal bool IsDuplicateNumber(BuildingUnitRecord existing)
        {
            if (!existing.IsArchived && existing.ID != dialog.unit.ID && existing.LegalPartKind == selectedLegalKind && BuildingUnitsWindow.NormalizeUnitKey(existing.UnitNumber) == normalizedNumber)
            {
                int? a = existing.EntranceID;
                int? b = selectedEntranceId;
                return a.GetValueOrDefault() == b.GetValueOrDefault() & a.HasValue == b.HasValue;
            }
            return false;
        }
        internal bool IsSelectedParent(BuildingUnitRecord candidate)
        {
            return candidate.ID == selectedParentId;
        }
        internal bool IsSelectedFloor(BuildingFloorRecord item)
        {
            int b = item.ID;
            int? a = selectedFloorId;
            return b == a.GetValueOrDefault() & a.HasValue;
        }
        /// <summary>
        /// Unlike IsNumberedUnitInEntrance, this does not require a position or a digits-only
        /// number, so every special apartment or business unit on the floor counts toward the gap
        /// limit.
        /// </summary>
        internal bool IsNumberedUnitOnSameFloor(BuildingUnitRecord existing)
        {
            bool a = false;
            if (!existing.IsArchived && existing.ID != dialog.unit.ID)
            {
                var b = existing.EntranceID;
                var c = selectedEntranceId;
                if (b.GetValueOrDefault() == c.GetValueOrDefault() & b.HasValue == c.HasValue)
                {
                    c = existing.FloorID;
                    b = selectedFloorId;
                    if (c.GetValueOrDefault() == b.GetValueOrDefault() & c.HasValue == b.HasValue)
                    {
                        a = existing.LegalPartKind == "special";
                    }
                }
            }
            if (a)
            {
                a = existing.UnitType is "apartment" or "business";
            }
            return a;
        }
        /// <summary>
        /// Requires a floor, a position, the special legal kind, an apartment or business type and
        /// a digits-only number. This guarantees ToNumberedUnit can parse the number.
        /// </summary>
        internal bool IsNumberedUnitInEntrance(BuildingUnitRecord existing)
        {
            bool b = false;
            if (!existing.IsArchived && existing.ID != dialog.unit.ID)
            {
                var c = existing.EntranceID;
                var d = selectedEntranceId;
                if (c.GetValueOrDefault() == d.GetValueOrDefault() & c.HasValue == d.HasValue)
                {
                    b = existing.FloorID.HasValue && existing.PositionFromLeft.HasValue && existing.LegalPartKind == "special";
                }
            }
            if (b)
            {
                b = (existing.UnitType is "apartment" or "business") && int.TryParse(existing.UnitNumber, NumberStyles.None, CultureInfo.InvariantCulture, out _);
            }
            return b;
        }
    }
    /// <summary>
    /// Adds the entered position and the selected floor's number to a UnitValidationScope for the
    /// position predicates.
    /// </summary>
    private sealed class PositionValidationScope
    {
        public decimal? position;
        public int? selectedFloorNumber;
        public UnitValidationScope scope;
        public PositionValidationScope()
        {
        }
        /// <summary>
        /// The cast of position.Value is valid only because ValidateUnitDialog calls this after
        /// checking that the value is a positive whole number.
        /// </summary>
        internal bool OccupiesSamePosition(BuildingUnitRecord existing)
        {
            if (!existing.IsArchived && existing.ID != scope.dialog.unit.ID)
            {
                int? c = existing.EntranceID;
                int? d = scope.selectedEntranceId;
                if (c.GetValueOrDefault() == d.GetValueOrDefault() & c.HasValue == d.HasValue)
                {
                    c = existing.FloorID;
                    d = scope.selectedFloorId;
                    if (c.GetValueOrDefault() == d.GetValueOrDefault() & c.HasValue == d.HasValue)
                    {
                        c = existing.PositionFromLeft;
                        int v = (int)position.Value;
                        return c.GetValueOrDefault() == v & c.HasValue;
                    }
                }
            }
            return false;
        }
        /// <summary>
        /// True for a unit on a lower floor, or on the same floor with a smaller position from
        /// left. A unit without a position on the same floor does not precede.
        /// </summary>
        internal bool PrecedesPosition(NumberedUnit item)
        {
            int? d = item.Floor;
            int c = selectedFloorNumber.GetValueOrDefault();
            if (!(d < c & selectedFloorNumber.HasValue))
            {
                var a = item.Floor;
                var b = selectedFloorNumber;
                if (a == b.GetValueOrDefault() & b.HasValue)
                {
                    int? left = item.Unit.PositionFromLeft;
                    return left.GetValueOrDefault() < (int)position.Value & left.HasValue;
                }
                return false;
            }
            return true;
        }
        /// <summary>
        /// Mirror of PrecedesPosition: true for a higher floor, or for the same floor with a larger
        /// position from left.
        /// </summary>
        internal bool FollowsPosition(NumberedUnit item)
        {
            int? c0 = item.Floor;
            int c1 = selectedFloorNumber.GetValueOrDefault();
            if (!(c0 > c1 & selectedFloorNumber.HasValue))
            {
                var a = item.Floor;
                var b = selectedFloorNumber;
                if (a == b.GetValueOrDefault() & b.HasValue)
                {
                    int? left = item.Unit.PositionFromLeft;
                    return left.GetValueOrDefault() > (int)position.Value & left.HasValue;
                }
                return false;
            }
            return true;
        }
    }
    private sealed partial class PartyEditorState
    {
        public BuildingUnitPartyRecord party;
        public NumberBox shareBox;
        /// <summary>
        /// The stored record being edited. When it is null, HasLeaseOnInvoiceStart returns false,
        /// so a tenant without a stored record cannot be made invoice holder.
        /// </summary>
        public BuildingUnitPartyRecord source;
        public CalendarDatePicker invoiceHolderFromBox;
        public BuildingUnitRecord unit;
        public ComboBox partyTypeBox;
        public ComboBox roleBox;
        public Grid individualPanel;
        public Grid companyPanel;
        public ComboBox representedOwnerBox;
        public CheckBox invoiceHolderBox;
        public BuildingUnitsWindow window;
        public TextBlock validationText;
        public TextBox companyNameBox;
        public TextBox nameBox;
        public TextBox surnameBox;
        public CalendarDatePicker validFromBox;
        public CalendarDatePicker validToBox;
        public TextBox taxNumberBox;
        public TextBox personalIdBox;
        public TextBox evidenceReferenceBox;
        public TextBox phoneBox;
        public TextBox emailBox;
        public TextBox addressBox;
        public CalendarDatePicker personalDataNoticeDateBox;
        public ComboBox municipalStatusBox;
        public CalendarDatePicker municipalDateBox;
        public TextBox municipalReferenceBox;
        public Func<BuildingUnitPartyRecord, bool> otherOwnerFilter;
        public PartyEditorState()
        {
        }
        /// <summary>
        /// True for any active owner record other than the party being edited.
        /// </summary>
        internal bool IsOtherActiveOwner(BuildingUnitPartyRecord candidate)
        {
            return !candidate.IsArchived && candidate.Role == "owner" && !(candidate.ID == party.ID);
        }
        /// <summary>
        /// NaN means the box is empty and is left alone. Setting 100 raises ValueChanged again, but
        /// 100 is not above 100, so the handler does not repeat.
        /// </summary>
        internal void ClampShare(NumberBox a, NumberBoxValueChangedEventArgs args)
        {
            if (!double.IsNaN(args.NewValue) && args.NewValue > 100d)
            {
                shareBox.Value = 100d;
            }
        }
        /// <summary>
        /// True for active invoice-holder records that belong to the party being edited.
        /// </summary>
        internal bool IsActiveHolderOfParty(BuildingUnitInvoiceHolderRecord holder)
        {
            return !holder.IsArchived && holder.PartyID == party.ID;
        }
        /// <summary>
        /// Looks for a lease of this tenant that covers the chosen start date, comparing date parts
        /// only; a missing start or end date leaves that side open. For example, a lease from 1
        /// March with no end covers a start date of 10 March.
        /// </summary>
        internal bool HasLeaseOnInvoiceStart()
        {
            if (source != null && invoiceHolderFromBox.Date.HasValue)
            {
                return unit.Leases.Any(lease =>
                {
                    if (!(lease.TenantPartyID == source.ID && (!lease.StartDate.HasValue || lease.StartDate.Value.Date <= invoiceHolderFromBox.Date.Value.Date) && (!lease.EndDate.HasValue || lease.EndDate.Value.Date >= invoiceHolderFromBox.Date.Value.Date)))
                    {
                        return false;
                    }
                    return true;
                });
            }
            return false;
        }
        /// <summary>
        /// Called from the type, role and date handlers so the visible fields and the
        /// invoice-holder availability always follow the current selections.
        /// </summary>
        internal void UpdatePartyFields()
        {
            bool company = BuildingUnitsWindow.SelectedCode(partyTypeBox, "individual") == "company";
            string role = BuildingUnitsWindow.SelectedCode(roleBox, "owner");
            individualPanel.Visibility = company ? Visibility.Collapsed : Visibility.Visible;
            companyPanel.Visibility = company ? Visibility.Visible : Visibility.Collapsed;
            shareBox.Visibility = role == "owner" ? Visibility.Visible : Visibility.Collapsed;
            representedOwnerBox.Visibility = role == "authorized_representative" ? Visibility.Visible : Visibility.Collapsed;
            bool invoiceAvailable;
            invoiceHolderBox.Visibility = role is "owner" or "tenant" ? Visibility.Visible : Visibility.Collapsed;
            // Owners may always be invoice holders. Tenants may be only when a lease covers the
            // chosen start date.
            invoiceHolderBox.IsEnabled = invoiceAvailable = role is "owner" || (role == "tenant" && HasLeaseOnInvoiceStart());
            invoiceHolderFromBox.Visibility = invoiceHolderBox.Visibility;
            ToolTipService.SetToolTip(invoiceHolderBox, role == "tenant" && !HasLeaseOnInvoiceStart() ? window.T("Закупецот треба да има договор што важи на избраниот почетен датум.", "The tenant needs a lease valid on the selected start date.") : null);
            // Unticks the box when it is unavailable, so a hidden or disabled box cannot stay
            // ticked.
            if (!invoiceAvailable)
            {
                invoiceHolderBox.IsChecked = false;
            }
        }
        internal void PartyTypeChanged(object a, SelectionChangedEventArgs b)
        {
            UpdatePartyFields();
        }
        internal void RoleChanged(object a, SelectionChangedEventArgs b)
        {
            UpdatePartyFields();
        }
        /// <summary>
        /// A new start date can change whether a tenant's lease covers it, so availability is
        /// recomputed.
        /// </summary>
        internal void InvoiceHolderFromChanged(CalendarDatePicker a, CalendarDatePickerDateChangedEventArgs b)
        {
            UpdatePartyFields();
        }
    }
}
