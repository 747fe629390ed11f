/*
 * Fills a panel with the building's readiness checks fetched from the gateway: a count of missing
 * items, one entry per check, and a closing note.
 */
using System;
using System.Linq;
using System.Threading.Tasks;
using BrileTra.Services;
using Microsoft.UI.Xaml;
using Microsoft.UI.Xaml.Controls;
using Newtonsoft.Json.Linq;

namespace BrileTra.Views;

public sealed partial class HousingWorkspaceView
{
    private async Task LoadReadinessAsync(StackPanel results)
    {
        var r = await _gateway.HousingAsync(_connection, "readiness", _building.ID);
        // The panel is cleared only after the fetch completes, so a failed request leaves the
        // earlier results in place.
        results.Children.Clear();
        Detail(results, T("За дополнување со реални податоци/докази: ", "Missing actual data/evidence: ") + I(r, "missing_count"));
        foreach (var x in A(r, "checks").OfType<JObject>())
        {
            var label = HousingReadinessNavigation.Label(x, _localization);
            if (x.Value<bool>("ready"))
                Detail(results, $"{T("Заведено", "Recorded")} · {label}\n{S(x, "legal_basis")}");
            else
            {
                // The code is copied into a local for each check, so each link's handler opens its
                // own check.
                var code = S(x, "code");
                var l = new Microsoft.UI.Xaml.Controls.HyperlinkButton
                {
                    Content = new TextBlock { Text = T("Недостига", "Missing") + " · " + label, TextWrapping = TextWrapping.Wrap },
                    HorizontalAlignment = HorizontalAlignment.Stretch,
                    HorizontalContentAlignment = HorizontalAlignment.Left
                };
                // Clicking an unready check's link passes its code to
                // HousingReadinessNavigation.OpenAsync, wrapped in Run.
                l.Click += async (_, __) => await Run(() => HousingReadinessNavigation.OpenAsync(_localization, _gateway, _connection, _building.ID, code, _window));
                results.Children.Add(l);
                Detail(results, S(x, "legal_basis"));
            }
        }
        // The closing note is built from note_mk and note_en in the same way as the fixed texts.
        Detail(results, T(S(r, "note_mk"), S(r, "note_en")));
    }
}
