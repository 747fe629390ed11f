using Newtonsoft.Json.Linq;

namespace BrileTra.Services;

/// <summary>The standard (recurring) items mapped to a building.</summary>
public static class HousingRecurringItems
{
    /// <summary>
    /// Whether a building map (common_invoice_items_map row) is a documented item that applies to
    /// the entrance: same building, whole building or this entrance, and an item that is still
    /// active.
    /// </summary>
    public static bool IsMapForEntrance(JObject map, JObject entrance, IReadOnlyList<JObject> standardItems)
    {
        if ((map.Value<int?>("object_id") ?? 0) != (entrance.Value<int?>("object_id") ?? 0)) return false;
        var scope = map.Value<int?>("entrance_id") ?? 0;
        if (scope > 0 && scope != (entrance.Value<int?>("id") ?? 0)) return false;
        var item = standardItems.FirstOrDefault(row => (row.Value<int?>("id") ?? 0) == (map.Value<int?>("item_id") ?? 0));
        return item is not null && (item.Value<int?>("archived") ?? 0) == 0
            && (item.Value<int?>("is_documented") ?? 0) == 1;
    }
}
