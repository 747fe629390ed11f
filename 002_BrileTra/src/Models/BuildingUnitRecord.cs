using System;
using System.Collections.Generic;

namespace BrileTra.Models;

/// <summary>
/// One element of a building's unit registry (managed_object_units): a special part (apartment,
/// business space), an accessory space or a common part, with the parties, leases and invoice
/// holders that hang off it. Mutable: the registry window edits detached copies (CloneUnit).
/// </summary>
public sealed class BuildingUnitRecord
{
    public int ID { get; set; }
    public int ObjectID { get; set; }
    public int? EntranceID { get; set; }
    public int? FloorID { get; set; }
    /// <summary>The special part an accessory space belongs to.</summary>
    public int? ParentUnitID { get; set; }
    public string UnitNumber { get; set; } = "";
    /// <summary>Entrance code as text, kept beside EntranceID for lists and the older readers.</summary>
    public string Entrance { get; set; } = "";
    /// <summary>Floor number as text, kept beside FloorID.</summary>
    public string Floor { get; set; } = "";

    /// <summary>A BuildingUnitKinds code.</summary>
    public string UnitType { get; set; } = BuildingUnitKinds.Apartment;
    /// <summary>A BuildingLegalPartKinds code.</summary>
    public string LegalPartKind { get; set; } = BuildingLegalPartKinds.Special;
    /// <summary>Finer kind of a structural element or installation, e.g. "stairs".</summary>
    public string SubtypeCode { get; set; } = "";
    /// <summary>A BuildingUnitUsageStatuses code.</summary>
    public string UsageStatus { get; set; } = "";
    /// <summary>A BuildingComplianceStatuses code.</summary>
    public string ComplianceStatus { get; set; } = "";
    public string Status { get; set; } = "active";
    public bool IsArchived => Status.Equals("archived", StringComparison.OrdinalIgnoreCase);

    /// <summary>Order of the unit on its floor, counted from the left (1 = leftmost).</summary>
    public int? PositionFromLeft { get; set; }

    /// <summary>Units that use this common part (managed_object_unit_beneficiaries).</summary>
    public List<int> BeneficiaryUnitIDs { get; set; } = new();
    public List<BuildingUnitPartyRecord> Parties { get; set; } = new();
    public List<BuildingUnitLeaseRecord> Leases { get; set; } = new();
    public List<BuildingUnitInvoiceHolderRecord> InvoiceHolders { get; set; } = new();

    public decimal? AreaM2 { get; set; }
    /// <summary>Share in the common parts, in percent.</summary>
    public decimal? OwnershipShare { get; set; }
    /// <summary>A BuildingOwnershipShareMethods code.</summary>
    public string OwnershipShareMethod { get; set; } = "";
    public string OwnershipShareSource { get; set; } = "";
    /// <summary>True when the share was entered by hand and is not recalculated from the areas.</summary>
    public bool OwnershipShareLocked { get; set; }

    public string TitleDeedNumber { get; set; } = "";
    public string CadastralMunicipality { get; set; } = "";
    public string CadastralParcel { get; set; } = "";
    public string VerificationSource { get; set; } = "";
    public string VerifiedBy { get; set; } = "";
    public DateTime? VerifiedTime { get; set; }
    public string Note { get; set; } = "";
    /// <summary>Technical details of the element (managed_object_unit_details.details_json).</summary>
    public string TechnicalDetailsJson { get; set; } = "";
}
