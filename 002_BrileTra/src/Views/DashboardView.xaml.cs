/*
 * Hosts the dashboard navigation and swaps the section content each time a section is chosen.
 * RenderSection is the one path that records the active section key, unhooks and drops the billing
 * view, and chooses between the scrolled standard area and the full-width area. Only the chat view
 * is cached and reused, and the other section views are built again on every render. The public
 * billing members pass through to the current billing view and fall back to fixed defaults when
 * there is none or another section is active.
 */
using Microsoft.UI.Xaml;
using Microsoft.UI.Xaml.Controls;
using BrileTra.Services;
using BrileTra.Infrastructure;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;

namespace BrileTra.Views;

public sealed partial class DashboardView : UserControl
{
    private readonly LocalizationService _localization;
    private readonly root.User_Connection _connection;
    private readonly string _userDisplayName;
    private VelriMexModuleView? _currentModule;
    private BuildingRequirementsView? _requirementsView;
    private BillingView? _billingView;
    private RootyChatView? _rootyView;
    private readonly Window _owner;

    /// <summary>
    /// Starts at "Overview" and is replaced by every RenderSection call; the billing members below
    /// compare against "Billing".
    /// </summary>
    private string _activeSectionKey = "Overview";
    public int? SelectedBillingEntranceId =>
        _activeSectionKey == "Billing" ? _billingView?.SelectedEntranceId : null;
    /// <summary>
    /// Not gated on the section key, but _billingView is only non-null while Billing is rendered,
    /// so other sections get the dash.
    /// </summary>
    public string SelectedBillingInvoiceAmountText =>
        _billingView?.SelectedInvoiceAmountText ?? "—";
    public bool CanCreateBillingInvoices =>
        _activeSectionKey == "Billing" && (_billingView?.CanCreateInvoices ?? false);
    public bool CanResolveBillingDocuments =>
        _activeSectionKey == "Billing" && (_billingView?.CanResolveMissingDocuments ?? false);
    /// <summary>
    /// Returns a completed task instead of null so callers can always await the result.
    /// </summary>
    public Task ResolveBillingDocumentsAsync() =>
        _billingView?.ResolveMissingDocumentsAsync() ?? Task.CompletedTask;
    public string BillingCreateStatusText =>
        _billingView?.CreateInvoicesStatusText ?? string.Empty;
    public string BillingCreateToolTipText =>
        _billingView?.CreateInvoicesToolTipText ?? string.Empty;
    public Task<string?> CreateBillingInvoicesAsync() =>
        _billingView?.CreateSelectedInvoicesAsync() ?? Task.FromResult<string?>(null);
    /// <summary>
    /// Without a billing view, the raw exception message is the error text.
    /// </summary>
    public Task<string> BillingCreateErrorTextAsync(Exception exception) =>
        _billingView?.CreateInvoicesErrorTextAsync(exception) ?? Task.FromResult(exception.Message);
    public IReadOnlyList<BillingView.MissingRequirement> MissingBillingRequirements =>
        _billingView?.MissingRequirements ?? Array.Empty<BillingView.MissingRequirement>();
    /// <summary>
    /// "per_unit" is the answer both outside Billing and when the view has no value.
    /// </summary>
    public string SelectedBillingAllocationMethod =>
        _activeSectionKey == "Billing"
            ? _billingView?.SelectedEntranceAllocationMethod ?? "per_unit"
            : "per_unit";
    /// <summary>
    /// Requests for an entrance other than the selected one, or for any method except "per_unit"
    /// and "ownership_share", are ignored. For example, with entrance 7 selected, (7,
    /// "ownership_share") is saved, while (7, "equal") or (8, "per_unit") returns at once.
    /// </summary>
    public async Task SetBillingAllocationMethodAsync(int entranceId, string method)
    {
        if (SelectedBillingEntranceId != entranceId ||
            method is not ("per_unit" or "ownership_share"))
            return;
        // Without a selected building there is nothing to key the saved default on, so nothing is
        // stored.
        if (_billingView?.SelectedBuildingId is not { } buildingId)
            return;
        await _allocationDefaults.SaveAsync(_allocationGateway, _connection, buildingId,
            entranceId, method);
        // The view is read again after the await and may be null by then, in which case the saved
        // value is not applied locally.
        _billingView?.ApplySavedEntranceAllocation(buildingId, entranceId, method);
    }
    /// <summary>
    /// Relays the building window flag raised by the current module view.
    /// </summary>
    public event Action<bool>? ChildWindowVisibilityChanged;
    /// <summary>
    /// Raises true only while Billing is active and has a view; RenderSection raises false on every
    /// render.
    /// </summary>
    public event Action<bool>? BillingEntranceSelectionChanged;
    /// <summary>
    /// Created once per dashboard and used only by SetBillingAllocationMethodAsync.
    /// </summary>
    private readonly EntranceAllocationDefaults _allocationDefaults = new();
    private readonly RootGateway _allocationGateway = new();

    public DashboardView(LocalizationService localization, root.User_Connection connection, string userDisplayName, Window owner)
    {
        _localization = localization;
        _connection = connection;
        _userDisplayName = userDisplayName;
        _owner = owner;
        // The named XAML elements exist only after InitializeComponent, so ApplyTexts must follow
        // it.
        InitializeComponent();
        ApplyTexts();
        Loaded += (_, _) => { Navigation.SelectedItem = OverviewItem; RenderSection("Overview"); };
        // Rendering again rebuilds the section view, so brushes looked up through ThemePalette
        // pick up the new theme. Before load there is nothing to rebuild.
        ActualThemeChanged += (_, _) => { if (IsLoaded) RenderSection(_activeSectionKey); };
        SizeChanged += (_, _) => UpdateRequirementsHeight();
    }

    private void ApplyTexts()
    {
        OverviewItem.Content = _localization.Text("Overview");
        BuildingsItem.Content = _localization.Text("Buildings");
        // Requirements takes its label from SectionName, which uses Translate rather than a Text
        // key.
        RequirementsItem.Content = SectionName("Requirements");
        ResidentsItem.Content = _localization.Text("Residents");
        StandardItemsItem.Content = _localization.Text("StandardItems");
        BillingItem.Content = _localization.Text("Billing");
        InvoicesItem.Content = _localization.Text("Invoices");
        IncomingDocumentsItem.Content = _localization.Text("IncomingDocuments");
        FinanceItem.Content = _localization.Text("Finance");
        FundItem.Content = _localization.Text("Fund");
        ReportsItem.Content = _localization.Text("Reports");
        RootyItem.Content = RootyText.Get(_localization, "title");
    }

    /// <summary>
    /// Child views that are null are skipped. The cached chat view is refreshed even when another
    /// section is shown.
    /// </summary>
    public void RefreshTexts()
    {
        ApplyTexts();
        SectionTitleText.Text = SectionName(_activeSectionKey);
        SectionSubtitleText.Text = $"{_localization.Text("ResidentialCompany")}: {GetCompanyName(_connection)}   •   {_localization.Text("Operator")}: {_userDisplayName}";
        _currentModule?.RefreshTexts();
        _requirementsView?.RefreshTexts();
        _billingView?.RefreshTexts();
        _rootyView?.RefreshTexts();
    }

    private void Navigation_SelectionChanged(NavigationView sender, NavigationViewSelectionChangedEventArgs args)
    {
        // Items whose container has no string Tag do not change the section.
        if (args.SelectedItemContainer?.Tag is string key) RenderSection(key);
    }

    private void RenderSection(string key)
    {
        _activeSectionKey = key;
        SectionTitleText.Text = SectionName(key);
        SectionSubtitleText.Text = $"{_localization.Text("ResidentialCompany")}: {GetCompanyName(_connection)}   •   {_localization.Text("Operator")}: {_userDisplayName}";
        // The handler is removed before the reference is dropped so the old billing view can no
        // longer raise events into this dashboard.
        if (_billingView is not null)
            _billingView.EntranceSelectionChanged -= Billing_EntranceSelectionChanged;
        _billingView = null;
        // Listeners are told no entrance is selected until a new billing view reports otherwise.
        BillingEntranceSelectionChanged?.Invoke(false);
        // Billing and Rooty use the full-width host, and every other section uses the scrolled
        // one.
        var fullWidthSection = key is "Billing" or "Rooty";
        StandardSectionScroll.Visibility = fullWidthSection
            ? Visibility.Collapsed : Visibility.Visible;
        BillingContent.Visibility = fullWidthSection
            ? Visibility.Visible : Visibility.Collapsed;
        BillingContent.Content = null;
        if (key == "Rooty")
        {
            _currentModule = null;
            _requirementsView = null;
            SectionContent.Content = null;
            // The chat view is created on first use and kept. Its link callback selects the
            // Billing item and then asks the billing view to select the linked building, unit and
            // month.
            _rootyView ??= new RootyChatView(_localization, _connection, _owner, link =>
            {
                Navigation.SelectedItem = BillingItem;
                // If no billing view exists at this point, the request is dropped by the null
                // check.
                _billingView?.RequestSelection(
                    link.BuildingId, link.UnitId,
                    new DateTime(link.InvoiceUid / 100, link.InvoiceUid % 100, 1));
            });
            _rootyView.RefreshTexts();
            BillingContent.Content = _rootyView;
            return;
        }
        if (key == "Billing")
        {
            _currentModule = null;
            _requirementsView = null;
            // A fresh billing view is built on each render, so earlier selections are not carried
            // over.
            _billingView = new BillingView(_localization, _connection);
            _billingView.EntranceSelectionChanged += Billing_EntranceSelectionChanged;
            SectionContent.Content = null;
            BillingContent.Content = _billingView;
        }
        else if (key == "Requirements")
        {
            _currentModule = null;
            _requirementsView = new BuildingRequirementsView(_localization, _connection);
            SectionContent.Content = _requirementsView;
            // The height is set at once because SizeChanged may not fire when the section is
            // switched.
            UpdateRequirementsHeight();
        }
        else
        {
            _requirementsView = null;
            // The section key tells the generic module view which content to show.
            _currentModule = new VelriMexModuleView(_localization, _connection, key);
            // A module may ask to open Buildings or Standard items; selecting the item goes through
            // SelectionChanged rather than calling RenderSection directly.
            _currentModule.SectionRequested += section =>
            {
                if (section == "Buildings") Navigation.SelectedItem = BuildingsItem;
                else if (section == "StandardItems") Navigation.SelectedItem = StandardItemsItem;
            };
            _currentModule.BuildingWindowVisibilityChanged += hidden =>
                ChildWindowVisibilityChanged?.Invoke(hidden);
            SectionContent.Content = _currentModule;
        }
    }

    private string SectionName(string key) => key == "Rooty"
        ? RootyText.Get(_localization, "title")
        : key == "Requirements"
            ? _localization.Translate("Обврски", "Requirements")
            : _localization.Text(key);

    /// <summary>
    /// A true from the billing view is passed on only while Billing is still active and its view
    /// exists.
    /// </summary>
    private void Billing_EntranceSelectionChanged(bool selected) =>
        BillingEntranceSelectionChanged?.Invoke(
            selected && _activeSectionKey == "Billing" && _billingView is not null);

    /// <summary>
    /// The height is at least 540. For example, an ActualHeight of 900 gives 780, and 500 gives
    /// 540.
    /// </summary>
    private void UpdateRequirementsHeight()
    {
        if (_requirementsView is not null)
            _requirementsView.Height = Math.Max(540, ActualHeight - 120);
    }

    /// <summary>
    /// Builds four equal columns and puts card i in column i. The values shown are fixed zero
    /// texts.
    /// </summary>
    private UIElement BuildOverview()
    {
        var grid = new Grid { ColumnSpacing = 14, RowSpacing = 14 };
        for (var i = 0; i < 4; i++) grid.ColumnDefinitions.Add(new ColumnDefinition { });
        var cards = new[]
        {
            (_localization.Text("ActiveBuildings"), "0", "\uE80F"),
            (_localization.Text("ActiveResidents"), "0", "\uE716"),
            (_localization.Text("UnpaidInvoices"), "0", "\uE8A5"),
            (_localization.Text("FundBalance"), "0.00", "\uEAFD")
        };
        for (var i = 0; i < cards.Length; i++)
        {
            var card = CreateMetricCard(cards[i].Item1, cards[i].Item2, cards[i].Item3, i);
            Grid.SetColumn(card, i);
            grid.Children.Add(card);
        }
        return grid;
    }

    private Border CreateMetricCard(string label, string value, string glyph, int index)
    {
        // Brushes are resolved against this control when the card is built, so they reflect the
        // theme active at that time.
        var border = new Border { Padding = new Thickness(18), MinHeight = 138, Background = ThemePalette.Brush(this, "VelriMexSurfaceRaisedBrush"), BorderBrush = ThemePalette.Brush(this, "VelriMexBorderBrush"), BorderThickness = new Thickness(1), CornerRadius = new CornerRadius(16) };
        var panel = new StackPanel { Spacing = 8 };
        panel.Children.Add(new FontIcon { Glyph = glyph, FontSize = 18, Foreground = ThemePalette.Brush(this, "VelriMexAccentBrush"), HorizontalAlignment = HorizontalAlignment.Left });
        panel.Children.Add(new TextBlock { Text = value, FontSize = 28, FontWeight = Microsoft.UI.Text.FontWeights.SemiBold });
        panel.Children.Add(new TextBlock { Text = label, Foreground = ThemePalette.Brush(this, "VelriMexMutedTextBrush"), TextWrapping = TextWrapping.Wrap });
        border.Child = panel;
        return border;
    }

    private UIElement BuildPlaceholder(string key)
    {
        var panel = new StackPanel { MaxWidth = 560, Margin = new Thickness(0, 38, 0, 0), HorizontalAlignment = HorizontalAlignment.Center, Spacing = 14 };
        panel.Children.Add(new FontIcon { Glyph = "\uE946", FontSize = 44, Foreground = ThemePalette.Brush(this, "VelriMexAccentBrush") });
        // The localized section name is inserted into the placeholder format string as argument 0.
        panel.Children.Add(new TextBlock { Text = string.Format(_localization.Text("SectionPlaceholder"), _localization.Text(key)), FontSize = 17, TextAlignment = TextAlignment.Center, TextWrapping = TextWrapping.Wrap, Foreground = ThemePalette.Brush(this, "VelriMexMutedTextBrush") });
        return panel;
    }

    /// <summary>
    /// Blank or whitespace-only values are skipped, so the chain is Short_Name, then Database, then
    /// "VelriMex".
    /// </summary>
    private static string GetCompanyName(root.User_Connection connection) => !string.IsNullOrWhiteSpace(connection.Short_Name) ? connection.Short_Name : !string.IsNullOrWhiteSpace(connection.Database) ? connection.Database : "VelriMex";
}
