using System;

namespace BrileTra.Models;

/// <summary>
/// An owner, authorized representative, occupant or tenant of a unit
/// (managed_object_unit_parties).
/// </summary>
public sealed class BuildingUnitPartyRecord
{
    public int ID { get; set; }
    public int UnitID { get; set; }
    /// <summary>For an authorized representative: the owner he stands for.</summary>
    public int? RepresentedOwnerPartyID { get; set; }
    /// <summary>The row of the older residents table this party came from.</summary>
    public int? LegacyResidentID { get; set; }

    /// <summary>A BuildingUnitPartyRoles code.</summary>
    public string Role { get; set; } = BuildingUnitPartyRoles.Owner;
    /// <summary>A BuildingUnitPartyTypes code.</summary>
    public string PartyType { get; set; } = BuildingUnitPartyTypes.Individual;

    public string Name { get; set; } = "";
    public string Surname { get; set; } = "";
    public string CompanyName { get; set; } = "";
    public string DisplayName { get; set; } = "";
    public string PersonalID { get; set; } = "";
    public string TaxNumber { get; set; } = "";
    public string Phone { get; set; } = "";
    public string Email { get; set; } = "";
    public string Address { get; set; } = "";

    /// <summary>Share of the unit's ownership, in percent.</summary>
    public decimal? SharePercent { get; set; }
    public DateTime? ValidFrom { get; set; }
    public DateTime? ValidTo { get; set; }

    public bool IsPrimary { get; set; }
    public bool IsInvoiceHolder { get; set; }
    public string Status { get; set; } = "active";
    public bool IsArchived => Status.Equals("archived", StringComparison.OrdinalIgnoreCase);
    public bool IsActive => !IsArchived;

    public string EvidenceDocumentReference { get; set; } = "";
    public DateTime? EvidenceDocumentDate { get; set; }
    public string MunicipalSubmissionStatus { get; set; } = "";
    public DateTime? MunicipalSubmissionDate { get; set; }
    public string MunicipalSubmissionReference { get; set; } = "";
    public string PersonalDataBasis { get; set; } = "";
    public DateTime? PersonalDataNoticeDate { get; set; }

    /// <summary>Older name of SharePercent, read by the first party dialog.</summary>
    public decimal OwnershipSharePercent { get => SharePercent ?? 0m; set => SharePercent = value; }
    /// <summary>A sole occupant without a landlord: an individual tenant with no owner on the unit.</summary>
    public bool IsSolePartyWithoutLandlord { get; set; }
    /// <summary>Older name of EvidenceDocumentReference.</summary>
    public string EvidenceReference { get => EvidenceDocumentReference; set => EvidenceDocumentReference = value; }
    /// <summary>Older name of MunicipalSubmissionStatus.</summary>
    public string MunicipalRegistrationStatus { get => MunicipalSubmissionStatus; set => MunicipalSubmissionStatus = value; }
    /// <summary>Older name of MunicipalSubmissionDate.</summary>
    public DateTime? MunicipalRegistrationDate { get => MunicipalSubmissionDate; set => MunicipalSubmissionDate = value; }
    /// <summary>Older name of MunicipalSubmissionReference.</summary>
    public string MunicipalRegistrationReference { get => MunicipalSubmissionReference; set => MunicipalSubmissionReference = value; }
}
