using BrileTra.Models;

namespace BrileTra.Services;

/// <summary>
/// Keeps a unit at one invoice holder when the party editor marks a party as holder: the party
/// becomes the holder from today, or from its own start when the unit has no holder yet.
/// </summary>
public static class InvoiceHolderTracker
{
    public static async Task SaveSingleHolderAsync(BuildingUnitRegistryService service, int buildingId, BuildingUnitPartyRecord party, int unitId)
    {
        if (!party.IsInvoiceHolder || party.IsArchived || party.ID <= 0) return;
        var unit = (await service.LoadAsync(buildingId)).Units.FirstOrDefault(candidate => candidate.ID == unitId)
                   ?? throw new InvalidOperationException("Посебниот дел повеќе не постои.");
        var current = BuildingUnitRegistryService.CurrentHolder(unit, DateTime.Today);
        if (current?.PartyID == party.ID) return;
        var from = current is null && party.ValidFrom is { } start && start.Date <= DateTime.Today ? start.Date : DateTime.Today;
        await service.ValidateInvoiceHolderChangeAsync(buildingId, unit, party, from);
        await service.SetInvoiceHolderAsync(buildingId, unit, party, default, from);
    }
}
