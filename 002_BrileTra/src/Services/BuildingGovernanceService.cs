/*
 * Loads, checks and saves a building's governance documents, which are stored as a JSON body per
 * row together with id, version and status columns. SaveAsync runs Validate and then sends the
 * whole record, serialized to JSON, to SaveGovernanceAsync. Reading goes the other way: Map
 * deserializes body_json and overlays the ID, version and status columns. Validate uses ClauseKeys
 * to get the required clauses for each kind of document.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;
using BrileTra.Infrastructure;
using BrileTra.Models;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using root;

namespace BrileTra.Services;

/// <summary>
/// The gateway and connection from the primary constructor are shared by every method.
/// </summary>
public sealed class BuildingGovernanceService(RootGateway gateway, User_Connection connection)
{
    public const string Table = "managed_object_governance";
    public const string HistoryTable = "managed_object_governance_history";
    /// <summary>
    /// Calls EnsureGovernanceAsync first and lists the newest id first; HistoryAsync skips that
    /// call.
    /// </summary>
    public async Task<List<BuildingGovernanceRecord>> LoadAsync(int objectId)
    { await gateway.EnsureGovernanceAsync(connection); return (await gateway.ReadRowsAsync(connection, Table, $"object_id = {objectId}", "id desc")).Select(Map).ToList(); }

    /// <summary>
    /// Returns the versions of one record, newest version first.
    /// </summary>
    public async Task<List<BuildingGovernanceRecord>> HistoryAsync(int objectId, int id)
    { return (await gateway.ReadRowsAsync(connection, HistoryTable, $"object_id = {objectId} and record_id = {id}", "version desc")).Select(Map).ToList(); }

    /// <summary>
    /// A missing body_json deserializes from "{}" and gives default values. History rows take their
    /// ID from record_id, main rows from id. A status column, when present, overrides the status in
    /// the body.
    /// </summary>
    private static BuildingGovernanceRecord Map(JObject row)
    {
        var r = JsonConvert.DeserializeObject<BuildingGovernanceRecord>(row.Value<string>("body_json") ?? "{}")!;
        r.ID = row.Value<int?>("record_id") ?? row.Value<int>("id"); r.Version = row.Value<int>("version");
        r.Status = row.Value<string>("status") ?? r.Status;
        return r;
    }

    public async Task SaveAsync(BuildingGovernanceRecord record)
    {
        Validate(record); var data = await gateway.SaveGovernanceAsync(connection, JsonConvert.SerializeObject(record));
        // The ID is kept when the gateway returns no insert ID; Version is incremented locally, so
        // 3 becomes 4 without reading the row again.
        record.ID = data.Last_Insert_ID ?? record.ID; record.Version++;
    }
    public static void Validate(BuildingGovernanceRecord r)
    {
        if (r.ObjectID <= 0 || string.IsNullOrWhiteSpace(r.Number) || string.IsNullOrWhiteSpace(r.Title))
            throw new InvalidOperationException("Внесете зграда, број и наслов.");
        // Applied only when both dates are set.
        if (r.EndDate is not null && r.StartDate is not null && r.EndDate < r.StartDate)
            throw new InvalidOperationException("Крајот не може да биде пред почетокот.");
        // An end date exactly two years after the start passes; one day later throws.
        if (r.Kind == "management_contract" && r.StartDate is not null &&
            r.EndDate is not null && r.EndDate.Value > r.StartDate.Value.AddYears(2))
            throw new InvalidOperationException("Член 22: договорот за управување не може да биде подолг од две години.");
        // Any status other than draft or archived counts as confirmed and needs a date and a
        // place.
        if (r.Status != "draft" && r.Status != "archived" && (r.Date is null || string.IsNullOrWhiteSpace(r.Place)))
            throw new InvalidOperationException("За потврден запис се потребни датум и место.");
        if (r.Status != "draft" && r.Status != "archived")
        {
            // An unknown Kind makes ClauseKeys throw, but only for confirmed records, since drafts
            // never reach this call.
            var required = ClauseKeys(r.Kind);
            if (required.Any(k => !r.Clauses.TryGetValue(k, out var v) || string.IsNullOrWhiteSpace(v)))
                throw new InvalidOperationException("Пополнете ги сите задолжителни одредби/податоци.");
            if (r.Participants.Count == 0)
                throw new InvalidOperationException("Внесете учесници и потписници.");
        }
        // Applies in every status; Base64 turns 3 bytes into 4 characters, so 600,000 characters
        // hold about 450,000 bytes.
        if (r.Attachments.Sum(a => a.ContentBase64.Length) > 600_000)
            throw new InvalidOperationException("Прилозите за еден запис нека бидат до 450 KB вкупно.");
    }
    /// <summary>
    /// mutual_contract needs article11_1 through article11_17, which is 17 keys; the other kinds
    /// use fixed lists.
    /// </summary>
    public static string[] ClauseKeys(string kind) => kind switch
    {
        "mutual_contract" => Enumerable.Range(1, 17).Select(i => "article11_" + i).ToArray(),
        "management_contract" => new[] { "parties", "building", "services", "fee_and_due", "rights", "termination", "mutual_document" },
        "lease_contract" => new[] { "parties", "premises", "rent_and_due", "costs", "use_and_maintenance", "termination", "notary" },
        "meeting" => new[] { "agenda", "minutes", "invitation_delivery" },
        "decision" => new[] { "proposal", "reason", "implementation", "deadline" },
        _ => throw new InvalidOperationException("Непознат вид на документ.")
    };
}
