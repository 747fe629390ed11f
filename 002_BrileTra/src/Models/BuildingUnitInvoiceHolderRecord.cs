using System;

namespace BrileTra.Models;

/// <summary>
/// Who receives a unit's invoices from a date on (managed_object_unit_invoice_holders); the next
/// holder's start closes the previous period.
/// </summary>
public sealed class BuildingUnitInvoiceHolderRecord
{
    public int ID { get; set; }
    public int ObjectID { get; set; }
    public int? EntranceID { get; set; }
    public int UnitID { get; set; }
    public int PartyID { get; set; }
    public DateTime? ValidFrom { get; set; }
    public DateTime? ValidTo { get; set; }
    public string Status { get; set; } = "active";
    public bool IsArchived => Status.Equals("archived", StringComparison.OrdinalIgnoreCase);
    /// <summary>The period covers today.</summary>
    public bool IsCurrent => (ValidFrom is null || ValidFrom.Value.Date <= DateTime.Today) && (ValidTo is null || ValidTo.Value.Date >= DateTime.Today);
    /// <summary>The holding party's name, filled in when the registry is loaded.</summary>
    public string PartyName { get; set; } = "";

    public string DisplayName() => PartyName;
}
