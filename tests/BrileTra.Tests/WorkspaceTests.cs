/*
 * Tests the company workspace through RootGateway, and each test starts from a new signed-in
 * company. AddBuildingAsync and AddInvoiceAsync seed rows by plain inserts. The tests then drive
 * the calls each section makes: the portfolio snapshot, batched table reads, standard items with
 * per-building mappings, invoice cancellation and payment posting, period totals, company and user
 * updates checked by a fresh sign-in, and building requirements. Results are read back with
 * SQL-style filter strings and compared field by field.
 */
using BrileTra.Infrastructure;
using BrileTra.Views;
using Newtonsoft.Json.Linq;
using root;

namespace BrileTra.Tests;

/// <summary>
/// The company workspace's sections (dashboard, company settings, user profile, building
/// requirements) against the stand-in command server: each job through the gateway calls its
/// section makes, then the rules those calls rest on.
/// </summary>
public class WorkspaceTests
{
    /// <summary>
    /// Counts a row as active unless its status is archived. The explicit null test keeps rows with
    /// no status, which a plain status &lt;&gt; 'archived' comparison would drop in SQL.
    /// </summary>
    private const string ActiveRecordFilter = "(status is null or status <> 'archived')";
    /// <summary>
    /// Shared by the helpers and the test in which they run. xUnit creates a new class instance for
    /// every test, so each test gets its own gateway.
    /// </summary>
    private readonly RootGateway _gateway = new();

    /// <summary>
    /// Inserts a building whose address doubles as its name and returns the key from
    /// Last_Insert_ID.
    /// </summary>
    private async Task<int> AddBuildingAsync(User_Connection company, string address)
        => (await _gateway.InsertAsync(company, "managed_objects", new Dictionary<string, object?>
        {
            ["name"] = address, ["address"] = address, ["number"] = "12", ["city"] = "Скопје", ["country"] = "MK",
            ["floors"] = 5, ["construction_year"] = 1985
        })).Last_Insert_ID!.Value;

    /// <summary>An issued invoice of the building: one item of the given amount.</summary>
    private async Task<int> AddInvoiceAsync(User_Connection company, int building, int uid, decimal amount)
    {
        // The invoice header and its item both carry the caller's uid, which ties them together.
        // The invoice number is uid mod 1000, so 7001 gives 1.
        await _gateway.InsertAsync(company, "outgoing_invoices", new Dictionary<string, object?>
        {
            ["uid"] = uid, ["number"] = uid % 1000, ["date"] = DateTime.Today, ["subject_id"] = building,
            ["status"] = "issued", ["total_amount"] = amount, ["payment_status"] = "unpaid"
        });
        await _gateway.InsertAsync(company, "outgoing_invoice_items", new Dictionary<string, object?>
        {
            ["uid"] = uid, ["name"] = "Одржување", ["quantity"] = 1m, ["price_out"] = amount, ["subject_id"] = building
        });
        // Returns the uid the caller chose rather than a generated key, because the later filters
        // and gateway calls find invoices by uid.
        return uid;
    }

    /// <summary>
    /// Runs the portfolio_snapshot housing command and reads the names from its managed_objects
    /// array. OfType skips any element of the array that is not a JSON object.
    /// </summary>
    private async Task<IEnumerable<string?>> PortfolioNamesAsync(User_Connection company)
        => ((JArray)(await _gateway.HousingAsync(company, "portfolio_snapshot", 0))["managed_objects"]!)
            .OfType<JObject>().Select(row => row.Value<string>("name"));

    [Fact]
    public async Task Buildings_are_created_edited_and_archived_in_the_portfolio()
    {
        var (_, company) = await StandIn.SignedInWithCompanyAsync();
        await _gateway.HousingAsync(company, "portfolio_prepare", 0);

        var id = await AddBuildingAsync(company, "Партизанска");
        Assert.Contains("Партизанска", await PortfolioNamesAsync(company));

        await _gateway.UpdateAsync(company, "managed_objects", id, new Dictionary<string, object?> { ["name"] = "Илинденска", ["address"] = "Илинденска" });
        // Exactly one name is expected, which shows the update changed the existing row instead of
        // adding another.
        Assert.Equal(new[] { "Илинденска" }, await PortfolioNamesAsync(company));

        await _gateway.UpdateAsync(company, "managed_objects", id, new Dictionary<string, object?> { ["status"] = "archived", ["archived_time"] = DateTime.Now });
        // Setting status to archived, together with archived_time, must remove the building from
        // the snapshot.
        Assert.Empty(await PortfolioNamesAsync(company));
    }

    [Fact]
    public async Task Residents_are_listed_with_their_building()
    {
        var (_, company) = await StandIn.SignedInWithCompanyAsync();
        var building = await AddBuildingAsync(company, "Партизанска");
        await _gateway.InsertAsync(company, "residents", new Dictionary<string, object?> { ["object_id"] = building, ["name"] = "Ана", ["surname"] = "Петрова", ["house_number"] = "3" });

        // Both queries go out in one batch, and Rows<Resident>(1) takes the result of the second
        // query, the residents.
        var batch = await _gateway.ReadTablesAsync(company, new[]
        {
            new TableReadQuery("managed_objects", ActiveRecordFilter, "name"),
            new TableReadQuery("residents", "", "object_id, house_number, surname, name")
        });

        // Single holds because the company is new and this is its only resident.
        var resident = Assert.Single(batch.Rows<Resident>(1));
        Assert.Equal(building, resident.Object_ID);
        Assert.Equal("3", resident.House_Number);
    }

    [Fact]
    public async Task Standard_item_is_created_edited_archived_and_mapped_to_a_building()
    {
        var (_, company) = await StandIn.SignedInWithCompanyAsync();
        var building = await AddBuildingAsync(company, "Партизанска");
        var item = (await _gateway.InsertAsync(company, "common_invoice_items", new Dictionary<string, object?>
        { ["name"] = "Лифт", ["price"] = 300m, ["tax"] = 0m, ["vat_code"] = "0", ["unit"] = "unit", ["archived"] = 0, ["is_documented"] = 0 })).Last_Insert_ID!.Value;

        // The mapping gives this building its own price for the item, 254.24 against the item's
        // 300.
        var map = (await _gateway.InsertAsync(company, "common_invoice_items_map", new Dictionary<string, object?> { ["object_id"] = building, ["item_id"] = item, ["price"] = 254.24m })).Last_Insert_ID!.Value;
        // The test expects this call to update the item's own fields. It also expects the mapping
        // to be set inactive with the passed reason stored in reason_inactive.
        await _gateway.UpdateStandardItemAsync(company, item, new Dictionary<string, object?> { ["name"] = "Одржување лифт", ["price"] = 254.24m, ["tax"] = 18m, ["vat_code"] = "1" }, "Review");
        // Archived is stored as 1 and read back as true through Value<bool>.
        await _gateway.UpdateAsync(company, "common_invoice_items", item, new Dictionary<string, object?> { ["archived"] = 1 });

        var stored = (await _gateway.ReadRowsAsync(company, "common_invoice_items", "id = " + item)).Single();
        Assert.Equal(("Одржување лифт", 254.24m, 18m, true), (stored.Value<string>("name"), stored.Value<decimal>("price"), stored.Value<decimal>("tax"), stored.Value<bool>("archived")));
        var mapped = (await _gateway.ReadRowsAsync(company, "common_invoice_items_map", "item_id = " + item)).Single();
        Assert.Equal((building, false, "Review"), (mapped.Value<int>("object_id"), mapped.Value<bool>("is_active"), mapped.Value<string>("reason_inactive")));

        // Deleting the mapping by its own key removes it, and the empty read by item_id confirms
        // that nothing else maps the item.
        await _gateway.DeleteAsync(company, "common_invoice_items_map", map);
        Assert.Empty(await _gateway.ReadRowsAsync(company, "common_invoice_items_map", "item_id = " + item));
    }

    [Fact]
    public async Task Invoice_is_listed_and_cancelled_with_its_reason_kept()
    {
        var (_, company) = await StandIn.SignedInWithCompanyAsync();
        var building = await AddBuildingAsync(company, "Партизанска");
        var uid = await AddInvoiceAsync(company, building, 7001, 1200m);
        // Formats today as yyyy-MM-dd so that the between clause covers only today, and combines
        // it with the active-row filter.
        var today = DateTime.Today.ToString("yyyy-MM-dd");
        Assert.Single(await _gateway.ReadRowsAsync(company, "outgoing_invoices", $"date between '{today}' and '{today}' and {ActiveRecordFilter}"));

        // The reason carries surrounding spaces, and the stored cancellation_reason is expected
        // without them. An audit row with action cancelled must name the invoice's building.
        await _gateway.DeleteInvoiceAsync(company, uid, " Погрешен износ ");

        var invoice = (await _gateway.ReadRowsAsync(company, "outgoing_invoices", "uid = " + uid)).Single();
        Assert.Equal(("cancelled", "Погрешен износ"), (invoice.Value<string>("status"), invoice.Value<string>("cancellation_reason")));
        var audit = (await _gateway.ReadRowsAsync(company, "managed_object_invoice_audit", "invoice_uid = " + uid)).Single();
        Assert.Equal(("cancelled", building), (audit.Value<string>("action"), audit.Value<int>("object_id")));
    }

    [Fact]
    public async Task Invoice_cancellation_is_refused_without_a_reason_and_once_posted()
    {
        var (_, company) = await StandIn.SignedInWithCompanyAsync();
        var building = await AddBuildingAsync(company, "Партизанска");
        var uid = await AddInvoiceAsync(company, building, 7002, 1200m);

        // A reason made only of spaces must be refused.
        await Assert.ThrowsAsync<InvalidOperationException>(() => _gateway.DeleteInvoiceAsync(company, uid, "  "));

        var invoice = (await _gateway.ReadRowsAsync(company, "outgoing_invoices", "uid = " + uid)).Single();
        // Once a payment is posted, here 100 against 1200, cancellation must be refused and the
        // status must stay issued.
        await _gateway.PostPaymentAsync(company, invoice, 5, DateTime.Today, 100m);
        await Assert.ThrowsAsync<InvalidOperationException>(() => _gateway.DeleteInvoiceAsync(company, uid, "Погрешен износ"));
        Assert.Equal("issued", (await _gateway.ReadRowsAsync(company, "outgoing_invoices", "uid = " + uid)).Single().Value<string>("status"));
    }

    [Fact]
    public async Task Finance_posting_is_listed_and_unposted()
    {
        var (_, company) = await StandIn.SignedInWithCompanyAsync();
        var building = await AddBuildingAsync(company, "Партизанска");
        var uid = await AddInvoiceAsync(company, building, 7003, 1200m);
        var invoice = (await _gateway.ReadRowsAsync(company, "outgoing_invoices", "uid = " + uid)).Single();

        // Posting 500 against bank statement 12 must create exactly one unarchived
        // managed_object_payments row, which carries the invoice uid.
        await _gateway.PostPaymentAsync(company, invoice, 12, DateTime.Today, 500m, "налог 1");
        var posting = Assert.Single(await _gateway.ReadRowsAsync(company, "managed_object_payments", "(archived is null or archived = 0)"));
        Assert.Equal((uid, 12, 500m), (posting.Value<int>("uid"), posting.Value<int>("bank_statement_id"), posting.Value<decimal>("amount")));

        // Unposting by uid, statement, date and building must archive that payment and reset the
        // invoice to 0 paid and unpaid.
        await _gateway.UnpostFundPaymentAsync(company, uid, 12, DateTime.Today, building);

        Assert.Empty(await _gateway.ReadRowsAsync(company, "managed_object_payments", "(archived is null or archived = 0)"));
        var settled = (await _gateway.ReadRowsAsync(company, "outgoing_invoices", "uid = " + uid)).Single();
        Assert.Equal((0m, "unpaid"), (settled.Value<decimal>("paid_amount"), settled.Value<string>("payment_status")));
    }

    [Fact]
    public async Task Period_totals_leave_a_cancelled_invoice_out()
    {
        var (_, company) = await StandIn.SignedInWithCompanyAsync();
        var building = await AddBuildingAsync(company, "Партизанска");
        // Invoice 7005 for 1000 receives a payment of 400, while invoice 7006 for 601 is cancelled
        // straight away.
        var paid = (await _gateway.ReadRowsAsync(company, "outgoing_invoices", "uid = " + await AddInvoiceAsync(company, building, 7005, 1000m))).Single();
        await _gateway.PostPaymentAsync(company, paid, 3, DateTime.Today, 400m);
        await _gateway.DeleteInvoiceAsync(company, await AddInvoiceAsync(company, building, 7006, 601m), "Погрешен износ");

        // The expected 1000 and 400 come from the live invoice and its payment, and nothing from
        // the cancelled 601 may enter the totals.
        Assert.Equal((1000m, 400m, 1, 1), await VelriMexModuleView.PeriodTotalsAsync(_gateway, company, DateTime.Today, DateTime.Today));
    }

    [Fact]
    public async Task Company_settings_are_saved_with_a_catalogue_city_and_read_back_at_sign_in()
    {
        var (account, company) = await StandIn.SignedInWithCompanyAsync();
        // The catalogue is loaded for mk, and the test takes the MK country and the last of its
        // cities.
        var catalog = await _gateway.LoadCountryCatalogAsync(company.User, "mk");
        var country = catalog.Countries.First(item => item.Code == "MK");
        var city = catalog.Cities.Last(item => item.Country_ID == country.ID);

        // Country and city are sent as their Name_MK text. A null Company_ID is sent as an empty
        // string.
        var saved = await _gateway.UpdateCompanyAsync(company.User, new Update_Company_Data
        {
            Company_GUID = company.Company_ID ?? "", Company_Row_ID = company.Company_Row_ID, Short_Name = "Кука Центар 2",
            Whole_Name = "Кука Центар ДООЕЛ", Address = "Илинденска", Number = "7", Country = country.Name_MK, City = city.Name_MK,
            Phone = "070111222", Email = "info@example.mk", PID = "7654321", Tax_Number = "4030000000001"
        });
        Assert.True(saved.Success, saved.Message);

        // The second sign-in reloads the company list, so the asserts below check what was stored
        // and not the object the test already held.
        Assert.True((await account.SignInAsync(company.User.Username, "Lozinka123")).Success);
        var reread = Assert.Single(account.Companies);
        Assert.Equal(("Кука Центар 2", "Илинденска", city.Name_MK, "Кука Центар ДООЕЛ", "4030000000001"), (reread.Short_Name, reread.Address, reread.City, reread.Company.Whole_Name, reread.Company.Tax_Number));
    }

    [Fact]
    public async Task Profile_and_password_are_saved_and_the_new_password_signs_in()
    {
        var (account, company) = await StandIn.SignedInWithCompanyAsync();
        var user = company.User;

        // Email and username are sent unchanged, and the new password replaces the old one. The
        // profile picture string is expected back in Image_Data.
        var saved = await _gateway.UpdateUserAsync(user, new Update_User_Data { Name = "Марија", Surname = "Тест", Phone = "070333444", Email = user.EMail, Username = user.Username, Password = "NovaLozinka9", Profile_Picture = "iVBORw0KGgo=" });
        Assert.True(saved.Success, saved.Message);

        // The old password must stop working once the new one has been saved.
        Assert.False((await account.SignInAsync(user.Username, "Lozinka123")).Success);
        Assert.True((await account.SignInAsync(user.Username, "NovaLozinka9")).Success);
        Assert.Equal(("Марија", "iVBORw0KGgo="), (account.Session.User!.Name, account.Session.User.Image_Data));
    }

    [Fact]
    public async Task Requirement_is_added_for_every_building_advanced_and_exempted()
    {
        var (_, company) = await StandIn.SignedInWithCompanyAsync();
        var first = await AddBuildingAsync(company, "Партизанска");
        var second = await AddBuildingAsync(company, "Илинденска");
        // Adds one requirement due a month from today without naming any building. The test
        // expects it to be assigned to both buildings.
        var added = await _gateway.AddBuildingRequirementAsync(company, "Противпожарен апарат", "Сервис на апаратите", DateTime.Today.AddMonths(1));
        var requirement = added.Last_Insert_ID!.Value;

        await _gateway.AdvanceBuildingRequirementAsync(company, requirement, first);
        await _gateway.ExemptBuildingRequirementAsync(company, requirement, second);

        // Keys each assignment by building id, so the two buildings can be checked separately.
        var states = (await _gateway.ReadBuildingRequirementAssignmentsAsync(company, requirement)).ToDictionary(item => item.Object_ID, item => item.Status);
        Assert.Equal(("started", "exempted"), (states[first], states[second]));
        var summary = Assert.Single(await _gateway.ReadBuildingRequirementsAsync(company));
        // Expects two assigned buildings, one started and one exempted, all under the single
        // requirement.
        Assert.Equal((2, 1, 1), (summary.Building_Count, summary.Started_Count, summary.Exempted_Count));
    }
}
