/*
 * String codes for how a unit is used, including separate Other and Unknown codes.
 */
namespace BrileTra.Models;

public static class BuildingUnitUsageStatuses
{
    public const string OwnerOccupied = "owner_occupied";
    public const string Rented = "rented";
    public const string Vacant = "vacant";
    public const string Other = "other";
    public const string Unknown = "unknown";
}
