using root;

namespace BrileTra.Models;

/// <summary>
/// A standard item mapped to a building (a row of common_invoice_items_map). It is the VB
/// Common_Invoice_Items_Map with what the housing invoices add: the entrance scope, the supplier,
/// the special-common-part flag and the expense document chosen for one run.
/// </summary>
public sealed class HousingExpenseMap : Common_Invoice_Items_Map
{
    public HousingExpenseMap(User_Connection connection) : base(connection)
    {
    }

    /// <summary>Null or 0 means the whole building.</summary>
    public int? Entrance_ID { get; set; }
    public int? Supplier_ID { get; set; }
    public bool Is_Special_Common { get; set; }
    /// <summary>The expense document picked for the month being billed; not a column.</summary>
    public int? ExpenseDocumentId { get; set; }
}
