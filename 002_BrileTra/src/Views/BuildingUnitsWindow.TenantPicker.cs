/*
 * Provides two modal dialogs for the building-unit window: a yes/no confirmation and a tenant
 * picker. The picker keeps only non-archived parties whose role is exactly "tenant", sorts them by
 * display name, and lists each with masked contact details. It returns the chosen party record, or
 * null when there are no tenants or the user cancels.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using Microsoft.UI.Xaml;
using Microsoft.UI.Xaml.Controls;
using BrileTra.Models;
using BrileTra.Services;

namespace BrileTra.Views
{
    public sealed partial class BuildingUnitsWindow : Window
    {
        /// <summary>
        /// Returns true only when the primary "Yes" button is pressed; "No", Escape or any other
        /// dismissal yields false.
        /// </summary>
        private async System.Threading.Tasks.Task<bool> ConfirmAsync(string message)
        {
            // The close button is the default, so pressing Enter answers "No".
            ContentDialog dialog = new ContentDialog { XamlRoot = WindowRoot.XamlRoot, Title = Title, Content = message, PrimaryButtonText = T("Да", "Yes"), CloseButtonText = T("Не", "No"), DefaultButton = ContentDialogButton.Close };
            return await dialog.ShowAsync() == ContentDialogResult.Primary;
        }
        // Choose an active tenant from this unit's parties.
        private async System.Threading.Tasks.Task<BuildingUnitPartyRecord?> SelectTenantAsync(BuildingUnitRecord unit)
        {
            // The role check is an exact, case-sensitive match, so a null role or "Tenant" is left
            // out.
            var tenants = unit.Parties.Where(party => !party.IsArchived && party.Role is "tenant")
                .OrderBy(party => party.DisplayName, StringComparer.CurrentCultureIgnoreCase).ToList();
            // With no tenants, the dialog never opens and the caller gets null, exactly as if the
            // user had cancelled.
            if (tenants.Count == 0)
            {
                ShowError(T("Нема достапни лица со улога „Закупец“. Прво внесете лице со улога „Закупец“ во секцијата „Сопственици и корисници“.", "There are no available people with the Tenant role. First add a person with the Tenant role in the Owners and occupants section."));
                return null;
            }
            var list = new ListView { SelectionMode = ListViewSelectionMode.Single, MinWidth = 520, MinHeight = 280, MaxHeight = 430 };
            foreach (BuildingUnitPartyRecord tenant in tenants)
            {
                string name = string.IsNullOrWhiteSpace(tenant.DisplayName) ? T("Лице без име", "Unnamed person") : tenant.DisplayName.Trim();
                var details = new List<string>();
                // Shows only the last four characters of the trimmed ID, so "1234567" becomes "ID
                // ***4567"; Math.Max keeps shorter IDs whole, so "12" becomes "ID ***12".
                if (!string.IsNullOrWhiteSpace(tenant.PersonalID)) details.Add("ID ***" + tenant.PersonalID.Trim()[Math.Max(0, tenant.PersonalID.Trim().Length - 4)..]);
                if (!string.IsNullOrWhiteSpace(tenant.Phone)) details.Add(MaskPhone(tenant.Phone));
                if (!string.IsNullOrWhiteSpace(tenant.Email)) details.Add(MaskEmail(tenant.Email));
                // The record is stored in Tag so the selected row can be mapped back to its party.
                list.Items.Add(new ListViewItem { Tag = tenant, Padding = new Thickness(12, 9, 12, 9), Content = new StackPanel { Spacing = 3, Children =
                {
                    new TextBlock { Text = name, FontSize = 16, FontWeight = Microsoft.UI.Text.FontWeights.SemiBold },
                    new TextBlock { Text = details.Count == 0 ? T("Нема дополнителни податоци", "No additional details") : string.Join(" · ", details), Foreground = ThemePalette.Brush(WindowRoot, "VelriMexMutedTextBrush") }
                }}});
            }
            var stack = new StackPanel { Spacing = 10 };
            stack.Children.Add(new TextBlock { Text = T("Изберете лице со улога „Закупец“ за овој посебен дел.", "Select a person with the Tenant role for this unit."), TextWrapping = TextWrapping.Wrap });
            stack.Children.Add(list);
            // Continue starts disabled, and there is no default button, so Enter cannot confirm
            // before a row is picked.
            var dialog = new ContentDialog { XamlRoot = WindowRoot.XamlRoot, Title = T("Избери закупец за договорот", "Select tenant for the lease"), Content = stack, PrimaryButtonText = T("Продолжи", "Continue"), CloseButtonText = T("Откажи", "Cancel"), IsPrimaryButtonEnabled = false, DefaultButton = ContentDialogButton.None };
            list.SelectionChanged += (_, __) => dialog.IsPrimaryButtonEnabled = list.SelectedItem is ListViewItem { Tag: BuildingUnitPartyRecord };
            // A party is returned only when Continue was pressed and the current selection is
            // still a tagged row.
            return await dialog.ShowAsync() == ContentDialogResult.Primary && list.SelectedItem is ListViewItem { Tag: BuildingUnitPartyRecord selected } ? selected : null;
        }
    }
}
