using BrileTra.Models;
using Newtonsoft.Json.Linq;

namespace BrileTra.Services;

/// <summary>
/// Matches a building's expense documents (managed_object_incoming_documents rows) to a mapped
/// standard item and a billing month.
/// </summary>
public static class HousingExpenseDocuments
{
    /// <summary>
    /// A document covers a month when its service period, or failing that its date, overlaps the
    /// month: from = service_period_from ?? document_date, to = service_period_to ?? from.
    /// </summary>
    public static bool MatchesPeriod(JObject document, int year, int month)
    {
        var first = new DateTime(year, month, 1);
        var last = first.AddMonths(1).AddDays(-1);
        var from = (document.Value<DateTime?>("service_period_from") ?? document.Value<DateTime?>("document_date"))?.Date;
        var to = (document.Value<DateTime?>("service_period_to") ?? document.Value<DateTime?>("service_period_from") ?? document.Value<DateTime?>("document_date"))?.Date;
        return from is { } start && to is { } end && start <= last && end >= first;
    }

    /// <summary>
    /// Active expense documents of the map's building and item for the month, newest first. A
    /// document tied to an entrance fits only a map of that entrance or of the whole building.
    /// </summary>
    public static IReadOnlyList<JObject> Candidates(HousingExpenseMap map, IEnumerable<JObject> documents, int year, int month)
        => documents.Where(document => IsExpense(document)
                && (document.Value<int?>("object_id") ?? map.Object_ID) == map.Object_ID
                && (document.Value<int?>("standard_item_id") ?? 0) == map.Item_ID
                && EntranceFits(map, document.Value<int?>("entrance_id") ?? 0)
                && MatchesPeriod(document, year, month))
            .OrderByDescending(document => document.Value<DateTime?>("document_date") ?? DateTime.MinValue)
            .ThenByDescending(document => document.Value<int?>("id") ?? 0)
            .ToList();

    /// <summary>
    /// Takes the document's total as the map's amount for the run and remembers the document.
    /// A document that is not an active MKD expense of this item and month, or has no positive
    /// total, is refused and leaves the map unchanged.
    /// </summary>
    public static void Apply(HousingExpenseMap map, JObject document, int year, int month, Func<string, string, string>? translate = null)
    {
        string T(string mk, string en) => translate?.Invoke(mk, en) ?? mk;
        if (!IsExpense(document))
            throw new InvalidOperationException(T("Документот не е активен расходен документ.", "The document is not an active expense document."));
        if ((document.Value<int?>("standard_item_id") ?? 0) != map.Item_ID || !EntranceFits(map, document.Value<int?>("entrance_id") ?? 0))
            throw new InvalidOperationException(T($"Документот не е за ставката „{map.Name}“.", $"The document is not for the item \"{map.Name}\"."));
        if (!MatchesPeriod(document, year, month))
            throw new InvalidOperationException(T($"Документот не го покрива периодот {month:D2}.{year}.", $"The document does not cover {month:D2}.{year}."));
        var currency = (document.Value<string>("currency") ?? string.Empty).Trim();
        if (currency.Length > 0 && !currency.Equals("MKD", StringComparison.OrdinalIgnoreCase))
            throw new InvalidOperationException(T("Расходниот документ мора да биде во MKD.", "The expense document must be in MKD."));
        var total = document.Value<decimal?>("total_amount") ?? 0m;
        if (total <= 0m)
            throw new InvalidOperationException(T("Износот на документот мора да биде поголем од нула.", "The document amount must be greater than zero."));
        map.ExpenseDocumentId = document.Value<int>("id");
        map.Price = total;
    }

    private static bool IsExpense(JObject document)
        => (document.Value<string>("document_kind") ?? "expense") == "expense" && (document.Value<string>("status") ?? "active") == "active";

    private static bool EntranceFits(HousingExpenseMap map, int documentEntranceId)
        => documentEntranceId <= 0 || !(map.Entrance_ID > 0) || documentEntranceId == map.Entrance_ID;
}
