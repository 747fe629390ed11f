/*
 * Builds the editing form for one incoming supplier document kept as a JObject in _document:
 * header fields, attachments, items with monthly allocations, a totals check and save buttons for
 * draft, active and archived status. The JSON object, not the controls, holds the state. Each
 * button calls Read() before changing it and then rebuilds the whole form with RenderDocument().
 * On save, allocation periods are widened to whole months and reserve-spend lines lose their
 * amount and scope before the document goes to SaveFinanceAsync. Attach stores a picked file as
 * base64 on a target object, and RequestDeficiencyCorrection records a correction target and
 * queues focus for it.
 */
using Microsoft.UI;
using Microsoft.UI.Xaml;
using Microsoft.UI.Xaml.Controls;
using Microsoft.UI.Xaml.Media;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Threading.Tasks;
using Windows.Storage.Pickers;
using WinRT.Interop;
using BrileTra.Services;
using static BrileTra.Services.AppText;

namespace BrileTra.Views;

public sealed partial class HousingWorkspaceView
{
    private void RenderDocument()
    {
        // Child 0 of _body is kept and any earlier form at index 1 is dropped, so repeated renders
        // never stack forms.
        if (_body.Children.Count > 1) _body.Children.RemoveAt(1);
        // These registries are emptied first because this render refills them, for example the
        // finalize button under "confirm_document", and entries from a discarded form must not
        // linger.
        _readers.Clear(); _correctionFields.Clear(); _contextCorrectionFields.Clear();
        var form = ScrollEditor();
        Heading(form, "Заглавие на изворен документ", "Source document header");
        Text(form, _document, "document_number", "Број на фактура/сметка од добавувач", "Supplier invoice/receipt number");
        Lookup(form, _document, "supplier_id", "Добавувач", "Supplier", "managed_object_suppliers", x => S(x, "status") == "active", "id");
        DateBox(form, _document, "document_date", "Датум на документ", "Document date");
        DateBox(form, _document, "due_date", "Доспевање", "Due date");
        Text(form, _document, "description", "Опис / основ за набавка", "Description / purchase grounds", true);
        Text(form, _document, "attachment_reference", "Патека/референца до оригиналот", "Original document path/reference");
        var attachments = new StackPanel { Orientation = Orientation.Horizontal, Spacing = 8 };
        Button(attachments, "Прикачи оригинал", "Attach original", AttachToDocumentAsync);
        form.Children.Add(attachments);
        // Lists the names of attachments already stored on the document, comma-separated, and is
        // empty when there are none.
        Detail(form, string.Join(", ", A(_document, "attachments").Select(x => S(x, "name"))));
        // Only another active document of the same document_kind can be picked as the one being
        // corrected; the document's own id is excluded, and entries without an id never pass the
        // filter.
        Lookup(form, _document, "replaces_document_id", "Оригинал за исправка (само нов документ)", "Original for correction (new document only)", "managed_object_incoming_documents", x => IntOrNull(x, "id") is int id && id != I(_document, "id") && S(x, "document_kind") == S(_document, "document_kind") && S(x, "status") == "active", "id");
        Text(form, _document, "correction_reason", "Причина за исправка", "Correction reason");
        Heading(form, "Ставки и месечни распределби", "Items and monthly allocations");
        var totals = new TextBlock { TextWrapping = TextWrapping.Wrap };
        form.Children.Add(totals);
        // Recomputes totals from the JSON on each call, so it reflects the controls only after
        // Read() has run.
        void RefreshTotals()
        {
            decimal items = 0, alloc = 0;
            // Example: quantity 2 at unit_price 100 with tax_percent 18 gives 200; a "net" basis
            // adds VAT for 236, any other basis keeps 200 as already gross.
            foreach (var item in A(_document, "items").OfType<JObject>())
            { decimal gross = D(item, "quantity") * D(item, "unit_price"); decimal vat = D(item, "tax_percent") / 100M; items += S(item, "price_basis") == "net" ? gross * (1 + vat) : gross; foreach (var line in A(item, "allocations").OfType<JObject>()) alloc += D(line, "amount"); }
            // With 236 of items and a single 100 allocation, the remainder is 136 and the text
            // turns red; it stays default only when the absolute remainder is below 0.005.
            decimal remainder = items - alloc;
            totals.Text = string.Format(CultureInfo.InvariantCulture, T("Вкупно ставки со ДДВ: {0:0.00} ден. Доделено по месеци: {1:0.00}. Остаток: {2:0.00}. Остатокот останува на документот и може да се дорасподели во нов месец.", "Gross item total: {0:0.00} din. Allocated by months: {1:0.00}. Remainder: {2:0.00}. The remainder stays on the document and can be allocated to another month."), items, alloc, remainder); totals.Foreground = Math.Abs(remainder) < .005M ? null : new SolidColorBrush(ColorHelper.FromArgb(255, 176, 0, 32));
        }
        // Read() runs first so the check uses values typed but not yet saved.
        Button(form, "Провери износи и остаток", "Check totals and remainder", () => { Read(); RefreshTotals(); return Task.CompletedTask; });
        RefreshTotals();
        // Offered only for a saved document (id above zero) whose status is active.
        if (I(_document, "id") > 0 && S(_document, "status") == "active") Button(form, "Дораспредели зачуван остаток во нов месец", "Allocate saved remainder to another month", AllocateRemainderAsync);
        // Iterates over a snapshot because the item buttons below change the items array before
        // the form is rebuilt.
        foreach (var item in A(_document, "items").OfType<JObject>().ToList())
        {
            var stack = new StackPanel { Spacing = 6 };
            form.Children.Add(new Border { Padding = new Thickness(12), BorderThickness = new Thickness(1), BorderBrush = new SolidColorBrush(ColorHelper.FromArgb(80, 120, 120, 120)), Child = stack });
            Text(stack, item, "name", "Опис на ставка", "Item description");
            if (_section == "material") Lookup(stack, item, "article_id", "Материјален артикл", "Material article", "managed_object_articles", x => S(x, "status") == "active", "id");
            Number(stack, item, "quantity", "Количина", "Quantity", 0); Text(stack, item, "unit", "Единица мерка", "Unit");
            Number(stack, item, "unit_price", "Единечна цена", "Unit price", 0); Number(stack, item, "tax_percent", "ДДВ %", "VAT %", 0);
            Codes(stack, item, "price_basis", "Цената е", "Price includes", ("gross", "Со ДДВ", "VAT included"), ("net", "Без ДДВ", "VAT excluded"));
            Detail(stack, T("Распределбите може да опфатат повеќе месеци. Нераспределениот остаток останува во документот; материјал што не е потрошен не се наплатува автоматски.", "Allocations may span several months. The unallocated remainder stays on the document; unused materials are not charged automatically."));
            // Each callback calls Read() before mutating and RenderDocument() after, so edits made in
            // other fields survive the rebuild.
            foreach (var line in A(item, "allocations").OfType<JObject>().ToList()) RenderAllocation(stack, line, () => (item["allocations"] as JArray).Remove(line));
            var lineActions = new StackPanel { Orientation = Orientation.Horizontal, Spacing = 8 };
            // An unsaved document (id zero or less) passes 1 to NewAllocation instead of its id.
            Button(lineActions, "Додај месечна распределба", "Add monthly allocation", () => { Read(); (item["allocations"] as JArray)?.Add(NewAllocation("regular", "ownership_share", I(_document, "id") > 0 ? I(_document, "id") : 1)); RenderDocument(); return Task.CompletedTask; });
            // If the last item is removed, a fresh "regular" item is added, so the form always
            // shows at least one item.
            Button(lineActions, "Отстрани ставка", "Remove item", () => { Read(); (_document["items"] as JArray).Remove(item); if ((_document["items"] as JArray).Count == 0) (_document["items"] as JArray).Add(NewItem(S(_document, "document_kind") == "housing_contributions" ? "regular" : "regular")); RenderDocument(); return Task.CompletedTask; });
            stack.Children.Add(lineActions);
        }
        var add = new StackPanel { Orientation = Orientation.Horizontal, Spacing = 8 };
        Button(add, "Додај ставка", "Add item", () => { Read(); (_document["items"] as JArray).Add(NewItem("regular")); RenderDocument(); return Task.CompletedTask; });
        form.Children.Add(add);
        var actions = new StackPanel { Orientation = Orientation.Horizontal, Spacing = 8 };
        // One button per target status; each writes its status into the document before saving.
        foreach (var (status, mk, en) in new[] { ("draft", "Зачувај нацрт", "Save draft"), ("active", "Потврди документ", "Finalize document"), ("archived", "Архивирај", "Archive") })
        {
            // Example: a from on the 15th of one month and a to on the 10th of the month before
            // gives to < from, so from takes to's value and the line is stored as the first to the
            // last day of that earlier month. An unparsable date becomes "", and a missing from
            // stays empty even when to is set. Reserve spending is zeroed and reset to
            // ownership_share. Ids of 0 become null. A positive id from SaveFinanceAsync shows the
            // success text, any other value is shown as its number, and the section is rebuilt
            // only outside inline mode.
            var button = Button(actions, mk, en, async () => { Read(); foreach (var item in A(_document, "items").OfType<JObject>()) foreach (var line in A(item, "allocations").OfType<JObject>()) { DateTime? from = DateTime.TryParse(S(line, "period_from"), out var f) ? f : null; DateTime? to = DateTime.TryParse(S(line, "period_to"), out var t) ? t : null; if (to.HasValue && to.Value < from) from = to; line["period_from"] = from.HasValue ? new DateTime(from.Value.Year, from.Value.Month, 1).ToString("yyyy-MM-dd") : ""; line["period_to"] = to.HasValue ? new DateTime(to.Value.Year, to.Value.Month, DateTime.DaysInMonth(to.Value.Year, to.Value.Month)).ToString("yyyy-MM-dd") : ""; if (S(line, "fund_kind") == "reserve_spend") { line["amount"] = "0"; line["standard_item_id"] = null; line["entrance_id"] = null; line["common_part_id"] = null; line["agreement_id"] = null; line["agreement_basis"] = ""; line["allocation_method"] = "ownership_share"; } if (I(line, "entrance_id") == 0) line["entrance_id"] = null; if (I(line, "common_part_id") == 0) line["common_part_id"] = null; } _document["status"] = status; LineItemsDocuments.PrepareDocumentForPersistence(_document, _section, Session.UserId, Session.DisplayName); int id = await SaveFinanceAsync("managed_object_incoming_documents", _document); Message(id > 0 ? T("Документот е зачуван. Остатокот може да се дорасподели во нов месец или да се преземе како нов документ доколку оваа распределба е погрешна.", "The document was saved. The remainder can be allocated to another month, or the whole document can be replaced if this allocation is wrong.") : id.ToString(System.Globalization.CultureInfo.InvariantCulture)); if (!_inline) BuildSection(); });
            // The finalize button is registered so correction handling can find it by this key.
            if (status == "active") _correctionFields["confirm_document"] = button;
        }
        form.Children.Add(actions);
        ArrangeWorkspaceEditors();
    }

    /// <summary>
    /// Renders one allocation into an indented panel on p; the caller supplies remove to detach the
    /// line from its array, and removable set to false omits the remove button.
    /// </summary>
    private void RenderAllocation(StackPanel p, JObject line, System.Action remove, bool removable = true)
    {
        var b = new StackPanel { Spacing = 6, Margin = new Thickness(12, 8, 0, 8) }; p.Children.Add(b);
        DateBox(b, line, "period_from", "Месец од (прв ден)", "Month from (first day)");
        DateBox(b, line, "period_to", "Месец до (последен ден)", "Month to (last day)");
        Number(b, line, "amount", "Износ за месецот", "Monthly amount", 0);
        // A standard item is hidden only when "archived" is true; a missing or null flag still
        // lists it.
        Lookup(b, line, "standard_item_id", "Стандардна ставка", "Standard item", "common_invoice_items", x => x.Value<bool?>("archived") != true, "id");
        Codes(b, line, "fund_kind", "Категорија", "Category", ("regular", "Редовно одржување", "Regular maintenance"), ("manager", "Управувачка услуга", "Management service"), ("other", "Други плаќања", "Other payments"), ("reserve_spend", "Трошок од резервен фонд — без повторна наплата", "Reserve expenditure — no additional charge"));
        Codes(b, line, "allocation_method", "Распределба", "Allocation", ("ownership_share", "Сопственички удел", "Ownership share"), ("area_m2", "По m²", "By area"), ("per_unit", "Еднакво по посебен дел", "Equal per unit"));
        // Leaving the entrance empty means the whole building; the save step turns a 0 id into
        // null.
        Lookup(b, line, "entrance_id", "Опфат: влез (без избор = цела зграда)", "Entrance scope (none = entire building)", "managed_object_entrances", x => S(x, "status") != "archived", "id");
        // Only active units of legal_part_kind "special_common" are offered, which limits the
        // charge to that part's beneficiaries.
        Lookup(b, line, "common_part_id", "Посебен заеднички дел — само неговите корисници", "Special common part — its beneficiaries only", "managed_object_units", x => S(x, "legal_part_kind") == "special_common" && S(x, "status") == "active", "id");
        // Only governance records with status "final" can serve as the agreement for method or
        // scope.
        Lookup(b, line, "agreement_id", "Потврден договор за метод/опфат", "Final agreement for method/scope", "managed_object_governance", x => S(x, "status") == "final", "id");
        Text(b, line, "agreement_clause", "Конкретна договорна клаузула", "Specific agreement clause");
        // The change runs between Read() and RenderDocument() so other unsaved edits survive
        // removing this allocation.
        if (removable) Button(b, "Отстрани распределба", "Remove allocation", () => { Read(); remove(); RenderDocument(); return Task.CompletedTask; });
    }

    private async Task Attach(JObject target)
    {
        // The picker accepts only JPEG, PNG and PDF files.
        var picker = new FileOpenPicker(); picker.SuggestedStartLocation = PickerLocationId.ComputerFolder; foreach (var e in new[] { ".jpg", ".jpeg", ".png", ".pdf" }) picker.FileTypeFilter.Add(e);
        // A desktop WinUI picker needs the owner window handle; IntPtr.Zero is passed when no
        // window is available.
        InitializeWithWindow.Initialize(picker, GlobalAppWindow.Current?.GetWindowHandle() ?? System.IntPtr.Zero);
        var file = await picker.PickSingleFileAsync(); if (file == null) return;
        // 31457280 bytes is 30 × 1024 × 1024, so larger files are rejected before any content is
        // read.
        using var fs = await file.OpenReadAsync(); if (fs.Size > 31457280) { Message(T("Една датотека не смее да биде поголема од 30 MB.", "A single file may not exceed 30 MB.")); return; }
        // The whole file is buffered in memory because its bytes are stored inline as base64,
        // about a third larger than the file.
        using var stream = fs.AsStreamForRead(); using var ms = new System.IO.MemoryStream(); await stream.CopyToAsync(ms);
        // A new array is built from the existing entries plus the new one and assigned back,
        // rather than changing the old array in place.
        target["attachments"] = new JArray(A(target, "attachments").Concat(new[] { new JObject { ["name"] = file.Name, ["content_type"] = file.ContentType, ["base64_content"] = System.Convert.ToBase64String(ms.ToArray()) } }));
        // The refreshed name list is appended to the editor's panel rather than replacing the
        // earlier line.
        Detail(_editor, string.Join(", ", A(target, "attachments").Select(x => S(x, "name"))));
    }

    /// <summary>
    /// Stores the correction target for later focus; in inline mode it also becomes the inline
    /// target before focus is queued.
    /// </summary>
    internal void RequestDeficiencyCorrection(BuildingCorrectionTarget target)
    {
        _detailedCorrection = target;
        if (_inline) _inlineTarget = target;
        QueueCorrectionFocus();
    }
}
