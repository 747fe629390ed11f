using BrileTra.Models;

namespace BrileTra.Views;

/// <summary>
/// A unit with the floor number and parsed unit number it is ranked by in the numbering check of
/// the unit editor (BuildingUnitsWindow.11).
/// </summary>
internal sealed record NumberedUnit(BuildingUnitRecord Unit, int Floor, int Number);
