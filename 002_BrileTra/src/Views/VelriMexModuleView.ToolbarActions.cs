/*
 * Runs the toolbar actions of the module view: archiving and editing residents, generating,
 * cancelling and previewing invoices, searching invoices for posting, unposting payments or whole
 * statements, and adding fund payouts. Each action reads the current row through Selected, gathers
 * input through ConfirmAsync, FieldsAsync or a custom ContentDialog, calls _gateway with
 * _connection, and then reloads through RefreshAsync or LoadInvoicesAsync. The cached _residents
 * and _buildings lists resolve invoice ids to names. The section fields (_section, the per-section
 * lists and their selections) decide which row an action works on. Show fills the generic list
 * that Selected falls back to.
 */
using System.Globalization;
using Microsoft.UI.Dispatching;
using Microsoft.UI.Xaml;
using Microsoft.UI.Xaml.Controls;
using Microsoft.UI.Xaml.Input;
using Microsoft.UI.Xaml.Media;
using BrileTra.Infrastructure;
using BrileTra.Models;
using BrileTra.Services;
using Newtonsoft.Json.Linq;
using System.Runtime.InteropServices;

namespace BrileTra.Views;

public sealed partial class VelriMexModuleView : UserControl
{
    /// <summary>
    /// Flips the archived flag without asking for confirmation: an archived resident is sent 0 and
    /// an active one is sent 1. Unlike DeleteResidentAsync, it records no archiving user or time.
    /// </summary>
    private async Task ToggleResidentAsync()
    {
        if (Selected<root.Resident>() is not { } resident) return;
        await _gateway.UpdateAsync(_connection, "residents", resident.ID, new Dictionary<string, object?>
        {
            ["archived"] = resident.Archived ? 0 : 1
        });
        // Reloads so the list shows the new flag; the update itself does not change the cached
        // resident object.
        await RefreshAsync();
    }

    private async Task DeleteResidentAsync()
    {
        // Both checks short-circuit. With no resident selected, no dialog appears. Answering No
        // returns before any update is sent.
        if (Selected<root.Resident>() is not { } resident || !await ConfirmAsync(T("Да се архивира станарот?", "Archive the resident?"))) return;
        // The row is kept and only marked archived, stamped with the current user's ID and the
        // local clock time.
        await _gateway.UpdateAsync(_connection, "residents", resident.ID, new Dictionary<string, object?>
        {
            ["archived"] = 1,
            ["archived_user_id"] = _connection.User.ID,
            ["archived_time"] = DateTime.Now
        });
        await RefreshAsync();
    }

    /// <summary>
    /// Builds and shows the resident editor; a null resident means a new one. It returns null on
    /// Cancel and throws InvalidOperationException when Save is pressed with bad numbers. On
    /// success it fills Values 0–6 in the order that ResidentValues maps to columns.
    /// </summary>
    private async Task<ResidentEditorResult?> ResidentFieldsAsync(root.Resident? resident)
    {
        var nameBox = new TextBox { Header = T("Име", "Name"), Text = resident?.Name ?? "" };
        var surnameBox = new TextBox { Header = T("Презиме", "Surname"), Text = resident?.Surname ?? "" };
        // MaxLength caps the identification number at 13 characters; nothing else checks its
        // content.
        var pidBox = new TextBox { Header = T("Единствен матичен број", "Identification number"), Text = resident?.PID ?? "", MaxLength = 13 };
        var houseBox = new TextBox { Header = T("Број на станот", "Apartment number"), Text = resident?.House_Number ?? "" };
        // The phone starts masked, so a stored "070123456" is shown as "***456" until the unlock
        // handler reveals it.
        var phoneBox = new TextBox { Header = T("Телефон", "Phone"), Text = MaskResidentPhone(resident?.Phone_Number ?? "") };
        // The current value is shown in the current culture. The Number input scope only changes
        // the touch keyboard and does not block other characters.
        var m2Box = new TextBox
        {
            Header = "m²",
            Text = resident?.M2?.ToString(CultureInfo.CurrentCulture) ?? "0",
            InputScope = new InputScope
            {
                Names = { new InputScopeName { NameValue = InputScopeNameValue.Number } }
            }
        };
        var m2PriceBox = new TextBox
        {
            Header = T("Цена по m²", "Price per m²"),
            Text = resident?.M2_Price?.ToString(CultureInfo.CurrentCulture) ?? "0",
            InputScope = new InputScope
            {
                Names = { new InputScopeName { NameValue = InputScopeNameValue.Number } }
            }
        };
        // Created before the dialog so that the unlock handler and the final assembly share the
        // same SensitiveUnlocked flag. The button label below is chosen from that flag's initial
        // value.
        var result = new ResidentEditorResult();
        var unlockButton = new Button
        {
            Content = result.SensitiveUnlocked ? T("Сокриј осетливи податоци", "Hide sensitive data") : T("Откриј осетливи податоци", "Show sensitive data"),
            MinWidth = 48,
            VerticalAlignment = VerticalAlignment.Bottom
        };
        // Two columns: the phone box takes the remaining width and the unlock button sizes to its
        // content.
        var phonePanel = new Grid
        {
            ColumnDefinitions =
            {
                new ColumnDefinition { Width = new GridLength(1, GridUnitType.Star) },
                new ColumnDefinition { Width = GridLength.Auto }
            },
            ColumnSpacing = 8
        };
        phonePanel.Children.Add(phoneBox);
        Grid.SetColumn(phoneBox, 0);
        phonePanel.Children.Add(unlockButton);
        Grid.SetColumn(unlockButton, 1);
        // The content grid has eight auto-height rows, one per child, in the order the children
        // are listed.
        var dialog = new ContentDialog
        {
            XamlRoot = XamlRoot,
            Title = resident is null ? T("Нов ставач", "New resident") : T("Уреди ставач", "Edit resident"),
            PrimaryButtonText = T("Зачувај", "Save"),
            CloseButtonText = T("Откажи", "Cancel"),
            DefaultButton = ContentDialogButton.Primary,
            Content = new Grid
            {
                RowDefinitions =
                {
                    new RowDefinition { Height = GridLength.Auto },
                    new RowDefinition { Height = GridLength.Auto },
                    new RowDefinition { Height = GridLength.Auto },
                    new RowDefinition { Height = GridLength.Auto },
                    new RowDefinition { Height = GridLength.Auto },
                    new RowDefinition { Height = GridLength.Auto },
                    new RowDefinition { Height = GridLength.Auto },
                    new RowDefinition { Height = GridLength.Auto }
                },
                RowSpacing = 10,
                Children =
                {
                    nameBox, surnameBox, pidBox, houseBox, phonePanel, m2Box, m2PriceBox,
                    new TextBlock
                    {
                        Text = T("Цена се зачувува со прецизност од 4 децимали.", "Price is stored with 4-decimal precision."),
                        Foreground = (Brush)Application.Current.Resources["TextFillColorSecondaryBrush"],
                        TextWrapping = TextWrapping.WrapWholeWords
                    }
                }
            }
        };
        // Rows are assigned after construction because the children were created inside the
        // initializer. Without these calls every child would sit in row 0 and overlap.
        Grid.SetRow(nameBox, 0);
        Grid.SetRow(surnameBox, 1);
        Grid.SetRow(pidBox, 2);
        Grid.SetRow(houseBox, 3);
        Grid.SetRow(phonePanel, 4);
        Grid.SetRow(m2Box, 5);
        Grid.SetRow(m2PriceBox, 6);
        // The hint TextBlock has no variable, so it is reached by index 7 in Children. Reordering
        // the Children list would move a different element.
        Grid.SetRow((FrameworkElement)((Grid)dialog.Content).Children[7], 7);
        // Toggles the phone between its masked and revealed forms. Revealing needs a reason and a
        // gateway call; hiding needs neither.
        unlockButton.Click += async (_, args) =>
        {
            if (result.SensitiveUnlocked)
            {
                result.SensitiveUnlocked = false;
                // Masks whatever the box holds now, including edits. For example, an edited
                // "071999888" becomes "***888", and the masked-phone check on save then compares
                // against the mask of the stored number.
                phoneBox.Text = MaskResidentPhone(phoneBox.Text);
                unlockButton.Content = T("Откриј осетливи податоци", "Show sensitive data");
                return;
            }
            // An existing resident's reason includes its ID. A new resident has no ID, so 0 is
            // sent to the gateway below.
            var defaultReason = resident is null
                ? T("Внесување нов ставач во VelriMex 2", "Creating a new resident in VelriMex 2")
                : $"{T("Уредување ставач во VelriMex 2", "Editing a resident in VelriMex 2")} #{resident.ID}";
            var values = await FieldsAsync(T("Причина за пристап", "Access reason"),
                (T("Задолжителна причина", "Required reason"), defaultReason));
            // Null means the reason dialog was cancelled; a blank reason is rejected the same way.
            // In both cases the phone stays masked and an error status is shown.
            if (values is null || string.IsNullOrWhiteSpace(values[0]))
            {
                SetStatus(T("Собирањето осетливи податоци е откажано. Причината е задолжителна.", "Sensitive data unlock cancelled. A reason is required."), true);
                return;
            }
            // Authorization runs before anything is revealed. If it throws, the flag and the box
            // keep their masked state.
            await _gateway.AuthorizeResidentSensitiveAsync(_connection, resident?.ID ?? 0, values[0]);
            result.SensitiveUnlocked = true;
            // Shows the stored number, replacing any text typed over the masked value.
            phoneBox.Text = resident?.Phone_Number ?? "";
            unlockButton.Content = T("Сокриј осетливи податоци", "Hide sensitive data");
        };
        // Checks run only after Save; Cancel or closing returns null without validating.
        if (await dialog.ShowAsync() != ContentDialogResult.Primary) return null;
        // Each numeric box is normalized first (blank becomes "0", commas become dots) and then
        // parsed in the current culture. The parsed m² and price values are discarded; only
        // success matters. The apartment number must be a positive whole number: "12" passes,
        // while "12.5", "0" and an empty box (normalized to "0") fail.
        if (!decimal.TryParse(NormalizeResidentNumericValue(m2Box.Text), NumberStyles.Any, CultureInfo.CurrentCulture, out _)
            || !decimal.TryParse(NormalizeResidentNumericValue(m2PriceBox.Text), NumberStyles.Any, CultureInfo.CurrentCulture, out _)
            || !decimal.TryParse(NormalizeResidentNumericValue(houseBox.Text), NumberStyles.Any, CultureInfo.CurrentCulture, out var apartmentNumber)
            || apartmentNumber <= 0 || apartmentNumber != decimal.Truncate(apartmentNumber))
            throw new InvalidOperationException(T("Број на станот мора да биде позитивен цел број. Внесете m² и цена како броеви.", "Apartment number must be a positive whole number. Enter m² and price as numbers."));
        // Name, surname, identification number and apartment number are stored as typed; the
        // apartment number is kept as text, not as the parsed decimal.
        result.Values[0] = nameBox.Text;
        result.Values[1] = surnameBox.Text;
        result.Values[2] = pidBox.Text;
        result.Values[3] = houseBox.Text;
        // A phone still shown masked keeps the stored number.
        result.Values[4] = !result.SensitiveUnlocked && phoneBox.Text == MaskResidentPhone(resident?.Phone_Number ?? "") ? resident?.Phone_Number ?? "" : phoneBox.Text;
        // m² and price are stored in normalized form, so "45,5" is saved as "45.5" and an empty
        // box as "0".
        result.Values[5] = NormalizeResidentNumericValue(m2Box.Text);
        result.Values[6] = NormalizeResidentNumericValue(m2PriceBox.Text);
        return result;
    }

    /// <summary>
    /// A blank or whitespace-only value becomes "0". Otherwise every comma is replaced by a dot and
    /// nothing is trimmed, so "1,5" becomes "1.5".
    /// </summary>
    private static string NormalizeResidentNumericValue(string value)
        => string.IsNullOrWhiteSpace(value) ? "0" : value.Replace(',', '.');

    /// <summary>
    /// Blank input gives an empty string. After trimming, a value longer than three characters
    /// keeps its last three behind "***" (" 070123456 " gives "***456"), and a shorter one gives
    /// only "***".
    /// </summary>
    private static string MaskResidentPhone(string value)
        => string.IsNullOrWhiteSpace(value) ? string.Empty : value.Trim().Length > 3 ? "***" + value.Trim()[^3..] : "***";

    /// <summary>
    /// Maps the editor's positional values to column names, so values must hold at least seven
    /// entries in ResidentFieldsAsync's order. The archived flag is written as 1 or 0.
    /// </summary>
    private static Dictionary<string, object?> ResidentValues(int buildingId, IReadOnlyList<string> values, bool archived) => new()
    {
        ["name"] = values[0],
        ["surname"] = values[1],
        ["pid"] = values[2],
        ["house_number"] = values[3],
        ["phone"] = values[4],
        ["m2"] = values[5],
        ["m2_price"] = values[6],
        ["object_id"] = buildingId,
        ["archived"] = archived ? 1 : 0
    };


    /// <summary>
    /// Does nothing unless an invoice building is selected and both month and year hold numbers
    /// (not NaN). The doubles are truncated by the int casts, so 3.0 becomes month 3.
    /// </summary>
    private async Task GenerateInvoicesAsync()
    {
        var building = _selectedInvoiceBuilding;
        if (building is null || double.IsNaN(_month.Value) || double.IsNaN(_year.Value)) return;
        // Reads the building's expense mappings and attaches the current connection to each one
        // before they are handed to the gateway.
        var expenseMaps = (await _gateway.ReadTableAsync<HousingExpenseMap>(_connection, "common_invoice_items_map", $"object_id = {building.ID}")).ToList();
        foreach (var map in expenseMaps) map.Parent_Connection = _connection;
        // The whole cached _residents list is passed; no filtering by building happens here.
        await _gateway.GenerateInvoicesAsync(_connection, building, _residents, expenseMaps, (int)_year.Value, (int)_month.Value);
        // The success status is shown only if generation did not throw. The invoice list is then
        // reloaded to include the new rows.
        SetStatus(T("Фактурите се креирани.", "Invoices created."));
        await LoadInvoicesAsync();
    }

    /// <summary>
    /// Shows an information dialog only; no document is read or sent.
    /// </summary>
    private async Task ShowIncomingDocumentNotReadyAsync()
    {
        var dialog = new ContentDialog
        {
            XamlRoot = XamlRoot,
            Title = T("Влезни документи", "Incoming documents"),
            Content = new TextBlock
            {
                Text = T(
                    "Изработката на влезните документи е во подготвителна фаза. Обработката на страна на сервер сеуште не е финализирана и сега нема да биде процесирана. Очекувајте ја во следната верзија на ИнМат 2.",
                    "Incoming document processing is still in preparation. Server-side processing is not finalized and the file will not be processed now. Expect it in the next version of VelriMex 2."),
                TextWrapping = TextWrapping.WrapWholeWords
            },
            CloseButtonText = T("Во ред", "OK")
        };
        await dialog.ShowAsync();
    }

    /// <summary>
    /// Cancels the selected invoice with a reason. Posted invoices are refused with an error
    /// status, and a cancelled or blank reason returns silently.
    /// </summary>
    private async Task DeleteInvoiceAsync()
    {
        if (Selected<JObject>() is not { } invoice) return;
        if (IsPostedInvoice(invoice))
        {
            SetStatus(T("Прокнижена фактура не може да се архивира. Прво раскнижете го документот.", "A posted invoice cannot be archived. Unpost the document first."), true);
            return;
        }
        var values = await FieldsAsync(T("Сторнирај фактура", "Cancel invoice"), (T("Задолжителна причина", "Required reason"), ""));
        if (values is null || string.IsNullOrWhiteSpace(values[0])) return;
        // Only the invoice uid and the reason are sent; the invoice list is reloaded afterwards.
        await _gateway.DeleteInvoiceAsync(_connection, Integer(invoice, "uid"), values[0]);
        await LoadInvoicesAsync();
    }

    /// <summary>
    /// Opens a print preview for the selected invoice. It loads the invoice's non-archived items
    /// and resolves the resident by client_id and the building by subject_id from the caches;
    /// either may be null, and a missing subject_id is looked up as 0.
    /// </summary>
    private async Task PrintInvoiceAsync()
    {
        if (Selected<JObject>() is not { } invoice) return;
        var items = await _gateway.ReadRowsAsync(_connection, "outgoing_invoice_items",
            $"uid = {Integer(invoice, "uid")} and (archived is null or archived = 0)");
        var resident = _residents.FirstOrDefault(item => item.ID == Integer(invoice, "client_id"));
        var building = _buildings.FirstOrDefault(item => item.ID == invoice.Value<int?>("subject_id").GetValueOrDefault());
        // The print session is built on a thread-pool thread so the UI stays responsive while it
        // is prepared.
        var session = await Task.Run(() => VelriMexPrintService.CreateInvoiceSession(invoice, items, resident, building, _connection));
        // Only one print window is tracked: any previous one is closed before the new one replaces
        // it.
        _invoicePrintWindow?.Close();
        _invoicePrintWindow = new InvoicePrintWindow(_localization, session);
        // Clearing the field when the user closes the window keeps later opens from calling Close
        // on a window that is already closed.
        _invoicePrintWindow.ClosedByUser += (_, _) => _invoicePrintWindow = null;
        _invoicePrintWindow.Activate();
        SetStatus(T("Отворен е прозорецот за печатење на фактура.", "The invoice printing window is open."));
    }

    /// <summary>
    /// Opens the same preview as PrintInvoiceAsync for the selected posting's invoice; nothing is
    /// printed here.
    /// </summary>
    private async Task PostInvoiceAsync()
    {
        // The selected row is a posting; its uid is used to read the matching outgoing invoice. If
        // either the posting or the invoice is missing, the method returns without a message.
        if (Selected<JObject>() is not { } payment
            || (await _gateway.ReadRowsAsync(_connection, "outgoing_invoices", $"uid = {Integer(payment, "uid")}")).FirstOrDefault() is not { } invoice) return;
        var items = await _gateway.ReadRowsAsync(_connection, "outgoing_invoice_items",
            $"uid = {Integer(invoice, "uid")} and (archived is null or archived = 0)");
        var resident = _residents.FirstOrDefault(item => item.ID == Integer(invoice, "client_id"));
        var building = _buildings.FirstOrDefault(item => item.ID == invoice.Value<int?>("subject_id").GetValueOrDefault());
        // From here on, the steps match PrintInvoiceAsync except for the status text.
        var preview = await Task.Run(() => VelriMexPrintService.CreateInvoiceSession(invoice, items, resident, building, _connection));
        _invoicePrintWindow?.Close();
        _invoicePrintWindow = new InvoicePrintWindow(_localization, preview);
        _invoicePrintWindow.ClosedByUser += (_, _) => _invoicePrintWindow = null;
        _invoicePrintWindow.Activate();
        SetStatus(T("Отворен е преглед за печатење. Печат не е направен.", "The print preview is open. No printing was performed."), false);
    }

    /// <summary>
    /// Turns a search query into the text to highlight. A number after stripping '#' is returned as
    /// its digit string, so "#0042" gives "0042" with its zeros kept. A recognised date is
    /// re-rendered as dd.MM.yyyy, and any other query is returned unchanged.
    /// </summary>
    private static string PostingHighlightQuery(string query)
    {
        var normalized = query.TrimStart('#').Trim();
        if (int.TryParse(normalized, NumberStyles.Integer, CultureInfo.InvariantCulture, out _)) return normalized;
        return TryParsePostingSearchDate(query, out var date) ? date.ToString("dd.MM.yyyy", CultureInfo.InvariantCulture) : query;
    }

    /// <summary>
    /// Finds invoices that are not fully paid and not archived, for posting. It searches by number,
    /// then by date, then by text against cached building names and addresses (up to 100) and
    /// resident display names (up to 200). A text query that matches nothing returns an empty list
    /// without querying.
    /// </summary>
    private async Task<List<PostingInvoiceOption>> SearchPostingInvoicesAsync(string rawQuery)
    {
        var query = rawQuery.Trim();
        string sqlSearch;
        // A negative number such as "-5" parses but fails the >= 0 check, so it falls through to
        // the date and text paths.
        if (int.TryParse(query.TrimStart('#').Trim(), NumberStyles.Integer, CultureInfo.InvariantCulture, out var invoiceNumber) && invoiceNumber >= 0)
            sqlSearch = $"number = {invoiceNumber}";
        else if (TryParsePostingSearchDate(query, out var invoiceDate))
            sqlSearch = $"date = '{SqlDate(invoiceDate)}'";
        else
        {
            var buildingIds = _buildings.Where(item => SearchMatches(item.Name, query) || SearchMatches(item.Address, query))
                .Select(item => item.ID).Take(100).ToList();
            var residentIds = _residents.Where(item => SearchMatches(item.Display_Name, query)).Select(item => item.ID).Take(200).ToList();
            var parts = new List<string>();
            if (buildingIds.Count > 0) parts.Add($"subject_id in ({string.Join(',', buildingIds)})");
            if (residentIds.Count > 0) parts.Add($"client_id in ({string.Join(',', residentIds)})");
            if (parts.Count == 0) return [];
            sqlSearch = "(" + string.Join(" or ", parts) + ")";
        }
        // Results are ordered newest first by date and then by number, with "50" as the row-count
        // argument.
        var invoiceRows = await _gateway.ReadRowsAsync(_connection, "outgoing_invoices",
            $"({sqlSearch}) and coalesce(payment_status,'unpaid') <> 'paid' and (status is null or status <> 'archived')",
            "date desc, number desc", "50");
        var invoices = invoiceRows.ToList();
        if (invoices.Count == 0) return [];
        // Rows whose uid is missing or not positive are dropped. If none remain, the batch read
        // below is skipped.
        var uids = invoices.Select(item => Integer(item, "uid")).Where(uid => uid > 0).Distinct().ToList();
        if (uids.Count == 0) return [];
        var uidList = string.Join(',', uids);
        // Payments and items are read in one batch. Rows(0) and Rows(1) refer to these two queries
        // in array order.
        var financeTables = await _gateway.ReadTablesAsync(_connection, new[] {
            new TableReadQuery("managed_object_payments", $"uid in ({uidList}) and (archived is null or archived = 0)"),
            new TableReadQuery("outgoing_invoice_items", $"uid in ({uidList}) and (archived is null or archived = 0)") });
        // Sums payment amounts per invoice uid.
        var payments = financeTables.Rows(0).GroupBy(item => Integer(item, "uid")).ToDictionary(group => group.Key, group => group.Sum(item => Decimal(item, "amount")));
        var items = financeTables.Rows(1);
        // An invoice total is the sum of quantity × price_out. Items 2 × 10.50 and 1 × 4 give
        // 25.00; payments of 30 then give remaining max(0, −5) = 0, and the invoice is filtered
        // out.
        var invoiceAmounts = items.GroupBy(item => Integer(item, "uid")).ToDictionary(group => group.Key,
            group => group.Sum(item => Decimal(item, "quantity") * Decimal(item, "price_out")));
        return invoices.Select(invoice =>
        {
            var building = _buildings.FirstOrDefault(item => item.ID == Integer(invoice, "subject_id"));
            var resident = _residents.FirstOrDefault(item => item.ID == Integer(invoice, "client_id"));
            // An invoice with no items gets a total of 0, so its remaining amount is 0 and it is
            // excluded.
            var total = invoiceAmounts.GetValueOrDefault(Integer(invoice, "uid"));
            var remaining = Math.Max(0m, total - payments.GetValueOrDefault(Integer(invoice, "uid")));
            var text = $"#{Integer(invoice, "number")} • {Date(invoice, "date"):dd.MM.yyyy} • {building?.Name} • {resident?.Display_Name} • {T("преостанува", "remaining")} {remaining:N2}";
            return new PostingInvoiceOption(invoice, text, remaining);
        }).Where(option => option.Remaining > 0).ToList();
    }

    /// <summary>
    /// First tries the listed formats exactly on the trimmed value with the invariant culture. It
    /// then falls back to a looser parse in the current culture, so other culture-specific date
    /// forms are also treated as dates.
    /// </summary>
    private static bool TryParsePostingSearchDate(string value, out DateTime date)
    {
        string[] formats = ["d.M.yyyy", "dd.MM.yyyy", "d/M/yyyy", "dd/MM/yyyy", "yyyy-MM-dd"];
        return DateTime.TryParseExact(value.Trim(), formats, CultureInfo.InvariantCulture, DateTimeStyles.None, out date)
            || DateTime.TryParse(value, CultureInfo.CurrentCulture, DateTimeStyles.None, out date);
    }

    /// <summary>
    /// Unposts one posting after checking that it has an invoice uid, a statement number (0 is
    /// accepted, negatives are not), a statement date and a building.
    /// </summary>
    private async Task UnpostFinancePaymentAsync()
    {
        if (Selected<JObject>() is not { } payment)
        {
            SetStatus(T("Изберете книжење за раскнижување.", "Select a posting to unpost."), true);
            return;
        }
        var invoiceUid = Integer(payment, "uid");
        var invoiceNumber = Integer(payment, "invoice_number");
        var statementNumber = Integer(payment, "bank_statement_id");
        // A DateTime.MinValue result is treated as a missing statement date and rejected below.
        var statementDate = FinanceStatementDate(payment);
        var buildingId = Integer(payment, "object_id");
        if (invoiceUid <= 0 || statementNumber < 0 || statementDate == DateTime.MinValue || buildingId <= 0)
        {
            SetStatus(T("Книжењето нема валидни податоци за раскнижување.", "The posting does not contain valid unposting data."), true);
            return;
        }
        var message = F("Да се раскнижи само избраното книжење за фактура #{0}, извод #{1} од {2:dd.MM.yyyy}? Салдото на фактурата ќе се пресмета повторно.", "Unpost only the selected posting for invoice #{0}, statement #{1} dated {2:dd.MM.yyyy}? The invoice balance will be recalculated.", invoiceNumber, statementNumber, statementDate);
        if (!await ConfirmAsync(message)) return;
        // The gateway gets the invoice uid and the statement number, date and building that
        // identify this one posting; the view is then reloaded.
        await _gateway.UnpostFundPaymentAsync(_connection, invoiceUid, statementNumber, statementDate, buildingId);
        await RefreshAsync();
    }

    /// <summary>
    /// Unposts every posting of one statement for one building. Unlike UnpostFinancePaymentAsync,
    /// it does not validate the fields before confirming.
    /// </summary>
    private async Task UnpostFinanceStatementAsync()
    {
        if (Selected<JObject>() is not { } payment)
        {
            SetStatus(T("Изберете книжење за раскнижување.", "Select a posting to unpost."), true);
            return;
        }
        var statementNumber = Integer(payment, "bank_statement_id");
        var statementDate = Date(payment, "bank_statement_date");
        // When the posting has no statement date, its own date stands in for it.
        if (statementDate == DateTime.MinValue) statementDate = Date(payment, "date");
        var buildingId = Integer(payment, "object_id");
        var building = _buildings.FirstOrDefault(item => item.ID == buildingId);
        // The count only feeds the confirmation text. It scans all of _financePayments, not just
        // the visible rows, and applies the same date fallback. For example, a row with no
        // statement date whose date equals statementDate is counted.
        var paymentCount = _financePayments.Count(item => Integer(item, "bank_statement_id") == statementNumber
            && Integer(item, "object_id") == buildingId
            && (Date(item, "bank_statement_date") == statementDate
                || Date(item, "bank_statement_date") == DateTime.MinValue && Date(item, "date") == statementDate));
        var message = F("Да се раскнижи извод #{0} од {1:dd.MM.yyyy} за {2}? Ќе се раскнижат сите книжења од овој извод за објектот ({3} записи).", "Unpost statement #{0} dated {1:dd.MM.yyyy} for {2}? All postings from this statement for the building will be unposted ({3} records).", statementNumber, statementDate, building?.Name ?? buildingId.ToString(CultureInfo.CurrentCulture), paymentCount);
        if (!await ConfirmAsync(message)) return;
        await _gateway.UnpostFundDocumentAsync(_connection, statementNumber, statementDate, buildingId);
        await RefreshAsync();
    }

    /// <summary>
    /// Adds a payout to the selected fund row from a five-field dialog: date, document, purpose,
    /// amount and note, read by position.
    /// </summary>
    private async Task AddPayoutAsync()
    {
        if (Selected<JObject>() is not { } fund) return;
        var values = await FieldsAsync(T("Нов расход од фонд", "New fund payout"), (T("Датум yyyy-MM-dd", "Date yyyy-MM-dd"), SqlDate(DateTime.Today)), (T("Документ", "Document"), ""), (T("Намена", "Purpose"), ""), (T("Износ", "Amount"), "0"), (T("Забелешка", "Note"), ""));
        // Cancel, or an amount that fails to parse after commas become dots (invariant culture),
        // ends the method silently; the date check below works the same way.
        if (values is null || !decimal.TryParse(values[3].Replace(',', '.'), NumberStyles.Any, CultureInfo.InvariantCulture, out var amount)) return;
        if (!DateTime.TryParse(values[0], CultureInfo.InvariantCulture, DateTimeStyles.None, out var date)) return;
        // The building id is read case-insensitively from the fund row. Without a logged-in user,
        // ID 0 and an empty name are sent.
        await _gateway.AddFundPayoutAsync(_connection, IntegerIgnoreCase(fund, "object_id"), date, values[1], values[2], amount, values[4], _connection.User?.ID ?? 0, _connection.User?.Display_Name ?? "");
        await RefreshAsync();
    }

    /// <summary>
    /// Shows an information dialog only; nothing is printed.
    /// </summary>
    private async Task ShowPrintingTemporarilyDisabledAsync()
    {
        var dialog = new ContentDialog { XamlRoot = XamlRoot, Title = T("Печатење", "Printing"), Content = T("Функцијата за печатење моментално е оневозможена. Во случај на итна потреба, контактирајте ја поддршката Northwind Labs.", "Printing is temporarily disabled. For urgent needs, contact Northwind Labs support."), CloseButtonText = T("Во ред", "OK") };
        await dialog.ShowAsync();
    }

    /// <summary>
    /// Passing null for both index sets leaves every field as free text.
    /// </summary>
    private async Task<string[]?> FieldsAsync(string title, params (string Label, string Value)[] definitions)
        => await FieldsAsync(title, null, null, definitions);

    private async Task<string[]?> FieldsAsync(string title, IReadOnlySet<int>? decimalFieldIndexes, params (string Label, string Value)[] definitions)
        => await FieldsAsync(title, decimalFieldIndexes, null, definitions);

    /// <summary>
    /// Shows one TextBox per definition (max 254 characters) and returns their texts in definition
    /// order, or null if not confirmed. Indexes in decimalFieldIndexes and integerFieldIndexes get
    /// input filters.
    /// </summary>
    private async Task<string[]?> FieldsAsync(string title, IReadOnlySet<int>? decimalFieldIndexes,
        IReadOnlySet<int>? integerFieldIndexes, params (string Label, string Value)[] definitions)
    {
        var panel = new StackPanel { Spacing = 12 };
        var boxes = definitions.Select(definition => new TextBox { Header = definition.Label, Text = definition.Value, MaxLength = 254 }).ToArray();
        for (var i = 0; i < boxes.Length; i++)
        {
            // The loop variable is copied because the handlers run later. Capturing i itself would
            // leave them all reading its final value, boxes.Length, which is out of range.
            var index = i;
            if (decimalFieldIndexes?.Contains(i) == true)
            {
                boxes[i].InputScope = new InputScope
                {
                    Names = { new InputScopeName { NameValue = InputScopeNameValue.Number } }
                };
                // Tag keeps the last valid text, and an invalid edit reverts to it. With "12,5"
                // stored, typing a second separator restores "12,5". Until the first valid change,
                // Tag is empty, so an early invalid edit clears the box.
                boxes[i].TextChanging += (sender, args) =>
                {
                    if (!IsDecimalInput(boxes[index].Text))
                        boxes[index].Text = (sender as TextBox)?.Tag?.ToString() ?? "";
                    else
                        (sender as TextBox)!.Tag = boxes[index].Text;
                };
            }
            if (integerFieldIndexes?.Contains(i) == true)
            {
                boxes[i].InputScope = new InputScope
                {
                    Names = { new InputScopeName { NameValue = InputScopeNameValue.Number } }
                };
                // Keeps ASCII digits and '-' only. A '-' anywhere after the first position removes
                // every minus sign, and leading zeros are stripped from longer values. So "a12b"
                // becomes "12", "12-3" becomes "123", "007" becomes "7" and "000" becomes "0".
                boxes[i].TextChanging += (_, _) =>
                {
                    var text = boxes[index].Text;
                    var numbers = new string(text.Where(character => char.IsAsciiDigit(character) || character == '-').ToArray());
                    if (numbers.LastIndexOf('-') > 0)
                        numbers = numbers.Replace("-", "");
                    if (numbers.Length > 1)
                        numbers = numbers.TrimStart('0') is { Length: > 0 } trimmed ? trimmed : "0";
                    // Text is written back only when it changed, so the write does not keep
                    // retriggering the handler.
                    if (numbers != text && (numbers.Length > 0 || text.Length > 0))
                        boxes[index].Text = numbers;
                };
            }
        }
        foreach (var box in boxes) panel.Children.Add(box);
        // The outcome is taken from the button-click flags, not from the ShowAsync result.
        var dialog = new ContentDialog { XamlRoot = XamlRoot, Title = title, Content = new ScrollViewer { Content = panel, MaxHeight = 520 }, PrimaryButtonText = T("Сними", "OK"), CloseButtonText = T("Откажи", "Cancel"), DefaultButton = ContentDialogButton.Primary };
        var primaryClicked = false;
        var cancelClicked = false;
        dialog.PrimaryButtonClick += (_, _) => primaryClicked = true;
        dialog.CloseButtonClick += (_, _) => cancelClicked = true;
        try
        {
            // The dialog is shown through the current thread's DispatcherQueue. Only COM errors
            // with the listed codes or an "invalid function" message lead to the retry path; other
            // errors propagate.
            await DispatcherQueue.GetForCurrentThread().EnqueueAsync(async () => await dialog.ShowAsync());
        }
        catch (COMException exception) when ((uint)exception.HResult == 0x8000000B || exception.HResult == -2147417835 || exception.Message.Contains("invalid function", StringComparison.OrdinalIgnoreCase))
        {
            var tasks = new List<Task<ContentDialogResult>>();
            ContentDialog? dialogInstance = null;
            // Builds a fresh dialog that reuses the same panel and click flags. Its ShowAsync
            // task, or a faulted task if ShowAsync throws at once, is appended to tasks.
            void CreateDialog()
            {
                dialogInstance = new ContentDialog
                {
                    XamlRoot = XamlRoot,
                    Title = title,
                    Content = new ScrollViewer { Content = panel, MaxHeight = 520 },
                    PrimaryButtonText = T("Сними", "Save"),
                    CloseButtonText = T("Откажи", "Cancel"),
                    DefaultButton = ContentDialogButton.Primary
                };
                dialogInstance.PrimaryButtonClick += (_, _) => primaryClicked = true;
                dialogInstance.CloseButtonClick += (_, _) => cancelClicked = true;
                try { tasks.Add(dialogInstance.ShowAsync().AsTask()); }
                catch (Exception ex) { tasks.Add(Task.FromException<ContentDialogResult>(ex)); }
            }
            // TryEnqueue gives no task back, so the loops poll: every 10 ms until CreateDialog has
            // run, then every 25 ms until the dialog closes.
            DispatcherQueue.GetForCurrentThread().TryEnqueue(CreateDialog);
            while (tasks.Count == 0) await Task.Delay(10);
            var task = tasks[0];
            while (!task.IsCompleted) await Task.Delay(25);
            // If the retry fails with the same kind of COM error, the dialog is hidden and one
            // more attempt is made after 500 ms. Any other failure is rethrown.
            if (task.Exception is { } firstException)
            {
                var showDialog = firstException.Flatten().InnerExceptions.OfType<COMException>()
                    .FirstOrDefault(ex => (uint)ex.HResult == 0x8000000B || ex.HResult == -2147417835 || ex.Message.Contains("invalid function", StringComparison.OrdinalIgnoreCase));
                if (showDialog is not null)
                {
                    try { dialogInstance?.Hide(); } catch { }
                    // A placeholder result is added so that the second CreateDialog lands at index
                    // 2; the wait loop below then waits until the count reaches 3.
                    tasks.Add(Task.FromResult(ContentDialogResult.None));
                    await Task.Delay(500);
                    DispatcherQueue.GetForCurrentThread().TryEnqueue(CreateDialog);
                    while (tasks.Count < 3) await Task.Delay(10);
                    task = tasks[2];
                    while (!task.IsCompleted) await Task.Delay(25);
                }
                else throw firstException;
            }
        }
        // Null unless Save was clicked. Closing without pressing a button sets neither flag and
        // also returns null.
        if (!primaryClicked || cancelClicked) return null;
        // Texts are raw and in definition order; callers read them by index.
        return boxes.Select(box => box.Text).ToArray();
    }

    /// <summary>
    /// Empty text counts as valid. Otherwise only digits and at most one ',' or '.' are allowed,
    /// with no sign: "1.5" passes, "1.5.2" and "-1" fail. char.IsDigit also accepts non-ASCII
    /// digits.
    /// </summary>
    private static bool IsDecimalInput(string value)
    {
        if (string.IsNullOrEmpty(value)) return true;
        var decimalSeparator = false;
        foreach (var character in value)
        {
            if (char.IsDigit(character)) continue;
            if (character is ',' or '.' && !decimalSeparator) { decimalSeparator = true; continue; }
            return false;
        }
        return true;
    }

    private async Task<bool> ConfirmAsync(string message)
    {
        // The default button is No, so pressing Enter declines. The result becomes true only
        // through a Yes click.
        var dialog = new ContentDialog { XamlRoot = XamlRoot, Title = T("Потврда", "Confirmation"), Content = message, PrimaryButtonText = T("Да", "Yes"), CloseButtonText = T("Не", "No"), DefaultButton = ContentDialogButton.Close };
        var result = false;
        dialog.PrimaryButtonClick += (_, _) => result = true;
        try
        {
            await DispatcherQueue.GetForCurrentThread().EnqueueAsync(async () => await dialog.ShowAsync());
            return result;
        }
        catch (COMException exception) when ((uint)exception.HResult == 0x8000000B || exception.HResult == -2147417835 || exception.Message.Contains("invalid function", StringComparison.OrdinalIgnoreCase))
        {
            // Uses the same retry scheme as FieldsAsync, with the same placeholder so that the
            // second attempt lands at index 2.
            var tasks = new List<Task<ContentDialogResult>>();
            ContentDialog? dialogInstance = null;
            void CreateDialog()
            {
                dialogInstance = new ContentDialog { XamlRoot = XamlRoot, Title = T("Бирање", "Choose"), Content = message, PrimaryButtonText = T("Так", "Yes"), CloseButtonText = T("Не", "No"), DefaultButton = ContentDialogButton.Close };
                dialogInstance.PrimaryButtonClick += (_, _) => result = true;
                tasks.Add(dialogInstance.ShowAsync().AsTask());
            }
            DispatcherQueue.GetForCurrentThread().TryEnqueue(CreateDialog);
            while (tasks.Count == 0) await Task.Delay(10);
            var task = tasks[0];
            while (!task.IsCompleted) await Task.Delay(25);
            if (task.Exception is { } firstException)
            {
                var showDialog = firstException.Flatten().InnerExceptions.OfType<COMException>()
                    .FirstOrDefault(ex => (uint)ex.HResult == 0x8000000B || ex.HResult == -2147417835 || ex.Message.Contains("invalid function", StringComparison.OrdinalIgnoreCase));
                if (showDialog is not null)
                {
                    try { dialogInstance?.Hide(); } catch { }
                    tasks.Add(Task.FromResult(ContentDialogResult.None));
                    await Task.Delay(500);
                    DispatcherQueue.GetForCurrentThread().TryEnqueue(CreateDialog);
                    while (tasks.Count < 3) await Task.Delay(10);
                    task = tasks[2];
                    while (!task.IsCompleted) await Task.Delay(25);
                }
                else throw firstException;
            }
            // Returns whatever the last shown dialog set; a failed or dismissed attempt leaves it
            // false.
            return result;
        }
    }

    /// <summary>
    /// Returns the current selection for the requested type, or null. Building and resident
    /// selections win in any section, while JObject rows come from the list of the active section.
    /// Every other case falls back to the generic list, and an out-of-range index or a type
    /// mismatch gives null.
    /// </summary>
    private TItem? Selected<TItem>() where TItem : class
    {
        if (typeof(TItem) == typeof(root.Managed_Object) && _selectedBuilding as TItem is { } building) return building;
        if (typeof(TItem) == typeof(root.Resident) && _selectedResident as TItem is { } resident) return resident;
        if (_section == "StandardItems" && typeof(TItem) == typeof(JObject) && _selectedStandardItem as TItem is { } item) return item;
        if (_section == "Invoices" && typeof(TItem) == typeof(JObject) && _selectedInvoice as TItem is { } invoice) return invoice;
        if (_section == "Finance" && typeof(TItem) == typeof(JObject))
        {
            // Finance reads _visibleFinancePayments because the list index refers to the rows
            // currently shown, not to the full _financePayments.
            if (_financeList.SelectedIndex < 0 || _financeList.SelectedIndex >= _visibleFinancePayments.Count) return null;
            return _visibleFinancePayments[_financeList.SelectedIndex] as TItem;
        }
        if (_section == "Fund" && typeof(TItem) == typeof(JObject))
        {
            if (_fundList.SelectedIndex < 0 || _fundList.SelectedIndex >= _fundRows.Count) return null;
            return _fundRows[_fundList.SelectedIndex] as TItem;
        }
        if (_list.SelectedIndex < 0 || _list.SelectedIndex >= _records.Count) return null;
        return _records[_list.SelectedIndex] as TItem;
    }

    /// <summary>
    /// Hides every specialised panel and fills the generic list. _records and ItemsSource are built
    /// in the same order, so Selected can map SelectedIndex back to a record. The first row is
    /// selected when any exist.
    /// </summary>
    private void Show(IEnumerable<object> records, Func<object, string> format)
    {
        _overviewCards.Visibility = Visibility.Collapsed;
        _buildingCards.Visibility = Visibility.Collapsed;
        _residentCards.Visibility = Visibility.Collapsed;
        _invoiceTables.Visibility = Visibility.Collapsed;
        _financeTable.Visibility = Visibility.Collapsed;
        _fundTable.Visibility = Visibility.Collapsed;
        _list.Visibility = Visibility.Visible;
        _records = records.ToList();
        _list.ItemsSource = _records.Select(format).ToList();
        if (_records.Count > 0) _list.SelectedIndex = 0;
        SetStatus(F("Записи: {0}", "Records: {0}", _records.Count));
    }

    private void ShowOverviewCards(params (string Title, string Value, string Subtitle)[] metrics) => ShowOverviewCards(true, metrics);
}
