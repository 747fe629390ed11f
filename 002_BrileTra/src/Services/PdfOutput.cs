using System.Diagnostics;

namespace BrileTra.Services;

/// <summary>
/// "Save as PDF": the PDF printer the app prints into, and the step that leaves a PDF file at the
/// chosen path. Windows names its PDF printer "Microsoft Print to PDF"; the setting
/// VELRIMEX_PDF_PRINTER names another (on Linux the CUPS-PDF queue, e.g. "PDF"). A printer that
/// writes PostScript into the file, as CUPS queues do with print-to-file, gets its file turned into
/// PDF by Ghostscript.
/// </summary>
public static class PdfOutput
{
    public const string DefaultPrinter = "Microsoft Print to PDF";

    public static string PrinterName
        => Environment.GetEnvironmentVariable("VELRIMEX_PDF_PRINTER") is { Length: > 0 } name ? name : DefaultPrinter;

    /// <summary>Turns a PostScript print file into PDF in place; a PDF is left as it is.</summary>
    public static void Complete(string path)
    {
        var head = new byte[4];
        using (var file = File.OpenRead(path)) file.ReadExactly(head, 0, Math.Min(4, (int)file.Length));
        if (head[0] != (byte)'%' || head[1] != (byte)'!') return;
        var pdf = path + ".tmp.pdf";
        var start = new ProcessStartInfo("gs") { RedirectStandardOutput = true, RedirectStandardError = true, UseShellExecute = false };
        foreach (var argument in new[] { "-q", "-dSAFER", "-dBATCH", "-dNOPAUSE", "-sDEVICE=pdfwrite", "-sOutputFile=" + pdf, path })
            start.ArgumentList.Add(argument);
        using var process = Process.Start(start) ?? throw new InvalidOperationException("Ghostscript could not be started.");
        var error = process.StandardError.ReadToEnd();
        process.StandardOutput.ReadToEnd();
        process.WaitForExit();
        if (process.ExitCode != 0 || !File.Exists(pdf)) throw new InvalidOperationException("PDF was not written: " + error.Trim());
        File.Move(pdf, path, overwrite: true);
    }
}
