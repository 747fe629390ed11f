using System.Text;
using BrileTra.Services;
using Newtonsoft.Json.Linq;

namespace BrileTra.Views;

/// <summary>
/// Readers, messages, dialogs and file choices shared by the sections of the housing workspace.
/// </summary>
public sealed partial class HousingWorkspaceView
{
    static int? IntOrNull(JToken? n, string k) => n?[k] is { Type: not JTokenType.Null } value && int.TryParse(value.ToString(), out var number) ? number : null;

    /// <summary>The signed-in user, as recorded on saved documents.</summary>
    (int UserId, string DisplayName) Session => (_connection.User.ID, _connection.User.Display_Name ?? string.Empty);

    /// <summary>
    /// A new monthly allocation of a document line for the previous month, with the given fund and
    /// method, tied to the document (1 while the document is unsaved).
    /// </summary>
    static JObject NewAllocation(string fundKind, string method, int documentId)
    {
        var from = new DateTime(DateTime.Today.Year, DateTime.Today.Month, 1).AddMonths(-1);
        return new JObject { ["document_id"] = documentId, ["period_from"] = from, ["period_to"] = from.AddMonths(1).AddDays(-1), ["amount"] = 0m, ["fund_kind"] = fundKind, ["allocation_method"] = method };
    }

    /// <summary>A new empty line with one allocation of the given fund.</summary>
    JObject NewItem(string fundKind) => new()
    {
        ["name"] = "", ["quantity"] = 1m, ["unit"] = "", ["unit_price"] = 0m, ["tax_percent"] = 0m, ["price_basis"] = "gross",
        ["allocations"] = new JArray(NewAllocation(fundKind, "ownership_share", I(_document, "id") > 0 ? I(_document, "id") : 1))
    };

    /// <summary>
    /// Saves the open document (save_document): the saved copy replaces it and the workspace is
    /// read again. Returns the document's id.
    /// </summary>
    async Task<int> SaveFinanceAsync(string table, JObject document)
    {
        if (table != "managed_object_incoming_documents") throw new InvalidOperationException("Unknown finance table " + table + ".");
        _document = await _gateway.HousingAsync(_connection, "save_document", _building.ID, new JObject { ["document"] = document });
        DataSaved?.Invoke();
        _workspace = await _gateway.HousingAsync(_connection, "workspace", _building.ID);
        return I(_document, "id");
    }

    void Message(string text) => _status.Text = text;

    Task<ContentDialogResult> ShowAsync(ContentDialog dialog)
    {
        dialog.XamlRoot ??= XamlRoot;
        return dialog.ShowAsync().AsTask();
    }

    /// <summary>One statement per card, coloured by its severity.</summary>
    static void Card(StackPanel panel, InfoBarSeverity severity, string text)
        => panel.Children.Add(new InfoBar { IsOpen = true, IsClosable = false, Severity = severity, Message = text });

    void Table(StringBuilder html, JObject report, string title, string key, params (string Key, string Mk, string En)[] columns)
        => AppendReportTable(title, key, columns, html, report);

    /// <summary>Fills a combo box with id/label choices (ComboBoxItem Tag = id), keeping the selected id.</summary>
    static void SetCodeOptions(ComboBox box, JArray choices, bool keepSelection)
    {
        var selected = keepSelection ? (box.SelectedItem as ComboBoxItem)?.Tag : null;
        box.Items.Clear();
        foreach (var choice in choices.OfType<JObject>())
            box.Items.Add(new ComboBoxItem { Content = S(choice, "label"), Tag = I(choice, "tag"), IsEnabled = choice.Value<bool?>("enabled") != false });
        box.SelectedItem = box.Items.OfType<ComboBoxItem>().FirstOrDefault(item => item.IsEnabled && Equals(item.Tag, selected)) ?? box.Items.OfType<ComboBoxItem>().FirstOrDefault();
    }

    /// <summary>The row of a new material article of the building.</summary>
    Dictionary<string, object?> CatalogSeed(string name) => new() { ["object_id"] = _building.ID, ["name"] = name, ["unit"] = "ком.", ["status"] = "active" };

    /// <summary>An observation that records where a catalogue article was made.</summary>
    Dictionary<string, object?> MaterialArticleObservationDraft(JObject catalog, string source) => new()
    {
        ["object_id"] = _building.ID, ["entity_type"] = "material_catalog", ["entity_id"] = I(catalog, "id"),
        ["body_json"] = new JObject { ["source"] = source, ["name"] = S(catalog, "name"), ["user_id"] = _connection.User.ID }.ToString(Newtonsoft.Json.Formatting.None),
        ["created_time"] = DateTime.Now
    };

    /// <summary>Reads the workspace again and shows the current section.</summary>
    async Task ApplySearch()
    {
        _workspace = await _gateway.HousingAsync(_connection, "workspace", _building.ID);
        BuildSection();
    }
}
