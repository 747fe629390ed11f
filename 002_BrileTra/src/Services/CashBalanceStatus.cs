namespace BrileTra.Services;

/// <summary>Whether a building's cash balance could be read (Valid) or not (Unavailable).</summary>
public enum CashBalanceStatus
{
    Unavailable,
    Valid
}
