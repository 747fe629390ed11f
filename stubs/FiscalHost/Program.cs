// Stand-in for FiscalHost, the helper program that owns the fiscal printer's serial port (an Accent
// PF550 cash register), which can't be had here. The VB library's PF550 driver reaches it through
// Pf550PipeTransport: one request per connection on a local named pipe (a Unix domain socket off
// Windows), one line of UTF-8 JSON {"Protocol":1,"Command":"read"|"receipt"|"report"|"peripheral",
// "Request":{…}}, answered with one JSON object (ReadResult: Query, Port, Identity, CapturePath,
// Complete, Outcome, Exchanges, Fiscal) or {"Error":"…"} when the request can't be taken at all.
// There is no device behind it: Device.cs simulates one (counters, day totals per tax group,
// journal, PLU table, the operation ledger), so receipts, reports and reads agree with each other.
//
//   FiscalHost --pipe <name> [--state <folder>] [--serial <s>] [--tax-number <n>] [--header <a|b>] [--stay]
//
// --pipe      pipe name (default FiscalHost); off Windows .NET opens $TMPDIR/CoreFxPipe_<name>, or the
//             name itself when it is an absolute path.
// --state     folder for the saved device state, the ledger and the captures
//             (default $TMPDIR/FiscalHost-<pipe name>); a restart continues from it. The host
//             writes what it does to host.log there (its standard output is the caller's).
// --serial, --tax-number, --header   the simulated device's serial number, tax number and receipt
//             header lines (separated by |).
// --stay      keep running when the process that started it ends; without it the host ends with
//             its parent (Pf550PipeTransport starts it from the installation folder with only --pipe,
//             so a test or example run leaves no host behind).
using System.IO.Pipes;
using System.Text;
using System.Text.Encodings.Web;
using System.Text.Json;
using FiscalHost;

string Option(string name, string fallback)
{
    var at = Array.IndexOf(args, name);
    return at >= 0 && at + 1 < args.Length ? args[at + 1] : fallback;
}

var pipeName = Option("--pipe", "FiscalHost");
var safeName = string.Concat(pipeName.Select(ch => char.IsLetterOrDigit(ch) ? ch : '_'));
var stateFolder = Option("--state", Path.Combine(Path.GetTempPath(), "FiscalHost-" + safeName.Trim('_')));
var device = new Device(stateFolder, Option("--serial", "AC550017"), Option("--tax-number", "4030000000001"),
    Option("--header", "ТЕСТ УПРАВИТЕЛ ДООЕЛ|СКОПЈЕ").Split('|'));
var socketPath = Path.IsPathRooted(pipeName) ? pipeName : Path.Combine(Path.GetTempPath(), "CoreFxPipe_" + pipeName);
var gate = new object();
var log = new StreamWriter(Path.Combine(stateFolder, "host.log"), append: true) { AutoFlush = true };
void Log(string text) { lock (log) log.WriteLine($"{DateTime.Now:yyyy-MM-dd HH:mm:ss} {text}"); }
var read = new JsonSerializerOptions { PropertyNameCaseInsensitive = true };
var write = new JsonSerializerOptions
{
    DefaultIgnoreCondition = System.Text.Json.Serialization.JsonIgnoreCondition.WhenWritingNull,
    Encoder = JavaScriptEncoder.UnsafeRelaxedJsonEscaping,
};

// A socket left behind by a host that was killed would make the bind fail.
if (!OperatingSystem.IsWindows() && File.Exists(socketPath))
{
    try { using var probe = new NamedPipeClientStream(".", pipeName); probe.Connect(200); Log($"pipe {pipeName} is already served"); return 1; }
    catch (Exception) { File.Delete(socketPath); }
}

if (!args.Contains("--stay") && !OperatingSystem.IsWindows()) _ = Task.Run(WatchParent);
Log($"FiscalHost stand-in {Environment.ProcessId}: pipe {pipeName}, state {stateFolder}");

while (true)
{
    var server = new NamedPipeServerStream(pipeName, PipeDirection.InOut, NamedPipeServerStream.MaxAllowedServerInstances,
        PipeTransmissionMode.Byte, PipeOptions.Asynchronous);
    await server.WaitForConnectionAsync();
    _ = Task.Run(() => Serve(server));
}

async Task Serve(NamedPipeServerStream pipe)
{
    await using (pipe)
    {
        try
        {
            using var reader = new StreamReader(pipe, new UTF8Encoding(false), false, 4096, leaveOpen: true);
            var line = await reader.ReadLineAsync();
            var reply = Answer(line);
            var bytes = new UTF8Encoding(false).GetBytes(reply + "\n");
            await pipe.WriteAsync(bytes);
            await pipe.FlushAsync();
        }
        catch (IOException) { }
    }
}

string Answer(string line)
{
    string command = null;
    HostRequest request = null;
    try
    {
        if (string.IsNullOrWhiteSpace(line)) throw new HostFailure("Empty request.");
        using var envelope = JsonDocument.Parse(line);
        var root = envelope.RootElement;
        if (!root.TryGetProperty("Protocol", out var protocol) || protocol.GetInt32() != 1) throw new HostFailure("Unsupported protocol.");
        command = root.GetProperty("Command").GetString();
        request = root.GetProperty("Request").Deserialize<HostRequest>(read) ?? throw new HostFailure("Request is missing.");
        Capture capture;
        lock (gate)
        {
            capture = command switch
            {
                "read" => device.Read(request),
                "receipt" => device.Receipt(request),
                "report" => device.Report(request),
                "peripheral" => device.Peripheral(request),
                _ => throw new HostFailure($"Unknown command '{command}'."),
            };
        }
        Log($"{capture.Query}: {capture.Outcome}" +
            (capture.Fiscal == null ? "" : $" {capture.Fiscal.State} #{capture.Fiscal.DocumentNumber} {capture.Fiscal.Gross}"));
        return JsonSerializer.Serialize(capture, write);
    }
    catch (Exception ex)
    {
        Log($"{command}: refused: {ex.Message}");
        return JsonSerializer.Serialize(new { Error = ex.Message }, write);
    }
}

async Task WatchParent()
{
    static int ParentId() => int.Parse(File.ReadAllText("/proc/self/stat").Split(')')[^1].Trim().Split(' ')[1]);
    var parent = ParentId();
    while (true)
    {
        await Task.Delay(1000);
        if (ParentId() == parent) continue;
        Log("the starting process ended; stopping");
        try { File.Delete(socketPath); } catch (IOException) { }
        Environment.Exit(0);
    }
}
