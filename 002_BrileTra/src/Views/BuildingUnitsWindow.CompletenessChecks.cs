/*
 * Checks how complete a building unit's records are for this window. Evaluate runs a series of
 * separate boolean tests over a unit's parties and leases, judged against today's date, and packs
 * them with a technical check into a UnitEvaluation. IsLawfulNumbering is one of those tests: an
 * accessory's number must match its special parent, and apartments and business units must fit the
 * numbering order of their entrance. Both methods read the window's _registry units, and the
 * numbering check also reads _floors, so these must be loaded before either is called.
 */
using System;
using System.Linq;
using BrileTra.Models;
using BrileTra.Services;
using Microsoft.UI;
using Microsoft.UI.Xaml;
using Microsoft.UI.Xaml.Controls;
using Microsoft.UI.Xaml.Media;
using Microsoft.UI.Xaml.Media.Imaging;

namespace BrileTra.Views;

public sealed partial class BuildingUnitsWindow : Window
{
    private UnitEvaluation Evaluate(BuildingUnitRecord unit)
    {
        // Owners are the parties with role "owner" that BuildingRecordValidity.Current treats as
        // valid today.
        var owners = unit.Parties.Where(party => BuildingRecordValidity.Current(party, DateTime.Today) && party.Role == "owner").ToList();
        var activeTenantIds = unit.Parties
            .Where(party => BuildingRecordValidity.Current(party, DateTime.Today) && party.Role == "tenant")
            .Select(party => party.ID)
            .ToHashSet();
        // An active contract is a non-archived lease held by a currently valid tenant. It needs a
        // contract number and a document reference, and its date range must cover today; an open
        // end date counts as ongoing.
        var activeContract = unit.Leases.FirstOrDefault(lease => !lease.IsArchived &&
                activeTenantIds.Contains(lease.TenantPartyID) &&
                !string.IsNullOrWhiteSpace(lease.ContractNumber) &&
                lease.StartDate.HasValue &&
                lease.StartDate.Value.Date <= DateTime.Today &&
                (!lease.EndDate.HasValue || lease.EndDate.Value.Date >= DateTime.Today) &&
                !string.IsNullOrWhiteSpace(lease.DocumentReference));
        // Common and special-common parts pass the ownership, share and invoicing tests without
        // any owner parties.
        var collectivePart = unit.LegalPartKind is "common" or "special_common";
        var ownershipComplete = collectivePart || owners.Count > 0;
        // Shares must all be set and sum to 100 within 0.01: 50 + 49.995 passes, while 50 + 49.9
        // fails.
        var singleOwner = collectivePart || (ownershipComplete
            && owners.All(owner => owner.SharePercent.HasValue)
            && Math.Abs(owners.Sum(owner => owner.SharePercent ?? 0m) - 100m) <= 0.01m);
        // Special parts need a positive area and ownership share; accessories need only a positive
        // area; every other kind passes.
        var geometryComplete = unit.LegalPartKind switch
        {
            "special" => unit.AreaM2 > 0 && unit.OwnershipShare > 0,
            "accessory" => unit.AreaM2 > 0,
            _ => true
        };
        // Title deed, cadastral municipality and parcel are required only for special parts or
        // common-land units.
        var legalDescriptionComplete =
            unit.LegalPartKind == "special" || unit.UnitType == "common_land"
            ? !string.IsNullOrWhiteSpace(unit.TitleDeedNumber) &&
              !string.IsNullOrWhiteSpace(unit.CadastralMunicipality) &&
              !string.IsNullOrWhiteSpace(unit.CadastralParcel)
            : true;
        // An active contract is demanded only when the unit is marked "rented".
        var usageComplete = unit.UsageStatus != "rented" || activeContract is not null;
        var invoiceHolder = unit.Parties.FirstOrDefault(party =>
            !party.IsArchived && party.IsInvoiceHolder &&
            party.Role is "owner" or "tenant");
        // A tenant invoice holder needs a non-archived lease covering today, but unlike
        // activeContract that lease needs no contract number or document.
        var invoicingComplete = collectivePart || (invoiceHolder is not null &&
            (invoiceHolder.Role != "tenant" || unit.Leases.Any(lease =>
                !lease.IsArchived && lease.TenantPartyID == invoiceHolder.ID &&
                lease.StartDate.HasValue && lease.StartDate.Value.Date <= DateTime.Today &&
                (!lease.EndDate.HasValue || lease.EndDate.Value.Date >= DateTime.Today))));
        var kindKnown = unit.LegalPartKind != "unclassified";
        var numbering = IsLawfulNumbering(unit);
        // All returns true when there are no matching parties, so a unit with none passes this
        // test.
        var partyEvidence = unit.Parties
            .Where(party => BuildingRecordValidity.Current(party, DateTime.Today) &&
                (party.Role == "owner" || party.Role == "authorized_representative"))
            .All(party => BuildingRecordValidity.Evidence(party, DateTime.Today));
        // Every currently valid party and lease must pass the submission check on its status, date
        // and reference.
        var submissions = unit.Parties
            .Where(party => BuildingRecordValidity.Current(party, DateTime.Today))
            .All(party => BuildingRecordValidity.Submission(
                party.MunicipalSubmissionStatus, party.MunicipalSubmissionDate, party.MunicipalSubmissionReference))
            && unit.Leases
                .Where(lease => BuildingRecordValidity.Current(lease, DateTime.Today))
                .All(lease => BuildingRecordValidity.Submission(
                    lease.MunicipalSubmissionStatus, lease.MunicipalSubmissionDate, lease.MunicipalSubmissionReference));
        // The technical check gets the whole registry unit list, so _registry must already be
        // loaded.
        return new UnitEvaluation(
            ownershipComplete,
            singleOwner,
            geometryComplete,
            legalDescriptionComplete,
            usageComplete,
            invoicingComplete,
            kindKnown,
            numbering,
            partyEvidence,
            submissions,
            BuildingRecordValidity.Technical(unit, _registry!.Units));
    }

    private bool IsLawfulNumbering(BuildingUnitRecord unit)
    {
        if (unit.LegalPartKind == "accessory")
        {
            // The parent must be a registry unit of kind "special"; without a parent ID or a
            // match, numbering fails.
            var parent = unit.ParentUnitID is null
                ? null
                : _registry!.Units.FirstOrDefault(candidate =>
                    candidate.ID == unit.ParentUnitID.Value && candidate.LegalPartKind == "special");
            return parent is not null && IsAccessoryNumber(parent.UnitNumber, unit.UnitNumber);
        }
        // Other kinds, and special parts that are neither apartments nor business units, only need
        // a non-blank number.
        if (unit.LegalPartKind != "special" || unit.UnitType is not ("apartment" or "business"))
            return !string.IsNullOrWhiteSpace(unit.UnitNumber);
        // NumberStyles.None accepts only digits, so "12" parses but " 12" or "-1" is rejected.
        if (unit.EntranceID is null || unit.FloorID is null || unit.PositionFromLeft is null
            || !int.TryParse(unit.UnitNumber, System.Globalization.NumberStyles.None,
                System.Globalization.CultureInfo.InvariantCulture, out _))
            return false;
        var floorNumbers = _floors.ToDictionary(floor => floor.ID, floor => floor.FloorNumber);
        // Peers are the non-archived special apartments and business units in the same entrance,
        // with a known floor of non-negative number and a position. They are sorted in reading
        // order: floor number, then position from left.
        var sameEntrance = _registry!.Units.Where(candidate =>
                !candidate.IsArchived && candidate.LegalPartKind == "special" &&
                candidate.UnitType is "apartment" or "business" &&
                candidate.EntranceID == unit.EntranceID &&
                candidate.FloorID is not null &&
                candidate.PositionFromLeft is not null &&
                floorNumbers.TryGetValue(candidate.FloorID.Value, out var number) && number >= 0)
            .OrderBy(candidate => floorNumbers[candidate.FloorID!.Value])
            .ThenBy(candidate => candidate.PositionFromLeft)
            .ToList();
        // One peer with a non-digit number fails the whole entrance.
        if (sameEntrance.Count == 0 || sameEntrance.Any(candidate => !int.TryParse(
            candidate.UnitNumber, System.Globalization.NumberStyles.None,
            System.Globalization.CultureInfo.InvariantCulture, out _)))
            return false;
        foreach (var floorGroup in sameEntrance.GroupBy(candidate => candidate.FloorID))
        {
            var positions = floorGroup.Select(candidate => candidate.PositionFromLeft!.Value).OrderBy(value => value).ToArray();
            // On each floor, positions must be exactly 1 to n: 1,2,3 passes, while 1,3 or 1,1
            // fails.
            if (!positions.SequenceEqual(Enumerable.Range(1, positions.Length)))
                return false;
        }
        var values = sameEntrance
            .Select(candidate => int.Parse(candidate.UnitNumber, System.Globalization.CultureInfo.InvariantCulture))
            .ToArray();
        // Numbers must strictly rise in reading order. With floor 0 holding 1,2 and floor 1
        // holding 3,4 it passes; swapping 3 and 4 fails.
        for (var index = 1; index < values.Length; index++)
        {
            if (values[index] <= values[index - 1])
                return false;
        }
        // The unit itself must be among the peers, so an archived unit or one on a negative floor
        // fails here.
        return sameEntrance.Any(candidate => candidate.ID == unit.ID);
    }
    private async void EditUnitButton_Click(object sender, RoutedEventArgs e) => await EditSelectedUnitAsync();
}
