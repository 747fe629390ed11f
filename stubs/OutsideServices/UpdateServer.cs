// Stand-in for the update server (updates.example/software/velrimex/downloads/): it serves the
// manifest files of its folder (updates/latest.json by default) as UpdateCheckService reads them:
// appId, appName, version, publishedAt, payloadUrl, sha256, mainExe, mandatory. The query string
// the app adds against caches is ignored.
namespace OutsideServices;

internal static class UpdateServer
{
    public static void Map(WebApplication app, string folder)
    {
        app.MapGet("/software/velrimex/downloads/{file}", (string file) =>
        {
            // Only plain file names of the folder, no paths.
            var path = Path.Combine(folder, Path.GetFileName(file));
            if (!file.EndsWith(".json", StringComparison.OrdinalIgnoreCase) || !File.Exists(path))
                return Results.NotFound();
            return Results.File(path, "application/json");
        });
    }
}
