/*
 * Answers structured JSON queries about the buildings of the connected company and prepares and
 * commits invoice payments and cancellations. ContextAsync must run first: it loads a portfolio
 * snapshot, fills the building map and returns the context the caller works from. ExecuteAsync
 * validates a query against that snapshot and either computes a read-only report from live
 * invoices, ledgers and yearly reports, or hands prepare_ operations to PrepareAsync, which
 * returns a RootyPending with a fingerprint of the invoice and its payments. CommitAsync re-checks
 * that fingerprint before sending. ReconcileAsync inspects current records when a sent operation's
 * outcome is unknown. Until that pending is completed, no further operation can be prepared.
 */
using System.Globalization;
using System.Security.Cryptography;
using System.Text.RegularExpressions;
using BrileTra.Infrastructure;
using BrileTra.Models;
using Newtonsoft.Json.Linq;
using root;

namespace BrileTra.Services;

/// <summary>
/// Holds per-conversation state (snapshot, building map, last query, receipts, uncertain pending),
/// so each instance serves one connection and one sequence of calls.
/// </summary>
internal sealed class RootyOperationExecutor
{
    /// <summary>
    /// Every server read and write goes through this gateway, together with the connection passed
    /// to each call.
    /// </summary>
    private readonly RootGateway _gateway;
    /// <summary>
    /// Null until ContextAsync runs. ExecuteAsync refuses to work without it, and ResolveUnits and
    /// FinancialRowsAsync dereference it with ! on that basis.
    /// </summary>
    private BuildingAuditSnapshot? _snapshot;
    /// <summary>
    /// A clone of the last query that completed without throwing. ContextAsync echoes it back and
    /// ResetConversation clears it.
    /// </summary>
    private JObject? _lastQuery;
    /// <summary>
    /// Keyed by building id and rebuilt on every ContextAsync. Building() treats it as the set of
    /// buildings that belong to the active company.
    /// </summary>
    private readonly Dictionary<int, Managed_Object> _buildings;
    /// <summary>
    /// Cleared at the start of each ExecuteAsync and filled by FinancialRowsAsync, one batch per
    /// building. Only unit_ledger reads it.
    /// </summary>
    private readonly List<RootyReceipt> _receipts;
    private User_Connection connection;
    private LocalizationService localization;
    /// <summary>
    /// Ordinal, so matching is case-sensitive: a query with "Building_id" or any key not listed is
    /// rejected as a whole.
    /// </summary>
    private static readonly HashSet<string> AllowedKeys = new(System.StringComparer.Ordinal)
    {
        "operation", "building_id", "entrance_id", "unit_number", "invoice_number", "period", "cutoff",
        "group_by", "fund", "threshold", "payment_state", "overdue_only", "view", "amount",
        "transaction_date", "statement_number", "reference", "reason"
    };
    /// <summary>
    /// The last pending that was sent. It stays set after a successful commit (Completed true) and
    /// after any failure other than InvalidOperationException (Sent true, Completed false). In that
    /// second state PrepareAsync refuses new work until ReconcileAsync marks it completed.
    /// </summary>
    private RootyPending? _uncertain;

    /// <summary>
    /// The gateway and collections are created here. The building map stays empty until
    /// ContextAsync fills it.
    /// </summary>
    public RootyOperationExecutor(User_Connection connection, LocalizationService localization)
    {
        this.connection = connection;
        this.localization = localization;
        _gateway = new RootGateway();
        _buildings = new Dictionary<int, Managed_Object>();
        _receipts = new List<RootyReceipt>();
    }

    /// <summary>
    /// Executes a prepared payment or cancellation once, only if the invoice and its payments still
    /// match the fingerprint taken when the preview was built.
    /// </summary>
    internal async Task<string> CommitAsync(RootyPending pending, CancellationToken ct)
    {
        // A pending that was already sent may have reached the server, so it is never resent here.
        // Its outcome has to go through ReconcileAsync.
        Require(!pending.Completed && !pending.Sent, "Постапката е завршена или исходот се проверува. Не создавајте дупликат.",
            "The operation is completed or its outcome needs reconciliation. Do not duplicate it.");
        // Called only to validate: it throws when the building is not in the current company's
        // map.
        Building(pending.BuildingId);
        // Re-reads the invoice header by uid and all of its ledger payments, archived ones
        // included. This matches the set PrepareAsync fingerprinted, so any edit, new receipt or
        // archive since the preview produces a different fingerprint and blocks the commit.
        int uid = RootyFinance.Id(pending.Payload, "invoice_uid");
        var headers = await _gateway.ReadRowsAsync(connection, "outgoing_invoices", $"subject_id={pending.BuildingId} and uid={uid}", "", "", ct);
        var ledger = await _gateway.HousingAsync(connection, "ledger", pending.BuildingId, null, ct);
        Require(headers.Count == 1 && RootyFinance.Fingerprint(headers[0], RootyFinance.Rows(ledger, "payments").Where(p => RootyFinance.Id(p, "uid") == uid)) == pending.Fingerprint,
            "Фактурата или уплатите се изменети. Побарајте нов преглед пред потврда.", "Invoice or receipts have changed. Request a fresh preview before confirmation.");
        // Marked as sent and recorded before the call. If the call fails in a way not caught
        // below, the operation counts as possibly executed rather than safe to retry.
        pending.Sent = true;
        _uncertain = pending;
        // Only InvalidOperationException rolls the markers back, so the same pending can be
        // committed again. Cancellation or other exceptions propagate with Sent still true.
        try { await _gateway.HousingAsync(connection, pending.Action, pending.BuildingId, pending.Payload, ct); }
        catch (InvalidOperationException) { pending.Sent = false; _uncertain = null; throw; }
        // Completed is set only after the gateway call returns normally.
        pending.Completed = true;
        return T("Серверот потврди успешно извршување.", "The server confirmed successful execution.");
    }
    /// <summary>
    /// Decides from current records whether a sent pending took effect, without sending anything
    /// again.
    /// </summary>
    internal async Task<string> ReconcileAsync(RootyPending pending, CancellationToken ct)
    {
        int uid = RootyFinance.Id(pending.Payload, "invoice_uid");
        // For a payment, exactly one active payment row must match uid, reference, amount, date
        // and statement id. Its fund split must also add up to the amount. For a reserve payment
        // of 1500.00, reserve_fund_amount must be 1500.00; for a regular one, regular + manager +
        // other must total 1500.00. With zero or two matches, Completed is left unchanged.
        if (pending.Action == "payment")
        {
            var ledger = await _gateway.HousingAsync(connection, "ledger", pending.BuildingId, null, ct);
            if (RootyFinance.Rows(ledger, "payments").Where(p => RootyFinance.Id(p, "uid") == uid && RootyFinance.Id(p, "archived") == 0
                && RootyFinance.Text(p, "payment_reference") == RootyFinance.Text(pending.Payload, "reference")
                && RootyFinance.Num(p, "amount") == RootyFinance.Num(pending.Payload, "amount") && RootyFinance.Date(p, "date") == RootyFinance.Date(pending.Payload, "date")
                && RootyFinance.Id(p, "bank_statement_id") == RootyFinance.Id(pending.Payload, "statement_number")
                && (RootyFinance.Text(pending.Payload, "fund_kind") == "reserve" ? RootyFinance.Num(p, "reserve_fund_amount") : RootyFinance.Num(p, "regular_fund_amount") + RootyFinance.Num(p, "manager_amount") + RootyFinance.Num(p, "other_amount"))
                    == RootyFinance.Num(pending.Payload, "amount")).Count() == 1) pending.Completed = true;
        }
        else
        {
            // A cancellation counts as done when the single invoice with this uid is cancelled
            // with the same reason text. Unlike the payment branch, this branch assigns Completed
            // either way.
            var matches = await _gateway.ReadRowsAsync(connection, "outgoing_invoices", $"subject_id={pending.BuildingId} and uid={uid}", "", "", ct);
            pending.Completed = matches.Count == 1 && RootyFinance.Text(matches[0], "status") == "cancelled"
                && RootyFinance.Text(matches[0], "cancellation_reason") == RootyFinance.Text(pending.Payload, "reason");
        }
        // The negative message warns against blind retries, because the unconfirmed operation may
        // still have been applied.
        return pending.Completed ? T("Записот е потврден во тековната евиденција.", "The record is confirmed in the current ledger.")
            : T("Извршувањето не е потврдено. Не повторувајте слепо; проверете ја фактурата и изводот.", "Execution is not confirmed. Do not retry blindly; check the invoice and statement.");
    }

    /// <summary>
    /// Every user-facing text is given in Macedonian and English, and the localization service
    /// picks one.
    /// </summary>
    private string T(string mk, string en) => localization.Translate(mk, en);

    /// <summary>
    /// Every validation failure in this class surfaces as InvalidOperationException with a
    /// localized message. That is the same exception type CommitAsync's catch uses to undo the sent
    /// markers.
    /// </summary>
    private void Require(bool condition, string mk, string en)
    {
        if (!condition) throw new InvalidOperationException(T(mk, en));
    }

    /// <summary>
    /// Building id 0 is passed for the whole-portfolio snapshot. _snapshot is replaced before the
    /// map is rebuilt from its building rows.
    /// </summary>
    internal async Task<JObject> ContextAsync(CancellationToken ct)
    {
        var portfolio = await _gateway.HousingAsync(connection, "portfolio_snapshot", 0, null, ct);
        _snapshot = new BuildingAuditSnapshot(portfolio, connection.Database);
        // Cleared first so buildings of a previously active company disappear. Dictionary.Add
        // throws if the snapshot lists the same building id twice.
        _buildings.Clear();
        foreach (JObject row in _snapshot.Buildings)
        {
            var building = new Managed_Object { ID = RootyFinance.Id(row, "id"), Name = RootyFinance.Text(row, "name"), Address = RootyFinance.Text(row, "address"), Number = RootyFinance.Text(row, "number"), City = RootyFinance.Text(row, "city"), Country = RootyFinance.Text(row, "country"), Parent_Connection = connection };
            _buildings.Add(building.ID, building);
        }
        // Only active entrances are listed per building. lastQuery is deep-cloned so the caller
        // cannot alter the stored copy.
        return new JObject
        {
            ["catalogVersion"] = 4,
            ["today"] = System.DateTime.Today.ToString("yyyy-MM-dd"),
            ["company"] = connection.Short_Name,
            ["buildings"] = new JArray(_buildings.Values.Select(b => new JObject
            {
                ["id"] = b.ID,
                ["name"] = b.Name,
                ["address"] = b.Address,
                ["entrances"] = new JArray(_snapshot.Rows("managed_object_entrances", b.ID).Where(BuildingAuditSnapshot.Active).Select(e => new JObject { ["id"] = RootyFinance.Id(e, "id"), ["code"] = RootyFinance.Text(e, "code") }))
            })),
            ["lastQuery"] = _lastQuery?.DeepClone()
        };
    }

    /// <summary>
    /// Only forgets the last query. The snapshot, building map and any uncertain pending are kept.
    /// </summary>
    internal void ResetConversation() => _lastQuery = null;
    /// <summary>
    /// Also used purely as a guard. Id 0, an id from another company, or any id before ContextAsync
    /// has run all throw the same localized error.
    /// </summary>
    internal Managed_Object Building(int id)
    {
        if (!_buildings.TryGetValue(id, out var building)) throw new InvalidOperationException(T("Изберете зграда од активната фирма.", "Choose a building in the active company."));
        return building;
    }
    /// <summary>
    /// Validates the query shape and parameter combinations, dispatches on operation, appends a
    /// scope footer, stores the query and writes a local audit entry. Any failed Require throws
    /// before _lastQuery changes.
    /// </summary>
    internal async Task<RootyResult> ExecuteAsync(JObject q, CancellationToken ct)
    {
        // Each identifier must be a JSON integer or null. A quoted "5" fails here instead of being
        // coerced later.
        Require(q.Properties().All(p => AllowedKeys.Contains(p.Name)), "Недозволен параметар.", "Unsupported parameter.");
        Require(new[] { "building_id", "entrance_id", "invoice_number", "statement_number" }.All(k => q[k] is null || q[k]!.Type is JTokenType.Integer or JTokenType.Null),
            "Идентификаторите мора да бидат цели броеви.", "Identifiers must be integers.");
        // Amounts may be integers or floats; strings are rejected.
        Require(new[] { "threshold", "amount" }.All(k => q[k] is null || q[k]!.Type is JTokenType.Integer or JTokenType.Float or JTokenType.Null),
            "Износите мора да бидат броеви.", "Amounts must be numbers.");
        Require(q["overdue_only"] is null || q["overdue_only"]!.Type == JTokenType.Boolean, "Невалиден услов за доспевање.", "Invalid overdue filter.");
        // Checked after the shape checks, so a malformed query is reported as such even before
        // ContextAsync has run.
        Require(_snapshot is not null, "Освежете ја активната фирма.", "Refresh the active company.");
        string operation = RootyFinance.Text(q, "operation");
        // Receipts from a previous query are dropped so unit_ledger only sees receipts loaded
        // during this call.
        _receipts.Clear();
        Require(new[] { "roster_counts", "debtors", "monthly_unpaid", "unit_ledger", "collections", "fund_balance", "missing_holders", "list_buildings", "open_view", "prepare_issue", "prepare_payment", "prepare_cancel" }.Contains(operation), "Недозволена операција.", "Unsupported operation.");
        string cutoff = RootyFinance.Text(q, "cutoff");
        // Only an empty cutoff or today's date in yyyy-MM-dd passes; any other cutoff is refused.
        Require(cutoff.Length == 0 || cutoff == DateTime.Today.ToString("yyyy-MM-dd"), "Историска состојба на стар пресечен датум сè уште не е достапна. Може да се избере стар месец, со состојба на уплатите денес.",
            "Historical cutoff reconstruction is not available yet. You can select an earlier billing month with payment status as of today.");
        DateTime? period = null;
        // A valid period parses to the first day of that month. An input for March becomes the 1st
        // of March.
        if (RootyFinance.Text(q, "period").Length > 0)
        {
            Require(DateTime.TryParseExact(RootyFinance.Text(q, "period"), "yyyy-MM", CultureInfo.InvariantCulture, DateTimeStyles.None, out var parsed), "Внесете месец во формат yyyy-MM.", "Enter a billing month as yyyy-MM.");
            period = parsed;
        }
        // Because periods start on the 1st, the current month passes (its 1st is not after today)
        // and any later month fails.
        Require(period is not { } d || d <= DateTime.Today, "Изберете тековен или претходен месец.", "Choose the current or an earlier month.");
        int bId = RootyFinance.Id(q, "building_id");
        int entrance = RootyFinance.Id(q, "entrance_id");
        // Building id 0 selects every building in the map. A nonzero id goes through Building(),
        // which throws for unknown ids.
        var selected = bId == 0 ? _buildings.Keys.ToList() : [Building(bId).ID];
        // An entrance filter needs an explicit building and must name an active entrance of that
        // building.
        if (entrance > 0) Require(bId > 0 && _snapshot.Rows("managed_object_entrances", bId).Any(e => RootyFinance.Id(e, "id") == entrance && BuildingAuditSnapshot.Active(e)), "Влезот не припаѓа на избраната зграда.", "The entrance does not belong to the selected building.");
        // The result keeps its own copy of the query.
        var result = new RootyResult { Query = (JObject)q.DeepClone() };
        // Empty fund and grouping default to "all" and "unit" before they are checked against the
        // allowed values.
        string fund = RootyFinance.Text(q, "fund"); if (fund.Length == 0) fund = "all";
        Require(new[] { "all", "regular", "reserve" }.Contains(fund), "Невалиден фонд.", "Invalid fund.");
        string grouping = RootyFinance.Text(q, "group_by"); if (grouping.Length == 0) grouping = "unit";
        Require(new[] { "unit", "holder", "invoice" }.Contains(grouping), "Невалидно групирање.", "Invalid grouping.");
        Require(RootyFinance.Num(q, "threshold") >= 0, "Прагот не смее да е негативен.", "Threshold cannot be negative.");
        // Fund balances exist per building only, so entrance, unit and month filters are refused
        // for fund_balance.
        Require(entrance == 0 || operation != "fund_balance", "Фондот се води за цела зграда; отстранете го филтерот за влез.", "Fund balances cover the building; remove the entrance filter.");
        Require(operation != "fund_balance" || RootyFinance.Text(q, "unit_number").Length == 0, "Фондот не е салдо на поединечен стан.", "A fund balance is not an individual unit balance.");
        Require(operation != "fund_balance" || period is null, "За салдо на фонд прашајте за тековната состојба без месечен филтер.", "For a fund balance ask for the current status without a billing-month filter.");
        // collections and unit_ledger report whole invoices, so a fund filter is refused for them.
        Require(operation is not ("collections" or "unit_ledger") || fund == "all", "Овој преглед е за цела фактура. За долг по фонд употребете должници.", "This view covers the entire invoice. Use debtors for fund-specific debt.");
        // Lists every building in the map, filters ignored, with one link per building.
        if (operation == "list_buildings")
        {
            result.Summary = string.Join("\n", _buildings.Values.Select(b => $"#{b.ID} · {b.Name} · {b.Address} {b.Number}"));
            foreach (var b in _buildings.Values) result.Links.Add((b.Name ?? "", new RootyLink("building", b.ID, 0, 0)));
        }
        else if (operation == "open_view")
        {
            Require(bId > 0, "Наведете зграда.", "Specify a building.");
            string view = RootyFinance.Text(q, "view");
            Require(new[] { "building", "units", "invoices", "fund", "billing", "reports", "settings", "readiness", "ledger" }.Contains(view), "Непознат приказ.", "Unknown view.");
            var units = ResolveUnits(bId, entrance, RootyFinance.Text(q, "unit_number"));
            result.Summary = T("Подготвена е врска до избраниот приказ.", "A link to the selected view is ready.");
            result.Links.Add((T("Отвори", "Open") + " · " + Building(bId).Name, new RootyLink(view, bId, units.Count == 1 ? RootyFinance.Id(units[0], "id") : 0, 0)));
        }
        else if (operation == "roster_counts")
        {
            Require(fund == "all" && RootyFinance.Num(q, "threshold") == 0
                && q.Value<bool?>("overdue_only") != true, "За долг употребете преглед на должници; ова броење е независно од фактурите и уплатите.",
                "Use debtors for debt filters; this roster count is independent of invoices and receipts.");
            // With a period, holders are checked on the month's last day: the 1st of February plus
            // one month minus one day is the last day of February. Without a period, today is
            // used.
            var asOf = period is null ? DateTime.Today : period.Value.AddMonths(1).AddDays(-1);
            // Inclusive validity check. A missing start or end bound counts as open.
            static bool Current(DateTime? a, DateTime? z, DateTime at) => (!a.HasValue || a.Value <= at) && (!z.HasValue || z.Value >= at);
            int total = 0;
            int unresolved = 0;
            var missingIdentity = new List<string>();
            int personsWithoutIdentity = 0;
            foreach (var id in selected)
            {
                foreach (var unit in _snapshot.Registry(id).Where(u => !u.IsArchived && u.LegalPartKind == "special"
                             && (entrance == 0 || u.EntranceID == entrance)
                             && (RootyFinance.Text(q, "unit_number").Length == 0
                                 || u.UnitNumber.Equals(RootyFinance.Text(q, "unit_number"), StringComparison.OrdinalIgnoreCase))))
                {
                    total++;
                    // A unit is resolved only when exactly one holder is current and that holder's
                    // party is current. The party must be an owner, or a tenant with a lease
                    // current on the same date. SingleOrDefault throws if two party entries share
                    // the id.
                    var holders = unit.InvoiceHolders.Where(h => Current(h.ValidFrom, h.ValidTo, asOf)).ToList();
                    var person = holders.Count == 1
                        ? unit.Parties.SingleOrDefault(p => p.ID == holders[0].PartyID && Current(p.ValidFrom, p.ValidTo, asOf))
                        : null;
                    if (person is null || (person.Role != "owner" && (person.Role != "tenant"
                            || !unit.Leases.Any(l => l.TenantPartyID == person.ID && Current(l.StartDate, l.EndDate, asOf)))))
                    {
                        unresolved++;
                        continue;
                    }
                    // Reads the raw party row for its legacy resident id. Single throws if that
                    // row is missing or duplicated in the snapshot.
                    var legacy = _snapshot.Rows("managed_object_unit_parties", id).Single(p => RootyFinance.Id(p, "id") == person.ID);
                    // An empty identity is counted separately. Non-empty identities are collected
                    // so the same person across several units is counted once.
                    string identity = RootyFinance.RecipientIdentity(person.PartyType, person.PersonalID, person.TaxNumber, RootyFinance.Id(legacy, "legacy_resident_id"));
                    if (identity.Length == 0) personsWithoutIdentity++;
                    else missingIdentity.Add(identity);
                    result.Rows.Add(new RootyRow(id, unit.ID, 0, Building(id).Name, unit.UnitNumber, person.DisplayName, "", 0,
                        asOf, 0, 0, 0, 0, false));
                }
            }
            // Example: identities A, B, A give distinct = 2 while Rows.Count = 3.
            int distinct = missingIdentity.Distinct(StringComparer.Ordinal).Count();
            result.Summary = $"{T("Активни посебни делови", "Active special units")}: {total}\n{T("Посебни делови со важечки примател на фактура", "Units with a valid invoice recipient")}: {result.Rows.Count}\n{T("Без единствен важечки примател", "Without a single valid recipient")}: {unresolved}";
            // When every resolved holder has an identity, the distinct recipient total leads the
            // summary. Otherwise the record count leads and the distinct figure covers only
            // identified holders.
            result.Summary = personsWithoutIdentity == 0
                ? $"{T("Вкупно приматели на фактури", "Total invoice recipients")}: {distinct}\n{result.Summary}"
                : $"{T("Носителски записи", "Invoice-holder records")}: {result.Rows.Count}\n{result.Summary}\n{T("Единствени приматели со препознатлив идентитет", "Distinct recipients with a known identity")}: {distinct}\n"
                    + T("За дел од записите недостига единствен идентитет, па вкупниот број единствени лица не може сигурно да се утврди.",
                        "Some records lack a unique identity, so a complete distinct-person count cannot be established.");
            result.Summary += $"\n{T("Важност на носителите на датум", "Holder validity date")}: {asOf:dd.MM.yyyy}\n" + T("Броењето ги опфаќа сите важечки приматели, без услов за долг или издадена фактура.", "Includes all valid recipients, without requiring debt or an issued invoice.");
        }
        else if (operation == "missing_holders")
        {
            var asOf = period is null ? DateTime.Today : period.Value.AddMonths(1).AddDays(-1);
            static bool Current(DateTime? from, DateTime? to, DateTime at) => (!from.HasValue || from.Value <= at) && (!to.HasValue || to.Value >= at);
            foreach (var id in selected)
            {
                foreach (var unit in _snapshot.Registry(id).Where(u => !u.IsArchived && u.LegalPartKind == "special"
                             && (entrance == 0 || u.EntranceID == entrance)
                             && (RootyFinance.Text(q, "unit_number").Length == 0
                                 || u.UnitNumber.Equals(RootyFinance.Text(q, "unit_number"), StringComparison.OrdinalIgnoreCase))))
                {
                    var holders = unit.InvoiceHolders.Where(h => Current(h.ValidFrom, h.ValidTo, asOf)).ToList();
                    var person = holders.Count == 1 ? unit.Parties.FirstOrDefault(p => p.ID == holders[0].PartyID && Current(p.ValidFrom, p.ValidTo, asOf)) : null;
                    if (person is null || (person.Role != "owner" && (person.Role != "tenant" || !unit.Leases.Any(l => l.TenantPartyID == person.ID && Current(l.StartDate, l.EndDate, asOf)))))
                        result.Rows.Add(new RootyRow(id, unit.ID, 0, Building(id).Name, unit.UnitNumber, T("Нема единствен важечки носител", "No single valid invoice holder"), "", 0,
                            asOf, 0, 0, 0, 0, false));
                }
            }
            result.Summary = $"{T("Станови без единствен важечки носител", "Units without a single valid invoice holder")}: {result.Rows.Count} · {asOf:dd.MM.yyyy}";
        }
        else if (operation.StartsWith("prepare_"))
            await PrepareAsync(q, result, period, ct);
        else
        {
            // monthly_unpaid needs a month. unit_ledger needs a building and a unit number, and
            // the entrance is resolved later if the number repeats.
            Require(operation != "monthly_unpaid" || period is not null, "За неплатен месец наведете месец и година.", "Specify a month and year.");
            Require(operation != "unit_ledger" || bId > 0 && RootyFinance.Text(q, "unit_number").Length > 0, "За картичка наведете зграда и број на стан, а ако се повторува и влез.",
                "For a unit ledger specify a building and unit number, and an entrance if needed.");
            var reports = new List<JObject>(); var rows = new List<RootyRow>();
            foreach (int id in selected)
            {
                // Buildings are processed one after another, and cancellation is checked before
                // each report request.
                ct.ThrowIfCancellationRequested();
                // The report spans the 1st of January of the current year up to today.
                var report = await _gateway.HousingAsync(connection, "report", id, new JObject { ["from"] = new DateTime(DateTime.Today.Year, 1, 1), ["to"] = DateTime.Today }, ct);
                // A report missing either array, or for another building, fails the whole query
                // rather than yielding a partial figure.
                Require(report["obligations"] is JArray && report["fund_balances"] is JArray && RootyFinance.Id(report, "object_id") == id,
                    "Нецелосен финансиски извештај. Нема да се прикаже приближен резултат.", "Incomplete financial report. An approximate result will not be shown.");
                // LegalBasis is overwritten per building, so the last selected building's text
                // remains.
                reports.Add(report); result.LegalBasis = RootyFinance.Text(report, "legal_basis");
                // Invoice rows are loaded only for operations that need them; fund_balance uses
                // the report alone.
                if (operation != "fund_balance") rows.AddRange(await FinancialRowsAsync(id, report, ct));
            }
            // One line per fund balance of each report, with its closing amount, filtered to the
            // requested fund, plus a ledger link per building.
            if (operation == "fund_balance")
            {
                var ids = reports.SelectMany(r => RootyFinance.Rows(r, "fund_balances")
                    .Where(f => fund == "all" || RootyFinance.Text(f, "fund") == fund)
                    .Select(f => $"{Building(RootyFinance.Id(r, "object_id")).Name} · {T(RootyFinance.Text(f, "fund") == "reserve" ? "Резервен" : "Редовен", RootyFinance.Text(f, "fund") == "reserve" ? "Reserve" : "Regular")}: {RootyFinance.Num(f, "closing"):N2} MKD")).ToList();
                result.Summary = string.Join("\n", ids);
                foreach (int id in selected) result.Links.Add((Building(id).Name, new RootyLink("ledger", id, 0, 0)));
            }
            else
            {
                // Unit ids come from the snapshot's raw unit rows, archived or not, under the
                // entrance/unit filters. unit_ledger needs exactly one, so a unit number that
                // repeats across entrances must be narrowed by entrance.
                var unitIds = selected.SelectMany(b => ResolveUnits(b, entrance, RootyFinance.Text(q, "unit_number"))).Select(u => RootyFinance.Id(u, "id")).ToHashSet();
                Require(operation != "unit_ledger" || unitIds.Count == 1, "Бројот на стан се повторува или не постои. Наведете го и влезот.", "The unit number is missing or ambiguous. Specify the entrance.");
                // Without entrance or unit filters, every row is kept, including legacy rows with
                // UnitId 0. With a filter, only rows of the resolved units remain. A period keeps
                // rows whose Period has the same year and month.
                rows = rows.Where(r => (entrance == 0 && RootyFinance.Text(q, "unit_number").Length == 0 || unitIds.Contains(r.UnitId))
                    && (period is null || r.Period.Year == period.Value.Year && r.Period.Month == period.Value.Month)).ToList();
                // Captured before the overdue filter so units count as invoiced for the month even
                // when their invoice is not overdue.
                var monthRows = rows;
                if (q.Value<bool?>("overdue_only") == true) rows = rows.Where(r => r.Overdue).ToList();
                // Unpaid/partial groups come from the possibly overdue-filtered rows. The
                // uninvoiced count covers active special units with no invoice row at all in the
                // month.
                if (operation == "monthly_unpaid")
                {
                    var exactUnitRows = monthRows.Where(r => r.UnitId > 0).GroupBy(r => (r.BuildingId, r.UnitId)).ToList();
                    var (unpaid, partial) = RootyFinance.Monthly(rows);
                    var invoiced = exactUnitRows.Select(g => g.Key.UnitId).ToHashSet();
                    int uninvoiced = selected.SelectMany(b => ResolveUnits(b, entrance, RootyFinance.Text(q, "unit_number")))
                        .Count(u => BuildingAuditSnapshot.Active(u) && RootyFinance.Text(u, "legal_part_kind") == "special" && !invoiced.Contains(RootyFinance.Id(u, "id")));
                    // Any payment_state other than "unpaid" or "partial", including empty, returns
                    // both sets.
                    var selectedGroups = RootyFinance.Text(q, "payment_state") switch { "unpaid" => unpaid, "partial" => partial, _ => unpaid.Concat(partial).ToList() };
                    result.Rows.AddRange(selectedGroups.SelectMany(g => g).OrderByDescending(r => r.Outstanding));
                    result.Summary = $"{T("Без уплата", "No payment")}: {unpaid.Count}\n{T("Делумно платени", "Partially paid")}: {partial.Count}\n{T("Активни делови без фактура за месецот", "Active units without an invoice for the month")}: {uninvoiced}";
                    // Thrown after the summary is built; the exception discards the whole result.
                    if (fund != "all") throw new InvalidOperationException(T("Месечната платеност се проверува за цела фактура. За долг по фонд употребете преглед на должници.", "Monthly payment status covers the whole invoice. Use debtors for fund-specific debt."));
                }
                else if (operation == "debtors")
                {
                    // Groups by unit, holder or invoice for the chosen fund. The summary describes
                    // the threshold as strictly above.
                    var groups = RootyFinance.Debtors(rows, grouping, fund, RootyFinance.Num(q, "threshold"));
                    // payment_state splits groups by total receipts: zero means unpaid, anything
                    // positive means partial.
                    if (RootyFinance.Text(q, "payment_state") == "unpaid") groups = groups.Where(g => g.Sum(r => r.Received) == 0).ToList();
                    if (RootyFinance.Text(q, "payment_state") == "partial") groups = groups.Where(g => g.Sum(r => r.Received) > 0).ToList();
                    result.Rows.AddRange(groups.SelectMany(g => g));
                    string label = grouping == "holder" ? T("Носители на фактура", "Invoice holders") : grouping == "invoice" ? T("Фактури", "Invoices") : T("Станови", "Units");
                    string scope = fund == "reserve" ? T("Резервен фонд", "Reserve fund") : fund == "regular" ? T("Редовен фонд", "Regular fund") : T("Сите фондови", "All funds");
                    result.Summary = $"{label}: {groups.Count}\n{T("Преостанат долг", "Outstanding debt")}: {result.Rows.Sum(r => RootyFinance.Amount(r, fund)):N2} MKD\n{T("Строго над", "Strictly above")}: {RootyFinance.Num(q, "threshold"):N2} MKD · {scope}";
                    // Holder grouping relies on the hashed identity, so rows with an empty
                    // identity and open debt are flagged in the summary.
                    if (grouping == "holder" && rows.Any(r => r.Identity.Length == 0 && RootyFinance.Amount(r, fund) > 0)) result.Summary += "\n" + T("Има записи без единствен идентитет: тие не се бројат како единствени лица. Користете групирање по стан или фактура за целосен опфат.", "Some records lack a unique identity and are excluded from the unique-person count. Group by unit or invoice for full coverage.");
                }
                else
                {
                    // collections and unit_ledger list rows newest period first and total charged,
                    // received and outstanding.
                    result.Rows.AddRange(rows.OrderByDescending(r => r.Period));
                    result.Summary = $"{T("Задолжено", "Charged")}: {rows.Sum(r => r.Charged):N2} MKD\n{T("Уплатено по избраните фактури", "Receipts allocated to selected invoices")}: {rows.Sum(r => r.Received):N2} MKD\n{T("Преостанато", "Outstanding")}: {rows.Sum(r => r.Outstanding):N2} MKD";
                    // Only receipts for invoices shown in the rows are attached, matched by
                    // building and invoice uid.
                    if (operation == "unit_ledger")
                        result.Receipts.AddRange(_receipts.Where(p => rows.Any(r => r.BuildingId == p.BuildingId && r.InvoiceUid == p.InvoiceUid)));
                }
                // Rows with UnitId 0 or below come from invoices without a linked unit.
                if (rows.Any(r => r.UnitId <= 0)) result.Summary += "\n" + T("Има стари фактури без поврзан стан. Тие се видливи по фактура, но не влегуваат во бројот на станови.", "Legacy invoices without a linked unit are available by invoice but excluded from unit counts.");
            }
        }
        // Appended to every result that reaches this point, prepare operations included. It
        // records company, scope, entrance, month and the time of evaluation.
        result.Summary += $"\n\n{T("Фирма", "Company")}: {connection.Short_Name}\n{T("Опфат", "Scope")}: {(bId == 0 ? T("Сите достапни згради", "All available buildings") : Building(bId).Name)} · {T("Влез", "Entrance")}: {(entrance == 0 ? T("Сите", "All") : entrance.ToString())}\n{T("Месец", "Month")}: {period?.ToString("MM/yyyy") ?? T("Сите", "All")}\n{T("Состојба според тековните записи", "Status from current records")}: {DateTime.Today:dd.MM.yyyy} · {DateTime.Now:HH:mm:ss}";
        // Stored only after success, so a rejected query leaves the previous lastQuery in the
        // context.
        _lastQuery = (JObject)q.DeepClone();
        // A failed audit write does not fail the query; it only adds a note to the summary.
        if (!await RootyOperationAudit.RecordAsync(connection, operation, result.Rows.Count))
            result.Summary += "\n" + T("Локалниот дневник не можеше да се запише.", "The local audit record could not be written.");
        return result;
    }
    /// <summary>
    /// Validates a financial proposal and fills result.Pending, except for prepare_issue, which
    /// only builds a billing link. Nothing is written to the server here.
    /// </summary>
    private async Task PrepareAsync(JObject q, RootyResult result, DateTime? period, CancellationToken ct)
    {
        // Blocks new proposals while a sent operation is unconfirmed. A pending that completed, or
        // one never sent, does not block.
        int b = RootyFinance.Id(q, "building_id"); Require(_uncertain is null || _uncertain.Completed, "Прво проверете го исходот на претходната финансиска постапка.", "Reconcile the previous financial operation before preparing another one.");
        Building(b);
        string op = RootyFinance.Text(q, "operation");
        // Issuing is left to the billing view. The link carries the entrance and the period
        // encoded as year×100+month, so a March period becomes year×100+3.
        if (op == "prepare_issue")
        {
            Require(period is not null && RootyFinance.Id(q, "entrance_id") > 0, "За серија наведете зграда, влез, месец и година.", "Specify building, entrance, month and year for an invoice series.");
            result.Summary = T("Подготвена е постапка за издавање. Во отвореното фактурирање се поставуваат месецот и влезот. Прегледајте ги износите и потврдете со „Креирај фактури“. Сè уште нема издадени документи.",
                "Invoice issuing is prepared. The billing view will select the requested month and entrance. Review amounts and confirm using Create invoices. No documents have been issued yet.");
            result.Links.Add((T("Прегледај и издај", "Review and issue"), new RootyLink("billing_selection", b, RootyFinance.Id(q, "entrance_id"), period.Value.Year * 100 + period.Value.Month)));
            return;
        }
        // Invoice numbers can repeat within a building, so the candidates are narrowed by unit
        // filters and by the month of period_from.
        int number = RootyFinance.Id(q, "invoice_number"); Require(number > 0, "Наведете број на фактура.", "Specify an invoice number.");
        var headers = await _gateway.ReadRowsAsync(connection, "outgoing_invoices", $"subject_id={b} and number={number}", "uid", "", ct);
        var units = ResolveUnits(b, RootyFinance.Id(q, "entrance_id"), RootyFinance.Text(q, "unit_number"));
        if (RootyFinance.Id(q, "entrance_id") > 0 || RootyFinance.Text(q, "unit_number").Length > 0) headers = headers.Where(h => units.Any(u => RootyFinance.Id(u, "id") == RootyFinance.Id(h, "unit_id"))).ToList();
        if (period is { } periodValue) headers = headers.Where(h => RootyFinance.Date(h, "period_from") is { } x && x.Year == periodValue.Year && x.Month == periodValue.Month)
            .ToList();
        // Exactly one invoice must remain that is neither cancelled nor archived by status or
        // flag. Otherwise the user has to add filters.
        var candidates = headers.Where(h => RootyFinance.Text(h, "status") is not ("cancelled" or "archived") && RootyFinance.Id(h, "archived") == 0).ToList();
        Require(candidates.Count == 1, "Нема единствена активна фактура. Дополнете зграда, влез, стан или месец.", "No single active invoice matches. Specify building, entrance, unit or month.");
        var header = candidates[0]; int uid = RootyFinance.Id(header, "uid");
        // All payments for the uid, archived ones included, feed the fingerprint. Only active ones
        // count toward the remaining debt.
        var ledger = await _gateway.HousingAsync(connection, "ledger", b, null, ct);
        var payments = RootyFinance.Rows(ledger, "payments").Where(p => RootyFinance.Id(p, "uid") == uid).ToList();
        var active = payments.Where(p => RootyFinance.Id(p, "archived") == 0).ToList();
        // Each preview gets a fresh request id. The payload travels in the pending to CommitAsync
        // and is compared by ReconcileAsync.
        var preview = new JObject { ["invoice_uid"] = uid, ["request_id"] = Guid.NewGuid().ToString() };
        string details = $"{Building(b).Name}\n{T("Фактура", "Invoice")}: #{number} · UID {uid}\n{T("Примател", "Recipient")}: {RootyFinance.Text(header, "recipient_name")}\n{T("Преостанат долг", "Outstanding debt")}: {RootyFinance.Debt(RootyFinance.Num(header, "total_amount"), active.Sum(p => RootyFinance.Num(p, "amount"))):N2} MKD";
        if (op == "prepare_payment")
        {
            var date = RootyFinance.Date(q, "transaction_date"); decimal amount = RootyFinance.Num(q, "amount"); string fund = RootyFinance.Text(q, "fund");
            // A payment needs a date no later than today, a positive amount equal to its own
            // RootyFinance.Money value, a statement number, a 1–200 character reference and a
            // regular or reserve fund. For example 12.345 fails the Money comparison and 12.34
            // passes.
            Require(date is not null && date <= DateTime.Today && amount > 0 && amount == RootyFinance.Money(amount) && RootyFinance.Id(q, "statement_number") > 0 && RootyFinance.Text(q, "reference").Length is > 0 and <= 200 && fund is "regular" or "reserve", "Уплатата бара износ со најмногу 2 децимали, реален датум, број на извод, банкарска референца и редовен или резервен фонд.", "A payment requires an amount with up to 2 decimal places, actual date, statement number, bank reference and regular or reserve fund.");
            // The amount may not exceed the invoice total minus active receipts. Paying exactly
            // the remainder is allowed.
            Require(amount <= RootyFinance.Debt(RootyFinance.Num(header, "total_amount"), active.Sum(p => RootyFinance.Num(p, "amount"))), "Износот го надминува преостанатиот долг.", "Amount exceeds outstanding debt.");
            // The reference must be unused by any active payment in the whole building ledger, not
            // just on this invoice.
            Require(!RootyFinance.Rows(ledger, "payments").Any(p => RootyFinance.Id(p, "archived") == 0 && RootyFinance.Text(p, "payment_reference") == RootyFinance.Text(q, "reference")), "Банкарската референца е веќе заведена.", "This bank reference is already recorded.");
            preview["date"] = date; preview["amount"] = amount; preview["fund_kind"] = fund; preview["reference"] = RootyFinance.Text(q, "reference"); preview["statement_number"] = RootyFinance.Id(q, "statement_number");
            details += $"\n{T("Нова уплата", "New receipt")}: {amount:N2} MKD · {date:dd.MM.yyyy} · {fund}\n{T("Извод", "Statement")}: {RootyFinance.Id(q, "statement_number")}\n{T("Референца", "Reference")}: {RootyFinance.Text(q, "reference")}";
        }
        else
        {
            // A cancellation reason must be 5 to 2000 characters. Invoices with active receipts or
            // a statement posting cannot be cancelled here.
            string reason = RootyFinance.Text(q, "reason"); Require(reason.Length is >= 5 and <= 2000, "Внесете причина за сторно со најмалку 5 знаци.", "Enter a cancellation reason with at least 5 characters.");
            Require(active.Count == 0 && RootyFinance.Id(header, "statement_id") <= 0, "Фактурата има уплати или книжење. Прво исправете ги во постојната финансиска постапка.", "The invoice has receipts or a posting. Correct them through the existing financial workflow first.");
            preview["reason"] = reason; details += $"\n{T("Причина за сторно", "Cancellation reason")}: {reason}";
        }
        result.Summary = T("Предлог за потврдување — сè уште не е извршено.", "Proposal for confirmation — not executed yet.") + "\n" + details;
        // The action name becomes the gateway operation in CommitAsync, and ReconcileAsync
        // branches on "payment". The fingerprint covers the header and the same uid payment set
        // CommitAsync re-reads.
        result.Pending = new RootyPending(op == "prepare_payment" ? "payment" : "cancel_invoice", b, preview, RootyFinance.Fingerprint(header, payments), details);
    }
    /// <summary>
    /// Filters raw unit rows without checking activity. Entrance 0 and an empty number mean no
    /// filter, and numbers compare case-insensitively.
    /// </summary>
    private List<JObject> ResolveUnits(int b, int entrance, string number) => _snapshot!.Rows("managed_object_units", b).Where(u => (entrance == 0 || RootyFinance.Id(u, "entrance_id") == entrance) && (number.Length == 0 || RootyFinance.Text(u, "unit_number").Equals(number, StringComparison.OrdinalIgnoreCase))).ToList();
    /// <summary>
    /// Builds one row per current, non-cancelled invoice of a building. It cross-checks headers,
    /// items, ledger payments and report obligations, and throws on any mismatch instead of
    /// returning partial figures. It also appends the building's receipts to _receipts.
    /// </summary>
    private async Task<List<RootyRow>> FinancialRowsAsync(int b, JObject report, CancellationToken ct)
    {
        var headers = await _gateway.ReadRowsAsync(connection, "outgoing_invoices", $"subject_id={b}", "uid", "", ct);
        var items = new List<JObject>();
        // Item reads are batched by at most 100 distinct positive uids per request.
        foreach (var ids in headers.Select(h => RootyFinance.Id(h, "uid")).Where(id => id > 0).Distinct().Chunk(100))
            items.AddRange(await _gateway.ReadRowsAsync(connection, "outgoing_invoice_items", RootyFinance.InvoiceItemFilter(ids), "uid,id", "", ct));
        var ledger = await _gateway.HousingAsync(connection, "ledger", b, null, ct);
        Require(ledger["payments"] is JArray, "Недостига евиденција на уплати.", "Payment ledger is missing.");
        // A payment with no date fails the <= test (a lifted comparison with null is false), so
        // the ! on Date never sees null.
        _receipts.AddRange(RootyFinance.Rows(ledger, "payments").Where(p => RootyFinance.Id(p, "archived") == 0 && RootyFinance.Date(p, "date") <= DateTime.Today)
            .Select(p => new RootyReceipt(b, RootyFinance.Id(p, "uid"), RootyFinance.Date(p, "date")!.Value, RootyFinance.Num(p, "amount"), RootyFinance.Text(p, "payment_reference"))));
        var result = new List<RootyRow>();
        // Invoices dated after today are skipped. An invoice without both date and period_from
        // also fails the comparison and is skipped.
        foreach (var h in headers.Where(h => RootyFinance.Text(h, "status") is not ("cancelled" or "archived") && RootyFinance.Id(h, "archived") == 0 && (RootyFinance.Date(h, "date") ?? RootyFinance.Date(h, "period_from")) <= DateTime.Today))
        {
            int uid = RootyFinance.Id(h, "uid");
            var payments = RootyFinance.Rows(ledger, "payments").Where(p => RootyFinance.Id(p, "uid") == uid && RootyFinance.Id(p, "archived") == 0 && RootyFinance.Date(p, "date") <= DateTime.Today).ToList();
            // SingleOrDefault throws if the report lists the same uid twice. Without a report
            // obligation, one is built from the header and its active payments, so the check below
            // holds for it.
            var obligation = RootyFinance.Rows(report, "obligations").SingleOrDefault(o => RootyFinance.Id(o, "invoice_uid") == uid) ?? new JObject
            {
                ["unit_id"] = h["unit_id"],
                ["number"] = h["number"],
                ["period_from"] = h["period_from"] ?? h["date"],
                ["charged"] = RootyFinance.Num(h, "total_amount"),
                ["received"] = payments.Sum(p => RootyFinance.Num(p, "amount")),
                ["outstanding"] = RootyFinance.Debt(RootyFinance.Num(h, "total_amount"), payments.Sum(p => RootyFinance.Num(p, "amount")))
            };
            // Received must match the ledger sum after rounding, and charged must match the header
            // total exactly. A difference means data changed between the separate reads.
            Require(RootyFinance.Money(payments.Sum(p => RootyFinance.Num(p, "amount"))) == RootyFinance.Money(RootyFinance.Num(obligation, "received"))
                && RootyFinance.Num(h, "total_amount") == RootyFinance.Num(obligation, "charged"), "Податоците се изменети додека се читаа. Освежете и повторете.", "Data changed during retrieval. Refresh and retry.");
            // A unit id of 0 or below marks a legacy invoice without a unit. Any positive unit id
            // must still exist in the snapshot.
            var unit = _snapshot!.Rows("managed_object_units", b).SingleOrDefault(u => RootyFinance.Id(u, "id") == RootyFinance.Id(obligation, "unit_id"));
            Require(RootyFinance.Id(obligation, "unit_id") <= 0 || unit is not null, "Структурата е изменета додека се читаа податоците. Освежете и повторете.", "The unit register changed during retrieval. Refresh and retry.");
            var party = _snapshot.Rows("managed_object_unit_parties", b).SingleOrDefault(p => RootyFinance.Id(p, "id") == RootyFinance.Id(h, "recipient_party_id"));
            // Companies are identified by tax number and others by personal id. A prefix with
            // nothing after it counts as no identity, and then a positive client id is used.
            string identity = party is null ? "" : RootyFinance.Text(party, "party_type") == "company"
                ? "tax:" + RootyFinance.Text(party, "tax_number") : "personal:" + RootyFinance.Text(party, "personal_id");
            if (identity is "tax:" or "personal:") identity = "";
            if (identity.Length == 0 && RootyFinance.Id(h, "client_id") > 0) identity = "resident:" + RootyFinance.Id(h, "client_id");
            // Only the SHA-256 hex of the identity string is kept. Equal inputs give equal hashes,
            // so holder grouping still works without exposing the raw number.
            if (identity.Length > 0) identity = Convert.ToHexString(SHA256.HashData(System.Text.Encoding.UTF8.GetBytes(identity)));
            // Item lines must add up to the header total after rounding: 2 × 750.00 + 1 × 300.00
            // must equal a 1800.00 total.
            Require(RootyFinance.Money(items.Where(i => RootyFinance.Id(i, "uid") == uid).Sum(i => RootyFinance.Num(i, "quantity") * RootyFinance.Num(i, "price_out")))
                == RootyFinance.Money(RootyFinance.Num(h, "total_amount")), "Ставките и вкупниот износ на фактурата не се усогласени. Прво проверете ја финансиската евиденција.",
                "Invoice items and header total do not reconcile. Check the financial ledger first.");
            // The reserve share of the charge is the sum of reserve-fund item lines. Together with
            // outstanding and the reserve amounts already paid, it feeds RootyFinance.ReserveDebt.
            decimal reserveCharged = items.Where(i => RootyFinance.Id(i, "uid") == uid && RootyFinance.Text(i, "fund_kind") == "reserve").Sum(i => RootyFinance.Num(i, "quantity") * RootyFinance.Num(i, "price_out"));
            decimal outstanding = RootyFinance.Num(obligation, "outstanding");
            // The row is overdue when the header's expire_date is today or earlier. A missing
            // period_from in the obligation falls back to today.
            result.Add(new(b, RootyFinance.Id(obligation, "unit_id"), uid, Building(b).Name, RootyFinance.Text(unit, "unit_number"), RootyFinance.Text(h, "recipient_name").Length > 0 ? RootyFinance.Text(h, "recipient_name") : RootyFinance.Text(obligation, "debtor"),
                identity, RootyFinance.Id(obligation, "number"), RootyFinance.Date(obligation, "period_from") ?? DateTime.Today, RootyFinance.Num(obligation, "charged"), RootyFinance.Num(obligation, "received"), outstanding,
                RootyFinance.ReserveDebt(outstanding, reserveCharged, payments.Sum(p => RootyFinance.Num(p, "reserve_fund_amount"))), RootyFinance.Date(h, "expire_date") is { } expire && expire <= DateTime.Today));
        }
        // Every obligation in the report must match a built row. An obligation whose invoice was
        // skipped above fails the whole query.
        Require(RootyFinance.Rows(report, "obligations").All(o => result.Any(r => r.InvoiceUid == RootyFinance.Id(o, "invoice_uid"))), "Извештајот и фактурите не се усогласени. Освежете.", "Report and invoices do not reconcile. Refresh.");
        return result;
    }
}
