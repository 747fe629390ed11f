// Stand-in for the remote XNet command server: the command envelope both clients send and read.
using System.Text;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;

namespace XNetServer;

/// <summary>
/// One command as sent by XNetApiClient (C#) or XNetRootDataClient (VB): operation, credentials
/// from the authentication block, and the data object.
/// </summary>
public sealed class Command
{
    public string Operation { get; init; }
    public string Username { get; init; }
    public string Password { get; init; }
    public JObject Data { get; init; }
    public string RequestId { get; init; }

    public static Command Parse(JObject body) => new()
    {
        Operation = body.Value<string>("operation") ?? "",
        Username = body["authentication"]?.Value<string>("username"),
        Password = body["authentication"]?.Value<string>("password"),
        Data = body["data"] as JObject ?? new JObject(),
        RequestId = body.Value<string>("requestId") ?? body.Value<string>("messageId")
    };

    /// <summary>
    /// True when expiresAtUtc is given and already past (the C# client sends 5 minutes, the VB one
    /// 2 minutes after sending).
    /// </summary>
    public static bool Expired(JObject body)
    {
        var text = body.Value<string>("expiresAtUtc");
        if (string.IsNullOrWhiteSpace(text)) return false;
        if (!DateTimeOffset.TryParse(text, System.Globalization.CultureInfo.InvariantCulture, System.Globalization.DateTimeStyles.AssumeUniversal, out var expires)) return false;
        return expires < DateTimeOffset.UtcNow.AddSeconds(-30);
    }
}

/// <summary>A transport-level refusal (bad credentials, bad envelope): answered with an error envelope.</summary>
public sealed class EnvelopeError(int httpStatus, string code, string message, bool retryable = false) : Exception(message)
{
    public int HttpStatus { get; } = httpStatus;
    public string Code { get; } = code;
    public bool Retryable { get; } = retryable;
}

public static class Envelope
{
    /// <summary>Newtonsoft with its defaults, as the clients use: property names as declared, nulls kept.</summary>
    public static readonly JsonSerializer Serializer = JsonSerializer.CreateDefault();

    public static IResult Completed(JToken data, string requestId) => Json(200, new JObject
    {
        ["status"] = "completed",
        ["requestId"] = requestId,
        ["data"] = data,
        ["error"] = null
    });

    public static IResult Failed(int httpStatus, string code, string message, bool retryable, string requestId) => Json(httpStatus, new JObject
    {
        ["status"] = "failed",
        ["requestId"] = requestId,
        ["data"] = null,
        ["error"] = new JObject { ["code"] = code, ["message"] = message, ["retryable"] = retryable }
    });

    static IResult Json(int status, JObject body)
        => Results.Text(body.ToString(Formatting.None), "application/json; charset=utf-8", Encoding.UTF8, status);
}
