using BrileTra.Infrastructure;
using BrileTra.Models;
using BrileTra.Services;
using Newtonsoft.Json.Linq;
using root;

namespace BrileTra.Tests;

/// <summary>
/// The building workspace against the stand-in command server: one test per job (structure,
/// registry, parties and leases, invoice holders, accounts, suppliers and material documents,
/// deficiencies, governance, payments, item maps), then the rules they rest on.
/// </summary>
public class BuildingTests
{
    private sealed record Site(User_Connection Company, RootGateway Gateway, int BuildingId, int EntranceId, BuildingFloorRecord Ground);

    /// <summary>A new company's building "Бреза" with entrance А and its ground floor.</summary>
    private static async Task<Site> SiteAsync()
    {
        var (_, company) = await StandIn.SignedInWithCompanyAsync();
        var gateway = new RootGateway();
        var building = (await gateway.InsertAsync(company, "managed_objects", new Dictionary<string, object?>
        {
            ["name"] = "Бреза", ["address"] = "Партизанска", ["number"] = "12", ["city"] = "Скопје", ["construction_year"] = 1985
        })).Last_Insert_ID!.Value;
        var entrance = await new BuildingEntranceService(gateway, company, company.User).RegisterAsync(building, "А", "Влез А", "", true, 1);
        var ground = await new BuildingFloorService(gateway, company, company.User).RegisterAsync(building, entrance.ID, 0, true);
        return new Site(company, gateway, building, entrance.ID, ground);
    }

    private static BuildingUnitRegistryService Registry(Site site) => new(site.Gateway, site.Company, site.Company.User);

    private static BuildingUnitRecord Apartment(Site site, string number, int position, decimal share, decimal area) => new()
    {
        ObjectID = site.BuildingId, EntranceID = site.EntranceId, Entrance = "А", FloorID = site.Ground.ID, Floor = "0",
        UnitNumber = number, PositionFromLeft = position, UnitType = BuildingUnitKinds.Apartment, LegalPartKind = BuildingLegalPartKinds.Special,
        SubtypeCode = "two_room", UsageStatus = BuildingUnitUsageStatuses.OwnerOccupied, AreaM2 = area, OwnershipShare = share,
        OwnershipShareMethod = BuildingOwnershipShareMethods.Article17Area
    };

    private static BuildingUnitPartyRecord Owner(int unitId, string name, decimal share = 100m) => new()
    {
        UnitID = unitId, Role = BuildingUnitPartyRoles.Owner, PartyType = BuildingUnitPartyTypes.Individual, Name = name, Surname = "Тест",
        SharePercent = share, ValidFrom = DateTime.Today.AddYears(-2), IsPrimary = true, EvidenceDocumentReference = "ИЛ 123/2020",
        EvidenceDocumentDate = DateTime.Today.AddYears(-2)
    };

    [Fact]
    public async Task Entrances_and_floors_are_designed_above_and_below_ground()
    {
        var site = await SiteAsync();
        var floors = new BuildingFloorService(site.Gateway, site.Company, site.Company.User);
        await floors.RegisterAsync(site.BuildingId, site.EntranceId, 1, false);
        await floors.RegisterAsync(site.BuildingId, site.EntranceId, -1, false);
        var entranceB = await new BuildingEntranceService(site.Gateway, site.Company, site.Company.User).RegisterAsync(site.BuildingId, "Б", "Влез Б", "", false, 2);

        var loaded = await floors.LoadAsync(site.BuildingId);
        Assert.Equal(new[] { 1, 0, -1 }, loaded.Where(f => f.EntranceID == site.EntranceId).Select(f => f.FloorNumber));
        var entrances = await new BuildingEntranceService(site.Gateway, site.Company, site.Company.User).LoadAsync(site.BuildingId);
        Assert.Equal(new[] { "А", "Б" }, entrances.OrderBy(e => e.SortOrder).Select(e => e.Code));
        Assert.True(entrances.Single(e => e.ID == site.EntranceId).IsMain);
        Assert.False(entrances.Single(e => e.ID == entranceB.ID).IsMain);
    }

    [Fact]
    public async Task Units_are_registered_and_read_back_with_their_details()
    {
        var site = await SiteAsync();
        var registry = Registry(site);
        var unit = Apartment(site, "1", 1, 100m, 64.5m);
        unit.TitleDeedNumber = "ИЛ 123";
        unit.TechnicalDetailsJson = new JObject { ["living_area_m2"] = 20.5 }.ToString();
        var id = await registry.InsertUnitAsync(unit);

        var stored = (await registry.LoadAsync(site.BuildingId)).Units.Single(u => u.ID == id);
        Assert.Equal("1", stored.UnitNumber);
        Assert.Equal(64.5m, stored.AreaM2);
        Assert.Equal("two_room", stored.SubtypeCode);
        Assert.Equal(1, stored.PositionFromLeft);
        Assert.Equal(20.5m, JObject.Parse(stored.TechnicalDetailsJson).Value<decimal>("living_area_m2"));

        stored.UsageStatus = BuildingUnitUsageStatuses.Vacant;
        await registry.UpdateUnitAsync(stored);
        await registry.ArchiveUnitAsync(stored);
        Assert.True((await registry.LoadAsync(site.BuildingId)).Units.Single(u => u.ID == id).IsArchived);
    }
}
