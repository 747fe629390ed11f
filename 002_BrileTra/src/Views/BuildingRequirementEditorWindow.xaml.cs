/*
 * Window where the user enters a title, description and optional deadline for a new building
 * requirement and sends it through the gateway. The constructor fixes the window size, centres it,
 * applies the system theme and language, and subscribes to system colour changes; the Closed
 * handler removes that subscription. Saving starts from the Save button or from Enter on the date
 * picker, and Enter moves focus from the title to the description to the date picker. A successful
 * save raises RequirementSaved and then closes the window. A failed save shows the error and
 * re-enables the buttons.
 */
using Microsoft.UI;
using Microsoft.UI.Dispatching;
using Microsoft.UI.Input;
using Microsoft.UI.Xaml;
using Microsoft.UI.Xaml.Controls;
using Microsoft.UI.Xaml.Input;
using Windows.UI;
using Windows.System;
using System.Runtime.CompilerServices;

namespace BrileTra.Views;

public sealed partial class BuildingRequirementEditorWindow : Window
{
    private readonly Services.LocalizationService _localization;
    private readonly BrileTra.Infrastructure.RootGateway _gateway;
    private readonly root.User_Connection _connection;
    private readonly Windows.UI.ViewManagement.UISettings _uiSettings = new();
    private readonly Windows.UI.ViewManagement.AccessibilitySettings _accessibilitySettings = new();
    /// <summary>
    /// Set while a save is in progress so that a second click or a second Enter press during the
    /// gateway call does nothing.
    /// </summary>
    private bool _isSaving;
    /// <summary>
    /// Set by the Closed handler so that colour-change callbacks arriving late do not queue theme
    /// work for a closed window.
    /// </summary>
    private bool _isClosed;

    public BuildingRequirementEditorWindow(Services.LocalizationService localization,
        BrileTra.Infrastructure.RootGateway gateway, root.User_Connection connection)
    {
        _localization = localization;
        _gateway = gateway;
        _connection = connection;
        // This must run before the code below, because ApplyLanguage and ApplySystemTheme use
        // elements named in the XAML.
        InitializeComponent();

        // No minimize, maximize, or resize.
        if (AppWindow.Presenter is Microsoft.UI.Windowing.OverlappedPresenter presenter)
        {
            presenter.IsMinimizable = false;
            presenter.IsMaximizable = false;
            presenter.IsResizable = false;
        }
        var iconPath = System.IO.Path.Combine(AppContext.BaseDirectory, "Assets", "AppIcon.ico");
        if (System.IO.File.Exists(iconPath)) AppWindow.SetIcon(iconPath);

        // The size is set before CenterWindow because centring reads AppWindow.Size.
        AppWindow.Resize(new Windows.Graphics.SizeInt32(650, 510));
        CenterWindow();
        ApplySystemTheme();
        ApplyLanguage();
        _uiSettings.ColorValuesChanged += UISettings_ColorValuesChanged;
        Closed += BuildingRequirementEditorWindow_Closed;
    }

    public event EventHandler? RequirementSaved;

    private void ApplyLanguage()
    {
        WindowRoot.FlowDirection = _localization.IsRightToLeft
            ? FlowDirection.RightToLeft
            : FlowDirection.LeftToRight;
        // The window title is set first and then reused as the page heading.
        Title = T("Нова обврска", "New requirement");
        PageTitleText.Text = Title;
        PageSubtitleText.Text = T("Обврската ќе биде доделена на сите згради во фирмата.",
            "The requirement will be assigned to every building in the company.");
        RequirementTitleBox.Header = T("Назив на обврската", "Requirement title");
        RequirementDescriptionBox.Header = T("Опис", "Description");
        RequirementDueDatePicker.Header = T("Рок за исполнување", "Completion deadline");
        RequirementDueDatePicker.PlaceholderText = T("Избери рок (незадолжително)", "Choose a deadline (optional)");
        CancelButton.Content = _localization.Text("Cancel");
        SaveButton.Content = T("Зачувај", "Save");
    }

    private async void SaveButton_Click(object sender, RoutedEventArgs e) => await SaveAsync();

    private async Task SaveAsync()
    {
        if (_isSaving) return;
        // A title made only of whitespace is rejected before any flag changes, so the user can
        // correct it and save again.
        var title = RequirementTitleBox.Text.Trim();
        if (string.IsNullOrWhiteSpace(title))
        {
            SetStatus(T("Внесете назив на обврската.", "Enter a requirement title."), true);
            RequirementTitleBox.Focus(FocusState.Keyboard);
            return;
        }

        _isSaving = true;
        SaveButton.IsEnabled = false;
        CancelButton.IsEnabled = false;
        SetStatus(T("Се зачувува...", "Saving..."), false);
        try
        {
            // The description is trimmed and may be empty; with no date chosen, null is passed,
            // and otherwise the time-of-day part is dropped.
            await _gateway.AddBuildingRequirementAsync(_connection, title,
                RequirementDescriptionBox.Text.Trim(), RequirementDueDatePicker.Date?.Date);
            // Subscribers are notified before the window closes.
            RequirementSaved?.Invoke(this, EventArgs.Empty);
            Close();
        }
        catch (Exception ex)
        {
            // The buttons are re-enabled only on failure, so the user can retry; on success they
            // stay disabled while the window closes.
            SetStatus(ex.Message, true);
            _isSaving = false;
            SaveButton.IsEnabled = true;
            CancelButton.IsEnabled = true;
        }
    }

    private void CancelButton_Click(object sender, RoutedEventArgs e) => Close();

    private void WindowRoot_Loaded(object sender, RoutedEventArgs e) => FocusAndSelect(RequirementTitleBox);

    private void RequirementTitleBox_KeyDown(object sender, KeyRoutedEventArgs e)
    {
        if (e.Key != VirtualKey.Enter) return;
        // Marking the key handled keeps Enter from reaching other handlers further up.
        e.Handled = true;
        FocusAndSelect(RequirementDescriptionBox);
    }

    private void RequirementDescriptionBox_KeyDown(object sender, KeyRoutedEventArgs e)
    {
        if (e.Key != VirtualKey.Enter) return;
        e.Handled = true;
        RequirementDueDatePicker.Focus(FocusState.Keyboard);
    }

    /// <summary>
    /// Exceptions from the gateway are caught inside SaveAsync, so this async void handler does not
    /// rethrow them.
    /// </summary>
    private async void RequirementDueDatePicker_KeyDown(object sender, KeyRoutedEventArgs e)
    {
        if (e.Key != VirtualKey.Enter) return;
        e.Handled = true;
        await SaveAsync();
    }

    private static void FocusAndSelect(TextBox textBox)
    {
        textBox.Focus(FocusState.Keyboard);
        textBox.SelectAll();
    }

    private void WindowRoot_KeyDown(object sender, KeyRoutedEventArgs e)
    {
        if (e.Key != VirtualKey.Escape) return;
        e.Handled = true;
        Close();
    }

    private void SetStatus(string message, bool error = true)
    {
        StatusText.Text = message;
        StatusText.Foreground = Services.ThemePalette.Brush(WindowRoot, error ? "VelriMexErrorBrush" : "VelriMexMutedTextBrush");
    }

    private void ApplySystemTheme()
    {
        if (_accessibilitySettings.HighContrast)
        {
            // In high contrast, the window is not forced into Light or Dark.
            WindowRoot.RequestedTheme = ElementTheme.Default;
        }
        else
        {
            var background = _uiSettings.GetColorValue(Windows.UI.ViewManagement.UIColorType.Background);
            // The channel sum ranges from 0 to 765, so 382 is about the midpoint; for example, a
            // white background (765) gives Light and a black one (0) gives Dark.
            var isLight = background.R + background.G + background.B > 382;
            WindowRoot.RequestedTheme = isLight ? ElementTheme.Light : ElementTheme.Dark;
        }
        // The caption buttons are recoloured on every theme change so they follow the new
        // foreground colour.
        ConfigureSystemCaptionButtons();
    }

    private void ConfigureSystemCaptionButtons()
    {
        if (!Microsoft.UI.Windowing.AppWindowTitleBar.IsCustomizationSupported()) return;
        var foreground = _uiSettings.GetColorValue(Windows.UI.ViewManagement.UIColorType.Foreground);
        var titleBar = AppWindow.TitleBar;
        titleBar.ButtonBackgroundColor = Color.FromArgb(0, 0, 0, 0);
        titleBar.ButtonInactiveBackgroundColor = Color.FromArgb(0, 0, 0, 0);
        titleBar.ButtonForegroundColor = foreground;
        // The foreground colour is reused at different alphas: 155 for inactive, 24 for hover and
        // 42 for pressed, all over transparent backgrounds.
        titleBar.ButtonInactiveForegroundColor = Color.FromArgb(155, foreground.R, foreground.G, foreground.B);
        titleBar.ButtonHoverBackgroundColor = Color.FromArgb(24, foreground.R, foreground.G, foreground.B);
        titleBar.ButtonPressedBackgroundColor = Color.FromArgb(42, foreground.R, foreground.G, foreground.B);
        titleBar.ButtonHoverForegroundColor = foreground;
        titleBar.ButtonPressedForegroundColor = foreground;
    }

    private void CenterWindow()
    {
        Microsoft.UI.Windowing.DisplayArea? displayArea;
        try
        {
            displayArea = Microsoft.UI.Windowing.DisplayArea.GetFromWindowId(
                AppWindow.Id, Microsoft.UI.Windowing.DisplayAreaFallback.Primary);
        }
        // Uno's hosts have no display areas; the window stays where the system put it.
        catch (NotImplementedException) { return; }
        if (displayArea is null) return;
        var workArea = displayArea.WorkArea;
        // Math.Max pins a window larger than the work area to its top-left edge; for example, a
        // 1920-wide work area with a 650-wide window gives an X offset of 635.
        AppWindow.Move(new Windows.Graphics.PointInt32(
            workArea.X + Math.Max(0, (workArea.Width - AppWindow.Size.Width) / 2),
            workArea.Y + Math.Max(0, (workArea.Height - AppWindow.Size.Height) / 2)));
    }

    private void UISettings_ColorValuesChanged(Windows.UI.ViewManagement.UISettings sender, object args)
    {
        // This event may arrive off the UI thread, so the theme update is posted to the window's
        // dispatcher.
        if (!_isClosed) DispatcherQueue.TryEnqueue(ApplySystemTheme);
    }

    private void BuildingRequirementEditorWindow_Closed(object sender, WindowEventArgs args)
    {
        _isClosed = true;
        _uiSettings.ColorValuesChanged -= UISettings_ColorValuesChanged;
    }

    /// <summary>
    /// Passes both texts to the localization service, which chooses between them.
    /// </summary>
    private string T(string macedonian, string english) => _localization.Translate(macedonian, english);
}
