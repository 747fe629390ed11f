/*
 * Appends one titled HTML table to a report, with a header cell per column and a row per object
 * under the given key.
 */
using System;
using System.Linq;
using System.Text;
using BrileTra.Services;
using Microsoft.UI.Xaml;
using Microsoft.UI.Xaml.Controls;
using Microsoft.UI.Xaml.Media;
using Newtonsoft.Json.Linq;
using Windows.Storage;

namespace BrileTra.Views;

public sealed partial class HousingWorkspaceView : UserControl
{
    private void AppendReportTable(string title, string key, (string Key, string Mk, string En)[] columns, StringBuilder html, JObject report)
    {
        html.Append("<h2>").Append(Html(title)).Append("</h2><table><tr>");
        foreach (var c in columns) html.Append("<th>").Append(Html(T(c.Mk, c.En))).Append("</th>");
        html.Append("</tr>");
        // Entries that are not JSON objects are skipped. If there are none, only the header row is
        // written.
        foreach (var row in A(report, key).OfType<JObject>())
        {
            html.Append("<tr>");
            foreach (var c in columns)
            {
                var v = row[c.Key]?.ToString() ?? "";
                // Each contact becomes name and surname, phone and email joined by " · ", with
                // blank parts left out. Contacts are separated by "; ".
                if (c.Key == "contacts")
                    v = string.Join("; ", A(row, "contacts").Select(x => string.Join(" · ", new[] { S(x, "name") + " " + S(x, "surname"), S(x, "phone"), S(x, "email") }.Where(i => i.Trim().Length > 0))));
                // Only the value reserve gets the reserve label. Any other value, including an
                // empty one, is shown as regular.
                if (c.Key is "fund" or "fund_kind")
                    v = v == "reserve" ? T("Резервен", "Reserve") : T("Редовен", "Regular");
                html.Append("<td>").Append(Html(v)).Append("</td>");
            }
            html.Append("</tr>");
        }
        html.Append("</table>");
    }
}
