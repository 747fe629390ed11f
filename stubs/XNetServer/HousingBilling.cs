// Stand-in for the remote XNet command server: housing invoices — preview, issue, cancel,
// statements, and the entrance billing (billing_*). Amounts are split over the units by largest
// remainder on cents; every figure comes from the building's rows and the request.
using System.Globalization;
using System.Security.Cryptography;
using System.Text;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;

namespace XNetServer;

public static partial class Housing
{
    const string LegalBasis = "Закон за домување, членови 15–17, 19, 33 и 42–45";

    /// <summary>An active special unit with whom its invoice goes to and who owes it.</summary>
    sealed record Target(JObject Unit, int UnitId, int EntranceId, string UnitNumber, JObject Recipient, List<JObject> Owners, int ResidentId)
    {
        public string RecipientName => Recipient == null ? "" : PartyName(Recipient);
        public string DebtorName => string.Join("; ", Owners.Select(PartyName));
        public string DebtorIds => string.Join(",", Owners.Select(o => o.Value<int>("id")));
    }

    static string PartyName(JObject party)
    {
        var company = party.Value<string>("company_name");
        if (!string.IsNullOrWhiteSpace(company)) return company.Trim();
        var display = party.Value<string>("display_name");
        if (!string.IsNullOrWhiteSpace(display)) return display.Trim();
        return ((party.Value<string>("name") ?? "") + " " + (party.Value<string>("surname") ?? "")).Trim();
    }

    /// <summary>
    /// The building's active special units (of one entrance when given), each with its current
    /// invoice holder (else its primary owner) and its active owners.
    /// </summary>
    static List<Target> Targets(HousingRequest r, int entranceId, DateTime day)
    {
        var units = r.Query("SELECT * FROM managed_object_units WHERE object_id = @id AND status = 'active' AND legal_part_kind = 'special' AND (@entrance = 0 OR entrance_id = @entrance) ORDER BY id",
            new { id = r.ObjectId, entrance = entranceId });
        if (units.Count == 0) return new();
        var ids = string.Join(",", units.Select(u => u.Value<int>("id")));
        var parties = r.Query($"SELECT * FROM managed_object_unit_parties WHERE unit_id IN ({ids}) AND status = 'active' AND role IN ('owner','tenant') ORDER BY unit_id, role, is_primary DESC, id");
        var holders = r.Query($@"SELECT * FROM managed_object_unit_invoice_holders WHERE unit_id IN ({ids}) AND status = 'active'
            AND (valid_from IS NULL OR valid_from <= @day) AND (valid_to IS NULL OR valid_to >= @day) ORDER BY unit_id, valid_from DESC, id DESC", new { day = day.Date });
        return units.Select(unit =>
        {
            var id = unit.Value<int>("id");
            var owners = parties.Where(p => p.Value<int>("unit_id") == id && p.Value<string>("role") == "owner").ToList();
            var holder = holders.FirstOrDefault(h => h.Value<int>("unit_id") == id);
            var recipient = holder == null ? owners.FirstOrDefault() : parties.FirstOrDefault(p => p.Value<int>("id") == holder.Value<int>("party_id")) ?? owners.FirstOrDefault();
            return new Target(unit, id, unit.Value<int?>("entrance_id") ?? 0, unit.Value<string>("unit_number") ?? id.ToString(CultureInfo.InvariantCulture),
                recipient, owners, recipient?.Value<int?>("legacy_resident_id") ?? 0);
        }).ToList();
    }

    static decimal Area(JObject unit) => D(unit, "area_m2") > 0 ? D(unit, "area_m2") : D(unit, "floor_area_square_meters");

    /// <summary>A unit's weight for a method: ownership share (area when no unit has one), area, or one each.</summary>
    static Dictionary<int, decimal> Basis(List<Target> scope, string method)
    {
        if (method is "area_m2" or "area") return scope.ToDictionary(t => t.UnitId, t => Area(t.Unit));
        if (method is "per_unit" or "equal") return scope.ToDictionary(t => t.UnitId, _ => 1m);
        if (scope.All(t => D(t.Unit, "ownership_share") <= 0)) return scope.ToDictionary(t => t.UnitId, t => Area(t.Unit));
        return scope.ToDictionary(t => t.UnitId, t => D(t.Unit, "ownership_share"));
    }

    /// <summary>
    /// Splits an amount by weight in whole cents: each unit gets the floor of its exact part, the
    /// cents left over go to the largest remainders (ties to the lowest unit id).
    /// </summary>
    public static Dictionary<int, decimal> Split(decimal amount, Dictionary<int, decimal> basis)
    {
        var total = basis.Values.Where(v => v > 0).Sum();
        var result = basis.Keys.ToDictionary(k => k, _ => 0m);
        if (total <= 0 || amount == 0) return result;
        var cents = (long)Math.Round(amount * 100, MidpointRounding.AwayFromZero);
        var exact = basis.Where(p => p.Value > 0).ToDictionary(p => p.Key, p => cents * p.Value / total);
        var floors = exact.ToDictionary(p => p.Key, p => (long)Math.Floor(p.Value));
        var left = cents - floors.Values.Sum();
        foreach (var key in exact.OrderByDescending(p => p.Value - Math.Floor(p.Value)).ThenBy(p => p.Key).Select(p => p.Key).Take((int)Math.Max(0, left)))
            floors[key]++;
        foreach (var pair in floors) result[pair.Key] = pair.Value / 100m;
        return result;
    }

    static (int Year, int Month, DateTime From, DateTime To) Period(JObject data)
    {
        var year = I(data, "year");
        var month = I(data, "month");
        if (year < 2000 || year > 2100 || month < 1 || month > 12) throw new CommandFailure("Внесете година и месец.");
        var from = new DateTime(year, month, 1);
        return (year, month, from, from.AddMonths(1).AddDays(-1));
    }

    static string BaseIdent(HousingRequest r, int year, int month, int unitId) => $"housing-{year:D4}-{month:D2}-{r.ObjectId}-{unitId}";

    /// <summary>The issued invoice of the unit for the month, if any.</summary>
    static JObject Existing(HousingRequest r, int unitId, DateTime from)
        => r.One("SELECT * FROM outgoing_invoices WHERE subject_id = @id AND unit_id = @unit AND period_from = @from AND status = 'issued' ORDER BY id DESC LIMIT 1",
            new { id = r.ObjectId, unit = unitId, from = from.Date });

    static string Hash(IEnumerable<JObject> invoices)
    {
        var canonical = new JArray(invoices.Select(x => new JObject
        {
            ["unit_id"] = x["unit_id"], ["existing_uid"] = x["existing_uid"], ["total_amount"] = x["total_amount"],
            ["items"] = new JArray((x["items"] as JArray ?? new JArray()).Select(i => new JObject { ["name"] = i["name"], ["amount"] = i["amount"] }))
        }));
        return Convert.ToHexString(SHA256.HashData(Encoding.UTF8.GetBytes(canonical.ToString(Formatting.None)))).ToLowerInvariant();
    }

    static JObject Item(string name, decimal amount, decimal buildingTotal, decimal basis, decimal share, string method, int count, string fundKind) => new()
    {
        ["name"] = name, ["amount"] = amount, ["building_total"] = buildingTotal, ["allocation_basis"] = basis, ["allocation_share"] = Math.Round(share, 8),
        ["allocation_method"] = method, ["allocation_count"] = count, ["fund_kind"] = fundKind, ["supplier_name"] = null, ["document_number"] = null,
        ["document_date"] = null, ["decision_reference"] = null, ["evidence_reference"] = null, ["standard_item_id"] = null, ["expense_document_id"] = null,
        ["reserve_rate"] = null, ["minimum_rate"] = null
    };

    /// <summary>
    /// The month's charges per unit of the building: the settings' recurring items, the cost lines
    /// allocated to the month from incoming documents, and the reserve fund (area × rate).
    /// </summary>
    static Dictionary<int, List<JObject>> MonthItems(HousingRequest r, List<Target> all, DateTime from, DateTime to)
    {
        var settings = Settings(r);
        var items = all.ToDictionary(t => t.UnitId, _ => new List<JObject>());
        void Allocate(string name, decimal amount, int entranceId, string method, string fundKind, Action<JObject> fill)
        {
            var scope = all.Where(t => entranceId <= 0 || t.EntranceId == entranceId).ToList();
            if (scope.Count == 0 || amount == 0) return;
            method = string.IsNullOrWhiteSpace(method) ? "ownership_share" : method;
            var basis = Basis(scope, method);
            var total = basis.Values.Where(v => v > 0).Sum();
            foreach (var (unitId, part) in Split(amount, basis))
            {
                if (part == 0) continue;
                var item = Item(name, part, amount, basis[unitId], total == 0 ? 0 : basis[unitId] / total, method, scope.Count, fundKind ?? "regular");
                fill?.Invoke(item);
                items[unitId].Add(item);
            }
        }
        foreach (var line in (settings["recurring"] as JArray ?? new JArray()).OfType<JObject>())
            Allocate(S(line, "name") ?? "Договорна ставка", Money(D(line, "amount")), I(line, "entrance_id"), S(line, "allocation_method"), S(line, "fund_kind") ?? "manager",
                item => { item["standard_item_id"] = I(line, "standard_item_id"); item["decision_reference"] = S(line, "agreement_clause"); });
        var lines = r.Query(@"SELECT l.*, d.document_number, d.document_date, d.description, d.attachment_reference, s.name AS supplier_name
            FROM housing_cost_lines l JOIN managed_object_incoming_documents d ON d.id = l.document_id LEFT JOIN managed_object_suppliers s ON s.id = d.supplier_id
            WHERE l.object_id = @id AND l.status = 'active' AND d.status = 'active' AND l.period_from BETWEEN @from AND @to ORDER BY l.document_id, l.line_number, l.id",
            new { id = r.ObjectId, from = from.Date, to = to.Date });
        foreach (var line in lines)
        {
            var document = Body(r.One("SELECT structured_json FROM managed_object_incoming_documents WHERE id = @id", new { id = line.Value<int>("document_id") }), "structured_json");
            var source = (document["items"] as JArray)?.ElementAtOrDefault(line.Value<int>("line_number") - 1);
            var name = S(source, "name") ?? line.Value<string>("description") ?? "Трошок";
            Allocate(name, line.Value<decimal>("amount"), line.Value<int?>("entrance_id") ?? 0, line.Value<string>("allocation_method"), line.Value<string>("fund_kind"), item =>
            {
                item["supplier_name"] = line["supplier_name"]; item["document_number"] = line["document_number"]; item["document_date"] = line["document_date"];
                item["evidence_reference"] = string.Join(" / ", new[] { line.Value<string>("document_number"), line.Value<string>("attachment_reference") }.Where(x => !string.IsNullOrWhiteSpace(x)));
                item["expense_document_id"] = line["document_id"]; item["standard_item_id"] = line["standard_item_id"]; item["decision_reference"] = line["agreement_clause"];
            });
        }
        var rate = D(settings, "reserve_rate");
        if (rate > 0)
        {
            var totalArea = all.Sum(t => Area(t.Unit));
            foreach (var t in all.Where(t => Area(t.Unit) > 0))
            {
                var item = Item("Резервен фонд", Money(Area(t.Unit) * rate), Money(totalArea * rate), Area(t.Unit), totalArea == 0 ? 0 : Area(t.Unit) / totalArea, "area_m2", all.Count, "reserve");
                item["reserve_rate"] = rate; item["minimum_rate"] = 0m; item["standard_item_id"] = -1;
                item["decision_reference"] = I(settings, "reserve_decision_id") > 0 ? $"Одлука {I(settings, "reserve_decision_id")}" : null;
                items[t.UnitId].Add(item);
            }
        }
        return items;
    }

    /// <summary>The unit's earlier invoices that are not fully paid.</summary>
    static JArray Debts(HousingRequest r, int unitId, DateTime before)
    {
        var debts = new JArray();
        foreach (var invoice in r.Query("SELECT * FROM outgoing_invoices WHERE subject_id = @id AND unit_id = @unit AND status = 'issued' AND period_from < @before AND total_amount > paid_amount ORDER BY period_from, number",
            new { id = r.ObjectId, unit = unitId, before = before.Date }))
        {
            var outstanding = invoice.Value<decimal>("total_amount") - invoice.Value<decimal>("paid_amount");
            var reserve = Money(outstanding * Fund.ReserveShare(r.Db, invoice, r.Tx));
            debts.Add(new JObject
            {
                ["uid"] = invoice["uid"], ["number"] = invoice["number"], ["date"] = invoice["date"], ["period_from"] = invoice["period_from"],
                ["debtor_name"] = invoice["debtor_name"], ["regular_amount"] = outstanding - reserve, ["reserve_amount"] = reserve
            });
        }
        return debts;
    }

    static JObject Preview(HousingRequest r)
    {
        var (_, _, from, to) = Period(r.Data);
        var building = r.Building;
        var all = Targets(r, 0, to);
        if (all.Count == 0) throw new CommandFailure("Нема активни посебни делови за фактурирање.");
        var items = MonthItems(r, all, from, to);
        var entranceId = I(r.Data, "entrance_id");
        var residentId = I(r.Data, "resident_id");
        var invoices = new JArray();
        foreach (var t in all.Where(t => (entranceId == 0 || t.EntranceId == entranceId) && (residentId == 0 || t.ResidentId == residentId)))
        {
            var existing = Existing(r, t.UnitId, from);
            var lines = existing == null ? items[t.UnitId]
                : r.Query("SELECT * FROM outgoing_invoice_items WHERE uid = @uid AND COALESCE(archived,0) = 0 ORDER BY id", new { uid = existing.Value<int>("uid") })
                    .Select(i => new JObject
                    {
                        ["name"] = i["name"], ["amount"] = i.Value<decimal>("price_out") * i.Value<decimal>("quantity"), ["building_total"] = i["building_total"],
                        ["allocation_share"] = i["allocation_share"], ["allocation_basis"] = i["allocation_basis"], ["allocation_method"] = i["allocation_method"],
                        ["fund_kind"] = i["fund_kind"], ["supplier_name"] = i["supplier_name"], ["document_number"] = i["evidence_reference"],
                        ["document_date"] = i["evidence_date"], ["decision_reference"] = i["decision_reference"]
                    }).ToList();
            invoices.Add(new JObject
            {
                ["unit_id"] = t.UnitId, ["unit_number"] = t.UnitNumber, ["entrance_id"] = t.EntranceId,
                ["recipient_name"] = existing?.Value<string>("recipient_name") ?? t.RecipientName, ["debtor_name"] = existing?.Value<string>("debtor_name") ?? t.DebtorName,
                ["building_name"] = building["name"], ["total_amount"] = existing?.Value<decimal>("total_amount") ?? lines.Sum(l => l.Value<decimal>("amount")),
                ["existing_uid"] = existing?.Value<int>("uid") ?? 0, ["period_from"] = Day(from), ["period_to"] = Day(to), ["balance_date"] = Day(to),
                ["reserve_fund_balance"] = building["reserve_fund"], ["regular_fund_balance"] = building["regular_fund"],
                ["items"] = new JArray(lines), ["debts"] = Debts(r, t.UnitId, from)
            });
        }
        var list = invoices.OfType<JObject>().ToList();
        return new JObject
        {
            ["preview_hash"] = Hash(list),
            ["new_count"] = list.Count(x => x.Value<int>("existing_uid") == 0 && x.Value<decimal>("total_amount") > 0),
            ["invoices"] = invoices
        };
    }

    /// <summary>The building's fund accounts of a purpose, valid on the day, as the snapshot the invoice keeps.</summary>
    static string Accounts(HousingRequest r, string purpose, DateTime day)
        => JsonConvert.SerializeObject(r.Query(@"SELECT bank, account, iban, swift FROM managed_object_bank_accounts WHERE object_id = @id AND purpose = @purpose AND COALESCE(status,'ok') = 'ok'
            AND (valid_from IS NULL OR valid_from <= @day) AND (valid_to IS NULL OR valid_to >= @day) ORDER BY id", new { id = r.ObjectId, purpose, day = day.Date }));

    /// <summary>
    /// Writes one invoice of a preview: header (uid, number, period, parties, balances, account
    /// snapshots) and its items, plus an audit row. A unit and month billed before and cancelled
    /// gets a revision ident and points at the cancelled invoice.
    /// </summary>
    static int IssueOne(HousingRequest r, JObject preview, Target target, DateTime from, DateTime to, string note)
    {
        if (target.Recipient == null) throw new CommandFailure($"Посебниот дел {target.UnitNumber} нема носител на фактура ни сопственик.");
        if (target.Owners.Count == 0) throw new CommandFailure($"За посебниот дел {target.UnitNumber} нема активен сопственик-должник.");
        var building = r.Building;
        var settings = Settings(r);
        var baseIdent = BaseIdent(r, from.Year, from.Month, target.UnitId);
        var earlier = r.Query("SELECT * FROM outgoing_invoices WHERE ident = @ident OR ident LIKE @like ORDER BY id", new { ident = baseIdent, like = baseIdent + "-r%" });
        var today = DateTime.Today;
        var dueDays = I(settings, "payment_due_days") > 0 ? I(settings, "payment_due_days") : 15;
        var header = new Dictionary<string, object>
        {
            ["ident"] = earlier.Count == 0 ? baseIdent : $"{baseIdent}-r{earlier.Count + 1}",
            ["date"] = today, ["document_date"] = today, ["expire_date"] = today.AddDays(dueDays),
            ["client_id"] = target.ResidentId, ["subject_id"] = r.ObjectId, ["subject_type"] = 3, ["unit_id"] = target.UnitId,
            ["period_from"] = from, ["period_to"] = to, ["status"] = "issued",
            ["document_kind"] = earlier.Count > 0 ? "correction" : "invoice",
            ["correction_of_uid"] = earlier.LastOrDefault()?.Value<int?>("uid"),
            ["total_amount"] = preview.Value<decimal>("total_amount"), ["paid_amount"] = 0m, ["payment_status"] = "unpaid",
            ["recipient_party_id"] = target.Recipient.Value<int>("id"), ["recipient_name"] = target.RecipientName,
            ["debtor_party_ids"] = target.DebtorIds, ["debtor_name"] = target.DebtorName, ["legal_basis"] = LegalBasis,
            ["regular_fund_balance"] = building["regular_fund"]?.Value<decimal>(), ["reserve_fund_balance"] = building["reserve_fund"]?.Value<decimal>(),
            ["regular_account_snapshot"] = Accounts(r, "regular_fund", today), ["reserve_account_snapshot"] = Accounts(r, "reserve_fund", today),
            ["issued_user_id"] = r.Ctx.UserId, ["issued_time"] = DateTime.Now, ["pc_name"] = "xnet", ["note"] = note, ["archived"] = 0
        };
        var items = (preview["items"] as JArray ?? new JArray()).OfType<JObject>().Select(i => new Dictionary<string, object>
        {
            ["article_id"] = I(i, "standard_item_id"), ["name"] = S(i, "name"), ["client_id"] = target.ResidentId, ["quantity"] = 1m,
            ["price_base"] = D(i, "amount"), ["price_out"] = D(i, "amount"), ["tax_out"] = 0, ["tax_percent"] = 0m, ["date"] = today,
            ["user_id"] = r.Ctx.UserId, ["pc_name"] = "xnet", ["archived"] = 0, ["building_total"] = D(i, "building_total"),
            ["allocation_method"] = S(i, "allocation_method"), ["allocation_basis"] = D(i, "allocation_basis"), ["allocation_share"] = D(i, "allocation_share"),
            ["allocation_scope"] = I(i, "entrance_id") > 0 ? "Влез" : "Цела зграда", ["fund_kind"] = S(i, "fund_kind"), ["legal_basis"] = LegalBasis,
            ["decision_reference"] = S(i, "decision_reference"), ["evidence_required"] = I(i, "expense_document_id") > 0 ? 1 : 0,
            ["expense_document_id"] = I(i, "expense_document_id") > 0 ? I(i, "expense_document_id") : null,
            ["evidence_reference"] = S(i, "evidence_reference"), ["evidence_date"] = Dt(i, "document_date"), ["supplier_name"] = S(i, "supplier_name")
        }).ToList();
        var (uid, number) = Invoices.Create(r.Db, r.Database, "outgoing_invoices", "outgoing_invoice_items", header, items, r.Tx);
        r.Exec("INSERT INTO managed_object_invoice_audit (object_id, invoice_uid, action, snapshot_json, user_id, user_name, created_time) VALUES (@id, @uid, @action, @snapshot, @user, @name, NOW())",
            new
            {
                id = r.ObjectId, uid, action = earlier.Count > 0 ? "corrected" : "issued", user = r.Ctx.UserId, name = r.Ctx.DisplayName,
                snapshot = new JObject { ["ident"] = (string)header["ident"], ["number"] = number, ["period_from"] = Day(from), ["period_to"] = Day(to), ["total"] = preview["total_amount"] }.ToString(Formatting.None)
            });
        return uid;
    }

    /// <summary>Issues what the preview showed as new, if the preview is still the same (preview_hash).</summary>
    static JObject Issue(HousingRequest r)
    {
        var preview = Preview(r);
        if (!string.Equals(S(r.Data, "preview_hash"), S(preview, "preview_hash"), StringComparison.Ordinal))
            throw new CommandFailure("Пресметката е променета по прегледот. Прегледајте ја повторно пред издавање.");
        var (_, _, from, to) = Period(r.Data);
        var targets = Targets(r, 0, to).ToDictionary(t => t.UnitId);
        int issued = 0, skipped = 0;
        var uids = new JArray();
        foreach (var invoice in preview["invoices"].OfType<JObject>())
        {
            if (invoice.Value<int>("existing_uid") > 0 || invoice.Value<decimal>("total_amount") <= 0) { skipped++; continue; }
            uids.Add(IssueOne(r, invoice, targets[invoice.Value<int>("unit_id")], from, to, null));
            issued++;
        }
        Fund.Recompute(r.Db, r.ObjectId, r.Tx);
        return new JObject { ["issued_count"] = issued, ["skipped_count"] = skipped, ["uids"] = uids };
    }

    /// <summary>
    /// Cancels an issued invoice that has no payments: status cancelled with the reason, a storno
    /// number of its own, and an audit row. The unit's month can then be billed again.
    /// </summary>
    static JObject CancelCore(HousingRequest r, int uid, string reason)
    {
        if (string.IsNullOrWhiteSpace(reason)) throw new CommandFailure("Причината за сторнирање е задолжителна.");
        var invoice = r.One("SELECT * FROM outgoing_invoices WHERE uid = @uid AND subject_id = @id FOR UPDATE", new { uid, id = r.ObjectId })
            ?? throw new CommandFailure("Фактурата не постои во оваа зграда.");
        if (invoice.Value<string>("status") != "issued") throw new CommandFailure("Само издадена фактура може да се сторнира.");
        if (r.One("SELECT id FROM managed_object_payments WHERE uid = @uid AND COALESCE(archived,0) = 0 LIMIT 1", new { uid }) != null)
            throw new CommandFailure("Фактурата има прокнижени уплати. Прво сторнирајте ги уплатите.");
        var year = (Dt(invoice, "date") ?? DateTime.Today).Year;
        var name = $"outgoing_invoices_storno_{year}";
        r.Exec("INSERT INTO document_numbers (document_name, last_number) VALUES (@name, 1) ON DUPLICATE KEY UPDATE last_number = last_number + 1", new { name });
        var number = r.One("SELECT last_number FROM document_numbers WHERE document_name = @name", new { name }).Value<int>("last_number");
        r.Exec("UPDATE outgoing_invoices SET status = 'cancelled', cancellation_reason = @reason, archived_user_id = @user, archived_time = NOW() WHERE uid = @uid",
            new { uid, reason = reason.Trim(), user = r.Ctx.UserId });
        r.Exec("INSERT INTO managed_object_invoice_audit (object_id, invoice_uid, action, reason, snapshot_json, user_id, user_name, created_time) VALUES (@id, @uid, 'cancelled', @reason, @snapshot, @user, @name, NOW())",
            new { id = r.ObjectId, uid, reason = reason.Trim(), snapshot = new JObject { ["storno_number"] = number, ["invoice"] = invoice }.ToString(Formatting.None), user = r.Ctx.UserId, name = r.Ctx.DisplayName });
        Fund.Recompute(r.Db, r.ObjectId, r.Tx);
        return new JObject { ["number"] = number, ["original_uid"] = uid, ["original_number"] = invoice["number"] };
    }

    static JObject Cancel(HousingRequest r) => CancelCore(r, I(r.Data, "uid"), S(r.Data, "reason"));

    static JObject CancelInvoice(HousingRequest r) => CancelCore(r, I(r.Data, "invoice_uid"), S(r.Data, "reason"));

    static JArray AccountList(string snapshot)
    {
        try { return new JArray(JArray.Parse(snapshot ?? "[]").OfType<JObject>().Select(a => new JObject { ["bank"] = a["bank"], ["account"] = a["account"], ["iban"] = a["iban"] })); }
        catch (JsonException) { return new JArray(); }
    }

    /// <summary>Printable statements of the month's issued (and cancelled) invoices, or of one invoice.</summary>
    static JObject Statements(HousingRequest r)
    {
        var building = r.Building;
        var settings = Settings(r);
        var uid = I(r.Data, "invoice_uid");
        List<JObject> invoices;
        if (uid > 0)
            invoices = r.Query("SELECT * FROM outgoing_invoices WHERE uid = @uid AND subject_id = @id", new { uid, id = r.ObjectId });
        else
        {
            var (_, _, from, _) = Period(r.Data);
            invoices = r.Query(@"SELECT i.* FROM outgoing_invoices i LEFT JOIN managed_object_units u ON u.id = i.unit_id
                WHERE i.subject_id = @id AND i.period_from = @from AND i.status IN ('issued','cancelled') AND (@entrance = 0 OR u.entrance_id = @entrance)
                    AND (@resident = 0 OR i.client_id = @resident) ORDER BY u.id, i.number",
                new { id = r.ObjectId, from = from.Date, entrance = I(r.Data, "entrance_id"), resident = I(r.Data, "resident_id") });
        }
        var statements = new JArray();
        foreach (var invoice in invoices)
        {
            var unit = r.One("SELECT * FROM managed_object_units WHERE id = @id", new { id = invoice.Value<int?>("unit_id") ?? 0 });
            var corrected = invoice.Value<int?>("correction_of_uid") is int c ? r.One("SELECT number FROM outgoing_invoices WHERE uid = @c", new { c }) : null;
            var items = r.Query("SELECT * FROM outgoing_invoice_items WHERE uid = @uid AND COALESCE(archived,0) = 0 ORDER BY id", new { uid = invoice.Value<int>("uid") });
            var periodFrom = Dt(invoice, "period_from") ?? DateTime.Today;
            // The units a line was shared over: the building's active special units, or its
            // entrance's for a line scoped to the entrance.
            int Units(JObject item) => r.One("SELECT COUNT(*) AS n FROM managed_object_units WHERE object_id = @id AND status = 'active' AND legal_part_kind = 'special' AND (@entrance = 0 OR entrance_id = @entrance)",
                new { id = r.ObjectId, entrance = (item.Value<string>("allocation_scope") ?? "").StartsWith("Влез") ? unit?.Value<int?>("entrance_id") ?? 0 : 0 }).Value<int>("n");
            statements.Add(new JObject
            {
                ["uid"] = invoice["uid"], ["number"] = invoice["number"], ["status"] = invoice["status"], ["document_kind"] = invoice["document_kind"],
                ["correction_of_uid"] = invoice["correction_of_uid"], ["correction_of_number"] = corrected?["number"],
                ["cancellation_reason"] = invoice["cancellation_reason"],
                ["issuer_name"] = S(settings, "issuer_name"), ["issuer_address"] = S(settings, "issuer_address"), ["issuer_tax_number"] = S(settings, "issuer_tax_number"),
                ["building_name"] = building["name"],
                ["building_address"] = string.Join(" ", new[] { building.Value<string>("address"), building.Value<string>("number"), building.Value<string>("city") }.Where(x => !string.IsNullOrWhiteSpace(x))),
                ["unit_number"] = unit?["unit_number"], ["recipient_name"] = invoice["recipient_name"], ["debtor_name"] = invoice["debtor_name"],
                ["period_from"] = invoice["period_from"], ["period_to"] = invoice["period_to"], ["issue_date"] = invoice["date"], ["due_date"] = invoice["expire_date"],
                ["total_amount"] = invoice["total_amount"], ["paid_amount"] = invoice["paid_amount"],
                ["regular_fund_balance"] = invoice["regular_fund_balance"], ["reserve_fund_balance"] = invoice["reserve_fund_balance"], ["balance_date"] = invoice["period_to"],
                ["legal_basis"] = invoice["legal_basis"], ["payment_due_clause"] = S(settings, "payment_due_clause"),
                ["items"] = new JArray(items.Select(i => new JObject
                {
                    ["name"] = i["name"], ["fund_kind"] = i.Value<string>("fund_kind") == "reserve" || i.Value<int?>("article_id") == -1 ? "reserve" : "other",
                    ["document_number"] = i["evidence_reference"], ["document_date"] = i["evidence_date"], ["supplier_name"] = i["supplier_name"],
                    ["evidence_reference"] = i["evidence_reference"], ["decision_reference"] = i["decision_reference"], ["building_total"] = i["building_total"],
                    ["allocation_count"] = Units(i), ["allocation_method"] = i["allocation_method"], ["allocation_basis"] = i["allocation_basis"],
                    ["allocation_share"] = i["allocation_share"], ["amount"] = i.Value<decimal>("price_out") * i.Value<decimal>("quantity"),
                    ["reserve_rate"] = i.Value<int?>("article_id") == -1 ? D(settings, "reserve_rate") : null, ["minimum_rate"] = i.Value<int?>("article_id") == -1 ? 0m : null
                })),
                ["debts"] = Debts(r, invoice.Value<int?>("unit_id") ?? 0, periodFrom),
                ["regular_account_snapshot"] = AccountList(invoice.Value<string>("regular_account_snapshot")),
                ["reserve_account_snapshot"] = AccountList(invoice.Value<string>("reserve_account_snapshot"))
            });
        }
        return new JObject { ["invoices"] = statements };
    }

    // ---- entrance billing --------------------------------------------------------------------

    static string MonthKey(HousingRequest r, int entranceId, int year, int month)
        => $"velrimex.building.{r.ObjectId}.entrance.{entranceId}.month.{year:D4}{month:D2}.standard_map.";

    static string Setting(HousingRequest r, string key) => r.One("SELECT value FROM my_settings WHERE key0 = @key", new { key })?.Value<string>("value");

    static void PutSetting(HousingRequest r, string key, string value)
        => r.Exec("INSERT INTO my_settings (section, key0, value) VALUES ('velrimex.billing', @key, @value) ON DUPLICATE KEY UPDATE section = VALUES(section), value = VALUES(value)", new { key, value });

    /// <summary>
    /// The entrance's draft for the month, line by line as the billing view builds it: the
    /// enabled standard items (split by the entrance's method, or in full per unit), the entrance's
    /// one-off expense documents, a round-up line, then the personal allocations and
    /// missing_to_whole of each unit.
    /// </summary>
    static JObject BillingPreview(HousingRequest r)
    {
        var (year, month, from, to) = Period(r.Data);
        var entranceId = I(r.Data, "entrance_id");
        if (r.One("SELECT id FROM managed_object_entrances WHERE id = @entranceId AND object_id = @id", new { entranceId, id = r.ObjectId }) == null)
            throw new CommandFailure("Влезот не припаѓа на зградата.");
        var units = Targets(r, entranceId, to);
        if (units.Count == 0) throw new CommandFailure("Нема активни станови во влезот.");
        // The entrance's saved method, equal parts when none is saved (EntranceAllocationDefaults).
        var method = Setting(r, $"velrimex.building.{r.ObjectId}.entrance.{entranceId}.allocation_method") == "ownership_share" ? "ownership_share" : "per_unit";
        var basis = method == "ownership_share" ? Basis(units, "ownership_share") : Basis(units, "per_unit");
        if (basis.Values.Any(v => v <= 0)) throw new CommandFailure("Недостига удел или површина за распределба на трошоците.");
        var lines = units.ToDictionary(u => u.UnitId, _ => new List<JObject>());
        // A shared line carries its entrance total, the unit's basis and share and the method, as
        // the statements print them.
        void Add(string name, Dictionary<int, decimal> amounts, string lineMethod = null)
        {
            var total = amounts.Values.Sum();
            var weights = lineMethod == "per_unit" ? amounts.Keys.ToDictionary(k => k, _ => 1m) : basis;
            var sum = weights.Values.Sum();
            foreach (var (unitId, amount) in amounts)
                if (amount != 0) lines[unitId].Add(lineMethod == null ? new JObject { ["name"] = name, ["amount"] = amount }
                    : Item(name, amount, total, weights[unitId], sum == 0 ? 0 : weights[unitId] / sum, lineMethod, amounts.Count, "regular"));
        }
        var prefix = MonthKey(r, entranceId, year, month);
        // The month's expense documents of the building, as the billing view loads them.
        var monthDocuments = r.Query(@"SELECT * FROM managed_object_incoming_documents WHERE object_id = @id AND document_kind = 'expense' AND status = 'active'
                AND COALESCE(service_period_from, document_date) <= @to AND COALESCE(service_period_to, service_period_from, document_date) >= @from ORDER BY id",
            new { id = r.ObjectId, from = from.Date, to = to.Date });
        var monthStates = r.Query("SELECT key0, value FROM my_settings WHERE key0 LIKE @like ORDER BY id", new { like = prefix + "%" });
        var linkedDocuments = monthStates.Select(row => I(Body(row, "value"), "document_id")).Where(id => id > 0).ToHashSet();
        foreach (var row in monthStates)
        {
            var state = Body(row, "value");
            if (state.Value<bool?>("enabled") == false) continue;
            var map = r.One("SELECT m.*, i.name AS item_name FROM common_invoice_items_map m LEFT JOIN common_invoice_items i ON i.id = m.item_id WHERE m.id = @id AND m.object_id = @objectId",
                new { id = I(state, "map_id"), objectId = r.ObjectId });
            if (map == null) continue;
            var amount = Money(D(state, "amount"));
            var documented = r.One("SELECT is_documented FROM common_invoice_items WHERE id = @itemId", new { itemId = map.Value<int>("item_id") }) is { } catalogue && B(catalogue, "is_documented");
            if (I(state, "document_id") > 0)
                amount = r.One("SELECT total_amount FROM managed_object_incoming_documents WHERE id = @id AND status = 'active'", new { id = I(state, "document_id") })?.Value<decimal>("total_amount") ?? amount;
            else if (documented)
            {
                // A documented item without a linked document takes the month's only document of the item.
                var candidates = monthDocuments.Where(d => I(d, "standard_item_id") == map.Value<int>("item_id") && (I(d, "entrance_id") == 0 || I(d, "entrance_id") == entranceId)).ToList();
                if (candidates.Count == 1) amount = D(candidates[0], "total_amount");
            }
            var perUnit = !documented && Setting(r, $"velrimex.standard_item.{map.Value<int>("item_id")}.amount_scope") == "per_unit";
            Add(map.Value<string>("item_name") ?? map.Value<string>("name") ?? "Стандардна ставка", perUnit ? units.ToDictionary(u => u.UnitId, _ => amount) : Split(amount, basis), perUnit ? "per_unit" : method);
        }
        // One-off expenses: documents of the month not linked to a standard item, with an
        // allocation to the whole entrance (or building) for exactly the month; those of this
        // entrance when it has any, else the building-wide ones.
        var recurring = r.Query("SELECT item_id FROM common_invoice_items_map WHERE object_id = @id", new { id = r.ObjectId }).Select(m => m.Value<int>("item_id")).ToHashSet();
        bool OneOff(JObject d)
        {
            if (linkedDocuments.Contains(d.Value<int>("id"))) return false;
            var structured = Body(d, "structured_json");
            return (structured["items"] as JArray ?? new JArray()).OfType<JObject>().SelectMany(i => (i["allocations"] as JArray ?? new JArray()).OfType<JObject>())
                .Any(a => I(a, "unit_id") == 0 && (I(a, "entrance_id") == 0 || I(a, "entrance_id") == entranceId) && Dt(a, "period_from")?.Date == from && Dt(a, "period_to")?.Date == to
                    && (B(structured, "billing_one_off") || !recurring.Contains(I(a, "standard_item_id"))));
        }
        bool OfEntrance(JObject d) => I(d, "entrance_id") == entranceId || (d.Value<string>("included_entrance_ids") ?? "").Split(',', '[', ']', ' ').Contains(entranceId.ToString(CultureInfo.InvariantCulture));
        var oneOffs = monthDocuments.Where(OneOff).ToList();
        var own = oneOffs.Where(OfEntrance).ToList();
        foreach (var document in own.Count > 0 ? own : oneOffs.Where(d => I(d, "entrance_id") == 0))
            Add(string.IsNullOrWhiteSpace(document.Value<string>("description")) ? "Еднократен трошок" : document.Value<string>("description"), Split(document.Value<decimal>("total_amount"), basis), method);
        // What rounds each unit's shared lines up to a whole denar (0 when whole), as the view does.
        Add("Заокружување на цел денар нагоре", lines.ToDictionary(p => p.Key, p => { var sum = p.Value.Sum(l => l.Value<decimal>("amount")); return Math.Ceiling(sum) - sum; }));
        foreach (var document in r.Query("SELECT id, structured_json FROM managed_object_incoming_documents WHERE object_id = @id AND document_kind = 'expense' AND status = 'active' AND structured_json IS NOT NULL", new { id = r.ObjectId }))
            foreach (var item in (Body(document, "structured_json")["items"] as JArray ?? new JArray()).OfType<JObject>())
                foreach (var allocation in (item["allocations"] as JArray ?? new JArray()).OfType<JObject>())
                    if (lines.ContainsKey(I(allocation, "unit_id")) && Dt(allocation, "period_from")?.Date == from && Dt(allocation, "period_to")?.Date == to)
                        lines[I(allocation, "unit_id")].Add(new JObject { ["name"] = S(item, "name"), ["amount"] = D(allocation, "amount") });
        Add("Заокружување на личните ставки", units.ToDictionary(u => u.UnitId, u => D(u.Unit, "missing_to_whole")));
        var invoices = units.Select(u =>
        {
            var existing = Existing(r, u.UnitId, from);
            return new JObject
            {
                ["unit_id"] = u.UnitId, ["unit_number"] = u.UnitNumber, ["recipient_name"] = existing?.Value<string>("recipient_name") ?? u.RecipientName,
                ["total_amount"] = existing?.Value<decimal>("total_amount") ?? lines[u.UnitId].Sum(l => l.Value<decimal>("amount")),
                ["existing_uid"] = existing?.Value<int>("uid") ?? 0, ["items"] = new JArray(lines[u.UnitId])
            };
        }).ToList();
        return new JObject { ["preview_hash"] = Hash(invoices), ["invoices"] = new JArray(invoices) };
    }

    static JObject BillingIssue(HousingRequest r)
    {
        // Separate fund accounts and a valid invoice holder for every unit are required; the other
        // readiness gaps stay for correction.
        var blocking = Readiness(r)["checks"]!.OfType<JObject>()
            .Where(c => S(c, "code") is "bank_accounts" or "invoice_holders" && !c.Value<bool>("ready")).Select(c => S(c, "message")).ToList();
        if (blocking.Count > 0) throw new CommandFailure("Фактурите не се издадени: " + string.Join(" ", blocking));
        var preview = BillingPreview(r);
        if (!string.Equals(S(r.Data, "preview_hash"), S(preview, "preview_hash"), StringComparison.Ordinal))
            throw new CommandFailure("Пресметката е променета по прегледот. Прегледајте ја повторно пред издавање.");
        var (_, _, from, to) = Period(r.Data);
        var targets = Targets(r, I(r.Data, "entrance_id"), to).ToDictionary(t => t.UnitId);
        int issued = 0, skipped = 0;
        foreach (var invoice in preview["invoices"].OfType<JObject>())
        {
            if (invoice.Value<int>("existing_uid") > 0 || invoice.Value<decimal>("total_amount") <= 0) { skipped++; continue; }
            IssueOne(r, invoice, targets[invoice.Value<int>("unit_id")], from, to, "Влез " + I(r.Data, "entrance_id"));
            issued++;
        }
        Fund.Recompute(r.Db, r.ObjectId, r.Tx);
        return new JObject { ["issued_count"] = issued, ["skipped_count"] = skipped };
    }

    /// <summary>
    /// A standard item for the entrance and month: the building's map row for the item (made when
    /// missing) and its month state in my_settings.
    /// </summary>
    static JObject BillingStandardMap(HousingRequest r)
    {
        var (year, month, _, _) = Period(r.Data);
        var entranceId = I(r.Data, "entrance_id");
        var itemId = I(r.Data, "item_id");
        var item = r.One("SELECT * FROM common_invoice_items WHERE id = @itemId AND COALESCE(archived,0) = 0", new { itemId }) ?? throw new CommandFailure("Ставката не постои.");
        if (r.One("SELECT id FROM managed_object_entrances WHERE id = @entranceId AND object_id = @id", new { entranceId, id = r.ObjectId }) == null)
            throw new CommandFailure("Влезот не припаѓа на зградата.");
        var amount = D(r.Data, "amount");
        var tax = D(r.Data, "tax");
        if (amount < 0 || tax < 0 || tax > 100) throw new CommandFailure("Невалиден износ или ДДВ.");
        var map = r.One("SELECT * FROM common_invoice_items_map WHERE object_id = @id AND item_id = @itemId ORDER BY id LIMIT 1", new { id = r.ObjectId, itemId });
        var mapId = map?.Value<int>("id") ?? (int)r.Insert("INSERT INTO common_invoice_items_map (object_id, item_id, name, price, tax, account, allocation_method, fund_kind) VALUES (@id, @itemId, @name, @amount, @tax, @account, 'ownership_share', 'regular')",
            new { id = r.ObjectId, itemId, name = item.Value<string>("name"), amount, tax, account = item.Value<string>("account") });
        var key = MonthKey(r, entranceId, year, month) + mapId;
        var state = Body(new JObject { ["v"] = Setting(r, key) }, "v");
        state["map_id"] = mapId; state["item_id"] = itemId; state["amount"] = amount; state["tax"] = tax; state["enabled"] = true;
        PutSetting(r, key, state.ToString(Formatting.None));
        return new JObject { ["map_id"] = mapId, ["key"] = key, ["state"] = state };
    }

    /// <summary>Links (or with 0 unlinks) the expense document of a standard item for the month, if the link is still the one the client saw.</summary>
    static JObject BillingStandardDocument(HousingRequest r)
    {
        var (year, month, _, _) = Period(r.Data);
        var mapId = I(r.Data, "map_id");
        if (r.One("SELECT id FROM common_invoice_items_map WHERE id = @mapId AND object_id = @id", new { mapId, id = r.ObjectId }) == null)
            throw new CommandFailure("Ставката не припаѓа на зградата.");
        var key = MonthKey(r, I(r.Data, "entrance_id"), year, month) + mapId;
        var state = Body(new JObject { ["v"] = Setting(r, key) }, "v");
        if (I(state, "document_id") != I(r.Data, "expected_document_id"))
            throw new CommandFailure("Документот на ставката е променет во меѓувреме. Освежете ја пресметката.");
        var documentId = I(r.Data, "document_id");
        if (documentId > 0 && r.One("SELECT id FROM managed_object_incoming_documents WHERE id = @documentId AND object_id = @id AND document_kind = 'expense' AND status = 'active'", new { documentId, id = r.ObjectId }) == null)
            throw new CommandFailure("Документот не е активен расходен документ на зградата.");
        state["map_id"] = mapId;
        state["document_id"] = documentId;
        if (state["enabled"] == null) state["enabled"] = true;
        PutSetting(r, key, state.ToString(Formatting.None));
        return new JObject { ["map_id"] = mapId, ["document_id"] = documentId };
    }
}
