/*
 * Shows a modal dialog for creating or editing one person or company linked to a building unit and
 * returns the edited record, or null when the dialog is not saved. EditParty starts from a clone
 * of the given record or from a new owner with defaults, and builds every input from that record.
 * Role, party type and invoice-start changes are wired to local helpers that show or hide fields
 * and bound the valid-to date. On Save the control values are written back into the same record
 * twice: once in the primary-button handler and again after ShowAsync returns. The invoice-holder
 * start is returned only when the holder box is checked.
 */
using BrileTra.Models;
using Microsoft.UI.Xaml;
using Microsoft.UI.Xaml.Controls;
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using System.Threading.Tasks;

namespace BrileTra.Views;

public sealed partial class BuildingUnitsWindow
{
    /// <summary>
    /// A null source means a new party. The unit supplies the new record's UnitID, the existing
    /// parties used for the primary default and the represented-owner list, and the invoice-holder
    /// records used to seed the invoice start date.
    /// </summary>
    private async Task<BuildingUnitPartyEditorResult?> EditParty(
        BuildingUnitPartyRecord? source,
        BuildingUnitRecord unit)
    {
        // A new party is primary only when no non-archived party of the unit is already primary.
        // For example, a unit whose only primary party is archived gives true, but one active
        // primary gives false.
        var party = source is not null
            ? CloneParty(source)
            : new BuildingUnitPartyRecord
            {
                UnitID = unit.ID,
                Role = "owner",
                PartyType = "individual",
                ValidFrom = DateTime.Today,
                IsPrimary = !unit.Parties.Any(existing => !existing.IsArchived && existing.IsPrimary)
            };

        // Each option box is preselected with the record's current code, so an edit reopens with
        // the stored role and type.
        var roleBox = OptionBox(T("Улога", "Role"), PartyRoleOptions(), party.Role);
        var partyTypeBox = OptionBox(T("Тип на лице", "Party type"), PartyTypeOptions(), party.PartyType);
        var nameBox = new TextBox { Header = T("Име", "Name"), Text = party.Name };
        var surnameBox = new TextBox { Header = T("Презиме", "Surname"), Text = party.Surname };
        var personalIdBox = new TextBox { Header = T("ЕМБГ/идентификатор", "Personal ID"), Text = party.PersonalID };
        var companyNameBox = new TextBox { Header = T("Назив на правно лице", "Company name"), Text = party.CompanyName };
        var taxNumberBox = new TextBox { Header = T("Даночен број", "Tax number"), Text = party.TaxNumber };
        var phoneBox = new TextBox { Header = T("Телефон", "Phone"), Text = party.Phone };
        var emailBox = new TextBox { Header = T("Е-пошта", "Email"), Text = party.Email };
        var addressBox = new TextBox { Header = T("Адреса", "Address"), Text = party.Address };
        // The share is limited to the range 0 to 100. It is kept on save only when the role is
        // owner.
        var shareBox = DecimalBox(T("Сопственички удел во делот (%)", "Ownership share in unit (%)"), party.SharePercent, 0, 100);
        // The empty code is a placeholder. It fails int.TryParse on save, so leaving it selected
        // stores no represented owner.
        var representedOptions = new List<RegistryOption> { new(string.Empty, T("Избери сопственик", "Select owner")) };
        // Candidates exclude archived parties, the party being edited (so it cannot represent
        // itself) and other authorized representatives. IDs are written with the invariant culture
        // so the selected code parses back to the same integer.
        representedOptions.AddRange(unit.Parties
            .Where(candidate =>
                !candidate.IsArchived &&
                candidate.ID != party.ID &&
                !string.Equals(candidate.Role, "authorized_representative", StringComparison.Ordinal))
            .OrderBy(candidate => candidate.DisplayName, StringComparer.CurrentCultureIgnoreCase)
            .Select(candidate => new RegistryOption(
                candidate.ID.ToString(CultureInfo.InvariantCulture),
                candidate.DisplayName)));
        // Preselects the stored represented owner's ID, or the placeholder when there is none.
        var representedOwnerBox = OptionBox(
            T("Сопственик што се застапува", "Represented owner"),
            representedOptions,
            party.RepresentedOwnerPartyID?.ToString(CultureInfo.InvariantCulture) ?? string.Empty);
        var evidenceReferenceBox = new TextBox
        {
            Header = T("Доказ за сопственост/овластување", "Ownership/authorization evidence"),
            Text = party.EvidenceDocumentReference
        };
        var evidenceDateBox = DateBox(T("Датум на документот", "Document date"), party.EvidenceDocumentDate);
        var personalDataNoticeDateBox = DateBox(
            T("Датум на известување за лични податоци", "Personal-data notice date"),
            party.PersonalDataNoticeDate);
        var municipalStatusBox = OptionBox(
            T("Доставување до општина", "Municipal submission"),
            MunicipalSubmissionStatusOptions(),
            party.MunicipalSubmissionStatus);
        var municipalDateBox = DateBox(T("Датум на доставување", "Submission date"), party.MunicipalSubmissionDate);
        var municipalReferenceBox = new TextBox
        {
            Header = T("Општинска/архивска референца", "Municipal/archive reference"),
            Text = party.MunicipalSubmissionReference
        };
        shareBox.ValueChanged += (_, _) => SyncRepresentedOwnerVisibility();
        var validFromBox = DateBox(T("Важи од", "Valid from"), party.ValidFrom);
        var validToBox = DateBox(T("Важи до", "Valid to"), party.ValidTo);
        var primaryBox = new CheckBox
        {
            Content = T("Примарен контакт за овој посебен дел", "Primary contact for this unit"),
            IsChecked = party.IsPrimary
        };
        var invoiceHolderBox = new CheckBox
        {
            Content = T("Носител на фактури за овој посебен дел", "Invoice holder for this unit"),
            IsChecked = party.IsInvoiceHolder
        };
        // Looks for an active, current invoice-holder record for this party: by the source ID when
        // editing, or by the new record's ID otherwise. Its start date seeds the invoice-start
        // picker.
        var currentHolder = unit.InvoiceHolders.FirstOrDefault(record =>
        {
            if (source is not null)
                return !record.IsArchived &&
                       record.IsCurrent &&
                       record.PartyID == source.ID;

            return !record.IsArchived &&
                   record.IsCurrent &&
                   record.PartyID == party.ID;
        });
        // The initial start falls back in order: the current holder's ValidFrom, then the party's
        // ValidFrom, then today.
        var invoiceHolderFromBox = DateBox(
            T("Носител на фактури од", "Invoice holder from"),
            currentHolder?.ValidFrom ?? party.ValidFrom ?? DateTime.Today);
        // The invoice-holder start cannot be picked later than now.
        invoiceHolderFromBox.MaxDate = DateTimeOffset.Now;
        var validationText = ValidationText();

        var individualPanel = ThreeColumnRow(nameBox, surnameBox, personalIdBox);
        var companyPanel = TwoColumnGrid(companyNameBox, taxNumberBox);
        var contactPanel = ThreeColumnRow(phoneBox, emailBox, addressBox);
        // An empty Grid fills the fourth slot, so validFrom and validTo share the first row and
        // the share box sits beside a blank cell.
        var ownershipPanel = TwoColumnGrid(validFromBox, validToBox, shareBox, new Grid());
        // The fixed 820 width relies on the dialog width limit being raised further down.
        var content = new StackPanel { Spacing = 11, Width = 820 };
        content.Children.Add(LegalBasisPanel(
            T("Правна основа", "Legal basis"),
            T("Член 19 став (1) точка 14 бара управителот да ја води и ажурира евиденцијата на сопствениците и корисниците согласно прописите за лични податоци. Член 113 став (1) точка 9 ги бара сопственикот или неговиот официјален претставник, а став (2) бара секоја промена веднаш да се достави до општината. Внесувајте само податоци потребни за оваа цел.",
                "Housing Law Article 19(1)(14) requires the manager to maintain owner/user records under personal-data rules. Article 113(1)(9) requires the owner or official representative, and paragraph (2) requires every change to be promptly submitted to the municipality. Enter only data needed for this purpose.")));
        content.Children.Add(TwoColumnGrid(roleBox, partyTypeBox));
        content.Children.Add(individualPanel);
        content.Children.Add(companyPanel);
        content.Children.Add(contactPanel);
        content.Children.Add(ownershipPanel);
        content.Children.Add(SectionText(T("Документарен доказ", "Documentary evidence")));
        content.Children.Add(representedOwnerBox);
        content.Children.Add(ThreeColumnRow(evidenceReferenceBox, evidenceDateBox, personalDataNoticeDateBox));
        content.Children.Add(SectionText(T("Доставување до општина", "Municipal submission")));
        content.Children.Add(ThreeColumnRow(municipalStatusBox, municipalDateBox, municipalReferenceBox));
        content.Children.Add(TwoColumnGrid(primaryBox, invoiceHolderBox));
        content.Children.Add(invoiceHolderFromBox);
        content.Children.Add(new TextBlock
        {
            Text = T(
                "За претходен месец изберете го вистинскиот почетен датум. И полето „Важи од“ на лицето, а за закупец и договорот за закуп, треба да го опфаќаат тој период.",
                "For an earlier month, select the actual start date. The person's valid-from date and, for a tenant, the lease must also cover that period."),
            TextWrapping = TextWrapping.Wrap
        });
        content.Children.Add(validationText);
        // The representative's owner is asked for only with that role.
        void SyncRepresentedOwnerVisibility() =>
            representedOwnerBox.Visibility = SelectedCode(roleBox, "owner") == "authorized_representative" ? Visibility.Visible : Visibility.Collapsed;
        // Shows the panel of the party type, the share for owners, and the invoice option for
        // owners and for tenants with a lease on the chosen start.
        void UpdatePartyVisibility() => new PartyEditorState
        {
            partyTypeBox = partyTypeBox, roleBox = roleBox, individualPanel = individualPanel, companyPanel = companyPanel,
            shareBox = shareBox, representedOwnerBox = representedOwnerBox, invoiceHolderBox = invoiceHolderBox,
            invoiceHolderFromBox = invoiceHolderFromBox, source = source, unit = unit, party = party, window = this
        }.UpdatePartyFields();
        // The person's valid-to cannot end before the invoices start.
        void SyncInvoiceHolderMinimum(DateTimeOffset? start)
        {
            // Clearing the property, rather than leaving the old value, removes the lower bound
            // when the invoice start is emptied. Visibility is then recomputed because the invoice
            // option depends on the chosen start.
            if (start is { } date) validToBox.MinDate = date;
            else validToBox.ClearValue(CalendarDatePicker.MinDateProperty);
            UpdatePartyVisibility();
        }
        partyTypeBox.SelectionChanged += (_, _) => UpdatePartyVisibility();
        roleBox.SelectionChanged += (_, _) => UpdatePartyVisibility();
        // args.NewDate is null when the picker is cleared, which takes the ClearValue branch.
        invoiceHolderFromBox.DateChanged += (_, args) => SyncInvoiceHolderMinimum(args.NewDate);
        // Runs once before the dialog opens so the initial layout matches the loaded role and
        // party type.
        UpdatePartyVisibility();
        // Only edits of an existing party pass the edited fields, together with the three
        // municipal boxes, to InvalidateMunicipalSubmissionOnChange. The personal-data notice date
        // and the invoice-holder start are not in that list.
        if (source is not null)
        {
            InvalidateMunicipalSubmissionOnChange(
                municipalStatusBox,
                municipalDateBox,
                municipalReferenceBox,
                roleBox, partyTypeBox, nameBox, surnameBox, personalIdBox,
                companyNameBox, taxNumberBox, phoneBox, emailBox, addressBox,
                shareBox, representedOwnerBox, evidenceReferenceBox, evidenceDateBox,
                validFromBox, validToBox, primaryBox, invoiceHolderBox);
        }

        // The ScrollViewer caps the height at 650 and disables horizontal scrolling, so the wide
        // form scrolls only vertically.
        var dialog = new ContentDialog
        {
            XamlRoot = WindowRoot.XamlRoot,
            Title = source is null ? T("Ново лице", "New person") : T("Измени лице", "Edit person"),
            Content = new ScrollViewer
            {
                Content = content,
                MaxHeight = 650,
                Padding = new Thickness(0, 0, 18, 0),
                HorizontalScrollBarVisibility = ScrollBarVisibility.Disabled,
                HorizontalScrollMode = ScrollMode.Disabled
            },
            PrimaryButtonText = T("Зачувај", "Save"),
            CloseButtonText = T("Откажи", "Cancel"),
            DefaultButton = ContentDialogButton.Primary
        };
        // Raises the dialog's width limit so the 820-wide content fits without being clipped.
        dialog.Resources["ContentDialogMaxWidth"] = 900d;

        // Copies the inputs into party when Save is pressed, before the dialog closes. It is
        // subscribed before WireCorrectionFocus is called, so any Save handling added there sees
        // the typed values.
        dialog.PrimaryButtonClick += (_, _) =>
        {
            party.Role = SelectedCode(roleBox, "owner");
            party.PartyType = SelectedCode(partyTypeBox, "individual");
            party.Name = nameBox.Text.Trim();
            party.Surname = surnameBox.Text.Trim();
            party.PersonalID = personalIdBox.Text.Trim();
            party.CompanyName = companyNameBox.Text.Trim();
            party.TaxNumber = taxNumberBox.Text.Trim();
            party.Phone = phoneBox.Text.Trim();
            party.Email = emailBox.Text.Trim();
            party.Address = addressBox.Text.Trim();
            // Non-owner roles store null here, even if the share box still holds a value.
            party.SharePercent = party.Role == "owner" ? DecimalValue(shareBox) : null;
            // A represented owner is stored only for the authorized_representative role with a
            // numeric selection. The placeholder or any other role gives null.
            party.RepresentedOwnerPartyID =
                party.Role == "authorized_representative" &&
                int.TryParse(SelectedCode(representedOwnerBox, string.Empty), out var representedOwnerId)
                    ? representedOwnerId
                    : null;
            party.EvidenceDocumentReference = evidenceReferenceBox.Text.Trim();
            // CalendarDatePicker yields a DateTimeOffset, and .DateTime.Date keeps only the
            // calendar day. A cleared picker stores null.
            party.EvidenceDocumentDate = evidenceDateBox.Date?.DateTime.Date;
            // The legal basis is always set to this fixed code, whatever was stored before.
            party.PersonalDataBasis = "housing_law_article_19_14";
            party.PersonalDataNoticeDate = personalDataNoticeDateBox.Date?.DateTime.Date;
            party.ValidFrom = validFromBox.Date?.DateTime.Date;
            party.ValidTo = validToBox.Date?.DateTime.Date;
            party.IsPrimary = primaryBox.IsChecked == true;
            party.IsInvoiceHolder = invoiceHolderBox.IsChecked == true;
            // Falls back to "pending" when no submission status is selected.
            party.MunicipalSubmissionStatus = SelectedCode(municipalStatusBox, "pending");
            party.MunicipalSubmissionDate = municipalDateBox.Date?.DateTime.Date;
            party.MunicipalSubmissionReference = municipalReferenceBox.Text.Trim();
        };
        // Maps correction keys to the control that should receive focus. The choices are made
        // once, from the values the record had when the dialog opened, not from later edits. The
        // name key points at the company-name box only if the party was a company.
        WireCorrectionFocus(
            dialog,
            new Dictionary<string, Control>
            {
                ["name"] = party.PartyType == "company" ? companyNameBox : nameBox,
                ["share"] = shareBox,
                ["holder"] = invoiceHolderBox,
                ["valid_from"] = validFromBox,
                ["valid_to"] = validToBox,
                ["evidence"] = evidenceReferenceBox,
                ["municipality"] = party.MunicipalSubmissionStatus != "submitted"
                    ? (Control)municipalStatusBox
                    : party.MunicipalSubmissionDate is null ||
                      party.MunicipalSubmissionDate.Value.Date > DateTime.Today
                        ? (Control)municipalDateBox
                        : municipalReferenceBox
            });

        // Cancel or light dismiss returns null, so the caller receives nothing from the controls.
        if (await dialog.ShowAsync() != ContentDialogResult.Primary)
            return null;

        // The inputs are read again after the dialog closes with Save, so the returned record
        // reflects the final control state.
        party.Role = SelectedCode(roleBox, "owner");
        party.PartyType = SelectedCode(partyTypeBox, "individual");
        party.Name = nameBox.Text.Trim();
        party.Surname = surnameBox.Text.Trim();
        party.PersonalID = personalIdBox.Text.Trim();
        party.CompanyName = companyNameBox.Text.Trim();
        party.TaxNumber = taxNumberBox.Text.Trim();
        party.Phone = phoneBox.Text.Trim();
        party.Email = emailBox.Text.Trim();
        party.Address = addressBox.Text.Trim();
        party.SharePercent = party.Role == "owner" ? DecimalValue(shareBox) : null;
        party.RepresentedOwnerPartyID =
            party.Role == "authorized_representative" &&
            int.TryParse(SelectedCode(representedOwnerBox, string.Empty), out var selectedOwnerId)
                ? selectedOwnerId
                : null;
        party.EvidenceDocumentReference = evidenceReferenceBox.Text.Trim();
        party.EvidenceDocumentDate = evidenceDateBox.Date?.DateTime.Date;
        party.PersonalDataBasis = "housing_law_article_19_14";
        party.PersonalDataNoticeDate = personalDataNoticeDateBox.Date?.DateTime.Date;
        party.ValidFrom = validFromBox.Date?.DateTime.Date;
        party.ValidTo = validToBox.Date?.DateTime.Date;
        party.IsPrimary = primaryBox.IsChecked == true;
        party.IsInvoiceHolder = invoiceHolderBox.IsChecked == true;
        party.MunicipalSubmissionStatus = SelectedCode(municipalStatusBox, "pending");
        party.MunicipalSubmissionDate = municipalDateBox.Date?.DateTime.Date;
        party.MunicipalSubmissionReference = municipalReferenceBox.Text.Trim();
        // The invoice-holder start date is returned only when the holder box is checked. Otherwise
        // it is null even if the picker still shows a date.
        var invoiceHolderFrom = party.IsInvoiceHolder
            ? invoiceHolderFromBox.Date?.DateTime.Date
            : null;

        // The second argument is always null in this method. The result carries the updated party
        // and the optional invoice-holder start.
        return new BuildingUnitPartyEditorResult(
            party,
            null,
            invoiceHolderFrom);
    }
}
