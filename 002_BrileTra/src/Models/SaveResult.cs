namespace BrileTra;

/// <summary>The id of the record a save wrote, as text; empty when none was written.</summary>
public sealed record SaveResult(string RecordId);
