/*
 * Handles the resident, item-mapping, fund-table and language-switch parts of the building window.
 * Resident and item dialogs collect input, write it through `_gateway` (an insert, update or
 * delete on one table) and then call `LoadDataAsync` so the lists show the stored state again.
 * `SelectedResident` and `SelectedMap` turn a list's selected index into the backing row, so those
 * row lists must stay in the same order as the rendered lists. Small static readers pull typed
 * fields out of `JObject` rows and give defaults for missing values. `ApplyLanguage` sets every
 * caption, rebuilds the menus and re-renders all tables so rows pick up the current language.
 */
using System.Text.Encodings.Web;
using System.Text.Json;
using Newtonsoft.Json.Linq;
using Microsoft.UI;
using Microsoft.UI.Text;
using Microsoft.UI.Xaml;
using Microsoft.UI.Xaml.Controls;
using Microsoft.UI.Xaml.Media;
using Microsoft.UI.Xaml.Media.Animation;
using Microsoft.UI.Xaml.Input;
using Windows.UI;
using BrileTra.Dialogs;
using BrileTra.Services;
using root;

namespace BrileTra.Views;

public sealed partial class BuildingWindow : Window
{
    /// <summary>
    /// Four fixed-height columns with fixed widths, except the third, which is star-sized and takes
    /// the width left over. `AddCell` puts a cell into a column by index, so callers must keep
    /// their indices within 0 to 3.
    /// </summary>
    private static Grid NewFundChargeRow()
    {
        return new Grid
        {
            Height = 38,
            Padding = new Thickness(8, 0, 8, 0),
            ColumnDefinitions =
            {
                new ColumnDefinition { Width = new GridLength(84) },
                new ColumnDefinition { Width = new GridLength(72) },
                new ColumnDefinition(),
                new ColumnDefinition { Width = new GridLength(90) }
            }
        };
    }

    /// <summary>
    /// Same layout as the charge row but with five columns; the fourth column is the star-sized
    /// one, so cell column indices here run from 0 to 4.
    /// </summary>
    private static Grid NewFundMovementRow()
    {
        return new Grid
        {
            Height = 38,
            Padding = new Thickness(8, 0, 8, 0),
            ColumnDefinitions =
            {
                new ColumnDefinition { Width = new GridLength(84) },
                new ColumnDefinition { Width = new GridLength(68) },
                new ColumnDefinition { Width = new GridLength(76) },
                new ColumnDefinition(),
                new ColumnDefinition { Width = new GridLength(90) }
            }
        };
    }

    /// <summary>
    /// A null `text` becomes an empty cell. An explicit `foreground` wins over `muted`; with
    /// neither, the cell keeps the inherited brush.
    /// </summary>
    private void AddCell(Grid row, string text, int column, bool muted = false, Brush? foreground = null, TextAlignment alignment = TextAlignment.Left)
    {
        TextBlock cell = new()
        {
            Text = text ?? string.Empty,
            TextTrimming = TextTrimming.CharacterEllipsis,
            VerticalAlignment = VerticalAlignment.Center,
            TextAlignment = alignment,
            HorizontalAlignment = alignment == TextAlignment.Right ? HorizontalAlignment.Stretch : HorizontalAlignment.Left
        };
        if (foreground != null)
        {
            cell.Foreground = foreground;
        }
        else if (muted)
        {
            cell.Foreground = ThemePalette.Brush(WindowRoot, "VelriMexMutedTextBrush");
        }

        Grid.SetColumn(cell, column);
        row.Children.Add(cell);
    }

    /// <summary>
    /// The index is read against `_visibleResidents` and not the full list, because the list view
    /// shows only that filtered and sorted sequence. No selection (-1), a missing list control or
    /// an index past the end all give null.
    /// </summary>
    private Resident? SelectedResident() =>
        ResidentsList?.SelectedIndex is int index and >= 0 && index < _visibleResidents.Count
            ? _visibleResidents[index]
            : null;

    /// <summary>
    /// Same index-to-row mapping for the item list over `_itemMaps`; callers treat null as nothing
    /// selected and do nothing.
    /// </summary>
    private Newtonsoft.Json.Linq.JObject? SelectedMap() =>
        ItemsList?.SelectedIndex is int index and >= 0 && index < _itemMaps.Count ? _itemMaps[index] : null;

    /// <summary>
    /// A cancelled dialog yields null and nothing is written; a new resident is always stored as
    /// not archived.
    /// </summary>
    private async Task AddResidentAsync()
    {
        string[]? values = await ResidentFieldsAsync(null);
        if (values == null) return;
        await _gateway.InsertAsync(_connection, "residents", ResidentValues(values, false));
        await LoadDataAsync();
    }

    /// <summary>
    /// The existing `Archived` flag is passed back so that editing the other fields does not change
    /// the resident's archive status.
    /// </summary>
    private async Task EditResidentAsync()
    {
        Resident? resident = SelectedResident();
        if (resident == null) return;

        string[]? values = await ResidentFieldsAsync(resident);
        if (values == null) return;

        await _gateway.UpdateAsync(
            _connection,
            "residents",
            resident.ID,
            ResidentValues(values, resident.Archived));
        await LoadDataAsync();
    }

    /// <summary>
    /// Flips the archive flag: an archived resident (1) becomes 0 and an active one becomes 1. Only
    /// that column is written, so the archiving user and time are left as they are.
    /// </summary>
    private async Task ToggleResidentAsync()
    {
        Resident? resident = SelectedResident();
        if (resident == null) return;

        await _gateway.UpdateAsync(
            _connection,
            "residents",
            resident.ID,
            new Dictionary<string, object?> { ["archived"] = resident.Archived ? 0 : 1 });
        await LoadDataAsync();
    }

    /// <summary>
    /// Archives rather than removing the row, and records who archived it and the local time. It
    /// runs only after the user confirms; "No" is the default button in `ConfirmAsync`.
    /// </summary>
    private async Task DeleteResidentAsync()
    {
        Resident? resident = SelectedResident();
        if (resident == null || !await ConfirmAsync(T("Да се архивира станарот?", "Archive the resident?"))) return;

        await _gateway.UpdateAsync(_connection, "residents", resident.ID, new Dictionary<string, object?>
        {
            ["archived"] = 1,
            ["archived_user_id"] = _user.ID,
            ["archived_time"] = DateTime.Now
        });
        await LoadDataAsync();
    }

    /// <summary>
    /// The returned array's order (name, surname, pid, house number, phone, m2, m2 price) is the
    /// index contract that `ResidentValues` reads from, so both must change together.
    /// </summary>
    private async Task<string[]?> ResidentFieldsAsync(Resident? resident)
    {
        StackPanel panel = new() { Spacing = 12, MinWidth = 390 };
        TextBox name = Box(resident?.Name);
        TextBox surname = Box(resident?.Surname);
        TextBox pid = Box(resident?.PID);
        TextBox house = Box(resident?.HouseNumber);
        TextBox phone = Box(resident?.Phone);
        // Area and price start at 0 for a new resident, because `resident` is null.
        TextBox m2 = Box(resident?.M2 ?? 0);
        TextBox price = Box(resident?.M2Price ?? 0);
        panel.Children.Add(name); panel.Children.Add(surname); panel.Children.Add(pid);
        panel.Children.Add(house); panel.Children.Add(phone); panel.Children.Add(m2); panel.Children.Add(price);

        ContentDialog dialog = OperationDialogs.Edit(
            this, _localization, "ContentDialogEditResidentTitle", panel);

        // Text fields are trimmed. The two numeric fields go through `NormalizeNumericValue`, so
        // "12,5" is stored as "12.5" and a blank box is stored as "0".
        return await dialog.ShowAsync() == ContentDialogResult.Primary
            ? new[] { name.Text.Trim(), surname.Text.Trim(), pid.Text.Trim(), house.Text.Trim(), phone.Text.Trim(), NormalizeNumericValue(m2.Text), NormalizeNumericValue(price.Text) }
            : null;
    }

    /// <summary>
    /// Only a blank value becomes "0"; any other text keeps its content with each comma turned into
    /// a dot, and no parsing is done here.
    /// </summary>
    private static string NormalizeNumericValue(string value) =>
        string.IsNullOrWhiteSpace(value) ? "0" : value.Replace(',', '.');

    /// <summary>
    /// Maps the seven-element array from `ResidentFieldsAsync` onto column names by position, ties
    /// the row to the current building, and stores the flag as 1 or 0.
    /// </summary>
    private Dictionary<string, object?> ResidentValues(IReadOnlyList<string> values, bool archived) => new()
    {
        ["name"] = values[0],
        ["surname"] = values[1],
        ["pid"] = values[2],
        ["house_number"] = values[3],
        ["phone"] = values[4],
        ["m2"] = values[5],
        ["m2_price"] = values[6],
        ["object_id"] = _building.ID,
        ["archived"] = archived ? 1 : 0
    };

    private async Task AddItemAsync()
    {
        // Archived catalog items are never offered for a new mapping.
        var standardItems = _standardItems.Where(item => !Boolean(item, "archived")).ToList();
        // With an empty catalog the search picker has nothing to show; the template picker then
        // says so and offers "New item", which stores a catalog item and lists it.
        Newtonsoft.Json.Linq.JObject? selected = standardItems.Count == 0
            ? await PickTemplateItemAsync(standardItems, () => new HashSet<int>())
            : await SelectItemAsync(standardItems, () => new HashSet<int>());
        if (selected == null) return;

        // A new mapping starts from the catalog item's price, tax and account, with
        // ownership-share allocation and the regular fund. Nothing is stored until the editor is
        // saved with `isNew` set to true.
        await ShowItemAllocationEditorAsync(new Newtonsoft.Json.Linq.JObject
        {
            ["object_id"] = _building.ID,
            ["item_id"] = Integer(selected, "id"),
            ["price"] = Decimal(selected, "price"),
            ["tax"] = Decimal(selected, "tax"),
            ["account"] = Text(selected, "account"),
            ["allocation_method"] = "ownership_share",
            ["fund_kind"] = "regular"
        }, true);
    }

    private async Task EditItemAsync()
    {
        Newtonsoft.Json.Linq.JObject? map = SelectedMap();
        if (map == null) return;
        await ShowItemAllocationEditorAsync(map, false);
    }

    /// <summary>
    /// Edits one row of `common_invoice_items_map`. `isNew` decides between an insert and an update
    /// by the map's `id`, and the list is reloaded only after a save.
    /// </summary>
    private async Task ShowItemAllocationEditorAsync(Newtonsoft.Json.Linq.JObject map, bool isNew)
    {
        // Values are shown rounded to two places with a dot separator, for example 12.3456 shows
        // as "12.35". The unrounded stored value is still the fallback if the edited text does not
        // parse.
        TextBox price = Box(Math.Round(Decimal(map, "price"), 2).ToString(System.Globalization.CultureInfo.InvariantCulture));
        TextBox tax = Box(Math.Round(Decimal(map, "tax"), 2).ToString(System.Globalization.CultureInfo.InvariantCulture));
        TextBox account = Box(Text(map, "account"));
        ComboBox allocation = new();
        allocation.Items.Add(T("Сопственички удел — чл. 15(1)", "Ownership shares — Art. 15(1)"));
        allocation.Items.Add(T("Еднакво по посебен дел", "Equal per unit"));
        allocation.Items.Add(T("По големина — чл. 16", "By area — Art. 16"));
        allocation.Items.Add(T("По големина, прв метод — чл. 16", "By area, first method — Art. 16"));
        allocation.Items.Add(T("По големина, втор метод — чл. 16", "By area, second method — Art. 16"));
        allocation.Items.Add(T("Без распределба од чл. 15", "No Article 15 allocation"));
        // Maps the stored method to a combo index. Index 2 is never chosen here, and unknown or
        // empty methods show as ownership shares (0).
        allocation.SelectedIndex = Text(map, "allocation_method") switch
        {
            var method when method == BuildingModel.AllocationEqualPerUnit => 1,
            var method when method == BuildingModel.AllocationBuildingAreaMethod1 => 3,
            var method when method == BuildingModel.AllocationBuildingAreaMethod2 => 4,
            var method when method == BuildingModel.AllocationNone => 5,
            _ => 0
        };
        ComboBox scope = new();
        scope.Items.Add(T("Цела зграда", "Whole building"));
        scope.Items.Add(T("Еден влез / приземје", "One entrance / ground floor"));
        // Any scope other than the entrance constant shows as the whole building, and the fund
        // works the same way with the reserve constant.
        scope.SelectedIndex = Text(map, "allocation_scope") == BuildingModel.AllocationScopeEntrance ? 1 : 0;
        ComboBox fund = new();
        fund.Items.Add(T("Редовен фонд", "Regular fund"));
        fund.Items.Add(T("Резерва од чл. 42-45", "Reserve - Arts. 42-45"));
        fund.SelectedIndex = Text(map, "fund_kind") == BuildingModel.FundKindReserve ? 1 : 0;

        // The map row may carry its own `item_name`; if it is blank, the name comes from the
        // catalog by `item_id`, and it stays empty when that item is not found.
        string name = Text(map, "item_name");
        if (string.IsNullOrWhiteSpace(name))
        {
            Newtonsoft.Json.Linq.JObject? standard = FindItem(Integer(map, "item_id"));
            name = standard == null ? string.Empty : Text(standard, "name");
        }

        StackPanel panel = new() { Spacing = 12, MinWidth = 390 };
        panel.Children.Add(Field(T("Ставка", "Item"), new TextBlock { Text = name, TextWrapping = TextWrapping.Wrap }));
        panel.Children.Add(Field(T("Цена во оваа зграда", "Building price"), price));
        panel.Children.Add(Field(T("ДДВ %", "VAT %"), tax));
        panel.Children.Add(Field(T("Конто", "Account"), account));
        panel.Children.Add(Field(T("Метод", "Method"), allocation));
        panel.Children.Add(Field(T("Опфат", "Scope"), scope));
        panel.Children.Add(Field(T("Фонд", "Fund"), fund));

        ContentDialog dialog = OperationDialogs.ConfigureDefaultButton(new ContentDialog
        {
            XamlRoot = WindowRoot.XamlRoot,
            Title = isNew ? T("Додавање ставка во зграда", "Add item to building") : T("Распределба на ставка", "Edit item allocation"),
            Content = panel,
            PrimaryButtonText = T("Зачувај", "Save"),
            CloseButtonText = T("Откажи", "Cancel")
        }, OperationDialogKind.Edit);
        if (await dialog.ShowAsync() != ContentDialogResult.Primary) return;

        // Commas are turned into dots before invariant parsing, so "12,5" saves as 12.5. Text that
        // still fails to parse, such as "abc", keeps the map's previous value instead of failing
        // the save.
        Dictionary<string, object?> values = new()
        {
            ["object_id"] = _building.ID,
            ["item_id"] = Integer(map, "item_id"),
            ["price"] = decimal.TryParse(price.Text.Replace(',', '.'), System.Globalization.NumberStyles.Number,
                System.Globalization.CultureInfo.InvariantCulture, out decimal priceValue) ? priceValue : Decimal(map, "price"),
            ["tax"] = decimal.TryParse(tax.Text.Replace(',', '.'), System.Globalization.NumberStyles.Number,
                System.Globalization.CultureInfo.InvariantCulture, out decimal taxValue) ? taxValue : Decimal(map, "tax"),
            ["account"] = account.Text.Trim(),
            ["allocation_method"] = allocation.SelectedIndex switch
            {
                1 => BuildingModel.AllocationEqualPerUnit,
                2 or 3 => BuildingModel.AllocationBuildingAreaMethod1,
                4 => BuildingModel.AllocationBuildingAreaMethod2,
                5 => BuildingModel.AllocationNone,
                _ => "ownership_share"
            },
            ["allocation_scope"] = scope.SelectedIndex == 1
                ? BuildingModel.AllocationScopeEntrance : BuildingModel.AllocationScopeBuilding,
            ["fund_kind"] = fund.SelectedIndex == 1 ? BuildingModel.FundKindReserve : "regular"
        };
        if (isNew)
            await _gateway.InsertAsync(_connection, "common_invoice_items_map", values);
        else
            await _gateway.UpdateAsync(_connection, "common_invoice_items_map", Integer(map, "id"), values);
        await LoadDataAsync();
    }

    /// <summary>
    /// Unlike residents, a mapping is deleted outright after confirmation; the catalog item itself
    /// stays.
    /// </summary>
    private async Task RemoveItemAsync()
    {
        Newtonsoft.Json.Linq.JObject? map = SelectedMap();
        if (map == null || !await ConfirmAsync(T("Да се извади ставката од зградата?",
            "Remove the item from the building?"))) return;

        await _gateway.DeleteAsync(_connection, "common_invoice_items_map", Integer(map, "id"));
        await LoadDataAsync();
    }

    /// <summary>
    /// Excludes every item already mapped to this building. The set is rebuilt from `_itemMaps`
    /// each time the list is refreshed.
    /// </summary>
    private Task<Newtonsoft.Json.Linq.JObject?> SelectItemAsync(IReadOnlyList<Newtonsoft.Json.Linq.JObject> items)
    {
        return SelectItemAsync(items,
            () => _itemMaps.Select(map => Integer(map, "item_id")).ToHashSet());
    }

    /// <summary>
    /// Non-archived items not in `excludedItemIds` are kept here, and the same set is also passed
    /// as the picker's exclusion, so a caller's later change to the set shows up on the next
    /// refresh.
    /// </summary>
    private Task<Newtonsoft.Json.Linq.JObject?> SelectTemporaryInvoiceItemAsync(ISet<int> excludedItemIds)
    {
        var available = _standardItems
            .Where(item => !Boolean(item, "archived")
                && !excludedItemIds.Contains(Integer(item, "id")))
            .ToList();
        return SelectItemAsync(available, () => excludedItemIds);
    }

    /// <summary>
    /// Shows a searchable single-select list and returns the chosen catalog row, or null on cancel.
    /// "Add" stays disabled until a row is selected.
    /// </summary>
    private async Task<Newtonsoft.Json.Linq.JObject?> SelectItemAsync(
        IReadOnlyList<Newtonsoft.Json.Linq.JObject> items,
        Func<ISet<int>> excludedItemIdsProvider)
    {
        TextBox search = new()
        {
            PlaceholderText = T("Пребарај ставка, цена или конто...", "Search by item, price or account..."),
            Width = 400
        };
        ListView list = new()
        {
            Width = 400,
            Height = 360,
            SelectionMode = ListViewSelectionMode.Single
        };
        // Runs on open and on every keystroke. Each space-separated term must occur, ignoring
        // case, somewhere in "name price account"; for example "water 120" matches a "Water" item
        // priced 120. The price is formatted with the current culture, so a decimal separator in a
        // term has to match that culture's separator.
        void PopulateList()
        {
            var excludedItemIds = excludedItemIdsProvider();
            string[] terms = search.Text
                .Split(' ', StringSplitOptions.RemoveEmptyEntries | StringSplitOptions.TrimEntries)
                .ToArray();
            list.ItemsSource = items.Where(item =>
                !excludedItemIds.Contains(Integer(item, "id"))
                    && (terms.Length == 0 || terms.All(token =>
                        $"{Text(item, "name")} {Decimal(item, "price")} {Text(item, "account")}"
                            .Contains(token, StringComparison.OrdinalIgnoreCase)))).ToList();
        }
        PopulateList();
        search.TextChanged += (_, _) => PopulateList();

        ContentDialog dialog = OperationDialogs.ConfigureDefaultButton(new ContentDialog
        {
            XamlRoot = WindowRoot.XamlRoot,
            Title = T("Додај ставка во зграда", "Add item to building"),
            Content = new StackPanel { Spacing = 10, Width = 400, Children = { search, list } },
            PrimaryButtonText = T("Додај", "Add"),
            CloseButtonText = T("Откажи", "Cancel"),
            IsPrimaryButtonEnabled = false
        }, OperationDialogKind.Create);
        // Wired after construction because the handler needs the dialog instance; clearing the
        // selection disables "Add" again.
        list.SelectionChanged += (_, _) => dialog.IsPrimaryButtonEnabled = list.SelectedItem != null;
        if (await dialog.ShowAsync() != ContentDialogResult.Primary || list.SelectedItem is not Newtonsoft.Json.Linq.JObject selected)
            return null;

        return selected;
    }

    /// <summary>
    /// Adds an item to the common catalog and returns true only if it was saved, so callers know
    /// whether to refresh their item lists.
    /// </summary>
    private async Task<bool> CreateStandardItemAsync()
    {
        TextBox name = Box(), price = Box("0"), tax = Box("0"), account = Box();
        ComboBox unit = new();
        foreach (string value in new[] { "בּ", "Apartment", "Apartment/hour", "House", "Locale", "Meter", "M3", "M2", "Piece", "Piece/hour", "Bottle", "Hour", "Day", "Km", "Km/hour", "Liter", "Kg", "Pack" })
            unit.Items.Add(value);
        // Preselects "Apartment" as the default unit.
        unit.SelectedIndex = 1;

        StackPanel panel = new() { Spacing = 12, MinWidth = 390 };
        panel.Children.Add(Field(T("Назив", "Name"), name));
        panel.Children.Add(Field(T("Цена", "Price"), price));
        panel.Children.Add(Field(T("ДДВ %", "VAT %"), tax));
        panel.Children.Add(Field(T("Конто", "Account"), account));
        panel.Children.Add(Field(T("Единица", "Unit"), unit));
        ContentDialog dialog = OperationDialogs.Create(
            this, _localization, "ContentDialogAddStandardItemTitle", panel,
            primaryEnabled: false);

        // Save needs a non-blank name. Price and tax may be blank or valid decimals, because
        // `IsDecimalInput` accepts blank text.
        void UpdatePrimaryButton() => dialog.IsPrimaryButtonEnabled =
            !string.IsNullOrWhiteSpace(name.Text) && IsDecimalInput(price.Text) && IsDecimalInput(tax.Text);

        name.TextChanged += (_, _) => UpdatePrimaryButton();
        price.TextChanged += (_, _) => UpdatePrimaryButton();
        tax.TextChanged += (_, _) => UpdatePrimaryButton();

        if (await dialog.ShowAsync() != ContentDialogResult.Primary) return false;

        // Parsing cannot fail here: the button check allowed only blank or parseable text, and
        // `NormalizeNumericValue` turns blank into "0", so an empty tax box stores 0.
        await _gateway.InsertAsync(_connection, ProjectTables.CommonInvoiceItems, new Dictionary<string, object?>
        {
            ["name"] = name.Text.Trim(),
            ["price"] = decimal.Parse(NormalizeNumericValue(price.Text), System.Globalization.NumberStyles.Number, System.Globalization.CultureInfo.InvariantCulture),
            ["tax"] = decimal.Parse(NormalizeNumericValue(tax.Text), System.Globalization.NumberStyles.Number, System.Globalization.CultureInfo.InvariantCulture),
            ["account"] = account.Text.Trim(),
            ["vat_code"] = string.Empty,
            ["unit"] = unit.SelectedItem
        });
        // Raised only after a successful insert, so a cancelled dialog leaves observers untouched.
        NotifyItemCatalogChanged();
        return true;
    }

    /// <summary>
    /// Returns the first catalog row with a matching `id`, or null; rows without an `id` read as 0.
    /// </summary>
    private Newtonsoft.Json.Linq.JObject? FindItem(int id) => _standardItems.FirstOrDefault(item => Integer(item, "id") == id);
    /// <summary>
    /// Returns true only for "Yes". The close button is the default, so pressing Enter answers "No"
    /// for the destructive actions that use this.
    /// </summary>
    private async Task<bool> ConfirmAsync(string message)
    {
        ContentDialog dialog = new()
        {
            XamlRoot = WindowRoot.XamlRoot,
            Title = T("Потврда", "Confirm"),
            Content = message,
            PrimaryButtonText = T("Да", "Yes"),
            CloseButtonText = T("Не", "No"),
            DefaultButton = ContentDialogButton.Close
        };
        return await dialog.ShowAsync() == ContentDialogResult.Primary;
    }

    /// <summary>
    /// One-button informational dialog that completes when it is dismissed.
    /// </summary>
    private async Task ShowMessageAsync(string message)
    {
        ContentDialog dialog = new()
        {
            XamlRoot = WindowRoot.XamlRoot,
            Title = T("Информација", "Information"),
            Content = message,
            CloseButtonText = T("Во ред", "OK")
        };
        await dialog.ShowAsync();
    }

    /// <summary>
    /// Blank counts as valid, so callers must treat blank as zero. Otherwise the text, with its
    /// commas turned into dots, must parse invariantly, so "3,5" passes and "3.5.1" fails.
    /// </summary>
    private static bool IsDecimalInput(string value) =>
        string.IsNullOrWhiteSpace(value) || decimal.TryParse(value.Replace(',', '.'),
            System.Globalization.NumberStyles.Number, System.Globalization.CultureInfo.InvariantCulture, out _);

    /// <summary>
    /// Orders text so that digit runs compare as numbers and other characters compare
    /// case-insensitively. For example, "Apt 9" comes before "Apt 10", and "a" equals "A".
    /// </summary>
    private static int CompareNaturalText(string? left, string? right)
    {
        left = left?.Trim() ?? string.Empty;
        right = right?.Trim() ?? string.Empty;
        int leftIndex = 0;
        int rightIndex = 0;
        while (leftIndex < left.Length && rightIndex < right.Length)
        {
            if (char.IsDigit(left[leftIndex]) && char.IsDigit(right[rightIndex]))
            {
                // Leading zeros are skipped first, so "007" and "7" compare as the same number.
                int leftStart = leftIndex;
                int rightStart = rightIndex;
                while (leftStart < left.Length && left[leftStart] == '0') leftStart++;
                while (rightStart < right.Length && right[rightStart] == '0') rightStart++;

                int leftEnd = leftStart;
                int rightEnd = rightStart;
                while (leftEnd < left.Length && char.IsDigit(left[leftEnd])) leftEnd++;
                while (rightEnd < right.Length && char.IsDigit(right[rightEnd])) rightEnd++;

                // Once zeros are stripped, a longer digit run is the larger number: "10" (length
                // 2) beats "9" (length 1) without converting, so long runs cannot overflow.
                int byLength = (leftEnd - leftStart).CompareTo(rightEnd - rightStart);
                if (byLength != 0) return byLength;
                // With equal lengths, the first differing digit decides, for example "123" before
                // "129".
                for (int offset = 0; offset < leftEnd - leftStart; offset++)
                {
                    int digitCompare = left[leftStart + offset].CompareTo(right[rightStart + offset]);
                    if (digitCompare != 0) return digitCompare;
                }

                leftIndex = leftEnd;
                rightIndex = rightEnd;
            }
            else
            {
                // Letters are compared by their upper-invariant character code, not by
                // culture-aware rules.
                int textCompare = char.ToUpperInvariant(left[leftIndex])
                    .CompareTo(char.ToUpperInvariant(right[rightIndex]));
                if (textCompare != 0) return textCompare;
                leftIndex++;
                rightIndex++;
            }
        }

        // When one side runs out, the one with fewer characters left sorts first. For example,
        // "Apt" comes before "Apt 2", and identical strings give 0.
        return (left.Length - leftIndex).CompareTo(right.Length - rightIndex);
    }

    /// <summary>
    /// Missing, null or null-token fields give 0 instead of throwing, and a null row does too.
    /// </summary>
    private static int Integer(Newtonsoft.Json.Linq.JObject row, string name)
    {
        int? value = row?.Value<int?>(name);
        return value ?? 0;
    }

    private static decimal Decimal(Newtonsoft.Json.Linq.JObject row, string name)
    {
        decimal? value = row?.Value<decimal?>(name);
        return value ?? 0;
    }

    /// <summary>
    /// Missing fields and null rows read as an empty string.
    /// </summary>
    private static string Text(Newtonsoft.Json.Linq.JObject row, string name) => row?.Value<string>(name) ?? string.Empty;

    /// <summary>
    /// A missing field gives false. If the value does not come out as a bool, a nonzero integer
    /// counts as true, so both `true` and 1 mark a flag.
    /// </summary>
    private static bool Boolean(Newtonsoft.Json.Linq.JObject row, string name)
    {
        bool? value = row?.Value<bool?>(name);
        return value ?? (row?.Value<int?>(name) ?? 0) != 0;
    }

    /// <summary>
    /// `DateTime.MinValue` marks a missing date, so callers compare against it instead of null.
    /// </summary>
    private static DateTime Date(Newtonsoft.Json.Linq.JObject row, string name)
    {
        DateTime? value = row?.Value<DateTime?>(name);
        return value ?? DateTime.MinValue;
    }
/// <summary>
/// Unlike `Integer`, the property name matches regardless of case, so "Item_ID" finds "item_id";
/// when several differ only by case, the library's lookup decides.
/// </summary>
private static int IntegerIgnoreCase(Newtonsoft.Json.Linq.JObject row, string name)
{
    return row?.GetValue(name, StringComparison.OrdinalIgnoreCase)?.Value<int?>() ?? 0;
}

private static decimal DecimalIgnoreCase(Newtonsoft.Json.Linq.JObject row, string name)
{
    return row?.GetValue(name, StringComparison.OrdinalIgnoreCase)?.Value<decimal?>() ?? 0;
}

/// <summary>
/// A "paid" status wins on its own. Otherwise a positive total must be fully covered, so total 100
/// with 100 paid is paid, while a total of 0 is never paid by amount.
/// </summary>
private static bool IsPaidInvoice(Newtonsoft.Json.Linq.JObject invoice)
{
    return string.Equals(Text(invoice, "payment_status"), "paid", StringComparison.OrdinalIgnoreCase)
        || (Decimal(invoice, "total_amount") > 0 && Decimal(invoice, "paid_amount") >= Decimal(invoice, "total_amount"));
}

/// <summary>
/// Counts as posted if any amount has been paid, a statement date is set, or a statement id of 0 or
/// more is present; a missing `statement_id` does not count.
/// </summary>
private static bool IsPostedInvoice(Newtonsoft.Json.Linq.JObject invoice)
    => Decimal(invoice, "paid_amount") > 0
    || invoice.Value<DateTime?>("statement_date").HasValue
    || (invoice.Value<int?>("statement_id") is int statementId && statementId >= 0);

private static bool IsDraftInvoice(Newtonsoft.Json.Linq.JObject invoice)
    => string.Equals(Text(invoice, "status"), "draft", StringComparison.OrdinalIgnoreCase);

/// <summary>
/// Both "cancelled" and "archived" statuses count as cancelled, ignoring case.
/// </summary>
private static bool IsCancelledInvoice(Newtonsoft.Json.Linq.JObject invoice)
    => string.Equals(Text(invoice, "status"), "cancelled", StringComparison.OrdinalIgnoreCase)
    || string.Equals(Text(invoice, "status"), "archived", StringComparison.OrdinalIgnoreCase);

    /// <summary>
    /// Passes both the Macedonian and the English text and lets the localization service choose.
    /// </summary>
    private string T(string mk, string en) => _localization.Translate(mk, en);

    private static void SetButtonTip(FrameworkElement element, string text) => ToolTipService.SetToolTip(element, text);

    /// <summary>
    /// Rebuilt on each language change so the captions follow the current language; the checked
    /// entry reflects `_residentSortField`.
    /// </summary>
    private void ConfigureResidentSortMenu()
    {
        MenuFlyout flyout = new();
        string[] names = { T("Број на стан", "Apartment number"), "ID", T("Име", "Name"), T("Презиме", "Surname"), T("Квадрати", "Area"), T("Должи", "Owes") };
        List<ToggleMenuFlyoutItem> items = new();
        for (int i = 0; i < names.Length; i++)
        {
            // A `for` loop variable is shared by every closure, so without this copy each click
            // would set the field to `names.Length`.
            int optionIndex = i;
            ToggleMenuFlyoutItem item = new() { Text = names[i], IsChecked = _residentSortField == i };
            item.Click += (_, _) =>
            {
                _residentSortField = optionIndex;
                // Makes the toggles act as one radio group by checking only the clicked entry,
                // then re-sorts the rendered list.
                foreach (ToggleMenuFlyoutItem menuItem in items) menuItem.IsChecked = ReferenceEquals(menuItem, item);
                RenderResidents();
            };
            items.Add(item);
            flyout.Items.Add(item);
        }
        ResidentSortButton.Flyout = flyout;
    }

    /// <summary>
    /// Also re-renders every table and rebuilds both menus, because row text and menu captions are
    /// created in the language that was active when they were built.
    /// </summary>
    private void ApplyLanguage()
    {
        WindowRoot.FlowDirection = _localization.IsRightToLeft ? FlowDirection.RightToLeft : FlowDirection.LeftToRight;
        AppTitleBar.SetLanguage(_localization.CurrentLanguage);
        InvoiceFromDateButton.LanguageCode = _localization.ServerLanguageCode;
        InvoiceToDateButton.LanguageCode = _localization.ServerLanguageCode;
        AppTitleBar.Title = _building.Name;
        // The company name is always shown; when the building has an address it is added after a "
        // • " separator.
        AppTitleBar.Subtitle = string.IsNullOrWhiteSpace(_building.Address) ? GetCompanyName(_connection) : GetCompanyName(_connection) + " • " + _building.Address;
        AppTitleBar.SetLoggedUser(_user, BuildDisplayName(_user), LocalizeUserRole(_user));
        _unitRegistryButtonText.Text = T("Посебни делови", "Special units");
        SetButtonTip(_unitRegistryButton,
            T("Отвори го регистарот на станови, сопственици, корисници и закупи",
              "Open the registry of units, owners, occupants and leases"));
        // The units window may not be open, in which case this is skipped.
        _buildingUnitsWindow?.SetLanguage(_localization.CurrentLanguage);
        ResidentsTitleText.Text = T("Станари - фактурна проекција", "Residents - billing projection");
        ItemsTitleText.Text = T("Мапирани стандардни ставки", "Mapped standard items");
        ResidentIdHeader.Text = "ID"; ResidentNameHeader.Text = T("Станар", "Resident");
        ResidentApartmentHeader.Text = T("Стан", "Apartment"); ResidentAreaHeader.Text = "m²";
        ResidentAreaPriceHeader.Text = T("Цена/m²", "Price/m²"); ResidentDebtHeader.Text = T("Должи", "Owes");
        ToolTipService.SetToolTip(ResidentStatusHeader, T("Активен / архивиран", "Active / archived"));
        ItemIdHeader.Text = "ID"; ItemNameHeader.Text = T("Ставка", "Item");
        ItemPriceHeader.Text = T("Цена", "Price"); ItemDocumentHeader.Text = T("Документ", "Document");
        UpdateInvoiceTitles();
        InvoiceNumberHeader.Text = T("Број", "Number"); InvoiceDateHeader.Text = T("Датум", "Date"); InvoicePostedHeader.Text = T("Книжена", "Posted");
        InvoiceResidentHeader.Text = T("Станар", "Resident"); InvoiceStatusHeader.Text = T("Статус", "Status");
        InvoiceItemNameHeader.Text = T("Ставка", "Item"); InvoiceItemQuantityHeader.Text = T("Кол.", "Qty");
        InvoiceItemPriceHeader.Text = T("Цена", "Price"); InvoiceItemAmountHeader.Text = T("Износ", "Amount");
        LegalInvoiceGuidanceText.Text = T(
            "Чл. 15(1): трошоците се распределуваат по сопственички удел, освен ако договорот за заемни односи утврдува поинаку — на пример, еднакво по посебен дел. Методот и опфатот (зграда/влез) се задаваат во „Стандардни ставки → Измени“. За посебни заеднички делови важи чл. 16: според големината. Без утврден удел основата е површината (чл. 17). Месечната пресметка ја прикажува распределбата (чл. 33); резервниот фонд се пресметува одделно (чл. 42–45). Правилникот за проектирање не ја уредува наплатата.",
            "Art. 15(1): expenses follow ownership shares unless the mutual relations agreement provides otherwise, e.g. equal per unit. Set the method and scope (building/entrance) in Standard items → Edit. Special common parts follow size under Art. 16. Area is the basis before shares are established (Art. 17). The monthly statement shows allocation (Art. 33); reserve contributions are separate (Arts. 42–45). The design rulebook does not regulate billing.");
        FundChargesTitleText.Text = T("Задолжувања во фонд", "Fund charges");
        FundChargeDateHeader.Text = T("Датум", "Date");
        FundChargeInvoiceHeader.Text = T("Фактура", "Invoice");
        FundChargeResidentHeader.Text = T("Станар", "Resident");
        FundChargeAmountHeader.Text = T("Износ", "Amount");
        FundMovementsTitleText.Text = T("Раздолжувања и исплати", "Discharges and payouts");
        FundMovementDateHeader.Text = T("Датум", "Date");
        FundMovementTypeHeader.Text = T("Тип", "Type");
        FundMovementDocumentHeader.Text = T("Документ", "Document");
        FundMovementPartyHeader.Text = T("Станар / намена", "Resident / purpose");
        FundMovementAmountHeader.Text = T("Фонд", "Fund");
        FundSummaryTitleText.Text = T("Состојба на фонд", "Fund balance");
        FundChargedLabelText.Text = T("Задолжено", "Charged");
        FundPaidLabelText.Text = T("Раздолжено", "Discharged");
        FundUnpaidLabelText.Text = T("Ненаплатено", "Unpaid");
        FundPayoutLabelText.Text = T("Исплатено", "Paid out");
        FundAvailableLabelText.Text = T("Преостанат фонд", "Remaining fund");

        SetButtonTip(AddInvoiceButton, T("Креирај фактури", "Create invoices"));
        SetButtonTip(AppTitleBar.FirstSecondaryButton, T("Измени зграда", "Edit building"));
        SetButtonTip(PrintInvoiceButton, T("Печати селектирана фактура", "Print selected invoice"));
        SetButtonTip(DebtCertificateButton, T("Потврда за неплатени обврски (член 34)", "Certificate of unpaid obligations (Article 34)"));
        SetButtonTip(InvoiceFilterButton, T("Филтрирај фактури", "Filter invoices"));
        SetButtonTip(DeleteInvoiceButton, T("Архивирај фактура", "Archive invoice"));
        SetButtonTip(ResidentSortButton, T("Распореди станари", "Sort residents"));
        SetButtonTip(AddItemButton, T("Додај ставка", "Add item"));
        SetButtonTip(EditItemButton, T("Измени мапирање", "Edit mapping"));
        SetButtonTip(RemoveItemButton, T("Извади ставка", "Remove item"));
        SetButtonTip(AddInvoiceItemButton, T("Додај ставка во фактура", "Add invoice item"));
        SetButtonTip(EditInvoiceItemButton, T("Промени ставка во фактура", "Edit invoice item"));
        SetButtonTip(DeleteInvoiceItemButton, T("Архивирај ставка од фактура", "Archive invoice item"));
        SetButtonTip(AddFundPayoutButton, T("Ново раздолжување на фонд", "New fund payout"));
        SetButtonTip(DeleteFundPayoutButton, T("Архивирај исплата", "Archive payout"));

        ConfigureResidentSortMenu();
        ConfigureInvoiceMenus();
        RenderResidents();
        RenderItems();
        RenderInvoices();
        RenderInvoiceItems();
        RenderFundCharges();
        RenderFundMovements();
        UpdateFundSummary();
    }
}
