/*
 * Nested helpers of the units window that hold the state a dialog or editor needs and run its
 * actions. PartyRemoval and LeaseArchiveContext hold the window, a list item and a unit id. They
 * call the service to archive records, then reload the registry for that unit so the view shows
 * the change. UnitEditorChecks holds the unit being edited and its editor controls, and its
 * selection-changed handlers keep dependent controls in step. Entrance refills floors, type
 * refills subtypes and sets a legal kind, legal kind shows or hides the parent and beneficiary
 * inputs, and a chosen parent proposes a unit number.
 */
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Text.Json;
using System.Threading.Tasks;
using System.Linq;
using Microsoft.UI.Xaml;
using Microsoft.UI.Xaml.Controls;
using Microsoft.UI.Xaml.Media;
using Windows.UI;
using BrileTra.Models;

namespace BrileTra.Views;

public sealed partial class BuildingUnitsWindow : Window
{
    private sealed partial class PartyRemoval
    {
        /// <summary>
        /// If this party holds the invoice, the holder is cleared first, so the unit does not point
        /// at an archived party. For a tenant, each non-archived lease naming this party is
        /// archived before the party itself. Every call is awaited in turn, and the registry reload
        /// comes last.
        /// </summary>
        internal async Task RemovePartyAsync()
        {
            if (item.Record.IsInvoiceHolder)
                await window._service.SetInvoiceHolderAsync(window._building.ID, window._selectedUnit, null);
            if (item.Record.Role == "tenant")
            {
                foreach (var lease in window._selectedUnit.Leases.Where(candidate => !candidate.IsArchived && candidate.TenantPartyID == item.Record.ID))
                    await window._service.ArchiveLeaseAsync(window._building.ID, lease);
            }
            await window._service.ArchivePartyAsync(window._building.ID, item.Record);
            await window.LoadRegistryAsync(unitId);
        }
    }

    /// <summary>
    /// Holds what a lease archive action needs: the window, the list item whose Record is the
    /// lease, and the unit id to reload afterwards.
    /// </summary>
    private sealed class LeaseArchiveContext
    {
        public BuildingUnitsWindow window;
        public BuildingUnitLeaseListItem item;
        public int unitId;

        internal async Task ArchiveAsync()
        {
            // The invoice holder is cleared only when the lease's tenant is found among the
            // selected unit's parties and holds the invoice. A tenant not found there counts as
            // false.
            if (window._selectedUnit.Parties.FirstOrDefault(party => party.ID == item.Record.TenantPartyID)?.IsInvoiceHolder ?? false)
                await window._service.SetInvoiceHolderAsync(window._building.ID, window._selectedUnit, null);
            await window._service.ArchiveLeaseAsync(window._building.ID, item.Record);
            await window.LoadRegistryAsync(unitId);
        }

        internal bool IsTenantParty(BuildingUnitPartyRecord party)
        {
            return party.ID == item.Record.TenantPartyID;
        }
    }

    private sealed partial class UnitEditorChecks
    {
        /// <summary>
        /// Every handler below reads these fields, so they must be assigned before any control
        /// raises a selection event.
        /// </summary>
        public BuildingUnitRecord unit;
        public BuildingUnitsWindow window;
        public ComboBox floorBox;
        public ComboBox entranceBox;
        public ComboBox parentBox;
        public TextBox numberBox;
        public ComboBox typeBox;
        public ComboBox subtypeBox;
        /// <summary>
        /// When true, RefreshSubtypes leaves the subtype empty if the saved subtype is missing,
        /// instead of falling back to the first option.
        /// </summary>
        public bool guidedCommon;
        public ComboBox legalKindBox;
        public StackPanel beneficiariesPanel;
        public NumberBox positionBox;
        public TextBlock validationText;
        public List<CheckBox> beneficiaryChecks;
        public NumberBox ownershipShareBox;
        public TextBox ownershipShareSourceBox;
        public CheckBox ownershipShareLockedBox;
        public TextBox titleDeedBox;
        public TextBox verificationSourceBox;
        public ComboBox complianceBox;
        public TextBox verifiedByBox;
        public CalendarDatePicker verifiedTimeBox;

        /// <summary>
        /// Compares against the entrance id as invariant-culture text. A null entrance id gives
        /// null, so only an option with a null code matches.
        /// </summary>
        internal bool MatchesEntrance(RegistryOption option)
        {
            return option.Code == this.unit.EntranceID?.ToString(CultureInfo.InvariantCulture);
        }

        internal void RefreshFloors()
        {
            RegistryOption selected = this.entranceBox.SelectedItem as RegistryOption;
            int value;
            // No selection or a non-numeric code gives null, which is passed to FloorOptions in
            // place of an entrance id.
            int? num = (((selected != null) && int.TryParse(selected.Code, out value)) ? new int?(value) : null);
            int? floorID = this.unit.FloorID;
            string selectedFloorId = ((floorID != null) ? floorID.GetValueOrDefault().ToString(CultureInfo.InvariantCulture) : null);
            IReadOnlyList<RegistryOption> readOnlyList = this.window.FloorOptions(num, true);
            this.floorBox.ItemsSource = readOnlyList;
            // Keeps the saved floor if it is in the new list, otherwise selects the first floor,
            // or nothing when the list is empty. For example, saved floor 12 with options 10 and
            // 11 selects 10.
            this.floorBox.SelectedItem = readOnlyList.FirstOrDefault(option => option.Code == selectedFloorId) ?? readOnlyList.FirstOrDefault();
        }

        internal void OnEntranceChanged(object sender, SelectionChangedEventArgs e)
        {
            this.RefreshFloors();
        }

        /// <summary>
        /// Only active units of legal kind "special", other than the unit itself, are offered as
        /// parents.
        /// </summary>
        internal bool IsParentCandidate(BuildingUnitRecord candidate)
        {
            return !candidate.IsArchived && candidate.ID != this.unit.ID && candidate.LegalPartKind == "special";
        }

        internal RegistryOption ToParentOption(BuildingUnitRecord candidate)
        {
            // Trim removes the leading space left when the type text is empty.
            return new RegistryOption(candidate.ID.ToString(CultureInfo.InvariantCulture), (this.window.UnitTypeText(candidate.UnitType) + " " + candidate.UnitNumber).Trim());
        }

        internal bool MatchesParent(RegistryOption option)
        {
            return option.Code == this.unit.ParentUnitID?.ToString(CultureInfo.InvariantCulture);
        }

        internal void OnParentChanged(object sender, SelectionChangedEventArgs e)
        {
            int selectedParentId;
            RegistryOption selected;
            // Acts only when the legal kind is accessory and the selected parent has a numeric
            // code. Otherwise the number box is left as typed.
            if ((BuildingUnitsWindow.SelectedCode(this.legalKindBox, "unclassified") != "accessory") || ((selected = (this.parentBox.SelectedItem as RegistryOption)) == null || !int.TryParse(selected.Code, out selectedParentId)))
                return;

            BuildingUnitRecord parentUnit = this.window._registry.Units.FirstOrDefault(candidate => candidate.ID == selectedParentId);
            if (parentUnit == null)
                return;

            // For each active child of the parent, takes the character just past the parent
            // number's length. A child number that is not longer than that contributes '\0'.
            HashSet<char> used = this.window._registry.Units
                .Where(candidate => !candidate.IsArchived && candidate.ParentUnitID == selectedParentId)
                .Select(candidate => (candidate.UnitNumber.Length > parentUnit.UnitNumber.Length) ? candidate.UnitNumber[parentUnit.UnitNumber.Length] : '\0')
                .ToHashSet();
            // Picks the first letter of the fixed sequence that no child uses yet. For example, if
            // children already use the first two letters, the third is appended to the parent
            // number. When every letter is used, FirstOrDefault yields '\0' and the number is not
            // changed.
            char num = "абвгдѓежзѕијклљмнњопрстќуфхцчџш".FirstOrDefault(character => !used.Contains(character));
            if (num != '\0')
            {
                TextBox textBox = this.numberBox;
                textBox.Text = parentUnit.UnitNumber + num.ToString();
            }
        }

        internal bool IsBeneficiaryCandidate(BuildingUnitRecord candidate)
        {
            return !candidate.IsArchived && candidate.ID != this.unit.ID && candidate.LegalPartKind == "special";
        }

        internal CheckBox CreateBeneficiaryCheck(BuildingUnitRecord candidate)
        {
            // The Tag carries the candidate ID. The box starts checked when the unit already lists
            // that ID as a beneficiary.
            return new CheckBox
            {
                Content = this.window.UnitTypeText(candidate.UnitType) + " " + candidate.UnitNumber,
                Tag = candidate.ID,
                IsChecked = new bool?(this.unit.BeneficiaryUnitIDs.Contains(candidate.ID))
            };
        }

        internal void RefreshSubtypes()
        {
            string unitTypeCode = BuildingUnitsWindow.SelectedCode(this.typeBox, "apartment");
            IReadOnlyList<RegistryOption> readOnlyList = this.window.SubtypeOptions(unitTypeCode);
            this.subtypeBox.ItemsSource = readOnlyList;
            this.subtypeBox.DisplayMemberPath = "Label";
            // Selects the saved subtype if it is offered. Otherwise it selects the first option,
            // or none when guidedCommon is set or the list is empty.
            this.subtypeBox.SelectedItem = readOnlyList.FirstOrDefault(delegate (RegistryOption option) {
                return option.Code == this.unit.SubtypeCode;
            }) ?? (this.guidedCommon ? null : readOnlyList.FirstOrDefault());
        }

        internal bool MatchesSubtype(RegistryOption option)
        {
            return option.Code == this.unit.SubtypeCode;
        }

        /// <summary>
        /// Maps the selected type to the legal kind it requires, while unlisted types keep the
        /// current legal kind. The visibility rules here repeat OnLegalKindChanged, so both paths
        /// give the same layout.
        /// </summary>
        internal void ApplyLegalKindForType()
        {
            string unitTypeCode = BuildingUnitsWindow.SelectedCode(this.typeBox, "apartment");
            string requiredKind;
            switch (unitTypeCode)
            {
                case "accessory_space":
                case "garage":
                    requiredKind = "accessory";
                    break;
                case "common_space":
                case "structural_element":
                case "common_installation":
                case "common_land":
                    requiredKind = "common";
                    break;
                case "apartment":
                case "residence_unit":
                case "business":
                case "independent_room":
                    requiredKind = "special";
                    break;
                default:
                    requiredKind = BuildingUnitsWindow.SelectedCode(this.legalKindBox, "unclassified");
                    break;
            }
            // SelectedItem becomes null if no option has the required code or the items are not
            // RegistryOption values.
            this.legalKindBox.SelectedItem = (this.legalKindBox.ItemsSource as IEnumerable<RegistryOption>)?.FirstOrDefault(delegate (RegistryOption option) {
                return option.Code == requiredKind;
            });
            // The parent picker is shown only for accessory and the beneficiary list only for
            // special_common. The position box depends on the type, not on the legal kind.
            this.parentBox.Visibility = ((requiredKind != "accessory") ? Visibility.Collapsed : Visibility.Visible);
            this.beneficiariesPanel.Visibility = ((requiredKind != "special_common") ? Visibility.Collapsed : Visibility.Visible);
            this.positionBox.Visibility = ((unitTypeCode == "apartment" || unitTypeCode == "business") ? Visibility.Visible : Visibility.Collapsed);
        }

        internal void OnTypeChanged(object sender, SelectionChangedEventArgs e)
        {
            // Subtypes are refreshed first, then the legal kind and visibilities are applied for
            // the new type.
            this.RefreshSubtypes();
            this.ApplyLegalKindForType();
        }

        internal void OnLegalKindChanged(object sender, SelectionChangedEventArgs e)
        {
            // Applies the same visibility rules as ApplyLegalKindForType for a manual kind change,
            // leaving the position box as it is.
            string code = BuildingUnitsWindow.SelectedCode(this.legalKindBox, "unclassified");
            this.parentBox.Visibility = ((code != "accessory") ? Visibility.Collapsed : Visibility.Visible);
            this.beneficiariesPanel.Visibility = ((code != "special_common") ? Visibility.Collapsed : Visibility.Visible);
        }
    }
}
