/*
 * Plain data model for a building's governance act, serialized with Newtonsoft.Json: a record
 * carries identifiers, dates, text references, clause texts, participants with shares and votes,
 * and attachments stored inline as Base64 text. Only StatusDisplay is left out of the JSON.
 */
using System;
using System.Collections.Generic;
using Newtonsoft.Json;

namespace BrileTra.Models;

/// <summary>
/// A co-ownership governance act with an optional voting
/// record and attachments.
/// </summary>
public sealed class BuildingGovernanceRecord
{
    public int ID { get; set; }
    public int ObjectID { get; set; }
    public int Version { get; set; }

    public string Kind { get; set; } = "management_contract";
    public string Number { get; set; } = "";
    public string Title { get; set; } = "";

    public string Status { get; set; } = "draft";

    /// <summary>
    /// Excluded from JSON, so it is lost on a round trip and has to be set again after loading.
    /// </summary>
    [JsonIgnore]
    public string StatusDisplay { get; set; } = "";

    /// <summary>
    /// New records start with today's local date, and JSON that carries a Date value replaces it.
    /// </summary>
    public DateTime? Date { get; set; } = DateTime.Today;
    public DateTime? StartDate { get; set; }
    public DateTime? EndDate { get; set; }
    public DateTime? NoticeDate { get; set; }
    public DateTime? PublishedDate { get; set; }
    public string Place { get; set; } = "";

    /// Chairperson / meeting chair.
    public string Chair { get; set; } = "";
    public string Recorder { get; set; } = "";
    public string Mode { get; set; } = "physical";

    public string LegalBasis { get; set; } = "";
    public string DocumentReference { get; set; } = "";
    public string NoticeReference { get; set; } = "";
    public string PublicationReference { get; set; } = "";
    public string TerminationReason { get; set; } = "";
    public string HandoverReference { get; set; } = "";
    public string ChangeReason { get; set; } = "";

    public string Outcome { get; set; } = "";

    public int? UnitID { get; set; }
    public int? LeaseID { get; set; }
    public int? RelatedDecisionID { get; set; }
    public int? MeetingID { get; set; }
    public int? SupersedesID { get; set; }

    /// <summary>
    /// Clause texts keyed by a string name; a new record starts with an empty dictionary rather
    /// than null.
    /// </summary>
    public Dictionary<string, string> Clauses { get; set; } = new();

    public List<GovernanceParticipant> Participants { get; set; } = new();
    public List<GovernanceAttachment> Attachments { get; set; } = new();

    public decimal PresentShare { get; set; }
    public decimal YesShare { get; set; }
    public bool Unanimous { get; set; }

    /// <summary>
    /// For Number "A-7", Title "Lease" and Version 2 this gives "A-7 — Lease (v2)".
    /// </summary>
    public override string ToString() => $"{Number} — {Title} (v{Version})";
}

public sealed class GovernanceParticipant
{
    public int PartyID { get; set; }
    public string Name { get; set; } = "";
    public decimal Share { get; set; }
    public bool Present { get; set; }
    public string Capacity { get; set; } = "owner";
    /// <summary>
    /// A new participant starts absent, with the owner capacity and an abstain vote, until these
    /// are set.
    /// </summary>
    public string Vote { get; set; } = "abstain";
    public DateTime? SignedDate { get; set; }
    public string SignatureReference { get; set; } = "";
    public string AuthorityReference { get; set; } = "";
}

public sealed class GovernanceAttachment
{
    public string Name { get; set; } = "";
    public string Sha256 { get; set; } = "";
    /// <summary>
    /// File bytes travel inside the record as Base64 text, next to a separate Sha256 string.
    /// </summary>
    public string ContentBase64 { get; set; } = "";
}
