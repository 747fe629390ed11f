/*
 * Supports the billing view's expense splitting, readiness checks, standard and document choices,
 * and allocation filtering. ExpenseSplit turns one expense into a draft invoice line with an
 * amount per unit, and its helpers read totals and rounding gaps back from the lines gathered so
 * far. ExpenseScope holds the same cent arithmetic as fields and methods. The other classes carry
 * the building, entrance, period, unit or document a query needs and expose the matching tests.
 * Several reach the view through a parent scope, and StandardOptionScope writes the user's pick
 * back into the shared StandardChoiceScope.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using BrileTra.Services;
using Microsoft.UI.Xaml;
using Microsoft.UI.Xaml.Controls;
using Newtonsoft.Json.Linq;

namespace BrileTra.Views;

public sealed partial class BillingView : UserControl
{
    private sealed partial class ExpenseSplit
    {
        /// <summary>
        /// Adds one line to result, keyed by the id of each unit in units. A negative amount is
        /// rejected before anything is added.
        /// </summary>
        internal void AddExpense(string name, decimal amount, JObject sourceDocument = null, bool perUnit = false)
        {
            if (amount < 0m)
            {
                throw new InvalidOperationException(view.T("Трошокот не смее да биде негативен.", "Expense cannot be negative."));
            }
            // Per-unit expenses charge every unit the whole rounded amount instead of a share.
            if (perUnit)
            {
                result.Add(new BillingView.DraftInvoiceLine(name, units.ToDictionary((JObject unit) => BillingView.I(unit, "id"), (JObject _) => Math.Round(amount, 2, MidpointRounding.AwayFromZero)), Personal: false, sourceDocument));
                return;
            }
            // Rounding comes first, so 10.005 becomes 10.01 and then 1001 cents.
            decimal cents = Math.Round(amount, 2, MidpointRounding.AwayFromZero) * 100m;
            // Each unit's raw share is proportional to weightOf(unit) over denominator and may be
            // fractional; the fractions are settled below.
            List<UnitCents> shares = units.Select((JObject unit) => new UnitCents(BillingView.I(unit, "id"), cents * weightOf(unit) / denominator)).ToList();
            // Flooring each share leaves some cents unassigned. This counts them.
            int leftoverCents = (int)(cents - shares.Sum((UnitCents row) => Math.Floor(row.Cents)));
            // The largest fractional remainders get the spare cents, and ties go to the lower unit
            // id. For example, 10.00 over three equal weights gives 333.33 cents each. The floors
            // sum to 999, so one cent remains and goes to the lowest id: 3.34, 3.33, 3.33.
            HashSet<int> extraIds = (from row in shares.OrderByDescending((UnitCents row) => row.Cents - Math.Floor(row.Cents)).ThenBy((UnitCents row) => row.UnitId)
                                     select row.UnitId).Take(leftoverCents).ToHashSet();
            result.Add(new BillingView.DraftInvoiceLine(name, shares.ToDictionary((UnitCents row) => row.UnitId, (UnitCents row) => (Math.Floor(row.Cents) + (extraIds.Contains(row.UnitId) ? 1m : 0m)) / 100m), Personal: false, sourceDocument));
        }

        /// <summary>
        /// True for a standard mapping in the entrance's building that the view reports as enabled
        /// for this entrance.
        /// </summary>
        internal bool IsEnabledStandard(JObject map)
        {
            return BillingView.I(map, "object_id") == BillingView.I(entrance, "object_id") && view.StandardEnabled(entrance, map);
        }

        /// <summary>
        /// The indexer needs every line to hold the unit. Lines from AddExpense hold every unit in
        /// units.
        /// </summary>
        internal decimal UnitTotal(JObject unit)
        {
            return result.Sum((BillingView.DraftInvoiceLine line) => line.UnitAmounts[BillingView.I(unit, "id")]);
        }

        /// <summary>
        /// In share mode the gap runs up to the next whole value, so 3.34 gives 0.66. Otherwise it
        /// is the distance to equalTotal, which is negative when the value exceeds it.
        /// </summary>
        internal decimal RoundingGap(KeyValuePair<int, decimal> pair)
        {
            return (byShare ? Math.Ceiling(pair.Value) : equalTotal) - pair.Value;
        }

        /// <summary>
        /// Uses the same total as UnitTotal, measured against the next whole value: 12.30 gives
        /// 0.70 and 12.00 gives 0.
        /// </summary>
        internal decimal CeilingGap(JObject unit)
        {
            decimal total = result.Sum((BillingView.DraftInvoiceLine line) => line.UnitAmounts[BillingView.I(unit, "id")]);
            return Math.Ceiling(total) - total;
        }
    }

    private sealed class ExpenseScope
    {
        public decimal amount;

        public decimal cents;

        public HashSet<int> extraIds;

        public BillingView.ExpenseSplit owner;

        /// <summary>
        /// The unit argument is unused, so every unit gets the same rounded amount.
        /// </summary>
        internal decimal RoundedAmount(JObject unit)
        {
            return Math.Round(amount, 2, MidpointRounding.AwayFromZero);
        }

        internal UnitCents UnitShare(JObject unit)
        {
            return new UnitCents(BillingView.I(unit, "id"), cents * owner.weightOf(unit) / owner.denominator);
        }

        /// <summary>
        /// Same rule as AddExpense: 333.33 cents becomes 3.33, or 3.34 when the unit's id is in
        /// extraIds.
        /// </summary>
        internal decimal UnitAmount(UnitCents row)
        {
            return (Math.Floor(row.Cents) + (extraIds.Contains(row.UnitId) ? 1m : 0m)) / 100m;
        }
    }

    private sealed class ReadinessScope
    {
        public int buildingId;

        public BillingView view;

        public DateTime periodEnd;

        public JObject missingHolderUnit;

        /// <summary>
        /// A row counts when it starts on or before periodEnd and ends on or after it. A missing
        /// valid_from or valid_to leaves that side open. Only dates are compared, so a row ending
        /// on periodEnd's day still counts.
        /// </summary>
        internal bool IsActiveHolder(JObject row)
        {
            if (!row.Value<DateTime?>("valid_from").HasValue || row.Value<DateTime>("valid_from").Date <= periodEnd)
            {
                DateTime? dateTime = row.Value<DateTime?>("valid_to");
                if (dateTime.HasValue)
                {
                    return row.Value<DateTime>("valid_to").Date >= periodEnd;
                }
                return true;
            }
            return false;
        }

        /// <summary>
        /// False for units outside this building or the selected entrance, and also when no
        /// entrance is selected. Otherwise a unit fails with zero or several active holders.
        /// </summary>
        internal bool LacksSingleHolder(JObject unit)
        {
            if (BillingView.I(unit, "object_id") == buildingId)
            {
                int unitEntranceId = BillingView.I(unit, "entrance_id");
                int? selectedEntranceId = view.SelectedEntranceId;
                // The HasValue test stops a null selection, which GetValueOrDefault turns into 0,
                // from matching units whose entrance id is 0.
                if (unitEntranceId == selectedEntranceId.GetValueOrDefault() && selectedEntranceId.HasValue)
                {
                    return view._invoiceHolders.Count((JObject holder) => BillingView.I(holder, "unit_id") == BillingView.I(unit, "id") && IsActiveHolder(holder)) != 1;
                }
            }
            return false;
        }

        internal BillingView.MissingRequirement ToMissingRequirement(JObject check)
        {
            string requirementId = BillingView.S(check, "code");
            string label = HousingReadinessNavigation.Label(check, view._localization);
            int buildingId = this.buildingId;
            DateTime? period = view._period;
            int? entranceId = view.SelectedEntranceId;
            int? unitId;
            // A unit id is attached only for the holders check, and only when a missing-holder
            // unit was recorded.
            if (!(BillingView.S(check, "code") == "holders") || missingHolderUnit == null)
            {
                unitId = null;
            }
            else
            {
                unitId = BillingView.I(missingHolderUnit, "id");
            }
            return new BillingView.MissingRequirement(requirementId, label, buildingId, period, entranceId, unitId);
        }
    }

    private sealed class HolderScope
    {
        public JObject unit;

        public BillingView.ReadinessScope readiness;

        internal bool IsUnitHolder(JObject holder)
        {
            return BillingView.I(holder, "unit_id") == BillingView.I(unit, "id") && readiness.IsActiveHolder(holder);
        }
    }

    private sealed class EntranceScope
    {
        public int entranceId;

        public BillingView view;

        public Func<JObject, bool> entranceFilter;

        internal bool IsEntrance(JObject row)
        {
            return BillingView.I(row, "id") == entranceId;
        }
    }

    private sealed class StandardChoiceScope
    {
        public JObject entrance;

        public JObject selectedMap;

        public bool excludeSelected;

        public ContentDialog dialog;

        public BillingView.EntranceScope entranceScope;

        /// <summary>
        /// A choice is needed only when the enabled mapping requires a document and has zero or
        /// several candidates. A single candidate is used as is.
        /// </summary>
        internal bool NeedsDocumentChoice(JObject map)
        {
            return BillingView.I(map, "object_id") == BillingView.I(entrance, "object_id") && entranceScope.view.StandardEnabled(entrance, map) && entranceScope.view.StandardRequiresDocument(map) && !(entranceScope.view.StandardDocuments(entrance, map).Length == 1);
        }
    }

    private sealed class StandardOptionScope
    {
        public JObject map;

        public BillingView.StandardChoiceScope choice;

        internal bool IsItem(JObject item)
        {
            return BillingView.I(item, "id") == BillingView.I(map, "item_id");
        }

        /// <summary>
        /// Both handlers store the clicked map and the exclude flag on the shared choice state
        /// before hiding the dialog. The state is therefore set by the time the dialog closes.
        /// </summary>
        internal void OnSelect(object sender, RoutedEventArgs e)
        {
            choice.selectedMap = map;
            choice.excludeSelected = false;
            choice.dialog.Hide();
        }

        internal void OnExclude(object sender, RoutedEventArgs e)
        {
            choice.selectedMap = map;
            choice.excludeSelected = true;
            choice.dialog.Hide();
        }
    }

    private sealed class UnitScope
    {
        public int entranceId;

        public int buildingId;

        internal bool IsEntrance(JObject row)
        {
            return BillingView.I(row, "id") == entranceId;
        }

        internal bool IsEntranceUnit(JObject unit)
        {
            return BillingView.I(unit, "object_id") == buildingId && BillingView.I(unit, "entrance_id") == entranceId;
        }
    }

    private sealed class InvoiceScope
    {
        public JObject invoice;

        internal decimal InvoiceAmount(BillingView.DraftInvoiceLine line)
        {
            // Unlike UnitTotal, a line without the invoice's unit yields 0 instead of throwing.
            return line.UnitAmounts.GetValueOrDefault(BillingView.I(invoice, "unit_id"));
        }
    }

    private sealed class DocumentScope
    {
        public JObject entrance;

        public BillingView view;

        public HashSet<int> recurringIds;

        public Func<JObject, bool> buildingFilter;

        /// <summary>
        /// Both tests keep mappings and documents to the entrance's building by comparing
        /// object_id.
        /// </summary>
        internal bool IsBuildingMap(JObject map)
        {
            return BillingView.I(map, "object_id") == BillingView.I(entrance, "object_id");
        }

        internal bool IsBuildingDocument(JObject document)
        {
            return BillingView.I(document, "object_id") == BillingView.I(entrance, "object_id");
        }
    }

    private sealed class DocumentMapScope
    {
        public JObject document;

        public BillingView.DocumentScope documents;

        internal bool IsDocumentMap(JObject map)
        {
            // The view must resolve the map's document id to this document.
            return BillingView.I(map, "object_id") == BillingView.I(documents.entrance, "object_id") && documents.view.StandardDocumentId(documents.entrance, map) == BillingView.I(document, "id");
        }
    }

    private sealed class AllocationScope
    {
        public JObject structured;

        public BillingView.DocumentMapScope documentMap;

        public Func<JObject, bool> allocationFilter;

        internal IEnumerable<JObject> Allocations(JObject item)
        {
            // A missing or non-array allocations value gives an empty sequence, and non-object
            // entries are skipped. The default filter is created on first use and cached in
            // allocationFilter.
            return ((item["allocations"] as JArray) ?? new JArray()).OfType<JObject>().Where(allocationFilter ?? (allocationFilter = IsEntranceAllocation));
        }

        internal bool IsEntranceAllocation(JObject line)
        {
            // Only building-level lines pass, and only when their entrance is unset or is this
            // entrance.
            if (BillingView.I(line, "unit_id") == 0)
            {
                if (BillingView.I(line, "entrance_id") != 0 && BillingView.I(line, "entrance_id") != BillingView.I(documentMap.documents.entrance, "id"))
                {
                    return false;
                }
                DateTime? dateTime = line.Value<DateTime?>("period_from")?.Date;
                DateTime date = documentMap.documents.view._period.Date;
                if (dateTime.HasValue && dateTime.GetValueOrDefault() == date)
                {
                    DateTime? dateTime2 = line.Value<DateTime?>("period_to")?.Date;
                    // If _period is the first of a month, this is that month's last day. Both ends
                    // of the line's period must match exactly.
                    DateTime date2 = documentMap.documents.view._period.AddMonths(1).AddDays(-1.0).Date;
                    if (dateTime2.HasValue && dateTime2.GetValueOrDefault() == date2)
                    {
                        // Lines for recurring standard items are dropped unless the structured
                        // document is marked one-off.
                        return structured.Value<bool?>("billing_one_off") == true || !documentMap.documents.recurringIds.Contains(BillingView.I(line, "standard_item_id"));
                    }
                    return false;
                }
                return false;
            }
            return false;
        }
    }
}
