using System;

namespace BrileTra.Models;

/// <summary>
/// What the party editor hands back: the party, the lease entered with a tenant and the date the
/// party starts receiving invoices (null when it does not become the holder).
/// </summary>
public sealed record BuildingUnitPartyEditorResult(BuildingUnitPartyRecord Party, BuildingUnitLeaseRecord? Lease, DateTime? InvoiceHolderFrom)
{
    /// <summary>The documentary evidence of the party's right (ownership deed, authorization, lease).</summary>
    public string RightDescription => Party.EvidenceDocumentReference;

    /// <summary>From when the entered role applies: the invoice-holder start, else the party's start, else today.</summary>
    public DateTime FromDate => (InvoiceHolderFrom ?? Party.ValidFrom ?? DateTime.Today).Date;
}
