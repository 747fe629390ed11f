using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using BrileTra.Models;
using BrileTra.Services;
using root;

namespace BrileTra.Infrastructure;

// GenerateInvoicesAsync, moved here unchanged from RootGateway.cs so that the rest of the gateway
// builds before the housing expense types it needs (HousingExpenseMap, HousingExpenseDocuments,
// HousingExpenseAllocation) exist.
public sealed partial class RootGateway
{
    public async Task<Data_Out> GenerateInvoicesAsync(User_Connection connection,
        Managed_Object building, IReadOnlyList<Resident> residents, IReadOnlyList<HousingExpenseMap> itemMaps,
        int year, int month, int? targetResidentId = null, CancellationToken cancellationToken = default)
    {
        var periodFrom = new DateTime(year, month, 1);
        var periodTo = new DateTime(year, month, DateTime.DaysInMonth(year, month));
        var issueDate = DateTime.Today;
        // Only a finished month can be billed. The period must end before the first day of the
        // current month, so a run in any month covers earlier months only.
        if (periodTo >= new DateTime(issueDate.Year, issueDate.Month, 1))
            throw new InvalidOperationException("Месечната пресметка се издава во тековниот месец за претходниот месец (член 33 став 1). Изберете завршен месец.");
        var allTargets = await ResolveInvoiceTargetsAsync(connection, building, residents, null, cancellationToken);
        var targets = allTargets.Where(target => !targetResidentId.HasValue || target.Recipient.ID == targetResidentId.Value).ToList();
        if (targets.Count == 0) throw new InvalidOperationException("Нема посебен дел за избраниот носител на фактура.");
        // Allocation units come from all targets, so costs are split over the whole building even
        // when only one recipient is invoiced.
        var allocationUnits = allTargets.Select(target => new ExpenseAllocationUnit(target.UnitId, target.EntranceId, target.AreaM2, target.OwnershipShare)).ToList();
        var entranceRows = await ReadRowsAsync(connection, "managed_object_entrances", $"object_id={building.ID}", "", "", cancellationToken);
        var entrances = entranceRows.ToDictionary(row => row.Value<int>("id"));
        // An item map tied to an entrance must point to an entrance of this building. Entrance ids
        // of 0 or null mean the whole building.
        foreach (var map in itemMaps.Where(map => map.Object_ID == building.ID && map.Entrance_ID is > 0 && !entrances.ContainsKey(map.Entrance_ID!.Value)))
            throw new InvalidOperationException("Влезот на ставката не припаѓа на избраната зграда.");
        var mappedItemIds = itemMaps.Where(map => map.Object_ID == building.ID).Select(map => map.Item_ID).Where(id => id > 0).Distinct().ToList();
        var mappedItems = mappedItemIds.Count == 0 ? new List<JObject>() : (await ReadRowsAsync(connection, "common_invoice_items", $"id in ({string.Join(',', mappedItemIds)}) and coalesce(archived,0)=0", "", "", cancellationToken)).ToList();
        // The documented flag is accepted as either a boolean or the integer 1.
        var documentedItemIds = mappedItems.Where(item => (item.Value<bool?>("is_documented") ?? false) || item.Value<int?>("is_documented") == 1).Select(item => item.Value<int>("id")).ToHashSet();
        // Expense documents are active, belong to this building and to a mapped item, and overlap
        // the period. A missing service period falls back to the document date.
        var expenseDocuments = mappedItemIds.Count == 0 ? new List<JObject>() : (await ReadRowsAsync(connection, "managed_object_incoming_documents", $"object_id={building.ID} and document_kind='expense' and status='active' and standard_item_id in ({string.Join(',', mappedItemIds)}) and coalesce(service_period_from,document_date)<='{periodTo:yyyy-MM-dd}' and coalesce(service_period_to,document_date)>='{periodFrom:yyyy-MM-dd}'", "document_date desc,id desc", "", cancellationToken)).ToList();
        var expenseByMap = new Dictionary<HousingExpenseMap, JObject>();
        var documentUseIds = new HashSet<int>();
        foreach (var map in itemMaps.Where(item => item.Object_ID == building.ID))
        {
            var candidates = HousingExpenseDocuments.Candidates(map, expenseDocuments, year, month);
            JObject? selected = null;
            // If the user picked a document explicitly, it must still be among this period's
            // candidates.
            if (map.ExpenseDocumentId is int supplierDocumentId)
            {
                selected = candidates.FirstOrDefault(row => row.Value<int>("id") == supplierDocumentId) ?? throw new InvalidOperationException(
                    $"Избраниот месечен документ за „{map.Name}“ веќе не е достапен за овој период. Повторно изберете документ.");
                // The stored document total must still equal the price the user reviewed. Any
                // change forces a fresh review.
                if (selected.Value<decimal?>("total_amount") != map.Price) throw new InvalidOperationException(
                    $"Износот на документот за „{map.Name}“ е променет. Отворете ја пресметката повторно за да го прегледате новиот износ.");
            }
            else if (documentedItemIds.Contains(map.Item_ID))
            {
                // Documented items without an explicit choice need exactly one candidate document.
                // Zero or several candidates stop the run.
                if (candidates.Count != 1) throw new InvalidOperationException(
                    $"За „{map.Name}“ изберете конкретен расходен документ во месечната пресметка. Достапни документи: {candidates.Count}.");
                selected = candidates[0];
            }
            if (selected != null)
            {
                HousingExpenseDocuments.Apply(map, selected, year, month);
                // One expense document may back only one item in a run. Otherwise its full amount
                // would be split more than once.
                if (!documentUseIds.Add(selected.Value<int>("id"))) throw new InvalidOperationException("Истиот расходен документ не може да се распредели во полн износ на повеќе ставки во иста пресметка.");
                expenseByMap.Add(map, selected);
            }
        }
        var allocations = itemMaps.Where(map => map.Object_ID == building.ID).ToDictionary(
            map => map, map => HousingExpenseAllocation.Calculate(map, allocationUnits));
        var supplierIds = expenseDocuments.Select(row => row.Value<int?>("supplier_id") ?? 0)
            .Concat(itemMaps.Select(map => map.Supplier_ID ?? 0)).Where(id => id > 0).Distinct().ToList();
        var supplierById = supplierIds.Count == 0 ? new Dictionary<int, JObject>() : (await ReadRowsAsync(connection, "managed_object_suppliers", $"object_id={building.ID} and id in ({string.Join(',', supplierIds)})", "", "", cancellationToken)).ToDictionary(row => row.Value<int>("id"));
        var activeAccounts = (await ReadRowsAsync(connection, "managed_object_bank_accounts", $"object_id={building.ID} and status='ok' and (valid_from is null or valid_from<='{issueDate:yyyy-MM-dd}') and (valid_to is null or valid_to>='{issueDate:yyyy-MM-dd}')", "purpose,id", "", cancellationToken)).ToList();
        string AccountSnapshot(string purpose)
        {
            var matching = activeAccounts.Where(row => string.Equals(row.Value<string>("purpose"), purpose, StringComparison.OrdinalIgnoreCase)).ToList();
            // Both a regular-fund account and a reserve-fund account valid on the issue date are
            // required. All matching accounts are stored as a JSON snapshot on each invoice.
            if (matching.Count == 0) throw new InvalidOperationException("Недостасува активна сметка за " + purpose + ". Членови 42–45 бараат одделни сметки за редовниот и резервниот фонд.");
            return JsonConvert.SerializeObject(matching);
        }
        var regularAccountSnapshot = AccountSnapshot("regular_fund");
        var reserveAccountSnapshot = AccountSnapshot("reserve_fund");
        // First() throws if the building row is gone. The fund balances read here are copied onto
        // every invoice in the run.
        var cachedObject = (await ReadRowsAsync(connection, "managed_objects", $"id={building.ID}", "", "1", cancellationToken)).First();
        var regularFundBalance = cachedObject.Value<decimal?>("regular_fund") ?? 0m;
        var reserveFundBalance = cachedObject.Value<decimal?>("reserve_fund") ?? 0m;
        // Summed over all targets, not the filtered ones, to match the allocation units.
        var totalArea = allTargets.Sum(target => target.AreaM2);
        // Every unit needs a positive area. Area is the divisor for the reserve share and the
        // basis of the legal split.
        if (allTargets.Any(target => target.AreaM2 <= 0))
            throw new InvalidOperationException("Недостасува валидна површина/сопственички удел за законска распределба (членови 15–17).");
        var invoices = new List<New_Invoice_Data>();
        var enrichment = new List<(string Ident, int CorrectionUid, HousingInvoiceTarget Target, List<(HousingExpenseMap Map, decimal Amount, decimal Share, decimal Basis)> Lines)>();
        foreach (var target in targets)
        {
            var baseIdent = $"housing-{year:D4}-{month:D2}-{building.ID}-{target.UnitId}";
            // Matches the plain ident and every "-r" revision of it.
            var existingRows = (await ReadRowsAsync(connection, "outgoing_invoices", $"(ident='{baseIdent}' or ident like '{baseIdent}-r%')", "id", "", cancellationToken))
                .ToList();
            // Any earlier invoice for this unit and period that is still live, meaning neither
            // archived nor cancelled, stops the whole run before anything is sent.
            if (existingRows.Any(row => !string.Equals(row.Value<string>("status"), "archived", StringComparison.OrdinalIgnoreCase)
                && !string.Equals(row.Value<string>("status"), "cancelled", StringComparison.OrdinalIgnoreCase)))
                throw new InvalidOperationException($"Веќе постои фактура за периодот и посебниот дел {target.UnitNumber}.");
            // The uid of the most recent earlier invoice, ordered by id, becomes the invoice this
            // one corrects. Zero means a first issue.
            var correctionUid = existingRows.LastOrDefault()?.Value<int?>("uid") ?? 0;
            // A period and unit that already has earlier invoices gets a revision suffix. For
            // example, with two earlier rows for "housing-2024-03-7-15", the new ident is
            // "housing-2024-03-7-15-r3".
            var ident = existingRows.Count == 0 ? baseIdent : $"{baseIdent}-r{existingRows.Count + 1}";
            // Payment is due 15 days after the issue date.
            var invoice = new New_Invoice_Data { Base_Table = "outgoing_invoices", Items_Table = "outgoing_invoice_items", Client_ID = target.Recipient.ID, Ident = ident, Date = issueDate, Document_Date = issueDate, Expire_Date = issueDate.AddDays(15), Subject_ID = building.ID, Subject_Type = 3, PC_Name = Environment.MachineName };
            var allocationLines = new List<(HousingExpenseMap Map, decimal Amount, decimal Share, decimal Basis)>();
            foreach (var map in itemMaps.Where(item => item.Object_ID == building.ID))
                if (allocations[map].TryGetValue(target.UnitId, out var allocation))
                {
                    var share = allocation.Share;
                    var amount = allocation.Amount;
                    // The tax rate is clamped to 0–100 so that it fits the byte fields.
                    invoice.Items.Add(new New_Invoice_Item_Data { Article_ID = map.Item_ID, Name = string.IsNullOrWhiteSpace(map.Name) ? "Ставка" : map.Name, Client_ID = target.Recipient.ID, Quantity = 1, Price_Base = amount, Price_Out = amount, Tax_Out = (byte)Math.Clamp((int)map.Tax, 0, 100), Tax_Percent = (byte)Math.Clamp((int)map.Tax, 0, 100), Date = issueDate, PC_Name = Environment.MachineName });
                    allocationLines.Add((map, amount, share, allocation.Basis));
                }

            // The reserve charge is area times the recipient's price per m², rounded to cents with
            // halves away from zero. For example, 62.5 × 0.35 = 21.875, which becomes 21.88. A
            // missing price gives a zero charge, and the line is still added.
            var monthlyReserve = Math.Round(target.AreaM2 * (target.Recipient.M2_Price ?? 0m), 2, MidpointRounding.AwayFromZero);
            invoice.Items.Add(new New_Invoice_Item_Data { Article_ID = -1, Name = "Фонд за згради", Client_ID = target.Recipient.ID, Quantity = 1, Price_Base = monthlyReserve, Price_Out = monthlyReserve, Date = issueDate, PC_Name = Environment.MachineName });
            invoices.Add(invoice);
            var reserveMap = new HousingExpenseMap(connection)
            {
                Object_ID = building.ID, Item_ID = -1, Name = "Резервен фонд", Price = monthlyReserve,
                Allocation_Method = "area_m2", Fund_Kind = "reserve", Legal_Basis = "Закон за домување, членови 42–45"
            };
            // The reserve share divides by the area of every billable unit in the building, not
            // only the filtered targets. The area check above runs first, so totalArea is positive
            // here. For example, 62.5 m² out of 1,250 m² gives 0.05.
            allocationLines.Add((reserveMap, monthlyReserve, target.AreaM2 / totalArea, target.AreaM2));
            enrichment.Add((ident, correctionUid, target, allocationLines));
        }
        // All invoices are created in one request. The enrichment updates and audit rows that
        // follow are separate calls.
        var result = await ExecuteAsync(connection, new Data_In(connection.User, Operation_Type.New_Invoices) { New_Invoices_Data = new New_Invoices_Data { Database = connection.Database, List = invoices } }, cancellationToken);
        foreach (var entry in enrichment)
        {
            // Each invoice is found again by its ident after the batch insert, because the batch
            // result is not used to get the uid or id. The ident is unique per period, building
            // and unit, including revision suffixes.
            var stored = (await ReadRowsAsync(connection, "outgoing_invoices", "ident='" + entry.Ident + "'", "", "1", cancellationToken)).First();
            var uid = stored.Value<int>("uid");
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
            var storedItems = (await ReadRowsAsync(connection, "outgoing_invoice_items", $"uid={uid} and coalesce(archived,0)=0", "id", "", cancellationToken)).ToList();
            // Stored items are paired with allocation lines by position, ordered by id. This
            // relies on the server storing the items in the order they were added: mapped expense
            // lines first, then the reserve line last. Math.Min keeps a count mismatch from
            // indexing past either list.
            for (var index = 0; index < Math.Min(storedItems.Count, entry.Lines.Count); index++)
            {
                var key = entry.Lines[index]; var evidence = expenseByMap.TryGetValue(key.Map, out var document) ? document : null;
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
            // Each issued or corrected invoice gets an audit row with its ident, period and total.
            await InsertAsync(connection, "managed_object_invoice_audit", new Dictionary<string, object?> { ["object_id"] = building.ID, ["invoice_uid"] = uid, ["action"] = entry.CorrectionUid > 0 ? "corrected" : "issued", ["snapshot_json"] = JsonConvert.SerializeObject(new { entry.Ident, periodFrom, periodTo, total }), ["user_id"] = connection.User.ID, ["user_name"] = connection.User.Display_Name, ["created_time"] = DateTime.Now }, cancellationToken);
        }
        return result;
    }
}
