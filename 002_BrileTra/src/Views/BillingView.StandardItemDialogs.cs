/*
 * Builds the billing view's dialogs and flyouts for personal one-off expenses, standard items and
 * suppliers, plus small filters and a grid row used for detail lists. Every dialog and flyout is
 * created in code, collects input, and sends it through `_gateway` or `Gateway` using the current
 * `_connection`; standard-item requests also carry the year and month of `_period`. The
 * standard-item dialog handlers keep the dialog open with `args.Cancel` and a deferral until the
 * server call finishes, so a failure shows its message inside the dialog. After a confirmed save,
 * those two dialogs call `Load` to rebuild the view. Personal actions share the
 * `personalActionRunning` flag and the enabled state of `add`, `delete` and `personalList`.
 */
using Microsoft.UI;
using Microsoft.UI.Text;
using Microsoft.UI.Xaml;
using Microsoft.UI.Xaml.Controls;
using Microsoft.UI.Xaml.Controls.Primitives;
using Microsoft.UI.Xaml.Media;
using Microsoft.UI.Xaml.Shapes;
using Newtonsoft.Json.Linq;
using System;
using System.Collections.Generic;
using System.Linq;
using root;

namespace BrileTra.Views;

public sealed partial class BillingView : UserControl
{
    private async System.Threading.Tasks.Task PersonalAction(bool remove)
    {
        // Does nothing while another personal action is running, once any invoice exists, or
        // unless the selected row is a `ListViewItem` tagged with a `PersonalExpense`.
        if (personalActionRunning || invoices.Count > 0 || personalList.SelectedItem is not ListViewItem { Tag: PersonalExpense expense }) return;
        // Disables both buttons and the list before the await, so a second click or double-tap
        // cannot start a parallel request.
        personalActionRunning = true; add.IsEnabled = delete.IsEnabled = personalList.IsEnabled = false;
        try
        {
            // With `remove` set, the selected one-off expense is deleted; otherwise it is added
            // for the current `_period` and the expense's unit.
            if (remove) await DeleteOneOffExpenseAsync(entrance, I(expense.Document, "id"));
            else await AddOneOffExpenseAsync(entrance, _period, I(expense.Document, "id"), expense.UnitId, null, true);
        }
        catch (Exception ex) { await new ContentDialog { XamlRoot = XamlRoot, Title = T("Неуспешна постапка", "Action failed"), Content = ex.Message, CloseButtonText = T("Затвори", "Close") }.ShowAsync(); }
        finally { personalActionRunning = false; add.IsEnabled = unitIds.Count > 0 && invoices.Count == 0; personalList.IsEnabled = true; delete.IsEnabled = invoices.Count == 0 && personalList.SelectedItem is not null; }
    }

    private void AddPersonalRow(ListViewItem row)
    {
        // Double-tapping a row selects it first, because `PersonalAction` reads
        // `personalList.SelectedItem`, then always takes the add path.
        row.DoubleTapped += async (_, args) => { personalList.SelectedItem = row; args.Handled = true; await PersonalAction(remove: false); };
    }

    private static bool InUnits(JObject unit, HashSet<int> unitIds) => unitIds.Contains(I(unit, "id"));

    private static bool InUnits(KeyValuePair<int, decimal> pair, HashSet<int> unitIds) => unitIds.Contains(pair.Key);

    /// <summary>
    /// A unit belongs to the entrance only when both match: its object_id equals the entrance's
    /// object_id, and its entrance_id equals the entrance's id.
    /// </summary>
    private static bool InEntrance(JObject unit, JObject entrance) => I(unit, "object_id") == I(entrance, "object_id") && I(unit, "entrance_id") == I(entrance, "id");

    /// <summary>
    /// A party counts for the person only if its billing key equals `personKey` and its unit_id is
    /// one of this entrance's units.
    /// </summary>
    private static bool IsPersonParty(JObject party, string personKey, HashSet<int> entranceUnitIds) => BillingUnitKey(party) == personKey && entranceUnitIds.Contains(I(party, "unit_id"));

    private Grid DetailRow(string name, string quantity, string price, string amount, bool header = false)
    {
        // Produces four columns: the name takes the remaining width, followed by fixed widths of
        // 70, 95 and 105. For example, in a 400-wide row the name gets 400 − 270 − 36 (three gaps
        // of 12) − 8 (padding) = 86.
        var grid = new Grid { ColumnSpacing = 12, Padding = new Thickness(4, 6, 4, 6) };
        grid.ColumnDefinitions.Add(new ColumnDefinition { Width = new GridLength(1, GridUnitType.Star) });
        foreach (int width in new[] { 70, 95, 105 }) grid.ColumnDefinitions.Add(new ColumnDefinition { Width = new GridLength(width) });
        var values = new[] { name, quantity, price, amount };
        for (int column = 0; column < values.Length; column++)
        {
            var text = DetailText(values[column], 13, header);
            // Quantity, price and amount are right-aligned so their digits line up across rows;
            // header cells are also made semibold.
            if (column > 0) text.TextAlignment = TextAlignment.Right;
            if (header) text.FontWeight = FontWeights.SemiBold;
            Grid.SetColumn(text, column);
            grid.Children.Add(text);
        }
        return grid;
    }

    private async System.Threading.Tasks.Task ChooseStandardDocument(JObject entrance, JObject map)
    {
        Func<JObject, bool> candidate = document => StandardDocumentCandidate(entrance, document);
        // Offers only documents already linked to the map's standard item that also pass
        // `StandardDocumentCandidate` for this entrance.
        var existing = _documents.Where(document => I(document, "standard_item_id") == I(map, "item_id")).ToList();
        var documents = existing.Where(candidate).ToList();
        // Each item pairs an int `id` with a label built from document id, year and month. The
        // first candidate is preselected, so the primary button works without the user touching
        // the combo box.
        var choice = new ComboBox { DisplayMemberPath = "label", SelectedValuePath = "id", ItemsSource = documents.Select(document => new { id = I(document, "id"), label = T("Немапиран документ ", "Unmapped document ") + I(document, "id") + " · " + I(document, "year") + "/" + I(document, "month") }).ToList(), SelectedIndex = documents.Count == 0 ? -1 : 0 };
        bool createNew = false, saved = false;
        var error = new TextBlock { Foreground = new SolidColorBrush(Colors.IndianRed) };
        var panel = new StackPanel { Spacing = 12 };
        panel.Children.Add(new TextBlock { Text = T("Можете да внесете нови цени или да избереде приказ на до 3 стандардни документа.", "You can enter new prices or choose an existing standard document to display."), TextWrapping = TextWrapping.Wrap });
        panel.Children.Add(choice);
        panel.Children.Add(error);
        var dialog = new ContentDialog { XamlRoot = XamlRoot, Title = standard.Label, Content = panel, PrimaryButtonText = T("Внеси", "Add"), SecondaryButtonText = T("Додади нова ставка", "Add new item"), CloseButtonText = T("Откажи", "Cancel"), DefaultButton = ContentDialogButton.Primary };
        // The secondary button only records the intent and closes; the follow-up message is shown
        // after `ShowAsync` returns.
        dialog.SecondaryButtonClick += (_, __) => { createNew = true; dialog.Hide(); };
        if (documents.Count > 0)
        {
            dialog.PrimaryButtonClick += async (_, args) =>
            {
                // Cancelling first and taking a deferral keeps the dialog open during the await.
                // Closing is allowed only by setting Cancel back to false after a successful call,
                // so an error stays visible in `error`.
                args.Cancel = true;
                var deferral = args.GetDeferral();
                dialog.IsEnabled = false;
                try
                {
                    // `SelectedValue` is the boxed int `id` of the anonymous item; with nothing
                    // selected the pattern fails and the message is shown instead of sending a
                    // request.
                    if (choice.SelectedValue is not int id) throw new InvalidOperationException(T("Изберете документ.", "Select a document."));
                    await _gateway.HousingAsync(_connection, "billing_standard_document", I(entrance, "object_id"), new JObject { ["entrance_id"] = I(entrance, "id"), ["map_id"] = I(map, "id"), ["year"] = _period.Year, ["month"] = _period.Month, ["document_id"] = id, ["expected_document_id"] = StandardDocumentId(entrance, map) });
                    saved = true;
                    args.Cancel = false;
                }
                catch (Exception ex) { error.Text = ex.Message; }
                finally { dialog.IsEnabled = true; deferral.Complete(); }
            };
        }
        else
        {
            dialog.PrimaryButtonClick += async (_, args) =>
            {
                args.Cancel = true;
                var deferral = args.GetDeferral();
                dialog.IsEnabled = false;
                try
                {
                    // With no candidate documents, the same request is sent with document_id 0 and
                    // no selection is read.
                    await _gateway.HousingAsync(_connection, "billing_standard_document", I(entrance, "object_id"), new JObject { ["entrance_id"] = I(entrance, "id"), ["map_id"] = I(map, "id"), ["year"] = _period.Year, ["month"] = _period.Month, ["document_id"] = 0, ["expected_document_id"] = StandardDocumentId(entrance, map) });
                    saved = true;
                    args.Cancel = false;
                }
                catch (Exception ex) { error.Text = ex.Message; }
                finally { dialog.IsEnabled = true; deferral.Complete(); }
            };
        }
        var result = await dialog.ShowAsync();
        // Reloads only when the primary button both closed the dialog and saved. Cancel leaves
        // both flags false, so nothing further happens.
        if (result == ContentDialogResult.Primary && saved) await Load();
        else if (createNew) await new ContentDialog { XamlRoot = XamlRoot, Title = T("Нова ставка", "New item"), Content = T("Додадете го новиот документ, а потоа повторно внесете го за да го избереде.", "Add the new document, then enter this amount again to choose it."), CloseButtonText = T("Затвори", "Close") }.ShowAsync();
    }

    private async Task EditStandard(JObject entrance, JObject item)
    {
        // Collects the item ids already mapped for this building, so the picker offers only items
        // not yet mapped there.
        var mapped = _standardMaps.Where(map => I(map, "object_id") == I(entrance, "object_id")).Select(map => I(map, "item_id")).ToHashSet();
        // Archived items are left out as well.
        var available = _standardItems.Where(value => I(value, "archived") == 0 && !mapped.Contains(I(value, "id"))).ToList();
        var choice = new ComboBox { DisplayMemberPath = "Label", SelectedValuePath = "Id", ItemsSource = available.Select(value => new KeyValue<int, string>(I(value, "id"), S(value, "name"))).ToList(), Width = 320 };
        var price = new NumberBox { Minimum = 0, PlaceholderText = T("Износ", "Amount") };
        var tax = new NumberBox { Minimum = 0, PlaceholderText = T("ДДВ", "VAT"), ValidationMode = NumberBoxValidationMode.InvalidInputOverwritten, SpinButtonPlacementMode = NumberBoxSpinButtonPlacementMode.Inline };
        var error = new TextBlock { Foreground = new SolidColorBrush(Colors.IndianRed) };
        var panel = new StackPanel { Spacing = 10, Width = 360 };
        panel.Children.Add(new TextBlock { Text = T("Ставките со ознака да не се наплатува се изземени од оваа опција.", "Items marked as not charged are excluded from this option."), TextWrapping = TextWrapping.Wrap });
        panel.Children.Add(choice); panel.Children.Add(price); panel.Children.Add(tax); panel.Children.Add(error);
        choice.SelectionChanged += (_, __) =>
        {
            // Choosing an item pre-fills price and VAT from that item's stored price and tax; the
            // user can still change both.
            var selected = available.FirstOrDefault(value => I(value, "id") == choice.SelectedValue as int?);
            if (selected is not null) { price.Value = (double)D(selected, "price"); tax.Value = (double)D(selected, "tax"); }
        };
        var saved = false;
        var dialog = new ContentDialog { XamlRoot = XamlRoot, Title = standard.Label, Content = panel, PrimaryButtonText = T("Сними", "Save"), CloseButtonText = T("Откажи", "Cancel"), DefaultButton = ContentDialogButton.Primary };
        dialog.PrimaryButtonClick += async (_, args) =>
        {
            args.Cancel = true;
            var deferral = args.GetDeferral();
            try
            {
                // An empty `NumberBox` reports NaN, so `IsFinite` also rejects blank fields. VAT
                // must lie in 0–100: for example 18 passes and 120 fails. The early `return` still
                // runs `finally`, which completes the deferral while Cancel stays true, so the
                // dialog remains open.
                if (choice.SelectedValue is not int itemId || !double.IsFinite(price.Value) || price.Value < 0 || !double.IsFinite(tax.Value) || tax.Value < 0 || tax.Value > 100) { error.Text = T("Изберете ставка и внесете валиден износ и ДДВ.", "Select an item and enter a valid amount and VAT."); return; }
                dialog.IsEnabled = false;
                // The amount and VAT are sent as decimals along with the entrance, the chosen item
                // and the current period.
                await _gateway.HousingAsync(_connection, "billing_standard_map", I(entrance, "object_id"), new JObject { ["entrance_id"] = I(entrance, "id"), ["item_id"] = itemId, ["amount"] = (decimal)price.Value, ["tax"] = (decimal)tax.Value, ["year"] = _period.Year, ["month"] = _period.Month });
                saved = true;
                args.Cancel = false;
            }
            catch (Exception ex) { error.Text = ex.Message; }
            finally { dialog.IsEnabled = true; deferral.Complete(); }
        };
        // Only a successful save reloads; a failed save never lets the dialog close with Primary.
        if (await dialog.ShowAsync() == ContentDialogResult.Primary && saved) { await Load(); }
    }

    private void AddSupplier(FrameworkElement anchor, int buildingId, string idName)
    {
        // The picker lists only non-archived suppliers. Choosing one skips every form field below.
        var shared = _suppliers.Where(value => I(value, "archived") == 0).ToList();
        var panel = new StackPanel { Spacing = 8, Width = 320 };
        panel.Children.Add(new TextBlock { Text = idName == "creditor_id" ? T("Заеднички доверители", "Shared creditors") : T("Добавувачи во станбената зграда", "Building suppliers"), FontWeight = FontWeights.SemiBold });
        var choice = new ComboBox { DisplayMemberPath = "name", ItemsSource = shared }; panel.Children.Add(choice);
        // These locals are shared by the closures below and describe the last successful save for
        // the current opening of the flyout.
        int insertedId = 0;
        bool inserted = false;
        string insertedName = string.Empty;
        var previousIds = new HashSet<int>();
        // Each call appends its box to `panel`, so the order of calls sets the order of fields on
        // screen.
        TextBox Field(string mk, string en)
        {
            var box = new TextBox { Header = T(mk, en) };
            panel.Children.Add(box);
            return box;
        }
        var nameBox = Field("Назив", "Name"); var typeBox = new ComboBox { DisplayMemberPath = "Content", SelectedValuePath = "Tag", ItemsSource = new[] { new { Content = T("Правно лице","Legal"), Tag="legal" }, new { Content=T("Физичко лице","Natural"), Tag="natural" } }, SelectedIndex = 0 }; panel.Children.Add(typeBox);
        var taxBox = Field("Даночен број", "Tax number"); var addressBox = Field("Наплатна адреса", "Postal address"); var contactBox = Field("Лице за контакт", "Contact person"); var phoneBox = Field("Телефон", "Telephone"); var emailBox = Field("Е-пошта", "Email"); var accountBox = Field("Жиро-сметка", "Bank account"); var noteBox = Field("Белешка", "Note");
        var error = new TextBlock { Foreground = new SolidColorBrush(Colors.IndianRed) }; panel.Children.Add(error);
        var save = new Button { Content = T("Внеси", "Add") }; var cancel = new Button { Content = T("Откажи", "Cancel") }; var buttons = new StackPanel { Orientation = Orientation.Horizontal, Spacing = 8 }; buttons.Children.Add(save); buttons.Children.Add(cancel); panel.Children.Add(buttons);
        var flyout = new Flyout { Content = panel };
        bool saving = false;
        // Blocks closing while a save is in progress, so the form is not torn down mid-request.
        flyout.Closing += (_, args) => args.Cancel = saving;
        void ResetNew(object _, object __)
        {
            // Clears and re-enables the form after a closing that followed a successful save, so
            // the next opening starts empty. After a cancel without a save, typed text is kept.
            if (!inserted) return;
            inserted = false; insertedId = 0;
            foreach (var box in new[] { nameBox, taxBox, addressBox, contactBox, phoneBox, emailBox, accountBox, noteBox }) { box.Text = string.Empty; box.IsEnabled = true; }
            typeBox.SelectedIndex = 0; typeBox.IsEnabled = true; error.Text = string.Empty;
        }
        // Once an id is known, a row matches on it alone. Otherwise the newly inserted row is
        // recognised as one absent from the snapshot taken before the insert, with the same
        // trimmed name and created by the current user.
        bool IsInserted(JObject row) => insertedId > 0 ? I(row, "id") == insertedId : !previousIds.Contains(I(row, "id")) && S(row, "name") == insertedName && I(row, "created_user_id") == _connection.User.ID;
        cancel.Click += (_, __) => flyout.Hide(); flyout.Closed += ResetNew;
        save.Click += async (_, _) =>
        {
            // A click after a successful save just closes the flyout, and `Closed` then resets the
            // form.
            if (inserted) { flyout.Hide(); return; }
            saving = true; save.IsEnabled = cancel.IsEnabled = false;
            try
            {
                // A supplier picked in the combo box is linked directly, without validating or
                // inserting anything.
                if (choice.SelectedItem is JObject v) insertedId = I(v, "id");
                else
                {
                    if (string.IsNullOrWhiteSpace(nameBox.Text)) throw new InvalidOperationException(T("Внесете назив.","Enter a name."));
                    // A tax number requires a bank account; an account without a tax number is
                    // allowed.
                    if (!string.IsNullOrWhiteSpace(taxBox.Text) && string.IsNullOrWhiteSpace(accountBox.Text)) throw new InvalidOperationException(T("Жиро-сметката е задолжителна кога се внесува даночен број.","A bank account is required when a tax number is entered."));
                    // The account must be digits with exactly one hyphen, 13 digits before it and
                    // 2 after. For example, "1234567890123-45" passes, while "123-45" and
                    // "1234567890123-456" fail.
                    if (!string.IsNullOrWhiteSpace(accountBox.Text) && (accountBox.Text.Any(value => !((value >= '0' && value <= '9') || value == '-')) || accountBox.Text.Count(value => value == '-') != 1 || accountBox.Text.Split('-')[0].Length != 13 || accountBox.Text.Split('-')[1].Length != 2 || !long.TryParse(accountBox.Text.Split('-')[0], out _))) throw new InvalidOperationException(T("Жиро-сметката мора да има формат 0000000000000-00.","The bank account must use the format 0000000000000-00."));
                    insertedName = nameBox.Text.Trim();
                    // Takes the id snapshot before the insert so `IsInserted` can tell the new row
                    // apart from existing ones.
                    previousIds = _suppliers.Select(row => I(row, "id")).ToHashSet();
                    // A missing type selection falls back to "legal"; every text field is trimmed
                    // before sending.
                    await Gateway("insert", new JObject { ["connection_id"] = _connection.SessionConnectionId, ["table_alias"] = _gateway.BillingKey(_connection, "billing_supplier"), ["model"] = new JObject { ["organization_id"] = _connection.OrganizationId, ["object_id"] = buildingId, ["name"] = insertedName, ["type"] = (string?)typeBox.SelectedValue ?? "legal", ["tax_number"] = taxBox.Text.Trim(), ["address"] = addressBox.Text.Trim(), ["contact_person"] = contactBox.Text.Trim(), ["phone_number"] = phoneBox.Text.Trim(), ["email"] = emailBox.Text.Trim(), ["giro_account"] = accountBox.Text.Trim(), ["note"] = noteBox.Text.Trim() } });
                    var result = await _connection.Post(_gateway.BillingUrl(_connection, "billing_supplier"), new JObject { ["connection_id"] = _connection.SessionConnectionId, ["table_alias"] = _gateway.BillingKey(_connection, "billing_supplier") }, default);
                    // Reloads the supplier list and finds the new row in it. `First` throws when
                    // no row matches, and the catch shows that message.
                    _suppliers = await _gateway.Data(result.Output, 1); insertedId = I(_suppliers.First(IsInserted), "id");
                }
                // Writes the supplier id into the column named by `idName`, for both picked and
                // newly inserted suppliers.
                await Gateway("save_supplier", new JObject { ["supplier_id"] = insertedId, ["column_name"] = idName, ["value"] = insertedId });
                // Locks the form after the save so a later click only closes it, rather than
                // inserting the same supplier twice.
                inserted = true; foreach (var box in new[] { nameBox, taxBox, addressBox, contactBox, phoneBox, emailBox, accountBox, noteBox }) box.IsEnabled = false; typeBox.IsEnabled = false; cancel.IsEnabled = true; flyout.Hide();
            }
            catch (Exception ex) { error.Text = ex.Message; }
            finally { saving = false; save.IsEnabled = cancel.IsEnabled = true; }
        };
        // The flyout is anchored to the element passed in; the handlers above keep running after
        // this method returns.
        flyout.ShowAt(anchor);
    }
}
