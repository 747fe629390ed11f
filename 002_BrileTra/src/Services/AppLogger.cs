namespace BrileTra.Services;

/// <summary>
/// The application log: warnings and errors appended with a time stamp to "VelriMex 2/app.log"
/// under the local application data folder, beside the startup-error log. Logging never throws.
/// </summary>
public static class AppLogger
{
    private static readonly object Gate = new();

    public static string FilePath { get; } = Path.Combine(
        Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "VelriMex 2", "app.log");

    public static void Warning(string message, Exception? exception = null) => Write("WARNING", message, exception);

    public static void Error(string message, Exception exception) => Write("ERROR", message, exception);

    private static void Write(string level, string message, Exception? exception)
    {
        try
        {
            var line = $"{DateTimeOffset.Now:O} {level} {message}" + (exception is null ? "" : Environment.NewLine + exception) + Environment.NewLine;
            lock (Gate)
            {
                Directory.CreateDirectory(Path.GetDirectoryName(FilePath)!);
                File.AppendAllText(FilePath, line);
            }
        }
        catch (Exception)
        {
            // A log that cannot be written must not break the action being logged.
        }
    }
}
