/*
 * Holds one supplier payment entirely as strings in a positional record, which gets value equality
 * and init-only properties.
 */
using BrileTra.Controls;
using BrileTra.Services;
using Microsoft.UI.Xaml;
using Microsoft.UI.Xaml.Controls;

namespace BrileTra.Views;

public sealed record SupplierPaymentRow(
    string DateText,
    string DocumentNumber,
    string Reference,
    string AmountText,
    string Currency,
    string Note)
{
}
