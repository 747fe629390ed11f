/*
 * Handles entry and editing of one building's material receipt: a supplier, a document date, a due
 * date and a list of article lines, which are then written through the gateway as a header row
 * plus item rows. The constructor sets up the window, and the root's Loaded event starts
 * LoadAsync, which caches active suppliers and articles and, when a source document is given,
 * loads its header and its non-archived items. Typing in ItemNameBox restarts a 250 ms debounce
 * timer that filters the cached articles inline, and Enter moves from quantity to price to VAT and
 * then adds the line. Supplier, article and new-article windows hide this one while they are open
 * and report back through their Closed handlers. RegisterAsync validates the same conditions that
 * the requirements panel shows, inserts the items under a batch key, then updates the header, and
 * on failure tries to undo what it wrote.
 */
using BrileTra.Controls;
using BrileTra.Services;
using Microsoft.UI.Dispatching;
using Microsoft.UI.Windowing;
using Microsoft.UI.Xaml;
using Microsoft.UI.Xaml.Controls;
using Microsoft.UI.Xaml.Input;
using Microsoft.UI.Xaml.Media;
using Newtonsoft.Json.Linq;
using Root.WinUI.Controls;
using System.Collections.ObjectModel;
using System.Globalization;
using System.IO;
using Windows.System;
using DispatcherQueueTimer = Microsoft.UI.Dispatching.DispatcherQueueTimer;
using DispatcherQueuePriority = Microsoft.UI.Dispatching.DispatcherQueuePriority;


namespace BrileTra.Views
{
    public sealed partial class BuildingMaterialDocumentWindow : Window
    {
        private readonly LocalizationService _localization;
        private readonly Infrastructure.RootGateway _gateway;
        private readonly root.User_Connection _connection;
        private readonly root.Managed_Object _building;
        /// <summary>
        /// Null means a new document; non-null switches the window to edit mode, which changes the
        /// title and button text, keeps the stored document number, and makes RegisterAsync update
        /// this row instead of inserting one.
        /// </summary>
        private readonly JObject? _sourceDocument;
        /// <summary>
        /// Bound to ItemsList; the header totals and the requirements panel are recomputed from
        /// these rows after every change.
        /// </summary>
        private readonly ObservableCollection<MaterialEntryRow> _items = new();
        /// <summary>
        /// Debounces the inline article search. Text changes start it, and the tick, Enter, losing
        /// focus and closing the window stop it, so the search runs only after typing pauses.
        /// </summary>
        private readonly DispatcherQueueTimer _articleSearchTimer;
        /// <summary>
        /// Active suppliers of this building, read in LoadAsync and read again whenever the
        /// supplier picker closes; a supplier id counts as selected only if it appears here.
        /// </summary>
        private List<JObject> _suppliers = new();
        /// <summary>
        /// Active articles of this building, used for inline search and exact-match resolution; the
        /// article editor's saved row replaces any cached row with the same id.
        /// </summary>
        private List<JObject> _articles = new();
        /// <summary>
        /// The edited document's item rows as loaded. RegisterAsync archives them after the new
        /// batch is in, and its rollback sets them back to unarchived.
        /// </summary>
        private List<JObject> _sourceItems = new();
        /// <summary>
        /// Zero when no supplier is chosen; LoadSourceAsync and a committed supplier picker set it.
        /// </summary>
        private int _selectedSupplierId;
        /// <summary>
        /// Zero means the typed text is not yet resolved to an article; any user edit of
        /// ItemNameBox resets it to zero.
        /// </summary>
        private int _selectedArticleId;
        private string _selectedArticleUnit = string.Empty;
        private string _currency = "MKD";
        /// <summary>
        /// Minus one while a new line is being entered; otherwise the _items index that
        /// AddOrUpdateItem overwrites. Registration is refused while it is zero or more.
        /// </summary>
        private int _editingIndex = -1;
        /// <summary>
        /// True only while SetArticleText assigns the box text, so ItemNameBox_TextChanged does not
        /// treat the assignment as typing and clear the selected article.
        /// </summary>
        private bool _settingArticleText;
        /// <summary>
        /// True while LoadAsync or RegisterAsync is running; the load, register and child-window
        /// methods check it before starting.
        /// </summary>
        private bool _busy;
        /// <summary>
        /// Non-null only while the picker window is open; opening it again activates the existing
        /// window instead of creating another one.
        /// </summary>
        private BuildingSupplierPickerWindow? _supplierPickerWindow;
        private BuildingArticlePickerWindow? _articlePickerWindow;
        private BuildingArticleEditorWindow? _articleEditorWindow;

        public BuildingMaterialDocumentWindow(
            LocalizationService localization,
            Infrastructure.RootGateway gateway,
            root.User_Connection connection,
            root.Managed_Object building,
            JObject? sourceDocument = null)
        {
            _localization = localization;
            _gateway = gateway;
            _connection = connection;
            _building = building;
            _sourceDocument = sourceDocument;
            InitializeComponent();
            // Content is drawn into the title bar area, and the custom title bar's drag region
            // serves as the area that moves the window.
            ExtendsContentIntoTitleBar = true;
            SetTitleBar(AppTitleBar.DragRegion);
            AppTitleBar.LanguageChanged += AppTitleBar_LanguageChanged;
            // The icon is set only when the .ico file exists in the Assets folder next to the
            // executable; otherwise the default icon stays.
            var iconPath = Path.Combine(AppContext.BaseDirectory, "Assets", "AppIcon.ico");
            if (File.Exists(iconPath))
            {
                AppWindow.SetIcon(iconPath);
            }

            // Sets the window size first; when the presenter is an OverlappedPresenter the window
            // is then maximized, and the size applies once it is restored.
            AppWindow.Resize(new Windows.Graphics.SizeInt32(1480, 880));
            if (AppWindow.Presenter is OverlappedPresenter presenter)
            {
                presenter.Maximize();
            }
            // The timer comes from this window's DispatcherQueue, so its Tick handler runs on the
            // UI thread and can touch controls directly.
            _articleSearchTimer = DispatcherQueue.CreateTimer();
            _articleSearchTimer.Interval = TimeSpan.FromMilliseconds(250);
            _articleSearchTimer.Tick += ArticleSearchTimer_Tick;
            ItemsList.ItemsSource = _items;
            // Both dates start as the current date; in edit mode LoadSourceAsync overwrites them
            // with the stored values.
            TitleDocumentDateBox.SelectedDate = DateTimeOffset.Now;
            TitleDueDateBox.SelectedDate = DateTimeOffset.Now;
            QuantityBox.Value = 1;
            TaxBox.Value = 0;
            // Runs before any data is loaded, so the requirements panel first shows supplier and
            // items as unmet.
            ApplyLanguage();
            // Loading waits until the visual root has loaded, so LoadAsync's status text and focus
            // calls act on controls that already exist.
            WindowRoot.Loaded += async (_, _) => await LoadAsync();
            // Detaches the timer and the title bar language handler when the window closes, so
            // neither calls back into a closed window.
            Closed += (_, _) =>
            {
                _articleSearchTimer.Stop();
                _articleSearchTimer.Tick -= ArticleSearchTimer_Tick;
                AppTitleBar.LanguageChanged -= AppTitleBar_LanguageChanged;
            };
        }

        /// <summary>
        /// Raised once a save has fully succeeded, just before the window closes itself.
        /// </summary>
        public event EventHandler? Registered;

        /// <summary>
        /// Loads the data the window needs: fund cache first, then active suppliers and articles
        /// for the building, then the edited document if there is one. Any exception is shown in
        /// the title bar subtitle. The finally block re-enables the controls and focuses the
        /// article box even after a failure.
        /// </summary>
        private async Task LoadAsync()
        {
            if (_busy) return;
            SetBusy(true);
            try
            {
                await _gateway.EnsureFundCacheAsync(_connection);
                var suppliers = await _gateway.ReadRowsAsync(_connection, "managed_object_suppliers",
                    $"object_id={_building.ID} and status='active'", "name,id");
                _suppliers = suppliers.ToList();
                var articles = await _gateway.ReadRowsAsync(_connection, "managed_object_articles",
                    $"object_id={_building.ID} and status='active'", "name,id");
                _articles = articles.ToList();
                // Only edit mode reads a stored document; a new document keeps the defaults set in
                // the constructor.
                if (_sourceDocument is not null)
                {
                    await LoadSourceAsync();
                }
                // Runs after the suppliers are cached, so an id taken from the source document can
                // be shown by name.
                UpdateSupplierCaption();
                SetStatus(T("Подготвено за внес на артикли.", "Ready for article entry."));
            }
            catch (Exception ex)
            {
                SetStatus(ex.Message);
            }
            finally
            {
                SetBusy(false);
                ItemNameBox.Focus(FocusState.Programmatic);
            }
        }

        /// <summary>
        /// Copies the edited document's header into the window and its item rows into _items.
        /// Missing fields fall back through the helper methods: supplier 0, both dates today,
        /// currency MKD.
        /// </summary>
        private async Task LoadSourceAsync()
        {
            _selectedSupplierId = Integer(_sourceDocument, "supplier_id");
            TitleDocumentDateBox.SelectedDate = new DateTimeOffset(Date(_sourceDocument, "document_date"));
            TitleDueDateBox.SelectedDate = new DateTimeOffset(DateOrToday(_sourceDocument, "due_date"));
            _currency = Currency(_sourceDocument);
            // coalesce(archived,0)=0 treats a null archived flag as not archived, so rows that
            // never had the flag set are still loaded.
            var rows = await _gateway.ReadRowsAsync(_connection, "managed_object_incoming_document_items",
                $"document_id={Integer(_sourceDocument, "id")} and coalesce(archived,0)=0", "id");
            // The JObjects are kept so RegisterAsync can later archive and restore these exact
            // rows by id.
            _sourceItems = rows.ToList();
            foreach (var row in _sourceItems)
            {
                _items.Add(new MaterialEntryRow(
                    Integer(row, "article_id"),
                    Text(row, "name"),
                    Decimal(row, "quantity"),
                    Text(row, "unit"),
                    Decimal(row, "unit_price"),
                    Decimal(row, "tax_percent")));
            }
            UpdateTotals();
        }

        /// <summary>
        /// Sets every caption from a Macedonian/English pair through T. Because it runs again on
        /// each language change, it ends by refreshing the supplier caption, date language, totals
        /// and requirements panel, whose texts also depend on the language.
        /// </summary>
        private void ApplyLanguage()
        {
            WindowRoot.FlowDirection = _localization.IsRightToLeft ? FlowDirection.RightToLeft : FlowDirection.LeftToRight;
            // The title and the F9 button text both depend on whether a source document was passed
            // in.
            Title = _sourceDocument is null
                ? T("Нов материјален документ", "New material document")
                : T("Измени материјален документ", "Edit material document");
            AppTitleBar.Title = Title;
            AppTitleBar.Subtitle = _building.Name;
            AppTitleBar.SetLanguage(_localization.CurrentLanguage);
            // When the user's Type is blank, the localized word for operator is shown instead.
            AppTitleBar.SetLoggedUser(_connection.User, _connection.User.Display_Name,
                string.IsNullOrWhiteSpace(_connection.User.Type) ? T("Оператор", "Operator") : _connection.User.Type);
            LegalBasisText.Text = T(
                "Материјалниот документ ги чува добавувачот, датумите и деталните артикли како проверлива сметководствена исправа за зградата согласно член 19 став (1) точка 7, член 32 и член 53 од Законот за домување.",
                "The material document preserves the supplier, dates and detailed articles as verifiable accounting evidence for the building under Housing Law Art. 19(1)(7), Arts. 32 and 53.");
            TitleAddArticleText.Text = T("Нов артикл", "New article");
            TitleChangeSupplierText.Text = T("Промени клиент", "Change client");
            TitleDocumentDateLabel.Text = T("Датум", "Date");
            TitleDueDateLabel.Text = T("Доспева", "Due");
            TitleBaseLabel.Text = T("Основа", "Base");
            TitleTaxLabel.Text = T("ДДВ", "VAT");
            TitleTotalLabel.Text = T("Вкупно", "Total");
            ItemNameBox.Header = T("Пребарување и избор на артикл", "Search and select article");
            ItemNameBox.PlaceholderText = T("Пишувајте за пребарување, празно место за цела листа", "Type to search, press Space for the full list");
            QuantityBox.Header = T("Количина", "Quantity");
            GrossPriceBox.Header = T("Набавна со ДДВ", "Purchase incl. VAT");
            TaxBox.Header = T("ДДВ %", "VAT %");
            ItemHeaderText.Text = T("Артикл", "Article");
            QuantityHeaderText.Text = T("Кол.", "Qty");
            BaseHeaderText.Text = T("Основа", "Base");
            TaxHeaderText.Text = T("ДДВ %", "VAT %");
            TaxAmountHeaderText.Text = T("ДДВ", "VAT");
            TotalHeaderText.Text = T("Вкупно", "Total");
            SearchCodeHeader.Text = T("Шифра", "Code");
            SearchArticleHeader.Text = T("Артикл", "Article");
            SearchBarcodeHeader.Text = T("Баркод", "Barcode");
            SearchPriceHeader.Text = T("Набавна", "Purchase");
            SearchTaxHeader.Text = T("ДДВ %", "VAT %");
            RegisterButton.Content = _sourceDocument is null
                ? T("Регистрирај прием (F9)", "Register receipt (F9)")
                : T("Зачувај документ (F9)", "Save document (F9)");
            // These refreshes rebuild the texts that depend on state, such as the supplier prompt
            // and the summary line, in the new language.
            UpdateSupplierCaption();
            UpdateDateValues();
            UpdateTotals();
            UpdateRegistrationConditions();
        }

        /// <summary>
        /// Called when Enter is pressed in TaxBox. It builds one line from the entry fields and
        /// either replaces the line being edited or appends a new one. If no article id is selected
        /// yet, it first tries to match the typed text exactly. It then requires a quantity above
        /// zero and a price of zero or more. The 0 to 100 VAT range is checked only by the
        /// requirements panel and at registration.
        /// </summary>
        private void AddOrUpdateItem()
        {
            if (_selectedArticleId <= 0 && !TryResolveTypedArticle())
            {
                SetStatus(T("Нема точен артикл за внесениот текст. Изберете го од листата со Enter.", "No exact article matches the entered text. Select it from the list with Enter."));
                ItemNameBox.Focus(FocusState.Programmatic);
                ItemNameBox.SelectAll();
                return;
            }
            // NumberBox reports NaN when it is empty, so NaN is rejected together with values that
            // are out of range.
            if (double.IsNaN(QuantityBox.Value) || QuantityBox.Value <= 0)
            {
                SetStatus(T("Количината мора да биде поголема од нула.", "Quantity must be greater than zero."));
                return;
            }
            if (double.IsNaN(GrossPriceBox.Value) || GrossPriceBox.Value < 0)
            {
                SetStatus(T("Внесете валидна набавна цена.", "Enter a valid purchase price."));
                return;
            }
            // The name comes from the trimmed box text and the unit from the resolved article. An
            // empty VAT box counts as 0 percent.
            var row = new MaterialEntryRow(
                _selectedArticleId,
                ItemNameBox.Text.Trim(),
                (decimal)QuantityBox.Value,
                _selectedArticleUnit,
                (decimal)GrossPriceBox.Value,
                double.IsNaN(TaxBox.Value) ? 0 : (decimal)TaxBox.Value);
            // The index is checked against the current count, so a stale index does not throw; the
            // line is then appended instead.
            if (_editingIndex >= 0 && _editingIndex < _items.Count)
            {
                _items[_editingIndex] = row;
            }
            else
            {
                _items.Add(row);
            }
            // Clears the entry fields and the editing index, which is the only way to end edit
            // mode on a line.
            ResetEntry();
            UpdateTotals();
            SetStatus(T("Артиклот е додаден.", "Article added."));
        }

        /// <summary>
        /// Runs on double-tap. It copies the selected line into the entry fields and remembers its
        /// index, so the next AddOrUpdateItem overwrites that line. SetArticleText keeps the
        /// article id that was just restored from being cleared by the text change.
        /// </summary>
        private void LoadSelectedItem()
        {
            if (ItemsList.SelectedIndex < 0 || ItemsList.SelectedIndex >= _items.Count) return;
            _editingIndex = ItemsList.SelectedIndex;
            var row = _items[_editingIndex];
            _selectedArticleId = row.ArticleId;
            _selectedArticleUnit = row.Unit;
            SetArticleText(row.Name);
            QuantityBox.Value = (double)row.Quantity;
            GrossPriceBox.Value = (double)row.GrossUnitPrice;
            TaxBox.Value = (double)row.TaxPercent;
            ItemNameBox.Focus(FocusState.Programmatic);
            ItemNameBox.SelectAll();
        }

        /// <summary>
        /// Puts the entry fields back to their starting values (quantity 1, price 0, VAT 0), clears
        /// the list selection and the inline results, and focuses the article box for the next
        /// line.
        /// </summary>
        private void ResetEntry()
        {
            _editingIndex = -1;
            _selectedArticleId = 0;
            _selectedArticleUnit = string.Empty;
            SetArticleText(string.Empty);
            QuantityBox.Value = 1;
            GrossPriceBox.Value = 0;
            TaxBox.Value = 0;
            ItemsList.SelectedIndex = -1;
            HideArticleSearchResults();
            UpdateRegistrationConditions();
            ItemNameBox.Focus(FocusState.Programmatic);
        }

        /// <summary>
        /// Sums the per-row base, tax and gross totals that MaterialEntryRow provides. The sums are
        /// shown with two decimals in the current culture; for example 1234.5 shows as 1,234.50
        /// under en-US.
        /// </summary>
        private void UpdateTotals()
        {
            var bases = _items.Sum(row => row.BaseTotal);
            var taxes = _items.Sum(row => row.TaxTotal);
            var total = _items.Sum(row => row.GrossTotal);
            TitleBaseValue.Text = bases.ToString("N2", CultureInfo.CurrentCulture);
            TitleTaxValue.Text = taxes.ToString("N2", CultureInfo.CurrentCulture);
            TitleTotalValue.Text = total.ToString("N2", CultureInfo.CurrentCulture);
            UpdateRegistrationConditions();
        }

        /// <summary>
        /// Validates first, showing one dialog for the first check that fails in the listed order,
        /// and writes nothing until every check passes. It then inserts all new items, and only
        /// after that updates an edited document's header and archives its old items. The catch
        /// block undoes what it can and reports the original error.
        /// </summary>
        private async Task RegisterAsync()
        {
            if (_busy)
            {
                await ShowNotificationAsync(T("Операцијата е во тек. Почекајте да заврши.", "The operation is in progress. Wait for it to finish."));
                return;
            }
            // The selected id must still be in the cached active supplier list; an id that is not
            // in the list counts as no supplier.
            if (_suppliers.FirstOrDefault(row => Integer(row, "id") == _selectedSupplierId) is null)
            {
                await ShowNotificationAsync(T(
                    "Не е избран добавувач. Изберете добавувач пред регистрацијата.",
                    "No supplier is selected. Select a supplier before registration."));
                return;
            }
            if (_items.Count == 0)
            {
                await ShowNotificationAsync(T(
                    "Документот нема ставки. Додајте најмалку еден артикл пред регистрацијата.",
                    "The document has no items. Add at least one article before registration."));
                return;
            }
            if (!TitleDocumentDateBox.HasSelectedDate)
            {
                await ShowNotificationAsync(T("Не е внесен датум на документот.", "The document date is missing."));
                return;
            }
            if (!TitleDueDateBox.HasSelectedDate)
            {
                await ShowNotificationAsync(T("Не е внесен датум на доспевање.", "The due date is missing."));
                return;
            }
            // Only the date parts are compared, so a due date on the same day as the document date
            // passes.
            if (TitleDueDateBox.SelectedDate.Date < TitleDocumentDateBox.SelectedDate.Date)
            {
                await ShowNotificationAsync(T(
                    "Датумот на доспевање не може да биде пред датумот на документот.",
                    "The due date cannot be before the document date."));
                return;
            }
            if (_items.Any(row => row.ArticleId <= 0))
            {
                await ShowNotificationAsync(T("Една или повеќе ставки немаат избран артикл.", "One or more items do not have a selected article."));
                return;
            }
            if (_items.Any(row => row.Quantity <= 0))
            {
                await ShowNotificationAsync(T(
                    "Количината на секоја ставка мора да биде поголема од нула.",
                    "The quantity of every item must be greater than zero."));
                return;
            }
            if (_items.Any(row => row.GrossUnitPrice < 0))
            {
                await ShowNotificationAsync(T(
                    "Една или повеќе ставки имаат невалидна набавна цена.",
                    "One or more items have an invalid purchase price."));
                return;
            }
            if (_items.Any(row => row.TaxPercent < 0 || row.TaxPercent > 100))
            {
                await ShowNotificationAsync(T(
                    "ДДВ на секоја ставка мора да биде меѓу 0 и 100 проценти.",
                    "VAT for every item must be between 0 and 100 percent."));
                return;
            }
            // Text left in the article box, or a line still open for editing, blocks registration
            // so an unfinished line is not silently dropped.
            if (!string.IsNullOrWhiteSpace(ItemNameBox.Text) || _editingIndex >= 0)
            {
                await ShowNotificationAsync(T(
                    "Има незавршена ставка во полињата за внес. Додајте ја ставката во табелата или исчистете ги полињата.",
                    "There is an unfinished item in the entry fields. Add the item to the table or clear the fields."));
                return;
            }
            SetBusy(true);
            // The registration key lets the new header be found again after the insert. The batch
            // key tags only the item rows from this attempt, so the rollback can archive exactly
            // those rows. The "N" format gives 32 hex digits with no hyphens.
            var registrationKey = Guid.NewGuid().ToString("N");
            var batchKey = Guid.NewGuid().ToString("N");
            // Zero for a new document, because Integer returns 0 for a null row; it is set after
            // the header insert is read back.
            var documentId = Integer(_sourceDocument, "id");
            var createdNew = false;
            // Set just before an edited document's header is updated, so the rollback knows the
            // header and old items may need to be put back.
            var headerChanged = false;
            try
            {
                // A new document takes the next value of a counter whose name ends with the
                // document date's year, so numbering runs per year. An edited document keeps its
                // stored number.
                var documentNumber = _sourceDocument is null
                    ? (await _gateway.GetNextNumberAsync(_connection,
                        $"managed_object_incomings_{TitleDocumentDateBox.SelectedDate.Year}")).ToString(CultureInfo.InvariantCulture)
                    : Text(_sourceDocument, "document_number");
                // One set of values serves both the insert and the update. The totals are summed
                // from the rows at save time, not taken from the header labels.
                var values = new Dictionary<string, object?>
                {
                    ["object_id"] = _building.ID,
                    ["supplier_id"] = _selectedSupplierId,
                    ["document_kind"] = "material",
                    ["document_number"] = documentNumber,
                    ["document_date"] = TitleDocumentDateBox.SelectedDate.Date,
                    ["due_date"] = TitleDueDateBox.SelectedDate.Date,
                    ["total_amount"] = _items.Sum(row => row.GrossTotal),
                    ["tax_amount"] = _items.Sum(row => row.TaxTotal),
                    ["currency"] = _currency,
                    ["payment_status"] = "unpaid",
                    ["status"] = "active",
                    ["registration_key"] = registrationKey,
                    ["updated_user_id"] = _connection.User.ID,
                    ["updated_time"] = DateTime.Now
                };
                // Only a new document gets its creator fields set and a header inserted;
                // createdNew is set right after the insert so the rollback knows a header row now
                // exists.
                if (_sourceDocument is null)
                {
                    values["created_user_id"] = _connection.User.ID;
                    values["created_time"] = DateTime.Now;
                    await _gateway.InsertAsync(_connection, "managed_object_incoming_documents", values);
                    createdNew = true;
                    // The insert does not return the new id here, so the row is read back by its
                    // registration key, with a limit of one. A missing row throws, which sends
                    // control into the rollback.
                    var created = (await _gateway.ReadRowsAsync(_connection, "managed_object_incoming_documents",
                        $"registration_key='{registrationKey}'", limit: "1")).FirstOrDefault()
                        ?? throw new InvalidOperationException(T("Документот не може да се прочита по регистрацијата.", "The document could not be read after registration."));
                    documentId = Integer(created, "id");
                }
                // Each line is inserted as its own row with the batch key and the document id
                // found above; standard_item_id is stored as null for every line.
                foreach (var row in _items)
                {
                    await _gateway.InsertAsync(_connection, "managed_object_incoming_document_items", new Dictionary<string, object?>
                    {
                        ["document_id"] = documentId,
                        ["object_id"] = _building.ID,
                        ["article_id"] = row.ArticleId,
                        ["standard_item_id"] = null,
                        ["name"] = row.Name,
                        ["quantity"] = row.Quantity,
                        ["unit"] = row.Unit,
                        ["unit_price"] = row.GrossUnitPrice,
                        ["tax_percent"] = row.TaxPercent,
                        ["entry_batch_key"] = batchKey,
                        ["created_user_id"] = _connection.User.ID,
                        ["created_time"] = DateTime.Now,
                        ["updated_user_id"] = _connection.User.ID,
                        ["updated_time"] = DateTime.Now
                    });
                }
                // When editing, the header is updated and the old items are archived only after
                // all new items are in. A failure in this block archives the new batch and puts the
                // header fields and old items back as they were loaded.
                if (_sourceDocument is not null)
                {
                    // An edited document keeps its stored payment status.
                    values.Remove("payment_status");
                    headerChanged = true;
                    await _gateway.UpdateAsync(_connection, "managed_object_incoming_documents", documentId, values);
                    // Each old item is archived by id after the header update, so the document
                    // keeps only the newly inserted batch as its active items.
                    foreach (var old in _sourceItems)
                    {
                        await _gateway.UpdateAsync(_connection, "managed_object_incoming_document_items", Integer(old, "id"),
                            new Dictionary<string, object?>
                            {
                                ["archived"] = 1,
                                ["archived_user_id"] = _connection.User.ID,
                                ["archived_time"] = DateTime.Now
                            });
                    }
                }
                // These run only after every write has succeeded; Close is called last, after
                // Registered has been raised.
                SetStatus(T("Материјалниот прием е успешно регистриран.", "The material receipt was registered successfully."));
                Registered?.Invoke(this, EventArgs.Empty);
                Close();
            }
            catch (Exception ex)
            {
                try
                {
                    // With no document id there are no items to find. Otherwise only this
                    // attempt's rows, found by batch key and still unarchived, are archived.
                    var insertedRows = documentId <= 0
                        ? []
                        : (await _gateway.ReadRowsAsync(_connection, "managed_object_incoming_document_items",
                            $"document_id={documentId} and entry_batch_key='{batchKey}' and coalesce(archived,0)=0")).ToList();
                    foreach (var row in insertedRows)
                    {
                        await _gateway.UpdateAsync(_connection, "managed_object_incoming_document_items", Integer(row, "id"),
                            new Dictionary<string, object?>
                            {
                                ["archived"] = 1,
                                ["archived_user_id"] = _connection.User.ID,
                                ["archived_time"] = DateTime.Now
                            });
                    }
                    // Set only in edit mode just before the header update. The old items are made
                    // active again, and supplier, dates, totals and currency are written back from
                    // the loaded document; these six header fields are the only ones restored.
                    if (headerChanged)
                    {
                        foreach (var old in _sourceItems)
                        {
                            await _gateway.UpdateAsync(_connection, "managed_object_incoming_document_items", Integer(old, "id"),
                                new Dictionary<string, object?>
                                {
                                    ["archived"] = 0,
                                    ["archived_user_id"] = null,
                                    ["archived_time"] = null
                                });
                        }
                        await _gateway.UpdateAsync(_connection, "managed_object_incoming_documents", documentId,
                            new Dictionary<string, object?>
                            {
                                ["supplier_id"] = Integer(_sourceDocument, "supplier_id"),
                                ["document_date"] = Date(_sourceDocument, "document_date"),
                                ["due_date"] = DateOrToday(_sourceDocument, "due_date"),
                                ["total_amount"] = Decimal(_sourceDocument, "total_amount"),
                                ["tax_amount"] = Decimal(_sourceDocument, "tax_amount"),
                                ["currency"] = Currency(_sourceDocument)
                            });
                    }
                    // A header created in this attempt is marked archived instead of deleted,
                    // together with who archived it and when.
                    if (createdNew && documentId > 0)
                    {
                        await _gateway.UpdateAsync(_connection, "managed_object_incoming_documents", documentId,
                            new Dictionary<string, object?>
                            {
                                ["status"] = "archived",
                                ["archived_user_id"] = _connection.User.ID,
                                ["archived_time"] = DateTime.Now
                            });
                    }
                }
                catch
                {
                    // The original registration error is the one that must be shown to the user.
                }
                // Shown after the rollback attempt, whether or not the rollback itself succeeded.
                await ShowNotificationAsync(T("Регистрацијата не успеа: ", "Registration failed: ") + ex.Message);
            }
            finally
            {
                // Runs on success as well, after Close has been called.
                SetBusy(false);
            }
        }

        /// <summary>
        /// Opens the supplier picker, or activates it if it is already open. The picker gets a
        /// separate LocalizationService set to the current language and the current supplier id.
        /// This window is hidden until the picker's Closed handler shows it again.
        /// </summary>
        private void OpenSupplierPicker()
        {
            if (_busy) return;
            if (_supplierPickerWindow is not null)
            {
                _supplierPickerWindow.Activate();
                return;
            }
            var childLocalization = new LocalizationService();
            childLocalization.SetLanguage(_localization.CurrentLanguage);
            _supplierPickerWindow = new BuildingSupplierPickerWindow(childLocalization, _gateway, _connection, _building, _selectedSupplierId);
            _supplierPickerWindow.Closed += SupplierPickerWindow_Closed;
            AppWindow.Hide();
            _supplierPickerWindow.Activate();
        }

        /// <summary>
        /// Reads the picker's result before dropping the reference, and takes the new supplier id
        /// only if the selection was committed. The supplier list is read again either way, and a
        /// failure there is shown in the status text only. The window is then shown and activated
        /// again.
        /// </summary>
        private async void SupplierPickerWindow_Closed(object sender, WindowEventArgs args)
        {
            if (_supplierPickerWindow is null) return;
            var committed = _supplierPickerWindow.SelectionCommitted;
            var selectedSupplierId = _supplierPickerWindow.SelectedSupplierId;
            _supplierPickerWindow.Closed -= SupplierPickerWindow_Closed;
            _supplierPickerWindow = null;
            if (committed)
            {
                _selectedSupplierId = selectedSupplierId;
            }
            try
            {
                var suppliers = await _gateway.ReadRowsAsync(_connection, "managed_object_suppliers",
                    $"object_id={_building.ID} and status='active'", "name,id");
                _suppliers = suppliers.ToList();
            }
            catch (Exception ex)
            {
                SetStatus(ex.Message);
            }
            UpdateSupplierCaption();
            AppWindow.Show();
            Activate();
            if (committed) ItemNameBox.Focus(FocusState.Programmatic);
        }

        /// <summary>
        /// Shows "id - name" for a supplier found in the cache, for example "12 - Alpha" for id 12,
        /// and a prompt otherwise. It also refreshes the supplier requirement.
        /// </summary>
        private void UpdateSupplierCaption()
        {
            var row = _suppliers.FirstOrDefault(item => Integer(item, "id") == _selectedSupplierId);
            TitleSupplierValue.Text = row is null
                ? T("Избери добавувач", "Select supplier")
                : $"{Integer(row, "id")} - {Text(row, "name")}";
            UpdateRegistrationConditions();
        }

        /// <summary>
        /// Opens the article picker with the current article id and the trimmed typed text. The
        /// single-instance and hide-while-open handling is the same as for the supplier picker.
        /// </summary>
        private void OpenArticlePicker()
        {
            if (_busy) return;
            if (_articlePickerWindow is not null)
            {
                _articlePickerWindow.Activate();
                return;
            }
            var childLocalization = new LocalizationService();
            childLocalization.SetLanguage(_localization.CurrentLanguage);
            _articlePickerWindow = new BuildingArticlePickerWindow(
                childLocalization, _gateway, _connection, _building, _selectedArticleId, ItemNameBox.Text.Trim());
            _articlePickerWindow.Closed += ArticlePickerWindow_Closed;
            AppWindow.Hide();
            _articlePickerWindow.Activate();
        }

        /// <summary>
        /// Applies the picked article only if the selection was committed and an article was
        /// returned. Focus goes to quantity after a commit and back to the article box after a
        /// cancel.
        /// </summary>
        private void ArticlePickerWindow_Closed(object sender, WindowEventArgs args)
        {
            if (_articlePickerWindow is null) return;
            var committed = _articlePickerWindow.SelectionCommitted;
            var selected = _articlePickerWindow.SelectedArticle;
            _articlePickerWindow.Closed -= ArticlePickerWindow_Closed;
            _articlePickerWindow = null;
            if (committed && selected is not null)
            {
                ApplyArticle(selected);
            }
            AppWindow.Show();
            Activate();
            if (committed) FocusAndSelect(QuantityBox);
            else ItemNameBox.Focus(FocusState.Programmatic);
        }

        /// <summary>
        /// Opens the article editor with an empty string argument; its saved article, if any, comes
        /// back in ArticleEditorWindow_Closed.
        /// </summary>
        private void OpenNewArticle()
        {
            if (_busy) return;
            if (_articleEditorWindow is not null)
            {
                _articleEditorWindow.Activate();
                return;
            }
            var childLocalization = new LocalizationService();
            childLocalization.SetLanguage(_localization.CurrentLanguage);
            _articleEditorWindow = new BuildingArticleEditorWindow(
                childLocalization, _gateway, _connection, _building, string.Empty);
            _articleEditorWindow.Closed += ArticleEditorWindow_Closed;
            AppWindow.Hide();
            _articleEditorWindow.Activate();
        }

        /// <summary>
        /// A saved article replaces any cached row with the same id before it is added, so the
        /// cache never holds two rows for one id. The article is then applied as the current
        /// selection.
        /// </summary>
        private void ArticleEditorWindow_Closed(object sender, WindowEventArgs args)
        {
            if (_articleEditorWindow is null) return;
            var article = _articleEditorWindow.SavedArticle;
            _articleEditorWindow.Closed -= ArticleEditorWindow_Closed;
            _articleEditorWindow = null;
            if (article is not null)
            {
                _articles.RemoveAll(row => Integer(row, "id") == Integer(article, "id"));
                _articles.Add(article);
                ApplyArticle(ToArticleRow(article));
            }
            AppWindow.Show();
            Activate();
            if (article is not null) FocusAndSelect(QuantityBox);
            else ItemNameBox.Focus(FocusState.Programmatic);
        }

        /// <summary>
        /// Selects the article for the entry line. It fills price and VAT from the article's
        /// purchase price and VAT percent, overwriting whatever was typed in those boxes.
        /// </summary>
        private void ApplyArticle(BuildingArticleRow article)
        {
            _selectedArticleId = article.Id;
            _selectedArticleUnit = article.Unit;
            SetArticleText(article.Name);
            GrossPriceBox.Value = (double)article.PurchasePrice;
            TaxBox.Value = (double)article.TaxPercent;
            HideArticleSearchResults();
            UpdateRegistrationConditions();
            SetStatus(T("Артиклот е избран.", "The article was selected."));
        }

        /// <summary>
        /// Resolves typed text to an article when it matches exactly one cached article by name,
        /// code or barcode, ignoring case. Take(2) is enough to tell one match from several; for
        /// example two articles both named "cement" give two matches and return false. Unlike
        /// ApplyArticle it leaves price and VAT as typed.
        /// </summary>
        private bool TryResolveTypedArticle()
        {
            var query = ItemNameBox.Text.Trim();
            if (string.IsNullOrWhiteSpace(query)) return false;
            var exact = _articles
                .Where(row => Text(row, "name").Equals(query, StringComparison.CurrentCultureIgnoreCase)
                    || Text(row, "code").Equals(query, StringComparison.CurrentCultureIgnoreCase)
                    || Text(row, "barcode").Equals(query, StringComparison.CurrentCultureIgnoreCase))
                .Take(2)
                .ToList();
            if (exact.Count != 1) return false;
            var article = ToArticleRow(exact[0]);
            _selectedArticleId = article.Id;
            _selectedArticleUnit = article.Unit;
            SetArticleText(article.Name);
            return true;
        }

        /// <summary>
        /// Maps a cached article JObject to the row type used by the result list and ApplyArticle;
        /// missing fields become 0 or an empty string.
        /// </summary>
        private static BuildingArticleRow ToArticleRow(JObject article)
        {
            return new BuildingArticleRow(
                Integer(article, "id"),
                Text(article, "code"),
                Text(article, "supplier_code"),
                Text(article, "name"),
                Text(article, "barcode"),
                Text(article, "unit"),
                Decimal(article, "purchase_price"),
                Decimal(article, "tax_percent"));
        }

        /// <summary>
        /// Turns off the register button, title bar buttons, article box and item list while work
        /// runs; the quantity, price and VAT boxes are not touched.
        /// </summary>
        private void SetBusy(bool value)
        {
            _busy = value;
            RegisterButton.IsEnabled = !value;
            TitleAddArticleButton.IsEnabled = !value;
            TitleChangeSupplierButton.IsEnabled = !value;
            ItemNameBox.IsEnabled = !value;
            ItemsList.IsEnabled = !value;
        }

        /// <summary>
        /// Enter moves through the entry line in order: article box opens the picker, quantity goes
        /// to price, price goes to VAT, and VAT adds the line. Enter is marked handled before the
        /// control is chosen.
        /// </summary>
        private void EntryControl_KeyDown(object sender, KeyRoutedEventArgs e)
        {
            if (e.Key != VirtualKey.Enter) return;
            e.Handled = true;
            if (sender == ItemNameBox) OpenArticlePicker();
            else if (sender == QuantityBox) FocusAndSelect(GrossPriceBox);
            else if (sender == GrossPriceBox) FocusAndSelect(TaxBox);
            else if (sender == TaxBox) AddOrUpdateItem();
        }

        /// <summary>
        /// F9 starts registration without awaiting it (RegisterAsync checks _busy), and F5 opens
        /// the supplier picker.
        /// </summary>
        private void WindowRoot_KeyDown(object sender, KeyRoutedEventArgs e)
        {
            if (e.Key == VirtualKey.F9)
            {
                e.Handled = true;
                _ = RegisterAsync();
            }
            else if (e.Key == VirtualKey.F5)
            {
                e.Handled = true;
                OpenSupplierPicker();
            }
        }

        private void ItemsList_DoubleTapped(object sender, DoubleTappedRoutedEventArgs e) => LoadSelectedItem();

        /// <summary>
        /// The focus call is queued at low priority, so it runs after the work already waiting on
        /// the dispatcher.
        /// </summary>
        private void ItemNameBox_Loaded(object sender, RoutedEventArgs e)
        {
            DispatcherQueue.TryEnqueue(DispatcherQueuePriority.Low, () =>
                ItemNameBox.Focus(FocusState.Keyboard));
        }

        /// <summary>
        /// Any typing by the user drops the resolved article, because the text may no longer match
        /// it. Stop followed by Start restarts the 250 ms interval, so the search runs 250 ms after
        /// the last keystroke. An empty or unfocused box hides the results instead.
        /// </summary>
        private void ItemNameBox_TextChanged(object sender, TextChangedEventArgs e)
        {
            if (_settingArticleText) return;
            _selectedArticleId = 0;
            _selectedArticleUnit = string.Empty;
            _articleSearchTimer.Stop();
            UpdateRegistrationConditions();
            if (ItemNameBox.Text.Length == 0 || ItemNameBox.FocusState == FocusState.Unfocused)
            {
                HideArticleSearchResults();
                return;
            }
            _articleSearchTimer.Start();
        }

        /// <summary>
        /// The check is queued until focus has settled. If focus moved into the results list, for
        /// example on a click on a result, the list stays open so the click can be handled;
        /// otherwise it is hidden.
        /// </summary>
        private void ItemNameBox_LostFocus(object sender, RoutedEventArgs e)
        {
            _articleSearchTimer.Stop();
            DispatcherQueue.TryEnqueue(DispatcherQueuePriority.Low, () =>
            {
                var root = WindowRoot.XamlRoot;
                if (root is null) return;
                var focusedElement = FocusManager.GetFocusedElement(root) as DependencyObject;
                if (!IsWithin(focusedElement, ArticleSearchResultsList))
                {
                    HideArticleSearchResults();
                }
            });
        }

        /// <summary>
        /// Stopping in the tick makes the timer fire once for each restart.
        /// </summary>
        private void ArticleSearchTimer_Tick(DispatcherQueueTimer sender, object args)
        {
            sender.Stop();
            ApplyArticleSearch();
        }

        /// <summary>
        /// Down shows the results if they are hidden, which selects the first row, and then moves
        /// the selection down one row. Enter stops any pending search, builds results if they are
        /// hidden, and accepts the selected row. Escape is marked handled only when it actually
        /// closes the results. Insert opens the new-article editor.
        /// </summary>
        private void ItemNameBox_KeyDown(object sender, KeyRoutedEventArgs e)
        {
            switch (e.Key)
            {
                case VirtualKey.Down:
                    e.Handled = true;
                    if (ArticleSearchResultsPanel.Visibility != Visibility.Visible) ApplyArticleSearch();
                    MoveArticleSearchSelection(1);
                    break;
                case VirtualKey.Up:
                    e.Handled = true;
                    MoveArticleSearchSelection(-1);
                    break;
                case VirtualKey.Enter:
                    e.Handled = true;
                    _articleSearchTimer.Stop();
                    // An empty box has nothing to search inline; Enter then opens the article
                    // picker window with the whole list (EntryControl_KeyDown's ItemNameBox case).
                    if (ItemNameBox.Text.Length == 0) { OpenArticlePicker(); break; }
                    if (ArticleSearchResultsPanel.Visibility != Visibility.Visible) ApplyArticleSearch();
                    AcceptSelectedArticle();
                    break;
                case VirtualKey.Escape:
                    if (ArticleSearchResultsPanel.Visibility == Visibility.Visible)
                    {
                        e.Handled = true;
                        HideArticleSearchResults();
                    }
                    break;
                case VirtualKey.Insert:
                    e.Handled = true;
                    OpenNewArticle();
                    break;
            }
        }

        /// <summary>
        /// Filters the cached articles into the inline result list. Text made only of spaces has
        /// length above zero but trims to empty, so it lists every article by name; this is how
        /// pressing Space shows the full list. Other text matches by substring on name, barcode,
        /// supplier code or code. Exact code or barcode matches sort first, because true sorts
        /// after false and the order is descending, then rows sort by name, and at most 50 rows are
        /// shown.
        /// </summary>
        private void ApplyArticleSearch()
        {
            var enteredText = ItemNameBox.Text;
            if (enteredText.Length == 0 || ItemNameBox.FocusState == FocusState.Unfocused)
            {
                HideArticleSearchResults();
                return;
            }
            var search = enteredText.Trim();
            var matches = (search.Length == 0
                ? _articles.OrderBy(article => Text(article, "name"))
                : _articles
                    .Where(article => Contains(Text(article, "name"), search)
                        || Contains(Text(article, "barcode"), search)
                        || Contains(Text(article, "supplier_code"), search)
                        || Contains(Text(article, "code"), search))
                    .OrderByDescending(article => Text(article, "code").Equals(search, StringComparison.CurrentCultureIgnoreCase)
                        || Text(article, "barcode").Equals(search, StringComparison.CurrentCultureIgnoreCase))
                    .ThenBy(article => Text(article, "name")))
                .Take(50)
                .Select(ToArticleRow)
                .ToList();
            ArticleSearchResultsList.ItemsSource = matches;
            // The first result is preselected, so Enter accepts it without any arrow key; no
            // results hides the panel.
            ArticleSearchResultsList.SelectedIndex = matches.Count > 0 ? 0 : -1;
            ArticleSearchResultsPanel.Visibility = matches.Count > 0 ? Visibility.Visible : Visibility.Collapsed;
        }

        /// <summary>
        /// Moves the selection by the given step and keeps it in range. With 5 rows, index 4 plus 1
        /// stays 4, and index -1 minus 1 becomes 0.
        /// </summary>
        private void MoveArticleSearchSelection(int direction)
        {
            var count = ArticleSearchResultsList.Items.Count;
            if (count == 0) return;
            ArticleSearchResultsList.SelectedIndex = Math.Clamp(ArticleSearchResultsList.SelectedIndex + direction, 0, count - 1);
            ArticleSearchResultsList.ScrollIntoView(ArticleSearchResultsList.SelectedItem);
        }

        private void ArticleSearchResultsList_ItemClick(object sender, ItemClickEventArgs e)
        {
            if (e.ClickedItem is BuildingArticleRow article) AcceptArticle(article);
        }

        /// <summary>
        /// Uses the selected result, or the first result when none is selected; nothing happens
        /// when the list is empty.
        /// </summary>
        private void AcceptSelectedArticle()
        {
            var article = ArticleSearchResultsList.SelectedItem as BuildingArticleRow
                ?? ArticleSearchResultsList.Items.OfType<BuildingArticleRow>().FirstOrDefault();
            if (article is not null) AcceptArticle(article);
        }

        /// <summary>
        /// Applies the article and moves focus to quantity so the line can be finished with Enter.
        /// </summary>
        private void AcceptArticle(BuildingArticleRow article)
        {
            ApplyArticle(article);
            FocusAndSelect(QuantityBox);
        }

        /// <summary>
        /// Clearing ItemsSource and the selection stops AcceptSelectedArticle from picking up stale
        /// results later.
        /// </summary>
        private void HideArticleSearchResults()
        {
            ArticleSearchResultsPanel.Visibility = Visibility.Collapsed;
            ArticleSearchResultsList.ItemsSource = null;
            ArticleSearchResultsList.SelectedIndex = -1;
        }

        /// <summary>
        /// Blank fields never match, so an article without a barcode is not returned for every
        /// search.
        /// </summary>
        private static bool Contains(string value, string search)
            => !string.IsNullOrWhiteSpace(value) && value.Contains(search, StringComparison.CurrentCultureIgnoreCase);

        /// <summary>
        /// Walks up the visual tree from element and reports whether ancestor is on that path; a
        /// null element returns false.
        /// </summary>
        private static bool IsWithin(DependencyObject? element, DependencyObject ancestor)
        {
            while (element is not null)
            {
                if (ReferenceEquals(element, ancestor)) return true;
                element = VisualTreeHelper.GetParent(element);
            }
            return false;
        }

        private async void RegisterButton_Click(object sender, RoutedEventArgs e) => await RegisterAsync();

        /// <summary>
        /// A date change reapplies the date language and refreshes the due-date requirement.
        /// </summary>
        private void TitleDateButton_SelectedDateChanged(object? sender, EventArgs eventArgs) => UpdateDateValues();

        private void SupplierCondition_Tapped(object sender, TappedRoutedEventArgs e)
        {
            e.Handled = true;
            OpenSupplierPicker();
        }

        /// <summary>
        /// Tapping the date requirement focuses the date box and opens its flyout, if it has one.
        /// </summary>
        private void DocumentDateCondition_Tapped(object sender, TappedRoutedEventArgs e)
        {
            e.Handled = true;
            TitleDocumentDateBox.Focus(FocusState.Programmatic);
            TitleDocumentDateBox.Flyout?.ShowAt(TitleDocumentDateBox);
        }

        private void TitleAddArticleButton_Click(object sender, RoutedEventArgs e) => OpenNewArticle();

        private void TitleChangeSupplierButton_Click(object sender, RoutedEventArgs e) => OpenSupplierPicker();

        /// <summary>
        /// Switches this window's localization to the title bar's chosen language and reapplies
        /// every caption.
        /// </summary>
        private void AppTitleBar_LanguageChanged(object sender, TranslateX.LanguageX language)
        {
            _localization.SetLanguage(language);
            ApplyLanguage();
        }

        /// <summary>
        /// Both date boxes use the server language code; this also refreshes the requirements panel
        /// after a date change.
        /// </summary>
        private void UpdateDateValues()
        {
            TitleDocumentDateBox.LanguageCode = _localization.ServerLanguageCode;
            TitleDueDateBox.LanguageCode = _localization.ServerLanguageCode;
            UpdateRegistrationConditions();
        }

        /// <summary>
        /// Status appears in the title bar subtitle as "building • message"; a blank message shows
        /// just the building name.
        /// </summary>
        private void SetStatus(string value)
        {
            AppTitleBar.Subtitle = string.IsNullOrWhiteSpace(value)
                ? _building.Name
                : $"{_building.Name} • {value}";
        }

        /// <summary>
        /// The requirements panel is refreshed first, so it matches the dialog. Without a XamlRoot
        /// there is nowhere to show the dialog, so the method returns without showing anything.
        /// </summary>
        private async Task ShowNotificationAsync(string message)
        {
            UpdateRegistrationConditions();
            if (WindowRoot.XamlRoot is null) return;
            var dialog = new ContentDialog
            {
                XamlRoot = WindowRoot.XamlRoot,
                Title = T("Потребна е проверка", "Check required"),
                Content = message,
                CloseButtonText = T("Во ред", "OK"),
                DefaultButton = ContentDialogButton.Close
            };
            await dialog.ShowAsync();
        }

        /// <summary>
        /// Recomputes the six requirement flags and their labels, using the same checks that
        /// RegisterAsync applies one at a time. It returns early when RegistrationConditionsTitle
        /// is null.
        /// </summary>
        private void UpdateRegistrationConditions()
        {
            if (RegistrationConditionsTitle is null) return;
            RegistrationConditionsTitle.Text = T("Услови за регистрација", "Registration requirements");
            RegistrationConditionsSubtitle.Text = T(
                "Документот може да се регистрира кога сите услови се исполнети.",
                "The document can be registered when every requirement is met.");

            var hasSupplier = _suppliers.Any(row => Integer(row, "id") == _selectedSupplierId);
            var hasDocumentDate = TitleDocumentDateBox.HasSelectedDate;
            // A due date counts as valid only when both dates are set and the due date is not
            // before the document date.
            var hasValidDueDate = TitleDueDateBox.HasSelectedDate && hasDocumentDate
                && TitleDueDateBox.SelectedDate.Date >= TitleDocumentDateBox.SelectedDate.Date;
            var hasItems = _items.Count > 0;
            // False for an empty list, so an empty document fails both the items and the
            // line-values requirements.
            var lineValuesAreValid = hasItems && _items.All(row =>
                row.ArticleId > 0 && row.Quantity > 0 && row.GrossUnitPrice >= 0
                && row.TaxPercent >= 0 && row.TaxPercent <= 100);
            var noPendingItem = string.IsNullOrWhiteSpace(ItemNameBox.Text) && _editingIndex < 0;

            SupplierConditionText.Text = T("Избран е добавувач", "A supplier is selected");
            DocumentDateConditionText.Text = T("Внесен е датум на документот", "The document date is entered");
            DueDateConditionText.Text = T(
                "Доспевањето е на или по датумот",
                "The due date is on or after the document date");
            ItemsConditionText.Text = T("Додаден е најмалку еден артикл", "At least one article is added");
            ItemValuesConditionText.Text = T(
                "Ставките имаат валидни количини, цени и ДДВ",
                "Items have valid quantities, prices and VAT");
            TotalsConditionText.Text = T(
                "Нема незавршена ставка во полињата за внес",
                "There is no unfinished item in the entry fields");

            SetRegistrationCondition(SupplierConditionIcon, hasSupplier);
            SetRegistrationCondition(DocumentDateConditionIcon, hasDocumentDate);
            SetRegistrationCondition(DueDateConditionIcon, hasValidDueDate);
            SetRegistrationCondition(ItemsConditionIcon, hasItems);
            SetRegistrationCondition(ItemValuesConditionIcon, lineValuesAreValid);
            SetRegistrationCondition(TotalsConditionIcon, noPendingItem);

            // The summary turns to the success brush only when all six flags hold.
            var isReady = hasSupplier && hasDocumentDate && hasValidDueDate && hasItems
                && lineValuesAreValid && noPendingItem;
            RegistrationConditionSummary.Text = isReady
                ? T("Подготвено за регистрација.", "Ready for registration.")
                : T("Исполнете ги означените услови пред регистрацијата.", "Complete the marked requirements before registration.");
            RegistrationConditionSummary.Foreground = ThemePalette.Brush(WindowRoot, isReady ? "VelriMexSuccessBrush" : "VelriMexErrorBrush");
        }

        /// <summary>
        /// Sets one glyph and the success brush when the condition holds, and another glyph with
        /// the error brush when it does not.
        /// </summary>
        private void SetRegistrationCondition(FontIcon icon, bool satisfied)
        {
            icon.Glyph = satisfied ? "\uE73E" : "\uE711";
            icon.Foreground = ThemePalette.Brush(WindowRoot, satisfied ? "VelriMexSuccessBrush" : "VelriMexErrorBrush");
        }

        /// <summary>
        /// The flag is set around the assignment so the text-change handler leaves the selected
        /// article id and unit untouched.
        /// </summary>
        private void SetArticleText(string value)
        {
            _settingArticleText = true;
            ItemNameBox.Text = value;
            _settingArticleText = false;
        }

        /// <summary>
        /// NumberBox is not a TextBox, so quantity, price and VAT are only focused, while a TextBox
        /// also gets its text selected.
        /// </summary>
        private static void FocusAndSelect(Control control)
        {
            control.Focus(FocusState.Programmatic);
            if (control is TextBox textBox) textBox.SelectAll();
        }

        private string T(string mk, string en) => _localization.Translate(mk, en);
        /// <summary>
        /// A null row, a missing field or a null value gives 0; Decimal, Text and the date helpers
        /// below follow the same rule with 0, an empty string and today's date.
        /// </summary>
        private static int Integer(JObject? row, string name) => row?.Value<int?>(name) ?? 0;
        private static decimal Decimal(JObject? row, string name) => row?.Value<decimal?>(name) ?? 0;
        private static string Text(JObject? row, string name) => row?.Value<string>(name) ?? string.Empty;
        private static DateTime Date(JObject? row, string name) => row?.Value<DateTime?>(name) ?? DateTime.Today;
        private static DateTime DateOrToday(JObject? row, string name) => row?.Value<DateTime?>(name) ?? DateTime.Today;

        /// <summary>
        /// Blank currency becomes MKD; any other value is upper-cased, so "eur" is stored as "EUR".
        /// </summary>
        private static string Currency(JObject? row)
            => !string.IsNullOrWhiteSpace(Text(row, "currency")) ? Text(row, "currency").ToUpperInvariant() : "MKD";
    }
}
