/*
 * Wraps a list of unit records that starts empty and can be set only at initialization.
 */
using System.Collections.Generic;

namespace BrileTra.Models
{
    public sealed class BuildingUnitRegistryData
    {
        public List<BuildingUnitRecord> Units { get; init; } = new();
    }
}
