/*
 * Builds two modal dialogs in code for the module view. The first collects a resident's building
 * and seven text values and returns them as a ResidentEditorResult. The second lets the user
 * search a list of buildings and pick one. Each dialog counts as accepted through its primary
 * button or through another gesture: Enter in a field, or a double-tap in the list. A local flag
 * lets that gesture count even when ShowAsync does not report Primary. Cancelling returns null.
 */
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using System.Runtime.InteropServices;
using System.Text.Json;
using System.Threading.Tasks;
using Windows.Storage;
using Microsoft.UI;
using Microsoft.UI.Xaml;
using Microsoft.UI.Xaml.Controls;
using Microsoft.UI.Xaml.Controls.Primitives;
using Microsoft.UI.Xaml.Input;
using Microsoft.UI.Xaml.Media;
using BrileTra.Infrastructure;
using BrileTra.Services;
using Microsoft.UI.Xaml.Media.Animation;
using Windows.ApplicationModel.DataTransfer;
using Windows.UI.Notifications;
using WinRT.Interop;
using root;
using Microsoft.Win32;

namespace BrileTra.Views;

public sealed partial class VelriMexModuleView : UserControl
{
    /// <summary>
    /// Preselects a building from the resident's Object_ID, then _selectedResidentBuilding, then
    /// the first entry of _buildings. If _buildings is empty, the method returns null however the
    /// dialog closes. Result values are in field order: name, surname, PID, apartment, phone, area,
    /// fund per m².
    /// </summary>
    private async Task<ResidentEditorResult?> ShowResidentEditorAsync(root.Resident? resident)
    {
        TextBlock? selectedBuildingText = null;
        Button? selectedBuildingButton = null;
        TextBox[]? fields = null;
        ContentDialog? dialog = null;
        // For example, with no resident and no selected building the ID is null, so the first
        // lookup's predicate matches nothing and the first building is used.
        int? selectedBuildingId = resident?.Object_ID ?? _selectedResidentBuilding?.ID;
        Managed_Object? selectedBuilding = _buildings.FirstOrDefault(building => selectedBuildingId != null && building.ID == selectedBuildingId) ??
                                          _buildings.FirstOrDefault();
        selectedBuildingText = new TextBlock
        {
            Text = selectedBuilding?.Name ?? T("Избери зграда", "Select building"),
            TextTrimming = TextTrimming.CharacterEllipsis
        };
        var buildingButtonContent = new Grid();
        buildingButtonContent.ColumnDefinitions.Add(new ColumnDefinition { Width = new GridLength(1, GridUnitType.Star) });
        buildingButtonContent.ColumnDefinitions.Add(new ColumnDefinition { Width = GridLength.Auto });
        buildingButtonContent.Children.Add(selectedBuildingText);
        buildingButtonContent.Children.Add(new FontIcon { Glyph = "\uE70D", FontSize = 11 });
        selectedBuildingButton = new Button
        {
            MinWidth = 390,
            HorizontalContentAlignment = HorizontalAlignment.Stretch,
            Content = buildingButtonContent
        };
        // The arrow icon was added second, so it is child 1. Putting it in the Auto column keeps
        // it to the right of the star-width text.
        if (selectedBuildingButton.Content is Grid selectedBuildingContent &&
            selectedBuildingContent.Children[1] is FrameworkElement selectedBuildingArrow)
        {
            Grid.SetColumn(selectedBuildingArrow, 1);
        }

        // The callback updates the captured locals, so the check after the dialog closes sees the
        // building picked in the flyout.
        selectedBuildingButton.Flyout = CreateBuildingSearchFlyout(building =>
        {
            selectedBuilding = building;
            selectedBuildingId = building.ID;
            if (selectedBuildingText is not null)
            {
                selectedBuildingText.Text = selectedBuilding.Name;
            }
        });

        var content = new StackPanel { Spacing = 6 };
        content.Children.Add(new TextBlock { Text = T("Зграда", "Building") });
        content.Children.Add(selectedBuildingButton);

        // Order matters: indexes 5 and 6 are the numeric fields wired and laid out below. They are
        // formatted with the invariant culture, so decimals show a '.' separator.
        var residentFields = new (string Header, string Text)[]
        {
            (T("Име", "Name"), resident?.Name ?? ""),
            (T("Презиме", "Surname"), resident?.Surname ?? ""),
            (T("ЕМБГ", "Personal ID"), resident?.PID ?? ""),
            (T("Стан", "Apartment"), resident?.House_Number ?? ""),
            (T("Телефон", "Phone"), resident?.Phone ?? ""),
            (T("Површина m²", "Area m²"), resident?.M2?.ToString(CultureInfo.InvariantCulture) ?? ""),
            (T("Фонд по m²", "Fund per m²"), resident?.M2_Price?.ToString(CultureInfo.InvariantCulture) ?? ""),
        };

        fields = residentFields.Select(item => new TextBox
        {
            Header = item.Header,
            Text = item.Text,
            MinWidth = 390
        }).ToArray();
        // Cancels any edit whose resulting text fails IsDecimalInput, so pasted text is filtered
        // as well as typed keys.
        fields[5].BeforeTextChanging += (_, args) => args.Cancel = !IsDecimalInput(args.NewText);
        fields[6].BeforeTextChanging += (_, args) => args.Cancel = !IsDecimalInput(args.NewText);

        var commonFields = new StackPanel { Spacing = 10 };
        commonFields.Children.Add(content);
        // Only the first five fields are stacked here; the two numeric fields share one row below.
        for (int i = 0; i < 5; i++)
            commonFields.Children.Add(fields[i]);

        // Clears the 390 minimum so the two fields can share the row in equal star columns.
        fields[5].MinWidth = 0;
        fields[6].MinWidth = 0;
        fields[5].HorizontalAlignment = HorizontalAlignment.Stretch;
        fields[6].HorizontalAlignment = HorizontalAlignment.Stretch;

        var m2Grid = new Grid
        {
            ColumnSpacing = 10
        };
        m2Grid.ColumnDefinitions.Add(new ColumnDefinition { Width = new GridLength(1, GridUnitType.Star) });
        m2Grid.ColumnDefinitions.Add(new ColumnDefinition { Width = new GridLength(1, GridUnitType.Star) });
        m2Grid.Children.Add(fields[5]);
        m2Grid.Children.Add(fields[6]);
        Grid.SetColumn(fields[6], 1);
        commonFields.Children.Add(m2Grid);

        dialog = new ContentDialog
        {
            XamlRoot = XamlRoot,
            Title = resident is null ? T("Нов станар", "New resident") : T("Измени станар", "Edit resident"),
            Content = new ScrollViewer
            {
                Content = commonFields,
                MaxHeight = 560
            },
            PrimaryButtonText = T("Зачувај", "Save"),
            CloseButtonText = T("Откажи", "Cancel"),
            DefaultButton = ContentDialogButton.Primary
        };
        bool submittedWithEnter = false;
        for (int i = 0; i < fields.Length; i++)
        {
            int fieldIndex = i;
            fields[i].KeyDown += (_, args) =>
            {
                if (args.Key is not (Windows.System.VirtualKey.Enter or Windows.System.VirtualKey.Accept))
                    return;
                // Marks the key as handled so the event is not routed further to parent controls.
                args.Handled = true;
                // The flag is set before submitting so that acceptance by Enter still counts when
                // ShowAsync does not return Primary.
                submittedWithEnter = true;
                _ = SubmitDialogOnNextUiTickAsync(dialog, fields);
            };
        }

        dialog.Opened += (_, _) =>
        {
            _ = RunUiAsync(() =>
            {
                // Focus and select-all are queued through RunUiAsync rather than run directly in
                // the Opened handler.
                fields[0].Focus(FocusState.Programmatic);
                fields[0].SelectAll();
            });
        };

        var result = await dialog.ShowAsync();
        // Returns null when the dialog was neither saved nor submitted with Enter, or when no
        // building is available.
        if ((result != ContentDialogResult.Primary && !submittedWithEnter) || selectedBuilding == null)
            return null;

        // Values are trimmed. The two numeric entries are then passed through
        // NormalizeResidentNumericValue before the result is built.
        var values = fields.Select(field => field.Text.Trim()).ToArray();
        values[5] = NormalizeResidentNumericValue(values[5]);
        values[6] = NormalizeResidentNumericValue(values[6]);
        return new ResidentEditorResult(selectedBuilding, values);
    }

    /// <summary>
    /// Returns the chosen building, or null on cancel or when nothing valid is selected. The Add
    /// button stays disabled until the list has a valid selection.
    /// </summary>
    private async Task<Managed_Object?> ShowBuildingPickerAsync(IReadOnlyList<Managed_Object> buildings)
    {
        var visibleBuildings = buildings.ToList();
        var search = new AutoSuggestBox
        {
            Width = 440,
            Height = 36,
            MinHeight = 36,
            PlaceholderText = T("Пребарај згради", "Search buildings"),
            QueryIcon = new SymbolIcon(Symbol.Find)
        };
        var list = new ListView
        {
            Width = 440,
            Height = 360,
            SelectionMode = ListViewSelectionMode.Single
        };

        var dialog = new ContentDialog
        {
            XamlRoot = XamlRoot,
            Title = T("Додај ставка во зграда", "Add item to building"),
            Content = new StackPanel
            {
                Spacing = 10,
                Children = { search, list }
            },
            PrimaryButtonText = T("Додај", "Add"),
            CloseButtonText = T("Откажи", "Cancel"),
            DefaultButton = ContentDialogButton.Primary,
            IsPrimaryButtonEnabled = false
        };
        bool acceptedByDoubleClick = false;

        void ApplyFilter()
        {
            // Matching ignores case and tests both the name and the decimal ID. For example, the
            // query "12" matches ID 112 and any name containing "12".
            var query = search.Text?.Trim().ToLowerInvariant() ?? "";
            visibleBuildings = string.IsNullOrWhiteSpace(query)
                ? buildings.ToList()
                : buildings.Where(building =>
                    (building.Name ?? "").ToLowerInvariant().Contains(query) ||
                    building.ID.ToString().Contains(query)).ToList();

            // The list shows anonymous projections. visibleBuildings is kept in the same order, so
            // SelectedIndex maps straight back to a Managed_Object.
            list.ItemsSource = visibleBuildings.Select(building => new
            {
                Name = building.Name ?? "",
                Id = $"ID {building.ID}"
            }).ToList();
            // Keeps a selection after filtering. If the filter leaves no items, the index stays
            // out of range and Add is disabled.
            if (visibleBuildings.Count > 0 && (list.SelectedIndex < 0 || list.SelectedIndex >= visibleBuildings.Count))
                list.SelectedIndex = 0;
            dialog.IsPrimaryButtonEnabled = list.SelectedIndex >= 0 && list.SelectedIndex < visibleBuildings.Count;
        }

        search.TextChanged += (_, _) => ApplyFilter();
        list.SelectionChanged += (_, _) => dialog.IsPrimaryButtonEnabled = list.SelectedIndex >= 0 && list.SelectedIndex < visibleBuildings.Count;
        // A double-tap only accepts when the selection is in range. Hide closes the dialog without
        // a Primary result, so the flag records the acceptance.
        list.DoubleTapped += (_, _) =>
        {
            if (list.SelectedIndex < 0 || list.SelectedIndex >= visibleBuildings.Count)
                return;
            acceptedByDoubleClick = true;
            dialog.Hide();
        };
        // Fills the list and sets the initial selection before the dialog opens.
        ApplyFilter();

        var result = await dialog.ShowAsync();
        // The bounds are checked again because a filter or double-tap may have left the selection
        // outside the visible list.
        if ((result != ContentDialogResult.Primary && !acceptedByDoubleClick) ||
            list.SelectedIndex < 0 || list.SelectedIndex >= visibleBuildings.Count)
            return null;

        return visibleBuildings[list.SelectedIndex];
    }
}
