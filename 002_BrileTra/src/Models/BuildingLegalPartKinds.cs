/*
 * String codes classifying a legal part of a building, with an unclassified code for parts not yet
 * sorted.
 */
namespace BrileTra.Models;

public static class BuildingLegalPartKinds
{
    public const string Special = "special";
    public const string Accessory = "accessory";
    public const string Common = "common";
    public const string SpecialCommon = "special_common";
    public const string Unclassified = "unclassified";
}
