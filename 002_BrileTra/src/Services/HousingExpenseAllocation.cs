using BrileTra.Models;
using Newtonsoft.Json.Linq;

namespace BrileTra.Services;

/// <summary>
/// Splits a mapped standard item's amount over the special units in its scope (Housing Law,
/// articles 15–17): by ownership share, by area, or in equal parts when the owners agreed so.
/// The split is done in whole cents; the cents lost by rounding down go one each to the units
/// with the largest remainders (ties to the lower unit id), so the parts add up to the amount.
/// </summary>
public static class HousingExpenseAllocation
{
    public const string OwnershipShare = "ownership_share";
    public const string Area = "area_m2";
    public const string PerUnit = "per_unit";

    /// <summary>
    /// Unit rows (managed_object_units) as allocation units; the area is area_m2, else
    /// floor_area_square_meters.
    /// </summary>
    public static IReadOnlyList<ExpenseAllocationUnit> Units(IEnumerable<JObject> rows)
        => rows.Select(row => new ExpenseAllocationUnit(row.Value<int?>("id") ?? 0, row.Value<int?>("entrance_id"),
                row.Value<decimal?>("area_m2") ?? row.Value<decimal?>("floor_area_square_meters") ?? 0m,
                row.Value<decimal?>("ownership_share") ?? 0m))
            .ToList();

    /// <summary>
    /// The amount of each unit in the map's scope, keyed by unit id.
    /// </summary>
    public static IReadOnlyDictionary<int, ExpenseAllocationAmount> Calculate(HousingExpenseMap map, IReadOnlyList<ExpenseAllocationUnit> units, Func<string, string, string>? translate = null)
    {
        string T(string mk, string en) => translate?.Invoke(mk, en) ?? mk;
        // Equal parts are not the law's default and need the owners' agreement on record.
        if (map.Allocation_Method == PerUnit && string.IsNullOrWhiteSpace(map.Decision_Reference))
            throw new ExpenseAllocationException(ExpenseAllocationField.Agreement,
                T($"За „{map.Name}“ поделбата на еднакви делови бара одлука или договор на сопствениците.", $"Equal parts for \"{map.Name}\" need the owners' decision or agreement."));
        return Split(map.Price ?? 0m, map.Allocation_Method, map.Entrance_ID, map.Fund_Kind, map.Legal_Basis, units, T);
    }

    /// <summary>
    /// Checks a map being edited before it is saved; throws an ExpenseAllocationException naming
    /// the field at fault.
    /// </summary>
    public static void Validate(int buildingId, decimal total, string legalBasis, bool isSpecialCommon, string allocationMethod,
        int? entranceId, IReadOnlyList<ExpenseAllocationUnit> units, string fundKind, Func<string, string, string>? translate = null)
    {
        string T(string mk, string en) => translate?.Invoke(mk, en) ?? mk;
        if (buildingId <= 0) throw new ExpenseAllocationException(ExpenseAllocationField.Scope, T("Изберете зграда.", "Select a building."));
        Split(total, allocationMethod, entranceId, fundKind, legalBasis, units, T);
    }

    private static Dictionary<int, ExpenseAllocationAmount> Split(decimal amount, string? method, int? entranceId, string? fundKind,
        string? legalBasis, IReadOnlyList<ExpenseAllocationUnit> units, Func<string, string, string> T)
    {
        if (amount < 0m)
            throw new ExpenseAllocationException(ExpenseAllocationField.Amount, T("Износот не смее да биде негативен.", "The amount cannot be negative."));
        if (string.IsNullOrWhiteSpace(fundKind))
            throw new ExpenseAllocationException(ExpenseAllocationField.Category, T("Изберете фонд/категорија на трошокот.", "Select the fund/category of the expense."));
        if (string.IsNullOrWhiteSpace(legalBasis))
            throw new ExpenseAllocationException(ExpenseAllocationField.Agreement, T("Внесете правен основ за распределбата.", "Enter the legal basis of the allocation."));
        if (method is not (OwnershipShare or Area or PerUnit))
            throw new ExpenseAllocationException(ExpenseAllocationField.Method, T("Изберете метод на распределба.", "Select an allocation method."));
        var scoped = units.Where(unit => !(entranceId > 0) || unit.EntranceId == entranceId).OrderBy(unit => unit.Id).ToList();
        if (scoped.Count == 0)
            throw new ExpenseAllocationException(ExpenseAllocationField.Scope, T("Во опфатот нема активни посебни делови.", "There are no active special units in the scope."));
        decimal Basis(ExpenseAllocationUnit unit) => method switch { OwnershipShare => unit.OwnershipShare, Area => unit.Area, _ => 1m };
        if (scoped.Any(unit => Basis(unit) <= 0m))
            throw new ExpenseAllocationException(ExpenseAllocationField.UnitData, method == Area
                ? T("Секој посебен дел во опфатот мора да има површина.", "Every special unit in the scope needs an area.")
                : T("Секој посебен дел во опфатот мора да има сопственички удел.", "Every special unit in the scope needs an ownership share."));
        var total = scoped.Sum(Basis);
        var cents = Math.Round(amount, 2, MidpointRounding.AwayFromZero) * 100m;
        var raw = scoped.Select(unit => (Unit: unit, Cents: cents * Basis(unit) / total)).ToList();
        var left = (int)(cents - raw.Sum(row => Math.Floor(row.Cents)));
        var extra = raw.OrderByDescending(row => row.Cents - Math.Floor(row.Cents)).ThenBy(row => row.Unit.Id).Take(left).Select(row => row.Unit.Id).ToHashSet();
        return raw.ToDictionary(row => row.Unit.Id, row => new ExpenseAllocationAmount(
            (Math.Floor(row.Cents) + (extra.Contains(row.Unit.Id) ? 1m : 0m)) / 100m, Basis(row.Unit) / total, Basis(row.Unit)));
    }
}
