/*
 * Small helpers for the billing view that decide whether an invoice counts as a draft, build
 * grouping keys and display names from party data, and create wrapped text blocks and fixed-height
 * list row styles.
 */
using System;
using System.Net.Http;
using System.Net.Http.Headers;
using System.Security.Cryptography;
using Windows.Storage;
using BrileTra.Services;
using Microsoft.UI.Xaml;
using Microsoft.UI.Xaml.Controls;
using Newtonsoft.Json.Linq;

namespace BrileTra.Views;

public sealed partial class BillingView : UserControl {
    /// <summary>
    /// Lowercasing first means "Draft" or "PREPARED" also count as drafts.
    /// </summary>
    static bool IsDraft(JObject invoice) { var value = S(invoice, "status").ToLowerInvariant(); return value is "draft" or "prepared" or "in_preparation"; }
    static string BillingUnitKey(JObject party) => "unit:" + I(party, "unit_id");
    /// <summary>
    /// A non-blank company name wins; otherwise name and surname are joined and trimmed, so "Ana"
    /// with an empty surname gives "Ana".
    /// </summary>
    static string PersonName(JObject party) => string.IsNullOrWhiteSpace(S(party, "company_name")) ? (S(party, "name") + " " + S(party, "surname")).Trim() : S(party, "company_name");
    TextBlock DetailText(string text, double size = 14, bool muted = false) => new() { Text = text, FontSize = size, TextWrapping = TextWrapping.Wrap, Foreground = ThemePalette.Brush(this, muted ? "VelriMexMutedTextBrush" : "VelriMexTextBrush") };
    /// <summary>
    /// Height and MinHeight both get the value so rows stay exactly that tall, on top of the
    /// existing item style.
    /// </summary>
    Style CompactRowStyle(double height) => new(typeof(ListViewItem)) {
        BasedOn = _entrances.ItemContainerStyle,
        Setters = { new Setter(HeightProperty, height), new Setter(MinHeightProperty, height) }
    };
}
