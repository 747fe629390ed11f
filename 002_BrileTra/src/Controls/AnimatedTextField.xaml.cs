/*
 * A WinUI user control that shows either a plain TextBox or a PasswordBox, depending on
 * IsPassword, and keeps both in step with a single Text dependency property. Typing in either box
 * goes through SyncText into Text, and setting Text from outside goes through OnTextChanged into
 * both boxes. The shared _syncingText flag stops these two paths from triggering each other. Focus
 * and hover flags drive ApplyAppearance, which also runs on theme changes, and an optional reveal
 * toggle works only after ConfigurePasswordReveal is called. Pressing Enter raises Submitted.
 */
using System;
using Microsoft.UI.Xaml;
using Microsoft.UI.Xaml.Controls;
using Microsoft.UI.Xaml.Input;
using BrileTra.Services;
using Windows.System;
using WinUIPasswordRevealMode = Microsoft.UI.Xaml.Controls.PasswordRevealMode;

namespace BrileTra.Controls;

public sealed partial class AnimatedTextField : UserControl
{
    public static readonly DependencyProperty LabelProperty =
        DependencyProperty.Register(
            nameof(Label),
            typeof(string),
            typeof(AnimatedTextField),
            new PropertyMetadata(string.Empty));

    public static readonly DependencyProperty HintProperty =
        DependencyProperty.Register(
            nameof(Hint),
            typeof(string),
            typeof(AnimatedTextField),
            new PropertyMetadata(string.Empty));

    public static readonly DependencyProperty PlaceholderProperty =
        DependencyProperty.Register(
            nameof(Placeholder),
            typeof(string),
            typeof(AnimatedTextField),
            new PropertyMetadata(string.Empty));

    public static readonly DependencyProperty TextProperty =
        DependencyProperty.Register(
            nameof(Text),
            typeof(string),
            typeof(AnimatedTextField),
            new PropertyMetadata(string.Empty, OnTextChanged));

    public static readonly DependencyProperty IsPasswordProperty =
        DependencyProperty.Register(
            nameof(IsPassword),
            typeof(bool),
            typeof(AnimatedTextField),
            new PropertyMetadata(false, OnIsPasswordChanged));

    /// <summary>
    /// Re-entrancy guard shared by OnTextChanged and SyncText, set only while one of them is
    /// writing to the boxes or to Text.
    /// </summary>
    private bool _syncingText;
    private bool _isFocused;
    private bool _isHovering;
    private string _showPasswordLabel = string.Empty;
    private string _hidePasswordLabel = string.Empty;
    /// <summary>
    /// Stays false until ConfigurePasswordReveal is called. While false, the reveal button is
    /// collapsed and the PasswordBox's reveal mode is left as the markup set it.
    /// </summary>
    private bool _passwordRevealEnabled;

    public AnimatedTextField()
    {
        InitializeComponent();

        PointerEntered += (_, _) => SetHoverState(true);
        PointerExited += (_, _) => SetHoverState(false);
        ActualThemeChanged += (_, _) => ApplyAppearance();
        Unloaded += (_, _) => HidePassword();
    }

    public string Label
    {
        get => (string)GetValue(LabelProperty);
        set => SetValue(LabelProperty, value);
    }

    public string Hint
    {
        get => (string)GetValue(HintProperty);
        set => SetValue(HintProperty, value);
    }

    public string Placeholder
    {
        get => (string)GetValue(PlaceholderProperty);
        set => SetValue(PlaceholderProperty, value);
    }

    public string Text
    {
        get => (string)GetValue(TextProperty);
        // A null value is stored as an empty string, so the boxes never receive null through this
        // setter.
        set => SetValue(TextProperty, value ?? string.Empty);
    }

    public bool IsPassword
    {
        get => (bool)GetValue(IsPasswordProperty);
        set => SetValue(IsPasswordProperty, value);
    }

    public event EventHandler? Submitted;

    /// <summary>
    /// Can be called again with new labels; the button's state and tooltip are refreshed at once.
    /// </summary>
    public void ConfigurePasswordReveal(string showLabel, string hideLabel)
    {
        _passwordRevealEnabled = true;
        _showPasswordLabel = showLabel;
        _hidePasswordLabel = hideLabel;
        UpdatePasswordReveal();
    }

    public void HidePassword()
    {
        // If the toggle is not checked there is nothing to hide, so the reveal state is not
        // recomputed.
        if (RevealPasswordButton.IsChecked != true)
        {
            return;
        }

        RevealPasswordButton.IsChecked = false;
        UpdatePasswordReveal();
    }

    private void RevealPasswordButton_Click(object sender, RoutedEventArgs e)
    {
        UpdatePasswordReveal();
    }

    private void UpdatePasswordReveal()
    {
        // Example: with reveal configured, IsPassword true and the button checked, revealed is
        // true, the mode becomes Visible and the hide label is shown. If IsPassword is false, the
        // button collapses and revealed is false even when checked, so the mode is Hidden.
        bool visible = _passwordRevealEnabled && IsPassword;
        bool revealed = visible && RevealPasswordButton.IsChecked == true;
        RevealPasswordButton.Visibility = visible ? Visibility.Visible : Visibility.Collapsed;

        if (_passwordRevealEnabled)
        {
            PasswordInput.PasswordRevealMode = revealed
                ? WinUIPasswordRevealMode.Visible
                : WinUIPasswordRevealMode.Hidden;
        }

        string label = revealed ? _hidePasswordLabel : _showPasswordLabel;
        ToolTipService.SetToolTip(RevealPasswordButton, label);
        Microsoft.UI.Xaml.Automation.AutomationProperties.SetName(RevealPasswordButton, label);
    }

    public void FocusInput()
    {
        // Focus goes to whichever box IsPassword currently makes visible.
        if (IsPassword)
        {
            PasswordInput.Focus(FocusState.Programmatic);
            return;
        }

        InputBox.Focus(FocusState.Programmatic);
    }

    private static void OnTextChanged(DependencyObject dependencyObject, DependencyPropertyChangedEventArgs args)
    {
        // When SyncText caused this change, the flag is already set and this returns early,
        // because SyncText updates both boxes itself.
        if (dependencyObject is not AnimatedTextField control || control._syncingText)
        {
            return;
        }

        control._syncingText = true;
        string value = args.NewValue as string ?? string.Empty;

        // Comparing first avoids needless writes. Any write that raises a box's change event
        // reaches SyncText, which returns at once because the flag is set.
        if (control.InputBox.Text != value)
        {
            control.InputBox.Text = value;
        }

        if (control.PasswordInput.Password != value)
        {
            control.PasswordInput.Password = value;
        }

        control._syncingText = false;
    }

    private static void OnIsPasswordChanged(DependencyObject dependencyObject, DependencyPropertyChangedEventArgs args)
    {
        if (dependencyObject is not AnimatedTextField control)
        {
            return;
        }

        // A new value that is not a bool counts as false.
        bool isPassword = args.NewValue is bool value && value;
        control.InputBox.Visibility = isPassword ? Visibility.Collapsed : Visibility.Visible;
        control.PasswordInput.Visibility = isPassword ? Visibility.Visible : Visibility.Collapsed;
        // Switching modes unchecks the reveal toggle, so a revealed password does not stay visible
        // across a mode change.
        control.HidePassword();
    }

    private void InputBox_TextChanged(object sender, TextChangedEventArgs e)
    {
        SyncText(InputBox.Text);
    }

    private void PasswordInput_PasswordChanged(object sender, RoutedEventArgs e)
    {
        SyncText(PasswordInput.Password);
    }

    /// <summary>
    /// Typing in either box lands here. The flag also blocks the re-entrant call from
    /// OnTextChanged, since SetValue below triggers it; both boxes are updated here instead.
    /// </summary>
    private void SyncText(string value)
    {
        if (_syncingText)
        {
            return;
        }

        _syncingText = true;
        SetValue(TextProperty, value);

        // Both boxes get the same value so text typed in one mode is still there after IsPassword
        // changes. For example, typing "ab" in InputBox sets Text and PasswordInput.Password to
        // "ab".
        if (InputBox.Text != value)
        {
            InputBox.Text = value;
        }

        if (PasswordInput.Password != value)
        {
            PasswordInput.Password = value;
        }

        _syncingText = false;
    }

    private void Input_GotFocus(object sender, RoutedEventArgs e)
    {
        _isFocused = true;
        ApplyAppearance();
    }

    private void Input_LostFocus(object sender, RoutedEventArgs e)
    {
        _isFocused = false;
        ApplyAppearance();
    }

    private void SetHoverState(bool active)
    {
        _isHovering = active;

        // While focused, hover is only recorded, because the focused look takes priority. On
        // LostFocus, ApplyAppearance reads the recorded hover flag to pick the border brush.
        if (_isFocused)
        {
            return;
        }

        ApplyAppearance();
    }

    private void ApplyAppearance()
    {
        // Brushes are fetched by key on every call rather than cached, which is why
        // ActualThemeChanged can restyle the control just by calling this method.
        FieldChrome.BorderThickness = new Thickness(1);

        if (_isFocused)
        {
            FieldChrome.BorderBrush = ThemePalette.Brush(this, "VelriMexAccentBrush");
            FieldChrome.Background = ThemePalette.Brush(this, "VelriMexFieldFocusedBrush");
            FieldDivider.Background = ThemePalette.Brush(this, "VelriMexDividerFocusedBrush");
            LabelText.Foreground = ThemePalette.Brush(this, "VelriMexAccentBrush");
            return;
        }

        FieldChrome.BorderBrush = ThemePalette.Brush(
            this,
            _isHovering ? "VelriMexFieldHoverBorderBrush" : "VelriMexBorderBrush");
        FieldChrome.Background = ThemePalette.Brush(this, "VelriMexFieldBrush");
        FieldDivider.Background = ThemePalette.Brush(this, "VelriMexDividerBrush");
        LabelText.Foreground = ThemePalette.Brush(this, "VelriMexTextBrush");
    }

    private void Input_KeyDown(object sender, KeyRoutedEventArgs e)
    {
        if (e.Key != VirtualKey.Enter)
        {
            return;
        }

        // Enter is marked handled before Submitted fires. Any other key passes through untouched.
        e.Handled = true;
        Submitted?.Invoke(this, EventArgs.Empty);
    }
}
