/*
 * Tells the user that printing this document is unavailable by showing a modal notice; no print
 * job is started.
 */
using System.Net.Http;
using System.Text.Json;
using System.Text.Json.Serialization;
using System.Threading.Tasks;
using Microsoft.UI.Xaml;
using Microsoft.UI.Xaml.Controls;
using Microsoft.UI.Xaml.Input;
using Microsoft.UI.Dispatching;

namespace BrileTra.Views
{
    public sealed partial class VelriMexModuleView : UserControl
    {
        /// <summary>
        /// Returns a Task, so a caller that awaits it resumes only after the dialog is closed.
        /// </summary>
        private async Task PrintButton_Click(object sender, RoutedEventArgs e)
        {
            // A ContentDialog needs XamlRoot set to appear in this control's window; Close is the
            // only button and the default.
            var dialog = new ContentDialog
            {
                XamlRoot = XamlRoot,
                Title = T("Печатење", "Printing"),
                Content = T("Опцијата за печатење на овој документ е привремено исклучена. Засега може да се печатат само фактури.", "Printing this document is temporarily disabled. Only invoices can be printed for now."),
                CloseButtonText = T("Затвори", "Close"),
                DefaultButton = ContentDialogButton.Close
            };

            // The result is ignored because closing is the only choice.
            await dialog.ShowAsync();
        }
    }
}
