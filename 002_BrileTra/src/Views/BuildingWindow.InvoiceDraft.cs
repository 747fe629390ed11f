/*
 * Builds, fills and checks the rows of the invoice draft dialog, and runs a separate dialog that
 * records a fund payout. The nested dialog state holds the draft items, the selected unit ids and
 * a per-item set of editors. AddDraftRow builds one card per draft item, writes edits in its
 * number boxes back to the item, and stores its document ComboBox, total box and info text in
 * documentEditors for later lookup. Changing the month or year clears every item's chosen expense
 * document and reloads its choices. ValidateDraft takes the arguments of a ContentDialog button
 * click, cancels it on the first bad field and moves focus there. ShowFundPayoutDialogAsync
 * gathers a dated payout, saves it through the gateway and reloads the fund data.
 */
using System;
using System.Collections.Generic;
using Microsoft.UI.Xaml;
using Microsoft.UI.Xaml.Controls;
using Microsoft.UI.Xaml.Controls.Primitives;
using Microsoft.UI.Xaml.Media;
using Microsoft.UI.Xaml.Navigation;
using Microsoft.UI.Xaml.Media.Imaging;
using Microsoft.UI.Windowing;
using Microsoft.UI.Dispatching;
using Windows.UI;
using Microsoft.UI.Xaml.Media.Animation;
using BrileTra.Infrastructure;
using BrileTra.Services;
using BrileTra.Models;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using System.Linq;
using System.Threading.Tasks;
using System.Globalization;
using System.Data;
using Calendar = System.Globalization.Calendar;
using Windows.Foundation.Metadata;

namespace BrileTra.Views
{
    public sealed partial class BuildingWindow : Window
    {
        private sealed partial class InvoiceDraftDialogState
        {
            /// <summary>
            /// Sums only the selected units' shares of this item: the rows from
            /// HousingExpenseAllocation.Calculate are filtered by their unit-id key. For example,
            /// rows for units 1, 2 and 3 with amounts 10, 20 and 30, with units 1 and 3 selected,
            /// give 40. If no unit is selected, the result is 0.
            /// </summary>
            internal decimal SelectedAllocationTotal(InvoiceDraftItem item)
            {
                return HousingExpenseAllocation.Calculate(item.Map, allocationUnits, window.T)
                    .Where(IsSelectedAllocation)
                    .Sum(row => row.Value.Amount);
            }

            /// <summary>
            /// Filter used by SelectedAllocationTotal; the row key is matched against
            /// selectedUnitIds.
            /// </summary>
            internal bool IsSelectedAllocation(KeyValuePair<int, ExpenseAllocationAmount> row)
            {
                return selectedUnitIds.Contains(row.Key);
            }

            /// <summary>
            /// Same membership test as IsSelectedPreviewRow, applied to preview rows through their
            /// unit id.
            /// </summary>
            internal bool IsSelectedPreview(RootGateway.InvoiceAllocationPreview row)
            {
                return selectedUnitIds.Contains(row.Unit.Id);
            }

            /// <summary>
            /// The first grid row holds the name, the method and scope text, the total and tax
            /// boxes and the documented flag in columns 0 to 4. The second row holds the document
            /// picker, spanning all five columns.
            /// </summary>
            internal void AddDraftRow(InvoiceDraftItem item)
            {
                Grid grid = NewInvoiceDraftGrid();
                grid.RowDefinitions.Add(new RowDefinition { Height = GridLength.Auto });
                grid.RowDefinitions.Add(new RowDefinition { Height = GridLength.Auto });
                grid.Padding = new Thickness(12, 10, 12, 10);
                window.AddCell(grid, item.Name, 0, false, null, TextAlignment.Left);

                // Any method value other than the two listed, null included, is shown with the "by
                // share" label.
                string method = item.Map.Allocation_Method switch
                {
                    "area_m2" => window.T("по м²", "by m²"),
                    "per_unit" => window.T("еднакво по дел", "equal per unit"),
                    _ => window.T("по удел", "by share")
                };

                TextBlock methodText = new TextBlock
                {
                    Text = method + "\n" + ScopeLabel(item.Map),
                    TextWrapping = TextWrapping.Wrap,
                    VerticalAlignment = VerticalAlignment.Center
                };
                NumberBox totalBox = DraftNumberBox(item.Total);
                NumberBox taxBox = DraftNumberBox(item.Tax);

                Grid.SetColumn(methodText, 1);
                Grid.SetColumn(totalBox, 2);
                Grid.SetColumn(taxBox, 3);
                grid.Children.Add(methodText);
                grid.Children.Add(totalBox);
                grid.Children.Add(taxBox);
                window.AddCell(grid, item.IsDocumented ? window.T("Потребен", "Required") : window.T("Не", "No"), 4, false, null, TextAlignment.Left);

                ComboBox documentBox = new ComboBox
                {
                    Header = window.T("Расходен документ за месецот", "Monthly expense document"),
                    PlaceholderText = window.T("Избери документ…", "Select document…"),
                    HorizontalAlignment = HorizontalAlignment.Stretch
                };
                TextBlock documentInfo = new TextBlock
                {
                    FontSize = 12,
                    Opacity = 0.8,
                    TextWrapping = TextWrapping.Wrap
                };
                StackPanel documentPanel = new StackPanel
                {
                    Spacing = 5,
                    Margin = new Thickness(0, 10, 0, 0)
                };
                documentPanel.Children.Add(documentBox);
                documentPanel.Children.Add(documentInfo);
                Grid.SetRow(documentPanel, 1);
                Grid.SetColumnSpan(documentPanel, 5);
                grid.Children.Add(documentPanel);

                // Keyed by the item, so ValidateDraft can reach this row's total box and document
                // ComboBox when it reports and focuses an error.
                documentEditors[item] = (documentBox, totalBox, documentInfo);

                documentBox.SelectionChanged += (_, _) =>
                {
                    // updatingDocuments suppresses the handler while the ComboBox is being filled
                    // in code, so only a user's choice reaches ApplySelectedDocument.
                    if (!updatingDocuments)
                        ApplySelectedDocument(item);
                };
                totalBox.ValueChanged += (_, args) =>
                {
                    // A cleared NumberBox reports NaN, and casting NaN to decimal throws, so an
                    // empty box is stored as 0.
                    item.Total = double.IsNaN(args.NewValue) ? 0m : (decimal)args.NewValue;
                    // Only a change to the total calls RefreshTotal; a tax change just updates the
                    // item.
                    RefreshTotal();
                };
                taxBox.ValueChanged += (_, args) =>
                {
                    // Same NaN-to-zero rule as the total box.
                    item.Tax = double.IsNaN(args.NewValue) ? 0m : (decimal)args.NewValue;
                };

                // Rows are appended, so they appear in the order AddDraftRow is called.
                rowsPanel.Children.Add(new Border
                {
                    Background = ThemePalette.Brush(window.WindowRoot, "VelriMexSurfaceRaisedBrush"),
                    BorderBrush = ThemePalette.Brush(window.WindowRoot, "VelriMexBorderBrush"),
                    BorderThickness = new Thickness(1),
                    CornerRadius = new CornerRadius(8),
                    Child = grid
                });
                // RefreshDocumentChoices runs after the row is in the panel, so the document
                // editors registered above are already in place.
                RefreshDocumentChoices(item);
            }

            internal void ResetDocumentSelections()
            {
                // A changed month or year makes every chosen monthly document invalid, so every
                // selection is cleared and each row is refreshed through RefreshDocumentChoices.
                foreach (InvoiceDraftItem draft in draftItems)
                {
                    draft.Map.ExpenseDocumentId = null;
                    RefreshDocumentChoices(draft);
                }
            }

            /// <summary>
            /// Month and year changes share one reset path, so either change drops all document
            /// choices.
            /// </summary>
            internal void OnMonthValueChanged(NumberBox sender, NumberBoxValueChangedEventArgs args)
            {
                ResetDocumentSelections();
            }

            internal void OnYearValueChanged(NumberBox sender, NumberBoxValueChangedEventArgs args)
            {
                ResetDocumentSelections();
            }

            internal bool IsSelectedPreviewRow(RootGateway.InvoiceAllocationPreview row)
            {
                return selectedUnitIds.Contains(row.Unit.Id);
            }

            /// <summary>
            /// Checks run in a fixed order: month, then year, then each draft in list order. The
            /// first failure stops the checks, so only one error message is shown at a time.
            /// </summary>
            internal void ValidateDraft(ContentDialog sender, ContentDialogButtonClickEventArgs args)
            {
                Control problemField = null;
                string error = null;

                // The month must be a whole number from 1 to 12. An empty box gives NaN and fails
                // IsFinite. A value such as 3.5 fails the Truncate comparison.
                if (!double.IsFinite(month.Value) || month.Value < 1 || month.Value > 12 || month.Value != Math.Truncate(month.Value))
                {
                    problemField = month;
                    error = window.T("Внесете месец од 1 до 12.", "Enter a month from 1 to 12.");
                }
                else if (!double.IsFinite(year.Value) || year.Value < 2020 || year.Value > 2100 || year.Value != Math.Truncate(year.Value))
                {
                    problemField = year;
                    error = window.T("Внесете валидна година.", "Enter a valid year.");
                }
                else
                {
                    // Collects document ids already claimed by earlier drafts. HashSet.Add returns
                    // false for an id that is already present, which marks a duplicate.
                    HashSet<int> usedDocuments = new HashSet<int>();
                    foreach (InvoiceDraftItem draft in draftItems)
                    {
                        // Amount is the total NumberBox for this draft; a NaN, infinite or negative
                        // total is reported before any document rule for that line.
                        if (!double.IsFinite(documentEditors[draft].Amount.Value) || documentEditors[draft].Amount.Value < 0)
                        {
                            problemField = documentEditors[draft].Amount;
                            error = window.T("Внесете валиден износ.", "Enter a valid amount.");
                            break;
                        }

                        // For a draft, the item's own DocumentError comes first. After that comes
                        // a required document that is missing, and then a document already used by
                        // an earlier draft.
                        error = draft.DocumentError;
                        if (error == null && draft.IsDocumented && !draft.Map.ExpenseDocumentId.HasValue)
                            error = window.T("Изберете месечен расходен документ за: ", "Select the monthly expense document for: ") + draft.Name;

                        // For example, if drafts A and B both pick document 7, A adds 7 and B's
                        // Add returns false, so B is the draft reported.
                        if (error == null && draft.Map.ExpenseDocumentId is int documentId && !usedDocuments.Add(documentId))
                            error = window.T("Истиот документ е избран на повеќе ставки. Неговиот цел износ може да се распредели само еднаш во пресметката.", "The same document is selected for multiple items. Its full amount can only be allocated once in the statement.");

                        // Every document-related error focuses that draft's ComboBox, not its
                        // amount box.
                        if (error != null)
                        {
                            problemField = documentEditors[draft].Documents;
                            break;
                        }
                    }
                }

                // Cancel keeps the dialog open. Focusing and scrolling are queued on the
                // dispatcher so they run after the click handling has finished.
                if (problemField != null)
                {
                    args.Cancel = true;
                    draftErrorText.Text = error;
                    window.DispatcherQueue.TryEnqueue(() =>
                    {
                        problemField.Focus(FocusState.Programmatic);
                        problemField.StartBringIntoView(new BringIntoViewOptions
                        {
                            AnimationDesired = true,
                            VerticalAlignmentRatio = 0.5
                        });
                    });
                }
            }

            /// <summary>
            /// Sets temporaryRequested before hiding, so code that runs after the dialog closes can
            /// see the flag.
            /// </summary>
            internal void OnTemporaryClick(object sender, RoutedEventArgs args)
            {
                temporaryRequested = true;
                dialog.Hide();
            }
        }

        /// <summary>
        /// The save button is enabled only when there is a date, a non-blank purpose, and an amount
        /// that is finite and greater than zero. The document and note fields may stay empty.
        /// </summary>
        private async Task ShowFundPayoutDialogAsync()
        {
            CalendarDatePicker datePicker = new CalendarDatePicker
            {
                Header = T("Датум", "Date"),
                Date = DateTimeOffset.Now,
                MinWidth = 390,
                HorizontalAlignment = HorizontalAlignment.Stretch
            };
            TextBox documentBox = new TextBox { Header = T("Документ", "Document"), MinWidth = 390 };
            TextBox purposeBox = new TextBox { Header = T("Намена", "Purpose"), MinWidth = 390 };
            NumberBox amountBox = new NumberBox
            {
                Header = T("Износ", "Amount"),
                Value = 0,
                Minimum = 0,
                Maximum = 1e16,
                SmallChange = 1,
                SpinButtonPlacementMode = NumberBoxSpinButtonPlacementMode.Compact,
                MinWidth = 390
            };
            TextBox noteBox = new TextBox
            {
                Header = T("Забелешка", "Note"),
                MinWidth = 390,
                AcceptsReturn = true,
                TextWrapping = TextWrapping.Wrap,
                MinHeight = 76
            };

            StackPanel panel = new StackPanel { Spacing = 10 };
            panel.Children.Add(datePicker);
            panel.Children.Add(documentBox);
            panel.Children.Add(purposeBox);
            panel.Children.Add(amountBox);
            panel.Children.Add(noteBox);

            ContentDialog dialog = new ContentDialog
            {
                XamlRoot = WindowRoot.XamlRoot,
                Title = T("Ново раздолжување на фонд", "New fund payout"),
                Content = new ScrollViewer { MaxHeight = 570, Content = panel },
                PrimaryButtonText = T("Зачувај", "Save"),
                CloseButtonText = T("Откажи", "Cancel"),
                DefaultButton = ContentDialogButton.Primary,
                IsPrimaryButtonEnabled = false
            };

            // Called on every date, purpose or amount change, so the button state always matches
            // the current inputs.
            void UpdatePrimaryButton()
            {
                dialog.IsPrimaryButtonEnabled = datePicker.Date.HasValue
                    && !string.IsNullOrWhiteSpace(purposeBox.Text)
                    && !double.IsNaN(amountBox.Value)
                    && !double.IsInfinity(amountBox.Value)
                    && amountBox.Value > 0;
            }

            datePicker.DateChanged += (_, _) => UpdatePrimaryButton();
            purposeBox.TextChanged += (_, _) => UpdatePrimaryButton();
            amountBox.ValueChanged += (_, _) => UpdatePrimaryButton();
            // The button starts disabled. Evaluating it on open sets it correctly from the initial
            // values, and the document box receives focus first.
            dialog.Opened += (_, _) =>
            {
                documentBox.Focus(FocusState.Programmatic);
                UpdatePrimaryButton();
            };

            // The same conditions are checked again after the dialog closes, and the chosen date
            // is bound to date. A non-Save result or any invalid value returns without saving
            // anything.
            if (await dialog.ShowAsync() != ContentDialogResult.Primary
                || datePicker.Date is not DateTimeOffset date
                || double.IsNaN(amountBox.Value)
                || double.IsInfinity(amountBox.Value)
                || amountBox.Value <= 0)
                return;

            // Text fields are trimmed, the date is reduced to its day, and the amount is converted
            // to decimal before the call.
            await _gateway.AddFundPayoutAsync(
                _connection,
                _building.ID,
                date.DateTime.Date,
                documentBox.Text.Trim(),
                purposeBox.Text.Trim(),
                (decimal)amountBox.Value,
                noteBox.Text.Trim(),
                _user.ID,
                BuildDisplayName(_user));
            // Fund data is reloaded only after a successful save, so the new payout appears.
            await LoadFundAsync();
        }
    }
}
