/*
 * String codes naming how ownership shares are determined. The values pair area-based and
 * agreement-based options with four court-based variants and an official-document option.
 */
namespace BrileTra.Models;

public static class BuildingOwnershipShareMethods
{
    public const string Article17Area = "article_17_area";
    public const string MutualRelationsAgreement = "mutual_relations_agreement";
    public const string CourtArea = "court_area";
    public const string CourtVolume = "court_volume";
    public const string CourtFunctionalValue = "court_functional_value";
    public const string CourtHousingValue = "court_housing_value";
    public const string OfficialDocument = "official_document";
}
