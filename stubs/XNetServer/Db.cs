// Stand-in for the remote XNet command server: MariaDB access shared by every command.
using System.Collections.Concurrent;
using System.Globalization;
using System.Text.RegularExpressions;
using MySql.Data.MySqlClient;
using Newtonsoft.Json.Linq;

namespace XNetServer;

/// <summary>
/// Connections, parameterised statements, rows as JSON objects with lower-case keys, and the
/// identifier checks against information_schema.
/// </summary>
public static partial class Db
{
    /// <summary>Connection string without a database (env XNET_STUB_DB).</summary>
    public static string ServerConnection { get; set; } = "Server=127.0.0.1;Port=3306;User ID=xnet_stub;Password=xnet_stub;";

    /// <summary>
    /// This machine's MariaDB address and the user the login hands to a signed-in client for its
    /// direct SQL on the company database (User_Connection.AccountSQL): those of XNET_STUB_DB.
    /// </summary>
    public static MySqlConnectionStringBuilder Direct => new(ServerConnection);

    /// <summary>The server's own database (env XNET_STUB_DB_NAME).</summary>
    public static string ServerDatabase { get; set; } = "xnet_stub";

    static readonly ConcurrentDictionary<string, Dictionary<string, string>> ColumnCache = new(StringComparer.OrdinalIgnoreCase);

    public static MySqlConnection Open(string database = null)
    {
        var builder = new MySqlConnectionStringBuilder(ServerConnection)
        {
            CharacterSet = "utf8mb4",
            TreatTinyAsBoolean = false,
            AllowUserVariables = true,
            ConvertZeroDateTime = true
        };
        // One pool for every database: each company's own connection string would keep a pool of
        // its own, and MariaDB runs out of connections.
        var connection = new MySqlConnection(builder.ConnectionString);
        connection.Open();
        if (!string.IsNullOrEmpty(database)) connection.ChangeDatabase(database);
        return connection;
    }

    public static MySqlCommand Command(MySqlConnection connection, string sql, object args = null, MySqlTransaction tx = null)
    {
        var command = new MySqlCommand(sql, connection, tx);
        if (args is IDictionary<string, object> map)
            foreach (var pair in map) command.Parameters.AddWithValue("@" + pair.Key, pair.Value ?? DBNull.Value);
        else if (args != null)
            foreach (var property in args.GetType().GetProperties())
                command.Parameters.AddWithValue("@" + property.Name, property.GetValue(args) ?? DBNull.Value);
        return command;
    }

    public static List<JObject> Query(MySqlConnection connection, string sql, object args = null, MySqlTransaction tx = null)
    {
        using var command = Command(connection, sql, args, tx);
        using var reader = command.ExecuteReader();
        var rows = new List<JObject>();
        while (reader.Read())
        {
            var row = new JObject();
            for (var i = 0; i < reader.FieldCount; i++)
                row[reader.GetName(i).ToLowerInvariant()] = ToJson(reader.IsDBNull(i) ? null : reader.GetValue(i), reader.GetDataTypeName(i));
            rows.Add(row);
        }
        return rows;
    }

    public static JObject One(MySqlConnection connection, string sql, object args = null, MySqlTransaction tx = null)
        => Query(connection, sql, args, tx).FirstOrDefault();

    public static int Exec(MySqlConnection connection, string sql, object args = null, MySqlTransaction tx = null)
    {
        using var command = Command(connection, sql, args, tx);
        return command.ExecuteNonQuery();
    }

    /// <summary>Runs an INSERT and gives the new AUTO_INCREMENT id.</summary>
    public static long Insert(MySqlConnection connection, string sql, object args = null, MySqlTransaction tx = null)
    {
        using var command = Command(connection, sql, args, tx);
        command.ExecuteNonQuery();
        return command.LastInsertedId;
    }

    public static T Scalar<T>(MySqlConnection connection, string sql, object args = null, MySqlTransaction tx = null)
    {
        using var command = Command(connection, sql, args, tx);
        var value = command.ExecuteScalar();
        if (value == null || value is DBNull) return default;
        var type = Nullable.GetUnderlyingType(typeof(T)) ?? typeof(T);
        return (T)Convert.ChangeType(value, type, CultureInfo.InvariantCulture);
    }

    /// <summary>
    /// DATE as yyyy-MM-dd and DATETIME as yyyy-MM-dd HH:mm:ss strings (the clients parse both);
    /// numbers as JSON numbers.
    /// </summary>
    public static JToken ToJson(object value, string typeName)
    {
        switch (value)
        {
            case null: return JValue.CreateNull();
            case DateTime date:
                return string.Equals(typeName, "DATE", StringComparison.OrdinalIgnoreCase)
                    ? new JValue(date.ToString("yyyy-MM-dd", CultureInfo.InvariantCulture))
                    : new JValue(date.ToString("yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture));
            case MySql.Data.Types.MySqlDateTime mysqlDate:
                return mysqlDate.IsValidDateTime ? ToJson(mysqlDate.GetDateTime(), typeName) : JValue.CreateNull();
            case TimeSpan time: return new JValue(time.ToString());
            case byte[] bytes: return new JValue(Convert.ToBase64String(bytes));
            case bool flag: return new JValue(flag ? 1 : 0);
            case sbyte or byte or short or ushort or int or uint or long: return new JValue(Convert.ToInt64(value, CultureInfo.InvariantCulture));
            case ulong big: return new JValue(big);
            case decimal number: return new JValue(number);
            case double or float: return new JValue(Convert.ToDecimal(value, CultureInfo.InvariantCulture));
            case Guid guid: return new JValue(guid.ToString());
            default: return new JValue(Convert.ToString(value, CultureInfo.InvariantCulture));
        }
    }

    [GeneratedRegex("^[A-Za-z0-9_$]{1,64}$")]
    private static partial Regex IdentifierPattern();

    /// <summary>Back-quotes a name after checking that it is a plain identifier.</summary>
    public static string Quote(string name)
    {
        if (string.IsNullOrWhiteSpace(name) || !IdentifierPattern().IsMatch(name))
            throw new CommandFailure($"Невалидно име: '{name}'.");
        return "`" + name + "`";
    }

    /// <summary>Column name → data type of a table, read from information_schema (cached).</summary>
    public static Dictionary<string, string> Columns(string database, string table)
    {
        var key = database + "." + table;
        if (ColumnCache.TryGetValue(key, out var cached)) return cached;
        using var connection = Open();
        var columns = Query(connection,
            "SELECT column_name, data_type FROM information_schema.columns WHERE table_schema = @db AND table_name = @table ORDER BY ordinal_position",
            new { db = database, table })
            .ToDictionary(row => row.Value<string>("column_name"), row => row.Value<string>("data_type"), StringComparer.OrdinalIgnoreCase);
        if (columns.Count == 0)
            throw new CommandFailure($"Table '{database}.{table}' doesn't exist");
        ColumnCache[key] = columns;
        return columns;
    }

    /// <summary>The table's quoted name after checking that it exists in the database.</summary>
    public static string Table(string database, string table)
    {
        Columns(database, Quote(table).Trim('`'));
        return Quote(table);
    }

    /// <summary>The column's quoted name after checking that the table has it.</summary>
    public static string Column(string database, string table, string column)
    {
        var columns = Columns(database, table);
        if (!columns.ContainsKey(column ?? ""))
            throw new CommandFailure($"Unknown column '{column}' in '{table}'");
        return Quote(column);
    }

    public static void ForgetColumns(string database)
    {
        foreach (var key in ColumnCache.Keys.Where(k => k.StartsWith(database + ".", StringComparison.OrdinalIgnoreCase)).ToList())
            ColumnCache.TryRemove(key, out _);
    }

    /// <summary>
    /// A client value for a column: empty text in a number or date column is NULL, True/False in a
    /// number column is 1/0; everything else goes to the server as given (always as a parameter).
    /// </summary>
    public static object ColumnValue(JToken value, string dataType)
    {
        if (value == null || value.Type == JTokenType.Null || value.Type == JTokenType.Undefined) return null;
        var text = value.Type == JTokenType.Date
            ? value.Value<DateTime>().ToString("yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture)
            : value.Type == JTokenType.Boolean ? (value.Value<bool>() ? "1" : "0")
            : value.Type is JTokenType.Object or JTokenType.Array ? value.ToString(Newtonsoft.Json.Formatting.None)
            : Convert.ToString(((JValue)value).Value, CultureInfo.InvariantCulture);
        var type = (dataType ?? "").ToLowerInvariant();
        var numeric = type is "int" or "tinyint" or "smallint" or "mediumint" or "bigint" or "decimal" or "double" or "float";
        var temporal = type is "date" or "datetime" or "timestamp" or "time";
        if ((numeric || temporal) && string.IsNullOrWhiteSpace(text)) return null;
        if (numeric && bool.TryParse(text, out var flag)) return flag ? 1 : 0;
        if (temporal && text.Contains('T') && DateTime.TryParse(text, CultureInfo.InvariantCulture, DateTimeStyles.None, out var parsed))
            return parsed.ToString(type == "date" ? "yyyy-MM-dd" : "yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture);
        return text;
    }

    /// <summary>Runs a file of statements ending in a semicolon at a line end; "--" lines are comments.</summary>
    public static void RunScript(MySqlConnection connection, string path)
    {
        var statement = new System.Text.StringBuilder();
        foreach (var line in File.ReadAllLines(path))
        {
            if (line.TrimStart().StartsWith("--")) continue;
            statement.AppendLine(line);
            if (!line.TrimEnd().EndsWith(';')) continue;
            Exec(connection, statement.ToString());
            statement.Clear();
        }
        if (statement.ToString().Trim().Length > 0) Exec(connection, statement.ToString());
    }
}

/// <summary>A business failure: answered as completed with Success false and this message.</summary>
public sealed class CommandFailure(string message) : Exception(message);
