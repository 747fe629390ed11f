using BrileTra.Models;

namespace BrileTra.Views;

/// <summary>
/// Names the workspace's parts call under another name than their definitions carry
/// (AddElementAsync → the embedded registry's BeginAddForFloorAsync) and its small editor-dialog
/// helpers.
/// </summary>
public sealed partial class BuildingWorkspaceWindow
{
    /// <summary>A new element on the floor is entered through the embedded unit registry's editor.</summary>
    private async Task AddElementAsync(BuildingFloorRecord floor)
    {
        EnsureHostedRegistryView();
        await _hostedRegistryWindow!.BeginAddForFloorAsync(floor);
        await LoadFloorsAsync();
    }

    private bool TryGetSelectedEntrance(out BuildingEntranceRecord? entrance)
    {
        entrance = _entrances.FirstOrDefault(item => item.ID == _selectedEntranceId);
        return entrance is not null;
    }

    private ContentDialog CreateEditorDialog(string title, UIElement content) => new()
    {
        XamlRoot = WindowRoot.XamlRoot,
        Title = title,
        Content = new ScrollViewer { Content = content, MaxHeight = 640, HorizontalScrollBarVisibility = ScrollBarVisibility.Disabled },
        PrimaryButtonText = T("Зачувај", "Save"),
        CloseButtonText = T("Откажи", "Cancel"),
        DefaultButton = ContentDialogButton.Primary
    };

    private async Task<ContentDialogResult> ShowEditorDialogAsync(ContentDialog dialog)
    {
        dialog.XamlRoot ??= WindowRoot.XamlRoot;
        return await dialog.ShowAsync();
    }
}
