using Uno.UI.Hosting;

namespace BrileTra;

/// <summary>
/// The start. Windows App SDK generated Main from App.xaml; on the Uno Platform the host is built
/// here: the real App, on the X11 host (a display, or Xvfb where there is none).
/// </summary>
public static class Program
{
    [STAThread]
    public static void Main(string[] args)
    {
        UnoPlatformHostBuilder.Create()
            .App(() => new App())
            .UseX11()
            .Build()
            .Run();
    }
}
