/*
 * Builds the toolbar filters and the fund table of this module view, and reloads the data for
 * whichever section is active. The fund table is a header row of five sort buttons above a list:
 * clicking a header flips or moves the sort, then redraws the headers and rows. Date pickers and
 * the finance building and resident selectors are added to the shared toolbar. A date change
 * reruns the loader of the current date-driven section, and choosing a finance option resets
 * dependent filters, rebuilds both selectors and reapplies the filter. RefreshAsync reads
 * buildings, residents and section-specific tables in one batch, stores them in shared fields,
 * then hands off to the section's loader, while RunAsync wraps toolbar work with the busy state
 * and reports failures as an error status.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;
using Microsoft.UI.Text;
using Microsoft.UI.Xaml;
using Microsoft.UI.Xaml.Controls;
using Microsoft.UI.Xaml.Controls.Primitives;
using Microsoft.UI.Xaml.Media;
using Newtonsoft.Json.Linq;
using Root.WinUI;
using Root.WinUI.Controls;
using BrileTra.Infrastructure;
using BrileTra.Services;
using root;

namespace BrileTra.Views;

public sealed partial class VelriMexModuleView : UserControl
{
    /// <summary>
    /// Builds a two-row layout: an auto-height header holding five sort buttons, and a list that
    /// fills the rest. UpdateFundTableTexts returns early until all five header buttons are
    /// registered, so it can only fill them at the end of this method.
    /// </summary>
    private void ConfigureFundTable()
    {
        _fundTable.RowDefinitions.Add(new RowDefinition { Height = GridLength.Auto });
        _fundTable.RowDefinitions.Add(new RowDefinition());

        var header = new Grid { Background = ThemePalette.Brush(this, "VelriMexSurfaceRaisedBrush") };
        AddFundTableColumns(header);
        // Five buttons match the five columns from AddFundTableColumns. Column 0 is left-aligned
        // and the four other columns are right-aligned.
        for (var column = 0; column < 5; column++)
        {
            // A for-loop variable is shared across iterations, so capturing column directly would
            // leave every handler seeing 5. The copy gives each click handler its own index.
            var columnIndex = column;
            var sortButton = new Button
            {
                Background = new SolidColorBrush(Microsoft.UI.Colors.Transparent),
                BorderThickness = new Thickness(0),
                CornerRadius = new CornerRadius(0),
                Padding = new Thickness(12, 10, 12, 10),
                HorizontalAlignment = HorizontalAlignment.Stretch,
                HorizontalContentAlignment = column == 0 ? HorizontalAlignment.Left : HorizontalAlignment.Right
            };
            sortButton.Click += (_, _) =>
            {
                // Clicking the active column reverses its direction, and clicking another column
                // switches to it ascending. For example, if the table is sorted by column 2
                // ascending, a click on 2 makes it descending, and a click on 3 gives column 3
                // ascending.
                if (_fundSortColumn == columnIndex) _fundSortDescending = !_fundSortDescending;
                else { _fundSortColumn = columnIndex; _fundSortDescending = false; }
                // The header texts are rebuilt first so the sort glyph moves to the new column,
                // then the rows are redrawn in the new order.
                UpdateFundTableTexts();
                RenderFundRows();
            };
            Grid.SetColumn(sortButton, column);
            header.Children.Add(sortButton);
            // The list index equals the column index, which UpdateFundTableTexts relies on when
            // pairing titles and the sort glyph with buttons.
            _fundSortHeaders.Add(sortButton);
        }
        _fundTable.Children.Add(header);

        _fundList.BorderThickness = new Thickness(0);
        _fundList.Padding = new Thickness(4);
        // Fixed 36-pixel items with zero margin and padding keep the rows compact, and stretched
        // content lets each row span the full width so its cells can line up under the header
        // columns.
        var itemStyle = new Style(typeof(ListViewItem));
        itemStyle.Setters.Add(new Setter(FrameworkElement.HeightProperty, 36d));
        itemStyle.Setters.Add(new Setter(FrameworkElement.MinHeightProperty, 36d));
        itemStyle.Setters.Add(new Setter(FrameworkElement.MarginProperty, new Thickness(0)));
        itemStyle.Setters.Add(new Setter(Control.PaddingProperty, new Thickness(0)));
        itemStyle.Setters.Add(new Setter(Control.CornerRadiusProperty, new CornerRadius(0)));
        itemStyle.Setters.Add(new Setter(Control.HorizontalContentAlignmentProperty, Microsoft.UI.Xaml.HorizontalAlignment.Stretch));
        itemStyle.Setters.Add(new Setter(Control.VerticalContentAlignmentProperty, VerticalAlignment.Center));
        _fundList.ItemContainerStyle = itemStyle;
        // The list goes into the second, star-sized row below the header.
        Grid.SetRow(_fundList, 1);
        _fundTable.Children.Add(_fundList);
        _fundTable.Background = ThemePalette.Brush(this, "VelriMexSurfaceBrush");
        UpdateFundTableTexts();
    }

    /// <summary>
    /// The first column is star-sized and takes the leftover width, followed by four fixed
    /// 180-pixel columns. Any grid laid out with this method gets the same column widths as the
    /// header.
    /// </summary>
    private static void AddFundTableColumns(Grid grid)
    {
        grid.ColumnDefinitions.Add(new ColumnDefinition());
        for (var i = 0; i < 4; i++) grid.ColumnDefinitions.Add(new ColumnDefinition { Width = new GridLength(180) });
    }

    private void UpdateFundTableTexts()
    {
        // Does nothing outside the Fund section or before the header exists. The count check also
        // keeps the index into the five-entry titles array in range.
        if (_section != "Fund" || _fundSortHeaders.Count != 5) return;
        string[] titles = {T("Објект", "Building"), T("Задолжено", "Charged"), T("Наплатено", "Paid"), T("Расход", "Payout"), T("Состојба", "Balance")};
        for (var i = 0; i < _fundSortHeaders.Count; i++)
        {
            var content = new StackPanel { Orientation = Orientation.Horizontal, Spacing = 6, HorizontalAlignment = i == 0 ? HorizontalAlignment.Left : HorizontalAlignment.Right };
            content.Children.Add(new TextBlock { Text = titles[i], FontWeight = FontWeights.SemiBold });
            // Only the active sort column gets an icon, and _fundSortDescending chooses which of
            // the two glyphs it shows.
            if (i == _fundSortColumn) content.Children.Add(new FontIcon { Glyph = _fundSortDescending ? "\uE70D" : "\uE70E", FontSize = 10 });
            _fundSortHeaders[i].Content = content;
        }
    }

    /// <summary>
    /// Defaults to the range from January 1 of the current year to now.
    /// </summary>
    private void ConfigureDateControls()
    {
        UpdateDateControlLanguage();
        _fromDate.SelectedDate = new DateTimeOffset(new DateTime(DateTime.Today.Year, 1, 1));
        _toDate.SelectedDate = DateTimeOffset.Now;
        _toolbar.Children.Add(_fromDate);
        _toolbar.Children.Add(_toDate);
        // The handlers are attached after the default dates are set, so setting those defaults
        // does not start a reload. Going through RunAsync turns a failed reload into an error
        // status instead of an exception escaping the event handler.
        _fromDate.SelectedDateChanged += async (_, _) => await RunAsync(ReloadDateSectionAsync);
        _toDate.SelectedDateChanged += async (_, _) => await RunAsync(ReloadDateSectionAsync);
    }

    /// <summary>
    /// A start date after the end date only reports an error and loads nothing. Sections not named
    /// in the switch ignore date changes.
    /// </summary>
    private async Task ReloadDateSectionAsync()
    {
        if (SelectedFromDate() > SelectedToDate())
        {
            SetStatus(T("Почетниот датум не може да биде по крајниот датум.", "The start date cannot be after the end date."), true);
            return;
        }

        switch (_section)
        {
            case "Invoices": await LoadInvoicesAsync(); break;
            case "Finance": await LoadFinanceAsync(); break;
            case "Fund": await LoadFundAsync(); break;
            case "Reports": await LoadReportsAsync(); break;
        }
    }

    private void UpdateDateControlLanguage()
    {
        var language = _localization.ServerLanguageCode;
        _fromDate.LanguageCode = language;
        _toDate.LanguageCode = language;
        _fromDateLabel.Text = T("Од", "From");
        _toDateLabel.Text = T("До", "To");
    }

    /// <summary>
    /// An empty picker becomes a wide bound, 1900-01-01 or 2100-12-31, so leaving it blank leaves
    /// that end of the range open. .Date drops the time of day, so an end date of today at 15:30
    /// becomes today at midnight.
    /// </summary>
    private DateTime SelectedFromDate() => _fromDate.HasSelectedDate ? _fromDate.SelectedDate.Date : new DateTime(1900, 1, 1);
    private DateTime SelectedToDate() => _toDate.HasSelectedDate ? _toDate.SelectedDate.Date : new DateTime(2100, 12, 31);

    /// <summary>
    /// The selector buttons get their text-and-glyph content once here. PopulateFinanceFilters
    /// later fills in their texts and flyouts.
    /// </summary>
    private void ConfigureFinanceFilters()
    {
        _financeBuildingSelector.Content = CreateFinanceSelectorContent(_financeBuildingSelectorText);
        _financeResidentSelector.Content = CreateFinanceSelectorContent(_financeResidentSelectorText);
        _toolbar.Children.Add(_financeBuildingSelector);
        _toolbar.Children.Add(_financeResidentSelector);
        UpdateFinanceFilterTexts();
    }

    private static StackPanel CreateFinanceSelectorContent(TextBlock text)
    {
        var content = new StackPanel { Orientation = Orientation.Horizontal, Spacing = 10 };
        content.Children.Add(text);
        content.Children.Add(new FontIcon { Glyph = "\uE70D", FontSize = 11 });
        return content;
    }

    private void UpdateFinanceFilterTexts()
    {
        if (_section != "Finance") return;
        PopulateFinanceFilters();
    }

    private void PopulateFinanceFilters()
    {
        if (_section != "Finance") return;
        // A building ID that no longer appears in _buildings, for instance after a refresh, falls
        // back to 0.
        if (_financeBuildingFilterId != 0 && _buildings.All(item => item.ID != _financeBuildingFilterId))
            _financeBuildingFilterId = 0;
        // Keeps the resident filter only if a resident with that ID exists and, when a building is
        // selected, belongs to that building. Example: with building 4 selected and resident 12 in
        // building 7, every item passes the test, so the filter resets to 0.
        if (_financeResidentFilterId != 0 && _residents.All(item => item.ID != _financeResidentFilterId || (_financeBuildingFilterId != 0 && item.Object_ID != _financeBuildingFilterId)))
            _financeResidentFilterId = 0;
        // The checks above leave each filter either 0 or an ID that exists, so First finds a
        // match.
        _financeBuildingSelectorText.Text = _financeBuildingFilterId == 0 ? T("Сите објекти", "All buildings") : _buildings.First(item => item.ID == _financeBuildingFilterId).Name;
        _financeResidentSelectorText.Text = _financeResidentFilterId == 0 ? T("Сите станари", "All residents") : _residents.First(item => item.ID == _financeResidentFilterId).Display_Name;
        // The flyouts are recreated on every call. Their option lists come from providers that run
        // each time a list is rebuilt, so they always reflect the current _buildings, _residents
        // and building filter. Option ID 0 stands for no filter.
        _financeBuildingSelector.Flyout = CreateFinanceSearchFlyout(
            () => new[] { new FinanceFilterOption(0, T("Сите објекти", "All buildings")) }.Concat(_buildings.Select(item => new FinanceFilterOption(item.ID, item.Name))).ToList(),
            option =>
            {
                _financeBuildingFilterId = option.ID;
                // A new building clears the resident choice, because the old resident may belong
                // to a different building. Repopulating then refreshes the selector texts and the
                // resident options before the filter is applied.
                _financeResidentFilterId = 0;
                PopulateFinanceFilters();
                ApplyFinanceFilter();
            },
            T("Пребарај објекти", "Search buildings"),
            "\uE80F");
        _financeResidentSelector.Flyout = CreateFinanceSearchFlyout(
            () => new[] { new FinanceFilterOption(0, T("Сите станари", "All residents")) }
                .Concat(_residents.Where(item => _financeBuildingFilterId == 0 || item.Object_ID == _financeBuildingFilterId)
                    .OrderBy(item => item.Display_Name, StringComparer.CurrentCultureIgnoreCase)
                    .Select(item => new FinanceFilterOption(item.ID, item.Display_Name)))
                .ToList(),
            option =>
            {
                _financeResidentFilterId = option.ID;
                PopulateFinanceFilters();
                ApplyFinanceFilter();
            },
            T("Пребарај станари", "Search residents"),
            "\uE77B");
    }

    /// <summary>
    /// Each flyout shows a search box above a scrollable list of up to 100 matching options. The
    /// chosen option is passed to selectOption, then the flyout closes.
    /// </summary>
    private Flyout CreateFinanceSearchFlyout(
        Func<IReadOnlyList<FinanceFilterOption>> optionsProvider,
        Action<FinanceFilterOption> selectOption,
        string placeholder,
        string glyph)
    {
        var search = new AutoSuggestBox
        {
            Width = 280,
            Height = 32,
            MinHeight = 32,
            PlaceholderText = placeholder,
            QueryIcon = new SymbolIcon(Symbol.Find)
        };
        var itemsPanel = new StackPanel { Width = 280 };
        var flyout = new Flyout
        {
            Content = new StackPanel
            {
                Spacing = 4,
                Children =
                {
                    search,
                    new ScrollViewer { Width = 280, MaxHeight = 300, VerticalScrollBarVisibility = ScrollBarVisibility.Auto, VerticalScrollMode = ScrollMode.Auto, Content = itemsPanel }
                }
            }
        };
        // Each change of search text clears and recreates the option buttons, keeping the first
        // 100 options that match the query. If nothing matches, a "no results" line appears
        // instead.
        Action<string> rebuild = query =>
        {
            itemsPanel.Children.Clear();
            foreach (var option in optionsProvider().Where(item => item.Matches(query)).Take(100))
            {
                var row = new Grid
                {
                    ColumnDefinitions =
                    {
                        new ColumnDefinition(),
                        new ColumnDefinition { Width = GridLength.Auto }
                    },
                    Padding = new Thickness(10, 7, 10, 7)
                };
                row.Children.Add(new TextBlock
                {
                    Text = option.ID == 0 ? option.Display : $"ID {option.ID} - {option.Display}",
                    TextTrimming = TextTrimming.CharacterEllipsis,
                    VerticalAlignment = VerticalAlignment.Center
                });
                var glyphMark = new FontIcon { Glyph = glyph, FontSize = 11 };
                Grid.SetColumn(glyphMark, 1);
                row.Children.Add(glyphMark);
                var button = new Button
                {
                    Content = row,
                    Tag = option,
                    HorizontalAlignment = HorizontalAlignment.Stretch,
                    HorizontalContentAlignment = HorizontalAlignment.Stretch,
                    Background = new SolidColorBrush(Microsoft.UI.Colors.White),
                    BorderThickness = new Thickness(0),
                    CornerRadius = new CornerRadius(4),
                    MinHeight = 32
                };
                // The callback usually replaces the selector's flyout. The handler still closes
                // the flyout it belongs to, because that flyout was captured when the handler was
                // created.
                button.Click += (_, _) =>
                {
                    selectOption(option);
                    flyout.Hide();
                };
                itemsPanel.Children.Add(button);
            }
            if (itemsPanel.Children.Count == 0)
                itemsPanel.Children.Add(new TextBlock { Text = T("Нема резултати", "No results"), Margin = new Thickness(10, 8, 10, 8) });
        };
        search.TextChanged += (_, _) => rebuild(search.Text);
        // Each time the flyout opens, the search is cleared, the full list is rebuilt and focus
        // moves to the search box, so a previous query does not carry over.
        flyout.Opened += (_, _) =>
        {
            search.Text = "";
            rebuild("");
            search.Focus(FocusState.Programmatic);
        };
        return flyout;
    }

    /// <summary>
    /// Builds a toolbar button with a glyph and a label, tagged "ToolbarAction". Its click goes
    /// through RunAsync, so it gets the busy state and error reporting.
    /// </summary>
    private Button Button(string text, Func<Task> action, string glyph)
    {
        var button = new Button
        {
            Tag = "ToolbarAction",
            Content = new StackPanel
            {
                Orientation = Orientation.Horizontal,
                Spacing = 7,
                Children = { new FontIcon { Glyph = glyph, FontSize = 14 }, new TextBlock { Text = text } }
            }
        };
        button.Click += async (_, _) => await RunAsync(action);
        return button;
    }

    /// <summary>
    /// Busy stays on while the action runs. Any exception becomes an error status with its message,
    /// and finally clears the busy state whether the action succeeds or fails.
    /// </summary>
    private async Task RunAsync(Func<Task> action)
    {
        try { SetBusy(true); await action(); }
        catch (Exception ex) { SetStatus(ex.Message, true); }
        finally { SetBusy(false); }
    }

    /// <summary>
    /// Sets and clears the busy state itself but catches nothing except the cache-setup failure, so
    /// any other exception reaches the caller after busy is cleared.
    /// </summary>
    private async Task RefreshAsync()
    {
        SetBusy(true);
        try
        {
            // The Buildings section is handled entirely by RefreshBuildingAuditAsync. The return
            // still runs the finally block, so busy is cleared.
            if (_section == "Buildings")
            {
                await RefreshBuildingAuditAsync();
                return;
            }

            // A failure while preparing the cache does not stop the refresh. Its message is kept
            // and shown as an error status only after the section has loaded.
            string? fundCacheWarning = null;
            try
            {
                if (_section == "Buildings")
                    await _gateway.EnsureBuildingRegistryAsync(_connection);
                else
                    await EnsureFundCacheReadyAsync();
            }
            catch (Exception ex) { fundCacheWarning = ex.Message; }

            // The building and resident queries always come first, so batch.Rows(0) and Rows(1)
            // are those tables. Section-specific queries start at index 2, and the later Rows(2)
            // to Rows(4) calls depend on the order in which they are added.
            var queries = new List<TableReadQuery>
            {
                new("managed_objects", ActiveRecordFilter, "name"),
                new("residents", "", "object_id, house_number, surname, name")
            };
            if (_section == "Residents")
            {
                queries.Add(new TableReadQuery("outgoing_invoices", ActiveRecordFilter));
                queries.Add(new TableReadQuery("outgoing_invoice_items", "(archived is null or archived = 0)"));
                queries.Add(new TableReadQuery("managed_object_payments", "(archived is null or archived = 0)"));
            }
            else if (_section == "Overview")
            {
                queries.Add(new TableReadQuery("outgoing_invoices", ActiveRecordFilter));
                queries.Add(new TableReadQuery("common_invoice_items"));
                // The bank accounts table name starts with the company prefix. If Company is null,
                // the concatenation yields just "bank_accounts".
                queries.Add(new TableReadQuery(_connection.Company?.Prefix + "bank_accounts"));
            }
            if (_section == "Buildings")
            {
                queries.Add(new TableReadQuery("managed_object_units", "status is null or status <> 'archived'"));
            }

            var batch = await _gateway.ReadTablesAsync(_connection, queries);
            _buildings = batch.Rows(0).Select(MapAuditBuilding).ToList();
            // Gives each building a reference back to the connection it was read from.
            foreach (var building in _buildings) building.Parent_Connection = _connection;
            _residents = batch.Rows<Resident>(1).ToList();
            if (_section == "Buildings")
            {
                _buildingUnitCounts.Clear();
                foreach (var group in batch.Rows(2).GroupBy(row => Integer(row, "object_id")))
                {
                    var apartments = group.Count(row => Text(row, "unit_type") == "apartment");
                    _buildingUnitCounts[group.Key] = (apartments, group.Count() - apartments);
                }
            }
            // For Residents, indexes 2 to 4 are the outgoing invoices, the non-archived invoice
            // items and the payments.
            if (_section == "Residents")
                ApplyResidentBalances(batch.Rows(2), batch.Rows(3), batch.Rows(4));
            // The building picker is refreshed before the section loaders run, so they see the
            // newly read lists.
            PopulateBuildingPicker();
            switch (_section)
            {
                // For Overview, indexes 2 to 4 are the invoices, the common invoice items and the
                // bank accounts.
                case "Overview": ApplyOverview(batch.Rows(2), batch.Rows(3), batch.Rows(4)); break;
                case "Buildings": ApplyBuildingView(); break;
                case "Residents": ApplyResidentFilter(); break;
                case "StandardItems": await LoadStandardItemsAsync(); break;
                case "Invoices": await LoadInvoicesAsync(); break;
                case "IncomingDocuments": RenderIncomingDocuments(); break;
                case "Finance": await LoadFinanceAsync(); break;
                case "Fund": await LoadFundAsync(); break;
                case "Reports": await LoadReportsAsync(); break;
            }
            if (!string.IsNullOrWhiteSpace(fundCacheWarning))
                SetStatus(fundCacheWarning, true);
        }
        finally { SetBusy(false); }
    }

    /// <summary>
    /// Runs the cache setup under a lock, so overlapping refreshes do not run it for the same
    /// database at the same time. A database is recorded only after setup succeeds, so a failure is
    /// retried on the next refresh. The lock is released in finally even when setup throws.
    /// </summary>
    private async Task EnsureFundCacheReadyAsync()
    {
        await FundCacheInitializationLock.WaitAsync();
        try
        {
            // Checking inside the lock lets a second waiter see the database the first one just
            // recorded.
            if (FundCacheInitializedDatabases.Contains(_connection.Database)) return;
            await _gateway.EnsureFundCacheAsync(_connection);
            FundCacheInitializedDatabases.Add(_connection.Database);
        }
        finally
        {
            FundCacheInitializationLock.Release();
        }
    }
}
