/*
 * Cancels a stored invoice chosen from the preview list, recording a reason the user types, and
 * then refetches the housing workspace. The list's selected index is used directly as an index
 * into the preview's invoices array, so both must be in the same order.
 */
using System.Threading.Tasks;
using Microsoft.UI.Xaml;
using Microsoft.UI.Xaml.Controls;
using Newtonsoft.Json.Linq;
using root;

namespace BrileTra.Views;

public sealed partial class HousingWorkspaceView
{
    private async Task CancelInvoiceAsync()
    {
        if (_list.SelectedIndex < 0 || _preview == null) return;
        var obj = A(_preview, "invoices")[_list.SelectedIndex];
        // Entries whose existing_uid is zero or less end here, and no dialog is shown.
        int existing = I(obj, "existing_uid"); if (existing <= 0) return;
        var reason = new TextBox { Header = T("Причина", "Reason"), AcceptsReturn = true };
        if (await new ContentDialog { XamlRoot = XamlRoot, Title = T("Сторнирање со историја", "Cancellation with history"), Content = reason, PrimaryButtonText = T("Сторнирај", "Cancel invoice"), CloseButtonText = T("Назад", "Back") }.ShowAsync() != ContentDialogResult.Primary) return;
        await _gateway.HousingAsync(_connection, "cancel_invoice", _building.ID, new JObject { ["invoice_uid"] = existing, ["reason"] = reason.Text });
        _preview = null; _issue.IsEnabled = false; _workspace = await _gateway.HousingAsync(_connection, "workspace", _building.ID);
        DataSaved?.Invoke();
    }
}
