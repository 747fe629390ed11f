using Microsoft.UI;
using Microsoft.UI.Text;
using Microsoft.UI.Xaml;
using Microsoft.UI.Xaml.Controls;
using Microsoft.UI.Xaml.Media;
using Newtonsoft.Json.Linq;

namespace BrileTra.Views;

public sealed partial class BillingView : UserControl
{
    private async void AddStandardItem_click(object sender, RoutedEventArgs e, JObject entrance)
    {
        // Disabling before the await keeps a second click from starting a concurrent add; the
        // finally block restores the button even when the add throws.
        addStandard.IsEnabled = false;
        try
        {
            await AddPermanentStandardItemAsync(entrance);
        }
        catch (Exception ex)
        {
            await new ContentDialog
            {
                XamlRoot = XamlRoot,
                Title = T("Неуспешно додавање", "Add failed"),
                Content = ex.Message,
                CloseButtonText = T("Затвори", "Close")
            }.ShowAsync();
        }
        finally
        {
            addStandard.IsEnabled = true;
        }
    }

    private async void AddExpense_click(object sender, RoutedEventArgs e, JObject entrance)
    {
        addExpense.IsEnabled = false;
        try
        {
            // Passing null where ExpenseActionAsync passes the selected expense id is the only
            // difference between this call and the edit path there.
            await AddOneOffExpenseAsync(entrance, _period, null, null, null, true);
        }
        catch (Exception ex)
        {
            await new ContentDialog
            {
                XamlRoot = XamlRoot,
                Title = T("Трошокот не е зачуван", "Expense not saved"),
                Content = ex.Message,
                CloseButtonText = T("Затвори", "Close")
            }.ShowAsync();
        }
        finally
        {
            addExpense.IsEnabled = true;
        }
    }

    private async Task ExpenseActionAsync(JObject entrance, bool delete)
    {
        // Returns silently when another expense action is still running, or when the selection is
        // not a ListViewItem whose Tag is an int id; having nothing selected falls into this
        // second case.
        if (_expenseActionRunning || (oneOffList.SelectedItem as ListViewItem)?.Tag is not int id)
        {
            return;
        }

        _expenseActionRunning = true;
        // The list and both buttons are locked together so the selected id cannot change while the
        // action is in flight.
        addExpense.IsEnabled = oneOffList.IsEnabled = deleteExpense.IsEnabled = false;
        try
        {
            if (delete)
            {
                await DeleteOneOffExpenseAsync(entrance, id);
            }
            else
            {
                await AddOneOffExpenseAsync(entrance, _period, id, null, null, true);
            }
        }
        catch (Exception ex)
        {
            await new ContentDialog
            {
                XamlRoot = XamlRoot,
                Title = T("Неуспешна постапка", "Action failed"),
                Content = ex.Message,
                CloseButtonText = T("Затвори", "Close")
            }.ShowAsync();
        }
        finally
        {
            _expenseActionRunning = false;
            addExpense.IsEnabled = oneOffList.IsEnabled = true;
            // Delete is re-enabled only if something is still selected once the action has
            // finished.
            deleteExpense.IsEnabled = oneOffList.SelectedItem != null;
        }
    }

    /// <summary>
    /// Sums only the line's per-unit amounts whose unit id is in personUnits; amounts {1: 10, 2: 5,
    /// 3: 7} with personUnits {1, 3} give 17, and an empty set gives 0.
    /// </summary>
    private static decimal SelectedMoneySum(DraftInvoiceLine line, HashSet<int> personUnits) =>
        line.UnitAmounts.Where(pair => personUnits.Contains(pair.Key)).Sum(pair => pair.Value);

    private static bool SearchMatches(string name, string query) =>
        VelriMexModuleView.SearchMatches(name, query);

    private static bool IsPersonUnit(JObject unit, HashSet<int> personUnitIds) =>
        personUnitIds.Contains(I(unit, "id"));

    private static bool IsPersonParty(JObject party, HashSet<int> personUnitIds) =>
        personUnitIds.Contains(I(party, "unit_id"));

    private static bool IsMappedItem(JObject item, JObject map) =>
        I(item, "id") == I(map, "item_id");

    private static bool IsDocumentItem(JObject item, JObject document) =>
        I(item, "id") == I(document, "standard_item_id");

    /// <summary>
    /// Both object_id and entrance_id must match, since an entrance id is compared only together
    /// with its object.
    /// </summary>
    private static bool IsEntranceUnit(JObject unit, JObject entrance) =>
        I(unit, "object_id") == I(entrance, "object_id") && I(unit, "entrance_id") == I(entrance, "id");

    /// <summary>
    /// With byShare false every unit weighs 1; otherwise the weight is area_m2 when useArea is set,
    /// else ownership_share.
    /// </summary>
    private static decimal UnitWeight(JObject unit, bool byShare, bool useArea) =>
        byShare ? D(unit, useArea ? "area_m2" : "ownership_share") : 1m;

    /// <summary>
    /// Zero or negative weight counts as none; with byShare false this is never true because the
    /// weight is 1.
    /// </summary>
    private static bool HasNoWeight(JObject unit, bool byShare, bool useArea) =>
        UnitWeight(unit, byShare, useArea) <= 0m;

    private async void DeleteStandardItem_click(object sender, RoutedEventArgs e, JObject entrance, JObject map, bool enabled)
    {
        // The sender must be a Button because that same button is disabled during the await.
        if (sender is not Button toggle)
        {
            return;
        }
        // Only the clicked button is disabled, so buttons in other rows stay usable during the
        // toggle.
        toggle.IsEnabled = false;
        try
        {
            await ToggleStandardItemAsync(entrance, map, enabled);
        }
        catch (Exception ex)
        {
            await new ContentDialog
            {
                XamlRoot = XamlRoot,
                Title = T("Ставката не е променета", "Item was not changed"),
                Content = ex.Message,
                CloseButtonText = T("Затвори", "Close")
            }.ShowAsync();
        }
        finally
        {
            toggle.IsEnabled = true;
        }
    }

    private async void MapDocument_click(object sender, RoutedEventArgs e, JObject entrance, JObject map)
    {
        if (sender is not Button mapDocument)
        {
            return;
        }
        mapDocument.IsEnabled = false;
        try
        {
            await MapStandardDocumentAsync(entrance, map);
        }
        catch (Exception ex)
        {
            await new ContentDialog
            {
                XamlRoot = XamlRoot,
                Title = T("Документот не е мапиран", "Document not mapped"),
                Content = ex.Message,
                CloseButtonText = T("Затвори", "Close")
            }.ShowAsync();
        }
        finally
        {
            mapDocument.IsEnabled = true;
        }
    }
}
