/*
 * Part of the workspace window that holds the small immutable records for detail fields and floor
 * element choices, plus a check that ties an entrance record to the window's current entrance
 * selection.
 */
using System.IO.Compression;
using Microsoft.UI;
using Microsoft.UI.Input;
using Microsoft.UI.Windowing;
using Microsoft.UI.Xaml;
using Microsoft.UI.Xaml.Automation.Peers;
using Microsoft.UI.Xaml.Controls;
using Microsoft.UI.Xaml.Controls.Primitives;
using Microsoft.UI.Xaml.Input;
using Microsoft.UI.Xaml.Media;
using Microsoft.UI.Xaml.Media.Imaging;
using Microsoft.UI.Xaml.Shapes;
using Microsoft.UI.Xaml.Media.Animation;
using BrileTra.Controls;
using BrileTra.Models;
using BrileTra.Services;
using Windows.ApplicationModel.DataTransfer;
using Windows.ApplicationModel;
using Windows.Foundation;
using Windows.Storage;
using Windows.Storage.Pickers;
using WinRT.Interop;
using Window = Microsoft.UI.Xaml.Window;

namespace BrileTra.Views;

public sealed partial class BuildingWorkspaceWindow : Window
{
    /// <summary>
    /// Minimum and Maximum default to 0 and 999999 when a field doesn't pass its own bounds.
    /// </summary>
    internal sealed record DetailField(
        string Key,
        string MacedonianLabel,
        string EnglishLabel,
        DetailFieldKind Kind,
        double Minimum = 0,
        double Maximum = 999999);

    private sealed record FloorElementOption(string Code, string Label);


    /// <summary>
    /// True only when the entrance's ID equals the stored _selectedEntranceId, so the result
    /// follows whatever selection that field holds at call time.
    /// </summary>
    private bool IsSelectedEntrance(BuildingEntranceRecord item) => item.ID == _selectedEntranceId;
}
