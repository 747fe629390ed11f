using root;

namespace BrileTra.Views;

/// <summary>
/// The building and resident fields the building window's first invoice generation reads
/// (BuildingWindow.Buildings.cs: AddInvoicesAsync and the posting with a reversal). The current
/// company database keeps none of them: a building has no saved invoice archive folder and no
/// separate issuer or bank data (those live in the housing settings and the bank-account
/// register), and a resident has no validity period. They read as empty, so that generation asks
/// for a folder on each run and prints no issuer block.
/// </summary>
public static class BuildingInvoiceModelExtensions
{
    extension(Managed_Object building)
    {
        public string Display_Name => building.Name ?? string.Empty;
        public string? InvoiceFolder => null;
        public IReadOnlyList<string> InvoiceMonths => [];
        public string? TaxID => null;
        public int? CityID => null;
        public int? Owner_UID => null;
        public int? Rep_UID => null;
        public int? InvoiceRep_UID => null;
        public string? BankName => null;
        public string? BankAccount => null;
        public string? Account => null;
        public string? CheckDigit => null;
        public string? FiscalRegistrationNumber => null;
        public decimal? TaxRate => null;
        public string? InvoiceTemplate => null;
    }

    extension(Resident resident)
    {
        /// <summary>No start: the resident counts from the start of any period.</summary>
        public DateTime? From => null;
        /// <summary>No end: the resident counts to the end of any period.</summary>
        public DateTime? To => null;
    }
}
