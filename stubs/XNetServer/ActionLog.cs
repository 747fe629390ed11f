// Stand-in for the remote XNet command server: Operator_Action_Log_Write/List/Get, kept in the
// server's own database. A repeated EventUid is not written twice (already_exists).
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using root;

namespace XNetServer;

public static class ActionLog
{
    public static Data_Out Handle(RootContext ctx, Operation_Type operation, Data_In dataIn, JObject raw)
    {
        var db = ctx.Server;
        var result = RootData.Ok();
        List<JObject> rows;
        if (operation == Operation_Type.Operator_Action_Log_Write)
        {
            var entry = dataIn.Operator_Action_Log ?? throw new CommandFailure("Недостига запис.");
            if (string.IsNullOrWhiteSpace(entry.EventUid) || string.IsNullOrWhiteSpace(entry.ActionCode) || string.IsNullOrWhiteSpace(entry.ActionTitle))
                throw new CommandFailure("EventUid, ActionCode и ActionTitle се задолжителни.");
            var existing = Db.One(db, "SELECT * FROM operator_action_logs WHERE event_uid = @uid", new { uid = entry.EventUid });
            if (existing != null)
            {
                existing["already_exists"] = true;
                rows = new() { existing };
            }
            else
            {
                var company = Db.One(db, "SELECT short_name FROM companies WHERE guid = @guid OR database_name = @database LIMIT 1", new { guid = entry.CompanyGuid ?? "", database = entry.CompanyDatabase ?? "" });
                var details = raw["Operator_Action_Log"]?["Details"];
                var id = Db.Insert(db, @"INSERT INTO operator_action_logs (event_uid, created_at, operation_at, operator_user_id, operator_username, operator_display_name, company_guid, company_database,
                        company_name, source_app, app_version, machine_name, category, action_code, action_title, description, entity_type, entity_id, reference_number, result_status,
                        correlation_uid, session_uid, related_log_id, details)
                    VALUES (@event_uid, NOW(), @operation_at, @user, @username, @display, @company_guid, @company_database, @company_name, @source_app, @app_version, @machine_name,
                        @category, @action_code, @action_title, @description, @entity_type, @entity_id, @reference_number, @result_status, @correlation_uid, @session_uid, @related, @details)",
                    new Dictionary<string, object>
                    {
                        ["event_uid"] = entry.EventUid, ["operation_at"] = entry.OperationAt, ["user"] = ctx.UserId, ["username"] = ctx.User.Value<string>("username"),
                        ["display"] = ctx.DisplayName, ["company_guid"] = entry.CompanyGuid, ["company_database"] = entry.CompanyDatabase,
                        ["company_name"] = company?.Value<string>("short_name"), ["source_app"] = entry.SourceApp, ["app_version"] = entry.AppVersion,
                        ["machine_name"] = entry.MachineName, ["category"] = entry.Category, ["action_code"] = entry.ActionCode, ["action_title"] = entry.ActionTitle,
                        ["description"] = entry.Description, ["entity_type"] = entry.EntityType, ["entity_id"] = entry.EntityId, ["reference_number"] = entry.ReferenceNumber,
                        ["result_status"] = entry.ResultStatus, ["correlation_uid"] = entry.CorrelationUid, ["session_uid"] = entry.SessionUid, ["related"] = entry.RelatedLogId,
                        ["details"] = details == null || details.Type == JTokenType.Null ? null : details.ToString(Formatting.None)
                    });
                result.Last_Insert_ID = (int)id;
                rows = Db.Query(db, "SELECT * FROM operator_action_logs WHERE id = @id", new { id });
                rows[0]["already_exists"] = false;
            }
        }
        else
        {
            var filter = dataIn.Operator_Action_Log_Filter ?? new Operator_Action_Log_Filter_Data_In();
            if (operation == Operation_Type.Operator_Action_Log_Get && !(filter.LogId > 0)) throw new CommandFailure("Недостига LogId.");
            rows = Db.Query(db, @"SELECT * FROM operator_action_logs WHERE operator_user_id = @user
                    AND (@id IS NULL OR id = @id) AND (@event IS NULL OR event_uid = @event)
                    AND (@from IS NULL OR created_at >= @from) AND (@to IS NULL OR created_at < DATE_ADD(@to, INTERVAL 1 DAY))
                    AND (@company IS NULL OR company_guid = @company) AND (@source IS NULL OR source_app = @source)
                    AND (@category IS NULL OR category = @category) AND (@status IS NULL OR result_status = @status)
                    AND (@search IS NULL OR action_title LIKE @search OR description LIKE @search OR reference_number LIKE @search)
                    AND (@before IS NULL OR id < @before)
                ORDER BY id DESC LIMIT @limit", new Dictionary<string, object>
            {
                ["user"] = ctx.UserId, ["id"] = filter.LogId, ["event"] = Blank(filter.EventUid), ["from"] = Blank(filter.DateFrom), ["to"] = Blank(filter.DateTo),
                ["company"] = Blank(filter.CompanyGuid), ["source"] = Blank(filter.SourceApp), ["category"] = Blank(filter.Category),
                ["status"] = Blank(filter.ResultStatus), ["search"] = Blank(filter.Search) == null ? null : "%" + filter.Search.Trim() + "%",
                ["before"] = filter.BeforeId, ["limit"] = Math.Clamp(filter.Limit <= 0 ? 200 : filter.Limit, 1, 1000)
            });
            if (operation == Operation_Type.Operator_Action_Log_Get && rows.Count == 0) throw new CommandFailure("Записот не постои.");
        }
        foreach (var row in rows)
            if (row.Value<string>("details") is { Length: > 0 } text) try { row["details"] = JToken.Parse(text); } catch (JsonException) { }
        result.Tables_Data = new() { new Table_Result { Table_Name = "operator_action_logs", Database_Name = Db.ServerDatabase, Data = new JArray(rows) } };
        return result;
    }

    static string Blank(string value) => string.IsNullOrWhiteSpace(value) ? null : value.Trim();
}
