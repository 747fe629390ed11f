/*
 * Runs the assistant and the update check end to end. CompanyWithAnInvoiceAsync seeds a company
 * with one building, entrance, unit and issued invoice through RootGateway inserts. AskAsync then
 * sends a question, together with the executor's context, to RootyChatService and runs the tool
 * arguments it gets back through the same RootyOperationExecutor. The invoice tests cover a read
 * operation and its audit line, a hand-built monthly_unpaid call, a prepare/commit/reconcile
 * payment, and a commit refused after the invoice changed. The update tests read the manifest
 * named by VELRIMEX_UPDATE_MANIFEST; one of them points that variable at temporary files for a
 * while and then restores it.
 */
using BrileTra.Infrastructure;
using BrileTra.Services;
using Newtonsoft.Json.Linq;
using root;
using TranslateX;

namespace BrileTra.Tests;

/// <summary>
/// The assistant (RootyChatService asking the stand-in backend, RootyOperationExecutor running the
/// tool it asks for against the stand-in command server) and the update check against the stand-in
/// manifest server (ROOTY_ENDPOINT and VELRIMEX_UPDATE_MANIFEST from stubs/OutsideServices/start.sh).
/// </summary>
public class AssistantTests
{
    /// <summary>
    /// A company with one building (one entrance, one unit) and one issued invoice of 1200 MKD to
    /// that unit, dated this month.
    /// </summary>
    private static async Task<(User_Connection Company, int Building, int InvoiceNumber)> CompanyWithAnInvoiceAsync()
    {
        var (_, company) = await StandIn.SignedInWithCompanyAsync();
        var gateway = new RootGateway();
        // Each insert returns the new row's id through Last_Insert_ID, and the ids chain the rows
        // together: the building to its entrance, both to the unit, and all of them to the
        // invoice.
        async Task<int> Insert(string table, Dictionary<string, object?> values) => (await gateway.InsertAsync(company, table, values)).Last_Insert_ID!.Value;
        // The building name Бреза is the one the first test's question asks about.
        var building = await Insert("managed_objects", new() { ["name"] = "Бреза", ["address"] = "Партизанска", ["number"] = "1", ["city"] = "Скопје", ["status"] = "active" });
        var entrance = await Insert("managed_object_entrances", new() { ["object_id"] = building, ["code"] = "A", ["status"] = "active" });
        var unit = await Insert("managed_object_units", new() { ["object_id"] = building, ["entrance_id"] = entrance, ["unit_number"] = "5", ["unit_type"] = "apartment", ["legal_part_kind"] = "special", ["status"] = "active" });
        // The invoice is dated the first of the current month. That puts it in the yyyy-MM period
        // the monthly_unpaid test requests, and period_to, one day before the next month's first,
        // is the month's last day.
        var month = new DateTime(DateTime.Today.Year, DateTime.Today.Month, 1);
        // The uid is drawn at random rather than returned by the insert, and it is what ties the
        // item row to the invoice header.
        var uid = Random.Shared.Next(100000, 900000);
        // The number 41 is returned as InvoiceNumber and is quoted in the prepare_payment and
        // prepare_cancel questions, so both must stay equal.
        await Insert("outgoing_invoices", new()
        {
            ["uid"] = uid, ["number"] = 41, ["date"] = month, ["expire_date"] = month.AddDays(14), ["subject_id"] = building, ["unit_id"] = unit,
            ["period_from"] = month, ["period_to"] = month.AddMonths(1).AddDays(-1), ["status"] = "issued", ["total_amount"] = 1200m,
            ["recipient_name"] = "Марко Марковски", ["debtor_name"] = "Марко Марковски"
        });
        // One item of quantity 1 at 1200 matches the header's total_amount of 1200, so the debtors
        // row expects Charged 1200.
        await Insert("outgoing_invoice_items", new() { ["uid"] = uid, ["name"] = "Одржување", ["quantity"] = 1m, ["price_out"] = 1200m, ["fund_kind"] = "regular", ["subject_id"] = building });
        return (company, building, 41);
    }

    private static async Task<RootyResult> AskAsync(RootyOperationExecutor executor, User_Connection company, string question)
    {
        // The context is fetched fresh before every question and sent with it. A reply without
        // Arguments, meaning no tool call, fails here before anything is executed.
        var context = await executor.ContextAsync(CancellationToken.None);
        var reply = await new RootyChatService(company.User).AskAsync([new RootyMessage("user", question)], "en", context, CancellationToken.None);
        Assert.NotNull(reply.Arguments);
        return await executor.ExecuteAsync(reply.Arguments, CancellationToken.None);
    }

    /// <summary>
    /// English output is set because the tests look for English summary text such as "Active units
    /// without an invoice for the month".
    /// </summary>
    private static LocalizationService English()
    {
        var localization = new LocalizationService();
        localization.SetLanguage(LanguageX.EN);
        return localization;
    }

    [Fact]
    public async Task A_question_runs_the_tool_it_names_and_shows_the_company_figures()
    {
        var (company, building, _) = await CompanyWithAnInvoiceAsync();
        // The audit log is one JSON-lines file per month under LocalApplicationData. Counting its
        // lines before the question lets the later check look only at lines this run appended.
        var audit = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "VelriMex 2", "Rooty", "Audit", $"{DateTime.Today:yyyy-MM}.jsonl");
        var before = File.Exists(audit) ? File.ReadAllLines(audit).Length : 0;
        var executor = new RootyOperationExecutor(company, English());

        var result = await AskAsync(executor, company, "Who are the debtors in Бреза?");

        Assert.Equal("debtors", result.Query.Value<string>("operation"));
        var row = Assert.Single(result.Rows);
        // The unit has no payments yet, so Outstanding is 1200 charged minus 0 received.
        Assert.Equal((building, 1200m, 0m, 1200m), (row.BuildingId, row.Charged, row.Received, row.Outstanding));
        Assert.Equal("5", row.Unit);
        Assert.Contains(company.Short_Name, result.Summary);
        Assert.Contains(File.ReadAllLines(audit).Skip(before), line => JObject.Parse(line).Value<string>("Operation") == "debtors");

        // Without an operation in the question the answer comes from the guide that was sent.
        var answer = await new RootyChatService(company.User).AskAsync([new RootyMessage("user", "Како се менува јазикот?")], "mk", await executor.ContextAsync(CancellationToken.None), CancellationToken.None);
        // No Arguments means no tool ran; the answer is text, in Macedonian because "mk" was sent.
        Assert.Null(answer.Arguments);
        Assert.Contains("насловната лента", answer.Answer);
    }

    [Fact]
    public async Task Monthly_unpaid_with_overdue_only_still_counts_a_unit_whose_invoice_is_not_yet_due_as_invoiced()
    {
        var (company, building, _) = await CompanyWithAnInvoiceAsync();
        var gateway = new RootGateway();
        var invoice = (await gateway.ReadRowsAsync(company, "outgoing_invoices", $"subject_id={building}")).Single();
        // Moving expire_date 30 days ahead makes the invoice not yet due, so overdue_only returns
        // no rows while the summary still counts the unit as invoiced.
        await gateway.UpdateAsync(company, "outgoing_invoices", invoice.Value<int>("id"), new Dictionary<string, object?> { ["expire_date"] = DateTime.Today.AddDays(30) });
        var executor = new RootyOperationExecutor(company, English());
        // The call order matches AskAsync: the context is loaded first, then ExecuteAsync is
        // called.
        await executor.ContextAsync(CancellationToken.None);

        // The period is today's yyyy-MM, the month the seeded invoice was dated in.
        var result = await executor.ExecuteAsync(new JObject { ["operation"] = "monthly_unpaid", ["building_id"] = building, ["period"] = $"{DateTime.Today:yyyy-MM}", ["overdue_only"] = true }, CancellationToken.None);

        Assert.Empty(result.Rows);
        Assert.Contains("Active units without an invoice for the month: 0", result.Summary);
    }

    [Fact]
    public async Task A_payment_prepared_by_the_assistant_is_committed_after_confirmation_and_reconciled()
    {
        var (company, building, number) = await CompanyWithAnInvoiceAsync();
        var executor = new RootyOperationExecutor(company, English());

        // A new Guid in the reference keeps each run's payment reference distinct.
        var preview = await AskAsync(executor, company, $"prepare_payment building {building} invoice {number} amount 500 date {DateTime.Today:yyyy-MM-dd} statement 7 reference R-{Guid.NewGuid():N} regular");
        var pending = Assert.IsType<RootyPending>(preview.Pending);
        Assert.Equal("payment", pending.Action);
        // The preview only prepares the payment; no payment row may exist until CommitAsync.
        Assert.Empty((await new RootGateway().ReadRowsAsync(company, "managed_object_payments", $"object_id={building}")));

        await executor.CommitAsync(pending, CancellationToken.None);
        // After commit and reconcile the pending payment is Completed, and committing the same
        // pending object again throws.
        await executor.ReconcileAsync(pending, CancellationToken.None);

        Assert.True(pending.Completed);
        await Assert.ThrowsAsync<InvalidOperationException>(() => executor.CommitAsync(pending, CancellationToken.None));
        var debt = Assert.Single((await AskAsync(executor, company, $"debtors building {building}")).Rows);
        // After the payment, 1200 charged minus 500 received leaves 700 outstanding.
        Assert.Equal((500m, 700m), (debt.Received, debt.Outstanding));
    }

    [Fact]
    public async Task A_prepared_operation_is_refused_when_the_invoice_changed_after_the_preview()
    {
        var (company, building, number) = await CompanyWithAnInvoiceAsync();
        var executor = new RootyOperationExecutor(company, English());
        var cancel = (await AskAsync(executor, company, $"prepare_cancel building {building} invoice {number} reason: issued twice by mistake")).Pending!;
        // The invoice uid is read from the pending payload so the competing payment targets the
        // same invoice.
        var uid = RootyFinance.Id(cancel.Payload, "invoice_uid");

        // A payment of 100 recorded after the preview changes the invoice, and this is what makes
        // the later commit stale.
        await new RootGateway().HousingAsync(company, "payment", building, new JObject { ["invoice_uid"] = uid, ["date"] = DateTime.Today, ["amount"] = 100m, ["reference"] = "R-" + Guid.NewGuid().ToString("N"), ["fund_kind"] = "regular" });

        var refused = await Assert.ThrowsAsync<InvalidOperationException>(() => executor.CommitAsync(cancel, CancellationToken.None));
        Assert.Contains("fresh preview", refused.Message);
        Assert.False(cancel.Sent);
        // The refused cancel was never sent, so the invoice keeps the status issued.
        Assert.Equal("issued", (await new RootGateway().ReadRowsAsync(company, "outgoing_invoices", $"uid={uid}")).Single().Value<string>("status"));
    }

    [Fact]
    public async Task The_update_check_offers_a_newer_version_from_the_manifest()
    {
        var result = await new UpdateCheckService().CheckAsync();

        Assert.True(result.Success, result.Message);
        Assert.True(result.IsUpdateAvailable);
        // The manifest served by default is expected to carry version 2.1.0, newer than the
        // running version.
        Assert.Equal("2.1.0", result.Manifest!.Version);
    }

    [Fact]
    public async Task The_update_check_offers_nothing_for_the_same_version_and_refuses_another_apps_manifest()
    {
        // When VELRIMEX_UPDATE_DIR is unset, the folder falls back to the one the manifest server
        // is expected to serve from.
        var folder = Environment.GetEnvironmentVariable("VELRIMEX_UPDATE_DIR") ?? "/tmp/outside-stub/updates";
        var served = Environment.GetEnvironmentVariable("VELRIMEX_UPDATE_MANIFEST")!;
        // Writes a throwaway manifest with the given appId and version into the served folder and
        // swaps the variable to point at it. It keeps everything up to and including the last '/'
        // and puts the new file name after it. The finally block restores the variable and deletes
        // the file even when the check throws.
        async Task<UpdateCheckResult> CheckAsync(string appId, string version)
        {
            var name = $"test-{Guid.NewGuid():N}.json";
            await File.WriteAllTextAsync(Path.Combine(folder, name), new JObject { ["appId"] = appId, ["version"] = version }.ToString());
            Environment.SetEnvironmentVariable("VELRIMEX_UPDATE_MANIFEST", served[..(served.LastIndexOf('/') + 1)] + name);
            try { return await new UpdateCheckService().CheckAsync(); }
            finally
            {
                Environment.SetEnvironmentVariable("VELRIMEX_UPDATE_MANIFEST", served);
                File.Delete(Path.Combine(folder, name));
            }
        }

        // A manifest carrying the current version succeeds but offers no update.
        var same = await CheckAsync("velrimex-2", UpdateCheckService.GetCurrentVersion());
        Assert.True(same.Success, same.Message);
        Assert.False(same.IsUpdateAvailable);
        // A manifest for another appId fails the check even though its version, 99.0.0, is higher.
        Assert.False((await CheckAsync("magmat-b", "99.0.0")).Success);
    }
}
