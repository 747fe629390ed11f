/*
 * Turns invoice rows held as JSON, plus resident and building data, into a printable invoice model
 * and prints it; it also prints plain lists of text lines. CreateInvoiceSession first builds a
 * detached print company, with bank accounts read from JSON snapshots stored on the invoice. It
 * then builds the document, one client and one article per item, and returns them in a session.
 * PrintInvoice later renders from that session's Renderer, either one clamped page or every page.
 * Value and FirstText carry all the lenient field reading, and PrintList paginates independently
 * of the invoice model.
 */
using System.Drawing;
using System.Drawing.Printing;
using Newtonsoft.Json.Linq;
using root;
using root.Printings;

namespace BrileTra.Services;

public static class VelriMexPrintService
{
    /// <summary>
    /// The connection must be non-null; when it has no Company, a new Company built from the
    /// connection serves as the source. The company has to exist before the document, because
    /// CreateInvoiceDocument fills its Clients and Articles lists and takes its Parent_Connection.
    /// </summary>
    public static InvoicePrintSession CreateInvoiceSession(
        JObject invoice,
        IReadOnlyList<JObject> items,
        Resident resident,
        Managed_Object? building,
        User_Connection connection)
    {
        ArgumentNullException.ThrowIfNull(connection);
        var company = CreatePrintCompany(connection.Company ?? new Company(connection: connection), connection, invoice);
        var document = CreateInvoiceDocument(invoice, items, resident, building, company);
        var invoiceDocument = new InvoicePrintDocumentX(company, document);

        return new InvoicePrintSession(company, document, invoiceDocument);
    }

    /// <summary>
    /// Prints from the session built by CreateInvoiceSession. When printAllPages is false, only the
    /// clamped selectedPageIndex is printed. A non-blank outputFileName sends the job to that file
    /// instead of the printer.
    /// </summary>
    public static void PrintInvoice(
        InvoicePrintSession session,
        string printerName,
        int copies,
        bool printAllPages,
        int selectedPageIndex,
        string? outputFileName = null)
    {
        ArgumentNullException.ThrowIfNull(session);
        if (string.IsNullOrWhiteSpace(printerName))
        {
            throw new InvalidOperationException("Не е избран печатач.");
        }

        // Example: with PageCount 3, an index of 5 becomes 2 and -1 becomes 0. Math.Clamp throws
        // when PageCount is 0, since its maximum would then be below its minimum.
        var pageIndex = printAllPages ? 0 : Math.Clamp(selectedPageIndex, 0, session.Renderer.PageCount - 1);
        using var document = CreateDocument($"Фактура {session.Document.Number ?? 0}");
        document.PrinterSettings.PrinterName = printerName;
        // Copies are held between 1 and 9, so the checked short cast cannot overflow; 0 becomes 1
        // and 20 becomes 9.
        document.PrinterSettings.Copies = checked((short)Math.Clamp(copies, 1, 9));
        if (!string.IsNullOrWhiteSpace(outputFileName))
        {
            // Both settings are needed together: PrintToFile alone has no target, and the name
            // alone is ignored.
            document.PrinterSettings.PrintToFile = true;
            document.PrinterSettings.PrintFileName = outputFileName;
        }

        // Paper size comes from the renderer's own page constants and the margins are zero, so the
        // renderer alone decides where content sits on the sheet.
        document.DefaultPageSettings.PaperSize = new PaperSize("A4", InvoicePrintDocumentX.PageWidth, InvoicePrintDocumentX.PageHeight);
        document.DefaultPageSettings.Margins = new Margins(0, 0, 0, 0);
        // Validity is checked only after PrinterName is set, so it reflects the chosen printer.
        if (!document.PrinterSettings.IsValid)
        {
            throw new InvalidOperationException("Избраниот печатач не е достапен.");
        }

        // The handler advances the captured pageIndex once per page. In single-page mode
        // HasMorePages is false after the first call. In all-pages mode it runs from 0 until
        // PageCount is reached.
        document.PrintPage += (_, e) =>
        {
            using var raster = PrintRaster.For(e);
            var graphics = raster.Graphics;
            // Display units at scale 1 match the unit passed to RenderPage, so the renderer's
            // coordinates map one to one.
            graphics.PageUnit = GraphicsUnit.Display;
            graphics.PageScale = 1;
            graphics.TextRenderingHint = System.Drawing.Text.TextRenderingHint.ClearTypeGridFit;
            session.Renderer.RenderPage(graphics, pageIndex, GraphicsUnit.Display);
            pageIndex++;
            e.HasMorePages = printAllPages && pageIndex < session.Renderer.PageCount;
        };
        // The preview window renders the same session; libgdiplus (System.Drawing off Windows)
        // does not survive overlapping renders.
        lock (session.Renderer) document.Print();
        // Runs only for file output and only after Print has returned.
        if (!string.IsNullOrWhiteSpace(outputFileName)) PdfOutput.Complete(outputFileName);
    }

    /// <summary>
    /// Copies the connection and company into new objects. The later assignments (Company,
    /// Bank_Accounts, Clients, Articles) therefore land on the copies and leave the caller's
    /// objects unchanged.
    /// </summary>
    private static Company CreatePrintCompany(Company source, User_Connection sourceConnection, JObject invoice)
    {
        var connection = new User_Connection
        {
            ID = sourceConnection.ID,
            Internal_ID = sourceConnection.Internal_ID,
            User_ID = sourceConnection.User_ID,
            User = sourceConnection.User,
            Company_Row_ID = sourceConnection.Company_Row_ID,
            Company_ID = sourceConnection.Company_ID,
            Short_Name = sourceConnection.Short_Name,
            Server_Address = sourceConnection.Server_Address,
            Database = sourceConnection.Database,
            Address = sourceConnection.Address,
            City = sourceConnection.City,
            Country = sourceConnection.Country,
            Phone = sourceConnection.Phone,
            Mail = sourceConnection.Mail
        };
        // Blank fields fall back through FirstText. For example, a blank source Short_Name with a
        // connection Short_Name of "X" yields "X"; if both are blank it yields "VelriMex".
        var company = new Company
        {
            Parent_Connection = connection,
            ID = source.ID,
            Internal_ID = source.Internal_ID,
            Short_Name = FirstText(source.Short_Name, sourceConnection.Short_Name, "VelriMex"),
            Whole_Name = FirstText(source.Whole_Name, source.Short_Name, sourceConnection.Short_Name),
            Prefix = source.Prefix,
            Address = FirstText(source.Address, sourceConnection.Address),
            Number = source.Number,
            City = FirstText(source.City, sourceConnection.City),
            Country = FirstText(source.Country, sourceConnection.Country),
            Phone = FirstText(source.Phone, sourceConnection.Phone),
            EMail = FirstText(source.EMail, sourceConnection.Mail),
            Website = source.Website,
            Web_Site = source.Web_Site,
            Contact_Phone = source.Contact_Phone,
            Tax_Number = source.Tax_Number,
            PID = source.PID,
            Slogan_1 = source.Slogan_1,
            Slogan_2 = source.Slogan_2
        };
        // Links the copy back to its company, so code that reaches the company through the
        // connection finds this print model.
        connection.Company = company;
        company.Bank_Accounts = new Bank_Accounts(company);
        // Each snapshot is a JSON array string of accounts. A parse or conversion failure stops at
        // that point, but accounts already added stay. For example, a valid regular snapshot
        // followed by a malformed reserve one still prints the regular accounts.
        try
        {
            foreach (var (Kind, Accounts) in new[]
            {
                ("Редовен фонд", Value<string>(invoice, "regular_account_snapshot")),
                ("Резервен фонд", Value<string>(invoice, "reserve_account_snapshot"))
            })
            {
                // A missing or blank snapshot counts as an empty array rather than a parse error.
                foreach (var item in string.IsNullOrWhiteSpace(Accounts) ? new JArray() : JArray.Parse(Accounts!))
                {
                    // Note gets the fund kind as a prefix. With a null note, "Редовен фонд: " is
                    // trimmed to "Редовен фонд". TrimEnd also strips any trailing colons or spaces
                    // of the note itself.
                    company.Bank_Accounts.List.Add(new Bank_Account
                    {
                        XX = company,
                        ID = item.Value<int?>("id") ?? 0,
                        Account = item.Value<string>("account") ?? string.Empty,
                        Bank = item.Value<string>("bank") ?? string.Empty,
                        IBAN = item.Value<string>("iban") ?? string.Empty,
                        Swift = item.Value<string>("swift") ?? string.Empty,
                        Note = $"{Kind}: {item.Value<string>("note")}".TrimEnd(' ', ':')
                    });
                }
            }
        }
        catch
        {
            // A corrupted account snapshot must not prevent printing; the
            // fallback model below guarantees safe empty values.
        }

        // Guarantees at least one account, possibly empty, whether the snapshots were blank or
        // unreadable.
        if (company.Bank_Accounts.List.Count == 0)
        {
            company.Bank_Accounts.List.Add(new Bank_Account { XX = company });
        }

        // Both lists start empty here and are filled by CreateInvoiceDocument.
        company.Clients = new Clients(company);
        company.Articles = new Articles(company);
        return company;
    }

    /// <summary>
    /// Relies on company already carrying Parent_Connection, Clients and Articles from
    /// CreatePrintCompany. Calling it on a bare Company would fail on those members.
    /// </summary>
    private static DocumentX CreateInvoiceDocument(
        JObject invoice,
        IReadOnlyList<JObject> items,
        Resident resident,
        Managed_Object? building,
        Company company)
    {
        var connection = company.Parent_Connection;
        // A missing invoice date becomes today, and document_date and expire_date fall back to
        // that same date.
        var date = Value<DateTime?>(invoice, "date") ?? DateTime.Today;
        // Lookup order is the invoice's client_id, then the resident's ID, then 0. The same ID
        // goes on the Client added below, so document and client match.
        var clientId = Value<int?>(invoice, "client_id") ?? resident?.ID ?? 0;
        var document = new DocumentX(connection, Item_Direction.Out)
        {
            Parent_Documents = new DocumentXs(connection, "outgoing_invoices", "outgoing_invoice_items"),
            ID = Value<int?>(invoice, "id") ?? 0,
            Number = Value<int?>(invoice, "number") ?? 0,
            Date = date,
            Document_Date = Value<DateTime?>(invoice, "document_date") ?? date,
            Expire_Date = Value<DateTime?>(invoice, "expire_date") ?? date,
            UID = Value<int?>(invoice, "uid"),
            Client_ID = clientId,
            Subject_ID = Value<int?>(invoice, "subject_id") ?? building?.ID,
            Subject_Type = Value<int?>(invoice, "subject_type") ?? 3,
            Subject_Display_Name = building?.Name ?? string.Empty,
            Note = BuildHousingInvoiceNote(invoice, items),
            Tax_Free = Value<bool?>(invoice, "tax_free") ?? false,
            Invoice_Type = InvoiceType.Regular
        };

        // Exactly one client is registered, combining resident identity with building location;
        // the address prefers the building's over the resident's.
        company.Clients.List.Add(new Client(company)
        {
            ID = clientId,
            Is_Company = false,
            Person_Name = resident?.Name ?? string.Empty,
            Person_Surname = resident?.Surname ?? string.Empty,
            PID = resident?.PID ?? string.Empty,
            Address = FirstText(building?.Address, resident?.Address),
            Number = BuildClientNumber(building, resident),
            City = building?.City ?? string.Empty,
            Country = building?.Country ?? string.Empty,
            Phone = resident?.Phone ?? string.Empty
        });

        // Article IDs are list positions 1..n rather than JSON article_id values, which go into
        // Code. Each item's Article_ID matches the article added in the same pass.
        for (var index = 0; index < items.Count; index++)
        {
            var item = items[index];
            var articleId = Value<int?>(item, "article_id") ?? 0;
            // Name lookup: the item's name, then "Фонд за згради" for article_id -1, then "Ставка
            // {id}". A nameless item with article_id 7 prints "Ставка 7", and one with no
            // article_id prints "Ставка 0".
            var name = FirstText(
                Value<string>(item, "name"),
                articleId == -1 ? "Фонд за згради" : null,
                $"Ставка {articleId}");
            var unit = FirstText(Value<string>(item, "unit"), "пар.");
            company.Articles.List.Add(new Article(company)
            {
                ID = index + 1,
                Code = articleId,
                Name = name,
                Unit = unit
            });
            // Price_Base falls back to price_out. Tax_Out and Tax_Percent both take tax_out first
            // and tax_percent second, so they always hold the same value.
            document.Items.Add(new DocumentXItem(document, company)
            {
                ID = Value<int?>(item, "id") ?? 0,
                UID = Value<int?>(item, "uid"),
                Number = index + 1,
                Article_ID = index + 1,
                Code = articleId,
                Fiscal_Name = name,
                Unit = unit,
                Quantity = Value<decimal?>(item, "quantity") ?? 0m,
                Price_Base = Value<decimal?>(item, "price_base") ?? Value<decimal?>(item, "price_out") ?? 0m,
                Price_Out = Value<decimal?>(item, "price_out") ?? 0m,
                Tax_Out = Value<decimal?>(item, "tax_out") ??
                          Value<decimal?>(item, "tax_percent") ?? 0m,
                Tax_Percent = Value<decimal?>(item, "tax_out") ??
                              Value<decimal?>(item, "tax_percent") ?? 0m,
                Note = BuildHousingItemNote(item)
            });
        }
        return document;
    }

    /// <summary>
    /// Builds one " | "-joined summary. The five money lines are always present, while the period,
    /// debtor and legal basis appear only when present in the invoice. Numbers and dates use the
    /// current culture's formatting.
    /// </summary>
    private static string BuildHousingInvoiceNote(JObject invoice, IReadOnlyList<JObject> items)
    {
        var period = Value<DateTime?>(invoice, "period_from");
        var periodEnd = Value<DateTime?>(invoice, "period_to");
        // Without total_amount, the total is the sum of quantity × price_out. Items of 2 × 10 and
        // 1 × 5 give 25.00.
        var total = Value<decimal?>(invoice, "total_amount") ??
                    items.Sum(item => (Value<decimal?>(item, "quantity") ?? 0) *
                                      (Value<decimal?>(item, "price_out") ?? 0));
        // Fund kinds are matched case-insensitively. Items of any other kind, or none, count only
        // toward the overall total.
        var managerAndOtherTotal = items
            .Where(item => string.Equals(Value<string>(item, "fund_kind"), "manager", StringComparison.OrdinalIgnoreCase))
            .Sum(item => (Value<decimal?>(item, "quantity") ?? 0) * (Value<decimal?>(item, "price_out") ?? 0));
        var otherTotal = items
            .Where(item => string.Equals(Value<string>(item, "fund_kind"), "other", StringComparison.OrdinalIgnoreCase))
            .Sum(item => (Value<decimal?>(item, "quantity") ?? 0) * (Value<decimal?>(item, "price_out") ?? 0));
        var reserveTotal = items
            .Where(item => string.Equals(Value<string>(item, "fund_kind"), "reserve", StringComparison.OrdinalIgnoreCase))
            .Sum(item => (Value<decimal?>(item, "quantity") ?? 0) * (Value<decimal?>(item, "price_out") ?? 0));
        var debtor = Value<string>(invoice, "debtor_name");
        return string.Join(" | ", new[]
        {
            period == null || periodEnd == null ? null : $"Период {period:d}–{periodEnd:d}",
            $"Вкупен трошок/удел: {total:N2}",
            $"Резервен фонд: {reserveTotal:N2}",
            $"Награда управител: {managerAndOtherTotal:N2}",
            $"Други плаќања: {otherTotal:N2}",
            $"Состојба редовен фонд: {Value<decimal?>(invoice, "regular_fund_balance") ?? 0:N2}",
            $"Состојба резервен фонд: {Value<decimal?>(invoice, "reserve_fund_balance") ?? 0:N2}",
            string.IsNullOrWhiteSpace(debtor) ? null : "Должник: " + debtor,
            Value<string>(invoice, "legal_basis")
        }.Where(value => !string.IsNullOrWhiteSpace(value)));
    }

    /// <summary>
    /// Builds a per-item note from allocation details. Parts that are null or blank, including an
    /// unknown scope or missing references, are dropped before joining.
    /// </summary>
    private static string BuildHousingItemNote(JObject item)
    {
        var total = $"Вкупен трошок: {Value<decimal?>(item, "building_total") ?? 0:N2}";
        var scope = Value<string>(item, "allocation_scope");
        // P4 shows the share as a percentage with four decimals, so 0.125 appears as 12.5000 with
        // a percent sign.
        var share = $"Удел: {Value<decimal?>(item, "allocation_share") ?? 0:P4}";
        // Three known method codes are translated. Any other value passes through unchanged, and
        // null stays null and is dropped from the join.
        var method = Value<string>(item, "allocation_method") switch
        {
            "per_unit" => "Еднакво по посебен дел",
            "area_m2" => "По м²",
            "ownership_share" => "По сопственички удел",
            var value => value
        };
        return string.Join(" | ", new[]
        {
            total,
            scope,
            share,
            method,
            Value<string>(item, "evidence_reference"),
            Value<string>(item, "supplier_name"),
            Value<string>(item, "decision_reference"),
            Value<string>(item, "legal_basis")
        }.Where(value => !string.IsNullOrWhiteSpace(value)));
    }

    /// <summary>
    /// A building "12" with apartment "5" gives "12, стан 5"; no building number gives "стан 5"; no
    /// apartment gives "12".
    /// </summary>
    private static string BuildClientNumber(Managed_Object? building, Resident? resident)
    {
        var buildingNumber = building?.Number?.Trim() ?? string.Empty;
        var apartmentNumber = resident?.House_Number?.Trim() ?? string.Empty;
        if (string.IsNullOrWhiteSpace(apartmentNumber))
        {
            return buildingNumber;
        }

        return string.IsNullOrWhiteSpace(buildingNumber)
            ? $"стан {apartmentNumber}"
            : $"{buildingNumber}, стан {apartmentNumber}";
    }

    /// <summary>
    /// Finds the first property whose name matches case-insensitively. A missing, null or undefined
    /// value yields default(T), which is null for the nullable types used here.
    /// </summary>
    private static T? Value<T>(JObject source, string name)
    {
        var property = source.Properties().FirstOrDefault(item =>
            string.Equals(item.Name, name, StringComparison.OrdinalIgnoreCase));
        if (property?.Value == null ||
            property.Value.Type is JTokenType.Null or JTokenType.Undefined)
        {
            return default;
        }

        // Conversion errors propagate for every type except bool?, which gets the lenient fallback
        // below.
        try
        {
            return property.Value.ToObject<T>();
        }
        catch when (typeof(T) == typeof(bool?))
        {
            // SQL rows expose `tax_free` as 0/1, which Newtonsoft refuses for `bool?`.
            var raw = property.Value.ToString();
            // "1", "true" and "True" are true, and so is any casing bool.TryParse accepts. "0" and
            // any other text give false.
            return (T)(object)(raw is "1" or "true" or "True" || (bool.TryParse(raw, out var parsed) && parsed));
        }
    }
    /// <summary>
    /// Returns the first non-blank value, trimmed; when all values are null or blank, returns an
    /// empty string.
    /// </summary>
    private static string FirstText(params string?[] values) =>
        values.FirstOrDefault(value => !string.IsNullOrWhiteSpace(value))?.Trim() ?? string.Empty;

    /// <summary>
    /// No printer name is set, so the job goes to the default printer. The captured index carries
    /// across pages, and each page repeats both header lines before continuing the list.
    /// </summary>
    public static void PrintList(string title, IReadOnlyList<string> lines, string company)
    {
        var index = 0;
        using var document = CreateDocument(title);
        document.PrintPage += (_, e) =>
        {
            // Fonts and the raster are created and disposed on every page.
            using var header = new Font("Segoe UI", 16, FontStyle.Bold);
            using var body = new Font("Segoe UI", 9);
            using var raster = PrintRaster.For(e);
            var graphics = raster.Graphics;
            graphics.PageUnit = GraphicsUnit.Display;
            graphics.TextRenderingHint = System.Drawing.Text.TextRenderingHint.ClearTypeGridFit;
            var bounds = e.MarginBounds;
            var y = bounds.Top;
            // A null company prints "VelriMex" instead.
            graphics.DrawString(company ?? "VelriMex", header, Brushes.Black, bounds.Left, y);
            y += 28;
            graphics.DrawString(title, header, Brushes.Black, bounds.Left, y);
            y += 34;
            // Each line gets a 30-unit row, and rows stop 24 units above the bottom margin; the
            // remaining lines move to the next page.
            while (index < lines.Count && y < bounds.Bottom - 24)
            {
                graphics.DrawString(lines[index++], body, Brushes.Black,
                    new RectangleF(bounds.Left, y, bounds.Width, 30));
                y += 30;
            }

            e.HasMorePages = index < lines.Count;
        };
        document.Print();
    }

    /// <summary>
    /// OriginAtMargins false keeps drawing coordinates unshifted by margins. PrintInvoice relies on
    /// this with zero margins, while PrintList offsets by MarginBounds itself.
    /// </summary>
    private static PrintDocument CreateDocument(string name) => new()
    {
        DocumentName = name,
        PrintController = new StandardPrintController(),
        OriginAtMargins = false
    };
}
