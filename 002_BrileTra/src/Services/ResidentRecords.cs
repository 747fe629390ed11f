/*
 * Defines allocation input and result records, and an InvalidOperationException that also carries
 * the ExpenseAllocationField that caused it.
 */
using Newtonsoft.Json;
using System;

namespace BrileTra.Services;

public sealed record ExpenseAllocationUnit(int Id, int? EntranceId, decimal Area, decimal OwnershipShare);
public sealed record ExpenseAllocationAmount(decimal Amount, decimal Share, decimal Basis);
public sealed class ExpenseAllocationException(ExpenseAllocationField field, string message) : InvalidOperationException(message)
{
    public ExpenseAllocationField Field { get; } = field;
}
