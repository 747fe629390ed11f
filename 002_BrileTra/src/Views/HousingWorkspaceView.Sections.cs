/*
 * Builds the section toolbar, the legal notice and the body for the current section, and provides
 * field helpers that bind input controls to keys of a JObject. Each helper adds a control, records
 * it in the correction-field lookups and queues a reader closure in _readers, and Read runs those
 * closures to copy control values back into the JObject. BuildSection clears the readers, so every
 * section switch calls Read and RememberBilling first, then sets _section and rebuilds. The
 * document sections list incoming documents and load a selected one into _document, either from
 * its stored JSON or rebuilt from row fields.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;
using Microsoft.UI;
using Microsoft.UI.Xaml;
using Microsoft.UI.Xaml.Controls;
using Microsoft.UI.Xaml.Media;
using Newtonsoft.Json.Linq;

namespace BrileTra.Views;

public sealed partial class HousingWorkspaceView
{
    public void Relocalize()
    {
        // Relocalization is deferred until an in-flight operation completes.
        if (_busy) { _relocalizePending = true; return; }
        // Read the current inputs first; a read failure leaves the view unchanged.
        try { Read(); RememberBilling(); }
        catch (Exception ex) { _status.Text = ex.Message; return; }
        // The toolbar is emptied so that running this again swaps the buttons to the new language
        // instead of adding a second set.
        _toolbar.Children.Clear();
        // Each tuple holds the section id, which becomes both the button Tag and the value of
        // _section, followed by the Macedonian and English labels passed to T.
        foreach (var section in new[] { ("material", "Материјални", "Materials"), ("expense", "Расходни", "Expenses"), ("billing", "Месечни фактури", "Monthly invoices"), ("settings", "Подесувања", "Settings"), ("records", "Планови и докази", "Plans and evidence"), ("ledger", "Уплати / исплати", "Receipts / payouts"), ("reports", "Извештаи", "Reports"), ("readiness", "Законски статус", "Legal status") })
        {
            var (id, mk, en) = section;
            var button = new Microsoft.UI.Xaml.Controls.Primitives.ToggleButton { Content = T(mk, en), Tag = id, MinHeight = 38, Padding = new Thickness(14, 8, 14, 8) };
            // Pending edits are read before the switch, so a reader that throws stops the click
            // before _section changes.
            button.Click += (_, _) => { Read(); RememberBilling(); _section = id; BuildSection(); };
            _toolbar.Children.Add(button);
        }
        Button(_toolbar, "Освежи", "Refresh", Load);
        // The notice is found by its "legal" Tag and removed, so repeated relocalization leaves
        // exactly one notice.
        var oldNotice = _root.Children.OfType<Border>().FirstOrDefault(x => x.Tag as string == "legal");
        if (oldNotice is not null) _root.Children.Remove(oldNotice);
        var notice = new Border { Tag = "legal", Padding = new Thickness(12), Background = new SolidColorBrush(Windows.UI.Color.FromArgb(25, 70, 130, 190)), Child = new TextBlock { TextWrapping = TextWrapping.Wrap, Text = T("Чл. 15–17: трошокот се распределува според удел/договор и вистинските корисници на заедничкиот дел. Чл. 32–33: секоја месечна ставка има изворен документ, период и проверлива распределба. Чл. 42–47: фондовите и нивните уплати се одделни; трошок платен од резервниот фонд не се наплатува повторно како месечен придонес. Чл. 12, 19, 27, 30–31 и 113–114: планови, договори, извештаи и доставувања се чуваат со докази и историја. Правилникот за проектирање се применува во техничкиот регистар.", "Arts. 15–17: allocate costs by ownership share/agreement and the actual common-part beneficiaries. Arts. 32–33: monthly costs retain source evidence, period and allocation. Arts. 42–47: funds are separate; reserve-funded expenditure is not charged again as a monthly contribution. Arts. 12, 19, 27, 30–31 and 113–114: plans, contracts, reports and submissions retain evidence and history. The design rulebook applies to the technical register.") } };
        // In inline mode the notice is still built but stays collapsed.
        if (_inline) notice.Visibility = Visibility.Collapsed;
        Grid.SetRow(notice, 1);
        _root.Children.Add(notice);
        BuildSection();
    }
    private void BuildSection()
    {
        UpdateSectionNavigation();
        // The readers and correction lookups belong to the old body, so they are cleared along
        // with it; any value not read before this point is lost.
        _body.Children.Clear(); _body.ColumnDefinitions.Clear(); _readers.Clear(); _correctionFields.Clear(); _contextCorrectionFields.Clear(); _itemReaders.Clear();
        // Any section id that is not matched here, including "reports", falls through to
        // BuildReports.
        if (_section is "material" or "expense") BuildDocuments();
        else if (_section == "settings") BuildSettings();
        else if (_section == "billing") BuildBilling();
        else if (_section == "records") BuildRecords();
        else if (_section == "ledger") BuildLedger();
        else if (_section == "readiness") BuildReadiness();
        else BuildReports();
        // Arranging and focusing run last because they depend on the controls and correction
        // fields that the builder just registered.
        ArrangeWorkspaceEditors();
        ArrangeInlineEditor();
        QueueCorrectionFocus();
    }
    public void NavigateToSection(string section)
    {
        Read(); RememberBilling(); _section = section; BuildSection();
    }
    private StackPanel ScrollEditor()
    {
        _editor = new StackPanel { Spacing = 10, HorizontalAlignment = HorizontalAlignment.Left };
        // The lambda captures this local rather than the field, so a later replacement of _editor
        // does not resize the wrong panel.
        var editor = _editor;
        var scroll = new ScrollViewer { Content = editor, HorizontalContentAlignment = HorizontalAlignment.Left, HorizontalScrollMode = ScrollMode.Disabled, HorizontalScrollBarVisibility = ScrollBarVisibility.Disabled };
        if (_inline) scroll.MaxHeight = 620;
        // The editor width follows the viewport less 20 pixels, with a floor of 0: a viewport 300
        // wide gives an editor 280 wide.
        scroll.SizeChanged += (_, e) => editor.Width = Math.Max(0, e.NewSize.Width - 20);
        // After Split the editor goes into the right-hand column, and the list stays in column 0.
        _body.Children.Add(scroll); if (_body.ColumnDefinitions.Count > 1) Grid.SetColumn(scroll, 1);
        return _editor!;
    }
    private void Text(StackPanel p, JObject n, string key, string mk, string en, bool multiline = false)
    {
        var box = new TextBox { Tag = key, Header = T(mk, en), Text = S(n, key), AcceptsReturn = multiline, TextWrapping = multiline ? TextWrapping.Wrap : TextWrapping.NoWrap, MinHeight = multiline ? 65 : 0 };
        // TryAdd keeps only the first control for a key, while the context list keeps every
        // control with its owning object, so the same key on several items can still be told
        // apart.
        _correctionFields.TryAdd(key, box);
        _contextCorrectionFields.Add((n, key, box));
        // Text is trimmed when it is written back.
        p.Children.Add(box); _readers.Add(() => n[key] = box.Text.Trim());
    }
    private NumberBox Number(StackPanel p, JObject n, string key, string mk, string en, decimal minimum = 0)
    {
        // Year fields hide the spin buttons; every other number field shows compact ones.
        var box = new NumberBox { Tag = key, Header = T(mk, en), Value = (double)D(n, key), Minimum = (double)minimum, SpinButtonPlacementMode = key is "construction_year" or "reconstruction_year" ? NumberBoxSpinButtonPlacementMode.Hidden : NumberBoxSpinButtonPlacementMode.Compact };
        _correctionFields.TryAdd(key, box);
        _contextCorrectionFields.Add((n, key, box));
        p.Children.Add(box);
        // A cleared NumberBox holds NaN, so the reader throws a localized message instead of
        // writing it; Relocalize catches it and shows it in _status.
        _readers.Add(() => { if (!double.IsFinite(box.Value)) throw new InvalidOperationException(T("Внесете валиден број.", "Enter a valid number.")); n[key] = (decimal)box.Value; });
        return box;
    }
    private void DateBox(StackPanel p, JObject n, string key, string mk, string en)
    {
        // A missing or unparsable date leaves the picker empty.
        var box = new CalendarDatePicker { Tag = key, Header = T(mk, en), Date = Dt(n, key) is { } d ? new DateTimeOffset(d) : null, HorizontalAlignment = HorizontalAlignment.Stretch };
        _correctionFields.TryAdd(key, box);
        _contextCorrectionFields.Add((n, key, box));
        p.Children.Add(box);
        // The value is stored as a date with no time, or as null when the picker is cleared.
        _readers.Add(() => n[key] = box.Date?.DateTime.Date);
    }
    private void Check(StackPanel p, JObject n, string key, string mk, string en)
    {
        // Only an explicit true shows as checked, while the reader always writes a bool, so a
        // missing key becomes false after Read.
        var box = new CheckBox { Content = T(mk, en), IsChecked = n.Value<bool?>(key) == true };
        _correctionFields.TryAdd(key, box);
        _contextCorrectionFields.Add((n, key, box));
        p.Children.Add(box);
        _readers.Add(() => n[key] = box.IsChecked == true);
    }
    private ComboBox Choice(StackPanel p, JObject n, string key, string mk, string en, IEnumerable<(object value, string label)> choices, bool optional = true)
    {
        var box = new ComboBox { Tag = key, Header = T(mk, en), HorizontalAlignment = HorizontalAlignment.Stretch };
        // The "None" entry carries Tag 0, so choosing it writes 0.
        if (optional) box.Items.Add(new ComboBoxItem { Content = T("Без избор", "None"), Tag = 0 });
        foreach (var (value, label) in choices) box.Items.Add(new ComboBoxItem { Content = label, Tag = value });
        // Tags are compared as invariant strings against the stored value, so a stored 5 matches
        // an integer Tag of 5 through "5".
        box.SelectedItem = box.Items.Cast<ComboBoxItem>().FirstOrDefault(x => Convert.ToString(x.Tag, System.Globalization.CultureInfo.InvariantCulture) == S(n, key));
        // An unmatched value falls back to the first item, which is "None" when the field is
        // optional, and that item is what the next Read writes.
        if (box.SelectedItem is null && box.Items.Count > 0) box.SelectedIndex = 0;
        _correctionFields.TryAdd(key, box);
        _contextCorrectionFields.Add((n, key, box));
        // JToken.FromObject keeps the Tag's own type, so a code stays a string and an id stays an
        // integer.
        p.Children.Add(box); _readers.Add(() => n[key] = JToken.FromObject((box.SelectedItem as ComboBoxItem)?.Tag ?? 0));
        return box;
    }
    /// <summary>
    /// A fixed set of string codes with no "None" entry, so whenever choices exist one of them is
    /// always selected.
    /// </summary>
    private void Codes(StackPanel p, JObject n, string key, string mk, string en, params (string value, string mk, string en)[] choices)
        => Choice(p, n, key, mk, en, choices.Select(x => ((object)x.value, T(x.mk, x.en))), optional: false);
    /// <summary>
    /// The choices are rows of the table, filtered by the predicate (all rows when it is null),
    /// with ids taken from idKey; the "None" entry remains.
    /// </summary>
    private void Lookup(StackPanel p, JObject n, string key, string mk, string en, string table, Func<JObject, bool>? predicate = null, string idKey = "id")
        => Choice(p, n, key, mk, en, Rows(table).Where(x => predicate?.Invoke(x) ?? true).Select(x => ((object)I(x, idKey), Label(x))));
    /// <summary>
    /// The readers run in the order they were registered over a snapshot of the list, and the first
    /// one that throws stops the rest.
    /// </summary>
    private void Read() { foreach (var reader in _readers.ToArray()) reader(); }
    private void Heading(StackPanel p, string mk, string en) => p.Children.Add(new TextBlock { Text = T(mk, en), FontSize = 20, TextWrapping = TextWrapping.Wrap });
    private void Detail(StackPanel p, string text) => p.Children.Add(new TextBlock { Text = text, TextWrapping = TextWrapping.Wrap });
    private void Split()
    {
        // A fixed 260-pixel list column next to a star column that takes the remaining width.
        _body.ColumnDefinitions.Add(new ColumnDefinition { Width = new GridLength(260) }); _body.ColumnDefinitions.Add(new ColumnDefinition());
    }
    private void BuildDocuments()
    {
        Split();
        var list = new StackPanel { Spacing = 10 }; _body.Children.Add(list);
        Heading(list, _section == "material" ? "Материјални документи" : "Расходни документи", _section == "material" ? "Material documents" : "Expense documents");
        Button(list, "Нов документ", "New document", () => { NewDocument(); RenderDocument(); return Task.CompletedTask; });
        // Only in the material section: a catalog row is created, an observation draft for it is
        // upserted, and the search is then refreshed.
        if (_section == "material") Button(list, "Нов материјален артикл", "New material article", async () =>
        {
            var catalog = await _gateway.CreateAsync(_connection, "managed_object_material_catalog", CatalogSeed("House"));
            await _gateway.UpsertAsync(
                _connection,
                "managed_object_entity_observations",
                MaterialArticleObservationDraft(catalog, "House workspace"));
            await ApplySearch();
            _status.Text = T(
                "Вратовите се нов материјален артикл. Вчитајте ги сликата и податоците и заштедете.",
                "A new material article was created. Attach its image and details, then save.");
        });
        // _displayed keeps the same order as the ListView items, so SelectedIndex indexes into it
        // directly.
        _displayed.Clear();
        _displayed.AddRange(Rows("managed_object_incoming_documents").Where(x => S(x, "document_kind") == _section));
        _list = new ListView { MaxHeight = 650 };
        foreach (var row in _displayed) _list.Items.Add($"{S(row, "document_number")} · {Dt(row, "document_date"):d} · {D(row, "total_amount"):N2} MKD · {S(row, "status")}");
        _list.SelectionChanged += async (_, _) => await Run(async () =>
        {
            // Clearing the list raises SelectionChanged with index -1, which is ignored.
            if (_list.SelectedIndex < 0) return;
            _document = await ReadDocument(_displayed[_list.SelectedIndex]);
            RenderDocument();
        });
        list.Children.Add(_list);
        // The current document is kept when its kind matches this section; otherwise a new draft
        // replaces it.
        if (S(_document, "document_kind") != _section) NewDocument();
        RenderDocument();
    }
    private void NewDocument()
    {
        // A new draft is dated today, due 15 days later, in MKD with status "draft", with no items
        // or attachments.
        _document = new JObject { ["document_kind"] = _section, ["document_date"] = DateTime.Today, ["due_date"] = DateTime.Today.AddDays(15), ["currency"] = "MKD", ["status"] = "draft", ["items"] = new JArray(), ["attachments"] = new JArray() };
    }
    private async Task<JObject> ReadDocument(JObject row)
    {
        // Stored structured JSON takes precedence and is returned as parsed, with no lookup of
        // item rows.
        if (!string.IsNullOrEmpty(S(row, "structured_json"))) return JObject.Parse(S(row, "structured_json"));
        // The row is cloned so that the entry in _displayed is not changed.
        var doc = (JObject)row.DeepClone(); doc["items"] = new JArray(); doc["attachments"] = new JArray();
        // Material documents load their non-archived item rows in id order. Expense documents get
        // one gross line whose tax percent is tax/(total−tax)×100, rounded to 2 places: a total of
        // 118 with tax 18 gives 18. When the total does not exceed the tax, the percent is 0.
        if (S(row, "document_kind") == "material")
            foreach (var item in await _gateway.ReadRowsAsync(_connection, "managed_object_incoming_document_items", $"document_id={I(row, "id")} and coalesce(archived,0)=0", "id"))
            {
                var material = (JObject)item.DeepClone();
                material["price_basis"] = "gross";
                material["allocations"] = new JArray();
                A(doc, "items").Add(material);
            }
        else A(doc, "items").Add(new JObject
        {
            ["name"] = S(row, "description").Length > 0 ? S(row, "description") : T("Расход", "Expense"),
            ["quantity"] = 1, ["unit"] = "усл.", ["unit_price"] = D(row, "total_amount"),
            ["price_basis"] = "gross",
            ["tax_percent"] = D(row, "total_amount") > D(row, "tax_amount") ? Math.Round(D(row, "tax_amount") / (D(row, "total_amount") - D(row, "tax_amount")) * 100m, 2) : 0m,
            ["allocations"] = new JArray()
        });
        return doc;
    }
}
