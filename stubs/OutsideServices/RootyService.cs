// Stand-in for the "Rooty" assistant backend (service.example/velrimex-rooty.php). The language
// model behind it can't be had here, so this one is plain: it checks the request as
// RootyChatService sends it (operation velrimex.rooty, credentials, the knowledge text against its
// integrity hash, the tool checksum against the tool catalogue version 4) and answers in the reply
// format RootyChatService checks, echoing replyToMessageId and operation:
//   - when the user's last question names one of the catalogue's operations (written as in the
//     catalogue, e.g. "debtors", "monthly_unpaid", or with spaces), it asks for that tool, with the
//     arguments the question states: building (id or a building name from the context), entrance
//     (code or id), unit, invoice, month yyyy-MM, date yyyy-MM-dd, amount, statement, reference,
//     reason, fund, grouping, threshold, overdue, payment state, view;
//   - otherwise it answers with the section of the knowledge text it was sent that shares the
//     most words with the question.
// Errors: missing credentials give error code "access"; anything malformed gives "failed".
using System.Globalization;
using System.Security.Cryptography;
using System.Text;
using System.Text.Json;
using System.Text.Json.Nodes;
using System.Text.RegularExpressions;

namespace OutsideServices;

internal static class RootyService
{
    private const string Operation = "velrimex.rooty";

    public static void Map(WebApplication app, string toolFile)
    {
        app.MapPost("/velrimex-rooty.php", async (HttpRequest http) =>
        {
            JsonObject request;
            try { request = await JsonNode.ParseAsync(http.Body) as JsonObject; }
            catch (JsonException) { request = null; }
            var messageId = Str(request?["messageId"]);
            if (request is null || Str(request["operation"]) != Operation) return Fail(messageId, "failed", 400);
            if (string.IsNullOrWhiteSpace(Str(request["auth"]?["username"])) || Str(request["auth"]?["password"]).Length == 0) return Fail(messageId, "access", 401);
            var payload = request["payload"] as JsonObject;
            var knowledge = Str(payload?["knowledge"]);
            // The tool catalogue the client holds must be the one this service knows.
            var catalogue = File.ReadAllBytes(toolFile);
            if (knowledge.Length == 0 || Str(payload["integrityKnowledge"]) != Hex(Encoding.UTF8.GetBytes(knowledge))
                || Str(payload["toolChecksum"]) != Hex(catalogue))
                return Fail(messageId, "failed", 400);
            var question = (payload["messages"] as JsonArray ?? []).OfType<JsonObject>().LastOrDefault(m => Str(m["role"]) == "user") is { } last ? Str(last["content"]).Trim() : "";
            if (question.Length == 0) return Fail(messageId, "failed", 400);
            var tool = ToolFor(question, JsonNode.Parse(catalogue)!.AsObject(), payload["context"] as JsonObject);
            var data = tool is not null ? new JsonObject { ["tool"] = tool } : new JsonObject { ["answer"] = Answer(question, knowledge) };
            app.Logger.LogInformation("rooty: {Question} -> {Reply}", question, tool?.ToJsonString() ?? "answer from the guide");
            return Results.Text(new JsonObject { ["replyToMessageId"] = messageId, ["operation"] = Operation, ["status"] = "completed", ["data"] = data }.ToJsonString(), "application/json");
        });
    }

    private static IResult Fail(string messageId, string code, int status) =>
        Results.Text(new JsonObject { ["replyToMessageId"] = messageId, ["operation"] = Operation, ["status"] = "failed", ["error"] = new JsonObject { ["code"] = code } }.ToJsonString(), "application/json", statusCode: status);

    /// <summary>
    /// The tool the question names, with its arguments, or null when it names none. The
    /// operations are those of the catalogue: velrimex_operation's operation list, and
    /// roster_counts for velrimex_roster_counts.
    /// </summary>
    private static JsonObject ToolFor(string question, JsonObject catalogue, JsonObject context)
    {
        var tools = (catalogue["tools"] as JsonArray ?? []).OfType<JsonObject>().ToList();
        var operations = tools.Where(t => Str(t["name"]) == "velrimex_operation")
            .SelectMany(t => (t["parameters"]?["properties"]?["operation"]?["enum"] as JsonArray ?? []).Select(Str)).ToList();
        if (tools.Any(t => Str(t["name"]) == "velrimex_roster_counts")) operations.Add("roster_counts");
        // The operation named first in the question wins.
        var named = operations.Select(op => (op, at: Regex.Match(question, $@"\b{op.Replace("_", "[_ ]")}\b", RegexOptions.IgnoreCase)))
            .Where(x => x.at.Success).OrderBy(x => x.at.Index).ThenByDescending(x => x.op.Length).Select(x => x.op).FirstOrDefault();
        if (named is null) return null;
        var rest = Regex.Replace(question, $@"\b{named.Replace("_", "[_ ]")}\b", " ", RegexOptions.IgnoreCase);
        var arguments = new JsonObject();
        if (named != "roster_counts") arguments["operation"] = named;

        var buildings = (context?["buildings"] as JsonArray ?? []).OfType<JsonObject>().ToList();
        var building = Number(rest, @"\b(?:building|зграда)\b\s*#?\s*(\d+)") is { } buildingId
            ? buildings.FirstOrDefault(b => Int(b["id"]) == buildingId) ?? new JsonObject { ["id"] = buildingId }
            : buildings.Where(b => Str(b["name"]).Length > 0 && rest.Contains(Str(b["name"]), StringComparison.OrdinalIgnoreCase)).OrderByDescending(b => Str(b["name"]).Length).FirstOrDefault();
        if (building is not null) arguments["building_id"] = Int(building["id"]);
        if (Word(rest, @"\b(?:entrance|влез)\b\s*#?\s*([\p{L}\d-]+)") is { } entrance)
        {
            var entrances = (building?["entrances"] as JsonArray ?? []).OfType<JsonObject>().ToList();
            var match = entrances.FirstOrDefault(e => string.Equals(Str(e["code"]), entrance, StringComparison.OrdinalIgnoreCase))
                ?? entrances.FirstOrDefault(e => Int(e["id"]).ToString(CultureInfo.InvariantCulture) == entrance);
            if (match is not null) arguments["entrance_id"] = Int(match["id"]);
            else if (int.TryParse(entrance, out var entranceId)) arguments["entrance_id"] = entranceId;
        }
        if (Word(rest, @"\b(?:unit|apartment|стан)\b\s*#?\s*(\p{L}*\d[\p{L}\d-]*)") is { } unit) arguments["unit_number"] = unit;
        if (named == "roster_counts")
        {
            arguments["group_by"] = Regex.IsMatch(rest, @"\b(?:by|по)\s+(?:unit|стан)", RegexOptions.IgnoreCase) ? "unit" : "holder";
            return new JsonObject { ["name"] = "velrimex_roster_counts", ["arguments"] = arguments };
        }
        if (Number(rest, @"\b(?:invoice|фактура)\b\s*(?:no\.?|бр\.?)?\s*#?\s*(\d+)") is { } invoice) arguments["invoice_number"] = invoice;
        if (Regex.Match(rest, @"\b(\d{4}-\d{2}-\d{2})\b") is { Success: true } date) arguments["transaction_date"] = date.Groups[1].Value;
        if (Regex.Match(rest, @"\b(\d{4}-\d{2})\b(?!-\d)") is { Success: true } period) arguments["period"] = period.Groups[1].Value;
        if (Regex.Match(rest, @"\b(?:amount|износ)\b\s*(\d+(?:[.,]\d{1,2})?)", RegexOptions.IgnoreCase) is { Success: true } amount)
            arguments["amount"] = decimal.Parse(amount.Groups[1].Value.Replace(',', '.'), CultureInfo.InvariantCulture);
        if (Number(rest, @"\b(?:statement|извод)\b\s*#?\s*(\d+)") is { } statement) arguments["statement_number"] = statement;
        if (Word(rest, @"\b(?:reference|референца)\b\s*:?\s*(\S+)") is { } reference) arguments["reference"] = reference;
        if (Regex.Match(rest, @"\b(?:reason|причина)\b\s*:?\s*(.+)$", RegexOptions.IgnoreCase) is { Success: true } reason) arguments["reason"] = reason.Groups[1].Value.Trim();
        if (Regex.IsMatch(rest, @"\b(?:reserve|резервен)", RegexOptions.IgnoreCase)) arguments["fund"] = "reserve";
        else if (Regex.IsMatch(rest, @"\b(?:regular|редовен)", RegexOptions.IgnoreCase)) arguments["fund"] = "regular";
        if (Regex.Match(rest, @"\b(?:by|по)\s+(holder|носител|unit|стан|invoice|фактура)", RegexOptions.IgnoreCase) is { Success: true } group)
            arguments["group_by"] = group.Groups[1].Value.ToLowerInvariant() switch { "holder" or "носител" => "holder", "invoice" or "фактура" => "invoice", _ => "unit" };
        if (Regex.Match(rest, @"\b(?:above|over|над)\b\s*(\d+(?:[.,]\d+)?)", RegexOptions.IgnoreCase) is { Success: true } threshold)
            arguments["threshold"] = decimal.Parse(threshold.Groups[1].Value.Replace(',', '.'), CultureInfo.InvariantCulture);
        if (Regex.IsMatch(rest, @"\b(?:overdue|доспеан)", RegexOptions.IgnoreCase)) arguments["overdue_only"] = true;
        if (Regex.IsMatch(rest, @"\b(?:partial|делумн)", RegexOptions.IgnoreCase)) arguments["payment_state"] = "partial";
        else if (Regex.IsMatch(rest, @"(?:without payment|no payment|без уплата)", RegexOptions.IgnoreCase)) arguments["payment_state"] = "unpaid";
        if (named == "open_view")
        {
            var views = tools.SelectMany(t => t["parameters"]?["properties"]?["view"]?["enum"] as JsonArray ?? []).Select(Str).Where(v => v.Length > 0);
            // The view named first, not counting the words that name the building.
            var viewText = Regex.Replace(rest, @"\b(?:building|зграда)\b\s*#?\s*\d+", " ", RegexOptions.IgnoreCase);
            if (views.Select(v => (v, at: Regex.Match(viewText, $@"\b{v}\b", RegexOptions.IgnoreCase))).Where(x => x.at.Success).OrderBy(x => x.at.Index).Select(x => x.v).FirstOrDefault() is { } view) arguments["view"] = view;
        }
        return new JsonObject { ["name"] = "velrimex_operation", ["arguments"] = arguments };
    }

    /// <summary>
    /// The knowledge text's section (split at blank lines) sharing the most words of three or more
    /// letters with the question; with none shared, the opening sections.
    /// </summary>
    private static string Answer(string question, string knowledge)
    {
        var words = Regex.Matches(question.ToLowerInvariant(), @"[\p{L}\d_]{3,}").Select(m => m.Value).ToHashSet();
        var sections = Regex.Split(knowledge.Trim(), @"\r?\n\s*\r?\n").Select(s => s.Trim()).Where(s => s.Length > 0).ToList();
        var best = sections.Select(s => (s, score: Regex.Matches(s.ToLowerInvariant(), @"[\p{L}\d_]{3,}").Select(m => m.Value).Distinct().Count(words.Contains)))
            .OrderByDescending(x => x.score).First();
        var text = best.score > 0 ? best.s : string.Join("\n\n", sections.Take(2));
        return Regex.Replace(text, @"^#+\s*", "", RegexOptions.Multiline);
    }

    private static int? Number(string text, string pattern) =>
        Regex.Match(text, pattern, RegexOptions.IgnoreCase) is { Success: true } m && int.TryParse(m.Groups[1].Value, out var n) ? n : null;
    private static string Word(string text, string pattern) =>
        Regex.Match(text, pattern, RegexOptions.IgnoreCase) is { Success: true } m ? m.Groups[1].Value.TrimEnd('.', ',', ';', '?', '!') : null;
    private static string Str(JsonNode node) => node is JsonValue v && v.TryGetValue<string>(out var s) ? s : "";
    private static int Int(JsonNode node) => node is JsonValue v && v.TryGetValue<int>(out var n) ? n : 0;
    private static string Hex(byte[] bytes) => Convert.ToHexString(SHA256.HashData(bytes)).ToLowerInvariant();
}
