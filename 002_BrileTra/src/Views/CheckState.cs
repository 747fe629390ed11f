namespace BrileTra.Views;

/// <summary>
/// Values rise from Ready to Blocker, so numeric comparison orders them.
/// </summary>
public enum CheckState
{
    Ready = 0,
    Warning = 1,
    Blocker = 2,
}
