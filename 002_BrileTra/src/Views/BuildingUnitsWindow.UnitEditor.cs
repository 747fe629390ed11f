/*
 * Builds and shows a modal editor for one building unit and returns the edited record, or null if
 * the user does not save. EditUnitAsync either seeds a new record from the building, entrance and
 * floor, or works on the result of CloneUnit. It then fills the controls from that record and
 * links them: the entrance choice rebuilds the floor list, and a parent choice moves the entrance.
 * A UnitEditorChecks object shares the same controls and reacts to type, legal-kind and parent
 * changes. The Save click is refused while any rule fails; after a Save, every field is read back
 * into the record.
 */
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using Microsoft.UI.Xaml;
using Microsoft.UI.Xaml.Controls;
using BrileTra.Models;

namespace BrileTra.Views
{
    public sealed partial class BuildingUnitsWindow : Window
    {
        /// <summary>
        /// A null source starts a new record, and initialEntranceId and initialFloor only seed that
        /// new record. The result is null when the dialog closes by any button other than Save.
        /// Otherwise it is the record the controls were filled from, with every field overwritten
        /// from the controls.
        /// </summary>
        async System.Threading.Tasks.Task<BuildingUnitRecord?> EditUnitAsync(BuildingUnitRecord? source, int? initialEntranceId, BuildingFloorRecord? initialFloor)
        {
            // The "new_common" correction key switches on guided mode for adding a common part. It
            // narrows the type list, adds the guided checks at save, hides the share and usage
            // fields, wraps the content with instructions and skips opening the type dropdown.
            bool guidedCommon = _editorCorrectionField == "new_common";
            // For a new record the floor's own entrance wins over initialEntranceId: a floor with
            // EntranceID 3 and an initialEntranceId of 5 give EntranceID 3. With neither given,
            // EntranceID, FloorID and Floor stay empty.
            var unit = source == null ? new BuildingUnitRecord
            {
                ObjectID = _building.ID,
                EntranceID = initialFloor?.EntranceID ?? initialEntranceId,
                FloorID = initialFloor?.ID,
                Floor = initialFloor?.FloorNumber.ToString(CultureInfo.InvariantCulture) ?? string.Empty,
                UnitType = "apartment",
                LegalPartKind = "special",
                UsageStatus = "unknown"
            } : CloneUnit(source);
            // Guided mode keeps only the four common-part types, and the guided check at save
            // requires one of them.
            var typeOptions = !guidedCommon ? UnitTypeOptions() : UnitTypeOptions()
                .Where(o => o.Code is "common_space" or "common_installation" or "structural_element" or "common_land")
                .ToList();
            var usageOptions = UsageStatusOptions();
            var typeBox = OptionBox(T("Вид на елемент", "Element type"), typeOptions, unit.UnitType);
            var legalKindBox = OptionBox(T("Правна категорија", "Legal category"), LegalPartKindOptions(), unit.LegalPartKind);
            var subtypeBox = new ComboBox { Header = T("Подвид според законската класификација", "Subtype under the legal classification"), HorizontalAlignment = HorizontalAlignment.Stretch };
            // An empty number is only suggested for units whose legal kind is neither "common" nor
            // "special_common". The suggestion is one more than the highest plain integer among
            // non-archived special units. NumberStyles.None rejects signs and spaces, and any
            // number that does not parse counts as 0. For example, "3", "7" and "12а" give 8. With
            // no special units, DefaultIfEmpty supplies 0, so the suggestion is "1".
            var number = string.IsNullOrWhiteSpace(unit.UnitNumber)
                ? unit.LegalPartKind is "common" or "special_common" ? string.Empty
                    : _registry.Units
                        .Where(candidate => !candidate.IsArchived && candidate.LegalPartKind == "special")
                        .Select(candidate => int.TryParse(candidate.UnitNumber, NumberStyles.None, CultureInfo.InvariantCulture, out int n) ? n : 0)
                        .DefaultIfEmpty()
                        .Max() + 1 is var next ? next.ToString(CultureInfo.InvariantCulture) : string.Empty
                : unit.UnitNumber;
            var numberBox = new TextBox { Header = T("Број/ознака", "Number/label"), Text = number, PlaceholderText = T("пример: 12 или 12а", "e.g. 12 or 12a") };
            // Position on the floor is limited to 1–1000; the value is read back at save as a
            // whole number.
            var positionBox = DecimalBox(T("Редослед од лево на катот", "Position from the left on the floor"), unit.PositionFromLeft, 1, 1000);
            var entranceBox = new ComboBox { Header = T("Влез", "Entrance"), HorizontalAlignment = HorizontalAlignment.Stretch, DisplayMemberPath = "Label", ItemsSource = EntranceOptions(true) };
            // Matches the unit's EntranceID against the numeric option codes. When nothing
            // matches, including when EntranceID is null, the first option is selected.
            entranceBox.SelectedItem = (entranceBox.ItemsSource as IEnumerable<RegistryOption>)?.FirstOrDefault(option => int.TryParse(option.Code, out int id) && id == unit.EntranceID) ?? (entranceBox.ItemsSource as IEnumerable<RegistryOption>)?.FirstOrDefault();
            var floorBox = new ComboBox { Header = T("Кат", "Floor"), HorizontalAlignment = HorizontalAlignment.Stretch, DisplayMemberPath = "Label" };
            // Rebuilds the floor list for the selected entrance. An entrance code that is not
            // numeric passes null to FloorOptions. The floor match always uses the unit's original
            // FloorID rather than the previous selection, so switching entrances and back restores
            // the original floor, and otherwise the first floor is taken.
            void RefreshFloors()
            {
                int? entranceId = entranceBox.SelectedItem is RegistryOption entranceOption && int.TryParse(entranceOption.Code, out int id) ? id : null;
                floorBox.ItemsSource = FloorOptions(entranceId, true);
                floorBox.SelectedItem = (floorBox.ItemsSource as IEnumerable<RegistryOption>)?.FirstOrDefault(option => int.TryParse(option.Code, out int floorId) && floorId == unit.FloorID) ?? (floorBox.ItemsSource as IEnumerable<RegistryOption>)?.FirstOrDefault();
            }
            // The entrance was preselected before this handler was attached, so the explicit call
            // below is what fills the floor list for the first time.
            entranceBox.SelectionChanged += delegate { RefreshFloors(); };
            RefreshFloors();
            var parentBox = new ComboBox { Header = T("Припаѓа на посебен дел", "Belongs to special unit"), HorizontalAlignment = HorizontalAlignment.Stretch, DisplayMemberPath = "Label" };
            // Parent candidates are the non-archived special units, sorted naturally by number so
            // "2" comes before "10". Each option's code is the unit ID.
            parentBox.ItemsSource = _registry.Units
                .Where(candidate => !candidate.IsArchived && candidate.LegalPartKind == "special")
                .OrderBy(candidate => candidate.UnitNumber, NaturalTextComparer.Instance)
                .Select(candidate => new RegistryOption(candidate.ID.ToString(CultureInfo.InvariantCulture), $"Стан {candidate.UnitNumber}"))
                .ToList();
            // No parent is selected when ParentUnitID is empty or refers to a unit that is
            // archived or not special.
            parentBox.SelectedItem = (parentBox.ItemsSource as IEnumerable<RegistryOption>)?.FirstOrDefault(option => option.Code == unit.ParentUnitID?.ToString(CultureInfo.InvariantCulture));
            // Choosing a parent moves the entrance to that parent's entrance, but only when
            // ParentEntranceForUnit finds one and it appears in the entrance list. Setting the
            // entrance fires its SelectionChanged, which rebuilds the floors. This handler runs
            // before checks.OnParentChanged, which is attached later.
            parentBox.SelectionChanged += delegate { BuildingEntranceRecord? parentEntrance = (parentBox.SelectedItem as RegistryOption) is { } selectedParent && int.TryParse(selectedParent.Code, out int parentUnitId) ? ParentEntranceForUnit(parentUnitId) : null; if (parentEntrance != null && int.TryParse(parentEntrance.ID.ToString(CultureInfo.InvariantCulture), out int parentId) && EntranceOptions(true).Any(option => option.Code == parentId.ToString(CultureInfo.InvariantCulture))) entranceBox.SelectedItem = EntranceOptions(true).First(option => option.Code == parentId.ToString(CultureInfo.InvariantCulture)); };
            // One checkbox per parent candidate, in the same order. The Tag holds the unit ID that
            // is read back at save.
            List<CheckBox> beneficiaryChecks = _registry.Units
                .Where(candidate => !candidate.IsArchived && candidate.LegalPartKind == "special")
                .OrderBy(candidate => candidate.UnitNumber, NaturalTextComparer.Instance)
                .Select(candidate => new CheckBox
                {
                    Content = $"Стан {candidate.UnitNumber}",
                    Tag = candidate.ID,
                    IsChecked = unit.BeneficiaryUnitIDs.Contains(candidate.ID)
                })
                .ToList();
            var beneficiariesPanel = new StackPanel { Spacing = 5 };
            beneficiariesPanel.Children.Add(new TextBlock { Text = T("Посебни делови што го користат овој ограничен заеднички дел", "Special units using this limited common part"), TextWrapping = TextWrapping.Wrap, FontWeight = Microsoft.UI.Text.FontWeights.SemiBold });
            foreach (CheckBox check in beneficiaryChecks)
                beneficiariesPanel.Children.Add(check);
            // Area accepts 0–100000 m² and the share 0–100 %. Their IsValid flags take part in the
            // save check.
            var area = DecimalBox(T("Површина од имотен лист (m²)", "Title-deed area (m²)"), unit.AreaM2, 0, 100000);
            var ownershipShareBox = DecimalBox(T("Удел во заедничките делови (%)", "Share in common parts (%)"), unit.OwnershipShare, 0, 100);
            var shareMethodBox = OptionBox(T("Правна основа за уделот", "Legal basis for the share"), OwnershipShareMethodOptions(), unit.OwnershipShareMethod);
            var ownershipShareSourceBox = new TextBox { Header = T("Документ/извор за уделот", "Share document/source"), Text = unit.OwnershipShareSource };
            // The lock survives saving only on special units. For any other legal kind the share
            // fields are not kept (see the read-back below).
            var ownershipShareLockedBox = new CheckBox { Content = T("Потврден правен удел - не го пресметувај автоматски", "Verified legal share - do not recalculate automatically"), IsChecked = unit.OwnershipShareLocked };
            var titleDeedBox = new TextBox { Header = T("Број на имотен лист", "Title-deed number"), Text = unit.TitleDeedNumber };
            var cadastralMunicipalityBox = new TextBox { Header = T("Катастарска општина", "Cadastral municipality"), Text = unit.CadastralMunicipality };
            var cadastralParcelBox = new TextBox { Header = T("Парцела/објект", "Parcel/building"), Text = unit.CadastralParcel };
            var usageBox = OptionBox(T("Начин на користење", "Occupancy"), usageOptions, unit.UsageStatus);
            var complianceBox = OptionBox(T("Статус на проверка", "Verification status"), ComplianceStatusOptions(), unit.ComplianceStatus);
            var verificationSourceBox = new TextBox { Header = T("Документ/извор на проверката", "Verification document/source"), Text = unit.VerificationSource };
            var verifiedByBox = new TextBox { Header = T("Проверил", "Verified by"), Text = unit.VerifiedBy };
            var verifiedTimeBox = DateBox(T("Датум на проверка", "Verification date"), unit.VerifiedTime);
            var noteBox = new TextBox { Header = T("Забелешка", "Note"), Text = unit.Note, AcceptsReturn = true, TextWrapping = TextWrapping.Wrap, MinHeight = 76 };
            var validationText = ValidationText();
            // These code sets make the save check refuse a type or legal-kind code that is not one
            // of the listed options, including the fallback codes used when nothing is selected.
            var unitTypeCodes = UnitTypeOptions().Select(option => option.Code).ToHashSet();
            var unitLegalKindCodes = LegalPartKindOptions().Select(option => option.Code).ToHashSet();
            // The guided common-part entry needs a common type, a subtype and a label before it can
            // be saved; null when nothing is missing.
            string? GuidedValidationText()
            {
                if (!guidedCommon) return null;
                if (!(SelectedCode(typeBox, "") is "common_space" or "common_installation" or "structural_element" or "common_land"))
                    return T("Изберете вид на заеднички дел или инсталација.", "Select a common part or installation type.");
                if (subtypeBox.SelectedItem is not RegistryOption)
                    return T("Изберете подвид на заедничкиот дел.", "Select the common-part subtype.");
                if (string.IsNullOrWhiteSpace(numberBox.Text))
                    return T("Внесете назив / ознака.", "Enter a name / label.");
                return null;
            }
            // Only type and legal-kind changes refresh the guided message here; the save handler
            // recomputes it independently.
            void RefreshForm()
            {
                validationText.Text = GuidedValidationText() ?? string.Empty;
            }
            typeBox.SelectionChanged += delegate { RefreshForm(); };
            legalKindBox.SelectionChanged += delegate { RefreshForm(); };
            RefreshForm();
            var identityGrid = TwoColumnGrid(typeBox, legalKindBox, subtypeBox, numberBox, entranceBox, floorBox, positionBox, parentBox);
            var areaGrid = TwoColumnGrid(area, titleDeedBox, usageBox, ownershipShareBox, shareMethodBox, ownershipShareSourceBox);
            var cadastralGrid = TwoColumnGrid(cadastralMunicipalityBox, cadastralParcelBox);
            // The panel is as wide as the window minus 120, capped at 860 and never below 1. For
            // example, a 700-wide window gives 580 and a 1200-wide window gives 860.
            var panel = new StackPanel { Spacing = 12, Width = Math.Max(1, Math.Min(860, WindowRoot.XamlRoot.Size.Width - 120)) };
            // The hidden controls are still read at save, so in guided mode they contribute the
            // values they were created with.
            if (guidedCommon)
            {
                numberBox.Header = T("Назив / ознака *", "Name / label *");
                numberBox.PlaceholderText = T("Пример: Скалиште А, Лифт А, Заеднички двор", "Example: Stairwell A, Lift A, Shared courtyard");
                subtypeBox.PlaceholderText = T("Изберете подвид *", "Select subtype *");
                usageBox.Visibility = Visibility.Collapsed;
                ownershipShareBox.Visibility = Visibility.Collapsed;
                shareMethodBox.Visibility = Visibility.Collapsed;
                ownershipShareSourceBox.Visibility = Visibility.Collapsed;
                ownershipShareLockedBox.Visibility = Visibility.Collapsed;
            }
            panel.Children.Add(LegalBasisPanel(
                T("Правна основа за евиденцијата", "Legal basis for the register"),
                T("Член 17 став (1) од Законот за домување го врзува уделот во заедничките делови со површината на посебниот дел. Член 113 ги определува податоците за регистарот и доставувањето промени до општината. Затоа се внесуваат идентификација, катастарски податоци, површина и документ за потврден удел; техничка усогласеност се означува само со проверени податоци и доказ.",
                    "Housing Law Article 17(1) links the common ownership share to the private unit area. Article 113 specifies registry data and submission of changes to the municipality. Identification, cadastral data, area and evidence of a confirmed share are therefore recorded; technical compliance requires validated data and evidence.")));
            panel.Children.Add(SectionText(T("Идентификација", "Identification")));
            panel.Children.Add(identityGrid);
            panel.Children.Add(beneficiariesPanel);
            panel.Children.Add(SectionText(T("Површина и удел", "Area and ownership share")));
            panel.Children.Add(areaGrid);
            panel.Children.Add(ownershipShareLockedBox);
            panel.Children.Add(SectionText(T("Катастар", "Cadastre")));
            panel.Children.Add(cadastralGrid);
            panel.Children.Add(SectionText(T("Правна и техничка проверка", "Legal and technical verification")));
            panel.Children.Add(TwoColumnGrid(complianceBox, verifiedTimeBox, verifiedByBox, verificationSourceBox));
            panel.Children.Add(noteBox);
            panel.Children.Add(validationText);
            var contentScroll = new ScrollViewer { Content = panel, MaxHeight = 640, HorizontalScrollMode = ScrollMode.Disabled, HorizontalScrollBarVisibility = ScrollBarVisibility.Disabled };
            // A source with ID 0 is treated as new for the title. Overriding the
            // ContentDialogMaxWidth resource is what lets the dialog grow to 960 wide.
            var dialog = new ContentDialog
            {
                XamlRoot = WindowRoot.XamlRoot,
                Title = source == null || source.ID == 0 ? T("Нов елемент", "New element") : T("Измени елемент", "Edit element"),
                Content = contentScroll,
                PrimaryButtonText = T("Зачувај", "Save"),
                CloseButtonText = T("Откажи", "Cancel"),
                DefaultButton = ContentDialogButton.Primary,
                Resources = { ["ContentDialogMaxWidth"] = 960d },
                MaxWidth = 960
            };
            // Guided mode puts the instructions above the scroll area in a two-row grid. The
            // instructions row is sized to its content and the scroll area takes the remaining
            // height.
            if (guidedCommon)
            {
                dialog.Title = T("Нов заеднички дел / инсталација", "New common part / installation");
                var guidancePanel = LegalBasisPanel(T("Што треба да внесете?", "What should you enter?"),
                    T("Се додава нов запис за зградата. 1. Изберете вид и подвид: на пример „Заедничка просторија → Скали“ или „Заедничка инсталација → Лифт“. 2. Внесете јасен назив/ознака. 3. Изберете влез и кат ако делот се однесува на нив; за целата зграда оставете „Цела зграда“. 4. Кликнете „Зачувај“. Внесувајте ги реалните заеднички делови еден по еден. * Задолжително за овој внес.",
                        "Add a new building record. 1. Select a type and subtype, such as Common space → Stairs or Common installation → Lift. 2. Enter a clear name/label. 3. Choose the entrance and floor if applicable; otherwise retain Entire building. 4. Select Save. Register the actual common parts individually. * Required for this entry."));
                var guidedContent = new Grid { RowSpacing = 12 };
                guidedContent.RowDefinitions.Add(new RowDefinition { Height = GridLength.Auto });
                guidedContent.RowDefinitions.Add(new RowDefinition());
                guidedContent.Children.Add(guidancePanel);
                // A XAML element can have only one parent, so the scroll viewer is detached from
                // the dialog before it is added to the grid.
                dialog.Content = null;
                // A shorter scroll area leaves room for the instructions: the window height minus
                // 380, kept between 180 and 520. For example, an 800-high window gives 420 and a
                // 500-high window gives 180.
                contentScroll.MaxHeight = Math.Max(180, Math.Min(520, WindowRoot.XamlRoot.Size.Height - 380));
                Grid.SetRow(contentScroll, 1);
                guidedContent.Children.Add(contentScroll);
                dialog.Content = guidedContent;
            }
            // The checks keep the subtype list, the legal kind, the parent and beneficiary fields
            // and the accessory label in step with the choices, and explain a refused save; they
            // work on the same controls.
            var checks = new UnitEditorChecks
            {
                unit = unit, window = this, floorBox = floorBox, entranceBox = entranceBox, parentBox = parentBox, numberBox = numberBox,
                typeBox = typeBox, subtypeBox = subtypeBox, guidedCommon = guidedCommon, legalKindBox = legalKindBox,
                beneficiariesPanel = beneficiariesPanel, positionBox = positionBox, validationText = validationText,
                beneficiaryChecks = beneficiaryChecks, ownershipShareBox = ownershipShareBox, ownershipShareSourceBox = ownershipShareSourceBox,
                ownershipShareLockedBox = ownershipShareLockedBox, titleDeedBox = titleDeedBox, verificationSourceBox = verificationSourceBox,
                complianceBox = complianceBox, verifiedByBox = verifiedByBox, verifiedTimeBox = verifiedTimeBox
            };
            // Running the subtype and legal-kind logic once before the handlers are attached makes
            // the opening state match the record. OnLegalKindChanged therefore has to cope with
            // null event args.
            checks.RefreshSubtypes();
            checks.OnLegalKindChanged(legalKindBox, null!);
            typeBox.SelectionChanged += checks.OnTypeChanged;
            legalKindBox.SelectionChanged += checks.OnLegalKindChanged;
            parentBox.SelectionChanged += checks.OnParentChanged;
            // Click handlers run in the order they are attached. The scroll step therefore only
            // sees a cancel already set by ValidateUnitDialog, and the check below runs last.
            dialog.PrimaryButtonClick += checks.ValidateUnitDialog;
            // A refused save's message sits under the last field: scroll down so it is seen.
            dialog.PrimaryButtonClick += (_, args) => { if (args.Cancel && !string.IsNullOrEmpty(validationText.Text)) contentScroll.ChangeView(null, contentScroll.ScrollableHeight, null); };
            dialog.PrimaryButtonClick += delegate(ContentDialog sender, ContentDialogButtonClickEventArgs args)
            {
                // Cancelling the click keeps the dialog open, so nothing is saved until every rule
                // holds. An apartment's or business unit's number must be an integer from 1 to
                // 100000; other parts carry a label (12а, Скалиште А). The deed number may be at
                // most 80 characters, the municipality 20 and the parcel 30. The verification date
                // may not be later than today. A subtype must be selected. Any selected entrance,
                // floor or parent must carry a numeric code; the empty code of "whole building" and
                // "no specific floor" stands for none.
                bool valid = GuidedValidationText() == null && unitTypeCodes.Contains(SelectedCode(typeBox, "apartment")) && unitLegalKindCodes.Contains(SelectedCode(legalKindBox, "unclassified")) && !string.IsNullOrWhiteSpace(numberBox.Text) && (!(SelectedCode(typeBox, "apartment") is "apartment" or "business") || int.TryParse(numberBox.Text.Trim(), out int unitNumber) && unitNumber > 0 && unitNumber <= 100000) && (string.IsNullOrWhiteSpace(titleDeedBox.Text.Trim()) || titleDeedBox.Text.Trim().Length <= 80) && (string.IsNullOrWhiteSpace(cadastralMunicipalityBox.Text.Trim()) || cadastralMunicipalityBox.Text.Trim().Length <= 20) && (string.IsNullOrWhiteSpace(cadastralParcelBox.Text.Trim()) || cadastralParcelBox.Text.Trim().Length <= 30) && (!verifiedTimeBox.Date.HasValue || verifiedTimeBox.Date.Value.Date <= DateTime.Today) && area.IsValid && ownershipShareBox.IsValid && subtypeBox.SelectedItem is RegistryOption && (parentBox.SelectedItem == null || int.TryParse((parentBox.SelectedItem as RegistryOption)?.Code, out _)) && (string.IsNullOrEmpty((entranceBox.SelectedItem as RegistryOption)?.Code) || int.TryParse((entranceBox.SelectedItem as RegistryOption)?.Code, out _)) && (string.IsNullOrEmpty((floorBox.SelectedItem as RegistryOption)?.Code) || int.TryParse((floorBox.SelectedItem as RegistryOption)?.Code, out _));
                // Cancel is only ever set to true here, so a refusal by an earlier handler stays
                // in place.
                if (!valid)
                    args.Cancel = true;
            };
            // Focus goes to the first thing still missing. An accessory part without a parent gets
            // the parent box. An apartment or business special unit gets the entrance, the floor
            // or the position box, in that order. Everything else gets the number box.
            dialog.Opened += delegate
            {
                if (!guidedCommon)
                {
                    typeBox.Focus(FocusState.Programmatic);
                    typeBox.IsDropDownOpen = true;
                }
                if (unit.LegalPartKind == "accessory" && !unit.ParentUnitID.HasValue) parentBox.Focus(FocusState.Programmatic);
                else if (unit.LegalPartKind == "special" && unit.UnitType is "apartment" or "business" && (!unit.EntranceID.HasValue || !unit.FloorID.HasValue || !unit.PositionFromLeft.HasValue)) { if (!unit.EntranceID.HasValue) entranceBox.Focus(FocusState.Programmatic); else if (!unit.FloorID.HasValue) floorBox.Focus(FocusState.Programmatic); else positionBox.Focus(FocusState.Programmatic); }
                else numberBox.Focus(FocusState.Programmatic);
            };
            // Maps each correction key to the control that should receive focus. "numbering"
            // follows the same rule as the Opened handler above. "cadastre" picks the first empty
            // cadastral field, ending with the parcel.
            var focusMap = new Dictionary<string, Control>();
            focusMap["new_common"] = typeBox; focusMap["area"] = area; focusMap["share"] = ownershipShareBox; focusMap["share_source"] = ownershipShareSourceBox; focusMap["classification"] = legalKindBox;
            focusMap["numbering"] = unit.LegalPartKind == "accessory" && !unit.ParentUnitID.HasValue ? parentBox : unit.LegalPartKind == "special" && unit.UnitType is "apartment" or "business" && (!unit.EntranceID.HasValue || !unit.FloorID.HasValue || !unit.PositionFromLeft.HasValue)
                ? (!unit.EntranceID.HasValue ? entranceBox : !unit.FloorID.HasValue ? floorBox : !unit.PositionFromLeft.HasValue ? positionBox : numberBox) : numberBox;
            focusMap["cadastre"] = string.IsNullOrWhiteSpace(unit.TitleDeedNumber) ? titleDeedBox : string.IsNullOrWhiteSpace(unit.CadastralMunicipality) ? cadastralMunicipalityBox : cadastralParcelBox;
            // When no special units exist there are no checkboxes, so the legal-kind box is used
            // instead.
            focusMap["beneficiaries"] = beneficiaryChecks.FirstOrDefault() ?? (Control)legalKindBox;
            // Picks the verification source if it is empty, then the verifier. Next comes the
            // compliance box, but only when a date is set and not in the future; otherwise it
            // falls back to the date box.
            focusMap["assessment"] = string.IsNullOrWhiteSpace(unit.VerificationSource) ? verificationSourceBox : string.IsNullOrWhiteSpace(unit.VerifiedBy) ? verifiedByBox : unit.VerifiedTime.HasValue && unit.VerifiedTime.Value.Date <= DateTime.Today ? complianceBox : verifiedTimeBox;
            WireCorrectionFocus(dialog, focusMap);
            // On cancel the record is returned untouched by the read-back below, but the caller
            // gets null.
            if (await dialog.ShowAsync() != ContentDialogResult.Primary)
                return null;
            // The fallback codes apply when nothing is selected, but the save check has already
            // refused those cases unless the fallback is itself a listed option.
            unit.UnitType = SelectedCode(typeBox, "apartment");
            unit.LegalPartKind = SelectedCode(legalKindBox, "unclassified");
            unit.SubtypeCode = (subtypeBox.SelectedItem as RegistryOption)?.Code ?? string.Empty;
            unit.UnitNumber = numberBox.Text.Trim();
            // The cast drops any fraction, so 3.7 becomes 3; an empty box gives null.
            unit.PositionFromLeft = DecimalValue(positionBox).HasValue ? (int?)DecimalValue(positionBox)!.Value : null;
            unit.ParentUnitID = (parentBox.SelectedItem as RegistryOption) is { } selectedParent && int.TryParse(selectedParent.Code, out int parentId) ? parentId : null;
            // The beneficiary list is replaced rather than merged. Only ticked boxes whose Tag is
            // an int count, so unticking every box leaves the list empty.
            unit.BeneficiaryUnitIDs.Clear();
            unit.BeneficiaryUnitIDs.AddRange(beneficiaryChecks.Where(check => check.IsChecked == true && check.Tag is int).Select(check => (int)check.Tag));
            unit.EntranceID = (entranceBox.SelectedItem as RegistryOption) is { } selectedEntrance && int.TryParse(selectedEntrance.Code, out int entranceId) ? entranceId : null;
            // The entrance and floor text fields are rebuilt from the chosen IDs. They become
            // empty when no entrance or floor is chosen or the ID is not found.
            unit.Entrance = _entrances.FirstOrDefault(entrance => entrance.ID == unit.EntranceID)?.Code ?? string.Empty;
            unit.FloorID = (floorBox.SelectedItem as RegistryOption) is { } selectedFloor && int.TryParse(selectedFloor.Code, out int floorId) ? floorId : null;
            unit.Floor = _floors.FirstOrDefault(floor => floor.ID == unit.FloorID)?.FloorNumber.ToString(CultureInfo.InvariantCulture) ?? string.Empty;
            unit.AreaM2 = DecimalValue(area);
            // With the lock off, the share keeps its previous value and any typed share is
            // discarded. The method becomes "article_17_area" and the source is cleared. For
            // example, ticking the lock on a common part still ends with OwnershipShareLocked
            // false.
            unit.OwnershipShareLocked = ownershipShareLockedBox.IsChecked == true && unit.LegalPartKind == "special";
            unit.OwnershipShare = unit.OwnershipShareLocked ? DecimalValue(ownershipShareBox) : unit.OwnershipShare;
            unit.OwnershipShareMethod = unit.OwnershipShareLocked ? SelectedCode(shareMethodBox, "official_document") : "article_17_area";
            unit.OwnershipShareSource = unit.OwnershipShareLocked ? ownershipShareSourceBox.Text.Trim() : string.Empty;
            unit.TitleDeedNumber = titleDeedBox.Text.Trim();
            unit.CadastralMunicipality = cadastralMunicipalityBox.Text.Trim();
            unit.CadastralParcel = cadastralParcelBox.Text.Trim();
            unit.UsageStatus = SelectedCode(usageBox, "unknown");
            unit.ComplianceStatus = SelectedCode(complianceBox, "unverified");
            unit.VerificationSource = verificationSourceBox.Text.Trim();
            unit.VerifiedBy = verifiedByBox.Text.Trim();
            // Stays null when no verification date is picked.
            unit.VerifiedTime = verifiedTimeBox.Date?.DateTime;
            unit.Note = noteBox.Text.Trim();
            return unit;
        }
    }
}
