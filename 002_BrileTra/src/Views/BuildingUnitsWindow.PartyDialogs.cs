/*
 * Builds and runs, entirely in code, the dialogs through which a unit's people are added or edited
 * and the person who receives the unit's invoices is changed. Each dialog reads the unit's current
 * parties, leases and invoice holders to fill and limit its controls. It checks the input in the
 * primary-button handler while the dialog is still open, and only then hands a record to the
 * service and reloads the registry. The holder dialog can close itself through a follow-up button
 * and open the party or lease dialog for the gap it found, so the two flows call into each other.
 * A static helper wires edits on chosen controls to clear a registry submission.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Linq;
using System.Threading.Tasks;
using BrileTra.Models;
using BrileTra.Services;
using Microsoft.UI;
using Microsoft.UI.Windowing;
using Microsoft.UI.Xaml;
using Microsoft.UI.Xaml.Controls;
using Microsoft.UI.Xaml.Media;
using Windows.UI;
using Windows.ApplicationModel.DataTransfer;

namespace BrileTra.Views;

public sealed partial class BuildingUnitsWindow
{
    /// <summary>
    /// Opens the add/edit form for one party of the unit; a null party means a new record, and each
    /// control starts from the party's stored value or a default. Validation runs inside
    /// PrimaryButtonClick and cancels the close on the first failed rule, so the save after the
    /// await only runs for input that passed every check. Being async void, the method returns to
    /// its caller at the first await and the save runs later.
    /// </summary>
    async void ShowAddPartyDialog(BuildingUnitRecord unit, BuildingUnitPartyRecord? party = null)
    {
        var partyTypeBox = new ComboBox { Header = T("Вид", "Type") };
        foreach (var option in _service.PartyTypes())
            partyTypeBox.Items.Add(new ComboBoxItem { Content = option.Label, Tag = option.Code });
        // New parties start as "individual"; edits select the stored type code.
        SelectByTag(partyTypeBox, party?.PartyType ?? "individual");

        var roleBox = new ComboBox { Header = T("Улога", "Role") };
        foreach (var option in _service.PartyRoles())
            roleBox.Items.Add(new ComboBoxItem { Content = option.Label, Tag = option.Code });
        SelectByTag(roleBox, party?.Role ?? "owner");

        var representedOwnerBox = new ComboBox
        {
            Header = T("Застапува сопственик", "Represented owner"),
            PlaceholderText = T("Избери сопственик", "Select owner"),
            MinWidth = 240
        };
        // Candidates for the represented owner are the unit's non-archived owners other than the
        // party being edited, so a representative cannot point at itself. They are sorted by
        // display name ignoring case, and each item's tag holds the owner ID as text, which the
        // save parses back to an int.
        foreach (var owner in unit.Parties
                     .Where(p => !p.IsArchived && p.Role == "owner" && (party == null || p.ID != party.ID))
                     .OrderBy(p => p.DisplayName, StringComparer.OrdinalIgnoreCase))
            representedOwnerBox.Items.Add(new ComboBoxItem { Content = owner.DisplayName, Tag = owner.ID.ToString() });
        // Restores the stored link by comparing item tags with the ID as text, ordinally; if that
        // owner is archived or no longer an owner, no item matches and the box stays empty.
        if (party?.RepresentedOwnerPartyID is int representedOwnerId)
            foreach (var item in representedOwnerBox.Items.OfType<ComboBoxItem>())
                if (string.Equals(item.Tag?.ToString(), representedOwnerId.ToString(), StringComparison.Ordinal))
                    representedOwnerBox.SelectedItem = item;
        // Shows the represented-owner box only while the role code is "authorized_representative";
        // hiding it does not clear the selection.
        void UpdateRoleFields()
        {
            var representsOwner = SelectedCode(roleBox, "owner") == "authorized_representative";
            representedOwnerBox.Visibility = representsOwner ? Visibility.Visible : Visibility.Collapsed;
        }
        roleBox.SelectionChanged += (_, _) => UpdateRoleFields();
        // Called once directly so the box's visibility matches the initially selected role before
        // the user changes anything.
        UpdateRoleFields();

        var companyNameBox = new TextBox { Header = T("Назив", "Company name"), Text = party?.CompanyName ?? "", MinWidth = 280 };
        var nameBox = new TextBox { Header = T("Име", "First name"), Text = party?.Name ?? "" };
        var surnameBox = new TextBox { Header = T("Презиме", "Last name"), Text = party?.Surname ?? "" };
        var validFromBox = new CalendarDatePicker { Header = T("Важи од", "Valid from"), PlaceholderText = T("Датум", "Date"), MinWidth = 180 };
        if (TryParseDate(party?.ValidFrom, out var validFrom)) validFromBox.Date = validFrom;
        var validToBox = new CalendarDatePicker { Header = T("Важи до", "Valid to"), PlaceholderText = T("Моментално важи", "Valid until changed"), MinWidth = 180 };
        if (TryParseDate(party?.ValidTo, out var validTo)) validToBox.Date = validTo;
        // New parties start at 0 percent; the box limits entry to 0 to 100, and the owner rules in
        // the save handler further require a value above zero.
        var shareBox = new NumberBox { Header = T("Сопственички удел %", "Ownership share %"), Value = party == null ? 0 : (double)party.OwnershipSharePercent, Minimum = 0, Maximum = 100, MinWidth = 160 };
        var invoiceHolderBox = new CheckBox { Content = T("Носител на фактура", "Invoice holder"), IsChecked = party?.IsInvoiceHolder == true, Margin = new Thickness(0, 24, 0, 0) };
        var invoiceHolderFromBox = new CalendarDatePicker
        {
            Header = T("Почнува да фактурира од", "Invoicing starts"),
            MinWidth = 210,
            Visibility = party?.IsInvoiceHolder == true ? Visibility.Visible : Visibility.Collapsed
        };
        // Keeps the invoicing-start picker in step with the invoice-holder box. Unchecking hides
        // the picker and clears its date. For a party stored as a tenant, or when the unit has no
        // current holder with a ValidFrom that parses as an int, the picker is unbounded and
        // defaults to the valid-from date or now. Otherwise it is bounded by the current holder's
        // start month. resetForNewHolder chooses between moving the date to today and keeping the
        // one already in the picker.
        void UpdateInvoiceHolderStart(bool resetForNewHolder = true)
        {
            var visible = invoiceHolderBox.IsChecked == true;
            invoiceHolderFromBox.Visibility = visible ? Visibility.Visible : Visibility.Collapsed;
            if (!visible)
            {
                invoiceHolderFromBox.Date = null;
                return;
            }

            // Uses the role saved on the party, not the role box selection, so a new party (null
            // role) never takes this branch.
            if (string.Equals(party?.Role, "tenant", StringComparison.OrdinalIgnoreCase))
            {
                invoiceHolderFromBox.ClearValue(CalendarDatePicker.MinDateProperty);
                invoiceHolderFromBox.ClearValue(CalendarDatePicker.MaxDateProperty);
                invoiceHolderFromBox.Date = validFromBox.Date ?? DateTimeOffset.Now;
                return;
            }

            var current = _service.CurrentInvoiceHolder(unit, DateTime.Today);
            // The current holder's ValidFrom is parsed as a whole year number and paired with
            // ValidFromMonth; a value that does not parse falls to the unbounded else branch.
            if (current != null && int.TryParse(current.ValidFrom, out var currentYear))
            {
                // Example: ValidFrom "Y" with ValidFromMonth 3 gives a minimum of the 1st of March
                // of year Y and a latest switch on the 15th. While today is on or before that
                // 15th, the maximum is set to it; after that, no maximum is set here.
                var monthStart = new DateTime(currentYear, current.ValidFromMonth, 1);
                var latestSwitch = new DateTime(currentYear, current.ValidFromMonth, 15);
                invoiceHolderFromBox.MinDate = monthStart;
                if (DateTime.Today <= latestSwitch)
                    invoiceHolderFromBox.MaxDate = latestSwitch;
                // Today is used for a new holder or when resetting; only an edited party that is
                // already a holder, with resetForNewHolder false, keeps the picker's current date.
                invoiceHolderFromBox.Date = resetForNewHolder || party?.IsInvoiceHolder != true
                    ? DateTime.Today
                    : invoiceHolderFromBox.Date;
            }
            else
            {
                invoiceHolderFromBox.ClearValue(CalendarDatePicker.MinDateProperty);
                invoiceHolderFromBox.ClearValue(CalendarDatePicker.MaxDateProperty);
                invoiceHolderFromBox.Date = validFromBox.Date ?? DateTimeOffset.Now;
            }
        }
        // Checking the box resets the date to today only for a new party, so editing a holder does
        // not move its date. Unchecking passes false, but that path clears the date anyway.
        invoiceHolderBox.Checked += (_, _) => UpdateInvoiceHolderStart(party == null);
        invoiceHolderBox.Unchecked += (_, _) => UpdateInvoiceHolderStart(false);
        // The initial call passes false so an edited holder's picker is shown and bounded without
        // being moved to today.
        UpdateInvoiceHolderStart(false);

        var solePartyBox = new CheckBox { Content = T("Единствено лице без сопственик", "Only person without landlord"), IsChecked = party?.IsSolePartyWithoutLandlord == true };
        var taxNumberBox = new TextBox { Header = T("ДДВ/Даночен број", "VAT/Tax number"), Text = party?.TaxNumber ?? "" };
        var personalIdBox = new TextBox { Header = T("ЕМБГ", "Personal ID"), Text = party?.PersonalID ?? "" };
        var evidenceReferenceBox = new TextBox { Header = T("Документарен доказ (задолжително)", "Documentary evidence (required)"), Text = party?.EvidenceReference ?? "", MinWidth = 280 };
        var phoneBox = new TextBox { Header = T("Телефон", "Phone"), Text = party?.Phone ?? "" };
        var emailBox = new TextBox { Header = T("Е-пошта", "Email"), Text = party?.Email ?? "" };
        var addressBox = new TextBox { Header = T("Адреса", "Address"), Text = party?.Address ?? "", MinWidth = 280 };
        var personalDataNoticeDateBox = new CalendarDatePicker
        {
            Header = T("Известен за обработка на лични податоци од", "Notified for personal data processing from")
        };
        if (TryParseDate(party?.PersonalDataNoticeDate, out var personalDataNoticeDate))
            personalDataNoticeDateBox.Date = personalDataNoticeDate;
        var municipalStatusBox = new ComboBox { Header = T("Статус во евиденција", "Registry status") };
        foreach (var option in _service.MunicipalStatuses())
            municipalStatusBox.Items.Add(new ComboBoxItem { Content = option.Label, Tag = option.Code });
        // An empty stored status falls back to "pending" through Blank before the item is
        // selected.
        SelectByTag(municipalStatusBox, Blank(party?.MunicipalRegistrationStatus, "pending"));
        var municipalDateBox = new CalendarDatePicker { Header = T("Датум на доставена промена", "Change delivery date") };
        if (TryParseDate(party?.MunicipalRegistrationDate, out var municipalDate)) municipalDateBox.Date = municipalDate;
        var municipalReferenceBox = new TextBox { Header = T("Општинска/архивска реф.", "Municipal/archive ref."), Text = party?.MunicipalRegistrationReference ?? "", MinWidth = 280 };

        // Sets the form's layout order; horizontal rows pair related fields, and the red text
        // block at the end shows the first failed rule.
        var panel = new StackPanel { Spacing = 10, MinWidth = 360 };
        panel.Children.Add(partyTypeBox); panel.Children.Add(companyNameBox); panel.Children.Add(nameBox); panel.Children.Add(surnameBox);
        panel.Children.Add(roleBox); panel.Children.Add(representedOwnerBox);
        panel.Children.Add(new StackPanel { Orientation = Orientation.Horizontal, Spacing = 12, Children = { validFromBox, validToBox } });
        panel.Children.Add(new StackPanel { Orientation = Orientation.Horizontal, Spacing = 12, Children = { shareBox, invoiceHolderBox } });
        panel.Children.Add(invoiceHolderFromBox);
        panel.Children.Add(solePartyBox);
        panel.Children.Add(new StackPanel { Orientation = Orientation.Horizontal, Spacing = 12, Children = { taxNumberBox, personalIdBox } });
        panel.Children.Add(evidenceReferenceBox);
        panel.Children.Add(new StackPanel { Orientation = Orientation.Horizontal, Spacing = 12, Children = { phoneBox, emailBox } });
        panel.Children.Add(addressBox);
        panel.Children.Add(personalDataNoticeDateBox);
        panel.Children.Add(new StackPanel { Orientation = Orientation.Horizontal, Spacing = 12, Children = { municipalStatusBox, municipalDateBox, municipalReferenceBox } });
        var validationText = new TextBlock { Foreground = CriticalRed, IsTextSelectionEnabled = true, TextWrapping = TextWrapping.WrapWholeWords };
        panel.Children.Add(validationText);

        var dialog = NewDialog(party == null ? T("Внеси власник, закупец или правно лице", "Add owner, tenant or company") : T("Измени лице", "Edit person"), panel, T("Зачувај", "Save"));
        // Rules are checked in a fixed order, and the handler stops at the first failure, setting
        // args.Cancel so the dialog stays open with a single message. The text is cleared at the
        // top so a corrected error disappears on the next try.
        dialog.PrimaryButtonClick += (a, args) =>
        {
            validationText.Text = "";
            // Company type and role are read from the current selections, not from the stored
            // party, so the rules follow what the user chose.
            var company = SelectedCode(partyTypeBox, "individual") == "company";
            var role = SelectedCode(roleBox, "owner");
            if (company && string.IsNullOrWhiteSpace(companyNameBox.Text))
            { validationText.Text = T("Внесете назив на правното лице.", "Enter the company name."); args.Cancel = true; return; }
            // An individual needs at least one of first or last name; a company needs only its
            // name.
            if (!company && string.IsNullOrWhiteSpace(nameBox.Text) && string.IsNullOrWhiteSpace(surnameBox.Text))
            { validationText.Text = T("Внесете име или презиме.", "Enter a first or last name."); args.Cancel = true; return; }
            // Both dates must be set for the order check; if either is empty the check is skipped,
            // and equal dates pass.
            if (validFromBox.Date is { } periodStart && validToBox.Date is { } periodEdge && periodEdge < periodStart)
            {
                validationText.Text = T("Датумот „важи до“ не може да биде пред почетниот датум.", "The valid-to date cannot precede the start date.");
                args.Cancel = true;
                return;
            }
            // Invoice-start rules, in order: the start must be set and not after today, then not
            // before Valid from, then not after Valid to. invoiceStartProblem records which
            // control to focus. The later checks run only when no earlier one failed, which also
            // means the date is non-null where it is dereferenced.
            if (invoiceHolderBox.IsChecked == true)
            {
                Control? invoiceStartProblem = null;
                if (invoiceHolderFromBox.Date == null || invoiceHolderFromBox.Date.Value.Date > DateTime.Today)
                {
                    validationText.Text = T(
                        "Изберете датум од кога лицето е носител, најдоцна денес.",
                        "Select an invoice-holder start date no later than today.");
                    invoiceStartProblem = invoiceHolderFromBox;
                }

                if (invoiceStartProblem == null && validFromBox.Date is { } startDate &&
                    invoiceHolderFromBox.Date!.Value.Date < startDate.Date)
                {
                    validationText.Text = T(
                        "Лицето не важи на избраниот почеток на фактурирање. Проверете го вистинскиот датум во „Важи од“.",
                        "The person is not valid on the billing start date. Check the actual date in Valid from.");
                    invoiceStartProblem = validFromBox;
                }

                if (invoiceStartProblem == null && validToBox.Date is { } endDate &&
                    invoiceHolderFromBox.Date!.Value.Date > endDate.Date)
                {
                    validationText.Text = T(
                        "Почетокот на носителот не може да биде по датумот „Важи до“ на лицето.",
                        "The invoice-holder start cannot follow the person's valid-to date.");
                    invoiceStartProblem = invoiceHolderFromBox;
                }

                if (invoiceStartProblem != null)
                {
                    args.Cancel = true;
                    HousingCorrectionFocus.Focus(invoiceStartProblem);
                    return;
                }
            }
            // The identity for the duplicate check is the tax number for companies and the
            // personal ID for individuals. It is compared ordinally after NormalizeIdentity
            // against each non-archived party of the same role other than this one. Example: a
            // personal ID already active as a tenant does not block adding it as an owner, but a
            // second active owner with it is refused. A blank identity skips the check.
            var identity = company ? taxNumberBox.Text : personalIdBox.Text;
            if (!string.IsNullOrWhiteSpace(identity) && unit.Parties.Any(candidate =>
                    !candidate.IsArchived && candidate.ID != party?.ID && candidate.Role == role &&
                    string.Equals(NormalizeIdentity(candidate.PartyType == "company" ? candidate.TaxNumber : candidate.PersonalID), NormalizeIdentity(identity), StringComparison.Ordinal)))
            { validationText.Text = T("Истото лице веќе има активна улога од овој вид во посебниот дел.", "The same person already has an active role of this type in the unit."); args.Cancel = true; return; }
            // Owners and authorized representatives must cite documentary evidence; other roles
            // may leave it empty.
            if ((role == "owner" || role == "authorized_representative") &&
                string.IsNullOrWhiteSpace(evidenceReferenceBox.Text))
            {
                validationText.Text = T(
                    "За сопственик или овластен претставник внесете документарен доказ.",
                    "Enter documentary evidence for an owner or authorized representative.");
                args.Cancel = true;
                return;
            }
            // The represented-owner tag must parse as an integer ID, so a representative with no
            // owner selected (empty default) fails.
            if (role == "authorized_representative" &&
                !int.TryParse(SelectedCode(representedOwnerBox, string.Empty), out _))
            {
                validationText.Text = T(
                    "Изберете го сопственикот што го застапува овластениот претставник.",
                    "Select the owner represented by the authorized representative.");
                args.Cancel = true;
                return;
            }
            // Any of identity, phone, email or address counts as personal data and needs a notice
            // date; names alone do not.
            if ((!string.IsNullOrWhiteSpace(identity) ||
                    !string.IsNullOrWhiteSpace(phoneBox.Text) ||
                    !string.IsNullOrWhiteSpace(emailBox.Text) ||
                    !string.IsNullOrWhiteSpace(addressBox.Text)) &&
                personalDataNoticeDateBox.Date == null)
            {
                validationText.Text = T(
                    "За внесените лични податоци е потребен датум кога лицето е известено за обработката.",
                    "A notice date is required when personal data is recorded.");
                args.Cancel = true;
                return;
            }
            // A "submitted" registry status needs both the delivery date and the reference; other
            // statuses need neither.
            if (SelectedCode(municipalStatusBox, "pending") == "submitted" &&
                (municipalDateBox.Date == null || string.IsNullOrWhiteSpace(municipalReferenceBox.Text)))
            {
                validationText.Text = T(
                    "За доставена промена внесете датум и општинска/архивска референца.",
                    "Enter the date and municipal/archive reference for a submitted change.");
                args.Cancel = true;
                return;
            }
            // An owner needs a share above zero; a missing value fails just as zero does.
            if (role == "owner" && (DecimalValue(shareBox) == null || DecimalValue(shareBox)!.Value <= 0))
            { validationText.Text = T("За сопственик внесете сопственички удел поголем од нула.", "Enter an ownership share greater than zero for an owner."); args.Cancel = true; return; }
            // Adds the shares of the other non-archived owners to this one and allows 0.01 above
            // 100. Example: others hold 60 and this owner enters 40.005, giving 100.005, which is
            // accepted; 40.02 gives 100.02 and is refused. As the last rule, it sets Cancel
            // without a return.
            if (role == "owner" && unit.Parties.Where(existing => !existing.IsArchived && existing.Role == "owner" && existing.ID != party?.ID).Sum(p => p.OwnershipSharePercent) + DecimalValue(shareBox)!.Value > 100.01M)
            { validationText.Text = T("Вкупниот удел на активните сопственици не може да надмине 100%.", "The total share of active owners cannot exceed 100%."); args.Cancel = true; }
        };

        // Any result other than Primary, including closing the dialog, discards the input without
        // saving.
        var result = await ShowDialogAsync(dialog);
        if (result != ContentDialogResult.Primary) return;
        try
        {
            // The busy state and the two navigation buttons are locked for the save and reload,
            // and finally restores them whether the save succeeds or throws.
            SetBusy(true);
            okButton.IsEnabled = false;
            backButton.IsEnabled = false;
            // Dates are saved as calendar days, or null when the picker is empty; the
            // represented owner is null when none is selected, whatever the role.
            var value = new BuildingUnitPartyRecord
            {
                ID = party?.ID ?? 0,
                PartyType = SelectedCode(partyTypeBox, "individual"),
                Role = SelectedCode(roleBox, "owner"),
                CompanyName = companyNameBox.Text,
                Name = nameBox.Text,
                Surname = surnameBox.Text,
                ValidFrom = validFromBox.Date is { } f ? f.Date : null,
                ValidTo = validToBox.Date is { } t ? t.Date : null,
                OwnershipSharePercent = DecimalValue(shareBox) ?? 0,
                IsInvoiceHolder = invoiceHolderBox.IsChecked == true,
                IsSolePartyWithoutLandlord = solePartyBox.IsChecked == true,
                TaxNumber = taxNumberBox.Text,
                PersonalID = personalIdBox.Text,
                RepresentedOwnerPartyID = int.TryParse(
                    SelectedCode(representedOwnerBox, string.Empty), out var selectedOwnerId)
                    ? selectedOwnerId
                    : null,
                EvidenceReference = evidenceReferenceBox.Text,
                Phone = phoneBox.Text,
                Email = emailBox.Text,
                Address = addressBox.Text,
                PersonalDataNoticeDate = personalDataNoticeDateBox.Date is { } noticeDate
                    ? noticeDate.Date
                    : null,
                MunicipalRegistrationStatus = SelectedCode(municipalStatusBox, "pending"),
                MunicipalRegistrationDate = municipalDateBox.Date is { } d ? d.Date : null,
                MunicipalRegistrationReference = municipalReferenceBox.Text
            };
            // The service call depends only on whether a party was passed in: new records go to
            // SaveOwnerAsync whatever their role, and edits go to SavePartyAsync.
            if (party == null) await _service.SaveOwnerAsync(_building.ID, unit, value);
            else await _service.SavePartyAsync(_building.ID, unit, value);
            // Reloads so the window shows what was stored; an exception here is also reported as a
            // failed save.
            await LoadRegistryAsync();
        }
        catch (Exception error)
        {
            // Shows the message of the innermost exception (GetBaseException) rather than that of
            // any wrapper.
            ShowErrorDialog(T("Внесот не е зачуван", "The person was not saved"), error.GetBaseException().Message);
        }
        finally
        {
            SetBusy(false);
            okButton.IsEnabled = true;
            backButton.IsEnabled = true;
        }
    }

    /// <summary>
    /// Lets the user pick who invoices the unit from a start date. Instead of failing on save, the
    /// dialog lists every missing precondition for the chosen person and date, with buttons that
    /// close it and open the party or lease dialog to fill that gap. The save runs inside the
    /// primary-button handler under a deferral, so the dialog stays open on a service error. The
    /// method returns at once, and the dialog runs in an un-awaited task.
    /// </summary>
    void ShowChangeInvoiceHolderDialog(BuildingUnitRecord unit, BuildingUnitPartyRecord? initialPerson = null)
    {
        var unitId = unit.ID;
        int? selectedPartyId = initialPerson?.ID;
        var checkDate = DateTime.Today;
        // The existing holder is the first holder record whose period covers today; it drives the
        // header text and the default selection.
        var existingHolder = unit.InvoiceHolders.FirstOrDefault(holder => CoversDate(holder.ValidFrom, holder.ValidTo, checkDate));
        var people = new ComboBox
        {
            Header = T("Ново лице што ќе фактурира", "New invoice-holding person"),
            PlaceholderText = T("Изберете сопственик или закупец", "Select an owner or tenant"),
            MinWidth = 340
        };
        // Offers only parties current on today, tenants first and then by display name ignoring
        // case; each item's tag is the party record itself.
        foreach (var person in unit.Parties
                     .Where(party => BuildingRecordValidity.Current(party, checkDate))
                     .OrderBy(party => party.Role == "tenant" ? 0 : 1)
                     .ThenBy(party => party.DisplayName, StringComparer.OrdinalIgnoreCase))
        {
            // Owners whose share formats as "100" under "0.##" get a plain label; others show the
            // share. Example: 50 gives "owner 50%", while 99.999 rounds to "100" and shows as a
            // plain owner.
            var role = person.Role == "tenant"
                ? T("закупец", "tenant")
                : (string.Equals(person.OwnershipSharePercent.ToString("0.##"), "100", StringComparison.Ordinal)
                    ? T("сопственик", "owner")
                    : $"{T("сопственик", "owner")} {person.OwnershipSharePercent:0.##}%");
            people.Items.Add(new ComboBoxItem
            {
                Content = $"{person.DisplayName} • {role}",
                Tag = person
            });
        }
        BuildingUnitPartyRecord? SelectedPerson() => (people.SelectedItem as ComboBoxItem)?.Tag as BuildingUnitPartyRecord;
        // Preselects the requested person, else the existing holder, else the first item; with no
        // items the selection stays null, which validation then reports.
        people.SelectedItem = people.Items.OfType<ComboBoxItem>().FirstOrDefault(item =>
                ((BuildingUnitPartyRecord)item.Tag!).ID == (selectedPartyId ?? existingHolder?.PartyID))
            ?? people.Items.OfType<ComboBoxItem>().FirstOrDefault();

        var from = new CalendarDatePicker
        {
            Header = T("Почнува да фактурира од", "Invoicing starts"),
            Date = checkDate,
            MinWidth = 220
        };

        var instructions = new TextBlock
        {
            IsTextSelectionEnabled = true,
            TextWrapping = TextWrapping.WrapWholeWords,
            Foreground = CriticalRed
        };
        var panel = new StackPanel { Spacing = 12, MinWidth = 540 };
        panel.Children.Add(new TextBlock
        {
            Text = existingHolder == null
                ? T("За станот нема активен носител на фактура. Изберете закупец, инаку и сопственикот фактурира најдоцна до 15-ти.", "This unit has no invoice holder. Select a tenant; otherwise the owner invoices until the 15th.")
                : T($"Сегашен носител: {existingHolder.DisplayName()}. Изберете датум најдоцна до 15-ти.", $"Current holder: {existingHolder.DisplayName()}. Choose a start no later than the 15th."),
            TextWrapping = TextWrapping.WrapWholeWords
        });
        panel.Children.Add(people);
        panel.Children.Add(from);
        panel.Children.Add(instructions);
        var actions = new StackPanel { Spacing = 8 };
        panel.Children.Add(actions);
        var errors = new TextBlock
        {
            Foreground = CriticalRed,
            IsTextSelectionEnabled = true,
            TextWrapping = TextWrapping.WrapWholeWords
        };
        panel.Children.Add(errors);
        string action = string.Empty;
        bool saved = false;
        // Gives an upper bound for the start date: on or before the 15th of today's month it is
        // that 15th, and after the 15th it is null, leaving only the "not after today" limit.
        DateTime? periodEnd = checkDate.Day <= 15 ? new DateTime(checkDate.Year, checkDate.Month, 15) : null;
        var dialog = NewDialog(T("Постави носител за месецот", "Set monthly holder"), panel, T("Постави носител", "Set holder"));

        // Each follow-up button records its code and hides the dialog; the code is acted on after
        // ShowDialogAsync returns.
        void AddAction(string text, string code)
        {
            var button = new Button { Content = text, HorizontalAlignment = HorizontalAlignment.Stretch };
            button.Click += (_, _) => { action = code; dialog.Hide(); };
            actions.Children.Add(button);
        }

        // Recomputes the missing preconditions for the selected person and start date, rebuilds
        // the follow-up buttons from scratch and enables the primary button only when nothing is
        // missing. It runs on every selection or date change and after every save attempt.
        void UpdateValidationAndActions()
        {
            actions.Children.Clear();
            var person = SelectedPerson();
            DateTime? start = from.Date?.Date;
            var missing = new List<string>();
            if (person == null)
            {
                missing.Add(T("Прво внесете сопственик или закупец.", "First add an owner or tenant."));
                AddAction(T("Додај сопственик / лице", "Add owner / person"), "owner");
            }
            // The start must exist, must not fall after today and, while periodEnd is set, must
            // not fall after the 15th.
            if (start == null || start > DateTime.Today || (periodEnd != null && start > periodEnd))
                missing.Add(T(
                    "Изберете вистински почетен датум, најдоцна до крајот на месецот што го фактурирате.",
                    "Select the actual start date, no later than the end of the billing month."));
            // The person's validity must cover both the chosen start and today, so a start before
            // Valid from is caught even when today is covered.
            if (person != null && (start == null ||
                    !CoversDate(person.ValidFrom, person.ValidTo, start.Value) ||
                    !CoversDate(person.ValidFrom, person.ValidTo, checkDate)))
            {
                missing.Add(T(
                    "Важноста на лицето не го опфаќа избраниот период. Проверете го датумот „Важи од“.",
                    "The person's validity does not cover the selected period. Check Valid from."));
                AddAction(T("Исправи важност на лицето: ", "Correct person validity: ") + person.DisplayName, "person");
            }

            // A tenant needs a lease that covers both the start and today; with no start the check
            // fails outright.
            if (person?.Role == "tenant" && (start == null || !unit.Leases.Any(lease =>
                    lease.TenantPartyID == person.ID &&
                    CoversDate(lease.StartDate, lease.EndDate, start.Value) &&
                    CoversDate(lease.StartDate, lease.EndDate, checkDate))))
            {
                missing.Add(T("За овој закупец недостига договор што важи за избраниот период.", "This tenant needs a lease valid for the selected period."));
                AddAction(T("Внеси / измени закуп за: ", "Add / edit lease for: ") + person.DisplayName, "lease");
            }

            // Unless the chosen person is an owner, some owner must be valid today to serve as
            // debtor. With nobody selected, only the message is added. With no non-archived owner,
            // the button adds one; otherwise it edits the first non-archived owner, the same
            // record the follow-up handler picks.
            if (person?.Role != "owner" && !unit.Parties.Any(owner =>
                    owner.Role == "owner" && CoversDate(owner.ValidFrom, owner.ValidTo, checkDate)))
            {
                missing.Add(T("За станот недостига сопственик-должник за месецот.", "The unit needs an owner debtor for the month."));
                if (person != null)
                {
                    var activeOwner = unit.Parties.FirstOrDefault(candidate => !candidate.IsArchived && candidate.Role == "owner");
                    if (activeOwner == null)
                        AddAction(T("Додај сопственик на станот", "Add the unit owner"), "owner");
                    else
                        AddAction(T("Исправи важност на сопственикот: ", "Correct owner validity: ") + activeOwner.DisplayName, "owner_period");
                }
            }

            // Shows each missing item on its own bulleted line.
            instructions.Text = missing.Count == 0
                ? T("Податоците се подготвени. Кликнете „Постави носител“.", "The information is ready. Choose Set holder.")
                : T("Што треба да завршите:", "What needs completing:") + "\n• " + string.Join("\n• ", missing);
            dialog.IsPrimaryButtonEnabled = missing.Count == 0;
        }

        // Clears an earlier service error before rechecking, so a stale message does not stay
        // beside new input.
        people.SelectionChanged += (_, _) => { errors.Text = ""; UpdateValidationAndActions(); };
        from.DateChanged += (_, _) => { errors.Text = ""; UpdateValidationAndActions(); };
        // The initial run makes the instructions and the primary button reflect the preselected
        // person and today's date before the dialog opens.
        UpdateValidationAndActions();

        // With a single person there is nothing to choose, so focus goes straight to the date.
        dialog.Opened += (_, _) => HousingCorrectionFocus.Focus(people.Items.Count == 1 ? from : people);
        // Cancel is set first so the dialog stays open during the awaits, and the deferral holds
        // the close decision until Complete. Only a completed validate-and-set clears Cancel,
        // which closes the dialog with saved set.
        dialog.PrimaryButtonClick += async (_, args) =>
        {
            args.Cancel = true;
            var selectedPerson = SelectedPerson();
            if (selectedPerson == null || from.Date == null)
                return;

            // Everything after this point runs under the deferral, and the finally block completes
            // it on every path.
            var deferral = args.GetDeferral();
            SetBusy(true);
            dialog.IsPrimaryButtonEnabled = false;
            people.IsEnabled = from.IsEnabled = false;
            // Locks the follow-up buttons too, so no button can hide the dialog mid-save.
            foreach (var button in actions.Children.OfType<Button>()) button.IsEnabled = false;
            try
            {
                // Validation runs before the change. A failure in either call leaves saved false,
                // shows the message under the form and returns focus to the date.
                await _service.ValidateInvoiceHolderChangeAsync(
                    _building.ID, unit, selectedPerson, from.Date.Value.Date);
                await _service.SetInvoiceHolderAsync(
                    _building.ID, unit, selectedPerson, default, from.Date.Value.Date);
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
                SetBusy(false);
                people.IsEnabled = from.IsEnabled = true;
                // Rebuilds the follow-up buttons, enabled again, and recomputes the primary
                // button's state.
                UpdateValidationAndActions();
                deferral.Complete();
            }
        };
        // Started without awaiting, so the method returns at once; the task shows the dialog and
        // then handles saved or the chosen follow-up.
        _ = ShowMonthlyHolderDialogAsync();

        async Task ShowMonthlyHolderDialogAsync()
        {
            await ShowDialogAsync(dialog);
            // After a save, the unit's registry is reloaded. A reload failure is reported under a
            // title saying the holder was changed, since the change has already gone through, and
            // no follow-up runs.
            if (saved)
            {
                try
                {
                    await LoadRegistryAsync(unitId);
                }
                catch (Exception error)
                {
                    ShowErrorDialog(
                        T("Носителот е сменет", "The holder was changed"),
                        error.GetBaseException().Message);
                }
                return;
            }
            // An empty action code means the dialog was closed without a follow-up button.
            if (string.IsNullOrEmpty(action)) return;
            // Each follow-up opens the matching dialog: "person" and "lease" use whoever is still
            // selected, and "owner_period" finds the first non-archived owner again.
            if (action == "owner") ShowAddPartyDialog(unit);
            else if (action == "person" && SelectedPerson() is { } person)
                ShowAddPartyDialog(unit, person);
            else if (action == "owner_period" &&
                     unit.Parties.FirstOrDefault(candidate => !candidate.IsArchived && candidate.Role == "owner") is { } owner)
                ShowAddPartyDialog(unit, owner);
            else if (action == "lease" && SelectedPerson() is { } tenant)
            {
                // Edits the tenant's first non-archived lease, or starts a new one bound to this
                // unit and tenant; the callback saves it and reloads the unit.
                var lease = unit.Leases.FirstOrDefault(candidate => candidate.TenantPartyID == tenant.ID && !candidate.IsArchived)
                    ?? new BuildingUnitLeaseRecord { UnitID = unitId, TenantPartyID = tenant.ID };
                ShowLeaseDialog(unit, lease, async () =>
                {
                    await _service.SaveLeaseAsync(_building.ID, lease);
                    await LoadRegistryAsync(unitId);
                });
            }
        }
    }

    /// <summary>
    /// Hooks each watched control so that any change resets the registry submission: the status
    /// goes back to the "pending" option, and the date and reference are cleared. The status box
    /// must get its items through ItemsSource as RegistryOption values, as the cast inside Reset
    /// requires. The switch ignores controls of any other type. Handlers also fire on programmatic
    /// changes, so initial values belong before this call.
    /// </summary>
    static void ResetMunicipalRegistrationOnChange(ComboBox status, CalendarDatePicker date, TextBox reference, params Control[] watched)
    {
        void Reset()
        {
            // If no option has code "pending", the selection becomes null.
            status.SelectedItem = ((IEnumerable<RegistryOption>)status.ItemsSource).FirstOrDefault(item => item.Code == "pending");
            date.Date = null;
            reference.Text = string.Empty;
        }

        foreach (var control in watched)
        {
            switch (control)
            {
                case TextBox text:
                    text.TextChanged += (_, _) => Reset();
                    break;
                case ComboBox combo:
                    combo.SelectionChanged += (_, _) => Reset();
                    break;
                case CalendarDatePicker picker:
                    picker.DateChanged += (_, _) => Reset();
                    break;
                case NumberBox number:
                    number.ValueChanged += (_, _) => Reset();
                    break;
                // A checkbox change in either direction counts as an edit.
                case CheckBox check:
                    check.Checked += (_, _) => Reset();
                    check.Unchecked += (_, _) => Reset();
                    break;
            }
        }
    }
}
