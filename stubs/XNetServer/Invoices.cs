// Stand-in for the remote XNet command server: New_Invoices / Register_Invoices (documents with
// items into the header and items tables the request names).
using MySql.Data.MySqlClient;
using root;

namespace XNetServer;

public static class Invoices
{
    /// <summary>
    /// Each document gets the next uid and number of its header table; its items follow in list
    /// order with the header's uid. Columns the table lacks are left out; status and statement
    /// stay NULL (not yet posted).
    /// </summary>
    public static Data_Out NewInvoices(RootContext ctx, Data_In dataIn)
    {
        var request = dataIn.New_Invoices_Data ?? throw new CommandFailure("Недостига New_Invoices_Data.");
        var database = ctx.Company(request.Database);
        if (request.List == null || request.List.Count == 0) throw new CommandFailure("Нема документи за внесување.");
        using var db = Db.Open(database);
        using var tx = db.BeginTransaction();
        int? firstUid = null, firstNumber = null;
        foreach (var invoice in request.List)
        {
            var baseTable = string.IsNullOrWhiteSpace(invoice.Base_Table) ? "outgoing_invoices" : invoice.Base_Table;
            var itemsTable = string.IsNullOrWhiteSpace(invoice.Items_Table) ? "outgoing_invoice_items" : invoice.Items_Table;
            var (uid, number) = Create(db, database, baseTable, itemsTable, Header(invoice), Items(ctx, invoice), tx);
            firstUid ??= uid;
            firstNumber ??= number;
        }
        tx.Commit();
        var result = RootData.Ok();
        result.First_UID = firstUid;
        result.First_Number = firstNumber;
        return result;
    }

    /// <summary>
    /// The header row as the request gives it; the total is the items' quantity times price. A
    /// document without a date is dated by its document date.
    /// </summary>
    public static Dictionary<string, object> Header(New_Invoice_Data invoice) => new()
    {
        ["ident"] = invoice.Ident, ["date"] = Day(invoice.Date) ?? Day(invoice.Document_Date), ["document_date"] = Day(invoice.Document_Date),
        ["expire_date"] = Day(invoice.Expire_Date), ["client_id"] = invoice.Client_ID, ["subject_id"] = invoice.Subject_ID,
        ["subject_type"] = invoice.Subject_Type, ["pc_name"] = invoice.PC_Name, ["note"] = invoice.Note,
        ["document_number"] = invoice.Document_Number, ["total_amount"] = invoice.Items.Sum(item => Math.Round(item.Quantity * item.Price_Out, 2, MidpointRounding.AwayFromZero)),
        ["paid_amount"] = invoice.Paid_Amount, ["payment_method"] = invoice.Payment_Method, ["warehouse_id"] = invoice.Warehouse_ID,
        ["currency_id"] = invoice.Currency_ID, ["currency_rate"] = invoice.Currency_Rate, ["fiscal"] = invoice.Fiscal ? 1 : 0,
        ["tax_free"] = invoice.Tax_Free ? 1 : 0, ["invoice_type"] = invoice.Invoice_Type, ["request_id"] = invoice.Request_ID,
        ["legal_record_type"] = invoice.Legal_Record_Type, ["received_at"] = invoice.Received_At, ["change_stock"] = invoice.Change_Stock ? 1 : 0,
        ["archived"] = 0
    };

    /// <summary>The item rows in list order; an item without a client, date or warehouse takes the header's.</summary>
    public static List<Dictionary<string, object>> Items(RootContext ctx, New_Invoice_Data invoice)
        => invoice.Items.Select((item, index) => new Dictionary<string, object>
        {
            ["line_number"] = item.Line_Number > 0 ? item.Line_Number : index + 1, ["article_id"] = item.Article_ID, ["name"] = item.Name,
            ["unit"] = item.Unit, ["code"] = item.Code, ["client_id"] = item.Client_ID == 0 ? invoice.Client_ID : item.Client_ID,
            ["quantity"] = item.Quantity, ["price_in"] = item.Price_In, ["price_base"] = item.Price_Base, ["price_out"] = item.Price_Out,
            ["discount_percent"] = item.Discount_Percent, ["tax_in"] = item.Tax_In, ["tax_out"] = item.Tax_Out, ["tax_percent"] = item.Tax_Percent,
            ["date"] = Day(item.Date) ?? Day(invoice.Date) ?? Day(invoice.Document_Date), ["pc_name"] = item.PC_Name, ["note"] = item.Note, ["user_id"] = ctx.UserId,
            ["warehouse_id"] = item.Warehouse_ID != 0 ? item.Warehouse_ID : invoice.Warehouse_ID, ["supplier_code"] = item.Supplier_Code,
            ["barcode"] = item.Barcode, ["variations"] = item.Variations, ["currency_id"] = item.Currency_ID, ["currency_rate"] = item.Currency_Rate,
            ["lot_code"] = item.Lot_Code_Override ?? item.Lot_Code, ["lot_expiry_date"] = Day(item.Lot_Expiry_Date), ["archived"] = 0
        }).ToList();

    static object Day(DateTime? date) => date == null || date == default(DateTime) ? null : date.Value.Date;

    /// <summary>
    /// Inserts one document: the next uid (over the header table) and number (over the year of its
    /// date), then its items with the header's uid, number, client and subject.
    /// </summary>
    public static (int Uid, int Number) Create(MySqlConnection db, string database, string baseTable, string itemsTable,
        Dictionary<string, object> header, List<Dictionary<string, object>> items, MySqlTransaction tx)
    {
        var columns = Db.Columns(database, baseTable);
        var quoted = Db.Table(database, baseTable);
        var uid = Db.Scalar<int>(db, $"SELECT COALESCE(MAX(`uid`), 0) + 1 FROM {quoted} FOR UPDATE", null, tx);
        var year = (header.GetValueOrDefault("date") as DateTime?)?.Year ?? DateTime.Today.Year;
        var number = columns.ContainsKey("date")
            ? Db.Scalar<int>(db, $"SELECT COALESCE(MAX(`number`), 0) + 1 FROM {quoted} WHERE YEAR(`date`) = @year", new { year }, tx)
            : Db.Scalar<int>(db, $"SELECT COALESCE(MAX(`number`), 0) + 1 FROM {quoted}", null, tx);
        header["uid"] = uid;
        header["number"] = number;
        RootData.InsertRow(db, database, baseTable, header.Where(p => columns.ContainsKey(p.Key)).Select(p => (p.Key, p.Value)), tx);
        var itemColumns = Db.Columns(database, itemsTable);
        foreach (var item in items)
        {
            item["uid"] = uid;
            item["number"] = number;
            item.TryAdd("subject_id", header.GetValueOrDefault("subject_id"));
            item.TryAdd("subject_type", header.GetValueOrDefault("subject_type"));
            RootData.InsertRow(db, database, itemsTable, item.Where(p => itemColumns.ContainsKey(p.Key)).Select(p => (p.Key, p.Value)), tx);
        }
        return (uid, number);
    }
}
