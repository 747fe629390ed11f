// Stand-in for the remote XNet command server: user.login, user.register, user.confirm-email,
// catalog.country-city, over the server's own tables.
using System.Security.Cryptography;
using MySql.Data.MySqlClient;
using Newtonsoft.Json.Linq;

namespace XNetServer;

public static class UserCommands
{
    const int HashIterations = 20000;

    public static string HashPassword(string password)
    {
        var salt = RandomNumberGenerator.GetBytes(16);
        var hash = Rfc2898DeriveBytes.Pbkdf2(password, salt, HashIterations, HashAlgorithmName.SHA256, 32);
        return $"pbkdf2${HashIterations}${Convert.ToBase64String(salt)}${Convert.ToBase64String(hash)}";
    }

    static bool VerifyPassword(string password, string stored)
    {
        var parts = (stored ?? "").Split('$');
        if (parts.Length != 4 || parts[0] != "pbkdf2") return false;
        var hash = Rfc2898DeriveBytes.Pbkdf2(password ?? "", Convert.FromBase64String(parts[2]), int.Parse(parts[1]), HashAlgorithmName.SHA256, 32);
        return CryptographicOperations.FixedTimeEquals(hash, Convert.FromBase64String(parts[3]));
    }

    /// <summary>
    /// Every command carries the credentials; the identity is the username or the e-mail address.
    /// </summary>
    public static JObject Authenticate(MySqlConnection db, string identity, string password)
    {
        if (string.IsNullOrWhiteSpace(identity) || string.IsNullOrEmpty(password))
            throw new EnvelopeError(401, "credentials-required", "Недостигаат кориснички податоци.");
        var user = Db.Query(db, "SELECT * FROM users WHERE username = @identity OR email = @identity ORDER BY username = @identity DESC, id LIMIT 1",
            new { identity = identity.Trim() }).FirstOrDefault();
        if (user == null || !VerifyPassword(password, user.Value<string>("password_hash")))
            throw new EnvelopeError(401, "invalid-credentials", "Погрешно корисничко име или лозинка.");
        return user;
    }

    /// <summary>
    /// The profile under both names the clients read: "velrimex" (C#) and "finmath" (VB).
    /// </summary>
    public static JObject Login(MySqlConnection db, JObject user)
    {
        var profile = Profile(db, user);
        return new JObject
        {
            ["userId"] = user["id"],
            ["username"] = user["username"],
            ["email"] = user["email"],
            ["velrimex"] = profile,
            ["finmath"] = profile.DeepClone()
        };
    }

    public static JObject Profile(MySqlConnection db, JObject user)
    {
        var connections = Db.Query(db, @"SELECT uc.id, uc.user_id, uc.company_id, uc.role, uc.user_ok, uc.company_ok, uc.archived,
                c.whole_name, c.number, c.pid, c.tax_number,
                c.guid, c.short_name, c.address, c.city, c.country, c.phone, c.email, c.logo, c.industry, c.database_name
            FROM user_connections uc JOIN companies c ON c.id = uc.company_id
            WHERE uc.user_id = @id AND uc.archived = 0 ORDER BY uc.id", new { id = user.Value<int>("id") });
        return new JObject
        {
            ["id"] = user["id"],
            ["name"] = user["name"],
            ["surname"] = user["surname"],
            ["username"] = user["username"],
            ["pid"] = user["pid"],
            ["address"] = user["address"],
            ["city"] = user["city"],
            ["country"] = user["country"],
            ["phone"] = user["phone"],
            ["email"] = user["email"],
            ["languageId"] = user["language_id"],
            ["confirmed"] = user.Value<int>("confirmed") != 0,
            ["birthday"] = user["birthday"],
            ["profilePicture"] = user["profile_picture"],
            ["connections"] = new JArray(connections.Select(row => new JObject
            {
                ["id"] = row["id"],
                ["internalId"] = row["id"],
                ["userId"] = row["user_id"],
                ["companyRowId"] = row["company_id"],
                ["companyId"] = row["guid"],
                ["userOk"] = row.Value<int>("user_ok") != 0,
                ["companyOk"] = row.Value<int>("company_ok") != 0,
                ["archived"] = row.Value<int>("archived") != 0,
                ["public"] = false,
                ["role"] = row["role"],
                ["warehouseId"] = null,
                ["shortName"] = row["short_name"],
                ["serverAddress"] = Db.Direct.Server,
                ["database"] = row["database_name"],
                ["expireDate"] = null,
                ["localIp"] = null,
                ["requested"] = 0,
                ["description"] = null,
                ["industry"] = row["industry"],
                ["connectionType"] = null,
                ["address"] = row["address"],
                ["city"] = row["city"],
                ["country"] = row["country"],
                ["phone"] = row["phone"],
                ["mail"] = row["email"],
                ["wholeName"] = row["whole_name"],
                ["number"] = row["number"],
                ["pid"] = row["pid"],
                ["taxNumber"] = row["tax_number"],
                ["bankAmount"] = 0m,
                ["hadisenAmount"] = 0m,
                ["databaseUsername"] = Db.Direct.UserID,
                ["databasePassword"] = Db.Direct.Password,
                ["cost"] = 0,
                ["logo"] = row["logo"]
            }))
        };
    }

    /// <summary>
    /// C# sends the registration record with PascalCase names, VB with camelCase: names are read
    /// without regard to case. The confirmation code goes to the server log (no mail here).
    /// </summary>
    public static JObject Register(MySqlConnection db, JObject data, ILogger log)
    {
        string Field(string name) => data.Properties().FirstOrDefault(p => string.Equals(p.Name, name, StringComparison.OrdinalIgnoreCase))?.Value?.ToString();
        var username = Field("username")?.Trim();
        var password = Field("password");
        var email = Field("email")?.Trim();
        if (string.IsNullOrWhiteSpace(username) || string.IsNullOrEmpty(password))
            throw new EnvelopeError(400, "invalid-registration", "Корисничкото име и лозинката се задолжителни.");
        if (string.IsNullOrWhiteSpace(email) || !email.Contains('@'))
            throw new EnvelopeError(400, "invalid-email", "Внесете валидна е-пошта.");
        if (Db.Scalar<long>(db, "SELECT COUNT(*) FROM users WHERE username = @username OR email = @username", new { username }) > 0)
            throw new EnvelopeError(409, "username-taken", "Корисничкото име веќе постои.");
        int.TryParse(Field("languageId"), out var language);
        var code = NewCode();
        var id = Db.Insert(db, @"INSERT INTO users (name, surname, username, password_hash, phone, email, language_id, confirmed, confirmation_code, profile_picture)
            VALUES (@name, @surname, @username, @hash, @phone, @email, @language, 0, @code, @picture)", new Dictionary<string, object>
        {
            ["name"] = Field("name"), ["surname"] = Field("surname"), ["username"] = username, ["hash"] = HashPassword(password),
            ["phone"] = Field("phone"), ["email"] = email, ["language"] = language <= 0 ? 1 : language, ["code"] = code,
            ["picture"] = Field("profilePicture")
        });
        log.LogWarning("E-mail confirmation code for {Username} <{Email}>: {Code}", username, email, code);
        return new JObject
        {
            ["userId"] = id,
            ["username"] = username,
            ["email"] = email,
            ["confirmed"] = false,
            ["emailDelivery"] = "logged"
        };
    }

    static string NewCode()
    {
        const string alphabet = "ABCDEFGHJKLMNPQRSTUVWXYZ23456789";
        return new string(Enumerable.Range(0, 6).Select(_ => alphabet[RandomNumberGenerator.GetInt32(alphabet.Length)]).ToArray());
    }

    public static JObject ConfirmEmail(MySqlConnection db, JObject user, JObject data)
    {
        var code = (data.Value<string>("code") ?? "").Trim().ToUpperInvariant();
        if (user.Value<int>("confirmed") != 0)
            return new JObject { ["userId"] = user["id"], ["confirmed"] = true };
        if (code.Length == 0 || !string.Equals(code, user.Value<string>("confirmation_code"), StringComparison.Ordinal))
            throw new EnvelopeError(400, "invalid-code", "Погрешен код за потврда.");
        Db.Exec(db, "UPDATE users SET confirmed = 1, confirmation_code = NULL WHERE id = @id", new { id = user.Value<int>("id") });
        return new JObject { ["userId"] = user["id"], ["confirmed"] = true };
    }

    /// <summary>
    /// "name" is in the asked language (mk, en, sq; else English); inactive rows only when
    /// include_inactive is set.
    /// </summary>
    public static JObject CountryCity(MySqlConnection db, JObject data)
    {
        var language = (data.Value<string>("language") ?? "en").Trim().ToLowerInvariant();
        var includeInactive = data["include_inactive"]?.Type == JTokenType.Boolean ? data.Value<bool>("include_inactive") : data.Value<int?>("include_inactive") > 0;
        string Name(JObject row) => language switch
        {
            "mk" => row.Value<string>("name_mk"),
            "sq" => row.Value<string>("name_sq"),
            _ => row.Value<string>("name_en")
        };
        var where = includeInactive ? "" : " WHERE active = 1";
        var countries = Db.Query(db, "SELECT * FROM countries" + where + " ORDER BY sort_order, id");
        var codes = countries.ToDictionary(row => row.Value<int>("id"), row => row.Value<string>("code"));
        var cities = Db.Query(db, "SELECT * FROM cities" + where + " ORDER BY country_id, sort_order, id")
            .Where(row => codes.ContainsKey(row.Value<int>("country_id")));
        return new JObject
        {
            ["countries"] = new JArray(countries.Select(row => new JObject
            {
                ["id"] = row["id"], ["code"] = row["code"], ["name"] = Name(row),
                ["nameMk"] = row["name_mk"], ["nameEn"] = row["name_en"], ["nameSq"] = row["name_sq"],
                ["active"] = row.Value<int>("active") != 0, ["sortOrder"] = row["sort_order"]
            })),
            ["cities"] = new JArray(cities.Select(row => new JObject
            {
                ["id"] = row["id"], ["countryId"] = row["country_id"], ["countryCode"] = codes[row.Value<int>("country_id")],
                ["name"] = Name(row), ["nameMk"] = row["name_mk"], ["nameEn"] = row["name_en"], ["nameSq"] = row["name_sq"],
                ["active"] = row.Value<int>("active") != 0, ["sortOrder"] = row["sort_order"]
            }))
        };
    }

    /// <summary>The databases of the user's company connections (root.data may touch only these).</summary>
    public static HashSet<string> Databases(MySqlConnection db, int userId)
        => Db.Query(db, "SELECT c.database_name FROM user_connections uc JOIN companies c ON c.id = uc.company_id WHERE uc.user_id = @userId AND uc.archived = 0",
                new { userId })
            .Select(row => row.Value<string>("database_name")).ToHashSet(StringComparer.OrdinalIgnoreCase);
}
