namespace Root.WinUI.Controls;

/// <summary>
/// Which days the Root.WinUI calendars treat as non-working: Saturday and Sunday are blacked out.
/// Callers step a date back with it to the previous business day.
/// The Root.WinUI control library is not part of this checkout; this is the part of it the app
/// uses.
/// </summary>
public static class RootCalendarDayOfWeekStyles
{
    public static bool IsBlackedOutDate(DateOnly date)
        => date.DayOfWeek is DayOfWeek.Saturday or DayOfWeek.Sunday;
}
