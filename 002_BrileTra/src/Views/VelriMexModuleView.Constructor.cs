/*
 * Builds one module view whose controls, toolbar texts and data depend on a section name fixed at
 * construction. The constructor creates every shared control and empty data collection, assigns
 * the layout, configures the toolbar and, on each Loaded, sizes the tables and calls RefreshAsync.
 * For the Invoices, IncomingDocuments and StandardItems sections it also follows window size
 * changes through XamlRoot.Changed, subscribing on Loaded and unsubscribing on Unloaded.
 * RefreshTexts reapplies every localized label through T, which receives a Cyrillic and an English
 * text, and then re-runs the current section's filter or render. The building search, sort and
 * direction controls each call ApplyBuildingView, which filters and orders _buildings before
 * handing them to ShowBuildingCards.
 */
using System.Net.Http;
using BrileTra.Infrastructure;
using BrileTra.Services;
using Microsoft.UI;
using Microsoft.UI.Xaml;
using Microsoft.UI.Xaml.Controls;
using Microsoft.UI.Xaml.Media;
using Microsoft.UI.Xaml.Documents;
using Microsoft.UI.Xaml.Input;
using Microsoft.UI.Xaml.Media.Imaging;
using Newtonsoft.Json.Linq;
using Root.WinUI.Controls;
using root;

namespace BrileTra.Views;

public sealed partial class VelriMexModuleView : UserControl
{
    /// <summary>
    /// Holds the wrapped legal text for building audits; RefreshTexts refills it from
    /// BuildingAuditLegalText each time it runs.
    /// </summary>
    readonly TextBlock _buildingAuditLaw = new() { TextWrapping = TextWrapping.Wrap };

    /// <summary>
    /// The section string is compared against literal names such as "Buildings", "Invoices" or
    /// "Finance" throughout, and any other value gets only the plain Refresh toolbar label.
    /// </summary>
    public VelriMexModuleView(LocalizationService localization, User_Connection connection, string section)
    {
        _localization = localization;
        _connection = connection;
        _section = section;
        // The controls every section shares, in their plainest form; BuildLayout and the
        // section's Configure* methods arrange and style them.
        _toolbar = new StackPanel { Orientation = Orientation.Horizontal, Spacing = 8, VerticalAlignment = VerticalAlignment.Center };
        _list = new ListView { SelectionMode = ListViewSelectionMode.Single };
        _overviewCards = new Grid { ColumnSpacing = 14, RowSpacing = 14, VerticalAlignment = VerticalAlignment.Top };
        _buildingCards = new Grid { ColumnSpacing = 14, RowSpacing = 14 };
        _residentCards = new Grid { ColumnSpacing = 14, RowSpacing = 14 };
        _buildingViewTools = new StackPanel { Orientation = Orientation.Horizontal, Spacing = 8 };
        _buildingSearch = new AutoSuggestBox { Width = 240 };
        _buildingSort = new ComboBox { MinWidth = 110 };
        _buildingDirection = new ComboBox { MinWidth = 120 };
        _residentViewTools = new StackPanel { Orientation = Orientation.Horizontal, Spacing = 8 };
        _residentSearch = new AutoSuggestBox { Width = 240 };
        _residentSort = new ComboBox { MinWidth = 110 };
        _residentDirection = new ComboBox { MinWidth = 120 };
        _residentStatusFilter = new ComboBox { MinWidth = 130 };
        _standardItemViewTools = new StackPanel { Orientation = Orientation.Horizontal, Spacing = 8 };
        _standardItemSearch = new AutoSuggestBox { Width = 240 };
        _standardItemStatusFilter = new ComboBox { MinWidth = 130 };
        _standardItemTables = new Grid { RowSpacing = 12 };
        _standardItemList = new ListView { SelectionMode = ListViewSelectionMode.Single };
        _standardItemBuildingsList = new ListView { SelectionMode = ListViewSelectionMode.Single };
        _standardItemHeaders = new List<TextBlock>();
        _standardItemBuildingHeaders = new List<TextBlock>();
        _invoiceViewTools = new StackPanel { Orientation = Orientation.Horizontal, Spacing = 8 };
        _invoiceSearch = new AutoSuggestBox { Width = 240 };
        _invoiceSort = new ComboBox { MinWidth = 110 };
        _invoiceDirection = new ComboBox { MinWidth = 120 };
        _invoiceTables = new Grid { RowSpacing = 12 };
        _invoiceList = new ListView { SelectionMode = ListViewSelectionMode.Single };
        // Invoice item rows cannot be selected, unlike the invoice list above them.
        _invoiceItemsList = new ListView { SelectionMode = ListViewSelectionMode.None };
        _invoiceHeaders = new List<TextBlock>();
        _invoiceItemHeaders = new List<TextBlock>();
        _financeTable = new Grid();
        _financeList = new ListView { SelectionMode = ListViewSelectionMode.Single };
        _financeSortHeaders = new List<Button>();
        _fundTable = new Grid();
        _fundList = new ListView { SelectionMode = ListViewSelectionMode.Single };
        _fundSortHeaders = new List<Button>();
        _overviewLabels = new List<TextBlock>();
        _status = new TextBlock { TextWrapping = TextWrapping.Wrap };
        _busy = new ProgressRing { Width = 24, Height = 24, IsActive = false };
        _buildingPicker = new ComboBox { MinWidth = 220 };
        _buildingSelector = new Button();
        _invoiceBuildingSelector = new Button();
        _buildingSelectorText = new TextBlock();
        _invoiceBuildingSelectorText = new TextBlock();
        // The month is bounded to 1–12 and the year to 2000–2100 by the NumberBox limits
        // themselves.
        _month = new NumberBox { Minimum = 1, Maximum = 12, SpinButtonPlacementMode = NumberBoxSpinButtonPlacementMode.Compact };
        _year = new NumberBox { Minimum = 2000, Maximum = 2100, SpinButtonPlacementMode = NumberBoxSpinButtonPlacementMode.Compact };
        _fromDate = new RootDatePickerButton();
        _toDate = new RootDatePickerButton();
        _fromDateLabel = new TextBlock { VerticalAlignment = VerticalAlignment.Center };
        _toDateLabel = new TextBlock { VerticalAlignment = VerticalAlignment.Center };
        _financeBuildingSelector = new Button();
        _financeResidentSelector = new Button();
        _financeBuildingSelectorText = new TextBlock();
        _financeResidentSelectorText = new TextBlock();
        // The lists start empty, so filters that run while the controls are set up find no rows
        // rather than no list.
        _records = new List<object>();
        _buildings = new List<Managed_Object>();
        _residents = new List<Resident>();
        _invoiceRecords = new List<JObject>(); _visibleInvoiceRecords = new List<JObject>();
        _financePayments = new List<JObject>(); _visibleFinancePayments = new List<JObject>();
        _fundRows = new List<JObject>(); _selectedInvoiceItems = new List<JObject>();
        _standardItems = new List<JObject>(); _visibleStandardItems = new List<JObject>();
        _standardItemMaps = new List<JObject>(); _visibleStandardItemBuildingMaps = new List<JObject>();
        _standardItemScopeSettings = new List<JObject>();
        // Both dictionaries are keyed by an int; the resident pair keeps separate decimal totals
        // for the charged and discharged amounts.
        _buildingBankAccountCounts = new Dictionary<int, int>();
        _residentCharged = new Dictionary<int, decimal>(); _residentDischarged = new Dictionary<int, decimal>();
        // The card grids start with the five and four columns BuildLayout gives them.
        _buildingColumnCount = 5;
        _residentColumnCount = 4;
        // The layout is built and assigned first, and ConfigureToolbar runs only after it, on the
        // controls created above.
        Content = BuildLayout();
        ConfigureToolbar();
        // XamlRoot is only set once the control is in the visual tree, so height sizing and the
        // size-change subscription wait for Loaded; RefreshAsync runs again on every load.
        Loaded += async (_, _) =>
        {
            UpdateInvoiceTablesHeight();
            // Only these three sections have tables whose height follows the window; each Loaded
            // adds the handler and each Unloaded removes it, so a view that is unloaded and loaded
            // again keeps a single subscription.
            if ((_section == "Invoices" || _section == "IncomingDocuments" || _section == "StandardItems") && XamlRoot is not null)
            {
                XamlRoot.Changed += XamlRoot_Changed;
            }
            await RefreshAsync();
        };
        Unloaded += (_, _) =>
        {
            if ((_section == "Invoices" || _section == "IncomingDocuments" || _section == "StandardItems") && XamlRoot is not null)
            {
                XamlRoot.Changed -= XamlRoot_Changed;
            }
        };
    }

    /// <summary>
    /// Carries a section name out to whoever listens for it.
    /// </summary>
    public event Action<string>? SectionRequested;

    /// <summary>
    /// Window size changes resize the invoice or standard item tables.
    /// </summary>
    void XamlRoot_Changed(XamlRoot sender, XamlRootChangedEventArgs args) => UpdateInvoiceTablesHeight();

    void UpdateInvoiceTablesHeight()
    {
        if (XamlRoot is null) return;
        // The tables take the window height less 290, but never less than 420: a 900 high window
        // gives 610, while a 600 high one gives 310, which is raised to 420.
        var height = Math.Max(420, XamlRoot.Size.Height - 290);
        if (IsInvoiceDocumentSection)
            _invoiceTables.Height = height;
        if (_section == "StandardItems")
            _standardItemTables.Height = height;
    }

    /// <summary>
    /// Reapplies all localized texts, then re-runs the current section's filter or render so rows
    /// already on screen pick up the new strings; it ends by showing the record count in the status
    /// line.
    /// </summary>
    public void RefreshTexts()
    {
        _buildingAuditLaw.Text = BuildingAuditLegalText();
        UpdateDateControlLanguage();
        UpdateToolbarTexts();
        UpdateBuildingToolTexts();
        UpdateResidentToolTexts();
        UpdateStandardItemToolTexts();
        UpdateStandardItemTableTexts();
        UpdateInvoiceToolTexts();
        UpdateInvoiceTableTexts();
        UpdateFinanceFilterTexts();
        UpdateFinanceTableTexts();
        UpdateFundTableTexts();
        // Only these sections list buildings in the picker, and its entries are rebuilt so their
        // texts follow the current language.
        if (_section == "Residents" || _section == "Invoices" || _section == "IncomingDocuments")
            PopulateBuildingPicker();
        // The Count checks guard the fixed indexes: the Overview builds six cards, the Reports five.
        if (_section == "Overview" && _overviewLabels.Count == 6)
        {
            _overviewLabels[0].Text = T("Активни објекти", "Active buildings");
            _overviewLabels[1].Text = T("Активни станари", "Active residents");
            _overviewLabels[2].Text = T("Неплатени фактури", "Unpaid invoices");
            _overviewLabels[3].Text = T("Состојба на фонд", "Fund balance");
            _overviewLabels[4].Text = T("Стандардни ставки", "Standard items");
            _overviewLabels[5].Text = T("Жиро сметки", "Bank accounts");
        }
        else if (_section == "Reports" && _overviewLabels.Count == 5)
        {
            _overviewLabels[0].Text = T("Вкупно задолжено", "Total charged");
            _overviewLabels[1].Text = T("Вкупно наплатено", "Total paid");
            _overviewLabels[2].Text = T("Салдо", "Balance");
            _overviewLabels[3].Text = T("Фактурни ставки", "Invoice items");
            _overviewLabels[4].Text = T("Уплати", "Payments");
        }
        else if (_section == "Residents")
        {
            ApplyResidentFilter();
        }
        else if (_section == "Buildings")
        {
            ApplyBuildingView();
        }
        else if (_section == "StandardItems")
        {
            ApplyStandardItemFilter();
        }
        else if (_section == "Invoices")
        {
            ApplyInvoiceView();
            RenderInvoiceItemRows();
        }
        else if (_section == "IncomingDocuments")
        {
            RenderIncomingDocuments();
        }
        else if (_section == "Finance")
        {
            ApplyFinanceFilter();
        }
        // The count is of _records, whichever section is showing.
        SetStatus(F("Записи: {0}", "Records: {0}", _records.Count), false);
    }

    /// <summary>
    /// Month and year lose their headers in the invoice document sections but keep them elsewhere.
    /// </summary>
    void UpdateToolbarTexts()
    {
        _buildingPicker.Header = T("Објект", "Building");
        _month.Header = IsInvoiceDocumentSection ? null : T("Месец", "Month");
        _year.Header = IsInvoiceDocumentSection ? null : T("Година", "Year");
        var labels = _section switch
        {
            "Buildings" => new[] { T("Освежи", "Refresh"), T("Нов објект", "New building"), T("Измени", "Edit"), T("Архивирај", "Archive") },
            "Residents" => new[] { T("Освежи", "Refresh"), T("Нов станар", "New resident") },
            "StandardItems" => new[] { T("Освежи", "Refresh"), T("Нова ставка", "New item"), T("Архивирај / активирај", "Archive / activate") },
            "Invoices" => new[] { T("Освежи", "Refresh"), T("Печати", "Print"), T("Архивирај", "Archive") },
            "IncomingDocuments" => new[] { T("Освежи", "Refresh"), T("Нов документ", "New document") },
            "Finance" => new[] { T("Освежи", "Refresh"), T("Ново книжење", "New posting"), T("Раскнижи книжење", "Unpost posting"), T("Раскнижи извод", "Unpost statement"), T("Печати книжења", "Print postings") },
            "Fund" => new[] { T("Освежи", "Refresh"), T("Нов расход", "New payout"), T("Печати", "Print") },
            "Reports" => new[] { T("Освежи", "Refresh"), T("Печати извештај", "Print report") },
            _ => new[] { T("Освежи", "Refresh") }
        };
        // Labels are matched by position to the buttons tagged "ToolbarAction", in toolbar order;
        // Math.Min stops at the shorter list, so with Finance's five labels and only three tagged
        // buttons, the last two labels go unused.
        var buttons = _toolbar.Children.OfType<Button>().Where(button => Equals(button.Tag, "ToolbarAction")).ToList();
        for (var index = 0; index < Math.Min(buttons.Count, labels.Length); index++)
        {
            // Only buttons whose content is a StackPanel with a TextBlock get their text changed;
            // any other button content is left as it is.
            if (buttons[index].Content is StackPanel stack)
            {
                var text = stack.Children.OfType<TextBlock>().FirstOrDefault();
                if (text is not null)
                    text.Text = labels[index];
            }
        }
    }

    /// <summary>
    /// Search text, sort and direction changes each redraw the cards through ApplyBuildingView.
    /// </summary>
    void ConfigureBuildingTools()
    {
        _buildingSearch.QueryIcon = new SymbolIcon(Symbol.Find);
        _buildingSearch.TextChanged += (_, _) => ApplyBuildingView();
        _buildingSort.SelectionChanged += (_, _) => ApplyBuildingView();
        _buildingDirection.SelectionChanged += (_, _) => ApplyBuildingView();
        _buildingViewTools.Children.Add(_buildingSearch);
        _buildingViewTools.Children.Add(_buildingSort);
        _buildingViewTools.Children.Add(_buildingDirection);
        // The handlers are already attached, so filling the combo boxes here raises
        // SelectionChanged and runs ApplyBuildingView over the still empty building list.
        UpdateBuildingToolTexts();
    }

    void UpdateBuildingToolTexts()
    {
        if (_section != "Buildings") return;
        // Replacing ItemsSource drops the selection, so the old indexes are read first; Math.Max
        // turns "nothing selected" (-1) into 0, and Math.Min below keeps the index within the two
        // options, so a fresh box starts at ID, ascending.
        var sortIndex = Math.Max(0, _buildingSort.SelectedIndex);
        var directionIndex = Math.Max(0, _buildingDirection.SelectedIndex);
        _buildingSearch.PlaceholderText = T("Пребарај згради", "Search buildings");
        _buildingSort.ItemsSource = new[] { "ID", T("Назив", "Name") };
        _buildingDirection.ItemsSource = new[] { T("Растечки", "Ascending"), T("Опаѓачки", "Descending") };
        _buildingSort.SelectedIndex = Math.Min(sortIndex, 1);
        _buildingDirection.SelectedIndex = Math.Min(directionIndex, 1);
    }

    void ApplyBuildingView()
    {
        if (_section != "Buildings") return;

        // The search is trimmed, and a blank or whitespace-only query shows every building.
        IEnumerable<Managed_Object> query = _buildings;
        var search = _buildingSearch.Text?.Trim();
        if (!string.IsNullOrWhiteSpace(search))
        {
            // The ID is tested both as "#ID" and as plain invariant digits, alongside the name and
            // address, so the text typed for building 12 is compared with "#12" and with "12".
            query = query.Where(building =>
                SearchMatches($"#{building.ID}", search) ||
                SearchMatches(building.ID.ToString(System.Globalization.CultureInfo.InvariantCulture), search) ||
                SearchMatches(building.Name, search) ||
                SearchMatches(building.Address, search));
        }

        // Sort index 1 orders by name, case-insensitively in the current culture; any other index,
        // including -1, orders by ID. Direction index 1 is descending and any other index is
        // ascending.
        query = _buildingSort.SelectedIndex == 1
            ? _buildingDirection.SelectedIndex == 1
                ? query.OrderByDescending(building => building.Name, StringComparer.CurrentCultureIgnoreCase)
                : query.OrderBy(building => building.Name, StringComparer.CurrentCultureIgnoreCase)
            : _buildingDirection.SelectedIndex == 1
                ? query.OrderByDescending(building => building.ID)
                : query.OrderBy(building => building.ID);

        // The query is evaluated here, so the cards get a fixed snapshot of the filtered and
        // sorted buildings.
        ShowBuildingCards(query.ToList());
    }
}
