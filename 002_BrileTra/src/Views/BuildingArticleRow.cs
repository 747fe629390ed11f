namespace BrileTra.Views;

/// <summary>
/// One article of a building's material catalogue (managed_object_articles) as the article picker
/// lists it and the material document takes it over.
/// </summary>
public sealed record BuildingArticleRow(int Id, string Code, string SupplierCode, string Name, string Barcode,
    string Unit, decimal PurchasePrice, decimal TaxPercent);
