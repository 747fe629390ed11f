// System.Drawing runs over libgdiplus here (System.Drawing.EnableUnixSupport).
#pragma warning disable CA1416
using System.Drawing;
using BrileTra.Infrastructure;
using BrileTra.Models;
using BrileTra.Services;
using Newtonsoft.Json.Linq;
using root;

namespace BrileTra.Tests;

/// <summary>
/// Billing, invoices, monthly operations and printing against the stand-in command server: one
/// test per job, then the rules they rest on. Printing goes to the CUPS "PDF" queue
/// (stubs/cups/setup.sh).
/// </summary>
public class BillingTests
{
    /// <summary>
    /// A building with one entrance and three special units (shares 30/30/40, areas 50/50/70),
    /// each with a resident, an owner who holds the invoices, and both fund accounts.
    /// </summary>
    private sealed record Building(User_Connection Company, RootGateway Gateway, int Id, int EntranceId, int[] Units, int[] Residents, int[] Owners);

    /// <summary>
    /// Each unit gets a resident, a primary owner linked back to that resident through
    /// legacy_resident_id, and an invoice holder with share 1/1, so each owner holds the whole
    /// invoice of its unit. The holder's valid_from in 2020 keeps it active for last month. With
    /// withAccounts false, the fund accounts are left out, which the readiness tests rely on.
    /// </summary>
    private static async Task<Building> BuildingAsync(bool withAccounts = true)
    {
        var (_, company) = await StandIn.SignedInWithCompanyAsync();
        var gateway = new RootGateway();
        async Task<int> Insert(string table, Dictionary<string, object?> values) => (await gateway.InsertAsync(company, table, values)).Last_Insert_ID!.Value;
        var building = await Insert("managed_objects", new() { ["name"] = "Бреза", ["address"] = "Партизанска", ["number"] = "12", ["city"] = "Скопје" });
        var entrance = await Insert("managed_object_entrances", new() { ["object_id"] = building, ["code"] = "А", ["name"] = "Влез А", ["status"] = "active" });
        // Shares add up to 100, so the ownership_share split of a 100 charge is 30/30/40 exactly.
        var shares = new[] { 30m, 30m, 40m };
        var areas = new[] { 50m, 50m, 70m };
        var units = new int[3]; var residents = new int[3]; var owners = new int[3];
        for (var i = 0; i < 3; i++)
        {
            units[i] = await Insert("managed_object_units", new() { ["object_id"] = building, ["entrance_id"] = entrance, ["unit_number"] = (i + 1).ToString(), ["legal_part_kind"] = "special", ["status"] = "active", ["ownership_share"] = shares[i], ["area_m2"] = areas[i] });
            residents[i] = await Insert("residents", new() { ["object_id"] = building, ["name"] = "Станар" + (i + 1), ["surname"] = "Тест", ["house_number"] = (i + 1).ToString(), ["m2"] = areas[i], ["m2_price"] = 0m });
            // The owner row is linked to the resident row of the same index, so units, residents
            // and owners share positions in the returned arrays.
            owners[i] = await Insert("managed_object_unit_parties", new() { ["unit_id"] = units[i], ["role"] = "owner", ["status"] = "active", ["is_primary"] = 1, ["name"] = "Сопственик" + (i + 1), ["surname"] = "Тест", ["legacy_resident_id"] = residents[i] });
            await Insert("managed_object_unit_invoice_holders", new() { ["object_id"] = building, ["entrance_id"] = entrance, ["unit_id"] = units[i], ["party_id"] = owners[i], ["status"] = "active", ["valid_from"] = new DateTime(2020, 1, 1), ["share_numerator"] = 1m, ["share_denominator"] = 1m });
        }
        // The two accounts, one per fund purpose with different numbers, are the bank accounts
        // requirement. Without them, issuing is refused with a message about accounts.
        if (withAccounts)
            foreach (var purpose in new[] { "regular_fund", "reserve_fund" })
                await Insert("managed_object_bank_accounts", new() { ["object_id"] = building, ["bank"] = "Банка", ["account"] = purpose == "regular_fund" ? "300000000000011" : "300000000000022", ["purpose"] = purpose, ["status"] = "ok" });
        return new Building(company, gateway, building, entrance, units, residents, owners);
    }

    /// <summary>
    /// Tests bill last month because generating the current month is refused, as the revision test
    /// checks. AddMonths(-1) on the first of January moves to December of the previous year.
    /// </summary>
    private static DateTime LastMonth => new DateTime(DateTime.Today.Year, DateTime.Today.Month, 1).AddMonths(-1);

    private static JObject Month(Building b, JObject? more = null)
    {
        // resident_id 0 and the entrance make the request cover the whole entrance. Merge
        // overwrites keys from more, so passing entrance_id 0 replaces the entrance.
        var data = new JObject { ["year"] = LastMonth.Year, ["month"] = LastMonth.Month, ["entrance_id"] = b.EntranceId, ["resident_id"] = 0 };
        if (more != null) data.Merge(more);
        return data;
    }

    /// <summary>An expense document as the billing view's expense dialog saves it.</summary>
    private static JObject Expense(Building b, string description, decimal amount, int itemId, int unitId = 0, bool oneOff = true) => new()
    {
        ["document_kind"] = "expense", ["status"] = "active", ["billing_one_off"] = oneOff, ["document_number"] = "Д-" + description.Length,
        ["document_date"] = LastMonth.AddDays(5), ["due_date"] = LastMonth.AddDays(20), ["currency"] = "MKD", ["description"] = description,
        ["items"] = new JArray(new JObject
        {
            ["name"] = description, ["quantity"] = 1, ["unit_price"] = amount, ["price_basis"] = "gross", ["tax_percent"] = 18m,
            ["allocations"] = new JArray(new JObject
            {
                ["period_from"] = LastMonth, ["period_to"] = LastMonth.AddMonths(1).AddDays(-1), ["amount"] = amount, ["entrance_id"] = b.EntranceId,
                ["standard_item_id"] = itemId, ["unit_id"] = unitId, ["allocation_method"] = "ownership_share", ["fund_kind"] = "regular"
            })
        })
    };

    /// <summary>
    /// Builds one full entrance month: ownership_share is saved as the entrance default, a 100
    /// standard item is mapped for the month, and two one-off expense documents are saved, 50 for
    /// the entrance and 20 for unit 1 only. Then it previews and issues, and returns the preview's
    /// invoices in unit order.
    /// </summary>
    private static async Task<JArray> IssueEntranceMonthAsync(Building b)
    {
        // Without this saved default the month would be split in equal parts, as the Equal_parts
        // test shows.
        await new EntranceAllocationDefaults().SaveAsync(b.Gateway, b.Company, b.Id, b.EntranceId, "ownership_share");
        var item = (await b.Gateway.InsertAsync(b.Company, "common_invoice_items", new Dictionary<string, object?> { ["name"] = "Чистење", ["price"] = 100m, ["tax"] = 0m })).Last_Insert_ID!.Value;
        // is_documented marks the one-off item whose amount comes from the expense documents, so
        // its price stays 0.
        var oneOff = (await b.Gateway.InsertAsync(b.Company, "common_invoice_items", new Dictionary<string, object?> { ["name"] = "Еднократни трошоци", ["price"] = 0m, ["tax"] = 0m, ["is_documented"] = 1 })).Last_Insert_ID!.Value;
        await b.Gateway.HousingAsync(b.Company, "billing_standard_map", b.Id, Month(b, new JObject { ["item_id"] = item, ["amount"] = 100m, ["tax"] = 0m }));
        await b.Gateway.HousingAsync(b.Company, "save_document", b.Id, new JObject { ["document"] = Expense(b, "Замена на сијалици", 50m, oneOff) });
        await b.Gateway.HousingAsync(b.Company, "save_document", b.Id, new JObject { ["document"] = Expense(b, "Клуч за влез", 20m, oneOff, b.Units[0]) });
        var preview = await b.Gateway.HousingAsync(b.Company, "billing_preview", b.Id, Month(b));
        // Issuing carries the preview's hash and a new request_id; three issued invoices means one
        // per unit.
        var issued = await b.Gateway.HousingAsync(b.Company, "billing_issue", b.Id, Month(b, new JObject { ["preview_hash"] = preview["preview_hash"], ["request_id"] = Guid.NewGuid().ToString() }));
        Assert.Equal(3, issued.Value<int>("issued_count"));
        return (JArray)preview["invoices"]!;
    }

    // ---- jobs ----------------------------------------------------------------------------------

    [Fact]
    public async Task An_entrance_month_is_drafted_with_standard_one_off_and_personal_items_by_share_and_issued()
    {
        var b = await BuildingAsync();
        var invoices = await IssueEntranceMonthAsync(b);

        // 100 by share 30/30/40, 50 the same way (whole, so no rounding), 20 on unit 1 only.
        Assert.Equal(new[] { 65m, 45m, 60m }, invoices.Select(x => x.Value<decimal>("total_amount")));
        // Rows are read back sorted by unit_id, so the stored totals compare position by position
        // with the preview. For unit 1: 100×30% = 30, plus 50×30% = 15, plus 20 = 65. Units 2 and
        // 3 get 45 and 60 the same way.
        var stored = await b.Gateway.ReadRowsAsync(b.Company, "outgoing_invoices", $"subject_id={b.Id} and status='issued'", "unit_id");
        Assert.Equal(new[] { 65m, 45m, 60m }, stored.Select(x => x.Value<decimal>("total_amount")));
    }

    [Fact]
    public async Task Equal_parts_split_the_entrance_month_per_unit()
    {
        var b = await BuildingAsync();
        var item = (await b.Gateway.InsertAsync(b.Company, "common_invoice_items", new Dictionary<string, object?> { ["name"] = "Чистење", ["price"] = 100m })).Last_Insert_ID!.Value;
        await b.Gateway.HousingAsync(b.Company, "billing_standard_map", b.Id, Month(b, new JObject { ["item_id"] = item, ["amount"] = 100m, ["tax"] = 0m }));

        var preview = await b.Gateway.HousingAsync(b.Company, "billing_preview", b.Id, Month(b));

        // No saved method means equal parts: 33.34/33.33/33.33, each rounded up to a whole denar.
        Assert.Equal(new[] { 34m, 34m, 34m }, preview["invoices"]!.Select(x => x.Value<decimal>("total_amount")));
    }

    [Fact]
    public async Task A_standard_item_document_is_mapped_for_the_month_and_its_total_is_charged()
    {
        var b = await BuildingAsync();
        // The documented item and its map carry 0, so the 90 charged can only come from the linked
        // document.
        var item = (await b.Gateway.InsertAsync(b.Company, "common_invoice_items", new Dictionary<string, object?> { ["name"] = "Струја", ["price"] = 0m, ["is_documented"] = 1 })).Last_Insert_ID!.Value;
        var map = await b.Gateway.HousingAsync(b.Company, "billing_standard_map", b.Id, Month(b, new JObject { ["item_id"] = item, ["amount"] = 0m, ["tax"] = 0m }));
        var document = await b.Gateway.HousingAsync(b.Company, "save_document", b.Id, new JObject { ["document"] = Expense(b, "Струја за скали", 90m, item, oneOff: false) });

        // expected_document_id is the link the caller believes is current, 0 because the map has
        // no document yet. The second call below still passes 0 after the link was set.
        await b.Gateway.HousingAsync(b.Company, "billing_standard_document", b.Id, Month(b, new JObject { ["map_id"] = map["map_id"], ["document_id"] = document["id"], ["expected_document_id"] = 0 }));
        var preview = await b.Gateway.HousingAsync(b.Company, "billing_preview", b.Id, Month(b));

        Assert.Equal(90m, preview["invoices"]!.Sum(x => x.Value<decimal>("total_amount")));
        // A link that changed in between is refused.
        await Assert.ThrowsAsync<InvalidOperationException>(() => b.Gateway.HousingAsync(b.Company, "billing_standard_document", b.Id,
            Month(b, new JObject { ["map_id"] = map["map_id"], ["document_id"] = 0, ["expected_document_id"] = 0 })));
    }

    [Fact]
    public async Task Issuing_is_refused_with_the_missing_requirements_each_leading_to_its_correction_screen()
    {
        var b = await BuildingAsync(withAccounts: false);
        var readiness = await b.Gateway.HousingAsync(b.Company, "readiness", b.Id);
        // Only checks that block billing and are not ready are kept; readiness may list other
        // checks too.
        var missing = readiness["checks"]!.OfType<JObject>().Where(c => c.Value<bool>("billing_requirement") && !c.Value<bool>("ready")).ToList();

        Assert.Contains(missing, c => c.Value<string>("code") == "bank_accounts");
        var localization = new LocalizationService();
        // A default LocalizationService gives Macedonian labels, and the bank accounts label
        // starts with its Macedonian title.
        Assert.StartsWith("Сметки на фондовите: ", HousingReadinessNavigation.Label(missing.First(c => c.Value<string>("code") == "bank_accounts"), localization));
        // The settings code opens the settings section, while bank_accounts opens nothing and
        // yields null.
        Assert.Equal("settings", (await HousingReadinessNavigation.OpenAsync("settings", b.Company, b.Gateway, localization))!.Section);
        Assert.Null(await HousingReadinessNavigation.OpenAsync("bank_accounts", b.Company, b.Gateway, localization));
        var preview = await b.Gateway.HousingAsync(b.Company, "billing_preview", b.Id, Month(b));
        var refused = await Assert.ThrowsAsync<InvalidOperationException>(() => b.Gateway.HousingAsync(b.Company, "billing_issue", b.Id,
            Month(b, new JObject { ["preview_hash"] = preview["preview_hash"], ["request_id"] = Guid.NewGuid().ToString() })));
        Assert.Contains("сметки", refused.Message);
        var residents = await ResidentsAsync(b);
        // The older GenerateInvoicesAsync path is refused as well when accounts are missing, with
        // its own message.
        var failure = await Assert.ThrowsAsync<InvalidOperationException>(() => b.Gateway.GenerateInvoicesAsync(b.Company,
            new Managed_Object { ID = b.Id, Name = "Бреза" }, residents, Array.Empty<HousingExpenseMap>(), LastMonth.Year, LastMonth.Month));
        Assert.Contains("сметка", failure.Message);
    }

    [Fact]
    public async Task Monthly_operations_preview_issue_cancel_and_print_statements()
    {
        var b = await BuildingAsync();
        // The settings add a recurring 300 manager charge split per_unit and a reserve rate of 1.
        // allow_incomplete lets them be saved although other settings are missing.
        await b.Gateway.HousingAsync(b.Company, "save_settings", b.Id, new JObject { ["settings"] = new JObject { ["issuer_name"] = "Управител ДОО", ["reserve_rate"] = 1m, ["recurring"] = new JArray(new JObject { ["name"] = "Управување", ["amount"] = 300m, ["fund_kind"] = "manager", ["allocation_method"] = "per_unit" }) }, ["allow_incomplete"] = true });
        // entrance_id 0 asks for the whole building rather than a single entrance.
        var data = Month(b, new JObject { ["entrance_id"] = 0 });
        var preview = await b.Gateway.HousingAsync(b.Company, "preview", b.Id, data);
        Assert.Equal(3, preview.Value<int>("new_count"));
        // The hash and request_id are added to the same object, so the repeated issue below sends
        // an identical request.
        data["preview_hash"] = preview["preview_hash"]; data["request_id"] = Guid.NewGuid().ToString();
        Assert.Equal(3, (await b.Gateway.HousingAsync(b.Company, "issue", b.Id, data)).Value<int>("issued_count"));
        // The same request again answers as before and issues nothing new.
        Assert.Equal(3, (await b.Gateway.HousingAsync(b.Company, "issue", b.Id, data)).Value<int>("issued_count"));

        var again = await b.Gateway.HousingAsync(b.Company, "preview", b.Id, Month(b, new JObject { ["entrance_id"] = 0 }));
        // A second preview reports, for each unit already issued, the uid of its existing invoice,
        // and that uid is what gets cancelled.
        var uid = again["invoices"]![0]!.Value<int>("existing_uid");
        var cancelled = await b.Gateway.HousingAsync(b.Company, "cancel", b.Id, Month(b, new JObject { ["entrance_id"] = 0, ["uid"] = uid, ["reason"] = "Погрешен удел", ["request_id"] = Guid.NewGuid().ToString() }));
        Assert.Equal(uid, cancelled.Value<int>("original_uid"));

        var statements = await b.Gateway.HousingAsync(b.Company, "statements", b.Id, Month(b, new JObject { ["entrance_id"] = 0 }));
        var list = statements["invoices"]!.OfType<JObject>().ToList();
        Assert.Equal(3, list.Count);
        Assert.Contains(list, x => x.Value<string>("status") == "cancelled");
        // Every item is expected to be split over all three units.
        Assert.All(list.SelectMany(x => x["items"]!), item => Assert.Equal(3, item.Value<int>("allocation_count")));
        var pdf = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N") + ".pdf");
        // The statements are printed to the PDF queue with the output file given explicitly. The
        // check reads the file's first four characters.
        HousingStatementPrintService.Print(list, PdfPrinter, 1, b.Company, new LocalizationService(), pdf);
        Assert.Equal("%PDF", File.ReadAllText(pdf)[..4]);
    }

    [Fact]
    public async Task Receipts_and_payouts_are_recorded_by_fund_and_reversed()
    {
        var b = await BuildingAsync();
        await IssueEntranceMonthAsync(b);
        // Unit 1's issued invoice totals 65, so the payment below pays it in full.
        var invoice = (await b.Gateway.ReadRowsAsync(b.Company, "outgoing_invoices", $"subject_id={b.Id} and status='issued'", "unit_id", "1")).Single();
        var payment = new JObject { ["date"] = DateTime.Today, ["amount"] = 65m, ["fund_kind"] = "regular", ["reference"] = "REF-" + Guid.NewGuid().ToString("N")[..8], ["statement_number"] = 7, ["invoice_uid"] = invoice["uid"], ["request_id"] = Guid.NewGuid().ToString() };
        await b.Gateway.HousingAsync(b.Company, "payment", b.Id, payment);
        // The payout leaves the regular fund with no invoice attached.
        await b.Gateway.HousingAsync(b.Company, "payout", b.Id, new JObject { ["date"] = DateTime.Today, ["amount"] = 10m, ["fund_kind"] = "regular", ["reference"] = "OUT-1", ["purpose"] = "Сијалици", ["request_id"] = Guid.NewGuid().ToString() });
        var ledger = await b.Gateway.HousingAsync(b.Company, "ledger", b.Id);
        Assert.Single(ledger["payments"]!);
        Assert.Single(ledger["payouts"]!);

        await b.Gateway.HousingAsync(b.Company, "reverse_payment", b.Id, new JObject { ["id"] = ledger["payments"]![0]!["id"], ["reason"] = "Погрешна уплата", ["date"] = DateTime.Today });
        await b.Gateway.HousingAsync(b.Company, "reverse_payout", b.Id, new JObject { ["id"] = ledger["payouts"]![0]!["id"], ["reason"] = "Погрешна исплата", ["date"] = DateTime.Today });
        ledger = await b.Gateway.HousingAsync(b.Company, "ledger", b.Id);
        // A reversal is expected to archive the original payment and payout rows rather than leave
        // them active.
        Assert.All(ledger["payments"]!.Concat(ledger["payouts"]!), row => Assert.True(row.Value<int>("archived") == 1));
    }

    [Fact]
    public async Task Settings_and_records_are_saved_with_versions()
    {
        var b = await BuildingAsync();
        // Settings saved with allow_incomplete come back with configuration status draft and a
        // version number. The workspace stores that same version inside body_json.
        var saved = await b.Gateway.HousingAsync(b.Company, "save_settings", b.Id, new JObject { ["settings"] = new JObject { ["issuer_name"] = "Управител ДОО", ["issuer_tax_number"] = "4030000000001" }, ["allow_incomplete"] = true });
        Assert.Equal("draft", saved.Value<string>("configuration_status"));
        var workspace = await b.Gateway.HousingAsync(b.Company, "workspace", b.Id);
        Assert.Equal(saved.Value<int>("version"), JObject.Parse(workspace["housing_settings"]![0]!.Value<string>("body_json")!).Value<int>("version"));

        var record = await b.Gateway.HousingAsync(b.Company, "save_record", b.Id, new JObject { ["record"] = new JObject { ["kind"] = "maintenance_plan", ["status"] = "draft", ["number"] = "П-1", ["title"] = "План 2025" } });
        // The object returned by the first save carries the record's id and version. Saving it
        // again keeps the id and raises the version by one.
        record["title"] = "План 2025–2026";
        var second = await b.Gateway.HousingAsync(b.Company, "save_record", b.Id, new JObject { ["record"] = record });
        Assert.Equal(record.Value<int>("id"), second.Value<int>("id"));
        Assert.Equal(record.Value<int>("version") + 1, second.Value<int>("version"));
    }

    [Fact]
    public async Task Reports_are_exported_with_obligations_that_agree_with_the_invoices()
    {
        var b = await BuildingAsync();
        await IssueEntranceMonthAsync(b);
        var report = await b.Gateway.HousingAsync(b.Company, "report", b.Id, new JObject { ["from"] = LastMonth, ["to"] = DateTime.Today });

        Assert.Equal(b.Id, report.Value<int>("object_id"));
        // Obligations agree with the issued invoices when their outstanding amounts sum to 65 + 45
        // + 60 = 170 and nothing has been paid.
        Assert.Equal(65m + 45m + 60m, report["obligations"]!.Sum(x => x.Value<decimal>("outstanding")));
    }

    [Fact]
    public async Task An_invoice_is_printed_and_saved_as_pdf_after_its_items_are_edited()
    {
        var b = await BuildingAsync();
        await IssueEntranceMonthAsync(b);
        var invoice = (await b.Gateway.ReadRowsAsync(b.Company, "outgoing_invoices", $"subject_id={b.Id} and status='issued'", "unit_id", "1")).Single();
        // Archived items are filtered out so the print session sees only the current lines. They
        // are read again after the update for the same reason.
        var items = await b.Gateway.ReadRowsAsync(b.Company, "outgoing_invoice_items", $"uid={invoice.Value<int>("uid")} and coalesce(archived,0)=0", "id");
        await b.Gateway.UpdateAsync(b.Company, "outgoing_invoice_items", items[0].Value<int>("id"), new Dictionary<string, object?> { ["name"] = "Чистење на скали", ["quantity"] = 1m });
        items = await b.Gateway.ReadRowsAsync(b.Company, "outgoing_invoice_items", $"uid={invoice.Value<int>("uid")} and coalesce(archived,0)=0", "id");

        var session = OutgoingInvoiceService.CreatePrintSession(invoice, items, b.Company, new Managed_Object { ID = b.Id, Name = "Бреза" }, null);
        var pdf = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N") + ".pdf");
        VelriMexPrintService.PrintInvoice(session, PdfPrinter, 1, true, 0, pdf);

        Assert.Equal("%PDF", File.ReadAllText(pdf)[..4]);
        // The edited name reaches the printed document as the item's Fiscal_Name.
        Assert.Contains(session.Document.Items, item => item.Fiscal_Name == "Чистење на скали");
    }

    // ---- rules ---------------------------------------------------------------------------------

    [Fact]
    public void Cents_are_split_by_largest_remainder_and_add_up_to_the_amount()
    {
        // With Entrance_ID 1, only the three units whose second value is 1 take part. 100 / 3
        // gives 33.33 each, which adds up to 99.99. Largest remainder puts the leftover cent on
        // the first unit, giving 33.34/33.33/33.33 and a sum of exactly 100.
        var units = new[] { new ExpenseAllocationUnit(1, 1, 50m, 1m), new ExpenseAllocationUnit(2, 1, 50m, 1m), new ExpenseAllocationUnit(3, 1, 50m, 1m), new ExpenseAllocationUnit(4, 2, 80m, 2m) };
        var map = new HousingExpenseMap(null!) { Name = "Чистење", Price = 100m, Allocation_Method = "ownership_share", Fund_Kind = "regular", Entrance_ID = 1 };

        var split = HousingExpenseAllocation.Calculate(map, units);

        Assert.Equal(new[] { 33.34m, 33.33m, 33.33m }, split.Values.Select(x => x.Amount));
        Assert.Equal(100m, split.Values.Sum(x => x.Amount));
        // With no entrance, all four units share 10 by their fourth values 1, 1, 1 and 2: 10 / 5 =
        // 2 per part, so unit 4 gets 4.
        map.Entrance_ID = null; map.Price = 10m;
        Assert.Equal(new[] { 2m, 2m, 2m, 4m }, HousingExpenseAllocation.Calculate(map, units).Values.Select(x => x.Amount));
    }

    [Fact]
    public void Allocation_refuses_equal_parts_without_agreement_and_units_without_a_basis()
    {
        // The first unit's fourth value is 0, which gives the ownership_share split no basis for
        // that unit.
        var units = new[] { new ExpenseAllocationUnit(1, 1, 50m, 0m), new ExpenseAllocationUnit(2, 1, 50m, 1m) };
        var map = new HousingExpenseMap(null!) { Name = "Лифт", Price = 10m, Allocation_Method = "per_unit", Fund_Kind = "regular" };

        // per_unit is refused without a Decision_Reference and reports the Agreement field.
        // ownership_share is refused over the zero-valued unit and reports UnitData.
        Assert.Equal(ExpenseAllocationField.Agreement, Assert.Throws<ExpenseAllocationException>(() => HousingExpenseAllocation.Calculate(map, units)).Field);
        map.Allocation_Method = "ownership_share";
        Assert.Equal(ExpenseAllocationField.UnitData, Assert.Throws<ExpenseAllocationException>(() => HousingExpenseAllocation.Calculate(map, units)).Field);
        map.Decision_Reference = "Одлука 3/2025"; map.Allocation_Method = "per_unit";
        // Once a decision is recorded, per_unit splits 10 into 5 and 5, no matter what each unit's
        // fourth value is.
        Assert.Equal(new[] { 5m, 5m }, HousingExpenseAllocation.Calculate(map, units).Values.Select(x => x.Amount));
    }

    [Fact]
    public async Task Invoice_identity_gets_a_revision_number_after_a_cancellation_and_the_current_month_is_refused()
    {
        var b = await BuildingAsync();
        var building = new Managed_Object { ID = b.Id, Name = "Бреза" };
        var residents = await ResidentsAsync(b);

        await b.Gateway.GenerateInvoicesAsync(b.Company, building, residents, Array.Empty<HousingExpenseMap>(), LastMonth.Year, LastMonth.Month);
        var first = (await b.Gateway.ReadRowsAsync(b.Company, "outgoing_invoices", $"subject_id={b.Id} and unit_id={b.Units[0]}")).Single();
        // The invoice identity combines the year, month, building and unit. A second generation of
        // the same month is refused.
        Assert.Equal($"housing-{LastMonth:yyyy}-{LastMonth:MM}-{b.Id}-{b.Units[0]}", first.Value<string>("ident"));
        await Assert.ThrowsAsync<InvalidOperationException>(() => b.Gateway.GenerateInvoicesAsync(b.Company, building, residents, Array.Empty<HousingExpenseMap>(), LastMonth.Year, LastMonth.Month));

        await b.Gateway.DeleteInvoiceAsync(b.Company, first.Value<int>("uid"), "Погрешен износ");
        // After the first invoice is deleted with a reason, generating again for that resident
        // alone issues a revision. Its ident ends in -r2, it points back through
        // correction_of_uid, and it gets a higher number.
        await b.Gateway.GenerateInvoicesAsync(b.Company, building, residents, Array.Empty<HousingExpenseMap>(), LastMonth.Year, LastMonth.Month, residents[0].ID);
        var revised = (await b.Gateway.ReadRowsAsync(b.Company, "outgoing_invoices", $"subject_id={b.Id} and unit_id={b.Units[0]} and status='issued'")).Single();
        Assert.EndsWith("-r2", revised.Value<string>("ident"));
        Assert.Equal(first.Value<int>("uid"), revised.Value<int>("correction_of_uid"));
        Assert.True(revised.Value<int>("number") > first.Value<int>("number"));

        // The current month is refused outright.
        await Assert.ThrowsAsync<InvalidOperationException>(() => b.Gateway.GenerateInvoicesAsync(b.Company, building, residents, Array.Empty<HousingExpenseMap>(), DateTime.Today.Year, DateTime.Today.Month));
    }

    [Fact]
    public void Expense_documents_count_for_the_months_their_service_period_covers()
    {
        // The service period runs from the 10th of month 2 to the 5th of month 3. It touches
        // months 2 and 3, but not month 4.
        var document = new JObject { ["id"] = 5, ["object_id"] = 1, ["document_kind"] = "expense", ["status"] = "active", ["standard_item_id"] = 9, ["currency"] = "MKD", ["total_amount"] = 120m, ["service_period_from"] = "2025-02-10", ["service_period_to"] = "2025-03-05" };
        var map = new HousingExpenseMap(null!) { Object_ID = 1, Item_ID = 9, Name = "Струја" };

        Assert.True(HousingExpenseDocuments.MatchesPeriod(document, 2025, 2));
        Assert.True(HousingExpenseDocuments.MatchesPeriod(document, 2025, 3));
        Assert.False(HousingExpenseDocuments.MatchesPeriod(document, 2025, 4));
        Assert.Single(HousingExpenseDocuments.Candidates(map, new[] { document }, 2025, 3));
        // Applying the document to a month its period does not cover throws. Applying it to month
        // 3 copies its id, 5, and its total, 120, onto the map.
        Assert.Throws<InvalidOperationException>(() => HousingExpenseDocuments.Apply(map, document, 2025, 4));
        HousingExpenseDocuments.Apply(map, document, 2025, 3);
        Assert.Equal((5, 120m), (map.ExpenseDocumentId!.Value, map.Price!.Value));
    }

    [Fact]
    public async Task Readiness_lists_each_missing_requirement_until_it_is_recorded()
    {
        var b = await BuildingAsync(withAccounts: false);
        int Missing(JObject r) => r.Value<int>("missing_count");
        var before = Missing(await b.Gateway.HousingAsync(b.Company, "readiness", b.Id));
        foreach (var purpose in new[] { "regular_fund", "reserve_fund" })
            await b.Gateway.InsertAsync(b.Company, "managed_object_bank_accounts", new Dictionary<string, object?> { ["object_id"] = b.Id, ["bank"] = "Банка", ["account"] = "3000", ["purpose"] = purpose, ["status"] = "ok" });

        // Both fund accounts together clear exactly one missing requirement, so the bank accounts
        // count as a single check.
        Assert.Equal(before - 1, Missing(await b.Gateway.HousingAsync(b.Company, "readiness", b.Id)));
        // The entrance's method is read from settings rows whose key0 matches SettingKey. With no
        // row, the method is per_unit.
        Assert.Equal("ownership_share", EntranceAllocationDefaults.Method(new[] { new JObject { ["key0"] = EntranceAllocationDefaults.SettingKey(b.Id, b.EntranceId), ["value"] = "ownership_share" } }, b.Id, b.EntranceId));
        Assert.Equal("per_unit", EntranceAllocationDefaults.Method(Array.Empty<JObject>(), b.Id, b.EntranceId));
    }

    [Fact]
    public async Task An_invoice_page_is_a4_and_renders_its_items()
    {
        var b = await BuildingAsync();
        await IssueEntranceMonthAsync(b);
        var invoice = (await b.Gateway.ReadRowsAsync(b.Company, "outgoing_invoices", $"subject_id={b.Id} and status='issued'", "unit_id", "1")).Single();
        var items = await b.Gateway.ReadRowsAsync(b.Company, "outgoing_invoice_items", $"uid={invoice.Value<int>("uid")}", "id");
        var session = OutgoingInvoiceService.CreatePrintSession(invoice, items, b.Company, null, null);

        // 827×1169 pixels is A4 at 100 dpi, since A4 is 8.27 by 11.69 inches.
        using var page = new Bitmap(827, 1169);
        using (var graphics = Graphics.FromImage(page))
        {
            graphics.Clear(Color.White);
            session.Renderer.RenderPage(graphics, 0, GraphicsUnit.Pixel);
        }

        Assert.Equal(1, session.Renderer.PageCount);
        var inked = 0;
        // Every 7th pixel is sampled in both directions, 119 × 167 = 19,873 samples in all. More
        // than 200 samples darker than half brightness count as a page with print on it.
        for (var y = 0; y < page.Height; y += 7) for (var x = 0; x < page.Width; x += 7) if (page.GetPixel(x, y).GetBrightness() < 0.5f) inked++;
        Assert.True(inked > 200, "the page has next to no print: " + inked);
    }

    /// <summary>
    /// VELRIMEX_PDF_PRINTER, when set and not empty, names the queue; otherwise the queue is "PDF".
    /// </summary>
    private static string PdfPrinter => Environment.GetEnvironmentVariable("VELRIMEX_PDF_PRINTER") is { Length: > 0 } name ? name : "PDF";

    /// <summary>
    /// Residents are sorted by id, so residents[0] is the one inserted for unit 1.
    /// </summary>
    private static async Task<IReadOnlyList<Resident>> ResidentsAsync(Building b)
        => await b.Gateway.ReadTableAsync<Resident>(b.Company, "residents", $"object_id={b.Id}", "id");
}
