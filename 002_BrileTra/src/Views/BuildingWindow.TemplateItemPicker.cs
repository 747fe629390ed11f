/*
 * Lets the user pick one standard invoice item from a dialog that lists each item as its name and
 * price. The dialog reopens in a loop until the user picks an item or closes it. Choosing Add or
 * double-clicking a selected row returns that item. Cancel or any other dismissal returns null.
 * The New item button runs CreateStandardItemAsync; after a successful save the items are reloaded
 * from common_invoice_items and filtered by the excluded ids before the list is shown again.
 */
using Microsoft.UI.Xaml;
using Microsoft.UI.Xaml.Controls;
using Newtonsoft.Json.Linq;
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using System.Threading.Tasks;

namespace BrileTra.Views;

public sealed partial class BuildingWindow : Window
{
    private async Task<JObject?> PickTemplateItemAsync(IReadOnlyList<JObject> items,
        Func<ISet<int>> excludedItemIdsProvider)
    {
        // This copy is what the loop shows, and it is replaced by the reloaded, filtered rows
        // after a save, so the caller's list is left unchanged.
        var templateItems = items.ToList();
        while (true)
        {
            var itemStyle = new Style(typeof(ListViewItem));
            itemStyle.Setters.Add(new Setter(Control.PaddingProperty,
                new Thickness(10, 0, 10, 0)));
            // The display strings are built from templateItems in the same order, so SelectedIndex
            // can index templateItems directly when an item is returned.
            var list = new ListView
            {
                Width = 440,
                Height = templateItems.Count == 0 ? 250 : 360,
                SelectionMode = ListViewSelectionMode.Single,
                ItemContainerStyle = itemStyle,
                ItemsSource = templateItems.Select(item =>
                    Text(item, "name") + "   •   " +
                    Decimal(item, "price").ToString("N2", CultureInfo.CurrentCulture)).ToList()
            };
            var content = new StackPanel { Spacing = 10 };
            if (templateItems.Count == 0)
            {
                content.Children.Add(new TextBlock
                {
                    Text = T("Нема достапни активни ставки за додавање.",
                        "There are no active items available to add."),
                    TextWrapping = TextWrapping.Wrap,
                    HorizontalAlignment = HorizontalAlignment.Center,
                    VerticalAlignment = VerticalAlignment.Center,
                    Margin = new Thickness(20, 80, 20, 0)
                });
            }
            content.Children.Add(list);
            var dialog = new ContentDialog
            {
                XamlRoot = WindowRoot.XamlRoot,
                Title = T("Додај стандардна ставка",
                    "Add standard item"),
                Content = content,
                PrimaryButtonText = T("Додај", "Add"),
                SecondaryButtonText = T("Нова ставка", "New item"),
                CloseButtonText = T("Откажи", "Cancel"),
                DefaultButton = ContentDialogButton.Primary,
                IsPrimaryButtonEnabled = false
            };
            // Add stays disabled until a row is selected.
            list.SelectionChanged += (_, _) => dialog.IsPrimaryButtonEnabled =
                list.SelectedIndex >= 0;
            var acceptedByDoubleClick = false;
            // Hide makes ShowAsync finish with None, so this flag is the only way to tell a
            // double-click acceptance from a plain dismissal.
            list.DoubleTapped += (_, _) =>
            {
                if (list.SelectedIndex < 0) return;
                acceptedByDoubleClick = true;
                dialog.Hide();
            };
            var result = await dialog.ShowAsync();
            if ((result == ContentDialogResult.Primary || acceptedByDoubleClick) &&
                list.SelectedIndex >= 0)
            {
                return templateItems[list.SelectedIndex];
            }
            if (result != ContentDialogResult.Secondary) return null;

            var saved = await CreateStandardItemAsync();
            // If nothing was saved, the loop reopens the picker with the same list.
            if (!saved) continue;
            var loaded = await _gateway.ReadRowsAsync(_connection,
                "common_invoice_items", "", "name, id", "");
            _standardItems = loaded.ToList();
            // A row without an id counts as 0. For example, with excluded ids {3, 5} and reloaded
            // ids 3, 4 and 5, only item 4 is listed.
            var mappedIds = excludedItemIdsProvider();
            templateItems = _standardItems
                .Where(item => !mappedIds.Contains(item.Value<int?>("id") ?? 0))
                .ToList();
        }
    }
}
