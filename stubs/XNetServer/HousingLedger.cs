// Stand-in for the remote XNet command server: housing ledger (owners' payments, fund payouts and
// their reversals) and the financial report, computed from the building's rows.
using Newtonsoft.Json.Linq;

namespace XNetServer;

public static partial class Housing
{
    static JObject Ledger(HousingRequest r) => new()
    {
        ["payments"] = Arr(r.Query("SELECT * FROM managed_object_payments WHERE object_id = @id ORDER BY date DESC, id DESC", new { id = r.ObjectId })),
        ["payouts"] = Arr(r.Query("SELECT * FROM managed_object_fund_payouts WHERE object_id = @id ORDER BY date DESC, id DESC", new { id = r.ObjectId }))
    };

    static (DateTime Date, decimal Amount, string Reference) Transaction(HousingRequest r)
    {
        var date = Dt(r.Data, "date") ?? throw new CommandFailure("Внесете датум.");
        var amount = Money(D(r.Data, "amount"));
        if (amount <= 0) throw new CommandFailure("Износот мора да биде поголем од нула.");
        var reference = (S(r.Data, "reference") ?? "").Trim();
        if (reference.Length == 0) throw new CommandFailure("Внесете банкарска референца.");
        return (date, amount, reference);
    }

    /// <summary>An owner's payment of one of the building's invoices into the chosen fund account.</summary>
    static JObject Payment(HousingRequest r)
    {
        var (date, amount, reference) = Transaction(r);
        var uid = I(r.Data, "invoice_uid");
        if (uid <= 0) throw new CommandFailure("Изберете фактура за уплатата.");
        var invoice = r.One("SELECT * FROM outgoing_invoices WHERE uid = @uid AND subject_id = @id FOR UPDATE", new { uid, id = r.ObjectId })
            ?? throw new CommandFailure("Фактурата не припаѓа на зградата.");
        if (invoice.Value<string>("status") != "issued") throw new CommandFailure("Уплата може да се заведе само на издадена фактура.");
        if (r.One("SELECT id FROM managed_object_payments WHERE object_id = @id AND payment_reference = @reference AND COALESCE(archived,0) = 0", new { id = r.ObjectId, reference }) != null)
            throw new CommandFailure("Веќе постои уплата со истата банкарска референца.");
        var fundKind = S(r.Data, "fund_kind") == "reserve" ? "reserve" : "regular";
        var statement = I(r.Data, "statement_number");
        var id = Fund.Pay(r.Db, invoice, date, amount, statement > 0 ? statement : null, date, reference, S(r.Data, "note"), fundKind, r.Tx);
        return new JObject { ["payment_id"] = id, ["invoice_uid"] = uid };
    }

    /// <summary>
    /// A payout from the regular or reserve fund, not more than the fund holds; a reserve payout
    /// needs its statutory purpose and an accepted decision or final maintenance plan.
    /// </summary>
    static JObject Payout(HousingRequest r)
    {
        var (date, amount, reference) = Transaction(r);
        var fundKind = S(r.Data, "fund_kind") == "reserve" ? "reserve" : "regular";
        var decision = I(r.Data, "decision_id");
        var plan = I(r.Data, "plan_id");
        if (fundKind == "reserve")
        {
            if (string.IsNullOrWhiteSpace(S(r.Data, "reserve_purpose"))) throw new CommandFailure("Изберете законска намена на резервниот фонд.");
            var accepted = decision > 0 && r.One("SELECT id FROM managed_object_governance WHERE id = @decision AND object_id = @id AND kind = 'decision' AND status = 'final'", new { decision, id = r.ObjectId }) != null
                || plan > 0 && r.One("SELECT id FROM housing_records WHERE id = @plan AND object_id = @id AND kind = 'maintenance_plan' AND status = 'final'", new { plan, id = r.ObjectId }) != null;
            if (!accepted) throw new CommandFailure("Исплата од резервниот фонд бара усвоена одлука или потврден план за одржување.");
        }
        Fund.Recompute(r.Db, r.ObjectId, r.Tx);
        var building = r.Building;
        var available = building.Value<decimal>(fundKind == "reserve" ? "reserve_fund" : "regular_fund");
        if (amount > available) throw new CommandFailure($"Во фондот има {available:0.00} MKD, помалку од исплатата {amount:0.00} MKD.");
        var documentId = I(r.Data, "document_id");
        if (documentId > 0 && r.One("SELECT id FROM managed_object_incoming_documents WHERE id = @documentId AND object_id = @id", new { documentId, id = r.ObjectId }) == null)
            throw new CommandFailure("Влезниот документ не припаѓа на зградата.");
        var purpose = string.Join(" · ", new[] { S(r.Data, "purpose"), S(r.Data, "reserve_purpose"), S(r.Data, "legal_evidence") }.Where(x => !string.IsNullOrWhiteSpace(x)));
        var id = r.Insert(@"INSERT INTO managed_object_fund_payouts (object_id, date, document_number, purpose, fund_kind, amount, note, source_document_id, decision_id, archived, user_id, user_name)
            VALUES (@id, @date, @reference, @purpose, @fundKind, @amount, @note, @documentId, @decision, 0, @user, @name)", new Dictionary<string, object>
        {
            ["id"] = r.ObjectId, ["date"] = date.Date, ["reference"] = reference, ["purpose"] = purpose, ["fundKind"] = fundKind, ["amount"] = amount,
            ["note"] = S(r.Data, "note"), ["documentId"] = documentId > 0 ? documentId : null, ["decision"] = decision > 0 ? decision : plan > 0 ? plan : null,
            ["user"] = r.Ctx.UserId, ["name"] = r.Ctx.DisplayName
        });
        Fund.Recompute(r.Db, r.ObjectId, r.Tx);
        return new JObject { ["payout_id"] = id };
    }

    static JObject ReversePayment(HousingRequest r)
    {
        var reason = S(r.Data, "reason");
        if (string.IsNullOrWhiteSpace(reason)) throw new CommandFailure("Внесете причина за сторнирање.");
        var payment = r.One("SELECT * FROM managed_object_payments WHERE id = @paymentId AND object_id = @id AND COALESCE(archived,0) = 0 FOR UPDATE", new { paymentId = I(r.Data, "id"), id = r.ObjectId })
            ?? throw new CommandFailure("Уплатата не постои или е веќе сторнирана.");
        r.Exec("UPDATE managed_object_payments SET archived = 1, note = CONCAT(COALESCE(note,''), @note) WHERE id = @id", new { id = payment.Value<int>("id"), note = " [сторно: " + reason.Trim() + "]" });
        if (payment.Value<int?>("uid") is int uid and > 0) Fund.Settle(r.Db, uid, r.Tx);
        Fund.Recompute(r.Db, r.ObjectId, r.Tx);
        return new JObject { ["reversed_id"] = payment["id"] };
    }

    static JObject ReversePayout(HousingRequest r)
    {
        var reason = S(r.Data, "reason");
        if (string.IsNullOrWhiteSpace(reason)) throw new CommandFailure("Внесете причина за сторнирање.");
        var payout = r.One("SELECT * FROM managed_object_fund_payouts WHERE id = @payoutId AND object_id = @id AND COALESCE(archived,0) = 0 FOR UPDATE", new { payoutId = I(r.Data, "id"), id = r.ObjectId })
            ?? throw new CommandFailure("Исплатата не постои или е веќе сторнирана.");
        r.Exec("UPDATE managed_object_fund_payouts SET archived = 1, note = CONCAT(COALESCE(note,''), @note) WHERE id = @id", new { id = payout.Value<int>("id"), note = " [сторно: " + reason.Trim() + "]" });
        Fund.Recompute(r.Db, r.ObjectId, r.Tx);
        return new JObject { ["reversed_id"] = payout["id"] };
    }

    /// <summary>
    /// The building's report for a period: fund balances, monthly totals, obligations and overdue
    /// ones (reconciling with the invoices and the payments), documents, payments, payouts and the
    /// collection register.
    /// </summary>
    static JObject Report(HousingRequest r)
    {
        var from = (Dt(r.Data, "from") ?? new DateTime(DateTime.Today.Year, 1, 1)).Date;
        var to = (Dt(r.Data, "to") ?? DateTime.Today).Date;
        if (to < from) throw new CommandFailure("Крајот на периодот е пред почетокот.");
        var settings = Settings(r);
        var id = r.ObjectId;
        decimal Sum(string sql, object args) => r.One(sql, args)?.Value<decimal?>("s") ?? 0m;
        var balances = new JArray();
        foreach (var fund in new[] { "regular", "reserve" })
        {
            var paidColumn = fund == "reserve" ? "reserve_fund_amount" : "regular_fund_amount + manager_amount + other_amount";
            var payoutFilter = fund == "reserve" ? "fund_kind = 'reserve'" : "fund_kind <> 'reserve'";
            var received = $"SELECT COALESCE(SUM({paidColumn}),0) AS s FROM managed_object_payments WHERE object_id = @id AND COALESCE(archived,0) = 0 AND ";
            var paid = $"SELECT COALESCE(SUM(amount),0) AS s FROM managed_object_fund_payouts WHERE object_id = @id AND COALESCE(archived,0) = 0 AND {payoutFilter} AND ";
            var opening = Sum(received + "date < @from", new { id, from }) - Sum(paid + "date < @from", new { id, from });
            var inReceived = Sum(received + "date BETWEEN @from AND @to", new { id, from, to });
            var inPaid = Sum(paid + "date BETWEEN @from AND @to", new { id, from, to });
            balances.Add(new JObject { ["fund"] = fund, ["opening"] = opening, ["received"] = inReceived, ["paid"] = inPaid, ["closing"] = opening + inReceived - inPaid });
        }
        var monthly = new JArray();
        for (var month = new DateTime(from.Year, from.Month, 1); month <= to; month = month.AddMonths(1))
        {
            var start = month < from ? from : month;
            var end = month.AddMonths(1).AddDays(-1) > to ? to : month.AddMonths(1).AddDays(-1);
            monthly.Add(new JObject
            {
                ["month"] = month.ToString("yyyy-MM"),
                ["charged"] = Sum("SELECT COALESCE(SUM(total_amount),0) AS s FROM outgoing_invoices WHERE subject_id = @id AND status = 'issued' AND date BETWEEN @start AND @end", new { id, start, end }),
                ["received"] = Sum("SELECT COALESCE(SUM(amount),0) AS s FROM managed_object_payments WHERE object_id = @id AND COALESCE(archived,0) = 0 AND date BETWEEN @start AND @end", new { id, start, end }),
                ["paid"] = Sum("SELECT COALESCE(SUM(amount),0) AS s FROM managed_object_fund_payouts WHERE object_id = @id AND COALESCE(archived,0) = 0 AND date BETWEEN @start AND @end", new { id, start, end })
            });
        }
        var obligations = r.Query(@"SELECT i.uid AS invoice_uid, i.unit_id, i.number, i.debtor_name AS debtor, i.period_from, i.period_to, i.expire_date, i.total_amount AS charged,
                COALESCE((SELECT SUM(p.amount) FROM managed_object_payments p WHERE p.uid = i.uid AND COALESCE(p.archived,0) = 0 AND p.date <= @to), 0) AS received
            FROM outgoing_invoices i WHERE i.subject_id = @id AND i.status = 'issued' AND i.date <= @to ORDER BY i.period_from, i.number", new { id, to });
        foreach (var o in obligations) o["outstanding"] = o.Value<decimal>("charged") - o.Value<decimal>("received");
        var overdue = obligations.Where(o => o.Value<decimal>("outstanding") > 0 && Dt(o, "expire_date") < to)
            .Select(o => new JObject { ["number"] = o["number"], ["debtor"] = o["debtor"], ["period_from"] = o["period_from"], ["period_to"] = o["period_to"], ["outstanding"] = o["outstanding"] });
        var collection = new JArray();
        foreach (var record in r.Query("SELECT * FROM housing_records WHERE object_id = @id AND kind = 'collection' AND status <> 'archived' ORDER BY id", new { id }))
        {
            var body = Body(record);
            var invoice = I(body, "invoice_uid") > 0 ? r.One("SELECT * FROM outgoing_invoices WHERE uid = @uid", new { uid = I(body, "invoice_uid") }) : null;
            var unitId = I(body, "unit_id") > 0 ? I(body, "unit_id") : invoice?.Value<int?>("unit_id") ?? 0;
            collection.Add(new JObject
            {
                ["date"] = body["date"], ["number"] = body["number"] ?? invoice?["number"],
                ["unit_number"] = r.One("SELECT unit_number FROM managed_object_units WHERE id = @unitId", new { unitId })?["unit_number"],
                ["debtor"] = invoice?["debtor_name"], ["amount"] = body["amount"] ?? invoice?["total_amount"], ["period_from"] = invoice?["period_from"],
                ["period_to"] = invoice?["period_to"], ["stage"] = body["stage"],
                ["contacts"] = Arr(r.Query("SELECT name, surname, phone, email FROM managed_object_unit_parties WHERE unit_id = @unitId AND status = 'active' AND role = 'owner' ORDER BY id", new { unitId }))
            });
        }
        return new JObject
        {
            ["from"] = Day(from), ["to"] = Day(to), ["object_id"] = id, ["legal_basis"] = "Закон за домување, членови 33 и 42–45",
            ["issuer_name"] = S(settings, "issuer_name"), ["issuer_address"] = S(settings, "issuer_address"), ["issuer_tax_number"] = S(settings, "issuer_tax_number"),
            ["fund_balances"] = balances, ["monthly_totals"] = monthly, ["obligations"] = Arr(obligations), ["overdue"] = Arr(overdue),
            ["managed_object_incoming_documents"] = Arr(r.Query(@"SELECT d.document_number, s.name AS supplier_name, d.document_date, d.due_date, d.description, d.total_amount, d.tax_amount, d.attachment_reference
                FROM managed_object_incoming_documents d LEFT JOIN managed_object_suppliers s ON s.id = d.supplier_id
                WHERE d.object_id = @id AND d.status = 'active' AND d.document_date BETWEEN @from AND @to ORDER BY d.document_date, d.id", new { id, from, to })),
            ["managed_object_payments"] = Arr(r.Query("SELECT * FROM managed_object_payments WHERE object_id = @id AND date BETWEEN @from AND @to ORDER BY date, id", new { id, from, to })),
            ["managed_object_fund_payouts"] = Arr(r.Query("SELECT * FROM managed_object_fund_payouts WHERE object_id = @id AND date BETWEEN @from AND @to ORDER BY date, id", new { id, from, to })),
            ["collection_register"] = collection,
            ["outgoing_invoices"] = Arr(r.Query("SELECT * FROM outgoing_invoices WHERE subject_id = @id AND date BETWEEN @from AND @to ORDER BY date, number", new { id, from, to })),
            ["contracts_and_decisions"] = Arr(r.Query("SELECT id, kind, status, version, body_json FROM managed_object_governance WHERE object_id = @id ORDER BY id", new { id })),
            ["plans_and_evidence"] = Arr(r.Query("SELECT id, kind, status, version, body_json FROM housing_records WHERE object_id = @id ORDER BY id", new { id })),
            ["unit_register"] = Arr(r.Query("SELECT * FROM managed_object_units WHERE object_id = @id ORDER BY id", new { id })),
            ["audit"] = Arr(r.Query("SELECT * FROM managed_object_invoice_audit WHERE object_id = @id AND created_time BETWEEN @from AND DATE_ADD(@to, INTERVAL 1 DAY) ORDER BY id", new { id, from, to }))
        };
    }
}
