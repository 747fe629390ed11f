/*
 * Forwards the app's account, table, fund, building-requirement and housing-invoice operations to
 * the shared XNet API client, and turns the replies into the app's models. Many methods build a
 * Data_In and send it through ExecuteAsync, which checks the connection, calls ExecuteRootAsync
 * and then throws via EnsureSuccess when the reply is not a success. A few account methods instead
 * return a failed Data_Out or Data_Out_Login carrying the XNetApiException message. The
 * registry-initialization cache and its semaphore are the only mutable state shared across calls.
 * Invoice generation resolves billable units and their holders, matches expense documents,
 * allocates amounts, sends all invoices in one batch, and then reads each one back to add period,
 * allocation, evidence and audit data.
 */
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using BrileTra.Models;
using BrileTra.Services;
using root;

namespace BrileTra.Infrastructure;

public sealed partial class RootGateway
{
    /// <summary>
    /// The single client that every request in this class goes through, whether directly or by way
    /// of ExecuteRootAsync.
    /// </summary>
    private readonly XNetApiClient _xnet = XNetApiClient.Shared;
    /// <summary>
    /// Lets only one caller at a time into EnsureBuildingRegistryAsync. Two concurrent callers for
    /// the same key therefore cannot both send ensure_registry, and the plain Dictionary below,
    /// which is not thread-safe, is never touched by two callers at once.
    /// </summary>
    private readonly SemaphoreSlim _registryInitializationLock = new(1, 1);
    /// <summary>
    /// Successful ensure_registry replies keyed by "userId:connectionId:database". Only successes
    /// are stored, because EnsureSuccess throws first. The ordinal comparer keeps keys that differ
    /// only in the case of the database name as separate entries.
    /// </summary>
    private readonly Dictionary<string, Data_Out> _initializedRegistries =
        new(StringComparer.Ordinal);
    /// <summary>
    /// Tables that DeleteAsync refuses to delete rows from. The comparer ignores case, so a name
    /// such as "Residents" is blocked as well. Only DeleteAsync consults this set.
    /// </summary>
    private static readonly HashSet<string> HardDeleteProtectedTables = new(
        new[] {
            "managed_objects","residents","outgoing_invoices","outgoing_invoice_items",
            "managed_object_payments","managed_object_fund_payouts","managed_object_entrances",
            "managed_object_floors","managed_object_units","managed_object_unit_details",
            "managed_object_unit_beneficiaries","managed_object_unit_parties",
            "managed_object_unit_invoice_holders","managed_object_unit_leases",
            "managed_object_unit_audit","managed_object_bank_accounts",
            "managed_object_invoice_audit","managed_object_suppliers","managed_object_articles",
            "managed_object_incoming_documents","managed_object_incoming_document_items",
            "managed_object_incoming_document_payments"
        }, StringComparer.OrdinalIgnoreCase);

    /// <summary>
    /// Sends a housing action for one building through the dedicated housing endpoint rather than
    /// the generic root request, and returns its Housing_Data object.
    /// </summary>
    public async Task<JObject> HousingAsync(User_Connection connection, string action,
        int buildingId, JObject? values = null, CancellationToken cancellationToken = default)
    {
        EnsureConnection(connection);
        // The caller's values are deep-cloned so that writing the three routing keys below never
        // changes the JObject the caller still holds.
        var payload = values == null ? new JObject() : (JObject)values.DeepClone();
        // These keys are set after the clone, so any Database, action or object_id keys already
        // present in values are overwritten.
        payload["Database"] = connection.Database; payload["action"] = action; payload["object_id"] = buildingId;
        var data = await _xnet.SendHousingAsync(connection.User, payload, cancellationToken);
        // A reply with no Success field counts as a failure. The server message is used when
        // present, and a local fallback text otherwise.
        if (!(data.Value<bool?>("Success") ?? false)) throw new InvalidOperationException(data.Value<string>("Message") ?? "Неуспешна постапка за домување.");
        // Returns an empty object when Housing_Data is missing or is not a JSON object, so callers
        // never receive null.
        return data["Housing_Data"] as JObject ?? new JObject();
    }

    /// <summary>
    /// Only XNetApiException is turned into a failed Data_Out_Login; any other exception propagates
    /// to the caller.
    /// </summary>
    public async Task<Data_Out_Login> LoginAsync(string username, string password, CancellationToken cancellationToken = default)
    {
        try
        {
            var data = await _xnet.LoginAsync(username, password, cancellationToken);
            // A successful call without a VelriMex profile still counts as a failed login. The
            // typed password is handed to CreateRootUser because later calls such as
            // ConfirmUserAsync and the catalog load send user.Password back to XNet.
            return data.Velrimex == null ? new Data_Out_Login { Success = false, Message = "XNet не врати VelriMex профил." }
                : new Data_Out_Login { Success = true, User = CreateRootUser(data.Velrimex, password) };
        }
        catch (XNetApiException ex) { return new Data_Out_Login { Success = false, Message = ex.Message }; }
    }

    public Task<Data_Out> CreateUserAsync(string name, string surname, string username, string password,
        string phone, string email, string languageId, CancellationToken cancellationToken = default)
        => CreateUserThroughListenerAsync(name, surname, username, password, phone, email, languageId, cancellationToken);

    /// <summary>
    /// Unlike the table operations, this method reports failure as a Data_Out with Success false
    /// instead of throwing.
    /// </summary>
    public async Task<Data_Out> ConfirmUserAsync(User user, string code, CancellationToken cancellationToken = default)
    {
        // The code is trimmed and upper-cased before it is sent, so input such as " ab12 " is sent
        // as "AB12".
        try { await _xnet.ConfirmEmailAsync(user.Username, user.Password, code.Trim().ToUpperInvariant(), cancellationToken);
            return new Data_Out { Success = true, Message = "Корисникот е потврден." }; }
        catch (XNetApiException ex) { return new Data_Out { Success = false, Message = ex.Message }; }
    }

    /// <summary>
    /// Goes through ExecuteRootAsync without EnsureSuccess, so a server failure comes back as
    /// Success false instead of an exception.
    /// </summary>
    public Task<Data_Out> UpdateUserAsync(User user, Update_User_Data update, CancellationToken cancellationToken = default)
        => ExecuteRootAsync(new Data_In(user, Operation_Type.Update_User) { Update_User_Data = update }, cancellationToken);

    /// <summary>
    /// Same failure handling as UpdateUserAsync: the result is returned unchecked.
    /// </summary>
    public Task<Data_Out> UpdateCompanyAsync(User user, Update_Company_Data update, CancellationToken cancellationToken = default)
        => ExecuteRootAsync(new Data_In(user, Operation_Type.Update_Company) { Update_Company_Data = update }, cancellationToken);

    public Task<Country_City_Data_Out> LoadCountryCatalogAsync(User user, string language, CancellationToken cancellationToken = default)
        => LoadCountryCatalogThroughListenerAsync(user, language, cancellationToken);

    public async Task<Data_Out> RegisterResidentialCompanyAsync(User user, New_Company_Data_In companyData, CancellationToken cancellationToken = default)
    {
        // Failures are returned as values here too, because ExecuteRootAsync catches
        // XNetApiException.
        Data_Out result = await ExecuteRootAsync(new Data_In(user, Operation_Type.New_Company) { New_Company_Data = companyData }, cancellationToken);
        // A null reply is replaced with a failure, so callers can always read Success.
        if (result?.Success != true) return result ?? new Data_Out { Success = false, Message = "The server returned no result." };
        // A reply that claims success but has a blank company GUID is turned into a failure, so
        // callers never continue with a company they cannot address.
        return string.IsNullOrWhiteSpace(result.New_Company_Result?.GUID) ? new Data_Out { Success = false, Message = "The company was created without a company GUID." } : result;
    }

    /// <summary>
    /// Wraps one query in a one-element batch and returns the rows of position 0 converted to T.
    /// </summary>
    public async Task<IReadOnlyList<T>> ReadTableAsync<T>(User_Connection connection, string table, string filter = "", string order = "", string limit = "", CancellationToken cancellationToken = default)
        => (await ReadTablesAsync(connection, new[] { new TableReadQuery(table, filter, order, limit) }, cancellationToken)).Rows<T>(0);

    /// <summary>
    /// Reads several tables in one Read request. The response must contain the same number of
    /// tables, in the same order and in the same database, as the queries, because TableReadBatch
    /// hands rows out by position.
    /// </summary>
    public async Task<TableReadBatch> ReadTablesAsync(User_Connection connection, IReadOnlyList<TableReadQuery> tables, CancellationToken cancellationToken = default)
    {
        // The connection check comes before the empty-list shortcut, so an invalid connection
        // throws even when nothing is requested.
        EnsureConnection(connection);
        // An empty query list returns an empty batch without contacting the server.
        if (tables.Count == 0) return new TableReadBatch(Array.Empty<JArray>());

        var result = await ExecuteRootAsync(new Data_In(connection.User, Operation_Type.Read)
        {
            Tables_To_Read = tables.Select(table => new Table_To_Read
            { Database_Name = connection.Database, Table_Name = table.Table, Filter = table.Filter, Order = table.Order, Limit = table.Limit }).ToList()
        }, cancellationToken);
        // Any failed reply becomes an InvalidOperationException carrying the server message.
        EnsureSuccess(result);
        // A null Tables_Data also lands here, since a null count never equals tables.Count.
        if (result.Tables_Data?.Count != tables.Count)
            throw new InvalidOperationException("XNet не ги врати сите побарани табели.");

        var values = new List<JArray>(tables.Count);
        for (var index = 0; index < tables.Count; index++)
        {
            var table = result.Tables_Data[index];
            // Tables are matched by position. The table name and database name are compared
            // without regard to case, so a reply that reorders the tables is rejected rather than
            // mapped to the wrong query.
            if (!string.Equals(table.Table_Name, tables[index].Table, StringComparison.OrdinalIgnoreCase) || !string.Equals(table.Database_Name, connection.Database, StringComparison.OrdinalIgnoreCase))
                throw new InvalidOperationException("XNet врати неочекувана табела во групното читање.");
            // Data may already be a JArray or may arrive as text that is parsed. Null data throws,
            // and text that is not a JSON array makes JArray.Parse throw.
            values.Add(table.Data as JArray ?? JArray.Parse(table.Data?.ToString() ?? throw new InvalidOperationException("XNet не врати податоци за побараната табела.")));
        }
        return new TableReadBatch(values);
    }

    /// <summary>
    /// The untyped form of ReadTableAsync, used throughout this class for the row-level queries.
    /// </summary>
    public Task<IReadOnlyList<JObject>> ReadRowsAsync(User_Connection connection, string table, string filter = "", string order = "", string limit = "", CancellationToken cancellationToken = default)
        => ReadTableAsync<JObject>(connection, table, filter, order, limit, cancellationToken);

    /// <summary>
    /// Values are converted to strings by ToPairs and SqlValue. ExecuteAsync throws on failure, so
    /// a returned result is always a success.
    /// </summary>
    public Task<Data_Out> InsertAsync(User_Connection connection, string table, IEnumerable<KeyValuePair<string, object?>> values, CancellationToken cancellationToken = default)
        => ExecuteAsync(connection, new Data_In(connection.User, Operation_Type.Insert) { Insert_Data = new Insert_Data { Database = connection.Database, Table = table, List = ToPairs(values) } }, cancellationToken);

    /// <summary>
    /// Updates the single row with this id in one table. The values go through the same string
    /// conversion as InsertAsync.
    /// </summary>
    public Task<Data_Out> UpdateAsync(User_Connection connection, string table, int id, IEnumerable<KeyValuePair<string, object?>> values, CancellationToken cancellationToken = default)
        => ExecuteAsync(connection, new Data_In(connection.User, Operation_Type.Update) { Update_Data = new Update_Data { Database = connection.Database, Tables = new() { table }, ID = id, Columns = ToPairs(values) } }, cancellationToken);

    public Task<Data_Out> DeleteAsync(User_Connection connection, string table, int id, CancellationToken cancellationToken = default)
    {
        // The protected check runs before any request is built, so a blocked table never reaches
        // the server.
        if (HardDeleteProtectedTables.Contains(table))
            throw new InvalidOperationException($"Physical deletion from the protected table '{table}' is blocked. Archive the record instead.");
        return ExecuteAsync(connection, new Data_In(connection.User, Operation_Type.Delete) { Delete_Data = new Delete_Data { Database = connection.Database, Tables = new() { table }, ID = id } }, cancellationToken);
    }

    /// <summary>
    /// Does not remove the invoice row. It sets the status to cancelled, stores the reason and who
    /// did it, and then writes an audit row that holds the invoice exactly as it was read before
    /// the change.
    /// </summary>
    public async Task<Data_Out> DeleteInvoiceAsync(User_Connection connection, int uid, string reason, CancellationToken cancellationToken = default)
    {
        // The reason is required before any read is made. It is stored trimmed in both the invoice
        // and the audit row.
        if (string.IsNullOrWhiteSpace(reason)) throw new InvalidOperationException("Причината за сторнирање е задолжителна.");
        // A row with a null status counts as not archived. Only one row is requested, and finding
        // none means the invoice is gone or already archived.
        var invoice = (await ReadRowsAsync(connection, "outgoing_invoices", $"uid = {uid} and (status is null or status <> 'archived')", "", "1", cancellationToken)).FirstOrDefault() ?? throw new InvalidOperationException("Фактурата повеќе не постои или е веќе архивирана.");
        // An invoice counts as posted when it has a statement_date or a statement_id of 0 or more.
        // A statement_id of 0 therefore counts as posted, and a null one does not. Payments are
        // looked up by the invoice uid.
        var isPosted = invoice.Value<DateTime?>("statement_date") is not null || invoice.Value<int?>("statement_id") is >= 0; var hasPayments = (await ReadRowsAsync(connection, "managed_object_payments", $"uid = {uid}", "", "1", cancellationToken)).Count > 0;
        if (isPosted || hasPayments) throw new InvalidOperationException("Прокнижена фактура не може да се архивира. Прво раскнижете го документот.");
        // A missing or non-positive id stops the operation before anything is written.
        var id = invoice.Value<int?>("id") ?? 0; if (id <= 0) throw new InvalidOperationException("Фактурата нема валиден идентификатор.");
        // DateTime.Now passes through SqlValue, which writes only the yyyy-MM-dd part, so the time
        // of day is not stored.
        var updateResult = await UpdateAsync(connection, "outgoing_invoices", id, new Dictionary<string, object?>
        { ["status"] = "cancelled", ["cancellation_reason"] = reason.Trim(), ["archived_user_id"] = connection.User.ID, ["archived_time"] = DateTime.Now }, cancellationToken);
        // The update runs first. If this insert throws, the cancellation is already stored without
        // its audit row. object_id falls back to 0 when the invoice has no subject_id.
        await InsertAsync(connection, "managed_object_invoice_audit", new Dictionary<string, object?> { ["object_id"] = invoice.Value<int?>("subject_id") ?? 0, ["invoice_uid"] = uid, ["action"] = "cancelled", ["reason"] = reason.Trim(), ["snapshot_json"] = invoice.ToString(Formatting.None), ["user_id"] = connection.User.ID, ["user_name"] = connection.User.Display_Name, ["created_time"] = DateTime.Now }, cancellationToken);
        // The audit insert result is not returned; its failure still surfaces as an exception from
        // ExecuteAsync.
        return updateResult;
    }

    /// <summary>
    /// One billable unit with its chosen invoice recipient and its owner-debtors. The debtor ids
    /// are comma-joined and the debtor names are joined with "; ".
    /// </summary>
    private sealed record HousingInvoiceTarget(int UnitId, int? EntranceId, string UnitNumber,
        decimal AreaM2, decimal OwnershipShare, Resident Recipient, int RecipientPartyId, string RecipientName,
        string DebtorPartyIds, string DebtorNames);

    /// <summary>
    /// Returns each recipient once, in the order of their first unit. A resident who holds the
    /// invoices for two units appears only once, because GroupBy keeps the first item of each ID
    /// group.
    /// </summary>
    public async Task<IReadOnlyList<Resident>> ResolveInvoiceRecipientsAsync(
        User_Connection connection, Managed_Object building, IReadOnlyList<Resident> residents,
        int? targetResidentId = null, CancellationToken cancellationToken = default)
        => (await ResolveInvoiceTargetsAsync(connection, building, residents, targetResidentId, cancellationToken))
            .Select(target => target.Recipient).GroupBy(item => item.ID).Select(group => group.First()).ToList();

    /// <summary>
    /// Builds one target per active special unit and checks the data needed to invoice it: a holder
    /// valid today, an active owner or tenant party, a lease for a tenant holder, a linked active
    /// resident account and at least one owner. Any unit that fails stops the whole building.
    /// </summary>
    private async Task<IReadOnlyList<HousingInvoiceTarget>> ResolveInvoiceTargetsAsync(
        User_Connection connection, Managed_Object building, IReadOnlyList<Resident> residents,
        int? targetResidentId = null, CancellationToken cancellationToken = default)
    {
        // The fund cache is ensured first. Its result is not read, but ExecuteAsync throws if the
        // action fails.
        await EnsureFundCacheAsync(connection, cancellationToken);
        // Resident accounts are usable only when they are not archived and belong to this
        // building.
        var activeResidents = residents.Where(item => !item.Archived && item.Object_ID == building.ID).ToList();
        // The sort order set here carries through to the results, and so decides the order of
        // invoices in GenerateInvoicesAsync.
        var billableUnits = (await ReadRowsAsync(connection, "managed_object_units",
            $"object_id = {building.ID} and status = 'active' and legal_part_kind = 'special'",
            "entrance, floor, unit_number, id", "", cancellationToken)).ToList();
        // With no special units there is nothing to allocate by area or share, so invoicing stops
        // here instead of falling back to a per-resident split.
        if (billableUnits.Count == 0) throw new InvalidOperationException(
            $"Фактурирањето е запрено: прво внесете ги сите активни посебни делови, сопственици, удели и носители на фактури. Не е дозволена старата поделба по број на станари (членови 15–17). ");
        // Invariant yyyy-MM-dd text, so the date filters below compare correctly as strings
        // whatever the machine culture is.
        var today = DateTime.Today.ToString("yyyy-MM-dd", System.Globalization.CultureInfo.InvariantCulture);
        // Holders must be active today. The order (unit_id, newest valid_from, highest id)
        // combined with GroupBy and First keeps one holder per unit: of two active holders with
        // past valid_from dates, the later date wins, and on equal dates the higher id wins. Rows
        // without a unit_id group under key 0.
        var holders = (await ReadRowsAsync(connection, "managed_object_unit_invoice_holders",
            $"object_id = {building.ID} and status = 'active' and (valid_from is null or valid_from <= '{today}') and (valid_to is null or valid_to >= '{today}')",
            "unit_id, valid_from desc, id desc", "", cancellationToken))
            .GroupBy(row => row.Value<int?>("unit_id") ?? 0).ToDictionary(group => group.Key, group => group.First());
        // A unit's label is its unit_number, else its id, else a dash, so the error can name every
        // unit that has no holder at once.
        var missing = billableUnits.Where(unit => !holders.ContainsKey(unit.Value<int?>("id") ?? 0))
            .Select(unit => unit.Value<string>("unit_number") ?? unit.Value<int?>("id")?.ToString(System.Globalization.CultureInfo.InvariantCulture) ?? "—").ToList();
        if (missing.Count > 0) throw new InvalidOperationException("Не е избран носител на фактури за: " + string.Join(", ", missing) + ".");
        // Active owners and tenants of all billable units, loaded in one query. They are filtered
        // per unit later to find each unit's debtors.
        var allParties = (await ReadRowsAsync(connection, "managed_object_unit_parties",
            $"unit_id in ({string.Join(",", billableUnits.Select(unit => unit.Value<int>("id")))}) and status = 'active' and role in ('owner','tenant')",
            "unit_id, role, is_primary desc, id", "", cancellationToken)).ToList();
        // The distinct positive party ids chosen as holders. Zero or missing ids are dropped here
        // and then fail the partyById lookup in the loop.
        var selectedPartyIds = holders.Values.Select(holder => holder.Value<int?>("party_id") ?? 0).Where(id => id > 0).Distinct().ToList();
        // Re-reads the holder parties with the same active owner-or-tenant condition. A holder
        // that points at an inactive party or another role is therefore absent from partyById.
        var partyRows = selectedPartyIds.Count == 0
            ? new List<JObject>()
            : (await ReadRowsAsync(connection, "managed_object_unit_parties",
                $"id in ({string.Join(",", selectedPartyIds)}) and status = 'active' and role in ('owner','tenant')",
                "id", "", cancellationToken)).ToList();
        var partyById = partyRows.ToDictionary(row => row.Value<int?>("id") ?? 0);
        // Only holders with the tenant role need a lease check; owner holders need none.
        var tenantPartyIds = partyRows.Where(row => string.Equals(row.Value<string>("role"),
            "tenant", StringComparison.OrdinalIgnoreCase)).Select(row => row.Value<int?>("id") ?? 0).Where(id => id > 0).ToList();
        // The set of tenant party ids that have an active lease covering today.
        var tenantWithLegalBasis = tenantPartyIds.Count == 0
            ? new HashSet<int>()
            : (await ReadRowsAsync(connection, "managed_object_unit_leases",
                $"tenant_party_id in ({string.Join(",", tenantPartyIds)}) and status = 'active' and (start_date is null or start_date <= '{today}') and (end_date is null or end_date >= '{today}')",
                "tenant_party_id, start_date desc, id desc", "", cancellationToken))
                .Select(row => row.Value<int?>("tenant_party_id") ?? 0).ToHashSet();
        var results = new List<HousingInvoiceTarget>();
        foreach (var unit in billableUnits)
        {
            var unitId = unit.Value<int?>("id") ?? 0;
            // This lookup cannot miss, because every unit without a holder has already thrown
            // above.
            var assignment = holders[unitId];
            var recipientPartyId = assignment.Value<int?>("party_id") ?? 0;
            if (!partyById.TryGetValue(recipientPartyId, out var recipient))
                throw new InvalidOperationException($"Носителот на фактури за делот {unit.Value<string>("unit_number") ?? unitId.ToString(System.Globalization.CultureInfo.InvariantCulture)} не е активно лице.");
            // A tenant can receive invoices only with a current lease; an owner holder skips this
            // check.
            if (string.Equals(recipient.Value<string>("role"), "tenant", StringComparison.OrdinalIgnoreCase) && !tenantWithLegalBasis.Contains(recipientPartyId))
                throw new InvalidOperationException($"Закупецот избран како носител за делот {unit.Value<string>("unit_number") ?? unitId.ToString(System.Globalization.CultureInfo.InvariantCulture)} нема активен договор за закуп.");
            // legacy_resident_id links the party to the Resident account that invoices are issued
            // to. It must be positive and must be among the building's active residents.
            var residentId = recipient.Value<int?>("legacy_resident_id") ?? 0;
            if (residentId <= 0)
                throw new InvalidOperationException($"Носителот на фактури {recipient.Value<string>("name")} {recipient.Value<string>("surname")} нема активна сметка за фактурирање.");
            var resident = activeResidents.FirstOrDefault(item => item.ID == residentId)
                ?? throw new InvalidOperationException("Еден или повеќе избрани носители немаат активна сметка за фактурирање.");
            // The resident filter is applied only after the unit has been validated, so a data
            // error on any unit still stops a run meant for a single resident.
            if (targetResidentId.HasValue && resident.ID != targetResidentId.Value) continue;
            // Only owners are debtors. Tenants of the unit are never listed here, even when a
            // tenant is the recipient.
            var debtors = allParties.Where(row => row.Value<int>("unit_id") == unitId &&
                string.Equals(row.Value<string>("role"), "owner", StringComparison.OrdinalIgnoreCase)).ToList();
            if (debtors.Count == 0)
                throw new InvalidOperationException($"За посебниот дел {unit.Value<string>("unit_number") ?? unitId.ToString(System.Globalization.CultureInfo.InvariantCulture)} нема активен сопственик-должник.");
            // A missing area or ownership share becomes 0. GenerateInvoicesAsync rejects a zero
            // area before allocating.
            results.Add(new HousingInvoiceTarget(unitId, unit.Value<int?>("entrance_id"),
                unit.Value<string>("unit_number") ?? unitId.ToString(System.Globalization.CultureInfo.InvariantCulture),
                unit.Value<decimal?>("area_m2") ?? 0m, unit.Value<decimal?>("ownership_share") ?? 0m,
                resident, recipientPartyId, RelationshipSnapshot(recipient),
                string.Join(",", debtors.Select(owner => owner.Value<int>("id"))), string.Join("; ", debtors.Select(RelationshipSnapshot))));
        }
        // This can only happen when targetResidentId filtered out every unit, since without a
        // filter each unit either adds a target or throws.
        if (results.Count == 0)
            throw new InvalidOperationException("Избраното лице не е носител на фактури за ниту еден активен посебен дел.");
        return results;
    }

    /// <summary>
    /// Shows each unit's allocation unit and its reserve amount: area times the recipient's
    /// M2_Price, rounded to cents away from zero. For example, 63.5 m² at 0.25 gives 15.875, which
    /// becomes 15.88. No cancellation token is passed on.
    /// </summary>
    public async Task<IReadOnlyList<InvoiceAllocationPreview>> ReadInvoiceAllocationPreviewAsync(User_Connection connection, Managed_Object building, IReadOnlyList<Resident> residents)
    {
        var targets = await ResolveInvoiceTargetsAsync(connection, building, residents);
        return targets.Select(target => new InvoiceAllocationPreview(
            new ExpenseAllocationUnit(target.UnitId, target.EntranceId, target.AreaM2, target.OwnershipShare),
            target.Recipient.ID, Math.Round(target.AreaM2 * (target.Recipient.M2_Price ?? 0m), 2, MidpointRounding.AwayFromZero))).ToList();
    }

    /// <summary>
    /// Issues one invoice per unit for a finished month. Each invoice carries the unit's allocated
    /// share of every mapped expense plus a reserve fund line. After the batch is sent, every
    /// invoice and its items are read back and updated with allocation, evidence, account and audit
    /// data.
    /// </summary>
    public async Task<Data_Out> GenerateInvoicesAsync(User_Connection connection,
        Managed_Object building, IReadOnlyList<Resident> residents, IReadOnlyList<HousingExpenseMap> itemMaps,
        int year, int month, int? targetResidentId = null, CancellationToken cancellationToken = default)
    {
        // The period is the whole calendar month; month 2 of a leap year runs from day 1 to day
        // 29.
        var periodFrom = new DateTime(year, month, 1);
        var periodTo = new DateTime(year, month, DateTime.DaysInMonth(year, month));
        var issueDate = DateTime.Today;
        // Only a month that has already ended may be billed. Issued during month 5, month 4 passes
        // and month 5 is rejected, because its last day is not before day 1 of the current month.
        if (periodTo >= new DateTime(issueDate.Year, issueDate.Month, 1))
            throw new InvalidOperationException("Месечната пресметка се издава во тековниот месец за претходниот месец (член 33 став 1). Изберете завршен месец.");
        // Targets are resolved for every unit without a filter, because the allocation base needs
        // every unit even when only one resident is invoiced. The filter is applied on the next
        // line.
        var allTargets = await ResolveInvoiceTargetsAsync(connection, building, residents, null, cancellationToken);
        var targets = allTargets.Where(target => !targetResidentId.HasValue || target.Recipient.ID == targetResidentId.Value).ToList();
        if (targets.Count == 0) throw new InvalidOperationException("Нема посебен дел за избраниот носител на фактура.");
        // Every unit of the building forms the allocation base, including units whose invoices are
        // not generated in this run.
        var allocationUnits = allTargets.Select(target => new ExpenseAllocationUnit(target.UnitId, target.EntranceId, target.AreaM2, target.OwnershipShare)).ToList();
        // Entrances keyed by id. They are used both to reject maps with a foreign entrance and
        // later to write the entrance code into allocation_scope.
        var entranceRows = await ReadRowsAsync(connection, "managed_object_entrances", $"object_id={building.ID}", "", "", cancellationToken);
        var entrances = entranceRows.ToDictionary(row => row.Value<int>("id"));
        // A map whose positive entrance id is not an entrance of this building stops the run
        // before any amounts are computed.
        foreach (var map in itemMaps.Where(map => map.Object_ID == building.ID && map.Entrance_ID is > 0 && !entrances.ContainsKey(map.Entrance_ID!.Value)))
            throw new InvalidOperationException("Влезот на ставката не припаѓа на избраната зграда.");
        // Item ids of this building's maps only. An empty list skips both queries that filter by
        // these ids.
        var mappedItemIds = itemMaps.Where(map => map.Object_ID == building.ID).Select(map => map.Item_ID).Where(id => id > 0).Distinct().ToList();
        var mappedItems = mappedItemIds.Count == 0 ? new List<JObject>() : (await ReadRowsAsync(connection, "common_invoice_items", $"id in ({string.Join(',', mappedItemIds)}) and coalesce(archived,0)=0", "", "", cancellationToken)).ToList();
        // is_documented is accepted either as a boolean true or as the integer 1. Items with this
        // flag need an expense document, unless the map already names one.
        var documentedItemIds = mappedItems.Where(item => (item.Value<bool?>("is_documented") ?? false) || item.Value<int?>("is_documented") == 1).Select(item => item.Value<int>("id")).ToHashSet();
        // Active expense documents of this building for the mapped items whose service period
        // overlaps the month. A missing service_period_from or service_period_to falls back to the
        // document date. Newest documents come first.
        var expenseDocuments = mappedItemIds.Count == 0 ? new List<JObject>() : (await ReadRowsAsync(connection, "managed_object_incoming_documents", $"object_id={building.ID} and document_kind='expense' and status='active' and standard_item_id in ({string.Join(',', mappedItemIds)}) and coalesce(service_period_from,document_date)<='{periodTo:yyyy-MM-dd}' and coalesce(service_period_to,document_date)>='{periodFrom:yyyy-MM-dd}'", "document_date desc,id desc", "", cancellationToken)).ToList();
        var expenseByMap = new Dictionary<HousingExpenseMap, JObject>();
        // Records which documents are already assigned, so one document cannot fund more than one
        // map in the same run.
        var documentUseIds = new HashSet<int>();
        foreach (var map in itemMaps.Where(item => item.Object_ID == building.ID))
        {
            var candidates = HousingExpenseDocuments.Candidates(map, expenseDocuments, year, month);
            JObject? selected = null;
            // A document the user picked must still be among the candidates and its total must
            // still equal map.Price. Otherwise the run stops and asks the user to reopen the
            // calculation rather than bill a changed amount.
            if (map.ExpenseDocumentId is int supplierDocumentId)
            {
                selected = candidates.FirstOrDefault(row => row.Value<int>("id") == supplierDocumentId) ?? throw new InvalidOperationException(
                    $"Избраниот месечен документ за „{map.Name}“ веќе не е достапен за овој период. Повторно изберете документ.");
                if (selected.Value<decimal?>("total_amount") != map.Price) throw new InvalidOperationException(
                    $"Износот на документот за „{map.Name}“ е променет. Отворете ја пресметката повторно за да го прегледате новиот износ.");
            }
            else if (documentedItemIds.Contains(map.Item_ID))
            {
                if (candidates.Count != 1) throw new InvalidOperationException(
                    $"За „{map.Name}“ изберете конкретен расходен документ во месечната пресметка. Достапни документи: {candidates.Count}.");
                selected = candidates[0];
            }
            if (selected != null)
            {
                // The document is applied to the map before any allocation is computed below, so
                // Calculate works with the map as changed here.
                HousingExpenseDocuments.Apply(map, selected, year, month);
                // HashSet.Add returns false for an id already taken, which is how reuse of a
                // document is detected.
                if (!documentUseIds.Add(selected.Value<int>("id"))) throw new InvalidOperationException("Истиот расходен документ не може да се распредели во полн износ на повеќе ставки во иста пресметка.");
                expenseByMap.Add(map, selected);
            }
        }
        // One allocation table per map, keyed by unit id and computed over all units of the
        // building. Each entry supplies the Share, Amount and Basis used for the item lines and
        // for the enrichment.
        var allocations = itemMaps.Where(map => map.Object_ID == building.ID).ToDictionary(
            map => map, map => HousingExpenseAllocation.Calculate(map, allocationUnits));
        // Supplier ids come from the documents and from all maps. The query below limits them to
        // suppliers of this building.
        var supplierIds = expenseDocuments.Select(row => row.Value<int?>("supplier_id") ?? 0)
            .Concat(itemMaps.Select(map => map.Supplier_ID ?? 0)).Where(id => id > 0).Distinct().ToList();
        var supplierById = supplierIds.Count == 0 ? new Dictionary<int, JObject>() : (await ReadRowsAsync(connection, "managed_object_suppliers", $"object_id={building.ID} and id in ({string.Join(',', supplierIds)})", "", "", cancellationToken)).ToDictionary(row => row.Value<int>("id"));
        // Bank accounts with status ok that are valid on the issue date. Their JSON is stored on
        // every invoice as a snapshot.
        var activeAccounts = (await ReadRowsAsync(connection, "managed_object_bank_accounts", $"object_id={building.ID} and status='ok' and (valid_from is null or valid_from<='{issueDate:yyyy-MM-dd}') and (valid_to is null or valid_to>='{issueDate:yyyy-MM-dd}')", "purpose,id", "", cancellationToken)).ToList();
        // Throws when there is no account for the purpose. Both calls below run before any invoice
        // is sent, so a missing regular or reserve account stops the run with nothing written.
        string AccountSnapshot(string purpose)
        {
            var matching = activeAccounts.Where(row => string.Equals(row.Value<string>("purpose"), purpose, StringComparison.OrdinalIgnoreCase)).ToList();
            if (matching.Count == 0) throw new InvalidOperationException("Недостасува активна сметка за " + purpose + ". Членови 42–45 бараат одделни сметки за редовниот и резервниот фонд.");
            return JsonConvert.SerializeObject(matching);
        }
        var regularAccountSnapshot = AccountSnapshot("regular_fund");
        var reserveAccountSnapshot = AccountSnapshot("reserve_fund");
        // First throws if the building row is missing. The two fund balances read here are copied
        // onto every invoice in this run.
        var cachedObject = (await ReadRowsAsync(connection, "managed_objects", $"id={building.ID}", "", "1", cancellationToken)).First();
        var regularFundBalance = cachedObject.Value<decimal?>("regular_fund") ?? 0m;
        var reserveFundBalance = cachedObject.Value<decimal?>("reserve_fund") ?? 0m;
        // totalArea is used only after the check below, which guarantees it is positive for the
        // reserve share division.
        var totalArea = allTargets.Sum(target => target.AreaM2);
        if (allTargets.Any(target => target.AreaM2 <= 0))
            throw new InvalidOperationException("Недостасува валидна површина/сопственички удел за законска распределба (членови 15–17).");
        var invoices = new List<New_Invoice_Data>();
        // Kept in the same order as invoices. Each entry holds what is needed to enrich one
        // invoice after the server has created it.
        var enrichment = new List<(string Ident, int CorrectionUid, HousingInvoiceTarget Target, List<(HousingExpenseMap Map, decimal Amount, decimal Share, decimal Basis)> Lines)>();
        foreach (var target in targets)
        {
            // One ident per year, month, building and unit; for month 3, building 12 and unit 45
            // it is "housing-" plus the four-digit year plus "-03-12-45".
            var baseIdent = $"housing-{year:D4}-{month:D2}-{building.ID}-{target.UnitId}";
            // Finds the base ident and all of its "-r" revisions, ordered by id.
            var existingRows = (await ReadRowsAsync(connection, "outgoing_invoices", $"(ident='{baseIdent}' or ident like '{baseIdent}-r%')", "id", "", cancellationToken))
                .ToList();
            // Any earlier invoice that is neither archived nor cancelled blocks a new one; a null
            // status counts as live and also blocks.
            if (existingRows.Any(row => !string.Equals(row.Value<string>("status"), "archived", StringComparison.OrdinalIgnoreCase)
                && !string.Equals(row.Value<string>("status"), "cancelled", StringComparison.OrdinalIgnoreCase)))
                throw new InvalidOperationException($"Веќе постои фактура за периодот и посебниот дел {target.UnitNumber}.");
            // A reissue refers to the uid of the last earlier row, so a new invoice becomes a
            // correction of the latest one.
            var correctionUid = existingRows.LastOrDefault()?.Value<int?>("uid") ?? 0;
            // The first invoice uses the base ident. With n earlier rows the new one gets "-r" and
            // n+1, so one cancelled invoice leads to "-r2".
            var ident = existingRows.Count == 0 ? baseIdent : $"{baseIdent}-r{existingRows.Count + 1}";
            // The invoice falls due 15 days after the issue date.
            var invoice = new New_Invoice_Data { Base_Table = "outgoing_invoices", Items_Table = "outgoing_invoice_items", Client_ID = target.Recipient.ID, Ident = ident, Date = issueDate, Document_Date = issueDate, Expire_Date = issueDate.AddDays(15), Subject_ID = building.ID, Subject_Type = 3, PC_Name = Environment.MachineName };
            var allocationLines = new List<(HousingExpenseMap Map, decimal Amount, decimal Share, decimal Basis)>();
            // Only maps whose allocation includes this unit add a line. Units outside a map's
            // scope, such as another entrance, get no line for that map.
            foreach (var map in itemMaps.Where(item => item.Object_ID == building.ID))
                if (allocations[map].TryGetValue(target.UnitId, out var allocation))
                {
                    var share = allocation.Share;
                    var amount = allocation.Amount;
                    // Tax is clamped to 0–100 before the byte cast, so 18 stays 18 and 150 becomes
                    // 100.
                    invoice.Items.Add(new New_Invoice_Item_Data { Article_ID = map.Item_ID, Name = string.IsNullOrWhiteSpace(map.Name) ? "Ставка" : map.Name, Client_ID = target.Recipient.ID, Quantity = 1, Price_Base = amount, Price_Out = amount, Tax_Out = (byte)Math.Clamp((int)map.Tax, 0, 100), Tax_Percent = (byte)Math.Clamp((int)map.Tax, 0, 100), Date = issueDate, PC_Name = Environment.MachineName });
                    allocationLines.Add((map, amount, share, allocation.Basis));
                }

            // The same rounding as the preview, so the preview and the issued reserve line agree.
            var monthlyReserve = Math.Round(target.AreaM2 * (target.Recipient.M2_Price ?? 0m), 2, MidpointRounding.AwayFromZero);
            // Article_ID -1 marks the reserve fund line. The enrichment below relies on item id -1
            // to store this line's own amount as the building total.
            invoice.Items.Add(new New_Invoice_Item_Data { Article_ID = -1, Name = "Фонд за згради", Client_ID = target.Recipient.ID, Quantity = 1, Price_Base = monthlyReserve, Price_Out = monthlyReserve, Date = issueDate, PC_Name = Environment.MachineName });
            invoices.Add(invoice);
            // A synthetic map used only for the reserve line's enrichment. It is never looked up
            // in allocations or expenseByMap.
            var reserveMap = new HousingExpenseMap(connection)
            {
                Object_ID = building.ID, Item_ID = -1, Name = "Резервен фонд", Price = monthlyReserve,
                Allocation_Method = "area_m2", Fund_Kind = "reserve", Legal_Basis = "Закон за домување, членови 42–45"
            };
            // The share is the unit's area over the total area: 60 m² of 1,200 m² gives 0.05. The
            // basis is the unit's area.
            allocationLines.Add((reserveMap, monthlyReserve, target.AreaM2 / totalArea, target.AreaM2));
            enrichment.Add((ident, correctionUid, target, allocationLines));
        }
        // All invoices are sent in one request. A failure throws here, before any enrichment or
        // audit row is written.
        var result = await ExecuteAsync(connection, new Data_In(connection.User, Operation_Type.New_Invoices) { New_Invoices_Data = new New_Invoices_Data { Database = connection.Database, List = invoices } }, cancellationToken);
        foreach (var entry in enrichment)
        {
            // Each new invoice is found again by its ident; First throws if the server did not
            // store it.
            var stored = (await ReadRowsAsync(connection, "outgoing_invoices", "ident='" + entry.Ident + "'", "", "1", cancellationToken)).First();
            var uid = stored.Value<int>("uid");
            // The stored total includes both the allocated expense lines and the reserve line.
            var total = entry.Lines.Sum(line => line.Amount);
            await UpdateAsync(connection, "outgoing_invoices", stored.Value<int>("id"), new Dictionary<string, object?>
            {
                ["period_from"] = periodFrom, ["period_to"] = periodTo,
                ["unit_id"] = entry.Target.UnitId, ["debtor_party_ids"] = entry.Target.DebtorPartyIds, ["debtor_name"] = entry.Target.DebtorNames,
                ["recipient_party_id"] = entry.Target.RecipientPartyId, ["recipient_name"] = entry.Target.RecipientName,
                ["document_kind"] = entry.CorrectionUid > 0 ? "correction" : "invoice",
                ["correction_of_uid"] = entry.CorrectionUid > 0 ? entry.CorrectionUid : null,
                ["legal_basis"] = "Закон за домување, членови 15–17, 19, 33 и 42–45",
                ["total_amount"] = total, ["paid_amount"] = 0m, ["payment_status"] = "unpaid",
                ["regular_fund_balance"] = regularFundBalance, ["reserve_fund_balance"] = reserveFundBalance,
                ["regular_account_snapshot"] = regularAccountSnapshot, ["reserve_account_snapshot"] = reserveAccountSnapshot,
                ["issued_user_id"] = connection.User.ID, ["issued_time"] = DateTime.Now, ["status"] = "issued"
            }, cancellationToken);
            // Items are paired with allocation lines by position. Both follow the same order: the
            // map lines first, then the reserve line last, with stored items sorted by id.
            // Math.Min stops at the shorter list, so any extra item or line is left without
            // enrichment.
            var storedItems = (await ReadRowsAsync(connection, "outgoing_invoice_items", $"uid={uid} and coalesce(archived,0)=0", "id", "", cancellationToken)).ToList();
            for (var index = 0; index < Math.Min(storedItems.Count, entry.Lines.Count); index++)
            {
                // evidence is the expense document selected for this map, or null when the item
                // needed none.
                var key = entry.Lines[index]; var evidence = expenseByMap.TryGetValue(key.Map, out var document) ? document : null;
                // With a document, its supplier is used; without one, the map's own Supplier_ID is
                // used.
                var supplier = evidence is null
                    ? (supplierById.TryGetValue(key.Map.Supplier_ID ?? 0, out var mapSupplier) ? mapSupplier : null)
                    : (supplierById.TryGetValue(evidence.Value<int?>("supplier_id") ?? 0, out var documentSupplier) ? documentSupplier : null);
                await UpdateAsync(connection, "outgoing_invoice_items", storedItems[index].Value<int>("id"), new Dictionary<string, object?>
                { ["building_total"] = key.Map.Item_ID != -1 ? key.Map.Price ?? 0m : key.Amount, ["allocation_method"] = key.Map.Allocation_Method,
                  ["allocation_basis"] = key.Basis, ["allocation_scope"] = key.Map.Entrance_ID is > 0 ? "Влез " + entrances[key.Map.Entrance_ID.Value].Value<string>("code") : "Цела зграда", ["allocation_share"] = key.Share,
                  ["fund_kind"] = key.Map.Fund_Kind, ["legal_basis"] = key.Map.Legal_Basis, ["decision_reference"] = key.Map.Decision_Reference,
                  ["evidence_required"] = documentedItemIds.Contains(key.Map.Item_ID) ? 1 : 0, ["expense_document_id"] = key.Map.ExpenseDocumentId,
                  ["evidence_reference"] = evidence is null ? null : (evidence.Value<string>("document_number") + " / " + evidence.Value<string>("attachment_reference")).Trim(' ', '/'),
                  ["evidence_date"] = evidence?.Value<DateTime?>("document_date"),
                  ["supplier_name"] = supplier != null ? supplier.Value<string>("name") : evidence is null ? key.Map.Supplier_Name : null }, cancellationToken);
            }
            // Each invoice gets its own audit row, marked as corrected or issued, with a compact
            // snapshot of its ident, period and total.
            await InsertAsync(connection, "managed_object_invoice_audit", new Dictionary<string, object?> { ["object_id"] = building.ID, ["invoice_uid"] = uid, ["action"] = entry.CorrectionUid > 0 ? "corrected" : "issued", ["snapshot_json"] = JsonConvert.SerializeObject(new { entry.Ident, periodFrom, periodTo, total }), ["user_id"] = connection.User.ID, ["user_name"] = connection.User.Display_Name, ["created_time"] = DateTime.Now }, cancellationToken);
        }
        // Returns the batch reply from the New_Invoices request; the enrichment updates are not
        // part of it.
        return result;
    }

    /// <summary>
    /// Sends ensure_registry once per user, connection and database for the life of this gateway,
    /// and returns the cached reply afterwards. A failure is not cached, so the next call tries
    /// again. The lock is held across the network call, so other callers wait until it finishes.
    /// </summary>
    public async Task<Data_Out> EnsureBuildingRegistryAsync(User_Connection connection, CancellationToken cancellationToken = default)
    {
        EnsureConnection(connection);
        var key = $"{connection.User.ID}:{connection.ID}:{connection.Database}";
        await _registryInitializationLock.WaitAsync(cancellationToken);
        try
        {
            if (_initializedRegistries.TryGetValue(key, out var cached))
                return cached;
            var result = await ExecuteFundActionAsync(connection,
                new Managed_Object_Fund_Data_In { Database = connection.Database, Action = "ensure_registry" },
                cancellationToken);
            EnsureSuccess(result);
            _initializedRegistries[key] = result;
            return result;
        }
        finally
        {
            // Releasing in finally keeps the semaphore usable after an exception or a
            // cancellation.
            _registryInitializationLock.Release();
        }
    }

    public async Task<Data_Out> EnsureGovernanceAsync(User_Connection connection)
    {
        // No cancellation token is taken, so this call runs to completion once started.
        var result = await ExecuteFundActionAsync(connection, new Managed_Object_Fund_Data_In { Database = connection.Database, Action = "governance_ensure" }, default);
        EnsureSuccess(result); return result;
    }

    /// <summary>
    /// Writes one registry unit and its beneficiary list through a fund action. The write is packed
    /// as JSON into the Note field.
    /// </summary>
    public async Task<Data_Out> SaveRegistryUnitAsync(User_Connection connection, int id,
        IEnumerable<KeyValuePair<string, object?>> values, IReadOnlyList<int> beneficiaries,
        CancellationToken token = default)
    {
        // A positive id means an update that sends its values under "Columns"; otherwise it is an
        // insert that sends them under "List". The values go through the same string conversion as
        // InsertAsync.
        var payload = new JObject { ["Operation"] = id > 0 ? "update" : "insert", ["ID"] = id,
            ["Table"] = "managed_object_units", ["Tables"] = new JArray("managed_object_units"),
            [id > 0 ? "Columns" : "List"] = JArray.FromObject(ToPairs(values)),
            ["Beneficiaries"] = JArray.FromObject(beneficiaries) };
        var result = await ExecuteFundActionAsync(connection, new Managed_Object_Fund_Data_In
        { Database = connection.Database, Action = "registry_unit_write", Note = payload.ToString(Formatting.None) }, token);
        EnsureSuccess(result); return result;
    }

    public async Task<Data_Out> SaveGovernanceAsync(User_Connection connection, string document)
    {
        // The governance document travels in Note, together with the acting user's id and display
        // name.
        var result = await ExecuteFundActionAsync(connection, new Managed_Object_Fund_Data_In { Database = connection.Database, Action = "governance_save", Note = document, User_ID = connection.User.ID, User_Name = connection.User.Display_Name }, default);
        EnsureSuccess(result); return result;
    }

    /// <summary>
    /// Its result is returned, but ExecuteAsync has already thrown if the action failed, so callers
    /// may ignore it.
    /// </summary>
    public Task<Data_Out> EnsureFundCacheAsync(User_Connection connection, CancellationToken cancellationToken = default)
        => ExecuteFundActionAsync(connection, new Managed_Object_Fund_Data_In { Database = connection.Database, Action = "ensure" }, cancellationToken);

    public async Task<IReadOnlyList<JObject>> ReadFundAsync(User_Connection connection, DateTime from, DateTime to,
        CancellationToken cancellationToken = default)
    {
        // Both bounds are reduced to their date and marked Unspecified, so no time zone conversion
        // is applied when they are serialized.
        var result = await ExecuteFundActionAsync(connection, new Managed_Object_Fund_Data_In
        { Database = connection.Database, Action = "read", From_Date = DateTime.SpecifyKind(from.Date, DateTimeKind.Unspecified),
            To_Date = DateTime.SpecifyKind(to.Date, DateTimeKind.Unspecified) }, cancellationToken);
        // Rows come from the text of the first returned table; a missing table, missing data or
        // blank text gives an empty list.
        var json = result.Tables_Data?.FirstOrDefault()?.Data?.ToString();
        return string.IsNullOrWhiteSpace(json) ? new List<JObject>() : JsonConvert.DeserializeObject<List<JObject>>(json) ?? new List<JObject>();
    }

    /// <summary>
    /// Posts a payment for one invoice, identified by its uid and id. A null amount is passed on as
    /// null.
    /// </summary>
    public Task<Data_Out> PostPaymentAsync(User_Connection connection, JObject invoice, int statementNumber,
        DateTime statementDate, decimal? amount = null, string paymentReference = "", string note = "",
        CancellationToken cancellationToken = default) => ExecuteFundActionAsync(connection, new Managed_Object_Fund_Data_In
    {
        Database = connection.Database, Action = "post_invoice", Invoice_UID = invoice.Value<int>("uid"), Invoice_ID = invoice.Value<int?>("id"),
        Statement_Number = statementNumber,
        Statement_Date = DateTime.SpecifyKind(statementDate.Date, DateTimeKind.Unspecified),
        Amount = amount, Payment_Reference = paymentReference, Note = note,
        User_ID = connection.User.ID, User_Name = connection.User.Display_Name
    }, cancellationToken);

    /// <summary>
    /// The user id and name come from the parameters here, not from the connection.
    /// </summary>
    public Task<Data_Out> AddFundPayoutAsync(User_Connection connection, int objectId, DateTime date,
        string documentNumber, string purpose, decimal amount, string note, int userId, string userName,
        CancellationToken cancellationToken = default) => ExecuteFundActionAsync(connection, new Managed_Object_Fund_Data_In
    {
        Database = connection.Database, Action = "add_payout", Object_ID = objectId,
        Statement_Date = DateTime.SpecifyKind(date.Date, DateTimeKind.Unspecified),
        Document_Number = documentNumber, Purpose = purpose, Amount = amount, Note = note,
        User_ID = userId, User_Name = userName
    }, cancellationToken);

    public async Task<IReadOnlyList<Building_Requirement_Out>> ReadBuildingRequirementsAsync(User_Connection connection, CancellationToken cancellationToken = default)
    {
        var result = await ExecuteBuildingRequirementActionAsync(connection, new Building_Requirement_Data_In
        { Database = connection.Database, Action = "read" }, cancellationToken);
        // A null list in the reply becomes an empty list.
        return result.Building_Requirements ?? new List<Building_Requirement_Out>();
    }

    /// <summary>
    /// The user name is "Name Surname" trimmed, or empty when the connection has no user; the
    /// status changes below use Display_Name instead.
    /// </summary>
    public Task<Data_Out> AddBuildingRequirementAsync(User_Connection connection, string title, string description,
        DateTime? dueDate, CancellationToken cancellationToken = default) => ExecuteBuildingRequirementActionAsync(connection,
        new Building_Requirement_Data_In { Database = connection.Database, Action = "add", Title = title,
            Description = description, Due_Date = dueDate, User_ID = connection.User?.ID,
            User_Name = connection.User is null ? string.Empty : (connection.User.Name + " " + connection.User.Surname).Trim() }, cancellationToken);

    public async Task<IReadOnlyList<Building_Requirement_Assignment_Out>> ReadBuildingRequirementAssignmentsAsync(
        User_Connection connection, int requirementId, CancellationToken cancellationToken = default)
    {
        var result = await ExecuteBuildingRequirementActionAsync(connection, new Building_Requirement_Data_In
        { Database = connection.Database, Action = "read_assignments", Requirement_ID = requirementId }, cancellationToken);
        return result.Building_Requirement_Assignments ?? new List<Building_Requirement_Assignment_Out>();
    }

    public Task<Data_Out> AdvanceBuildingRequirementAsync(User_Connection connection, int requirementId, int objectId,
        CancellationToken cancellationToken = default) => ChangeBuildingRequirementStatusAsync(connection, "advance", requirementId, objectId, cancellationToken);

    public Task<Data_Out> ExemptBuildingRequirementAsync(User_Connection connection, int requirementId, int objectId,
        CancellationToken cancellationToken = default) => ChangeBuildingRequirementStatusAsync(connection, "exempt", requirementId, objectId, cancellationToken);

    /// <summary>
    /// Advance and exempt differ only in the action string they send.
    /// </summary>
    private Task<Data_Out> ChangeBuildingRequirementStatusAsync(User_Connection connection, string action,
        int requirementId, int objectId, CancellationToken cancellationToken)
        => ExecuteBuildingRequirementActionAsync(connection, new Building_Requirement_Data_In
        { Database = connection.Database, Action = action, Requirement_ID = requirementId, Object_ID = objectId,
            User_ID = connection.User?.ID, User_Name = connection.User?.Display_Name ?? string.Empty }, cancellationToken);

    /// <summary>
    /// The object id is optional here, while UnpostFundPaymentAsync requires one.
    /// </summary>
    public Task<Data_Out> UnpostFundDocumentAsync(User_Connection connection, int statementNumber,
        DateTime statementDate, int? objectId = null, CancellationToken cancellationToken = default)
        => ExecuteFundActionAsync(connection, new Managed_Object_Fund_Data_In
        { Database = connection.Database, Action = "unpost_document", Statement_Number = statementNumber,
            Statement_Date = DateTime.SpecifyKind(statementDate.Date, DateTimeKind.Unspecified),
            Object_ID = objectId, User_ID = connection.User.ID }, cancellationToken);

    public Task<Data_Out> UnpostFundPaymentAsync(User_Connection connection, int invoiceUid,
        int statementNumber, DateTime statementDate, int objectId, CancellationToken cancellationToken = default)
        => ExecuteFundActionAsync(connection, new Managed_Object_Fund_Data_In
        { Database = connection.Database, Action = "unpost_payment", Invoice_UID = invoiceUid,
            Statement_Number = statementNumber,
            Statement_Date = DateTime.SpecifyKind(statementDate.Date, DateTimeKind.Unspecified),
            Object_ID = objectId, User_ID = connection.User.ID }, cancellationToken);

    public Task<Data_Out> DeleteFundPayoutAsync(User_Connection connection, int payoutId,
        CancellationToken cancellationToken = default) => ExecuteFundActionAsync(connection, new Managed_Object_Fund_Data_In
    { Database = connection.Database, Action = "delete_payout", Payout_ID = payoutId,
        User_ID = connection.User.ID }, cancellationToken);

    /// <summary>
    /// Every fund action travels as a Managed_Object_Fund request through ExecuteAsync, so a failed
    /// action always throws.
    /// </summary>
    private Task<Data_Out> ExecuteFundActionAsync(User_Connection connection,
        Managed_Object_Fund_Data_In data, CancellationToken cancellationToken)
        => ExecuteAsync(connection, new Data_In(connection.User, Operation_Type.Managed_Object_Fund)
        { Managed_Object_Fund_Data = data }, cancellationToken);

    /// <summary>
    /// The building-requirement actions travel the same way as a Building_Requirements request.
    /// </summary>
    private Task<Data_Out> ExecuteBuildingRequirementActionAsync(User_Connection connection,
        Building_Requirement_Data_In data, CancellationToken cancellationToken)
        => ExecuteAsync(connection, new Data_In(connection.User, Operation_Type.Building_Requirements)
        { Building_Requirement_Data = data }, cancellationToken);

    public async Task<int> GetNextNumberAsync(User_Connection connection, string tableName, int count = 1, CancellationToken cancellationToken = default)
    {
        EnsureConnection(connection);
        var result = await ExecuteRootAsync(new Data_In(connection.User, Operation_Type.Get_Number)
        {
            Get_Number_Data = new Get_Number_Data_In { Database = connection.Database, Document_Name = tableName, Count = count }
        }, cancellationToken);
        EnsureSuccess(result);
        // A success without a Get_Number_Result still throws, so callers always receive a number.
        return (result.Get_Number_Result ?? throw new InvalidOperationException("XNet не врати следен број.")).Number;
    }

    /// <summary>
    /// The common path for operations that must not fail silently: check the connection, send, and
    /// throw on any failure.
    /// </summary>
    private async Task<Data_Out> ExecuteAsync(User_Connection connection, Data_In request, CancellationToken cancellationToken)
    {
        EnsureConnection(connection);
        var result = await ExecuteRootAsync(request, cancellationToken);
        EnsureSuccess(result);
        return result;
    }

    /// <summary>
    /// Only XNetApiException becomes a failed Data_Out; other exceptions propagate. Callers that
    /// use this directly get a value back, while callers going through ExecuteAsync get an
    /// exception.
    /// </summary>
    private async Task<Data_Out> ExecuteRootAsync(Data_In request, CancellationToken cancellationToken)
    {
        try { return await _xnet.SendRootAsync(request, cancellationToken); }
        catch (XNetApiException ex) { return new Data_Out { Success = false, Message = ex.Message }; }
    }

    private async Task<Data_Out> CreateUserThroughListenerAsync(string name, string surname, string username,
        string password, string phone, string email, string languageId, CancellationToken cancellationToken)
    {
        try
        {
            // A language id that is not a valid byte, such as "300" or "mk", falls back to 1.
            var language = byte.TryParse(languageId, System.Globalization.NumberStyles.Integer, System.Globalization.CultureInfo.InvariantCulture, out var parsed) ? parsed : (byte)1;
            var createdUser = await _xnet.RegisterUserAsync(new(name, surname, username, password, phone, email, language), cancellationToken);
            // Code is "confirmed" when XNet reports the new user as already confirmed; otherwise
            // it is empty.
            return new Data_Out { Success = true, New_User_Result = new New_User_Data_Out {
                Success = true, User_ID = createdUser.UserId, Name = name, Surname = surname, Username = createdUser.Username,
                Password = password, Phone = phone, Email = createdUser.Email, Language_ID = language, Code = createdUser.Confirmed ? "confirmed" : string.Empty } };
        }
        catch (XNetApiException ex) { return new Data_Out { Success = false, Message = ex.Message }; }
    }

    private async Task<Country_City_Data_Out> LoadCountryCatalogThroughListenerAsync(User user, string language, CancellationToken cancellationToken)
    {
        // The catalog request authenticates with the stored username and password, so the user
        // object must still carry the login password.
        var catalog = await _xnet.GetCountryCityCatalogAsync(language, user.Username, user.Password, cancellationToken);
        return new Country_City_Data_Out
        {
            Countries = catalog.Countries.Select(item => new Root_Country { ID = item.Id, Code = item.Code, Name = item.Name, Name_MK = item.NameMk, Name_EN = item.NameEn, Name_SQ = item.NameSq, Active = item.Active, Sort_Order = item.SortOrder }).ToList(),
            Cities = catalog.Cities.Select(item => new Root_City { ID = item.Id, Country_ID = item.CountryId, Country_Code = item.CountryCode, Name = item.Name, Name_MK = item.NameMk, Name_EN = item.NameEn, Name_SQ = item.NameSq, Active = item.Active, Sort_Order = item.SortOrder }).ToList()
        };
    }

    /// <summary>
    /// Maps the VelriMex profile to a User. The password from the login input is kept, because the
    /// profile does not supply it.
    /// </summary>
    private static User CreateRootUser(XNetVelriMexUser profile, string password)
    {
        var user = new User
        {
            ID = profile.Id, Name = profile.Name, Surname = profile.Surname, PID = profile.Pid,
            Address = profile.Address, City = profile.City, Country = profile.Country, Phone = profile.Phone,
            EMail = profile.Email, Confirmed = profile.Confirmed, Birthday = profile.Birthday, Image_Data = profile.ProfilePicture,
            Language_ID = (int)profile.LanguageId, Username = profile.Username, Password = password
        };
        // A null connection list becomes an empty one. Each connection points back at the same
        // User instance, and a null role becomes role 0.
        user.Connections = (profile.Connections ?? Array.Empty<XNetVelriMexConnection>()).Select(connection => new User_Connection
        {
            ID = connection.Id, User_ID = connection.UserId, Company_Row_ID = connection.CompanyRowId,
            Company_ID = connection.CompanyId, User_OK = connection.UserOk, Company_OK = connection.CompanyOk,
            Role = (User_Role)(connection.Role ?? 0), Warehouse_ID = connection.WarehouseId == null ? null : (int)connection.WarehouseId,
            Short_Name = connection.ShortName, Server_Address = connection.ServerAddress, Database = connection.Database,
            Expire_Date = connection.ExpireDate, Local_IP = connection.LocalIp, Archived = connection.Archived, Public = connection.Public,
            Requested = connection.Requested == null ? null : (int)connection.Requested, Description = connection.Description,
            Industry = connection.Industry, Connection_Type = connection.ConnectionType == null ? null : (Connection_Company_Type)connection.ConnectionType.Value,
            Address = connection.Address, City = connection.City, Country = connection.Country, Phone = connection.Phone, Mail = connection.Mail,
            Bank_Amount = connection.BankAmount, Hadisen_Amount = connection.HadisenAmount, Database_Username = connection.DatabaseUsername,
            Database_Password = connection.DatabasePassword, Cost = connection.Cost ?? 0, Logo = connection.Logo, Internal_ID = connection.InternalId ?? 0,
            // The fields only the company holds, so the company settings show and keep them.
            Company = new Company { Whole_Name = connection.WholeName, Number = connection.Number, PID = connection.Pid, Tax_Number = connection.TaxNumber },
            User = user
        }).ToList();
        return user;
    }

    /// <summary>
    /// Turns name/value pairs into Insert_Pair entries, with every value converted to text by
    /// SqlValue.
    /// </summary>
    private static List<Insert_Pair> ToPairs(IEnumerable<KeyValuePair<string, object?>> values)
        => values.Select(item => new Insert_Pair(item.Key, SqlValue(item.Value))).ToList();

    /// <summary>
    /// A null value stays null. Dates keep only the date part, booleans become "1" or "0", and
    /// numbers use invariant formatting, so 1234.5m becomes "1234.5" in any culture. Other values
    /// use Convert.ToString, and a null result becomes an empty string.
    /// </summary>
    private static string? SqlValue(object? value)
        => value switch { null => null, DateTime x => SqlDate(x), bool x => x ? "1" : "0",
            decimal x => x.ToString(System.Globalization.CultureInfo.InvariantCulture),
            double x => x.ToString(System.Globalization.CultureInfo.InvariantCulture),
            float x => x.ToString(System.Globalization.CultureInfo.InvariantCulture),
            _ => Convert.ToString(value, System.Globalization.CultureInfo.InvariantCulture) ?? string.Empty };

    private static string SqlDate(DateTime date)
        => date.ToString("yyyy-MM-dd", System.Globalization.CultureInfo.InvariantCulture);

    /// <summary>
    /// A null connection, a missing user or a blank database name all fail with the same message.
    /// </summary>
    private static void EnsureConnection(User_Connection? connection)
    {
        if (connection?.User == null || string.IsNullOrWhiteSpace(connection.Database))
            throw new InvalidOperationException("Недостасува активна backend конекција.");
    }

    /// <summary>
    /// A null result counts as a failure. A blank server message is replaced with a generic one.
    /// </summary>
    private static void EnsureSuccess(Data_Out? result)
    {
        if (result?.Success != true)
            throw new InvalidOperationException(string.IsNullOrWhiteSpace(result?.Message) ? "Серверската операција не успеа." : result.Message);
    }

    /// <summary>
    /// Prefers the trimmed company name. Otherwise it joins name and surname and trims the result,
    /// so a row with only a name yields just that name.
    /// </summary>
    internal static string RelationshipSnapshot(JObject row)
        => string.IsNullOrWhiteSpace(row.Value<string>("company_name"))
            ? ((row.Value<string>("name") + " " + row.Value<string>("surname")).Trim())
            : row.Value<string>("company_name")!.Trim();

    /// <summary>
    /// What ReadInvoiceAllocationPreviewAsync returns for one unit: the unit's allocation data, the
    /// recipient resident id and the rounded reserve amount.
    /// </summary>
    public sealed record InvoiceAllocationPreview(ExpenseAllocationUnit Unit, int RecipientId, decimal ReserveAmount);
}
