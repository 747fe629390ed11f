// Stand-in for the remote XNet command server: housing incoming documents (save_document,
// append_allocation). The saved document is kept whole in structured_json; its items and the cost
// lines of its allocations are written to their tables.
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;

namespace XNetServer;

public static partial class Housing
{
    static readonly string[] DocumentStatuses = { "draft", "active", "archived" };

    /// <summary>
    /// Saves a document with its items and allocations. A stored document must still be at the
    /// version the client edited; each item's allocations may not exceed its gross amount; an
    /// active document needs a number, a date and items. Gross, VAT and the unallocated remainder
    /// are computed as the client shows them.
    /// </summary>
    static JObject SaveDocument(HousingRequest r)
    {
        var document = r.Data["document"] as JObject ?? throw new CommandFailure("Недостига документ.");
        return StoreDocument(r, (JObject)document.DeepClone());
    }

    static JObject StoreDocument(HousingRequest r, JObject document)
    {
        var status = S(document, "status") ?? "draft";
        if (!DocumentStatuses.Contains(status)) throw new CommandFailure($"Невалиден статус '{status}'.");
        var kind = S(document, "document_kind") ?? "expense";
        var id = I(document, "id");
        JObject stored = null;
        if (id > 0)
        {
            stored = r.One("SELECT * FROM managed_object_incoming_documents WHERE id = @id AND object_id = @objectId FOR UPDATE", new { id, objectId = r.ObjectId })
                ?? throw new CommandFailure("Документот не постои во оваа зграда.");
            if (stored.Value<int>("version") != I(document, "version")) throw new CommandFailure("Документот е изменет во меѓувреме. Вчитајте го повторно.");
            if (stored.Value<string>("status") == "archived") throw new CommandFailure("Архивиран документ не може да се менува.");
        }
        var items = document["items"] as JArray ?? new JArray();
        if (status == "active")
        {
            if (string.IsNullOrWhiteSpace(S(document, "document_number")) || Dt(document, "document_date") == null)
                throw new CommandFailure("Активен документ бара број и датум.");
            if (items.Count == 0) throw new CommandFailure("Документот нема ставки.");
        }
        decimal gross = 0, tax = 0;
        var line = 0;
        foreach (var item in items.OfType<JObject>())
        {
            line++;
            var rate = D(item, "tax_percent") / 100m;
            var amount = Money(D(item, "quantity") * D(item, "unit_price") * (S(item, "price_basis") == "net" ? 1m + rate : 1m));
            var allocated = (item["allocations"] as JArray ?? new JArray()).Sum(a => D(a, "amount"));
            if (allocated > amount) throw new CommandFailure($"Ставка {line}: распределено {allocated:0.00} е повеќе од износот {amount:0.00}.");
            item["line_number"] = line;
            item["amount"] = amount;
            item["unallocated_amount"] = amount - allocated;
            gross += amount;
            tax += Money(amount - amount / (1m + rate));
        }
        var version = (stored?.Value<int>("version") ?? 0) + 1;
        var registration = stored?.Value<string>("registration_key") ?? S(document, "registration_key") ?? Guid.NewGuid().ToString();
        var first = items.OfType<JObject>().FirstOrDefault();
        var columns = new Dictionary<string, object>
        {
            ["object_id"] = r.ObjectId, ["supplier_id"] = I(document, "supplier_id") > 0 ? I(document, "supplier_id") : null, ["document_kind"] = kind,
            ["document_number"] = S(document, "document_number"), ["document_date"] = Dt(document, "document_date"), ["due_date"] = Dt(document, "due_date"),
            ["service_period_from"] = Dt(document, "service_period_from") ?? Dt(first?["allocations"]?.FirstOrDefault(), "period_from"),
            ["service_period_to"] = Dt(document, "service_period_to") ?? Dt(first?["allocations"]?.LastOrDefault(), "period_to"),
            ["standard_item_id"] = I(document, "standard_item_id") > 0 ? I(document, "standard_item_id") : null,
            ["total_amount"] = gross, ["tax_amount"] = tax, ["currency"] = S(document, "currency") ?? "MKD", ["description"] = S(document, "description"),
            ["attachment_reference"] = S(document, "attachment_reference"), ["status"] = status, ["registration_key"] = registration,
            ["entrance_id"] = I(document, "entrance_id"), ["billing_one_off"] = B(document, "billing_one_off") ? 1 : 0,
            ["billing_legacy_expense"] = B(document, "billing_legacy_expense") ? 1 : 0,
            ["replaces_document_id"] = I(document, "replaces_document_id") > 0 ? I(document, "replaces_document_id") : null,
            ["correction_reason"] = S(document, "correction_reason"), ["version"] = version,
            ["updated_user_id"] = r.Ctx.UserId, ["updated_time"] = DateTime.Now
        };
        if (status == "archived") { columns["archived_user_id"] = r.Ctx.UserId; columns["archived_time"] = DateTime.Now; }
        if (id > 0)
            RootData.UpdateRows(r.Db, r.Database, "managed_object_incoming_documents", id, null, columns.Select(p => (p.Key, p.Value)), r.Tx);
        else
        {
            columns["created_user_id"] = r.Ctx.UserId;
            columns["created_time"] = DateTime.Now;
            id = (int)RootData.InsertRow(r.Db, r.Database, "managed_object_incoming_documents", columns.Select(p => (p.Key, p.Value)), r.Tx);
        }
        document["id"] = id;
        document["version"] = version;
        document["status"] = status;
        document["registration_key"] = registration;
        document["total_amount"] = gross;
        document["tax_amount"] = tax;
        r.Exec("UPDATE managed_object_incoming_document_items SET archived = 1, archived_user_id = @user, archived_time = NOW() WHERE document_id = @id AND COALESCE(archived,0) = 0", new { id, user = r.Ctx.UserId });
        r.Exec("UPDATE housing_cost_lines SET status = 'archived' WHERE document_id = @id AND status = 'active'", new { id });
        var batch = Guid.NewGuid().ToString();
        foreach (var item in items.OfType<JObject>())
        {
            r.Exec(@"INSERT INTO managed_object_incoming_document_items (document_id, object_id, article_id, standard_item_id, name, quantity, unit, unit_price, tax_percent, note, entry_batch_key, archived, created_user_id, created_time)
                VALUES (@id, @objectId, @article, @standard, @name, @quantity, @unit, @price, @tax, @note, @batch, 0, @user, NOW())", new Dictionary<string, object>
            {
                ["id"] = id, ["objectId"] = r.ObjectId, ["article"] = I(item, "article_id") > 0 ? I(item, "article_id") : null,
                ["standard"] = I(item, "standard_item_id") > 0 ? I(item, "standard_item_id") : null, ["name"] = S(item, "name"), ["quantity"] = D(item, "quantity"),
                ["unit"] = S(item, "unit"), ["price"] = D(item, "unit_price"), ["tax"] = D(item, "tax_percent"), ["note"] = S(item, "note"), ["batch"] = batch, ["user"] = r.Ctx.UserId
            });
            if (status != "active") continue;
            foreach (var allocation in (item["allocations"] as JArray ?? new JArray()).OfType<JObject>())
                r.Exec(@"INSERT INTO housing_cost_lines (object_id, document_id, line_number, period_from, period_to, amount, status, standard_item_id, fund_kind, allocation_method, entrance_id, common_part_id, agreement_id, agreement_clause)
                    VALUES (@objectId, @id, @line, @from, @to, @amount, 'active', @standard, @fund, @method, @entrance, @commonPart, @agreement, @clause)", new Dictionary<string, object>
                {
                    ["objectId"] = r.ObjectId, ["id"] = id, ["line"] = I(item, "line_number"), ["from"] = Dt(allocation, "period_from"), ["to"] = Dt(allocation, "period_to"),
                    ["amount"] = D(allocation, "amount"), ["standard"] = I(allocation, "standard_item_id") > 0 ? I(allocation, "standard_item_id") : null,
                    ["fund"] = S(allocation, "fund_kind") ?? "regular", ["method"] = S(allocation, "allocation_method") ?? "ownership_share",
                    ["entrance"] = I(allocation, "entrance_id") > 0 ? I(allocation, "entrance_id") : null,
                    ["commonPart"] = I(allocation, "common_part_id") > 0 ? I(allocation, "common_part_id") : null,
                    ["agreement"] = I(allocation, "agreement_id") > 0 ? I(allocation, "agreement_id") : null, ["clause"] = S(allocation, "agreement_clause")
                });
        }
        r.Exec("UPDATE managed_object_incoming_documents SET structured_json = @json WHERE id = @id", new { id, json = document.ToString(Formatting.None) });
        return document;
    }

    /// <summary>Adds one allocation to a saved item from its unallocated remainder; the rest of the document stays as it is.</summary>
    static JObject AppendAllocation(HousingRequest r)
    {
        var id = I(r.Data, "document_id");
        var stored = r.One("SELECT * FROM managed_object_incoming_documents WHERE id = @id AND object_id = @objectId", new { id, objectId = r.ObjectId })
            ?? throw new CommandFailure("Документот не постои во оваа зграда.");
        if (stored.Value<int>("version") != I(r.Data, "version")) throw new CommandFailure("Документот е изменет во меѓувреме. Вчитајте го повторно.");
        var document = Body(stored, "structured_json");
        var items = document["items"] as JArray ?? throw new CommandFailure("Документот нема зачувани ставки.");
        var line = I(r.Data, "line_number");
        if (line < 1 || line > items.Count) throw new CommandFailure("Невалидна ставка.");
        var allocation = r.Data["allocation"] as JObject ?? throw new CommandFailure("Недостига распределба.");
        var item = (JObject)items[line - 1];
        if (D(allocation, "amount") <= 0) throw new CommandFailure("Износот на распределбата мора да биде поголем од нула.");
        if (D(allocation, "amount") > D(item, "unallocated_amount")) throw new CommandFailure($"Остатокот за распределба е {D(item, "unallocated_amount"):0.00}.");
        if (item["allocations"] is not JArray allocations) item["allocations"] = allocations = new JArray();
        allocations.Add(allocation);
        document["id"] = id;
        document["version"] = stored.Value<int>("version");
        document["status"] = stored.Value<string>("status");
        return StoreDocument(r, document);
    }

    /// <summary>
    /// One parameterized data statement of the client (DELETE, UPDATE or INSERT, no second
    /// statement) in the company database; answers the number of rows it touched.
    /// </summary>
    static JObject ExecuteSql(HousingRequest r)
    {
        var sql = (S(r.Data, "sql") ?? "").Trim();
        if (!System.Text.RegularExpressions.Regex.IsMatch(sql, @"^(DELETE|UPDATE|INSERT)\s", System.Text.RegularExpressions.RegexOptions.IgnoreCase) || sql.Contains(';'))
            throw new CommandFailure("Дозволена е само една наредба за податоци.");
        var args = (r.Data["parameters"] as JObject ?? new JObject()).Properties()
            .ToDictionary(p => p.Name, p => p.Value is JValue value ? value.Value : (object)p.Value.ToString(Formatting.None));
        return new JObject { ["affected_rows"] = r.Exec(sql, args) };
    }
}
