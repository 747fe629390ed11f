/*
 * Inserts a managed_objects row through RootGateway, renames it with UpdateAsync and reads it back
 * with an "id = " filter. The test then expects DeleteAsync on that same row to throw
 * InvalidOperationException.
 */
using BrileTra.Infrastructure;
using Newtonsoft.Json.Linq;

namespace BrileTra.Tests;

/// <summary>
/// Rows written through RootGateway read back through it, against the stand-in command server.
/// </summary>
public class CommandServerTests
{
    [Fact]
    public async Task Rows_written_through_the_gateway_read_back()
    {
        var (_, company) = await StandIn.SignedInWithCompanyAsync();
        var gateway = new RootGateway();

        // Last_Insert_ID carries the new row's key, and the id filter and later calls use it. The
        // null-forgiving Value means the test fails at this point if the insert reports no key.
        var id = (await gateway.InsertAsync(company, "managed_objects", new Dictionary<string, object?> { ["name"] = "Аргентина", ["city"] = "Скопје" })).Last_Insert_ID!.Value;
        await gateway.UpdateAsync(company, "managed_objects", id, new Dictionary<string, object?> { ["name"] = "Аргентина 2" });
        Assert.Equal("Аргентина 2", (await gateway.ReadRowsAsync(company, "managed_objects", "id = " + id)).Single().Value<string>("name"));

        // The test passes only if deleting this managed_objects row through DeleteAsync is refused
        // with InvalidOperationException.
        await Assert.ThrowsAsync<InvalidOperationException>(() => gateway.DeleteAsync(company, "managed_objects", id));
    }
}
