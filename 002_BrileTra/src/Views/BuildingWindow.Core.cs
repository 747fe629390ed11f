using System.Runtime.InteropServices;
using BrileTra.Controls;
using BrileTra.Infrastructure;
using BrileTra.Models;
using BrileTra.Services;
using Microsoft.UI.Windowing;
using Newtonsoft.Json.Linq;
using root;
using TranslateX;
using Windows.UI.ViewManagement;

namespace BrileTra.Views;

/// <summary>
/// The building window's constructor, state and hosting: one building's residents, mapped
/// standard items, outgoing invoices with their items and the fund, standalone or embedded in the
/// building workspace, which takes its content and shows one section at a time.
/// </summary>
public sealed partial class BuildingWindow : Window
{
    /// <summary>Invoice scope 0 lists the whole building's invoices, 1 the selected resident's.</summary>
    private const int InvoiceScopeBuilding = 0;
    private const int InvoiceScopeResident = 1;
    /// <summary>The rows of outgoing invoices and their items that are not archived.</summary>
    private const string ActiveRecordFilter = "(archived is null or archived = 0)";
    private const string InvoiceBatchAuditSources = "Invoice batch";
    private const double SingleLineEditorMinWidth = 320;

    private readonly LocalizationService _localization;
    private readonly RootGateway _gateway;
    private readonly User _user;
    private readonly User_Connection _connection;
    private readonly Managed_Object _building;
    private readonly bool _isHosted;
    private readonly CredentialStore _credentialStore = new();
    private readonly UISettings _uiSettings = new();
    private readonly AccessibilitySettings _accessibilitySettings = new();
    private readonly BalanceAuditService _auditFindingService;
    private readonly BillingAnchor _anchor = BillingAnchor.Today();
    private readonly Button _unitRegistryButton = new();
    private readonly TextBlock _unitRegistryButtonText = new();

    private bool _isClosed;
    private bool _hasLoadedData;
    private bool _suppressInvoiceSelection;
    private int _invoiceScope = InvoiceScopeBuilding;
    /// <summary>0 paid, 1 unpaid, 2 all (the status menu's order).</summary>
    private int _invoiceStatusFilter = 2;
    private int _residentSortField;

    private List<Resident> _residents = [];
    private List<Resident> _visibleResidents = [];
    private List<JObject> _invoices = [];
    private List<JObject> _visibleInvoices = [];
    private List<JObject> _allBuildingInvoices = [];
    private List<JObject> _invoiceItems = [];
    private List<JObject> _buildingInvoiceItems = [];
    private List<JObject> _buildingPayments = [];
    private List<JObject> _standardItems = [];
    private List<JObject> _itemMaps = [];
    private List<JObject> _expenseEntrances = [];
    private Dictionary<int, decimal> _residentDebts = [];
    private List<FundChargeRow> _fundCharges = [];
    private List<FundMovementRow> _fundMovements = [];
    private decimal _fundCharged;
    private decimal _fundPaid;
    private decimal _fundUnpaid;
    private decimal _fundPayout;
    private decimal _fundAvailable;
    /// <summary>What the building's residents paid (the fund's discharged amount), read with the fund.</summary>
    private decimal _buildingPaidAmount => _fundPaid;

    private JObject? _selectedInvoice;
    private JObject? _selectedInvoiceItem;

    private BuildingUnitsWindow? _buildingUnitsWindow;
    private UserProfileWindow? _profileWindow;
    private InvoiceItemEditorWindow? _invoiceItemEditorWindow;
    private InvoicePrintWindow? _invoicePrintWindow;
    private InvoicePreparationWindow? _invoicePreparationWindow;
    private Window? _invoicePreparationParent;

    /// <summary>The building whose issuer data the invoice print takes.</summary>
    private Managed_Object _config => _building;

    public BuildingWindow(LocalizationService localization, RootGateway gateway, User user, User_Connection connection,
        Managed_Object building, bool embedded = false)
    {
        _localization = localization;
        _gateway = gateway;
        _user = user;
        _connection = connection;
        _building = building;
        _isHosted = embedded;
        _auditFindingService = new BalanceAuditService(gateway);
        InitializeComponent();
        if (!_isHosted)
        {
            ExtendsContentIntoTitleBar = true;
            SetTitleBar(AppTitleBar.DragRegion);
            var icon = Path.Combine(AppContext.BaseDirectory, "Assets", "AppIcon.ico");
            if (File.Exists(icon)) AppWindow.SetIcon(icon);
            AppWindow.Resize(new SizeInt32(1480, 900));
            AppWindow.Changed += AppWindow_Changed;
            _uiSettings.ColorValuesChanged += UISettings_ColorValuesChanged;
            ApplySystemTheme();
        }
        AppTitleBar.LanguageChanged += AppTitleBar_LanguageChanged!;
        AppTitleBar.LoggedUserRequested += AppTitleBar_LoggedUserRequested!;
        ConfigureUnitRegistryAction();
        ConfigureActions();
        ApplyLanguage();
        WindowRoot.Loaded += WindowRoot_Loaded;
        Closed += BuildingWindow_Closed;
    }

    /// <summary>The workspace window that shows this building's hosted sections, for owned dialogs and windows.</summary>
    public Window? PresentationParent { get; set; }

    /// <summary>Where this window's dialogs open, also while its content is hosted elsewhere.</summary>
    internal XamlRoot? DialogXamlRoot => WindowRoot.XamlRoot;

    /// <summary>Hands the window's content to the building workspace: the title bar row is dropped and the data loads there.</summary>
    public FrameworkElement TakeHostedContent()
    {
        if (!_isHosted) throw new InvalidOperationException("The building view was not created for hosting.");
        WindowRoot.RowDefinitions[0].Height = new GridLength(0);
        AppTitleBar.Visibility = Visibility.Collapsed;
        Content = null;
        return WindowRoot;
    }

    public void SetLanguage(LanguageX language)
    {
        _localization.SetLanguage(language);
        ApplyLanguage();
    }

    private async void WindowRoot_Loaded(object sender, RoutedEventArgs e)
    {
        // Reparenting into the workspace raises Loaded again; the data is read once.
        WindowRoot.Loaded -= WindowRoot_Loaded;
        await RunAsync(LoadDataAsync);
    }

    // ---- names the callers spell differently --------------------------------------------------

    private Task PrintSelectedInvoiceAsync() => PrintInvoiceAsync();

    private Task PrintDebtCertificateAsync() => PrintCertificateAsync();

    private JObject? SelectedInvoice() => _selectedInvoice;

    /// <summary>
    /// The building's supplier register, opened from a dialog: the owner window hides until the
    /// register closes, and the caller then reads the suppliers again.
    /// </summary>
    private async Task OpenSupplierRegistryAsync()
    {
        Window owner = PresentationParent ?? this;
        var localization = new LocalizationService();
        localization.SetLanguage(_localization.CurrentLanguage);
        var registry = new BuildingSupplierPickerWindow(localization, _gateway, _connection, _building, 0);
        var closed = new TaskCompletionSource();
        registry.Closed += (_, _) => closed.TrySetResult();
        owner.AppWindow.Hide();
        registry.Activate();
        try { await closed.Task; }
        finally
        {
            if (!_isClosed)
            {
                owner.AppWindow.Show();
                owner.Activate();
            }
        }
    }

    // ---- small editor helpers ------------------------------------------------------------------

    /// <summary>A text box holding the value as invariant text (numbers with a decimal point).</summary>
    private static TextBox Box(object? value = null) => new()
    {
        Text = Convert.ToString(value, System.Globalization.CultureInfo.InvariantCulture) ?? string.Empty,
        HorizontalAlignment = HorizontalAlignment.Stretch
    };

    /// <summary>An editor with its label above it.</summary>
    private static StackPanel Field(string label, FrameworkElement editor)
    {
        var panel = new StackPanel { Spacing = 4 };
        panel.Children.Add(new TextBlock { Text = label, Style = (Style)Application.Current.Resources["CaptionTextBlockStyle"] });
        editor.HorizontalAlignment = HorizontalAlignment.Stretch;
        panel.Children.Add(editor);
        return panel;
    }

    /// <summary>The label of a field written inline in a dialog; the first one sits flush at the top.</summary>
    private static TextBlock InlineFieldHeader(string text, int top = 12) => new()
    {
        Text = text,
        Margin = new Thickness(0, top, 0, 4),
        Style = (Style)Application.Current.Resources["CaptionTextBlockStyle"]
    };

    /// <summary>A cell with an explicit colour and alignment but no muting.</summary>
    private void AddCell(Grid row, string text, int column, Brush? foreground, TextAlignment alignment)
        => AddCell(row, text, column, false, foreground, alignment);

    private void AddCell(Grid row, string text, int column, bool muted, TextAlignment horizontalAlignment)
        => AddCell(row, text, column, muted, null, horizontalAlignment);

    /// <summary>The first non-blank of two columns.</summary>
    private static string Text(JObject row, string name, string fallbackName)
        => Text(row, name) is { Length: > 0 } value ? value : Text(row, fallbackName);

    /// <summary>The catalogue changed: the window re-reads it so the item lists offer the new item.</summary>
    private void NotifyItemCatalogChanged() => _ = RunAsync(async () =>
    {
        _standardItems = (await _gateway.ReadRowsAsync(_connection, ProjectTables.CommonInvoiceItems, "", "name, id")).ToList();
        RenderItems();
    });

    /// <summary>A readable message for a failed database call.</summary>
    private string GetFriendlyDatabaseError(Exception exception)
    {
        var message = exception.GetBaseException().Message;
        return string.IsNullOrWhiteSpace(message) ? T("Базата на податоци не одговори.", "The database did not respond.") : message;
    }

    /// <summary>A row's label from two of its columns, for example a meter's number and its service.</summary>
    private static string ItemLabel(JObject row, string firstKey, string secondKey)
        => string.Join(" · ", new[] { Text(row, firstKey), Text(row, secondKey) }.Where(part => !string.IsNullOrWhiteSpace(part)));

    // ---- owner-window modality (Windows only) --------------------------------------------------

    [DllImport("user32.dll", EntryPoint = "SetWindowLongPtrW")]
    private static extern nint SetWindowLongPtrNative(nint hwnd, int index, nint value);

    [DllImport("user32.dll", EntryPoint = "EnableWindow")]
    private static extern bool EnableWindowNative(nint hwnd, bool enable);

    [DllImport("user32.dll", EntryPoint = "SetForegroundWindow")]
    private static extern bool SetForegroundWindowNative(nint hwnd);

    /// <summary>Makes the editor an owned window of this one; other hosts keep the window order they have.</summary>
    private static nint SetWindowLongPtr(nint hwnd, int index, nint value) => OperatingSystem.IsWindows() ? SetWindowLongPtrNative(hwnd, index, value) : 0;

    private static bool EnableWindow(nint hwnd, bool enable) => OperatingSystem.IsWindows() && EnableWindowNative(hwnd, enable);

    private static bool SetForegroundWindow(nint hwnd) => OperatingSystem.IsWindows() && SetForegroundWindowNative(hwnd);

    /// <summary>The last closed billing month: the month before the current one.</summary>
    private sealed record BillingAnchor(DateTime ClosedMonth)
    {
        public static BillingAnchor Today() => new(new DateTime(DateTime.Today.Year, DateTime.Today.Month, 1).AddMonths(-1));
    }

    /// <summary>
    /// Records a change of the building's cash balance, or a batch of new invoice amounts, in the
    /// unit audit (managed_object_unit_audit) so the reason for the change stays traceable.
    /// </summary>
    private sealed class BalanceAuditService(RootGateway gateway)
    {
        public async Task AuditBalancesAsync(User_Connection connection, int buildingId, IEnumerable<decimal> amounts, string source)
        {
            var values = amounts.ToList();
            if (values.Count == 0) return;
            await gateway.InsertAsync(connection, "managed_object_unit_audit", new Dictionary<string, object?>
            {
                ["object_id"] = buildingId,
                ["action"] = "balance_audit",
                ["snapshot_json"] = new JObject { ["source"] = source, ["amounts"] = new JArray(values), ["total"] = values.Sum() }.ToString(Newtonsoft.Json.Formatting.None),
                ["user_id"] = connection.User.ID,
                ["user_name"] = connection.User.Display_Name,
                ["created_time"] = DateTime.Now
            });
        }
    }

    private Task DispatchFreshRangeAuditsAsync(List<decimal> amounts, string sources)
        => _auditFindingService.AuditBalancesAsync(_connection, _building.ID, amounts, sources);
}
