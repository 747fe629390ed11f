/*
 * Shows a titled message, either in the inline status text or as a modal ContentDialog that the
 * caller can await.
 */
using BrileTra.Services;
using Microsoft.UI;
using Microsoft.UI.Dispatching;
using Microsoft.UI.Xaml;
using Microsoft.UI.Xaml.Controls;
using Microsoft.UI.Xaml.Documents;
using Microsoft.UI.Xaml.Input;
using Microsoft.UI.Xaml.Media;
using Windows.ApplicationModel.DataTransfer;

namespace BrileTra.Views;

public sealed partial class HousingWorkspaceView : UserControl
{
    private async Task ShowMessageAsync(string title, string message)
    {
        // In inline mode the title and message are joined on two lines of the status text, and no
        // dialog opens.
        if (_inline)
        {
            _status.Text = title + "\n" + message;
            return;
        }

        // XamlRoot places the dialog in this view's window.
        var dialog = new ContentDialog
        {
            XamlRoot = XamlRoot,
            Title = title,
            CloseButtonText = T("Затвори", "Close"),
            Content = new TextBlock
            {
                Text = message,
                TextWrapping = TextWrapping.Wrap,
                MaxWidth = 520
            }
        };

        // Completes only when the dialog closes.
        await dialog.ShowAsync();
    }
}
