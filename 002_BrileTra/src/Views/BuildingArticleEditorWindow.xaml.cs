/*
 * A WinUI window that creates one article row in managed_object_articles for the given managed
 * object. LoadAsync first reads the object's existing articles into _articles. SetNextCode uses
 * that list to suggest a code, and SaveAsync uses it to reject duplicate codes and barcodes.
 * SaveAsync inserts the row, reads it back by the returned id, exposes it through SavedArticleId
 * and SavedArticle, and closes the window. The _busy flag, set through SetBusy, disables every
 * input during each async call and stops a second save from starting.
 */
using BrileTra.Infrastructure;
using BrileTra.Services;
using Newtonsoft.Json.Linq;
using TranslateX;
using Microsoft.UI.Xaml;
using Microsoft.UI.Xaml.Controls;
using Microsoft.UI.Xaml.Input;
using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Threading.Tasks;
using Windows.System;

namespace BrileTra.Views;

/// <summary>
/// Warehouse article editor for the selected object. F3 fills in the next
/// integer after the object's loaded article codes. Enter moves
/// through the fields in order and saves from the final field.
/// </summary>
public sealed partial class BuildingArticleEditorWindow : Window
{
    private readonly LocalizationService _localization;
    private readonly RootGateway _gateway;
    private readonly root.User_Connection _connection;
    private readonly root.Managed_Object _building;
    private readonly string _suggestedName;
    /// <summary>
    /// Stays empty until LoadAsync succeeds. Until then F3 suggests 1, and the duplicate checks
    /// find no match.
    /// </summary>
    private List<JObject> _articles = [];
    /// <summary>
    /// Lets SaveAsync ignore Enter or button presses that arrive while a load or save is still
    /// running.
    /// </summary>
    private bool _busy;

    public BuildingArticleEditorWindow(
        LocalizationService localization,
        RootGateway gateway,
        root.User_Connection connection,
        root.Managed_Object building,
        string suggestedName = "")
    {
        _localization = localization;
        _gateway = gateway;
        _connection = connection;
        _building = building;
        _suggestedName = suggestedName;

        InitializeComponent();

        ExtendsContentIntoTitleBar = true;
        SetTitleBar(AppTitleBar.DragRegion);
        AppTitleBar.LanguageChanged += AppTitleBar_LanguageChanged;
        var iconPath = Path.Combine(AppContext.BaseDirectory, "Assets", "AppIcon.ico");
        if (File.Exists(iconPath))
            AppWindow.SetIcon(iconPath);
        AppWindow.Resize(new Windows.Graphics.SizeInt32(720, 540));

        PurchasePriceBox.Value = 0;
        // Preselects the fourth tax item declared in the XAML. SaveAsync parses that item's Tag as
        // the tax percentage.
        TaxBox.SelectedIndex = 3;
        NameBox.Text = _suggestedName;
        // Sets the headers and title before the window is shown, rather than waiting for the load.
        ApplyLanguage();

        // Defers the database read until the root element has loaded, so the read can end by
        // focusing NameBox.
        WindowRoot.Loaded += async (_, _) => await LoadAsync();
        // Detaches the handler when the window closes, so the title bar stops calling into a
        // closed window.
        Closed += (_, _) => AppTitleBar.LanguageChanged -= AppTitleBar_LanguageChanged;
    }

    /// <summary>
    /// Stays 0 unless the insert and the read-back both succeed. The caller can read it after the
    /// window closes to tell a save from a cancel.
    /// </summary>
    public int SavedArticleId { get; private set; }
    public JObject? SavedArticle { get; private set; }

    private async Task LoadAsync()
    {
        SetBusy(true);
        try
        {
            await _gateway.EnsureFundCacheAsync(_connection);
            // Fetches only this object's articles, filtered by its ID.
            var rows = await _gateway.ReadRowsAsync(
                _connection,
                "managed_object_articles",
                $"object_id={_building.ID}",
                "id",
                "");
            _articles = rows.ToList();
            StatusText.Text = T(
                "F3 во полето Шифра внесува следна слободна шифра.",
                "F3 in the Code field inserts the next available code.");
        }
        catch (Exception ex)
        {
            // After a failure _articles stays empty. Saving is still allowed, but the duplicate
            // checks then compare against nothing.
            StatusText.Text = ex.Message;
        }
        finally
        {
            SetBusy(false);
            // Runs in finally, so NameBox gets focus whether or not the load failed.
            NameBox.Focus(FocusState.Programmatic);
            NameBox.SelectAll();
        }
    }

    private async Task SaveAsync()
    {
        if (_busy) return;
        var name = NameBox.Text.Trim();
        var code = CodeBox.Text.Trim();
        var barcode = BarcodeBox.Text.Trim();

        if (string.IsNullOrWhiteSpace(name))
        {
            StatusText.Text = T("Внесете назив на артикл.", "Enter an article name.");
            FocusAndSelect(NameBox);
            return;
        }

        // Checks only the rows loaded when the window opened. The comparison ignores case under
        // the current culture, so "a12" matches an existing "A12". A blank code skips the check.
        if (!string.IsNullOrWhiteSpace(code) &&
            _articles.Any(row => Text(row, "code")
                .Equals(code, StringComparison.CurrentCultureIgnoreCase)))
        {
            StatusText.Text = T("Шифрата веќе постои.", "The code already exists.");
            FocusAndSelect(CodeBox);
            return;
        }

        if (!string.IsNullOrWhiteSpace(barcode) &&
            _articles.Any(row => Text(row, "barcode")
                .Equals(barcode, StringComparison.CurrentCultureIgnoreCase)))
        {
            StatusText.Text = T("Баркодот веќе постои.", "The barcode already exists.");
            FocusAndSelect(BarcodeBox);
            return;
        }

        // Reads the selected item's Tag with the invariant culture. A Tag of "18" gives 18m, and
        // no selection or an unparsable Tag gives 0.
        var taxText = (TaxBox.SelectedItem as ComboBoxItem)?.Tag?.ToString();
        var taxPercent = decimal.TryParse(
            taxText,
            NumberStyles.Number,
            CultureInfo.InvariantCulture,
            out var parsedTax)
            ? parsedTax
            : 0m;
        // An empty NumberBox reports NaN, which is stored as a price of 0.
        var price = double.IsNaN(PurchasePriceBox.Value)
            ? 0m
            : (decimal)PurchasePriceBox.Value;

        SetBusy(true);
        try
        {
            var insert = await _gateway.InsertAsync(
                _connection,
                "managed_object_articles",
                new Dictionary<string, object?>
                {
                    ["object_id"] = _building.ID,
                    ["code"] = NullIfBlank(code),
                    ["supplier_code"] = NullIfBlank(SupplierCodeBox.Text),
                    ["name"] = name,
                    ["barcode"] = NullIfBlank(barcode),
                    ["unit"] = NullIfBlank(UnitBox.Text),
                    ["purchase_price"] = price,
                    ["tax_percent"] = taxPercent,
                    ["status"] = "active",
                    ["created_user_id"] = _connection.User.ID,
                    ["created_time"] = DateTime.Now,
                    ["updated_user_id"] = _connection.User.ID,
                    ["updated_time"] = DateTime.Now
                });

            // A null or non-positive id counts as failure. The throw sends control to the catch
            // below, which shows the message.
            SavedArticleId = insert.Last_Insert_ID ?? 0;
            if (SavedArticleId <= 0)
                throw new InvalidOperationException(T(
                    "Базата не го потврди новиот артикл.",
                    "The database did not confirm the new article."));

            // Reads the inserted row back, so callers get the values as the database stored them.
            var rows = await _gateway.ReadRowsAsync(
                _connection,
                "managed_object_articles",
                $"id={SavedArticleId}",
                "",
                "1");
            SavedArticle = rows.FirstOrDefault();
            if (SavedArticle is null)
                throw new InvalidOperationException(T(
                    "Новиот артикл не може да се прочита по внесувањето.",
                    "The new article could not be read after it was created."));

            // Reached only after both the insert and the read-back succeed. Every failure keeps
            // the window open with the message shown.
            Close();
        }
        catch (Exception ex)
        {
            StatusText.Text = ex.Message;
            // Clears both results so a caller never sees a partly saved article.
            SavedArticleId = 0;
            SavedArticle = null;
        }
        finally
        {
            SetBusy(false);
        }
    }

    private void SetNextCode()
    {
        // Treats each code that isn't an integer as 0. For codes "5", "A7" and "12" the values are
        // 5, 0 and 12, so the maximum is 12 and the result is 13. With no articles, DefaultIfEmpty
        // gives 0 and the result is 1.
        var next = _articles
            .Select(row => int.TryParse(
                Text(row, "code"),
                NumberStyles.Integer,
                CultureInfo.InvariantCulture,
                out var code) ? code : 0)
            .DefaultIfEmpty(0)
            .Max() + 1;

        // Selects the inserted code so the user can type over it at once.
        CodeBox.Text = next.ToString(CultureInfo.InvariantCulture);
        CodeBox.SelectAll();
    }

    private void ApplyLanguage()
    {
        WindowRoot.FlowDirection = _localization.IsRightToLeft
            ? FlowDirection.RightToLeft
            : FlowDirection.LeftToRight;
        Title = T("Нов артикл", "New article");
        AppTitleBar.Title = Title;
        AppTitleBar.Subtitle = _building.Name;
        AppTitleBar.SetLanguage(_localization.CurrentLanguage);
        // Shows "Operator" in the current language when the user has no Type.
        AppTitleBar.SetLoggedUser(
            _connection.User,
            _connection.User.Display_Name,
            string.IsNullOrWhiteSpace(_connection.User.Type) ? T("Оператор", "Operator") : _connection.User.Type);
        NameBox.Header = T("Назив", "Name");
        CodeBox.Header = T("Шифра (F3)", "Code (F3)");
        SupplierCodeBox.Header = T("Добавувачка шифра", "Supplier code");
        UnitBox.Header = T("Единица", "Unit");
        BarcodeBox.Header = T("Баркод", "Barcode");
        PurchasePriceBox.Header = T("Набавна цена со ДДВ", "Purchase price incl. VAT");
        TaxBox.Header = T("ДДВ %", "VAT %");
        SaveButton.Content = T("Зачувај", "Save");
        CancelButton.Content = T("Откажи", "Cancel");
    }

    private void SetBusy(bool value)
    {
        _busy = value;
        // Each chained assignment gives every control in the chain the same enabled state.
        SaveButton.IsEnabled = CancelButton.IsEnabled = !value;
        NameBox.IsEnabled = CodeBox.IsEnabled = SupplierCodeBox.IsEnabled =
            UnitBox.IsEnabled = BarcodeBox.IsEnabled = !value;
        PurchasePriceBox.IsEnabled = TaxBox.IsEnabled = !value;
    }

    private void InputControl_KeyDown(object sender, KeyRoutedEventArgs e)
    {
        // F3 counts only in CodeBox and is marked handled there. In other fields it falls through
        // and is ignored.
        if (sender == CodeBox && e.Key == VirtualKey.F3)
        {
            e.Handled = true;
            SetNextCode();
            return;
        }

        if (e.Key != VirtualKey.Enter) return;

        e.Handled = true;
        // This order sets the Enter navigation. Enter in TaxBox, the last control, saves. A sender
        // not in the list gives -1, so the key is swallowed and nothing else happens.
        var controls = new Control[] { NameBox, CodeBox, SupplierCodeBox, UnitBox, BarcodeBox, PurchasePriceBox, TaxBox };
        var index = Array.IndexOf(controls, sender);
        if (index >= 0 && index < controls.Length - 1)
            FocusAndSelect(controls[index + 1]);
        else if (index == controls.Length - 1)
            _ = SaveAsync();
    }

    private void WindowRoot_KeyDown(object sender, KeyRoutedEventArgs e)
    {
        // Closes without saving, so SavedArticleId stays 0 and SavedArticle stays null.
        if (e.Key != VirtualKey.Escape) return;
        e.Handled = true;
        Close();
    }

    private async void SaveButton_Click(object sender, RoutedEventArgs e) => await SaveAsync();

    private void CancelButton_Click(object sender, RoutedEventArgs e) => Close();

    private void AppTitleBar_LanguageChanged(object? sender, LanguageX language)
    {
        // Stores the new language before ApplyLanguage re-reads every label through T.
        _localization.SetLanguage(language);
        ApplyLanguage();
    }

    private static void FocusAndSelect(Control control)
    {
        control.Focus(FocusState.Programmatic);
        // Only text boxes have text to select. The NumberBox and ComboBox just get focus.
        if (control is TextBox textBox)
            textBox.SelectAll();
    }

    /// <summary>
    /// Turns blank input into null, so the column is written as NULL rather than an empty string.
    /// Other input is trimmed.
    /// </summary>
    private static object? NullIfBlank(string? value) =>
        string.IsNullOrWhiteSpace(value) ? null : value.Trim();

    /// <summary>
    /// Hands both texts to the localization service, which returns the one for the current
    /// language.
    /// </summary>
    private string T(string mk, string en) => _localization.Translate(mk, en);

    /// <summary>
    /// Returns an empty string when the row or the field is null, so the comparisons and parsing
    /// never see null.
    /// </summary>
    private static string Text(JObject? row, string name) => row?.Value<string>(name) ?? string.Empty;
}
