/*
 * Defines the shapes a query result travels in: invoice rows, receipts and titled links collect in
 * a RootyResult alongside a JSON query and an optional pending action.
 */
using System;
using System.Collections.Generic;
using Newtonsoft.Json.Linq;

namespace BrileTra.Services;

/// <summary>
/// Each row carries ids, display text and the money figures for one invoice period.
/// </summary>
internal sealed record RootyRow(
    int BuildingId,
    int UnitId,
    int InvoiceUid,
    string Building,
    string Unit,
    string Person,
    string Identity,
    int Number,
    DateTime Period,
    decimal Charged,
    decimal Received,
    decimal Outstanding,
    decimal ReserveOutstanding,
    bool Overdue);

/// <summary>
/// UnitId and InvoiceUid are zero when a caller omits them.
/// </summary>
internal sealed record RootyLink(
    string Section,
    int BuildingId,
    int UnitId = 0,
    int InvoiceUid = 0);

internal sealed record RootyReceipt(
    int BuildingId,
    int InvoiceUid,
    DateTime Date,
    decimal Amount,
    string Reference);

internal sealed class RootyResult
{
    public string Summary { get; set; } = "";

    /// <summary>
    /// These lists start empty and are get-only, so callers add items rather than replace the list.
    /// </summary>
    public List<RootyRow> Rows { get; } = [];
    public List<RootyReceipt> Receipts { get; } = [];
    public string LegalBasis { get; set; } = "";
    public List<(string Title, RootyLink Link)> Links { get; } = [];
    public JObject Query { get; set; } = new();
    /// <summary>
    /// Null when no action is pending.
    /// </summary>
    public RootyPending? Pending { get; set; }
}

internal sealed class RootyPending(
    string action,
    int buildingId,
    JObject payload,
    string fingerprint,
    string description)
{
    public string Action { get; } = action;
    public int BuildingId { get; } = buildingId;
    public JObject Payload { get; } = payload;
    public string Fingerprint { get; } = fingerprint;
    public string Description { get; } = description;
    /// <summary>
    /// Sent and Completed are the only members that can change after construction.
    /// </summary>
    public bool Sent { get; set; }
    public bool Completed { get; set; }
}
