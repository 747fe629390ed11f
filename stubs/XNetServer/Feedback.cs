// Stand-in for the remote XNet command server: feedback tickets (Feedback_* operations), kept in the
// server's own database. Replies from support would come from an admin tool that is not part of
// this stand-in; the user's own tickets and messages work.
using MySql.Data.MySqlClient;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using root;

namespace XNetServer;

public static class Feedback
{
    public static Data_Out Handle(RootContext ctx, Operation_Type operation, Data_In dataIn)
    {
        var db = ctx.Server;
        switch (operation)
        {
            case Operation_Type.Feedback_Ticket_List:
                return List(ctx, dataIn.Feedback_Filter ?? new Feedback_Filter_Data_In());
            case Operation_Type.Feedback_Ticket_Create:
            {
                var ticket = dataIn.Feedback_Ticket ?? throw new CommandFailure("Недостига тикет.");
                if (string.IsNullOrWhiteSpace(ticket.Title)) throw new CommandFailure("Внесете наслов.");
                var snapshot = new JObject
                {
                    ["sender"] = ticket.SenderSnapshot == null ? null : JToken.FromObject(ticket.SenderSnapshot),
                    ["system"] = ticket.SystemSnapshot == null ? null : JToken.FromObject(ticket.SystemSnapshot),
                    ["form"] = ticket.FormSnapshot == null ? null : JToken.FromObject(ticket.FormSnapshot)
                };
                using var tx = db.BeginTransaction();
                var id = Db.Insert(db, @"INSERT INTO feedback_tickets (ticket_uid, user_id, title, category, priority, status, source_app, app_version, context_key, context_title, context_route,
                        company_guid, company_name, snapshot_json, created_at, updated_at)
                    VALUES (@uid, @user, @title, @category, @priority, 'open', @source, @version, @context_key, @context_title, @context_route, @company_guid, @company_name, @snapshot, NOW(), NOW())",
                    new Dictionary<string, object>
                    {
                        ["uid"] = Guid.NewGuid().ToString(), ["user"] = ctx.UserId, ["title"] = ticket.Title.Trim(), ["category"] = ticket.Category,
                        ["priority"] = ticket.Priority, ["source"] = ticket.SourceApp, ["version"] = ticket.AppVersion, ["context_key"] = ticket.ContextKey,
                        ["context_title"] = ticket.ContextTitle, ["context_route"] = ticket.ContextRoute, ["company_guid"] = ticket.CompanyGuid,
                        ["company_name"] = ticket.CompanyName, ["snapshot"] = snapshot.ToString(Formatting.None)
                    }, tx);
                AddMessage(ctx, id, ticket.Description, ticket.SenderDisplayName, tx);
                tx.Commit();
                var result = RootData.Ok();
                result.Ticket = TicketRow(ctx, id);
                return result;
            }
            case Operation_Type.Feedback_Ticket_Get:
            {
                var id = dataIn.Feedback_Ticket?.TicketId ?? 0;
                var result = RootData.Ok();
                result.Ticket = TicketRow(ctx, id) ?? new JObject();
                result.Messages = result.Ticket.Count == 0 ? new JArray() : new JArray(Db.Query(db, "SELECT * FROM feedback_messages WHERE ticket_id = @id ORDER BY id", new { id }));
                return result;
            }
            case Operation_Type.Feedback_Message_List:
            {
                var id = dataIn.Feedback_Ticket?.TicketId ?? 0;
                if (TicketRow(ctx, id) == null) throw new CommandFailure("Тикетот не постои.");
                var ids = (dataIn.Feedback_Ticket.MessageIds ?? new List<long>()).Distinct().ToList();
                foreach (var messageId in ids)
                    Db.Exec(db, "UPDATE feedback_messages SET read_at = NOW() WHERE id = @messageId AND ticket_id = @id AND author_type = 'admin' AND read_at IS NULL", new { messageId, id });
                var result = RootData.Ok();
                result.Messages = new JArray(ids.Count == 0 ? new List<JObject>() :
                    Db.Query(db, $"SELECT id, read_at FROM feedback_messages WHERE ticket_id = @id AND id IN ({string.Join(",", ids)})", new { id }));
                return result;
            }
            case Operation_Type.Feedback_Ticket_Comment_Create:
            {
                var message = dataIn.Feedback_Message ?? throw new CommandFailure("Недостига порака.");
                var id = message.TicketId ?? 0;
                if (TicketRow(ctx, id) == null) throw new CommandFailure("Тикетот не постои.");
                if (string.IsNullOrWhiteSpace(message.Description)) throw new CommandFailure("Пораката е празна.");
                using var tx = db.BeginTransaction();
                var messageId = AddMessage(ctx, id, message.Description, message.SenderDisplayName, tx);
                Db.Exec(db, "UPDATE feedback_tickets SET updated_at = NOW(), status = CASE WHEN status = 'closed' THEN 'open' ELSE status END WHERE id = @id", new { id }, tx);
                tx.Commit();
                var result = RootData.Ok();
                result.Last_Insert_ID = (int)messageId;
                return result;
            }
        }
        throw new CommandFailure($"Непозната операција {operation}.");
    }

    static long AddMessage(RootContext ctx, long ticketId, string body, string displayName, MySqlTransaction tx)
        => Db.Insert(ctx.Server, @"INSERT INTO feedback_messages (ticket_id, author_type, author_user_id, author_username, author_display_name, body, created_at)
            VALUES (@ticketId, 'user', @user, @username, @display, @body, NOW())",
            new { ticketId, user = ctx.UserId, username = ctx.User.Value<string>("username"), display = string.IsNullOrWhiteSpace(displayName) ? ctx.DisplayName : displayName, body = body ?? "" }, tx);

    const string TicketSelect = @"SELECT t.id, t.ticket_uid, t.title, t.status, t.priority, t.category, t.context_key, t.company_guid, t.created_at, t.updated_at,
            (SELECT m.body FROM feedback_messages m WHERE m.ticket_id = t.id ORDER BY m.id DESC LIMIT 1) AS last_message,
            (SELECT COUNT(*) FROM feedback_messages m WHERE m.ticket_id = t.id AND m.author_type = 'admin' AND m.read_at IS NULL) AS unread_replies
        FROM feedback_tickets t";

    static JObject TicketRow(RootContext ctx, long id)
        => Db.One(ctx.Server, TicketSelect + " WHERE t.id = @id AND t.user_id = @user", new { id, user = ctx.UserId });

    /// <summary>The user's tickets in the scope (context and company); every row says whether any ticket of the scope has an unread reply.</summary>
    static Data_Out List(RootContext ctx, Feedback_Filter_Data_In filter)
    {
        var args = new Dictionary<string, object>
        {
            ["user"] = ctx.UserId, ["context"] = filter.ContextKey, ["company"] = filter.CompanyGuid, ["status"] = filter.Status,
            ["search"] = string.IsNullOrWhiteSpace(filter.Search) ? null : "%" + filter.Search.Trim() + "%",
            ["limit"] = Math.Clamp(filter.Limit <= 0 ? 100 : filter.Limit, 1, 1000)
        };
        const string scope = " WHERE t.user_id = @user AND (@context IS NULL OR t.context_key = @context) AND (@company IS NULL OR t.company_guid = @company)";
        var unread = Db.Scalar<long>(ctx.Server, "SELECT COUNT(*) FROM feedback_messages m JOIN feedback_tickets t ON t.id = m.ticket_id" + scope + " AND m.author_type = 'admin' AND m.read_at IS NULL", args) > 0;
        var rows = Db.Query(ctx.Server, TicketSelect + scope + " AND (@status IS NULL OR @status = '' OR t.status = @status) AND (@search IS NULL OR t.title LIKE @search) ORDER BY t.updated_at DESC, t.id DESC LIMIT @limit", args);
        foreach (var row in rows) row["scope_has_unread_replies"] = unread;
        var result = RootData.Ok();
        result.Tickets = new JArray(rows);
        return result;
    }
}
