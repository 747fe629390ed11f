/*
 * Builds the building workspace's floor view and its entrance dialogs. LoadFloorsAsync reloads
 * entrances, floors and units, then reconciles the stored entrance, floor and element selections
 * against the fresh data. It then redraws the view and pushes the new structure and scope to the
 * hosted registry window. SelectEntranceAsync edits an entrance in a modal dialog and returns the
 * edited record without saving it. ConfirmDeleteFloorElementsAsync archives an empty edge floor
 * and reloads everything through LoadFloorsAsync.
 */
using BrileTra.Infrastructure;
using BrileTra.Models;
using BrileTra.Services;
using Microsoft.UI.Xaml;
using Microsoft.UI.Xaml.Controls;

namespace BrileTra.Views;

public sealed partial class BuildingWorkspaceWindow : Window
{
    internal enum DetailFieldKind { Text, Number, Toggle }

    private async Task LoadFloorsAsync()
    {
        // The previous selection is captured before the reload. It is kept if that entrance still
        // exists; otherwise the main entrance is chosen, then the first one, then null when there
        // are none.
        var selectedEntranceId = _selectedEntranceId;
        _entrances = await _entranceService.LoadAndMigrateAsync(_building.ID);
        _selectedEntranceId = _entrances.Any(item => item.ID == selectedEntranceId)
            ? selectedEntranceId
            : (_entrances.FirstOrDefault(item => item.IsMain) ?? _entrances.FirstOrDefault())?.ID;

        // Both tables are read in one batch, and Rows(0) and Rows(1) follow the request order.
        // Floors with an archived status are excluded by the query, while units are filtered after
        // mapping.
        var batch = await _gateway.ReadTablesAsync(_connection, [
            new("managed_object_floors", $"object_id = {_building.ID} and (status is null or status <> 'archived')", "floor_number desc, id", ""),
            new("managed_object_units", $"object_id = {_building.ID}", "entrance_id, floor_id, entrance, floor, unit_number, id", "")]);
        _floors = batch.Rows(0).Select(BuildingFloorService.Map).ToList();
        _floorElements = batch.Rows(1).Select(BuildingUnitRegistryService.MapUnit).Where(item => !item.IsArchived).ToList();
        // Drops a floor selection whose floor no longer exists in the reloaded list.
        if (_selectedFloorId.HasValue && _floors.All(item => item.ID != _selectedFloorId.Value)) _selectedFloorId = null;
        // A selected element that vanished clears both its id and its cached details. If it still
        // exists, the floor selection is moved to that element's floor, which is null when the
        // element has no FloorID.
        if (_selectedElementId.HasValue && _floorElements.All(item => item.ID != _selectedElementId.Value))
        {
            _selectedElementId = null;
            _selectedElementDetails = null;
        }
        else if (_selectedElementId.HasValue)
        {
            _selectedFloorId = _floorElements.FirstOrDefault(item => item.ID == _selectedElementId.Value)?.FloorID;
        }
        // The selector and floor rendering run before the details load, so the details load
        // against the reconciled selection. The registry window, if one is hosted, receives the
        // data last.
        RefreshEntranceSelector();
        RenderFloors();
        await LoadSelectedElementDetailsAsync();
        _hostedRegistryWindow?.SetStructureData(_entrances, _floors);
        _hostedRegistryWindow?.SetScopeContext(_selectedEntranceId, _selectedFloorId);
    }

    /// <summary>
    /// Works on a copy of source, so cancelling leaves the caller's record unchanged. Returns null
    /// on cancel and never persists anything.
    /// </summary>
    private async Task<BuildingEntranceRecord?> SelectEntranceAsync(BuildingEntranceRecord? source)
    {
        // A new entrance gets SortOrder equal to the count plus one; with 3 existing entrances it
        // gets 4. It is marked main only when it is the first entrance.
        var entrance = source == null
            ? new BuildingEntranceRecord
            {
                ObjectID = _building.ID,
                Code = NextEntranceCode(),
                SortOrder = _entrances.Count + 1,
                IsMain = _entrances.Count == 0
            }
            : new BuildingEntranceRecord
            {
                ID = source.ID,
                ObjectID = source.ObjectID,
                Code = source.Code,
                Name = source.Name,
                AddressSuffix = source.AddressSuffix,
                SortOrder = source.SortOrder,
                IsMain = source.IsMain,
                Note = source.Note,
                Status = source.Status
            };

        var codeBox = new TextBox { Header = T("Ознака", "Code"), Text = entrance.Code, MaxLength = 30 };
        var nameBox = new TextBox { Header = T("Назив (по избор)", "Name (optional)"), Text = entrance.Name, MaxLength = 100 };
        var addressBox = new TextBox { Header = T("Адресна ознака/суфикс (по избор)", "Address label/suffix (optional)"), Text = entrance.AddressSuffix, MaxLength = 50 };
        // A SortOrder of zero or less falls back to the count plus one, within the box's range of
        // 1 to 999.
        var orderBox = new NumberBox { Header = T("Редослед", "Order"), Minimum = 1, Maximum = 999, Value = entrance.SortOrder > 0 ? entrance.SortOrder : _entrances.Count + 1, SpinButtonPlacementMode = NumberBoxSpinButtonPlacementMode.Compact };
        var mainBox = new CheckBox { Content = T("Главен влез", "Main entrance"), IsChecked = entrance.IsMain };
        var validation = new TextBlock { Foreground = ThemePalette.Brush(WindowRoot, "VelriMexErrorBrush"), TextWrapping = TextWrapping.Wrap };
        var panel = new StackPanel { Width = 440, Spacing = 10 };
        panel.Children.Add(codeBox);
        panel.Children.Add(nameBox);
        panel.Children.Add(addressBox);
        panel.Children.Add(orderBox);
        panel.Children.Add(mainBox);
        panel.Children.Add(validation);
        var dialog = new ContentDialog
        {
            XamlRoot = WindowRoot.XamlRoot,
            Title = source == null ? T("Нов влез", "New entrance") : T("Измени влез", "Edit entrance"),
            Content = panel,
            PrimaryButtonText = T("Зачувај", "Save"),
            CloseButtonText = T("Откажи", "Cancel"),
            DefaultButton = ContentDialogButton.Primary
        };
        // The checks run in order: the code is empty, then an archived entrance takes a different
        // code already held by another entrance, then any other entrance uses the same code
        // ignoring case. The first match sets the message.
        dialog.PrimaryButtonClick += (_, args) =>
        {
            if (string.IsNullOrWhiteSpace(codeBox.Text))
                validation.Text = T("Внесете ознака на влезот.", "Enter an entrance code.");
            else if (string.Equals(entrance.Status, "archived", StringComparison.OrdinalIgnoreCase)
                && !string.Equals(entrance.Code?.Trim(), codeBox.Text.Trim(), StringComparison.OrdinalIgnoreCase)
                && _entrances.Any(item => item.ID != entrance.ID && string.Equals(item.Code?.Trim(), codeBox.Text.Trim(), StringComparison.OrdinalIgnoreCase)))
                validation.Text = T("Ознаката на архивираниот влез не може да се користи повторно.", "An archived entrance code cannot be reused.");
            else if (_entrances.Any(item => item.ID != entrance.ID && string.Equals(item.Code, codeBox.Text.Trim(), StringComparison.OrdinalIgnoreCase)))
                validation.Text = T("Ознаката на влезот мора да биде уникатна.", "The entrance code must be unique.");
            else return;
            // Reached only when a check fails. Cancelling keeps the dialog open so the message
            // stays visible.
            args.Cancel = true;
        };
        dialog.Opened += (_, _) => codeBox.Focus(FocusState.Programmatic);
        if (await dialog.ShowAsync() != ContentDialogResult.Primary) return null;
        entrance.Code = codeBox.Text.Trim();
        entrance.Name = nameBox.Text.Trim();
        entrance.AddressSuffix = addressBox.Text.Trim();
        // The NumberBox reports NaN when it is cleared, which falls back to the count plus one.
        // Otherwise the cast truncates the value.
        entrance.SortOrder = double.IsNaN(orderBox.Value) ? _entrances.Count + 1 : (int)orderBox.Value;
        entrance.IsMain = mainBox.IsChecked == true;
        return entrance;
    }

    private async Task ConfirmDeleteFloorElementsAsync(BuildingFloorRecord floor)
    {
        // The floor is passed to CanDeleteFloor with its element count, and the method stops
        // unless that check allows it.
        if (!CanDeleteFloor(floor, ElementsForFloor(floor).Count())) return;
        var dialog = new ContentDialog
        {
            XamlRoot = WindowRoot.XamlRoot,
            Title = _localization.Format("Бришење кат {0}", "Delete floor {0}", floor.FloorNumber),
            Content = T("Катот е празен и е на крајот на зградата. Да се избрише?", "This floor is empty and is at the edge of the building. Delete it?"),
            PrimaryButtonText = T("Избриши", "Delete"),
            CloseButtonText = T("Откажи", "Cancel"),
            DefaultButton = ContentDialogButton.Close
        };
        if (await dialog.ShowAsync() != ContentDialogResult.Primary) return;
        // The floor is archived, and the reload then hides it through the status filter in the
        // floor query.
        await _floorService.ArchiveAsync(floor);
        if (_selectedFloorId == floor.ID) _selectedFloorId = null;
        // The element selection is cleared unconditionally before the reload re-reconciles the
        // selections.
        _selectedElementId = null;
        await LoadFloorsAsync();
    }

    private async Task ShowMessageAsync(string title, string message)
    {
        await new ContentDialog { XamlRoot = WindowRoot.XamlRoot, Title = title, Content = message, CloseButtonText = T("Затвори", "Close") }.ShowAsync();
    }

}
