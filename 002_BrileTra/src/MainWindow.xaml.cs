/*
 * Hosts the app's main window: it draws its own title bar, follows the system theme and
 * high-contrast setting, sizes and centers itself on the screen, and opens `MainPage` in its root
 * frame. Callers use it to set the title, language, logged-in user and update notice. These calls,
 * and the language and user events, are passed through to `AppTitleBar`. A title-bar button opens
 * a single housing-law tasks window. Language changes reach that window, and it is closed when
 * this window closes. System color changes arrive as events and are queued onto the window's
 * dispatcher, which then reapplies the theme and caption-button colors.
 */
using BrileTra.Controls;
using BrileTra.Services;
using BrileTra.Views;
using Microsoft.UI;
using Microsoft.UI.Dispatching;
using Microsoft.UI.Windowing;
using Microsoft.UI.Xaml;
using Microsoft.UI.Xaml.Controls;
using Microsoft.UI.Xaml.Controls.Primitives;
using System;
using System.IO;
using TranslateX;
using Windows.UI.ViewManagement;
using WinRT;

namespace BrileTra
{
    public sealed partial class MainWindow : Window
    {
        private readonly UISettings _uiSettings = new();
        private readonly AccessibilitySettings _accessibilitySettings = new();
        /// <summary>
        /// Holds the current language. It picks the tooltip text and gives the starting language to
        /// each new tasks window.
        /// </summary>
        private readonly LocalizationService _titleLocalization = new();
        /// <summary>
        /// Null while no tasks window is open. The click handler reuses a live instance, so at most
        /// one exists at a time.
        /// </summary>
        private HousingLawTasksWindow? _housingLawTasksWindow;

        public MainWindow()
        {
            this.InitializeComponent();
            // Content must extend into the title bar before `SetTitleBar` can make the custom drag
            // region act as the caption.
            this.ExtendsContentIntoTitleBar = true;
            this.SetTitleBar(this.AppTitleBar.DragRegion);
            this.AppTitleBar.FirstSecondaryButton.Content = new FontIcon
            {
                Glyph = "\uE9D5",
                FontSize = 15
            };
            this.AppTitleBar.FirstSecondaryButton.Click += HousingLawTasksButton_Click;
            UpdateHousingLawTasksButtonText();

            // The icon is optional. If the file is missing from the output folder, the window
            // keeps the default icon.
            var iconPath = Path.Combine(AppContext.BaseDirectory, "Assets", "AppIcon.ico");
            if (File.Exists(iconPath))
            {
                this.AppWindow.SetIcon(iconPath);
            }

            this.ApplySystemTheme();
            this.AppWindow.Resize(new Windows.Graphics.SizeInt32(1240, 830));
            this.CenterWindow();
            // Size, position and presentation changes can move the system caption buttons, so the
            // title bar's right inset is recomputed on the UI thread after each change.
            this.AppWindow.Changed += (_, _) =>
                this.DispatcherQueue.TryEnqueue(this.UpdateCaptionInset);
            _uiSettings.ColorValuesChanged += UISettings_ColorValuesChanged;
            this.Closed += MainWindow_Closed;
            this.RootFrame.Navigate(typeof(MainPage));
        }

        public void SetTitleBarContext(string title, string subtitle)
        {
            this.AppTitleBar.Title = title;
            this.AppTitleBar.Subtitle = subtitle;
        }

        /// <summary>
        /// Add and remove go straight to `AppTitleBar`, so handlers are stored on the title bar's
        /// event and get whatever sender it passes.
        /// </summary>
        public event EventHandler<LanguageX>? LanguageChanged
        {
            add => this.AppTitleBar.LanguageChanged += value;
            remove => this.AppTitleBar.LanguageChanged -= value;
        }

        public event EventHandler? LoggedUserRequested
        {
            add => this.AppTitleBar.LoggedUserRequested += value;
            remove => this.AppTitleBar.LoggedUserRequested -= value;
        }

        /// <summary>
        /// The tasks window has its own `LocalizationService`, so a language change must be
        /// forwarded to it explicitly.
        /// </summary>
        public void SetLanguage(LanguageX language)
        {
            _titleLocalization.SetLanguage(language);
            this.AppTitleBar.SetLanguage(language);
            UpdateHousingLawTasksButtonText();
            _housingLawTasksWindow?.SetLanguage(language);
        }

        public void SetLoggedUser(root.User? user, string primaryText, string secondaryText)
        {
            this.AppTitleBar.SetLoggedUser(user, primaryText, secondaryText);
        }

        public void ShowAvailableUpdate(UpdateCheckResult result)
        {
            this.AppTitleBar.ShowAvailableUpdate(result);
        }

        public void HideAvailableUpdate()
        {
            this.AppTitleBar.HideAvailableUpdate();
        }

        public void SetLoginWindowSize(bool isLogin)
        {
            // Only the height depends on the mode: 830 for login, 800 otherwise. The window is
            // recentered because its size changed.
            this.AppWindow.Resize(new Windows.Graphics.SizeInt32(1240, isLogin ? 830 : 800));
            this.CenterWindow();
        }

        private void ConfigureSystemCaptionButtons()
        {
            // Where title bar customization is unsupported, the system buttons keep their default
            // colors and the caption inset is not updated here.
            if (!AppWindowTitleBar.IsCustomizationSupported())
            {
                return;
            }

            var titleBar = this.AppWindow.TitleBar;
            var foreground = _uiSettings.GetColorValue(UIColorType.Foreground);

            titleBar.ButtonBackgroundColor = Windows.UI.Color.FromArgb(0, 0, 0, 0);
            titleBar.ButtonInactiveBackgroundColor = Windows.UI.Color.FromArgb(0, 0, 0, 0);
            titleBar.ButtonForegroundColor = foreground;
            // All button colors come from the system foreground color. Inactive, hover and pressed
            // states use the same RGB with alpha 155, 24 and 42, and backgrounds stay transparent
            // so the custom title bar shows through.
            titleBar.ButtonInactiveForegroundColor = Windows.UI.Color.FromArgb(155, foreground.R, foreground.G, foreground.B);
            titleBar.ButtonHoverBackgroundColor = Windows.UI.Color.FromArgb(24, foreground.R, foreground.G, foreground.B);
            titleBar.ButtonPressedBackgroundColor = Windows.UI.Color.FromArgb(42, foreground.R, foreground.G, foreground.B);
            titleBar.ButtonHoverForegroundColor = foreground;
            titleBar.ButtonPressedForegroundColor = foreground;
            this.UpdateCaptionInset();
        }

        private void ApplySystemTheme()
        {
            if (_accessibilitySettings.HighContrast)
            {
                this.WindowRoot.RequestedTheme = ElementTheme.Default;
            }
            else
            {
                var background = _uiSettings.GetColorValue(UIColorType.Background);
                // The sum of R, G and B ranges from 0 to 765. For example, a white background
                // gives 765, which is above 382, so the theme is Light, while black gives 0, so
                // the theme is Dark.
                var luminance = background.R + background.G + background.B;
                this.WindowRoot.RequestedTheme = luminance > 382 ? ElementTheme.Light : ElementTheme.Dark;
            }

            this.ConfigureSystemCaptionButtons();
        }

        private void UISettings_ColorValuesChanged(UISettings sender, object args)
        {
            // `UISettings` can raise this event off the UI thread, so the theme is reapplied
            // through the window's dispatcher.
            this.DispatcherQueue.TryEnqueue(this.ApplySystemTheme);
        }

        private void MainWindow_Closed(object sender, WindowEventArgs args)
        {
            this.AppTitleBar.FirstSecondaryButton.Click -= HousingLawTasksButton_Click;
            // The tasks window is closed together with the main window, and the color subscription
            // is removed so the settings object no longer calls back into this window.
            _housingLawTasksWindow?.Close();
            _housingLawTasksWindow = null;
            _uiSettings.ColorValuesChanged -= UISettings_ColorValuesChanged;
        }

        private void HousingLawTasksButton_Click(object sender, RoutedEventArgs e)
        {
            // A second click brings the existing tasks window to the front instead of opening
            // another one.
            if (_housingLawTasksWindow is not null)
            {
                _housingLawTasksWindow.Activate();
                return;
            }

            // The tasks window gets its own localization instance, set to the same language as
            // this window.
            var localization = new LocalizationService();
            localization.SetLanguage(_titleLocalization.CurrentLanguage);

            _housingLawTasksWindow = new HousingLawTasksWindow(localization);
            _housingLawTasksWindow.Closed += HousingLawTasksWindow_Closed;
            _housingLawTasksWindow.Activate();
        }

        private void HousingLawTasksWindow_Closed(object sender, WindowEventArgs args)
        {
            // Clearing the field lets the next button click create a fresh window. The handler is
            // detached from the window that has just closed.
            if (_housingLawTasksWindow is not null)
            {
                _housingLawTasksWindow.Closed -= HousingLawTasksWindow_Closed;
                _housingLawTasksWindow = null;
            }
        }

        private void UpdateHousingLawTasksButtonText()
        {
            var text = _titleLocalization.Translate("Законски задачи", "Housing-law tasks");
            ToolTipService.SetToolTip(this.AppTitleBar.FirstSecondaryButton, text);
            Microsoft.UI.Xaml.Automation.AutomationProperties.SetName(this.AppTitleBar.FirstSecondaryButton, text);
        }

        private void UpdateCaptionInset()
        {
            // `RightInset` is the width the system caption buttons take, so the custom title bar
            // can keep its content clear of them.
            this.AppTitleBar.UpdateCaptionInset(this.AppWindow.TitleBar.RightInset);
        }

        private void CenterWindow()
        {
            DisplayArea? displayArea;
            try
            {
                // `DisplayAreaFallback.Primary` falls back to the primary display if the window's
                // own display cannot be found.
                displayArea = DisplayArea.GetFromWindowId(this.AppWindow.Id, DisplayAreaFallback.Primary);
            }
            catch (NotImplementedException)
            {
                // Uno's hosts have no display areas; the window stays where the system put it.
                return;
            }

            if (displayArea is null)
            {
                return;
            }

            var workArea = displayArea.WorkArea;
            // For example, a 1240-wide window on a 1920-wide work area gets x = X + 340. A window
            // wider than the work area is clamped to its left edge, and the same rule applies
            // vertically to the top edge.
            var x = workArea.X + Math.Max(0, (workArea.Width - this.AppWindow.Size.Width) / 2);
            var y = workArea.Y + Math.Max(0, (workArea.Height - this.AppWindow.Size.Height) / 2);
            this.AppWindow.Move(new Windows.Graphics.PointInt32(x, y));
        }
    }
}
