// Stand-in for the remote XNet command server: creates its own database and the company databases.
namespace XNetServer;

public static class Schema
{
    static string ScriptPath(string name) => Path.Combine(AppContext.BaseDirectory, name);

    /// <summary>
    /// The server's database and tables; the company schema is run again over every known company
    /// database so that tables added to it since appear there too.
    /// </summary>
    public static void PrepareServer(ILogger log)
    {
        using (var server = Db.Open())
            Db.Exec(server, $"CREATE DATABASE IF NOT EXISTS {Db.Quote(Db.ServerDatabase)} CHARACTER SET utf8mb4 COLLATE utf8mb4_unicode_ci");
        using var db = Db.Open(Db.ServerDatabase);
        Db.RunScript(db, ScriptPath("server_schema.sql"));
        foreach (var row in Db.Query(db, "SELECT database_name FROM companies"))
        {
            var name = row.Value<string>("database_name");
            try { ApplyCompanySchema(name); }
            catch (Exception error) { log.LogWarning("Company database {Database}: {Error}", name, error.Message); }
        }
    }

    public static void CreateCompanyDatabase(string name)
    {
        using (var server = Db.Open())
            Db.Exec(server, $"CREATE DATABASE IF NOT EXISTS {Db.Quote(name)} CHARACTER SET utf8mb4 COLLATE utf8mb4_unicode_ci");
        ApplyCompanySchema(name);
    }

    public static void ApplyCompanySchema(string name)
    {
        using var company = Db.Open(name);
        Db.RunScript(company, ScriptPath("company_schema.sql"));
        Db.ForgetColumns(name);
    }
}
