/*
 * Turns the billing screens' document calls into calls on the housing gateway, through one shared
 * instance. Callers set Connection on Instance before calling. RequiredConnection throws
 * InvalidOperationException while Connection is null. SaveDocumentAsync turns that exception into
 * an error answer, while GetNextInvoiceNumberAsync lets it reach the caller.
 */
using BrileTra.Infrastructure;
using Newtonsoft.Json.Linq;
using root;

namespace BrileTra.Services;

/// <summary>
/// Document calls of the billing screens by name, over the command server. The billing view sets
/// the connection it works in.
/// </summary>
public sealed class ApiService
{
    /// <summary>
    /// One instance serves every caller, so a Connection set by one screen is the one every later
    /// call uses.
    /// </summary>
    public static ApiService Instance { get; } = new();

    private readonly RootGateway _gateway = new();

    public User_Connection? Connection { get; set; }

    /// <summary>
    /// This is read again on each gateway call, so setting or clearing Connection between calls
    /// takes effect at the next call.
    /// </summary>
    private User_Connection RequiredConnection => Connection ?? throw new InvalidOperationException("Недостасува активна конекција.");

    /// <summary>
    /// Saves expense documents sent as [{data:{Data:{…}}}]: each becomes an incoming expense
    /// document of its building, its service lines ("uslugi") becoming items. Answers
    /// {success, data:id} for the last document, or {success:false, error}.
    /// </summary>
    public async Task<JObject> SaveDocumentAsync(string operation, JArray payload)
    {
        // Any other operation name gets an error answer, and the gateway is not called.
        if (operation != "SaveExpense") return new JObject { ["success"] = false, ["error"] = "Непозната операција: " + operation };
        try
        {
            // Holds the id of the last saved document. If no payload entry has a data.Data object,
            // it stays 0 and the answer still reports success.
            var id = 0;
            // Entries that are not objects, or that lack an object at data.Data, are skipped
            // without an error.
            foreach (var data in payload.OfType<JObject>().Select(entry => entry["data"]?["Data"] as JObject).OfType<JObject>())
            {
                // A missing or non-array "uslugi" gives a document with no items.
                var lines = data["uslugi"] as JArray ?? new JArray();
                // Each service line becomes an item of quantity 1. Its unit price and its single
                // allocation amount both come from "kol_vo". For example, kol_vo 1200 gives an
                // item of 1 × 1200 and one allocation of 1200 to the line's entrance and unit,
                // split by ownership share.
                var document = new JObject
                {
                    ["id"] = data.Value<int?>("id") ?? 0, ["document_kind"] = "expense", ["status"] = data.Value<string>("status") ?? "draft",
                    ["supplier_id"] = data.Value<int?>("supplier_id") ?? 0, ["document_number"] = data.Value<string>("document_number"),
                    ["document_date"] = data.Value<string>("document_date"), ["due_date"] = data.Value<string>("payment_due_date"),
                    ["currency"] = data.Value<string>("currency") ?? "MKD", ["attachment_reference"] = data.Value<string>("reference"),
                    ["items"] = new JArray(lines.OfType<JObject>().Select(line => new JObject
                    {
                        ["name"] = line.Value<string>("item") ?? string.Empty, ["quantity"] = 1, ["unit_price"] = line.Value<decimal?>("kol_vo") ?? 0m,
                        ["price_basis"] = "gross", ["tax_percent"] = 0m, ["standard_item_id"] = line.Value<int?>("item_id"),
                        ["allocations"] = new JArray(new JObject
                        {
                            ["period_from"] = line["period_from"], ["period_to"] = line["period_to"], ["amount"] = line.Value<decimal?>("kol_vo") ?? 0m,
                            ["entrance_id"] = line.Value<int?>("entrance_id") ?? 0, ["unit_id"] = line.Value<int?>("unit_id") ?? 0,
                            ["standard_item_id"] = line.Value<int?>("item_id"), ["fund_kind"] = "regular", ["allocation_method"] = "ownership_share"
                        })
                    }))
                };
                // Documents are saved one at a time, in payload order, and a missing object_id
                // sends 0. If a later save fails, the earlier ones stay saved. Exceptions other
                // than InvalidOperationException propagate to the caller.
                var saved = await _gateway.HousingAsync(RequiredConnection, "save_document", data.Value<int?>("object_id") ?? 0, new JObject { ["document"] = document });
                // Overwritten on each pass. An answer without an id makes it 0.
                id = saved.Value<int?>("id") ?? 0;
            }
            return new JObject { ["success"] = true, ["data"] = id, ["service_id"] = 0 };
        }
        catch (InvalidOperationException exception) { return new JObject { ["success"] = false, ["error"] = exception.Message }; }
    }

    /// <summary>The next number of the building's incoming documents of the series' year.</summary>
    public async Task<string> GetNextInvoiceNumberAsync(int objectId, int seriesId)
        => (await _gateway.GetNextNumberAsync(RequiredConnection, $"managed_object_incomings_{DateTime.Today.Year}")).ToString(System.Globalization.CultureInfo.InvariantCulture);
}
