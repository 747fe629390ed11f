/*
 * Checks a building unit's entered technical values, held in a JSON object, against minimum and
 * maximum limits and required yes/no flags that depend on the unit's type and subtype, and returns
 * the failure messages. Validate first runs the limit checks for the unit's type, then, when the
 * unit's compliance status is "compliant", separately demands that key values be present and
 * positive or set. Local helpers read values through Number and GetBool, build each message
 * through the optional translate callback, and append it to the result while also recording its
 * field key. Missing or non-numeric values skip limit checks but fail presence checks.
 */
using BrileTra.Models;
using Newtonsoft.Json.Linq;

namespace BrileTra.Services;

public static class BuildingTechnicalValidation
{
    /// <summary>
    /// Returns one message per failed rule, in check order. The elements list is used only to
    /// detect a lift for the riser rule. The translate callback receives the Macedonian and English
    /// texts and returns the one to show. When fieldKeys is given, each error's key is appended in
    /// step, so if the list starts empty, fieldKeys[i] names the field behind errors[i]. One key
    /// can appear twice, for example window_area_m2 from the ratio check and from the
    /// compliant-apartment presence check.
    /// </summary>
    public static List<string> Validate(
        BuildingUnitRecord element,
        JObject values,
        IReadOnlyList<BuildingUnitRecord> elements,
        Func<string, string, string>? translate = null,
        IList<string>? fieldKeys = null)
    {
        var errors = new List<string>();

        if (element.UnitType == "apartment")
        {
            // The living room minimum rises to 22 m² when living_room_has_dining is "yes" and is
            // otherwise 17 m². For example, 20 m² with dining yields "at least 22.00 m²".
            var livingType = GetBool(values, "living_room_has_dining") ? 22.0 : 17.0;

            // Each Range call reports only a value that is present, numeric and below its minimum,
            // so fields left out of the JSON add no errors here.
            Range("living_area_m2", livingType, "Дневниот престој мора да има најмалку {0:N2} m².", "The living room must have at least {0:N2} m².");
            Range("single_bedroom_area_m2", 9.0, "Еднокреветната соба мора да има најмалку {0:N2} m².", "A single bedroom must have at least {0:N2} m².");
            Range("single_bedroom_width_m", 2.2, "Еднокреветната соба мора да биде широка најмалку {0:N2} m.", "A single bedroom must be at least {0:N2} m wide.");
            Range("double_bedroom_area_m2", 12.0, "Двокреветната соба мора да има најмалку {0:N2} m².", "A double bedroom must have at least {0:N2} m².");
            Range("double_bedroom_width_m", 2.4, "Двокреветната соба мора да биде широка најмалку {0:N2} m.", "A double bedroom must be at least {0:N2} m wide.");
            Range("parent_bedroom_area_m2", 14.0, "Родителската спална мора да има најмалку {0:N2} m².", "A parent bedroom must have at least {0:N2} m².");
            Range("parent_bedroom_width_m", 2.8, "Родителската спална мора да биде широка најмалку {0:N2} m.", "A parent bedroom must be at least {0:N2} m wide.");
            Range("loggia_width_m", 1.3, "Лоѓијата мора да биде широка најмалку {0:N2} m.", "A loggia must be at least {0:N2} m wide.");
            Range("entrance_hall_width_m", 1.2, "Влезниот претпростор мора да биде широк најмалку {0:N2} m.", "The entrance hall must be at least {0:N2} m wide.");
            Range("internal_circulation_width_m", 0.9, "Внатрешната комуникација мора да биде широка најмалку {0:N2} m.", "Internal circulation must be at least {0:N2} m wide.");
            Range("entrance_door_width_m", 0.9, "Влезната врата мора да има светла широчина најмалку {0:N2} m.", "The entrance door must have a clear width of at least {0:N2} m.");
            Range("internal_door_width_m", 0.8, "Внатрешната врата мора да има светла широчина најмалку {0:N2} m.", "An internal door must have a clear width of at least {0:N2} m.");
            Range("living_clear_height_m", 2.5, "Просториите за живеење мора да имаат светла височина најмалку {0:N2} m.", "Living rooms must have a clear height of at least {0:N2} m.");
            Range("other_clear_height_m", 2.3, "Другите простории мора да имаат светла височина најмалку {0:N2} m.", "Other rooms must have a clear height of at least {0:N2} m.");
            Range("railing_height_m", 1.0, "Оградата мора да биде висока најмалку {0:N2} m.", "A railing must be at least {0:N2} m high.");

            var floor = Number(values, "floor_area_m2");
            var window = Number(values, "window_area_m2");
            // The window area must be at least one eighth of the floor area. For example, a floor
            // of 80 m² needs 10 m² of windows, so 9.5 fails. Both values must be numeric, or the
            // rule is skipped.
            if (floor.HasValue && window.HasValue && window.Value < floor.Value / 8.0)
            {
                AddField("window_area_m2", Bilingual(
                    "Површината на прозорците мора да биде најмалку 1/8 од подната површина.",
                    "Window area must be at least one eighth of floor area."));
            }

            var occupants = Number(values, "occupants");
            var air = Number(values, "air_volume_m3");
            // The air volume must be at least 28 m³ per occupant. For example, 3 occupants need 84
            // m³, so 80 m³ fails.
            if (occupants.HasValue && air.HasValue && air.Value < occupants.Value * 28.0)
            {
                AddField("air_volume_m3", Bilingual(
                    "Кубатурата мора да биде најмалку 28 m³ по лице.",
                    "Air volume must be at least 28 m³ per person."));
            }
        }
        else if (element.UnitType == "garage")
        {
            // The garage_box subtype gets the stricter 3.0 m by 5.4 m minimums, and every other
            // garage subtype gets 2.4 m by 5.0 m.
            Range("width_m", element.SubtypeCode == "garage_box" ? 3.0 : 2.4,
                "Широчината на гаражата е под законскиот минимум од {0:N2} m.",
                "Garage width is below the {0:N2} m minimum.");
            Range("length_m", element.SubtypeCode == "garage_box" ? 5.4 : 5.0,
                "Должината на гаражата е под законскиот минимум од {0:N2} m.",
                "Garage length is below the {0:N2} m minimum.");
            Range("clear_height_m", 2.2, "Гаражата мора да биде висока најмалку {0:N2} m.", "The garage must be at least {0:N2} m high.");
            // A covered ramp may reach 16% and an uncovered one 12%. A slope exactly at the limit
            // passes because Maximum compares with a strict greater-than.
            var covered = GetBool(values, "is_ramp_covered");
            Maximum("ramp_slope_percent", covered ? 16.0 : 12.0,
                covered
                    ? "Наклонот на покриената рампа не смее да биде поголем од {0:N2}%."
                    : "Наклонот на непокриената рампа не смее да биде поголем од {0:N2}%.",
                covered
                    ? "Covered-ramp slope may not exceed {0:N2}%."
                    : "Uncovered-ramp slope may not exceed {0:N2}%.");
        }
        else if (element.UnitType == "common_space")
        {
            if (element.SubtypeCode is "stairs" or "fire_stairs")
            {
                Range("stair_width_m", 1.1, "Скалишниот крак мора да биде широк најмалку {0:N2} m.", "The stair flight must be at least {0:N2} m wide.");
                Range("landing_width_m", 1.2, "Подестот мора да биде широк најмалку {0:N2} m.", "The landing must be at least {0:N2} m wide.");
                // A lift counts if any non-archived element in the supplied list is a
                // common_installation with subtype lift. With a lift, risers may reach 18 cm, and
                // without one, 16 cm.
                var hasLift = elements.Any(item => item is
                {
                    IsArchived: false,
                    UnitType: "common_installation",
                    SubtypeCode: "lift"
                });
                Maximum("riser_height_cm", hasLift ? 18.0 : 16.0,
                    hasLift
                        ? "Висината на скалникот не смее да надминува {0:N2} cm."
                        : "Во зграда без лифт висината на скалникот не смее да надминува {0:N2} cm.",
                    hasLift
                        ? "Riser height may not exceed {0:N2} cm."
                        : "In a building without a lift, riser height may not exceed {0:N2} cm.");
                Range("stair_headroom_m", 2.1, "Скалишниот простор мора да биде висок најмалку {0:N2} m.", "Stair headroom must be at least {0:N2} m.");
            }

            if (element.SubtypeCode == "corridor")
                Range("corridor_width_m", 1.4, "Ходникот до становите мора да биде широк најмалку {0:N2} m.", "The apartment corridor must be at least {0:N2} m wide.");

            // The passage checks run for every common_space subtype, not only stairs or corridors,
            // but fire only when the passage fields are present.
            Range("passage_width_m", 3.0, "Блоковскиот пасаж мора да биде широк најмалку {0:N2} m.", "A block passage must be at least {0:N2} m wide.");
            Range("passage_height_m", 3.6, "Блоковскиот пасаж мора да биде висок најмалку {0:N2} m.", "A block passage must be at least {0:N2} m high.");
        }
        else if (element.UnitType == "structural_element" && element.SubtypeCode == "roof")
        {
            // Snow guards are required only for slopes strictly above 25 degrees, so exactly 25
            // needs none. Roof access is required for every roof, whatever its compliance status.
            var slope = Number(values, "roof_slope_degrees");
            if (slope.HasValue && slope.Value > 25)
            {
                RequireBool("has_snow_guards",
                    "Покрив со наклон над 25° мора да има снегобрани.",
                    "A roof steeper than 25° must have snow guards.");
            }

            RequireBool("has_roof_access",
                "Мора да се обезбеди пристап до покривот од скалишниот простор.",
                "Roof access from the stairwell must be provided.");
        }

        // This second phase runs independently of the limit checks above, so a single bad value
        // can produce two errors. For example, a garage width_m of 0 fails both the 2.4 m minimum
        // and RequirePositive.
        if (element.ComplianceStatus == "compliant")
        {
            if (element.UnitType == "apartment")
            {
                // RequirePositive rejects a missing key, a value stored as a JSON string, zero and
                // negative numbers alike.
                RequirePositive("occupants", "За потврден стан мора да се внесе број на корисници.", "A verified apartment requires the number of occupants.");
                RequirePositive("floor_area_m2", "За потврден стан мора да се внесе подна површина.", "A verified apartment requires floor area.");
                RequirePositive("window_area_m2", "За потврден стан мора да се внесе површина на прозорци.", "A verified apartment requires window area.");
                RequirePositive("air_volume_m3", "За потврден стан мора да се внесе кубатура.", "A verified apartment requires air volume.");
                RequireBool("has_electricity", "Потврден стан мора да има електричен приклучок.", "A verified apartment must have an electricity connection.");
                RequireBool("has_water", "Потврден стан мора да има довод на вода.", "A verified apartment must have water supply.");
                RequireBool("has_drainage", "Потврден стан мора да има одвод.", "A verified apartment must have drainage.");
            }
            else if (element.UnitType == "garage")
            {
                RequirePositive("width_m", "За потврдена гаража мора да се внесе широчина.", "A verified garage requires width.");
                RequirePositive("length_m", "За потврдена гаража мора да се внесе должина.", "A verified garage requires length.");
                RequirePositive("clear_height_m", "За потврдена гаража мора да се внесе светла височина.", "A verified garage requires clear height.");
            }
            else if (element.UnitType == "structural_element")
            {
                RequireBool("is_stable", "Потврден конструктивен елемент мора да има позитивна оцена за стабилност.", "A verified structural element requires a positive stability assessment.");
                RequireBool("is_safe", "Потврден конструктивен елемент мора да има позитивна оцена за безбедност.", "A verified structural element requires a positive safety assessment.");
                // A missing or null token, an empty string or a whitespace-only string all count
                // as no inspection document.
                var inspection = values["inspection_document"]?.Value<string>();
                if (string.IsNullOrWhiteSpace(inspection))
                {
                    AddField("inspection_document", Bilingual(
                        "За потврден конструктивен елемент е потребен документ од стручен преглед.",
                        "A verified structural element requires a professional inspection document."));
                }
            }
            else if (element.UnitType == "common_installation")
            {
                RequireBool("is_operational", "Потврдена заедничка инсталација мора да биде исправна.", "A verified common installation must be operational.");
                RequireBool("is_safe", "Потврдена заедничка инсталација мора да биде безбедна.", "A verified common installation must be safe.");
                // The same presence rule applies here: a missing or whitespace-only
                // service_document is reported.
                var service = values["service_document"]?.Value<string>();
                if (string.IsNullOrWhiteSpace(service))
                {
                    AddField("service_document", Bilingual(
                        "За потврдена инсталација е потребен сервисен документ.",
                        "A verified installation requires a service document."));
                }
            }
        }

        return errors;

        // The comparison is strict, so a value equal to the minimum passes. The minimum is
        // inserted into the message through {0:N2}, so 2.2 appears as "2.20" in the current
        // culture's number format.
        void Range(string key, double minimum, string mk, string en)
        {
            var value = Number(values, key);
            if (value.HasValue && value.Value < minimum)
                AddField(key, FormatBilingual(mk, en, minimum));
        }

        void Maximum(string key, double maximum, string mk, string en)
        {
            var value = Number(values, key);
            if (value.HasValue && value.Value > maximum)
                AddField(key, FormatBilingual(mk, en, maximum));
        }

        void RequirePositive(string key, string mk, string en)
        {
            var value = Number(values, key);
            // The negated form also rejects NaN, because NaN > 0 is false.
            if (!value.HasValue || !(value.Value > 0))
                AddField(key, Bilingual(mk, en));
        }

        void RequireBool(string key, string mk, string en)
        {
            // Only text equal to "yes", ignoring case, passes. A missing key, "no" or a JSON
            // boolean true all fail.
            if (!GetBool(values, key))
                AddField(key, Bilingual(mk, en));
        }

        string Bilingual(string mk, string en)
        {
            // When there is no callback, or the callback returns null, the Macedonian text is
            // used.
            return translate?.Invoke(mk, en) ?? mk;
        }

        string FormatBilingual(string mk, string en, params object[] args)
        {
            // Formatting happens after translation, so any translated text must keep the {0:N2}
            // placeholder.
            return string.Format(Bilingual(mk, en), args);
        }

        void AddField(string key, string message)
        {
            // Errors and keys are added together, which keeps the two lists aligned.
            errors.Add(message);
            fieldKeys?.Add(key);
        }
    }

    internal static double? Number(JObject source, string key)
    {
        // Only JSON integer and float tokens yield a number, and integers widen to double, so 3
        // becomes 3.0. Strings such as "12.5", nulls and missing keys return null, which makes
        // every limit check skip that field.
        return source[key]?.Type is JTokenType.Float or JTokenType.Integer
            ? source[key]!.Value<double>()
            : null;
    }

    /// <summary>
    /// A missing key gives a null string, which does not equal "yes", so the result is false.
    /// </summary>
    internal static bool GetBool(JObject source, string key)
        => string.Equals(source[key]?.Value<string>(), "yes", StringComparison.OrdinalIgnoreCase);
}
