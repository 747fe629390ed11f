// Stand-in for the remote XNet command server: operation types only the VB library sends (the
// stock documents and their lots, Get_Uncensused_Quantities, Get_Accounatn_Client_States,
// Client_Subjects_Read), over the company database.
using System.Text.RegularExpressions;
using MySql.Data.MySqlClient;
using Newtonsoft.Json.Linq;
using root;

namespace XNetServer;

public static partial class VbOnly
{
    /// <summary>
    /// Register_Sale, Register_Compliant_Sale, Register_Outgoing_Lot, Register_Incoming,
    /// Register_Compliant_Incoming and Register_Incoming_Lot: each document into the tables it
    /// names, its items' names, units and codes taken from the company's articles where the item
    /// has none; an unknown article refuses the whole request. A document whose Request_ID was
    /// written already is answered with that document. Lot items move their lots. The compliant
    /// and lot variants differ only in what the library checks before it sends them.
    /// </summary>
    public static Data_Out Register(RootContext ctx, Operation_Type operation, Data_In dataIn)
    {
        var request = dataIn.New_Invoices_Data ?? throw new CommandFailure("Недостига New_Invoices_Data.");
        var database = ctx.Company(request.Database);
        if (request.List == null || request.List.Count == 0) throw new CommandFailure("Нема документи за внесување.");
        var incoming = operation is Operation_Type.Register_Incoming or Operation_Type.Register_Compliant_Incoming or Operation_Type.Register_Incoming_Lot;
        var articles = Db.Table(database, (request.Prefix ?? "") + "articles");
        using var db = Db.Open(database);
        using var tx = db.BeginTransaction();
        var result = RootData.Ok();
        foreach (var document in request.List)
        {
            var written = string.IsNullOrEmpty(document.Request_ID) ? null
                : Db.One(db, $"SELECT uid, number FROM {Db.Table(database, document.Base_Table)} WHERE request_id = @id", new { id = document.Request_ID }, tx);
            int uid, number;
            if (written != null) (uid, number) = (written.Value<int>("uid"), written.Value<int>("number"));
            else
            {
                var header = Invoices.Header(document);
                var items = Invoices.Items(ctx, document);
                if (incoming) header["total_amount"] = document.Items.Sum(item => Math.Round(item.Quantity * item.Price_In, 2, MidpointRounding.AwayFromZero));
                foreach (var item in items)
                {
                    var article = Db.One(db, $"SELECT * FROM {articles} WHERE id = @id", new { id = item["article_id"] }, tx)
                        ?? throw new CommandFailure($"Артиклот {item["article_id"]} не постои.");
                    item["name"] ??= article["name"]?.ToObject<string>();
                    item["unit"] ??= article["unit"]?.ToObject<string>();
                    item["code"] ??= article["code"]?.ToObject<string>();
                }
                (uid, number) = Invoices.Create(db, database, document.Base_Table, document.Items_Table, header, items, tx);
                foreach (var (item, lotItem) in items.Zip(document.Items).Where(pair => pair.Second.Lot_Enabled == true))
                    MoveLot(db, request.Lot_Settings, document, item, lotItem, uid, incoming, tx);
            }
            result.First_UID ??= uid;
            result.First_Number ??= number;
        }
        tx.Commit();
        return result;
    }

    /// <summary>
    /// One lot item. Coming in, the quantity goes to the item's lot code (a new lot when the
    /// article has no lot of that code in the warehouse; with no code, one is made from the
    /// document). Going out, it is taken from the item's preferred lot when overrides are allowed,
    /// else from the lots with stock, earliest expiry first (FEFO) or first received first (FIFO);
    /// too little stock refuses the request. A return (negative quantity) goes back into the
    /// first such lot.
    /// </summary>
    static void MoveLot(MySqlConnection db, Company_Lot_Settings_Data_In settings, New_Invoice_Data document, Dictionary<string, object> item,
        New_Invoice_Item_Data lotItem, int uid, bool incoming, MySqlTransaction tx)
    {
        var article = Convert.ToInt32(item["article_id"]);
        var warehouse = Convert.ToInt32(item["warehouse_id"]);
        var quantity = Convert.ToDecimal(item["quantity"]);
        void Move(int? lot, string code, object expiry, decimal amount)
        {
            var id = Db.Insert(db, @"INSERT INTO article_lot_movements (lot_id, article_id, warehouse_id, lot_code, expiry_date, quantity, document_table, document_uid, line_number, date)
                VALUES (@lot, @article, @warehouse, @code, @expiry, @amount, @table, @uid, @line, @date)", new Dictionary<string, object>
            {
                ["lot"] = lot, ["article"] = article, ["warehouse"] = warehouse, ["code"] = code, ["expiry"] = expiry, ["amount"] = amount,
                ["table"] = document.Base_Table, ["uid"] = uid, ["line"] = item["line_number"], ["date"] = item["date"]
            }, tx);
            if (lot == null) Db.Exec(db, "UPDATE article_lot_movements SET lot_id = id WHERE id = @id", new { id }, tx);
        }
        if (incoming)
        {
            var code = item["lot_code"] is string { Length: > 0 } given ? given : $"{document.Base_Table}/{uid}/{item["line_number"]}";
            var lot = LotStock(db, article, warehouse, true, tx).FirstOrDefault(row => row.Value<string>("lot_code") == code);
            Move(lot?.Value<int>("lot_id"), code, lot != null ? lot["expiry_date"]?.ToObject<string>() : item["lot_expiry_date"], quantity);
            return;
        }
        var fefo = string.Equals(settings?.Issue_Mode, "FEFO", StringComparison.OrdinalIgnoreCase);
        var lots = LotStock(db, article, warehouse, quantity < 0, tx)
            .Where(row => settings?.Allow_Lot_Override == false || (lotItem.Preferred_Lot_ID ?? row.Value<int>("lot_id")) == row.Value<int>("lot_id")
                && (string.IsNullOrEmpty(lotItem.Preferred_Lot_Code) || lotItem.Preferred_Lot_Code == row.Value<string>("lot_code")))
            .OrderBy(row => fefo ? row.Value<string>("expiry_date") ?? "9999" : "").ThenBy(row => row.Value<int>("lot_id")).ToList();
        if (quantity < 0)
        {
            var back = lots.FirstOrDefault() ?? throw new CommandFailure($"Артиклот {article} нема LOT во кој би се вратил.");
            Move(back.Value<int>("lot_id"), back.Value<string>("lot_code"), back["expiry_date"]?.ToObject<string>(), -quantity);
            return;
        }
        var left = quantity;
        foreach (var lot in lots.TakeWhile(_ => left > 0))
        {
            var taken = Math.Min(left, lot.Value<decimal>("quantity"));
            Move(lot.Value<int>("lot_id"), lot.Value<string>("lot_code"), lot["expiry_date"]?.ToObject<string>(), -taken);
            left -= taken;
        }
        if (left > 0) throw new CommandFailure($"Нема доволна LOT залиха за артиклот {article}: недостигаат {left:0.####}.");
    }

    /// <summary>Each lot's stock, the sum of its moves; without includeZero only the lots with stock.</summary>
    static List<JObject> LotStock(MySqlConnection db, int? article, int? warehouse, bool includeZero, MySqlTransaction tx = null)
        => Db.Query(db, @"SELECT lot_id, article_id, warehouse_id, lot_code, expiry_date, SUM(quantity) AS quantity FROM article_lot_movements
            WHERE (@article IS NULL OR article_id = @article) AND (@warehouse IS NULL OR warehouse_id = @warehouse)
            GROUP BY lot_id, article_id, warehouse_id, lot_code, expiry_date HAVING @zero = 1 OR SUM(quantity) <> 0
            ORDER BY article_id, warehouse_id, lot_id", new { article, warehouse, zero = includeZero ? 1 : 0 }, tx);

    public static Data_Out ArticleLotStock(RootContext ctx, Data_In dataIn)
    {
        var request = dataIn.Lot_Stock_Request ?? throw new CommandFailure("Недостига Lot_Stock_Request.");
        using var db = ctx.OpenCompany(request.Database);
        var result = RootData.Ok();
        result.Tables_Data = new() { Table("article_lot_stock", request.Database, LotStock(db, request.Article_ID, request.Warehouse_ID, request.Include_Zero)) };
        return result;
    }

    /// <summary>Every lot's stock and the latest moves, newest first.</summary>
    public static Data_Out LotOverview(RootContext ctx, Data_In dataIn)
    {
        var request = dataIn.Lot_Overview_Request ?? throw new CommandFailure("Недостига Lot_Overview_Request.");
        using var db = ctx.OpenCompany(request.Database);
        var result = RootData.Ok();
        result.Tables_Data = new()
        {
            Table("article_lot_stock", request.Database, LotStock(db, null, null, request.Include_Zero)),
            Table("article_lot_movements", request.Database, Db.Query(db, "SELECT * FROM article_lot_movements ORDER BY id DESC LIMIT @limit", new { limit = Math.Max(1, request.Movement_Limit) }))
        };
        return result;
    }

    static Table_Result Table(string name, string database, List<JObject> rows) => new() { Table_Name = name, Database_Name = database, Data = new JArray(rows) };

    [GeneratedRegex(@"^(sales|incomings|returnings)_\d{4}$")]
    private static partial Regex StockTable();

    /// <summary>
    /// Article movements since the date, one row per article, fiscal flag and kind, from the stock
    /// documents' yearly tables: incomings (incoming), returnings (returned) and sales (sale), each
    /// with its document's fiscal flag. Documents of other kinds (produced, spent) are not written
    /// here, so those figures stay 0.
    /// </summary>
    public static Data_Out UncensusedQuantities(RootContext ctx, Data_In dataIn)
    {
        var request = dataIn.Uncensused_Quantities ?? throw new CommandFailure("Недостига Uncensused_Quantities.");
        var database = ctx.Company(request.Database);
        using var db = Db.Open(database);
        var kinds = new Dictionary<string, (string Items, string Kind)> { ["sales"] = ("sale_items", "sale"), ["incomings"] = ("incoming_items", "incoming"), ["returnings"] = ("returning_items", "returned") };
        var tables = Db.Query(db, "SELECT table_name AS name FROM information_schema.tables WHERE table_schema = @database", new { database })
            .Select(row => row.Value<string>("name")).ToHashSet();
        var parts = tables.Where(name => StockTable().IsMatch(name)).Select(name =>
        {
            var (items, kind) = kinds[name[..^5]];
            return (Head: name, Items: items + name[^5..], Kind: kind);
        }).Where(part => tables.Contains(part.Items)).Select(part =>
            $@"SELECT i.article_id AS article, h.fiscal AS fiscal, '{part.Kind}' AS kind, SUM(i.quantity) AS quantity
                FROM {Db.Quote(part.Items)} i JOIN {Db.Quote(part.Head)} h ON h.uid = i.uid
                WHERE COALESCE(h.archived,0) = 0 AND COALESCE(i.archived,0) = 0 AND i.article_id > 0 AND (@from IS NULL OR h.date >= @from)
                GROUP BY i.article_id, h.fiscal").ToList();
        var rows = parts.Count == 0 ? new List<JObject>() : Db.Query(db, string.Join(" UNION ALL ", parts), new { from = request.From_Date?.Date });
        var result = RootData.Ok();
        result.Uncensused_Quantities_Result = rows.Select(row => new Uncensused_Quantities_Out
        {
            I = row.Value<int>("article"), F = row.Value<int>("fiscal") != 0, T = row.Value<string>("kind"), Q = row.Value<decimal>("quantity")
        }).ToList();
        return result;
    }

    /// <summary>
    /// The states of an accountant's client company: the result type has no members (nothing in
    /// the library or the app reads any), so the answer is an empty states object for a database
    /// open to the user.
    /// </summary>
    public static Data_Out AccountantClientStates(RootContext ctx, Data_In dataIn)
    {
        var request = dataIn.Accountant_Client_States ?? throw new CommandFailure("Недостига Accountant_Client_States.");
        ctx.Company(request.Database);
        var result = RootData.Ok();
        result.Accountant_Client_States_Result = new Accountant_Client_States_Out();
        return result;
    }

    /// <summary>The subjects (buildings, sites …) of a client, or the one asked for by id.</summary>
    public static Data_Out ClientSubjects(RootContext ctx, Data_In dataIn)
    {
        var request = dataIn.Client_Subject_Data ?? throw new CommandFailure("Недостига Client_Subject_Data.");
        using var db = ctx.OpenCompany(request.Database);
        var rows = Db.Query(db, @"SELECT id, display_name FROM client_subjects
            WHERE (@client IS NULL OR client_id = @client) AND (@subject <= 0 OR id = @subject) AND (@active = 0 OR active = 1)
            ORDER BY display_name, id LIMIT @limit", new
        {
            client = request.Client_ID, subject = request.Subject_ID, active = request.Active_Only ? 1 : 0,
            limit = request.Limit <= 0 ? 1000 : request.Limit
        });
        var result = RootData.Ok();
        result.Client_Subject_Result = new Client_Subject_Data_Out
        {
            Display_Name = rows.FirstOrDefault()?.Value<string>("display_name"),
            Subjects = rows.Select(row => new Client_Subject_Out { Id = row.Value<int>("id"), Display_Name = row.Value<string>("display_name") }).ToList()
        };
        return result;
    }
}
