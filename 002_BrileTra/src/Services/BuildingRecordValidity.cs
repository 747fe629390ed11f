/*
 * Status and date checks that decide whether building records count as current, submitted, backed
 * by evidence or technically verified. Dates are compared by calendar day only. Party and lease
 * checks share InPeriod, and Technical adds BuildingTechnicalValidation on the unit's parsed JSON.
 */
using System;
using System.Collections.Generic;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using BrileTra.Models;

namespace BrileTra.Services;

public static class BuildingRecordValidity
{
    public static bool Current(BuildingUnitPartyRecord party, DateTime date)
    {
        return !party.IsArchived && InPeriod(party.ValidFrom, party.ValidTo, date);
    }

    /// <summary>
    /// A lease with no start date is never current, even though InPeriod would accept an open
    /// start.
    /// </summary>
    public static bool Current(BuildingUnitLeaseRecord lease, DateTime date)
    {
        return !lease.IsArchived && lease.StartDate is not null &&
               InPeriod(lease.StartDate, lease.EndDate, date);
    }

    /// <summary>
    /// Both ends are inclusive and times are ignored, so a period ending on day X at 00:00 still
    /// covers X at 23:00.
    /// </summary>
    public static bool InPeriod(DateTime? from, DateTime? to, DateTime date)
    {
        return (from is null || from.Value.Date <= date.Date) &&
               (to is null || to.Value.Date >= date.Date);
    }

    /// <summary>
    /// &amp;&amp; binds tighter than ||, so "not_required" passes on its own, while "submitted"
    /// also needs a date not later than today and a non-blank reference.
    /// </summary>
    public static bool Submission(string status, DateTime? date, string? reference)
    {
        return status == "not_required" ||
               status == "submitted" &&
               date is not null && date.Value.Date <= DateTime.Today &&
               !string.IsNullOrWhiteSpace(reference);
    }

    /// <summary>
    /// A missing evidence date is accepted; a date later than the checked day is not.
    /// </summary>
    public static bool Evidence(BuildingUnitPartyRecord party, DateTime date)
    {
        return !string.IsNullOrWhiteSpace(party.EvidenceDocumentReference) &&
               (party.EvidenceDocumentDate is null ||
                party.EvidenceDocumentDate.Value.Date <= date.Date);
    }

    public static bool Technical(BuildingUnitRecord unit,
        IReadOnlyList<BuildingUnitRecord> elements)
    {
        // Any missing verification field, a non-compliant status, or a verification date in the
        // future fails before the JSON is parsed.
        if (unit.ComplianceStatus != "compliant" ||
            string.IsNullOrWhiteSpace(unit.VerificationSource) ||
            string.IsNullOrWhiteSpace(unit.VerifiedBy) ||
            unit.VerifiedTime is null || unit.VerifiedTime.Value.Date > DateTime.Today ||
            string.IsNullOrWhiteSpace(unit.TechnicalDetailsJson))
            return false;
        // Malformed JSON makes Parse throw a JsonException, which gives false; otherwise the
        // result must contain no entries.
        try
        {
            return BuildingTechnicalValidation.Validate(unit,
                JObject.Parse(unit.TechnicalDetailsJson), elements).Count == 0;
        }
        catch (JsonException) { return false; }
    }
}
