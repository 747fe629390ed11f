using BrileTra.Infrastructure;
using BrileTra.Models;
using root;

namespace BrileTra.Services;

/// <summary>
/// The amount a building's mapped standard item bills for a month: for an item that needs a
/// monthly document, the total of the month's expense document (the newest when there are
/// several); otherwise the map's own price.
/// </summary>
public sealed class DataMapService
{
    private readonly RootGateway _gateway = new();

    public async Task<decimal> GetEffectivePriceAsync(User_Connection connection, HousingExpenseMap map, DateTime closedMonth)
    {
        var documents = await _gateway.ReadRowsAsync(connection, "managed_object_incoming_documents",
            $"object_id = {map.Object_ID} and standard_item_id = {map.Item_ID}", "document_date desc, id desc");
        var candidate = HousingExpenseDocuments.Candidates(map, documents, closedMonth.Year, closedMonth.Month).FirstOrDefault();
        if (candidate is null) return map.Price ?? 0m;
        var copy = new HousingExpenseMap(connection) { Object_ID = map.Object_ID, Item_ID = map.Item_ID, Entrance_ID = map.Entrance_ID, Name = map.Name };
        HousingExpenseDocuments.Apply(copy, candidate, closedMonth.Year, closedMonth.Month);
        return copy.Price ?? 0m;
    }
}
