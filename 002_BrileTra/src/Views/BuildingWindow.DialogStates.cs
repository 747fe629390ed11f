/*
 * Holds the handler state behind several building-window dialogs: an expense-mapping dialog that
 * previews per-unit splits and validates before saving, a member picker, an item entry form and an
 * invoice draft dialog. Each state class keeps references to its controls and reacts to their
 * events. Flags such as supplierRequested, acceptedByDoubleClick and submittedWithEnter are set
 * before Hide is called, so they record how a dialog was closed. The invoice draft state keeps
 * each draft item's document choice, amount and map price in step, then recomputes the grand
 * total.
 */
using System.Globalization;
using BrileTra.Infrastructure;
using BrileTra.Models;
using BrileTra.Services;
using Microsoft.UI.Xaml;
using Microsoft.UI.Xaml.Controls;
using Microsoft.UI.Xaml.Input;
using Newtonsoft.Json.Linq;
using Windows.System;

namespace BrileTra.Views;

public sealed partial class BuildingWindow
{
   private sealed partial class ExpenseMapDialogState
   {
      /// <summary>
      /// Rebuilds the map from the current inputs and counts the units in scope. With no entrance,
      /// every unit counts; otherwise only units of that entrance count. The split text appears
      /// only for per_unit allocation with no required document, e.g. 1000.00 ÷ 8 = 125.00.
      /// </summary>
      internal void UpdatePreview()
      {
         HousingExpenseMap current = createMap();
         // Written as !(Entrance_ID > 0) so that an entrance of zero or below means the whole
         // building.
         int count = units.Count(unit => !(current.Entrance_ID > 0) || unit.EntranceId == current.Entrance_ID);
         // The count <= 0 test also keeps the division from running with a zero divisor.
         string perUnit = requiresDocument || current.Allocation_Method != "per_unit" || count <= 0
            ? string.Empty
            : $"{current.Price:N2} ÷ {count} = {current.Price / count:N2} {window.T("по дел (разлика до 0,01 за заокружување).", "per unit (up to 0.01 rounding difference).")}";
         previewText.Text = string.Concat($"{window.T("Активни посебни делови", "Active special units")}: {count}. ", perUnit);
      }

      internal void OnScopeSelectionChanged(object sender, SelectionChangedEventArgs args) => UpdatePreview();

      internal void OnAllocationSelectionChanged(object sender, SelectionChangedEventArgs args) => UpdatePreview();

      internal void OnPriceValueChanged(NumberBox sender, NumberBoxValueChangedEventArgs args) => UpdatePreview();

      /// <summary>
      /// Checking the special box forces allocation option 1 and locks it. Unchecking only unlocks
      /// the box and leaves the forced choice selected.
      /// </summary>
      internal void OnSpecialChecked(object sender, RoutedEventArgs args)
      {
         allocationBox.SelectedIndex = 1;
         allocationBox.IsEnabled = false;
      }

      internal void OnSpecialUnchecked(object sender, RoutedEventArgs args)
      {
         allocationBox.IsEnabled = true;
      }

      /// <summary>
      /// The focus move is queued on the dispatcher, so it runs after the current handler returns.
      /// This includes a cancelled primary-button click.
      /// </summary>
      internal void ShowFieldError(Control field, string message)
      {
         errorText.Text = message;
         window.DispatcherQueue.TryEnqueue(() =>
         {
            field.Focus(FocusState.Programmatic);
            field.StartBringIntoView(new BringIntoViewOptions { AnimationDesired = true, VerticalAlignmentRatio = 0.5 });
         });
      }

      /// <summary>
      /// The flag is set before Hide so that it is already readable once the dialog has closed.
      /// </summary>
      internal void OnSupplierClicked(object sender, RoutedEventArgs args)
      {
         supplierRequested = true;
         dialog.Hide();
      }

      /// <summary>
      /// returningFromSupplier is a one-shot flag. It is cleared here, so only the reopening right
      /// after the supplier picker moves focus back to the supplier button.
      /// </summary>
      internal void OnDialogOpened(ContentDialog sender, ContentDialogOpenedEventArgs args)
      {
         if (!returningFromSupplier)
            return;
         returningFromSupplier = false;
         supplierButton.Focus(FocusState.Programmatic);
         supplierButton.StartBringIntoView(new BringIntoViewOptions { VerticalAlignmentRatio = 0.5 });
      }

      /// <summary>
      /// Disables the dialog, hides the owner window and opens the picker with its own
      /// LocalizationService in the current language. It then waits on a TaskCompletionSource that
      /// the picker's Closed event completes.
      /// </summary>
      internal async Task PickSupplierAsync()
      {
         Window owner = window.PresentationParent ?? window;
         dialog.IsEnabled = false;
         try
         {
            try
            {
               LocalizationService localization = new();
               localization.SetLanguage(window._localization.CurrentLanguage);
               BuildingSupplierPickerWindow picker = new(localization, window._gateway, window._connection, window._building, selectedSupplierId);
               TaskCompletionSource<bool> closed = new();
               // TrySetResult ignores a second completion, so a repeated Closed event cannot
               // throw.
               picker.Closed += (_, _) => closed.TrySetResult(true);
               owner.AppWindow.Hide();
               picker.Activate();
               await closed.Task;
               if (picker.SelectionCommitted)
               {
                  // The active supplier list is reloaded before the new id is stored.
                  // OnPrimaryButtonClick rejects any selected id that is not in suppliers.
                  IReadOnlyList<JObject> rows = await window._gateway.ReadRowsAsync(window._connection, "managed_object_suppliers", $"object_id={window._building.ID} and status='active'", "name,id", "");
                  suppliers = rows.ToList();
                  selectedSupplierId = picker.SelectedSupplierId;
                  updateSupplierButton();
               }
            }
            catch (Exception exception)
            {
               // Errors stay inside the dialog and are shown at the supplier button instead of
               // leaving the method.
               ShowFieldError(supplierButton, exception.Message);
            }
         }
         finally
         {
            // Runs on success and on failure. The owner window is shown and activated again only
            // while the building window is still open.
            dialog.IsEnabled = true;
            if (!window._isClosed)
            {
               owner.AppWindow.Show();
               owner.Activate();
               supplierButton.Focus(FocusState.Programmatic);
            }
         }
      }

      /// <summary>
      /// Checks run in a fixed order: price, entrance, duplicate scope, allocation, supplier. field
      /// is moved forward before each group, so any InvalidOperationException focuses the control
      /// being checked. An error thrown by createMap therefore lands on priceBox.
      /// </summary>
      internal void OnPrimaryButtonClick(ContentDialog sender, ContentDialogButtonClickEventArgs args)
      {
         Control field = priceBox;
         try
         {
            HousingExpenseMap current = createMap();
            if (!double.IsFinite(priceBox.Value) || priceBox.Value < 0d)
               throw new InvalidOperationException(window.T("Внесете валиден трошок.", "Enter a valid expense."));
            field = scopeBox;
            if (current.Entrance_ID > 0 && !entrances.Any(row => Integer(row, "id") == current.Entrance_ID))
               throw new InvalidOperationException(window.T("Изберете активен влез.", "Select an active entrance."));
            // Another map of the same item conflicts when either map covers the whole building, or
            // when both name the same entrance. Example: an existing whole-building map blocks a
            // new entrance 2 map, but maps for entrances 1 and 2 can coexist. The id comparison
            // leaves out the map being edited.
            if (window._itemMaps.Any(row => Integer(row, "id") != Integer(map, "id")
                  && Integer(row, "item_id") == current.Item_ID
                  && (Integer(row, "entrance_id") == 0 || !(current.Entrance_ID > 0) || Integer(row, "entrance_id") == current.Entrance_ID)))
               throw new InvalidOperationException(window.T("Ставката веќе постои за овој опфат. Изменете ја постојната ставка.", "This item already covers this scope. Edit the existing item."));
            // Calculate may throw ExpenseAllocationException. It is caught below as an
            // InvalidOperationException, and its Field picks the control to focus.
            HousingExpenseAllocation.Calculate(current, units, window.T);
            field = supplierButton;
            if (selectedSupplierId > 0 && !suppliers.Any(row => Integer(row, "id") == selectedSupplierId))
               throw new InvalidOperationException(window.T("Изберете активен клиент.", "Select an active client."));
            errorText.Text = string.Empty;
         }
         catch (InvalidOperationException exception)
         {
            // Cancel keeps the dialog open so the user can correct the field.
            args.Cancel = true;
            if (exception is ExpenseAllocationException allocationException)
            {
               // When allocationBox is locked by the special box, a Method error focuses
               // specialBox instead.
               field = allocationException.Field switch
               {
                  ExpenseAllocationField.Agreement => decisionBox,
                  ExpenseAllocationField.Category => fundKindBox,
                  ExpenseAllocationField.Amount => priceBox,
                  ExpenseAllocationField.Method => allocationBox.IsEnabled ? allocationBox : (Control)specialBox,
                  _ => scopeBox
               };
            }
            ShowFieldError(field, exception.Message);
         }
      }
   }

   /// <summary>
   /// The primary button is enabled only while a row is selected. A double-tap on a selected row
   /// accepts it and closes the dialog.
   /// </summary>
   private sealed class MemberAttachState
   {
      public ContentDialog dialog = null!;
      public ListView list = null!;
      public bool acceptedByDoubleClick;
      public ISet<int> mappedIds = null!;

      internal void OnSelectionChanged(object sender, SelectionChangedEventArgs args)
      {
         dialog.IsPrimaryButtonEnabled = list.SelectedIndex >= 0;
      }

      internal void OnDoubleTapped(object sender, DoubleTappedRoutedEventArgs args)
      {
         if (list.SelectedIndex < 0)
            return;
         acceptedByDoubleClick = true;
         dialog.Hide();
      }

      /// <summary>
      /// A row can be chosen only if it is not archived and its id is not already in mappedIds.
      /// </summary>
      internal bool IsSelectable(JObject item) =>
         !Boolean(item, "archived") && !mappedIds.Contains(Integer(item, "id"));
   }

   /// <summary>
   /// Enter moves focus from name to price to tax to documentation. Enter in the documentation box
   /// submits the dialog.
   /// </summary>
   private sealed class ItemEntryState
   {
      public ContentDialog dialog = null!;
      public TextBox nameBox = null!;
      public NumberBox priceBox = null!;
      public NumberBox taxBox = null!;
      public ComboBox documentationBox = null!;
      public bool submittedWithEnter;

      internal void OnNameTextChanged(object sender, TextChangedEventArgs args)
      {
         dialog.IsPrimaryButtonEnabled = !string.IsNullOrWhiteSpace(nameBox.Text);
      }

      internal void OnNameKeyDown(object sender, KeyRoutedEventArgs args)
      {
         if (args.Key != VirtualKey.Enter)
            return;
         args.Handled = true;
         priceBox.Focus(FocusState.Programmatic);
      }

      internal void OnPriceKeyDown(object sender, KeyRoutedEventArgs args)
      {
         if (args.Key != VirtualKey.Enter)
            return;
         args.Handled = true;
         taxBox.Focus(FocusState.Programmatic);
      }

      internal void OnTaxKeyDown(object sender, KeyRoutedEventArgs args)
      {
         if (args.Key != VirtualKey.Enter)
            return;
         args.Handled = true;
         documentationBox.Focus(FocusState.Programmatic);
      }

      internal void OnDocumentationKeyDown(object sender, KeyRoutedEventArgs args)
      {
         // Enter submits only with a non-blank name, the same rule that enables the primary
         // button.
         if (args.Key != VirtualKey.Enter || string.IsNullOrWhiteSpace(nameBox.Text))
            return;
         args.Handled = true;
         submittedWithEnter = true;
         dialog.Hide();
      }

      internal void OnDialogOpened(ContentDialog sender, ContentDialogOpenedEventArgs args)
      {
         // Selecting all the text lets typing replace any prefilled name.
         nameBox.Focus(FocusState.Programmatic);
         nameBox.SelectAll();
      }
   }

   private sealed partial class InvoiceDraftDialogState
   {
      /// <summary>
      /// Null means preview rows for every recipient count toward the total.
      /// </summary>
      public int? targetResidentId;
      public IReadOnlyList<JObject> entranceRows = null!;
      public TextBlock draftErrorText = null!;
      public Dictionary<InvoiceDraftItem, (ComboBox Documents, NumberBox Amount, TextBlock Status)> documentEditors = null!;
      public NumberBox year = null!;
      public NumberBox month = null!;
      public Dictionary<int, JObject> documentSuppliers = null!;
      /// <summary>
      /// Set while RefreshDocumentChoices rebuilds a combo box, and cleared in finally even if
      /// rebuilding throws.
      /// </summary>
      public bool updatingDocuments;
      public IReadOnlyList<JObject> monthlyDocuments = null!;
      public List<InvoiceDraftItem> draftItems = null!;
      public List<ExpenseAllocationUnit> allocationUnits = null!;
      public HashSet<int> selectedUnitIds = null!;
      public IReadOnlyList<RootGateway.InvoiceAllocationPreview> allocationPreview = null!;
      public TextBlock totalText = null!;
      public StackPanel rowsPanel = null!;
      public bool temporaryRequested;
      public ContentDialog dialog = null!;
      public BuildingWindow window = null!;

      internal bool MatchesTargetResident(RootGateway.InvoiceAllocationPreview row) =>
         !targetResidentId.HasValue || row.RecipientId == targetResidentId.Value;

      /// <summary>
      /// Zero or below means the whole building. Otherwise the label uses the code of the matching
      /// entrance row.
      /// </summary>
      internal string ScopeLabel(HousingExpenseMap map)
      {
         if (!(map.Entrance_ID > 0))
            return window.T("Цела зграда", "Whole building");
         return string.Concat(window.T("Влез ", "Entrance "),
            Text(entranceRows.FirstOrDefault(row => Integer(row, "id") == map.Entrance_ID), "code"));
      }

      /// <summary>
      /// First resets the item: the document id and error are cleared, and the total drops to zero
      /// for documented items or back to DefaultTotal for others. If a document is chosen, Apply
      /// binds it to the map for the year and month, and the map price becomes the total (null
      /// gives zero). A rejected document leaves its message in DocumentError.
      /// </summary>
      internal void ApplySelectedDocument(InvoiceDraftItem item)
      {
         draftErrorText.Text = string.Empty;
         (ComboBox Documents, NumberBox Amount, TextBlock Status) editor = documentEditors[item];
         item.Map.ExpenseDocumentId = null;
         item.DocumentError = null;
         item.Total = item.IsDocumented ? decimal.Zero : item.DefaultTotal;
         editor.Status.Text = item.IsDocumented
            ? window.T("Изберете расходен документ за месецот. Внесувањето е во „Расходни документи“.", "Select the month's expense document. Enter documents in Expense documents.")
            : window.T("Без документ: износот може да се внесе за оваа пресметка.", "Without a document: enter the amount for this statement.");
         JObject? document = (editor.Documents.SelectedItem as ComboBoxItem)?.Tag as JObject;
         if (document is not null)
         {
            try
            {
               HousingExpenseDocuments.Apply(item.Map, document, (int)year.Value, (int)month.Value, window.T);
               item.Total = item.Map.Price.GetValueOrDefault();
               documentSuppliers.TryGetValue(Integer(document, "supplier_id"), out JObject? supplier);
               editor.Status.Text = $"{window.T("Добавувач", "Supplier")}: {Text(supplier, "name")} · {window.T("Износ од документот", "Document amount")}: {item.Total:N2} MKD";
            }
            catch (InvalidOperationException exception)
            {
               item.DocumentError = exception.Message;
               editor.Status.Text = exception.Message;
            }
         }
         // The amount can be typed only when no document is chosen and the item does not require
         // one.
         editor.Amount.IsEnabled = document is null && !item.IsDocumented;
         editor.Amount.Value = (double)item.Total;
         RefreshTotal();
      }

      /// <summary>
      /// Keeps the previous document id, then rebuilds the choices. The "No document" entry is
      /// added only for items that do not require a document. Candidates are listed only when year
      /// is 2020–2100 and month is 1–12.
      /// </summary>
      internal void RefreshDocumentChoices(InvoiceDraftItem item)
      {
         (ComboBox Documents, NumberBox Amount, TextBlock Status) editor = documentEditors[item];
         int? previousId = item.Map.ExpenseDocumentId;
         updatingDocuments = true;
         try
         {
            editor.Documents.Items.Clear();
            if (!item.IsDocumented)
               editor.Documents.Items.Add(new ComboBoxItem { Content = window.T("Без документ", "No document") });
            if (double.IsFinite(year.Value) && double.IsFinite(month.Value)
                && year.Value >= 2020d && year.Value <= 2100d && month.Value >= 1d && month.Value <= 12d)
            {
               foreach (JObject document in HousingExpenseDocuments.Candidates(item.Map, monthlyDocuments, (int)year.Value, (int)month.Value))
               {
                  documentSuppliers.TryGetValue(Integer(document, "supplier_id"), out JObject? supplier);
                  editor.Documents.Items.Add(new ComboBoxItem
                  {
                     Tag = document,
                     Content = $"{Text(document, "document_number")} · {document.Value<DateTime?>("document_date"):dd.MM.yyyy} · {BuildingWindow.Decimal(document, "total_amount"):N2} {Text(document, "currency")} · {Text(supplier, "name")}"
                  });
               }
            }
            ComboBoxItem? selected = editor.Documents.Items.Cast<ComboBoxItem>()
               .FirstOrDefault(choice => choice.Tag is JObject tagged && Integer(tagged, "id") == previousId);
            editor.Documents.SelectedItem = selected;
            // With no previous match, an undocumented item falls back to its first entry, "No
            // document". A documented item gets its sole candidate picked automatically, but with
            // two or more candidates nothing is selected.
            if (selected is null && (!item.IsDocumented || editor.Documents.Items.Count == 1))
               editor.Documents.SelectedIndex = editor.Documents.Items.Count > 0 ? 0 : -1;
         }
         finally
         {
            updatingDocuments = false;
         }
         // Called after the flag is cleared, so the final choice is applied once.
         ApplySelectedDocument(item);
      }

      /// <summary>
      /// Copies each item's Total into its map Price, then adds the reserve amounts of the matching
      /// preview rows. Example: items 1200 + 300 and reserves 50 + 25 give 1,575.00.
      /// </summary>
      internal void RefreshTotal()
      {
         try
         {
            foreach (InvoiceDraftItem item in draftItems)
               item.Map.Price = item.Total;
            decimal itemsTotal = draftItems.Sum(item => item.Total);
            decimal previewTotal = allocationPreview.Where(MatchesTargetResident).Sum(row => row.ReserveAmount);
            totalText.Text = string.Concat(window.T("Вкупно за креирање", "Total to create"), ": ",
               (itemsTotal + previewTotal).ToString("N2", CultureInfo.CurrentCulture));
         }
         catch (InvalidOperationException exception)
         {
            // A failure in the sum shows its message in place of the total.
            totalText.Text = exception.Message;
         }
      }
   }
}
