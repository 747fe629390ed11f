using System.Globalization;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using root;

namespace BrileTra.Infrastructure;

/// <summary>
/// Gateway calls of the billing screens (entrance billing, invoices, monthly operations) that the
/// main file does not carry.
/// </summary>
public sealed partial class RootGateway
{
    /// <summary>Several tables in one read, answered in the same order.</summary>
    public Task<TableReadBatch> ReadTablesAsync(User_Connection connection, params TableReadQuery[] tables)
        => ReadTablesAsync(connection, (IReadOnlyList<TableReadQuery>)tables, default);

    /// <summary>
    /// Runs one parameterized data statement (DELETE, UPDATE or INSERT) in the connection's
    /// database through the command server; "@name" in the text takes parameters["name"].
    /// </summary>
    public async Task<int> ExecuteAsync(User_Connection connection, string sql, IReadOnlyDictionary<string, object?> parameters, CancellationToken cancellationToken = default)
    {
        var values = new JObject();
        foreach (var (name, value) in parameters) values[name] = value is null ? JValue.CreateNull() : JToken.FromObject(value);
        var result = await HousingAsync(connection, "execute_sql", 0, new JObject { ["sql"] = sql, ["parameters"] = values }, cancellationToken);
        return result.Value<int?>("affected_rows") ?? 0;
    }

    /// <summary>
    /// Keeps an invoice draft of a building (managed_object_invoice_drafts): its invoice kind,
    /// document type and body. The new row's id comes back as text.
    /// </summary>
    public async Task<SaveResult> SaveManagedObjectInvoiceDraftAsync(User_Connection login, int objectId, string invoice, string documentType, string body,
        CancellationToken cancellationToken = default)
    {
        var result = await InsertAsync(login, "managed_object_invoice_drafts", new Dictionary<string, object?>
        {
            ["object_id"] = objectId, ["invoice"] = invoice, ["document_type"] = documentType, ["body_json"] = body,
            ["created_user_id"] = login.User.ID, ["created_time"] = DateTime.Now
        }, cancellationToken);
        return new SaveResult(result.Last_Insert_ID is > 0 and var id ? id.ToString(CultureInfo.InvariantCulture) : string.Empty);
    }

    /// <summary>
    /// Registers a read expense document as an active incoming document of the building, its
    /// lines and their period allocations included; the saved document comes back.
    /// </summary>
    public Task<JObject> RegisterIncomingDocumentAsync(User_Connection connection, int objectId, NormalizedExpenseDocument document,
        DateTime issueDate, DateTime dueDate, DateTime registeredAt, CancellationToken cancellationToken = default)
    {
        if (!document.IsValid || !document.IsValidCondominiumExpense) throw new InvalidOperationException("Документот не е валиден трошок на зградата.");
        var body = new JObject
        {
            ["document_kind"] = document.DocumentKind, ["status"] = "active", ["currency"] = document.Currency,
            ["document_number"] = document.SourceDocumentId, ["document_date"] = issueDate.Date, ["due_date"] = dueDate.Date,
            ["description"] = document.Note, ["attachment_reference"] = document.File, ["source_document_id"] = document.SourceDocumentId,
            ["registered_time"] = registeredAt, ["original_total_amount"] = document.OriginalTotalAmount,
            ["items"] = new JArray(document.Items.Select(item => new JObject
            {
                ["name"] = item.Name, ["unit"] = item.Unit, ["quantity"] = item.Quantity, ["unit_price"] = item.UnitPrice, ["note"] = item.Description,
                ["price_basis"] = item.Basis == CondominiumServiceBasis.NetPlusTax ? "net" : "gross", ["tax_percent"] = item.TaxPercent,
                ["allocations"] = new JArray(item.Allocations.Select(allocation => new JObject
                {
                    ["unit_id"] = allocation.UnitId, ["entrance_id"] = allocation.EntranceId, ["period"] = allocation.Period, ["amount"] = allocation.Amount,
                    ["period_from"] = allocation.PeriodFrom, ["period_to"] = allocation.PeriodTo, ["fund_kind"] = "regular", ["allocation_method"] = "ownership_share"
                }))
            }))
        };
        return HousingAsync(connection, "save_document", objectId, new JObject { ["document"] = body }, cancellationToken);
    }

    /// <summary>The table behind a billing list name.</summary>
    public string BillingKey(User_Connection connection, string name) => name switch
    {
        "billing_supplier" => "managed_object_suppliers",
        "billing_expense" => "managed_object_incoming_documents",
        _ => name
    };

    /// <summary>The address of a billing list on the command server: the connection's database and the list's table.</summary>
    public string BillingUrl(User_Connection connection, string name) => $"xnet://{connection.Database}/{BillingKey(connection, name)}";

    /// <summary>The rows of a list answer; version 1 answers are a JSON array or its text.</summary>
    public Task<IReadOnlyList<JObject>> Data(JToken? output, int version)
    {
        if (version != 1) throw new NotSupportedException("Unknown list answer version " + version + ".");
        var rows = output is JValue { Type: JTokenType.String } text ? JArray.Parse(text.Value<string>() ?? "[]") : output as JArray ?? new JArray();
        return Task.FromResult<IReadOnlyList<JObject>>(rows.OfType<JObject>().ToList());
    }

    /// <summary>Inserts a row and reads it back.</summary>
    public async Task<JObject> CreateAsync(User_Connection connection, string table, IReadOnlyDictionary<string, object?> values, CancellationToken cancellationToken = default)
    {
        var id = (await InsertAsync(connection, table, values, cancellationToken)).Last_Insert_ID ?? 0;
        if (id <= 0) throw new InvalidOperationException("XNet не врати идентификатор на новиот запис.");
        return (await ReadRowsAsync(connection, table, $"id={id}", "", "1", cancellationToken)).FirstOrDefault()
            ?? throw new InvalidOperationException("Новиот запис не е пронајден.");
    }

    /// <summary>Updates the row named by an "id" above 0 in the values, else inserts them.</summary>
    public Task<Data_Out> UpsertAsync(User_Connection connection, string table, IReadOnlyDictionary<string, object?> values, CancellationToken cancellationToken = default)
        => values.TryGetValue("id", out var id) && Convert.ToInt32(id, CultureInfo.InvariantCulture) > 0
            ? UpdateAsync(connection, table, Convert.ToInt32(id, CultureInfo.InvariantCulture), values.Where(pair => pair.Key != "id"), cancellationToken)
            : InsertAsync(connection, table, values, cancellationToken);
}
