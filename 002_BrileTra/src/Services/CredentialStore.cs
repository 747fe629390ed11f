using System.Text.Json;
using TranslateX;

namespace BrileTra.Services;

/// <summary>
/// The last sign-in kept on this computer: username, password and interface language, so the
/// sign-in page opens filled in and in the user's language. One JSON file in the user's local
/// application folder, readable by the user alone where the system allows it.
/// </summary>
public sealed class CredentialStore
{
    private static readonly JsonSerializerOptions JsonOptions = new(JsonSerializerDefaults.Web) { WriteIndented = true };

    /// <summary>
    /// Without a path the file is "VelriMex 2/credentials.json" under the local application data
    /// folder, beside the startup-error log.
    /// </summary>
    public CredentialStore(string? filePath = null)
    {
        FilePath = filePath ?? Path.Combine(
            Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData),
            "VelriMex 2",
            "credentials.json");
    }

    public string FilePath { get; }

    /// <summary>
    /// Replaces what was kept. An empty password keeps the username and language only (signing out
    /// does this).
    /// </summary>
    public void Save(string username, string password, LanguageX language)
    {
        Directory.CreateDirectory(Path.GetDirectoryName(FilePath)!);
        File.WriteAllText(FilePath, JsonSerializer.Serialize(new StoredCredentials(username ?? string.Empty, password ?? string.Empty, language), JsonOptions));
        if (!OperatingSystem.IsWindows())
            File.SetUnixFileMode(FilePath, UnixFileMode.UserRead | UnixFileMode.UserWrite);
    }

    /// <summary>
    /// Null when nothing was kept yet or the file cannot be read.
    /// </summary>
    public StoredCredentials? Load()
    {
        try
        {
            return File.Exists(FilePath)
                ? JsonSerializer.Deserialize<StoredCredentials>(File.ReadAllText(FilePath), JsonOptions)
                : null;
        }
        catch (Exception exception) when (exception is IOException or UnauthorizedAccessException or JsonException)
        {
            return null;
        }
    }
}

public sealed record StoredCredentials(string Username, string Password, LanguageX Language);
