/*
 * Login screen control that collects a username and password, shows localized labels and a status
 * line, and reports sign-in and registration through events without authenticating anything
 * itself. Submitting the username field moves focus to the password field. Submitting the password
 * field, or clicking sign in, raises LoginRequested unless the control is busy. The host wraps the
 * attempt in SetBusy and reports the outcome through SetStatus.
 */
using System;
using Microsoft.UI.Xaml;
using Microsoft.UI.Xaml.Controls;
using BrileTra.Controls;
using BrileTra.Services;

namespace BrileTra.Views;

public sealed partial class LoginView : UserControl
{
    private readonly LocalizationService _localization;
    /// <summary>
    /// Kept so ApplyStatusBrush can pick the brush again when the theme changes, without a new
    /// SetStatus call.
    /// </summary>
    private bool _statusIsError;

    public LoginView(LocalizationService localization)
    {
        _localization = localization;
        InitializeComponent();
        Loaded += LoginView_Loaded;
        PasswordField.Submitted += (_, _) => RaiseLoginRequested();
        UsernameField.Submitted += (_, _) => PasswordField.FocusInput();
        ActualThemeChanged += (_, _) => ApplyStatusBrush();
        ApplyTexts();
    }

    public string Username
    {
        // Leading and trailing spaces are trimmed, so "  ana " is returned as "ana". Password is
        // returned exactly as typed.
        get => UsernameField.Text.Trim();
        set => UsernameField.Text = value;
    }

    public string Password
    {
        get => PasswordField.Text;
        set => PasswordField.Text = value;
    }

    public event EventHandler? LoginRequested;
    public event EventHandler? RegisterRequested;

    public void RefreshTexts() => ApplyTexts();

    public void SetBusy(bool isBusy)
    {
        // IsBusy is also the flag RaiseLoginRequested checks, so repeated submits during an
        // attempt are dropped.
        SignInButton.IsBusy = isBusy;
        UsernameField.IsEnabled = !isBusy;
        PasswordField.IsEnabled = !isBusy;
        SignInButton.Text = _localization.Text(isBusy ? "SigningIn" : "SignIn");
    }

    public void SetStatus(string message, bool isError)
    {
        // A blank or whitespace message hides the border with zero opacity. Hit testing is turned
        // off so the hidden tooltip cannot appear.
        var hasMessage = !string.IsNullOrWhiteSpace(message);
        StatusText.Text = message;
        ToolTipService.SetToolTip(StatusBorder, hasMessage ? message : null);
        StatusBorder.IsHitTestVisible = hasMessage;
        StatusBorder.Opacity = hasMessage ? 1 : 0;
        _statusIsError = isError;
        ApplyStatusBrush();
    }

    public void FocusUsername() => UsernameField.FocusInput();
    public void HidePassword() => PasswordField.HidePassword();

    private void ApplyStatusBrush() =>
        StatusText.Foreground = ThemePalette.Brush(
            this,
            _statusIsError ? "VelriMexErrorBrush" : "VelriMexSuccessBrush");

    private void ApplyTexts()
    {
        BrandSubtitle.Text = _localization.Text("BrandSubtitle");
        FeatureBuildings.Text = _localization.Text("LoginFeatureBuildings");
        FeatureFinance.Text = _localization.Text("LoginFeatureFinance");
        FeatureReports.Text = _localization.Text("LoginFeatureReports");
        TitleText.Text = _localization.Text("LoginTitle");
        SubtitleText.Text = _localization.Text("LoginSubtitle");
        UsernameField.Label = _localization.Text("Username");
        UsernameField.Hint = _localization.Text("UsernameHint");
        PasswordField.Label = _localization.Text("Password");
        PasswordField.Hint = _localization.Text("PasswordHint");
        // The reveal and hide labels come from inline language pairs passed to Translate rather
        // than from resource keys.
        PasswordField.ConfigurePasswordReveal(
            _localization.Translate("Прикажи лозинка", "Show password"),
            _localization.Translate("Сокриј лозинка", "Hide password"));
        SignInButton.Text = _localization.Text("SignIn");
        NewUserText.Text = _localization.Text("NewUser");
        RegisterButton.Content = _localization.Text("Register");
    }

    private void LoginView_Loaded(object sender, RoutedEventArgs e)
    {
    }

    private void SignInButton_Click(object sender, RoutedEventArgs e) =>
        RaiseLoginRequested();

    private void RaiseLoginRequested()
    {
        if (!SignInButton.IsBusy)
            LoginRequested?.Invoke(this, EventArgs.Empty);
    }

    /// <summary>
    /// Unlike sign-in, this event is raised even while the control is busy.
    /// </summary>
    private void RegisterButton_Click(object sender, RoutedEventArgs e) =>
        RegisterRequested?.Invoke(this, EventArgs.Empty);
}
