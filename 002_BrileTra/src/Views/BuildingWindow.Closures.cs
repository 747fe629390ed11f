using BrileTra.Infrastructure;
using BrileTra.Models;
using BrileTra.Services;
using Newtonsoft.Json.Linq;

namespace BrileTra.Views;

/// <summary>
/// The state of the building window's expense-map dialog (ra) and invoice-draft dialog (rp), and
/// the short members their code calls, each calling one of the named members of the same class.
/// </summary>
public sealed partial class BuildingWindow
{
    private sealed partial class ra
    {
        public BuildingWindow fdl = null!;
        /// <summary>Builds the map from the dialog's current values (CreateMap).</summary>
        public Func<HousingExpenseMap> fdw = null!;
        /// <summary>Refreshes the supplier button's text (UpdateSupplierButton).</summary>
        public Action fdr = null!;
        public JObject map = null!;
        public IReadOnlyList<ExpenseAllocationUnit> units = [];
        public List<JObject> entrances = [];
        public List<JObject> suppliers = [];
        public bool requiresDocument;
        public bool supplierRequested;
        public bool returningFromSupplier;
        public int selectedSupplierId;
        public TextBlock previewText = null!;
        public TextBlock errorText = null!;
        public ContentDialog dialog = null!;
        public Button supplierButton = null!;
        public NumberBox priceBox = null!;
        public ComboBox scopeBox = null!;
        public ComboBox allocationBox = null!;
        public ComboBox fundKindBox = null!;
        public TextBox decisionBox = null!;
        public CheckBox specialBox = null!;
    }

    private sealed partial class rp
    {
        internal string ffo(HousingExpenseMap map) => ScopeLabel(map);
        internal void ffp(InvoiceDraftItem item) => ApplySelectedDocument(item);
        internal void ffq(InvoiceDraftItem item) => RefreshDocumentChoices(item);
        internal void ffr() => RefreshTotal();
        internal static decimal ffs(InvoiceDraftItem item) => item.Total;
        internal bool ffu(RootGateway.InvoiceAllocationPreview row) => MatchesTargetResident(row);
    }

    /// <summary>A preview row's reserve-fund amount, which RefreshTotal adds up.</summary>
    private sealed class ql
    {
        public static readonly ql ewh = new();
        internal decimal ezx(RootGateway.InvoiceAllocationPreview row) => row.ReserveAmount;
    }
}
