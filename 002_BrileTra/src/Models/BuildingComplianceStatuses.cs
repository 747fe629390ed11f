/*
 * String codes for a building's compliance state: unverified, compliant or non-compliant.
 */
namespace BrileTra.Models;

public static class BuildingComplianceStatuses
{
    public const string Unverified = "unverified";
    public const string Compliant = "compliant";
    public const string NonCompliant = "non_compliant";
}
