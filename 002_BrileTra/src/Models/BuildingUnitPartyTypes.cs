/*
 * String codes telling whether a unit party is an individual or a company.
 */
namespace BrileTra.Models;

public static class BuildingUnitPartyTypes
{
    public const string Individual = "individual";
    public const string Company = "company";
}
