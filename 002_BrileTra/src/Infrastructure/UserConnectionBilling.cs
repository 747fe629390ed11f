using BrileTra.Infrastructure;
using Newtonsoft.Json.Linq;
using root;

namespace BrileTra;

/// <summary>
/// What the billing screens read off a company connection: the signed-in login, the session's
/// connection and organization ids, and a read of a billing list addressed by RootGateway.BillingUrl.
/// </summary>
public static class UserConnectionBilling
{
    extension(User_Connection connection)
    {
        /// <summary>The signed-in user together with this company connection.</summary>
        public User_Connection LoginUser => connection;

        public int SessionConnectionId => connection.ID;

        public int OrganizationId => connection.Company_Row_ID ?? 0;

        /// <summary>
        /// Reads the list at an "xnet://database/table" address (the connection's own database
        /// only); Output holds its rows.
        /// </summary>
        public async Task<BillingListAnswer> Post(string url, JObject request, CancellationToken cancellationToken)
        {
            var address = new Uri(url);
            if (address.Scheme != "xnet" || !string.Equals(address.Host, connection.Database, StringComparison.OrdinalIgnoreCase))
                throw new InvalidOperationException("Непозната адреса на листа: " + url);
            var rows = await new RootGateway().ReadRowsAsync(connection, address.AbsolutePath.Trim('/'), "", "id", "", cancellationToken);
            return new BillingListAnswer(new JArray(rows));
        }
    }
}

/// <summary>The answer of a billing list read.</summary>
public sealed record BillingListAnswer(JToken Output);
