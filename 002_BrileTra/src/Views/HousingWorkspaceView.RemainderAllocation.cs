/*
 * Provides the housing workspace's dialog helpers: attaching a picked file to a JSON target under
 * a shared size cap, choosing a save path, showing a message, confirming series printing of
 * invoices, and appending an allocation from a saved remainder. The allocation path builds a
 * dialog and sets `_readers` aside while it is open, restoring them afterwards. It calls Read only
 * on save, then sends `append_allocation` through `_gateway`. After that it reloads the workspace
 * and calls BuildSection, in that order.
 */
using System;
using System.Collections.Generic;
using System.Drawing.Printing;
using System.IO;
using System.Linq;
using System.Security.Cryptography;
using System.Threading.Tasks;
using BrileTra.Services;
using Microsoft.UI.Text;
using Microsoft.UI.Xaml;
using Microsoft.UI.Xaml.Controls;
using Microsoft.UI.Xaml.Media;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using Windows.Foundation;
using Windows.Storage;
using Windows.Storage.Pickers;
using Windows.UI;

namespace BrileTra.Views;

public sealed partial class HousingWorkspaceView : UserControl
{
    /// <summary>
    /// Cap in raw bytes on the combined size of all attachments on one target, not on each file
    /// separately.
    /// </summary>
    private const int MaxAttachmentBytes = 450_000;

    private async Task AttachReferenceAsync(JObject target)
    {
        var picker = new FileOpenPicker();
        // A desktop WinUI picker needs an owner window handle before it is shown, so it is bound
        // to `_window` here.
        WinRT.Interop.InitializeWithWindow.Initialize(picker,
            WinRT.Interop.WindowNative.GetWindowHandle(_window));
        picker.FileTypeFilter.Add(".pdf");
        picker.FileTypeFilter.Add(".png");
        picker.FileTypeFilter.Add(".jpg");
        picker.FileTypeFilter.Add(".txt");
        var file = await picker.PickSingleFileAsync();
        // Cancelling the picker leaves the target unchanged.
        if (file is null) return;
        var bytes = await File.ReadAllBytesAsync(file.Path);
        // Stored attachments are measured by decoding their `content_base64`, so the cap compares
        // raw sizes. For example, 300,000 bytes already stored plus a 200,000-byte file totals
        // 500,000, which exceeds 450,000 and throws without adding anything.
        if (bytes.Length + A(target, "attachments").Sum(x =>
                Convert.FromBase64String(S(x, "content_base64")).Length)
            > MaxAttachmentBytes)
        {
            throw new InvalidOperationException(T("Прилозите нека бидат до 450 KB вкупно. За поголем документ внесете проверлива референца.", "Attachments must total at most 450 KB. Use a verifiable reference for larger documents."));
        }
        // The SHA-256 hex digest is computed from the same raw bytes that are stored as Base64.
        A(target, "attachments").Add(new JObject
        {
            ["name"] = file.Name,
            ["sha256"] = Convert.ToHexString(SHA256.HashData(bytes)),
            ["content_base64"] = Convert.ToBase64String(bytes)
        });
    }
    private async Task<string?> ChooseSaveFileAsync(string name, string extension)
    {
        var picker = new FileSavePicker { SuggestedFileName = name };
        picker.FileTypeChoices.Add(extension.ToUpperInvariant(), new List<string> { "." + extension });
        WinRT.Interop.InitializeWithWindow.Initialize(picker,
            WinRT.Interop.WindowNative.GetWindowHandle(_window));
        // Returns null when the user cancels the save dialog.
        return (await picker.PickSaveFileAsync())?.Path;
    }
    private async Task MessageAsync(string title, string message)
    {
        await new ContentDialog { XamlRoot = XamlRoot, Title = title, Content = message, CloseButtonText = T("Во ред", "OK") }.ShowAsync();
    }

    private async Task PrintInvoicesAsync(IReadOnlyList<JObject> invoices)
    {
        // An empty invoice list throws before any printer dialog is shown.
        if (invoices.Count == 0)
            throw new InvalidOperationException(T("Нема издадени фактури во избраниот опфат.",
                "No issued invoices in the selected scope."));
        var panel = new StackPanel { Spacing = 12 };
        var printer = new ComboBox
        {
            Header = T("Печатач", "Printer"),
            MinWidth = 380,
        };
        foreach (string name in PrinterSettings.InstalledPrinters) printer.Items.Add(name);
        printer.SelectedItem = new PrinterSettings().PrinterName;
        panel.Children.Add(printer);
        // The NumberBox limits copies to 1 through 9, and the value is cast to int when printing.
        var copies = new NumberBox { Header = T("Копии", "Copies"), Minimum = 1, Maximum = 9, Value = 1 };
        panel.Children.Add(copies);
        var confirmation = new ContentDialog
        {
            XamlRoot = XamlRoot,
            Title = T("Печатење на серија", "Series printing"),
            Content = panel,
            PrimaryButtonText = T("Печати", "Print"),
            CloseButtonText = T("Откажи", "Cancel")
        };
        if (await confirmation.ShowAsync() != ContentDialogResult.Primary) return;
        // An empty printer name is passed when no printer is selected.
        HousingStatementPrintService.Print(invoices, Convert.ToString(printer.SelectedItem) ?? "",
            (int)copies.Value, _connection, _localization);
    }
    /// <summary>Append-only allocation against the saved remainder.
    /// The original source rows, prior allocations and issued invoices stay as
    /// they are.</summary>
    private async Task AllocateRemainderAsync()
    {
        // The index is taken before filtering, so `line` keeps each item's 1-based position in the
        // full items array. With remainders at positions 0 and 2, the lines are 1 and 3.
        var sources = A(_document, "items")
            .OfType<JObject>().Select((item, index) => (item, line: index + 1))
            .Where(x => D(x.item, "unallocated_amount") > 0).ToList();
        if (sources.Count == 0)
            throw new InvalidOperationException(
                T("Нема зачуван нераспределен остаток.", "There is no saved unallocated remainder."));
        var panel = new StackPanel { Spacing = 10 };
        var source = new ComboBox { Header = T("Изворна ставка и остаток", "Source item and remaining amount") };
        foreach (var value in sources)
            source.Items.Add($"{S(value.item, "name")} · {D(value.item, "unallocated_amount"):N2} MKD");
        source.SelectedIndex = 0;
        panel.Children.Add(source);
        Detail(panel, T("Се додава само нова распределба од зачуваниот остаток. Оригиналот, старите распределби и веќе издадените фактури остануваат зачувани со нивната историја.", "Append an allocation from the saved remainder. The original source, prior allocations and issued invoices retain their history."));
        // The default period runs from the first day of the current month to the day before the
        // first of the next month.
        var start = new DateTime(DateTime.Today.Year, DateTime.Today.Month, 1);
        var allocation = new JObject
        {
            ["period_from"] = start,
            ["period_to"] = start.AddMonths(1).AddDays(-1),
            ["amount"] = D(sources[0].item, "unallocated_amount"),
            ["fund_kind"] = "regular",
            ["allocation_method"] = "ownership_share"
        };
        // Readers from the main view are copied so the dialog can use `_readers` on its own. The
        // finally block puts them back even if the dialog throws.
        var saved = _readers.ToList();
        bool committed;
        try
        {
            _readers.Clear();
            // Marks where the allocation controls begin, so changing the source removes only those
            // controls and keeps the combo box and note.
            var rendered = panel.Children.Count;
            source.SelectionChanged += (_, _) =>
            {
                // Read runs against the current readers before they are cleared and the controls
                // rebuilt. The amount is then reset to the newly chosen source's remainder.
                Read();
                allocation["amount"] = D(sources[source.SelectedIndex].item, "unallocated_amount");
                while (panel.Children.Count > rendered) panel.Children.RemoveAt(rendered);
                _readers.Clear();
                RenderAllocation(panel, allocation, () => { }, false);
            };
            RenderAllocation(panel, allocation, () => { }, false);
            var dialog = new ContentDialog
            {
                XamlRoot = XamlRoot,
                Title = T("Дораспределба на остаток", "Remaining cost allocation"),
                Content = new ScrollViewer { Content = panel, MaxHeight = 640 },
                PrimaryButtonText = T("Зачувај распределба", "Save allocation"),
                CloseButtonText = T("Откажи", "Cancel")
            };
            committed = await dialog.ShowAsync() == ContentDialogResult.Primary;
            // Read runs only when the user saves; cancelling discards the dialog's values.
            if (committed) Read();
        }
        finally
        {
            // Restores the main view's readers whether the dialog was saved, cancelled or failed.
            _readers.Clear();
            _readers.AddRange(saved);
        }
        if (!committed) return;
        // Sends the document id, its version and the chosen source's 1-based line number. The
        // returned document replaces `_document`.
        _document = await _gateway.HousingAsync(_connection, "append_allocation", _building.ID, new JObject
        {
            ["document_id"] = I(_document, "id"),
            ["version"] = I(_document, "version"),
            ["line_number"] = sources[source.SelectedIndex].line,
            ["allocation"] = allocation
        });
        // The workspace is reloaded after the append so BuildSection renders from the updated
        // data.
        _workspace = await _gateway.HousingAsync(_connection, "workspace", _building.ID);
        BuildSection();
        _status.Text = T("Дораспределбата е заведена со историја.", "Allocation appended with history.");
    }
}
