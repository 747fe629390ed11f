/*
 * Builds the toolbar filters and table layouts for the module view: the period selectors, the
 * archive date range, the invoice and item tables, the standard-item tables and a sortable finance
 * table. Each Configure method adds grid rows or columns, puts header TextBlocks or buttons into
 * shared lists, and wires list events to loading and rendering methods. The matching
 * Update...Texts methods then fill those headers with labels from T. They return early unless the
 * current section matches and the header lists hold the expected counts. Suppress flags let other
 * code change a selection without running the selection handlers.
 */
using System;
using System.Collections.Generic;
using BrileTra.Services;
using Microsoft.UI;
using Microsoft.UI.Text;
using Microsoft.UI.Xaml;
using Microsoft.UI.Xaml.Controls;
using Microsoft.UI.Xaml.Input;
using Microsoft.UI.Xaml.Media;

namespace BrileTra.Views;

public sealed partial class VelriMexModuleView
{
    /// <summary>
    /// Adds the building selector first, then the month and year controls, so they appear in that
    /// order in the toolbar. Month and year start at today's values, and their headers are cleared
    /// so they show no caption.
    /// </summary>
    private void ConfigurePeriodControls()
    {
        var selectorContent = new StackPanel
        {
            Orientation = Orientation.Horizontal,
            Spacing = 10
        };
        // The selector reuses the _invoiceBuildingSelectorText field instead of a new TextBlock,
        // so its text can still be changed through the field after the selector is built.
        selectorContent.Children.Add(_invoiceBuildingSelectorText);
        selectorContent.Children.Add(new FontIcon { Glyph = "\uE70D", FontSize = 11 });
        _invoiceBuildingSelector.Content = selectorContent;
        _toolbar.Children.Add(_invoiceBuildingSelector);
        _month.Header = null;
        _month.Value = DateTime.Today.Month;
        _year.Header = null;
        _year.Value = DateTime.Today.Year;
        _toolbar.Children.Add(_month);
        _toolbar.Children.Add(_year);
    }

    /// <summary>
    /// Sets the picker language before the pickers are filled and added. The handlers are attached
    /// last, so setting the default dates does not start a reload.
    /// </summary>
    private void ConfigureInvoiceArchiveDateControls()
    {
        UpdateDateControlLanguage();
        // The default range covers the whole current year, from January 1 to December 31.
        _fromDate.SelectedDate = new DateTimeOffset(new DateTime(DateTime.Today.Year, 1, 1));
        _toDate.SelectedDate = new DateTimeOffset(new DateTime(DateTime.Today.Year, 12, 31));
        _toolbar.Children.Add(CreateDateFilter(_fromDateLabel, _fromDate));
        _toolbar.Children.Add(CreateDateFilter(_toDateLabel, _toDate));
        // Each date change runs ReloadDateSectionAsync through RunAsync.
        _fromDate.SelectedDateChanged += async (_, _) => await RunAsync(ReloadDateSectionAsync);
        _toDate.SelectedDateChanged += async (_, _) => await RunAsync(ReloadDateSectionAsync);
    }

    /// <summary>
    /// Wraps a label and its picker in one horizontal panel, so each filter is a single toolbar
    /// child.
    /// </summary>
    private static StackPanel CreateDateFilter(TextBlock label, Root.WinUI.Controls.RootDatePickerButton picker)
    {
        var panel = new StackPanel { Orientation = Orientation.Horizontal, Spacing = 6, VerticalAlignment = VerticalAlignment.Center };
        panel.Children.Add(label);
        panel.Children.Add(picker);
        return panel;
    }

    private void ConfigureInvoiceTables()
    {
        // Two equal star rows split the height: invoices in row 0 and their items in row 1.
        _invoiceTables.RowDefinitions.Add(new RowDefinition { Height = new GridLength(1, GridUnitType.Star) });
        _invoiceTables.RowDefinitions.Add(new RowDefinition { Height = new GridLength(1, GridUnitType.Star) });
        var invoicesSurface = CreateTableSurface(_invoiceList, _invoiceHeaders, false);
        _invoiceTables.Children.Add(invoicesSurface);
        var itemsSurface = CreateTableSurface(_invoiceItemsList, _invoiceItemHeaders, true);
        Grid.SetRow(itemsSurface, 1);
        _invoiceTables.Children.Add(itemsSurface);
        // Does nothing while _suppressInvoiceSelection is set. In the IncomingDocuments section
        // the item table is cleared instead of loaded. Otherwise the busy indicator covers the
        // load, any exception is shown as an error status, and the finally block always turns the
        // indicator off.
        _invoiceList.SelectionChanged += async (_, _) =>
        {
            if (_suppressInvoiceSelection) return;
            if (_section == "IncomingDocuments")
            {
                _invoiceItemsList.ItemsSource = null;
                return;
            }
            try { _busy.IsActive = true; await LoadSelectedInvoiceItemsAsync(); }
            catch (Exception ex) { SetStatus(ex.Message, true); }
            finally { _busy.IsActive = false; }
        };
        // A tap gives the list keyboard focus, so arrow keys then reach InvoiceList_KeyDown.
        _invoiceList.Tapped += (_, _) => _invoiceList.Focus(FocusState.Programmatic);
        // Passing true registers the handler even for events already marked handled, so
        // InvoiceList_KeyDown still sees Up and Down.
        _invoiceList.AddHandler(
            UIElement.PreviewKeyDownEvent,
            new KeyEventHandler(InvoiceList_KeyDown),
            true);
        UpdateInvoiceTableTexts();
    }

    private void ConfigureStandardItemTables()
    {
        // Two equal columns: the standard items on the left with 8 header columns, and the
        // buildings for the selected item on the right with 4. These counts must match the column
        // helpers and the checks in UpdateStandardItemTableTexts.
        _standardItemTables.ColumnDefinitions.Add(new ColumnDefinition());
        _standardItemTables.ColumnDefinitions.Add(new ColumnDefinition());
        var itemsSurface = CreateSplitTableSurface(_standardItemList, _standardItemHeaders, AddStandardItemTableColumns, 8);
        _standardItemTables.Children.Add(itemsSurface);
        var buildingsSurface = CreateSplitTableSurface(_standardItemBuildingsList, _standardItemBuildingHeaders, AddStandardItemBuildingTableColumns, 4);
        Grid.SetColumn(buildingsSurface, 1);
        _standardItemTables.Children.Add(buildingsSurface);
        _standardItemList.SelectionChanged += (_, _) =>
        {
            if (_suppressStandardItemSelection) return;
            // Maps the selected row back to _visibleStandardItems. An index of -1 or one past the
            // end gives null, and RenderStandardItemBuildings then redraws the right table for
            // that value.
            _selectedStandardItem = _standardItemList.SelectedIndex >= 0 && _standardItemList.SelectedIndex < _visibleStandardItems.Count
                ? _visibleStandardItems[_standardItemList.SelectedIndex]
                : null;
            RenderStandardItemBuildings();
        };
        _standardItemList.Tapped += (_, _) => _standardItemList.Focus(FocusState.Programmatic);
        // A right tap walks up the visual tree from the tapped element to its ListViewItem and
        // selects that row before the context flyout opens. A tap outside any row clears the
        // selection to -1.
        _standardItemBuildingsList.RightTapped += (_, args) =>
        {
            DependencyObject? source = args.OriginalSource as DependencyObject;
            while (source is not null and not ListViewItem)
                source = VisualTreeHelper.GetParent(source);
            if (source is ListViewItem item)
                _standardItemBuildingsList.SelectedIndex = _standardItemBuildingsList.IndexFromContainer(item);
            else
                _standardItemBuildingsList.SelectedIndex = -1;
        };
        UpdateStandardItemTableTexts();
    }

    /// <summary>
    /// Lays out an auto-height header row above the list. addColumns sets the widths, then one
    /// header is added per column and appended to headers in column order, so headers[i] labels
    /// column i. columnCount should equal the number of columns that addColumns defines.
    /// </summary>
    private Border CreateSplitTableSurface(ListView list, List<TextBlock> headers, Action<Grid> addColumns, int columnCount)
    {
        var root = new Grid();
        root.RowDefinitions.Add(new RowDefinition { Height = GridLength.Auto });
        root.RowDefinitions.Add(new RowDefinition());
        var headerGrid = new Grid { Padding = new Thickness(12, 10, 12, 10), Background = ThemePalette.Brush(this, "VelriMexSurfaceRaisedBrush") };
        addColumns(headerGrid);
        for (var column = 0; column < columnCount; column++)
        {
            var header = new TextBlock { FontWeight = FontWeights.SemiBold, TextTrimming = TextTrimming.CharacterEllipsis };
            Grid.SetColumn(header, column);
            headerGrid.Children.Add(header);
            headers.Add(header);
        }
        root.Children.Add(headerGrid);
        list.BorderThickness = new Thickness(0);
        list.Padding = new Thickness(4);
        Grid.SetRow(list, 1);
        root.Children.Add(list);
        return new Border { BorderBrush = ThemePalette.Brush(this, "VelriMexBorderBrush"), BorderThickness = new Thickness(1), CornerRadius = new CornerRadius(12), Child = root };
    }

    /// <summary>
    /// Eight columns. Only the second, Name, is star-sized, so it takes whatever width remains
    /// after the 655 fixed pixels of the other seven.
    /// </summary>
    private static void AddStandardItemTableColumns(Grid grid)
    {
        grid.ColumnDefinitions.Add(new ColumnDefinition { Width = new GridLength(55) });
        grid.ColumnDefinitions.Add(new ColumnDefinition());
        grid.ColumnDefinitions.Add(new ColumnDefinition { Width = new GridLength(90) });
        grid.ColumnDefinitions.Add(new ColumnDefinition { Width = new GridLength(65) });
        grid.ColumnDefinitions.Add(new ColumnDefinition { Width = new GridLength(70) });
        grid.ColumnDefinitions.Add(new ColumnDefinition { Width = new GridLength(145) });
        grid.ColumnDefinitions.Add(new ColumnDefinition { Width = new GridLength(140) });
        grid.ColumnDefinitions.Add(new ColumnDefinition { Width = new GridLength(90) });
    }

    /// <summary>
    /// Four columns. The two star columns, Building and Address, share the width equally after the
    /// fixed 55 and 110.
    /// </summary>
    private static void AddStandardItemBuildingTableColumns(Grid grid)
    {
        grid.ColumnDefinitions.Add(new ColumnDefinition { Width = new GridLength(55) });
        grid.ColumnDefinitions.Add(new ColumnDefinition());
        grid.ColumnDefinitions.Add(new ColumnDefinition());
        grid.ColumnDefinitions.Add(new ColumnDefinition { Width = new GridLength(110) });
    }

    private void UpdateStandardItemTableTexts()
    {
        // Labels are set only in the StandardItems section and only after both tables have built
        // their 8 and 4 headers. Any earlier call, or a call from another section, does nothing.
        if (_section != "StandardItems" || _standardItemHeaders.Count != 8 || _standardItemBuildingHeaders.Count != 4) return;
        _standardItemHeaders[0].Text = "ID";
        _standardItemHeaders[1].Text = T("Назив", "Name");
        _standardItemHeaders[2].Text = T("Цена", "Price");
        _standardItemHeaders[3].Text = T("ДДВ", "Tax");
        _standardItemHeaders[4].Text = T("Конто", "Account");
        _standardItemHeaders[5].Text = T("Влезен документ", "Incoming document");
        _standardItemHeaders[6].Text = T("Износот е", "Amount applies to");
        _standardItemHeaders[7].Text = T("Статус", "Status");
        _standardItemBuildingHeaders[0].Text = "ID";
        _standardItemBuildingHeaders[1].Text = T("Зграда", "Building");
        _standardItemBuildingHeaders[2].Text = T("Адреса", "Address");
        _standardItemBuildingHeaders[3].Text = T("Цена", "Price");
        // The building list's context flyout is rebuilt on each call.
        _standardItemBuildingsList.ContextFlyout = CreateStandardItemBuildingMenu();
    }

    private void InvoiceList_KeyDown(object sender, KeyRoutedEventArgs args)
    {
        // Only Up and Down are handled here; every other key passes through to the list.
        var movesUp = args.Key == Windows.System.VirtualKey.Up;
        var movesDown = args.Key == Windows.System.VirtualKey.Down;
        if (!movesUp && !movesDown) return;
        if (_visibleInvoiceRecords.Count == 0) return;

        var direction = args.Key == Windows.System.VirtualKey.Up ? -1 : 1;
        // With no selection the current row counts as 0, so Down selects row 1 and Up selects row
        // 0. The clamp keeps the index inside the visible records. For example, with 5 records and
        // row 4 selected, Down gives Clamp(5, 0, 4) = 4, so nothing changes.
        var current = _invoiceList.SelectedIndex < 0 ? 0 : _invoiceList.SelectedIndex;
        var next = Math.Clamp(current + direction, 0, _visibleInvoiceRecords.Count - 1);
        if (next != _invoiceList.SelectedIndex)
        {
            _invoiceList.SelectedIndex = next;
            // Assumes Items has the same count and order as _visibleInvoiceRecords, because next
            // is clamped against the records but used to index Items.
            _invoiceList.ScrollIntoView(_invoiceList.Items[next]);
        }
        // The key is marked handled even at the ends of the list, so the ListView's own arrow
        // navigation never runs on top of this one.
        args.Handled = true;
    }

    /// <summary>
    /// Same structure as CreateSplitTableSurface, but with exactly four headers. itemTable picks
    /// the column layout through AddTableColumns.
    /// </summary>
    private Border CreateTableSurface(ListView list, List<TextBlock> headers, bool itemTable)
    {
        var root = new Grid();
        root.RowDefinitions.Add(new RowDefinition { Height = GridLength.Auto });
        root.RowDefinitions.Add(new RowDefinition());
        var headerGrid = new Grid { Padding = new Thickness(14, 10, 14, 10), Background = ThemePalette.Brush(this, "VelriMexSurfaceRaisedBrush") };
        AddTableColumns(headerGrid, itemTable);
        for (var column = 0; column < 4; column++)
        {
            var header = new TextBlock { FontWeight = FontWeights.SemiBold };
            Grid.SetColumn(header, column);
            headerGrid.Children.Add(header);
            headers.Add(header);
        }
        root.Children.Add(headerGrid);
        list.BorderThickness = new Thickness(0);
        list.Padding = new Thickness(4);
        Grid.SetRow(list, 1);
        root.Children.Add(list);
        return new Border
        {
            BorderBrush = ThemePalette.Brush(this, "VelriMexBorderBrush"),
            BorderThickness = new Thickness(1),
            CornerRadius = new CornerRadius(12),
            Child = root
        };
    }

    private static void AddTableColumns(Grid grid, bool itemTable)
    {
        // In the item layout the first column, Item, is star-sized. In the invoice layout the
        // third column, the supplier or resident name, takes the remaining width.
        if (itemTable)
        {
            grid.ColumnDefinitions.Add(new ColumnDefinition { Width = new GridLength(1, GridUnitType.Star) });
            grid.ColumnDefinitions.Add(new ColumnDefinition { Width = new GridLength(100) });
            grid.ColumnDefinitions.Add(new ColumnDefinition { Width = new GridLength(130) });
            grid.ColumnDefinitions.Add(new ColumnDefinition { Width = new GridLength(140) });
            return;
        }
        grid.ColumnDefinitions.Add(new ColumnDefinition { Width = new GridLength(90) });
        grid.ColumnDefinitions.Add(new ColumnDefinition { Width = new GridLength(130) });
        grid.ColumnDefinitions.Add(new ColumnDefinition { Width = new GridLength(1, GridUnitType.Star) });
        grid.ColumnDefinitions.Add(new ColumnDefinition { Width = new GridLength(150) });
    }

    private void UpdateInvoiceTableTexts()
    {
        // Returns early outside the invoice document sections, or until both tables have built
        // four headers each.
        if (!IsInvoiceDocumentSection || _invoiceHeaders.Count != 4 || _invoiceItemHeaders.Count != 4) return;
        _invoiceHeaders[0].Text = T("Број", "Number");
        _invoiceHeaders[1].Text = T("Датум", "Date");
        // The third header follows the section: Supplier for IncomingDocuments, Resident for the
        // others.
        _invoiceHeaders[2].Text = _section == "IncomingDocuments" ? T("Добавувач", "Supplier") : T("Станар", "Resident");
        _invoiceHeaders[3].Text = T("Статус", "Status");
        _invoiceItemHeaders[0].Text = T("Ставка", "Item");
        _invoiceItemHeaders[1].Text = T("Количина", "Quantity");
        _invoiceItemHeaders[2].Text = T("Цена", "Price");
        _invoiceItemHeaders[3].Text = T("Износ", "Amount");
    }

    private void ConfigureFinanceTable()
    {
        _financeTable.RowDefinitions.Add(new RowDefinition { Height = GridLength.Auto });
        _financeTable.RowDefinitions.Add(new RowDefinition());
        var headerGrid = new Grid { Background = ThemePalette.Brush(this, "VelriMexSurfaceRaisedBrush") };
        AddFinanceTableColumns(headerGrid);
        // Each header is a button that sorts by its column. Column 5, the amount, is
        // right-aligned.
        for (var column = 0; column < 6; column++)
        {
            // Copies the loop variable, because a C# for-loop variable is shared across
            // iterations. Without the copy, every click handler would capture the final value, 6.
            var columnIndex = column;
            var button = new Button
            {
                Background = new SolidColorBrush(Colors.Transparent),
                BorderThickness = new Thickness(0),
                CornerRadius = new CornerRadius(0),
                Padding = new Thickness(12, 10, 12, 10),
                HorizontalAlignment = HorizontalAlignment.Stretch,
                HorizontalContentAlignment = column == 5 ? HorizontalAlignment.Right : HorizontalAlignment.Left
            };
            button.Click += (_, _) =>
            {
                // Clicking the current sort column reverses the direction; clicking a different
                // column starts ascending. For example, column 0 ascending, then a click on 0
                // gives descending, then a click on 3 gives column 3 ascending. The header texts
                // are redrawn to move the indicator, then ApplyFinanceFilter reapplies the list
                // with the new order.
                if (_financeSortColumn == columnIndex) _financeSortDescending = !_financeSortDescending;
                else { _financeSortColumn = columnIndex; _financeSortDescending = false; }
                UpdateFinanceTableTexts();
                ApplyFinanceFilter();
            };
            Grid.SetColumn(button, column);
            headerGrid.Children.Add(button);
            _financeSortHeaders.Add(button);
        }
        _financeTable.Children.Add(headerGrid);
        _financeList.BorderThickness = new Thickness(0);
        _financeList.Padding = new Thickness(4);
        // The container style fixes every row at 36 pixels with no margin, padding or rounding.
        // Content is stretched horizontally and centered vertically, so each row template can
        // align with the header columns.
        var transaction = new Style(typeof(ListViewItem));
        transaction.Setters.Add(new Setter(HeightProperty, 36d));
        transaction.Setters.Add(new Setter(MinHeightProperty, 36d));
        transaction.Setters.Add(new Setter(MarginProperty, new Thickness(0)));
        transaction.Setters.Add(new Setter(PaddingProperty, new Thickness(0)));
        transaction.Setters.Add(new Setter(CornerRadiusProperty, new CornerRadius(0)));
        transaction.Setters.Add(new Setter(HorizontalContentAlignmentProperty, HorizontalAlignment.Stretch));
        transaction.Setters.Add(new Setter(VerticalContentAlignmentProperty, VerticalAlignment.Center));
        _financeList.ItemContainerStyle = transaction;
        Grid.SetRow(_financeList, 1);
        _financeTable.Children.Add(_financeList);
        _financeTable.Background = ThemePalette.Brush(this, "VelriMexSurfaceBrush");
        UpdateFinanceTableTexts();
    }

    private static void AddFinanceTableColumns(Grid grid)
    {
        grid.ColumnDefinitions.Add(new ColumnDefinition { Width = new GridLength(125) });
        grid.ColumnDefinitions.Add(new ColumnDefinition { Width = new GridLength(105) });
        grid.ColumnDefinitions.Add(new ColumnDefinition { Width = new GridLength(1, GridUnitType.Star) });
        grid.ColumnDefinitions.Add(new ColumnDefinition { Width = new GridLength(1, GridUnitType.Star) });
        grid.ColumnDefinitions.Add(new ColumnDefinition { Width = new GridLength(105) });
        grid.ColumnDefinitions.Add(new ColumnDefinition { Width = new GridLength(130) });
    }

    private void UpdateFinanceTableTexts()
    {
        // Runs only in the Finance section and only after all six sort buttons exist.
        if (_section != "Finance" || _financeSortHeaders.Count != 6) return;
        string[] labels =
        [
            T("Датум", "Date"), T("Извод", "Statement"), T("Објект", "Building"),
            T("Станар", "Resident"), T("Фактура", "Invoice"), T("Износ", "Amount")
        ];
        // Rebuilds each button's content every time. Only the active sort column gets the extra
        // icon, whose glyph depends on _financeSortDescending.
        for (var column = 0; column < _financeSortHeaders.Count; column++)
        {
            var content = new StackPanel
            {
                Orientation = Orientation.Horizontal,
                Spacing = 6,
                HorizontalAlignment = column == 5 ? HorizontalAlignment.Right : HorizontalAlignment.Left
            };
            content.Children.Add(new TextBlock { Text = labels[column], FontWeight = FontWeights.SemiBold });
            if (column == _financeSortColumn)
                content.Children.Add(new FontIcon { Glyph = _financeSortDescending ? "\uE70D" : "\uE70E", FontSize = 10 });
            _financeSortHeaders[column].Content = content;
        }
    }
}
