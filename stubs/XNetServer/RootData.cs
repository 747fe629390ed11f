// Stand-in for the remote XNet command server: root.data, the Data_In → Data_Out commands.
using System.Globalization;
using System.Text.RegularExpressions;
using MySql.Data.MySqlClient;
using Newtonsoft.Json.Linq;
using root;

namespace XNetServer;

/// <summary>The signed-in user of one root.data command and the company databases open to it.</summary>
public sealed class RootContext(MySqlConnection server, JObject user, ILogger log, string serverAddress)
{
    HashSet<string> _databases;

    public MySqlConnection Server { get; } = server;
    public JObject User { get; } = user;
    public ILogger Log { get; } = log;
    public string ServerAddress { get; } = serverAddress;
    public int UserId => User.Value<int>("id");
    public string DisplayName
    {
        get
        {
            var name = ((User.Value<string>("name") ?? "") + " " + (User.Value<string>("surname") ?? "")).Trim();
            return name.Length > 0 ? name : User.Value<string>("username");
        }
    }

    /// <summary>The company database named by the request, if it is one of the user's connections.</summary>
    public string Company(string database)
    {
        _databases ??= UserCommands.Databases(Server, UserId);
        var name = (database ?? "").Trim();
        if (name.Length == 0) throw new CommandFailure("Недостига база на податоци.");
        var match = _databases.FirstOrDefault(d => string.Equals(d, name, StringComparison.OrdinalIgnoreCase));
        return match ?? throw new CommandFailure($"Немате пристап до базата '{name}'.");
    }

    public MySqlConnection OpenCompany(string database) => Db.Open(Company(database));

    public void Forget() => _databases = null;
}

public static partial class RootData
{
    public const int HousingOperation = 366;

    public static JToken Handle(RootContext ctx, JObject request)
    {
        var operation = OperationOf(request);
        if (operation == HousingOperation)
            return Housing.Handle(ctx, request["Housing_Data"] as JObject ?? new JObject());
        Data_Out result;
        try
        {
            var dataIn = request.ToObject<Data_In>(Envelope.Serializer);
            result = Run(ctx, (Operation_Type)operation, dataIn, request);
        }
        catch (CommandFailure failure) { result = Failed(failure.Message); }
        catch (MySqlException failure) { result = Failed(failure.Message); }
        catch (Newtonsoft.Json.JsonException failure) { result = Failed("Невалидно барање: " + failure.Message); }
        return JObject.FromObject(result, Envelope.Serializer);
    }

    static int OperationOf(JObject request)
    {
        var token = request.Properties().FirstOrDefault(p => string.Equals(p.Name, "Operation_Type", StringComparison.OrdinalIgnoreCase))?.Value;
        if (token == null) throw new EnvelopeError(400, "invalid-request", "Недостига Operation_Type.");
        if (token.Type == JTokenType.Integer) return token.Value<int>();
        if (int.TryParse(token.ToString(), out var number)) return number;
        if (Enum.TryParse<Operation_Type>(token.ToString(), true, out var named)) return (int)named;
        throw new EnvelopeError(400, "invalid-request", $"Непознат Operation_Type '{token}'.");
    }

    public static Data_Out Ok(string message = "") => new() { Success = true, Message = message, Status = Get_Data_Result_Status.Success_Response };
    public static Data_Out Failed(string message) => new() { Success = false, Message = message, Status = Get_Data_Result_Status.Error };

    static Data_Out Run(RootContext ctx, Operation_Type operation, Data_In dataIn, JObject raw)
    {
        switch (operation)
        {
            case Operation_Type.Read: return Read(ctx, dataIn);
            case Operation_Type.Insert: return Insert(ctx, dataIn, raw);
            case Operation_Type.Update: return Update(ctx, dataIn, raw);
            case Operation_Type.Delete: return Delete(ctx, dataIn);
            case Operation_Type.Create_Table: return CreateTable(ctx, dataIn);
            case Operation_Type.Get_Number: return GetNumber(ctx, dataIn);
            case Operation_Type.New_Invoices: return Invoices.NewInvoices(ctx, dataIn);
            case Operation_Type.Update_User: return Account.UpdateUser(ctx, dataIn);
            case Operation_Type.Update_Company: return Account.UpdateCompany(ctx, dataIn);
            case Operation_Type.New_Company: return Account.NewCompany(ctx, raw["New_Company_Data"] as JObject);
            case Operation_Type.Managed_Object_Fund: return Fund.Handle(ctx, dataIn.Managed_Object_Fund_Data);
            case Operation_Type.Building_Requirements: return Requirements.Handle(ctx, dataIn.Building_Requirement_Data);
            case Operation_Type.Feedback_Ticket_List:
            case Operation_Type.Feedback_Ticket_Get:
            case Operation_Type.Feedback_Ticket_Create:
            case Operation_Type.Feedback_Ticket_Comment_Create:
            case Operation_Type.Feedback_Message_List:
                return Feedback.Handle(ctx, operation, dataIn);
            case Operation_Type.Operator_Action_Log_Write:
            case Operation_Type.Operator_Action_Log_List:
            case Operation_Type.Operator_Action_Log_Get:
                return ActionLog.Handle(ctx, operation, dataIn, raw);
            case Operation_Type.Register_Sale:
            case Operation_Type.Register_Compliant_Sale:
            case Operation_Type.Register_Outgoing_Lot:
            case Operation_Type.Register_Incoming:
            case Operation_Type.Register_Compliant_Incoming:
            case Operation_Type.Register_Incoming_Lot:
                return VbOnly.Register(ctx, operation, dataIn);
            case Operation_Type.Get_Article_Lot_Stock: return VbOnly.ArticleLotStock(ctx, dataIn);
            case Operation_Type.Get_Lot_Overview: return VbOnly.LotOverview(ctx, dataIn);
            case Operation_Type.Get_Accounatn_Client_States: return VbOnly.AccountantClientStates(ctx, dataIn);
            case Operation_Type.Get_Uncensused_Quantities: return VbOnly.UncensusedQuantities(ctx, dataIn);
            case Operation_Type.Client_Subjects_Read: return VbOnly.ClientSubjects(ctx, dataIn);
            default:
                return Failed($"Операцијата {operation} не е поддржана од овој сервер.");
        }
    }

    // ---- Read / Insert / Update / Delete -------------------------------------------------

    /// <summary>
    /// SELECT * with the client's own filter, order and limit, one result per requested table in
    /// the order asked for. The fragments are the client's SQL: they run as they are, but only
    /// against the connection's database (no qualified names, subqueries, comments or second
    /// statements).
    /// </summary>
    static Data_Out Read(RootContext ctx, Data_In dataIn)
    {
        var tables = dataIn.Tables_To_Read ?? throw new CommandFailure("Недостига Tables_To_Read.");
        var result = Ok();
        result.Tables_Data = new();
        foreach (var request in tables)
        {
            var database = ctx.Company(request.Database_Name);
            var sql = $"SELECT * FROM {Db.Table(database, request.Table_Name)}";
            if (!string.IsNullOrWhiteSpace(request.Filter)) sql += " WHERE " + Fragment(request.Filter);
            if (!string.IsNullOrWhiteSpace(request.Order)) sql += " ORDER BY " + Fragment(request.Order);
            if (!string.IsNullOrWhiteSpace(request.Limit))
            {
                if (!LimitPattern().IsMatch(request.Limit)) throw new CommandFailure($"Невалиден LIMIT '{request.Limit}'.");
                sql += " LIMIT " + request.Limit.Trim();
            }
            using var db = Db.Open(database);
            var rows = Db.Query(db, sql);
            result.Tables_Data.Add(new Table_Result { Table_Name = request.Table_Name, Database_Name = request.Database_Name, Data = new JArray(rows) });
        }
        return result;
    }

    [GeneratedRegex(@"^\s*\d+(\s*,\s*\d+)?\s*$")]
    private static partial Regex LimitPattern();

    [GeneratedRegex(@"'(?:[^'\\]|''|\\.)*'")]
    private static partial Regex StringLiteral();

    [GeneratedRegex(@";|--|/\*|\*/|#|\b(select|union|into|outfile|dumpfile|load_file|sleep|benchmark|information_schema|mysql|performance_schema)\b|[A-Za-z_`$]\s*\.|\.\s*[A-Za-z_`]", RegexOptions.IgnoreCase)]
    private static partial Regex Forbidden();

    /// <summary>A client WHERE/ORDER fragment, refused if it could reach beyond the one table.</summary>
    public static string Fragment(string sql)
    {
        var bare = StringLiteral().Replace(sql, " 0 ");
        if (bare.Contains('\'') || bare.Contains('"') || Forbidden().IsMatch(bare))
            throw new CommandFailure($"Филтерот не е дозволен: {sql}");
        return sql;
    }

    /// <summary>
    /// Insert_Pair as JSON: a name-like property (Column/Name/Key/Field) and Value, names read
    /// without regard to case.
    /// </summary>
    public static List<(string Column, JToken Value)> Pairs(JToken list)
    {
        var pairs = new List<(string, JToken)>();
        foreach (var item in (list as JArray ?? new JArray()).OfType<JObject>())
        {
            JToken Get(params string[] names) => item.Properties().FirstOrDefault(p => names.Any(n => string.Equals(p.Name, n, StringComparison.OrdinalIgnoreCase)))?.Value;
            var name = Get("Column", "Name", "Key", "Field", "Column_Name")?.ToString();
            if (string.IsNullOrWhiteSpace(name)) throw new CommandFailure("Insert_Pair без име на колона.");
            pairs.Add((name, Get("Value")));
        }
        return pairs;
    }

    static JToken RawPayload(JObject raw, string name)
        => raw.Properties().FirstOrDefault(p => string.Equals(p.Name, name, StringComparison.OrdinalIgnoreCase))?.Value as JObject;

    static Data_Out Insert(RootContext ctx, Data_In dataIn, JObject raw)
    {
        var insert = dataIn.Insert_Data ?? throw new CommandFailure("Недостига Insert_Data.");
        var database = ctx.Company(insert.Database);
        var pairs = Pairs(RawPayload(raw, "Insert_Data")?["List"]);
        using var db = Db.Open(database);
        var id = InsertRow(db, database, insert.Table, pairs.Select(p => (p.Column, (object)p.Value)));
        Fund.ProjectResident(db, insert.Table, (int)id, null);
        var result = Ok();
        result.Last_Insert_ID = (int)id;
        return result;
    }

    /// <summary>One row from column/value pairs; columns checked against the table, values as parameters.</summary>
    public static long InsertRow(MySqlConnection db, string database, string table, IEnumerable<(string Column, object Value)> values, MySqlTransaction tx = null)
    {
        var quoted = Db.Table(database, table);
        var columns = Db.Columns(database, table);
        var names = new List<string>();
        var args = new Dictionary<string, object>();
        foreach (var (column, value) in values)
        {
            names.Add(Db.Column(database, table, column));
            args["p" + args.Count] = value is JToken token ? Db.ColumnValue(token, columns[column]) : value;
        }
        var sql = names.Count == 0
            ? $"INSERT INTO {quoted} () VALUES ()"
            : $"INSERT INTO {quoted} ({string.Join(", ", names)}) VALUES ({string.Join(", ", args.Keys.Select(k => "@" + k))})";
        return Db.Insert(db, sql, args, tx);
    }

    /// <summary>Sets the given columns of the row(s) with this id (or, without one, this uid).</summary>
    public static int UpdateRows(MySqlConnection db, string database, string table, int? id, int? uid, IEnumerable<(string Column, object Value)> values, MySqlTransaction tx = null)
    {
        var quoted = Db.Table(database, table);
        var columns = Db.Columns(database, table);
        var sets = new List<string>();
        var args = new Dictionary<string, object>();
        foreach (var (column, value) in values)
        {
            var name = "p" + args.Count;
            sets.Add($"{Db.Column(database, table, column)} = @{name}");
            args[name] = value is JToken token ? Db.ColumnValue(token, columns[column]) : value;
        }
        if (sets.Count == 0) return 0;
        args["key"] = KeyOf(id, uid, out var keyColumn);
        return Db.Exec(db, $"UPDATE {quoted} SET {string.Join(", ", sets)} WHERE {Db.Column(database, table, keyColumn)} = @key", args, tx);
    }

    static int KeyOf(int? id, int? uid, out string column)
    {
        if (id > 0) { column = "id"; return id.Value; }
        if (uid > 0) { column = "uid"; return uid.Value; }
        throw new CommandFailure("Недостига ID или UID.");
    }

    static Data_Out Update(RootContext ctx, Data_In dataIn, JObject raw)
    {
        var update = dataIn.Update_Data ?? throw new CommandFailure("Недостига Update_Data.");
        var database = ctx.Company(update.Database);
        var pairs = Pairs(RawPayload(raw, "Update_Data")?["Columns"]);
        using var db = Db.Open(database);
        using var tx = db.BeginTransaction();
        foreach (var table in update.Tables ?? new List<string>())
        {
            var resident = update.ID > 0 && string.Equals(table, "managed_object_unit_parties", StringComparison.OrdinalIgnoreCase)
                ? Db.Scalar<int?>(db, "SELECT legacy_resident_id FROM managed_object_unit_parties WHERE id = @id", new { id = update.ID }, tx) : null;
            UpdateRows(db, database, table, update.ID, update.UID, pairs.Select(p => (p.Column, (object)p.Value)), tx);
            if (update.ID > 0) Fund.ProjectResident(db, table, update.ID.Value, resident, tx);
        }
        tx.Commit();
        return Ok();
    }

    static Data_Out Delete(RootContext ctx, Data_In dataIn)
    {
        var delete = dataIn.Delete_Data ?? throw new CommandFailure("Недостига Delete_Data.");
        var database = ctx.Company(delete.Database);
        using var db = Db.Open(database);
        using var tx = db.BeginTransaction();
        foreach (var table in delete.Tables ?? new List<string>())
        {
            var key = KeyOf(delete.ID, delete.UID, out var keyColumn);
            Db.Exec(db, $"DELETE FROM {Db.Table(database, table)} WHERE {Db.Column(database, table, keyColumn)} = @key", new { key }, tx);
        }
        tx.Commit();
        return Ok();
    }

    /// <summary>A table made like an existing one (VB SolveTable: yearly and prefixed tables).</summary>
    static Data_Out CreateTable(RootContext ctx, Data_In dataIn)
    {
        var create = dataIn.Create_Table_Data ?? throw new CommandFailure("Недостига Create_Table_Data.");
        var database = ctx.Company(create.Database);
        using var db = Db.Open(database);
        Db.Exec(db, $"CREATE TABLE IF NOT EXISTS {Db.Quote(create.Target_Table)} LIKE {Db.Table(database, create.Source_Table)}");
        Db.ForgetColumns(database);
        return Ok();
    }

    /// <summary>
    /// Reserves Count numbers for the document name and gives the first. A counter starts after the
    /// highest number already in a table of that name, when there is one.
    /// </summary>
    static Data_Out GetNumber(RootContext ctx, Data_In dataIn)
    {
        var request = dataIn.Get_Number_Data ?? throw new CommandFailure("Недостига Get_Number_Data.");
        var database = ctx.Company(request.Database);
        var name = (request.Document_Name ?? "").Trim();
        if (name.Length == 0) throw new CommandFailure("Недостига име на документ.");
        var count = Math.Max(1, request.Count);
        using var db = Db.Open(database);
        using var tx = db.BeginTransaction();
        var last = Db.Scalar<int?>(db, "SELECT last_number FROM document_numbers WHERE document_name = @name FOR UPDATE", new { name }, tx);
        if (last == null)
        {
            last = 0;
            if (Db.Scalar<long>(db, "SELECT COUNT(*) FROM information_schema.columns WHERE table_schema = @database AND table_name = @name AND column_name = 'number'", new { database, name }, tx) > 0)
                last = Db.Scalar<int?>(db, $"SELECT MAX(`number`) FROM {Db.Quote(name)}", null, tx) ?? 0;
            Db.Exec(db, "INSERT INTO document_numbers (document_name, last_number) VALUES (@name, @last)", new { name, last }, tx);
        }
        Db.Exec(db, "UPDATE document_numbers SET last_number = @next WHERE document_name = @name", new { name, next = last.Value + count }, tx);
        tx.Commit();
        var result = Ok();
        result.Get_Number_Result = new Get_Number_Data_Out { Number = last.Value + 1 };
        return result;
    }

    public static string Text(DateTime? date) => date?.ToString("yyyy-MM-dd", CultureInfo.InvariantCulture);
}
