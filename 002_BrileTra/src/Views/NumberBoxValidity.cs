namespace BrileTra.Views;

/// <summary>NumberBox.IsValid, read by the unit editor before it saves.</summary>
public static class NumberBoxValidity
{
    extension(NumberBox box)
    {
        /// <summary>An empty box, or a value within its minimum and maximum.</summary>
        public bool IsValid => double.IsNaN(box.Value) || (box.Value >= box.Minimum && box.Value <= box.Maximum);
    }
}
