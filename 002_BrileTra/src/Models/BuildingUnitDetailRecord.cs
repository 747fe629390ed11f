namespace BrileTra.Models;

/// <summary>Technical details of one registry element (managed_object_unit_details).</summary>
public sealed class BuildingUnitDetailRecord
{
    public int ID { get; set; }
    public int ObjectID { get; set; }
    public int UnitID { get; set; }
    public string UnitType { get; set; } = "";
    public string DetailsJson { get; set; } = "{}";
}
