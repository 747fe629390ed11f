/*
 * Issues one month's invoices for a single entrance after checking the server's preview against
 * the locally computed draft, and adds personal one-off items for a unit.
 * CreateSelectedInvoicesAsync reloads data, refuses duplicate or mismatched calculations, shows a
 * confirmation listing and then sends the issue request. The request payload is cached in
 * _pendingIssues under the building, entrance and month, so a retry after a failure other than
 * InvalidOperationException resends the same request_id and preview_hash without repeating the
 * preview or confirmation. AddPersonalItemAsync settles on one unit, asking the user only when
 * several are possible, and hands it to AddOneOffExpenseAsync.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;
using Microsoft.UI.Xaml;
using Microsoft.UI.Xaml.Controls;
using Newtonsoft.Json.Linq;

namespace BrileTra.Views;

public sealed partial class BillingView : UserControl
{
    /// <summary>
    /// When the set holds exactly one unit it is used directly. Any other count, including zero,
    /// goes through a dialog listing the units in _units whose id is in the set.
    /// </summary>
    private async Task AddPersonalItemAsync(JObject entrance, HashSet<int> unitIds)
    {
        int unitId;
        if (unitIds.Count == 1)
            unitId = unitIds.Single();
        else
        {
            ComboBox selector = new()
            {
                Header = T("Стан", "Unit"),
                DisplayMemberPath = "Label",
                SelectedValuePath = "Id",
                MinWidth = 280,
            };
            foreach (JObject unit in _units.Where(unit =>
                unitIds.Contains(I(unit, "id"))))
                selector.Items.Add(new
                {
                    Id = I(unit, "id"),
                    Label = S(unit, "unit_number"),
                });
            // The first unit is preselected, so pressing Continue without touching the list still
            // yields an Id.
            selector.SelectedIndex = 0;
            ContentDialog choose = new()
            {
                XamlRoot = XamlRoot,
                Title = T("Изберете стан за личната ставка", "Select unit for personal item"),
                Content = selector,
                PrimaryButtonText = T("Продолжи", "Continue"),
                CloseButtonText = T("Откажи", "Cancel"),
                DefaultButton = ContentDialogButton.Close,
            };
            // Cancel, or a selection whose value is not an int, returns without adding anything.
            if (await choose.ShowAsync() != ContentDialogResult.Primary
                || selector.SelectedValue is not int selected)
                return;
            unitId = selected;
        }
        await AddOneOffExpenseAsync(entrance, _period, null, unitId, null, true);
    }

    public async Task<string?> CreateSelectedInvoicesAsync()
    {
        // Creation needs CanCreateInvoices plus a selected building and entrance; otherwise null
        // is returned and nothing is locked or sent.
        int? buildingId = CanCreateInvoices ? SelectedBuildingId : null;
        int? entranceId = SelectedEntranceId;
        if (buildingId is null || entranceId is null) return null;
        // The period is captured once so the key and payload stay tied to the month shown when the
        // call began; the key has the form building:entrance:yyyy-MM.
        DateTime period = _period;
        string key = $"{buildingId}:{entranceId}:{period:yyyy-MM}";
        // The month and entrance selectors stay locked and listeners are told issuing is under way
        // until the finally block restores them.
        _issuing = true;
        _monthSelector.IsEnabled = _entrances.IsEnabled = false;
        EntranceSelectionChanged?.Invoke(true);
        try
        {
            // A cached payload skips every check and the dialog, resending the earlier request
            // unchanged.
            if (!_pendingIssues.TryGetValue(key, out JObject? payload))
            {
                await LoadAsync();
                // A load failure is surfaced as an exception instead of billing from stale rows.
                if (!string.IsNullOrEmpty(_error)) throw new InvalidOperationException(_error);
                // First throws if the entrance is no longer among the reloaded rows.
                JObject entrance = _rows.First(row => I(row, "id") == entranceId);
                // Invoices with a unit_id of 0 or less are ignored; any unit that already has two
                // or more invoices for the month stops billing.
                if (EntranceInvoices(entrance).Where(invoice => I(invoice, "unit_id") > 0)
                    .GroupBy(invoice => I(invoice, "unit_id")).FirstOrDefault(g => g.Count() > 1) is not null)
                    throw new InvalidOperationException(T("За еден стан веќе има повеќе фактури за избраниот месец. Прво проверете ги зачуваните фактури.",
                        "A unit already has multiple invoices for the selected month. Review the saved invoices first."));
                List<int> requiredUnits = _units.Where(unit => I(unit, "entrance_id") == entranceId
                        && Str(unit, "status") == "occupied")
                    .Select(unit => I(unit, "id")).ToList();
                HashSet<int> issuedUnits = EntranceInvoices(entrance).Where(invoice => S(invoice, "status") == "issued")
                    .Select(invoice => I(invoice, "unit_id")).ToHashSet();
                // If every occupied unit already has an issued invoice, a message is returned
                // without calling the server. With no occupied units this shortcut is skipped and
                // the preview decides.
                if (requiredUnits.Count > 0 && requiredUnits.All(issuedUnits.Contains))
                    return T("Сите фактури за избраниот влез и месец се веќе креирани.", "All invoices for this entrance and month already exist.");
                JObject current = new()
                {
                    ["year"] = period.Year,
                    ["month"] = period.Month,
                    ["entrance_id"] = entranceId.Value,
                };
                JObject preview = await _gateway.HousingAsync(_connection, "billing_preview", buildingId.Value, current);
                List<JObject> invoices = (preview["invoices"] as JArray ?? []).OfType<JObject>().ToList();
                // The preview must give each invoice a positive unit id and at most one invoice
                // per unit.
                if (invoices.Any(invoice => I(invoice, "unit_id") <= 0)
                    || invoices.GroupBy(invoice => I(invoice, "unit_id")).Any(group => group.Count() > 1))
                    throw new InvalidOperationException(T("Пресметката содржи повеќе фактури за ист стан. Фактурирањето е запрено.",
                        "The calculation contains multiple invoices for the same unit. Billing was stopped."));
                var draftLines = CalculateDraftLines(entrance, true);
                foreach (var invoice in invoices.Where(invoice => I(invoice, "existing_uid") == 0))
                {
                    // Sums this unit's share across all draft lines, with a missing unit counting
                    // as 0. The match must be exact: draft shares of 120.50 and 30.00 need a
                    // server total of 150.50.
                    decimal rounded = draftLines.Sum(line => line.UnitAmounts.GetValueOrDefault(I(invoice, "unit_id")));
                    if (rounded != D(invoice, "total_amount"))
                        throw new InvalidOperationException(T("Серверската пресметка се разликува од прикажаниот нацрт. Освежете ги трошоците и проверете ги распределбите пред издавање.",
                            "The server calculation differs from the displayed draft. Refresh expenses and check allocations before issuing."));
                }
                List<JObject> candidates = invoices.Where(invoice => I(invoice, "existing_uid") == 0).ToList();
                // When the preview marks every invoice as existing, data is reloaded and the
                // already-created message returned.
                if (candidates.Count == 0)
                {
                    await LoadAsync();
                    return T("Сите фактури за избраниот влез и месец се веќе креирани.", "All invoices for this entrance and month already exist.");
                }
                StackPanel confirmation = new() { Spacing = 8, Margin = new Thickness(0, 0, 24, 0) };
                confirmation.Children.Add(DetailText($"{T("Нови фактури", "New invoices")}: {candidates.Count} • {T("Веќе креирани", "Already created")}: {invoices.Count - candidates.Count}", 14));
                foreach (JObject invoice in candidates)
                {
                    confirmation.Children.Add(DetailText($"{S(invoice, "recipient_name")} • {T("Стан", "Unit")}: {S(invoice, "unit_number")} • {D(invoice, "total_amount"):N2} MKD", 14));
                    foreach (JObject item in (invoice["items"] as JArray ?? []).OfType<JObject>())
                        confirmation.Children.Add(DetailText($"{S(item, "name")}: {D(item, "amount"):N2} MKD", 12, true));
                }
                confirmation.Children.Add(DetailText($"{T("Вкупно за креирање", "Total to create")}: {candidates.Sum(invoice => D(invoice, "total_amount")):N2} MKD", 16));
                ContentDialog confirm = new()
                {
                    XamlRoot = XamlRoot,
                    Title = $"{T("Креирај фактури", "Create invoices")} • {period:MM.yyyy}",
                    Content = new ScrollViewer
                    {
                        Content = confirmation,
                        MaxHeight = 500,
                        VerticalScrollBarVisibility = ScrollBarVisibility.Auto,
                    },
                    PrimaryButtonText = T("Креирај", "Create"),
                    CloseButtonText = T("Откажи", "Cancel"),
                    DefaultButton = ContentDialogButton.Close,
                };
                // Cancelling returns null and caches nothing.
                if (await confirm.ShowAsync() != ContentDialogResult.Primary) return null;
                // The payload copies the period and entrance fields, adds the preview hash and a
                // fresh request_id, and is stored before sending so that a later retry reuses it.
                payload = (JObject)current.DeepClone();
                payload["preview_hash"] = S(preview, "preview_hash");
                payload["request_id"] = Guid.NewGuid().ToString();
                _pendingIssues[key] = payload;
            }
            JObject result;
            try
            {
                result = await _gateway.HousingAsync(_connection, "billing_issue", buildingId.Value, payload);
            }
            catch (InvalidOperationException)
            {
                // An InvalidOperationException drops the cached payload so the next attempt starts
                // from a new preview; other exceptions leave it for a resend.
                _pendingIssues.Remove(key);
                throw;
            }
            // On success the cache entry is cleared and data reloaded before the created and
            // skipped counts are reported.
            _pendingIssues.Remove(key);
            await LoadAsync();
            return $"{T("Креирани", "Created")}: {I(result, "issued_count")} • {T("Прескокнати веќе креирани", "Skipped existing")}: {I(result, "skipped_count")}";
        }
        finally
        {
            _issuing = false;
            _monthSelector.IsEnabled = _entrances.IsEnabled = true;
            // Listeners are told whether an entrance is still selected once the selectors are
            // unlocked.
            EntranceSelectionChanged?.Invoke(SelectedEntranceId is not null);
        }
    }
}
