/*
 * A title bar control that wraps a shared title box and adds a language picker, a logged-user
 * avatar with name and role, and an update-available button that starts an external updater. The
 * constructor builds one flyout item per language option and attaches the flyout to the third
 * secondary button. Picking an item relabels that button and raises LanguageChanged, but
 * _currentLanguage changes only through SetLanguage, so localized texts follow SetLanguage alone.
 * The last update result is kept so ApplyUpdateAvailability can redraw the update button in a new
 * language, and clicking it copies the updater into a fresh folder under local app data and starts
 * it there.
 */
using System;
using System.IO;
using System.Threading;
using System.Threading.Tasks;
using System.Text.Json;
using System.Diagnostics;
using Microsoft.UI.Xaml;
using Microsoft.UI.Xaml.Controls;
using Microsoft.UI.Xaml.Controls.Primitives;
using Microsoft.UI.Xaml.Media.Imaging;
using Microsoft.UI.Xaml.Media;
using Microsoft.UI.Xaml.Shapes;
using Path = System.IO.Path;
using root;
using Root.WinUI.Controls;
using Windows.Foundation;
using System.Runtime.InteropServices.WindowsRuntime;
using Windows.Storage.Streams;
using BrileTra.Services;
using TranslateX;

namespace BrileTra.Controls;

public sealed partial class VelriMexTitleBar : UserControl
{
    /// <summary>
    /// Registered as dependency properties so they can be set from XAML; Title falls back to
    /// "VelriMex 2" when nothing is assigned.
    /// </summary>
    public static readonly DependencyProperty TitleProperty =
        DependencyProperty.Register(nameof(Title), typeof(string), typeof(VelriMexTitleBar), new PropertyMetadata("VelriMex 2"));

    public static readonly DependencyProperty SubtitleProperty =
        DependencyProperty.Register(nameof(Subtitle), typeof(string), typeof(VelriMexTitleBar), new PropertyMetadata(string.Empty));

    public static readonly DependencyProperty ActionContentProperty =
        DependencyProperty.Register(nameof(ActionContent), typeof(object), typeof(VelriMexTitleBar), new PropertyMetadata(null));

    public static readonly DependencyProperty FullHeightCommandContentProperty =
        DependencyProperty.Register(nameof(FullHeightCommandContent), typeof(object), typeof(VelriMexTitleBar), new PropertyMetadata(null));

    private readonly MenuFlyout _languageFlyout = new();
    /// <summary>
    /// Array order is the menu order, and index 0 supplies the button label shown before
    /// SetLanguage is first called.
    /// </summary>
    private readonly LanguageOption[] _languageOptions = CreateLanguageOptions();
    /// <summary>
    /// Holds a result only when it reports an available update with a manifest; ShowAvailableUpdate
    /// stores null otherwise.
    /// </summary>
    private UpdateCheckResult? _lastUpdateResult;
    /// <summary>
    /// Stays at the enum's default value until SetLanguage runs; the menu click handler does not
    /// assign it.
    /// </summary>
    private LanguageX _currentLanguage;

    public VelriMexTitleBar()
    {
        InitializeComponent();
        foreach (var option in _languageOptions)
        {
            var item = new MenuFlyoutItem { Text = option.Label, Tag = option.Value };
            item.Click += LanguageMenuItem_Click;
            _languageFlyout.Items.Add(item);
        }

        // With the current option list this shows "МК" until a language is set.
        SharedTitleBox.ThirdSecondaryButton.Content = _languageOptions[0].ShortLabel;
        SharedTitleBox.ThirdSecondaryButton.Flyout = _languageFlyout;
        SharedTitleBox.FirstSecondaryButton.Content = null;
        SharedTitleBox.FirstSecondaryButton.IsHitTestVisible = true;
        // The full-height button does no work of its own here; it only raises LoggedUserRequested
        // for the host to handle.
        SharedTitleBox.FullHeightButton.Click += delegate
        {
            LoggedUserRequested?.Invoke(this, EventArgs.Empty);
        };
        ToolTipService.SetToolTip(SharedTitleBox.ThirdSecondaryButton, "Јазик / Language");
    }

    public string Title
    {
        get => (string)GetValue(TitleProperty);
        set => SetValue(TitleProperty, value);
    }

    public string Subtitle
    {
        get => (string)GetValue(SubtitleProperty);
        set => SetValue(SubtitleProperty, value);
    }

    public object? ActionContent
    {
        get => GetValue(ActionContentProperty);
        set => SetValue(ActionContentProperty, value);
    }

    public object? FullHeightCommandContent
    {
        get => GetValue(FullHeightCommandContentProperty);
        set => SetValue(FullHeightCommandContentProperty, value);
    }

    public FrameworkElement DragRegion => SharedTitleBox.DragRegion;

    public Button FirstSecondaryButton => SharedTitleBox.FirstSecondaryButton;

    public Style? FullHeightButtonStyle => SharedTitleBox.FullHeightButton.Style;

    public event EventHandler<LanguageX>? LanguageChanged;
    public event EventHandler? LoggedUserRequested;

    public void SetLanguage(LanguageX language)
    {
        _currentLanguage = language;
        // Macedonian and English use fixed tooltip texts, and every other language is looked up in
        // the translation catalog by the English key.
        SharedTitleBox.ThirdSecondaryButton.SetValue(ToolTipService.ToolTipProperty, language == LanguageX.Macedonian
            ? "Јазик"
            : language == LanguageX.English
                ? "Language"
                : VelriMexTranslationCatalog.Translate(language, "Language"));
        // If the language is not in the option list, the loop finds nothing and the button keeps
        // its previous label.
        foreach (var option in _languageOptions)
        {
            if (option.Value == language)
            {
                SharedTitleBox.ThirdSecondaryButton.Content = option.ShortLabel;
                break;
            }
        }

        // Redraws the update button texts so they follow the newly set language.
        ApplyUpdateAvailability();
    }

    public void UpdateCaptionInset(double rightInset)
    {
        SharedTitleBox.UpdateCaptionInset(rightInset);
    }

    public void SetLoggedUser(User? user, string primaryText, string secondaryText)
    {
        LoggedUserNameText.Text = primaryText;
        LoggedUserRoleText.Text = secondaryText;
        // The fallback icon is shown first, so a user with no image data, or one whose image fails
        // to decode, still gets an avatar.
        LoggedUserImage.Visibility = Visibility.Collapsed;
        LoggedUserFallbackIcon.Visibility = Visibility.Visible;
        ToolTipService.SetToolTip(SharedTitleBox.FullHeightButton, $"{primaryText}\n{secondaryText}");

        if (user is not null && !string.IsNullOrWhiteSpace(user.Image_Data))
            _ = LoadLoggedUserImageAsync(user.Image_Data);
    }

    private async Task LoadLoggedUserImageAsync(string rawImage)
    {
        try
        {
            var trimmed = rawImage.Trim();
            var commaIndex = trimmed.IndexOf(',');
            // Strips a data URI header, so "data:image/png;base64,AAAA" becomes "AAAA"; plain
            // base64 without the header is used as is.
            if (trimmed.StartsWith("data:image", StringComparison.OrdinalIgnoreCase) && commaIndex >= 0)
                trimmed = trimmed[(commaIndex + 1)..];

            // Line breaks are removed so wrapped base64 text decodes; any other invalid input
            // throws FormatException, which the catch below turns into the fallback icon.
            var bytes = Convert.FromBase64String(trimmed.Replace("\r", "").Replace("\n", ""));
            using var stream = new InMemoryRandomAccessStream();
            // Written straight to the stream: a DataWriter would close the stream when disposed, and
            // Uno has no DataWriter.DetachStream to keep it open.
            await stream.WriteAsync(bytes.AsBuffer());
            await stream.FlushAsync();

            // Writing leaves the position at the end of the stream, so it is rewound before the
            // bitmap reads from it.
            stream.Seek(0);
            var bitmap = new BitmapImage();
            await bitmap.SetSourceAsync(stream);

            LoggedUserImage.Fill = new ImageBrush
            {
                ImageSource = bitmap,
                Stretch = Stretch.UniformToFill
            };
            LoggedUserImage.Visibility = Visibility.Visible;
            LoggedUserFallbackIcon.Visibility = Visibility.Collapsed;
        }
        catch
        {
            // Any failure in decoding, writing or loading the bitmap restores the fallback icon.
            LoggedUserImage.Visibility = Visibility.Collapsed;
            LoggedUserFallbackIcon.Visibility = Visibility.Visible;
        }
    }

    private void LanguageMenuItem_Click(object sender, RoutedEventArgs e)
    {
        // Items without a LanguageX tag are ignored.
        if (sender is not MenuFlyoutItem { Tag: LanguageX language })
            return;

        foreach (var option in _languageOptions)
        {
            if (option.Value == language)
            {
                SharedTitleBox.ThirdSecondaryButton.Content = option.ShortLabel;
                break;
            }
        }

        // Only raises the event; the host is expected to call SetLanguage if texts should change.
        LanguageChanged?.Invoke(this, language);
    }

    public void ShowAvailableUpdate(UpdateCheckResult result)
    {
        // A result with no update, or with a null manifest, clears the stored state, so
        // ApplyUpdateAvailability then hides the button.
        _lastUpdateResult = result.IsUpdateAvailable && result.Manifest is not null ? result : null;
        ApplyUpdateAvailability();
    }


    public void HideAvailableUpdate()
    {
        _lastUpdateResult = null;
        UpdateAvailableButton.Visibility = Visibility.Collapsed;
    }

    private void ApplyUpdateAvailability()
    {
        // Checked again here because SetLanguage also calls this method, whether or not an update
        // was ever shown.
        if (_lastUpdateResult is not { IsUpdateAvailable: true, Manifest: not null })
        {
            UpdateAvailableButton.Visibility = Visibility.Collapsed;
            return;
        }

        var result = _lastUpdateResult;
        UpdateButtonTitleText.Text = Text("Достапна е нова верзија", "A new version is available");
        // The guard above ensures Manifest is not null at this point.
        UpdateButtonVersionText.Text = string.Format(Text("Верзија {0} • кликнете за ажурирање", "Version {0} • click to update"), result.Manifest!.Version);
        ToolTipService.SetToolTip(UpdateAvailableButton,
            string.Format(Text("Достапна е верзија {0}. Тековна верзија: {1}. Кликнете за ажурирање.", "Version {0} is available. Current version: {1}. Click to update."), result.Manifest!.Version, result.CurrentVersion));
        UpdateAvailableButton.Visibility = Visibility.Visible;
    }

    private async void UpdateAvailableButton_Click(object sender, RoutedEventArgs e)
    {
        // OpenUpdaterAsync catches its own exceptions, so this async void handler does not let
        // them escape.
        await OpenUpdaterAsync();
    }

    private async Task OpenUpdaterAsync()
    {
        try
        {
            var sourceUpdaterPath = Path.Combine(AppContext.BaseDirectory, "VelriMexUpdater.exe");
            if (!File.Exists(sourceUpdaterPath))
                throw new FileNotFoundException(Text("Updater-от не е пронајден во инсталацискиот фолдер.", "The updater was not found in the installation folder."), sourceUpdaterPath);

            // A timestamp down to milliseconds gives separate launches separate runtime folders
            // under local app data.
            var runtimeDirectory = Path.Combine(
                Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData),
                "VelriMex 2",
                "UpdaterRuntime",
                DateTime.Now.ToString("yyyyMMddHHmmssfff"));
            Directory.CreateDirectory(runtimeDirectory);

            // The updater is run from this copy, not from the install folder that it receives as
            // --install-dir.
            var runnerUpdaterPath = Path.Combine(runtimeDirectory, "VelriMexUpdater.exe");
            CopyFileWithRetry(sourceUpdaterPath, runnerUpdaterPath);

            // A trailing backslash inside the quoted argument would be read as an escaped quote by
            // Windows command-line parsing, so it is trimmed.
            var installDirectory = AppContext.BaseDirectory.TrimEnd(Path.DirectorySeparatorChar, Path.AltDirectorySeparatorChar);
            var startInfo = new ProcessStartInfo
            {
                FileName = runnerUpdaterPath,
                Arguments = $"--runner --install-dir \"{installDirectory}\" --language \"{_currentLanguage}\"",
                WorkingDirectory = runtimeDirectory,
                UseShellExecute = true
            };

            // The process is started without waiting for it; the control keeps running.
            Process.Start(startInfo);
        }
        catch (Exception ex)
        {
            // Without a XamlRoot the dialog cannot be shown, and the error is then dropped.
            if (XamlRoot is not null)
            {
                var dialog = new ContentDialog
                {
                    XamlRoot = XamlRoot,
                    Title = "VelriMex 2",
                    Content = Text("Updater-от не може да се стартува: ", "The updater could not be started: ") + ex.Message,
                    CloseButtonText = "OK"
                };
                await dialog.ShowAsync();
            }
        }
    }


    /// <summary>
    /// Retries only on IOException and UnauthorizedAccessException, sleeping 200, 400, up to 1600
    /// ms after attempts 1 to 8, which is 7200 ms in all before giving up; other exceptions
    /// propagate at once.
    /// </summary>
    private static void CopyFileWithRetry(string sourcePath, string targetPath)
    {
        Exception? lastException = null;
        for (var attempt = 1; attempt <= 8; attempt++)
        {
            try
            {
                File.Copy(sourcePath, targetPath, overwrite: true);
                return;
            }
            catch (Exception ex) when (ex is IOException or UnauthorizedAccessException)
            {
                lastException = ex;
                Thread.Sleep(200 * attempt);
            }
        }

        // The last caught exception is kept as the inner exception.
        throw new IOException("Updater runtime copy could not be prepared.", lastException);
    }

    /// <summary>
    /// Picks the Macedonian or English text directly for those two languages, and for any other
    /// language translates the Macedonian text.
    /// </summary>
    private string Text(string macedonian, string english)
    {
        if (_currentLanguage == LanguageX.Macedonian)
            return macedonian;
        if (_currentLanguage == LanguageX.English)
            return english;

        var translated = TextTranslationData.Translate(macedonian, _currentLanguage);
        // When the translator returns the Macedonian text unchanged, the English text is used
        // instead.
        return string.Equals(translated, macedonian, StringComparison.Ordinal) ? english : translated;
    }

    /// <summary>
    /// Each option pairs a language with its native-script menu label and the two-letter code shown
    /// on the button.
    /// </summary>
    private static LanguageOption[] CreateLanguageOptions()
    {
        return new[]
        {
            new LanguageOption(LanguageX.Macedonian, "Македонски", "МК"),
            new LanguageOption(LanguageX.Albanian, "Shqip", "SQ"),
            new LanguageOption(LanguageX.Turkish, "Türkçe", "TR"),
            new LanguageOption(LanguageX.English, "English", "EN"),
            new LanguageOption(LanguageX.German, "Deutsch", "DE"),
            new LanguageOption(LanguageX.Italian, "Italiano", "IT"),
            new LanguageOption(LanguageX.French, "Français", "FR"),
            new LanguageOption(LanguageX.Russian, "Русский", "RU"),
            new LanguageOption(LanguageX.Spanish, "Español", "ES"),
            new LanguageOption(LanguageX.Serbian, "Српски", "SR"),
            new LanguageOption(LanguageX.Greek, "Ελληνικά", "EL"),
            new LanguageOption(LanguageX.Chinese, "中文", "ZH"),
            new LanguageOption(LanguageX.Arabic, "العربية", "AR")
        };
    }
}
