/*
 * Downloads a JSON update manifest over HTTP, checks that it targets this application's id, and
 * compares its version with the running assembly's version to report whether a newer release
 * exists. CheckAsync picks the URL (environment override or the built-in constant), adds a
 * timestamp query and no-cache headers, and deserializes the body into UpdateManifest. Every
 * outcome, thrown exceptions included, comes back as an UpdateCheckResult. Before comparison, both
 * version strings lose any "+metadata" and "-prerelease" suffix and are parsed as System.Version.
 */
using System.Net.Http;
using System.Reflection;
using System.Text.Json;
using System.Text.Json.Serialization;

namespace BrileTra.Services;

/// <summary>
/// The factories fix the flag combinations: a failed result has no manifest and never reports an
/// update, while both successful results carry the manifest they were decided from.
/// </summary>
public sealed record UpdateCheckResult(
    bool Success,
    bool IsUpdateAvailable,
    string CurrentVersion,
    UpdateManifest? Manifest,
    string Message)
{
    public static UpdateCheckResult NoUpdate(string currentVersion, UpdateManifest manifest) =>
        new(true, false, currentVersion, manifest, "Нема нова верзија.");

    public static UpdateCheckResult Available(string currentVersion, UpdateManifest manifest) =>
        new(true, true, currentVersion, manifest, $"Достапна е нова верзија {manifest.Version}.");

    public static UpdateCheckResult Failed(string currentVersion, string message) =>
        new(false, false, currentVersion, null, message);
}

public sealed class UpdateCheckService
{
    public const string ManifestUrl = "https://updates.example/software/velrimex/downloads/latest.json";
    /// <summary>
    /// VELRIMEX_UPDATE_MANIFEST, when set, replaces ManifestUrl (blank counts as not set), so a
    /// run can point the check at a manifest served on this machine.
    /// </summary>
    public static string ResolveManifestUrl() => Environment.GetEnvironmentVariable("VELRIMEX_UPDATE_MANIFEST") is { } configured && !string.IsNullOrWhiteSpace(configured) ? configured.Trim() : ManifestUrl;
    public const string AppId = "velrimex-2";
    public const string MainExecutable = "VelriMex 2.exe";
    public const string UpdaterExecutable = "VelriMexUpdater.exe";

    /// <summary>
    /// Static, so every check shares one connection pool; the 20-second timeout bounds each send.
    /// </summary>
    private static readonly HttpClient Client = new()
    {
        Timeout = TimeSpan.FromSeconds(20),
    };

    /// <summary>
    /// Web defaults make property-name matching case-insensitive, so a manifest key such as "AppId"
    /// still binds.
    /// </summary>
    private static readonly JsonSerializerOptions JsonOptions = new(JsonSerializerDefaults.Web);

    public async Task<UpdateCheckResult> CheckAsync(CancellationToken cancellationToken = default)
    {
        var currentVersion = GetCurrentVersion();

        try
        {
            var manifestUrl = ResolveManifestUrl();
            // A URL with no query gets "?t=<milliseconds>", while one already holding "?a=1" gets
            // "&t=<milliseconds>", so each request URL is unique.
            var separator = manifestUrl.Contains('?') ? '&' : '?';
            var requestUrl = $"{manifestUrl}{separator}t={DateTimeOffset.UtcNow.ToUnixTimeMilliseconds()}";
            using var request = new HttpRequestMessage(HttpMethod.Get, requestUrl);
            // Together with the unique query, these headers keep intermediate caches from
            // returning an older manifest.
            request.Headers.CacheControl = new System.Net.Http.Headers.CacheControlHeaderValue
            {
                NoCache = true,
                NoStore = true,
            };

            // ResponseHeadersRead returns once headers arrive so the body streams straight into
            // the deserializer; a non-2xx status throws below and ends in the general catch.
            using var response = await Client.SendAsync(
                request,
                HttpCompletionOption.ResponseHeadersRead,
                cancellationToken);
            response.EnsureSuccessStatusCode();

            await using var stream = await response.Content.ReadAsStreamAsync(cancellationToken);
            var manifest = await JsonSerializer.DeserializeAsync<UpdateManifest>(
                stream,
                JsonOptions,
                cancellationToken);

            // A body holding only the JSON literal null deserializes to null.
            if (manifest is null)
                return UpdateCheckResult.Failed(currentVersion, "Manifest не може да се прочита.");

            if (!string.Equals(manifest.AppId, AppId, StringComparison.OrdinalIgnoreCase))
                return UpdateCheckResult.Failed(currentVersion, "Manifest не е за VelriMex 2.");

            // A manifest without "version" keeps its empty default, which fails to parse and
            // yields the comparison failure.
            if (!TryParseVersion(manifest.Version, out var availableVersion) ||
                !TryParseVersion(currentVersion, out var installedVersion))
            {
                return UpdateCheckResult.Failed(currentVersion, "Верзијата не може да се спореди.");
            }

            // Strictly greater only; System.Version treats a missing component as -1, so "1.2.0"
            // counts as newer than "1.2", while an equal version reports NoUpdate.
            return availableVersion > installedVersion
                ? UpdateCheckResult.Available(currentVersion, manifest)
                : UpdateCheckResult.NoUpdate(currentVersion, manifest);
        }
        catch (OperationCanceledException) when (cancellationToken.IsCancellationRequested)
        {
            // Reached only when the caller's token was cancelled; a timeout of the shared client
            // falls through to the general catch.
            return UpdateCheckResult.Failed(currentVersion, "Проверката е откажана.");
        }
        catch (Exception ex)
        {
            return UpdateCheckResult.Failed(currentVersion, $"Проверката за ажурирање не успеа: {ex.Message}");
        }
    }

    /// <summary>
    /// The informational version is preferred with build metadata cut off, e.g. "2.1.0+abc" becomes
    /// "2.1.0"; otherwise the assembly version's first three parts are used, or "0.0.0" when none
    /// exists.
    /// </summary>
    public static string GetCurrentVersion()
    {
        var assembly = Assembly.GetExecutingAssembly();
        var informational = assembly.GetCustomAttribute<AssemblyInformationalVersionAttribute>()
            ?.InformationalVersion;
        if (!string.IsNullOrWhiteSpace(informational))
            return informational.Split('+')[0];

        var version = assembly.GetName().Version;
        return version is null ? "0.0.0" : $"{version.Major}.{version.Minor}.{version.Build}";
    }

    private static bool TryParseVersion(string? value, out Version version)
    {
        // "2.1.0-beta+sha" reduces to "2.1.0"; null becomes an empty string, which TryParse
        // rejects.
        var normalized = (value ?? string.Empty).Trim().Split('+')[0].Split('-')[0];
        return Version.TryParse(normalized, out version!);
    }
}

/// <summary>
/// Absent string fields stay empty and Mandatory stays false; CheckAsync reads only AppId and
/// Version.
/// </summary>
public sealed class UpdateManifest
{
    [JsonPropertyName("appId")]
    public string AppId { get; set; } = string.Empty;

    [JsonPropertyName("appName")]
    public string AppName { get; set; } = string.Empty;

    [JsonPropertyName("version")]
    public string Version { get; set; } = string.Empty;

    [JsonPropertyName("publishedAt")]
    public string PublishedAt { get; set; } = string.Empty;

    [JsonPropertyName("payloadUrl")]
    public string PayloadUrl { get; set; } = string.Empty;

    [JsonPropertyName("sha256")]
    public string Sha256 { get; set; } = string.Empty;

    [JsonPropertyName("mainExe")]
    public string MainExe { get; set; } = string.Empty;

    [JsonPropertyName("mandatory")]
    public bool Mandatory { get; set; }
}
