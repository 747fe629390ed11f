/*
 * Shows a preview of one invoice session and prints it or saves it as a PDF. The constructor sets
 * up the title bar and fills the printer, page, scope and bank account lists, then starts the
 * first preview render. Each render draws one page to a PNG on a worker thread and shows it on the
 * UI thread. Page and bank account changes render again, while the print and PDF buttons pass the
 * current choices to VelriMexPrintService.PrintInvoice on a worker thread. _isClosed,
 * _previewRequest and _lifetimeCancellation stop late async work from touching the window after it
 * closes or from showing a stale page, and _isBusy lets only one print job run at a time.
 */
using System;
using System.Collections.Generic;
using System.Drawing.Printing;
using System.IO;
using System.Linq;
using System.Runtime.InteropServices;
using System.Runtime.InteropServices.WindowsRuntime;
using System.Threading;
using System.Threading.Tasks;
using BrileTra.Controls;
using BrileTra.Services;
using Microsoft.UI.Dispatching;
using Microsoft.UI.Windowing;
using Microsoft.UI.Xaml;
using Microsoft.UI.Xaml.Controls;
using Microsoft.UI.Xaml.Media.Imaging;
using Newtonsoft.Json;
using root.Printings;
using Windows.Foundation;
using Windows.Graphics;
using Windows.Storage;
using Windows.Storage.Pickers;
using Windows.Storage.Streams;
using WinRT.Interop;

namespace BrileTra.Views;

/// <summary>
/// Класа InvoicePrintWindow прикажува преглед на излезна фактура.
/// Дава можност за избор на печатач, страна, број на копии и жиро сметка, за печатење или зачувување како PDF.
/// </summary>
public sealed partial class InvoicePrintWindow : Window
{
    private readonly LocalizationService _localization;
    private readonly InvoicePrintSession _session;
    /// <summary>
    /// Cancelled once, when the window closes; renders pass its token to Task.Run, so a render
    /// asked for after closing is cancelled instead of run.
    /// </summary>
    private readonly CancellationTokenSource _lifetimeCancellation = new();

    /// <summary>
    /// Set only through SetBusy; while it is true PrintAsync returns at once, so a second click
    /// during a job does nothing.
    /// </summary>
    private bool _isBusy;
    /// <summary>
    /// Set once in the Closed handler and checked after each await, so finished async work never
    /// writes to the window's controls after close.
    /// </summary>
    private bool _isClosed;
    /// <summary>
    /// Counts render requests; a render shows its image only if its number is still the latest when
    /// it finishes.
    /// </summary>
    private int _previewRequest;

    public InvoicePrintWindow(
        LocalizationService localization,
        InvoicePrintSession session)
    {
        _localization = localization;
        _session = session;

        // Controls exist only after this call, so every access to named controls must come after
        // it.
        InitializeComponent();

        ExtendsContentIntoTitleBar = true;
        SetTitleBar(AppTitleBar.DragRegion);

        AppTitleBar.SetLanguage(_localization.CurrentLanguage);
        AppTitleBar.LanguageChanged += AppTitleBar_LanguageChanged;

        // User may be null; BuildDisplayName then returns an empty string.
        var user = _session.Company.Parent_Connection.User;

        AppTitleBar.SetLoggedUser(
            user,
            BuildDisplayName(user),
            _localization.RoleName(_session.Company.Parent_Connection));

        var iconPath = Path.Combine(AppContext.BaseDirectory, "Assets", "AppIcon.ico");
        if (File.Exists(iconPath))
            AppWindow.SetIcon(iconPath);

        if (AppWindow.Presenter is OverlappedPresenter presenter)
        {
            presenter.IsResizable = true;
            presenter.IsMaximizable = true;
            presenter.IsMinimizable = true;
        }

        AppWindow.Resize(new SizeInt32(1280, 820));

        AppWindow.Changed += AppWindow_Changed;

        // Sets the first caption inset; AppWindow_Changed keeps it current after resizes.
        AppTitleBar.UpdateCaptionInset(AppWindow.TitleBar.RightInset);

        Closed += InvoicePrintWindow_Closed;

        ApplyTexts();
        // Must run before the first render, which reads PageComboBox.SelectedIndex and the
        // renderer's bank account.
        LoadControls();

        // The task is discarded, so failures are handled only inside RenderPreviewSafelyAsync.
        _ = RenderPreviewSafelyAsync();
    }

    public event EventHandler? ClosedByUser;

    private void ApplyTexts()
    {
        Title = _localization.Translate("Печатење фактура", "Invoice printing");
        AppTitleBar.Title = Title;
        AppTitleBar.Subtitle = _localization.Translate(
            "Подготовка и преглед на излезна фактура",
            "Outgoing invoice preview and printing");

        // A null number shows as 0.
        DocumentTitleText.Text =
            $"{_localization.Translate("Фактура", "Invoice")} {_session.Document.Number ?? 0}";

        // A null date formats as the default DateTime, 01.01.0001.
        DocumentSubtitleText.Text =
            $"{_session.Document.Date.GetValueOrDefault():dd.MM.yyyy}  •  {_session.Document.Client_Name}";

        PrinterComboBox.Header = _localization.Translate("Печатач", "Printer");
        PageComboBox.Header = _localization.Translate("Страна", "Page");
        PrintScopeComboBox.Header = _localization.Translate("Печати", "Print range");
        CopiesNumberBox.Header = _localization.Translate("Број на копии", "Number of copies");
        BankAccountComboBox.Header = _localization.Translate("Жиро сметки", "Bank accounts");
        ContractCheckBox.Content = _localization.Translate("Договор", "Contract");
        ContractComboBox.Header = _localization.Translate("Избери договор", "Select contract");
        PrintButtonText.Text = _localization.Translate("Печати", "Print");
        StatusText.Text = _localization.Translate(
            "Фактурата е подготвена за печатење.",
            "The invoice is ready to print.");
    }

    /// <summary>
    /// Page and scope items are translated strings, so they are rebuilt along with the other texts.
    /// </summary>
    private void AppTitleBar_LanguageChanged(object? sender, TranslateX.LanguageX language)
    {
        _localization.SetLanguage(language);
        AppTitleBar.SetLanguage(language);
        ApplyTexts();
        ReloadLocalizedPageControls();
    }

    private void ReloadLocalizedPageControls()
    {
        // A selection of -1 becomes 0 so the choice can be restored after the lists are cleared.
        var selectedPage = Math.Max(0, PageComboBox.SelectedIndex);
        var selectedScope = Math.Max(0, PrintScopeComboBox.SelectedIndex);

        PageComboBox.Items.Clear();

        for (int i = 1; i <= _session.Renderer.PageCount; i++)
        {
            PageComboBox.Items.Add(
                $"{_localization.Translate("Страна", "Page")} {i}");
        }

        // Clamped to the new count: with 3 pages and page 5 (index 4) selected, index 2 is chosen;
        // with no pages it becomes -1.
        PageComboBox.SelectedIndex = Math.Min(selectedPage, PageComboBox.Items.Count - 1);

        PrintScopeComboBox.Items.Clear();
        PrintScopeComboBox.Items.Add(
            _localization.Translate("Цел документ", "Entire document"));
        PrintScopeComboBox.Items.Add(
            _localization.Translate("Избрана страна", "Selected page"));

        // Index 1 means the selected page only; PrintAsync treats any other index as the whole
        // document.
        PrintScopeComboBox.SelectedIndex = Math.Min(selectedScope, 1);

        // This list only ever holds one placeholder entry.
        ContractComboBox.Items.Clear();
        ContractComboBox.Items.Add(
            _localization.Translate("Нема достапни договори", "No contracts available"));
        ContractComboBox.SelectedIndex = 0;
    }

    private void LoadControls()
    {
        foreach (string printer in PrinterSettings.InstalledPrinters)
            PrinterComboBox.Items.Add(printer);

        // A new PrinterSettings carries the system default printer name; if it is not in the list,
        // IndexOf gives -1 and the first printer is chosen.
        var defaultPrinter = new PrinterSettings().PrinterName;
        PrinterComboBox.SelectedIndex = Math.Max(
            0,
            PrinterComboBox.Items.IndexOf(defaultPrinter));

        ReloadLocalizedPageControls();

        foreach (var account in _session.Company.Bank_Accounts.List)
            BankAccountComboBox.Items.Add(FormatBankAccount(account));

        // With no accounts the list stays unselected (-1).
        BankAccountComboBox.SelectedIndex = BankAccountComboBox.Items.Count > 0 ? 0 : -1;
    }

    private async Task RenderPreviewAsync()
    {
        if (_isClosed)
            return;

        var cancellationToken = _lifetimeCancellation.Token;
        // Numbered before the first await, so any render started later raises the counter and
        // makes this one stale.
        var request = ++_previewRequest;
        // Read on the UI thread, since controls cannot be read inside the worker task.
        var pageIndex = Math.Max(0, PageComboBox.SelectedIndex);

        var pngBytes = await Task.Run(() =>
        {
            // The bitmap uses the document's page size in pixels, matching the Pixel unit passed
            // to RenderPage.
            using var bitmap = new System.Drawing.Bitmap(InvoicePrintDocumentX.PageWidth, InvoicePrintDocumentX.PageHeight);
            using var graphics = System.Drawing.Graphics.FromImage(bitmap);

            // One render of the session at a time: selection changes start overlapping renders,
            // and libgdiplus (System.Drawing off Windows) does not survive them.
            lock (_session.Renderer)
                _session.Renderer.RenderPage(
                    graphics,
                    pageIndex,
                    System.Drawing.GraphicsUnit.Pixel);

            using var stream = new MemoryStream();
            bitmap.Save(stream, System.Drawing.Imaging.ImageFormat.Png);

            // Only the byte array leaves the worker; the bitmap, graphics and stream are disposed
            // there.
            return stream.ToArray();
        }, cancellationToken);

        // Closing can happen during any await, so this check repeats after each one.
        if (_isClosed || cancellationToken.IsCancellationRequested)
            return;

        using var preview = new InMemoryRandomAccessStream();

        // Written straight to the stream: a DataWriter would close the stream when disposed, and
        // Uno has no DataWriter.DetachStream to keep it open.
        await preview.WriteAsync(pngBytes.AsBuffer());
        await preview.FlushAsync();

        if (_isClosed || cancellationToken.IsCancellationRequested)
            return;

        // Writing left the position at the end; rewinding lets SetSourceAsync read the whole PNG.
        preview.Seek(0);

        var image = new BitmapImage();
        await image.SetSourceAsync(preview);

        if (_isClosed || cancellationToken.IsCancellationRequested)
            return;

        // Overlapping renders from quick page changes can finish out of order, so only the latest
        // request shows its page.
        if (request != _previewRequest)
            return;

        PreviewImage.Source = image;
    }

    /// <summary>
    /// Failures are ignored only when the window has closed; any other failure stays on the
    /// returned task.
    /// </summary>
    private async Task RenderPreviewSafelyAsync()
    {
        try
        {
            await RenderPreviewAsync();
        }
        catch (OperationCanceledException) when (_isClosed)
        {
        }
        catch (Exception) when (_isClosed)
        {
        }
    }

    private async void PageComboBox_SelectionChanged(
        object sender,
        SelectionChangedEventArgs e)
    {
        // Clearing the items in ReloadLocalizedPageControls leaves index -1, and that change is
        // skipped here.
        if (_isClosed || PreviewImage is null || PageComboBox.SelectedIndex < 0)
            return;

        try
        {
            await RenderPreviewAsync();
        }
        catch (OperationCanceledException) when (_isClosed)
        {
        }
    }

    private async void BankAccountComboBox_SelectionChanged(
        object sender,
        SelectionChangedEventArgs e)
    {
        if (_isClosed)
            return;

        var index = BankAccountComboBox.SelectedIndex;

        // The combo box was filled from this list in order, so its index selects the same account.
        if (index < 0 || index >= _session.Company.Bank_Accounts.List.Count)
            return;

        // Later renders and print jobs use the account set here.
        _session.Renderer.BankAccount = _session.Company.Bank_Accounts.List[index];

        if (PreviewImage is not null)
        {
            try
            {
                await RenderPreviewAsync();
            }
            catch (OperationCanceledException) when (_isClosed)
            {
            }
        }
    }

    private async void PrintButton_Click(object sender, RoutedEventArgs e)
    {
        // Null when no printer is installed or none is selected.
        var printer = PrinterComboBox.SelectedItem as string;

        if (printer is null)
            return;

        await PrintAsync(printer, null);
    }

    private async void PdfButton_Click(object sender, RoutedEventArgs e)
    {
        var picker = new FileSavePicker
        {
            SuggestedFileName = $"Фактура_{_session.Document.Number ?? 0}"
        };

        picker.FileTypeChoices.Add("PDF", new[] { ".pdf" });
        InitializeWithWindow.Initialize(picker, WindowNative.GetWindowHandle(this));

        var file = await picker.PickSaveFileAsync();

        if (file is null)
            return;

        // The PDF is produced through the PDF printer (Windows' "Microsoft Print to PDF" unless
        // set otherwise), with the chosen path as the print output file.
        await PrintAsync(PdfOutput.PrinterName, file.Path);
    }

    private async Task PrintAsync(string printer, string? outputFileName)
    {
        if (_isBusy)
            return;

        SetBusy(true);

        try
        {
            // An empty NumberBox gives NaN, which means 1 copy; other values are truncated, so 2.7
            // gives 2.
            var copies = double.IsNaN(CopiesNumberBox.Value)
                ? 1
                : (int)CopiesNumberBox.Value;

            // Any index other than 1, including -1, prints all pages.
            var printAllPages = PrintScopeComboBox.SelectedIndex != 1;
            var selectedPage = Math.Max(0, PageComboBox.SelectedIndex);

            // All inputs are read on the UI thread first; only the print call runs on the worker.
            await Task.Run(() =>
                VelriMexPrintService.PrintInvoice(
                    _session,
                    printer,
                    copies,
                    printAllPages,
                    selectedPage,
                    outputFileName));

            if (_isClosed)
                return;

            // A set output path means the PDF route, so the message depends on it.
            StatusText.Text = string.IsNullOrWhiteSpace(outputFileName)
                ? _localization.Translate(
                    "Фактурата е испратена на печатење.",
                    "The invoice was sent to the printer.")
                : _localization.Translate(
                    "PDF фактурата е зачувана.",
                    "The PDF invoice was saved.");
        }
        catch (Exception ex)
        {
            // The exception message is shown in the status line instead of being rethrown.
            if (!_isClosed)
                StatusText.Text = ex.Message;
        }
        finally
        {
            // Skipped after close, since the controls no longer need updating.
            if (!_isClosed)
                SetBusy(false);
        }
    }

    private void SetBusy(bool value)
    {
        _isBusy = value;
        BusyRing.IsActive = value;
        PrintButton.IsEnabled = !value;
        PdfButton.IsEnabled = !value;
    }

    private static string FormatBankAccount(root.Bank_Account account)
    {
        // Blank parts are dropped: an account number with no bank shows the number alone, and if
        // both are blank a dash is shown.
        var text = string.Join(
            " • ",
            new[] { account.Account, account.Bank }
                .Where(v => !string.IsNullOrWhiteSpace(v)));

        return string.IsNullOrWhiteSpace(text) ? "—" : text;
    }

    private void AppWindow_Changed(
        AppWindow sender,
        AppWindowChangedEventArgs args)
    {
        if (_isClosed)
            return;

        // The update is queued to the UI dispatcher and checks _isClosed again when it runs, since
        // the window may close before then.
        DispatcherQueue.TryEnqueue(() =>
        {
            if (!_isClosed)
                AppTitleBar.UpdateCaptionInset(AppWindow.TitleBar.RightInset);
        });
    }

    private void InvoicePrintWindow_Closed(object sender, WindowEventArgs args)
    {
        // Makes the cleanup run only once.
        if (_isClosed)
            return;

        _isClosed = true;
        // Cancelled before anything else is detached, so pending renders stop at their next check.
        _lifetimeCancellation.Cancel();

        AppWindow.Changed -= AppWindow_Changed;
        AppTitleBar.LanguageChanged -= AppTitleBar_LanguageChanged;
        Closed -= InvoicePrintWindow_Closed;

        // Listeners are told only after the window has detached its own handlers.
        ClosedByUser?.Invoke(this, EventArgs.Empty);
    }

    private static string BuildDisplayName(root.User? user)
    {
        if (user is null)
            return string.Empty;

        // Name and surname are joined, leaving out blank parts; if both are blank, Username is
        // used, or an empty string if it is null.
        var combined = string.Join(
            " ",
            new[] { user.Name, user.Surname }
                .Where(v => !string.IsNullOrWhiteSpace(v)));

        return string.IsNullOrWhiteSpace(combined)
            ? user.Username ?? string.Empty
            : combined;
    }
}
