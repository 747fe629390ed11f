// Stand-in for the remote XNet command server: housing actions (Operation_Type 366). The real
// server's rules can't be had; each action here is a plain stand-in that reads and writes the
// company database and answers with the fields the client reads, computed from the rows and the
// request. This file: dispatch, payload helpers, workspace, readiness, portfolio, settings,
// records, agreements.
using System.Globalization;
using MySql.Data.MySqlClient;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;

namespace XNetServer;

/// <summary>One housing request: the company database, the building and the payload.</summary>
public sealed class HousingRequest(RootContext ctx, MySqlConnection db, string database, int objectId, JObject data)
{
    public RootContext Ctx { get; } = ctx;
    public MySqlConnection Db { get; } = db;
    public string Database { get; } = database;
    public int ObjectId { get; } = objectId;
    public JObject Data { get; } = data;
    public MySqlTransaction Tx { get; set; }

    public List<JObject> Query(string sql, object args = null) => XNetServer.Db.Query(Db, sql, args, Tx);
    public JObject One(string sql, object args = null) => XNetServer.Db.One(Db, sql, args, Tx);
    public int Exec(string sql, object args = null) => XNetServer.Db.Exec(Db, sql, args, Tx);
    public long Insert(string sql, object args = null) => XNetServer.Db.Insert(Db, sql, args, Tx);

    public JObject Building => One("SELECT * FROM managed_objects WHERE id = @id", new { id = ObjectId })
        ?? throw new CommandFailure("Зградата не постои.");
}

public static partial class Housing
{
    /// <summary>Actions that a repeated request_id must not run twice.</summary>
    static readonly HashSet<string> Idempotent = new() { "issue", "billing_issue", "payment" };

    public static JToken Handle(RootContext ctx, JObject payload)
    {
        var action = (S(payload, "action") ?? "").Trim();
        try
        {
            var database = ctx.Company(S(payload, "Database"));
            using var db = Db.Open(database);
            var request = new HousingRequest(ctx, db, database, I(payload, "object_id"), payload);
            if (request.ObjectId > 0) _ = request.Building;
            JToken result;
            using (var tx = db.BeginTransaction())
            {
                request.Tx = tx;
                var requestId = S(payload, "request_id");
                var repeated = Idempotent.Contains(action) && !string.IsNullOrWhiteSpace(requestId)
                    ? request.One("SELECT response_json FROM housing_requests WHERE request_id = @requestId AND action = @action", new { requestId, action })
                    : null;
                if (repeated != null)
                {
                    ctx.Log.LogInformation("Housing {Action}: request {RequestId} already done, answering as before", action, requestId);
                    result = JToken.Parse(repeated.Value<string>("response_json"));
                }
                else
                {
                    result = Run(request, action) ?? new JObject();
                    if (Idempotent.Contains(action) && !string.IsNullOrWhiteSpace(requestId))
                        request.Exec("INSERT INTO housing_requests (request_id, action, object_id, response_json, created_time) VALUES (@requestId, @action, @objectId, @response, NOW())",
                            new { requestId, action, objectId = request.ObjectId, response = result.ToString(Formatting.None) });
                }
                tx.Commit();
            }
            return new JObject { ["Success"] = true, ["Message"] = "", ["Housing_Data"] = result };
        }
        catch (CommandFailure failure) { return new JObject { ["Success"] = false, ["Message"] = failure.Message }; }
        catch (MySqlException failure) { return new JObject { ["Success"] = false, ["Message"] = failure.Message }; }
    }

    static JToken Run(HousingRequest r, string action)
    {
        if (r.ObjectId <= 0 && action is not ("portfolio_prepare" or "portfolio_snapshot" or "execute_sql"))
            throw new CommandFailure("Недостига зграда.");
        return action switch
        {
            "workspace" => Workspace(r),
            "readiness" => Readiness(r),
            "run_preflight" => RunPreflight(r),
            "preview" => Preview(r),
            "issue" => Issue(r),
            "cancel" => Cancel(r),
            "cancel_invoice" => CancelInvoice(r),
            "statements" => Statements(r),
            "report" => Report(r),
            "ledger" => Ledger(r),
            "payment" => Payment(r),
            "payout" => Payout(r),
            "reverse_payment" => ReversePayment(r),
            "reverse_payout" => ReversePayout(r),
            "building_update" => BuildingUpdate(r),
            "contract_save" => ContractSave(r),
            "save_settings" => SaveSettings(r),
            "save_record" => SaveRecord(r),
            "save_document" => SaveDocument(r),
            "append_allocation" => AppendAllocation(r),
            "portfolio_prepare" => PortfolioPrepare(r),
            "portfolio_snapshot" => PortfolioSnapshot(r),
            "billing_preview" => BillingPreview(r),
            "billing_issue" => BillingIssue(r),
            "billing_standard_map" => BillingStandardMap(r),
            "billing_standard_document" => BillingStandardDocument(r),
            "execute_sql" => ExecuteSql(r),
            _ => throw new CommandFailure($"Непозната постапка '{action}'.")
        };
    }

    // ---- payload helpers -------------------------------------------------------------------

    public static string S(JToken n, string k) => n?[k] is JValue v && v.Value != null ? Convert.ToString(v.Value, CultureInfo.InvariantCulture) : null;
    public static int I(JToken n, string k) => int.TryParse(S(n, k), NumberStyles.Integer, CultureInfo.InvariantCulture, out var x) ? x
        : decimal.TryParse(S(n, k), NumberStyles.Number, CultureInfo.InvariantCulture, out var d) ? (int)d : 0;
    public static decimal D(JToken n, string k) => decimal.TryParse(S(n, k), NumberStyles.Number | NumberStyles.AllowExponent, CultureInfo.InvariantCulture, out var x) ? x : 0m;
    public static bool B(JToken n, string k) => S(n, k) is { } text && (text == "1" || text.Equals("true", StringComparison.OrdinalIgnoreCase));
    public static DateTime? Dt(JToken n, string k) => DateTime.TryParse(S(n, k), CultureInfo.InvariantCulture, DateTimeStyles.None, out var x) ? x : null;
    public static string Day(DateTime? d) => d?.ToString("yyyy-MM-dd", CultureInfo.InvariantCulture);
    public static decimal Money(decimal x) => Math.Round(x, 2, MidpointRounding.AwayFromZero);
    static JArray Arr(IEnumerable<JObject> rows) => new(rows);

    public static JObject Body(JObject row, string column = "body_json")
    {
        try { return JObject.Parse(row?.Value<string>(column) ?? "{}"); }
        catch (JsonException) { return new JObject(); }
    }

    /// <summary>The building's settings body (housing_settings), empty when none is saved.</summary>
    public static JObject Settings(HousingRequest r)
        => Body(r.One("SELECT body_json FROM housing_settings WHERE object_id = @id", new { id = r.ObjectId }));

    // ---- workspace / readiness ---------------------------------------------------------------

    static JObject Workspace(HousingRequest r)
    {
        var id = new { id = r.ObjectId };
        var readiness = Readiness(r);
        return new JObject
        {
            ["managed_object_incoming_documents"] = Arr(r.Query("SELECT * FROM managed_object_incoming_documents WHERE object_id = @id ORDER BY document_date DESC, id DESC", id)),
            ["managed_object_governance"] = Arr(r.Query("SELECT * FROM managed_object_governance WHERE object_id = @id ORDER BY id DESC", id)),
            ["housing_records"] = Arr(r.Query("SELECT * FROM housing_records WHERE object_id = @id ORDER BY id DESC", id)),
            ["housing_settings"] = Arr(r.Query("SELECT * FROM housing_settings WHERE object_id = @id", id)),
            ["managed_object_entrances"] = Arr(r.Query("SELECT * FROM managed_object_entrances WHERE object_id = @id ORDER BY is_main DESC, sort_order, code, id", id)),
            ["managed_object_suppliers"] = Arr(r.Query("SELECT * FROM managed_object_suppliers WHERE object_id = @id ORDER BY name, id", id)),
            ["managed_object_articles"] = Arr(r.Query("SELECT * FROM managed_object_articles WHERE object_id = @id ORDER BY name, id", id)),
            ["common_invoice_items"] = Arr(r.Query("SELECT * FROM common_invoice_items ORDER BY name, id")),
            ["managed_object_units"] = Arr(r.Query("SELECT * FROM managed_object_units WHERE object_id = @id ORDER BY entrance, floor, unit_number, id", id)),
            ["costs"] = Arr(r.Query("SELECT * FROM housing_cost_lines WHERE object_id = @id AND status = 'active' ORDER BY period_from DESC, document_id, line_number", id)),
            ["snapshots"] = Arr(r.Query(@"SELECT i.uid AS invoice_uid, i.number, i.period_from, i.period_to, u.unit_number, i.recipient_name, i.status, i.total_amount, i.paid_amount
                FROM outgoing_invoices i LEFT JOIN managed_object_units u ON u.id = i.unit_id
                WHERE i.subject_id = @id AND i.status IN ('issued','cancelled') ORDER BY i.period_from DESC, i.number DESC", id)),
            ["offers"] = Arr(r.Query("SELECT * FROM housing_records WHERE object_id = @id AND kind = 'offer' ORDER BY id DESC", id)),
            ["outgoing_invoices"] = Arr(r.Query("SELECT * FROM outgoing_invoices WHERE subject_id = @id ORDER BY date DESC, number DESC", id)),
            ["unit_payments"] = Arr(r.Query("SELECT * FROM managed_object_payments WHERE object_id = @id AND COALESCE(archived,0) = 0 ORDER BY date DESC, id DESC", id)),
            ["readiness"] = new JObject
            {
                ["is_complete"] = readiness.Value<int>("missing_count") == 0,
                ["missing_count"] = readiness["missing_count"],
                ["checks"] = readiness["checks"]
            }
        };
    }

    /// <summary>
    /// What billing the building needs, each check computed from its rows: settings, agreement,
    /// units with a basis, owners and invoice holders, fund accounts, a maintenance plan.
    /// </summary>
    static JObject Readiness(HousingRequest r)
    {
        var id = new { id = r.ObjectId };
        var settings = Settings(r);
        var units = r.Query("SELECT * FROM managed_object_units WHERE object_id = @id AND status = 'active' AND legal_part_kind = 'special' ORDER BY id", id);
        var unitIds = units.Select(u => u.Value<int>("id")).ToList();
        var inUnits = unitIds.Count == 0 ? "0" : string.Join(",", unitIds);
        var owners = r.Query($"SELECT DISTINCT unit_id FROM managed_object_unit_parties WHERE unit_id IN ({inUnits}) AND status = 'active' AND role = 'owner'").Select(x => x.Value<int>("unit_id")).ToHashSet();
        var holders = r.Query($"SELECT DISTINCT unit_id FROM managed_object_unit_invoice_holders WHERE unit_id IN ({inUnits}) AND status = 'active' AND (valid_to IS NULL OR valid_to >= CURDATE())").Select(x => x.Value<int>("unit_id")).ToHashSet();
        var accounts = r.Query("SELECT purpose FROM managed_object_bank_accounts WHERE object_id = @id AND COALESCE(status,'ok') = 'ok' AND (valid_to IS NULL OR valid_to >= CURDATE())", id).Select(x => x.Value<string>("purpose")).ToHashSet();
        var contract = I(settings, "management_contract_id");
        var finalContract = contract > 0 && r.One("SELECT id FROM managed_object_governance WHERE id = @contract AND object_id = @id AND kind = 'management_contract' AND status = 'final'", new { contract, id = r.ObjectId }) != null;
        var plan = r.One("SELECT id FROM housing_records WHERE object_id = @id AND kind = 'maintenance_plan' AND status = 'final' LIMIT 1", id);
        string Units(IEnumerable<JObject> list) => string.Join(", ", list.Select(u => u.Value<string>("unit_number") ?? u.Value<string>("id")));
        var noBasis = units.Where(u => D(u, "ownership_share") <= 0 && D(u, "area_m2") <= 0 && D(u, "floor_area_square_meters") <= 0).ToList();
        var noOwner = units.Where(u => !owners.Contains(u.Value<int>("id"))).ToList();
        var noHolder = units.Where(u => !holders.Contains(u.Value<int>("id"))).ToList();
        // action_id is the correction code the billing view opens (HousingReadinessNavigation).
        JObject Check(string code, bool ready, bool billing, string legal, string message, int unitId = 0) => new()
        {
            ["code"] = code, ["ready"] = ready, ["billing_requirement"] = billing, ["legal_basis"] = legal,
            ["message"] = ready ? "" : message, ["label"] = message, ["action_id"] = code, ["action_object_id"] = r.ObjectId,
            ["action_entrance_id"] = 0, ["action_unit_id"] = unitId, ["action_month"] = null
        };
        var checks = new JArray
        {
            Check("settings", settings.Count > 0 && S(settings, "configuration_status") == "complete", true, "Закон за домување, член 33",
                settings.Count == 0 ? "Подесувањата за пресметка не се зачувани." : "Подесувањата се нецелосни: " + S(settings, "validation_message")),
            Check("management_contract", finalContract, true, "Закон за домување, членови 20–22", "Нема избран потврден договор за управување."),
            Check("units", units.Count > 0, true, "Закон за домување, членови 15–17", "Нема активни посебни делови."),
            Check("shares", units.Count > 0 && noBasis.Count == 0, true, "Закон за домување, членови 15–17", "Без удел или површина: " + Units(noBasis), noBasis.FirstOrDefault()?.Value<int>("id") ?? 0),
            Check("owners", units.Count > 0 && noOwner.Count == 0, true, "Закон за домување, член 15", "Без активен сопственик: " + Units(noOwner), noOwner.FirstOrDefault()?.Value<int>("id") ?? 0),
            Check("invoice_holders", units.Count > 0 && noHolder.Count == 0, true, "Закон за домување, член 33", "Без носител на фактура: " + Units(noHolder), noHolder.FirstOrDefault()?.Value<int>("id") ?? 0),
            Check("bank_accounts", accounts.Contains("regular_fund") && accounts.Contains("reserve_fund"), true, "Закон за домување, членови 42–45", "Потребни се посебни сметки за редовниот и резервниот фонд."),
            Check("maintenance_plan", plan != null, false, "Закон за домување, член 38", "Нема потврден план за одржување.")
        };
        var missing = checks.Count(c => c.Value<bool>("billing_requirement") && !c.Value<bool>("ready"));
        return new JObject
        {
            ["checks"] = checks,
            ["missing_count"] = missing,
            ["note_mk"] = missing == 0 ? "Зградата е подготвена за фактурирање." : $"Недостасуваат {missing} услови за фактурирање.",
            ["note_en"] = missing == 0 ? "The building is ready for billing." : $"{missing} billing requirements are missing."
        };
    }

    /// <summary>Runs the checks now and lists each with its outcome.</summary>
    static JObject RunPreflight(HousingRequest r)
    {
        var readiness = Readiness(r);
        return new JObject
        {
            ["started"] = new JArray(readiness["checks"].Select(c => new JObject
            {
                ["code"] = c["code"],
                ["preflight_status"] = c.Value<bool>("ready") ? "passed" : c.Value<bool>("billing_requirement") ? "failed" : "warning",
                ["message"] = c["message"]
            })),
            ["missing_count"] = readiness["missing_count"]
        };
    }

    // ---- portfolio ---------------------------------------------------------------------------

    static JObject PortfolioPrepare(HousingRequest r)
    {
        Fund.Recompute(r.Db, r.ObjectId > 0 ? r.ObjectId : null, r.Tx);
        return new JObject
        {
            ["prepared"] = true,
            ["buildings"] = r.One("SELECT COUNT(*) AS n FROM managed_objects WHERE status IS NULL OR status <> 'archived'")["n"]
        };
    }

    static readonly string[] SnapshotTables =
    {
        "managed_objects", "managed_object_entrances", "managed_object_floors", "managed_object_units", "managed_object_unit_parties",
        "managed_object_unit_leases", "managed_object_unit_invoice_holders", "managed_object_unit_details", "managed_object_unit_beneficiaries",
        "managed_object_governance", "managed_object_bank_accounts", "housing_records", "housing_settings", "housing_cost_lines",
        "managed_object_incoming_documents", "managed_object_fund_payouts"
    };

    /// <summary>All sixteen registry tables of the company (or of one building), read in one transaction.</summary>
    static JObject PortfolioSnapshot(HousingRequest r)
    {
        var snapshot = new JObject
        {
            ["complete"] = true,
            ["snapshot_version"] = 1,
            ["database"] = r.Database,
            ["as_of_date"] = Day(DateTime.Today),
            ["captured_at_utc"] = DateTime.UtcNow.ToString("yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture)
        };
        var one = r.ObjectId > 0;
        var units = one ? $"(SELECT id FROM managed_object_units WHERE object_id = {r.ObjectId})" : null;
        foreach (var table in SnapshotTables)
        {
            // The company-wide portfolio lists the buildings in use; an archived building drops out.
            var where = !one ? (table == "managed_objects" ? " WHERE status IS NULL OR status <> 'archived'" : "") : table switch
            {
                "managed_objects" => $" WHERE id = {r.ObjectId}",
                "managed_object_unit_parties" or "managed_object_unit_leases" => $" WHERE unit_id IN {units}",
                "managed_object_unit_beneficiaries" => $" WHERE common_part_unit_id IN {units}",
                _ => $" WHERE object_id = {r.ObjectId}"
            };
            snapshot[table] = Arr(r.Query($"SELECT * FROM {Db.Quote(table)}{where} ORDER BY id"));
        }
        return snapshot;
    }

    // ---- settings, records, agreements ---------------------------------------------------------

    /// <summary>
    /// Saves the building's settings with the next version. Missing issuer, tax number, payment term
    /// or a final management agreement leave it "draft" with a message (refused unless
    /// allow_incomplete).
    /// </summary>
    static JObject SaveSettings(HousingRequest r)
    {
        var settings = r.Data["settings"] as JObject ?? throw new CommandFailure("Недостигаат подесувања.");
        var missing = new List<string>();
        if (string.IsNullOrWhiteSpace(S(settings, "issuer_name"))) missing.Add("назив на издавач");
        if (string.IsNullOrWhiteSpace(S(settings, "issuer_tax_number"))) missing.Add("даночен број");
        if (I(settings, "payment_due_days") <= 0) missing.Add("рок за плаќање");
        var contract = I(settings, "management_contract_id");
        if (contract <= 0 || r.One("SELECT id FROM managed_object_governance WHERE id = @contract AND object_id = @id AND kind = 'management_contract' AND status = 'final'", new { contract, id = r.ObjectId }) == null)
            missing.Add("потврден договор за управување");
        foreach (var line in (settings["recurring"] as JArray ?? new JArray()).OfType<JObject>())
            if (string.IsNullOrWhiteSpace(S(line, "name")) || D(line, "amount") < 0) missing.Add("договорна ставка без име или со негативен износ");
        if (missing.Count > 0 && !B(r.Data, "allow_incomplete"))
            throw new CommandFailure("Недостасува: " + string.Join(", ", missing) + ".");
        var stored = r.One("SELECT * FROM housing_settings WHERE object_id = @id FOR UPDATE", new { id = r.ObjectId });
        var version = (stored?.Value<int>("version") ?? 0) + 1;
        settings["version"] = version;
        settings["configuration_status"] = missing.Count == 0 ? "complete" : "draft";
        settings["validation_message"] = missing.Count == 0 ? "" : "Недостасува: " + string.Join(", ", missing) + ".";
        r.Exec(@"INSERT INTO housing_settings (object_id, version, body_json) VALUES (@id, @version, @body)
            ON DUPLICATE KEY UPDATE version = VALUES(version), body_json = VALUES(body_json)",
            new { id = r.ObjectId, version, body = settings.ToString(Formatting.None) });
        return settings;
    }

    /// <summary>
    /// A register record (plan, offer, contract, collection …): new with id 0, else the stored one
    /// at the same version; a final record can't go back to draft.
    /// </summary>
    static JObject SaveRecord(HousingRequest r)
    {
        var record = r.Data["record"] as JObject ?? throw new CommandFailure("Недостига запис.");
        var kind = S(record, "kind");
        if (string.IsNullOrWhiteSpace(kind)) throw new CommandFailure("Недостига вид на записот.");
        var status = S(record, "status") ?? "draft";
        var id = I(record, "id");
        if (status == "final" && string.IsNullOrWhiteSpace(S(record, "title")) && string.IsNullOrWhiteSpace(S(record, "number")))
            throw new CommandFailure("Потврден запис бара број или наслов.");
        if (id > 0)
        {
            var stored = r.One("SELECT * FROM housing_records WHERE id = @id AND object_id = @objectId FOR UPDATE", new { id, objectId = r.ObjectId })
                ?? throw new CommandFailure("Записот не постои.");
            if (stored.Value<int>("version") != I(record, "version")) throw new CommandFailure("Записот е изменет во меѓувреме. Вчитајте го повторно.");
            if (stored.Value<string>("status") == "final" && status == "draft") throw new CommandFailure("Потврден запис не може да се врати во нацрт; внесете анекс.");
            record["version"] = stored.Value<int>("version") + 1;
            r.Exec("UPDATE housing_records SET kind = @kind, status = @status, version = @version, body_json = @body WHERE id = @id",
                new { id, kind, status, version = record.Value<int>("version"), body = record.ToString(Formatting.None) });
        }
        else
        {
            record["version"] = 1;
            id = (int)r.Insert("INSERT INTO housing_records (object_id, kind, status, version, body_json) VALUES (@objectId, @kind, @status, 1, '{}')",
                new { objectId = r.ObjectId, kind, status });
            record["id"] = id;
            r.Exec("UPDATE housing_records SET body_json = @body WHERE id = @id", new { id, body = record.ToString(Formatting.None) });
        }
        return record;
    }

    /// <summary>The building's management agreements as choices (final ones selectable), with "none" first.</summary>
    static JObject BuildingUpdate(HousingRequest r)
    {
        var choices = new JArray(new JObject { ["id"] = 0, ["tag"] = 0, ["label"] = "—", ["enabled"] = true });
        foreach (var row in r.Query("SELECT * FROM managed_object_governance WHERE object_id = @id AND kind = 'management_contract' AND status IN ('draft','final') ORDER BY id DESC", new { id = r.ObjectId }))
        {
            var body = Body(row);
            var label = string.Join(" · ", new[] { S(body, "Number"), S(body, "Title"), row.Value<string>("status") }.Where(x => !string.IsNullOrWhiteSpace(x)));
            choices.Add(new JObject { ["id"] = row["id"], ["tag"] = row["id"], ["label"] = label, ["enabled"] = row.Value<string>("status") == "final", ["status"] = row["status"] });
        }
        return new JObject { ["building"] = r.Building, ["agreement_choices"] = choices };
    }

    /// <summary>
    /// An entered management agreement becomes a governance record of kind management_contract
    /// (final when the agreement text or file is given), so settings can select it.
    /// </summary>
    static JObject ContractSave(HousingRequest r)
    {
        var d = r.Data;
        var from = Dt(d, "valid_from") ?? Dt(d, "management_start") ?? DateTime.Today;
        var definite = S(d, "expiry_kind") != "indefinite";
        var final = !string.IsNullOrWhiteSpace(S(d, "attachment_path"));
        var body = new JObject
        {
            ["ObjectID"] = r.ObjectId, ["Kind"] = "management_contract", ["Status"] = final ? "final" : "draft",
            ["Number"] = $"DU-{r.ObjectId}-{from:yyyyMMdd}", ["Title"] = "Договор за управување",
            ["Date"] = Day(from), ["StartDate"] = Day(from), ["EndDate"] = definite ? Day(from.AddYears(2).AddDays(-1)) : null,
            ["LegalBasis"] = S(d, "normative_basis") ?? "", ["DocumentReference"] = S(d, "attachment_path") ?? "",
            ["Clauses"] = new JObject
            {
                ["review_period"] = S(d, "review_period") ?? "", ["review_days_before_expiry"] = S(d, "review_days_before_expiry") ?? "",
                ["expiry_kind"] = S(d, "expiry_kind") ?? "", ["attachment_media_type"] = S(d, "attachment_media_type") ?? "",
                ["contract_kind"] = S(d, "contract_kind") ?? "management"
            }
        };
        var id = I(d, "id");
        if (id > 0)
        {
            var stored = r.One("SELECT * FROM managed_object_governance WHERE id = @id AND object_id = @objectId AND kind = 'management_contract' FOR UPDATE", new { id, objectId = r.ObjectId })
                ?? throw new CommandFailure("Договорот не постои.");
            body["ID"] = id;
            body["Version"] = stored.Value<int>("version") + 1;
            r.Exec("UPDATE managed_object_governance SET status = @status, version = @version, body_json = @body, updated_time = NOW() WHERE id = @id",
                new { id, status = S(body, "Status"), version = I(body, "Version"), body = body.ToString(Formatting.None) });
        }
        else
        {
            body["Version"] = 1;
            id = (int)r.Insert("INSERT INTO managed_object_governance (object_id, kind, status, version, body_json, updated_user_id, updated_user_name, updated_time) VALUES (@objectId, 'management_contract', @status, 1, '{}', @user, @name, NOW())",
                new { objectId = r.ObjectId, status = S(body, "Status"), user = r.Ctx.UserId, name = r.Ctx.DisplayName });
            body["ID"] = id;
            r.Exec("UPDATE managed_object_governance SET body_json = @body WHERE id = @id", new { id, body = body.ToString(Formatting.None) });
        }
        r.Exec("INSERT INTO managed_object_governance_history (record_id, object_id, version, status, body_json, user_id, user_name, created_time) VALUES (@id, @objectId, @version, @status, @body, @user, @name, NOW())",
            new { id, objectId = r.ObjectId, version = I(body, "Version"), status = S(body, "Status"), body = body.ToString(Formatting.None), user = r.Ctx.UserId, name = r.Ctx.DisplayName });
        r.Exec("UPDATE managed_objects SET management_mode = COALESCE(management_mode, 'manager'), management_contract_number = @number, management_contract_date = @from, management_contract_end_date = @to WHERE id = @id",
            new { id = r.ObjectId, number = S(body, "Number"), from = from.Date, to = definite ? from.AddYears(2).AddDays(-1).Date : (DateTime?)null });
        return new JObject { ["id"] = id, ["status"] = body["Status"], ["version"] = body["Version"] };
    }
}
