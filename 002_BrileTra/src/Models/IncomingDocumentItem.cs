namespace BrileTra;

/// <summary>One line of an incoming expense document with its monthly allocations.</summary>
public sealed record IncomingDocumentItem(string Name, string Unit, decimal Quantity, decimal UnitPrice, string Description,
    CondominiumServiceBasis Basis, decimal TaxPercent, IEnumerable<IncomingPeriodAllocation> Allocations);
