// Stand-in for the remote XNet command server: Update_User, Update_Company, New_Company.
using Newtonsoft.Json.Linq;
using root;

namespace XNetServer;

public static class Account
{
    /// <summary>Only the fields sent (non-null) change; a null password keeps the old one.</summary>
    public static Data_Out UpdateUser(RootContext ctx, Data_In dataIn)
    {
        var update = dataIn.Update_User_Data ?? throw new CommandFailure("Недостига Update_User_Data.");
        var values = new Dictionary<string, object>();
        void Set(string column, object value) { if (value != null) values[column] = value; }
        Set("name", update.Name);
        Set("surname", update.Surname);
        Set("phone", update.Phone);
        Set("email", update.Email);
        Set("profile_picture", update.Profile_Picture);
        Set("language_id", update.Language_ID);
        if (!string.IsNullOrWhiteSpace(update.Username) && !string.Equals(update.Username.Trim(), ctx.User.Value<string>("username"), StringComparison.Ordinal))
        {
            if (Db.Scalar<long>(ctx.Server, "SELECT COUNT(*) FROM users WHERE username = @username AND id <> @id", new { username = update.Username.Trim(), id = ctx.UserId }) > 0)
                throw new CommandFailure("Корисничкото име веќе постои.");
            values["username"] = update.Username.Trim();
        }
        if (!string.IsNullOrEmpty(update.Password)) values["password_hash"] = UserCommands.HashPassword(update.Password);
        if (values.Count == 0) return RootData.Ok("Нема промени.");
        var sets = string.Join(", ", values.Keys.Select(k => $"{Db.Quote(k)} = @{k}"));
        values["id"] = ctx.UserId;
        Db.Exec(ctx.Server, $"UPDATE users SET {sets} WHERE id = @id", values);
        return RootData.Ok("Профилот е зачуван.");
    }

    /// <summary>The company of one of the user's connections, found by GUID or row id.</summary>
    public static Data_Out UpdateCompany(RootContext ctx, Data_In dataIn)
    {
        var update = dataIn.Update_Company_Data ?? throw new CommandFailure("Недостига Update_Company_Data.");
        var company = Db.One(ctx.Server, @"SELECT c.id FROM companies c JOIN user_connections uc ON uc.company_id = c.id AND uc.user_id = @user AND uc.archived = 0
            WHERE c.guid = @guid OR c.id = @row LIMIT 1", new { user = ctx.UserId, guid = update.Company_GUID ?? "", row = update.Company_Row_ID ?? 0 })
            ?? throw new CommandFailure("Компанијата не е пронајдена меѓу вашите конекции.");
        var values = new Dictionary<string, object>();
        void Set(string column, object value) { if (value != null) values[column] = value; }
        Set("short_name", update.Short_Name);
        Set("whole_name", update.Whole_Name);
        Set("phone", update.Phone);
        Set("email", update.Email);
        Set("address", update.Address);
        Set("number", update.Number);
        Set("country", update.Country);
        Set("city", update.City);
        Set("pid", update.PID);
        Set("tax_number", update.Tax_Number);
        Set("logo", update.Logo);
        if (values.Count == 0) return RootData.Ok("Нема промени.");
        var sets = string.Join(", ", values.Keys.Select(k => $"{Db.Quote(k)} = @{k}"));
        values["id"] = company.Value<int>("id");
        Db.Exec(ctx.Server, $"UPDATE companies SET {sets} WHERE id = @id", values);
        return RootData.Ok("Компанијата е зачувана.");
    }

    /// <summary>
    /// A new company: its own database made from the company schema, and an owner connection for
    /// the user. The e-mail address must be confirmed first. Field names are read without regard to
    /// case (New_Company_Data_In has no caller that fixes them).
    /// </summary>
    public static Data_Out NewCompany(RootContext ctx, JObject data)
    {
        if (ctx.User.Value<int>("confirmed") == 0)
            throw new CommandFailure("Прво потврдете ја е-поштата со кодот што го добивте.");
        data ??= new JObject();
        string Field(params string[] names) => names.Select(n => data.Properties().FirstOrDefault(p => string.Equals(p.Name, n, StringComparison.OrdinalIgnoreCase))?.Value)
            .FirstOrDefault(v => v != null && v.Type != JTokenType.Null)?.ToString()?.Trim();
        var shortName = Field("Short_Name", "Name", "Company_Name", "Whole_Name");
        if (string.IsNullOrWhiteSpace(shortName)) throw new CommandFailure("Внесете име на компанијата.");
        var guid = Guid.NewGuid().ToString();
        var database = "vmx_" + guid.Replace("-", "")[..12];
        Schema.CreateCompanyDatabase(database);
        int.TryParse(Field("Industry"), out var industry);
        var companyId = Db.Insert(ctx.Server, @"INSERT INTO companies (guid, short_name, whole_name, address, number, city, country, phone, email, pid, tax_number, logo, industry, database_name)
            VALUES (@guid, @short_name, @whole_name, @address, @number, @city, @country, @phone, @email, @pid, @tax_number, @logo, @industry, @database)", new Dictionary<string, object>
        {
            ["guid"] = guid, ["short_name"] = shortName, ["whole_name"] = Field("Whole_Name") ?? shortName,
            ["address"] = Field("Address"), ["number"] = Field("Number"), ["city"] = Field("City"), ["country"] = Field("Country"),
            ["phone"] = Field("Phone"), ["email"] = Field("Email", "Mail"), ["pid"] = Field("PID"), ["tax_number"] = Field("Tax_Number"),
            ["logo"] = Field("Logo"), ["industry"] = industry, ["database"] = database
        });
        var connectionId = Db.Insert(ctx.Server, "INSERT INTO user_connections (user_id, company_id, role) VALUES (@user, @company, @role)",
            new { user = ctx.UserId, company = companyId, role = (int)User_Role.Owner });
        ctx.Forget();
        ctx.Log.LogInformation("Company {Name} created for user {User}: database {Database}", shortName, ctx.UserId, database);
        var result = RootData.Ok("Компанијата е креирана.");
        result.New_Company_Result = new New_Company_Data_Out { GUID = guid };
        result.Last_Insert_ID = (int)connectionId;
        return result;
    }
}
