/*
 * Lets the user create or edit one building's shared-expense mapping in a modal dialog, then
 * writes it to the common_invoice_items_map table. It first reads the building's active suppliers,
 * non-archived entrances and active special units, then builds controls preset from the saved map.
 * Local functions such as CreateMap and RefreshPreview read the controls and captured locals, so
 * every handler sees the current state. The supplier button closes the dialog, a loop runs the
 * supplier registry and reopens it, and the Opened handler reloads suppliers on return. The row is
 * inserted or updated, and the window reloaded, only after Save passes validation.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;
using BrileTra.ElectronicService.Modals;
using BrileTra.Models;
using BrileTra.Services;
using Microsoft.UI.Xaml;
using Microsoft.UI.Xaml.Automation;
using Microsoft.UI.Xaml.Controls;
using Microsoft.UI.Xaml.Media;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using Newtonsoft.Json.Serialization;
using Path = System.IO.Path;

namespace BrileTra.Views
{
    public sealed partial class BuildingWindow
    {
        /// <summary>
        /// When isNew is true, the save inserts a row that also carries object, item, tax and
        /// account. Otherwise it updates the existing row by the map's id with the editable columns
        /// only.
        /// </summary>
        private async Task ManageSharedExpenseMapAsync(JObject map, bool isNew)
        {
            Brush mutedBrush = ThemePalette.Brush(WindowRoot, "VelriMexExplanationBrush");
            // A documented item has no fixed amount: the price box is hidden, the preview shows no
            // per-unit split, and Save validates against the price DataMapService returns for the
            // closed month instead of the box value.
            bool requiresDocument = Boolean(FindItem(Integer(map, "item_id")), "is_documented");
            // Suppliers come back ordered by name, then id. The list is replaced when the dialog
            // reopens after the supplier registry.
            IReadOnlyList<JObject> supplierRows = await _gateway.ReadRowsAsync(_connection, "managed_object_suppliers",
                $"object_id={_building.ID} and status='active'", "name,id");
            List<JObject> suppliers = supplierRows.ToList();
            // These two locals, not the supplier button, are the source for the saved supplier
            // columns. The clear button and the Opened handler change them.
            int selectedSupplierId = Integer(map, "supplier_id");
            string supplierName = Text(map, "supplier_name");
            // Zero means the expense covers the whole building, matching the Tag 0 item added
            // below.
            int savedEntranceId = Integer(map, "entrance_id");
            IReadOnlyList<JObject> entranceRows = await _gateway.ReadRowsAsync(_connection, "managed_object_entrances",
                $"object_id={_building.ID} and status<>'archived'", "sort_order,id");
            List<JObject> entrances = entranceRows.ToList();
            // Only active units whose legal part kind is special are counted in the preview and
            // passed to validation.
            IReadOnlyList<ExpenseAllocationUnit> units = HousingExpenseAllocation.Units(
                await _gateway.ReadRowsAsync(_connection, "managed_object_units",
                    $"object_id={_building.ID} and status='active' and legal_part_kind='special'", ""));
            ComboBox scopeBox = new()
            {
                Header = T("Трошокот се однесува на", "Expense scope"), HorizontalAlignment = HorizontalAlignment.Stretch
            };
            // Tag 0 stands for the whole building. CreateMap turns any tag of zero or less into a
            // null Entrance_ID.
            scopeBox.Items.Add(new ComboBoxItem
                { Content = T("Цела зграда", "Whole building"), Tag = 0 });
            foreach (JObject entrance in entrances)
                scopeBox.Items.Add(new ComboBoxItem
                {
                    Content = T("Влез ", "Entrance ") + Text(entrance, "code"), Tag = Integer(entrance, "id")
                });
            // A saved entrance that is archived or gone gets a placeholder item, so the saved
            // scope stays selected. Without it FindIndex would return -1 and the box would show no
            // selection.
            if (savedEntranceId > 0 && !entrances.Any(e => Integer(e, "id") == savedEntranceId))
                scopeBox.Items.Add(new ComboBoxItem
                {
                    Content = T("Недостапен влез #", "Unavailable entrance #") + savedEntranceId,
                    Tag = savedEntranceId
                });
            // Unlike the boxes below, there is no Math.Max fallback here. An id of zero matches
            // index 0, and every positive saved id now has an item.
            scopeBox.SelectedIndex = scopeBox.Items.Cast<ComboBoxItem>()
                .ToList().FindIndex(i => Convert.ToInt32(i.Tag) == savedEntranceId);
            CheckBox specialBox = new()
            {
                Content = T("Посебни заеднички делови — член 16", "Special common parts — Article 16"),
                IsChecked = Boolean(map, "is_special_common")
            };
            NumberBox priceBox = new()
            {
                Header = T("Почетен износ за фактурирање", "Default invoice amount"),
                Value = (double)Decimal(map, "price"),
                Minimum = 0,
                SpinButtonPlacementMode = NumberBoxSpinButtonPlacementMode.Compact,
                MinWidth = SingleLineEditorMinWidth,
                Visibility = requiresDocument ? Visibility.Collapsed : Visibility.Visible
            };
            // Index 1 must stay area_m2, because the special-parts handlers select it by index.
            ComboBox allocationBox = new()
                { Header = T("Начин на распределба", "Allocation method"), MinWidth = SingleLineEditorMinWidth };
            allocationBox.Items.Add(new ComboBoxItem
            {
                Content = T("Сопственички удел", "Ownership share"), Tag = "ownership_share"
            });
            allocationBox.Items.Add(new ComboBoxItem { Content = T("Површина м²", "Area m²"), Tag = "area_m2" });
            allocationBox.Items.Add(new ComboBoxItem
            {
                Content = T("Еднакво по посебен дел — според договор", "Equal per unit — under agreement"), Tag = "per_unit"
            });
            // Math.Max falls back to ownership share when the stored method is empty or unknown.
            // For example, "per_unit" gives index 2, while "" gives -1 and so 0.
            allocationBox.SelectedIndex = Math.Max(0, allocationBox.Items.Cast<ComboBoxItem>()
                .ToList().FindIndex(i => i.Tag.ToString() == Text(map, "allocation_method")));
            ComboBox fundKindBox = new()
                { Header = T("Категорија на плаќање", "Payment category"), MinWidth = SingleLineEditorMinWidth };
            fundKindBox.Items.Add(new ComboBoxItem { Content = T("Редовен фонд", "Regular fund"), Tag = "regular" });
            fundKindBox.Items.Add(new ComboBoxItem { Content = T("Резервен фонд", "Reserve fund"), Tag = "reserve" });
            fundKindBox.Items.Add(new ComboBoxItem
            {
                Content = T("Награда на управител", "Management fee"), Tag = "manager"
            });
            fundKindBox.Items.Add(new ComboBoxItem { Content = T("Друго плаќање", "Other payment"), Tag = "other" });
            // The same fallback picks the regular fund for an empty or unrecognised fund_kind.
            fundKindBox.SelectedIndex = Math.Max(0, fundKindBox.Items.Cast<ComboBoxItem>()
                .ToList().FindIndex(i => i.Tag.ToString() == Text(map, "fund_kind")));
            Button supplierButton = new()
            {
                HorizontalAlignment = HorizontalAlignment.Stretch,
                HorizontalContentAlignment = HorizontalAlignment.Left
            };
            Button clearSupplierButton = new Button
                { Content = new FontIcon { Glyph = "\uE711", FontSize = 12 } };
            ToolTipService.SetToolTip(clearSupplierButton, T("Отстрани избран добавувач", "Clear selected supplier"));
            AutomationProperties.SetName(clearSupplierButton, T("Отстрани избран добавувач", "Clear selected supplier"));
            Grid supplierPicker = new() { ColumnSpacing = 8 };
            supplierPicker.ColumnDefinitions.Add(new ColumnDefinition());
            supplierPicker.ColumnDefinitions.Add(new ColumnDefinition { Width = GridLength.Auto });
            supplierPicker.Children.Add(supplierButton);
            supplierPicker.Children.Add(clearSupplierButton);
            Grid.SetColumn(clearSupplierButton, 1);
            // Clearing only resets the local state. A later Save writes a null supplier_id and an
            // empty supplier_name.
            clearSupplierButton.Click += (_, _) =>
            {
                selectedSupplierId = 0;
                supplierName = "";
                UpdateSupplierButton();
            };
            // Sets the initial caption and hides the clear button when no supplier is saved.
            UpdateSupplierButton();
            TextBox decisionBox = new()
            {
                Header = T("Договор за заемни односи: број, датум и член", "Mutual relations agreement: number, date and clause"),
                Text = Text(map, "decision_reference"),
                MaxLength = 500,
                PlaceholderText = T("Или судска одлука што го заменува договорот", "Or a court decision replacing the agreement")
            };
            // A blank saved legal basis is shown as the default Housing Law reference, which is
            // also the default Save validates with.
            TextBox legalBox = new()
            {
                Header = T("Правен основ", "Legal basis"),
                Text = string.IsNullOrWhiteSpace(Text(map, "legal_basis"))
                    ? "Закон за домување, членови 15–17 и 33"
                    : Text(map, "legal_basis")
            };
            StackPanel panel = new() { Spacing = 10, Margin = new Thickness(0, 0, 10, 0) };
            panel.Children.Add(new Border
            {
                Padding = new Thickness(12), CornerRadius = new CornerRadius(8),
                Background = ThemePalette.Brush(WindowRoot, "VelriMexSurfaceRaisedBrush"),
                Child = new TextBlock
                {
                    Foreground = mutedBrush,
                    Text = T(
                        "Чл. 15(1): по сопственички удел, освен ако договорот за заемни односи утврдува поинаку. Еднакво значи по активен посебен дел, не по лице. Опфатот само за влез мора да е утврден во договорот. Чл. 16: посебните заеднички делови се распределуваат според големината, само меѓу деловите на кои им припаѓаат. Резервниот фонд има посебна пресметка (чл. 42–45). Чл. 32–33: потребни се документација и приказ на распределбата.",
                        "Art. 15(1): ownership share unless the mutual relations agreement provides otherwise. Equal means per active special unit, not per person. Entrance-only scope must be established in the agreement. Art. 16: special common parts are allocated by size, only among their associated units. Reserve contributions have a separate calculation (Arts. 42–45). Arts. 32–33 require evidence and allocation details."),
                    TextWrapping = TextWrapping.Wrap
                }
            });
            panel.Children.Add(scopeBox);
            panel.Children.Add(specialBox);
            panel.Children.Add(new TextBlock
            {
                FontSize = 12, Foreground = mutedBrush, TextWrapping = TextWrapping.Wrap,
                Text = T(
                    "Простори што им припаѓаат само на одредени станови/делови, на пример заедничка сушалница. Со ова се избира поделба по м². Опфатот погоре мора да ги содржи токму тие делови; не означувајте го само затоа што трошокот е за влез.",
                    "Spaces belonging only to specific apartments/units, e.g. a shared drying room. This selects allocation by m². The scope above must contain exactly those units; an entrance expense alone does not imply this category.")
            });
            panel.Children.Add(priceBox);
            panel.Children.Add(allocationBox);
            panel.Children.Add(fundKindBox);
            // categoryHelp must exist before UpdateCategoryHelp runs, because the local function
            // writes to it.
            TextBlock categoryHelp = new TextBlock { FontSize = 12, Foreground = mutedBrush, TextWrapping = TextWrapping.Wrap };
            fundKindBox.SelectionChanged += (_, _) => UpdateCategoryHelp();
            UpdateCategoryHelp();
            panel.Children.Add(categoryHelp);
            panel.Children.Add(new TextBlock
            {
                Text = T("Месечен документ", "Monthly document"), FontWeight = Microsoft.UI.Text.FontWeights.SemiBold
            });
            panel.Children.Add(new TextBlock
            {
                Foreground = mutedBrush, TextWrapping = TextWrapping.Wrap,
                Text = T(
                    "Бројот, датумот, добавувачот и износот се земаат од расходниот документ избран при фактурирање за конкретниот месец. Документите се внесуваат во „Расходни документи“.",
                    "The number, date, supplier and amount come from the expense document selected when invoicing the specific month. Enter documents in Expense documents.")
            });
            panel.Children.Add(new TextBlock { Text = T("Вообичаен добавувач (опционално)", "Usual supplier (optional)") });
            panel.Children.Add(supplierPicker);
            panel.Children.Add(new TextBlock
            {
                Text = T("Служи за полесен избор. Добавувачот на фактурата се зема од избраниот месечен документ.",
                    "Helps with selection. The invoice supplier comes from the selected monthly document."),
                TextWrapping = TextWrapping.Wrap, FontSize = 12, Foreground = mutedBrush
            });
            panel.Children.Add(decisionBox);
            panel.Children.Add(legalBox);
            TextBlock previewText = new() { TextWrapping = TextWrapping.Wrap };
            TextBlock errorText = new()
                { TextWrapping = TextWrapping.Wrap, Foreground = ThemePalette.AccentBrush(1) };
            panel.Children.Add(previewText);
            panel.Children.Add(errorText);
            // Fund kind and the special box have no preview handler of their own. Checking the box
            // refreshes the preview only through the allocation selection it changes.
            scopeBox.SelectionChanged += (_, _) => RefreshPreview();
            allocationBox.SelectionChanged += (_, _) => RefreshPreview();
            priceBox.ValueChanged += (_, _) => RefreshPreview();
            // Special common parts force area allocation (index 1) and lock the box. Unchecking
            // unlocks it but keeps area selected.
            specialBox.Checked += (_, _) =>
            {
                allocationBox.SelectedIndex = 1;
                allocationBox.IsEnabled = false;
            };
            specialBox.Unchecked += (_, _) => allocationBox.IsEnabled = true;
            // IsChecked was set in the initializer before the Checked handler was attached, so
            // that handler did not run. This repeats its effect for a map already saved as
            // special.
            if (specialBox.IsChecked == true)
            {
                allocationBox.SelectedIndex = 1;
                allocationBox.IsEnabled = false;
            }

            // Fills the preview once, because no selection event has fired yet.
            RefreshPreview();
            ContentDialog dialog = new()
            {
                XamlRoot = WindowRoot.XamlRoot, Title = T("Распределба на трошок", "Expense allocation"),
                Content = new ScrollViewer
                {
                    Content = panel, MaxHeight = 650, Margin = new Thickness(0, 0, -10, 0),
                    HorizontalScrollBarVisibility = ScrollBarVisibility.Disabled,
                    HorizontalContentAlignment = HorizontalAlignment.Stretch,
                    VerticalScrollBarVisibility = ScrollBarVisibility.Auto
                },
                PrimaryButtonText = T("Зачувај", "Save"), CloseButtonText = T("Откажи", "Cancel"),
                DefaultButton = ContentDialogButton.Primary
            };
            // Raises the dialog's width cap through its resource dictionary so the 620-pixel width
            // can apply.
            dialog.Resources["ContentDialogMaxWidth"] = 620d;
            // supplierRequested tells the show loop that the dialog was hidden to visit suppliers.
            // returningFromSupplier tells the Opened handler to reload them.
            bool supplierRequested = false, returningFromSupplier = false;

            void UpdateSupplierButton()
            {
                // A positive id shows the kept name with an assign hint. Zero shows the
                // add-supplier prompt and hides the clear button.
                supplierButton.Content = selectedSupplierId > 0
                    ? $"{supplierName} • {T("додели за оваа зграда", "assign for this building")}"
                    : T("Додај добавувач следно за оваа зграда", "Add supplier next for this building");
                if (clearSupplierButton != null) clearSupplierButton.Visibility = selectedSupplierId > 0 ? Visibility.Visible : Visibility.Collapsed;
            }

            // The help line explains what the chosen payment category is billed for.
            void UpdateCategoryHelp() => categoryHelp.Text = ((fundKindBox.SelectedItem as ComboBoxItem)?.Tag as string) switch
            {
                "reserve" => T("Резервен фонд (чл. 42–45): се пресметува одделно и се уплатува на резервната сметка.", "Reserve fund (Arts. 42–45): calculated separately and paid to the reserve account."),
                "manager" => T("Надомест на управителот според договорот за управување (чл. 23).", "The manager's fee under the management agreement (Art. 23)."),
                "other" => T("Друго плаќање што не е дел од фондовите.", "Another payment outside the funds."),
                _ => T("Редовен фонд: тековно одржување и заеднички трошоци (чл. 42).", "Regular fund: current maintenance and common costs (Art. 42).")
            };

            // The map as the dialog's controls describe it now.
            HousingExpenseMap CreateMap() => new(_connection)
            {
                Object_ID = _building.ID,
                Item_ID = Integer(map, "item_id"),
                Name = Text(map, "item_name") is { Length: > 0 } itemName ? itemName : Text(FindItem(Integer(map, "item_id")), "name"),
                Price = double.IsFinite(priceBox.Value) ? (decimal)priceBox.Value : 0m,
                Tax = Decimal(map, "tax"),
                Account = Text(map, "account"),
                Allocation_Method = (allocationBox.SelectedItem as ComboBoxItem)?.Tag?.ToString() ?? "ownership_share",
                Fund_Kind = (fundKindBox.SelectedItem as ComboBoxItem)?.Tag?.ToString() ?? "regular",
                Entrance_ID = scopeBox.SelectedItem is ComboBoxItem { Tag: var tag } && Convert.ToInt32(tag) > 0 ? Convert.ToInt32(tag) : null,
                Supplier_ID = selectedSupplierId > 0 ? selectedSupplierId : null,
                Supplier_Name = supplierName,
                Decision_Reference = decisionBox.Text.Trim(),
                Legal_Basis = legalBox.Text.Trim(),
                Is_Special_Common = specialBox.IsChecked == true
            };

            // Shows how the current amount splits over the units in scope.
            void RefreshPreview()
            {
                // With no entrance selected, every special unit counts. Otherwise only units whose
                // EntranceId equals the selected entrance are counted.
                HousingExpenseMap current = CreateMap();
                int count = units.Count(unit => !(current.Entrance_ID > 0) || unit.EntranceId == current.Entrance_ID);
                // The split is shown only for a fixed-price per_unit map with at least one unit,
                // so it never divides by zero. For example, a price of 1200 over 8 units shows
                // 1,200.00 ÷ 8 = 150.00.
                string perUnit = requiresDocument || current.Allocation_Method != "per_unit" || count <= 0
                    ? string.Empty
                    : $"{current.Price:N2} ÷ {count} = {current.Price / count:N2} {T("по дел (разлика до 0,01 за заокружување).", "per unit (up to 0.01 rounding difference).")}";
                previewText.Text = string.Concat($"{T("Активни посебни делови", "Active special units")}: {count}. ", perUnit);
            }

            // Hiding the dialog ends the pending ShowAsync. The loop below then sees the flag and
            // opens the supplier registry.
            supplierButton.Click += (_, _) =>
            {
                supplierRequested = true;
                dialog.Hide();
            };
            dialog.Opened += async (_, _) =>
            {
                // The first opening does nothing, since the suppliers were just read.
                if (!returningFromSupplier) return;
                try
                {
                    IReadOnlyList<JObject> refreshedSupplierRows = await _gateway.ReadRowsAsync(_connection, "managed_object_suppliers",
                    $"object_id={_building.ID} and status='active'", "name,id");
                    suppliers = refreshedSupplierRows.ToList();
                    // A supplier missing from the refreshed active list is dropped. For example, a
                    // selected id 7 that was deactivated becomes 0 with an empty name.
                    if (suppliers.All(s => Integer(s, "id") != selectedSupplierId)) selectedSupplierId = 0;
                    supplierName = suppliers.FirstOrDefault(s => Integer(s, "id") == selectedSupplierId) is { } s ? Text(s, "name") : "";
                    UpdateSupplierButton();
                    RefreshPreview();
                }
                catch (Exception ex)
                {
                    // On a failed reload the dialog stays open with the earlier supplier state,
                    // and the error is shown in a separate message.
                    await ElectronicServices.ShowMessageAsync(T("Подготовката е неуспешна","Setup could not be completed"), GetFriendlyDatabaseError(ex), "error");
                }
            };
            dialog.PrimaryButtonClick += async (_, args) =>
            {
                // Only a fixed-price map needs a positive amount. A documented item takes its
                // amount from the month's document.
                if (!requiresDocument && priceBox.Value <= 0)
                {
                    args.Cancel = true;
                    errorText.Text = T("Внесете износ поголем од нула.", "Enter an amount greater than zero.");
                    return;
                }

                HousingExpenseMap allocationInput = CreateMap();
                int? entranceId = scopeBox.SelectedItem is ComboBoxItem scope && Convert.ToInt32(scope.Tag) > 0
                    ? Convert.ToInt32(scope.Tag)
                    : null;
                // The deferral keeps the dialog open while the awaited price lookup and validation
                // run. The finally block completes it even when they throw.
                ContentDialogButtonClickDeferral deferral = args.GetDeferral();
                try
                {
                    try
                    {
                        // For a documented item the validated total is the effective price for the
                        // closed month, not the hidden price box.
                        decimal allocationTotal = requiresDocument
                            ? await new DataMapService().GetEffectivePriceAsync(_connection, allocationInput, _anchor.ClosedMonth)
                            : (decimal)priceBox.Value;
                        // Any exception from the price lookup or Validate cancels the close and
                        // puts its message in errorText. Blank inputs fall back to the default
                        // legal basis, ownership share and regular fund.
                        HousingExpenseAllocation.Validate(
                            _building.ID,
                            allocationTotal,
                            string.IsNullOrWhiteSpace(legalBox.Text)
                                ? "Закон за домување, членови 15–17 и 33"
                                : legalBox.Text.Trim(),
                            specialBox.IsChecked == true,
                            allocationBox.SelectedIndex < 0
                                ? "ownership_share"
                                : ((ComboBoxItem)allocationBox.SelectedItem).Tag.ToString(),
                            entranceId,
                            units,
                            fundKindBox.SelectedIndex < 0 ? "regular" : ((ComboBoxItem)fundKindBox.SelectedItem).Tag.ToString());
                    }
                    catch (Exception ex)
                    {
                        args.Cancel = true;
                        errorText.Text = ex.Message;
                    }
                }
                finally
                {
                    deferral.Complete();
                }
            };
            ContentDialogResult result;
            // Each pass shows the dialog once. Only a supplier request loops back after the
            // registry closes.
            while (true)
            {
                // The flag is reset before each showing, so a Save or Cancel on the reopened
                // dialog ends the loop.
                supplierRequested = false;
                result = await dialog.ShowAsync();
                if (!supplierRequested) break;
                await OpenSupplierRegistryAsync();
                // The flag stays set for every later opening, so each return reloads suppliers.
                returningFromSupplier = true;
            }

            // Cancel, close or a supplier detour that ends in Cancel writes nothing.
            if (result == ContentDialogResult.Primary)
            {
                // CreateMap reads the controls, which keep their last values after the dialog
                // closes.
                HousingExpenseMap allocation = CreateMap();
                // When special common parts are checked, the stored legal basis is the fixed
                // Article 16 text, whatever the legal box says. Otherwise the trimmed box text is
                // stored.
                Dictionary<string, object> row = new()
                {
                    ["supplier_id"] = selectedSupplierId > 0 ? selectedSupplierId : null,
                    ["supplier_name"] = supplierName,
                    ["decision_reference"] = allocation.Decision_Reference,
                    ["entrance_id"] = allocation.Entrance_ID,
                    ["is_special_common"] = allocation.Is_Special_Common ? 1 : 0,
                    ["allocation_method"] = allocation.Allocation_Method,
                    ["fund_kind"] = allocation.Fund_Kind,
                    ["legal_basis"] = specialBox.IsChecked == true
                        ? T("Закон за домување, член 16", "Housing Law, Article 16")
                        : legalBox.Text.Trim(),
                    ["price"] = allocation.Price
                };
                // A new row needs the building, item, tax and account copied from the template
                // map. An update keys on the map's id and leaves those columns alone.
                if (isNew)
                {
                    row["object_id"] = _building.ID;
                    row["item_id"] = Integer(map, "item_id");
                    row["tax"] = Decimal(map, "tax");
                    row["account"] = Text(map, "account");
                    await _gateway.InsertAsync(_connection, "common_invoice_items_map", row);
                }
                else
                    await _gateway.UpdateAsync(_connection, "common_invoice_items_map", Integer(map, "id"), row);

                // Reloads the window's data so the saved mapping appears.
                await LoadDataAsync();
            }
        }
    }
}
