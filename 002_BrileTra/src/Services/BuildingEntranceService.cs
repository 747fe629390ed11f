/*
 * Manages the entrances of a managed object through RootGateway, stamping each write with this
 * instance's user and a local timestamp. LoadAndMigrateAsync runs under a static gate shared by
 * all instances. It ensures the registry, creates entrances from the free-text entrance values of
 * active units (or a single "A") when the object has none, and then links floors and units that
 * lack an entrance_id. RegisterAsync and UpdateAsync re-read the active entrances to keep codes
 * unique case-insensitively and to leave a single main entrance. ChangeCodeAsync builds on
 * UpdateAsync, and ArchiveAsync refuses entrances that still hold active floors or units.
 */
using System.Globalization;
using BrileTra.Infrastructure;
using BrileTra.Models;
using Newtonsoft.Json.Linq;
using root;

namespace BrileTra.Services;

public sealed class BuildingEntranceService
{
    /// <summary>
    /// Every entrance read and write in this class targets this table.
    /// </summary>
    public const string EntrancesTable = "managed_object_entrances";

    private readonly RootGateway _gateway;
    private readonly User_Connection _connection;
    /// <summary>
    /// The connection and user are fixed per instance, and _user.ID fills created_user_id and
    /// updated_user_id on every insert and update.
    /// </summary>
    private readonly User _user;

    public BuildingEntranceService(RootGateway gateway, User_Connection connection, User user)
    {
        _gateway = gateway;
        _connection = connection;
        _user = user;
    }

    // The workspace and its embedded unit registry load at once; one migration at a time keeps
    // the second from finding no entrance and adding another default "A".
    private static readonly SemaphoreSlim MigrationGate = new(1, 1);

    public async Task<IReadOnlyList<BuildingEntranceRecord>> LoadAndMigrateAsync(
        int objectId,
        CancellationToken cancellationToken = default)
    {
        // If cancellation fires while waiting, the try block is never entered, so Release is not
        // called and the semaphore count stays balanced.
        await MigrationGate.WaitAsync(cancellationToken);
        try { return await MigrateAsync(objectId, cancellationToken); }
        finally { MigrationGate.Release(); }
    }

    private async Task<IReadOnlyList<BuildingEntranceRecord>> MigrateAsync(int objectId, CancellationToken cancellationToken)
    {
        // Runs on every migration call, before any entrance is read.
        await _gateway.EnsureBuildingRegistryAsync(_connection, cancellationToken);
        var entrances = (await LoadAsync(objectId, cancellationToken)).ToList();
        // Entrances are created only when the object has no active entrance; otherwise only the
        // linking step at the end runs.
        if (entrances.Count == 0)
        {
            var unitRows = await _gateway.ReadRowsAsync(
                _connection,
                "managed_object_units",
                $"object_id = {objectId} and status = 'active'",
                "entrance, id",
                cancellationToken: cancellationToken);
            // Trims, drops blanks and merges case variants, keeping the first spelling seen in
            // read order: values "B", " b", "C" read in that order yield ["B", "C"].
            var legacyCodes = unitRows
                .Select(row => Text(row, "entrance").Trim())
                .Where(value => !string.IsNullOrWhiteSpace(value))
                .Distinct(StringComparer.CurrentCultureIgnoreCase)
                .ToList();
            if (legacyCodes.Count == 0)
            {
                // With no legacy text on any active unit, a single default entrance "A" is
                // created.
                legacyCodes.Add("A");
            }

            for (var index = 0; index < legacyCodes.Count; index++)
            {
                try
                {
                    // The first code becomes the main entrance and sort orders run 1, 2, 3 in list
                    // order, so ["B", "C"] gives B as main with sort 1 and C with sort 2.
                    await RegisterAsync(
                        objectId,
                        legacyCodes[index],
                        string.Empty,
                        string.Empty,
                        isMain: index == 0,
                        index + 1,
                        cancellationToken);
                }
                catch (InvalidOperationException)
                {
                    // An InvalidOperationException from registration is swallowed only when an
                    // active entrance with that code exists after the failure; otherwise it is
                    // rethrown and the migration stops.
                    if (!(await LoadAsync(objectId, cancellationToken)).Any(item =>
                            item.Code.Equals(legacyCodes[index], StringComparison.OrdinalIgnoreCase)))
                    {
                        throw;
                    }
                }
            }

            // Reloaded so the returned list carries the database ids and LoadAsync's ordering.
            entrances = (await LoadAsync(objectId, cancellationToken)).ToList();
        }

        // Runs on every call, so floors and units stored later without an entrance_id are linked
        // on the next load.
        await AssignLegacyRecordsAsync(objectId, entrances, cancellationToken);
        return entrances;
    }

    public async Task<IReadOnlyList<BuildingEntranceRecord>> LoadAsync(
        int objectId,
        CancellationToken cancellationToken = default)
    {
        // Only active rows are read, ordered so a flagged main entrance comes first, then by
        // sort_order, code and id.
        var rows = await _gateway.ReadRowsAsync(
            _connection,
            EntrancesTable,
            $"object_id = {objectId} and status = 'active'",
            "is_main desc, sort_order, code, id",
            cancellationToken: cancellationToken);
        return rows.Select(Map).ToList();
    }

    public async Task<BuildingEntranceRecord> RegisterAsync(
        int objectId,
        string code,
        string name,
        string addressSuffix,
        bool isMain,
        int sortOrder,
        CancellationToken cancellationToken = default)
    {
        // The code is trimmed before both the blank check and the uniqueness check, so "  A "
        // collides with an existing "a".
        var normalizedCode = code.Trim();
        if (string.IsNullOrWhiteSpace(normalizedCode))
        {
            throw new ArgumentException("Внесете ознака за влезот.", nameof(code));
        }

        var existing = await LoadAsync(objectId, cancellationToken);
        // Duplicates are sought only among active entrances, so the code of an archived entrance
        // can be registered again.
        if (existing.Any(item => item.Code.Equals(normalizedCode, StringComparison.CurrentCultureIgnoreCase)))
        {
            throw new InvalidOperationException("Веќе постои активен влез со оваа ознака.");
        }

        if (isMain)
        {
            // Every entrance loaded above that is flagged main is demoted before the insert, so
            // the new row becomes the only main one among them.
            await ClearMainFlagAsync(existing, cancellationToken);
        }

        // One DateTime.Now value feeds both timestamp columns and the returned record.
        var now = DateTime.Now;
        var result = await _gateway.InsertAsync(
            _connection,
            EntrancesTable,
            new Dictionary<string, object?>
            {
                ["object_id"] = objectId,
                ["code"] = normalizedCode,
                ["name"] = name.Trim(),
                ["address_suffix"] = addressSuffix.Trim(),
                ["sort_order"] = sortOrder,
                ["is_main"] = isMain ? 1 : 0,
                ["note"] = string.Empty,
                ["status"] = "active",
                ["created_user_id"] = _user.ID,
                ["created_time"] = Timestamp(now),
                ["updated_user_id"] = _user.ID,
                ["updated_time"] = Timestamp(now)
            },
            cancellationToken);
        // A null id becomes 0 and, like any non-positive id, raises InvalidOperationException.
        var id = result.Last_Insert_ID ?? 0;
        if (id <= 0)
        {
            throw new InvalidOperationException("Серверот не го врати идентификаторот на влезот.");
        }

        // Built from the inputs rather than re-read from the table; Note and Status keep whatever
        // defaults the record type sets.
        return new BuildingEntranceRecord
        {
            ID = id,
            ObjectID = objectId,
            Code = normalizedCode,
            Name = name.Trim(),
            AddressSuffix = addressSuffix.Trim(),
            SortOrder = sortOrder,
            IsMain = isMain,
            CreatedUserID = _user.ID,
            CreatedTime = now,
            UpdatedUserID = _user.ID,
            UpdatedTime = now
        };
    }

    public async Task UpdateAsync(
        BuildingEntranceRecord entrance,
        CancellationToken cancellationToken = default)
    {
        var code = entrance.Code.Trim();
        if (string.IsNullOrWhiteSpace(code))
        {
            // Unlike RegisterAsync, a blank code here raises InvalidOperationException rather than
            // ArgumentException.
            throw new InvalidOperationException("Внесете ознака за влезот.");
        }

        var existing = await LoadAsync(entrance.ObjectID, cancellationToken);
        // The record's own ID is excluded, so saving an entrance with its unchanged code passes.
        if (existing.Any(item => item.ID != entrance.ID &&
                                 item.Code.Equals(code, StringComparison.CurrentCultureIgnoreCase)))
        {
            throw new InvalidOperationException("Веќе постои активен влез со оваа ознака.");
        }

        if (entrance.IsMain)
        {
            // The entrance being saved is excluded, so it is not demoted just before the update
            // below sets its flag again.
            await ClearMainFlagAsync(existing.Where(item => item.ID != entrance.ID), cancellationToken);
        }

        // Status and the created columns are left untouched; every other editable column is
        // overwritten from the record.
        await _gateway.UpdateAsync(
            _connection,
            EntrancesTable,
            entrance.ID,
            new Dictionary<string, object?>
            {
                ["code"] = code,
                ["name"] = entrance.Name.Trim(),
                ["address_suffix"] = entrance.AddressSuffix.Trim(),
                ["sort_order"] = entrance.SortOrder,
                ["is_main"] = entrance.IsMain ? 1 : 0,
                ["note"] = entrance.Note.Trim(),
                ["updated_user_id"] = _user.ID,
                ["updated_time"] = Timestamp(DateTime.Now)
            },
            cancellationToken);
    }

    /// <summary>
    /// Gives the entrance a new code (unique among the active entrances, as UpdateAsync checks)
    /// and writes it into the entrance text of its units, so both columns keep agreeing.
    /// </summary>
    public async Task ChangeCodeAsync(
        BuildingEntranceRecord entrance,
        string code,
        CancellationToken cancellationToken = default)
    {
        // The in-memory code is restored if the update throws, so the caller's record never keeps
        // a code the save rejected.
        var previous = entrance.Code;
        entrance.Code = code.Trim();
        try
        {
            await UpdateAsync(entrance, cancellationToken);
        }
        catch
        {
            entrance.Code = previous;
            throw;
        }
        // Units are selected by entrance_id with no status filter, so archived units also receive
        // the new text.
        var units = await _gateway.ReadRowsAsync(
            _connection,
            "managed_object_units",
            $"entrance_id = {entrance.ID}",
            "id",
            cancellationToken: cancellationToken);
        foreach (var unit in units)
        {
            // One update is issued per unit, so a failure partway leaves earlier units with the
            // new text and later ones with the old.
            await _gateway.UpdateAsync(
                _connection,
                "managed_object_units",
                Integer(unit, "id"),
                new Dictionary<string, object?> { ["entrance"] = entrance.Code },
                cancellationToken);
        }
    }

    public async Task ArchiveAsync(
        BuildingEntranceRecord entrance,
        CancellationToken cancellationToken = default)
    {
        // Only active floors and units block archiving; archived ones that still reference the
        // entrance do not.
        var floors = await _gateway.ReadRowsAsync(
            _connection,
            "managed_object_floors",
            $"entrance_id = {entrance.ID} and status = 'active'",
            cancellationToken: cancellationToken);
        var units = await _gateway.ReadRowsAsync(
            _connection,
            "managed_object_units",
            $"entrance_id = {entrance.ID} and status = 'active'",
            cancellationToken: cancellationToken);
        if (floors.Count > 0 || units.Count > 0)
        {
            throw new InvalidOperationException("Влезот има активни катови или посебни делови и не може да се архивира.");
        }

        await _gateway.UpdateAsync(
            _connection,
            EntrancesTable,
            entrance.ID,
            new Dictionary<string, object?>
            {
                ["status"] = "archived",
                ["updated_user_id"] = _user.ID,
                ["updated_time"] = Timestamp(DateTime.Now)
            },
            cancellationToken);
        // The in-memory status changes only after the database write has returned.
        entrance.Status = "archived";
    }

    /// <summary>
    /// Floors with no entrance_id go to the main entrance. Each unit without one is then matched by
    /// its legacy text, then by its floor's entrance, and otherwise falls back to main.
    /// </summary>
    private async Task AssignLegacyRecordsAsync(
        int objectId,
        IReadOnlyList<BuildingEntranceRecord> entrances,
        CancellationToken cancellationToken)
    {
        if (entrances.Count == 0)
        {
            return;
        }

        // Falls back to the first entrance in the list when none is flagged main.
        var main = entrances.FirstOrDefault(item => item.IsMain) ?? entrances[0];
        var floorsWithoutEntrance = await _gateway.ReadRowsAsync(
            _connection,
            "managed_object_floors",
            $"object_id = {objectId} and entrance_id is null",
            "id",
            cancellationToken: cancellationToken);
        foreach (var floor in floorsWithoutEntrance)
        {
            await _gateway.UpdateAsync(
                _connection,
                "managed_object_floors",
                Integer(floor, "id"),
                new Dictionary<string, object?> { ["entrance_id"] = main.ID },
                cancellationToken);
        }

        // Re-read after the floor updates above so the map sees the ids just assigned; floors of
        // every status are included.
        var floors = await _gateway.ReadRowsAsync(
            _connection,
            "managed_object_floors",
            $"object_id = {objectId}",
            "id",
            cancellationToken: cancellationToken);
        // Maps each floor id to its entrance_id, which is null when unset; a unit with no floor_id
        // reads as 0 and matches only a floor whose id is 0.
        var entranceByFloor = floors.ToDictionary(
            row => Integer(row, "id"),
            row => row.Value<int?>("entrance_id"));

        var unitsWithoutEntrance = await _gateway.ReadRowsAsync(
            _connection,
            "managed_object_units",
            $"object_id = {objectId} and entrance_id is null",
            "id",
            cancellationToken: cancellationToken);
        foreach (var unit in unitsWithoutEntrance)
        {
            var legacy = Text(unit, "entrance").Trim();
            // The legacy text matches an entrance code or, when the entrance has a name, its name,
            // so a unit marked "North" maps to an entrance named North even if its code is "B".
            var entrance = entrances.FirstOrDefault(item =>
                item.Code.Equals(legacy, StringComparison.CurrentCultureIgnoreCase) ||
                (!string.IsNullOrWhiteSpace(item.Name) &&
                 item.Name.Equals(legacy, StringComparison.CurrentCultureIgnoreCase)));
            if (entrance == null && entranceByFloor.TryGetValue(Integer(unit, "floor_id"), out var floorEntranceId))
            {
                // Yields null when the floor's entrance_id is null or points to no active
                // entrance, and the main fallback then applies.
                entrance = entrances.FirstOrDefault(item => item.ID == floorEntranceId);
            }

            entrance ??= main;
            // Both columns are written so the unit's entrance text equals the code it is linked
            // to; units of every status without an entrance_id are updated.
            await _gateway.UpdateAsync(
                _connection,
                "managed_object_units",
                Integer(unit, "id"),
                new Dictionary<string, object?>
                {
                    ["entrance_id"] = entrance.ID,
                    ["entrance"] = entrance.Code
                },
                cancellationToken);
        }
    }

    private async Task ClearMainFlagAsync(
        IEnumerable<BuildingEntranceRecord> entrances,
        CancellationToken cancellationToken)
    {
        // Only rows flagged main are written, so a list with no main entrance causes no updates.
        foreach (var item in entrances.Where(item => item.IsMain))
        {
            await _gateway.UpdateAsync(
                _connection,
                EntrancesTable,
                item.ID,
                new Dictionary<string, object?>
                {
                    ["is_main"] = 0,
                    ["updated_user_id"] = _user.ID,
                    ["updated_time"] = Timestamp(DateTime.Now)
                },
                cancellationToken);
        }
    }

    private static BuildingEntranceRecord Map(JObject row)
    {
        return new BuildingEntranceRecord
        {
            ID = Integer(row, "id"),
            ObjectID = Integer(row, "object_id"),
            Code = Text(row, "code"),
            Name = Text(row, "name"),
            AddressSuffix = Text(row, "address_suffix"),
            SortOrder = Integer(row, "sort_order"),
            IsMain = Boolean(row, "is_main"),
            Note = Text(row, "note"),
            Status = Text(row, "status", "active"),
            CreatedUserID = Integer(row, "created_user_id"),
            CreatedTime = row.Value<DateTime?>("created_time"),
            UpdatedUserID = Integer(row, "updated_user_id"),
            UpdatedTime = row.Value<DateTime?>("updated_time")
        };
    }

    /// <summary>
    /// A missing or null value reads as 0.
    /// </summary>
    private static int Integer(JObject row, string key) => row.Value<int?>(key) ?? 0;

    /// <summary>
    /// A missing or null flag reads as false.
    /// </summary>
    private static bool Boolean(JObject row, string key)
        => row.Value<bool?>(key) ?? Integer(row, key) != 0;

    /// <summary>
    /// A missing or null value becomes the fallback, which is empty unless given, as Map passes
    /// "active" for status.
    /// </summary>
    private static string Text(JObject row, string key, string fallback = "")
        => row.Value<string>(key) ?? fallback;

    /// <summary>
    /// Written with second precision in the invariant culture, so the stored text does not depend
    /// on the user's locale.
    /// </summary>
    private static string Timestamp(DateTime value)
        => value.ToString("yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture);
}
