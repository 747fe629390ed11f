namespace TranslateX;

/// <summary>
/// The TranslateX library's phrase table: a text in its source language (Macedonian or English)
/// looked up for another language. It is the last fallback of LocalizationService and the title
/// bar, after VelriMexTranslationCatalog. The library and its table are not part of this checkout,
/// so the table holds no entries here and every lookup misses, which callers already handle by
/// showing the English text.
/// </summary>
public static class TextTranslationData
{
    private static readonly Dictionary<LanguageX, Dictionary<string, string>> Data = new();

    /// <summary>
    /// Returns the stored translation, or the text itself when there is none; callers treat an
    /// unchanged text as a miss.
    /// </summary>
    public static string Translate(string text, LanguageX language) =>
        Data.TryGetValue(language, out var phrases) && phrases.TryGetValue(text, out var translated)
            ? translated
            : text;
}
