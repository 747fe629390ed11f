// Stand-in for the remote XNet command server: Managed_Object_Fund actions (registry and governance
// setup, fund cache, posting owners' payments against invoices, payouts).
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using MySql.Data.MySqlClient;
using root;

namespace XNetServer;

public static class Fund
{
    public static Data_Out Handle(RootContext ctx, Managed_Object_Fund_Data_In data)
    {
        if (data == null) throw new CommandFailure("Недостига Managed_Object_Fund_Data.");
        var database = ctx.Company(data.Database);
        using var db = Db.Open(database);
        switch ((data.Action ?? "").Trim())
        {
            case "ensure_registry":
            case "governance_ensure":
                // The registry and governance tables are part of the company schema: running it
                // again creates whatever a database made before them lacks.
                Schema.ApplyCompanySchema(database);
                return RootData.Ok();
            case "ensure":
                Recompute(db, null);
                return RootData.Ok();
            case "read":
                return Read(db, data);
            case "registry_unit_write":
                return RegistryUnitWrite(db, database, data, ctx);
            case "governance_save":
                return GovernanceSave(db, data);
            case "post_invoice":
                return PostInvoice(db, data);
            case "add_payout":
                return AddPayout(db, data);
            case "unpost_document":
                return Unpost(db, data, null);
            case "unpost_payment":
                if (!(data.Invoice_UID > 0)) throw new CommandFailure("Недостига фактура.");
                return Unpost(db, data, data.Invoice_UID);
            case "delete_payout":
                var payout = Db.One(db, "SELECT * FROM managed_object_fund_payouts WHERE id = @id", new { id = data.Payout_ID ?? 0 })
                    ?? throw new CommandFailure("Исплатата не постои.");
                Db.Exec(db, "UPDATE managed_object_fund_payouts SET archived = 1 WHERE id = @id", new { id = data.Payout_ID });
                Recompute(db, payout.Value<int>("object_id"));
                return RootData.Ok();
            default:
                throw new CommandFailure($"Непозната постапка '{data.Action}'.");
        }
    }

    /// <summary>
    /// The fund cache of the buildings (all, or one): what owners paid into each fund less what was
    /// paid out of it, counting only rows that are not archived.
    /// </summary>
    public static void Recompute(MySqlConnection db, int? objectId, MySqlTransaction tx = null)
    {
        Db.Exec(db, @"UPDATE managed_objects o SET
                regular_fund = COALESCE((SELECT SUM(p.regular_fund_amount + p.manager_amount + p.other_amount) FROM managed_object_payments p WHERE p.object_id = o.id AND COALESCE(p.archived,0) = 0), 0)
                             - COALESCE((SELECT SUM(x.amount) FROM managed_object_fund_payouts x WHERE x.object_id = o.id AND COALESCE(x.archived,0) = 0 AND x.fund_kind <> 'reserve'), 0),
                reserve_fund = COALESCE((SELECT SUM(p.reserve_fund_amount) FROM managed_object_payments p WHERE p.object_id = o.id AND COALESCE(p.archived,0) = 0), 0)
                             - COALESCE((SELECT SUM(x.amount) FROM managed_object_fund_payouts x WHERE x.object_id = o.id AND COALESCE(x.archived,0) = 0 AND x.fund_kind = 'reserve'), 0)
            WHERE @object IS NULL OR o.id = @object", new { @object = objectId }, tx);
        Db.Exec(db, "UPDATE managed_objects SET fund = regular_fund + reserve_fund WHERE @object IS NULL OR id = @object", new { @object = objectId }, tx);
    }

    /// <summary>Per building: charged, paid, paid out and unpaid in the period; available and cached at its end.</summary>
    static Data_Out Read(MySqlConnection db, Managed_Object_Fund_Data_In data)
    {
        Recompute(db, null);
        var args = new { from = data.From_Date.Date, to = data.To_Date.Date };
        var rows = Db.Query(db, @"SELECT o.id AS object_id, o.name AS object_name,
                COALESCE((SELECT SUM(i.total_amount) FROM outgoing_invoices i WHERE i.subject_id = o.id AND COALESCE(i.status,'') NOT IN ('cancelled','archived') AND i.date BETWEEN @from AND @to), 0) AS charged_fund,
                COALESCE((SELECT SUM(p.amount) FROM managed_object_payments p WHERE p.object_id = o.id AND COALESCE(p.archived,0) = 0 AND p.date BETWEEN @from AND @to), 0) AS paid_fund,
                COALESCE((SELECT SUM(x.amount) FROM managed_object_fund_payouts x WHERE x.object_id = o.id AND COALESCE(x.archived,0) = 0 AND x.date BETWEEN @from AND @to), 0) AS payout_fund,
                COALESCE((SELECT SUM(i.total_amount - i.paid_amount) FROM outgoing_invoices i WHERE i.subject_id = o.id AND COALESCE(i.status,'') NOT IN ('cancelled','archived') AND i.date BETWEEN @from AND @to), 0) AS unpaid_fund,
                COALESCE((SELECT SUM(p.amount) FROM managed_object_payments p WHERE p.object_id = o.id AND COALESCE(p.archived,0) = 0 AND p.date <= @to), 0)
                  - COALESCE((SELECT SUM(x.amount) FROM managed_object_fund_payouts x WHERE x.object_id = o.id AND COALESCE(x.archived,0) = 0 AND x.date <= @to), 0) AS available_fund,
                o.fund AS cached_fund
            FROM managed_objects o WHERE o.status IS NULL OR o.status <> 'archived' ORDER BY o.name, o.id", args);
        var result = RootData.Ok();
        result.Tables_Data = new() { new Table_Result { Database_Name = data.Database, Table_Name = "managed_object_fund", Data = JsonConvert.SerializeObject(rows) } };
        return result;
    }

    /// <summary>The invoice's items that go to the reserve fund (the reserve line or items marked reserve).</summary>
    public static decimal ReserveShare(MySqlConnection db, JObject invoice, MySqlTransaction tx = null)
    {
        var total = invoice.Value<decimal>("total_amount");
        if (total <= 0) return 0;
        var reserve = Db.Scalar<decimal?>(db, "SELECT SUM(price_out * quantity) FROM outgoing_invoice_items WHERE uid = @uid AND COALESCE(archived,0) = 0 AND (article_id = -1 OR fund_kind = 'reserve')",
            new { uid = invoice.Value<int>("uid") }, tx) ?? 0;
        return Math.Min(1m, reserve / total);
    }

    /// <summary>
    /// A payment against an invoice: split between the funds as the invoice is, the invoice's paid
    /// amount and status follow, then the building's fund cache.
    /// </summary>
    public static long Pay(MySqlConnection db, JObject invoice, DateTime date, decimal amount, int? statement, DateTime? statementDate,
        string reference, string note, string fundKind, MySqlTransaction tx)
    {
        var outstanding = invoice.Value<decimal>("total_amount") - invoice.Value<decimal>("paid_amount");
        if (amount <= 0) throw new CommandFailure("Износот мора да биде поголем од нула.");
        if (amount > outstanding) throw new CommandFailure($"Износот {amount:0.00} е поголем од неплатениот дел {outstanding:0.00}.");
        decimal reserve;
        if (fundKind == "reserve") reserve = amount;
        else if (fundKind == "regular") reserve = 0;
        else reserve = Math.Round(amount * ReserveShare(db, invoice, tx), 2, MidpointRounding.AwayFromZero);
        var id = Db.Insert(db, @"INSERT INTO managed_object_payments (uid, date, object_id, invoice_number, resident_id, bank_statement_id, bank_statement_date,
                amount, fund_amount, regular_fund_amount, reserve_fund_amount, manager_amount, other_amount, payment_reference, note, archived, systime)
            VALUES (@uid, @date, @object, @number, @resident, @statement, @statement_date, @amount, @amount, @regular, @reserve, 0, 0, @reference, @note, 0, NOW())",
            new Dictionary<string, object>
            {
                ["uid"] = invoice.Value<int>("uid"), ["date"] = date.Date, ["object"] = invoice.Value<int?>("subject_id"),
                ["number"] = invoice.Value<int?>("number"), ["resident"] = invoice.Value<int?>("client_id"),
                ["statement"] = statement, ["statement_date"] = statementDate?.Date, ["amount"] = amount,
                ["regular"] = amount - reserve, ["reserve"] = reserve, ["reference"] = reference, ["note"] = note
            }, tx);
        Db.Exec(db, "UPDATE outgoing_invoices SET statement_id = @statement, statement_date = @statement_date WHERE uid = @uid",
            new { uid = invoice.Value<int>("uid"), statement, statement_date = statementDate?.Date }, tx);
        Settle(db, invoice.Value<int>("uid"), tx);
        Recompute(db, invoice.Value<int?>("subject_id"), tx);
        return id;
    }

    /// <summary>paid_amount and payment_status from the invoice's payments that are not archived.</summary>
    public static void Settle(MySqlConnection db, int uid, MySqlTransaction tx)
    {
        Db.Exec(db, @"UPDATE outgoing_invoices i SET paid_amount = COALESCE((SELECT SUM(p.amount) FROM managed_object_payments p WHERE p.uid = i.uid AND COALESCE(p.archived,0) = 0), 0) WHERE i.uid = @uid", new { uid }, tx);
        Db.Exec(db, @"UPDATE outgoing_invoices SET payment_status = CASE WHEN paid_amount >= total_amount AND total_amount > 0 THEN 'paid' WHEN paid_amount > 0 THEN 'partial' ELSE 'unpaid' END,
                statement_id = CASE WHEN paid_amount > 0 THEN statement_id ELSE NULL END,
                statement_date = CASE WHEN paid_amount > 0 THEN statement_date ELSE NULL END
            WHERE uid = @uid", new { uid }, tx);
    }

    public static JObject Invoice(MySqlConnection db, int uid, MySqlTransaction tx = null)
        => Db.One(db, "SELECT * FROM outgoing_invoices WHERE uid = @uid", new { uid }, tx);

    static Data_Out PostInvoice(MySqlConnection db, Managed_Object_Fund_Data_In data)
    {
        using var tx = db.BeginTransaction();
        var invoice = Invoice(db, data.Invoice_UID ?? 0, tx) ?? throw new CommandFailure("Фактурата не постои.");
        if (invoice.Value<string>("status") is "cancelled" or "archived") throw new CommandFailure("Фактурата е сторнирана или архивирана.");
        var amount = data.Amount ?? invoice.Value<decimal>("total_amount") - invoice.Value<decimal>("paid_amount");
        var date = data.Statement_Date ?? DateTime.Today;
        var id = Pay(db, invoice, date, amount, data.Statement_Number, date, data.Payment_Reference, data.Note, data.Fund_Kind, tx);
        tx.Commit();
        var result = RootData.Ok();
        result.Last_Insert_ID = (int)id;
        return result;
    }

    static Data_Out AddPayout(MySqlConnection db, Managed_Object_Fund_Data_In data)
    {
        if (!(data.Object_ID > 0)) throw new CommandFailure("Недостига зграда.");
        if (!(data.Amount > 0)) throw new CommandFailure("Износот мора да биде поголем од нула.");
        if (Db.One(db, "SELECT id FROM managed_objects WHERE id = @id", new { id = data.Object_ID }) == null) throw new CommandFailure("Зградата не постои.");
        var id = Db.Insert(db, @"INSERT INTO managed_object_fund_payouts (object_id, date, document_number, purpose, fund_kind, amount, note, archived, user_id, user_name)
            VALUES (@object, @date, @number, @purpose, @kind, @amount, @note, 0, @user, @user_name)", new Dictionary<string, object>
        {
            ["object"] = data.Object_ID, ["date"] = (data.Statement_Date ?? DateTime.Today).Date, ["number"] = data.Document_Number,
            ["purpose"] = data.Purpose, ["kind"] = string.IsNullOrWhiteSpace(data.Fund_Kind) ? "regular" : data.Fund_Kind, ["amount"] = data.Amount,
            ["note"] = data.Note, ["user"] = data.User_ID, ["user_name"] = data.User_Name
        });
        Recompute(db, data.Object_ID);
        var result = RootData.Ok();
        result.Last_Insert_ID = (int)id;
        return result;
    }

    /// <summary>Archives the payments of a bank statement (of one invoice, or of one building) and rolls the invoices back.</summary>
    static Data_Out Unpost(MySqlConnection db, Managed_Object_Fund_Data_In data, int? invoiceUid)
    {
        using var tx = db.BeginTransaction();
        var payments = Db.Query(db, @"SELECT * FROM managed_object_payments WHERE COALESCE(archived,0) = 0 AND bank_statement_id = @statement
                AND (@date IS NULL OR bank_statement_date = @date) AND (@object IS NULL OR object_id = @object) AND (@uid IS NULL OR uid = @uid)",
            new { statement = data.Statement_Number ?? 0, date = data.Statement_Date?.Date, @object = data.Object_ID, uid = invoiceUid }, tx);
        if (payments.Count == 0) throw new CommandFailure("Нема прокнижени уплати за овој извод.");
        foreach (var payment in payments)
            Db.Exec(db, "UPDATE managed_object_payments SET archived = 1, note = CONCAT(COALESCE(note,''), @note) WHERE id = @id",
                new { id = payment.Value<int>("id"), note = $" [раскнижено, корисник {data.User_ID}]" }, tx);
        foreach (var uid in payments.Select(p => p.Value<int?>("uid") ?? 0).Where(u => u > 0).Distinct())
            Settle(db, uid, tx);
        foreach (var objectId in payments.Select(p => p.Value<int?>("object_id")).Distinct())
            Recompute(db, objectId, tx);
        tx.Commit();
        return RootData.Ok($"Раскнижени уплати: {payments.Count}.");
    }

    /// <summary>
    /// A unit written through the registry (Note holds Operation, ID, List/Columns and the
    /// beneficiary units of a common part), with an audit row.
    /// </summary>
    static Data_Out RegistryUnitWrite(MySqlConnection db, string database, Managed_Object_Fund_Data_In data, RootContext ctx)
    {
        var note = JObject.Parse(data.Note ?? "{}");
        var insert = string.Equals(note.Value<string>("Operation"), "insert", StringComparison.OrdinalIgnoreCase);
        var pairs = RootData.Pairs(note[insert ? "List" : "Columns"]).Select(p => (p.Column, (object)p.Value)).ToList();
        using var tx = db.BeginTransaction();
        var id = note.Value<int?>("ID") ?? 0;
        if (insert) id = (int)RootData.InsertRow(db, database, "managed_object_units", pairs, tx);
        else if (id <= 0 || RootData.UpdateRows(db, database, "managed_object_units", id, null, pairs, tx) == 0 && Db.One(db, "SELECT id FROM managed_object_units WHERE id = @id", new { id }, tx) == null)
            throw new CommandFailure("Посебниот дел не постои.");
        if (note["Beneficiaries"] is JArray beneficiaries)
        {
            Db.Exec(db, "UPDATE managed_object_unit_beneficiaries SET archived = 1, status = 'archived' WHERE common_part_unit_id = @id", new { id }, tx);
            foreach (var beneficiary in beneficiaries.Values<int>().Distinct())
                Db.Exec(db, "INSERT INTO managed_object_unit_beneficiaries (common_part_unit_id, beneficiary_unit_id, status, archived) VALUES (@id, @beneficiary, 'active', 0)", new { id, beneficiary }, tx);
        }
        // Article 17(1): the share of a special unit that is not locked to a document follows its
        // area, over what the locked shares leave of 100; a locked share stays as typed.
        Db.Exec(db, @"UPDATE managed_object_units u JOIN (SELECT object_id,
                    SUM(CASE WHEN ownership_share_locked = 1 THEN COALESCE(ownership_share, 0) ELSE 0 END) AS locked,
                    SUM(CASE WHEN ownership_share_locked = 1 THEN 0 ELSE COALESCE(area_m2, 0) END) AS area
                FROM managed_object_units WHERE object_id = (SELECT object_id FROM managed_object_units WHERE id = @id) AND status = 'active' AND legal_part_kind = 'special' GROUP BY object_id) t ON t.object_id = u.object_id
            SET u.ownership_share = ROUND(GREATEST(100 - t.locked, 0) * COALESCE(u.area_m2, 0) / t.area, 6)
            WHERE u.status = 'active' AND u.legal_part_kind = 'special' AND u.ownership_share_locked = 0 AND t.area > 0", new { id }, tx);
        var unit = Db.One(db, "SELECT * FROM managed_object_units WHERE id = @id", new { id }, tx);
        Db.Exec(db, "INSERT INTO managed_object_unit_audit (object_id, unit_id, action, snapshot_json, user_id, user_name, created_time) VALUES (@object, @id, @action, @snapshot, @user, @name, NOW())",
            new { @object = unit?.Value<int?>("object_id"), id, action = insert ? "insert" : "update", snapshot = unit?.ToString(Formatting.None), user = ctx.UserId, name = ctx.DisplayName }, tx);
        tx.Commit();
        var result = RootData.Ok();
        result.Last_Insert_ID = id;
        return result;
    }

    /// <summary>
    /// After a write to a registry party or invoice-holder row: the party's billing account (the
    /// residents row invoices go to) follows it. An owner, or a party that holds a unit's invoices,
    /// has one, kept in step with its name, id number, unit, phone and status and linked back
    /// through legacy_resident_id (a write that leaves that empty keeps the link it had).
    /// </summary>
    public static void ProjectResident(MySqlConnection db, string table, int id, int? priorResidentId, MySqlTransaction tx = null)
    {
        var partyId = string.Equals(table, "managed_object_unit_parties", StringComparison.OrdinalIgnoreCase) ? id
            : string.Equals(table, "managed_object_unit_invoice_holders", StringComparison.OrdinalIgnoreCase)
                ? Db.Scalar<int?>(db, "SELECT party_id FROM managed_object_unit_invoice_holders WHERE id = @id", new { id }, tx) ?? 0 : 0;
        var party = partyId <= 0 ? null : Db.One(db, @"SELECT p.*, u.object_id, u.unit_number,
                EXISTS(SELECT 1 FROM managed_object_unit_invoice_holders h WHERE h.party_id = p.id AND h.status = 'active') AS holds
            FROM managed_object_unit_parties p JOIN managed_object_units u ON u.id = p.unit_id WHERE p.id = @partyId", new { partyId }, tx);
        if (party == null) return;
        var residentId = party.Value<int?>("legacy_resident_id") ?? priorResidentId ?? 0;
        if (Db.One(db, "SELECT id FROM residents WHERE id = @residentId", new { residentId }, tx) == null) residentId = 0;
        if (residentId <= 0 && party.Value<string>("role") != "owner" && party.Value<int>("holds") == 0) return;
        var company = party.Value<string>("company_name");
        var personal = party.Value<string>("personal_id");
        var values = new Dictionary<string, object>
        {
            ["name"] = string.IsNullOrWhiteSpace(company) ? party.Value<string>("name") : company.Trim(),
            ["surname"] = string.IsNullOrWhiteSpace(company) ? party.Value<string>("surname") : "",
            ["pid"] = string.IsNullOrWhiteSpace(personal) ? party.Value<string>("tax_number") : personal,
            ["house_number"] = party.Value<string>("unit_number"), ["phone"] = party.Value<string>("phone"),
            ["object_id"] = party.Value<int?>("object_id"), ["archived"] = party.Value<string>("status") == "active" ? 0 : 1,
            ["id"] = residentId, ["party"] = partyId
        };
        if (residentId > 0)
            Db.Exec(db, "UPDATE residents SET name = @name, surname = @surname, pid = @pid, house_number = @house_number, phone = @phone, object_id = @object_id, archived = @archived WHERE id = @id", values, tx);
        else
            values["id"] = Db.Insert(db, "INSERT INTO residents (name, surname, pid, house_number, phone, object_id, archived) VALUES (@name, @surname, @pid, @house_number, @phone, @object_id, @archived)", values, tx);
        Db.Exec(db, "UPDATE managed_object_unit_parties SET legacy_resident_id = @id WHERE id = @party", values, tx);
    }

    /// <summary>
    /// Saves a governance record (Note = the record as JSON). A stored record must still be at the
    /// version the client edited; each save raises the version and keeps the old one in history.
    /// </summary>
    static Data_Out GovernanceSave(MySqlConnection db, Managed_Object_Fund_Data_In data)
    {
        var record = JObject.Parse(data.Note ?? "{}");
        var id = record.Value<int?>("ID") ?? 0;
        var objectId = record.Value<int?>("ObjectID") ?? 0;
        var kind = record.Value<string>("Kind") ?? "management_contract";
        var status = record.Value<string>("Status") ?? "draft";
        if (objectId <= 0) throw new CommandFailure("Недостига зграда.");
        using var tx = db.BeginTransaction();
        if (id > 0)
        {
            var stored = Db.One(db, "SELECT * FROM managed_object_governance WHERE id = @id FOR UPDATE", new { id }, tx) ?? throw new CommandFailure("Записот не постои.");
            if (stored.Value<int>("version") != (record.Value<int?>("Version") ?? 0))
                throw new CommandFailure("Записот е изменет во меѓувреме. Вчитајте го повторно.");
            if (stored.Value<string>("status") == "final" && status == "draft")
                throw new CommandFailure("Потврден запис не може да се врати во нацрт; внесете анекс.");
            var version = stored.Value<int>("version") + 1;
            record["Version"] = version;
            Db.Exec(db, "UPDATE managed_object_governance SET kind = @kind, status = @status, version = @version, body_json = @body, updated_user_id = @user, updated_user_name = @name, updated_time = NOW() WHERE id = @id",
                new { id, kind, status, version, body = record.ToString(Formatting.None), user = data.User_ID, name = data.User_Name }, tx);
        }
        else
        {
            record["Version"] = 1;
            id = (int)Db.Insert(db, "INSERT INTO managed_object_governance (object_id, kind, status, version, body_json, updated_user_id, updated_user_name, updated_time) VALUES (@object, @kind, @status, 1, @body, @user, @name, NOW())",
                new { @object = objectId, kind, status, body = record.ToString(Formatting.None), user = data.User_ID, name = data.User_Name }, tx);
            record["ID"] = id;
            Db.Exec(db, "UPDATE managed_object_governance SET body_json = @body WHERE id = @id", new { id, body = record.ToString(Formatting.None) }, tx);
        }
        Db.Exec(db, "INSERT INTO managed_object_governance_history (record_id, object_id, version, status, body_json, user_id, user_name, created_time) VALUES (@id, @object, @version, @status, @body, @user, @name, NOW())",
            new { id, @object = objectId, version = record.Value<int>("Version"), status, body = record.ToString(Formatting.None), user = data.User_ID, name = data.User_Name }, tx);
        tx.Commit();
        var result = RootData.Ok();
        result.Last_Insert_ID = id;
        return result;
    }
}
