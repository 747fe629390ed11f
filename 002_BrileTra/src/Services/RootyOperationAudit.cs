/*
 * Appends one JSON line per completed assistant operation to a monthly file under the user's local
 * application data. It returns false instead of throwing when the folder or file cannot be
 * written.
 */
using Newtonsoft.Json;
using System;
using System.IO;
using System.Security.Cryptography;
using System.Text;
using System.Threading.Tasks;

namespace BrileTra.Services;
internal static class RootyOperationAudit
{
    internal static async Task<bool> RecordAsync(root.User_Connection connection, string operation, int rowCount)
    {
        try
        {
            var folder = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "VelriMex 2", "Rooty", "Audit");
            Directory.CreateDirectory(folder);
            // SHA-256 hex of the database name and user id joined by a slash, so entries identify
            // a tenant without storing either value as plain text.
            var tenant = Convert.ToHexString(SHA256.HashData(Encoding.UTF8.GetBytes(connection.Database + "/" + connection.User.ID.ToString())));
            var entry = new { Time = DateTimeOffset.UtcNow, Tenant = tenant, Operation = operation, RowCount = rowCount, Status = "completed", MessageId = Guid.NewGuid() };
            await File.AppendAllTextAsync(Path.Combine(folder, $"{DateTime.Today:yyyy-MM}.jsonl"), JsonConvert.SerializeObject(entry) + Environment.NewLine, Encoding.UTF8);
            return true;
        }
        catch (IOException) { return false; }
        catch (UnauthorizedAccessException) { return false; }
    }
}
