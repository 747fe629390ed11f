/*
 * Builds two card layouts for this user control: a single row of metric overview cards and a grid
 * of building cards. Each method first resets the shared view state. It stores the shown items in
 * _records, detaches _list's items source, collapses the other views, and clears its own container
 * and selection. It then creates one Border card per item, wired to AnimateCard on pointer enter
 * and exit, to a selection method on tap, and to a double-tap action. It ends by reporting the
 * item count through SetStatus.
 */
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using Microsoft.UI.Xaml;
using Microsoft.UI.Xaml.Automation;
using Microsoft.UI.Xaml.Controls;
using Microsoft.UI.Xaml.Media;
using Windows.Foundation;
using Windows.UI;
using BrileTra.Services;
using root;

namespace BrileTra.Views;

public sealed partial class VelriMexModuleView : UserControl
{
    /// <summary>
    /// Shows one card per (Title, Value, Icon) tuple; enableNavigation decides whether the first
    /// and fifth cards respond to double-tap.
    /// </summary>
    private void ShowOverviewCards(
        bool enableNavigation,
        params (string Title, string Value, string Icon)[] metrics)
    {
        // Each tuple is boxed into _records, so _records holds whatever the current view displays,
        // here metric tuples rather than entities.
        _records = metrics.Cast<object>().ToList();
        _list.ItemsSource = null;
        _list.Visibility = Visibility.Collapsed;
        _buildingCards.Visibility = Visibility.Collapsed;
        _residentCards.Visibility = Visibility.Collapsed;
        _invoiceTables.Visibility = Visibility.Collapsed;
        _financeTable.Visibility = Visibility.Collapsed;
        _fundTable.Visibility = Visibility.Collapsed;
        _overviewCards.Children.Clear();
        _overviewCards.ColumnDefinitions.Clear();
        // Each new ColumnDefinition defaults to a 1* width, so the cards share the row equally;
        // with zero metrics no columns or cards are made and the status reports 0.
        for (var index = 0; index < metrics.Length; index++)
        {
            _overviewCards.ColumnDefinitions.Add(new());
        }
        // The title list and the selected card refer to the Borders being discarded, so both are
        // reset before the new cards are built.
        _overviewLabels.Clear();
        _selectedOverviewCard = null;
        _overviewCards.Visibility = Visibility.Visible;

        for (var index = 0; index < metrics.Length; index++)
        {
            var metric = metrics[index];
            // Lays out a 2x2 grid: icon in row 0 col 0, title in row 0 col 1, and the value in row
            // 1 spanning both columns, aligned bottom-right.
            var panel = new Grid { RowSpacing = 12, ColumnSpacing = 12 };
            panel.RowDefinitions.Add(new() { Height = GridLength.Auto });
            panel.RowDefinitions.Add(new());
            panel.ColumnDefinitions.Add(new() { Width = GridLength.Auto });
            panel.ColumnDefinitions.Add(new());
            var icon = new FontIcon
            {
                Glyph = metric.Icon,
                FontSize = 20,
                Foreground = ThemePalette.Brush(this, "VelriMexAccentBrush"),
                HorizontalAlignment = HorizontalAlignment.Left,
                VerticalAlignment = VerticalAlignment.Center
            };
            panel.Children.Add(icon);
            var title = new TextBlock
            {
                Text = metric.Title,
                FontSize = 17,
                TextWrapping = TextWrapping.Wrap,
                VerticalAlignment = VerticalAlignment.Center,
                Foreground = ThemePalette.Brush(this, "VelriMexMutedTextBrush")
            };
            Grid.SetColumn(title, 1);
            panel.Children.Add(title);
            // Only the title TextBlocks are kept in _overviewLabels, in card order.
            _overviewLabels.Add(title);
            var value = new TextBlock
            {
                Text = metric.Value,
                FontSize = 28,
                FontWeight = Microsoft.UI.Text.FontWeights.SemiBold,
                TextAlignment = TextAlignment.Right,
                HorizontalAlignment = HorizontalAlignment.Right,
                VerticalAlignment = VerticalAlignment.Bottom
            };
            Grid.SetRow(value, 1);
            Grid.SetColumnSpan(value, 2);
            panel.Children.Add(value);
            // The ScaleTransform centred by RenderTransformOrigin (0.5, 0.5) means the 1.018 hover
            // scale grows the card evenly about its middle instead of from the top-left corner.
            var card = new Border
            {
                MinHeight = 140,
                Padding = new Thickness(20),
                Background = ThemePalette.Brush(this, "VelriMexSurfaceRaisedBrush"),
                BorderBrush = ThemePalette.AccentBrush(0.42),
                BorderThickness = new Thickness(1),
                CornerRadius = new CornerRadius(16),
                RenderTransformOrigin = new Point(0.5, 0.5),
                RenderTransform = new ScaleTransform { ScaleX = 1, ScaleY = 1 },
                Child = panel
            };
            card.PointerEntered += (_, _) => AnimateCard(card, 1.018);
            card.PointerExited += (_, _) => AnimateCard(card, 1);
            card.Tapped += (_, _) => SelectOverviewCard(card);
            // Double-tap navigation is attached only to positions 0 and 4. With five or more
            // metrics, the first raises "Buildings" and the fifth "StandardItems"; with fewer than
            // five, only the first navigates. If SectionRequested has no subscribers, the ?. call
            // does nothing.
            var metricIndex = index;
            if (enableNavigation && metricIndex == 0)
            {
                card.DoubleTapped += (_, _) => SectionRequested?.Invoke("Buildings");
            }
            else if (enableNavigation && metricIndex == 4)
            {
                card.DoubleTapped += (_, _) => SectionRequested?.Invoke("StandardItems");
            }
            Grid.SetColumn(card, index);
            _overviewCards.Children.Add(card);
        }
        SetStatus(F("Записи: {0}", "Records: {0}", metrics.Length));
    }
    /// <summary>
    /// Rebuilds the building grid from the given list, laying cards row by row across
    /// _buildingColumnCount columns, and selects the first card.
    /// </summary>
    private void ShowBuildingCards(IReadOnlyList<Managed_Object> buildings)
    {
        _records = buildings.Cast<object>().ToList();
        _list.ItemsSource = null;
        _list.Visibility = Visibility.Collapsed;
        _overviewCards.Visibility = Visibility.Collapsed;
        _residentCards.Visibility = Visibility.Collapsed;
        _invoiceTables.Visibility = Visibility.Collapsed;
        _financeTable.Visibility = Visibility.Collapsed;
        _fundTable.Visibility = Visibility.Collapsed;
        _buildingCards.Children.Clear();
        _buildingCards.RowDefinitions.Clear();
        // Both the selected card and the selected building are cleared because the old cards are
        // gone; the first new card is selected again at the end of the loop.
        _selectedBuildingCard = null;
        _selectedBuilding = null;
        _buildingCards.Visibility = Visibility.Visible;

        // The row count is rounded up so a partial last row still gets a row: 7 buildings over 3
        // columns gives ceil(2.33) = 3 rows, and an empty list gives 0.
        var rowCount = (int)Math.Ceiling(buildings.Count / (double)_buildingColumnCount);
        for (var rowIndex = 0; rowIndex < rowCount; rowIndex++)
        {
            _buildingCards.RowDefinitions.Add(new() { Height = GridLength.Auto });
        }

        for (var index = 0; index < buildings.Count; index++)
        {
            var building = buildings[index];
            // The search text is trimmed and a null Text becomes empty; it is passed with the name
            // to HighlightedText for the card heading.
            var query = _buildingSearch.Text?.Trim() ?? string.Empty;
            var panel = new Grid { RowSpacing = 7, ColumnSpacing = 9 };
            panel.RowDefinitions.Add(new() { Height = GridLength.Auto });
            panel.RowDefinitions.Add(new() { Height = GridLength.Auto });
            panel.ColumnDefinitions.Add(new() { Width = GridLength.Auto });
            panel.ColumnDefinitions.Add(new() { Width = new GridLength(1, GridUnitType.Star) });
            panel.Children.Add(new FontIcon
            {
                Glyph = "\uE80F",
                FontSize = 19,
                Foreground = ThemePalette.Brush(this, "VelriMexAccentBrush"),
                HorizontalAlignment = HorizontalAlignment.Left,
                VerticalAlignment = VerticalAlignment.Center
            });
            var nameText = HighlightedText(
                building.Name,
                query,
                15,
                Microsoft.UI.Text.FontWeights.SemiBold);
            nameText.VerticalAlignment = VerticalAlignment.Center;
            nameText.TextWrapping = TextWrapping.Wrap;
            // The button has a transparent background and no border, so the name reads as plain
            // text but can still be clicked and focused.
            var openButton = new Button
            {
                Content = nameText,
                HorizontalAlignment = HorizontalAlignment.Stretch,
                HorizontalContentAlignment = HorizontalAlignment.Left,
                Background = new SolidColorBrush(Color.FromArgb(0, 0, 0, 0)),
                BorderThickness = new Thickness(0)
            };
            // The automation id is keyed by building ID. The automation name joins the localized
            // "Open building" with the building name so each button is distinguishable.
            AutomationProperties.SetAutomationId(openButton, $"OpenBuilding_{building.ID}");
            AutomationProperties.SetName(openButton, T("Отвори зграда", "Open building") + " " + building.Name);
            // The click does not open the window inline; it enqueues OpenBuildingWorkspaceWindow
            // on the control's DispatcherQueue, so it runs after the click handler returns.
            openButton.Click += (_, _) => DispatcherQueue.TryEnqueue(() => OpenBuildingWorkspaceWindow(building));
            Grid.SetColumn(nameText, 1);
            Grid.SetColumn(openButton, 1);
            panel.Children.Add(openButton);
            // A building with no entry in _buildingUnitCounts gets the default tuple, so its
            // apartment count shows as zero.
            var summary = _buildingUnitCounts.GetValueOrDefault(building.ID);
            // The deficiency count is shown only when the audits are current and this building has
            // an audit; otherwise the cell shows an em dash.
            var auditCount = _buildingAuditCurrent && _buildingAudits.TryGetValue(building.ID, out var buildingAudit)
                ? buildingAudit.Deficiencies.Count.ToString(CultureInfo.CurrentCulture)
                : "—";
            // The order matters: the colour choice below treats index 1 as deficiencies and index
            // 2 as fund.
            var metrics = new[]
            {
                (T("Станови", "Apartments"), summary.Item1.ToString(CultureInfo.CurrentCulture)),
                (T("Недостатоци", "Deficiencies"), auditCount),
                (T("Фонд", "Fund"), building.Fund.ToString("N2", CultureInfo.CurrentCulture))
            };
            var table = new Grid { Padding = new Thickness(0, 6, 0, 0) };
            for (var metricIndex = 0; metricIndex < metrics.Length; metricIndex++)
            {
                table.ColumnDefinitions.Add(new()
                {
                    Width = new GridLength(1, GridUnitType.Star)
                });
                var cell = new StackPanel { Spacing = 4 };
                cell.Children.Add(new TextBlock
                {
                    Text = metrics[metricIndex].Item1,
                    FontSize = 11,
                    TextAlignment = TextAlignment.Center,
                    TextWrapping = TextWrapping.Wrap,
                    Foreground = ThemePalette.Brush(this, "VelriMexMutedTextBrush")
                });
                // Value colours: a positive fund uses the success brush, a negative fund the error
                // brush, and zero the muted brush. For example, a fund of -12.50 shows in the
                // error brush. Deficiencies use error when the count is above 0 and success at 0,
                // under the same audit condition as the text. All other values use the normal text
                // brush.
                cell.Children.Add(new TextBlock
                {
                    Text = metrics[metricIndex].Item2,
                    FontSize = 16,
                    TextAlignment = TextAlignment.Center,
                    Foreground = ThemePalette.Brush(this, metricIndex == 2
                        ? building.Fund > 0 ? "VelriMexSuccessBrush" :
                          building.Fund < 0 ? "VelriMexErrorBrush" : "VelriMexMutedTextBrush"
                        : metricIndex == 1 && _buildingAuditCurrent && _buildingAudits.TryGetValue(building.ID, out var audit)
                        ? audit.Deficiencies.Count > 0 ? "VelriMexErrorBrush" : "VelriMexSuccessBrush"
                        : "VelriMexTextBrush")
                });
                // Only cells after the first get a 1-pixel left border, which draws dividers
                // between columns and none at the left edge.
                var cellContainer = new Border
                {
                    Padding = new Thickness(4, 0, 4, 2),
                    BorderThickness = new Thickness(metricIndex == 0 ? 0 : 1, 0, 0, 0),
                    BorderBrush = ThemePalette.AccentBrush(0.25),
                    Child = cell
                };
                Grid.SetColumn(cellContainer, metricIndex);
                table.Children.Add(cellContainer);
            }
            // The top border separates the metrics table in row 1 from the name row above it.
            var tableContainer = new Border
            {
                BorderThickness = new Thickness(0, 1, 0, 0),
                BorderBrush = ThemePalette.AccentBrush(0.25),
                Child = table
            };
            Grid.SetRow(tableContainer, 1);
            Grid.SetColumnSpan(tableContainer, 2);
            panel.Children.Add(tableContainer);
            var card = new Border
            {
                MinHeight = 100,
                Padding = new Thickness(14, 12, 14, 12),
                Background = ThemePalette.Brush(this, "VelriMexSurfaceRaisedBrush"),
                BorderBrush = ThemePalette.AccentBrush(0.42),
                BorderThickness = new Thickness(1),
                CornerRadius = new CornerRadius(16),
                RenderTransformOrigin = new Point(0.5, 0.5),
                RenderTransform = new ScaleTransform { ScaleX = 1, ScaleY = 1 },
                Child = panel
            };
            card.PointerEntered += (_, _) => AnimateCard(card, 1.018);
            card.PointerExited += (_, _) => AnimateCard(card, 1);
            card.Tapped += (_, _) => SelectBuildingCard(card, building);
            // Marking the event handled keeps it from bubbling further. Unlike the button click,
            // double-tap opens the window directly rather than through the dispatcher queue.
            card.DoubleTapped += (_, args) =>
            {
                args.Handled = true;
                OpenBuildingWorkspaceWindow(building);
            };
            // The index maps to a cell row by row: with 3 columns, index 5 goes to column 2 of row
            // 1.
            Grid.SetColumn(card, index % _buildingColumnCount);
            Grid.SetRow(card, index / _buildingColumnCount);
            _buildingCards.Children.Add(card);
            // Selecting the first card after it is added means a building is selected after every
            // rebuild of a non-empty list.
            if (index == 0)
            {
                SelectBuildingCard(card, building);
            }
        }
        // The status counts all buildings passed in, which matches the number of cards created.
        SetStatus(F("Записи: {0}", "Records: {0}", buildings.Count));
    }
}
