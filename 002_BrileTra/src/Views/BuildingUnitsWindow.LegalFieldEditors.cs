/*
 * Lets the user edit the legal and registry fields of the selected building unit through small
 * flyouts anchored to the clicked button. LegalValueButton_Click reads the button's string Tag to
 * choose a field, then opens a radio option menu, a text box, a number box, a date picker or a
 * toggle menu of beneficiary units. Each editor works on a copy from CloneUnit, changes the copy
 * through a callback and passes it to SaveDirectUnitEditAsync, so _selectedUnit is not changed in
 * place. Editors with a Save button close only when that save returns true.
 */
#pragma warning disable XAML0001
using BrileTra.Models;
using Microsoft.UI.Xaml;
using Microsoft.UI.Xaml.Controls;
using Microsoft.UI.Windowing;
using Newtonsoft.Json;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Security.Cryptography;
using Windows.Storage.Pickers;
using Windows.System;
using Windows.UI;
using WinRT.Interop;

namespace BrileTra.Views;

public sealed partial class BuildingUnitsWindow : Window
{
    /// <summary>
    /// The clicked button's Tag names the field. Each case passes the current value and a setter
    /// lambda to a shared editor, so adding a field means adding one case here.
    /// </summary>
    private void LegalValueButton_Click(object sender, RoutedEventArgs e)
    {
        // Archived units are read-only, and with no selection there is nothing to edit, so no
        // editor opens.
        if (_selectedUnit is null || _selectedUnit.IsArchived) return;
        // Buttons without a string Tag are ignored. A tag that matches no case also opens nothing.
        if (sender is not Button { Tag: string field }) return;

        switch (field)
        {
            case "unit_type":
                ShowLegalOptionMenu(
                    (Button)sender,
                    UnitTypeOptions(),
                    _selectedUnit.UnitType,
                    (unit, value) =>
                    {
                        // The subtype resets to the first subtype offered for the new type, or to
                        // empty if there is none, because the old code may not belong to the new
                        // type.
                        unit.UnitType = value;
                        unit.SubtypeCode = SubtypeOptions(value).FirstOrDefault()?.Code ?? string.Empty;
                        // Legal kind follows the listed types. For example, "garage" gives
                        // "accessory" and "apartment" gives "special". Any other type keeps the
                        // unit's current kind.
                        unit.LegalPartKind = value switch
                        {
                            "accessory_space" or "garage" => "accessory",
                            "common_space" or "structural_element" or "common_installation" or "common_land" => "common",
                            "apartment" or "residence_unit" or "business" or "independent_room" => "special",
                            _ => unit.LegalPartKind
                        };
                    });
                break;

            case "subtype":
                ShowLegalOptionMenu(
                    (Button)sender,
                    SubtypeOptions(_selectedUnit.UnitType),
                    _selectedUnit.SubtypeCode,
                    (unit, value) => unit.SubtypeCode = value);
                break;

            case "legal_kind":
                ShowLegalOptionMenu(
                    (Button)sender,
                    LegalPartKindOptions(),
                    _selectedUnit.LegalPartKind,
                    (unit, value) => unit.LegalPartKind = value);
                break;

            case "usage":
                ShowLegalOptionMenu(
                    (Button)sender,
                    UsageStatusOptions(),
                    _selectedUnit.UsageStatus,
                    (unit, value) => unit.UsageStatus = value);
                break;

            case "compliance":
                ShowLegalOptionMenu(
                    (Button)sender,
                    ComplianceStatusOptions(),
                    _selectedUnit.ComplianceStatus,
                    (unit, value) => unit.ComplianceStatus = value);
                break;

            case "parent":
                // The empty code is the "no link" choice. The setter's int.TryParse fails on it
                // and stores null.
                var options = new List<RegistryOption>
                {
                    new(string.Empty, T("Нема поврзан посебен дел", "No linked special unit"))
                };
                // Only non-archived special units other than this one can be parents. IDs are
                // written with the invariant culture so they parse back to the same int.
                options.AddRange(_registry.Units
                    .Where(candidate => !candidate.IsArchived &&
                        candidate.ID != _selectedUnit.ID &&
                        candidate.LegalPartKind == "special")
                    .OrderBy(candidate => candidate.UnitNumber, NaturalTextComparer.Instance)
                    .Select(candidate => new RegistryOption(
                        candidate.ID.ToString(System.Globalization.CultureInfo.InvariantCulture),
                        $"{UnitTypeText(candidate.UnitType)} {candidate.UnitNumber}".Trim())));
                // The current value is formatted the same way as the option codes, so the matching
                // radio item shows as checked.
                ShowLegalOptionMenu(
                    (Button)sender,
                    options,
                    _selectedUnit.ParentUnitID?.ToString(System.Globalization.CultureInfo.InvariantCulture) ?? string.Empty,
                    (unit, value) => unit.ParentUnitID = int.TryParse(value, out var parsed) ? parsed : null);
                break;

            case "beneficiaries":
                ShowBeneficiaryMenu((Button)sender);
                break;

            case "position":
                // Allowed range is 1 to 1000. Decimal.ToInt32 truncates toward zero, so 3.7 is
                // stored as 3, and a cleared box stores null.
                ShowLegalNumberEditor(
                    (Button)sender,
                    T("Редослед од лево на катот", "Position from the left on the floor"),
                    _selectedUnit.PositionFromLeft,
                    1,
                    1000,
                    (unit, value) => unit.PositionFromLeft = value is null ? null : Decimal.ToInt32(value.Value));
                break;

            case "area":
                // Area is limited to 0 to 100000 by the NumberBox bounds. The decimal value is
                // stored as given.
                ShowLegalNumberEditor(
                    (Button)sender,
                    T("Површина од имотен лист (m²)", "Title-deed area (m²)"),
                    _selectedUnit.AreaM2,
                    0,
                    100000,
                    (unit, value) => unit.AreaM2 = value);
                break;

            case "unit_number":
                ShowLegalTextEditor(
                    (Button)sender,
                    T("Број/ознака", "Number/label"),
                    _selectedUnit.UnitNumber,
                    false,
                    (unit, value) => unit.UnitNumber = value);
                break;

            case "entrance":
                ShowLegalOptionMenu(
                    (Button)sender,
                    EntranceOptions(true),
                    _selectedUnit.EntranceID?.ToString(System.Globalization.CultureInfo.InvariantCulture) ?? string.Empty,
                    (unit, value) =>
                    {
                        // The Entrance text is looked up again from _entrances, so the cached code
                        // matches the new ID and is empty when no entrance matches.
                        unit.EntranceID = int.TryParse(value, out var parsed) ? parsed : null;
                        unit.Entrance = _entrances.FirstOrDefault(item => item.ID == unit.EntranceID)?.Code ?? string.Empty;
                        // A floor that belongs to a different entrance is cleared with its label.
                        // This stops the unit from pointing at a floor outside its entrance. A
                        // floor missing from _floors is also cleared unless the new entrance is
                        // null.
                        if (unit.FloorID is not null &&
                            _floors.FirstOrDefault(item => item.ID == unit.FloorID)?.EntranceID != unit.EntranceID)
                        {
                            unit.FloorID = null;
                            unit.Floor = string.Empty;
                        }
                    });
                break;

            case "floor":
                // Floor choices are filtered by the unit's entrance as it was when the menu
                // opened.
                ShowLegalOptionMenu(
                    (Button)sender,
                    FloorOptions(_selectedUnit.EntranceID, true),
                    _selectedUnit.FloorID?.ToString(System.Globalization.CultureInfo.InvariantCulture) ?? string.Empty,
                    (unit, value) =>
                    {
                        // The floor label is cached beside the ID, and it is empty when the ID is
                        // null or not found.
                        unit.FloorID = int.TryParse(value, out var parsed) ? parsed : null;
                        unit.Floor = _floors.FirstOrDefault(item => item.ID == unit.FloorID)?.Label ?? string.Empty;
                    });
                break;

            case "title_deed":
                ShowLegalTextEditor(
                    (Button)sender,
                    T("Број на имотен лист", "Title-deed number"),
                    _selectedUnit.TitleDeedNumber,
                    false,
                    (unit, value) => unit.TitleDeedNumber = value);
                break;

            case "cadastral_municipality":
                ShowLegalTextEditor(
                    (Button)sender,
                    T("Катастарска општина", "Cadastral municipality"),
                    _selectedUnit.CadastralMunicipality,
                    false,
                    (unit, value) => unit.CadastralMunicipality = value);
                break;

            case "parcel":
                ShowLegalTextEditor(
                    (Button)sender,
                    T("Парцела/објект", "Parcel/building"),
                    _selectedUnit.CadastralParcel,
                    false,
                    (unit, value) => unit.CadastralParcel = value);
                break;

            case "note":
                ShowLegalTextEditor(
                    (Button)sender,
                    T("Забелешка", "Note"),
                    _selectedUnit.Note,
                    true,
                    (unit, value) => unit.Note = value);
                break;

            case "verified_by":
                ShowLegalTextEditor(
                    (Button)sender,
                    T("Проверил", "Verified by"),
                    _selectedUnit.VerifiedBy,
                    false,
                    (unit, value) => unit.VerifiedBy = value);
                break;

            case "verification_source":
                ShowLegalTextEditor(
                    (Button)sender,
                    T("Документ/извор на проверката", "Verification document/source"),
                    _selectedUnit.VerificationSource,
                    true,
                    (unit, value) => unit.VerificationSource = value);
                break;

            case "verified_time":
                ShowVerificationDateEditor((Button)sender);
                break;
        }
    }

    /// <summary>
    /// Builds a multi-select list of special units. Each toggle saves at once instead of waiting
    /// for a Save button.
    /// </summary>
    private void ShowBeneficiaryMenu(Button anchor)
    {
        if (_selectedUnit is null) return;

        var flyout = new MenuFlyout();
        foreach (var candidate in _registry.Units
            .Where(unit => !unit.IsArchived &&
                unit.ID != _selectedUnit.ID &&
                unit.LegalPartKind == "special")
            .OrderBy(unit => unit.UnitNumber, NaturalTextComparer.Instance))
        {
            // The ID is kept in Tag, and the click handler reads it back as an int.
            var item = new ToggleMenuFlyoutItem
            {
                Text = $"{UnitTypeText(candidate.UnitType)} {candidate.UnitNumber}".Trim(),
                IsChecked = _selectedUnit.BeneficiaryUnitIDs.Contains(candidate.ID),
                Tag = candidate.ID
            };
            item.Click += async (_, _) =>
            {
                // The selection is read again at click time, so the edit applies to whichever unit
                // is selected then.
                if (_selectedUnit is null || item.Tag is not int candidateID) return;
                var updatedUnit = CloneUnit(_selectedUnit);
                // When Click runs, IsChecked already holds the toggled state. Checking an ID adds
                // it only if it is not already there, so the list gets no duplicates. Unchecking
                // an ID that is not in the list changes nothing.
                if (item.IsChecked)
                {
                    if (!updatedUnit.BeneficiaryUnitIDs.Contains(candidateID))
                        updatedUnit.BeneficiaryUnitIDs.Add(candidateID);
                }
                else
                {
                    updatedUnit.BeneficiaryUnitIDs.Remove(candidateID);
                }

                await SaveDirectUnitEditAsync(updatedUnit);
            };
            flyout.Items.Add(item);
        }

        // With no eligible units, a disabled placeholder item is shown instead of an empty menu.
        if (flyout.Items.Count == 0)
        {
            flyout.Items.Add(new MenuFlyoutItem
            {
                Text = T("Нема достапни посебни делови", "No special units are available"),
                IsEnabled = false
            });
        }

        flyout.ShowAt(anchor);
    }

    private void ShowVerificationDateEditor(Button anchor)
    {
        if (_selectedUnit is null) return;

        // A null VerifiedTime leaves the picker blank. Otherwise the stored DateTime is wrapped in
        // a DateTimeOffset according to its Kind.
        var editor = new CalendarDatePicker
        {
            Header = T("Датум на проверка", "Verification date"),
            Date = _selectedUnit.VerifiedTime is null
                ? null
                : new DateTimeOffset(_selectedUnit.VerifiedTime.Value),
            MinWidth = 280
        };
        var saveButton = new Button
        {
            Content = T("Зачувај", "Save"),
            HorizontalAlignment = HorizontalAlignment.Right
        };
        var panel = new StackPanel { Spacing = 10, Children = { editor, saveButton } };
        var flyout = new Flyout { Content = panel };
        saveButton.Click += async (_, _) =>
        {
            if (_selectedUnit is null) return;
            var updatedUnit = CloneUnit(_selectedUnit);
            // Only the DateTime part of the picked value is kept. A cleared picker stores null.
            updatedUnit.VerifiedTime = editor.Date?.DateTime;
            if (await SaveDirectUnitEditAsync(updatedUnit)) flyout.Hide();
        };
        flyout.ShowAt(anchor);
    }

    /// <summary>
    /// Shows one radio item per option, with the item whose code equals currentCode checked. The
    /// apply callback writes the chosen code onto a clone.
    /// </summary>
    private void ShowLegalOptionMenu(
        Button anchor,
        IReadOnlyList<RegistryOption> options,
        string? currentCode,
        Action<BuildingUnitRecord, string> apply)
    {
        var menu = new MenuFlyout();
        foreach (var option in options)
        {
            // The group name is built from the anchor's Tag, so each field's items form their own
            // radio group.
            var item = new RadioMenuFlyoutItem
            {
                Text = option.Label,
                GroupName = $"LegalField_{anchor.Tag}",
                IsChecked = option.Code == currentCode,
                Tag = option.Code
            };
            item.Click += async (_, _) =>
            {
                // Choosing the value that was current when the menu opened does nothing, so no
                // save is made.
                if (_selectedUnit is null ||
                    item.Tag is not string value ||
                    value == currentCode)
                    return;
                var updatedUnit = CloneUnit(_selectedUnit);
                apply(updatedUnit, value);
                await SaveDirectUnitEditAsync(updatedUnit);
            };
            menu.Items.Add(item);
        }

        menu.ShowAt(anchor);
    }

    /// <summary>
    /// Shared single-line or multiline text editor. The multiline form accepts Enter, wraps text
    /// and is taller.
    /// </summary>
    private void ShowLegalTextEditor(
        Button anchor,
        string title,
        string? currentValue,
        bool multiline,
        Action<BuildingUnitRecord, string> apply)
    {
        var editor = new TextBox
        {
            Header = title,
            Text = currentValue ?? string.Empty,
            MinWidth = 320,
            AcceptsReturn = multiline,
            TextWrapping = multiline ? TextWrapping.Wrap : TextWrapping.NoWrap,
            MinHeight = multiline ? 90 : 0
        };
        var saveButton = new Button
        {
            Content = T("Зачувај", "Save"),
            HorizontalAlignment = HorizontalAlignment.Right
        };
        var panel = new StackPanel { Spacing = 10, Children = { editor, saveButton } };
        var flyout = new Flyout { Content = panel };
        saveButton.Click += async (_, _) =>
        {
            if (_selectedUnit is null) return;
            var updatedUnit = CloneUnit(_selectedUnit);
            // The text is trimmed before it is applied, so whitespace-only input is stored as an
            // empty string, not null.
            apply(updatedUnit, editor.Text.Trim());
            if (await SaveDirectUnitEditAsync(updatedUnit)) flyout.Hide();
        };
        // Focus and select-all happen after the flyout opens, because the TextBox is not ready to
        // take focus before then. Typing then replaces the old value.
        flyout.Opened += (_, _) =>
        {
            editor.Focus(FocusState.Programmatic);
            editor.SelectAll();
        };
        flyout.ShowAt(anchor);
    }

    /// <summary>
    /// Shared numeric editor. The NumberBox shows an empty box as NaN, and the Minimum and Maximum
    /// passed in set its bounds.
    /// </summary>
    private void ShowLegalNumberEditor(
        Button anchor,
        string title,
        decimal? currentValue,
        double minimum,
        double maximum,
        Action<BuildingUnitRecord, decimal?> apply)
    {
        var editor = new NumberBox
        {
            Header = title,
            Value = currentValue is null ? double.NaN : (double)currentValue.Value,
            Minimum = minimum,
            Maximum = maximum,
            MinWidth = 280,
            SpinButtonPlacementMode = NumberBoxSpinButtonPlacementMode.Compact
        };
        var saveButton = new Button
        {
            Content = T("Зачувај", "Save"),
            HorizontalAlignment = HorizontalAlignment.Right
        };
        var panel = new StackPanel { Spacing = 10, Children = { editor, saveButton } };
        var flyout = new Flyout { Content = panel };
        saveButton.Click += async (_, _) =>
        {
            if (_selectedUnit is null) return;
            var updatedUnit = CloneUnit(_selectedUnit);
            // An empty box (NaN) is applied as null, which clears the field. Any other value is
            // converted to decimal for the setter.
            apply(updatedUnit, double.IsNaN(editor.Value) ? null : (decimal)editor.Value);
            if (await SaveDirectUnitEditAsync(updatedUnit)) flyout.Hide();
        };
        flyout.ShowAt(anchor);
    }
}
#pragma warning restore XAML0001
