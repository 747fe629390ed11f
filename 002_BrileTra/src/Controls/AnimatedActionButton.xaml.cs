/*
 * A user control that wraps an inner button and colours its gradient chrome from the theme
 * palette. Loading, theme changes, pointer enter and exit on the inner button, and changes to
 * IsSecondary all re-run ApplyAppearance. IsBusy instead swaps the content for a progress ring and
 * disables the button. The pointer-over flag links the pointer handlers to ApplyAppearance, and
 * inner clicks are re-raised through the public Click event.
 */
using BrileTra.Services;
using Microsoft.UI.Xaml;
using Microsoft.UI.Xaml.Controls;

namespace BrileTra.Controls;

public sealed partial class AnimatedActionButton : UserControl
{
    public static readonly DependencyProperty TextProperty =
        DependencyProperty.Register(nameof(Text), typeof(string), typeof(AnimatedActionButton), new PropertyMetadata(string.Empty));

    public static readonly DependencyProperty IconGlyphProperty =
        DependencyProperty.Register(nameof(IconGlyph), typeof(string), typeof(AnimatedActionButton), new PropertyMetadata("\uE72A"));

    public static readonly DependencyProperty IsBusyProperty =
        DependencyProperty.Register(nameof(IsBusy), typeof(bool), typeof(AnimatedActionButton), new PropertyMetadata(false, OnBusyChanged));

    public static readonly DependencyProperty IsSecondaryProperty =
        DependencyProperty.Register(nameof(IsSecondary), typeof(bool), typeof(AnimatedActionButton), new PropertyMetadata(false, OnAppearanceChanged));

    /// <summary>
    /// Set by the inner button's pointer handlers and read by ApplyAppearance to decide whether to
    /// lighten the gradient.
    /// </summary>
    private bool _pointerOver;

    public AnimatedActionButton()
    {
        InitializeComponent();
        Loaded += (_, _) => ApplyAppearance();
        ActualThemeChanged += (_, _) => ApplyAppearance();
        InnerButton.PointerEntered += (_, _) =>
        {
            _pointerOver = true;
            ApplyAppearance();
        };
        InnerButton.PointerExited += (_, _) =>
        {
            _pointerOver = false;
            ApplyAppearance();
        };
    }

    public string Text
    {
        get => (string)GetValue(TextProperty);
        set => SetValue(TextProperty, value);
    }

    public string IconGlyph
    {
        get => (string)GetValue(IconGlyphProperty);
        set => SetValue(IconGlyphProperty, value);
    }

    public bool IsBusy
    {
        get => (bool)GetValue(IsBusyProperty);
        set => SetValue(IsBusyProperty, value);
    }

    public bool IsSecondary
    {
        get => (bool)GetValue(IsSecondaryProperty);
        set => SetValue(IsSecondaryProperty, value);
    }

    public event RoutedEventHandler? Click;

    /// <summary>
    /// Disables the inner button, hides the content, shows and starts the ring, and dims the
    /// control to 0.84 opacity while busy; false restores each of these.
    /// </summary>
    private static void OnBusyChanged(DependencyObject dependencyObject, DependencyPropertyChangedEventArgs args)
    {
        if (dependencyObject is not AnimatedActionButton button)
        {
            return;
        }

        // The pattern test gives false for a null or non-bool value rather than throwing.
        var isBusy = args.NewValue is true;
        button.InnerButton.IsEnabled = !isBusy;
        button.ButtonContent.Visibility = isBusy ? Visibility.Collapsed : Visibility.Visible;
        button.BusyRing.Visibility = isBusy ? Visibility.Visible : Visibility.Collapsed;
        button.BusyRing.IsActive = isBusy;
        button.Opacity = isBusy ? 0.84 : 1;
    }

    private static void OnAppearanceChanged(DependencyObject dependencyObject, DependencyPropertyChangedEventArgs args)
        => (dependencyObject as AnimatedActionButton)?.ApplyAppearance();

    private void ApplyAppearance()
    {
        // Returns early if the named gradient stops are not available, so an early call changes
        // nothing.
        if (GradientStart is null || GradientEnd is null)
        {
            return;
        }

        // Picks the primary or secondary set of palette keys, so the base colours are reset on
        // every call before any hover lightening.
        if (IsSecondary)
        {
            GradientStart.Color = ThemePalette.Color(this, "VelriMexSecondaryGradientStartColor");
            GradientEnd.Color = ThemePalette.Color(this, "VelriMexSecondaryGradientEndColor");
            ButtonChrome.BorderBrush = ThemePalette.Brush(this, "VelriMexSecondaryButtonBorderBrush");
            Foreground = ThemePalette.Brush(this, "VelriMexSecondaryButtonTextBrush");
        }
        else
        {
            GradientStart.Color = ThemePalette.Color(this, "VelriMexPrimaryGradientStartColor");
            GradientEnd.Color = ThemePalette.Color(this, "VelriMexPrimaryGradientEndColor");
            ButtonChrome.BorderBrush = ThemePalette.Brush(this, "VelriMexPrimaryButtonBorderBrush");
            Foreground = ThemePalette.Brush(this, "VelriMexPrimaryButtonTextBrush");
        }

        // The hover highlight is applied only on top of freshly reset colours and is skipped while
        // busy.
        if (_pointerOver && !IsBusy)
        {
            // Moves each colour channel 8% of the way toward 255 and keeps alpha; for example, R =
            // 100 gives 100 + 155 × 0.08 = 112.4, which the byte cast truncates to 112.
            static Windows.UI.Color Highlight(Windows.UI.Color color)
                => Windows.UI.Color.FromArgb(
                    color.A,
                    (byte)(color.R + ((255 - color.R) * 0.08)),
                    (byte)(color.G + ((255 - color.G) * 0.08)),
                    (byte)(color.B + ((255 - color.B) * 0.08)));

            GradientStart.Color = Highlight(GradientStart.Color);
            GradientEnd.Color = Highlight(GradientEnd.Color);
        }
    }

    /// <summary>
    /// Re-raises the inner click with this control as the sender.
    /// </summary>
    private void InnerButton_Click(object sender, RoutedEventArgs e)
        => Click?.Invoke(this, e);
}
