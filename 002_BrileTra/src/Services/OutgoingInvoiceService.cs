using Newtonsoft.Json.Linq;
using root;

namespace BrileTra.Services;

/// <summary>Outgoing (resident) invoices of a building.</summary>
public static class OutgoingInvoiceService
{
    /// <summary>
    /// The print session of one saved invoice and its items; a missing resident prints the
    /// invoice's recipient from the invoice row.
    /// </summary>
    public static InvoicePrintSession CreatePrintSession(JObject invoice, IReadOnlyList<JObject> items, User_Connection connection, Managed_Object? building, Resident? resident)
        => VelriMexPrintService.CreateInvoiceSession(invoice, items, resident ?? new Resident
        {
            ID = invoice.Value<int?>("client_id") ?? 0,
            Name = invoice.Value<string>("recipient_name") ?? string.Empty,
            Surname = string.Empty
        }, building, connection);
}
