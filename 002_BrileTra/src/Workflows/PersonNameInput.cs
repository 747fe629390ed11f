using System.Globalization;
using System.Text.RegularExpressions;

namespace BrileTra.Workflows;

/// <summary>
/// A person's name as typed in a form: spaces collapsed and each word capitalised. Names are kept
/// in Latin letters (Validation.TextOrEmpty checks that).
/// </summary>
internal static class PersonNameInput
{
    internal const string LatinOnlyMessage =
        "Името на лицето за контакт внесете го со латинични букви. / Enter the contact person's name in Latin letters.";

    internal static string Normalize(string? text)
    {
        var collapsed = Regex.Replace(text?.Trim() ?? string.Empty, @"\s+", " ");
        return CultureInfo.InvariantCulture.TextInfo.ToTitleCase(collapsed.ToLowerInvariant());
    }
}
