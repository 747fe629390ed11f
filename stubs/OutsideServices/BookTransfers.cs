// Stand-in for the school-book transfer endpoint (books.example/almanac/register_book_transfer.php)
// that the VB library's Book_Requests and Book_Transfers post to: a form with user, pass and
// transfer_data (the transfer as JSON). It records each transfer it is sent as one JSON line
// (the password only as sent or not) and answers with a JSON object, which the library reads into
// WebResponseMessage. A form without user, pass or a JSON object in transfer_data is refused with
// 400, which the library raises as a WebException.
using System.Text.Json;
using System.Text.Json.Nodes;

namespace OutsideServices;

internal static class BookTransfers
{
    private static readonly object Gate = new();

    public static void Map(WebApplication app, string recordFile)
    {
        app.MapPost("/almanac/register_book_transfer.php", async (HttpRequest http) =>
        {
            if (!http.HasFormContentType) return Results.Json(new { status = "failed", message = "form expected" }, statusCode: 400);
            var form = await http.ReadFormAsync();
            string user = form["user"], pass = form["pass"], data = form["transfer_data"];
            JsonObject transfer;
            try { transfer = JsonNode.Parse(data ?? "") as JsonObject; }
            catch (JsonException) { transfer = null; }
            if (string.IsNullOrWhiteSpace(user) || string.IsNullOrEmpty(pass) || transfer is null)
                return Results.Json(new { status = "failed", message = "user, pass and transfer_data are required" }, statusCode: 400);
            int id;
            lock (Gate)
            {
                id = File.Exists(recordFile) ? File.ReadLines(recordFile).Count() + 1 : 1;
                var record = new JsonObject { ["id"] = id, ["received_at"] = DateTimeOffset.UtcNow, ["user"] = user, ["pass_sent"] = true, ["transfer"] = transfer };
                File.AppendAllText(recordFile, record.ToJsonString() + "\n");
            }
            return Results.Json(new { status = "ok", id, message = "transfer registered" });
        });
    }
}
