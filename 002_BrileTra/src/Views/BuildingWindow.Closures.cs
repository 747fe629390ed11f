/*
 * Holds the state that the expense-map dialog's handlers share: the owning window, the map being
 * edited, the candidate units, entrances and suppliers, the supplier flags and the dialog's
 * controls. The two delegates rebuild the map and refresh the supplier button from these fields.
 */
using BrileTra.Infrastructure;
using BrileTra.Models;
using BrileTra.Services;
using Newtonsoft.Json.Linq;

namespace BrileTra.Views;

/// <summary>
/// The state of the building window's expense-map dialog.
/// </summary>
public sealed partial class BuildingWindow
{
    private sealed partial class ExpenseMapDialogState
    {
        public BuildingWindow window = null!;
        /// <summary>Builds the map from the dialog's current values (CreateMap).</summary>
        public Func<HousingExpenseMap> createMap = null!;
        /// <summary>Refreshes the supplier button's text (UpdateSupplierButton).</summary>
        public Action updateSupplierButton = null!;
        public JObject map = null!;
        public IReadOnlyList<ExpenseAllocationUnit> units = [];
        public List<JObject> entrances = [];
        public List<JObject> suppliers = [];
        public bool requiresDocument;
        /// <summary>
        /// Set when the supplier button hides the dialog. returningFromSupplier then makes the next
        /// opening move focus back to that button.
        /// </summary>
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
}
