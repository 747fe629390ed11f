namespace BrileTra.Views;

/// <summary>
/// A unit with the floor number and parsed unit number it is ranked by in the numbering check of
/// the unit editor (BuildingUnitsWindow.11).
/// </summary>
internal sealed record aq<TUnit, TFloor, TNumber>(TUnit Unit, TFloor Floor, TNumber Number);
