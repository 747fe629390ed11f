using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using root;

namespace BrileTra.Infrastructure;

/// <summary>
/// Gateway calls of the company workspace (dashboard sections) that the main file does not carry.
/// </summary>
public sealed partial class RootGateway
{
    /// <summary>
    /// Records that a resident's sensitive data (full phone, personal ID) was shown, with the
    /// reason the operator gave; resident 0 stands for a resident still being created. The record
    /// is a row of the unit audit, action "resident_sensitive_access".
    /// </summary>
    public async Task AuthorizeResidentSensitiveAsync(User_Connection connection, int residentId, string reason,
        CancellationToken cancellationToken = default)
    {
        if (string.IsNullOrWhiteSpace(reason)) throw new InvalidOperationException("Причината за пристап е задолжителна.");
        await InsertAsync(connection, "managed_object_unit_audit", new Dictionary<string, object?>
        {
            ["action"] = "resident_sensitive_access",
            ["snapshot_json"] = new JObject { ["resident_id"] = residentId, ["reason"] = reason.Trim() }.ToString(Formatting.None),
            ["user_id"] = connection.User.ID,
            ["user_name"] = connection.User.Display_Name,
            ["created_time"] = DateTime.Now
        }, cancellationToken);
    }

    /// <summary>
    /// Saves a standard item's definition. Any change to it deactivates the item for every building
    /// (its rows in common_invoice_items_map), so each building has to be reviewed again.
    /// </summary>
    public async Task UpdateStandardItemAsync(User_Connection connection, int id, IEnumerable<KeyValuePair<string, object?>> values,
        string reasonInactive, CancellationToken cancellationToken = default)
    {
        await UpdateAsync(connection, "common_invoice_items", id, values, cancellationToken);
        await ExecuteAsync(connection, "UPDATE common_invoice_items_map SET is_active = 0, reason_inactive = @reason WHERE item_id = @id",
            new Dictionary<string, object?> { ["id"] = id, ["reason"] = reasonInactive }, cancellationToken);
    }
}
