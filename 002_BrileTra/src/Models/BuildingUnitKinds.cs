/*
 * String codes for the kind of building unit, as lowercase snake_case text. They cover private
 * units such as apartments, businesses and garages, shared spaces, structural elements,
 * installations and land, plus an Other code.
 */
namespace BrileTra.Models;

public static class BuildingUnitKinds
{
    public const string Apartment = "apartment";
    public const string ResidenceUnit = "residence_unit";
    public const string Business = "business";
    public const string Garage = "garage";
    public const string IndependentRoom = "independent_room";
    public const string AccessorySpace = "accessory_space";
    public const string CommonSpace = "common_space";
    public const string StructuralElement = "structural_element";
    public const string CommonInstallation = "common_installation";
    public const string CommonLand = "common_land";
    public const string Other = "other";
}
