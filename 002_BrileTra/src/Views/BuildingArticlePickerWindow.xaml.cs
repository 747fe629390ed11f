/*
 * Lets the user pick one active article of a managed object and hands the choice back through
 * SelectedArticle and SelectionCommitted. LoadAsync reads the rows through the gateway into
 * _articles, and ApplyFilter projects the matching ones into _visibleRows, which the list
 * displays. The _busy flag, set by SetBusy, blocks overlapping loads, filtering during a load and
 * opening the editor. While the new-article editor is open this window is hidden, and when the
 * editor closes the list reloads and tries to select the saved article.
 */
using Microsoft.UI.Windowing;
using Microsoft.UI.Xaml;
using Microsoft.UI.Xaml.Controls;
using Microsoft.UI.Xaml.Input;
using Newtonsoft.Json.Linq;
using System.Collections.ObjectModel;
using Windows.Graphics;
using Windows.System;
using BrileTra.Controls;
using BrileTra.Infrastructure;
using BrileTra.Services;
using root;

namespace BrileTra.Views;

public sealed partial class BuildingArticlePickerWindow : Window
{
  private readonly ObservableCollection<BuildingArticleRow> _visibleRows = [];
  private readonly LocalizationService _localization;
  private readonly RootGateway _gateway;
  private readonly User_Connection _connection;
  private readonly Managed_Object _building;
  private readonly int _initialArticleId;
  private readonly string _initialSearch;
  /// <summary>
  /// Holds the full result of the last successful load, so typing in the search box filters in
  /// memory and never queries again.
  /// </summary>
  private List<JObject> _articles = [];
  /// <summary>
  /// Not null only while an editor is open, so a second request brings that editor forward instead
  /// of opening another.
  /// </summary>
  private BuildingArticleEditorWindow? _editorWindow;
  private bool _busy;

  public BuildingArticlePickerWindow(LocalizationService localization, RootGateway gateway,
    User_Connection connection, Managed_Object building, int initialArticleId, string initialSearch = "")
  {
    _localization = localization;
    _gateway = gateway;
    _connection = connection;
    _building = building;
    _initialArticleId = initialArticleId;
    _initialSearch = initialSearch;
    InitializeComponent();
    ExtendsContentIntoTitleBar = true;
    SetTitleBar(AppTitleBar.DragRegion);
    AppTitleBar.LanguageChanged += AppTitleBar_LanguageChanged;
    var iconPath = Path.Combine(AppContext.BaseDirectory, "Assets", "AppIcon.ico");
    if (File.Exists(iconPath)) AppWindow.SetIcon(iconPath);
    AppWindow.Resize(new SizeInt32(1240, 720));
    ArticlesList.ItemsSource = _visibleRows;
    SearchBox.Text = _initialSearch;
    ApplyLanguage();
    // The first load runs once the root element has loaded, and it preselects _initialArticleId if
    // that id is among the rows.
    WindowRoot.Loaded += async (_, _) => await LoadAsync(_initialArticleId);
    // Removes the title bar subscription when the window closes, so the handler no longer runs for
    // this window.
    Closed += (_, _) => AppTitleBar.LanguageChanged -= AppTitleBar_LanguageChanged;
  }

  /// <summary>
  /// The caller reads these after the window closes; SelectionCommitted stays false when the window
  /// is closed with Cancel or Escape.
  /// </summary>
  public BuildingArticleRow? SelectedArticle { get; private set; }
  public bool SelectionCommitted { get; private set; }

  private async Task LoadAsync(int articleIdToSelect = 0)
  {
    // A load that is already running makes further F5, refresh or editor-close requests return at
    // once.
    if (_busy) return;
    SetBusy(true);
    try
    {
      await _gateway.EnsureFundCacheAsync(_connection);
      var rows = await _gateway.ReadRowsAsync(_connection, "managed_object_articles",
        $"object_id={_building.ID} and status='active'", "name,id");
      _articles = rows.ToList();
      ApplyFilter(articleIdToSelect);
      StatusText.Text = F("Артикли: {0}", "Articles: {0}", _articles.Count);
    }
    catch (Exception ex)
    {
      // On failure only the message is shown, and _articles keeps the rows from the previous load.
      StatusText.Text = ex.Message;
    }
    finally
    {
      SetBusy(false);
      // In every case, focus returns to the search box with its text selected, so the next
      // keystroke replaces the filter.
      SearchBox.Focus(FocusState.Programmatic);
      SearchBox.SelectAll();
    }
  }

  private void ApplyFilter(int articleIdToSelect = 0)
  {
    var filter = SearchBox.Text.Trim();
    var rows = string.IsNullOrWhiteSpace(filter)
      ? _articles
      : _articles.Where(row => Matches(row, filter)).ToList();
    _visibleRows.Clear();
    foreach (var row in rows) _visibleRows.Add(ToPreview(row));
    EmptyText.Visibility = _visibleRows.Count == 0 ? Visibility.Visible : Visibility.Collapsed;
    // ApplyFilter runs inside LoadAsync while _busy is still true, so this disables the button
    // there; SetBusy(false) then re-enables it if rows exist.
    SelectButton.IsEnabled = !_busy && _visibleRows.Count > 0;
    // With visible ids [5, 9, 12], asking for 9 gives index 1; asking for 7 makes FindIndex return
    // -1, and Math.Max below turns that into 0, the first row.
    var index = articleIdToSelect > 0 ? _visibleRows.ToList().FindIndex(row => row.Id == articleIdToSelect) : 0;
    ArticlesList.SelectedIndex = _visibleRows.Count == 0 ? -1 : Math.Max(0, index);
    if (ArticlesList.SelectedItem is not null) ArticlesList.ScrollIntoView(ArticlesList.SelectedItem);
  }

  private static bool Matches(JObject row, string filter)
  {
    // A numeric filter also matches the id exactly, so "12" finds id 12 as well as any code, name
    // or barcode containing "12".
    if (int.TryParse(filter, out var id) && Integer(row, "id") == id) return true;
    return new[] { "code", "supplier_code", "name", "barcode", "unit" }
      .Any(field => Text(row, field).Contains(filter, StringComparison.CurrentCultureIgnoreCase));
  }

  /// <summary>
  /// Missing fields become 0 or an empty string through the helpers at the end of the class.
  /// </summary>
  private static BuildingArticleRow ToPreview(JObject row) => new(Integer(row, "id"), Text(row, "code"),
    Text(row, "supplier_code"), Text(row, "name"), Text(row, "barcode"), Text(row, "unit"),
    Decimal(row, "purchase_price"), Decimal(row, "tax_percent"));

  private void CommitSelection()
  {
    // Does nothing when no row is selected, so Enter on an empty list leaves the window open.
    if (ArticlesList.SelectedItem is not BuildingArticleRow article) return;
    SelectedArticle = article;
    SelectionCommitted = true;
    Close();
  }

  private void OpenNewArticle()
  {
    if (_busy) return;
    if (_editorWindow is not null)
    {
      _editorWindow.Activate();
      return;
    }
    // The editor gets its own LocalizationService instance, which starts in this window's current
    // language.
    var editorLocalization = new LocalizationService();
    editorLocalization.SetLanguage(_localization.CurrentLanguage);
    _editorWindow = new BuildingArticleEditorWindow(editorLocalization, _gateway, _connection, _building,
      SearchBox.Text.Trim());
    _editorWindow.Closed += EditorWindow_Closed;
    // The picker is hidden while the editor is open, and the current search text is passed to the
    // editor.
    AppWindow.Hide();
    _editorWindow.Activate();
  }

  private async void EditorWindow_Closed(object sender, WindowEventArgs args)
  {
    if (_editorWindow is null) return;
    // The saved id is read before the field is cleared, because the reload below uses it to select
    // the new article.
    var savedId = _editorWindow.SavedArticleId;
    _editorWindow.Closed -= EditorWindow_Closed;
    _editorWindow = null;
    AppWindow.Show();
    Activate();
    // Clears the filter so the reloaded list is not narrowed, and the saved article can be found
    // among the visible rows.
    SearchBox.Text = string.Empty;
    await LoadAsync(savedId);
  }

  private void ApplyLanguage()
  {
    WindowRoot.FlowDirection = _localization.IsRightToLeft ? FlowDirection.RightToLeft : FlowDirection.LeftToRight;
    Title = T("Селекција на артикл", "Article selection");
    AppTitleBar.Title = Title;
    AppTitleBar.Subtitle = _building.Name;
    AppTitleBar.SetLanguage(_localization.CurrentLanguage);
    AppTitleBar.SetLoggedUser(_connection.User, _connection.User.Display_Name,
      string.IsNullOrWhiteSpace(_connection.User.Type) ? T("Оператор", "Operator") : _connection.User.Type);
    SearchHeaderText.Text = T("Пребарувај артикли", "Search articles");
    NewArticleButton.Content = T("Нов артикл (Insert)", "New article (Insert)");
    IdHeaderText.Text = "ID";
    CodeHeaderText.Text = T("Шифра", "Code");
    NameHeaderText.Text = T("Артикл", "Article");
    BarcodeHeaderText.Text = T("Баркод", "Barcode");
    UnitHeaderText.Text = T("Единица", "Unit");
    PriceHeaderText.Text = T("Набавна со ДДВ", "Purchase incl. VAT");
    TaxHeaderText.Text = T("ДДВ %", "VAT %");
    EmptyText.Text = T("Нема артикли што одговараат на пребарувањето.", "No articles match the search.");
    SelectButton.Content = T("Избери (Enter)", "Select (Enter)");
    CancelButton.Content = T("Откажи", "Cancel");
    ToolTipService.SetToolTip(RefreshButton, T("Освежи (F5)", "Refresh (F5)"));
  }

  private void MoveSelection(int offset)
  {
    if (_visibleRows.Count == 0) return;
    // The selection stays within the list: Up on the first row stays on row 0, and Down on the
    // last row stays on the last row.
    ArticlesList.SelectedIndex = Math.Clamp(ArticlesList.SelectedIndex + offset, 0, _visibleRows.Count - 1);
    ArticlesList.ScrollIntoView(ArticlesList.SelectedItem);
  }

  private void SetBusy(bool value)
  {
    _busy = value;
    BusyRing.IsActive = value;
    BusyRing.Visibility = value ? Visibility.Visible : Visibility.Collapsed;
    // One chained assignment enables or disables all three controls together.
    SearchBox.IsEnabled = ArticlesList.IsEnabled = RefreshButton.IsEnabled = !value;
    NewArticleButton.IsEnabled = !value;
    SelectButton.IsEnabled = !value && _visibleRows.Count > 0;
  }

  private void SearchBox_TextChanged(object sender, TextChangedEventArgs e)
  {
    // Skipped while busy because LoadAsync applies the filter itself when the rows arrive.
    if (!_busy) ApplyFilter();
  }

  private void SearchBox_KeyDown(object sender, KeyRoutedEventArgs e)
  {
    switch (e.Key)
    {
      case VirtualKey.Enter:
        e.Handled = true;
        CommitSelection();
        break;
      case VirtualKey.Down:
        e.Handled = true;
        MoveSelection(1);
        break;
      case VirtualKey.Up:
        e.Handled = true;
        MoveSelection(-1);
        break;
      case VirtualKey.Insert:
        e.Handled = true;
        OpenNewArticle();
        break;
      case VirtualKey.F5:
        e.Handled = true;
        // Started without awaiting; the _busy guard keeps repeated presses from running loads at
        // the same time.
        _ = LoadAsync();
        break;
      case VirtualKey.Escape:
        e.Handled = true;
        // Escape works in two steps: the first press clears a non-empty filter, and a press on an
        // empty box closes the window.
        if (string.IsNullOrWhiteSpace(SearchBox.Text)) Close();
        else SearchBox.Text = string.Empty;
        break;
    }
  }

  private void ArticlesList_KeyDown(object sender, KeyRoutedEventArgs e)
  {
    if (e.Key == VirtualKey.Enter)
    {
      e.Handled = true;
      CommitSelection();
    }
    else if (e.Key == VirtualKey.Escape)
    {
      e.Handled = true;
      // Marking Escape handled here returns focus to the search box, so the window-level Escape
      // handler is not reached and the window does not close.
      SearchBox.Focus(FocusState.Programmatic);
    }
    else if (e.Key == VirtualKey.Insert)
    {
      e.Handled = true;
      OpenNewArticle();
    }
  }

  private void WindowRoot_KeyDown(object sender, KeyRoutedEventArgs e)
  {
    if (e.Key == VirtualKey.F5)
    {
      e.Handled = true;
      _ = LoadAsync();
    }
    else if (e.Key == VirtualKey.Escape)
    {
      e.Handled = true;
      Close();
    }
  }

  private void ArticlesList_DoubleTapped(object sender, DoubleTappedRoutedEventArgs e) => CommitSelection();
  private void SelectButton_Click(object sender, RoutedEventArgs e) => CommitSelection();
  private void CancelButton_Click(object sender, RoutedEventArgs e) => Close();
  private void NewArticleButton_Click(object sender, RoutedEventArgs e) => OpenNewArticle();
  private async void RefreshButton_Click(object sender, RoutedEventArgs e) => await LoadAsync();

  private void AppTitleBar_LanguageChanged(object? sender, TranslateX.LanguageX language)
  {
    _localization.SetLanguage(language);
    ApplyLanguage();
  }

  private string T(string mk, string en) => _localization.Translate(mk, en);
  private string F(string mk, string en, params object[] args) => _localization.Format(mk, en, args);
  /// <summary>
  /// These helpers accept a null row or a missing field and return 0, 0m or an empty string instead
  /// of throwing.
  /// </summary>
  private static int Integer(JObject? row, string name) => row?.Value<int?>(name) ?? 0;
  private static decimal Decimal(JObject? row, string name) => row?.Value<decimal?>(name) ?? 0m;
  private static string Text(JObject? row, string name) => row?.Value<string>(name) ?? string.Empty;
}
