/*
 * Backs part of a billing screen with three pieces: a supplier flyout save handler, small scope
 * objects that hold a date, entrance or unit plus predicates for filtering JSON rows, and an
 * entrance scope that builds the resident list and handles one-off expense input. The save handler
 * inserts a supplier row at most once per flyout, then re-reads the building's active suppliers to
 * find and select the new row. In the resident list, each person group is filtered by the search
 * text and shown with an amount and status taken from residentAmounts. The chosen person key is
 * kept in owner._selectedInvoiceUnitKey, so the lower invoice panel and the
 * EntranceSelectionChanged callback follow the selection. The renderingResidents flag stops the
 * list's own rebuild from being treated as a user selection.
 */
using Microsoft.UI.Text;
using Microsoft.UI.Xaml;
using Microsoft.UI.Xaml.Controls;
using Microsoft.UI.Xaml.Input;
using Microsoft.UI.Xaml.Media;
using Newtonsoft.Json.Linq;
using System;
using System.Collections.Generic;
using System.Linq;
using root;

namespace BrileTra.Views;

public sealed partial class BillingView : UserControl
{
    private sealed partial class SupplierForm
    {
        /// <summary>
        /// Works in two phases keyed on `inserted`: the first successful pass inserts the row, and
        /// every pass re-reads the list and confirms the selection. If confirmation fails, the
        /// flyout stays open with `inserted` still true, so pressing again only retries the lookup
        /// and does not insert a second row.
        /// </summary>
        internal async void SaveClick(object sender, RoutedEventArgs e)
        {
            // Re-entrancy guard, so a click made while the awaits below are pending is ignored.
            if (saving)
                return;
            // The name is required only before the insert, because afterwards the fields are
            // locked and never written again.
            if (!inserted && string.IsNullOrWhiteSpace(name.Text))
            {
                error.Text = owner.T("Внесете назив/име на добавувачот.", "Enter the supplier name.");
                name.Focus(FocusState.Programmatic);
                return;
            }
            saving = true;
            // Both buttons are disabled during the awaits so Cancel cannot close the flyout
            // mid-save; the finally block turns them back on.
            save.IsEnabled = cancel.IsEnabled = false;
            error.Text = string.Empty;
            try
            {
                if (!inserted)
                {
                    // Ids already on the building are captured before inserting, so the new row
                    // can be told apart later if no insert id comes back.
                    IReadOnlyList<Newtonsoft.Json.Linq.JObject> existing = await owner._gateway.ReadRowsAsync(owner._connection, "managed_object_suppliers", $"object_id={buildingId}", "", "", default);
                    previousIds = existing.Select((Newtonsoft.Json.Linq.JObject row) => BillingView.I(row, "id")).ToHashSet();
                    // The trimmed name is kept for the fallback match below.
                    insertedName = name.Text.Trim();
                    Data_Out result = await owner._gateway.InsertAsync(owner._connection, "managed_object_suppliers", new Dictionary<string, object>
                    {
                        ["object_id"] = buildingId,
                        ["supplier_type"] = type.SelectedIndex == 1 ? "individual" : "company",
                        ["name"] = insertedName,
                        ["tax_number"] = tax.Text.Trim(),
                        ["address"] = address.Text.Trim(),
                        ["contact_person"] = contact.Text.Trim(),
                        ["phone"] = phone.Text.Trim(),
                        ["email"] = email.Text.Trim(),
                        ["bank_account"] = account.Text.Trim(),
                        ["note"] = note.Text.Trim(),
                        ["status"] = "active",
                        ["created_user_id"] = owner._connection.User.ID,
                        ["created_time"] = DateTime.Now,
                        ["updated_user_id"] = owner._connection.User.ID,
                        ["updated_time"] = DateTime.Now
                    }, default);
                    // A null Last_Insert_ID becomes 0, which switches the lookup below to the
                    // fallback match on new id, same name and same creating user.
                    insertedId = result.Last_Insert_ID.GetValueOrDefault();
                    inserted = true;
                    // Once the row exists the inputs are locked, since later presses only refresh
                    // and confirm.
                    foreach (Control control in new Control[] { type, name, tax, address, contact, phone, email, account, note })
                        control.IsEnabled = false;
                }

                // One read both confirms the saved supplier and supplies the fresh choices for the
                // picker.
                IReadOnlyList<Newtonsoft.Json.Linq.JObject> rows = await owner._gateway.ReadRowsAsync(owner._connection, "managed_object_suppliers", $"object_id={buildingId} and status='active'", "name,id", "", default);
                // Example of the fallback: with insertedId 0 and previous ids {3, 4}, if rows 5
                // and 6 both carry this name and this user, there are two matches and the check
                // below fails instead of guessing.
                List<Newtonsoft.Json.Linq.JObject> matches = rows
                    .Where((Newtonsoft.Json.Linq.JObject row) => insertedId > 0
                        ? BillingView.I(row, "id") == insertedId
                        : !previousIds.Contains(BillingView.I(row, "id")) && BillingView.S(row, "name") == insertedName && BillingView.I(row, "created_user_id") == owner._connection.User.ID)
                    .ToList();
                // Both zero matches and several matches end here. The catch shows the message and
                // the flyout stays open for another press.
                if (matches.Count != 1)
                    throw new InvalidOperationException(owner.T("Добавувачот е зачуван, но изборот не е потврден. Притиснете повторно за освежување.", "The supplier was saved, but selection could not be confirmed. Press again to refresh."));

                // The picker is rebuilt from the fresh rows before selecting, so SelectedValue can
                // find the new id among its items.
                supplier.Items.Clear();
                foreach (Newtonsoft.Json.Linq.JObject row in rows)
                    supplier.Items.Add(new SupplierChoice(BillingView.I(row, "id"), BillingView.S(row, "name")));
                supplier.SelectedValue = BillingView.I(matches[0], "id");
                // Cleared before Hide; the finally block clears it again on every path.
                saving = false;
                flyout.Hide();
            }
            catch (Exception ex)
            {
                // Every failure, including the confirmation error above, is shown inside the
                // flyout instead of escaping the async void handler.
                error.Text = ex.Message;
            }
            finally
            {
                saving = false;
                save.IsEnabled = cancel.IsEnabled = true;
            }
        }
    }

    /// <summary>
    /// Holds a reference date, an entrance and a unit filter so lambdas elsewhere can filter rows
    /// against them.
    /// </summary>
    private sealed class DateScope
    {
        public DateTime date;
        public Newtonsoft.Json.Linq.JObject entrance;
        public Func<Newtonsoft.Json.Linq.JObject, bool> unitFilter;

        public DateScope()
        {
        }

        /// <summary>
        /// The range is inclusive at both ends and compares calendar days only, and a missing
        /// valid_from or valid_to leaves that side open. For example, a row whose valid_to day
        /// equals `date` still counts, while one that ended the day before does not.
        /// </summary>
        internal bool IsValidOn(Newtonsoft.Json.Linq.JObject row)
        {
            if (!row.Value<DateTime?>("valid_from").HasValue || row.Value<DateTime>("valid_from").Date <= date)
            {
                if (row.Value<DateTime?>("valid_to").HasValue)
                    return row.Value<DateTime>("valid_to").Date >= date;
                return true;
            }
            return false;
        }

        /// <summary>
        /// A unit must match both the object id and the entrance id, so equal entrance ids on
        /// different objects do not match.
        /// </summary>
        internal bool IsEntranceUnit(Newtonsoft.Json.Linq.JObject unit)
        {
            if (BillingView.I(unit, "object_id") == BillingView.I(entrance, "object_id"))
                return BillingView.I(unit, "entrance_id") == BillingView.I(entrance, "id");
            return false;
        }
    }

    private sealed class UnitHolderScope
    {
        public int unitId;
        public List<Newtonsoft.Json.Linq.JObject> holders;
        public Newtonsoft.Json.Linq.JObject saved;
        public BillingView.DateScope dateScope;

        public UnitHolderScope()
        {
        }

        /// <summary>
        /// Holder rows for this unit that are valid on the scope's date.
        /// </summary>
        internal bool IsUnitHolder(Newtonsoft.Json.Linq.JObject holder)
        {
            if (BillingView.I(holder, "unit_id") == unitId)
                return this.dateScope.IsValidOn(holder);
            return false;
        }

        internal bool IsHolderParty(Newtonsoft.Json.Linq.JObject party)
        {
            // Only the party referenced by the first holder counts, so `holders` must contain at
            // least one entry before this is called.
            if (BillingView.I(party, "unit_id") != unitId || BillingView.I(party, "id") != BillingView.I(this.holders[0], "party_id"))
                return false;
            return this.dateScope.IsValidOn(party);
        }

        /// <summary>
        /// Unlike the holder check, no validity date is applied, so the party saved as recipient on
        /// `saved` matches even when its dates no longer cover the period.
        /// </summary>
        internal bool IsRecipientParty(Newtonsoft.Json.Linq.JObject party)
        {
            if (BillingView.I(party, "unit_id") == unitId)
                return BillingView.I(party, "id") == BillingView.I(this.saved, "recipient_party_id");
            return false;
        }
    }

    private sealed partial class EntranceBillingScope
    {
        public BillingView owner;
        public Newtonsoft.Json.Linq.JObject entrance;
        /// <summary>
        /// A null list means no draft is available, and ResidentAmount then reports a null total.
        /// </summary>
        public IReadOnlyList<DraftInvoiceLine> draftLines;
        public string draftError;
        public Grid residentInvoicePanel;
        /// <summary>
        /// Set only while RenderResidents rebuilds the list; ResidentsSelectionChanged checks it.
        /// </summary>
        public bool renderingResidents;
        public ListView residents;
        public TextBox search;
        public List<IGrouping<string, Newtonsoft.Json.Linq.JObject>> people;
        public List<Newtonsoft.Json.Linq.JObject> units;
        /// <summary>
        /// Holds a (total, closed, reason) tuple from ResidentAmount for each person key.
        /// RenderResidents indexes it directly, so it needs an entry for every group in `people`.
        /// </summary>
        public Dictionary<string, (decimal?, bool, string)> residentAmounts;
        public TextBlock empty;
        public Button addStandard;
        public Button addExpense;
        public bool expenseActionRunning;
        public ListView oneOffList;
        public Button deleteExpense;
        public Func<Newtonsoft.Json.Linq.JObject, bool> objectFilter;

        public EntranceBillingScope()
        {
        }

        /// <summary>
        /// The boxed id is compared with the item's Tag through object.Equals, so it matches only
        /// when the Tag holds an equal int; with no selected item the result is false.
        /// </summary>
        internal bool IsSelectedEntrance(Newtonsoft.Json.Linq.JObject row)
        {
            return object.Equals(BillingView.I(row, "id"), (owner._entrances.SelectedItem as ListViewItem)?.Tag);
        }

        internal bool IsEntranceUnit(Newtonsoft.Json.Linq.JObject unit)
        {
            if (BillingView.I(unit, "object_id") == BillingView.I(this.entrance, "object_id"))
                return BillingView.I(unit, "entrance_id") == BillingView.I(this.entrance, "id");
            return false;
        }

        /// <summary>
        /// Saved invoices take priority over draft lines. The tuple holds the total, whether the
        /// invoice is closed, and a reason text for the tooltip.
        /// </summary>
        internal (decimal?, bool, string) ResidentAmount(IGrouping<string, Newtonsoft.Json.Linq.JObject> person)
        {
            IReadOnlyList<Newtonsoft.Json.Linq.JObject> invoices = owner.UnitInvoices(entrance, person);
            // With two or more invoices there is no total, the unit is shown as open, and a
            // warning becomes the reason.
            if (invoices.Count > 1)
                return (null, false, owner.T("За станот има повеќе зачувани фактури за месецот. Проверете ги пред понатамошно фактурирање.", "The unit has multiple saved invoices for the month. Review them before further billing."));
            // Exactly one invoice remains at this point; it counts as closed when it is not a
            // draft.
            if (invoices.Count > 0)
                return (invoices.Sum(owner.InvoiceAmount), invoices.All((Newtonsoft.Json.Linq.JObject invoice) => !BillingView.IsDraft(invoice)), string.Empty);
            // Without an invoice, each draft line adds only the amounts for this person's units.
            // Example: for units {5, 7}, a line with 5→10, 7→20 and 9→30 contributes 30.
            HashSet<int> personUnits = person.Select((Newtonsoft.Json.Linq.JObject party) => BillingView.I(party, "unit_id")).ToHashSet();
            IReadOnlyList<DraftInvoiceLine> lines = draftLines;
            return (lines == null
                        ? (decimal?)null
                        : lines.Sum((DraftInvoiceLine line) => line.UnitAmounts.Where(pair => personUnits.Contains(pair.Key)).Sum(pair => pair.Value)),
                    false, draftError ?? string.Empty);
        }

        /// <summary>
        /// The panel is rebuilt from scratch for the currently selected unit key.
        /// </summary>
        internal void RenderResidentInvoice()
        {
            residentInvoicePanel.Children.Clear();
            residentInvoicePanel.Children.Add(owner.CreateBillingLowerPanels(this.entrance, owner._selectedInvoiceUnitKey));
        }

        internal void RenderResidents()
        {
            // Read before Items.Clear, which can reset the selection and, through the handler, the
            // stored key.
            string selectedKey = owner._selectedInvoiceUnitKey;
            // Tells ResidentsSelectionChanged to ignore the selection events raised by clearing
            // and refilling the list.
            this.renderingResidents = true;
            this.residents.Items.Clear();
            string query = this.search.Text.Trim();
            foreach (IGrouping<string, Newtonsoft.Json.Linq.JObject> person in this.people)
            {
                // The group's first party supplies the name, with a generic label when it is
                // blank.
                string personName = BillingView.PersonName(person.First());
                if (string.IsNullOrWhiteSpace(personName))
                    personName = this.owner.T("Станар", "Resident");
                HashSet<int> personUnitIds = person.Select((Newtonsoft.Json.Linq.JObject party) => BillingView.I(party, "unit_id")).ToHashSet();
                // Blank unit numbers are dropped and duplicates merged before they are joined into
                // the caption.
                List<string> unitNumbers = this.units
                    .Where((Newtonsoft.Json.Linq.JObject unit) => personUnitIds.Contains(BillingView.I(unit, "id")))
                    .Select((Newtonsoft.Json.Linq.JObject unit) => BillingView.S(unit, "unit_number"))
                    .Where((string value) => value.Length > 0)
                    .Distinct()
                    .ToList();
                string unitCaption = unitNumbers.Count > 0 ? $"{this.owner.T("Стан", "Unit")}: {string.Join(", ", (IEnumerable<string>)unitNumbers)}" : string.Empty;
                // Covers every party on the person's units, so searching for a co-occupant also
                // finds this row. It is evaluated only when the search check reaches it.
                IEnumerable<string> partyNames = owner._parties
                    .Where((Newtonsoft.Json.Linq.JObject party) => personUnitIds.Contains(BillingView.I(party, "unit_id")))
                    .Select((Func<Newtonsoft.Json.Linq.JObject, string>)BillingView.PersonName);

                // A row is kept when the query is empty, or when the name, the unit caption or any
                // related party name matches it.
                if (query.Length > 0 && !VelriMexModuleView.SearchMatches(personName, query) && !VelriMexModuleView.SearchMatches(unitCaption, query) && !partyNames.Any((string name) => VelriMexModuleView.SearchMatches(name, query)))
                    continue;

                (decimal? total, bool closed, string reason) = this.residentAmounts[person.Key];

                // Row layout: person (left) and amount (right) on one line,
                // unit + status caption below.  Using a Grid so the amount
                // stays pinned right even when person names are long.
                Grid row = new Grid { ColumnSpacing = 8 };
                // The star column takes the remaining width and the auto column fits the amount.
                row.ColumnDefinitions.Add(new ColumnDefinition { Width = new GridLength(1.0, GridUnitType.Star) });
                row.ColumnDefinitions.Add(new ColumnDefinition { Width = GridLength.Auto });

                row.Children.Add(owner.Lines(personName, unitCaption, query));

                TextBlock amt = new TextBlock
                {
                    Text = total.HasValue ? $"{total.Value:N2}" : "—",
                    FontSize = 12,
                    FontWeight = FontWeights.SemiBold,
                    Foreground = closed ? BillingView.ClosedBrush : BillingView.DraftBrush,
                    HorizontalAlignment = HorizontalAlignment.Right
                };

                string btmText;
                // Status priority is a holder problem first, then the multiple-invoice warning,
                // then Created or Draft from the closed flag.
                string problem = BillingView.S(person.First(), "billing_holder_problem");
                if (problem != null && problem.Length > 0)
                    btmText = problem;
                else if (owner.UnitInvoices(this.entrance, person).Count > 1)
                    btmText = owner.T("Повеќе фактури", "Multiple invoices");
                else
                    btmText = closed ? owner.T("Креирана", "Created") : owner.T("Нацрт", "Draft");

                TextBlock btm = new TextBlock
                {
                    Text = btmText,
                    FontSize = 10,
                    Foreground = closed ? BillingView.ClosedBrush : BillingView.DraftBrush,
                    HorizontalAlignment = HorizontalAlignment.Right
                };
                StackPanel rightCol = new StackPanel { Spacing = 2, VerticalAlignment = VerticalAlignment.Center, HorizontalAlignment = HorizontalAlignment.Right };
                rightCol.Children.Add(amt);
                rightCol.Children.Add(btm);
                // Shows ResidentAmount's reason when there is one; otherwise it shows the status
                // and the billing month, formatted in the server language's culture.
                ToolTipService.SetToolTip(rightCol, reason.Length > 0 ? reason : $"{(closed ? owner.T("Креирана фактура", "Created invoice") : owner.T("Нацрт-пресметка", "Draft calculation"))} • {owner._period.ToString("MMMM yyyy", System.Globalization.CultureInfo.GetCultureInfo(owner._localization.ServerLanguageCode))}");
                Grid.SetColumn(rightCol, 1);
                row.Children.Add(rightCol);

                ListViewItem item = new ListViewItem { Tag = person.Key, Content = row };
                this.residents.Items.Add(item);
                // Restores the earlier selection by key; if that person is filtered out, nothing
                // is selected.
                if (object.Equals(item.Tag, selectedKey))
                    this.residents.SelectedItem = item;
            }
            this.renderingResidents = false;
            // Rewritten from the actual selection, so a selection hidden by the search is cleared
            // to null.
            owner._selectedInvoiceUnitKey = (this.residents.SelectedItem as ListViewItem)?.Tag as string;
            this.empty.Visibility = this.residents.Items.Count == 0 ? Visibility.Visible : Visibility.Collapsed;
            RenderResidentInvoice();
            // The delegate is copied to a local before the null-conditional invoke.
            Action<bool> entranceSelectionChanged = owner.EntranceSelectionChanged;
            entranceSelectionChanged?.Invoke(true);
        }

        internal void ResidentsSelectionChanged(object sender, SelectionChangedEventArgs e)
        {
            // Selection changes caused by RenderResidents are skipped, because it updates the key
            // and the panel itself.
            if (this.renderingResidents)
                return;
            owner._selectedInvoiceUnitKey = (this.residents.SelectedItem as ListViewItem)?.Tag as string;
            RenderResidentInvoice();
            Action<bool> entranceSelectionChanged = owner.EntranceSelectionChanged;
            entranceSelectionChanged?.Invoke(true);
        }

        internal void SearchTextChanged(object sender, TextChangedEventArgs e)
        {
            // The untrimmed text is stored; trimming happens inside RenderResidents.
            owner._residentQuery = this.search.Text;
            RenderResidents();
        }

        internal bool IsSameObject(Newtonsoft.Json.Linq.JObject map)
        {
            return BillingView.I(map, "object_id") == BillingView.I(this.entrance, "object_id");
        }

        internal bool IsStandardMap(Newtonsoft.Json.Linq.JObject map)
        {
            // Standard maps must belong to the entrance's object and be enabled for this entrance.
            if (BillingView.I(map, "object_id") == BillingView.I(this.entrance, "object_id"))
                return owner.StandardEnabled(this.entrance, map);
            return false;
        }

        internal decimal StandardAmount(Newtonsoft.Json.Linq.JObject map)
        {
            return owner.StandardMonthAmount(this.entrance, map);
        }

        internal void OneOffSelectionChanged(object sender, SelectionChangedEventArgs e)
        {
            // Delete is enabled only while no expense action is running and an item is selected.
            this.deleteExpense.IsEnabled = !this.expenseActionRunning && this.oneOffList.SelectedItem != null;
        }

        internal async void OneOffDoubleTapped(object sender, DoubleTappedRoutedEventArgs e)
        {
            DependencyObject source = e.OriginalSource as DependencyObject;
            // The tap source is usually an element inside the item's template, so the walk goes up
            // the visual tree to the owning ListViewItem.
            while (source != null && source is not ListViewItem)
                source = VisualTreeHelper.GetParent(source);
            ListViewItem item = source as ListViewItem;
            // Taps on empty space or on items that belong to another list are ignored.
            if (item == null || !this.oneOffList.Items.Contains(item))
                return;
            // Selecting first makes RunExpenseActionAsync act on the tapped item, and marking the
            // event handled stops it from bubbling.
            this.oneOffList.SelectedItem = item;
            e.Handled = true;
            // Passes false, unlike the delete button, which passes true.
            await RunExpenseActionAsync(false);
        }

        internal async void DeleteExpenseClick(object sender, RoutedEventArgs e)
        {
            await RunExpenseActionAsync(true);
        }
    }
}
