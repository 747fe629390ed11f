using System.Globalization;
using SkiaSharp;

namespace BrileTra.Pdf;

/// <summary>
/// Writes one building invoice as an A4 PDF (595 × 842 points): issuer, resident, period, the
/// service lines (with their consumption detail in the ConsumptionTable layout), the current
/// total, the carried balance and the amount due.
/// </summary>
public static class InvoicePdfWriter
{
    public static void Write(InvoicePdfInput input, string path, InvoicePdfTemplate template)
    {
        Directory.CreateDirectory(Path.GetDirectoryName(path)!);
        using var stream = File.Create(path);
        using var document = SKDocument.CreatePdf(stream);
        using var canvas = document.BeginPage(595, 842);
        using var typeface = SKTypeface.FromFamilyName("DejaVu Sans") ?? SKTypeface.Default;
        using var regular = new SKFont(typeface, 10);
        using var heading = new SKFont(typeface, 16);
        using var paint = new SKPaint { Color = SKColors.Black, IsAntialias = true };
        float y = 56;
        void Line(string text, SKFont font, float x = 48, float step = 16)
        {
            canvas.DrawText(text, x, y, SKTextAlign.Left, font, paint);
            y += step;
        }
        var culture = CultureInfo.GetCultureInfo("mk-MK");
        var building = input.ManagedObject;
        Line(building.Name, heading, step: 22);
        if (!string.IsNullOrWhiteSpace(building.Address)) Line(building.Address, regular);
        if (!string.IsNullOrWhiteSpace(building.TaxId)) Line("ЕДБ / Tax ID: " + building.TaxId, regular);
        if (!string.IsNullOrWhiteSpace(building.BankAccount)) Line($"{building.BankName} {building.BankAccount}".Trim(), regular);
        y += 10;
        Line($"Фактура / Invoice {(input.InvoiceNumber > 0 ? input.InvoiceNumber.ToString(CultureInfo.InvariantCulture) : "—")} · {input.InvoiceDate:dd.MM.yyyy}", heading, step: 22);
        Line($"Период / Period: {input.PeriodFrom:dd.MM.yyyy} – {input.PeriodTo:dd.MM.yyyy}", regular);
        Line($"Станар / Resident: {input.ResidentId} · {input.ResidentInvoiceNumber}", regular);
        if (input.AddDuplicateNotice) Line("ДУПЛИКАТ / DUPLICATE", regular);
        y += 10;
        foreach (var service in input.Services)
        {
            canvas.DrawText(service.Name, 48, y, SKTextAlign.Left, regular, paint);
            canvas.DrawText(service.Quantity.ToString("N2", culture), 330, y, SKTextAlign.Right, regular, paint);
            canvas.DrawText(service.Price.ToString("N2", culture), 420, y, SKTextAlign.Right, regular, paint);
            canvas.DrawText(service.Amount.ToString("N2", culture), 547, y, SKTextAlign.Right, regular, paint);
            y += 14;
            if (template == InvoicePdfTemplate.ConsumptionTable && !string.IsNullOrWhiteSpace(service.DetailText))
                Line(service.DetailText, regular, 60, 14);
        }
        y += 10;
        Line($"Тековно / Current: {input.CurrentTotal.ToString("N2", culture)}", regular, 330);
        Line($"Претходно салдо / Balance: {input.SavedBalance.ToString("N2", culture)}", regular, 330);
        Line($"Вкупно / Total: {input.TotalBeforeTax.ToString("N2", culture)}", heading, 330);
        document.EndPage();
        document.Close();
    }
}
