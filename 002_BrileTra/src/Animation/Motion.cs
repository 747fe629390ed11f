/*
 * Scales and fades elements through their composition visuals. Every public entry point first
 * recomputes the visual's centre point from the element's current size, so scaling grows from the
 * middle and not from the top-left corner. Hover and Press share one private scale animator that
 * starts from whatever scale is current, while Enter and Pulse build their own key frames.
 * Starting a new Scale animation on a visual replaces the one running, so a hover or press ends a
 * pulse.
 */
using System;
using System.Numerics;

using Microsoft.UI.Composition;
using Microsoft.UI.Xaml;
using Microsoft.UI.Xaml.Hosting;

namespace BrileTra.Animation;

// A restrained motion system. Hierarchy and focus cues use transform and
// opacity.
public static class Motion
{
    /// <summary>
    /// Smooth is used for settling back from hover and for Enter's fade, and Quick is used for
    /// pressing and for growing on hover.
    /// </summary>
    private static readonly TimeSpan Smooth = TimeSpan.FromMilliseconds(260);
    private static readonly TimeSpan Quick = TimeSpan.FromMilliseconds(110);

    public static void Prepare(FrameworkElement element)
    {
        UpdateCenterPoint(element);
        // CenterPoint is in pixels, so it is refreshed on every resize; a stale value would make
        // later scaling pivot off-centre.
        element.SizeChanged += (_, _) => UpdateCenterPoint(element);
    }

    public static void Hover(FrameworkElement element, bool active, float scale = 1.012f) =>
        AnimateScale(element, active ? scale : 1, active ? Quick : Smooth);

    /// <summary>
    /// Releasing returns to 1.012, Hover's default scale, and not to 1.
    /// </summary>
    public static void Press(FrameworkElement element, bool active) =>
        AnimateScale(element, active ? .985f : 1.012f, Quick);

    public static void Enter(FrameworkElement element, int delayMilliseconds = 0, float startScale = .96f)
    {
        var visual = ElementCompositionPreview.GetElementVisual(element);
        UpdateCenterPoint(element);
        visual.Opacity = 0;
        visual.Scale = new Vector3(startScale, startScale, 1);

        var compositor = visual.Compositor;
        var easing = compositor.CreateCubicBezierEasingFunction(new Vector2(.16f, 1), new Vector2(.3f, 1));
        var opacity = compositor.CreateScalarKeyFrameAnimation();
        opacity.InsertKeyFrame(0, 0);
        opacity.InsertKeyFrame(1, 1, easing);
        opacity.Duration = Smooth;
        opacity.DelayTime = TimeSpan.FromMilliseconds(delayMilliseconds);
        // Applies the start values during the delay, so a staggered element stays hidden and
        // shrunk until its turn.
        opacity.DelayBehavior = AnimationDelayBehavior.SetInitialValueBeforeDelay;

        var scale = compositor.CreateVector3KeyFrameAnimation();
        scale.InsertKeyFrame(0, new Vector3(startScale, startScale, 1));
        scale.InsertKeyFrame(1, Vector3.One, easing);
        scale.Duration = TimeSpan.FromMilliseconds(420);
        scale.DelayTime = TimeSpan.FromMilliseconds(delayMilliseconds);
        scale.DelayBehavior = AnimationDelayBehavior.SetInitialValueBeforeDelay;
        visual.StartAnimation("Opacity", opacity);
        visual.StartAnimation("Scale", scale);
    }

    public static void Pulse(FrameworkElement element)
    {
        var visual = ElementCompositionPreview.GetElementVisual(element);
        UpdateCenterPoint(element);
        var animation = visual.Compositor.CreateVector3KeyFrameAnimation();
        animation.InsertKeyFrame(0, Vector3.One);
        animation.InsertKeyFrame(.5f, new Vector3(1.025f, 1.025f, 1));
        animation.InsertKeyFrame(1, Vector3.One);
        animation.Duration = TimeSpan.FromSeconds(4.8);
        // Loops 1 → 1.025 → 1 every 4.8 seconds until another Scale animation replaces it.
        animation.IterationBehavior = AnimationIterationBehavior.Forever;
        visual.StartAnimation("Scale", animation);
    }

    private static void AnimateScale(FrameworkElement element, float target, TimeSpan duration)
    {
        var visual = ElementCompositionPreview.GetElementVisual(element);
        UpdateCenterPoint(element);
        var animation = visual.Compositor.CreateVector3KeyFrameAnimation();
        // With only a final key frame, the animation starts from the visual's current scale, so an
        // interrupted hover or press continues without a jump.
        animation.InsertKeyFrame(1, new Vector3(target, target, 1), visual.Compositor.CreateCubicBezierEasingFunction(new Vector2(.16f, 1), new Vector2(.3f, 1)));
        animation.Duration = duration;
        visual.StartAnimation("Scale", animation);
    }

    private static void UpdateCenterPoint(FrameworkElement element)
    {
        var visual = ElementCompositionPreview.GetElementVisual(element);
        // For a 200 × 80 element the centre is (100, 40, 0); before layout both sizes are 0, which
        // gives the origin.
        visual.CenterPoint = new Vector3((float)Math.Max(0, element.ActualWidth / 2), (float)Math.Max(0, element.ActualHeight / 2), 0);
    }
}
