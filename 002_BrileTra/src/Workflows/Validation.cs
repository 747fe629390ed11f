using System.Text.RegularExpressions;
using root;

namespace BrileTra.Workflows;

/// <summary>
/// Field checks of the building form. Each returns null when the value is acceptable, otherwise a
/// short message (in Macedonian and English, as these checks know no UI language); callers that
/// have their own wording only test for null.
/// </summary>
internal static class Validation
{
    /// <summary>Required text: at least two characters after trimming.</summary>
    internal static string? RequiredTextError(string? text)
        => (text?.Trim().Length ?? 0) >= 2 ? null : "Задолжително поле (најмалку два знаци). / Required field (at least two characters).";

    /// <summary>
    /// A building number: digits with an optional letter and an optional "/part" (12, 12А, 12/3),
    /// or "бб"/"bb" for a building without a number.
    /// </summary>
    internal static string? BuildingNoError(string? number)
    {
        var value = number?.Trim() ?? string.Empty;
        return Regex.IsMatch(value, @"^(\d{1,4}\p{L}?(/\d{1,3})?|бб|bb)$", RegexOptions.IgnoreCase)
            ? null
            : "Внесете број на зграда (на пр. 12, 12А или бб). / Enter a building number (e.g. 12, 12A or bb).";
    }

    /// <summary>The country must be one of the catalogue's codes.</summary>
    internal static string? CountryCodeError(string? code, IEnumerable<string> catalogCodes)
        => !string.IsNullOrWhiteSpace(code) && catalogCodes.Any(item => string.Equals(item, code, StringComparison.OrdinalIgnoreCase))
            ? null : "Изберете држава. / Select a country.";

    /// <summary>
    /// A city is either accepted as chosen from the catalogue, or typed by hand (a settlement the
    /// catalogue lacks) with at least two characters.
    /// </summary>
    internal static string? CityCodeError(string? code, string? typedCity, Func<string, bool> acceptedFromCatalog)
        => acceptedFromCatalog(code ?? string.Empty) || (typedCity?.Trim().Length ?? 0) >= 2
            ? null : "Изберете или внесете град. / Select or enter a city.";

    /// <summary>Optional name text: empty, or Latin letters with spaces, hyphens, apostrophes and dots.</summary>
    internal static string? TextOrEmpty(string? text)
        => string.IsNullOrWhiteSpace(text) || Regex.IsMatch(text.Trim(), @"^[A-Za-zČčĆćĐđŠšŽžÇçËë' .\-]+$")
            ? null : PersonNameInput.LatinOnlyMessage;

    /// <summary>A Macedonian phone number in the form PhoneInput.Format gives: +389 and eight digits.</summary>
    internal static string? PhoneError(string? phone)
        => Regex.IsMatch((phone ?? string.Empty).Replace(" ", string.Empty), @"^\+389\d{8}$")
            ? null : "Внесете важечки телефонски број. / Enter a valid phone number.";

    internal static string? EmailError(string? email)
        => Main_Modul.IsValidEmail(email?.Trim() ?? string.Empty) ? null : "Внесете важечка email адреса. / Enter a valid email address.";
}
