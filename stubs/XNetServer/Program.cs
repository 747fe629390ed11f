// Stand-in for the remote XNet command server (api.example / vps.example:50443), which can't be
// had here. It answers GET /health and POST /api/commands with the envelope that
// XNetApiClient (C#) and XNetRootDataClient (VB) send and read, over MariaDB: the server's own
// tables (users, companies, connections, catalogue, feedback, action logs) in one database, and one
// database per company made from 001_root/src/Database/company_schema.sql. Its business rules are
// plain stand-ins computed from the rows and the request.
//
// Settings (environment):
//   XNET_STUB_PORT     port on 127.0.0.1 (default 5080)
//   XNET_STUB_DB       MySQL connection string without a database
//                      (default Server=127.0.0.1;Port=3306;User ID=xnet_stub;Password=xnet_stub;)
//   XNET_STUB_DB_NAME  the server's own database (default xnet_stub)
// Point the clients at it with XNET_API_ENDPOINT=http://127.0.0.1:PORT/api/commands.
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using XNetServer;

var port = int.TryParse(Environment.GetEnvironmentVariable("XNET_STUB_PORT"), out var configuredPort) ? configuredPort : 5080;
if (!string.IsNullOrWhiteSpace(Environment.GetEnvironmentVariable("XNET_STUB_DB")))
    Db.ServerConnection = Environment.GetEnvironmentVariable("XNET_STUB_DB");
if (!string.IsNullOrWhiteSpace(Environment.GetEnvironmentVariable("XNET_STUB_DB_NAME")))
    Db.ServerDatabase = Db.Quote(Environment.GetEnvironmentVariable("XNET_STUB_DB_NAME").Trim()).Trim('`');

var builder = WebApplication.CreateBuilder(args);
builder.WebHost.ConfigureKestrel(options => options.Listen(System.Net.IPAddress.Loopback, port));
builder.Logging.SimpleConsoleLogging();
var app = builder.Build();
var log = app.Logger;

Schema.PrepareServer(log);

// Healthy only while the database answers too.
app.MapGet("/health", () =>
{
    try
    {
        using var db = Db.Open(Db.ServerDatabase);
        return Results.Json(new { status = "ok", service = "xnet-stub" });
    }
    catch (Exception error)
    {
        return Results.Json(new { status = "database-unavailable", error = error.GetBaseException().Message }, statusCode: 503);
    }
});

app.MapPost("/api/commands", async (HttpRequest http) =>
{
    string requestId = null;
    try
    {
        using var reader = new StreamReader(http.Body);
        var text = await reader.ReadToEndAsync();
        JObject body;
        try
        {
            using var json = new JsonTextReader(new StringReader(text)) { DateParseHandling = DateParseHandling.None, FloatParseHandling = FloatParseHandling.Decimal };
            body = JObject.Load(json);
        }
        catch (JsonException)
        {
            return Envelope.Failed(400, "invalid-request", "Барањето не е валиден JSON.", false, null);
        }
        var command = Command.Parse(body);
        requestId = command.RequestId;
        if (Command.Expired(body))
            return Envelope.Failed(400, "request-expired", "Барањето е истечено.", false, requestId);
        var data = Dispatch(command, log);
        return Envelope.Completed(data, requestId);
    }
    catch (EnvelopeError error)
    {
        return Envelope.Failed(error.HttpStatus, error.Code, error.Message, error.Retryable, requestId);
    }
    catch (Exception error)
    {
        log.LogError(error, "Command failed");
        return Envelope.Failed(500, "server-error", error.GetBaseException().Message, false, requestId);
    }
});

log.LogInformation("XNet stand-in listening on http://127.0.0.1:{Port}/api/commands", port);
app.Run();

static JToken Dispatch(Command command, ILogger log)
{
    using var db = Db.Open(Db.ServerDatabase);
    switch (command.Operation)
    {
        case "user.register":
            return UserCommands.Register(db, command.Data, log);
        case "user.login":
            return UserCommands.Login(db, UserCommands.Authenticate(db, command.Username, command.Password));
        case "user.confirm-email":
            return UserCommands.ConfirmEmail(db, UserCommands.Authenticate(db, command.Username, command.Password), command.Data);
        case "catalog.country-city":
            UserCommands.Authenticate(db, command.Username, command.Password);
            return UserCommands.CountryCity(db, command.Data);
        case "root.data":
            var user = UserCommands.Authenticate(db, command.Username, command.Password);
            var request = command.Data["Velrimex"] as JObject ?? command.Data["request"] as JObject
                ?? throw new EnvelopeError(400, "invalid-request", "Недостига root.data барање.");
            return RootData.Handle(new RootContext(db, user, log, command.Data.Value<string>("serverAddress")), request);
        default:
            throw new EnvelopeError(400, "unknown-operation", $"Непозната операција '{command.Operation}'.");
    }
}

static class LoggingSetup
{
    public static void SimpleConsoleLogging(this ILoggingBuilder logging)
    {
        logging.ClearProviders();
        logging.AddSimpleConsole(options => { options.SingleLine = true; options.TimestampFormat = "yyyy-MM-dd HH:mm:ss "; });
        logging.AddFilter("Microsoft.AspNetCore", LogLevel.Warning);
    }
}
