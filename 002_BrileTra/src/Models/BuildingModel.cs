namespace BrileTra;

/// <summary>
/// Codes a building's mapped standard item (common_invoice_items_map) is stored with: how its
/// amount is allocated (Housing Law, articles 15–17), over which scope and from which fund. The
/// allocation codes are the ones the billing allocation understands (HousingExpenseAllocation);
/// both area methods of Article 16 allocate by the units' area.
/// </summary>
public static class BuildingModel
{
    public const string AllocationOwnershipShare = "ownership_share";
    public const string AllocationEqualPerUnit = "per_unit";
    public const string AllocationBuildingAreaMethod1 = "area_m2";
    public const string AllocationBuildingAreaMethod2 = "area_m2";
    public const string AllocationNone = "none";
    public const string AllocationScopeBuilding = "building";
    public const string AllocationScopeEntrance = "entrance";
    public const string FundKindReserve = "reserve";
}
