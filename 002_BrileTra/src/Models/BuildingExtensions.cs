using System;

namespace BrileTra.Models;

/// <summary>Entrance within a building object.</summary>
public sealed class BuildingEntranceRecord
{
    public int ID { get; set; }
    public int ObjectID { get; set; }
    /// <summary>The building the entrance belongs to: another name of ObjectID.</summary>
    public int BuildingID { get => ObjectID; set => ObjectID = value; }
    public string Code { get; set; } = string.Empty;
    public string Name { get; set; } = string.Empty;
    public string AddressSuffix { get; set; } = string.Empty;
    public int SortOrder { get; set; }
    public bool IsMain { get; set; }
    public string Note { get; set; } = string.Empty;
    /// <summary>
    /// Free-form status string; only "archived" has meaning here, compared without regard to case.
    /// </summary>
    public string Status { get; set; } = "active";

    /// <summary>
    /// Any status other than "archived", including an empty one, counts as not archived.
    /// </summary>
    public bool IsArchived
    {
        get => Status.Equals("archived", StringComparison.OrdinalIgnoreCase);
        set => Status = value ? "archived" : IsArchived ? "active" : Status;
    }

    /// <summary>When the entrance was archived, where known.</summary>
    public DateTime? ArchivedAt { get; set; }

    public int CreatedUserID { get; set; }
    public DateTime? CreatedTime { get; set; }
    public int UpdatedUserID { get; set; }
    public DateTime? UpdatedTime { get; set; }
}

/// <summary>Floor level within a building object; optionally assigned to an entrance.</summary>
public sealed class BuildingFloorRecord
{
    public int ID { get; set; }
    public int ObjectID { get; set; }
    /// <summary>
    /// Null when the floor belongs to the whole object rather than a single entrance.
    /// </summary>
    public int? EntranceID { get; set; }
    public int FloorNumber { get; set; }
    /// <summary>The floor number as the units store it in their Floor text.</summary>
    public string Label => FloorNumber.ToString(System.Globalization.CultureInfo.InvariantCulture);
    public bool IsGroundFloor { get; set; }
    public string Status { get; set; } = "active";

    public int CreatedUserID { get; set; }
    public DateTime? CreatedTime { get; set; }
    public int UpdatedUserID { get; set; }
    public DateTime? UpdatedTime { get; set; }
}
