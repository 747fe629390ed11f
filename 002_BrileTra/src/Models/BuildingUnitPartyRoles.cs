/*
 * String codes for the role a party holds toward a building unit: owner, authorized
 * representative, occupant or tenant.
 */
namespace BrileTra.Models;

public static class BuildingUnitPartyRoles
{
    public const string Owner = "owner";
    public const string AuthorizedRepresentative = "authorized_representative";
    public const string Occupant = "occupant";
    public const string Tenant = "tenant";
}
