/*
 * Looks up the billing expense dialog's texts by key. T finds the key's Macedonian and English
 * pair in Texts and hands both to the Localization service, which picks the language. While no
 * service is set, T returns the Macedonian text. The service sits in one static property shared by
 * every caller, so setting it affects all later lookups.
 */
using BrileTra.Services;

namespace BrileTra.Views.Billing;

/// <summary>
/// Keyed texts of the billing expense dialog, in Macedonian and English; other languages go
/// through the localization service set by the billing view.
/// </summary>
internal static class Loc
{
    /// <summary>
    /// Null until assigned, and while null a known key yields its Macedonian text. An assignment
    /// changes only lookups made after it, not strings callers already hold.
    /// </summary>
    internal static LocalizationService? Localization { get; set; }

    /// <summary>
    /// Keys match case-sensitively with the default comparer, so a misspelled or differently cased
    /// key shows the raw key on screen. Each pair is ordered (Macedonian, English), the same order
    /// Translate takes its arguments.
    /// </summary>
    private static readonly Dictionary<string, (string Macedonian, string English)> Texts = new()
    {
        ["expense_new_title"] = ("Нов трошок", "New expense"),
        ["expense_edit_title"] = ("Измена на трошок", "Edit expense"),
        ["supplier"] = ("Добавувач", "Supplier"),
        ["expense_commodity_description"] = ("Опис на стоката/услугата", "Goods/service description"),
        ["expense_document_no"] = ("Број на документ", "Document number"),
        ["date"] = ("Датум", "Date"),
        ["currency"] = ("Валута", "Currency"),
        ["total_amount"] = ("Вкупен износ", "Total amount"),
        ["payment_deadline"] = ("Рок за плаќање", "Payment deadline"),
        ["tax_amount"] = ("Износ на ДДВ", "VAT amount"),
        ["expense_reference"] = ("Референца", "Reference"),
        ["expense_save"] = ("Зачувај трошок", "Save expense"),
        ["close"] = ("Затвори", "Close"),
        ["expense_supplier_required"] = ("Изберете добавувач.", "Select a supplier."),
        ["expense_commodity_required"] = ("Внесете опис на стоката/услугата.", "Enter the goods/service description."),
        ["expense_total_required"] = ("Внесете износ поголем од нула.", "Enter an amount greater than zero."),
        ["expense_total_too_large"] = ("Износот е преголем или има повеќе од две децимали.", "The amount is too large or has more than two decimals."),
        ["expense_tax_exceeds_total"] = ("ДДВ не смее да биде поголем од вкупниот износ.", "VAT cannot exceed the total amount."),
        ["expense_total_mismatch"] = ("Збирот на ставките не е еднаков на вкупниот износ.", "The items do not add up to the total amount."),
        ["not_selected"] = ("Не е избран посебен дел.", "No unit is selected."),
    };

    /// <summary>An unknown key is returned as it is.</summary>
    internal static string T(string key)
        => Texts.TryGetValue(key, out var text) ? Localization?.Translate(text.Macedonian, text.English) ?? text.Macedonian : key;
}
