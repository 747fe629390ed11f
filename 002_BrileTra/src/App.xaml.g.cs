#pragma warning disable 1591

namespace BrileTra
{
    /// <summary>
    /// App
    /// </summary>
    public partial class App : global::Microsoft.UI.Xaml.Application
    {

        private MainWindow _window;

        public MainWindow MainWindow => _window;

        public App()
        {
            UnhandledException += App_UnhandledException;
            try
            {
                InitializeComponent();
            }
            catch (global::System.Exception exception)
            {
                WriteStartupError("App.InitializeComponent", exception);
                throw;
            }
        }

        protected override void OnLaunched(global::Microsoft.UI.Xaml.LaunchActivatedEventArgs args)
        {
            try
            {
                _window = new MainWindow();
                _window.Activate();
            }
            catch (global::System.Exception exception)
            {
                WriteStartupError("App.OnLaunched", exception);
                throw;
            }
        }

        private void App_UnhandledException(object sender, global::Microsoft.UI.Xaml.UnhandledExceptionEventArgs e)
        {
            WriteStartupError("Application.UnhandledException", e.Exception);
        }

        private static void WriteStartupError(string stage, global::System.Exception exception)
        {
            try
            {
                string folder = global::System.IO.Path.Combine(
                    global::System.Environment.GetFolderPath(global::System.Environment.SpecialFolder.LocalApplicationData),
                    "VelriMex 2");

                global::System.IO.Directory.CreateDirectory(folder);

                string logPath = global::System.IO.Path.Combine(folder, "startup-error.log");

                string entry =
                    $"{(global::System.DateTimeOffset.Now):O} | {stage}{(global::System.Environment.NewLine)}" +
                    $"{exception}{(global::System.Environment.NewLine)}{(global::System.Environment.NewLine)}";

                global::System.IO.File.AppendAllText(logPath, entry);
            }
            catch
            {
            }
        }
    }
}

#pragma warning restore 1591
