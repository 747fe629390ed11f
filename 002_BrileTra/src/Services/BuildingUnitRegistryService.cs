/*
 * Reads and writes the unit registry of one building through the gateway, using the connection and
 * user given at construction. LoadAsync fetches units, holder periods and details in one round
 * trip. It fetches parties, leases and beneficiaries in a second round trip keyed by the unit ids.
 * It then attaches everything to the units and marks today's invoice holder. The save methods
 * write through UpdateAsync or InsertAsync, chosen by whether the record's ID is positive, and
 * Ensure turns any unsuccessful result into InvalidOperationException. Holder periods are kept
 * non-overlapping: each new holder start closes the open periods through CloseHolderAsync.
 */
using BrileTra.Infrastructure;
using BrileTra.Models;
using Newtonsoft.Json.Linq;
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using System.Threading;
using System.Threading.Tasks;
using root;

namespace BrileTra.Services;

/// <summary>
/// The unit registry of one company database: units (special, accessory and common parts), their
/// parties, leases, invoice holders, technical details and beneficiaries. Nothing is deleted:
/// units, parties and leases are archived, and an invoice holder's period is closed by the next
/// holder's start, so the history stays readable for earlier billing months.
/// </summary>
public sealed class BuildingUnitRegistryService
{
    /// <summary>
    /// Table names used in every read and write below. They are public, so other code can address
    /// the same tables.
    /// </summary>
    public const string UnitsTable = "managed_object_units";
    public const string PartiesTable = "managed_object_unit_parties";
    public const string LeasesTable = "managed_object_unit_leases";
    public const string HoldersTable = "managed_object_unit_invoice_holders";
    public const string DetailsTable = "managed_object_unit_details";
    public const string BeneficiariesTable = "managed_object_unit_beneficiaries";

    /// <summary>
    /// Fixed for the service's lifetime. Every call goes to the one company database behind this
    /// connection.
    /// </summary>
    private readonly RootGateway _gateway;
    private readonly User_Connection _connection;
    private readonly User _user;

    public BuildingUnitRegistryService(RootGateway gateway, User_Connection connection, User user)
    {
        _gateway = gateway;
        _connection = connection;
        _user = user;
    }

    /// <summary>An option of the party dialogs: the stored code and its label.</summary>
    public sealed record Option(string Code, string Label);

    /// <summary>
    /// The invoice holder valid on a date as the first party dialog reads it: the year of its start
    /// as text and the month of its start.
    /// </summary>
    public sealed record HolderPeriod(int PartyID, string ValidFrom, int ValidFromMonth);

    /// <summary>
    /// The codes come from BuildingUnitPartyTypes, so a stored party_type matches one of these
    /// options. Each call returns a new array.
    /// </summary>
    public IReadOnlyList<Option> PartyTypes() => new[]
    {
        new Option(BuildingUnitPartyTypes.Individual, "Физичко лице / Individual"),
        new Option(BuildingUnitPartyTypes.Company, "Правно лице / Company")
    };

    /// <summary>
    /// Lists all four roles. Only Owner and Tenant pass ValidateInvoiceHolderChangeAsync as invoice
    /// holders.
    /// </summary>
    public IReadOnlyList<Option> PartyRoles() => new[]
    {
        new Option(BuildingUnitPartyRoles.Owner, "Сопственик / Owner"),
        new Option(BuildingUnitPartyRoles.AuthorizedRepresentative, "Овластен претставник / Authorized representative"),
        new Option(BuildingUnitPartyRoles.Occupant, "Корисник / Occupant"),
        new Option(BuildingUnitPartyRoles.Tenant, "Закупец / Tenant")
    };

    /// <summary>
    /// Options for the lease and party fields that store a municipal submission status.
    /// </summary>
    public IReadOnlyList<Option> MunicipalStatuses() => new[]
    {
        new Option(MunicipalSubmissionStatuses.Pending, "Чека доставување / Pending"),
        new Option(MunicipalSubmissionStatuses.Submitted, "Доставено / Submitted"),
        new Option(MunicipalSubmissionStatuses.NotRequired, "Не е потребно / Not required")
    };

    // ---- reading ---------------------------------------------------------------------------

    /// <summary>
    /// Every unit of the building, archived ones included, with parties, leases, holders,
    /// technical details and beneficiaries attached. A party is marked invoice holder when the
    /// holder period valid today names it.
    /// </summary>
    public async Task<BuildingUnitRegistryData> LoadAsync(int buildingId, CancellationToken cancellationToken = default)
    {
        // Runs before any read, so the registry tables exist when they are queried.
        await _gateway.EnsureBuildingRegistryAsync(_connection, cancellationToken);
        // The three result sets come back in the order given here, so Rows(0), Rows(1) and Rows(2)
        // below are units, holders and details. Holders come newest start first within each unit.
        var first = await _gateway.ReadTablesAsync(_connection, new[]
        {
            new TableReadQuery(UnitsTable, $"object_id = {buildingId}", "entrance_id, floor_id, unit_number, id", ""),
            new TableReadQuery(HoldersTable, $"object_id = {buildingId}", "unit_id, valid_from desc, id desc", ""),
            new TableReadQuery(DetailsTable, $"object_id = {buildingId} and (archived is null or archived = 0)", "unit_id, id", "")
        }, cancellationToken);
        // If the server returns two rows with the same id, ToDictionary throws.
        var units = first.Rows(0).Select(MapUnit).ToList();
        var byId = units.ToDictionary(unit => unit.ID);
        // Holder rows whose unit_id matches no loaded unit are dropped without an error.
        foreach (var row in first.Rows(1))
            if (byId.TryGetValue(Int(row, "unit_id"), out var unit)) unit.InvoiceHolders.Add(MapInvoiceHolder(row));
        // Details arrive ordered by unit_id, then id. If a unit has several non-archived rows, the
        // one with the highest id is assigned last and wins.
        foreach (var row in first.Rows(2).Where(row => Text(row, "status") != "archived"))
            if (byId.TryGetValue(Int(row, "unit_id"), out var unit)) unit.TechnicalDetailsJson = Text(row, "details_json");

        // With no units, the second round trip is skipped, and the filter never gets an empty "in
        // ()" list.
        if (units.Count > 0)
        {
            // For units 12, 15 and 20 this gives "12,15,20", written with invariant digits so the
            // filter text does not depend on the local culture.
            var ids = string.Join(",", units.Select(unit => unit.ID.ToString(CultureInfo.InvariantCulture)));
            // Parties come per unit by role, primary first. Beneficiaries are keyed by the common
            // part they belong to, not by the beneficiary unit.
            var second = await _gateway.ReadTablesAsync(_connection, new[]
            {
                new TableReadQuery(PartiesTable, $"unit_id in ({ids})", "unit_id, role, is_primary desc, id", ""),
                new TableReadQuery(LeasesTable, $"unit_id in ({ids})", "unit_id, start_date, id", ""),
                new TableReadQuery(BeneficiariesTable, $"common_part_unit_id in ({ids}) and (archived is null or archived = 0)", "common_part_unit_id, id", "")
            }, cancellationToken);
            foreach (var row in second.Rows(0))
                if (byId.TryGetValue(Int(row, "unit_id"), out var unit)) unit.Parties.Add(MapParty(row));
            foreach (var row in second.Rows(1))
                if (byId.TryGetValue(Int(row, "unit_id"), out var unit)) unit.Leases.Add(MapLease(row));
            // A beneficiary row attaches the beneficiary's unit id to the common-part unit that
            // owns the row.
            foreach (var row in second.Rows(2).Where(row => Text(row, "status") != "archived"))
                if (byId.TryGetValue(Int(row, "common_part_unit_id"), out var unit)) unit.BeneficiaryUnitIDs.Add(Int(row, "beneficiary_unit_id"));
        }

        foreach (var unit in units)
        {
            // Holder validity is judged against today's date, so the same data can mark a
            // different holder on another day.
            var holder = CurrentHolder(unit, DateTime.Today);
            // An archived party is never marked, even when today's holder period still names it.
            foreach (var party in unit.Parties)
                party.IsInvoiceHolder = holder is not null && holder.PartyID == party.ID && !party.IsArchived;
            // If the named party is not among the unit's loaded parties, the holder's display name
            // is empty.
            foreach (var record in unit.InvoiceHolders)
                record.PartyName = unit.Parties.FirstOrDefault(party => party.ID == record.PartyID)?.DisplayName ?? "";
        }
        return new BuildingUnitRegistryData { Units = units };
    }

    /// <summary>
    /// Returns the newest non-archived detail row of the unit, or null when there is none. The unit
    /// type is read from the units table and is empty if the unit row is missing.
    /// </summary>
    public async Task<BuildingUnitDetailRecord?> LoadDetailAsync(int objectId, int unitId, CancellationToken cancellationToken = default)
    {
        // Limit "1" together with "id desc" picks the highest id.
        var rows = await _gateway.ReadRowsAsync(_connection, DetailsTable,
            $"object_id = {objectId} and unit_id = {unitId} and (archived is null or archived = 0)", "id desc", "1", cancellationToken);
        var row = rows.FirstOrDefault();
        if (row is null) return null;
        var units = await _gateway.ReadRowsAsync(_connection, UnitsTable, $"id = {unitId}", "", "1", cancellationToken);
        return new BuildingUnitDetailRecord
        {
            ID = Int(row, "id"), ObjectID = Int(row, "object_id"), UnitID = Int(row, "unit_id"),
            UnitType = units.Count > 0 ? Text(units[0], "unit_type") : "",
            DetailsJson = string.IsNullOrWhiteSpace(Text(row, "details_json")) ? "{}" : Text(row, "details_json")
        };
    }

    /// <summary>Keeps one active detail row per unit: the stored one is updated, else one is added.</summary>
    public async Task SaveDetailAsync(BuildingUnitDetailRecord detail, CancellationToken cancellationToken = default)
    {
        // The row is always written as active and not archived. Blank JSON is stored as "{}", the
        // same value LoadDetailAsync returns for a blank row.
        var values = new Dictionary<string, object?>
        {
            ["object_id"] = detail.ObjectID, ["unit_id"] = detail.UnitID,
            ["details_json"] = string.IsNullOrWhiteSpace(detail.DetailsJson) ? "{}" : detail.DetailsJson,
            ["status"] = "active", ["archived"] = false
        };
        // Without a known id, the unit's current row is looked up first, so a save updates it
        // instead of adding a second active row.
        if (detail.ID <= 0)
            detail.ID = (await LoadDetailAsync(detail.ObjectID, detail.UnitID, cancellationToken))?.ID ?? 0;
        if (detail.ID > 0)
            Ensure(await _gateway.UpdateAsync(_connection, DetailsTable, detail.ID, values, cancellationToken));
        else
            detail.ID = Ensure(await _gateway.InsertAsync(_connection, DetailsTable, values, cancellationToken)).Last_Insert_ID ?? 0;
    }

    // ---- units -----------------------------------------------------------------------------

    public async Task<int> InsertUnitAsync(BuildingUnitRecord unit, CancellationToken cancellationToken = default)
    {
        // Id 0 tells the gateway to add a unit. Beneficiaries travel in the same call. Technical
        // details are saved afterwards because they need the new unit id.
        var result = await _gateway.SaveRegistryUnitAsync(_connection, 0, UnitValues(unit), unit.BeneficiaryUnitIDs, cancellationToken);
        unit.ID = result.Last_Insert_ID ?? 0;
        await SaveTechnicalDetailsAsync(unit, cancellationToken);
        return unit.ID;
    }

    public async Task UpdateUnitAsync(BuildingUnitRecord unit, CancellationToken cancellationToken = default)
    {
        // Checked before any write, so an unsaved record never reaches the gateway.
        if (unit.ID <= 0) throw new InvalidOperationException("Посебниот дел не е зачуван.");
        await _gateway.SaveRegistryUnitAsync(_connection, unit.ID, UnitValues(unit), unit.BeneficiaryUnitIDs, cancellationToken);
        await SaveTechnicalDetailsAsync(unit, cancellationToken);
    }

    /// <summary>
    /// Archives the unit together with what still hangs off it: its active parties and leases are
    /// closed today and its open holder period ends today.
    /// </summary>
    public async Task ArchiveUnitAsync(BuildingUnitRecord? unit, CancellationToken cancellationToken = default)
    {
        // A null or unsaved unit is a no-op.
        if (unit is null || unit.ID <= 0) return;
        // Leases are closed first, then parties. Archiving each party also closes the holder
        // periods that name it.
        foreach (var lease in unit.Leases.Where(lease => !lease.IsArchived))
            await ArchiveLeaseAsync(unit.ObjectID, lease, cancellationToken);
        foreach (var party in unit.Parties.Where(party => !party.IsArchived))
            await ArchivePartyAsync(unit.ObjectID, party, cancellationToken);
        // Today as the end means the next start is tomorrow, so the unit's remaining open periods
        // get valid_to today.
        await CloseHolderPeriodsAsync(unit, DateTime.Today, cancellationToken);
        // Only the status field is sent. The current beneficiary list is passed along with it.
        await _gateway.SaveRegistryUnitAsync(_connection, unit.ID, new Dictionary<string, object?> { ["status"] = "archived" },
            unit.BeneficiaryUnitIDs, cancellationToken);
        // Updates the caller's copy, so it matches the stored row without a reload.
        unit.Status = "archived";
    }

    // ---- parties ---------------------------------------------------------------------------

    /// <summary>Adds (ID 0) or updates a party; returns its id.</summary>
    public async Task<int> SavePartyAsync(int buildingId, BuildingUnitPartyRecord party, CancellationToken cancellationToken = default)
    {
        // Thrown before anything is written. The overload that takes a unit sets UnitID first.
        if (party.UnitID <= 0) throw new InvalidOperationException("Лицето не е поврзано со посебен дел.");
        // The display name is rebuilt on every save from the type, name and company fields, so a
        // value the caller typed in is replaced.
        party.DisplayName = DisplayName(party);
        var values = PartyValues(party);
        // A positive ID updates that row. Otherwise a row is inserted and its new id is written
        // back to the record.
        if (party.ID > 0)
            Ensure(await _gateway.UpdateAsync(_connection, PartiesTable, party.ID, values, cancellationToken));
        else
            party.ID = Ensure(await _gateway.InsertAsync(_connection, PartiesTable, values, cancellationToken)).Last_Insert_ID ?? 0;
        return party.ID;
    }

    /// <summary>The first party dialog's save of an edited party; the party belongs to the unit.</summary>
    public Task<int> SavePartyAsync(int buildingId, BuildingUnitRecord unit, BuildingUnitPartyRecord party, CancellationToken cancellationToken = default)
    {
        // Binds the party to the unit, so the UnitID check in the core overload passes for a saved
        // unit.
        party.UnitID = unit.ID;
        return SavePartyAsync(buildingId, party, cancellationToken);
    }

    /// <summary>
    /// The first party dialog's save of a new party: it is added to the unit and, when it is the
    /// invoice holder, it holds the invoices from its start (or today).
    /// </summary>
    public async Task<int> SaveOwnerAsync(int buildingId, BuildingUnitRecord unit, BuildingUnitPartyRecord party, CancellationToken cancellationToken = default)
    {
        // Forcing ID to 0 makes this an insert, even if the record carried an id.
        party.ID = 0;
        var id = await SavePartyAsync(buildingId, unit, party, cancellationToken);
        // The holder change starts at the party's own start date when it has one, else today.
        if (party.IsInvoiceHolder)
            await SetInvoiceHolderAsync(buildingId, unit, party, cancellationToken, party.ValidFrom ?? DateTime.Today);
        return id;
    }

    /// <summary>
    /// A new party of the unit from the party editor: when it is the primary contact, the unit's
    /// other active primary party of the same role stops being primary; the party is then added
    /// with its documentary evidence and its start date.
    /// </summary>
    public async Task<int> ArchiveActiveRoleAsync(BuildingUnitPartyRecord party, string rightDescription, DateTime fromDate, int unitId, CancellationToken cancellationToken = default)
    {
        // The unit id must be set before the save, or SavePartyAsync rejects the party.
        party.UnitID = unitId;
        // Ensures only one active primary party per role. Other parties stay primary, but only the
        // flag changes; they are not archived.
        if (party.IsPrimary)
            foreach (var other in (await ReadPartiesAsync(unitId, cancellationToken))
                         .Where(other => !other.IsArchived && other.IsPrimary && other.Role == party.Role && other.ID != party.ID))
            {
                other.IsPrimary = false;
                // Each demoted party is saved one at a time. If a later save fails, the earlier
                // ones stay demoted.
                await SavePartyAsync(0, other, cancellationToken);
            }
        // Evidence is replaced only when a description is given. ValidFrom is filled only when the
        // party has none.
        ApplyRight(party, rightDescription, fromDate);
        // ID is reset after ApplyRight, so the party is always added as a new row.
        party.ID = 0;
        return await SavePartyAsync(0, party, cancellationToken);
    }

    /// <summary>
    /// A stored party whose role changed: the stored row is kept as history (closed the day
    /// before the new start and archived) and the party continues as a new row from that date.
    /// The party keeps its old id, so the caller can still find the leases that named it.
    /// </summary>
    public async Task<int> EditHistoricalOwnerAsync(BuildingUnitPartyRecord party, string rightDescription, DateTime fromDate, int unitId, CancellationToken cancellationToken = default)
    {
        // The stored row is reloaded, so the history is closed from database values and not from
        // edits made in the dialog.
        var stored = (await ReadPartiesAsync(unitId, cancellationToken)).FirstOrDefault(candidate => candidate.ID == party.ID)
                     ?? throw new InvalidOperationException("Лицето повеќе не постои во регистарот.");
        // A new start on the 10th closes the old row on the 9th. If the old row started after that
        // day, its end is set to its own start, so the period is never reversed.
        var historyEnd = fromDate.Date.AddDays(-1);
        stored.ValidTo = stored.ValidFrom is { } start && start.Date > historyEnd ? start.Date : historyEnd;
        stored.Status = "archived";
        await SavePartyAsync(0, stored, cancellationToken);

        // The edited party is copied, so the caller's record keeps its old ID while a new row is
        // inserted.
        var copy = new BuildingUnitPartyRecord();
        CopyParty(party, copy);
        copy.ID = 0;
        copy.UnitID = unitId;
        copy.Status = "active";
        copy.ValidTo = null;
        // ApplyRight runs before ValidFrom is set. The copy still carries the old start, so
        // ApplyRight would keep it; the next line then forces the new start.
        ApplyRight(copy, rightDescription, fromDate);
        copy.ValidFrom = fromDate.Date;
        return await SavePartyAsync(0, copy, cancellationToken);
    }

    /// <summary>Archives the unit's active leases whose tenant is the given party.</summary>
    public async Task ArchiveHistoricalLeasesWithTenantLinksAsync(int unitId, int partyId, CancellationToken cancellationToken = default)
    {
        // Leases are read fresh from the database. Already archived leases keep their end date.
        foreach (var lease in (await ReadLeasesAsync(unitId, cancellationToken)).Where(lease => !lease.IsArchived && lease.TenantPartyID == partyId))
            await ArchiveLeaseAsync(lease, cancellationToken);
    }

    /// <summary>Updates a stored party with its evidence and, when it has none yet, its start date.</summary>
    public Task<int> UpdatePartyAsync(BuildingUnitPartyRecord party, string rightDescription, DateTime fromDate, int unitId, CancellationToken cancellationToken = default)
    {
        // A party that already has a ValidFrom keeps it. Only empty starts take fromDate.
        party.UnitID = unitId;
        ApplyRight(party, rightDescription, fromDate);
        return SavePartyAsync(0, party, cancellationToken);
    }

    /// <summary>
    /// Closes a party: archived, valid until today when it had no end. When it held the unit's
    /// invoices, the holder period ends today too.
    /// </summary>
    public async Task ArchivePartyAsync(int buildingId, BuildingUnitPartyRecord party, CancellationToken cancellationToken = default)
    {
        // An unsaved party is a no-op.
        if (party.ID <= 0) return;
        // An end date that is already set is kept. Only an open party ends today.
        party.ValidTo ??= DateTime.Today;
        party.Status = "archived";
        // Clearing is_primary lets another party of the role become primary without conflict.
        Ensure(await _gateway.UpdateAsync(_connection, PartiesTable, party.ID, new Dictionary<string, object?>
        {
            ["status"] = "archived", ["valid_to"] = party.ValidTo, ["is_primary"] = false
        }, cancellationToken));
        // The holder period ends today like the party, so the next period would start tomorrow.
        foreach (var holder in await ReadOpenHoldersAsync($"party_id = {party.ID}", cancellationToken))
            await CloseHolderAsync(holder, DateTime.Today.AddDays(1), cancellationToken);
    }

    /// <summary>
    /// Sets the unit id on the record, then archives it through the overload above.
    /// </summary>
    public Task ArchivePartyAsync(BuildingUnitPartyRecord party, int unitId, CancellationToken cancellationToken = default)
    {
        party.UnitID = unitId;
        return ArchivePartyAsync(0, party, cancellationToken);
    }

    // ---- leases ----------------------------------------------------------------------------

    public async Task<int> SaveLeaseAsync(int buildingId, BuildingUnitLeaseRecord lease, CancellationToken cancellationToken = default)
    {
        // Both ids are checked before any write.
        if (lease.UnitID <= 0 || lease.TenantPartyID <= 0)
            throw new InvalidOperationException("Закупот мора да има посебен дел и закупец.");
        // The dates are compared only when both are set. An open-ended lease passes.
        if (lease.EndDate is { } end && lease.StartDate is { } start && end.Date < start.Date)
            throw new InvalidOperationException("Крајот на закупот не може да биде пред почетокот.");
        // A blank status is stored as active. Null texts are stored as empty strings, while null
        // dates stay null.
        var values = new Dictionary<string, object?>
        {
            ["unit_id"] = lease.UnitID, ["tenant_party_id"] = lease.TenantPartyID,
            ["status"] = string.IsNullOrWhiteSpace(lease.Status) ? "active" : lease.Status,
            ["start_date"] = lease.StartDate, ["end_date"] = lease.EndDate,
            ["contract_number"] = lease.ContractNumber ?? "", ["document_reference"] = lease.DocumentReference ?? "",
            ["municipal_submission_status"] = lease.MunicipalSubmissionStatus ?? "",
            ["municipal_submission_date"] = lease.MunicipalSubmissionDate,
            ["municipal_submission_reference"] = lease.MunicipalSubmissionReference ?? "",
            ["note"] = lease.Note ?? ""
        };
        // A positive ID updates that row. Otherwise a row is inserted and its new id is written
        // back.
        if (lease.ID > 0)
            Ensure(await _gateway.UpdateAsync(_connection, LeasesTable, lease.ID, values, cancellationToken));
        else
            lease.ID = Ensure(await _gateway.InsertAsync(_connection, LeasesTable, values, cancellationToken)).Last_Insert_ID ?? 0;
        return lease.ID;
    }

    /// <summary>Archives a lease; one without an end ends today.</summary>
    public async Task ArchiveLeaseAsync(int buildingId, BuildingUnitLeaseRecord lease, CancellationToken cancellationToken = default)
    {
        // An unsaved lease is a no-op.
        if (lease.ID <= 0) return;
        // An end date that is already set is kept.
        lease.EndDate ??= DateTime.Today;
        lease.Status = "archived";
        Ensure(await _gateway.UpdateAsync(_connection, LeasesTable, lease.ID, new Dictionary<string, object?>
        {
            ["status"] = "archived", ["end_date"] = lease.EndDate
        }, cancellationToken));
    }

    /// <summary>
    /// Archives the lease through the overload above.
    /// </summary>
    public Task ArchiveLeaseAsync(BuildingUnitLeaseRecord lease, CancellationToken cancellationToken = default)
        => ArchiveLeaseAsync(0, lease, cancellationToken);

    // ---- invoice holders -------------------------------------------------------------------

    /// <summary>
    /// The holder row valid on the date, taken as the latest start on or before it that no later
    /// start has closed.
    /// </summary>
    public static BuildingUnitInvoiceHolderRecord? CurrentHolder(BuildingUnitRecord unit, DateTime date)
        => unit.InvoiceHolders
            .Where(holder => !holder.IsArchived && BuildingRecordValidity.InPeriod(holder.ValidFrom, holder.ValidTo, date))
            .OrderByDescending(holder => holder.ValidFrom ?? DateTime.MinValue)
            .ThenByDescending(holder => holder.ID)
            .FirstOrDefault();

    /// <summary>
    /// Shapes today's holder for the first party dialog. A holder without a start uses the asked
    /// date instead. For example, a start in March of year Y gives (party id, "Y", 3).
    /// </summary>
    public HolderPeriod? CurrentInvoiceHolder(BuildingUnitRecord unit, DateTime date)
    {
        var holder = CurrentHolder(unit, date);
        if (holder is null) return null;
        var start = holder.ValidFrom ?? date;
        return new HolderPeriod(holder.PartyID, start.Year.ToString(CultureInfo.InvariantCulture), start.Month);
    }

    /// <summary>
    /// Refuses a holder change the registry cannot carry: the person must be a current owner or
    /// tenant of the unit on the start date, a tenant must have a lease covering it, the start may
    /// not lie in the future and may not go back before the start of the holder stored now.
    /// </summary>
    public async Task ValidateInvoiceHolderChangeAsync(int buildingId, BuildingUnitRecord unit, BuildingUnitPartyRecord party,
        DateTime effectiveFrom, CancellationToken cancellationToken = default)
    {
        // The time of day is dropped, so every comparison below is by day.
        var from = effectiveFrom.Date;
        if (from > DateTime.Today)
            throw new InvalidOperationException("Носителот на фактури не може да почне во иднина.");
        // The test runs on the role code only. A null role fails it.
        if (party.Role is not (BuildingUnitPartyRoles.Owner or BuildingUnitPartyRoles.Tenant))
            throw new InvalidOperationException("Носител на фактури може да биде само сопственик или закупец.");
        // The party's own period must contain the start date. Archived parties are always refused.
        if (party.IsArchived || !BuildingRecordValidity.InPeriod(party.ValidFrom, party.ValidTo, from))
            throw new InvalidOperationException("Лицето не важи на датумот од кој треба да ги добива фактурите.");
        // A new party (ID 0) skips this check, because no stored lease can name it yet.
        if (party.Role == BuildingUnitPartyRoles.Tenant && party.ID > 0)
        {
            var leases = await ReadLeasesAsync(unit.ID, cancellationToken);
            if (!leases.Any(lease => lease.TenantPartyID == party.ID && !lease.IsArchived && BuildingRecordValidity.InPeriod(lease.StartDate, lease.EndDate, from)))
                throw new InvalidOperationException("Закупецот нема договор за закуп што важи на почетниот датум.");
        }
        // Only periods that are still open (active, with no end) are read, and they come oldest
        // start first.
        var open = await ReadOpenHoldersAsync($"unit_id = {unit.ID}", cancellationToken);
        // The party's own open period is ignored, so re-dating the current holder is not blocked
        // by itself. For an unsaved party every open period counts.
        var current = open.Where(holder => holder.PartyID != party.ID || party.ID == 0)
            .OrderByDescending(holder => holder.ValidFrom ?? DateTime.MinValue).FirstOrDefault();
        // If the latest other open period started on the 15th, a change dated the 14th is refused.
        // The 15th is accepted.
        if (current?.ValidFrom is { } currentStart && from < currentStart.Date)
            throw new InvalidOperationException(
                $"Новиот носител не може да почне пред {currentStart:dd.MM.yyyy}, кога почна сегашниот носител.");
    }

    /// <summary>
    /// Makes the party the unit's invoice holder from the date (today when none): the open holder
    /// period ends the day before, or is archived when it would start on or after the date. A null
    /// party only closes the open period.
    /// </summary>
    public async Task SetInvoiceHolderAsync(int buildingId, BuildingUnitRecord unit, BuildingUnitPartyRecord? party,
        CancellationToken cancellationToken = default, DateTime? effectiveFrom = null)
    {
        // The time of day is dropped, so the stored start and the closing of the previous period
        // fall on whole days.
        var from = (effectiveFrom ?? DateTime.Today).Date;
        var open = await ReadOpenHoldersAsync($"unit_id = {unit.ID}", cancellationToken);
        // No change is made when the party already holds the only open period and that period
        // started on or before the date.
        if (party is not null && open.Any(holder => holder.PartyID == party.ID && (holder.ValidFrom ?? DateTime.MinValue).Date <= from)
                             && open.Count == 1)
            return;
        // Each open period ends the day before the new start. A period starting on or after it is
        // archived instead.
        foreach (var holder in open)
            await CloseHolderAsync(holder, from, cancellationToken);
        // A null party stops here, after the open periods are closed.
        if (party is null) return;
        if (party.ID <= 0) throw new InvalidOperationException("Лицето мора да биде зачувано пред да стане носител на фактури.");
        var values = new Dictionary<string, object?>
        {
            ["object_id"] = buildingId > 0 ? buildingId : unit.ObjectID, ["entrance_id"] = unit.EntranceID,
            ["unit_id"] = unit.ID, ["party_id"] = party.ID, ["status"] = "active", ["valid_from"] = from, ["valid_to"] = null,
            // The holder takes the unit's invoices whole.
            ["share_numerator"] = 1m, ["share_denominator"] = 1m
        };
        // A failed insert throws before the local list changes.
        var id = Ensure(await _gateway.InsertAsync(_connection, HoldersTable, values, cancellationToken)).Last_Insert_ID ?? 0;
        // The new period is added to the caller's unit, so CurrentHolder finds it without a
        // reload. The closed periods in that list keep their old values.
        unit.InvoiceHolders.Add(new BuildingUnitInvoiceHolderRecord
        {
            ID = id, ObjectID = unit.ObjectID, EntranceID = unit.EntranceID, UnitID = unit.ID, PartyID = party.ID, ValidFrom = from
        });
        // Only this record is flagged. Other party records in memory keep their flag.
        party.IsInvoiceHolder = true;
    }

    // ---- mapping ---------------------------------------------------------------------------

    public static BuildingUnitRecord MapUnit(JObject row) => new()
    {
        ID = Int(row, "id"), ObjectID = Int(row, "object_id"),
        EntranceID = NullableInt(row, "entrance_id"), FloorID = NullableInt(row, "floor_id"),
        ParentUnitID = NullableInt(row, "parent_unit_id"),
        Entrance = Text(row, "entrance"), Floor = Text(row, "floor"), UnitNumber = Text(row, "unit_number"),
        UnitType = Text(row, "unit_type"), LegalPartKind = Or(Text(row, "legal_part_kind"), BuildingLegalPartKinds.Special),
        SubtypeCode = Text(row, "subtype_code"), UsageStatus = Text(row, "usage_status"),
        ComplianceStatus = Text(row, "compliance_status"), Status = Or(Text(row, "status"), "active"),
        PositionFromLeft = NullableInt(row, "position_from_left"),
        AreaM2 = NullableDecimal(row, "area_m2") ?? NullableDecimal(row, "floor_area_square_meters"),
        OwnershipShare = NullableDecimal(row, "ownership_share"),
        OwnershipShareMethod = Text(row, "ownership_share_method"), OwnershipShareSource = Text(row, "ownership_share_source"),
        OwnershipShareLocked = Bool(row, "ownership_share_locked"),
        TitleDeedNumber = Text(row, "title_deed_number"), CadastralMunicipality = Text(row, "cadastral_municipality"),
        CadastralParcel = Text(row, "cadastral_parcel"), VerificationSource = Text(row, "verification_source"),
        VerifiedBy = Text(row, "verified_by"), VerifiedTime = Date(row, "verified_time"), Note = Text(row, "note")
    };

    /// <summary>
    /// A missing role, type or status falls back to owner, individual or active. An empty
    /// display_name falls back to the gateway's snapshot of the row.
    /// </summary>
    public static BuildingUnitPartyRecord MapParty(JObject row) => new()
    {
        ID = Int(row, "id"), UnitID = Int(row, "unit_id"),
        RepresentedOwnerPartyID = NullableInt(row, "represented_owner_party_id"),
        LegacyResidentID = NullableInt(row, "legacy_resident_id"),
        Role = Or(Text(row, "role"), BuildingUnitPartyRoles.Owner), PartyType = Or(Text(row, "party_type"), BuildingUnitPartyTypes.Individual),
        Name = Text(row, "name"), Surname = Text(row, "surname"), CompanyName = Text(row, "company_name"),
        DisplayName = Or(Text(row, "display_name"), RootGateway.RelationshipSnapshot(row)),
        PersonalID = Text(row, "personal_id"), TaxNumber = Text(row, "tax_number"), Phone = Text(row, "phone"),
        Email = Text(row, "email"), Address = Text(row, "address"), SharePercent = NullableDecimal(row, "share_percent"),
        ValidFrom = Date(row, "valid_from"), ValidTo = Date(row, "valid_to"), IsPrimary = Bool(row, "is_primary"),
        Status = Or(Text(row, "status"), "active"),
        IsSolePartyWithoutLandlord = Bool(row, "is_sole_party_without_landlord"),
        EvidenceDocumentReference = Text(row, "evidence_reference"), EvidenceDocumentDate = Date(row, "evidence_date"),
        MunicipalSubmissionStatus = Text(row, "municipal_submission_status"),
        MunicipalSubmissionDate = Date(row, "municipal_submission_date"),
        MunicipalSubmissionReference = Text(row, "municipal_submission_reference"),
        PersonalDataBasis = Text(row, "personal_data_basis"), PersonalDataNoticeDate = Date(row, "personal_data_notice_date")
    };

    /// <summary>
    /// A missing status reads as active. A missing tenant id reads as 0.
    /// </summary>
    public static BuildingUnitLeaseRecord MapLease(JObject row) => new()
    {
        ID = Int(row, "id"), UnitID = Int(row, "unit_id"), TenantPartyID = Int(row, "tenant_party_id"),
        StartDate = Date(row, "start_date"), EndDate = Date(row, "end_date"),
        ContractNumber = Text(row, "contract_number"), DocumentReference = Text(row, "document_reference"),
        MunicipalSubmissionStatus = Text(row, "municipal_submission_status"),
        MunicipalSubmissionDate = Date(row, "municipal_submission_date"),
        MunicipalSubmissionReference = Text(row, "municipal_submission_reference"),
        Note = Text(row, "note"), Status = Or(Text(row, "status"), "active")
    };

    /// <summary>
    /// Rows are mapped whatever their status, so LoadAsync keeps closed and archived periods as
    /// history.
    /// </summary>
    public static BuildingUnitInvoiceHolderRecord MapInvoiceHolder(JObject row) => new()
    {
        ID = Int(row, "id"), ObjectID = Int(row, "object_id"), EntranceID = NullableInt(row, "entrance_id"),
        UnitID = Int(row, "unit_id"), PartyID = Int(row, "party_id"),
        ValidFrom = Date(row, "valid_from"), ValidTo = Date(row, "valid_to"), Status = Or(Text(row, "status"), "active")
    };

    // ---- helpers ---------------------------------------------------------------------------

    private static Dictionary<string, object?> UnitValues(BuildingUnitRecord unit) => new()
    {
        ["object_id"] = unit.ObjectID, ["entrance_id"] = unit.EntranceID, ["floor_id"] = unit.FloorID,
        ["entrance"] = unit.Entrance ?? "", ["floor"] = unit.Floor ?? "", ["unit_number"] = unit.UnitNumber?.Trim() ?? "",
        ["unit_type"] = unit.UnitType ?? "", ["legal_part_kind"] = string.IsNullOrWhiteSpace(unit.LegalPartKind) ? BuildingLegalPartKinds.Unclassified : unit.LegalPartKind,
        ["subtype_code"] = unit.SubtypeCode ?? "", ["status"] = string.IsNullOrWhiteSpace(unit.Status) ? "active" : unit.Status,
        ["area_m2"] = unit.AreaM2, ["ownership_share"] = unit.OwnershipShare,
        ["ownership_share_method"] = unit.OwnershipShareMethod ?? "", ["ownership_share_locked"] = unit.OwnershipShareLocked,
        ["ownership_share_source"] = unit.OwnershipShareSource ?? "", ["usage_status"] = unit.UsageStatus ?? "",
        ["parent_unit_id"] = unit.ParentUnitID, ["position_from_left"] = unit.PositionFromLeft,
        ["title_deed_number"] = unit.TitleDeedNumber ?? "", ["cadastral_municipality"] = unit.CadastralMunicipality ?? "",
        ["cadastral_parcel"] = unit.CadastralParcel ?? "", ["compliance_status"] = unit.ComplianceStatus ?? "",
        ["verification_source"] = unit.VerificationSource ?? "", ["verified_by"] = unit.VerifiedBy ?? "",
        ["verified_time"] = unit.VerifiedTime, ["note"] = unit.Note ?? ""
    };

    /// <summary>
    /// A null role or party type is stored as owner or individual, and a blank status as active.
    /// Null texts are stored as empty strings.
    /// </summary>
    private static Dictionary<string, object?> PartyValues(BuildingUnitPartyRecord party) => new()
    {
        ["unit_id"] = party.UnitID, ["role"] = party.Role ?? BuildingUnitPartyRoles.Owner,
        ["status"] = string.IsNullOrWhiteSpace(party.Status) ? "active" : party.Status,
        ["is_primary"] = party.IsPrimary, ["valid_from"] = party.ValidFrom, ["valid_to"] = party.ValidTo,
        ["name"] = party.Name ?? "", ["surname"] = party.Surname ?? "", ["company_name"] = party.CompanyName ?? "",
        ["display_name"] = party.DisplayName ?? "", ["party_type"] = party.PartyType ?? BuildingUnitPartyTypes.Individual,
        ["personal_id"] = party.PersonalID ?? "", ["tax_number"] = party.TaxNumber ?? "", ["share_percent"] = party.SharePercent,
        ["legacy_resident_id"] = party.LegacyResidentID, ["phone"] = party.Phone ?? "", ["email"] = party.Email ?? "",
        ["address"] = party.Address ?? "", ["represented_owner_party_id"] = party.RepresentedOwnerPartyID,
        ["is_sole_party_without_landlord"] = party.IsSolePartyWithoutLandlord,
        ["municipal_submission_status"] = party.MunicipalSubmissionStatus ?? "",
        ["municipal_submission_date"] = party.MunicipalSubmissionDate,
        ["municipal_submission_reference"] = party.MunicipalSubmissionReference ?? "",
        ["evidence_reference"] = party.EvidenceDocumentReference ?? "", ["evidence_date"] = party.EvidenceDocumentDate,
        ["personal_data_basis"] = party.PersonalDataBasis ?? "", ["personal_data_notice_date"] = party.PersonalDataNoticeDate
    };

    /// <summary>A company's name, otherwise "name surname".</summary>
    private static string DisplayName(BuildingUnitPartyRecord party)
        => party.PartyType == BuildingUnitPartyTypes.Company && !string.IsNullOrWhiteSpace(party.CompanyName)
            ? party.CompanyName.Trim()
            : Or($"{party.Name} {party.Surname}".Trim(), party.CompanyName?.Trim() ?? "");

    /// <summary>
    /// A blank description leaves the stored evidence untouched. The description is trimmed before
    /// it is stored.
    /// </summary>
    private static void ApplyRight(BuildingUnitPartyRecord party, string rightDescription, DateTime fromDate)
    {
        if (!string.IsNullOrWhiteSpace(rightDescription)) party.EvidenceDocumentReference = rightDescription.Trim();
        // An existing start is kept, so updating a party never moves its start.
        party.ValidFrom ??= fromDate.Date;
    }

    /// <summary>
    /// Copies every public readable and writable property by reference, so both records share any
    /// reference-typed values.
    /// </summary>
    private static void CopyParty(BuildingUnitPartyRecord source, BuildingUnitPartyRecord target)
    {
        foreach (var property in typeof(BuildingUnitPartyRecord).GetProperties().Where(p => p.CanRead && p.CanWrite))
            property.SetValue(target, property.GetValue(source));
    }

    /// <summary>
    /// Nothing is written when the unit has no details JSON. An existing row is kept as it was.
    /// </summary>
    private async Task SaveTechnicalDetailsAsync(BuildingUnitRecord unit, CancellationToken cancellationToken)
    {
        if (string.IsNullOrWhiteSpace(unit.TechnicalDetailsJson)) return;
        await SaveDetailAsync(new BuildingUnitDetailRecord
        {
            ObjectID = unit.ObjectID, UnitID = unit.ID, UnitType = unit.UnitType, DetailsJson = unit.TechnicalDetailsJson
        }, cancellationToken);
    }

    /// <summary>
    /// Returns the unit's parties, archived ones included, ordered by id.
    /// </summary>
    private async Task<List<BuildingUnitPartyRecord>> ReadPartiesAsync(int unitId, CancellationToken cancellationToken)
        => (await _gateway.ReadRowsAsync(_connection, PartiesTable, $"unit_id = {unitId}", "id", "", cancellationToken)).Select(MapParty).ToList();

    /// <summary>
    /// Returns the unit's leases, archived ones included, ordered by id.
    /// </summary>
    private async Task<List<BuildingUnitLeaseRecord>> ReadLeasesAsync(int unitId, CancellationToken cancellationToken)
        => (await _gateway.ReadRowsAsync(_connection, LeasesTable, $"unit_id = {unitId}", "id", "", cancellationToken)).Select(MapLease).ToList();

    /// <summary>
    /// The filter given is joined with "and". The result is only the active periods without an end,
    /// oldest start first.
    /// </summary>
    private async Task<List<BuildingUnitInvoiceHolderRecord>> ReadOpenHoldersAsync(string filter, CancellationToken cancellationToken)
        => (await _gateway.ReadRowsAsync(_connection, HoldersTable, $"{filter} and status = 'active' and valid_to is null", "valid_from, id", "", cancellationToken))
            .Select(MapInvoiceHolder).ToList();

    /// <summary>
    /// Passing today makes the next start tomorrow, so each open period ends today.
    /// </summary>
    private async Task CloseHolderPeriodsAsync(BuildingUnitRecord unit, DateTime from, CancellationToken cancellationToken)
    {
        foreach (var holder in await ReadOpenHoldersAsync($"unit_id = {unit.ID}", cancellationToken))
            await CloseHolderAsync(holder, from.AddDays(1), cancellationToken);
    }

    /// <summary>An open holder period ends the day before the next start; one that would start on or after it is archived.</summary>
    private async Task CloseHolderAsync(BuildingUnitInvoiceHolderRecord holder, DateTime nextStart, CancellationToken cancellationToken)
    {
        // With the next start on the 10th, a period started on the 5th gets valid_to the 9th. One
        // started on the 10th or later is archived, because it would otherwise end before it
        // begins. A missing start counts as the earliest date, so it gets closed.
        var values = (holder.ValidFrom ?? DateTime.MinValue).Date >= nextStart.Date
            ? new Dictionary<string, object?> { ["status"] = "archived" }
            : new Dictionary<string, object?> { ["valid_to"] = nextStart.Date.AddDays(-1) };
        Ensure(await _gateway.UpdateAsync(_connection, HoldersTable, holder.ID, values, cancellationToken));
    }

    /// <summary>
    /// A null result also throws. An empty message is replaced by a general failure text.
    /// </summary>
    private static Data_Out Ensure(Data_Out result)
    {
        if (result?.Success != true)
            throw new InvalidOperationException(string.IsNullOrWhiteSpace(result?.Message) ? "Серверската операција не успеа." : result.Message);
        return result;
    }

    private static string Or(string value, string fallback) => string.IsNullOrWhiteSpace(value) ? fallback : value;
    /// <summary>
    /// Missing or null keys give an empty string, and the value is trimmed.
    /// </summary>
    private static string Text(JObject row, string key) => row.Value<string>(key)?.Trim() ?? "";
    private static int Int(JObject row, string key) => NullableInt(row, key) ?? 0;
    /// <summary>
    /// Numbers stored as text are parsed too. "12" gives 12, while "12.5" or non-numeric text gives
    /// null.
    /// </summary>
    private static int? NullableInt(JObject row, string key)
        => row[key] is { Type: not JTokenType.Null } token && int.TryParse(token.ToString(), NumberStyles.Integer, CultureInfo.InvariantCulture, out var value) ? value : null;
    private static decimal? NullableDecimal(JObject row, string key)
        => row[key] is { Type: not JTokenType.Null } token && decimal.TryParse(token.ToString(), NumberStyles.Number, CultureInfo.InvariantCulture, out var value) ? value : null;
    /// <summary>
    /// Accepts a JSON boolean or the texts "1", "true" and "True". Anything else, including "0",
    /// gives false.
    /// </summary>
    private static bool Bool(JObject row, string key)
        => row[key] is { Type: not JTokenType.Null } token && (token.Type == JTokenType.Boolean ? token.Value<bool>() : token.ToString() is "1" or "true" or "True");
    /// <summary>
    /// A JSON date or parseable text is cut to its day. Text that does not parse gives null.
    /// </summary>
    private static DateTime? Date(JObject row, string key)
        => row[key] is { Type: not JTokenType.Null } token
           && (token.Type == JTokenType.Date ? token.Value<DateTime?>() : DateTime.TryParse(token.ToString(), CultureInfo.InvariantCulture, DateTimeStyles.None, out var value) ? value : null) is { } date
            ? date.Date : null;
}
