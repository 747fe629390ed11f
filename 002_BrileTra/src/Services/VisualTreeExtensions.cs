namespace BrileTra;

public static class VisualTreeExtensions
{
    /// <summary>The element and its visual ancestors, nearest first.</summary>
    public static IEnumerable<DependencyObject> AncestorsAndSelf(this DependencyObject element)
    {
        for (DependencyObject? node = element; node is not null; node = VisualTreeHelper.GetParent(node)) yield return node;
    }
}
