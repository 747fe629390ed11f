using BrileTra.Infrastructure;
using Newtonsoft.Json.Linq;
using root;

namespace BrileTra.Services;

/// <summary>
/// How an entrance's shared costs are split by default: "per_unit" (equal parts) or
/// "ownership_share". Kept in my_settings, section velrimex.billing, one key per entrance.
/// </summary>
public sealed class EntranceAllocationDefaults
{
    private const string Section = "velrimex.billing";

    public static string SettingKey(int buildingId, int entranceId)
        => $"velrimex.building.{buildingId}.entrance.{entranceId}.allocation_method";

    /// <summary>
    /// Equal parts unless the entrance's row says "ownership_share".
    /// </summary>
    public static string Method(IReadOnlyList<JObject> settings, int buildingId, int entranceId)
        => settings.LastOrDefault(row => row.Value<string>("key0") == SettingKey(buildingId, entranceId))?.Value<string>("value") == "ownership_share"
            ? "ownership_share" : "per_unit";

    /// <summary>
    /// Writes the entrance's method and reads it back; a read-back that does not show it throws.
    /// </summary>
    public async Task SaveAsync(RootGateway gateway, User_Connection connection, int buildingId, int entranceId, string method)
    {
        if (buildingId <= 0 || entranceId <= 0 || method is not ("per_unit" or "ownership_share"))
            throw new ArgumentException("Invalid entrance allocation method.");
        var key = SettingKey(buildingId, entranceId);
        var filter = "section='" + Section + "' and key0='" + key + "'";
        var current = await gateway.ReadRowsAsync(connection, "my_settings", filter);
        if (current.Count == 0)
            await gateway.InsertAsync(connection, "my_settings", new Dictionary<string, object?> { ["section"] = Section, ["key0"] = key, ["value"] = method });
        else
            await gateway.UpdateAsync(connection, "my_settings", current[0].Value<int>("id"), new Dictionary<string, object?> { ["value"] = method });
        var after = await gateway.ReadRowsAsync(connection, "my_settings", filter);
        if (after.Count != 1 || after[0].Value<string>("value") != method)
            throw new InvalidOperationException("Изборот за распределба не е потврден. Освежете ги податоците.");
    }
}
