namespace BrileTra;

/// <summary>
/// Places an element in a Grid cell inline, inside object and collection initializers.
/// </summary>
internal static class GridPlacementExtensions
{
    internal static TElement WithGrid<TElement>(this TElement element, int row = 0, int column = 0) where TElement : FrameworkElement
    {
        Grid.SetRow(element, row);
        Grid.SetColumn(element, column);
        return element;
    }
}
