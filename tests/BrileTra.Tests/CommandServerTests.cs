using BrileTra.Infrastructure;
using Newtonsoft.Json.Linq;

namespace BrileTra.Tests;

/// <summary>
/// Rows written through RootGateway read back through it, and one housing action, against the
/// stand-in command server.
/// </summary>
public class CommandServerTests
{
    [Fact]
    public async Task Rows_written_through_the_gateway_read_back_with_filter_order_and_limit()
    {
        var (_, company) = await StandIn.SignedInWithCompanyAsync();
        var gateway = new RootGateway();

        foreach (var (name, city) in new[] { ("Бреза", "Скопје"), ("Вардар", "Скопје"), ("Аргентина", "Скопје"), ("Охрид", "Охрид") })
        {
            var inserted = await gateway.InsertAsync(company, "managed_objects", new Dictionary<string, object?> { ["name"] = name, ["city"] = city });
            Assert.True(inserted.Last_Insert_ID > 0);
        }

        var rows = await gateway.ReadRowsAsync(company, "managed_objects", "city = 'Скопје'", "name", "2");
        Assert.Equal(new[] { "Аргентина", "Бреза" }, rows.Select(r => r.Value<string>("name")));

        var id = rows[0].Value<int>("id");
        await gateway.UpdateAsync(company, "managed_objects", id, new Dictionary<string, object?> { ["name"] = "Аргентина 2" });
        Assert.Equal("Аргентина 2", (await gateway.ReadRowsAsync(company, "managed_objects", "id = " + id)).Single().Value<string>("name"));

        await gateway.DeleteAsync(company, "common_invoice_items_map", 999999);
        await Assert.ThrowsAsync<InvalidOperationException>(() => gateway.DeleteAsync(company, "managed_objects", id));
    }

    [Fact]
    public async Task A_housing_action_answers_from_the_company_database()
    {
        var (_, company) = await StandIn.SignedInWithCompanyAsync();
        var gateway = new RootGateway();
        var building = (await gateway.InsertAsync(company, "managed_objects", new Dictionary<string, object?> { ["name"] = "Бреза" })).Last_Insert_ID!.Value;

        var ledger = await gateway.HousingAsync(company, "ledger", building);

        Assert.IsType<JArray>(ledger["payments"]);
        Assert.Empty((JArray)ledger["payments"]!);
    }
}
