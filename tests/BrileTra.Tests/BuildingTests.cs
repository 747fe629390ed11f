/*
 * Runs the building workspace against a company-scoped data source and checks what each service
 * writes and reads back. Most tests start from SiteAsync, which signs in a fresh company, inserts
 * a managed_objects row and registers entrance А with floor 0, and then drive the entrance, floor,
 * unit-registry and governance services or raw RootGateway table calls. Many outcomes are read
 * through AuditAsync, which runs BuildingDeficiencyAudit on one building of the company's
 * portfolio snapshot, so a step is proven by the deficiency keys it adds or removes. Saving a
 * party writes its new ID back onto the record, and later steps pass those IDs on. The last tests
 * call the static rules and the unit-number comparer with no stored data.
 */
using BrileTra.Infrastructure;
using BrileTra.Models;
using BrileTra.Services;
using Newtonsoft.Json.Linq;
using root;

namespace BrileTra.Tests;

/// <summary>
/// The building workspace against the stand-in command server: one test per job (structure,
/// registry, parties and leases, invoice holders, accounts, suppliers and material documents,
/// deficiencies, governance), then the rules they rest on.
/// </summary>
public class BuildingTests
{
    /// <summary>
    /// Everything a test needs to reach one building: the signed-in company connection, the gateway
    /// that carries every call, the building and main entrance IDs, and the ground floor record
    /// that Apartment places units on.
    /// </summary>
    private sealed record Site(User_Connection Company, RootGateway Gateway, int BuildingId, int EntranceId, BuildingFloorRecord Ground);

    /// <summary>A new company's building "Бреза" with entrance А and its ground floor.</summary>
    private static async Task<Site> SiteAsync()
    {
        // The first element of the sign-in tuple is not needed; only the company connection is
        // kept and used for every later call.
        var (_, company) = await StandIn.SignedInWithCompanyAsync();
        var gateway = new RootGateway();
        // The insert result carries the new row's key in Last_Insert_ID, and the null-forgiving
        // Value makes the setup throw at once if no ID came back.
        var building = (await gateway.InsertAsync(company, "managed_objects", new Dictionary<string, object?>
        {
            ["name"] = "Бреза", ["address"] = "Партизанска", ["number"] = "12", ["city"] = "Скопје", ["construction_year"] = 1985
        })).Last_Insert_ID!.Value;
        // The entrance is registered as the main one. The entrances test orders by SortOrder and
        // expects А before Б, which were registered with 1 and 2.
        var entrance = await new BuildingEntranceService(gateway, company, company.User).RegisterAsync(building, "А", "Влез А", "", true, 1);
        // Floor 0 is taken here for entrance А, so registering floor 0 there again is rejected in
        // the uniqueness test.
        var ground = await new BuildingFloorService(gateway, company, company.User).RegisterAsync(building, entrance.ID, 0, true);
        return new Site(company, gateway, building, entrance.ID, ground);
    }

    /// <summary>
    /// A new registry service per call, acting as the company's own user, over the site's shared
    /// gateway.
    /// </summary>
    private static BuildingUnitRegistryService Registry(Site site) => new(site.Gateway, site.Company, site.Company.User);

    /// <summary>
    /// A two-room, owner-occupied apartment on the ground floor of entrance А. Its share is
    /// computed by the Article17Area method unless a caller sets OwnershipShareLocked, in which
    /// case the typed share is kept.
    /// </summary>
    private static BuildingUnitRecord Apartment(Site site, string number, int position, decimal share, decimal area) => new()
    {
        ObjectID = site.BuildingId, EntranceID = site.EntranceId, Entrance = "А", FloorID = site.Ground.ID, Floor = "0",
        UnitNumber = number, PositionFromLeft = position, UnitType = BuildingUnitKinds.Apartment, LegalPartKind = BuildingLegalPartKinds.Special,
        SubtypeCode = "two_room", UsageStatus = BuildingUnitUsageStatuses.OwnerOccupied, AreaM2 = area, OwnershipShare = share,
        OwnershipShareMethod = BuildingOwnershipShareMethods.Article17Area
    };

    /// <summary>
    /// ValidFrom and the evidence date lie two years back, so the owner is current today and passes
    /// the Evidence rule, which rejects an evidence date in the future. The default 100 share makes
    /// a sole owner complete, and callers pass smaller shares to split ownership.
    /// </summary>
    private static BuildingUnitPartyRecord Owner(int unitId, string name, decimal share = 100m) => new()
    {
        UnitID = unitId, Role = BuildingUnitPartyRoles.Owner, PartyType = BuildingUnitPartyTypes.Individual, Name = name, Surname = "Тест",
        SharePercent = share, ValidFrom = DateTime.Today.AddYears(-2), IsPrimary = true, EvidenceDocumentReference = "ИЛ 123/2020",
        EvidenceDocumentDate = DateTime.Today.AddYears(-2)
    };

    /// <summary>
    /// Floors are registered above (1) and below (-1) the ground floor set up by SiteAsync, and a
    /// second, non-main entrance Б is added.
    /// </summary>
    [Fact]
    public async Task Entrances_and_floors_are_designed_above_and_below_ground()
    {
        var site = await SiteAsync();
        var floors = new BuildingFloorService(site.Gateway, site.Company, site.Company.User);
        await floors.RegisterAsync(site.BuildingId, site.EntranceId, 1, false);
        await floors.RegisterAsync(site.BuildingId, site.EntranceId, -1, false);
        var entranceB = await new BuildingEntranceService(site.Gateway, site.Company, site.Company.User).RegisterAsync(site.BuildingId, "Б", "Влез Б", "", false, 2);

        var loaded = await floors.LoadAsync(site.BuildingId);
        // LoadAsync returns a building's floors from the top down, so entrance А reads 1, 0, -1
        // whatever the order of registration.
        Assert.Equal(new[] { 1, 0, -1 }, loaded.Where(f => f.EntranceID == site.EntranceId).Select(f => f.FloorNumber));
        var entrances = await new BuildingEntranceService(site.Gateway, site.Company, site.Company.User).LoadAsync(site.BuildingId);
        Assert.Equal(new[] { "А", "Б" }, entrances.OrderBy(e => e.SortOrder).Select(e => e.Code));
        Assert.True(entrances.Single(e => e.ID == site.EntranceId).IsMain);
        Assert.False(entrances.Single(e => e.ID == entranceB.ID).IsMain);
    }

    /// <summary>
    /// A unit round-trips through insert, load, update and archive, including the free-form
    /// technical details kept as JSON text.
    /// </summary>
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
        // The living area goes in as a JSON double and is read back as a decimal, so 20.5 must
        // come out unchanged after storage.
        Assert.Equal(20.5m, JObject.Parse(stored.TechnicalDetailsJson).Value<decimal>("living_area_m2"));

        stored.UsageStatus = BuildingUnitUsageStatuses.Vacant;
        await registry.UpdateUnitAsync(stored);
        // Archiving follows the update on the same loaded record, and the reload shows the unit
        // flagged IsArchived.
        await registry.ArchiveUnitAsync(stored);
        Assert.True((await registry.LoadAsync(site.BuildingId)).Units.Single(u => u.ID == id).IsArchived);
    }

    /// <summary>
    /// A tenant has no share and its ValidFrom lies three months back, which is before the lease
    /// saved in the lease test starts two months back.
    /// </summary>
    private static BuildingUnitPartyRecord Tenant(int unitId, string name) => new()
    {
        UnitID = unitId, Role = BuildingUnitPartyRoles.Tenant, PartyType = BuildingUnitPartyTypes.Individual, Name = name, Surname = "Закупец",
        ValidFrom = DateTime.Today.AddMonths(-3), EvidenceDocumentReference = "ДЗ 7/2026"
    };

    /// <summary>
    /// Fetches the company's whole portfolio snapshot through the housing command and analyzes only
    /// the row whose id matches the site's building. Single throws if that building is missing from
    /// the snapshot.
    /// </summary>
    private static async Task<BuildingAuditResult> AuditAsync(Site site)
    {
        var snapshot = new BuildingAuditSnapshot(await site.Gateway.HousingAsync(site.Company, "portfolio_snapshot"), site.Company.Database);
        return BuildingDeficiencyAudit.Analyze(snapshot, snapshot.Buildings.Single(b => b.Value<int>("id") == site.BuildingId));
    }

    /// <summary>
    /// A bank-account row for one fund purpose, valid from a year ago with no end date, so it
    /// counts as current today; the account number is passed in so tests can make the two funds
    /// share a number or differ.
    /// </summary>
    private static Dictionary<string, object?> Account(Site site, string purpose, string number) => new()
    {
        ["object_id"] = site.BuildingId, ["bank"] = "Стопанска банка", ["account"] = number, ["iban"] = "", ["swift"] = "",
        ["purpose"] = purpose, ["status"] = "ok", ["is_foreign"] = false, ["valid_from"] = DateTime.Today.AddYears(-1), ["valid_to"] = null, ["note"] = ""
    };

    /// <summary>
    /// A building holding only a name starts with the address, construction and manager-register
    /// deficiencies, and the columns of the building data form clear all three.
    /// </summary>
    [Fact]
    public async Task Building_legal_and_management_details_are_saved_and_clear_their_deficiencies()
    {
        var (_, company) = await StandIn.SignedInWithCompanyAsync();
        var gateway = new RootGateway();
        var building = (await gateway.InsertAsync(company, "managed_objects", new Dictionary<string, object?> { ["name"] = "Нова" })).Last_Insert_ID!.Value;
        // The audit needs only the company, the gateway and the building ID, so this Site carries
        // a zero entrance ID and an empty floor record.
        var site = new Site(company, gateway, building, 0, new BuildingFloorRecord());
        var before = (await AuditAsync(site)).Deficiencies.Select(d => d.Key).ToList();
        Assert.Contains("address", before);
        Assert.Contains("construction", before);
        Assert.Contains("manager_register", before);

        // The columns the workspace's "Building data" form writes.
        Assert.True((await gateway.UpdateAsync(company, "managed_objects", building, new Dictionary<string, object?>
        {
            ["name"] = "Илинден", ["address"] = "Илинден", ["number"] = "4", ["city"] = "Битола", ["country"] = "Македонија", ["floors"] = 5,
            ["construction_year"] = 1978, ["building_usage_type"] = "residential", ["management_mode"] = "manager",
            ["management_contract_number"] = "ДУ-3/2026", ["management_contract_date"] = DateTime.Today.AddMonths(-1),
            ["manager_register_reference"] = "РУ 15/2025"
        })).Success);

        // ReadRowsAsync takes a raw filter string; the row is read straight back to show the
        // update reached the stored columns.
        var stored = Assert.Single(await gateway.ReadRowsAsync(company, "managed_objects", $"id = {building}"));
        Assert.Equal("Битола", stored.Value<string>("city"));
        var after = (await AuditAsync(site)).Deficiencies.Select(d => d.Key).ToList();
        Assert.DoesNotContain("address", after);
        Assert.DoesNotContain("construction", after);
        Assert.DoesNotContain("manager_register", after);
    }

    /// <summary>
    /// Tests the order of steps: a tenant can take over a unit's invoices only once a lease is on
    /// record, and the change is dated so the previous holder keeps the earlier period.
    /// </summary>
    [Fact]
    public async Task Owners_tenants_and_leases_are_registered_and_the_tenant_holds_invoices_only_with_a_lease()
    {
        var site = await SiteAsync();
        var registry = Registry(site);
        var unitId = await registry.InsertUnitAsync(Apartment(site, "1", 1, 100m, 60m));
        // The unit is reloaded so SaveOwnerAsync and the invoice-holder calls get the stored
        // record with its ID rather than the draft passed to InsertAsync.
        var unit = (await registry.LoadAsync(site.BuildingId)).Units.Single(u => u.ID == unitId);

        var owner = Owner(unitId, "Марко");
        owner.IsInvoiceHolder = true;
        // Saving writes the party's new ID back onto the record; owner.ID and tenant.ID are used
        // below without a reload.
        await registry.SaveOwnerAsync(site.BuildingId, unit, owner);
        var tenant = Tenant(unitId, "Јана");
        await registry.SavePartyAsync(site.BuildingId, tenant);

        // A tenant without a lease cannot take over the invoices, nor can anyone from a future date.
        await Assert.ThrowsAsync<InvalidOperationException>(() => registry.ValidateInvoiceHolderChangeAsync(site.BuildingId, unit, tenant, DateTime.Today));
        await Assert.ThrowsAsync<InvalidOperationException>(() => registry.ValidateInvoiceHolderChangeAsync(site.BuildingId, unit, owner, DateTime.Today.AddDays(5)));

        await registry.SaveLeaseAsync(site.BuildingId, new BuildingUnitLeaseRecord
        {
            UnitID = unitId, TenantPartyID = tenant.ID, StartDate = DateTime.Today.AddMonths(-2), ContractNumber = "ЗК-1/2026", DocumentReference = "Арх. 15"
        });
        await registry.ValidateInvoiceHolderChangeAsync(site.BuildingId, unit, tenant, DateTime.Today);
        // The holder switches from today, so the owner's period ends before today and the tenant's
        // starts today.
        await registry.SetInvoiceHolderAsync(site.BuildingId, unit, tenant, effectiveFrom: DateTime.Today);

        var stored = (await registry.LoadAsync(site.BuildingId)).Units.Single(u => u.ID == unitId);
        Assert.Equal(2, stored.Parties.Count(p => !p.IsArchived));
        Assert.Equal("ЗК-1/2026", Assert.Single(stored.Leases).ContractNumber);
        // CurrentHolder picks the holder whose period covers the given day: today gives the
        // tenant, yesterday still gives the owner.
        Assert.Equal(tenant.ID, BuildingUnitRegistryService.CurrentHolder(stored, DateTime.Today)!.PartyID);
        Assert.Equal(owner.ID, BuildingUnitRegistryService.CurrentHolder(stored, DateTime.Today.AddDays(-1))!.PartyID);

        // Closing the tenant ends the holder period today.
        await registry.ArchivePartyAsync(site.BuildingId, stored.Parties.Single(p => p.ID == tenant.ID));
        var after = (await registry.LoadAsync(site.BuildingId)).Units.Single(u => u.ID == unitId);
        Assert.True(after.Parties.Single(p => p.ID == tenant.ID).IsArchived);
        Assert.Equal(DateTime.Today, after.InvoiceHolders.Single(h => h.PartyID == tenant.ID).ValidTo);
    }

    /// <summary>
    /// Registering an owner as invoice holder also creates the resident row that the older
    /// Residents screens and invoice delivery read, and later party edits flow into it.
    /// </summary>
    [Fact]
    public async Task An_owner_registered_as_invoice_holder_gets_the_resident_account_invoices_go_to()
    {
        var site = await SiteAsync();
        var registry = Registry(site);
        var unitId = await registry.InsertUnitAsync(Apartment(site, "7", 1, 100m, 60m));
        var unit = (await registry.LoadAsync(site.BuildingId)).Units.Single(u => u.ID == unitId);
        var owner = Owner(unitId, "Марко");
        owner.IsInvoiceHolder = true;
        await registry.SaveOwnerAsync(site.BuildingId, unit, owner);
        owner.Phone = "070111222";
        // A second SavePartyAsync on the same record, now carrying its ID, updates the existing
        // party; the resident row then shows the new phone.
        await registry.SavePartyAsync(site.BuildingId, owner);

        // As the Residents section and the building window read them.
        var residents = await site.Gateway.ReadTableAsync<Resident>(site.Company, "residents", $"object_id = {site.BuildingId}");
        var resident = Assert.Single(residents);
        // The resident's display name joins the owner's name and surname, and its house number is
        // the unit number 7.
        Assert.Equal(("Марко Тест", "7", "070111222", false), (resident.Display_Name, resident.House_Number, resident.Phone, resident.Archived));
        // LegacyResidentID on the party is the link from the unit registry to that resident row.
        Assert.Equal(resident.ID, (await registry.LoadAsync(site.BuildingId)).Units.Single(u => u.ID == unitId).Parties.Single().LegacyResidentID);
        var building = new Managed_Object { ID = site.BuildingId };
        // Invoice recipients for the building resolve to exactly that resident.
        Assert.Equal(resident.ID, Assert.Single(await site.Gateway.ResolveInvoiceRecipientsAsync(site.Company, building, residents)).ID);
        // The holder takes the unit's invoices whole, as the billing view's holder check reads it.
        var holder = Assert.Single(await site.Gateway.ReadRowsAsync(site.Company, BuildingUnitRegistryService.HoldersTable, $"unit_id = {unitId}"));
        // The holder row stores its share as a fraction; 1 over 1 means the holder receives the
        // whole of the unit's invoices.
        Assert.Equal((1m, 1m), (holder.Value<decimal>("share_numerator"), holder.Value<decimal>("share_denominator")));
    }

    /// <summary>
    /// Fund accounts clear the regular and reserve account deficiencies, but both funds on one
    /// account number raise separate_accounts until one is changed.
    /// </summary>
    [Fact]
    public async Task Bank_accounts_are_added_and_edited_and_clear_the_fund_account_deficiencies()
    {
        var site = await SiteAsync();
        var before = (await AuditAsync(site)).Deficiencies.Select(d => d.Key).ToList();
        Assert.Contains("regular_account", before);
        Assert.Contains("reserve_account", before);

        var regular = (await site.Gateway.InsertAsync(site.Company, "managed_object_bank_accounts", Account(site, "regular_fund", "300000000012345"))).Last_Insert_ID!.Value;
        var reserve = (await site.Gateway.InsertAsync(site.Company, "managed_object_bank_accounts", Account(site, "reserve_fund", "300000000012345"))).Last_Insert_ID!.Value;
        // Both rows were given the same number, so the audit reports separate_accounts.
        Assert.Contains("separate_accounts", (await AuditAsync(site)).Deficiencies.Select(d => d.Key));

        var edit = Account(site, "reserve_fund", "300000000099999");
        Assert.True((await site.Gateway.UpdateAsync(site.Company, "managed_object_bank_accounts", reserve, edit)).Success);
        // Rows are sorted by id, which puts them in insert order, so rows[1] is the reserve
        // account edited above.
        var rows = await site.Gateway.ReadRowsAsync(site.Company, "managed_object_bank_accounts", $"object_id = {site.BuildingId}", "id");
        Assert.Equal(new[] { regular, reserve }, rows.Select(r => r.Value<int>("id")));
        Assert.Equal("300000000099999", rows[1].Value<string>("account"));

        var after = (await AuditAsync(site)).Deficiencies.Select(d => d.Key).ToList();
        Assert.DoesNotContain("regular_account", after);
        Assert.DoesNotContain("reserve_account", after);
        Assert.DoesNotContain("separate_accounts", after);
    }

    /// <summary>
    /// Mirrors the registration steps of a material document: a supplier and an article are kept
    /// per building, then a numbered document header and its item lines.
    /// </summary>
    [Fact]
    public async Task Suppliers_and_articles_are_kept_and_a_material_document_is_registered_with_its_articles()
    {
        var site = await SiteAsync();
        var supplier = (await site.Gateway.InsertAsync(site.Company, "managed_object_suppliers", new Dictionary<string, object?>
        {
            ["object_id"] = site.BuildingId, ["supplier_type"] = "company", ["name"] = "Градежен Материјал ДОО", ["tax_number"] = "4030012345678",
            ["address"] = "", ["contact_person"] = "", ["phone"] = "", ["email"] = "", ["bank_account"] = "", ["note"] = "", ["status"] = "active"
        })).Last_Insert_ID!.Value;
        var article = (await site.Gateway.InsertAsync(site.Company, "managed_object_articles", new Dictionary<string, object?>
        {
            ["object_id"] = site.BuildingId, ["code"] = "1", ["name"] = "Цемент 25kg", ["unit"] = "вреќа", ["purchase_price"] = 354m, ["tax_percent"] = 18m, ["status"] = "active"
        })).Last_Insert_ID!.Value;

        // As BuildingMaterialDocumentWindow registers: a numbered header found by its key, then the items.
        var number = await site.Gateway.GetNextNumberAsync(site.Company, $"managed_object_incomings_{DateTime.Today.Year}");
        // A fresh GUID in N format (32 hex digits, no hyphens) tags the header so it can be found
        // again without relying on the insert result.
        var key = Guid.NewGuid().ToString("N");
        await site.Gateway.InsertAsync(site.Company, "managed_object_incoming_documents", new Dictionary<string, object?>
        {
            ["object_id"] = site.BuildingId, ["supplier_id"] = supplier, ["document_kind"] = "material", ["document_number"] = number.ToString(),
            ["document_date"] = DateTime.Today, ["due_date"] = DateTime.Today.AddDays(15), ["total_amount"] = 3540m, ["tax_amount"] = 540m,
            ["currency"] = "MKD", ["payment_status"] = "unpaid", ["status"] = "active", ["registration_key"] = key
        });
        // The header is read back by its registration key, limited to one row, to get the ID the
        // item lines must point to.
        var document = Assert.Single(await site.Gateway.ReadRowsAsync(site.Company, "managed_object_incoming_documents", $"registration_key='{key}'", limit: "1"));
        // The item carries the same key as entry_batch_key, tying the lines to the header's
        // registration.
        await site.Gateway.InsertAsync(site.Company, "managed_object_incoming_document_items", new Dictionary<string, object?>
        {
            ["document_id"] = document.Value<int>("id"), ["object_id"] = site.BuildingId, ["article_id"] = article, ["name"] = "Цемент 25kg",
            ["quantity"] = 10m, ["unit"] = "вреќа", ["unit_price"] = 354m, ["tax_percent"] = 18m, ["entry_batch_key"] = key
        });

        var items = await site.Gateway.ReadRowsAsync(site.Company, "managed_object_incoming_document_items", $"document_id = {document.Value<int>("id")}");
        Assert.Equal(article, Assert.Single(items).Value<int>("article_id"));
        // Ten bags at 354 give 3540, matching the header's total_amount; the item lines are
        // checked against that total.
        Assert.Equal(3540m, items.Sum(i => i.Value<decimal>("quantity") * i.Value<decimal>("unit_price")));
        Assert.Equal("Градежен Материјал ДОО", Assert.Single(await site.Gateway.ReadRowsAsync(site.Company, "managed_object_suppliers", $"object_id = {site.BuildingId}")).Value<string>("name"));
    }

    /// <summary>
    /// A unit with no owner and no cadastre data yields two unit-keyed deficiencies, each maps to a
    /// correction screen, and the registry corrects both.
    /// </summary>
    [Fact]
    public async Task Deficiencies_are_found_and_each_has_a_correction_screen_and_a_correction_clears_it()
    {
        var site = await SiteAsync();
        var registry = Registry(site);
        var unitId = await registry.InsertUnitAsync(Apartment(site, "1", 1, 100m, 60m));

        var found = (await AuditAsync(site)).Deficiencies;
        Assert.Contains(found, d => d.Key == $"unit_{unitId}_owners");
        Assert.Contains(found, d => d.Key == $"unit_{unitId}_cadastre");
        // Every deficiency the audit reports can be routed to the screen that corrects it.
        var targets = found.Select(BuildingCorrectionTarget.From).ToList();
        // The owners deficiency routes to section units with owners and the unit's ID; comparison
        // is by record value, looked up at the same index as the deficiency.
        Assert.Equal(new BuildingCorrectionTarget("units", "owners", unitId), targets[found.ToList().FindIndex(d => d.Key == $"unit_{unitId}_owners")]);
        Assert.Equal("accounts", BuildingCorrectionTarget.From(found.Single(d => d.Key == "regular_account")).Section);

        // Corrected through the unit registry: an owner, then the cadastre entries.
        var unit = (await registry.LoadAsync(site.BuildingId)).Units.Single(u => u.ID == unitId);
        await registry.SaveOwnerAsync(site.BuildingId, unit, Owner(unitId, "Марко"));
        // The cadastre deficiency clears only once the title deed, cadastral municipality and
        // parcel are all set, saved through UpdateUnitAsync.
        unit.TitleDeedNumber = "ИЛ 123"; unit.CadastralMunicipality = "Центар 1"; unit.CadastralParcel = "КП 1234";
        await registry.UpdateUnitAsync(unit);

        var after = (await AuditAsync(site)).Deficiencies.Select(d => d.Key).ToList();
        Assert.DoesNotContain($"unit_{unitId}_owners", after);
        Assert.DoesNotContain($"unit_{unitId}_cadastre", after);
    }

    /// <summary>
    /// Fills every area the audit checks: unit, owner, fund accounts, building register data,
    /// governance documents, monthly settings and the maintenance plan. Afterwards no deficiency
    /// may remain.
    /// </summary>
    [Fact]
    public async Task A_building_set_up_in_full_through_its_correction_screens_has_no_deficiencies_left()
    {
        var site = await SiteAsync();
        var registry = Registry(site);
        var apartment = Apartment(site, "1", 1, 100m, 60m);
        apartment.TitleDeedNumber = "ИЛ 123"; apartment.CadastralMunicipality = "Центар 1"; apartment.CadastralParcel = "КП 1234";
        // Compliance is verified with a source, a verifier and a past verification time, and the
        // technical details cover the measurements and utility connections of an apartment.
        apartment.ComplianceStatus = "compliant"; apartment.VerificationSource = "Елаборат 5/2020"; apartment.VerifiedBy = "Инж. Петров";
        apartment.VerifiedTime = DateTime.Today.AddDays(-10);
        apartment.TechnicalDetailsJson = new JObject
        {
            ["living_area_m2"] = 20.5, ["occupants"] = 2, ["floor_area_m2"] = 60, ["window_area_m2"] = 8, ["air_volume_m3"] = 160,
            ["has_electricity"] = "yes", ["has_water"] = "yes", ["has_drainage"] = "yes"
        }.ToString();
        var unitId = await registry.InsertUnitAsync(apartment);
        var unit = (await registry.LoadAsync(site.BuildingId)).Units.Single(u => u.ID == unitId);
        var owner = Owner(unitId, "Марко");
        // The owner's municipal submission is marked submitted with a past date and a reference,
        // which the Submission rule requires.
        owner.IsInvoiceHolder = true; owner.MunicipalSubmissionStatus = "submitted"; owner.MunicipalSubmissionDate = DateTime.Today.AddDays(-5);
        owner.MunicipalSubmissionReference = "ОП 7/2026";
        await registry.SaveOwnerAsync(site.BuildingId, unit, owner);
        await site.Gateway.InsertAsync(site.Company, "managed_object_bank_accounts", Account(site, "regular_fund", "300000000012345"));
        // The two funds use different account numbers so separate_accounts is not raised.
        await site.Gateway.InsertAsync(site.Company, "managed_object_bank_accounts", Account(site, "reserve_fund", "300000000099999"));
        await site.Gateway.UpdateAsync(site.Company, "managed_objects", site.BuildingId, new Dictionary<string, object?>
        {
            ["management_mode"] = "manager", ["manager_register_reference"] = "РУ 15/2025", ["municipal_register_status"] = "submitted",
            ["municipal_submission_date"] = DateTime.Today.AddDays(-5), ["municipal_register_reference"] = "ОП 8/2026"
        });

        // Governance: the management and mutual-relations agreements and the decision adopting the plan.
        var governance = new BuildingGovernanceService(site.Gateway, site.Company);
        // Saves one final governance record of the given kind with every clause of that kind
        // filled and one signed participant holding the full 100 share, lets a caller adjust it
        // before saving, and finds its ID by number through LoadAsync.
        async Task<int> Final(string kind, string number, Action<BuildingGovernanceRecord>? more = null)
        {
            var record = new BuildingGovernanceRecord
            {
                ObjectID = site.BuildingId, Kind = kind, Number = number, Title = number, Status = "final", Place = "Скопје",
                Date = DateTime.Today.AddMonths(-1), StartDate = DateTime.Today.AddMonths(-1), EndDate = DateTime.Today.AddMonths(11)
            };
            foreach (var clause in BuildingGovernanceService.ClauseKeys(kind)) record.Clauses[clause] = "внесено";
            record.Participants.Add(new GovernanceParticipant { Name = "Марко Тест", Share = 100m, Present = true, Vote = "yes",
                SignedDate = DateTime.Today.AddMonths(-1), SignatureReference = "Потпис 1" });
            more?.Invoke(record);
            await governance.SaveAsync(record);
            return (await governance.LoadAsync(site.BuildingId)).Single(r => r.Number == number).ID;
        }
        // The contract ID is later written into the monthly settings as management_contract_id.
        var contract = await Final("management_contract", "ДУ-1/2026");
        await Final("mutual_contract", "ДЗ-1/2026");
        // A decision needs an outcome; accepted lets the maintenance plan below reference it as
        // decision_id.
        var decision = await Final("decision", "О-1/2026", record => record.Outcome = "accepted");

        // Monthly operations: settings and the maintenance plan.
        await site.Gateway.HousingAsync(site.Company, "save_settings", site.BuildingId, new JObject
        {
            ["settings"] = new JObject
            {
                ["issuer_name"] = "Кука Центар", ["issuer_address"] = "Партизанска 1", ["issuer_tax_number"] = "4030000000001",
                ["management_contract_id"] = contract, ["payment_due_days"] = 15, ["payment_due_clause"] = "fee_and_due",
                ["manager_license_number"] = "Л-12", ["manager_license_until"] = DateTime.Today.AddYears(2), ["manager_license_reference"] = "Реш. 3/2025",
                ["construction_kind"] = "reinforced", ["data_basis"] = "договор", ["retention_years"] = 10
            }
        });
        // The plan runs from three days ago for one year counted inclusively: the end date is a
        // year later minus one day, so the period covers exactly 365 or 366 days.
        await site.Gateway.HousingAsync(site.Company, "save_record", site.BuildingId, new JObject
        {
            ["record"] = new JObject
            {
                ["kind"] = "maintenance_plan", ["status"] = "final", ["number"] = "П-1/2026", ["title"] = "План", ["date"] = DateTime.Today.AddDays(-3),
                ["document_reference"] = "Арх. 20", ["start_date"] = DateTime.Today.AddDays(-3), ["end_date"] = DateTime.Today.AddDays(-3).AddYears(1).AddDays(-1),
                ["measures"] = new JArray("фасада"), ["decision_id"] = decision
            }
        });

        // Joining the keys makes a failure print every deficiency still left, where an
        // empty-collection assertion would not name them.
        Assert.Equal("", string.Join(", ", (await AuditAsync(site)).Deficiencies.Select(d => d.Key)));
    }

    /// <summary>
    /// A draft decision saves with little data; confirming it as final is checked by Validate and
    /// leaves a history entry.
    /// </summary>
    [Fact]
    public async Task Governance_records_are_saved_with_their_history()
    {
        var site = await SiteAsync();
        var governance = new BuildingGovernanceService(site.Gateway, site.Company);
        var record = new BuildingGovernanceRecord
        {
            ObjectID = site.BuildingId, Kind = "decision", Number = "О-1/2026", Title = "Одлука за фасада", Status = "draft"
        };
        await governance.SaveAsync(record);
        var saved = Assert.Single(await governance.LoadAsync(site.BuildingId));
        Assert.Equal("Одлука за фасада", saved.Title);

        // Confirming needs date, place, every clause of the kind and participants.
        saved.Status = "final";
        // Switching to final without place, clauses or participants makes Validate throw before
        // any save is tried.
        Assert.Throws<InvalidOperationException>(() => BuildingGovernanceService.Validate(saved));
        saved.Place = "Скопје";
        foreach (var clause in BuildingGovernanceService.ClauseKeys("decision")) saved.Clauses[clause] = "внесено";
        saved.Participants.Add(new GovernanceParticipant { Name = "Марко Тест", Share = 100m, Present = true, Vote = "yes" });
        await governance.SaveAsync(saved);

        var reloaded = Assert.Single(await governance.LoadAsync(site.BuildingId));
        Assert.Equal("final", reloaded.Status);
        Assert.Equal("Скопје", reloaded.Place);
        // History for the record is read by building and record ID, and after the draft and the
        // final save it has at least one entry.
        Assert.NotEmpty(await governance.HistoryAsync(site.BuildingId, reloaded.ID));
    }

    // ---- rules --------------------------------------------------------------------------------

    [Fact]
    public void Technical_validation_applies_the_minimums_of_the_unit_kind()
    {
        // Only the apartment itself is passed as the building's units; the error keys are
        // collected in keys and the messages come from the translator, which here returns the
        // English text.
        var apartment = new BuildingUnitRecord { UnitType = "apartment" };
        var keys = new List<string>();
        var errors = BuildingTechnicalValidation.Validate(apartment,
            new JObject { ["living_area_m2"] = 20.0, ["living_room_has_dining"] = "yes", ["floor_area_m2"] = 40.0, ["window_area_m2"] = 4.9 },
            [apartment], (_, english) => english, keys);
        // Living area 20 fails only because the living room includes dining, and window area 4.9
        // on a 40 floor fails, while the second call passes with 5.0 and no dining flag.
        Assert.Equal(new[] { "living_area_m2", "window_area_m2" }, keys);
        Assert.Equal(2, errors.Count);
        Assert.Empty(BuildingTechnicalValidation.Validate(apartment, new JObject { ["living_area_m2"] = 20.0, ["floor_area_m2"] = 40.0, ["window_area_m2"] = 5.0 }, [apartment]));

        var garage = new BuildingUnitRecord { UnitType = "garage", SubtypeCode = "garage_box" };
        // A garage box of 2.8 by 5.4 metres breaks exactly one minimum.
        Assert.Single(BuildingTechnicalValidation.Validate(garage, new JObject { ["width_m"] = 2.8, ["length_m"] = 5.4 }, [garage]));

        // A riser of 17 cm passes only when the building has a lift.
        var stairs = new BuildingUnitRecord { UnitType = "common_space", SubtypeCode = "stairs" };
        var lift = new BuildingUnitRecord { UnitType = "common_installation", SubtypeCode = "lift" };
        var riser = new JObject { ["riser_height_cm"] = 17.0 };
        Assert.Single(BuildingTechnicalValidation.Validate(stairs, riser, [stairs]));
        // The same 17 cm riser gives one error alone and none once a lift is among the building's
        // units, so the unit list passed in changes the rule.
        Assert.Empty(BuildingTechnicalValidation.Validate(stairs, riser, [stairs, lift]));
    }

    [Fact]
    public void Record_validity_counts_dates_inclusively_and_needs_evidence_and_submission()
    {
        // InPeriod is checked with its bounds: an end date of today still includes today, a start
        // of tomorrow excludes it, and no bounds at all always pass.
        var today = DateTime.Today;
        Assert.True(BuildingRecordValidity.InPeriod(today.AddDays(-5), today, today));
        Assert.False(BuildingRecordValidity.InPeriod(today.AddDays(1), null, today));
        Assert.True(BuildingRecordValidity.InPeriod(null, null, today));

        // A lease with no start date is never current, one starting today is; a party with status
        // archived is not current whatever its dates.
        Assert.False(BuildingRecordValidity.Current(new BuildingUnitLeaseRecord { StartDate = null }, today));
        Assert.True(BuildingRecordValidity.Current(new BuildingUnitLeaseRecord { StartDate = today }, today));
        Assert.False(BuildingRecordValidity.Current(new BuildingUnitPartyRecord { Status = "archived" }, today));

        // Submission passes with no date or reference when it is not required; once submitted it
        // needs a non-blank reference and a date no later than today.
        Assert.True(BuildingRecordValidity.Submission("not_required", null, null));
        Assert.False(BuildingRecordValidity.Submission("submitted", today, " "));
        Assert.False(BuildingRecordValidity.Submission("submitted", today.AddDays(1), "Бр. 5"));
        Assert.True(BuildingRecordValidity.Submission("submitted", today, "Бр. 5"));

        // Evidence needs a reference; a missing date is accepted, but a date after today is not.
        Assert.True(BuildingRecordValidity.Evidence(new BuildingUnitPartyRecord { EvidenceDocumentReference = "ИЛ 1" }, today));
        Assert.False(BuildingRecordValidity.Evidence(new BuildingUnitPartyRecord { EvidenceDocumentReference = "ИЛ 1", EvidenceDocumentDate = today.AddDays(1) }, today));
        Assert.False(BuildingRecordValidity.Evidence(new BuildingUnitPartyRecord(), today));
    }

    [Fact]
    public async Task Entrances_need_a_unique_code_and_floors_a_number_from_minus_99_to_999_once_per_entrance()
    {
        var site = await SiteAsync();
        var entrances = new BuildingEntranceService(site.Gateway, site.Company, site.Company.User);
        var floors = new BuildingFloorService(site.Gateway, site.Company, site.Company.User);

        // A blank code is an argument error, while a code already used by the building is an
        // InvalidOperationException.
        await Assert.ThrowsAsync<ArgumentException>(() => entrances.RegisterAsync(site.BuildingId, " ", "", "", false, 2));
        await Assert.ThrowsAsync<InvalidOperationException>(() => entrances.RegisterAsync(site.BuildingId, "А", "Пак А", "", false, 2));
        // Floor numbers outside -99 to 999 are out of range; 1000 and -100 fail and -99 is
        // accepted.
        await Assert.ThrowsAsync<ArgumentOutOfRangeException>(() => floors.RegisterAsync(site.BuildingId, site.EntranceId, 1000, false));
        await Assert.ThrowsAsync<ArgumentOutOfRangeException>(() => floors.RegisterAsync(site.BuildingId, site.EntranceId, -100, false));
        // Floor 0 already exists for entrance А from SiteAsync, so registering it again is
        // refused.
        await Assert.ThrowsAsync<InvalidOperationException>(() => floors.RegisterAsync(site.BuildingId, site.EntranceId, 0, true));
        Assert.Equal(-99, (await floors.RegisterAsync(site.BuildingId, site.EntranceId, -99, false)).FloorNumber);

        // The workspace and its unit registry migrate a building with no entrance at once: one "A".
        var bare = (await site.Gateway.InsertAsync(site.Company, "managed_objects", new Dictionary<string, object?> { ["name"] = "Липа" })).Last_Insert_ID!.Value;
        // Two services migrate the same building with no entrance at once; exactly one entrance
        // must result, so concurrent migration must not duplicate it.
        await Task.WhenAll(entrances.LoadAndMigrateAsync(bare), new BuildingEntranceService(site.Gateway, site.Company, site.Company.User).LoadAndMigrateAsync(bare));
        Assert.Single(await entrances.LoadAsync(bare));
    }

    [Fact]
    public async Task Units_are_numbered_along_floors_and_positions_and_shares_total_one_hundred()
    {
        var site = await SiteAsync();
        var registry = Registry(site);
        // Registers an apartment whose share is locked as typed; the share value is also used as
        // its area, so 50 and 40 stand for both.
        Task<int> Locked(string number, int position, decimal share) { var unit = Apartment(site, number, position, share, share); unit.OwnershipShareLocked = true; return registry.InsertUnitAsync(unit); }
        var first = await Locked("1", 1, 50m);
        // Number 3 in position 2 leaves the numbering valid (it still rises), but the locked shares,
        // kept as typed, total 90.
        var second = await Locked("3", 2, 40m);
        // Locked shares of 50 and 40 total 90, so building_shares is reported, while numbers 1 and
        // 3 in positions 1 and 2 still rise and raise no numbering deficiency.
        var keys = (await AuditAsync(site)).Deficiencies.Select(d => d.Key).ToList();
        Assert.Contains("building_shares", keys);
        Assert.DoesNotContain($"unit_{first}_numbering", keys);

        // Position 3 with no position 2 on the floor breaks the left-to-right order of the entrance;
        // unlocked, the share follows the area and takes what the locked 50 leave.
        var units = (await registry.LoadAsync(site.BuildingId)).Units;
        var secondUnit = units.Single(u => u.ID == second);
        // Position 3 leaves a gap at 2, and unlocking the share lets it follow area, taking the 50
        // the locked first unit leaves, so the total is 100 again.
        secondUnit.PositionFromLeft = 3; secondUnit.OwnershipShareLocked = false;
        await registry.UpdateUnitAsync(secondUnit);
        keys = (await AuditAsync(site)).Deficiencies.Select(d => d.Key).ToList();
        Assert.DoesNotContain("building_shares", keys);
        // The numbering deficiency is reported under the first unit's key.
        Assert.Contains($"unit_{first}_numbering", keys);

        // Owner shares within a unit must total 100 as well.
        var unit = (await registry.LoadAsync(site.BuildingId)).Units.Single(u => u.ID == first);
        // The first unit had no owner; 50 plus 49.9 gives 99.9, which raises owner_shares, and a
        // third owner with 0.1 brings it to exactly 100 and clears it.
        await registry.SavePartyAsync(site.BuildingId, Owner(first, "Марко", 50m));
        await registry.SavePartyAsync(site.BuildingId, Owner(first, "Ана", 49.9m));
        Assert.Contains($"unit_{first}_owner_shares", (await AuditAsync(site)).Deficiencies.Select(d => d.Key));
        await registry.SavePartyAsync(site.BuildingId, Owner(first, "Петар", 0.1m));
        Assert.DoesNotContain($"unit_{first}_owner_shares", (await AuditAsync(site)).Deficiencies.Select(d => d.Key));
    }

    [Fact]
    public void Unit_numbers_mixing_plain_and_lettered_labels_sort_the_same_from_any_starting_order()
    {
        // Each permutation of the same three labels must sort to 2, 10, 1a: plain numbers compare
        // by value, so 2 precedes 10, and the lettered 1a comes after both despite its leading 1.
        string[][] orders = [["2", "10", "1a"], ["10", "1a", "2"], ["1a", "2", "10"], ["1a", "10", "2"]];
        foreach (var order in orders)
            Assert.Equal(["2", "10", "1a"], order.OrderBy(number => number, BrileTra.Views.NaturalTextComparer.Instance));
    }
}
