/*
 * Builds the code/label option lists and display text that the building-units window uses for its
 * choices, and holds small helpers for text normalisation, masking, cloning records and theme or
 * language changes. Each list pairs a fixed stored code with a label produced by T, so labels
 * follow the current language while codes stay the same. The *Text methods look a code up in the
 * matching list and return a fixed fallback label when nothing matches. EntranceOptions and
 * FloorOptions build their lists from the window's _entrances and _floors collections.
 * InvalidateMunicipalSubmissionOnChange wires edit events on form controls so that editing the
 * fields resets a submission block to pending.
 */
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using BrileTra.Models;
using BrileTra.Services;
using Microsoft.UI;
using Microsoft.UI.Text;
using Microsoft.UI.Xaml;
using Microsoft.UI.Xaml.Controls;
using Microsoft.UI.Xaml.Media;
using Microsoft.UI.Xaml.Shapes;
using Microsoft.Win32;
using Windows.ApplicationModel.DataTransfer;

namespace BrileTra.Views;

public sealed partial class BuildingUnitsWindow : Window
{
    /// <summary>
    /// Every call allocates a new array and calls T again, so labels reflect the language at call
    /// time; callers should not cache the result across a language switch. The codes are the values
    /// compared by UnitTypeText and SubtypeOptions.
    /// </summary>
    private IReadOnlyList<RegistryOption> UnitTypeOptions() => new[]
    {
        new RegistryOption("apartment", T("Стан", "Apartment")),
        new RegistryOption("residence_unit", T("Единица за престој", "Residence unit")),
        new RegistryOption("business", T("Деловен простор", "Business unit")),
        new RegistryOption("garage", T("Гаража", "Garage")),
        new RegistryOption("independent_room", T("Друга самостојна просторија", "Other independent room")),
        new RegistryOption("accessory_space", T("Споредна просторија", "Accessory space")),
        new RegistryOption("common_space", T("Заедничка просторија", "Common space")),
        new RegistryOption("structural_element", T("Заеднички градежен елемент", "Common structural element")),
        new RegistryOption("common_installation", T("Заедничка инсталација или опрема", "Common installation or equipment")),
        new RegistryOption("common_land", T("Заедничко земјиште", "Common land")),
        new RegistryOption("other", T("Друг елемент", "Other element"))
    };

    /// <summary>
    /// Codes here are the keys LegalPartKindText matches; "unclassified" has the same label that
    /// LegalPartKindText uses as its fallback.
    /// </summary>
    private IReadOnlyList<RegistryOption> LegalPartKindOptions() => new[]
    {
        new RegistryOption("special", T("Посебен дел", "Special part")),
        new RegistryOption("accessory", T("Спореден дел", "Accessory part")),
        new RegistryOption("common", T("Заеднички дел - сите сопственици", "Common part - all owners")),
        new RegistryOption("special_common", T("Посебен заеднички дел - ограничени сопственици", "Special common part - limited owners")),
        new RegistryOption("unclassified", T("Непотврдена класификација", "Unverified classification"))
    };

    private IReadOnlyList<RegistryOption> ComplianceStatusOptions() => new[]
    {
        new RegistryOption("unverified", T("Непроверено", "Unverified")),
        new RegistryOption("compliant", T("Проверено - исполнува", "Verified - compliant")),
        new RegistryOption("non_compliant", T("Проверено - не исполнува", "Verified - non-compliant"))
    };

    /// <summary>
    /// OwnershipShareMethodText resolves stored method codes against this list, so a code removed
    /// here would show as the unverified-basis fallback.
    /// </summary>
    private IReadOnlyList<RegistryOption> OwnershipShareMethodOptions() => new[]
    {
        new RegistryOption("article_17_area", T("Член 17(1) - површина", "Article 17(1) - area")),
        new RegistryOption("mutual_relations_agreement", T("Договор за заемни односи", "Mutual-relations agreement")),
        new RegistryOption("court_area", T("Судска одлука - површина", "Court decision - area")),
        new RegistryOption("court_volume", T("Судска одлука - волумен", "Court decision - volume")),
        new RegistryOption("court_functional_value", T("Судска одлука - функционална вредност", "Court decision - functional value")),
        new RegistryOption("court_housing_value", T("Судска одлука - вредност на домување", "Court decision - housing value")),
        new RegistryOption("official_document", T("Имотен лист/друг официјален документ", "Title deed/other official document"))
    };

    /// <summary>
    /// A null, unknown or removed method code finds no match and falls back to "unverified basis";
    /// for example "court_volume" gives "Court decision - volume" in English.
    /// </summary>
    private string OwnershipShareMethodText(string? method) =>
        OwnershipShareMethodOptions().FirstOrDefault(option => option.Code == method)?.Label
        ?? T("непотврдена основа", "unverified basis");

    /// <summary>
    /// Subtypes depend on the unit-type code, so the subtype list has to be rebuilt whenever the
    /// unit type changes.
    /// </summary>
    private IReadOnlyList<RegistryOption> SubtypeOptions(string unitType)
    {
        // Unit types with no case here, such as "business", "independent_room", "other" or null,
        // fall through to a single "other" subtype. "garage" is both a unit type and an
        // accessory-space subtype, each with its own list.
        return unitType switch
        {
            "apartment" => new[]
            {
                new RegistryOption("studio", T("Гарсониера", "Studio")),
                new RegistryOption("one_room", T("Еднособен", "One-room")),
                new RegistryOption("one_and_half", T("Едноиполсобен", "One-and-a-half-room")),
                new RegistryOption("two_room", T("Двособен", "Two-room")),
                new RegistryOption("two_and_half", T("Двоиполсобен", "Two-and-a-half-room")),
                new RegistryOption("three_room", T("Трисобен", "Three-room")),
                new RegistryOption("three_and_half", T("Трииполсобен", "Three-and-a-half-room")),
                new RegistryOption("four_room", T("Четирисобен", "Four-room")),
                new RegistryOption("multi_room", T("Повеќесобен", "Multi-room"))
            },
            "residence_unit" => new[]
            {
                new RegistryOption("shared_bath_kitchen", T("Заеднички санитарен јазол и кујна", "Shared bathroom and kitchen")),
                new RegistryOption("private_bath_shared_kitchen", T("Сопствен санитарен јазол и заедничка кујна", "Private bathroom and shared kitchen")),
                new RegistryOption("private_bath_kitchenette", T("Сопствен санитарен јазол и мини кујна", "Private bathroom and kitchenette"))
            },
            "accessory_space" => new[]
            {
                new RegistryOption("atrium", T("Атриум", "Atrium")),
                new RegistryOption("cellar", T("Визба", "Cellar")),
                new RegistryOption("woodshed", T("Дрварница", "Woodshed")),
                new RegistryOption("garage", T("Гаража", "Garage")),
                new RegistryOption("balcony", T("Балкон", "Balcony")),
                new RegistryOption("terrace", T("Тераса", "Terrace")),
                new RegistryOption("loggia", T("Лоѓија", "Loggia"))
            },
            "garage" => new[]
            {
                new RegistryOption("parking_space", T("Гаражно место", "Garage parking space")),
                new RegistryOption("garage_box", T("Гаражен бокс", "Garage box"))
            },
            "common_space" => new[]
            {
                new RegistryOption("stairs", T("Скали", "Stairs")),
                new RegistryOption("entrance_vestibule", T("Влезен ветробран", "Entrance vestibule")),
                new RegistryOption("corridor", T("Ходник", "Corridor")),
                new RegistryOption("bicycle_room", T("Просторија за велосипеди", "Bicycle room")),
                new RegistryOption("laundry", T("Пералница", "Laundry")),
                new RegistryOption("drying_room", T("Сушилница", "Drying room")),
                new RegistryOption("common_basement", T("Заеднички подрум", "Common basement")),
                new RegistryOption("shelter", T("Засолниште", "Shelter")),
                new RegistryOption("attic", T("Таван", "Attic")),
                new RegistryOption("caretaker_workshop", T("Работилница за домар", "Caretaker workshop")),
                new RegistryOption("caretaker_apartment", T("Стан за домар", "Caretaker apartment")),
                new RegistryOption("waste_room", T("Просторија за отпад", "Waste room")),
                new RegistryOption("fire_stairs", T("Противпожарни скалила", "Fire stairs")),
                new RegistryOption("fire_corridor", T("Противпожарен коридор", "Fire corridor")),
                new RegistryOption("other_common_space", T("Друга заедничка просторија", "Other common space"))
            },
            "structural_element" => new[]
            {
                new RegistryOption("foundation", T("Темели", "Foundations")),
                new RegistryOption("load_bearing", T("Носечка конструкција/ѕид", "Load-bearing structure/wall")),
                new RegistryOption("roof", T("Покрив", "Roof")),
                new RegistryOption("facade", T("Фасада", "Facade")),
                new RegistryOption("ceiling_slab", T("Таван/меѓукатна конструкција", "Ceiling/floor slab")),
                new RegistryOption("chimney", T("Оџак", "Chimney")),
                new RegistryOption("ventilation_pipe", T("Цевка за проветрување", "Ventilation pipe")),
                new RegistryOption("lightwell_glazing", T("Светлосни прозорски стакла", "Lightwell glazing")),
                new RegistryOption("lift_shaft", T("Лифтовско окно", "Lift shaft")),
                new RegistryOption("other_structure", T("Друга заедничка конструкција", "Other common structure"))
            },
            "common_installation" => new[]
            {
                new RegistryOption("electric", T("Електрична мрежа", "Electrical network")),
                new RegistryOption("communications", T("Комуникациска мрежа", "Communications network")),
                new RegistryOption("water", T("Водовод", "Water supply")),
                new RegistryOption("drainage", T("Одвод", "Drainage")),
                new RegistryOption("heating_gas", T("Топловод/гасовод", "Heating/gas network")),
                new RegistryOption("lift", T("Лифт", "Lift")),
                new RegistryOption("lightning", T("Громобран", "Lightning protection")),
                new RegistryOption("fire_safety", T("Противпожарна опрема", "Fire-safety equipment")),
                new RegistryOption("telecom_devices", T("Телекомуникациски уреди и кабли", "Telecommunication devices and cables")),
                new RegistryOption("antenna", T("Антена", "Antenna")),
                new RegistryOption("fire_detection", T("Откривање и јавување пожар", "Fire detection and alarm")),
                new RegistryOption("emergency_lighting", T("Безбедносно осветлување", "Emergency lighting")),
                new RegistryOption("other_utility", T("Друг комунален приклучок/уред", "Other utility connection/device"))
            },
            "common_land" => new[]
            {
                new RegistryOption("building_land", T("Земјиште под зградата", "Land beneath the building")),
                new RegistryOption("serving_land", T("Земјиште што служи за употреба на зградата", "Land serving the building"))
            },
            _ => new[] { new RegistryOption("other", T("Друг/неопределен подвид", "Other/unspecified subtype")) }
        };
    }

    /// <summary>
    /// UsageStatusText matches stored codes against this list and falls back to the "unknown"
    /// label.
    /// </summary>
    private IReadOnlyList<RegistryOption> UsageStatusOptions() => new[]
    {
        new RegistryOption("owner_occupied", T("Го користи сопственик", "Owner occupied")),
        new RegistryOption("rented", T("Под закуп", "Rented")),
        new RegistryOption("vacant", T("Празен", "Vacant")),
        new RegistryOption("other", T("Друг корисник", "Other user")),
        new RegistryOption("unknown", T("Не е утврдено", "Not established"))
    };

    /// <summary>
    /// PartyRoleText resolves against these codes; PartyRoleOrder ranks them separately, so the two
    /// must be kept in step when roles are added.
    /// </summary>
    private IReadOnlyList<RegistryOption> PartyRoleOptions() => new[]
    {
        new RegistryOption("owner", T("Сопственик", "Owner")),
        new RegistryOption("authorized_representative", T("Овластен претставник", "Authorized representative")),
        new RegistryOption("occupant", T("Корисник/станар", "Occupant/resident")),
        new RegistryOption("tenant", T("Закупец", "Tenant"))
    };

    private IReadOnlyList<RegistryOption> PartyTypeOptions() => new[]
    {
        new RegistryOption("individual", T("Физичко лице", "Individual")),
        new RegistryOption("company", T("Правно лице", "Company"))
    };

    private IReadOnlyList<RegistryOption> MunicipalSubmissionStatusOptions() => new[]
    {
        new RegistryOption("pending", T("Чека доставување", "Pending submission")),
        new RegistryOption("submitted", T("Доставено во општина", "Submitted to municipality")),
        new RegistryOption("not_required", T("Не е потребно доставување", "Submission not required"))
    };

    /// <summary>
    /// Entrance codes are entrance IDs as invariant strings, so a selected value has to be parsed
    /// back to an int to find the entrance.
    /// </summary>
    private IReadOnlyList<RegistryOption> EntranceOptions(bool includeBuildingLevel)
    {
        var options = new List<RegistryOption>();
        if (includeBuildingLevel)
        {
            // The empty code marks the whole building rather than a particular entrance and is
            // always placed first.
            options.Add(new RegistryOption(string.Empty, T("Цела зграда / без конкретен влез", "Whole building / no specific entrance")));
        }
        // Main entrances sort first, because true sorts above false when ordering descending. Ties
        // break by SortOrder, then by Code ignoring case under the current culture. An entrance
        // with ID 7, Name "North" and Code "A" becomes ("7", "North · A"); with a blank name it
        // becomes "Entrance A" in English.
        options.AddRange(_entrances
            .OrderByDescending(item => item.IsMain)
            .ThenBy(item => item.SortOrder)
            .ThenBy(item => item.Code, StringComparer.CurrentCultureIgnoreCase)
            .Select(item => new RegistryOption(
                item.ID.ToString(CultureInfo.InvariantCulture),
                string.IsNullOrWhiteSpace(item.Name)
                    ? _localization.Format("Влез {0}", "Entrance {0}", item.Code)
                    : item.Name + " · " + item.Code)));
        return options;
    }

    /// <summary>
    /// The floors offered depend on the chosen entrance, so this list is rebuilt when the entrance
    /// selection changes.
    /// </summary>
    private IReadOnlyList<RegistryOption> FloorOptions(int? entranceId, bool includeNone)
    {
        var options = new List<RegistryOption>();
        if (includeNone)
        {
            options.Add(new RegistryOption(string.Empty, T("Без конкретен кат", "No specific floor")));
        }
        // A null entranceId matches no floor, so with no entrance chosen the list holds at most
        // the "no specific floor" item. Floors are listed from the highest number down, so floors
        // 0, 1 and 2 appear as "2", "1", "0", and each code is the floor ID.
        options.AddRange(_floors.Where(item => entranceId is not null && item.EntranceID == entranceId)
            .OrderByDescending(item => item.FloorNumber)
            .Select(item => new RegistryOption(item.ID.ToString(CultureInfo.InvariantCulture), item.FloorNumber.ToString(CultureInfo.InvariantCulture))));
        return options;
    }

    /// <summary>
    /// Unknown or null codes show as "Special unit", a label that is not itself in UnitTypeOptions.
    /// </summary>
    private string UnitTypeText(string? code) =>
        UnitTypeOptions().FirstOrDefault(option => option.Code == code)?.Label
        ?? T("Посебен дел", "Special unit");

    private string LegalPartKindText(string? code) =>
        LegalPartKindOptions().FirstOrDefault(option => option.Code == code)?.Label ?? T("Непотврдена класификација", "Unverified classification");

    private string UsageStatusText(string? code) =>
        UsageStatusOptions().FirstOrDefault(option => option.Code == code)?.Label ?? T("Не е утврдено", "Not established");

    /// <summary>
    /// "occupant" is in the list, but any code not in it, including null, shows as "Other role".
    /// </summary>
    private string PartyRoleText(string? code) =>
        PartyRoleOptions().FirstOrDefault(option => option.Code == code)?.Label ?? T("Друга улога", "Other role");

    /// <summary>
    /// Gives a rank for ordering parties: owner 0, authorized representative 1, tenant 2. Every
    /// other role gets 3, including "occupant", which is in PartyRoleOptions.
    /// </summary>
    private static int PartyRoleOrder(string? role) => role switch
    {
        "owner" => 0,
        "authorized_representative" => 1,
        "tenant" => 2,
        _ => 3
    };

    /// <summary>
    /// Every label in this file goes through here, so its language is read from _localization at
    /// call time, not when the window was built.
    /// </summary>
    private string T(string macedonian, string english)
    {
        var language = _localization.CurrentLanguage;
        if (language == TranslateX.LanguageX.mk)
        {
            return macedonian;
        }
        if (language == TranslateX.LanguageX.en)
        {
            return english;
        }
        // For other languages the English text is the lookup key in
        // BuildingWorkspaceTranslationCatalog. An unchanged result is treated as "no catalog
        // entry" and passed on to _localization.Translate with both source strings.
        var translated = BuildingWorkspaceTranslationCatalog.Translate(language, english);
        return string.Equals(translated, english, StringComparison.Ordinal)
            ? _localization.Translate(macedonian, english)
            : translated;
    }

    /// <summary>
    /// Blank, whitespace or null values show as an em dash; other values are trimmed, so "  B2 "
    /// shows as "B2".
    /// </summary>
    private static string EmptyDash(string? value) => string.IsNullOrWhiteSpace(value) ? "—" : value.Trim();

    /// <summary>
    /// Builds a comparison key for unit numbers: " 3a " becomes "3A", and null becomes the empty
    /// string, so blank numbers compare equal to each other.
    /// </summary>
    private static string NormalizeUnitKey(string? value) => value?.Trim().ToUpperInvariant() ?? string.Empty;

    /// <summary>
    /// Drops everything except letters and digits and upper-cases the rest, so "ab-12 34" and
    /// "AB1234" compare equal. char.IsLetterOrDigit also keeps Cyrillic and other non-Latin
    /// letters.
    /// </summary>
    private static string NormalizeIdentity(string? value) =>
        string.IsNullOrWhiteSpace(value)
            ? string.Empty
            : new string(value.Where(char.IsLetterOrDigit).Select(char.ToUpperInvariant).ToArray());

    /// <summary>
    /// Shows only the last three characters of the trimmed phone number, so "070123456" becomes
    /// "***456". Three or fewer characters show as "***", and blank input gives the empty string.
    /// </summary>
    private static string MaskPhone(string? value)
    {
        if (string.IsNullOrWhiteSpace(value))
        {
            return string.Empty;
        }
        var trimmed = value.Trim();
        return trimmed.Length <= 3 ? "***" : "***" + trimmed[^3..];
    }

    private static string MaskEmail(string? value)
    {
        if (string.IsNullOrWhiteSpace(value))
        {
            return string.Empty;
        }
        // Splitting into at most two parts keeps any further '@' inside the domain part. For
        // example, "ab@x" becomes "a***@x", while input with no '@' or an empty local part gives
        // "***".
        var parts = value.Trim().Split('@', 2);
        return parts.Length == 2 && parts[0].Length > 0 ? $"{parts[0][0]}***@{parts[1]}" : "***";
    }

    /// <summary>
    /// Null, "pending" and any unknown status all show the pending text. That text is worded
    /// differently from the "pending" label in MunicipalSubmissionStatusOptions.
    /// </summary>
    private string MunicipalSubmissionStatusText(string? status) => status switch
    {
        "submitted" => T("Доставено во општина", "Submitted to municipality"),
        "not_required" => T("Не е потребно доставување", "Submission not required"),
        _ => T("Чека доставување до општина", "Pending municipal submission")
    };

    /// <summary>
    /// Once a submitted record's fields change, its submission data no longer describes them, so
    /// any edit to the given fields returns the submission to pending and clears the date and the
    /// reference.
    /// </summary>
    private static void InvalidateMunicipalSubmissionOnChange(ComboBox status, CalendarDatePicker date, TextBox reference, params Control[] fields)
    {
        void invalidate()
        {
            status.SelectedValue = "pending";
            date.Date = null;
            reference.Text = string.Empty;
        }
        // Controls of other types are ignored. Each call adds new handlers and never removes them.
        // Because these events also fire when values are set from code, filling the fields after
        // this call also resets the submission.
        foreach (var field in fields)
        {
            switch (field)
            {
                case TextBox text:
                    text.TextChanged += (_, _) => invalidate();
                    break;
                case ComboBox combo:
                    combo.SelectionChanged += (_, _) => invalidate();
                    break;
                case CalendarDatePicker picker:
                    picker.DateChanged += (_, _) => invalidate();
                    break;
                case NumberBox number:
                    number.ValueChanged += (_, _) => invalidate();
                    break;
                // CheckBox has no single changed event, so both Checked and Unchecked are hooked;
                // the indeterminate state does not trigger a reset.
                case CheckBox check:
                    check.Checked += (_, _) => invalidate();
                    check.Unchecked += (_, _) => invalidate();
                    break;
            }
        }
    }

    /// <summary>
    /// An accessory number is the parent number plus exactly one trailing lowercase Cyrillic letter
    /// from the fixed set below, with both sides trimmed and compared ordinally. Parent "12" with
    /// "12а" is true, while "12А", "12аб" and "13а" are false. An empty parent accepts any single
    /// letter from the set.
    /// </summary>
    private static bool IsAccessoryNumber(string parentNumber, string candidate)
    {
        var parent = parentNumber.Trim();
        var value = candidate.Trim();
        return value.StartsWith(parent, StringComparison.Ordinal)
            && value.Length == parent.Length + 1
            && "абвгдѓежзѕијклљмнњопрстќуфхцчџш".Contains(value[^1]);
    }

    /// <summary>
    /// Copies a unit property by property so an edit dialog can change the copy and leave the
    /// original as it was. BeneficiaryUnitIDs is copied into a new list, so it must not be null;
    /// other values are assigned as they are. A property added to BuildingUnitRecord but not listed
    /// here is lost in the copy.
    /// </summary>
    private static BuildingUnitRecord CloneUnit(BuildingUnitRecord source) => new()
    {
        ID = source.ID, ObjectID = source.ObjectID, EntranceID = source.EntranceID, FloorID = source.FloorID,
        ParentUnitID = source.ParentUnitID, UnitType = source.UnitType, LegalPartKind = source.LegalPartKind,
        SubtypeCode = source.SubtypeCode, UnitNumber = source.UnitNumber, PositionFromLeft = source.PositionFromLeft,
        Entrance = source.Entrance, Floor = source.Floor,
        AreaM2 = source.AreaM2, OwnershipShare = source.OwnershipShare, OwnershipShareMethod = source.OwnershipShareMethod, OwnershipShareSource = source.OwnershipShareSource, OwnershipShareLocked = source.OwnershipShareLocked,
        CadastralMunicipality = source.CadastralMunicipality, CadastralParcel = source.CadastralParcel,
        TitleDeedNumber = source.TitleDeedNumber, UsageStatus = source.UsageStatus, ComplianceStatus = source.ComplianceStatus,
        VerificationSource = source.VerificationSource, VerifiedBy = source.VerifiedBy, VerifiedTime = source.VerifiedTime,
        BeneficiaryUnitIDs = source.BeneficiaryUnitIDs.ToList(), Note = source.Note, Status = source.Status
    };

    /// <summary>
    /// Copies a party field by field for editing. A property added to BuildingUnitPartyRecord but
    /// not listed here comes back with its default value in the copy.
    /// </summary>
    private static BuildingUnitPartyRecord CloneParty(BuildingUnitPartyRecord source) => new()
    {
        ID = source.ID, UnitID = source.UnitID, Role = source.Role, PartyType = source.PartyType,
        Name = source.Name, Surname = source.Surname, CompanyName = source.CompanyName,
        PersonalID = source.PersonalID, TaxNumber = source.TaxNumber, Phone = source.Phone, Email = source.Email,
        Address = source.Address, SharePercent = source.SharePercent,
        RepresentedOwnerPartyID = source.RepresentedOwnerPartyID,
        EvidenceDocumentReference = source.EvidenceDocumentReference,
        EvidenceDocumentDate = source.EvidenceDocumentDate,
        PersonalDataBasis = source.PersonalDataBasis,
        PersonalDataNoticeDate = source.PersonalDataNoticeDate,
        MunicipalSubmissionStatus = source.MunicipalSubmissionStatus,
        MunicipalSubmissionDate = source.MunicipalSubmissionDate,
        MunicipalSubmissionReference = source.MunicipalSubmissionReference,
        ValidFrom = source.ValidFrom, ValidTo = source.ValidTo,
        IsPrimary = source.IsPrimary, IsInvoiceHolder = source.IsInvoiceHolder,
        LegacyResidentID = source.LegacyResidentID, Status = source.Status
    };

    /// <summary>
    /// Copies a lease field by field for editing, including its municipal-submission fields. A
    /// property added to BuildingUnitLeaseRecord must also be added here or it will be lost in the
    /// copy.
    /// </summary>
    private static BuildingUnitLeaseRecord CloneLease(BuildingUnitLeaseRecord source) => new()
    {
        ID = source.ID, UnitID = source.UnitID, TenantPartyID = source.TenantPartyID, ContractNumber = source.ContractNumber,
        StartDate = source.StartDate, EndDate = source.EndDate,
        DocumentReference = source.DocumentReference, Note = source.Note,
        MunicipalSubmissionStatus = source.MunicipalSubmissionStatus,
        MunicipalSubmissionDate = source.MunicipalSubmissionDate,
        MunicipalSubmissionReference = source.MunicipalSubmissionReference,
        Status = source.Status
    };

    private void AppTitleBar_LanguageChanged(object? sender, TranslateX.LanguageX language)
    {
        // The language has to be stored before ApplyLanguage runs, because T reads
        // _localization.CurrentLanguage when labels are rebuilt.
        _localization.SetLanguage(language);
        ApplyLanguage();
    }

    private void ApplySystemTheme()
    {
        // In High Contrast mode the window inherits the system colours; otherwise
        // the theme is derived from the Windows background colour.
        if (_accessibilitySettings.HighContrast)
        {
            WindowRoot.RequestedTheme = ElementTheme.Default;
        }
        else
        {
            var background = _uiSettings.GetColorValue(Windows.UI.ViewManagement.UIColorType.Background);
            // R+G+B ranges from 0 to 765, and 382 is about half of that. A white background (765)
            // selects Light and a black one (0) selects Dark.
            WindowRoot.RequestedTheme = background.R + background.G + background.B > 382
                ? ElementTheme.Light
                : ElementTheme.Dark;
        }
        // Runs in both branches, after the requested theme has been set.
        ConfigureSystemCaptionButtons();
    }
}
