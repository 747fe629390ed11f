/*
 * Shows a message in a modal dialog and finishes only once the user closes it.
 */
using Microsoft.UI;
using Microsoft.UI.Text;
using Microsoft.UI.Windowing;
using Microsoft.UI.Xaml;
using Microsoft.UI.Xaml.Controls;
using Microsoft.UI.Xaml.Input;
using Microsoft.UI.Xaml.Media;
using WinRT.Interop;

namespace BrileTra.Views
{
    public sealed partial class BuildingWindow : Window
    {
        private async System.Threading.Tasks.Task ShowMessageAndWait(string message)
        {
            // WinUI 3 dialogs need XamlRoot set to the window's tree, or ShowAsync fails.
            var dialog = new ContentDialog { XamlRoot = WindowRoot.XamlRoot, Title = "VelriMex 2", Content = message, CloseButtonText = T("Затвори", "Close") };
            await dialog.ShowAsync();
        }
    }
}
