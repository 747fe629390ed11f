/*
 * Sends authenticated command envelopes to the XNet command API and turns replies into typed data
 * or an XNetApiException. Every public operation funnels into SendAsync, which builds an envelope
 * with credentials, client details, fresh request and idempotency ids and a five-minute expiry.
 * SendAsync posts it to the endpoint picked by ResolveEndpointAsync, then checks HTTP status, the
 * "status" field and the "data" payload. The picked endpoint is cached in _activeEndpoint;
 * PostCommandAsync clears it after gateway errors, transport failures or timeouts, so the next
 * call probes /health again. LoginAsync stores credentials that SendRootAsync falls back to when a
 * request carries none.
 */
using System.Net;
using System.Net.Http.Headers;
using System.Text;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;

namespace BrileTra.Services;

/// <summary>
/// Client for XNet's command API.
/// </summary>
public sealed class XNetApiClient : IDisposable
{
    /// <summary>Primary HTTPS entry point.</summary>
    public const string Endpoint = "https://api.example/api/commands";

    /// <summary>Fallback endpoint used when the primary one is unavailable.</summary>
    public const string FallbackEndpoint = "https://api.example:50443/api/commands";

    public const string AppId = "velrimex-2";

    /// <summary>
    /// The lazy value is created once, so disposing Shared makes every later call through it throw
    /// ObjectDisposedException.
    /// </summary>
    private static readonly Lazy<XNetApiClient> LazyShared =
        new(() => new XNetApiClient());

    public static XNetApiClient Shared => LazyShared.Value;

    /// <summary>
    /// Covers command posts and health probes alike; probes are cut shorter by their own
    /// five-second linked token.
    /// </summary>
    private readonly HttpClient _httpClient = new()
    {
        Timeout = TimeSpan.FromSeconds(60)
    };
    /// <summary>
    /// Fixed for the instance's lifetime and sent as client.sessionId in every envelope.
    /// </summary>
    private readonly Guid _clientSessionId = Guid.NewGuid();
    private readonly SemaphoreSlim _endpointLock = new(1, 1);
    /// <summary>
    /// Null means no endpoint has passed a probe since start or since the last reset; because calls
    /// can overlap, it is accessed through Volatile and Interlocked.
    /// </summary>
    private string? _activeEndpoint;
    private string? _username;
    private string? _password;
    private bool _disposed;

    public async Task<XNetLoginData> LoginAsync(
        string identity,
        string password,
        CancellationToken cancellationToken)
    {
        // The credentials are stored only after the call succeeds; a thrown exception leaves
        // earlier stored values untouched.
        var data = await SendAsync<XNetLoginData>(
            "user.login",
            new { username = identity, password },
            identity,
            password,
            cancellationToken);
        _username = identity;
        _password = password;
        return data;
    }

    public Task<XNetUserRegistrationData> RegisterUserAsync(
        XNetUserRegistrationRequest request,
        CancellationToken cancellationToken) =>
        SendAsync<XNetUserRegistrationData>(
            "user.register",
            request,
            request.Username,
            request.Password,
            cancellationToken);

    public Task<JObject> ConfirmEmailAsync(
        string identity,
        string password,
        string code,
        CancellationToken cancellationToken) =>
        SendAsync<JObject>(
            "user.confirm-email",
            new { username = identity, code },
            identity,
            password,
            cancellationToken);

    public Task<XNetCountryCityCatalog> GetCountryCityCatalogAsync(
        string language,
        string username,
        string password,
        CancellationToken cancellationToken) =>
        SendAsync<XNetCountryCityCatalog>(
            "catalog.country-city",
            new { language, include_inactive = true },
            username,
            password,
            cancellationToken);

    public Task<root.Data_Out> SendRootAsync(
        root.Data_In request,
        CancellationToken cancellationToken = default)
    {
        // Request values win; a blank username or empty password falls back to the stored login,
        // whereas a whitespace-only password is kept as given.
        var username = string.IsNullOrWhiteSpace(request.Username)
            ? _username
            : request.Username;
        var password = string.IsNullOrEmpty(request.Password)
            ? _password
            : request.Password;
        // Not an async method, so this throws directly to the caller rather than through the
        // returned task.
        if (string.IsNullOrWhiteSpace(username) || string.IsNullOrEmpty(password))
        {
            throw new XNetApiException(
                HttpStatusCode.Unauthorized,
                "credentials-required",
                "Нема активни XNet кориснички податоци.",
                false);
        }

        return SendAsync<root.Data_Out>(
            "root.data",
            new { Velrimex = request },
            username,
            password,
            cancellationToken);
    }

    private async Task<T> SendAsync<T>(
        string operation,
        object data,
        string username,
        string password,
        CancellationToken cancellationToken)
    {
        ObjectDisposedException.ThrowIf(_disposed, this);

        var now = DateTimeOffset.UtcNow;
        // Anonymous member names become JSON property names unchanged; requestId and the
        // idempotency key are new on every call, so calling again counts as a separate command.
        // The version is three assembly parts, or "1.0.0" when absent.
        var request = JObject.FromObject(new
        {
            schemaVersion = 1,
            requestId = Guid.NewGuid(),
            authentication = new
            {
                username,
                password
            },
            client = new
            {
                application = AppId,
                version = typeof(XNetApiClient).Assembly
                    .GetName().Version?.ToString(3) ?? "1.0.0",
                sessionId = _clientSessionId
            },
            idempotency = new
            {
                key = Guid.NewGuid(),
                scope = 1
            },
            operation,
            issuedAtUtc = now,
            expiresAtUtc = now.AddMinutes(5),
            data
        });

        // May throw listener-unavailable before anything is posted.
        var endpoint = await ResolveEndpointAsync(cancellationToken);
        using var content = new StringContent(request.ToString(Formatting.None), Encoding.UTF8, "application/json");
        using var response = await PostCommandAsync(endpoint, content, cancellationToken);
        var body = await response.Content.ReadAsStringAsync(cancellationToken);
        // A body that is not a JSON object leaves result null, reported below with the HTTP
        // status.
        JObject? result = null;
        try
        {
            result = JObject.Parse(body);
        }
        catch (JsonException)
        {
        }

        if (result is null)
        {
            throw new XNetApiException(
                response.StatusCode,
                "invalid-response",
                $"XNet врати HTTP {(int)response.StatusCode} без валиден API одговор.",
                false);
        }

        // A reply fails on a non-2xx status or when "status" is not "completed"; HTTP 200 with
        // "status":"queued" and no "error" object throws code "invalid-response" with retryable
        // false.
        if (!response.IsSuccessStatusCode ||
            !string.Equals(result.Value<string>("status"), "completed", StringComparison.OrdinalIgnoreCase))
        {
            var error = result["error"] as JObject;
            throw new XNetApiException(
                response.StatusCode,
                error?.Value<string>("code") ?? "invalid-response",
                error?.Value<string>("message") ?? $"XNet врати HTTP {(int)response.StatusCode}.",
                error?.Value<bool?>("retryable") ?? false);
        }

        var payload = result["data"];
        // A missing "data" and an explicit JSON null are both rejected.
        if (payload is null || payload.Type == JTokenType.Null)
        {
            throw new XNetApiException(
                response.StatusCode,
                "empty-response",
                "XNet не врати податоци за операцијата.",
                false);
        }

        // Only for root.Data_Out: these two fields may arrive as JSON text, such as the string
        // "[{\"id\":1}]", and are replaced in place by the parsed array before binding; non-string
        // values are left alone, and an empty string fails parsing.
        if (typeof(T) == typeof(root.Data_Out) && payload is JObject buildingRequirementPayload)
        {
            foreach (var property in buildingRequirementPayload.Properties().Where(property =>
                string.Equals(property.Name, "building_requirements", StringComparison.OrdinalIgnoreCase)
                || string.Equals(property.Name, "building_requirement_assignments", StringComparison.OrdinalIgnoreCase)))
            {
                if (property.Value.Type != JTokenType.String)
                    continue;
                try
                {
                    property.Value = JArray.Parse(property.Value.Value<string>() ?? string.Empty);
                }
                catch (JsonException)
                {
                    throw new XNetApiException(
                        response.StatusCode,
                        "invalid-response",
                        "XNet врати невалидна листа со обврски или распределби по згради.",
                        false);
                }
            }
        }

        // ToObject returning null, as for a payload that maps to nothing, becomes
        // invalid-response.
        return payload.ToObject<T>() ?? throw new XNetApiException(
            response.StatusCode,
            "invalid-response",
            "XNet врати невалидни податоци.",
            false);
    }

    /// <summary>
    /// Uses the passed user's credentials, never the stored login, and wraps data under
    /// Housing_Data with Operation_Type 366.
    /// </summary>
    public Task<JObject> SendHousingAsync(
        root.User user,
        JObject data,
        CancellationToken cancellationToken = default) =>
        SendAsync<JObject>(
            "root.data",
            new
            {
                Velrimex = new JObject
                {
                    ["Operation_Type"] = 366,
                    ["Housing_Data"] = data
                }
            },
            user.Username,
            user.Password,
            cancellationToken);

    private async Task<string> ResolveEndpointAsync(CancellationToken cancellationToken)
    {
        // A lock-free fast path; the second read after taking the lock ensures concurrent callers
        // waiting on a reset run the probes only once.
        var knownEndpoint = Volatile.Read(ref _activeEndpoint);
        if (knownEndpoint is not null) return knownEndpoint;
        await _endpointLock.WaitAsync(cancellationToken);
        try
        {
            knownEndpoint = Volatile.Read(ref _activeEndpoint);
            if (knownEndpoint is not null) return knownEndpoint;
            // The primary is always probed first, so after a reset a recovered primary is chosen
            // again ahead of the fallback. XNET_API_ENDPOINT, when set, replaces both (as in the
            // VB client), so a run can point the app at a command server on this machine.
            var configured = Environment.GetEnvironmentVariable("XNET_API_ENDPOINT");
            foreach (var candidate in string.IsNullOrWhiteSpace(configured) ? new[] { Endpoint, FallbackEndpoint } : new[] { configured.Trim() })
            {
                // A rooted relative path replaces the whole path while keeping scheme, host and
                // port, so ".../api/commands" probes "/health" on the same host and the fallback's
                // port 50443.
                var healthUri = new Uri(new Uri(candidate), "/health");
                // The linked five-second limit cancels just this probe; the filter below moves on
                // to the next candidate after a timeout but lets the caller's own cancellation
                // propagate.
                using var timeout = CancellationTokenSource.CreateLinkedTokenSource(cancellationToken);
                timeout.CancelAfter(TimeSpan.FromSeconds(5));
                try
                {
                    using var probe = await _httpClient.GetAsync(
                        healthUri,
                        HttpCompletionOption.ResponseHeadersRead,
                        timeout.Token);
                    if (!probe.IsSuccessStatusCode) continue;
                    Volatile.Write(ref _activeEndpoint, candidate);
                    return candidate;
                }
                catch (OperationCanceledException) when (!cancellationToken.IsCancellationRequested)
                {
                }
                catch (HttpRequestException)
                {
                }
            }

            // Marked retryable, because a later call probes both addresses again.
            throw new XNetApiException(
                HttpStatusCode.ServiceUnavailable,
                "listener-unavailable",
                "XNet Listener моментално не е достапен на примарната или резервната адреса.",
                true);
        }
        finally
        {
            _endpointLock.Release();
        }
    }

    private async Task<HttpResponseMessage> PostCommandAsync(
        string endpoint,
        HttpContent content,
        CancellationToken cancellationToken)
    {
        try
        {
            var response = await _httpClient.PostAsync(endpoint, content, cancellationToken);
            // A 502, 503 or 504 clears the cache but is still returned, so SendAsync reports the
            // error from the body.
            if (response.StatusCode is HttpStatusCode.BadGateway or HttpStatusCode.ServiceUnavailable or HttpStatusCode.GatewayTimeout)
            {
                // Clears only while the cache still holds this endpoint, so an endpoint chosen
                // meanwhile by another call survives.
                Interlocked.CompareExchange(ref _activeEndpoint, null, endpoint);
            }
            return response;
        }
        catch (HttpRequestException)
        {
            Interlocked.CompareExchange(ref _activeEndpoint, null, endpoint);
            throw;
        }
        catch (OperationCanceledException) when (!cancellationToken.IsCancellationRequested)
        {
            // A client timeout, not caller cancellation, also forces a fresh probe before the
            // exception is rethrown.
            Interlocked.CompareExchange(ref _activeEndpoint, null, endpoint);
            throw;
        }
    }

    public void Dispose()
    {
        // Repeated calls do nothing after the first.
        if (_disposed) return;
        _disposed = true;
        _httpClient.Dispose();
    }
}

/// <summary>
/// Code is the machine-readable reason, either from the reply's "error" object or a fixed local
/// value; Retryable comes from the reply, or is true only for listener-unavailable.
/// </summary>
public sealed class XNetApiException : Exception
{
    public XNetApiException(
        HttpStatusCode statusCode,
        string code,
        string message,
        bool retryable)
        : base(message)
    {
        StatusCode = statusCode;
        Code = code;
        Retryable = retryable;
    }

    public HttpStatusCode StatusCode { get; }
    public string Code { get; }
    public bool Retryable { get; }
}

public sealed record XNetLoginData(
    int UserId,
    string Username,
    string Email,
    XNetVelriMexUser Velrimex);
