using BrileTra.Pdf;
using BrileTra.Services;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using root;

namespace BrileTra.Infrastructure;

/// <summary>
/// Gateway calls of the building workspace (structure, registry, deficiencies, building window)
/// that the main file does not carry.
/// </summary>
public sealed partial class RootGateway
{
    /// <summary>A housing action over the whole company database (object 0), such as the portfolio snapshot.</summary>
    public Task<JObject> HousingAsync(User_Connection connection, string action)
        => HousingAsync(connection, action, 0);

    /// <summary>An invoice the building window created, with what its PDF was made from.</summary>
    public sealed record CreatedInvoice(int InvoiceUid, InvoicePdfInput Input);

    /// <summary>A posted invoice and the reversal (a copy with negated amounts) created with it.</summary>
    public sealed record PostedReversal(int PostedUid, int ReverseUid, int PostedNumber, int ReverseNumber);

    /// <summary>The building's cached cash (fund) balance, when it could be read.</summary>
    public sealed record CashBalance(CashBalanceStatus Status, decimal? Amount);

    private const string ActiveInvoices = "(archived is null or archived = 0) and (status is null or status not in ('cancelled','archived'))";

    /// <summary>What the building's active invoices up to the date charge in total.</summary>
    public async Task<decimal> ReadInvoicedAmountAsync(User_Connection connection, int buildingId, DateTime to, CancellationToken cancellationToken = default)
        => (await ReadRowsAsync(connection, "outgoing_invoices", $"subject_id = {buildingId} and date <= '{SqlDate(to)}' and {ActiveInvoices}", "", "", cancellationToken))
            .Sum(row => row.Value<decimal?>("total_amount") ?? 0m);

    /// <summary>The resident's active invoice of the month the date falls in, or null.</summary>
    public async Task<JObject?> FindInvoiceAsync(User_Connection connection, int buildingId, int residentId, DateTime date, CancellationToken cancellationToken = default)
    {
        var first = new DateTime(date.Year, date.Month, 1);
        var last = first.AddMonths(1).AddDays(-1);
        return (await ReadRowsAsync(connection, "outgoing_invoices",
            $"subject_id = {buildingId} and client_id = {residentId} and date >= '{SqlDate(first)}' and date <= '{SqlDate(last)}' and {ActiveInvoices}",
            "date desc, id desc", "1", cancellationToken)).FirstOrDefault();
    }

    /// <summary>
    /// What the resident owes before the date: active invoices dated earlier less the payments
    /// against them; one invoice (the one being replaced) can be left out.
    /// </summary>
    public async Task<decimal> ReadResidentBalanceAsync(User_Connection connection, int residentId, DateTime before, int? excludeUid, CancellationToken cancellationToken = default)
    {
        var invoices = await ReadRowsAsync(connection, "outgoing_invoices",
            $"client_id = {residentId} and date < '{SqlDate(before)}' and {ActiveInvoices}" + (excludeUid is > 0 ? $" and uid <> {excludeUid}" : ""), "", "", cancellationToken);
        var payments = await ReadRowsAsync(connection, "managed_object_payments",
            $"resident_id = {residentId} and date < '{SqlDate(before)}' and (archived is null or archived = 0)", "", "", cancellationToken);
        return invoices.Sum(row => row.Value<decimal?>("total_amount") ?? 0m) - payments.Sum(row => row.Value<decimal?>("amount") ?? 0m);
    }

    /// <summary>The resident's running invoice count in the building, the next one included.</summary>
    public async Task<int> ResidentInvoiceNumberForManagedObjectAsync(User_Connection connection, int residentId, int buildingId, CancellationToken cancellationToken = default)
        => (await ReadRowsAsync(connection, "outgoing_invoices", $"subject_id = {buildingId} and client_id = {residentId} and (archived is null or archived = 0)", "", "", cancellationToken)).Count + 1;

    /// <summary>Keeps the building's invoice archive folder and month folders in the company settings.</summary>
    public async Task UpdateInvoiceArchiveSettingsAsync(User_Connection connection, int buildingId, string? folder, IReadOnlyList<string> months, CancellationToken cancellationToken = default)
    {
        var key = $"velrimex.building.{buildingId}.invoice_archive";
        var value = new JObject { ["folder"] = folder, ["months"] = new JArray(months) }.ToString(Formatting.None);
        var existing = (await ReadRowsAsync(connection, "my_settings", $"key0 = '{key}'", "", "1", cancellationToken)).FirstOrDefault();
        var values = new Dictionary<string, object?> { ["section"] = "velrimex.building", ["key0"] = key, ["value"] = value };
        EnsureSuccess(existing is null
            ? await InsertAsync(connection, "my_settings", values, cancellationToken)
            : await UpdateAsync(connection, "my_settings", existing.Value<int>("id"), values, cancellationToken));
    }

    /// <summary>
    /// Records the invoice (header and items, still unnumbered) and writes its PDF to the
    /// snapshot's folder.
    /// </summary>
    public async Task<CreatedInvoice> CreateInvoiceAsync(User_Connection connection, InvoicePdfInput input, CancellationToken cancellationToken = default)
    {
        var last = (await ReadRowsAsync(connection, "outgoing_invoices", "", "uid desc", "1", cancellationToken)).FirstOrDefault();
        var uid = (last?.Value<int?>("uid") ?? 0) + 1;
        var path = input.ManagedObject.InvoicePdfPath ?? throw new InvalidOperationException("Недостига папка за PDF.");
        // The invoice belongs to the building the resident lives in.
        var buildingId = (await ReadRowsAsync(connection, "residents", $"id = {input.ResidentId}", "", "1", cancellationToken)).FirstOrDefault()?.Value<int?>("object_id");
        EnsureSuccess(await InsertAsync(connection, "outgoing_invoices", new Dictionary<string, object?>
        {
            ["uid"] = uid, ["number"] = input.InvoiceNumber > 0 ? input.InvoiceNumber : null, ["date"] = input.InvoiceDate,
            ["document_date"] = input.InvoiceDate, ["client_id"] = input.ResidentId, ["subject_id"] = buildingId,
            ["period_from"] = input.PeriodFrom, ["period_to"] = input.PeriodTo, ["status"] = "issued",
            ["total_amount"] = input.CurrentTotal, ["paid_amount"] = 0m, ["payment_status"] = "unpaid",
            ["issued_user_id"] = connection.User.ID, ["issued_time"] = DateTime.Now, ["pc_name"] = Environment.MachineName,
            ["pdf_file_path"] = path, ["pdf_generation_status"] = "pending"
        }, cancellationToken));
        foreach (var service in input.Services)
            EnsureSuccess(await InsertAsync(connection, "outgoing_invoice_items", new Dictionary<string, object?>
            {
                ["uid"] = uid, ["client_id"] = input.ResidentId, ["name"] = service.Name, ["date"] = input.InvoiceDate,
                ["quantity"] = service.Quantity, ["price_out"] = service.Price
            }, cancellationToken));
        InvoicePdfWriter.Write(input, path, input.ManagedObject.InvoiceTemplate == "consumption" ? InvoicePdfTemplate.ConsumptionTable : InvoicePdfTemplate.Standard);
        return new CreatedInvoice(uid, input);
    }

    /// <summary>Marks the invoice's PDF as generated and keeps where it lies and its SHA-256.</summary>
    public async Task RecordInvoiceGenerationAsync(User_Connection connection, int invoiceUid, string folder, string fileName, int number,
        bool isReplacement, string userName, string sha256, CancellationToken cancellationToken = default)
    {
        var invoice = (await ReadRowsAsync(connection, "outgoing_invoices", $"uid = {invoiceUid}", "", "1", cancellationToken)).FirstOrDefault()
                      ?? throw new InvalidOperationException("Фактурата не постои.");
        EnsureSuccess(await UpdateAsync(connection, "outgoing_invoices", invoice.Value<int>("id"), new Dictionary<string, object?>
        {
            ["pdf_file_path"] = Path.Combine(folder, fileName), ["pdf_generation_status"] = "generated"
        }, cancellationToken));
        EnsureSuccess(await InsertAsync(connection, "managed_object_invoice_audit", new Dictionary<string, object?>
        {
            ["object_id"] = invoice.Value<int?>("subject_id") ?? 0, ["invoice_uid"] = invoiceUid,
            ["action"] = isReplacement ? "pdf_replaced" : "pdf_generated",
            ["reason"] = $"{fileName} · SHA-256 {sha256}",
            ["snapshot_json"] = invoice.ToString(Formatting.None), ["user_id"] = connection.User.ID, ["user_name"] = userName, ["created_time"] = DateTime.Now
        }, cancellationToken));
    }

    /// <summary>Gives the active invoices without a number the next numbers, in date order.</summary>
    public async Task AssignInvoiceNumbersAsync(User_Connection connection, CancellationToken cancellationToken = default)
    {
        foreach (var invoice in await ReadRowsAsync(connection, "outgoing_invoices", "(number is null or number = 0) and (archived is null or archived = 0)", "date, id", "", cancellationToken))
        {
            var number = await GetNextNumberAsync(connection, "outgoing_invoices", 1, cancellationToken);
            EnsureSuccess(await UpdateAsync(connection, "outgoing_invoices", invoice.Value<int>("id"), new Dictionary<string, object?> { ["number"] = number }, cancellationToken));
        }
    }

    /// <summary>
    /// Removes an invoice from the building's list: a row of a protected table is archived (an
    /// invoice with payments is refused), any other row is deleted.
    /// </summary>
    public async Task DeleteRowAsync(User_Connection connection, string table, int id, CancellationToken cancellationToken = default)
    {
        if (!HardDeleteProtectedTables.Contains(table))
        {
            EnsureSuccess(await DeleteAsync(connection, table, id, cancellationToken));
            return;
        }
        if (table.Equals("outgoing_invoices", StringComparison.OrdinalIgnoreCase))
        {
            var invoice = (await ReadRowsAsync(connection, table, $"id = {id}", "", "1", cancellationToken)).FirstOrDefault()
                          ?? throw new InvalidOperationException("Фактурата повеќе не постои.");
            if ((await ReadRowsAsync(connection, "managed_object_payments", $"uid = {invoice.Value<int>("uid")} and (archived is null or archived = 0)", "", "1", cancellationToken)).Count > 0)
                throw new InvalidOperationException("Фактура со уплати не може да се брише. Прво раскнижете ги уплатите.");
        }
        EnsureSuccess(await UpdateAsync(connection, table, id, new Dictionary<string, object?>
        {
            ["archived"] = true, ["archived_user_id"] = connection.User.ID, ["archived_time"] = DateTime.Now
        }, cancellationToken));
    }

    /// <summary>The building's fund balance as the server keeps it (managed_objects.fund).</summary>
    public async Task<CashBalance> ReadCashBalanceAsync(User_Connection connection, int buildingId, CancellationToken cancellationToken = default)
    {
        try
        {
            await EnsureFundCacheAsync(connection, cancellationToken);
            var row = (await ReadRowsAsync(connection, "managed_objects", $"id = {buildingId}", "", "1", cancellationToken)).FirstOrDefault();
            return row?.Value<decimal?>("fund") is { } fund ? new CashBalance(CashBalanceStatus.Valid, fund) : new CashBalance(CashBalanceStatus.Unavailable, null);
        }
        catch (InvalidOperationException)
        {
            return new CashBalance(CashBalanceStatus.Unavailable, null);
        }
    }

    /// <summary>
    /// Posts the invoice (statement date today) and records its reversal: a copy of the header and
    /// items with negated amounts, posted the same day and pointing at the original.
    /// </summary>
    public async Task<PostedReversal> PostInvoiceWithReverseAsync(User_Connection connection, int invoiceId, string userName, CancellationToken cancellationToken = default)
    {
        var invoice = (await ReadRowsAsync(connection, "outgoing_invoices", $"id = {invoiceId}", "", "1", cancellationToken)).FirstOrDefault()
                      ?? throw new InvalidOperationException("Фактурата повеќе не постои.");
        var uid = invoice.Value<int>("uid");
        var items = await ReadRowsAsync(connection, "outgoing_invoice_items", $"uid = {uid} and (archived is null or archived = 0)", "id", "", cancellationToken);
        var last = (await ReadRowsAsync(connection, "outgoing_invoices", "", "uid desc", "1", cancellationToken)).FirstOrDefault();
        var reverseUid = (last?.Value<int?>("uid") ?? 0) + 1;
        var reverseNumber = await GetNextNumberAsync(connection, "outgoing_invoices", 1, cancellationToken);
        EnsureSuccess(await UpdateAsync(connection, "outgoing_invoices", invoiceId, new Dictionary<string, object?>
        {
            ["statement_date"] = DateTime.Today, ["status"] = "posted"
        }, cancellationToken));
        EnsureSuccess(await InsertAsync(connection, "outgoing_invoices", new Dictionary<string, object?>
        {
            ["uid"] = reverseUid, ["number"] = reverseNumber, ["date"] = DateTime.Today, ["document_date"] = DateTime.Today,
            ["client_id"] = invoice.Value<int?>("client_id"), ["subject_id"] = invoice.Value<int?>("subject_id"),
            ["unit_id"] = invoice.Value<int?>("unit_id"), ["period_from"] = invoice.Value<DateTime?>("period_from"),
            ["period_to"] = invoice.Value<DateTime?>("period_to"), ["status"] = "posted", ["document_kind"] = "reversal",
            ["correction_of_uid"] = uid, ["total_amount"] = -(invoice.Value<decimal?>("total_amount") ?? 0m),
            ["statement_date"] = DateTime.Today, ["issued_user_id"] = connection.User.ID, ["issued_time"] = DateTime.Now,
            ["pc_name"] = Environment.MachineName, ["note"] = userName
        }, cancellationToken));
        foreach (var item in items)
            EnsureSuccess(await InsertAsync(connection, "outgoing_invoice_items", new Dictionary<string, object?>
            {
                ["uid"] = reverseUid, ["client_id"] = item.Value<int?>("client_id"), ["name"] = item.Value<string>("name"), ["date"] = DateTime.Today,
                ["quantity"] = -(item.Value<decimal?>("quantity") ?? 0m), ["price_out"] = item.Value<decimal?>("price_out") ?? 0m
            }, cancellationToken));
        return new PostedReversal(uid, reverseUid, invoice.Value<int?>("number") ?? 0, reverseNumber);
    }

    /// <summary>Keeps in the building's unit audit that its balance moved and why.</summary>
    public async Task RecordBalanceRecalculationAuditAsync(User_Connection connection, int buildingId, string userName, string source,
        decimal before, decimal after, CancellationToken cancellationToken = default)
        => EnsureSuccess(await InsertAsync(connection, "managed_object_unit_audit", new Dictionary<string, object?>
        {
            ["object_id"] = buildingId, ["action"] = "balance_recalculation",
            ["snapshot_json"] = new JObject { ["source"] = source, ["before"] = before, ["after"] = after }.ToString(Formatting.None),
            ["user_id"] = connection.User.ID, ["user_name"] = userName, ["created_time"] = DateTime.Now
        }, cancellationToken));

    /// <summary>A withdrawal from the building's fund on the date (Fund(add_payout)).</summary>
    public async Task CreateFundPayoutAsync(User_Connection connection, Managed_Object building, DateTime date, decimal amount, string userName,
        CancellationToken cancellationToken = default)
        => EnsureSuccess(await AddFundPayoutAsync(connection, building.ID, date, "", "Исплата од фонд / Fund withdrawal", amount, "",
            connection.User.ID, userName, cancellationToken));
}

