/*
 * Holds one lease row as plain settable properties; only IsArchived is computed, from Status.
 */
using System;

namespace BrileTra.Models;

/// <summary>A lease of a unit to one of its tenant parties (managed_object_unit_leases).</summary>
public sealed class BuildingUnitLeaseRecord
{
    public int ID { get; set; }
    public int UnitID { get; set; }
    public int TenantPartyID { get; set; }
    public DateTime? StartDate { get; set; }
    public DateTime? EndDate { get; set; }
    public string ContractNumber { get; set; } = "";
    public string DocumentReference { get; set; } = "";
    public string MunicipalSubmissionStatus { get; set; } = "";
    public DateTime? MunicipalSubmissionDate { get; set; }
    public string MunicipalSubmissionReference { get; set; } = "";
    public string Note { get; set; } = "";
    public string Status { get; set; } = "active";
    /// <summary>
    /// Status is compared with "archived" ignoring case, so "Archived" counts too; any other value,
    /// including the default "active", means not archived.
    /// </summary>
    public bool IsArchived => Status.Equals("archived", StringComparison.OrdinalIgnoreCase);
}
