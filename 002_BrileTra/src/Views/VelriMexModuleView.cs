/*
 * Loads a housing portfolio snapshot with per-building deficiency audits and holds the field state
 * of a module view that is split across partial class files. RefreshBuildingAuditAsync runs the
 * gateway's preparation calls once, then fetches a fresh snapshot on every call. It parses that
 * snapshot and analyzes each building away from the calling context. It then replaces the building
 * list, the audit results and the unit counts together, and refreshes the legal note and the
 * building view. On failure the earlier data stays in place and only the currency flag and the
 * note change, so the user sees the older timestamp marked as needing a refresh.
 */
using Microsoft.UI;
using Microsoft.UI.Text;
using Microsoft.UI.Xaml;
using Microsoft.UI.Xaml.Controls;
using Microsoft.UI.Xaml.Automation;
using Microsoft.UI.Xaml.Media;
using Newtonsoft.Json.Linq;
using BrileTra.Infrastructure;
using BrileTra.Models;
using BrileTra.Services;
using Root.WinUI.Controls;
using root;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Security.Cryptography;
using System.Text.Json.Nodes;
using System.Threading.Tasks;
using Windows.Foundation;
using Windows.Graphics;
using Windows.Storage.Pickers;
using Windows.UI;

namespace BrileTra.Views
{
    public sealed partial class VelriMexModuleView : UserControl
    {
        /// <summary>
        /// Keyed by the building "id" from the snapshot and replaced as a whole on each successful
        /// refresh, never merged.
        /// </summary>
        Dictionary<int, BuildingAuditResult> _buildingAudits = new();
        /// <summary>
        /// Set true only after a full successful refresh and false on any failure.
        /// BuildingAuditLegalText uses it to add the refresh-required suffix after the loaded time.
        /// </summary>
        bool _buildingAuditCurrent;
        /// <summary>
        /// Set only after all three preparation calls finish. If any of them throws, the whole
        /// sequence is retried on the next refresh. Nothing shown here resets it, so preparation
        /// runs once per view instance.
        /// </summary>
        bool _buildingAuditPrepared;
        /// <summary>
        /// Holds a UTC capture time taken from the snapshot. It is left unchanged on failure, so a
        /// stale time can be shown next to the refresh note. While it is null, the legal text has
        /// no "Loaded" line.
        /// </summary>
        DateTime? _buildingAuditCaptured;
        /// <summary>
        /// Appends a line break, a loaded label and the local time formatted as dd.MM.yyyy HH:mm
        /// only when a capture time exists. The refresh suffix is added when the audit is not
        /// current.
        /// </summary>
        string BuildingAuditLegalText()
        {
            return T(
                "Закон за домување: чл. 3–8, 10–12, 15–24, 27–28, 32–33, 42–47, 66–67 и 113–114; Правилник за проектирање, чл. 1–3. " +
                "Се бројат поединечни недостатоци во применливите податоци и докази. Списокот е во зградата → „Недостатоци“. Техничката усогласеност бара стручен доказ; бројот не е правна потврда.",
                "Housing Law: Arts. 3–8, 10–12, 15–24, 27–28, 32–33, 42–47, 66–67 and 113–114; Design Rulebook, Arts. 1–3. " +
                "Individual applicable data/evidence deficiencies are counted. Open the building → Deficiencies for details. Technical compliance requires expert evidence; this count is not a legal certificate.")
                + (_buildingAuditCaptured.HasValue ? "\n" + T("Вчитано: ", "Loaded: ") + _buildingAuditCaptured.Value.ToLocalTime().ToString("dd.MM.yyyy HH:mm") +
                    (_buildingAuditCurrent ? "" : T(" — потребно е освежување", " — refresh required")) : "");
        }
        async Task RefreshBuildingAuditAsync()
        {
            Newtonsoft.Json.Linq.JObject raw;
            try
            {
                // Preparation order: building registry, then governance, then the
                // "portfolio_prepare" housing call, each awaited before the next.
                if (!_buildingAuditPrepared)
                {
                    await _gateway.EnsureBuildingRegistryAsync(_connection);
                     await _gateway.EnsureGovernanceAsync(_connection);
                    await _gateway.HousingAsync(_connection, "portfolio_prepare", 0);
                    _buildingAuditPrepared = true;
                }
                // The snapshot is fetched on every refresh, even after preparation has already
                // run.
                raw = await _gateway.HousingAsync(_connection, "portfolio_snapshot", 0);
                // Snapshot parsing and the deficiency analysis of each building run on the thread
                // pool. ToDictionary throws on a duplicate building id, which sends control to the
                // catch block with the previous data untouched.
                var parsed = await Task.Run(() =>
                {
                    var snapshot = new BuildingAuditSnapshot(raw, _connection.Database);
                    var audits = snapshot.Buildings.ToDictionary(
                        building => BuildingAuditSnapshot.Int(building, "id"),
                        building => BuildingDeficiencyAudit.Analyze(snapshot, building));
                    return (snapshot, audits);
                });
                // Rows are mapped into Managed_Object instances only after parsing and analysis
                // have both succeeded.
                var fresh = parsed.snapshot.Buildings.Select(MapAuditBuilding).ToList();
                foreach (var building in fresh) building.Parent_Connection = _connection;
                // _buildings and _buildingAudits are assigned back to back from the same snapshot,
                // so each listed building has an audit under its id.
                _buildings = fresh;
                _buildingAudits = parsed.audits;
                // Counts are rebuilt from the audits. Apartments come from each audit and
                // residents are set to 0. Example: an audit with 12 apartments for id 5 gives
                // _buildingUnitCounts[5] = (12, 0).
                _buildingUnitCounts.Clear();
                foreach (var (id, audit) in _buildingAudits) _buildingUnitCounts[id] = (audit.Apartments, 0);
                // SpecifyKind only tags the value as UTC without shifting it, so ToLocalTime in
                // the legal text converts it correctly.
                _buildingAuditCaptured = DateTime.SpecifyKind(parsed.snapshot.CapturedAtUtc, DateTimeKind.Utc);
                _buildingAuditCurrent = true;
                // The note is updated before ApplyBuildingView so both reflect the new snapshot.
                _buildingAuditLaw.Text = BuildingAuditLegalText();
                ApplyBuildingView();
            }
            catch (Exception exception)
            {
                // Earlier buildings, audits and capture time are kept. Only the flag changes,
                // which makes the note ask for a refresh.
                _buildingAuditCurrent = false;
                _buildingAuditLaw.Text = BuildingAuditLegalText();
                ApplyBuildingView();
                // GetBaseException reports the innermost exception's message rather than a
                // wrapper's message.
                SetStatus(T("Неуспешно вчитување на недостатоците: ", "Failed to load deficiencies: ") + exception.GetBaseException().Message, true);
            }
        }
        /// <summary>
        /// Fields whose text is null or empty fall back to fixed values: usage "residential",
        /// management mode "manager" and municipal register status "not_submitted". Missing floors
        /// and fund become 0, while missing years and dates stay null.
        /// </summary>
        Managed_Object MapAuditBuilding(Newtonsoft.Json.Linq.JObject row) => new()
        {
            ID = Integer(row, "id"),
            Name = Text(row, "name"),
            Address = Text(row, "address"),
            Number = Text(row, "number"),
            City = Text(row, "city"),
            Country = Text(row, "country"),
            Floors = row.Value<int?>("floors") ?? 0,
            Construction_Year = row.Value<int?>("construction_year"),
            Last_Renovation_Year = row.Value<int?>("last_renovation_year"),
            Last_Renovation_Scope = Text(row, "last_renovation_scope"),
            Building_Usage_Type = Text(row, "building_usage_type") is { Length: > 0 } usage ? usage : "residential",
            Mutual_Relations_Contract_Number = Text(row, "mutual_relations_contract_number"),
            Mutual_Relations_Contract_Date = row.Value<DateTime?>("mutual_relations_contract_date"),
            Mutual_Relations_Document_Reference = Text(row, "mutual_relations_document_reference"),
            Management_Mode = Text(row, "management_mode") is { Length: > 0 } mode ? mode : "manager",
            Management_Contract_Number = Text(row, "management_contract_number"),
            Management_Contract_Date = row.Value<DateTime?>("management_contract_date"),
            Management_Contract_End_Date = row.Value<DateTime?>("management_contract_end_date"),
            Manager_Register_Reference = Text(row, "manager_register_reference"),
            Municipal_Register_Status = Text(row, "municipal_register_status") is { Length: > 0 } status ? status : "not_submitted",
            Municipal_Submission_Date = row.Value<DateTime?>("municipal_submission_date"),
            Municipal_Register_Reference = Text(row, "municipal_register_reference"),
            Contact_Person = Text(row, "contact_person"), Phone = Text(row, "phone"), Email = Text(row, "email"),
            Fund = row.Value<decimal?>("fund") ?? 0
        };
        /// <summary>
        /// True for both invoice sections, which share the invoice toolbar and tables.
        /// </summary>
        bool IsInvoiceDocumentSection => _section is "Invoices" or "IncomingDocuments";
        public event Action<bool> BuildingWindowVisibilityChanged;
        /// <summary>
        /// SQL fragment that treats rows with a null status as active, along with every status
        /// other than 'archived'.
        /// </summary>
        const string ActiveRecordFilter = "(status is null or status <> 'archived')";
        /// <summary>
        /// Invoice items count as active when the archived flag is null or 0.
        /// </summary>
        const string ActiveInvoiceItemFilter = "(archived is null or archived = 0)";
        const string ActiveFinancialRecordFilter = "(archived is null or archived = 0)";
        readonly LocalizationService _localization;
        readonly User_Connection _connection;
        readonly RootGateway _gateway = new();
        readonly string _section;
        readonly StackPanel _toolbar;
        readonly ListView _list;
        readonly Grid _overviewCards, _buildingCards, _residentCards;
        readonly StackPanel _buildingViewTools;
        readonly AutoSuggestBox _buildingSearch;
        readonly ComboBox _buildingSort, _buildingDirection;
        readonly StackPanel _residentViewTools;
        readonly AutoSuggestBox _residentSearch;
        readonly ComboBox _residentSort, _residentDirection, _residentStatusFilter;
        readonly StackPanel _standardItemViewTools;
        readonly AutoSuggestBox _standardItemSearch;
        readonly ComboBox _standardItemStatusFilter;
        readonly Grid _standardItemTables;
        readonly ListView _standardItemList, _standardItemBuildingsList;
        readonly List<TextBlock> _standardItemHeaders, _standardItemBuildingHeaders;
        readonly StackPanel _invoiceViewTools;
        readonly AutoSuggestBox _invoiceSearch;
        readonly ComboBox _invoiceSort, _invoiceDirection;
        readonly Grid _invoiceTables;
        readonly ListView _invoiceList, _invoiceItemsList;
        readonly List<TextBlock> _invoiceHeaders, _invoiceItemHeaders;
        readonly Grid _financeTable;
        readonly ListView _financeList;
        readonly List<Button> _financeSortHeaders;
        readonly Grid _fundTable;
        readonly ListView _fundList;
        readonly List<Button> _fundSortHeaders;
        readonly List<TextBlock> _overviewLabels;
        readonly TextBlock _status;
        readonly ProgressRing _busy;
        readonly ComboBox _buildingPicker;
        readonly Button _buildingSelector, _invoiceBuildingSelector;
        readonly TextBlock _buildingSelectorText, _invoiceBuildingSelectorText;
        readonly NumberBox _month, _year;
        readonly RootDatePickerButton _fromDate, _toDate;
        readonly TextBlock _fromDateLabel, _toDateLabel;
        readonly Button _financeBuildingSelector, _financeResidentSelector;
        readonly TextBlock _financeBuildingSelectorText, _financeResidentSelectorText;
        Border? _selectedOverviewCard;
        /// <summary>
        /// Apartments and residents per building id. Refresh fills apartments from the audits.
        /// </summary>
        readonly Dictionary<int, (int Apartments, int Residents)> _buildingUnitCounts = new();
        Border? _selectedBuildingCard;
        Managed_Object? _selectedBuilding;
        Border? _selectedResidentCard;
        Resident? _selectedResident;
        Managed_Object? _selectedResidentBuilding, _selectedInvoiceBuilding;
        JObject? _selectedInvoice;
        /// <summary>
        /// Each "visible" list is the subset of its full list currently shown after search, filter
        /// and sort.
        /// </summary>
        List<JObject>? _invoiceRecords, _visibleInvoiceRecords, _financePayments, _visibleFinancePayments, _fundRows, _selectedInvoiceItems;
        List<JObject>? _standardItems, _visibleStandardItems, _standardItemMaps, _visibleStandardItemBuildingMaps;
        JObject? _selectedStandardItem;
        bool _suppressStandardItemSelection, _suppressInvoiceSelection;
        int _financeBuildingFilterId, _financeResidentFilterId, _invoiceItemLoadVersion;
        List<object>? _records;
        List<Managed_Object>? _buildings;
        List<Resident>? _residents;
        Dictionary<int, int>? _buildingBankAccountCounts;
        Dictionary<int, decimal>? _residentCharged, _residentDischarged;
        /// <summary>
        /// One open window per building id for each window kind.
        /// </summary>
        readonly Dictionary<int, BuildingWindow> _buildingWindows = new();
        readonly Dictionary<int, BuildingWorkspaceWindow> _buildingWorkspaceWindows = new();
        readonly Dictionary<int, BuildingBankAccountsWindow> _buildingBankAccountWindows = new();
        int _buildingColumnCount, _residentColumnCount;
        /// <summary>
        /// The column index and direction used to sort the finance list, changed through
        /// _financeSortHeaders.
        /// </summary>
        int _financeSortColumn; bool _financeSortDescending;
        /// <summary>
        /// The column index and direction used to sort the fund list, changed through
        /// _fundSortHeaders.
        /// </summary>
        int _fundSortColumn; bool _fundSortDescending;
        InvoicePrintWindow? _invoicePrintWindow;
        List<JObject>? _standardItemScopeSettings;
    }
}
