/*
 * Holds an event payload with an accepted year and month, plus a read-only check row whose state
 * picks its mark, glyph and colour.
 */
using Microsoft.UI.Xaml;
using Microsoft.UI.Xaml.Controls;
using Microsoft.UI.Xaml.Media;
using Windows.UI;

namespace BrileTra.Views;

public sealed record InvoicePreparationAcceptedEventArgs(int Year, int Month);

public sealed class PreparationCheckItem
{
    public PreparationCheckItem(CheckState state, string title, string detail)
    {
        State = state;
        Title = title;
        Detail = detail;
    }

    public CheckState State { get; }

    public string Title { get; }

    public string Detail { get; }

    /// <summary>
    /// Any state other than Complete or Warning falls through to the cross.
    /// </summary>
    public string LeftStatusMark => State switch
    {
        CheckState.Complete => "✓",
        CheckState.Warning => "!",
        _ => "×"
    };

    /// <summary>
    /// The same fallback applies here, so unlisted states show the error badge.
    /// </summary>
    public string StatusGlyph => State switch
    {
        CheckState.Complete => "\uE930",   // Completed
        CheckState.Warning => "\uE7BA",   // Warning
        _ => "\uEA39"                      // ErrorBadge
    };

    /// <summary>
    /// Each read builds a new opaque brush from the state's colour.
    /// </summary>
    public Brush StatusBrush => new SolidColorBrush(State switch
    {
        CheckState.Complete => Color.FromArgb(255, 52, 168, 83),
        CheckState.Warning => Color.FromArgb(255, 217, 154, 43),
        _ => Color.FromArgb(255, 210, 65, 65)
    });
}
