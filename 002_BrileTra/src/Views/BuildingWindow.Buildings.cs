/*
 * Handles a building's money and invoice workflow: per-resident debts, generating invoice PDFs for
 * a month, deleting and reversing invoices, filtering and drawing the invoice list, and fund
 * balances and payouts. LoadBuildingLedgerAsync turns invoices, invoice items and payments into
 * _residentDebts, and RefreshResidentDebtsAsync chains it with redrawing the residents and
 * reloading the fund. Each operation that changes invoices (AddInvoicesAsync, DeleteInvoiceAsync,
 * ReverseSelectedInvoiceAsync) ends with AssignInvoiceNumbersAsync where it runs, then
 * LoadInvoicesAsync and RefreshResidentDebtsAsync. ApplyInvoiceFilter narrows _invoices into
 * _visibleInvoices by date, paid status and scope, and RenderInvoices draws the list while
 * _suppressInvoiceSelection is set.
 */
using BrileTra.Pdf;
using BrileTra.Services;
using Microsoft.UI.Text;
using Microsoft.UI.Xaml;
using Microsoft.UI.Xaml.Controls;
using Microsoft.UI.Xaml.Media;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using root;
using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Text.Json;
using System.Threading.Tasks;
using Windows.Storage;
using Path = System.IO.Path;

namespace BrileTra.Views;

public sealed partial class BuildingWindow
{
    /// <summary>
    /// Builds _residentDebts as each resident's charged total minus paid total. It maps invoices to
    /// residents, reads the building's unarchived payments, loads the invoice items for every known
    /// uid in batches, sums quantity × price per resident, and subtracts summed payments.
    /// </summary>
    private async Task LoadBuildingLedgerAsync()
    {
        // Invoices that share a uid collapse into one entry, whose resident is the client_id of
        // the first invoice in the group; a uid of zero or less is ignored.
        var invoiceResidents = _allBuildingInvoices
            .Where(invoice => Integer(invoice, "uid") > 0)
            .GroupBy(invoice => Integer(invoice, "uid"))
            .ToDictionary(group => group.Key, group => Integer(group.First(), "client_id"));
        var paymentRows = await _gateway.ReadRowsAsync(
            _connection,
            "managed_object_payments",
            $"object_id = {_building!.ID} and (archived is null or archived = 0)");
        _buildingPayments = paymentRows.ToList();
        // Payment uids join the invoice uids so their items are also fetched, and Distinct keeps
        // each uid in only one query.
        var invoiceIds = invoiceResidents.Keys
            .Concat(_buildingPayments.Select(payment => Integer(payment, "uid")))
            .Where(uid => uid > 0)
            .Distinct()
            .ToList();
        // The list is reset before the batches append to it, so a repeated load does not double
        // the items.
        _buildingInvoiceItems = [];
        // Each query carries at most 200 uids in its IN list; 450 uids give three reads of 200,
        // 200 and 50. An empty uid list runs no query and leaves no items.
        foreach (var batch in invoiceIds.Chunk(200))
        {
            var where = $"uid in ({string.Join(",", batch)}) and (archived is null or archived = 0)";
            _buildingInvoiceItems.AddRange(await _gateway.ReadRowsAsync(
                _connection,
                "outgoing_invoice_items",
                where));
        }
        var charged = new Dictionary<int, decimal>();
        foreach (var item in _buildingInvoiceItems)
        {
            var uid = Integer(item, "uid");
            // Only items whose uid belongs to a loaded invoice count, so items fetched through a
            // payment uid with no matching invoice add no charge.
            if (!invoiceResidents.TryGetValue(uid, out var invoiceResidentId))
                continue;
            // The item's own client_id wins when positive; otherwise the invoice's resident is
            // used. An item with client_id 0 on an invoice for resident 7 is charged to resident
            // 7.
            var residentId = Integer(item, "client_id") is > 0 and var itemResidentId
                ? itemResidentId
                : invoiceResidentId;
            // When neither the item nor the invoice names a positive resident, the charge is
            // dropped.
            if (residentId <= 0) continue;
            // Quantity 3 at price 150 adds 450 to that resident's running total.
            charged[residentId] = charged.GetValueOrDefault(residentId) +
                Decimal(item, "quantity") * Decimal(item, "price_out");
        }
        // Payments are grouped by their own resident_id, not by invoice, and payments without a
        // positive resident are left out.
        var paid = _buildingPayments
            .Where(payment => Integer(payment, "resident_id") > 0)
            .GroupBy(payment => Integer(payment, "resident_id"))
            .ToDictionary(group => group.Key, group => group.Sum(payment => Decimal(payment, "amount")));
        // Every resident in _residents gets an entry, with missing totals counted as zero: charged
        // 450 and paid 300 give a debt of 150, and a resident with neither gives 0. Totals for ids
        // outside _residents are dropped.
        _residentDebts = _residents.ToDictionary(
            resident => resident.ID,
            resident => charged.GetValueOrDefault(resident.ID) - paid.GetValueOrDefault(resident.ID));
    }

    /// <summary>
    /// The ledger is rebuilt before the residents are redrawn, and the fund is reloaded last.
    /// </summary>
    private async Task RefreshResidentDebtsAsync()
    {
        await LoadBuildingLedgerAsync();
        RenderResidents();
        await LoadFundAsync();
    }

    /// <summary>
    /// In resident scope the selected resident's id is passed on, which may be null if none is
    /// selected; building scope always passes null.
    /// </summary>
    private Task OpenInvoicePreparationWindowAsync()
    {
        int? preparationResidentId = _invoiceScope == InvoiceScopeResident
            ? SelectedResident()?.ID
            : null;
        // The new window gets its own localization service set to the current language rather than
        // this window's instance.
        var trialLocalization = new LocalizationService();
        trialLocalization.SetLanguage(_localization.CurrentLanguage);
        var window = new HousingOperationsWindow(
            trialLocalization,
            _gateway,
            _connection,
            _building!,
            "billing",
            preparationResidentId);
        // The window is only activated; the method then returns an already completed task.
        window.Activate();
        return Task.CompletedTask;
    }

    /// <summary>
    /// Runs AddInvoicesAsync through RunAsync, with the accepted year and month used as the
    /// starting dates of its dialog.
    /// </summary>
    private async void InvoicePreparationWindow_PreparationAccepted(
        object? sender,
        InvoicePreparationAcceptedEventArgs e) =>
        await RunAsync(() => AddInvoicesAsync(e.Year, e.Month));

    private void InvoicePreparationWindow_Closed(
        object sender,
        WindowEventArgs args)
    {
        // A second Closed call, or one after the reference is cleared, does nothing.
        if (_invoicePreparationWindow is null)
            return;

        // Both handlers are detached before the reference is dropped, so the closed window no
        // longer calls into this one.
        _invoicePreparationWindow.PreparationAccepted -= InvoicePreparationWindow_PreparationAccepted;
        _invoicePreparationWindow.Closed -= InvoicePreparationWindow_Closed;
        _invoicePreparationWindow = null;
        // The parent window is shown again only while this window is still open; the parent
        // reference is cleared either way.
        if (!_isClosed && _invoicePreparationParent is not null)
        {
            _invoicePreparationParent.AppWindow.Show();
            _invoicePreparationParent.Activate();
        }
        _invoicePreparationParent = null;
    }

    /// <summary>
    /// Generates invoices for one period. It asks for the dates and, in resident scope, a resident;
    /// checks for the two PDF component files; blocks on an unpaid charge; resolves the archive
    /// folder; then for each resident creates an invoice and PDF in every archive folder before
    /// renumbering and refreshing.
    /// </summary>
    private async Task AddInvoicesAsync(int? initialYear = null, int? initialMonth = null)
    {
        // With no selected services nothing is asked and nothing is created.
        if (SelectedServices().Count == 0)
        {
            await ShowMessageAsync(T("Нема услуги за овој период.", "No services exist for this period."));
            return;
        }
        // Both pickers start on the first day of the given year and month at zero offset; a null
        // year or month falls back to today's.
        DateTimeOffset initialDate = new(initialYear ?? DateTime.Today.Year, initialMonth ?? DateTime.Today.Month, 1, 0, 0, 0, TimeSpan.Zero);
        var datePanel = new StackPanel { Spacing = 0 };
        var fromDate = new CalendarDatePicker
        {
            Date = initialDate,
            PlaceholderText = T("Претходна сметка", "Previous statement"),
            HorizontalAlignment = HorizontalAlignment.Stretch
        };
        var toDate = new CalendarDatePicker
        {
            Date = initialDate,
            PlaceholderText = T("Нова сметка", "New statement"),
            HorizontalAlignment = HorizontalAlignment.Stretch
        };
        datePanel.Children.Add(InlineFieldHeader(T("Претходна сметка", "Previous statement"), top: 0));
        datePanel.Children.Add(fromDate);
        datePanel.Children.Add(InlineFieldHeader(T("Нова сметка", "New statement")));
        datePanel.Children.Add(toDate);
        ComboBox? residentSelector = null;
        // The resident picker is added only in resident scope and when the dialog host has a
        // XamlRoot. Without the picker, resident scope later finds no resident and stops with the
        // "Select a resident" message.
        if (ContentDialogHost is not null && ContentDialogHost.XamlRoot is not null && _invoiceScope == InvoiceScopeResident)
        {
            residentSelector = new ComboBox
            {
                HorizontalAlignment = HorizontalAlignment.Stretch,
                DisplayMemberPath = nameof(Resident.Display_Name),
                ItemsSource = _residents,
                SelectedItem = SelectedResident()
            };
            datePanel.Children.Add(InlineFieldHeader(T("Станар", "Resident")));
            datePanel.Children.Add(residentSelector);
        }
        // The returned folder must contain both pdf_invoice.dll and pdf_vol.dll; a null result
        // stops with a prompt.
        var pdfFolder = await DesktopFolder("pdf_invoice.dll", "pdf_vol.dll");
        if (pdfFolder is null)
        {
            await ShowMessageAsync(T(
                "Изберете ја папката каде се наоѓаат pdf_invoice.dll и pdf_vol.dll.",
                "Choose the folder that contains pdf_invoice.dll and pdf_vol.dll."));
            return;
        }
        var invoicePdf = Path.Combine(pdfFolder.Path, "pdf_invoice.dll");
        var periodicPdf = Path.Combine(pdfFolder.Path, "pdf_vol.dll");
        // A folder missing either file stops here before any dialog is shown.
        if (!File.Exists(invoicePdf) || !File.Exists(periodicPdf))
        {
            await ShowMessageAsync(T(
                "Во избраната папка недостасуваат pdf_invoice.dll и/или pdf_vol.dll. Изберете ја папката каде се наоѓаат повторно.",
                "pdf_invoice.dll and/or pdf_vol.dll is missing from the selected folder. Choose that folder again."));
            return;
        }
        var dialog = new ContentDialog
        {
            Title = T("Внесување фактури", "Add invoices"),
            PrimaryButtonText = T("OK", "OK"),
            CloseButtonText = T("Откажи", "Cancel"),
            DefaultButton = ContentDialogButton.Primary,
            XamlRoot = ContentDialogHost!.XamlRoot,
            Content = datePanel
        };
        // Cancel, or a picker left without a date, returns with no message.
        if (await dialog.ShowAsync() != ContentDialogResult.Primary || fromDate.Date is not { } selectedFrom || toDate.Date is not { } selectedTo)
            return;
        // Only the calendar date is kept; time and offset are dropped.
        var from = new DateTime(selectedFrom.Year, selectedFrom.Month, selectedFrom.Day);
        var to = new DateTime(selectedTo.Year, selectedTo.Month, selectedTo.Day);
        // Both dates must fall in the same month with the start not after the end. Day 1 to day 31
        // of one month passes; any pair crossing a month boundary fails.
        if (from > to || from.Year != to.Year || from.Month != to.Month)
        {
            await ShowMessageAsync(T("Периодите мора да бидат во истиот месец.", "The statement dates must be in the same month."));
            return;
        }
        // Building scope uses every resident; resident scope uses only the one picked in the
        // dialog.
        var residents = _invoiceScope == InvoiceScopeResident
            ? residentSelector?.SelectedItem is Resident selected ? [selected] : []
            : _residents;
        if (residents.Count == 0)
        {
            await ShowMessageAsync(T("Изберете станар.", "Select a resident."));
            return;
        }
        // Generation stops while any charge up to the end date is unpaid. Overpayment is capped at
        // the charge, so the result is never negative: charged 1000 and paid 1200 give 0 and
        // continue, while charged 1000 and paid 750 give 250 and stop.
        var chargedAmount = await _gateway.ReadInvoicedAmountAsync(_connection, _building!.ID, to, cancellationToken: default);
        var outstandingCharge = Math.Round(chargedAmount - Math.Min(_buildingPaidAmount, chargedAmount), 2);
        if (outstandingCharge > 0)
        {
            BrileTra.Services.AppLogger.Warning(
                $"Database PDF generation blocked for building {_building.ID}: outstanding charge {outstandingCharge:0.00}.");
            await ShowMessageAsync(T(
                $"Не може да се внесат нови фактури додека има задолжување. Валидираната состојба е задолжена {chargedAmount:0.00}, уплатено {_buildingPaidAmount:0.00}, задолжено непокриено {outstandingCharge:0.00} ден.",
                $"New invoices cannot be added while a charge is outstanding. Validated balance is charged {chargedAmount:0.00}, paid {_buildingPaidAmount:0.00}, outstanding {outstandingCharge:0.00} den."));
            return;
        }
        // The building's saved invoice folder is preferred. If opening it throws, the warning is
        // logged and pdfFolder keeps the component folder chosen earlier.
        try
        {
            if (!string.IsNullOrWhiteSpace(_building.InvoiceFolder))
            {
                var invoiceFolder = await StorageFolder.GetFolderFromPathAsync(_building.InvoiceFolder);
                pdfFolder = invoiceFolder;
            }
            else
            {
                pdfFolder = await DesktopFolder("pdf_invoice.dll", "pdf_vol.dll");
            }
        }
        catch (Exception exception)
        {
            AppLogger.Warning($"Saved invoice folder for building {_building.ID} could not be opened.", exception);
        }
        // A null here, for example from the desktop prompt, stops before anything is saved.
        if (pdfFolder is null)
        {
            await ShowMessageAsync(T(
                "Изберете папка за зачувување на фактурите.",
                "Choose a folder for the saved invoice PDFs."));
            return;
        }
        // The chosen folder path is stored with the building's existing InvoiceMonths before any
        // invoice is created.
        await _gateway.UpdateInvoiceArchiveSettingsAsync(
            _connection,
            _building.ID,
            pdfFolder.Path,
            _building.InvoiceMonths);

        // created and replaced grow once per folder written, so with two archive folders one
        // resident adds two; skipped grows once per resident.
        int created = 0, replaced = 0, skipped = 0;
        var generatedInvoiceAmounts = new List<decimal>();
        foreach (var resident in residents)
        {
            // A service without both From and To always applies. Otherwise its range must overlap
            // the statement period, with the resident's own From and To used when set and the
            // service's bounds used when not. Only lines whose computed quantity is above zero are
            // kept.
            var items = _services.Where(service =>
                    !service.From.HasValue || !service.To.HasValue ||
                    (resident.From ?? service.From.Value) <= to && (resident.To ?? service.To.Value) >= from)
                .Select(service => (service, detail: ChargeDetail(service, resident, from, to)))
                .Where(item => item.detail.Quantity > 0)
                .ToList();
            // A resident with no billable line is skipped without any database call.
            if (items.Count == 0)
            {
                skipped++;
                continue;
            }

            // An existing invoice for this resident, building and end date is replaced unless it
            // is posted; a posted one makes the resident skipped.
            var existing = await _gateway.FindInvoiceAsync(_connection, _building.ID, resident.ID, to, cancellationToken: default);
            var isReplacement = existing is not null && !IsPostedInvoice(existing);
            if (existing is not null && IsPostedInvoice(existing))
            {
                skipped++;
                continue;
            }
            // Each InvoiceMonths path plus the chosen folder gets its own invoice and PDF.
            // Distinct ignores case, so the same path written in two casings is used once.
            foreach (var folderPath in _building.InvoiceMonths.Append(pdfFolder.Path).Distinct(StringComparer.OrdinalIgnoreCase))
            {
                try
                {
                    var folder = await StorageFolder.GetFolderFromPathAsync(folderPath);
                    // Each folder gets a subfolder named after the end date's year and month,
                    // opened if it already exists.
                    var monthFolder = isReplacement
                        ? await folder.CreateFolderAsync(to.ToString("yyyy-MM"), CreationCollisionOption.OpenIfExists)
                        : await folder.CreateFolderAsync(to.ToString("yyyy-MM"), CreationCollisionOption.OpenIfExists);
                    // existingUid is 0 when there is no earlier invoice or it has no uid, and then
                    // no old file is looked for.
                    var existingUid = existing?.GetValue("uid")?.ToObject<int?>() ?? 0;
                    if (existingUid > 0)
                    {
                        // The earlier PDF, named from its uid, is removed if found. Any failure
                        // here is swallowed so that generation goes on.
                        try
                        {
                            var oldName = $"invoice_{existingUid}.pdf";
                            if (await monthFolder.TryGetItemAsync(oldName) is StorageFile oldFile)
                                await oldFile.DeleteAsync();
                        }
                        catch
                        {
                        }
                    }
                    // The balance is read as of the day after the period end. The existing uid is
                    // passed only when replacing and is null otherwise.
                    var balance = await _gateway.ReadResidentBalanceAsync(_connection, resident.ID, to.AddDays(1), isReplacement && existingUid > 0 ? existingUid : null, default);
                    var amount = items.Sum(item => item.detail.Amount);
                    // A new GUID file name means the fresh PDF never collides with the uid-named
                    // file deleted above.
                    var fileName = $"invoice_{Guid.NewGuid():N}.pdf";
                    var filePath = Path.Combine(monthFolder.Path, fileName);
                    // The invoice number starts at 0, and AssignInvoiceNumbersAsync runs after the
                    // loop. The total before tax adds the saved balance to this period's lines:
                    // 1200 in lines and 300 balance give 1500. Line detail text is filled only for
                    // the consumption-table template, and a replacement carries a duplicate
                    // notice.
                    var input = new InvoicePdfInput
                    {
                        InvoiceNumber = 0,
                        InvoiceDate = to,
                        PeriodFrom = from,
                        PeriodTo = to,
                        ManagedObject = new ManagedObjectSnapshot
                        {
                            Name = _building.Name,
                            TaxId = _building.TaxID,
                            Address = _building.Address,
                            CityId = _building.CityID,
                            OwnerResidentId = _building.Owner_UID,
                            RepresentativeResidentId = _building.Rep_UID,
                            BillingRepresentativeResidentId = _building.InvoiceRep_UID,
                            BankName = _building.BankName,
                            BankAccount = _building.BankAccount,
                            BillingAccountNumber = _building.Account,
                            CheckDigit = _building.CheckDigit,
                            FiscalRegistrationNumber = _building.FiscalRegistrationNumber,
                            TaxRate = _building.TaxRate,
                            InvoiceTemplate = _building.InvoiceTemplate,
                            StorageFolderPath = monthFolder.Path,
                            PdfFileName = fileName
                        },
                        ResidentId = resident.ID,
                        ResidentInvoiceNumber = await _gateway.ResidentInvoiceNumberForManagedObjectAsync(_connection, resident.ID, _building.ID),
                        Services = items.Select(item => new InvoiceServiceLine
                        {
                            Name = item.service.Name,
                            Quantity = item.detail.Quantity,
                            Price = item.detail.Price,
                            DetailText = SelectedPdfTemplate() == InvoicePdfTemplate.ConsumptionTable ? item.detail.Description : null
                        }).ToList(),
                        CurrentTotal = amount,
                        SavedBalance = balance,
                        TotalBeforeTax = amount + balance,
                        AddDuplicateNotice = isReplacement
                    };
                    // The counters move only after CreateInvoiceAsync returns, so a failing create
                    // counts as neither created nor replaced.
                    var database = await _gateway.CreateInvoiceAsync(_connection, input);
                    var invoiceUid = database.InvoiceUid;
                    if (existing is null)
                        created++;
                    else
                        replaced++;
                    // The written PDF is read back and its SHA-256, as hex, is stored with the
                    // folder, file name, number, replacement flag and user. If this fails, the
                    // invoice stays saved and counted, and the user is told.
                    try
                    {
                        var pdf = await File.ReadAllBytesAsync(database.Input.ManagedObject.InvoicePdfPath!);
                        var hash = Convert.ToHexString(System.Security.Cryptography.SHA256.HashData(pdf));
                        await _gateway.RecordInvoiceGenerationAsync(
                            _connection,
                            invoiceUid,
                            database.Input.ManagedObject.StorageFolderPath!,
                            database.Input.ManagedObject.PdfFileName!,
                            database.Input.InvoiceNumber,
                            isReplacement,
                            Environment.UserName,
                            hash);
                    }
                    catch (Exception exception)
                    {
                        AppLogger.Error($"Invoice {database.InvoiceUid} was saved but generation verification failed.", exception);
                        await ShowMessageAsync(T(
                            "Фактурата е внесена, но потврдата за генерирање не можеше да се зачува. Проверете ги дневниците за деталите.",
                            "The invoice was saved, but the generation receipt could not be recorded. Check the logs for details."));
                    }
                    // The amount is recorded only after a successful create; an exception before
                    // this point is caught below, and the next folder is still tried.
                    generatedInvoiceAmounts.Add(amount);
                }
                catch (Exception exception)
                {
                    AppLogger.Error($"Invoice generation failed for resident {resident.ID} in '{folderPath}'.", exception);
                    await ShowMessageAsync(T(
                        $"Фактурата не беше генерирана за: {folderPath}",
                        $"The invoice was not generated in: {folderPath}"));
                }
            }
        }
        // Numbering, reload and debt refresh run once after all residents. The audit of the
        // generated amounts is started without being awaited.
        await _gateway.AssignInvoiceNumbersAsync(_connection);
        await LoadInvoicesAsync();
        _ = DispatchFreshRangeAuditsAsync(generatedInvoiceAmounts, InvoiceBatchAuditSources);
        await RefreshResidentDebtsAsync();
        await ShowMessageAsync(T(
            $"Нови фактури: {created}\nЗаменети фактури: {replaced}\nПрескокнати: {skipped}",
            $"New invoices: {created}\nReplaced invoices: {replaced}\nSkipped: {skipped}"));
    }

    /// <summary>
    /// Five columns: a star-sized first column followed by fixed widths of 120, 120, 90 and 105.
    /// </summary>
    private static Grid NewInvoiceDraftGrid()
    {
        var grid = new Grid { ColumnSpacing = 10 };
        grid.ColumnDefinitions.Add(new() { Width = new GridLength(1, GridUnitType.Star) });
        grid.ColumnDefinitions.Add(new() { Width = new GridLength(120) });
        grid.ColumnDefinitions.Add(new() { Width = new GridLength(120) });
        grid.ColumnDefinitions.Add(new() { Width = new GridLength(90) });
        grid.ColumnDefinitions.Add(new() { Width = new GridLength(105) });
        return grid;
    }

    /// <summary>
    /// The decimal value is shown as a double, and the box rejects values below zero and hides its
    /// spin buttons.
    /// </summary>
    private static NumberBox DraftNumberBox(decimal value) => new()
    {
        Value = (double)value,
        Minimum = 0,
        SpinButtonPlacementMode = NumberBoxSpinButtonPlacementMode.Hidden,
        HorizontalAlignment = HorizontalAlignment.Stretch,
        HorizontalContentAlignment = HorizontalAlignment.Right
    };

    private static void AddDraftHeader(
        Grid grid,
        string text,
        int column,
        TextAlignment alignment = TextAlignment.Left)
    {
        // Builds a semibold header and places it in the given column of the grid, aligned as
        // asked.
        var header = new TextBlock
        {
            Text = text,
            FontWeight = FontWeights.SemiBold,
            TextAlignment = alignment,
            VerticalAlignment = VerticalAlignment.Center
        };
        Grid.SetColumn(header, column);
        grid.Children.Add(header);
    }

    // ───────────────────── Invoices ─────────────────────
    private async Task DeleteInvoiceAsync()
    {
        // Deletes the selected invoice after confirmation. Posted invoices are refused. The
        // invoice is reread first so only a still-active row is deleted; its PDF is then removed
        // if the file exists, and the list is renumbered and reloaded.
        if (SelectedInvoice() is not {} invoice)
            return;
        if (IsPostedInvoice(invoice))
        {
            await ShowMessageAsync(T(
                "Сторнираната фактура не се брише. Изработете стандардна фактура на нули со ист период.",
                "A posted reversal cannot be deleted. Generate a standard zero invoice for the same period."));
            return;
        }
        // The dialog names the invoice's resident, falling back to the building's display name and
        // then to an empty string.
        var resident = _residents.FirstOrDefault(item => item.ID == Integer(invoice, "client_id"))?.Display_Name
                       ?? _building?.Display_Name ?? string.Empty;
        ContentDialog dialog = new()
        {
            Title = T("Бришење фактура", "Delete invoice"),
            Content = T($"Фактура {Integer(invoice,"number"):0}\n\n{resident}", $"Invoice {Integer(invoice,"number"):0}\n\n{resident}"),
            PrimaryButtonText = T("OK", "OK"),
            CloseButtonText = T("Откажи", "Cancel"),
            DefaultButton = ContentDialogButton.Primary,
            XamlRoot = WindowRoot.XamlRoot
        };
        if (await dialog.ShowAsync() != ContentDialogResult.Primary)
            return;
        try
        {
            // If the invoice is gone, the list is reloaded and nothing is deleted.
            var freshInvoice = await ReloadInvoiceForPostingAsync(invoice);
            if (freshInvoice is null)
            {
                await LoadInvoicesAsync();
                return;
            }
            // Deletion uses the reread row's id, not the possibly stale one in the list.
            await _gateway.DeleteRowAsync(_connection, "outgoing_invoices", Integer(freshInvoice, "id"));
            var filePath = freshInvoice["pdf_file_path"]?.Value<string>();
            if (!string.IsNullOrWhiteSpace(filePath) && File.Exists(filePath))
                File.Delete(filePath);
            await _gateway.AssignInvoiceNumbersAsync(_connection);
            await LoadInvoicesAsync();
            await RefreshResidentDebtsAsync();
        }
        catch (Exception exception)
        {
            // Any failure in reread, delete, file removal or reload is shown as its message and
            // nothing further runs.
            await ShowMessageAsync(exception.Message);
        }
    }

    /// <summary>
    /// Posts the selected invoice together with a reversal after confirmation. It is refused if
    /// already posted or if its PDF status is not "generated" (case ignored). On success it
    /// generates PDFs when the building has an invoice folder, reloads invoices, debts and fund,
    /// and audits a changed cash balance.
    /// </summary>
    private async Task ReverseSelectedInvoiceAsync()
    {
        if (SelectedInvoice() is not {} selectedInvoice)
            return;
        if (IsPostedInvoice(selectedInvoice))
        {
            await ShowMessageAsync(T(
                "Фактурата е веќе сторнирана.",
                "The invoice has already been posted as negative."));
            return;
        }
        if (!string.Equals(selectedInvoice["pdf_generation_status"]?.Value<string>(), "generated", StringComparison.OrdinalIgnoreCase))
        {
            await ShowMessageAsync(T(
                "Сторнирањето е дозволено само откако PDF-от е генериран и архивиран. Генерирајте ги фактурите, освежете ја листата и обидете се повторно.",
                "Posting may happen only after the PDF has been generated and archived. Generate the invoices, refresh the list, and try again."));
            return;
        }
        // A missing number shows as 0 in the confirmation.
        var number = selectedInvoice["number"]?.Value<int?>() ?? 0;
        var total = Decimal(selectedInvoice, "total");
        var notice = new ContentDialog
        {
            Title = T("Сторнирани фактури", "Posted as negative"),
            Content = T($"{number:0}\n\n{total:#,##0.00}", $"{number:0}\n\n{total:#,##0.00}"),
            PrimaryButtonText = T("OK", "OK"),
            CloseButtonText = T("Откажи", "Cancel"),
            DefaultButton = ContentDialogButton.Primary,
            XamlRoot = WindowRoot.XamlRoot
        };
        if (await notice.ShowAsync() != ContentDialogResult.Primary)
            return;
        try
        {
            // The cash balance is read before posting so the change caused by posting can be
            // compared afterwards.
            var balanceBeforePosting = await _gateway.ReadCashBalanceAsync(_connection, _building!.ID, cancellationToken: default);
            var freshInvoice = await ReloadInvoiceForPostingAsync(selectedInvoice);
            if (freshInvoice is null)
            {
                await LoadInvoicesAsync();
                return;
            }
            // Posting uses the reread invoice's id and the current user name.
            var result = await _gateway.PostInvoiceWithReverseAsync(_connection, Integer(freshInvoice, "id"), Environment.UserName);
            // generatedPdf stays false when there is no invoice folder or PDF generation throws;
            // only then does numbering run here.
            var generatedPdf = false;
            if (!string.IsNullOrWhiteSpace(_building.InvoiceFolder))
            {
                try
                {
                    generatedPdf = await CreateStandardInvoicesAsync(result.PostedUid, result.ReverseUid, result.PostedNumber, result.ReverseNumber);
                }
                catch (Exception exception)
                {
                    // The two invoices stay recorded even when their PDFs fail; the error is
                    // logged and the user is told.
                    AppLogger.Error($"Original and reversal invoices {result.PostedUid} and {result.ReverseUid} were recorded, but their PDFs could not be generated.", exception);
                    await ShowMessageAsync(T(
                        $"Двете фактури се внесени (783-{result.PostedUid} и 783-{result.ReverseUid}), но PDF-ите не можеа да се генерираат во архивата. Податоците се зачувани; најдете ги причината во дневникот и снимете PDF одново.",
                        $"Both invoices are recorded (783-{result.PostedUid} and 783-{result.ReverseUid}), but their PDFs could not be generated in the archive. Data is saved; find the reason in the log and capture the PDF again."));
                }
            }

            if (!generatedPdf)
                await _gateway.AssignInvoiceNumbersAsync(_connection);
            await LoadInvoicesAsync();
            await RefreshResidentDebtsAsync();
            await LoadFundAsync();

            var balanceAfterPosting = await _gateway.ReadCashBalanceAsync(_connection, _building.ID, cancellationToken: default);
            // The audit runs only when both readings are Valid with amounts and the amount
            // changed; 1000 before and 1250 after records one audit with both values.
            if (balanceAfterPosting.Status == CashBalanceStatus.Valid &&
                balanceBeforePosting.Status == CashBalanceStatus.Valid &&
                balanceAfterPosting.Amount is { } endBalance &&
                balanceBeforePosting.Amount is { } beginningBalance &&
                endBalance != beginningBalance)
            {
                await _gateway.RecordBalanceRecalculationAuditAsync(
                    _connection,
                    _building.ID,
                    Environment.UserName,
                    "Invoice posting",
                    beginningBalance,
                    endBalance);
                // The balance audit is started without being awaited.
                _ = _auditFindingService.AuditBalancesAsync(
                    _connection,
                    _building.ID,
                    new[] { endBalance },
                    "Invoice posting");
            }
        }
        catch (Exception exception)
        {
            await ShowMessageAsync(exception.Message);
        }
    }

    private async Task<decimal> ReadCurrentFundBalanceAsync()
    {
        // Reads at most one row for the building and returns its fund column, passing the first
        // row, or null if none, to Decimal.
        var buildings = await _gateway.ReadRowsAsync(
            _connection,
            "managed_objects",
            $"id = {_building!.ID}",
            limit: "1");
        return Decimal(buildings.FirstOrDefault(), "fund");
    }

    private async Task<JObject?> ReloadInvoiceForPostingAsync(JObject? invoice)
    {
        // A null invoice returns null without a message.
        if (invoice is null)
            return null;
        var id = Integer(invoice, "id");
        var uid = Integer(invoice, "uid");
        // The id is preferred when positive, otherwise the uid is used, and only active records
        // match.
        var freshInvoice = (await _gateway.ReadRowsAsync(
                _connection,
                "outgoing_invoices",
                id > 0 ? $"id = {id} and {ActiveRecordFilter}" : $"uid = {uid} and {ActiveRecordFilter}",
                limit: "1"))
            .FirstOrDefault();
        // When no active row is found the user is told before null is returned.
        if (freshInvoice is null)
            await ShowMessageAsync(T("Фактурата повеќе не постои.", "The invoice no longer exists."));
        return freshInvoice;
    }

    /// <summary>
    /// Builds two menus that act as radio groups, one for paid status and one for scope. Each click
    /// stores its index, checks only the clicked item, refilters and reloads the selected invoice's
    /// items.
    /// </summary>
    private void ConfigureInvoiceMenus()
    {
        var statusFlyout = new MenuFlyout();
        var statuses = new[]
        {
            T("Платени", "Paid"),
            T("Неплатени", "Unpaid"),
            T("Сите", "All")
        };
        List<ToggleMenuFlyoutItem> filterItems = [];
        for (var index = 0; index < statuses.Length; index++)
        {
            // The loop index is copied because a lambda capturing the for variable would see its
            // final value.
            var optionIndex = index;
            // Indexes 0, 1 and 2 mean paid, unpaid and all, matching the switch in
            // ApplyInvoiceFilter.
            var item = new ToggleMenuFlyoutItem { Text = statuses[index], IsChecked = _invoiceStatusFilter == index };
            item.Click += async (_, _) =>
            {
                _invoiceStatusFilter = optionIndex;
                foreach (var radio in filterItems)
                    radio.IsChecked = ReferenceEquals(radio, item);
                ApplyInvoiceFilter();
                await LoadSelectedInvoiceItemsAsync();
            };
            filterItems.Add(item);
            statusFlyout.Items.Add(item);
        }
        InvoiceFilterButton.Flyout = statusFlyout;

        var scopeFlyout = new MenuFlyout();
        var scopes = new[]
        {
            T("Цела зграда", "Entire building"),
            T("Селектиран станар", "Selected resident")
        };
        List<ToggleMenuFlyoutItem> scopeItems = [];
        for (var index = 0; index < scopes.Length; index++)
        {
            var optionIndex = index;
            var item = new ToggleMenuFlyoutItem { Text = scopes[index], IsChecked = _invoiceScope == index };
            item.Click += async (_, _) =>
            {
                _invoiceScope = optionIndex;
                // Switching to resident scope with no resident selected picks the first visible
                // resident, so the list is not empty when residents exist.
                if (_invoiceScope == InvoiceScopeResident && SelectedResident() is null && _visibleResidents.Count > 0)
                    ResidentsList.SelectedIndex = 0;
                foreach (var radio in scopeItems)
                    radio.IsChecked = ReferenceEquals(radio, item);
                UpdateInvoiceScopeButton();
                ApplyInvoiceFilter();
                await LoadSelectedInvoiceItemsAsync();
            };
            scopeItems.Add(item);
            scopeFlyout.Items.Add(item);
        }
        InvoiceScopeButton.Flyout = scopeFlyout;
        // Sets the icon and tooltip once so they match the starting scope.
        UpdateInvoiceScopeButton();
    }

    private void UpdateInvoiceScopeButton()
    {
        // The icon and tooltip follow the current scope, and the titles are refreshed with them.
        InvoiceScopeIcon.Glyph = _invoiceScope == InvoiceScopeBuilding ? "\uE80F" : "\uE716";
        SetButtonTip(
            InvoiceScopeButton,
            _invoiceScope == InvoiceScopeBuilding
                ? T("Фактури од цела зграда", "Invoices for the entire building")
                : T("Фактури од селектираниот станар", "Invoices for the selected resident"));
        UpdateInvoiceTitles();
    }

    private async Task ApplyInvoiceDateFilterAsync()
    {
        // The fund is reloaded only after data has loaded, so changing dates before the first load
        // does not read the fund.
        ApplyInvoiceFilter();
        await LoadSelectedInvoiceItemsAsync();
        if (_hasLoadedData)
            await LoadFundAsync();
    }

    /// <summary>
    /// Rebuilds _visibleInvoices from _invoices and keeps the selected invoice when it is still
    /// visible.
    /// </summary>
    private void ApplyInvoiceFilter()
    {
        IEnumerable<JObject> visibleItems = _invoices;
        // A missing start or end date becomes the minimum or maximum value, leaving that side
        // open; reversed dates are swapped.
        var fromDate = (InvoiceFromDateButton.HasSelectedDate ? InvoiceFromDateButton.SelectedDate : DateTimeOffset.MinValue).Date;
        var toDate = (InvoiceToDateButton.HasSelectedDate ? InvoiceToDateButton.SelectedDate : DateTimeOffset.MaxValue).Date;
        if (fromDate > toDate)
            (fromDate, toDate) = (toDate, fromDate);
        visibleItems = visibleItems.Where(invoice =>
        {
            // Comparison is by calendar day, so any time on the end date is included.
            var date = Date(invoice, "date").Date;
            return date >= fromDate && date <= toDate;
        });
        // Status 0 keeps paid invoices, 1 keeps unpaid ones, and any other value keeps all.
        visibleItems = _invoiceStatusFilter switch
        {
            0 => visibleItems.Where(IsPaidInvoice),
            1 => visibleItems.Where(invoice => !IsPaidInvoice(invoice)),
            _ => visibleItems
        };
        if (_invoiceScope == InvoiceScopeResident)
        {
            var resident = SelectedResident();
            // Resident scope with no selected resident shows no invoices at all.
            visibleItems = resident is null
                ? Enumerable.Empty<JObject>()
                : visibleItems.Where(invoice => Integer(invoice, "client_id") == resident.ID);
        }
        _visibleInvoices = visibleItems.ToList();
        // The selection is matched by uid; if it is no longer visible, the first visible invoice
        // is selected, or null when none remain.
        var selectedUid = _selectedInvoice is null ? 0 : Integer(_selectedInvoice, "uid");
        _selectedInvoice = _visibleInvoices.FirstOrDefault(invoice => Integer(invoice, "uid") == selectedUid) ?? _visibleInvoices.FirstOrDefault();
        RenderInvoices();
        UpdateInvoiceTitles();
        // With nothing selected the item list is cleared and redrawn, since no invoice is left to
        // load items for.
        if (_selectedInvoice is null)
        {
            _invoiceItems.Clear();
            RenderInvoiceItems();
        }
    }

    private void RenderInvoices()
    {
        // Returns early while the list control does not exist yet.
        if (InvoicesList is null)
            return;
        // The flag stays set while the items and SelectedIndex are replaced, and the finally block
        // clears it even if building a row throws.
        _suppressInvoiceSelection = true;
        try
        {
            InvoicesList.ItemsSource = _visibleInvoices.Select(invoice =>
            {
                var grid = NewInvoiceRow();
                var resident = _residents.FirstOrDefault(item => item.ID == Integer(invoice, "client_id"));
                var isPaid = IsPaidInvoice(invoice);
                var isPosted = IsPostedInvoice(invoice);
                var statementDate = invoice.Value<DateTime?>("statement_date");
                // Posted invoices get their own background and text brush in every cell; otherwise
                // the status cell uses the accent brush only when paid.
                Brush? postedForeground = isPosted
                    ? ThemePalette.Brush(WindowRoot, "VelriMexPostedInvoiceTextBrush")
                    : null;
                if (isPosted)
                    grid.Background = ThemePalette.Brush(WindowRoot, "VelriMexPostedInvoiceBrush");
                // Columns 0 to 4 hold number, date, statement date, resident and status. A missing
                // statement date is blank, and an unknown resident shows its client_id.
                AddCell(grid, Integer(invoice, "number").ToString(CultureInfo.InvariantCulture), 0, foreground: postedForeground);
                AddCell(grid, Date(invoice, "date").ToString("dd.MM.yyyy", CultureInfo.CurrentCulture), 1, foreground: postedForeground);
                AddCell(grid, statementDate?.ToString("dd.MM.yyyy", CultureInfo.CurrentCulture) ?? string.Empty, 2, foreground: postedForeground);
                AddCell(
                    grid,
                    resident?.Display_Name ?? Integer(invoice, "client_id").ToString(CultureInfo.InvariantCulture),
                    3,
                    foreground: postedForeground);
                AddCell(
                    grid,
                    isPaid ? T("Платена", "Paid") : T("Неплатена", "Unpaid"),
                    4,
                    foreground: postedForeground ?? (isPaid ? ThemePalette.Brush(WindowRoot, "VelriMexAccentBrush") : null));
                return grid;
            }).ToList();
            // FindIndex gives -1 when the selected uid is not in the visible list, which leaves
            // nothing selected.
            InvoicesList.SelectedIndex = _selectedInvoice is null
                ? -1
                : _visibleInvoices.FindIndex(invoice => Integer(invoice, "uid") == Integer(_selectedInvoice, "uid"));
        }
        finally
        {
            _suppressInvoiceSelection = false;
        }
    }

    /// <summary>
    /// Loads the fund for the selected period. It reads fund rows and picks this building's row by
    /// object_id, reads unarchived payouts in the period newest first, and builds the detail lists.
    /// The summary uses the database row when one exists and local sums when none does.
    /// </summary>
    private async Task LoadFundAsync()
    {
        var (fromDate, toDate) = SelectedInvoicePeriod();
        var fundRows = await _gateway.ReadFundAsync(_connection, fromDate, toDate);
        var fundState = fundRows.FirstOrDefault(row => IntegerIgnoreCase(row, "object_id") == _building!.ID);
        var payoutRows = await _gateway.ReadRowsAsync(
            _connection,
            "managed_object_fund_payouts",
            $"object_id = {_building!.ID} and date between '{fromDate:yyyy-MM-dd}' and '{toDate:yyyy-MM-dd}' and (archived is null or archived = 0)",
            "date desc, id desc");
        var payouts = payoutRows.ToList();
        BuildFundDetails(fromDate, toDate, payouts);
        // The local sums use the charge and movement lists just built; movements marked as payouts
        // are left out of paid.
        var charged = _fundCharges.Sum(item => item.Amount);
        var paid = _fundMovements.Where(item => !item.IsPayout).Sum(item => item.Amount);
        var payout = payouts.Sum(item => Decimal(item, "amount"));
        // Without a fund row the figures are derived: charged 1000, paid 800 and payouts 300 give
        // unpaid 200 and available 500.
        if (fundState is null)
        {
            _fundCharged = charged;
            _fundPaid = paid;
            _fundPayout = payout;
            _fundUnpaid = _fundCharged - _fundPaid;
            _fundAvailable = _fundPaid - _fundPayout;
        }
        else
        {
            // With a fund row, all five figures come from it and the local sums go unused; the
            // building's cached fund is updated too.
            _fundCharged = DecimalIgnoreCase(fundState, "charged_fund");
            _fundPaid = DecimalIgnoreCase(fundState, "paid_fund");
            _fundPayout = DecimalIgnoreCase(fundState, "payout_fund");
            _fundUnpaid = DecimalIgnoreCase(fundState, "unpaid_fund");
            _fundAvailable = DecimalIgnoreCase(fundState, "available_fund");
            _building.Fund = DecimalIgnoreCase(fundState, "cached_fund");
        }
        // The charges, movements and summary are drawn only after every figure has been set.
        RenderFundCharges();
        RenderFundMovements();
        UpdateFundSummary();
    }

    /// <summary>
    /// Records a fund payout after a dialog for date and amount. The amount cannot exceed the
    /// available fund, and the fund is reloaded after saving.
    /// </summary>
    private async Task AddFundPayoutAsync()
    {
        if (_building is null)
            return;
        // The date defaults to the invoice end date if one is set, else today.
        DateTimeOffset selectedDate = InvoiceToDateButton.HasSelectedDate
            ? InvoiceToDateButton.SelectedDate
            : new DateTimeOffset(DateTime.Today);
        var datePicker = new CalendarDatePicker
        {
            Date = selectedDate,
            PlaceholderText = T("Датум", "Date"),
            HorizontalAlignment = HorizontalAlignment.Stretch
        };
        // The amount starts at the available fund, or 0 when that is negative.
        var amountBox = new NumberBox
        {
            Value = (double)Math.Max(_fundAvailable, 0),
            Minimum = 0,
            SpinButtonPlacementMode = NumberBoxSpinButtonPlacementMode.Hidden,
            HorizontalAlignment = HorizontalAlignment.Stretch
        };
        var panel = new StackPanel { Spacing = 0 };
        panel.Children.Add(InlineFieldHeader(T("Датум", "Date"), top: 0));
        panel.Children.Add(datePicker);
        panel.Children.Add(InlineFieldHeader(T("Сума", "Amount")));
        panel.Children.Add(amountBox);

        var dialog = new ContentDialog
        {
            Title = T("Исплата од фонд", "Fund withdrawal"),
            Content = panel,
            PrimaryButtonText = T("OK", "OK"),
            CloseButtonText = T("Откажи", "Cancel"),
            DefaultButton = ContentDialogButton.Primary,
            XamlRoot = WindowRoot.XamlRoot
        };
        // A cancelled dialog, no date, or an empty or non-positive amount records nothing.
        if (await dialog.ShowAsync() != ContentDialogResult.Primary ||
            datePicker.Date is not { } selected ||
            double.IsNaN(amountBox.Value) ||
            amountBox.Value <= 0)
            return;

        // The entered double is converted to decimal before the check; with 500 available,
        // entering 600 is refused and nothing is saved.
        var amount = (decimal)amountBox.Value;
        if (amount > _fundAvailable)
        {
            await ShowMessageAsync(T(
                $"Паричните средства во фондот се {_fundAvailable:#,##0.00}. Исплатата не е внесена.",
                $"Fund funds are {_fundAvailable:#,##0.00}. The withdrawal was cancelled."));
            return;
        }

        var date = new DateTime(selected.Year, selected.Month, selected.Day);
        try
        {
            // A failed save shows the error message and leaves the fund figures as they were.
            await _gateway.CreateFundPayoutAsync(_connection, _building, date, amount, Environment.UserName);
            await LoadFundAsync();
        }
        catch (Exception exception)
        {
            await ShowMessageAsync(exception.Message);
        }
    }
}
