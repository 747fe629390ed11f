/*
 * Manages the floor rows of a building in the managed_object_floors table through the gateway,
 * using one connection and stamping the given user's ID on every write. LoadAsync lists the floors
 * that are not archived. RegisterAsync checks the floor number and the entrance, rejects a
 * duplicate active floor in the same entrance, and brings back an archived floor with the same
 * number instead of inserting a new row. ArchiveAsync marks a floor archived only when no active
 * unit points to it. Map turns each JObject row into a BuildingFloorRecord, and each write also
 * updates the in-memory record so callers need not reload.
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

public sealed class BuildingFloorService
{
    /// <summary>
    /// Public so other code can refer to the same table name.
    /// </summary>
    public const string FloorsTable = "managed_object_floors";
    private readonly RootGateway _gateway;
    private readonly User_Connection _connection;
    /// <summary>
    /// Its ID goes into every created_user_id and updated_user_id this service writes.
    /// </summary>
    private readonly User _user;

    public BuildingFloorService(RootGateway gateway, User_Connection connection, User user)
    {
        _gateway = gateway;
        _connection = connection;
        _user = user;
    }

    /// <summary>
    /// A null status counts as active here, matching Map's default of "active". Rows come highest
    /// floor first, with id breaking ties, such as floor 3 in two different entrances.
    /// </summary>
    public async Task<IReadOnlyList<BuildingFloorRecord>> LoadAsync(
        int objectId,
        CancellationToken cancellationToken = default)
    {
        // Awaited before each read of the floors table in this class.
        await _gateway.EnsureBuildingRegistryAsync(_connection, cancellationToken);
        return (await _gateway.ReadRowsAsync(
                _connection,
                FloorsTable,
                $"object_id = {objectId} and (status is null or status <> 'archived')",
                "floor_number desc, id",
                "",
                cancellationToken))
            .Select(Map)
            .ToList();
    }

    /// <summary>
    /// Returns either a reactivated archived row, which keeps its ID and creation fields, or a
    /// newly inserted row.
    /// </summary>
    public async Task<BuildingFloorRecord> RegisterAsync(
        int objectId,
        int entranceId,
        int floorNumber,
        bool isGroundFloor,
        CancellationToken cancellationToken = default)
    {
        // Both bounds are inclusive: -99 and 999 pass, while -100 and 1000 throw before any query
        // runs.
        if (floorNumber is < -99 or > 999)
        {
            throw new ArgumentOutOfRangeException(
                nameof(floorNumber),
                "Бројот на кат мора да биде меѓу -99 и 999.");
        }

        // Zero or negative IDs are rejected without a database call.
        if (entranceId <= 0)
        {
            throw new ArgumentOutOfRangeException(
                nameof(entranceId),
                "Катот мора да припаѓа на регистриран влез.");
        }

        var entrances = await _gateway.ReadRowsAsync(
            _connection,
            "managed_object_entrances",
            $"object_id = {objectId} and id = {entranceId} and status = 'active'",
            "",
            "",
            cancellationToken);
        // Exactly one active entrance must match both the building and the ID; zero rows means it
        // is in another building or not active.
        if (entrances.Count != 1)
        {
            throw new InvalidOperationException(
                "Влезот не припаѓа на оваа зграда или е архивиран.");
        }

        await _gateway.EnsureBuildingRegistryAsync(_connection, cancellationToken);
        // All floors of the building, archived ones included, come from one read, so the duplicate
        // check and the reactivation search both filter this list in memory.
        var existing = (await _gateway.ReadRowsAsync(
                _connection,
                FloorsTable,
                $"object_id = {objectId}",
                "",
                "",
                cancellationToken))
            .Select(Map)
            .ToList();
        // Floors with the same number in other entrances are allowed; only the same entrance with
        // a non-archived status conflicts.
        if (existing.Any(item => item.EntranceID == entranceId &&
                                 item.Status != "archived" &&
                                 item.FloorNumber == floorNumber))
        {
            throw new InvalidOperationException(
                "Во овој влез веќе постои активен кат со истиот број.");
        }

        // One local timestamp serves every column written and the returned record, formatted as
        // invariant "yyyy-MM-dd HH:mm:ss".
        var now = DateTime.Now;
        // If several archived rows match, the first one in the returned list is reused.
        var archived = existing.FirstOrDefault(item =>
            item.EntranceID == entranceId &&
            item.Status == "archived" &&
            item.FloorNumber == floorNumber);
        // Reactivation writes only the status, the ground-floor flag and the update fields; the
        // creation fields stay unchanged.
        if (archived is not null)
        {
            await _gateway.UpdateAsync(
                _connection,
                FloorsTable,
                archived.ID,
                new Dictionary<string, object?>
                {
                    ["status"] = "active",
                    ["is_ground_floor"] = isGroundFloor ? 1 : 0,
                    ["updated_user_id"] = _user.ID,
                    ["updated_time"] = now.ToString(
                        "yyyy-MM-dd HH:mm:ss",
                        CultureInfo.InvariantCulture)
                },
                cancellationToken);
            // Mirrors the written values onto the mapped record so it can be returned without
            // another read.
            archived.Status = "active";
            archived.IsGroundFloor = isGroundFloor;
            archived.UpdatedUserID = _user.ID;
            archived.UpdatedTime = now;
            return archived;
        }

        // A new row gets the same user and time in both its creation and update columns.
        var root = await _gateway.InsertAsync(
            _connection,
            FloorsTable,
            new Dictionary<string, object?>
            {
                ["object_id"] = objectId,
                ["entrance_id"] = entranceId,
                ["floor_number"] = floorNumber,
                ["is_ground_floor"] = isGroundFloor ? 1 : 0,
                ["status"] = "active",
                ["created_user_id"] = _user.ID,
                ["created_time"] = now.ToString(
                    "yyyy-MM-dd HH:mm:ss",
                    CultureInfo.InvariantCulture),
                ["updated_user_id"] = _user.ID,
                ["updated_time"] = now.ToString(
                    "yyyy-MM-dd HH:mm:ss",
                    CultureInfo.InvariantCulture)
            },
            cancellationToken);
        // A missing Last_Insert_ID becomes 0 and is treated as a failure, like any value that is
        // not positive.
        var id = root.Last_Insert_ID ?? 0;
        if (id <= 0)
        {
            throw new InvalidOperationException(
                "Серверот не го врати идентификаторот на катот.");
        }

        // Built from the inputs and the timestamp rather than read back from the table.
        return new BuildingFloorRecord
        {
            ID = id,
            ObjectID = objectId,
            EntranceID = entranceId,
            FloorNumber = floorNumber,
            IsGroundFloor = isGroundFloor,
            Status = "active",
            CreatedUserID = _user.ID,
            CreatedTime = now,
            UpdatedUserID = _user.ID,
            UpdatedTime = now
        };
    }

    /// <summary>
    /// Archiving is a status change, so the row stays and RegisterAsync can later reactivate it.
    /// </summary>
    public async Task ArchiveAsync(
        BuildingFloorRecord floor,
        CancellationToken cancellationToken = default)
    {
        // An unsaved record with ID 0 fails here before any query.
        if (floor.ID <= 0)
        {
            throw new ArgumentException("Катот нема валиден идентификатор.", nameof(floor));
        }

        var units = await _gateway.ReadRowsAsync(
            _connection,
            "managed_object_units",
            $"floor_id = {floor.ID} and status = 'active'",
            "",
            "",
            cancellationToken);
        // Any active unit on the floor blocks archiving.
        if (units.Count > 0)
        {
            throw new InvalidOperationException(
                "Катот има активни посебни делови и не може да се архивира.");
        }

        var now = DateTime.Now;
        await _gateway.UpdateAsync(
            _connection,
            FloorsTable,
            floor.ID,
            new Dictionary<string, object?>
            {
                ["status"] = "archived",
                ["updated_user_id"] = _user.ID,
                ["updated_time"] = now.ToString(
                    "yyyy-MM-dd HH:mm:ss",
                    CultureInfo.InvariantCulture)
            },
            cancellationToken);
        // Updates the caller's object to match what was written.
        floor.Status = "archived";
        floor.UpdatedUserID = _user.ID;
        floor.UpdatedTime = now;
    }

    /// <summary>
    /// Missing numeric columns become 0, a missing entrance stays null, and a missing status
    /// becomes "active". is_ground_floor is read as a boolean first; when that gives null it is
    /// read as an integer, where any nonzero value means true.
    /// </summary>
    internal static BuildingFloorRecord Map(JObject row)
    {
        return new BuildingFloorRecord
        {
            ID = row.Value<int?>("id") ?? 0,
            ObjectID = row.Value<int?>("object_id") ?? 0,
            EntranceID = row.Value<int?>("entrance_id"),
            FloorNumber = row.Value<int?>("floor_number") ?? 0,
            IsGroundFloor = row.Value<bool?>("is_ground_floor") ??
                            (row.Value<int?>("is_ground_floor") ?? 0) != 0,
            Status = row.Value<string>("status") ?? "active",
            CreatedUserID = row.Value<int?>("created_user_id") ?? 0,
            CreatedTime = row.Value<DateTime?>("created_time"),
            UpdatedUserID = row.Value<int?>("updated_user_id") ?? 0,
            UpdatedTime = row.Value<DateTime?>("updated_time")
        };
    }
}
