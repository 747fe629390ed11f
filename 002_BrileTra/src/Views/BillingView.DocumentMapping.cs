using Microsoft.UI.Xaml;
using Microsoft.UI.Xaml.Automation;
using Microsoft.UI.Xaml.Controls;
using Microsoft.UI.Xaml.Media;
using Microsoft.UI.Xaml.Navigation;
using Newtonsoft.Json.Linq;
using Newtonsoft.Json;
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using System.Text.Json;

namespace BrileTra.Views;

public sealed partial class BillingView : UserControl
{
    #region Document history

    /// <summary>
    /// Nothing is sent if the dialog is cancelled or dismissed; on confirmation the document is
    /// saved back with status archived rather than being removed.
    /// </summary>
    private async System.Threading.Tasks.Task DeleteDocumentAsync(JObject entrance, int id)
    {
        var document = await ReadOneOffDocumentAsync(entrance, id);
        // Close is the default button, so pressing Enter cancels the deletion.
        var dialog = new ContentDialog
        {
            XamlRoot = this.XamlRoot,
            Title = T("Бришење трошок", "Delete expense"),
            Content = T("Да се избрише целиот расходен документ?", "Delete the entire expense document?")
                      + $"\n{S(document, "document_number")} • {S(document, "description")}\n"
                      + T("Ќе биде отстранет од листите, а историјата ќе се зачува. Ако има распределби за други влезови или месеци, и тие ќе бидат отстранети.", "It will be removed from the lists, with history retained. Allocations for other entrances or months will also be removed."),
            PrimaryButtonText = T("Избриши", "Delete"),
            CloseButtonText = T("Откажи", "Cancel"),
            DefaultButton = ContentDialogButton.Close
        };
        if (await dialog.ShowAsync() != ContentDialogResult.Primary) return;

        // The save request carries the document as ExpenseDocumentForSave builds it, with only the
        // status changed afterwards.
        var archived = ExpenseDocumentForSave(document);
        archived["status"] = "archived";
        await _gateway.HousingAsync(_connection, "save_document", I(entrance, "object_id"), new JObject
        {
            ["document"] = archived
        });
        // Reloads so the view shows the state after the save.
        await LoadAsync();
    }
    #endregion

    #region Map a month plan to a standard bill
    /// <summary>
    /// documentId carries the selection from one pass of the loop to the next, so a reopened picker
    /// points at the document chosen or created in the previous pass.
    /// </summary>
    private async System.Threading.Tasks.Task MapStandardDocumentAsync(JObject entrance, JObject map)
    {
        int? documentId = null;
        while (true)
        {
            // The field is read again on every pass, so a pass after LoadAsync works from whatever
            // list it holds then.
            IReadOnlyList<JObject> documents = _expenseDocuments;
            var candidates = documents
                .Where(document => {
                    // A candidate must be a one-off document, must not have status
                    // represents_standard_document, and must have a positive total.
                    if (I(document, "billing_one_off") != 1) return false;
                    if (S(document, "status") == "represents_standard_document") return false;
                    if (D(document, "total_amount") <= 0) return false;
                    try {
                        var lifecycle = document["lifecycle"] as JArray;
                        if (lifecycle != null) {
                            var deleted = lifecycle.OfType<JObject>()
                                .Where(entry => S(entry, "kind") == "deleted")
                                .OrderByDescending(entry => S(entry, "happened_at"))
                                .FirstOrDefault();
                            var restored = lifecycle.OfType<JObject>()
                                .Where(entry => S(entry, "kind") == "restored")
                                .OrderByDescending(entry => S(entry, "happened_at"))
                                .FirstOrDefault();
                            // Only presence is checked: a document with a deleted entry and no
                            // restored entry is excluded, and one with at least one restored entry
                            // stays.
                            if (deleted != null && restored == null) return false;
                        }
                    } catch { }
                    // The group falls back to catalogue_item_id. For example, with map item_id 7,
                    // a document with cost_group_item_id 0 and catalogue_item_id 7 is kept,
                    // catalogue 8 is dropped, and both 0 is kept.
                    var group = I(document, "cost_group_item_id");
                    if (group <= 0) group = I(document, "catalogue_item_id");
                    return group <= 0 || group == I(map, "item_id");
                })
                .OrderByDescending(document => S(document, "document_date"))
                .ThenByDescending(document => I(document, "id"))
                .ToList();
            var choice = new ComboBox
            {
                Header = T("Влезен документ", "Incoming document"),
                DisplayMemberPath = "Label",
                SelectedValuePath = "Id",
                MinWidth = 380
            };
            foreach (var document in candidates)
                choice.Items.Add(new KeyValue<int, string>(I(document, "id"), S(document, "document_number") + " • " + S(document, "description") + " • " + D(document, "total_amount").ToString("N2") + " MKD"));
            // Later lines override earlier ones: first candidate, then the currently mapped
            // document, then the selection carried over from the previous pass.
            if (candidates.Count > 0) choice.SelectedIndex = 0;
            if (StandardDocumentId(entrance, map) > 0) choice.SelectedValue = StandardDocumentId(entrance, map);
            if (documentId.HasValue) choice.SelectedValue = documentId.Value;
            Button newDocument = new Button { Content = new FontIcon { Glyph="\uE710", FontSize = 14 }, MinWidth = 34, VerticalAlignment = VerticalAlignment.Bottom };
            ToolTipService.SetToolTip(newDocument, T("Нов влезен документ", "New incoming document"));
            AutomationProperties.SetName(newDocument, T("Нов влезен документ", "New incoming document"));
            Grid choiceRow = new Grid { ColumnSpacing = 8 };
            choiceRow.ColumnDefinitions.Add(new ColumnDefinition { Width = new GridLength(1, GridUnitType.Star) });
            choiceRow.ColumnDefinitions.Add(new ColumnDefinition { Width = GridLength.Auto });
            choice.HorizontalAlignment = HorizontalAlignment.Stretch;
            choiceRow.Children.Add(choice);
            Grid.SetColumn(newDocument, 1);
            choiceRow.Children.Add(newDocument);
            TextBlock error = DetailText(string.Empty, 13);
            StackPanel panel = new StackPanel { Spacing = 12 };
            panel.Children.Add(DetailText(_period.ToString("MMMM yyyy", CultureInfo.GetCultureInfo(_localization.ServerLanguageCode)) + " • " + S(entrance, "name") + " " + S(entrance, "code"), 14));
            panel.Children.Add(choiceRow);
            panel.Children.Add(error);
            if (candidates.Count == 0) panel.Children.Add(DetailText(T("Нема влезни расходни документи за избраниот влез и месец.", "No incoming expense documents for the selected entrance and month."), 13, true));
            // Map stays disabled with no candidates, leaving Cancel, the new-document button and
            // possibly Unlink.
            ContentDialog dialog = new ContentDialog { XamlRoot = this.XamlRoot, Title = T("Мапирање документ", "Map document"), Content = panel, PrimaryButtonText = T("Мапирај", "Map"), CloseButtonText = T("Откажи", "Cancel"), IsPrimaryButtonEnabled = candidates.Count > 0 };
            // saved triggers a reload after the dialog closes, and createNew decides whether the
            // loop continues into creating a document.
            bool saved = false, createNew = false;
            // Hide closes the dialog without a button result, so createNew is the only record that
            // a new document was requested.
            newDocument.Click += (sender, args) => { saved = true; createNew = true; dialog.Hide(); };
            dialog.PrimaryButtonClick += (sender, args) => { saved = true; createNew = false; };
            dialog.SecondaryButtonClick += (sender, args) => { saved = true; createNew = false; choice.SelectedIndex = -1; };
            // Unlink is offered when a document is already mapped, or when nothing is selected yet
            // and some candidate belongs to this entrance's object. Without text the secondary
            // button is not shown.
            if (StandardDocumentId(entrance, map) > 0 || (!HasStandardDocumentSelection(entrance, map) && candidates.Any(document => DocumentObjectId(document) == I(entrance, "object_id"))))
                dialog.SecondaryButtonText = T("Откачи документ", "Unlink document");
            await dialog.ShowAsync();
            if (saved) await LoadAsync();
            if (!createNew) break;
            // Keeps the current selection so that, if creation is cancelled, the reopened picker
            // selects it again.
            documentId = choice.SelectedValue is int selected ? selected : (int?)null;
            // The mapping before creation is captured here and sent as expected_document_id,
            // together with the year and month captured alongside it.
            int createExpected = StandardDocumentId(entrance, map);
            var createPeriod = _period;
            int? createNewId = await AddOneOffExpenseAsync(entrance, createPeriod, null, null, I(map, "item_id"), false);
            // A null or non-positive id means no document was added, so the picker reopens.
            if (createNewId == null || createNewId.Value <= 0) continue;
            documentId = createNewId;
            try {
                await _gateway.HousingAsync(_connection, "billing_standard_document", I(entrance, "object_id"), new JObject {
                    ["entrance_id"] = I(entrance, "id"), ["map_id"] = I(map, "id"), ["year"] = createPeriod.Year, ["month"] = createPeriod.Month,
                    ["document_id"] = documentId.Value, ["expected_document_id"] = createExpected
                });
            } catch (Exception ex) {
                // The new document was already saved, so after reloading and reporting the error,
                // the loop reopens the picker with the new id preselected.
                await LoadAsync();
                await new ContentDialog { XamlRoot = this.XamlRoot, Title = T("Документот е зачуван", "Document saved"), Content = T("Автоматското мапирање не е потврдено. Документот останува избран; проверете ја врската пред повторно мапирање.", "Automatic mapping was not confirmed. The document remains selected; check the link before mapping again.") + "\n" + ex.Message, CloseButtonText = T("Затвори", "Close") }.ShowAsync();
                continue;
            }
            // Reloads and ends the loop once the link request succeeded.
            await LoadAsync();
            break;
        }
    }
    #endregion
}
