/*
 * Builds the module view's visual tree and toolbar for the section held in `_section`.
 * `BuildLayout` lays out three rows: a toolbar strip, a content cell and a status line. It wires
 * and places the search, sort and filter tools for the Buildings, Residents, StandardItems and
 * invoice-document sections, and configures a table panel only when its section is active. Every
 * content panel shares the middle cell and starts collapsed except `_list`. The `Update…ToolTexts`
 * methods rebuild the localized combo-box items while keeping the user's current choices, and each
 * returns at once outside its own section.
 */
using Microsoft.UI.Xaml;
using Microsoft.UI.Xaml.Controls;
using BrileTra.Services;

namespace BrileTra.Views;

public sealed partial class VelriMexModuleView : UserControl
{
    /// <summary>
    /// Every change to the search text, sort column, direction or status filter re-runs
    /// `ApplyResidentFilter`, and the controls join `_residentViewTools` in left-to-right order.
    /// `BuildLayout` calls this only in the Residents section.
    /// </summary>
    private void ConfigureResidentTools()
    {
        _residentSearch.QueryIcon = new SymbolIcon(Symbol.Find);
        _residentSearch.TextChanged += (_, _) => ApplyResidentFilter();
        _residentSort.SelectionChanged += (_, _) => ApplyResidentFilter();
        _residentDirection.SelectionChanged += (_, _) => ApplyResidentFilter();
        _residentStatusFilter.SelectionChanged += (_, _) => ApplyResidentFilter();
        _residentViewTools.Children.Add(_residentSearch);
        _residentViewTools.Children.Add(_residentSort);
        _residentViewTools.Children.Add(_residentDirection);
        _residentViewTools.Children.Add(_residentStatusFilter);
        // Items are filled after the handlers are attached, so selection changes made while
        // filling them can already reach `ApplyResidentFilter`.
        UpdateResidentToolTexts();
    }

    /// <summary>
    /// Rebuilds the resident tool labels through `T`, so it can run again to relabel the controls
    /// without losing the chosen sort, direction or status.
    /// </summary>
    private void UpdateResidentToolTexts()
    {
        // The guard makes this a no-op in every other section, even though the resident controls
        // exist there.
        if (_section != "Residents") return;
        // The old selections are read before `ItemsSource` is replaced, because a new source
        // clears the selection. `Math.Max` turns -1, meaning nothing selected as on the first
        // call, into 0, so the first entry becomes the default.
        var oldSort = Math.Max(0, _residentSort.SelectedIndex);
        var oldDirection = Math.Max(0, _residentDirection.SelectedIndex);
        var oldStatus = Math.Max(0, _residentStatusFilter.SelectedIndex);
        _residentSearch.PlaceholderText = T("Пребарај станари", "Search residents");
        _residentSort.ItemsSource = new[] { "ID", T("Назив", "Name") };
        _residentDirection.ItemsSource = new[] { T("Растечки", "Ascending"), T("Опаѓачки", "Descending") };
        _residentStatusFilter.ItemsSource = new[] { T("Активни", "Active"), T("Архивирани", "Archived"), T("Сите станари", "All residents") };
        // Each index is clamped to the last position of its new list (1, 1 and 2). For example, a
        // stored status of 2 ("All residents") is restored as 2, while -1 became 0 above.
        _residentSort.SelectedIndex = Math.Min(oldSort, 1);
        _residentDirection.SelectedIndex = Math.Min(oldDirection, 1);
        _residentStatusFilter.SelectedIndex = Math.Min(oldStatus, 2);
    }

    /// <summary>
    /// The same pattern as the resident tools, but with only a search box and a status filter, both
    /// feeding `ApplyStandardItemFilter`.
    /// </summary>
    private void ConfigureStandardItemTools()
    {
        _standardItemSearch.QueryIcon = new SymbolIcon(Symbol.Find);
        _standardItemSearch.TextChanged += (_, _) => ApplyStandardItemFilter();
        _standardItemStatusFilter.SelectionChanged += (_, _) => ApplyStandardItemFilter();
        _standardItemViewTools.Children.Add(_standardItemSearch);
        _standardItemViewTools.Children.Add(_standardItemStatusFilter);
        UpdateStandardItemToolTexts();
    }

    private void UpdateStandardItemToolTexts()
    {
        if (_section != "StandardItems") return;
        // Keeps the status choice across relabeling, with -1 mapped to 0 as in the resident tools.
        var oldStatus = Math.Max(0, _standardItemStatusFilter.SelectedIndex);
        _standardItemSearch.PlaceholderText = T("Пребарај ставки", "Search items");
        _standardItemStatusFilter.ItemsSource = new[] { T("Активни", "Active"), T("Архивирани", "Archived"), T("Сите ставки", "All items") };
        // The status list has three entries, so the clamp keeps the index within 0..2.
        _standardItemStatusFilter.SelectedIndex = Math.Min(oldStatus, 2);
    }

    /// <summary>
    /// One set of controls serves both the Invoices and the IncomingDocuments sections. Every
    /// change goes through `ApplyInvoiceDocumentView`, which picks the renderer for the current
    /// section.
    /// </summary>
    private void ConfigureInvoiceTools()
    {
        _invoiceSearch.QueryIcon = new SymbolIcon(Symbol.Find);
        _invoiceSearch.TextChanged += (_, _) => ApplyInvoiceDocumentView();
        _invoiceSort.SelectionChanged += (_, _) => ApplyInvoiceDocumentView();
        _invoiceDirection.SelectionChanged += (_, _) => ApplyInvoiceDocumentView();
        _invoiceViewTools.Children.Add(_invoiceSearch);
        _invoiceViewTools.Children.Add(_invoiceSort);
        _invoiceViewTools.Children.Add(_invoiceDirection);
        UpdateInvoiceToolTexts();
    }

    private void UpdateInvoiceToolTexts()
    {
        // `IsInvoiceDocumentSection` covers both invoice-style sections, so the labels below
        // branch on `_section` again.
        if (!IsInvoiceDocumentSection) return;
        var oldSort = Math.Max(0, _invoiceSort.SelectedIndex);
        var oldDirection = Math.Max(0, _invoiceDirection.SelectedIndex);
        // The placeholder and the third sort entry depend on the section: Supplier for incoming
        // documents, Resident for invoices. Sort indexes stay in the same positions, so index 2
        // always means the counterparty column.
        _invoiceSearch.PlaceholderText = _section == "IncomingDocuments" ? T("Пребарај влезни документи", "Search incoming documents") : T("Пребарај фактури", "Search invoices");
        _invoiceSort.ItemsSource = new[] { T("Број", "Number"), T("Датум", "Date"), _section == "IncomingDocuments" ? T("Добавувач", "Supplier") : T("Станар", "Resident"), T("Статус", "Status") };
        _invoiceDirection.ItemsSource = new[] { T("Растечки", "Ascending"), T("Опаѓачки", "Descending") };
        // There are four sort entries, so the clamp keeps the index within 0..3. The direction
        // index is clamped to 0..1.
        _invoiceSort.SelectedIndex = Math.Min(oldSort, 3);
        _invoiceDirection.SelectedIndex = Math.Min(oldDirection, 1);
    }

    private void ApplyInvoiceDocumentView()
    {
        // In sections other than Invoices and IncomingDocuments this does nothing.
        if (_section == "Invoices") ApplyInvoiceView(); else if (_section == "IncomingDocuments") RenderIncomingDocuments();
    }

    /// <summary>
    /// Row 0 holds the toolbar area and row 2 the status text, both sized to content. Row 1 takes
    /// the remaining height and holds whichever content panel is visible.
    /// </summary>
    private UIElement BuildLayout()
    {
        var root = new Grid { RowSpacing = 12 };
        root.RowDefinitions.Add(new RowDefinition { Height = GridLength.Auto });
        root.RowDefinitions.Add(new RowDefinition());
        root.RowDefinitions.Add(new RowDefinition { Height = GridLength.Auto });
        // The toolbar strip has a stretching column 0 for the scrollable button row, and two auto
        // columns for section tools and the busy indicator.
        var toolbarBar = new Grid { ColumnSpacing = 10 };
        toolbarBar.ColumnDefinitions.Add(new ColumnDefinition());
        toolbarBar.ColumnDefinitions.Add(new ColumnDefinition { Width = GridLength.Auto });
        toolbarBar.ColumnDefinitions.Add(new ColumnDefinition { Width = GridLength.Auto });
        // The scroller lets the button row scroll sideways instead of clipping when the window is
        // narrower than all the buttons.
        toolbarBar.Children.Add(new ScrollViewer { HorizontalScrollMode = ScrollMode.Auto, HorizontalScrollBarVisibility = ScrollBarVisibility.Auto, Content = _toolbar });
        // In sections with view tools, the tools span columns 1 and 2 on the right. The busy
        // indicator then moves into column 0, right-aligned, overlapping the end of the scroller.
        // Other sections put the indicator in column 2.
        if (_section == "Buildings")
        {
            ConfigureBuildingTools();
            Grid.SetColumn(_buildingViewTools, 1);
            Grid.SetColumnSpan(_buildingViewTools, 2);
            _buildingViewTools.HorizontalAlignment = HorizontalAlignment.Right;
            toolbarBar.Children.Add(_buildingViewTools);
            Grid.SetColumn(_busy, 0);
            _busy.HorizontalAlignment = HorizontalAlignment.Right;
        }
        else if (_section == "Residents")
        {
            ConfigureResidentTools();
            Grid.SetColumn(_residentViewTools, 1);
            Grid.SetColumnSpan(_residentViewTools, 2);
            _residentViewTools.HorizontalAlignment = HorizontalAlignment.Right;
            toolbarBar.Children.Add(_residentViewTools);
            Grid.SetColumn(_busy, 0);
            _busy.HorizontalAlignment = HorizontalAlignment.Right;
        }
        else if (_section == "StandardItems")
        {
            ConfigureStandardItemTools();
            Grid.SetColumn(_standardItemViewTools, 1);
            Grid.SetColumnSpan(_standardItemViewTools, 2);
            _standardItemViewTools.HorizontalAlignment = HorizontalAlignment.Right;
            toolbarBar.Children.Add(_standardItemViewTools);
            Grid.SetColumn(_busy, 0);
            _busy.HorizontalAlignment = HorizontalAlignment.Right;
        }
        else if (IsInvoiceDocumentSection)
        {
            ConfigureInvoiceTools();
            Grid.SetColumn(_invoiceViewTools, 1);
            Grid.SetColumnSpan(_invoiceViewTools, 2);
            _invoiceViewTools.HorizontalAlignment = HorizontalAlignment.Right;
            toolbarBar.Children.Add(_invoiceViewTools);
            Grid.SetColumn(_busy, 0);
            _busy.HorizontalAlignment = HorizontalAlignment.Right;
        }
        else
        {
            Grid.SetColumn(_busy, 2);
        }
        // `_busy` is added last, so it draws above the toolbar scroller in the column 0 cell they
        // share.
        toolbarBar.Children.Add(_busy);
        // Residents and Buildings stack an explanatory notice under the toolbar in row 0. The
        // Residents notice is fixed bilingual text; the Buildings notice comes from
        // `BuildingAuditLegalText` at build time.
        if (_section == "Residents")
        {
            var residentToolbarPanel = new StackPanel { Spacing = 10 };
            residentToolbarPanel.Children.Add(toolbarBar);
            residentToolbarPanel.Children.Add(new Border { Padding = new Thickness(12, 10, 12, 10), Background = ThemePalette.Brush(this, "VelriMexSurfaceRaisedBrush"), BorderBrush = ThemePalette.Brush(this, "VelriMexAccentBrush"), BorderThickness = new Thickness(1), CornerRadius = new CornerRadius(8), Child = new TextBlock { Text = T("Правна основа - член 19 став (1) точка 14 и член 113 од Законот за домување: списокот е фактурна проекција. Правната регистрација и сите измени се вршат во регистарот на посебни делови на избраната зграда.", "Legal basis - Housing Law Article 19(1)(14) and Article 113: this list is a billing projection. Statutory registration and all changes are made in the selected building's unit registry."), TextWrapping = TextWrapping.Wrap } });
            root.Children.Add(residentToolbarPanel);
        }
        else if (_section == "Buildings")
        {
            var buildingToolbarPanel = new StackPanel { Spacing = 10 };
            buildingToolbarPanel.Children.Add(toolbarBar);
            _buildingAuditLaw.Text = BuildingAuditLegalText();
            buildingToolbarPanel.Children.Add(new Border { Padding = new Thickness(12), CornerRadius = new CornerRadius(8), Background = ThemePalette.Brush(this, "VelriMexSurfaceRaisedBrush"), Child = _buildingAuditLaw });
            root.Children.Add(buildingToolbarPanel);
        }
        else root.Children.Add(toolbarBar);
        // `_list` is the default content in row 1 and is the only panel here left visible.
        _list.BorderThickness = new Thickness(1); _list.BorderBrush = ThemePalette.Brush(this, "VelriMexBorderBrush"); _list.CornerRadius = new CornerRadius(12); _list.Padding = new Thickness(8);
        Grid.SetRow(_list, 1); root.Children.Add(_list);
        // Each alternative panel is stacked in the same row 1 cell and starts collapsed, so
        // whichever one is made visible fills the same area as the list.
        _overviewCards.Visibility = Visibility.Collapsed;
        Grid.SetRow(_overviewCards, 1);
        root.Children.Add(_overviewCards);
        // Building cards get five equal columns. Their width changes are forwarded to
        // `UpdateBuildingCardLayout`, which receives the new pixel width.
        for (var i = 0; i < 5; i++) _buildingCards.ColumnDefinitions.Add(new ColumnDefinition());
        _buildingCards.Visibility = Visibility.Collapsed;
        _buildingCards.SizeChanged += (_, args) => UpdateBuildingCardLayout(args.NewSize.Width);
        Grid.SetRow(_buildingCards, 1);
        root.Children.Add(_buildingCards);
        // Resident cards use four equal columns and their own width handler.
        for (var i = 0; i < 4; i++) _residentCards.ColumnDefinitions.Add(new ColumnDefinition());
        _residentCards.Visibility = Visibility.Collapsed;
        _residentCards.SizeChanged += (_, args) => UpdateResidentCardLayout(args.NewSize.Width);
        Grid.SetRow(_residentCards, 1);
        root.Children.Add(_residentCards);
        // Table panels are configured only in their own section, but every panel is added to the
        // tree, collapsed, whatever the section.
        if (_section == "StandardItems") ConfigureStandardItemTables();
        _standardItemTables.Visibility = Visibility.Collapsed;
        Grid.SetRow(_standardItemTables, 1);
        root.Children.Add(_standardItemTables);
        if (IsInvoiceDocumentSection) ConfigureInvoiceTables();
        _invoiceTables.Visibility = Visibility.Collapsed;
        Grid.SetRow(_invoiceTables, 1);
        root.Children.Add(_invoiceTables);
        if (_section == "Finance") ConfigureFinanceTable();
        _financeTable.Visibility = Visibility.Collapsed;
        Grid.SetRow(_financeTable, 1);
        root.Children.Add(_financeTable);
        if (_section == "Fund") ConfigureFundTable();
        _fundTable.Visibility = Visibility.Collapsed;
        Grid.SetRow(_fundTable, 1);
        root.Children.Add(_fundTable);
        // The status text sits alone in row 2 in the muted text brush.
        _status.Foreground = ThemePalette.Brush(this, "VelriMexMutedTextBrush"); Grid.SetRow(_status, 2); root.Children.Add(_status);
        return root;
    }

    /// <summary>
    /// Fills `_toolbar`, which `BuildLayout` wraps in the horizontal scroller. Refresh always comes
    /// first. Sections not matched by the switch get only Refresh.
    /// </summary>
    private void ConfigureToolbar()
    {
        // The lambda awaits `RefreshAsync` so the button receives a task-returning handler like
        // the other actions.
        _toolbar.Children.Add(Button(T("Освежи", "Refresh"), async () => await RefreshAsync(), "\uE72C"));
        switch (_section)
        {
            case "Buildings":
                _toolbar.Children.Add(Button(T("Нов објект", "New building"), AddBuildingAsync, "\uE710"));
                _toolbar.Children.Add(Button(T("Измени", "Edit"), EditBuildingAsync, "\uE70F"));
                _toolbar.Children.Add(Button(T("Архивирај", "Archive"), DeleteBuildingAsync, "\uE7B8"));
                break;
            case "Residents":
                // The building selector shows the text in `_buildingSelectorText` followed by a
                // small glyph icon, laid out horizontally.
                _buildingSelector.Content = new StackPanel { Orientation = Orientation.Horizontal, Spacing = 10, Children = { _buildingSelectorText, new FontIcon { Glyph = "\uE70D", FontSize = 11 } } };
                _toolbar.Children.Add(_buildingSelector);
                _toolbar.Children.Add(Button(T("Нов станар", "New resident"), AddResidentAsync, "\uE710"));
                break;
            case "StandardItems":
                _toolbar.Children.Add(Button(T("Нова ставка", "New item"), AddStandardItemAsync, "\uE710"));
                _toolbar.Children.Add(Button(T("Архивирај / активирај", "Archive / activate"), ToggleStandardItemAsync, "\uE7B8"));
                break;
            case "Invoices":
                // The archive date controls are set up before the Print and Archive buttons are
                // added.
                ConfigureInvoiceArchiveDateControls();
                _toolbar.Children.Add(Button(T("Печати", "Print"), PrintInvoiceAsync, "\uE749"));
                _toolbar.Children.Add(Button(T("Архивирај", "Archive"), DeleteInvoiceAsync, "\uE7B8"));
                break;
            case "IncomingDocuments":
                ConfigurePeriodControls();
                _toolbar.Children.Add(Button(T("Нов документ", "New document"), ShowIncomingDocumentNotReadyAsync, "\uE710"));
                break;
            case "Finance":
                // Finance sets up its date range and filters before adding its posting buttons.
                ConfigureDateControls();
                ConfigureFinanceFilters();
                _toolbar.Children.Add(Button(T("Ново книжење", "New posting"), PostInvoiceAsync, "\uE710"));
                _toolbar.Children.Add(Button(T("Раскнижи книжење", "Unpost posting"), UnpostFinancePaymentAsync, "\uE74D"));
                _toolbar.Children.Add(Button(T("Раскнижи извод", "Unpost statement"), UnpostFinanceStatementAsync, "\uE777"));
                _toolbar.Children.Add(Button(T("Печати книжења", "Print postings"), ShowPrintingTemporarilyDisabledAsync, "\uE749"));
                break;
            case "Fund":
                // Fund and Reports reuse `ConfigureDateControls` before adding their own buttons.
                ConfigureDateControls();
                _toolbar.Children.Add(Button(T("Нов расход", "New payout"), AddPayoutAsync, "\uE710"));
                _toolbar.Children.Add(Button(T("Печати", "Print"), ShowPrintingTemporarilyDisabledAsync, "\uE749"));
                break;
            case "Reports":
                ConfigureDateControls();
                _toolbar.Children.Add(Button(T("Печати извештај", "Print report"), ShowPrintingTemporarilyDisabledAsync, "\uE749"));
                break;
        }
    }
}
