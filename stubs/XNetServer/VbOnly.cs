// Stand-in for the remote XNet command server: operation types only the VB library sends
// (Get_Uncensused_Quantities, Client_Subjects_Read), over the company database.
using root;

namespace XNetServer;

public static class VbOnly
{
    /// <summary>
    /// Article movements since the date, one row per article, fiscal flag and kind: what came in
    /// on material documents (incoming) and what was invoiced out (sale).
    /// </summary>
    public static Data_Out UncensusedQuantities(RootContext ctx, Data_In dataIn)
    {
        var request = dataIn.Uncensused_Quantities ?? throw new CommandFailure("Недостига Uncensused_Quantities.");
        using var db = ctx.OpenCompany(request.Database);
        var from = request.From_Date?.Date;
        var rows = Db.Query(db, @"SELECT i.article_id AS article, 1 AS fiscal, 'incoming' AS kind, SUM(i.quantity) AS quantity
                FROM managed_object_incoming_document_items i JOIN managed_object_incoming_documents d ON d.id = i.document_id
                WHERE COALESCE(i.archived,0) = 0 AND d.status = 'active' AND i.article_id > 0 AND (@from IS NULL OR d.document_date >= @from)
                GROUP BY i.article_id
            UNION ALL
            SELECT it.article_id, 1, 'sale', SUM(it.quantity)
                FROM outgoing_invoice_items it JOIN outgoing_invoices o ON o.uid = it.uid
                WHERE COALESCE(it.archived,0) = 0 AND o.status = 'issued' AND it.article_id > 0 AND (@from IS NULL OR it.date >= @from)
                GROUP BY it.article_id", new { from });
        var result = RootData.Ok();
        result.Uncensused_Quantities_Result = rows.Select(row => new Uncensused_Quantities_Out
        {
            I = row.Value<int>("article"), F = row.Value<int>("fiscal") != 0, T = row.Value<string>("kind"), Q = row.Value<decimal>("quantity")
        }).ToList();
        return result;
    }

    /// <summary>The subjects (buildings, sites …) of a client, or the one asked for by id.</summary>
    public static Data_Out ClientSubjects(RootContext ctx, Data_In dataIn)
    {
        var request = dataIn.Client_Subject_Data ?? throw new CommandFailure("Недостига Client_Subject_Data.");
        using var db = ctx.OpenCompany(request.Database);
        var rows = Db.Query(db, @"SELECT id, display_name FROM client_subjects
            WHERE (@client IS NULL OR client_id = @client) AND (@subject <= 0 OR id = @subject) AND (@active = 0 OR active = 1)
            ORDER BY display_name, id LIMIT @limit", new
        {
            client = request.Client_ID, subject = request.Subject_ID, active = request.Active_Only ? 1 : 0,
            limit = request.Limit <= 0 ? 1000 : request.Limit
        });
        var result = RootData.Ok();
        result.Client_Subject_Result = new Client_Subject_Data_Out
        {
            Display_Name = rows.FirstOrDefault()?.Value<string>("display_name"),
            Subjects = rows.Select(row => new Client_Subject_Out { Id = row.Value<int>("id"), Display_Name = row.Value<string>("display_name") }).ToList()
        };
        return result;
    }
}
