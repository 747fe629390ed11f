using BrileTra.Models;
using Microsoft.UI.Xaml.Documents;

namespace BrileTra.Views;

public sealed partial class BuildingUnitsWindow
{
    /// <summary>
    /// The lease editor's state (ShowLeaseEditorAsync): its fields and the required-field header
    /// (AddRequiredHeader); its checks and handlers are in BuildingUnitsWindow.LeaseEditorChecks.cs.
    /// </summary>
    private sealed partial class LeaseEditorContext
    {
        public BuildingUnitsWindow window = null!;
        public BuildingUnitPartyRecord tenant = null!;
        public BuildingUnitLeaseRecord lease = null!;
        public TextBox contractNumberBox = null!;
        public TextBox documentReferenceBox = null!;
        public CalendarDatePicker leaseStartBox = null!;
        public CalendarDatePicker leaseEndBox = null!;
        public ComboBox municipalStatusBox = null!;
        public CalendarDatePicker municipalDateBox = null!;
        public TextBox municipalReferenceBox = null!;
        public TextBlock validationText = null!;
        public Border validationPanel = null!;
        public TextBlock referenceStatus = null!;
        public List<Action> indicators = new();
        public Func<BuildingUnitLeaseRecord, string>? describeLease;
        public Func<BuildingUnitLeaseRecord, bool>? activeTodayFilter;

        /// <summary>Gives the field a header with a star that shows while it is required and turns green once valid.</summary>
        internal void AddRequiredHeader(Control field, string label, Func<bool> required, Func<bool> valid)
        {
            var indicator = new RequiredFieldIndicator { context = this, field = field, required = required, valid = valid, star = new Run(), header = new TextBlock() };
            indicator.header.Inlines.Add(new Run { Text = label });
            indicator.header.Inlines.Add(indicator.star);
            switch (field)
            {
                case TextBox text: text.Header = indicator.header; break;
                case CalendarDatePicker date: date.Header = indicator.header; break;
                case ComboBox choice: choice.Header = indicator.header; break;
            }
            indicators.Add(indicator.Refresh);
        }
    }
}
