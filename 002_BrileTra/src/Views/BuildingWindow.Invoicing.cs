using System.Globalization;
using BrileTra.Pdf;
using BrileTra.Services;
using Newtonsoft.Json.Linq;
using root;
using Windows.Storage;
using Windows.Storage.Pickers;

namespace BrileTra.Views;

/// <summary>
/// What the building window's own invoice generation (AddInvoicesAsync) and the posting with a
/// reversal charge and print: the building's mapped standard items as billing services, each
/// resident's share of them, and the PDFs of posted invoices.
/// </summary>
public sealed partial class BuildingWindow
{
    /// <summary>A mapped standard item billed to the residents; From/To bound it when set.</summary>
    private sealed record BillingService(int ItemId, string Name, decimal Price, string AllocationMethod, DateTime? From, DateTime? To);

    /// <summary>A resident's line of one service: quantity × price, with the basis it was worked out on.</summary>
    private sealed record ServiceCharge(decimal Quantity, decimal Price, decimal Amount, string Description);

    private List<BillingService> _services => SelectedServices();

    /// <summary>The building's mapped items, priced by the map or else by the catalogue.</summary>
    private List<BillingService> SelectedServices() => _itemMaps
        .Select(map => new BillingService(
            Integer(map, "item_id"),
            Text(map, "item_name") is { Length: > 0 } name ? name : Text(FindItem(Integer(map, "item_id")), "name"),
            map["price"] is { Type: not JTokenType.Null } ? Decimal(map, "price") : Decimal(FindItem(Integer(map, "item_id")), "price"),
            Text(map, "allocation_method") is { Length: > 0 } method ? method : BuildingModel.AllocationOwnershipShare,
            null, null))
        .Where(service => service.Price > 0 && service.AllocationMethod != BuildingModel.AllocationNone)
        .ToList();

    /// <summary>
    /// The resident's part of a service: an equal part per resident, or a part by area (m²) of
    /// the active residents' total area.
    /// </summary>
    private ServiceCharge ChargeDetail(BillingService service, Resident resident, DateTime from, DateTime to)
    {
        var active = _residents.Where(candidate => !candidate.Archived).ToList();
        if (service.AllocationMethod == BuildingModel.AllocationEqualPerUnit)
        {
            var price = active.Count == 0 ? 0m : Math.Round(service.Price / active.Count, 2, MidpointRounding.AwayFromZero);
            return new ServiceCharge(1m, price, price, $"{from:dd.MM.yyyy} – {to:dd.MM.yyyy}: 1 / {active.Count}");
        }
        var totalArea = active.Sum(candidate => candidate.M2 ?? 0m);
        var area = resident.M2 ?? 0m;
        var perSquareMetre = totalArea <= 0m ? 0m : Math.Round(service.Price / totalArea, 4, MidpointRounding.AwayFromZero);
        return new ServiceCharge(area, perSquareMetre, Math.Round(area * perSquareMetre, 2, MidpointRounding.AwayFromZero),
            $"{from:dd.MM.yyyy} – {to:dd.MM.yyyy}: {area.ToString("N2", CultureInfo.CurrentCulture)} / {totalArea.ToString("N2", CultureInfo.CurrentCulture)} m²");
    }

    /// <summary>The PDF layout the building chose; a consumption table shows each line's basis.</summary>
    private InvoicePdfTemplate SelectedPdfTemplate()
        => string.Equals(_building.InvoiceTemplate, "consumption", StringComparison.OrdinalIgnoreCase) ? InvoicePdfTemplate.ConsumptionTable : InvoicePdfTemplate.Standard;

    /// <summary>A folder the user picks, starting on the desktop; null when the picker is cancelled.</summary>
    private async Task<StorageFolder?> DesktopFolder(params string[] expectedFiles)
    {
        var picker = new FolderPicker { SuggestedStartLocation = PickerLocationId.Desktop };
        picker.FileTypeFilter.Add("*");
        WinRT.Interop.InitializeWithWindow.Initialize(picker, WinRT.Interop.WindowNative.GetWindowHandle(PresentationParent ?? this));
        return await picker.PickSingleFolderAsync();
    }

    /// <summary>
    /// Writes the PDFs of a posted invoice and its reversal into the building's invoice folder and
    /// records them; false when the building has no invoice folder.
    /// </summary>
    private async Task<bool> CreateStandardInvoicesAsync(int postedUid, int reverseUid, int postedNumber, int reverseNumber)
    {
        if (string.IsNullOrWhiteSpace(_building.InvoiceFolder)) return false;
        foreach (var (uid, number) in new[] { (postedUid, postedNumber), (reverseUid, reverseNumber) })
        {
            var invoice = (await _gateway.ReadRowsAsync(_connection, "outgoing_invoices", $"uid = {uid}", "", "1")).FirstOrDefault()
                          ?? throw new InvalidOperationException(T("Фактурата не постои.", "The invoice does not exist."));
            var items = await _gateway.ReadRowsAsync(_connection, "outgoing_invoice_items", $"uid = {uid} and {ActiveRecordFilter}", "id");
            var date = Date(invoice, "date");
            var fileName = $"invoice_{uid}.pdf";
            var folder = Path.Combine(_building.InvoiceFolder, date.ToString("yyyy-MM", CultureInfo.InvariantCulture));
            var total = items.Sum(item => Decimal(item, "quantity") * Decimal(item, "price_out"));
            var input = new InvoicePdfInput
            {
                InvoiceNumber = number, InvoiceDate = date,
                PeriodFrom = invoice.Value<DateTime?>("period_from") ?? date, PeriodTo = invoice.Value<DateTime?>("period_to") ?? date,
                ManagedObject = new ManagedObjectSnapshot { Name = _building.Name, Address = _building.Address, StorageFolderPath = folder, PdfFileName = fileName, InvoiceTemplate = _building.InvoiceTemplate },
                ResidentId = Integer(invoice, "client_id"),
                Services = items.Select(item => new InvoiceServiceLine { Name = Text(item, "name"), Quantity = Decimal(item, "quantity"), Price = Decimal(item, "price_out") }).ToList(),
                CurrentTotal = total, TotalBeforeTax = total
            };
            InvoicePdfWriter.Write(input, input.ManagedObject.InvoicePdfPath!, SelectedPdfTemplate());
            var hash = Convert.ToHexString(System.Security.Cryptography.SHA256.HashData(await File.ReadAllBytesAsync(input.ManagedObject.InvoicePdfPath!)));
            await _gateway.RecordInvoiceGenerationAsync(_connection, uid, folder, fileName, number, false, Environment.UserName, hash);
        }
        return true;
    }
}
