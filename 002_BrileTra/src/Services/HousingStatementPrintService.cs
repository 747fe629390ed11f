/*
 * Prints monthly housing statements, given as JSON objects, to a named printer, or to a file that
 * PdfOutput.Complete then handles. Rows first turns each statement into a list of rows:
 * single-cell text blocks, plus five-column rows for cost items. The PrintPage handler then lays
 * those rows out page by page. Its document, row and page counters are captured by the handler and
 * persist between pages. A row too tall for the space left is cut at the characters that fit, and
 * the rest is inserted as the next row. Each statement starts on a new page, with page numbers
 * restarting at 1.
 */
using Newtonsoft.Json.Linq;
using System.Drawing;
using System.Drawing.Printing;

namespace BrileTra.Services;

public static class HousingStatementPrintService
{
    /// <summary>
    /// Each helper turns a missing node, missing key or JSON null into a neutral value: "" for
    /// text, 0 for amounts, a fresh empty array for lists and null for dates.
    /// </summary>
    private static string S(JToken? n, string k) => n?.Value<string>(k) ?? "";
    private static decimal D(JToken? n, string k) => n?.Value<decimal?>(k) ?? 0;
    private static JArray A(JToken? n, string k) => n?[k] as JArray ?? new JArray();
    private static DateTime? Dt(JToken? n, string k) => n?.Value<DateTime?>(k);
    public static void Print(IReadOnlyList<JObject> invoices, string printer, int copies, root.User_Connection connection, LocalizationService localization, string? output = null)
    {
        // Rejects an empty list before any printer settings are touched.
        if (invoices.Count == 0) throw new InvalidOperationException("Нема издадени пресметки.");
        // All row lists are built up front. They stay mutable because page splitting inserts
        // remainder rows into them while printing.
        var documents = invoices.Select(x => Rows(x, connection, localization)).ToList();
        // document indexes both invoices and documents; row is the next row to draw in that
        // statement; page counts pages within the current statement.
        int document = 0, row = 0, page = 1;
        using var printDocument = new PrintDocument { DocumentName = "VelriMex — месечни пресметки", PrintController = new StandardPrintController() };
        printDocument.PrinterSettings.PrinterName = printer;
        // The clamp keeps the short cast in range, so 0 becomes 1 and 500 becomes 100.
        printDocument.PrinterSettings.Copies = (short)Math.Clamp(copies, 1, 100);
        if (!printDocument.PrinterSettings.IsValid) throw new InvalidOperationException(localization.Translate("Печатачот не е достапен.", "Printer unavailable."));
        if (output is not null) { printDocument.PrinterSettings.PrintToFile = true; printDocument.PrinterSettings.PrintFileName = output; }
        // PaperSize uses hundredths of an inch, so 827 × 1169 is roughly 210 × 297 mm.
        printDocument.DefaultPageSettings.PaperSize = new PaperSize("A4", 827, 1169);
        printDocument.DefaultPageSettings.Margins = new Margins(45, 45, 45, 45);
        using var font = new Font("Segoe UI", 9f); using var bold = new Font("Segoe UI", 9f, FontStyle.Bold); using var title = new Font("Segoe UI", 14f, FontStyle.Bold); using var pen = new Pen(System.Drawing.Color.Silver);
        printDocument.PrintPage += (sender, e) =>
        {
            using var raster = PrintRaster.For(e);
            var graphics = raster.Graphics;
            graphics.ResetClip();
            // For printers, Display units are hundredths of an inch, matching MarginBounds and the
            // paper size above.
            graphics.PageUnit = GraphicsUnit.Display;
            graphics.TextRenderingHint = System.Drawing.Text.TextRenderingHint.SingleBitPerPixelGridFit;
            // Subtracting 28 reserves room for the footer, which is drawn 18 units above the
            // bottom margin.
            var bounds = e.MarginBounds; float top = bounds.Top; float width = bounds.Width; float bottom = bounds.Bottom - 28;
            string header = localization.Translate("Месечна пресметка / фактура", "Monthly statement / invoice") + " " + S(invoices[document], "number") + " · " + localization.Translate("Страна", "Page") + " " + page;
            graphics.DrawString(header, title, Brushes.Black, new RectangleF(bounds.Left, top, width, 30)); top += 36;
            using var format = new StringFormat { FormatFlags = StringFormatFlags.LineLimit };
            while (row < documents[document].Count)
            {
                var item = documents[document][row];
                var itemFont = item.Bold ? bold : font;
                // The five column fractions add up to exactly 1.0 of the printable width;
                // single-cell rows span the whole width.
                var widths = item.Cells.Length == 1 ? new[] { width } : new[] { width * .23f, width * .28f, width * .14f, width * .18f, width * .17f };
                // Text is measured 10 units narrower than its column (5 padding per side), and 10
                // is added back to the height. Widths are floored at 10 units.
                var heights = item.Cells.Select((text, i) => graphics.MeasureString(text, itemFont, (int)Math.Max(10, widths[i] - 10)).Height + 10).ToArray();
                float height = Math.Max(24, heights.Max());
                float available = bottom - top;
                bool splitForEmptyPage = height > available;
                if (splitForEmptyPage)
                {
                    // If under 80 units remain on a page that already holds rows (the header alone
                    // leaves top at Top+36), the row moves whole to the next page. On a fresh page
                    // the row is always split.
                    if (available < 80 && top > bounds.Top + 40) break;
                    using var splitFormat = new StringFormat { FormatFlags = StringFormatFlags.LineLimit };
                    var first = new string[item.Cells.Length]; var second = new string[item.Cells.Length];
                    for (int i = 0; i < item.Cells.Length; i++)
                    {
                        string text = item.Cells[i];
                        // fit receives how many characters of the cell fit in its column within
                        // the remaining height. The height is floored at 20 so tiny gaps still
                        // measure.
                        graphics.MeasureString(text, itemFont, new SizeF(widths[i] - 10, Math.Max(20, available - 14)), splitFormat, out int fit, out _);
                        fit = Math.Clamp(fit, 0, text.Length);
                        // Backs off one character so a UTF-16 surrogate pair is never cut in half.
                        if (fit > 0 && fit < text.Length && char.IsHighSurrogate(text[fit - 1])) fit--;
                        first[i] = text[..fit]; second[i] = text[fit..];
                    }
                    // If no cell can place a single character, it throws rather than emitting
                    // blank pages forever.
                    if (first.All(string.IsNullOrEmpty)) throw new InvalidOperationException("Printer page has no room for statement text.");
                    // The first part fills the rest of the page; with-expressions keep the Bold
                    // flag on both parts.
                    item = item with { Cells = first }; height = available;
                    // The remainder becomes the next row and is measured again on the following
                    // page, so very long text can split several times.
                    if (second.Any(x => x.Length > 0)) documents[document].Insert(row + 1, item with { Cells = second });
                }
                float x = bounds.Left;
                // Borders are drawn only for multi-cell table rows; single-cell rows are plain
                // text.
                for (int i = 0; i < item.Cells.Length; i++) { if (item.Cells.Length > 1) graphics.DrawRectangle(pen, x, top, widths[i], height); graphics.DrawString(item.Cells[i], itemFont, Brushes.Black, new RectangleF(x + 5, top + 5, widths[i] - 10, height - 10), format); x += widths[i]; }
                top += height; row++;
            }
            // A missing balance_date formats as an empty string.
            graphics.DrawString($"{localization.Translate("Страна", "Page")} {page} · {localization.Translate("Состојба заклучно со", "Balance as of")} {Dt(invoices[document], "balance_date"):dd.MM.yyyy}", font, Brushes.Gray, bounds.Left, bounds.Bottom - 18);
            // A finished statement moves to the next invoice and resets the page number; otherwise
            // the same statement continues on page+1.
            if (row >= documents[document].Count) { document++; row = 0; page = 1; } else page++;
            e.HasMorePages = document < documents.Count;
        };
        printDocument.Print();
        // Runs only after printing returns and only when a file path was given.
        if (output is not null) PdfOutput.Complete(output);
    }
    private static List<Row> Rows(JObject invoice, root.User_Connection connection, LocalizationService l)
    {
        List<Row> rows = new();
        if (S(invoice, "status") == "cancelled") Add(L("СТОРНИРАНА ПРЕСМЕТКА — само историски примерок", "CANCELLED STATEMENT — historical copy"), Bold: true);
        // Prefers the prior statement's number and falls back to its numeric uid when the number
        // is empty.
        if (invoice.Value<int?>("correction_of_uid") is int priorId && priorId > 0) Add(L("Исправка на претходна пресметка бр.: ", "Correction of prior statement no.: ") + (S(invoice, "correction_of_number") is { Length: > 0 } priorNumber ? priorNumber : priorId.ToString()), Bold: true);
        // An empty issuer_name falls back to the connection company's Whole_Name, then to
        // Short_Name when there is no company.
        Add(S(invoice, "issuer_name").Length is > 0 ? S(invoice, "issuer_name") : connection.Company?.Whole_Name ?? connection.Short_Name, Bold: true);
        Add($"{S(invoice, "issuer_address")} · {L("Даночен број","Tax number")}: {S(invoice, "issuer_tax_number")}");
        Add($"{S(invoice, "building_name")} · {S(invoice, "building_address")}\n{L("Посебен дел","Special unit")}: {S(invoice, "unit_number")} · {L("Примач","Recipient")}: {S(invoice, "recipient_name")}\n{L("Сопственици-должници","Owner debtors")}: {S(invoice, "debtor_name")}\n{L("Период","Period")}: {Dt(invoice, "period_from"):dd.MM.yyyy} – {Dt(invoice, "period_to"):dd.MM.yyyy}");
        Add(L("I. Редовно одржување, управувачки услуги и други плаќања","I. Regular maintenance, management services and other payments"), Bold: true);
        rows.Add(new([L("Трошок","Cost"), L("Документ / датум / добавувач","Document / date / supplier"), L("Вкупен трошок","Total cost"), L("Опфат / метод / основа / удел","Scope / method / basis / share"), L("Ваш износ MKD","Your amount MKD")], Bold: true));
        // Any item whose fund_kind is not "reserve", including one lacking the key, lands in
        // section I; reserve items go to section II.
        foreach (var item in A(invoice, "items").Where(x => S(x, "fund_kind") != "reserve"))
            rows.Add(new([S(item, "name"), $"{S(item, "document_number")}\n{Dt(item, "document_date"):dd.MM.yyyy}\n{S(item, "supplier_name")}\n{S(item, "evidence_reference")}\n{S(item, "decision_reference")}", D(item, "building_total").ToString("N2"), $"{L("Делови","Units")}: {D(item, "allocation_count")}\n{Code(S(item, "allocation_method"))}\n{D(item, "allocation_basis"):N4}\n{D(item, "allocation_share"):P4}", D(item, "amount").ToString("N2")]));
        Add(L("II. Резервен фонд","II. Reserve fund"), Bold: true);
        foreach (var item in A(invoice, "items").Where(x => S(x, "fund_kind") == "reserve"))
            Add($"{Dt(invoice, "period_from"):MM/yyyy} · {D(item, "allocation_basis"):N2} m² × {D(item, "reserve_rate"):N4} = {D(item, "amount"):N2} MKD\n{L("Законски минимум по m²","Statutory minimum per m²")}: {D(item, "minimum_rate"):N4}");
        Add($"{L("Издадена","Issued")}: {Dt(invoice, "issue_date"):dd.MM.yyyy} · {L("Рок за плаќање","Payment due")}: {Dt(invoice, "due_date"):dd.MM.yyyy}");
        Add($"{L("Вкупно за тековната пресметка","Current statement total")}: {D(invoice, "total_amount"):N2} MKD", Bold: true);
        Add(L("III. Претходни неплатени обврски — информативно, без повторно задолжување","III. Prior unpaid obligations — information, without duplicate charges"), Bold: true);
        foreach (var d in A(invoice, "debts")) Add($"{L("Фактура","Invoice")} {S(d, "number")} · {Dt(d, "date"):dd.MM.yyyy} · {Dt(d, "period_from"):MM/yyyy}\n{S(d, "debtor_name")} · {L("Редовни","Regular")}: {D(d, "regular_amount"):N2} · {L("Резервни","Reserve")}: {D(d, "reserve_amount"):N2} MKD");
        // Sums over every listed debt, e.g. regular amounts 100 and 50 give 150.00.
        Add($"{L("Вкупен претходен долг за редовно одржување","Total prior regular debt")}: {A(invoice, "debts").Sum(x => D(x, "regular_amount")):N2}\n{L("Вкупен претходен долг за резервен фонд","Total prior reserve debt")}: {A(invoice, "debts").Sum(x => D(x, "reserve_amount")):N2}");
        Add($"{L("Состојба на редовната сметка","Regular account balance")}: {D(invoice, "regular_fund_balance"):N2}\n{L("Состојба на резервен фонд","Reserve fund balance")}: {D(invoice, "reserve_fund_balance"):N2}\n{L("Заклучно со","As of")}: {Dt(invoice, "balance_date"):dd.MM.yyyy}");
        // Prints one line per account in each snapshot array, regular accounts first.
        foreach (var (field, name) in new[] { ("regular_account_snapshot", L("Редовен фонд","Regular fund")), ("reserve_account_snapshot", L("Резервен фонд","Reserve fund")) }) foreach (var acc in A(invoice, field)) Add($"{name}: {S(acc, "bank")} · {S(acc, "account")} · {S(acc, "iban")}");
        Add(L("Правна основа: Закон за домување, чл. 15–17, 32–33 и 42–47; упатство на РКД за месечна пресметка. Документите и договорните клаузули се достапни за увид.","Legal grounds: Housing Law, Arts. 15–17, 32–33 and 42–47; RKD monthly-statement guidance. Evidence and contractual clauses are available for inspection."));
        return rows;
        string L(string mk, string en) => l.Translate(mk, en);
        // Unknown allocation codes are printed as-is.
        string Code(string code) => code switch { "ownership_share" => l.Translate("Сопственички удел", "Ownership share"), "area_m2" => l.Translate("По m²", "By area"), "per_unit" => l.Translate("По посебен дел", "Per unit"), _ => code };
        void Add(string text, bool Bold = false) => rows.Add(new([text], Bold));
    }
    /// <summary>
    /// Rows with one cell are full-width text; five cells map to the table columns.
    /// </summary>
    private sealed record Row(string[] Cells, bool Bold = false);
}
