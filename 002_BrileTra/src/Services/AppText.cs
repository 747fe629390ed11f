namespace BrileTra.Services;

/// <summary>
/// Shared texts of the housing workspace, imported with <c>using static</c>.
/// </summary>
public static class AppText
{
}
