/*
 * Sends one chat turn to a remote assistant service and turns its JSON reply into either a text
 * answer or a normalized tool request. AskAsync reads a local help text and a tool file from the
 * Knowledge folder and hashes both. It packs these with the user's credentials, this instance's
 * session id and recent history into one request. It then checks that the reply echoes the message
 * id and operation before reading it. Every failure it raises is a RootyException with a short
 * code.
 */
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Net.Http;
using System.Security.Cryptography;
using System.Text;
using System.Threading;
using System.Threading.Tasks;

namespace BrileTra.Services;

internal sealed class RootyChatService
{
    private readonly root.User _user;
    /// <summary>
    /// One client is shared by all instances. Redirects are not followed, so a 3xx response falls
    /// through to the status checks below. Requests give up after 80 seconds.
    /// </summary>
    private static readonly HttpClient Http = new(new HttpClientHandler { AllowAutoRedirect = false }) { Timeout = TimeSpan.FromSeconds(80) };
    /// <summary>
    /// Fixed for the instance's lifetime, so all requests from one service object carry the same
    /// session id.
    /// </summary>
    private readonly Guid _session = Guid.NewGuid();

    internal const string Endpoint = "https://service.example/velrimex-rooty.php";
    /// <summary>
    /// ROOTY_ENDPOINT, when set, replaces the constant (read on every request, blank counts as not
    /// set), so a run can point the assistant at a service on this machine.
    /// </summary>
    internal static string ResolveEndpoint() => Environment.GetEnvironmentVariable("ROOTY_ENDPOINT") is { } configured && !string.IsNullOrWhiteSpace(configured) ? configured.Trim() : Endpoint;
    public RootyChatService(root.User user) => _user = user;

    public async Task<RootyReply> AskAsync(IReadOnlyList<RootyMessage> history, string language, JObject context, CancellationToken cancellationToken)
    {
        var path = Path.Combine(AppContext.BaseDirectory, "Knowledge", "velrimex-help.mk.txt");
        string knowledge;
        try { knowledge = await File.ReadAllTextAsync(path, Encoding.UTF8, cancellationToken); }
        catch (Exception ex) when (ex is IOException or UnauthorizedAccessException) { throw new RootyException("missing"); }
        // A text under 100 characters or over 150000 UTF-8 bytes is reported the same way as an
        // unreadable file.
        if (knowledge.Length < 100 || Encoding.UTF8.GetByteCount(knowledge) > 150000) throw new RootyException("missing");
        var toolPath = Path.Combine(AppContext.BaseDirectory, "Knowledge", "rooty-tools.v4.json");
        if (!File.Exists(toolPath)) throw new RootyException("missing");
        // Only the hex SHA-256 of the tool file is sent, not its content.
        var checksum = Convert.ToHexString(SHA256.HashData(await File.ReadAllBytesAsync(toolPath, cancellationToken))).ToLowerInvariant();
        var messageId = Guid.NewGuid();
        var now = DateTimeOffset.UtcNow;
        // Only the last nine messages go out. A message holding a local result is replaced by a
        // fixed note naming its query's operation, so result data never leaves the machine.
        var request = new { version = 1, messageId, auth = new { username = _user.Username, password = _user.Password }, client = new { operation = "velrimex-2", version = typeof(RootyChatService).Assembly.GetName().Version?.ToString(3), session = _session }, operation = "velrimex.rooty", requestedAt = now, deadline = now.AddMinutes(2), payload = new { language, knowledge, knowledgeVersion = 4, toolChecksum = checksum, context, integrityKnowledge = Convert.ToHexString(SHA256.HashData(Encoding.UTF8.GetBytes(knowledge))).ToLowerInvariant(), messages = history.TakeLast(9).Select(m => new { role = m.Role, content = m.Result is null ? m.Content : $"The application returned a local result for {m.Result.Query.Value<string>("operation")}. Refresh with a function for business figures. See lastQuery for follow-ups." }).ToArray() } };
        using var body = new StringContent(JsonConvert.SerializeObject(request), Encoding.UTF8, "application/json");
        using var response = await Http.PostAsync(ResolveEndpoint(), body, cancellationToken);
        var raw = await response.Content.ReadAsStringAsync(cancellationToken);
        JObject json;
        try { json = JObject.Parse(raw); } catch (JsonException) { throw new RootyException("failed"); }
        // Checked before the status, so even an error body must echo the message id and operation,
        // or it is reported as failed.
        if (json.Value<string>("replyToMessageId") != messageId.ToString() || json.Value<string>("operation") != "velrimex.rooty") throw new RootyException("failed");
        if (!response.IsSuccessStatusCode || json.Value<string>("status") != "completed")
        {
            var code = json["error"]?.Value<string>("code");
            // Only the codes access, limit and credit pass through; any other or missing code
            // becomes failed.
            throw new RootyException(code is "access" or "limit" or "credit" ? code : "failed");
        }
        // A tool object with an arguments object takes precedence over any answer in the same
        // reply; a missing tool name becomes an empty string.
        if (json["data"]?["tool"] is JObject tool && tool["arguments"] is JObject arguments)
            return new RootyReply(null, RootyToolRequest.Normalize(tool.Value<string>("name") ?? "", arguments));
        var answer = json["data"]?.Value<string>("answer");
        if (string.IsNullOrWhiteSpace(answer)) throw new RootyException("failed");
        return new RootyReply(answer, null);
    }
}
