using System.Drawing;
using System.Drawing.Printing;

namespace BrileTra.Services;

/// <summary>
/// The drawing surface of one printed page. On Windows it is the printer's own. Elsewhere
/// System.Drawing prints through libgdiplus, whose PostScript surface places text by a scale of
/// its own rather than the page unit, so the page is drawn into a 300 dpi bitmap (one unit =
/// 1/100 inch, as on a printer) and the bitmap is printed when the page is disposed.
/// </summary>
internal sealed class PrintRaster : IDisposable
{
    private const int Scale = 3;
    private readonly PrintPageEventArgs _page;
    private readonly Bitmap? _bitmap;

    public Graphics Graphics { get; }

    private PrintRaster(PrintPageEventArgs page)
    {
        _page = page;
        var target = page.Graphics ?? throw new InvalidOperationException("Printer graphics surface is unavailable.");
        if (OperatingSystem.IsWindows()) { Graphics = target; return; }
        _bitmap = new Bitmap(page.PageBounds.Width * Scale, page.PageBounds.Height * Scale);
        Graphics = Graphics.FromImage(_bitmap);
        Graphics.Clear(System.Drawing.Color.White);
        Graphics.ScaleTransform(Scale, Scale);
    }

    public static PrintRaster For(PrintPageEventArgs page) => new(page);

    public void Dispose()
    {
        if (_bitmap is null) return;
        Graphics.Dispose();
        var target = _page.Graphics!;
        target.ResetTransform();
        target.PageUnit = GraphicsUnit.Display;
        target.PageScale = 1;
        target.DrawImage(_bitmap, new Rectangle(0, 0, _page.PageBounds.Width, _page.PageBounds.Height));
        _bitmap.Dispose();
    }
}
