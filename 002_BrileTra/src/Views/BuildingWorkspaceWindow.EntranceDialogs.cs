/*
 * Runs the entrance dialogs of the building workspace: a guarded archive confirmation, a code
 * editor with a duplicate check, and a prompt for the floor-numbering policy, plus a comparer that
 * orders unit numbers naturally. The actions read the shared _entrances, _floors and
 * _floorElements lists and _selectedEntranceId. Each write goes through _entranceService and is
 * followed by LoadFloorsAsync.
 */
using Microsoft.UI;
using Microsoft.UI.Xaml;
using Microsoft.UI.Xaml.Controls;
using Microsoft.UI.Xaml.Markup;
using Microsoft.UI.Xaml.Media;
using BrileTra.Models;

namespace BrileTra.Views;

public sealed partial class BuildingWorkspaceWindow : Window
{
    /// <summary>
    /// Pairs an entrance with its precomputed label, so a selector can show text while its
    /// SelectedItem still yields the record.
    /// </summary>
    private sealed record BuildingEntranceListItem(BuildingEntranceRecord Entrance, string DisplayName);

    /// <summary>
    /// Compares runs of digits by numeric value and other characters without case, so "A2" sorts
    /// before "A10" instead of after it.
    /// </summary>
    private sealed class NaturalUnitNumberComparer : IComparer<string>
    {
        public static NaturalUnitNumberComparer Instance { get; } = new();

        /// <summary>
        /// A null on either side is compared as an empty string.
        /// </summary>
        public int Compare(string? left, string? right)
        {
            left ??= string.Empty;
            right ??= string.Empty;
            var leftIndex = 0;
            var rightIndex = 0;
            while (leftIndex < left.Length && rightIndex < right.Length)
            {
                var leftDigit = char.IsDigit(left[leftIndex]);
                var rightDigit = char.IsDigit(right[rightIndex]);
                if (leftDigit && rightDigit)
                {
                    var leftEnd = leftIndex;
                    var rightEnd = rightIndex;
                    while (leftEnd < left.Length && char.IsDigit(left[leftEnd])) leftEnd++;
                    while (rightEnd < right.Length && char.IsDigit(right[rightEnd])) rightEnd++;
                    var leftStart = leftIndex;
                    var rightStart = rightIndex;
                    while (leftStart < leftEnd - 1 && left[leftStart] == '0') leftStart++;
                    while (rightStart < rightEnd - 1 && right[rightStart] == '0') rightStart++;
                    var leftLength = leftEnd - leftStart;
                    var rightLength = rightEnd - rightStart;
                    // The longer significant run is the larger number. Comparing lengths and then
                    // digits avoids parsing, so very long runs cannot overflow.
                    if (leftLength != rightLength) return leftLength.CompareTo(rightLength);
                    for (var index = 0; index < leftLength; index++)
                    {
                        var difference = left[leftStart + index].CompareTo(right[rightStart + index]);
                        if (difference != 0) return difference;
                    }
                    leftIndex = leftEnd;
                    rightIndex = rightEnd;
                    continue;
                }
                var comparison = char.ToUpperInvariant(left[leftIndex]).CompareTo(char.ToUpperInvariant(right[rightIndex]));
                if (comparison != 0) return comparison;
                leftIndex++;
                rightIndex++;
            }
            // If every run and character ties, the shorter string sorts first. For example "7" and
            // "07" tie digit by digit, so "7" comes before "07".
            return left.Length.CompareTo(right.Length);
        }
    }

    /// <summary>
    /// The checks run in a fixed order: contents, then main status, then the count. As a result
    /// only a non-main entrance is archived, and only while at least one other entrance exists.
    /// </summary>
    private async Task EnsureMainEntranceBeforeArchiveAsync()
    {
        var selectedEntrance = _entrances.FirstOrDefault(item => item.ID == _selectedEntranceId);
        if (selectedEntrance is null)
            return;
        // Every floor of the entrance blocks archiving, while elements block it only while they
        // are not archived.
        if (_floors.Any(item => item.EntranceID == selectedEntrance.ID) || _floorElements.Any(item => item.EntranceID == selectedEntrance.ID && !item.IsArchived))
        {
            await ShowInformationAsync(T("Влезот не може да се архивира", "The entrance cannot be archived"), T("Прво архивирајте ги неговите катови и елементи.", "Archive its floors and elements first."));
            return;
        }
        if (selectedEntrance.IsMain && _entrances.Count > 1)
        {
            await ShowInformationAsync(T("Изберете друг главен влез", "Choose another main entrance"), T("Пред архивирање означете друг влез како главен.", "Mark another entrance as main before archiving this one."));
            return;
        }
        if (_entrances.Count <= 1)
        {
            await ShowInformationAsync(T("Потребен е најмалку еден влез", "At least one entrance is required"), T("Зградата мора да има најмалку еден активен влез.", "The building must have at least one active entrance."));
            return;
        }
        // Close is the default button, so Enter cancels the archive rather than confirming it.
        var dialog = new ContentDialog
        {
            XamlRoot = WindowRoot.XamlRoot,
            Title = T("Архивирање влез", "Archive entrance"),
            Content = _localization.Format("Да се архивира {0}?", "Archive {0}?", EntranceDisplayName(selectedEntrance)),
            PrimaryButtonText = T("Архивирај", "Archive"),
            CloseButtonText = T("Откажи", "Cancel"),
            DefaultButton = ContentDialogButton.Close
        };
        if (await dialog.ShowAsync() != ContentDialogResult.Primary)
            return;
        await _entranceService.ArchiveAsync(selectedEntrance);
        // The selection is cleared before the reload so it does not point at the archived
        // entrance.
        _selectedEntranceId = null;
        await LoadFloorsAsync();
    }

    private async void ChangeEntranceCode_Click(object sender, RoutedEventArgs e)
    {
        if (!TryGetSelectedEntrance(out var entrance))
            return;
        // The null-forgiving operator relies on TryGetSelectedEntrance setting entrance whenever
        // it returns true.
        var codeBox = new TextBox { Text = entrance!.Code ?? string.Empty };
        var validation = new TextBlock { Foreground = new SolidColorBrush(Colors.Firebrick) };
        var panel = new StackPanel { Spacing = 8 };
        panel.Children.Add(codeBox);
        panel.Children.Add(validation);
        var dialog = new ContentDialog
        {
            XamlRoot = WindowRoot.XamlRoot,
            Title = T("Ознака за влез", "Entrance code"),
            Content = panel,
            PrimaryButtonText = T("Зачувај", "Save"),
            CloseButtonText = T("Откажи", "Cancel"),
            DefaultButton = ContentDialogButton.Primary
        };
        // Setting args.Cancel keeps the dialog open with the message shown, so an invalid code
        // never ends ShowAsync as Primary. The duplicate check excludes this entrance and ignores
        // case under the current culture.
        dialog.PrimaryButtonClick += (_, args) =>
        {
            var code = codeBox.Text.Trim();
            if (string.IsNullOrWhiteSpace(code))
            {
                validation.Text = T("Внесете ознака за влезот.", "Enter an entrance code.");
                args.Cancel = true;
                return;
            }
            if (_entrances.Any(item => item.ID != entrance.ID && item.Code.Equals(code, StringComparison.CurrentCultureIgnoreCase)))
            {
                validation.Text = T("Веќе постои активен влез со оваа ознака.", "An active entrance with this code already exists.");
                args.Cancel = true;
            }
        };
        dialog.Opened += (_, _) => { codeBox.Focus(FocusState.Programmatic); codeBox.SelectAll(); };
        // The duplicate check runs again after the dialog closes. On a match the message is set
        // and the dialog is shown again with the typed code.
        while (await dialog.ShowAsync() is ContentDialogResult.Primary)
        {
            var code = codeBox.Text.Trim();
            // A code equal to the current one ignoring case writes nothing, so changing only the
            // case, for example "a" to "A", is not saved.
            if (string.Equals(code, entrance.Code, StringComparison.CurrentCultureIgnoreCase))
                return;
            if (!_entrances.Any(item => item.ID != entrance.ID && item.Code.Equals(code, StringComparison.CurrentCultureIgnoreCase)))
            {
                await _entranceService.ChangeCodeAsync(entrance, code);
                await LoadFloorsAsync();
                return;
            }
            validation.Text = T("Веќе постои активен влез со оваа ознака.", "An active entrance with this code already exists.");
        }
    }

    /// <summary>
    /// Primary maps to 0, Secondary to 1, and Cancel or any other close to null. DefaultButton None
    /// means Enter picks no policy by accident.
    /// </summary>
    private async Task<int?> AskNumberingCounterOverrideAsync()
    {
        var dialog = new ContentDialog
        {
            XamlRoot = WindowRoot.XamlRoot,
            Title = T("Како се нумерира почетниот кат?", "How is the starting floor numbered?"),
            Content = new TextBlock
            {
                Text = T("Изберете ја политиката на оваа зграда. Законот го врзува почетокот на нумерацијата на становите со приземјето, но не ја пропишува ознаката 0 или 1 за самиот кат.", "Choose this building's policy. The Housing Law starts apartment numbering from the ground floor, but does not prescribe whether the floor itself is labelled 0 or 1."),
                TextWrapping = TextWrapping.Wrap,
                MaxWidth = 520
            },
            PrimaryButtonText = T("0 - приземје", "0 - ground floor"),
            SecondaryButtonText = T("1 - прв кат", "1 - first floor"),
            CloseButtonText = T("Откажи", "Cancel"),
            DefaultButton = ContentDialogButton.None
        };
        return await dialog.ShowAsync() switch
        {
            ContentDialogResult.Primary => 0,
            ContentDialogResult.Secondary => 1,
            _ => null
        };
    }
}
