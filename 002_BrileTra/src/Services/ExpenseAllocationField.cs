/*
 * Explicit numbers fix each field's integer value regardless of member order.
 */
namespace BrileTra.Services;

public enum ExpenseAllocationField
{
    Method = 0,
    Agreement = 1,
    Scope = 2,
    Category = 3,
    Amount = 4,
    UnitData = 5,
}
