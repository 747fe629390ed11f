/*
 * Moves keyboard focus to a form control and marks it with a thick accent border, keeping at most
 * one control marked at a time. Focus waits for the control's Loaded event when needed, then
 * queues the work at low dispatcher priority. Static fields hold a weak reference to the marked
 * control and its original border, which are put back when the next control is marked. Controls
 * walks the visual tree and is also used to find a NumberBox's inner TextBox.
 */
using Microsoft.UI.Dispatching;
using Microsoft.UI.Xaml;
using Microsoft.UI.Xaml.Controls;
using System;
using System.Collections.Generic;
using Windows.Foundation;

namespace BrileTra.Services;

/// <summary>One field can be highlighted at a time.</summary>
internal static class HousingCorrectionFocus
{
    /// <summary>
    /// Weak, so the marker does not keep a closed control alive.
    /// </summary>
    private static WeakReference<Control>? _highlighted;
    /// <summary>
    /// Saved border of the control in _highlighted; overwritten on every call, so only the last
    /// marked control can be restored.
    /// </summary>
    private static Microsoft.UI.Xaml.Media.Brush? _previousBrush;
    private static Thickness _previousThickness = default;

    /// <summary>
    /// Yields the root first when it is a Control, then its descendants depth-first in child order,
    /// lazily.
    /// </summary>
    internal static IEnumerable<Control> Controls(DependencyObject root)
    {
        if (root is Control root_control) yield return root_control;
        for (var index = 0; index < Microsoft.UI.Xaml.Media.VisualTreeHelper.GetChildrenCount(root); index++)
            foreach (var descendant in Controls(Microsoft.UI.Xaml.Media.VisualTreeHelper.GetChild(root, index))) yield return descendant;
    }

    internal static void Focus(Control target)
    {
        if (target.IsLoaded) EnqueueFocus();
        else target.Loaded += TargetLoaded;

        // Unsubscribes itself, so the queued focus runs once per Focus call.
        void TargetLoaded(object sender, RoutedEventArgs args)
        {
            target.Loaded -= TargetLoaded;
            EnqueueFocus();
        }
        void EnqueueFocus() => target.DispatcherQueue.TryEnqueue(DispatcherQueuePriority.Low, () =>
        {
            // The control may have unloaded before the queued work runs.
            if (!target.IsLoaded) return;
            target.UpdateLayout();
            // An earlier control that is gone or unloaded keeps the accent border, and its saved
            // values are dropped.
            if (_highlighted?.TryGetTarget(out var previous) == true && previous.IsLoaded)
            {
                previous.BorderBrush = _previousBrush;
                previous.BorderThickness = _previousThickness;
            }
            _highlighted = new(target);
            _previousBrush = target.BorderBrush;
            _previousThickness = target.BorderThickness;
            target.BorderBrush = ThemePalette.AccentBrush(1);
            target.BorderThickness = new(3);

            // Finds the nearest ScrollViewer ancestor.
            DependencyObject? parent = Microsoft.UI.Xaml.Media.VisualTreeHelper.GetParent(target);
            while (parent != null && parent is not ScrollViewer) parent = Microsoft.UI.Xaml.Media.VisualTreeHelper.GetParent(parent);
            if (parent is ScrollViewer scroller && scroller.Content is UIElement content)
            {
                // Scrolls so the control's top sits 40 pixels below the viewport top, clamped at
                // 0; e.g. a control at y=25 gives offset 0.
                var point = target.TransformToVisual(content).TransformPoint(new Point(0, 0));
                scroller.ChangeView(null, Math.Max(0, point.Y - 40), null, disableAnimation: true);
            }
            target.StartBringIntoView(new BringIntoViewOptions { AnimationDesired = false, VerticalAlignmentRatio = 0.15 });
            target.Focus(FocusState.Programmatic);
            if (target is TextBox textBox) textBox.SelectAll();
            else if (target is NumberBox numeric)
            {
                // Its first enabled, visible inner TextBox receives focus and has its text
                // selected.
                var input = null as TextBox;
                foreach (var child in Controls(numeric))
                {
                    if (child is TextBox text && text.IsEnabled && text.Visibility == Visibility.Visible) { input = text; break; }
                }
                if (input != null) { input.Focus(FocusState.Programmatic); input.SelectAll(); }
            }
        });
    }
}
