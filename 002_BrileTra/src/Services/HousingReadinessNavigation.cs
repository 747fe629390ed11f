using BrileTra.Infrastructure;
using BrileTra.Views;
using Newtonsoft.Json.Linq;
using root;

namespace BrileTra.Services;

/// <summary>
/// The readiness checks of a building (Housing "readiness"): their labels, and the screen where
/// each missing requirement is corrected.
/// </summary>
public static class HousingReadinessNavigation
{
    private static readonly Dictionary<string, (string Macedonian, string English)> Titles = new()
    {
        ["settings"] = ("Подесувања за пресметка", "Billing settings"),
        ["management_contract"] = ("Договор за управување", "Management contract"),
        ["units"] = ("Посебни делови", "Special units"),
        ["shares"] = ("Удели и површини", "Shares and areas"),
        ["owners"] = ("Сопственици", "Owners"),
        ["invoice_holders"] = ("Носители на фактури", "Invoice holders"),
        ["holders"] = ("Носители на фактури", "Invoice holders"),
        ["bank_accounts"] = ("Сметки на фондовите", "Fund accounts"),
        ["maintenance_plan"] = ("План за одржување", "Maintenance plan"),
        ["municipality"] = ("Известување до општина", "Municipal submission"),
        ["license"] = ("Лиценца на управителот", "Manager license"),
        ["privacy"] = ("Чување и заштита на податоци", "Data retention and privacy"),
    };

    /// <summary>"Title: message" for a known code, else the check's own label or message.</summary>
    public static string Label(JObject check, LocalizationService localization)
    {
        var code = check.Value<string>("code") ?? string.Empty;
        var message = check.Value<string>("message");
        if (string.IsNullOrWhiteSpace(message)) message = check.Value<string>("label");
        if (!Titles.TryGetValue(code, out var title)) return string.IsNullOrWhiteSpace(message) ? code : message!;
        var text = localization.Translate(title.Macedonian, title.English);
        return string.IsNullOrWhiteSpace(message) ? text : text + ": " + message;
    }

    /// <summary>
    /// The place inside the housing workspace where a code is corrected, or null when it is
    /// corrected in another window (the unit registry, the fund accounts).
    /// </summary>
    internal static Task<BuildingCorrectionTarget?> OpenAsync(string? code, User_Connection connection, RootGateway gateway, LocalizationService localization)
        => Task.FromResult<BuildingCorrectionTarget?>(code switch
        {
            "settings" => new BuildingCorrectionTarget("settings", "issuer_name"),
            "management_contract" => new BuildingCorrectionTarget("settings", "management_contract_id"),
            "license" or "privacy" => new BuildingCorrectionTarget("settings", code),
            "maintenance_plan" => new BuildingCorrectionTarget("records", "number", Kind: "maintenance_plan"),
            "municipality" => new BuildingCorrectionTarget("records", "number", Kind: "municipal_submission"),
            _ => null
        });

    /// <summary>
    /// Opens the correction screen of a building's missing requirement: monthly operations for the
    /// settings and records, the unit registry for units, shares, owners and invoice holders
    /// (with the billing month, entrance and unit), and the fund accounts for the accounts.
    /// </summary>
    public static async Task OpenAsync(LocalizationService localization, RootGateway gateway, User_Connection connection, int buildingId, string code,
        Window owner, DateTime? billingPeriod = null, int? entranceId = null, int? unitId = null)
    {
        var building = (await gateway.ReadTableAsync<Managed_Object>(connection, "managed_objects", $"id={buildingId}", "", "1")).FirstOrDefault()
            ?? throw new InvalidOperationException(localization.Translate("Зградата не е пронајдена.", "The building was not found."));
        building.Parent_Connection = connection;
        switch (code)
        {
            case "units" or "shares" or "owners" or "invoice_holders" or "holders":
                var units = new BuildingUnitsWindow(localization, gateway, connection.User, connection, building);
                units.Activate();
                units.RequestReadinessCorrection(code switch { "invoice_holders" or "holders" => "holders", "shares" => "area", _ => code }, billingPeriod, entranceId, unitId);
                break;
            case "bank_accounts":
                new BuildingBankAccountsWindow(localization, gateway, connection.User, connection, building).Activate();
                break;
            default:
                var section = code is "maintenance_plan" or "municipality" ? "records" : "settings";
                var operations = new HousingOperationsWindow(localization, gateway, connection, building, section);
                operations.Activate();
                if (await OpenAsync(code, connection, gateway, localization) is { } target) operations.RequestDeficiencyCorrection(target);
                else operations.RequestCorrectionFocus(code);
                break;
        }
    }
}
