namespace BrileTra.Views;

/// <summary>
/// Values rise from Ready to Blocker, so numeric comparison orders them.
/// </summary>
public enum CheckState
{
    Ready = 0,
    Warning = 1,
    Blocker = 2,
    /// <summary>The preparation window's name for Ready.</summary>
    Complete = Ready,
}
