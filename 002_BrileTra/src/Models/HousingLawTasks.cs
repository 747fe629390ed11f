using System.Text.Encodings.Web;
using System.Text.Json;

namespace BrileTra.Models;

/// <summary>
/// One item of the housing-law compliance plan. Kind is "implement" or "remove", Status "todo" or
/// "done", Priority "critical", "high", "medium" or anything else for low. Texts come in
/// Macedonian and English; the window picks by the current language.
/// </summary>
public sealed class HousingLawTask
{
    public string Id { get; set; } = string.Empty;
    public string Kind { get; set; } = "implement";
    public string Status { get; set; } = "todo";
    public string Priority { get; set; } = "medium";
    public string TitleMk { get; set; } = string.Empty;
    public string TitleEn { get; set; } = string.Empty;
    public string DetailsMk { get; set; } = string.Empty;
    public string DetailsEn { get; set; } = string.Empty;
    public string LawReferenceMk { get; set; } = string.Empty;
    public string LawReferenceEn { get; set; } = string.Empty;
    public string SourceUrl { get; set; } = string.Empty;
}

public sealed class HousingLawTaskDocument
{
    public List<HousingLawTask> Tasks { get; set; } = new();
}

/// <summary>
/// Keeps the plan in one JSON file that the user may also edit by hand ("Open JSON"). When the
/// file does not exist yet it is created from the plan shipped beside the program
/// (Data/housing-law-tasks.json), so marking tasks done never touches the shipped copy.
/// </summary>
public sealed class HousingLawTaskStore
{
    private static readonly JsonSerializerOptions JsonOptions = new(JsonSerializerDefaults.Web)
    {
        WriteIndented = true,
        // Keeps Cyrillic text readable in the file instead of \u escapes.
        Encoder = JavaScriptEncoder.UnsafeRelaxedJsonEscaping
    };

    /// <summary>
    /// Without a path the file is "VelriMex 2/housing-law-tasks.json" under the local application
    /// data folder.
    /// </summary>
    public HousingLawTaskStore(string? dataFilePath = null, string? seedFilePath = null)
    {
        DataFilePath = dataFilePath ?? Path.Combine(
            Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData),
            "VelriMex 2",
            "housing-law-tasks.json");
        SeedFilePath = seedFilePath ?? Path.Combine(AppContext.BaseDirectory, "Data", "housing-law-tasks.json");
    }

    public string DataFilePath { get; }

    public string SeedFilePath { get; }

    /// <summary>
    /// Reads the file, writing it first from the shipped plan (or an empty plan when none is
    /// shipped) if it is missing. A file that is not valid JSON throws, so the window can say so
    /// instead of overwriting the user's edits.
    /// </summary>
    public async Task<HousingLawTaskDocument> LoadAsync()
    {
        if (!File.Exists(DataFilePath))
        {
            var seed = File.Exists(SeedFilePath)
                ? await ReadAsync(SeedFilePath)
                : new HousingLawTaskDocument();
            await SaveAsync(seed);
            return seed;
        }

        return await ReadAsync(DataFilePath);
    }

    /// <summary>
    /// Writes a temporary file and moves it over the old one, so a failed write leaves the previous
    /// plan intact.
    /// </summary>
    public async Task SaveAsync(HousingLawTaskDocument document)
    {
        Directory.CreateDirectory(Path.GetDirectoryName(DataFilePath)!);
        var temporaryPath = DataFilePath + ".tmp";
        await using (var stream = File.Create(temporaryPath))
        {
            await JsonSerializer.SerializeAsync(stream, document, JsonOptions);
        }

        File.Move(temporaryPath, DataFilePath, overwrite: true);
    }

    private static async Task<HousingLawTaskDocument> ReadAsync(string path)
    {
        await using var stream = File.OpenRead(path);
        var document = await JsonSerializer.DeserializeAsync<HousingLawTaskDocument>(stream, JsonOptions)
            ?? throw new InvalidDataException(path);
        document.Tasks ??= new();
        return document;
    }
}
