namespace BrileTra;

/// <summary>Runs work while a control shows that it is busy.</summary>
public static class BusyIndicatorHelper
{
    /// <summary>
    /// The owner is disabled while the work runs and its tooltip names the work; a failure gives
    /// the default value (null for a reference result) instead of an exception.
    /// </summary>
    public static async Task<T?> RunAsync<T>(Control owner, Func<Task<T>> work, string title, string message)
    {
        var tip = ToolTipService.GetToolTip(owner);
        owner.IsEnabled = false;
        ToolTipService.SetToolTip(owner, title + "\n" + message);
        try { return await work(); }
        catch (Exception exception) { System.Diagnostics.Debug.WriteLine($"{title}: {exception.Message}"); return default; }
        finally { owner.IsEnabled = true; ToolTipService.SetToolTip(owner, tip); }
    }
}
