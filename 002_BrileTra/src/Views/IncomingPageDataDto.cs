/*
 * Immutable records that carry view data: a choice for a picker, incoming archive rows, per-client
 * document recaps, item lines and supplier documents; most values arrive as preformatted text
 * rather than numbers.
 */
namespace BrileTra.Views
{
    public sealed record Choice(int Id, string Label);

    /// <summary>
    /// Id plus eleven unnamed text columns; their meaning depends on column order only.
    /// </summary>
    public sealed record IncomingArchiveRow(
        int Id,
        string Column1,
        string Column2,
        string Column3,
        string Column4,
        string Column5,
        string Column6,
        string Column7,
        string Column8,
        string Column9,
        string Column10,
        string Column11);

    public sealed record ClientDocumentRecapRow(string ClientName, int DocumentCount, string TotalText);

    public sealed record IncomingItemRow(
        int Id,
        string Name,
        string QuantityText,
        string Unit,
        string BaseText,
        string TaxText,
        string TaxAmountText,
        string AmountText);

    /// <summary>
    /// Unlike the other rows it has no integer Id; Number is text.
    /// </summary>
    public sealed record SupplierDocumentRow(
        string Number,
        string Kind,
        string DateText,
        string TotalText,
        string PaidText,
        string OpenText);
}
