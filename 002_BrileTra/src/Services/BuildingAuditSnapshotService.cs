/*
 * Validates one JSON snapshot of building data and indexes each table's rows by building id, so
 * that callers can fetch rows per building and build a unit registry with its parties, leases,
 * invoice holders, technical details and beneficiaries attached. All indexing happens in the
 * constructor; after that the snapshot is only read. A separate record turns a deficiency key
 * string into the section, field and ids that a correction should target, either by parsing
 * prefixed keys or through a fixed table of known keys, and it throws for any key it cannot place.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using BrileTra.Models;
using Newtonsoft.Json.Linq;

namespace BrileTra.Services
{
    internal sealed class BuildingAuditSnapshot
    {
        /// <summary>
        /// Order matters: the first entry supplies the building list, and the constructor indexes
        /// only the tables after it, so moving it would break both Buildings and Rows.
        /// </summary>
        internal static readonly string[] Tables =
        [
            "managed_objects", "managed_object_entrances", "managed_object_floors", "managed_object_units",
            "managed_object_unit_parties", "managed_object_unit_leases", "managed_object_unit_invoice_holders",
            "managed_object_unit_details", "managed_object_unit_beneficiaries", "managed_object_governance",
            "managed_object_bank_accounts", "housing_records", "housing_settings", "housing_cost_lines",
            "managed_object_incoming_documents", "managed_object_fund_payouts"
        ];
        internal BuildingAuditSnapshot(JObject data, string database)
        {
            // The snapshot is rejected unless complete is true, snapshot_version is 1, the
            // database name matches case-insensitively, and every listed table is a JSON array; a
            // missing or null table fails the array check.
            if (data.Value<bool?>("complete") != true || data.Value<int?>("snapshot_version") != 1 ||
                !string.Equals(data.Value<string>("database"), database, StringComparison.OrdinalIgnoreCase) ||
                Tables.Any(table => data[table] is not JArray))
                throw new InvalidOperationException("Нецелосна снимка за анализата на зградите.");
            // The time part is dropped, so later date comparisons work on whole days.
            AsOf = data.Value<DateTime?>("as_of_date")?.Date ?? throw new InvalidOperationException("Недостига датумот на анализата.");
            CapturedAtUtc = data.Value<DateTime?>("captured_at_utc") ?? throw new InvalidOperationException("Недостига времето на читањето.");
            Buildings = [.. ((JArray)data["managed_objects"]!).OfType<JObject>()];
            // Maps unit id to building id so that unit-scoped tables can be grouped by building;
            // duplicate unit ids make ToDictionary throw, and a row without id is keyed as 0.
            Dictionary<int, int> units = ((JArray)data["managed_object_units"]!).OfType<JObject>()
                .ToDictionary(x => Int(x, "id"), x => Int(x, "object_id"));
            foreach (string table in Tables.Skip(1))
            {
                // These three tables are grouped through their unit's building. Beneficiaries use
                // the common-part unit, and a unit missing from the map falls under building 0.
                bool indirect = table is "managed_object_unit_parties" or "managed_object_unit_leases" or "managed_object_unit_beneficiaries";
                // A lookup returns an empty sequence for an absent key, so asking for an unknown
                // building gives no rows instead of an error.
                _byBuilding[table] = ((JArray)data[table]!).OfType<JObject>()
                    .ToLookup(x => indirect ? units.GetValueOrDefault(Int(x, table == "managed_object_unit_beneficiaries" ? "common_part_unit_id" : "unit_id")) : Int(x, "object_id"));
            }
        }
        internal IReadOnlyList<JObject> Buildings { get; }
        internal DateTime AsOf { get; }
        internal DateTime CapturedAtUtc { get; }
        /// <summary>
        /// The table must be one of Tables other than managed_objects, or the dictionary access
        /// throws KeyNotFoundException.
        /// </summary>
        internal IEnumerable<JObject> Rows(string table, int building) => _byBuilding[table][building];
        internal List<BuildingUnitRecord> Registry(int building)
        {
            // Only active units are kept, and byId throws if two active units share an ID.
            List<BuildingUnitRecord> units = [.. Rows("managed_object_units", building).Where(Active).Select(BuildingUnitRegistryService.MapUnit)];
            Dictionary<int, BuildingUnitRecord> byId = units.ToDictionary(x => x.ID);
            // Rows for units that are inactive or outside this building are silently skipped;
            // party, lease and invoice-holder rows are not themselves filtered by Active.
            foreach (JObject row in Rows("managed_object_unit_parties", building)) if (byId.TryGetValue(Int(row, "unit_id"), out BuildingUnitRecord? unit)) unit.Parties.Add(BuildingUnitRegistryService.MapParty(row));
            foreach (JObject row in Rows("managed_object_unit_leases", building)) if (byId.TryGetValue(Int(row, "unit_id"), out BuildingUnitRecord? unit)) unit.Leases.Add(BuildingUnitRegistryService.MapLease(row));
            foreach (JObject row in Rows("managed_object_unit_invoice_holders", building)) if (byId.TryGetValue(Int(row, "unit_id"), out BuildingUnitRecord? unit)) unit.InvoiceHolders.Add(BuildingUnitRegistryService.MapInvoiceHolder(row));
            // When a unit has several active detail rows, the one with the highest id wins; for
            // example, ids 3 and 7 keep the details_json of 7.
            foreach (IGrouping<int, JObject> details in Rows("managed_object_unit_details", building).Where(Active).GroupBy(x => Int(x, "unit_id")))
                if (byId.TryGetValue(details.Key, out BuildingUnitRecord? unit)) unit.TechnicalDetailsJson = Text(details.OrderByDescending(x => Int(x, "id")).First(), "details_json");
            // Each active beneficiary row adds its beneficiary unit to the common-part unit it
            // points at.
            foreach (JObject row in Rows("managed_object_unit_beneficiaries", building).Where(Active))
                if (byId.TryGetValue(Int(row, "common_part_unit_id"), out BuildingUnitRecord? unit)) unit.BeneficiaryUnitIDs.Add(Int(row, "beneficiary_unit_id"));
            return units;
        }
        /// <summary>
        /// A row is active when its trimmed status is neither exactly "archived" nor "cancelled"
        /// (case-sensitive) and its archived flag is missing or 0.
        /// </summary>
        internal static bool Active(JObject row) => Text(row, "status") is not ("archived" or "cancelled") && row.Value<int?>("archived").GetValueOrDefault() == 0;
        /// <summary>
        /// A null row or a missing key gives "", 0, 0m or null respectively, so callers never need
        /// null checks; Date also strips the time.
        /// </summary>
        internal static string Text(JToken? row, string key) => row?.Value<string>(key)?.Trim() ?? "";
        internal static int Int(JToken? row, string key) => row?.Value<int?>(key) ?? 0;
        internal static decimal Num(JToken? row, string key) => row?.Value<decimal?>(key) ?? 0m;
        internal static DateTime? Date(JToken? row, string key) => row?.Value<DateTime?>(key)?.Date;
        private readonly Dictionary<string, ILookup<int, JObject>> _byBuilding = [];
    }
    internal sealed record BuildingCorrectionTarget(string Section, string Field = "", int UnitId = 0, int RecordId = 0, string Kind = "")
    {
        // Бројот во проблемот е секогаш идентификатор, никогаш индекс во резултат.
        internal static BuildingCorrectionTarget From(BuildingDeficiency issue)
        {
            // Keys are underscore-separated, and numeric segments are record ids.
            var key = issue.Key; var parts = key.Split('_');
            // Example: "unit_12_party_5_name" gives the suffix "party_5_name", which the regex
            // turns into ("party", "name", 12, 5).
            if (parts[0] == "unit" && parts.Length > 2 && int.TryParse(parts[1], out int unitId))
            {
                string suffix = string.Join('_', parts.Skip(2));
                var party = System.Text.RegularExpressions.Regex.Match(suffix, "^party_(\\d+)_?(name|evidence|submission)$");
                // A "submission" issue is redirected to the party's municipality field.
                if (party.Success) return new("party", party.Groups[2].Value == "submission" ? "municipality" : party.Groups[2].Value, unitId, int.Parse(party.Groups[1].Value));
                if (suffix == "technical_details") return new("technical", UnitId: unitId);
                // The slice [10..] removes "technical_", so "unit_4_technical_area" targets field
                // "area".
                if (suffix.StartsWith("technical_")) return new("technical", suffix[10..], unitId);
                // Reached only when the regex failed, for example "unit_3_party_7_other"; any
                // unknown fourth segment falls back to "name".
                if (parts[2] == "party" && parts.Length >= 5 && int.TryParse(parts[3], out int partyIdIndexed))
                    return new("party", parts[4] switch { "name" => "name", "evidence" => "evidence", "submission" => "municipality", _ => "name" }, unitId, partyIdIndexed);
                // The last segment is the lease id: "unit_4_lease_reference_9" gives ("lease",
                // "reference", 4, 9).
                if (suffix.StartsWith("lease_reference_") && int.TryParse(parts[^1], out int referenceLeaseId))
                    return new("lease", "reference", unitId, referenceLeaseId);
                if (suffix.StartsWith("lease_submission_") && int.TryParse(parts[^1], out int submittedLeaseId))
                    return new("lease", "municipality", unitId, submittedLeaseId);
                // Any other unit suffix becomes a field of the units section.
                return new("units", suffix, unitId);
            }
            // Example: "agreement_8_decision_date" targets governance field "decision_date" on
            // record 8.
            if (parts[0] == "agreement" && int.TryParse(parts[1], out int agreementId)) return new("governance", string.Join('_', parts.Skip(2)), RecordId: agreementId);
            if (key.StartsWith("notarized_lease_") && int.TryParse(parts[^1], out int leaseId)) return new("governance", "notary", RecordId: leaseId, Kind: "lease_contract");
            // The slice [9..] removes "settings_", so the remainder is used as the settings field
            // name.
            if (key.StartsWith("settings_")) return new("settings", key[9..]);
            // The second segment is the field: "cost_amount_15" gives ("cost", "amount", RecordId
            // 15).
            if (key.StartsWith("cost_") && int.TryParse(parts[^1], out int costId)) return new("cost", parts[1], RecordId: costId);
            if (key.StartsWith("payout_") && int.TryParse(parts[^1], out int payoutId)) return new("payout", "reason", RecordId: payoutId);
            if (key.StartsWith("offers_") && int.TryParse(parts[^1], out int offersId)) return new("records", "required_offer_count", RecordId: offersId, Kind: "supplier_contract");
            if (key.StartsWith("notice_fee_") && int.TryParse(parts[^1], out int feeId)) return new("records", "notice_fee", RecordId: feeId, Kind: "collection");
            // A second segment of exactly "True" sends the issue to governance; any other value
            // sends it to records.
            if (key.StartsWith("json_") && int.TryParse(parts[^1], out int amountId)) return new(parts[1] == "True" ? "governance" : "records", "number", RecordId: amountId);
            // Keys without an id are resolved through this fixed table, and an unlisted key throws
            // so that an unmapped deficiency cannot pass unnoticed.
            return key switch
            {
                "address" => new("building", "address"),
                "construction" or "construction_conflict" => new("building", "construction_year"),
                "manager_register" => new("building", "manager_register"),
                "management_basis" => new("building", "management_mode"),
                "municipality" => new("building", "municipality"),
                "units" => new("units", "new"),
                "common_register" => new("units", "new_common"),
                "building_shares" => new("units", "share"),
                "management_contract" => new("governance", "Number", Kind: "management_contract"),
                "mutual_contract" => new("governance", "Number", Kind: "mutual_contract"),
                "selected_contract" => new("settings", "management_contract_id"),
                "payment_term" => new("settings", "payment_due_days"),
                "payment_clause" => new("settings", "payment_due_clause"),
                "construction_kind" => new("settings", "construction_kind"),
                "license" => new("settings", "license"),
                "privacy" => new("settings", "privacy"),
                "regular_account" => new("accounts", "account", Kind: "regular_fund"),
                "reserve_account" or "separate_accounts" => new("accounts", "account", Kind: "reserve_fund"),
                "plan" => new("records", "number", Kind: "maintenance_plan"),
                "plan_evidence" => new("records", "document_reference", Kind: "maintenance_plan"),
                "plan_period" => new("records", "end_date", Kind: "maintenance_plan"),
                "plan_measures" => new("records", "measures", Kind: "maintenance_plan"),
                "plan_decision" => new("records", "decision_id", Kind: "maintenance_plan"),
                "annual_report" => new("records", "end_date", Kind: "financial_report"),
                "annual_delivery" => new("records", "handover_reference", Kind: "financial_report"),
                _ => throw new InvalidOperationException("Недостасува патека за корекција: " + key)
            };
        }
    }
}
