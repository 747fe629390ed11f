/*
 * Builds the billing view's supplier flyout, one invoice-holder row per unit of an entrance, a
 * three-column summary row, and handlers for row, search, month and refresh events. The flyout
 * keeps its save state in locals that its handlers share. Save calls the service, reloads the
 * party list, adds the new id to matching combos and reloads the building workspace. Holder rows
 * read the shared _units, _invoiceHolders and _parties fields and edit deep clones, not the shared
 * party objects. Month changes write _period and queue a reload, held back while the month
 * drop-down is open.
 */
using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using System.Net.Http;
using System.Net.Http.Json;
using System.Threading;
using Microsoft.UI.Text;
using Microsoft.UI.Input;
using Microsoft.UI.Xaml;
using Microsoft.UI.Xaml.Controls;
using Microsoft.UI.Xaml.Documents;
using Microsoft.UI.Xaml.Media;
using Windows.ApplicationModel.DataTransfer;
using Windows.Foundation;
using Windows.Storage;
using Windows.Storage.Pickers;
using WinRT.Interop;
using Newtonsoft.Json;
using NLinq = Newtonsoft.Json.Linq;

namespace BrileTra.Views
{
    public sealed partial class BillingView : UserControl
    {
        /// <summary>
        /// Opaque brushes held as static fields, so every use shares one instance of each.
        /// </summary>
        private static readonly Microsoft.UI.Xaml.Media.SolidColorBrush ClosedBrush = new(Windows.UI.Color.FromArgb(255, 66, 179, 112));
        private static readonly Microsoft.UI.Xaml.Media.SolidColorBrush DraftBrush = new(Windows.UI.Color.FromArgb(255, 242, 153, 64));
        /// <summary>
        /// A semaphore with one slot, so at most one caller holds it at a time.
        /// </summary>
        private static readonly SemaphoreSlim OneOffItemLock = new(1, 1);

        private sealed record DraftInvoiceLine(
            string Name,
            IReadOnlyDictionary<int, decimal> UnitAmounts,
            bool Personal = false,
            NLinq.JObject? SourceDocument = null);

        public sealed record MissingRequirement(
            string Code,
            string Label,
            int BuildingId,
            DateTime? BillingPeriod = null,
            int? EntranceId = null,
            int? UnitId = null);

        /// <summary>
        /// The flyout's controls and save state are locals that the Closing, Click and Closed
        /// handlers capture, so each call gets its own independent set.
        /// </summary>
        private Flyout CreateExpenseSupplierFlyout(int buildingId, ComboBox supplier)
        {
            var panel = new StackPanel { Spacing = 10, Width = 300, Margin = new Thickness(0, 0, 24, 0) };
            panel.Children.Add(DetailText(T("Нов добавувач", "New supplier"), 18));
            var type = new ComboBox { Header = T("Тип", "Type"), HorizontalAlignment = HorizontalAlignment.Stretch };
            type.Items.Add(T("Правно лице", "Company"));
            type.Items.Add(T("Физичко лице", "Individual"));
            type.SelectedIndex = 0;
            panel.Children.Add(type);
            // Each SText call adds its box to the panel at once, so the order of these calls is
            // the order of the fields on screen, and the error text and buttons land below them.
            var name = SText("Назив/име", "Name");
            var tax = SText("Даночен број", "Tax number"); 
            var address = SText("Адреса", "Address");
            var contact = SText("Контакт лице", "Contact person"); 
            var phone = SText("Телефон", "Phone");
            var email = SText("Е-пошта", "Email"); 
            var account = SText("Сметка", "Account");
            var note = SText("Забелешка", "Note");
            var error = DetailText(string.Empty, 13);
            panel.Children.Add(error);
            var actions = new StackPanel { Orientation = Orientation.Horizontal, Spacing = 8 };
            var save = new Button { Content = T("Зачувај", "Save") };
            var cancel = new Button { Content = T("Откажи", "Cancel") };
            actions.Children.Add(save); actions.Children.Add(cancel); panel.Children.Add(actions);
            var flyout = new Flyout
            {
                Content = new ScrollViewer
                {
                    Content = panel,
                    MaxHeight = 480,
                    VerticalScrollBarVisibility = ScrollBarVisibility.Auto,
                    HorizontalScrollBarVisibility = ScrollBarVisibility.Disabled,
                    HorizontalScrollMode = ScrollMode.Disabled
                }
            };
            // insertedId starts at 0 and takes the new id after a successful save, so any later
            // save from this same flyout passes that id instead of 0.
            var saving = false;
            var inserted = false;
            var insertedId = 0;
            var insertedName = string.Empty;
            var previousIds = new HashSet<int>();
            // While a save is in flight, closing is cancelled so the awaited result still has an
            // open flyout to report into.
            flyout.Closing += delegate (Microsoft.UI.Xaml.Controls.Primitives.FlyoutBase s, Microsoft.UI.Xaml.Controls.Primitives.FlyoutBaseClosingEventArgs e)
            {
                if (saving)
                {
                    e.Cancel = true;
                }
            };
            cancel.Click += delegate (object sender, RoutedEventArgs e)
            {
                flyout.Hide();
            };
            save.Click += async delegate (object sender, RoutedEventArgs e)
            {
                // Guards against a second click before the button is disabled or while the first
                // save is still awaited.
                if (saving)
                {
                    return;
                }

                saving = true;
                save.IsEnabled = false;
                error.Text = string.Empty;
                var saved = await BusyIndicatorHelper.RunAsync(this, async delegate
                {
                    // Index 1 of the type combo is the individual branch, which sends no tax
                    // number. Any other index sends the company fields.
                    int result = type.SelectedIndex == 1
                        ? await Service.SaveIndividualAsync(insertedId, name.Text, contact.Text, address.Text, phone.Text, email.Text, account.Text, note.Text)
                        : await Service.SaveCompanyAsync(insertedId, name.Text, tax.Text, address.Text, contact.Text, phone.Text, email.Text, account.Text, note.Text);
                    // A result of zero or less counts as failure. The exception is thrown inside
                    // the busy helper and stops the party list reload.
                    if (result <= 0) throw new InvalidOperationException(T("Податоците не се сочувани. Проверете назив и даночен број/име.", "The data was not saved. Check the name and tax number/name."));
                    var refreshed = await Service.BillingPartyListAsync(_period.Year, _period.Month, buildingId);
                    return new { Id = result, Parties = refreshed.Item1, Invoices = refreshed.Item2 };
                }, T("Добавувачот се зачувува", "Saving supplier"), T("Контрагентот се регистрира во системот.", "The external party is being registered."));
                // When the helper yields null, the permission check picks the message: a warning
                // banner without Billing access, otherwise a session-expired note in the flyout.
                if (saved == null)
                {
                    saving = false;
                    save.IsEnabled = true;
                    if (!(Admin() && CanAccessModule(ModuleFunctionTag.Billing)))
                    {
                        ShowBillingMessage(T("Немате дозвола за одобрен Биллинг модул.", "You do not have permission for the approved Billing module."), InfoBarSeverity.Warning);
                    }
                    else
                    {
                        error.Text = T("Активната сесија е истечена. Пријавете се повторно, па пробајте повторно.", "The active session has expired. Sign in again and try again.");
                    }
                    return;
                }

                // The refreshed list replaces the shared parties before the lookup, so the new
                // supplier is searched in current data.
                _parties = saved.Parties;
                if (_parties.Any(x => I(x, "id") == saved.Id))
                {
                    // Every waiting combobox receives the synchronized current supplier list.
                    var text = SupplierOptionText(_parties.First(x => I(x, "id") == saved.Id));
                    insertedName = text; insertedId = saved.Id; inserted = true;
                    // Records which combos got the new id, so their selection is set only after
                    // the flyout has closed.
                    var map = new Dictionary<ComboBox,int?>();
                    // Walks the panel and its ancestors, keeps combos accepted by AutoEditCombo
                    // that have an entry in _autoPartyCombos, and puts the id first in each list
                    // that lacks it.
                    foreach(var combo in panel.AncestorsAndSelf().OfType<DependencyObject>().Where(AutoEditCombo)
                        .Cast<ComboBox>().Where(x=>_autoPartyCombos.ContainsKey(x))){ if(!_autoPartyCombos[combo].Contains(saved.Id)){_autoPartyCombos[combo].Insert(0,saved.Id);map[combo]=saved.Id;} }
                    // saving must be cleared before Hide, or the Closing handler would cancel the
                    // close.
                    saving = false;
                    flyout.Hide();
                    // The id was put at position 0, so IndexOf returns 0 and the combo selects
                    // item 1. The offset of one skips the combo's first item, which has no entry
                    // in the id list.
                    foreach(var pair in map)pair.Key.SelectedIndex=pair.Value==null?-1:_autoPartyCombos[pair.Key].IndexOf(pair.Value.Value)+1;
                    ApplyPartyChanges(supplier, false);
                    // Rows are cleared and the building reselected before the expense workspace
                    // for this building is reloaded.
                    ClearRows(); SelectBuilding(buildingId); await Workspace(buildingId, null, true, "Expense");
                }
                else
                {
                    // The save worked but the new id is not in the returned list, so the flyout
                    // stays open with the button enabled again.
                    saving = false;
                    save.IsEnabled = true;
                    error.Text = T("Добавувачот е зачуван, но не е достапен во овој биро. Вчитајте ја постапката повторно.", "The supplier was saved but is not available to this office. Reload the process.");
                }
            };
            flyout.Closed += delegate (object s, object e)
            {
                // Clears the shared reference when this flyout closes, whichever way it closed.
                _autoFlyout = null;
            };
            return flyout;

            TextBox SText(string macedonian, string english)
            {
                var box = new TextBox { Header = T(macedonian, english), HorizontalAlignment = HorizontalAlignment.Stretch };
                panel.Children.Add(box);
                return box;
            }
        }
        /// <summary>
        /// Only units whose month key equals _period and whose entrance_id equals the entrance's id
        /// get a row.
        /// </summary>
        private IReadOnlyList<NLinq.JObject> InvoiceHoldersByUnit(NLinq.JObject entrance)
        {
            var date = _period.AddMonths(1).AddDays(-1);
            var rows = new List<NLinq.JObject>();
            // Every residential unit receives one row. A single responsible person is used
            // directly; without one, the row is marked as missing a holder.
            foreach (var unit in _units.Where(u => UnitMonthKey(u) == _period && I(u, "entrance_id") == I(entrance, "id")))
            {
                var unitId = I(unit, "id");
                var holders = _invoiceHolders.Where(x => I(x, "unit_id") == unitId).ToList();
                // A holder party is used only when the unit has exactly one holder record. Zero
                // holders or two or more give null.
                var persistent = holders.Count == 1
                    ? _parties.FirstOrDefault(x => I(x, "id") == I(holders[0], "party_id"))
                    : null;
                var invoices = UnitInvoices(entrance, new[] { new NLinq.JObject { ["unit_id"] = unitId } });
                var saved = invoices.FirstOrDefault();
                var draftParty = saved == null ? null : _parties.FirstOrDefault(x => I(x, "id") == I(saved, "recipient_party_id"));
                // The recipient party of the unit's first saved invoice wins over the single
                // holder. For example, a unit with one holder and a saved invoice naming another
                // party shows the invoice's party.
                var party = draftParty ?? persistent;
                // The party is deep-cloned so the row fields set below do not change the shared
                // _parties objects.
                var row = party == null ? new NLinq.JObject() : (NLinq.JObject)party.DeepClone();
                row["unit_id"] = unitId;
                var recipientName = saved == null ? string.Empty : S(saved, "recipient_name");
                // A non-empty saved recipient name replaces the name fields even when no party was
                // found.
                if (recipientName.Length > 0)
                {
                    // A saved invoice keeps its recipient name.
                    row["company_name"] = string.Empty;
                    row["name"] = recipientName;
                    row["surname"] = string.Empty;
                }
                else if (draftParty == null && persistent == null)
                {
                    row["name"] = T("Нема единствен носител", "No single invoice holder");
                    row["billing_holder_problem"] = T("Постави носител", "Set holder");
                }

                rows.Add(row);
            }

            return rows;
        }
        private void Panel_SizeChanged(object sender, SizeChangedEventArgs e){UpdatePanelWidth();}
        private void Search_TextChanged(object sender, TextChangedEventArgs e){RenderRows();}
        /// <summary>
        /// Selection changes raised while _renderingRows is set are ignored, so details are not
        /// redrawn in the middle of a row rebuild.
        /// </summary>
        private void Rows_SelectionChanged(object sender, SelectionChangedEventArgs e){ if(!_renderingRows){ RenderDetails(); } }
        private void MonthSelector_SelectionChanged(object sender, SelectionChangedEventArgs e)
        {
            // Ignores changes made while _updatingPeriod is set, items without a DateTime tag, and
            // picking the period already shown.
            if (_updatingPeriod || _monthSelector.SelectedItem is not ComboBoxItem item || item.Tag is not DateTime selected || selected == _period)
            {
                return;
            }

            _period = selected;
            // While the drop-down is open the reload waits. DropDownClosed queues it, so browsing
            // the list does not reload for each item.
            if (!_monthSelector.IsDropDownOpen)
            {
                QueueMonthReload();
            }
        }
        private void MonthSelector_DropDownClosed(object sender, object e){QueueMonthReload();}
        private async void Refresh_Click(object sender, RoutedEventArgs e){await LoadAsync();}
        private sealed record PersonalExpense(NLinq.JObject Document, int UnitId, string Name, decimal Amount);
        /// <summary>
        /// The name column takes the remaining width, and the two value columns are fixed at 200
        /// and 170 pixels and right-aligned.
        /// </summary>
        private Grid SummaryRow(string name, string total, string perInvoice, bool header = false)
        {
            var row = new Grid { ColumnSpacing = 12 };
            row.ColumnDefinitions.Add(new ColumnDefinition { Width = new GridLength(1, GridUnitType.Star) });
            row.ColumnDefinitions.Add(new ColumnDefinition { Width = new GridLength(200) });
            row.ColumnDefinitions.Add(new ColumnDefinition { Width = new GridLength(170) });
            var values = new[] { name, total, perInvoice };
            for (var i = 0; i < values.Length; i++)
            {
                var label = DetailText(values[i], 14);
                label.VerticalAlignment = VerticalAlignment.Center;
                if (i > 0)
                {
                    label.TextAlignment = TextAlignment.Right;
                }

                if (header)
                {
                    label.FontWeight = FontWeights.SemiBold;
                }

                // Only header value cells wrap, so long headers fit the fixed-width columns.
                if (header && i > 0)
                {
                    label.TextWrapping = TextWrapping.Wrap;
                }

                Grid.SetColumn(label, i);
                row.Children.Add(label);
            }

            return row;
        }
    }
}
