/*
 * Fills the details side of the building-units window for one selected unit, and keeps its party
 * list, lease list and completeness checklist in step with that selection. SelectUnit records the
 * unit, marks the matching row in the unit list and writes each field, showing a dash for blanks.
 * It then rebuilds the party and lease lists and the checklist before raising SelectedUnitChanged.
 * In the checklist, each unmet rule that has related field labels becomes a button that tints
 * those labels orange and scrolls to the first one. A version counter shared with
 * ClearCorrectionHighlight lets a newer highlight or selection cancel the timed reset of an older
 * one, and CountMissingChecks reuses the same evaluation to total unmet checks across several
 * units.
 */
using System.Globalization;
using System.Linq;
using BrileTra.Models;
using BrileTra.Services;
using Microsoft.UI;
using Microsoft.UI.Input;
using Microsoft.UI.Xaml;
using Microsoft.UI.Xaml.Automation;
using Microsoft.UI.Xaml.Controls;
using Microsoft.UI.Xaml.Input;
using Microsoft.UI.Xaml.Markup;
using Microsoft.UI.Xaml.Media;
using Microsoft.UI.Xaml.Media.Imaging;
using Windows.ApplicationModel.DataTransfer;
using Windows.Storage;
using Windows.Storage.Pickers;
using Windows.Storage.Search;

namespace BrileTra.Views;

public sealed partial class BuildingUnitsWindow : Window
{
    // ================================================================
    // Selection, details panel
    // ================================================================

    private void SelectUnit(BuildingUnitRecord? unit)
    {
        // Restores any labels left orange by a previous correction jump before the panel is
        // rewritten, and advances the highlight version so a pending timed reset does nothing.
        ClearCorrectionHighlight();
        // Must be set before RefreshPartyList, RefreshLeaseList and CreatePartyListItem run,
        // because they read this field rather than the parameter.
        _selectedUnit = unit;
        foreach (var item in _visibleUnits)
        {
            // At most one row ends up selected, and a null unit clears every row.
            item.IsSelected = unit is not null && item.UnitID == unit.ID;
        }

        EmptyDetailsPanel.Visibility = unit is null ? Visibility.Visible : Visibility.Collapsed;
        DetailsScrollViewer.Visibility = unit is null ? Visibility.Collapsed : Visibility.Visible;
        // With no unit, the lists are emptied and listeners receive null; the field texts keep
        // their old values but sit inside the hidden scroll viewer.
        if (unit is null)
        {
            _visibleParties.Clear();
            _visibleLeases.Clear();
            SelectedUnitChanged?.Invoke(null);
            return;
        }

        // Trim removes the stray space when either the type text or the unit number is empty.
        SelectedUnitTitleText.Text = $"{UnitTypeText(unit.UnitType)} {unit.UnitNumber}".Trim();
        SelectedUnitSubtitleText.Text = BuildUnitMetaLine(unit);
        // An archived unit is shown read-only, so every editing button is disabled.
        EditUnitButton.IsEnabled = !unit.IsArchived;
        ArchiveUnitButton.IsEnabled = !unit.IsArchived;
        AddPartyButton.IsEnabled = !unit.IsArchived;
        SetInvoiceHolderButton.IsEnabled = !unit.IsArchived;
        AddTenantButton.IsEnabled = !unit.IsArchived;

        UnitTypeValueText.Text = UnitTypeText(unit.UnitType);
        LegalPartKindValueText.Text = LegalPartKindText(unit.LegalPartKind);
        // The subtype label is looked up only among the options for this unit's type, so a code
        // that belongs to another type, or to no option, shows a dash.
        SubtypeValueText.Text = SubtypeOptions(unit.UnitType).FirstOrDefault(option => option.Code == unit.SubtypeCode)?.Label ?? "—";
        UnitNumberValueText.Text = string.IsNullOrWhiteSpace(unit.UnitNumber) ? "—" : unit.UnitNumber;
        EntranceValueText.Text = string.IsNullOrWhiteSpace(unit.Entrance) ? "—" : unit.Entrance!;
        FloorValueText.Text = string.IsNullOrWhiteSpace(unit.Floor) ? "—" : unit.Floor!;
        PositionValueText.Text = unit.PositionFromLeft?.ToString(CultureInfo.CurrentCulture) ?? "—";
        UsageStatusValueText.Text = UsageStatusText(unit.UsageStatus);
        // N2 uses the current culture, so 54.5 shows as 54.50 m² in a culture whose decimal
        // separator is a point.
        AreaValueText.Text = unit.AreaM2 is null ? "—" : $"{unit.AreaM2:N2} m²";

        // The share keeps six decimals, so 3.125 becomes 3.125000 %, followed by the method used
        // to derive the share.
        BuildingShareValueText.Text = unit.OwnershipShare is null
            ? "—"
            : $"{unit.OwnershipShare:N6} % · {OwnershipShareMethodText(unit.OwnershipShareMethod)}";
        TitleDeedValueText.Text = EmptyDash(unit.TitleDeedNumber);
        CadastralMunicipalityValueText.Text = EmptyDash(unit.CadastralMunicipality);
        CadastralParcelValueText.Text = EmptyDash(unit.CadastralParcel);
        UnitNoteValueText.Text = EmptyDash(unit.Note);
        // The parent is resolved from the whole registry, archived units included, and an ID with
        // no matching unit shows a dash.
        var parentUnit = unit.ParentUnitID is null
            ? null
            : _registry.Units.FirstOrDefault(candidate => candidate.ID == unit.ParentUnitID.Value);
        ParentUnitValueText.Text = parentUnit is null ? "—" : $"{UnitTypeText(parentUnit.UnitType)} {parentUnit.UnitNumber}".Trim();
        // Beneficiary IDs that match no registry unit are skipped, and the rest are listed by unit
        // number using the natural comparer.
        BeneficiariesValueText.Text = unit.BeneficiaryUnitIDs.Count == 0
            ? "—"
            : string.Join(", ", _registry.Units
                .Where(candidate => unit.BeneficiaryUnitIDs.Contains(candidate.ID))
                .OrderBy(candidate => candidate.UnitNumber, NaturalTextComparer.Instance)
                .Select(candidate => $"{UnitTypeText(candidate.UnitType)} {candidate.UnitNumber}".Trim()));
        ComplianceStatusValueText.Text = ComplianceStatusOptions().FirstOrDefault(option => option.Code == unit.ComplianceStatus)?.Label ?? "—";
        VerifiedTimeValueText.Text = unit.VerifiedTime?.ToString("d", CultureInfo.CurrentCulture) ?? "—";
        VerifiedByValueText.Text = EmptyDash(unit.VerifiedBy);
        VerificationSourceValueText.Text = EmptyDash(unit.VerificationSource);

        // These run after every field is written and before the event, so listeners see a fully
        // refreshed panel.
        RefreshPartyList();
        RefreshLeaseList();
        RenderCompleteness(unit);
        SelectedUnitChanged?.Invoke(unit.ID);
    }

    private void RefreshPartyList()
    {
        // The selected party's ID is saved because clearing the collection drops the list's
        // selection. It is reapplied by ID after the rebuild and becomes null if that party is now
        // filtered out.
        var selectedPartyId = (PartiesList.SelectedItem as BuildingUnitPartyListItem)?.Record.ID;
        _visibleParties.Clear();
        if (_selectedUnit is null)
        {
            NoPartiesText.Visibility = Visibility.Visible;
            return;
        }

        // Archived parties appear only while the history toggle is on, and they sort after active
        // ones. Within each group, parties are ordered by role, then invoice holders first, then
        // primary contacts first, then by name ignoring case.
        foreach (var party in _selectedUnit.Parties
            .Where(party => ShowHistoryToggle.IsOn || !party.IsArchived)
            .OrderBy(party => party.IsArchived ? 1 : 0)
            .ThenBy(party => PartyRoleOrder(party.Role))
            .ThenByDescending(party => party.IsInvoiceHolder)
            .ThenByDescending(party => party.IsPrimary)
            .ThenBy(party => party.DisplayName, StringComparer.CurrentCultureIgnoreCase))
        {
            _visibleParties.Add(CreatePartyListItem(party));
        }

        NoPartiesText.Visibility = _visibleParties.Count == 0 ? Visibility.Visible : Visibility.Collapsed;
        PartiesList.SelectedItem = _visibleParties.FirstOrDefault(item => item.Record.ID == selectedPartyId);
    }

    private BuildingUnitPartyListItem CreatePartyListItem(BuildingUnitPartyRecord party)
    {
        // Phone and email pass through the masking helpers, and blank results are dropped so no
        // dangling separator appears; a party with only a phone shows just the masked phone.
        var contactLine = string.Join(" · ",
            new[] { MaskPhone(party.Phone), MaskEmail(party.Email) }.Where(value => !string.IsNullOrWhiteSpace(value)));
        // Archived parties are muted whatever their role. Active owners get the success brush,
        // tenants get the accent brush, and any other role gets the muted brush.
        var roleBrush = party.IsArchived
            ? ThemePalette.Brush(WindowRoot, "VelriMexMutedTextBrush")
            : party.Role == "owner"
                ? ThemePalette.Brush(WindowRoot, "VelriMexSuccessBrush")
                : party.Role == "tenant"
                    ? ThemePalette.Brush(WindowRoot, "VelriMexAccentBrush")
                    : ThemePalette.Brush(WindowRoot, "VelriMexMutedTextBrush");
        // The pieces are joined with " · " in a fixed order: from, to, ownership share (owners
        // only), archived flag, evidence, and finally the submission status, which is always
        // present.
        var validity = new List<string>();
        if (party.ValidFrom is not null)
        {
            // Dates use a fixed dd.MM.yyyy pattern, unlike the culture-dependent short date used
            // for the verification time.
            validity.Add($"{T("Од", "From")} {party.ValidFrom:dd.MM.yyyy}");
        }

        if (party.ValidTo is not null)
        {
            validity.Add($"{T("До", "To")} {party.ValidTo:dd.MM.yyyy}");
        }

        if (party.Role == "owner" && party.SharePercent is not null)
        {
            validity.Add($"{T("Сопственост", "Ownership")} {party.SharePercent:N2}%");
        }

        if (party.IsArchived)
        {
            validity.Add(T("Архивирано", "Archived"));
        }

        if (!string.IsNullOrWhiteSpace(party.EvidenceDocumentReference))
        {
            validity.Add($"{T("Доказ", "Evidence")}: {party.EvidenceDocumentReference}");
        }

        validity.Add(MunicipalSubmissionStatusText(party.MunicipalSubmissionStatus));

        // A party can be changed only when both the party and the selected unit are active.
        return new BuildingUnitPartyListItem
        {
            Record = party,
            DisplayName = string.IsNullOrWhiteSpace(party.DisplayName) ? T("Без назив", "Unnamed") : party.DisplayName,
            RoleText = PartyRoleText(party.Role),
            RoleBrush = roleBrush,
            InvoiceHolderText = party.IsInvoiceHolder ? T("• носител на фактури", "• invoice holder") : string.Empty,
            PrimaryText = party.IsPrimary ? T("• примарен контакт", "• primary contact") : string.Empty,
            DetailsLine = contactLine.Length == 0 ? T("Нема контакт-податоци", "No contact details") : contactLine,
            ValidityLine = string.Join(" · ", validity),
            CanChange = !party.IsArchived && _selectedUnit is not null && !_selectedUnit.IsArchived
        };
    }

    private void RefreshLeaseList()
    {
        _visibleLeases.Clear();
        if (_selectedUnit is null)
        {
            NoLeasesText.Visibility = Visibility.Visible;
            return;
        }

        // Uses the same history filter as parties. Active leases come first, then the newest start
        // date, and a higher ID breaks ties; with descending order on nullable dates, a lease with
        // no start date sorts after dated ones.
        foreach (var lease in _selectedUnit.Leases
            .Where(lease => ShowHistoryToggle.IsOn || !lease.IsArchived)
            .OrderBy(lease => lease.IsArchived ? 1 : 0)
            .ThenByDescending(lease => lease.StartDate)
            .ThenByDescending(lease => lease.ID))
        {
            // The tenant is found among all of the unit's parties, archived ones included, so the
            // heading still names a tenant whose record is archived; an ID with no match gives
            // "Unknown tenant".
            var tenant = _selectedUnit.Parties.FirstOrDefault(party => party.ID == lease.TenantPartyID);
            var startDate = lease.StartDate?.ToString("dd.MM.yyyy", CultureInfo.CurrentCulture) ?? "—";
            // A missing end date reads as open-ended, while a missing start date shows a dash.
            var endDate = lease.EndDate?.ToString("dd.MM.yyyy", CultureInfo.CurrentCulture) ?? T("неопределено", "open-ended");
            _visibleLeases.Add(new BuildingUnitLeaseListItem
            {
                Record = lease,
                Heading = $"{T("Договор", "Agreement")} {EmptyDash(lease.ContractNumber)} · {tenant?.DisplayName ?? T("Непознат закупец", "Unknown tenant")}",
                PeriodLine = $"{startDate} – {endDate}",
                DocumentLine = $"{(string.IsNullOrWhiteSpace(lease.DocumentReference) ? T("Недостига поврзан документ", "Linked document is missing") : $"{T("Документ", "Document")}: {lease.DocumentReference}")} · {MunicipalSubmissionStatusText(lease.MunicipalSubmissionStatus)}",
                CanChange = !lease.IsArchived && !_selectedUnit.IsArchived
            });
        }

        NoLeasesText.Visibility = _visibleLeases.Count == 0 ? Visibility.Visible : Visibility.Collapsed;
    }

    private void RenderCompleteness(BuildingUnitRecord unit)
    {
        // The panel is rebuilt from scratch on every selection, so rows from the previous unit
        // never linger.
        CompletenessItemsPanel.Children.Clear();
        // Each row pairs one flag from the evaluation with a sentence and the labels of the fields
        // to fix. The sentence changes with the legal kind or usage status wherever the rule
        // itself changes.
        var evaluation = Evaluate(unit);
        AddCompletenessRow(
            evaluation.HasOwner,
            T("Внесен е најмалку еден активен сопственик", "At least one active owner is entered"),
            PartiesTitleText);
        AddCompletenessRow(
            evaluation.OwnerSharesComplete,
            T("Сопственичките удели во делот изнесуваат 100%", "Ownership shares in the unit total 100%"),
            PartiesTitleText);
        // Only special parts need an independent building share; accessory parts need just an
        // area, and common parts carry no share.
        AddCompletenessRow(
            evaluation.HasAreaAndBuildingShare,
            unit.LegalPartKind == "special"
                ? T("Внесени се површина и процентуален удел во зградата", "Area and building ownership share are entered")
                : unit.LegalPartKind == "accessory"
                    ? T("Внесена е површината на споредниот дел; нема независен удел", "The accessory-part area is entered; it has no independent share")
                    : T("Заедничкиот дел нема независен сопственички удел", "The common part has no independent ownership share"),
            AreaLabelText,
            BuildingShareLabelText);
        AddCompletenessRow(
            evaluation.HasCadastre,
            unit.LegalPartKind == "special" || unit.UnitType == "common_land"
                ? T("Внесени се имотен лист и катастарски податоци", "Title deed and cadastral data are entered")
                : T("Катастарски податоци не се задолжителни за оваа категорија", "Cadastral data are not required for this category"),
            TitleDeedLabelText,
            CadastralMunicipalityLabelText,
            CadastralParcelLabelText);
        AddCompletenessRow(
            evaluation.HasValidRentalData,
            unit.UsageStatus == "rented"
                ? T("Има активен закупец со договор и документ", "An active tenant, agreement and document are entered")
                : T("Не е потребен договор за закуп", "A lease agreement is not required"),
            LeasesTitleText);
        AddCompletenessRow(
            evaluation.HasInvoiceHolder,
            T("Избран е еден активен носител на фактури", "One active invoice holder is selected"),
            PartiesTitleText);
        AddCompletenessRow(
            evaluation.HasLegalClassification,
            T("Утврдена е законската категорија на делот", "The legal category of the part is established"),
            LegalPartKindLabelText);
        // The numbering text and its target labels come from two switches with the same cases, so
        // any new case must be added to both.
        AddCompletenessRow(
            evaluation.HasLawfulNumbering,
            NumberingCompletenessText(unit),
            NumberingCorrectionLabels(unit));
        AddCompletenessRow(
            evaluation.HasEvidence,
            T("Тековните сопственици и претставници имаат важечки доказ", "Current owners and representatives have valid evidence"),
            PartiesTitleText);
        AddCompletenessRow(
            evaluation.HasMunicipalSubmission,
            T("Тековните лица и закупи имаат доказ за општинско доставување или не е потребно", "Current parties and leases have submission evidence or submission is not required"),
            PartiesTitleText,
            LeasesTitleText);
        AddCompletenessRow(
            evaluation.HasTechnicalEvidence,
            T("Техничката проверка има документ, проверувач, датум и валидни детали", "Technical verification has a document, reviewer, date and valid details"),
            ComplianceStatusLabelText,
            VerificationSourceLabelText,
            VerifiedByLabelText,
            VerifiedTimeLabelText);
    }

    private string NumberingCompletenessText(BuildingUnitRecord unit)
    {
        return unit.LegalPartKind switch
        {
            "accessory" => T("Ознаката со кирилична наставка и врската со матичниот посебен дел се евидентирани", "The Cyrillic-suffix label and link to the parent special part are recorded"),
            "special" when unit.UnitType is "apartment" or "business" => T("Бројот, влезот, катот и редоследот од лево се внесени без прескокнување", "The number, entrance, floor and left-to-right position are recorded without gaps"),
            _ => T("Бројот/ознаката на елементот е евидентиран", "The element number/label is recorded")
        };
    }

    private TextBlock[] NumberingCorrectionLabels(BuildingUnitRecord unit)
    {
        return unit.LegalPartKind switch
        {
            "accessory" => [UnitNumberLabelText, ParentUnitLabelText],
            "special" when unit.UnitType is "apartment" or "business" => [UnitNumberLabelText, EntranceLabelText, FloorLabelText, PositionLabelText],
            _ => [UnitNumberLabelText]
        };
    }


    private void AddCompletenessRow(bool complete, string text, params TextBlock[] correctionLabels)
    {
        // Column 0 sizes itself to the status icon, and column 1 takes the remaining width for the
        // wrapping text.
        var content = new Grid { ColumnSpacing = 9 };
        content.ColumnDefinitions.Add(new ColumnDefinition { Width = GridLength.Auto });
        content.ColumnDefinitions.Add(new ColumnDefinition());
        var iconBrush = complete ? ThemePalette.Brush(WindowRoot, "VelriMexSuccessBrush") : ThemePalette.Brush(WindowRoot, "VelriMexErrorBrush");
        content.Children.Add(new FontIcon
        {
            Glyph = complete ? "\uE73E" : "\uEA39",
            Foreground = iconBrush,
            FontSize = 15,
            VerticalAlignment = VerticalAlignment.Center
        });
        var textBlock = new TextBlock
        {
            Text = text,
            Foreground = complete ? ThemePalette.Brush(WindowRoot, "VelriMexTextBrush") : iconBrush,
            TextWrapping = TextWrapping.Wrap,
            VerticalAlignment = VerticalAlignment.Center
        };
        Grid.SetColumn(textBlock, 1);
        content.Children.Add(textBlock);

        // Met rules and rules with no related fields stay plain rows; only an unmet rule that has
        // labels becomes a clickable button.
        if (complete || correctionLabels.Length == 0)
        {
            CompletenessItemsPanel.Children.Add(content);
            return;
        }

        var button = new Button
        {
            Content = content,
            Padding = new Thickness(0),
            HorizontalAlignment = HorizontalAlignment.Stretch,
            HorizontalContentAlignment = HorizontalAlignment.Left,
            Background = new SolidColorBrush(Colors.Transparent),
            BorderThickness = new Thickness(0)
        };
        // The async lambda lets the click return at once while the highlight waits out its delay.
        button.Click += async (_, _) => await NavigateToCorrectionAsync(correctionLabels);
        // The button's content is a grid, so the rule text is set as its accessible name for
        // screen readers.
        AutomationProperties.SetName(button, text);
        CompletenessItemsPanel.Children.Add(button);
    }

    private async Task NavigateToCorrectionAsync(TextBlock[] labels)
    {
        if (labels.Length == 0)
        {
            return;
        }

        // Clearing first restores labels from any earlier jump and advances the version, which
        // this call then captures as its own.
        ClearCorrectionHighlight();
        var animationVersion = _correctionHighlightVersion;
        var attentionBrush = new SolidColorBrush(Colors.Orange);
        // Distinct stops a label listed twice from saving the orange brush as its original colour,
        // which would leave it orange after the restore.
        foreach (var label in labels.Distinct())
        {
            _correctionHighlights.Add((label, label.Foreground));
            label.Foreground = attentionBrush;
        }

        // Scrolls so the first label sits near the top of the view, about 8% down from the top
        // edge.
        labels[0].StartBringIntoView(new BringIntoViewOptions
        {
            AnimationDesired = true,
            VerticalAlignmentRatio = 0.08
        });
        // After 1.4 seconds the highlight is removed only if no clear has happened in the
        // meantime. A newer jump or a new selection raises the version, so this stale reset is
        // skipped and does not wipe their highlight.
        await Task.Delay(1_400);
        if (animationVersion == _correctionHighlightVersion)
        {
            ClearCorrectionHighlight();
        }
    }

    private void ClearCorrectionHighlight()
    {
        // Every call advances the version, even when there is nothing to restore, and that is what
        // cancels pending timed resets.
        _correctionHighlightVersion++;
        foreach (var (label, originalForeground) in _correctionHighlights)
        {
            label.Foreground = originalForeground;
        }

        _correctionHighlights.Clear();
    }

    public int? CountMissingChecks(IEnumerable<int> unitIds)
    {
        // Duplicate IDs collapse in the set, so each unit is counted once.
        var ids = unitIds.ToHashSet();
        var units = _registry.Units.Where(unit => !unit.IsArchived && ids.Contains(unit.ID)).ToList();
        // Any ID without a matching active unit makes the counts differ, and the result is then
        // null rather than a partial total; an empty input gives 0.
        if (units.Count != ids.Count)
        {
            return null;
        }

        // The 11 matches the number of rows RenderCompleteness draws; for example, two units with
        // 9 and 11 completed checks give 2 + 0 = 2.
        return units.Sum(unit => 11 - Evaluate(unit).CompletedChecks);
    }
}
