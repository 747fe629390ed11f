using WinRT.Interop;

namespace BrileTra.Services;

/// <summary>The application's main window, for APIs that need an owner window handle.</summary>
public static class GlobalAppWindow
{
    public static Window? Current => (Application.Current as App)?.MainWindow;

    public static IntPtr GetWindowHandle(this Window window) => WindowNative.GetWindowHandle(window);
}
