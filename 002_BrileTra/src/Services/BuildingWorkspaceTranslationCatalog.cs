using TranslateX;

namespace BrileTra.Services;

/// <summary>
/// Texts of the building workspace and its registry in the languages other than Macedonian and
/// English, keyed by the English phrase; the workspace shares the application catalog. A phrase
/// with no entry comes back unchanged, which the callers read as a miss.
/// </summary>
internal static class BuildingWorkspaceTranslationCatalog
{
    public static string Translate(LanguageX language, string english) => VelriMexTranslationCatalog.Translate(language, english);
}
