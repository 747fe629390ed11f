/*
 * Wraps the feedback-ticket operations for one signed-in user: listing tickets, checking for
 * unread replies, creating a ticket, reading one with its messages, acknowledging replies and
 * posting a reply. Each method builds a root.Data_In carrying the user and an operation type,
 * sends it through the shared XNetApiClient, and passes the result to Ensure, which throws on
 * failure. Tickets are scoped to the user by the fixed context key together with a "user:{ID}"
 * company guid. GetAsync returns message rows that MarkReadAsync later updates in place, so a
 * ticket is read before its replies are acknowledged.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Security.Cryptography;
using System.Threading.Tasks;
using Newtonsoft.Json.Linq;

namespace BrileTra.Services;

/// <summary>
/// Pairs a parsed ticket with its parsed messages, as returned by GetAsync.
/// </summary>
public sealed record FeedbackTicketDetail(FeedbackTicketRow Ticket, IReadOnlyList<FeedbackMessageRow> Messages);

public sealed class FeedbackService
{
    /// <summary>
    /// Sent with both the list filters and new tickets, so listing finds the tickets this service
    /// creates.
    /// </summary>
    private const string ContextKey = "velrimex:main-user";
    /// <summary>
    /// _display is "Name Surname" trimmed and can be empty; only the count of connections is kept,
    /// for the form snapshot.
    /// </summary>
    private readonly LocalizationService _localization; private readonly root.User _user; private readonly string _display; private readonly int _connections;

    /// <summary>
    /// Runs EnsureRegistered once, before the type is first used.
    /// </summary>
    static FeedbackService() => root.FeedbackReadReceiptText.EnsureRegistered();

    public FeedbackService(LocalizationService localization, root.User user, IReadOnlyList<root.User_Connection> connections)
    { _localization = localization; _user = user; _display = (user.Name + " " + user.Surname).Trim(); _connections = connections.Count; }

    /// <summary>
    /// Asks for at most 100 tickets; a missing Tickets array gives an empty list, and entries that
    /// are not JSON objects are skipped.
    /// </summary>
    public async Task<IReadOnlyList<FeedbackTicketRow>> ListAsync()
    {
        var request = new root.Data_In(_user, root.Operation_Type.Feedback_Ticket_List)
        { Feedback_Filter = new root.Feedback_Filter_Data_In { ContextKey = ContextKey, CompanyGuid = $"user:{_user.ID}", Limit = 100 } };
        var result = await XNetApiClient.Shared.SendRootAsync(request);
        Ensure(result, "Tickets read failed.");
        return (result.Tickets ?? new JArray()).OfType<JObject>().Select(ParseTicket).ToList();
    }

    /// <summary>
    /// Only the first returned row is read for the flag, so Limit is 1; no rows at all means false.
    /// </summary>
    public async Task<bool> HasUnreadRepliesAsync()
    {
        var request = new root.Data_In(_user, root.Operation_Type.Feedback_Ticket_List)
        { Feedback_Filter = new root.Feedback_Filter_Data_In { ContextKey = ContextKey, CompanyGuid = $"user:{_user.ID}", Limit = 1 } };
        var result = await XNetApiClient.Shared.SendRootAsync(request);
        Ensure(result, "Tickets read failed.");
        var row = (result.Tickets ?? new JArray()).OfType<JObject>().FirstOrDefault();
        if (row == null) return false;
        // A missing flag throws instead of being read as "no unread replies".
        var token = row["scope_has_unread_replies"] ?? throw new InvalidOperationException(_localization.Translate(
            "Серверот не врати состојба за непрочитаните пораки.", "The server did not return unread message status."));
        // Accepts a boolean or a number, e.g. true or 1 gives true and 0 gives false.
        return token.Type == JTokenType.Boolean ? token.Value<bool>() : token.Value<int>() != 0;
    }

    public async Task<long> CreateAsync(string title, string description, string category, string priority)
    {
        // CompanyName falls back to the username when the display name is blank; the system
        // snapshot records machine, OS, process name and local time.
        var ticket = new root.Feedback_Ticket_Data_In
        {
            Title = title, Description = description, Category = category, Priority = priority, SourceApp = "VelriMex 2",
            AppVersion = System.Reflection.Assembly.GetExecutingAssembly().GetName().Version?.ToString(), ContextKey = ContextKey, ContextTitle = "Кориснички тикети",
            ContextRoute = "VelriMex 2 / Корисник", CompanyGuid = $"user:{_user.ID}", CompanyName = string.IsNullOrWhiteSpace(_display) ? _user.Username : _display,
            SenderUsername = _user.Username, SenderDisplayName = _display,
            SenderSnapshot = new System.Collections.Generic.Dictionary<string,object?> {["user_id"]=_user.ID,["username"]=_user.Username,["display_name"]=_display,["language_id"]=_user.Language_ID ?? 1},
            SystemSnapshot = new System.Collections.Generic.Dictionary<string,object?> {["machine_name"]=Environment.MachineName,["os_version"]=Environment.OSVersion.ToString(),["process"]=System.Diagnostics.Process.GetCurrentProcess().ProcessName,["captured_at"]=DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss")},
            FormSnapshot = new System.Collections.Generic.Dictionary<string,object?> {["window"]="CompanySelectionView",["scope"]="user",["company_connections"]=_connections}
        };
        var result = await XNetApiClient.Shared.SendRootAsync(new root.Data_In(_user, root.Operation_Type.Feedback_Ticket_Create) { Feedback_Ticket = ticket });
        Ensure(result, "Ticket create failed.");
        // Returns 0 when the response has no ticket or no id.
        return (long?)result.Ticket?.Value<long?>("id") ?? 0;
    }

    public async Task<FeedbackTicketDetail?> GetAsync(long id)
    {
        var result = await XNetApiClient.Shared.SendRootAsync(new root.Data_In(_user, root.Operation_Type.Feedback_Ticket_Get) { Feedback_Ticket = new root.Feedback_Ticket_Data_In { TicketId = id } });
        Ensure(result, "Ticket read failed.");
        // A missing or empty ticket object means not found, so null is returned rather than an
        // exception.
        if (result.Ticket == null || result.Ticket.Count == 0) return null;
        // Author falls back from display name to username to author type to empty. IsOwn compares
        // author_user_id with the user's ID when present; otherwise the author type must be "user"
        // and the username must match, both ignoring case.
        var messages = (result.Messages ?? new JArray()).OfType<JObject>().Select(x => new FeedbackMessageRow
        {
            Id = x.Value<long?>("id") ?? 0,
            AuthorType = x.Value<string>("author_type") ?? "",
            Author = x.Value<string>("author_display_name") ?? x.Value<string>("author_username") ?? x.Value<string>("author_type") ?? "",
            Body = x.Value<string>("body") ?? "",
            Created = x.Value<string>("created_at") ?? "",
            ReadAt = x.Value<string>("read_at"),
            ReadLabel = _localization.Translate("Прочитано", "Read"),
            UnreadLabel = _localization.Translate("Непрочитано", "Unread"),
            IsOwn = x.Value<long?>("author_user_id") is long authorId ? authorId == _user.ID : (string.Equals(x.Value<string>("author_type"),"user",StringComparison.OrdinalIgnoreCase) && string.Equals(x.Value<string>("author_username"),_user.Username,StringComparison.OrdinalIgnoreCase))
        }).ToList();
        return new FeedbackTicketDetail(ParseTicket(result.Ticket), messages);
    }

    public async Task MarkReadAsync(long id, IReadOnlyList<FeedbackMessageRow> messages)
    {
        // Only messages whose author type is exactly "admin", compared case-sensitively, with a
        // blank ReadAt are acknowledged; with none, no request is sent.
        var unread = messages.Where(message => message.AuthorType == "admin" && string.IsNullOrWhiteSpace(message.ReadAt)).Select(message => message.Id).ToList();
        if (unread.Count == 0) return;
        var result = await XNetApiClient.Shared.SendRootAsync(new root.Data_In(_user, root.Operation_Type.Feedback_Message_List)
        { Feedback_Ticket = new root.Feedback_Ticket_Data_In { TicketId = id, MessageIds = unread } });
        Ensure(result, "Read acknowledgement failed.");
        // Copies each returned read_at onto the matching row in the caller's list; receipts whose
        // id matches no row are ignored.
        foreach (var receipt in (result.Messages ?? new JArray()).OfType<JObject>())
        {
            var message = messages.FirstOrDefault(item => item.Id == receipt.Value<long?>("id"));
            if (message != null) message.ReadAt = receipt.Value<string>("read_at");
        }
    }

    /// <summary>
    /// Sends the body as the Description of a message payload; failure throws through Ensure,
    /// success returns nothing.
    /// </summary>
    public async Task ReplyAsync(long id, string body)
    {
        var result = await XNetApiClient.Shared.SendRootAsync(new root.Data_In(_user, root.Operation_Type.Feedback_Ticket_Comment_Create)
        { Feedback_Message = new root.Feedback_Ticket_Data_In { TicketId = id, Description = body, SenderUsername = _user.Username, SenderDisplayName = _display, SourceApp = "VelriMex 2" } });
        Ensure(result, "Ticket reply failed.");
    }

    /// <summary>
    /// Missing fields become 0 or empty strings; Updated falls back to created_at.
    /// </summary>
    private static FeedbackTicketRow ParseTicket(JObject x) => new()
    {
        Id = x.Value<long?>("id") ?? 0,
        Uid = x.Value<string>("ticket_uid") ?? "",
        Title = x.Value<string>("title") ?? "",
        Status = x.Value<string>("status") ?? "",
        Priority = x.Value<string>("priority") ?? "",
        Updated = x.Value<string>("updated_at") ?? x.Value<string>("created_at") ?? "",
        LastMessage = x.Value<string>("last_message") ?? ""
    };

    private void Ensure(root.Data_Out? result, string fallback)
    {
        // A null result counts as a failure.
        if (result?.Success == true) return;
        // Known fallback texts pick their localized default; any other text, such as "Ticket reply
        // failed.", falls to the last branch.
        var defaultMessage = fallback switch
        {
            "Tickets read failed." => _localization.Translate("Тикетите не можеа да се вчитаат.", fallback),
            "Ticket create failed." => _localization.Translate("Тикетот не можеше да се испрати.", fallback),
            "Ticket read failed." => _localization.Translate("Тикетот не можеше да се вчита.", fallback),
            "Read acknowledgement failed." => _localization.Translate("Прочитаноста не можеше да се потврди.", fallback),
            _ => _localization.Translate("Пораката не можеше да се испрати.", fallback)
        };
        // A non-blank server message takes precedence over the default.
        throw new InvalidOperationException(string.IsNullOrWhiteSpace(result?.Message) ? defaultMessage : result.Message);
    }
}
