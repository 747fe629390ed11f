/*
 * Lists an entrance's expense documents for the selected billing period, and runs a dialog loop
 * for recurring standard items that have no document. HousingEntrances filters documents by
 * entrance uuid, skips those already tied to a standard item map, and works out totals from
 * structured line items. ResolveMissingDocumentsAsync keeps showing a dialog of the entrance's
 * item maps until the user closes it, a load starts, or the selected entrance or period changes.
 * Each choice either excludes the item for the month or maps a document to it.
 */
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using System.Threading.Tasks;
using BrileTra.Services;
using Microsoft.UI;
using Microsoft.UI.Xaml;
using Microsoft.UI.Xaml.Automation;
using Microsoft.UI.Xaml.Controls;
using Microsoft.UI.Xaml.Media;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;

namespace BrileTra.Views;

public sealed partial class BillingView : UserControl
{
    IEnumerable<JObject> HousingEntrances(JObject entrance)
    {
        // Item ids of this entrance's maps; unstructured and legacy documents whose
        // standard_item_id is in this set are left out.
        var recurringIds = _standardItemMaps.Where(map => S(map, "entrance_uuid") == S(entrance, "uuid"))
            .Select(map => I(map, "item_id")).ToHashSet();
        foreach (var document in _expenseDocuments.Where(document => S(document, "entrance_uuid") == S(entrance, "uuid")))
        {
            // A document already referenced by one of this entrance's maps is skipped, so it is
            // not listed a second time.
            if (_standardItemMaps.Any(map => S(map, "entrance_uuid") == S(entrance, "uuid")
                && S(map, "document_uuid") == S(document, "uuid"))) continue;
            JObject? structured = null;
            if (!string.IsNullOrWhiteSpace(S(document, "structured_json")))
                try { structured = JObject.Parse(S(document, "structured_json")); } catch (JsonReaderException) { }
            var items = structured?["items"] as JArray;
            // Only lines with is_expense explicitly false are dropped; a missing or true flag
            // keeps the line.
            var expenseItems = items?.OfType<JObject>()
                .SelectMany(it => it["is_expense"]?.ToObject<bool>() == false ? Enumerable.Empty<JObject>() : new[] { it })
                .ToList();
            // Structured document with no expense lines: it is yielded only when flagged
            // billing_legacy_expense, not tied to a recurring item, and within the period.
            if (items is not null && (expenseItems is null || expenseItems.Count == 0))
            {
                if (structured!.Value<bool?>("billing_legacy_expense") == true
                    && !recurringIds.Contains(I(document, "standard_item_id"))
                    && HousingExpenseDocuments.MatchesPeriod(document, _period.Year, _period.Month))
                    yield return document;
                continue;
            }
            if (items is not null)
            {
                // The cached document is cloned so the recomputed total does not change it. For
                // example, lines of 100 and 50 plus one with is_expense false give a total_amount
                // of 150. No period check is made on this path.
                var totalled = (JObject)document.DeepClone();
                totalled["total_amount"] = expenseItems!.Sum(line => D(line, "amount"));
                yield return totalled;
                continue;
            }
            // The fallback covers documents with no items array, including empty or unparsable
            // JSON.
            if (!recurringIds.Contains(I(document, "standard_item_id"))
                && HousingExpenseDocuments.MatchesPeriod(document, _period.Year, _period.Month))
                yield return document;
        }
    }

    public async Task ResolveMissingDocumentsAsync()
    {
        // Returns quietly when resolving is not allowed or no entrance is selected.
        if (!CanResolveMissingDocuments || SelectedEntranceId is not { } entranceId) return;
        // The period is captured so the loop stops if the user switches month during an await.
        var requestedPeriod = _period;
        _resolvingMissingDocuments = true;
        EntranceSelectionChanged?.Invoke(true);
        try
        {
            // Each pass rebuilds the dialog from the current rows and maps, so it reflects what
            // the previous action changed.
            while (!_loading && SelectedEntranceId == entranceId && _period == requestedPeriod)
        {
            var entrance = _rows.FirstOrDefault(row => I(row, "id") == entranceId);
            if (entrance is null) return;
            var maps = _standardItemMaps.Where(map => HousingRecurringItems.IsMapForEntrance(map, entrance, _standardItems)).ToList();
            // With no maps left for the entrance, the loop ends.
            if (maps.Count == 0) return;
            var list = new ListView{SelectionMode=ListViewSelectionMode.None,MaxHeight=400,MinWidth=440,HorizontalContentAlignment=HorizontalAlignment.Stretch};
            var panel = new StackPanel { Spacing = 12 };
            panel.Children.Add(DetailText(requestedPeriod.ToString("MMMM yyyy", CultureInfo.GetCultureInfo(_localization.ServerLanguageCode)), 14, false));
            panel.Children.Add(DetailText(T("Изберете ставка за мапирање документ или исклучете ја за овој месец.",
                "Select an item to map a document or exclude it for this month."), 13, true));
            panel.Children.Add(list);
            var dialog = new ContentDialog { XamlRoot=XamlRoot, Title=T("Ставки без документ","Items without a document"), Content=panel, CloseButtonText=T("Затвори","Close") };
            JObject? selected = null;
            var excludeSelected = false;
            foreach (var map in maps)
            {
                var item = _standardItems.FirstOrDefault(row => I(row, "id") == I(map, "item_id"));
                var title = item == null ? S(map, "name") : S(item, "name");
                if (string.IsNullOrWhiteSpace(title)) title = T("Стандардна ставка", "Standard item");
                var row = new Grid{ColumnSpacing=12};
                row.ColumnDefinitions.Add(new ColumnDefinition{Width=new GridLength(1,GridUnitType.Star)});
                row.ColumnDefinitions.Add(new ColumnDefinition{Width=GridLength.Auto});
                var selectButton = new Button{Content=new TextBlock{Text=title,TextWrapping=TextWrapping.Wrap},HorizontalAlignment=HorizontalAlignment.Stretch,
                    HorizontalContentAlignment=HorizontalAlignment.Left,BorderThickness=new Thickness(0),Padding=new Thickness(4),
                    Background=new SolidColorBrush(Colors.Transparent)};
                ToolTipService.SetToolTip(selectButton, T("Мапирај влезен документ", "Map incoming document"));
                var excludeButton = new Button{Content=T("Исклучи за месецот","Exclude for this month"),VerticalAlignment=VerticalAlignment.Center};
                AutomationProperties.SetName(excludeButton, T("Исклучи за месецот","Exclude for this month") + ": " + title);
                // Both buttons record the map and the mode, then hide the dialog, which lets
                // ShowAsync return.
                selectButton.Click += (_,_) => { selected=map; excludeSelected=false; dialog.Hide(); };
                excludeButton.Click += (_,_) => { selected=map; excludeSelected=true; dialog.Hide(); };
                row.Children.Add(selectButton);
                Grid.SetColumn(excludeButton,1);
                row.Children.Add(excludeButton);
                list.Items.Add(new ListViewItem{Content=row,HorizontalContentAlignment=HorizontalAlignment.Stretch});
            }
            await dialog.ShowAsync();
            // Closing with the Close button leaves selected null and ends the loop.
            if (selected is null) return;
            if (excludeSelected) await ToggleStandardItemAsync(entrance, selected, true);
            else await MapStandardDocumentAsync(entrance, selected);
            }
        }
        finally
        {
            // Runs on every exit, including the early returns, so the flag is reset and listeners
            // learn whether an entrance is still selected.
            _resolvingMissingDocuments = false;
            EntranceSelectionChanged?.Invoke(SelectedEntranceId is not null);
        }
    }
}
