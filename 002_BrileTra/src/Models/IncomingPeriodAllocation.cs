namespace BrileTra;

/// <summary>The part of a document line charged to a unit (0 = none) or entrance for a period "MM.yyyy".</summary>
public sealed record IncomingPeriodAllocation(int UnitId, int EntranceId, string Period, decimal? Amount, DateTime? PeriodFrom, DateTime? PeriodTo);
