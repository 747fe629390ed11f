/*
 * Immutable supplier row: integer id plus nullable text details, compared by value.
 */
namespace BrileTra.Views;

public sealed record SupplierPickerRow(
    int Id,
    string? Name,
    string? TaxNumber,
    string? ContactPerson,
    string? Phone,
    string? Address,
    string? Email,
    string? BankAccount);
