/*
 * Builds the floor rows of the building workspace and the details pane for whatever is selected.
 * Each floor panel shows the floor number and three count tiles, and clicking or tapping it goes
 * through SelectFloor. SelectFloor clears any element selection, re-renders, and passes the new
 * scope to the hosted registry window. RenderSelectionDetails shows one of three states: an
 * element form, a floor's actions and element chips, or a prompt to select something. Element
 * chips set both selection ids, re-render at once, and then load details in the background. The
 * selection fields, the cached details and _detailEditors are shared by these methods and read by
 * the render calls.
 */
using BrileTra.Models;
using BrileTra.Services;
using Microsoft.UI;
using Microsoft.UI.Dispatching;
using Microsoft.UI.Text;
using Microsoft.UI.Xaml;
using Microsoft.UI.Xaml.Automation;
using Microsoft.UI.Xaml.Controls;
using Microsoft.UI.Xaml.Input;
using Microsoft.UI.Xaml.Media;
using Newtonsoft.Json.Linq;

namespace BrileTra.Views;

public sealed partial class BuildingWorkspaceWindow : Window
{
    /// <summary>
    /// Builds one floor row as a star grid: column 0 holds the floor button and columns 1–3 hold
    /// the count tiles. The selection state is read only while the panel is built, so RenderFloors
    /// must build it again to show a new selection.
    /// </summary>
    private Border CreateFloorPanel(BuildingFloorRecord floor)
    {
        bool selected = _selectedFloorId == floor.ID;
        // The list is materialized because it is counted twice and its ids are also passed to
        // CountMissingChecks.
        var elements = ElementsForFloor(floor).ToList();

        Grid grid = new()
        {
            MinHeight = 58d
        };

        // The star weights add up to 15. On a 600 px wide row the floor button gets 3/15 (120 px)
        // and each tile gets 4/15 (160 px).
        foreach (double proportion in (double[])[3d, 4d, 4d, 4d])
        {
            grid.ColumnDefinitions.Add(new ColumnDefinition
            {
                Width = new GridLength(proportion, GridUnitType.Star)
            });
        }

        StackPanel floorContent = new()
        {
            Orientation = Orientation.Horizontal,
            Spacing = 6d,
            HorizontalAlignment = HorizontalAlignment.Center,
            VerticalAlignment = VerticalAlignment.Center,
            Children =
            {
                new FontIcon
                {
                    // Negative floor numbers get the first glyph. Floor 0 and every floor above it
                    // get the second.
                    Glyph = floor.FloorNumber < 0 ? "\uE74B" : "\uE74A",
                    FontSize = 15d,
                    Foreground = ThemePalette.Brush(WindowRoot, "VelriMexAccentBrush")
                },
                new TextBlock
                {
                    Text = floor.FloorNumber.ToString(System.Globalization.CultureInfo.CurrentCulture),
                    FontWeight = FontWeights.SemiBold
                }
            }
        };

        Button floorButton = new()
        {
            Content = floorContent,
            Padding = new Thickness(0d),
            HorizontalAlignment = HorizontalAlignment.Stretch,
            VerticalAlignment = VerticalAlignment.Stretch,
            HorizontalContentAlignment = HorizontalAlignment.Center,
            Background = new SolidColorBrush(Colors.Transparent),
            BorderThickness = new Thickness(0d)
        };
        // The automation id includes the floor ID, so each floor's button can be targeted on its
        // own.
        AutomationProperties.SetAutomationId(floorButton, $"SelectFloor_{floor.ID}");
        AutomationProperties.SetName(floorButton, T("Избери кат", "Select floor") + " " + floor.FloorNumber);
        floorButton.Click += (_, _) => SelectFloor(floor.ID);
        grid.Children.Add(floorButton);

        // Only an exact, case-sensitive "apartment" counts as an apartment, and everything else
        // goes under Other. For example, 5 elements with 3 apartments show 3 and 2.
        int apartmentCount = elements.Count(item => item.UnitType == "apartment");
        // This is null when no registry window is hosted, and the Deficiencies tile then shows a
        // dash instead of a number.
        var missingCounts = _hostedRegistryWindow?.CountMissingChecks(elements.Select(item => item.ID));
        (string Label, string Value)[] tiles =
        [
            (T("Станови", "Apartments"), apartmentCount.ToString(System.Globalization.CultureInfo.CurrentCulture)),
            (T("Друго", "Other"), (elements.Count - apartmentCount).ToString(System.Globalization.CultureInfo.CurrentCulture)),
            (T("Недостатоци", "Deficiencies"),
                missingCounts?.ToString(System.Globalization.CultureInfo.CurrentCulture) ?? "—")
        ];

        // Each tile goes into column index + 1, because column 0 belongs to the floor button.
        for (int index = 0; index < tiles.Length; index++)
        {
            (string Label, string Value) = tiles[index];

            StackPanel tile = new()
            {
                Spacing = 3d,
                Margin = new Thickness(2d, 5d, 2d, 5d),
                VerticalAlignment = VerticalAlignment.Center,
                Children =
                {
                    new TextBlock
                    {
                        Text = Label,
                        FontSize = 11d,
                        HorizontalAlignment = HorizontalAlignment.Center
                    },
                    new TextBlock
                    {
                        Text = Value,
                        FontSize = 16d,
                        FontWeight = FontWeights.SemiBold,
                        HorizontalAlignment = HorizontalAlignment.Center
                    }
                }
            };
            Grid.SetColumn(tile, index + 1);
            grid.Children.Add(tile);

            // The divider is 1 px wide and aligned left in the tile's own column, so it draws a
            // line on each tile's left edge, including between the button and the first tile. It
            // is not hit-testable, so it never catches a tap meant for the row.
            Border divider = new()
            {
                Width = 1d,
                Margin = new Thickness(0d, 5d, 0d, 5d),
                HorizontalAlignment = HorizontalAlignment.Left,
                Background = ThemePalette.AccentBrush(0.42),
                IsHitTestVisible = false
            };
            Grid.SetColumn(divider, index + 1);
            grid.Children.Add(divider);
        }

        // A selected floor gets a tinted fill and a 2 px full-accent border, while the others get
        // a 1 px border at 0.42 opacity. Tag carries the floor ID that FloorPanel_Tapped reads
        // back.
        Border panel = new()
        {
            MinHeight = 54d,
            Padding = new Thickness(0d),
            Background = selected ? ThemePalette.AccentBrush(0.14) : ThemePalette.Brush(WindowRoot, "VelriMexSurfaceRaisedBrush"),
            BorderBrush = selected ? ThemePalette.AccentBrush(1d) : ThemePalette.AccentBrush(0.42),
            BorderThickness = new Thickness(selected ? 2d : 1d),
            CornerRadius = new CornerRadius(9d),
            Child = grid,
            Tag = floor.ID
        };
        panel.Tapped += FloorPanel_Tapped;
        ToolTipService.SetToolTip(panel, T("Избери го катот за работа", "Select this floor for work"));
        return panel;
    }

    private void FloorPanel_Tapped(object sender, TappedRoutedEventArgs e)
    {
        // Any sender that is not a Border with an int Tag is ignored.
        if (sender is Border border && border.Tag is int floorId)
        {
            SelectFloor(floorId);
        }
    }

    private void SelectFloor(int floorId)
    {
        // Nothing happens only when this floor is already selected and no element is selected. If
        // an element is selected, choosing its floor again clears the element and returns to the
        // floor view.
        if (_selectedFloorId == floorId && !_selectedElementId.HasValue)
        {
            return;
        }

        // The state is updated before both render calls, because they read these fields. The
        // registry window is told about the new entrance and floor scope last.
        _selectedFloorId = floorId;
        _selectedElementId = null;
        _selectedElementDetails = null;
        RenderFloors();
        RenderSelectionDetails();
        _hostedRegistryWindow?.SetScopeContext(_selectedEntranceId, _selectedFloorId);
    }

    /// <summary>
    /// An element belongs to a floor when its FloorID matches. When FloorID is null, it belongs if
    /// it has the same EntranceID and its text Floor parses as an invariant integer equal to the
    /// floor number. For example, Floor "-1" matches floor -1, while text that does not parse never
    /// matches. The ordering is natural unit number, then localized type name, then ID, so ties
    /// still sort the same way every time.
    /// </summary>
    private IEnumerable<BuildingUnitRecord> ElementsForFloor(BuildingFloorRecord floor)
    {
        return _floorElements
            .Where(item =>
                item.FloorID == floor.ID ||
                (!item.FloorID.HasValue &&
                 item.EntranceID == floor.EntranceID &&
                 int.TryParse(item.Floor, System.Globalization.NumberStyles.Integer, System.Globalization.CultureInfo.InvariantCulture, out int elementFloor) &&
                 elementFloor == floor.FloorNumber))
            .OrderBy(item => item.UnitNumber, NaturalUnitNumberComparer.Instance)
            .ThenBy(item => ElementTypeText(item.UnitType), StringComparer.CurrentCultureIgnoreCase)
            .ThenBy(item => item.ID);
    }

    /// <summary>
    /// Only an empty floor at the highest or lowest visible floor number can be deleted. With
    /// visible floors -1, 0, 1 and 2, only an empty -1 or 2 qualifies. A single visible floor is
    /// both the maximum and the minimum. Without visible floors nothing can be deleted, which also
    /// keeps Max and Min off an empty list.
    /// </summary>
    private bool CanDeleteFloor(BuildingFloorRecord floor, int elementCount)
    {
        var floors = VisibleFloors().ToList();
        if (elementCount > 0 || floors.Count == 0)
        {
            return false;
        }

        int maximum = floors.Max(item => item.FloorNumber);
        int minimum = floors.Min(item => item.FloorNumber);
        return floor.FloorNumber == maximum || floor.FloorNumber == minimum;
    }

    private Button CreateFloorActionButton(string glyph, string label, string toolTip)
    {
        StackPanel content = new()
        {
            Orientation = Orientation.Horizontal,
            Spacing = 6d,
            Children =
            {
                new FontIcon { Glyph = glyph, FontSize = 14d }
            }
        };

        // A blank or whitespace label gives an icon-only button, which is what the delete action
        // uses.
        if (!string.IsNullOrWhiteSpace(label))
        {
            content.Children.Add(new TextBlock
            {
                Text = label,
                FontWeight = FontWeights.SemiBold,
                VerticalAlignment = VerticalAlignment.Center
            });
        }

        Button button = new()
        {
            Content = content,
            Height = 36d,
            Padding = new Thickness(10d, 0d, 10d, 0d),
            VerticalAlignment = VerticalAlignment.Center,
            Background = ThemePalette.Brush(WindowRoot, "VelriMexSurfaceRaisedBrush"),
            BorderBrush = ThemePalette.Brush(WindowRoot, "VelriMexBorderBrush"),
            BorderThickness = new Thickness(1d)
        };
        ToolTipService.SetToolTip(button, toolTip);
        return button;
    }

    private Button CreateElementChip(BuildingFloorRecord floor, BuildingUnitRecord element)
    {
        // A selected chip gets a stronger accent fill and a 2 px border, matching the floor panel
        // style.
        bool selected = _selectedElementId == element.ID;
        Button button = new()
        {
            Height = 36d,
            Padding = new Thickness(10d, 0d, 10d, 0d),
            Background = selected
                ? ThemePalette.AccentBrush(0.24)
                : ThemePalette.Brush(WindowRoot, "VelriMexSubtleAccentBrush"),
            BorderBrush = selected ? ThemePalette.AccentBrush(1d) : ThemePalette.Brush(WindowRoot, "VelriMexBorderBrush"),
            BorderThickness = new Thickness(selected ? 2d : 1d),
            CornerRadius = new CornerRadius(8d),
            HorizontalContentAlignment = HorizontalAlignment.Center,
            VerticalContentAlignment = VerticalAlignment.Center,
            Content = new TextBlock
            {
                Text = ElementTypeText(element.UnitType) + " · " + element.UnitNumber,
                FontSize = 12d,
                FontWeight = FontWeights.SemiBold,
                VerticalAlignment = VerticalAlignment.Center
            }
        };
        // Handled is set so this tap is not also handled by ancestors listening without
        // handledEventsToo. The old details are cleared first, so the render shows empty editors
        // until the load finishes. The details are then fetched through RunFloorActionAsync.
        button.Tapped += async (_, args) =>
        {
            args.Handled = true;
            _selectedFloorId = floor.ID;
            _selectedElementId = element.ID;
            _selectedElementDetails = null;
            RenderFloors();
            RenderSelectionDetails();
            _hostedRegistryWindow?.SelectUnitById(element.ID);
            await RunFloorActionAsync(LoadSelectedElementDetailsAsync);
        };
        ToolTipService.SetToolTip(button, T("Избери го елементот за работа", "Select this element for work"));
        return button;
    }

    private async Task LoadSelectedElementDetailsAsync()
    {
        // The id is captured before the await and compared again afterwards. If another chip was
        // selected during a slow load, the stale result is dropped instead of overwriting the
        // newer selection.
        int? selectedId = _selectedElementId;
        if (!selectedId.HasValue)
        {
            // With nothing selected, any cached details are discarded and the pane is redrawn to
            // match.
            _selectedElementDetails = null;
            RenderSelectionDetails();
            return;
        }

        BuildingUnitDetailRecord? details = await _unitRegistryService.LoadDetailAsync(_building.ID, selectedId.Value);
        if (_selectedElementId != selectedId)
        {
            return;
        }

        BuildingUnitRecord? element = _floorElements.FirstOrDefault(item => item.ID == selectedId.Value);
        // When the service returns null, a placeholder record with an empty JSON object is used.
        // Its type comes from the listed element, or "other" if the element is not in the list.
        _selectedElementDetails = details ?? new BuildingUnitDetailRecord
        {
            ObjectID = _building.ID,
            UnitID = selectedId.Value,
            UnitType = element?.UnitType ?? "other",
            DetailsJson = "{}"
        };
        RenderSelectionDetails();
    }

    private void RenderSelectionDetails()
    {
        // The method returns early when the content panel is not available, so it does nothing in
        // that case.
        if (SelectionDetailsContent == null)
        {
            return;
        }

        SelectionDetailsContent.Children.Clear();
        // The editor map is rebuilt on every render, so it only holds the controls of the form now
        // shown.
        _detailEditors.Clear();
        BuildingUnitRecord? selectedElement = _selectedElementId.HasValue
            ? _floorElements.FirstOrDefault(item => item.ID == _selectedElementId.Value)
            : null;

        if (selectedElement != null)
        {
            SelectionDetailsTitleText.Text = $"{ElementTypeText(selectedElement.UnitType)} · {selectedElement.UnitNumber}";
            SelectionDetailsSubtitleText.Text = TF("Детали и проверки за кат {0}", "Details and checks for floor {0}", selectedElement.Floor);
            SelectionDetailsFooter.Visibility = Visibility.Visible;
            SelectionDetailsContent.Children.Add(CreateLegalGuidanceCard(selectedElement.UnitType));

            // Before the details load, DetailsJson is null here, and the form is built from
            // whatever ParseDetails returns for that.
            JObject details = ParseDetails(_selectedElementDetails?.DetailsJson);
            Grid grid = new() { ColumnSpacing = 22d, RowSpacing = 10d };
            grid.ColumnDefinitions.Add(new ColumnDefinition { Width = new GridLength(1d, GridUnitType.Star) });
            grid.ColumnDefinitions.Add(new ColumnDefinition { Width = new GridLength(1d, GridUnitType.Star) });

            IReadOnlyList<DetailField> fields = DetailFieldsFor(selectedElement.UnitType);
            // Fields are laid out two per row, in row index / 2 and column index % 2, and each
            // even index adds a new auto-height row. Five fields give three rows, with the last
            // row using only the left column.
            for (int index = 0; index < fields.Count; index++)
            {
                DetailField field = fields[index];
                int row = index / 2;
                if (index % 2 == 0)
                {
                    grid.RowDefinitions.Add(new RowDefinition { Height = GridLength.Auto });
                }

                // The wrapper is placed in the grid, and the inner control from the out parameter
                // is stored under the field key. If a key appears twice, the later editor replaces
                // the earlier one in the map.
                FrameworkElement editor = CreateDetailEditor(field, details[field.Key], out FrameworkElement actualEditor);
                _detailEditors[field.Key] = actualEditor;
                Grid.SetRow(editor, row);
                Grid.SetColumn(editor, index % 2);
                grid.Children.Add(editor);
            }

            SelectionDetailsContent.Children.Add(grid);
            return;
        }

        // The footer is shown only with the element form, so it is hidden for both the floor view
        // and the empty view.
        SelectionDetailsFooter.Visibility = Visibility.Collapsed;
        if (_selectedFloorId.HasValue)
        {
            // If the selected floor ID is no longer in _floors, the method falls through to the
            // empty state.
            BuildingFloorRecord? floor = _floors.FirstOrDefault(item => item.ID == _selectedFloorId.Value);
            if (floor != null)
            {
                SelectionDetailsTitleText.Text = TF("Кат {0}", "Floor {0}", floor.FloorNumber);
                var floorElements = ElementsForFloor(floor).ToList();
                int count = floorElements.Count;

                StackPanel floorActions = new()
                {
                    Orientation = Orientation.Horizontal,
                    Spacing = 8d
                };
                Button addButton = CreateFloorActionButton(
                    "\uE710",
                    T("Додај", "Add"),
                    T("Додај елемент на овој кат", "Add an element to this floor"));
                // The lambda captures this floor record, so the action uses the floor that was
                // shown when the button was built.
                addButton.Click += async (_, _) => await RunFloorActionAsync(() => AddElementAsync(floor));
                floorActions.Children.Add(addButton);

                // The element count passed here is the same one the subtitle shows, taken from the
                // list matched just above.
                if (CanDeleteFloor(floor, count))
                {
                    Button deleteButton = CreateFloorActionButton(
                        "\uE74D",
                        string.Empty,
                        T("Избриши го празниот краен кат", "Delete this empty outermost floor"));
                    deleteButton.Click += async (_, _) => await RunFloorActionAsync(() => ConfirmDeleteFloorElementsAsync(floor));
                    floorActions.Children.Add(deleteButton);
                }

                SelectionDetailsContent.Children.Add(floorActions);
                foreach (BuildingUnitRecord element in floorElements)
                {
                    SelectionDetailsContent.Children.Add(CreateElementChip(floor, element));
                }

                SelectionDetailsSubtitleText.Text = TF("Регистрирани елементи: {0}", "Registered elements: {0}", count);
                SelectionDetailsContent.Children.Add(CreateInfoText(
                    T("Изберете елемент во катот за да се отвори неговата посебна форма за детали.",
                      "Select an element on this floor to open its type-specific details form.")));
                return;
            }
        }

        // This is reached when there is no floor selection or the selected floor cannot be found.
        SelectionDetailsTitleText.Text = T("Детали за селекцијата", "Selection details");
        SelectionDetailsSubtitleText.Text = T("Нема избран кат или елемент", "No floor or element selected");
        SelectionDetailsContent.Children.Add(CreateInfoText(
            T("Изберете кат, а потоа елемент за да започнете со работа.",
              "Select a floor and then an element to start working.")));
    }

    /// <summary>
    /// The card shows a title and a wrapped message that LegalGuidance returns for the element's
    /// unit type. It is placed above the detail editors.
    /// </summary>
    private Border CreateLegalGuidanceCard(string unitType)
    {
        (string title, string message) = LegalGuidance(unitType);
        StackPanel content = new()
        {
            Spacing = 6d,
            Children =
            {
                new TextBlock
                {
                    Text = title,
                    FontWeight = FontWeights.SemiBold,
                    Foreground = ThemePalette.Brush(WindowRoot, "VelriMexAccentBrush")
                },
                new TextBlock
                {
                    Text = message,
                    TextWrapping = TextWrapping.Wrap,
                    Foreground = ThemePalette.Brush(WindowRoot, "VelriMexMutedTextBrush")
                }
            }
        };

        return new Border
        {
            Padding = new Thickness(14d),
            CornerRadius = new CornerRadius(9d),
            Background = ThemePalette.Brush(WindowRoot, "VelriMexSubtleAccentBrush"),
            BorderBrush = ThemePalette.AccentBrush(0.42),
            BorderThickness = new Thickness(1d),
            Child = content
        };
    }
}
