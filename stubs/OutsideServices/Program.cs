// Stand-in for the outside services the app and the VB library call besides the command server,
// none of which can be had here. One small web program on 127.0.0.1 answers:
//   POST /velrimex-rooty.php                           the "Rooty" assistant backend (RootyService.cs)
//   GET  /software/velrimex/downloads/{file}           the update manifest (UpdateServer.cs)
//   POST /almanac/register_book_transfer.php           the school-book transfer endpoint (BookTransfers.cs)
//   GET  /health
// The updater the title bar starts is a host program that is not rebuilt: VelriMexUpdater.exe
// beside this file is its stand-in, which start.sh puts beside the app.
//
// Settings (environment):
//   OUTSIDE_STUB_PORT     port on 127.0.0.1 (default 5090)
//   OUTSIDE_STUB_RUN      folder for the records it keeps (default /tmp/outside-stub)
//   OUTSIDE_STUB_UPDATES  folder of the manifest files it serves (default OUTSIDE_STUB_RUN/updates, which
//                         start.sh fills with updates/latest.json from here)
//   OUTSIDE_STUB_TOOLS    the assistant's tool catalogue (default 002_BrileTra/src/Knowledge/rooty-tools.v4.json)
// Point the callers at it with ROOTY_ENDPOINT, VELRIMEX_UPDATE_MANIFEST and BOOK_TRANSFER_ENDPOINT
// (start.sh prints the export lines).
using OutsideServices;

var port = int.TryParse(Environment.GetEnvironmentVariable("OUTSIDE_STUB_PORT"), out var configuredPort) ? configuredPort : 5090;
// Default paths are relative to the folder it runs in: start.sh runs it from this folder.
var source = Directory.GetCurrentDirectory();
var run = Setting("OUTSIDE_STUB_RUN", "/tmp/outside-stub");
Directory.CreateDirectory(run);

var builder = WebApplication.CreateBuilder(args);
builder.WebHost.ConfigureKestrel(options => options.Listen(System.Net.IPAddress.Loopback, port));
builder.Logging.AddFilter("Microsoft", LogLevel.Warning);
var app = builder.Build();

app.MapGet("/health", () => Results.Json(new { status = "ok", service = "outside-stub" }));
RootyService.Map(app, Setting("OUTSIDE_STUB_TOOLS", Path.Combine(source, "../../002_BrileTra/src/Knowledge/rooty-tools.v4.json")));
UpdateServer.Map(app, Setting("OUTSIDE_STUB_UPDATES", Path.Combine(run, "updates")));
BookTransfers.Map(app, Path.Combine(run, "book-transfers.jsonl"));
app.Run();

static string Setting(string name, string fallback) =>
    string.IsNullOrWhiteSpace(Environment.GetEnvironmentVariable(name)) ? fallback : Environment.GetEnvironmentVariable(name).Trim();
