/*
 * Builds the resident card grid for this view, along with shared helpers for card layout,
 * selection, search highlighting, status text and localized strings. ShowResidentCards hides the
 * other panels and clears the grid. It then creates one Border card per resident, wires hover, tap
 * and context-menu handlers, selects the first card, and queues a relayout for once the grid has a
 * measured width. The layout methods derive a column count from the available width and place each
 * child by its index. Search highlighting transliterates text and query to lowercase Latin,
 * matches on that form, and maps the hits back to positions in the original text.
 */
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using System.Text;
using BrileTra.Services;
using Microsoft.UI.Xaml;
using Microsoft.UI.Xaml.Controls;
using Microsoft.UI.Xaml.Media;
using Microsoft.UI.Xaml.Media.Animation;
using Newtonsoft.Json.Linq;
using root;
using WinRT;

namespace BrileTra.Views;

public sealed partial class VelriMexModuleView : UserControl
{
    private void ShowResidentCards(IReadOnlyList<Resident> residents)
    {
        // _records now holds the residents as plain objects, replacing the previous list.
        _records = residents.Cast<object>().ToList();
        // Detaching ItemsSource and collapsing the other panels leaves the resident grid as the
        // only visible content.
        _list.ItemsSource = null;
        _list.Visibility = Visibility.Collapsed;
        _overviewCards.Visibility = Visibility.Collapsed;
        _buildingCards.Visibility = Visibility.Collapsed;
        _invoiceTables.Visibility = Visibility.Collapsed;
        // Old cards and rows are removed, so the selection fields are reset too; they would
        // otherwise point at cards no longer shown.
        _residentCards.Children.Clear();
        _residentCards.RowDefinitions.Clear();
        _selectedResidentCard = null;
        _selectedResident = null;
        _residentCards.Visibility = Visibility.Visible;
        // Rows use the current column count, e.g. 10 residents over 3 columns gives ceil(3.33) = 4
        // rows; UpdateResidentCardLayout may rebuild them later.
        var rows = (int)Math.Ceiling(residents.Count / (double)_residentColumnCount);
        for (var r = 0; r < rows; r++)
        {
            _residentCards.RowDefinitions.Add(new RowDefinition { Height = GridLength.Auto });
        }

        for (var index = 0; index < residents.Count; index++)
        {
            var resident = residents[index];
            // The query is used only to highlight matching text on each card, not to filter
            // residents here.
            var query = _residentSearch.Text?.Trim() ?? string.Empty;
            // The apartment label is the Name of the first entry in _buildings whose ID equals the
            // resident's Object_ID; with no match it falls back to that ID as a number.
            var apartmentCard = _buildings.FirstOrDefault(item => item.ID == resident.Object_ID);
            var apartment = apartmentCard?.Name ?? resident.Object_ID.ToString(CultureInfo.CurrentCulture);
            // Card layout: row 0 holds the icon and name, the star-sized row 1 the identity block,
            // and row 2 the amounts; column 0 sizes to the icon.
            var content = new Grid { RowSpacing = 12, ColumnSpacing = 12 };
            content.RowDefinitions.Add(new RowDefinition { Height = GridLength.Auto });
            content.RowDefinitions.Add(new RowDefinition());
            content.RowDefinitions.Add(new RowDefinition { Height = GridLength.Auto });
            content.ColumnDefinitions.Add(new ColumnDefinition { Width = GridLength.Auto });
            content.ColumnDefinitions.Add(new ColumnDefinition());

            content.Children.Add(new FontIcon
            {
                Glyph = "\uE716",
                FontSize = 22,
                Foreground = ThemePalette.Brush(this, "VelriMexAccentBrush"),
                HorizontalAlignment = HorizontalAlignment.Left,
                VerticalAlignment = VerticalAlignment.Center
            });
            // The title lands in row 0 by default and column 1, beside the icon.
            var title = HighlightedText(resident.Display_Name, query, 17, Microsoft.UI.Text.FontWeights.SemiBold, null);
            title.VerticalAlignment = VerticalAlignment.Center;
            title.TextWrapping = TextWrapping.Wrap;
            Grid.SetColumn(title, 1);
            content.Children.Add(title);

            // Left column: apartment, house number and phone; the auto-width right column holds
            // status and ID.
            var identity = new Grid { ColumnSpacing = 10, VerticalAlignment = VerticalAlignment.Bottom };
            identity.ColumnDefinitions.Add(new ColumnDefinition());
            identity.ColumnDefinitions.Add(new ColumnDefinition { Width = GridLength.Auto });
            var apartmentStack = new StackPanel { Spacing = 4 };
            var apartmentLine = HighlightedText($"{apartment} / {resident.House_Number}", query, 14,
                Microsoft.UI.Text.FontWeights.Normal, ThemePalette.Brush(this, "VelriMexMutedTextBrush"));
            apartmentLine.TextWrapping = TextWrapping.Wrap;
            apartmentStack.Children.Add(apartmentLine);
            // The phone is masked before highlighting, so search hits are shown against the masked
            // text, not the stored number.
            apartmentStack.Children.Add(HighlightedText(MaskResidentPhone(resident.Phone), query, 13,
                Microsoft.UI.Text.FontWeights.Normal, ThemePalette.Brush(this, "VelriMexMutedTextBrush")));
            identity.Children.Add(apartmentStack);

            var status = new StackPanel { Spacing = 4, HorizontalAlignment = HorizontalAlignment.Right };
            status.Children.Add(new TextBlock
            {
                Text = resident.Archived ? T("Архивиран", "Archived") : T("Активен", "Active"),
                FontSize = 12,
                FontWeight = Microsoft.UI.Text.FontWeights.SemiBold,
                HorizontalAlignment = HorizontalAlignment.Right,
                Foreground = ThemePalette.Brush(this, resident.Archived ? "VelriMexMutedTextBrush" : "VelriMexAccentBrush")
            });
            var idLine = HighlightedText($"#{resident.ID}", query, 12, Microsoft.UI.Text.FontWeights.Normal,
                ThemePalette.Brush(this, "VelriMexMutedTextBrush"));
            idLine.HorizontalAlignment = HorizontalAlignment.Right;
            status.Children.Add(idLine);
            Grid.SetColumn(status, 1);
            identity.Children.Add(status);
            Grid.SetRow(identity, 1);
            Grid.SetColumnSpan(identity, 2);
            content.Children.Add(identity);

            var amounts = new Grid { ColumnSpacing = 18 };
            amounts.ColumnDefinitions.Add(new ColumnDefinition());
            amounts.ColumnDefinitions.Add(new ColumnDefinition());
            // Totals are looked up by resident ID; a resident missing from either dictionary shows
            // 0.
            var charged = FinancialAmount(T("Задолжено", "charged"),
                _residentCharged.GetValueOrDefault(resident.ID));
            amounts.Children.Add(charged);
            var paid = FinancialAmount(T("Раздолжено", "paid"),
                _residentDischarged.GetValueOrDefault(resident.ID));
            Grid.SetColumn(paid, 1);
            amounts.Children.Add(paid);
            Grid.SetRow(amounts, 2);
            Grid.SetColumnSpan(amounts, 2);
            content.Children.Add(amounts);

            // Archived residents are dimmed to 0.68 opacity and also get the archived surface
            // brush.
            content.Opacity = resident.Archived ? 0.68 : 1;
            // RenderTransformOrigin at (0.5, 0.5) makes hover scaling grow from the center;
            // AnimateCard needs RenderTransform to be a ScaleTransform.
            var card = new Border
            {
                MinHeight = 172,
                Padding = new Thickness(20),
                Background = ThemePalette.Brush(this, resident.Archived ? "VelriMexArchivedSurfaceBrush" : "VelriMexSurfaceRaisedBrush"),
                BorderBrush = ThemePalette.AccentBrush(0.42),
                BorderThickness = new Thickness(1),
                CornerRadius = new CornerRadius(16),
                RenderTransformOrigin = new Windows.Foundation.Point(0.5, 0.5),
                RenderTransform = new ScaleTransform { ScaleX = 1, ScaleY = 1 },
                Child = content
            };
            // Hover scales the card to 1.018 (1.8% larger), and leaving scales it back to 1.
            card.PointerEntered += (_, _) => AnimateCard(card, 1.018);
            card.PointerExited += (_, _) => AnimateCard(card, 1);
            // Each lambda captures this iteration's card and resident, so every handler acts on
            // its own card.
            card.Tapped += (_, _) => SelectResidentCard(card, resident);
            card.ContextFlyout = CreateResidentContextMenu(card, resident);
            // Placement follows the index: with 3 columns, index 7 goes to column 1, row 2.
            Grid.SetColumn(card, index % _residentColumnCount);
            Grid.SetRow(card, index / _residentColumnCount);
            _residentCards.Children.Add(card);

            // Selecting the first card keeps _selectedResident set whenever the list is non-empty;
            // with no residents it stays null.
            if (index == 0)
            {
                SelectResidentCard(card, resident);
            }
        }
        SetStatus(F("Записи: {0}", "Records: {0}", residents.Count), false);
        // Deferred through the dispatcher so it runs after layout; ActualWidth may still be 0 now,
        // and UpdateResidentCardLayout returns early on 0.
        DispatcherQueue.TryEnqueue(() => UpdateResidentCardLayout(_residentCards.ActualWidth));
    }

    /// <summary>
    /// The menu is a non-interactive header with the resident's name, a separator and an Edit item
    /// at index 2, which the Click handler below relies on.
    /// </summary>
    private MenuFlyout CreateResidentContextMenu(Border card, Resident resident)
    {
        var menu = new MenuFlyout
        {
            Items =
            {
                new MenuFlyoutItem
                {
                    // Hit testing and tab stop are off, so this item only labels the menu.
                    Text = resident.Display_Name,
                    IsHitTestVisible = false,
                    IsTabStop = false,
                    Foreground = new SolidColorBrush(Windows.UI.Color.FromArgb(255, 240, 240, 200)),
                    Icon = new FontIcon
                    {
                        Glyph = "\uE77B",
                        Foreground = ThemePalette.AccentBrush(1),
                        FontSize = 24,
                        Width = 24,
                        Height = 24
                    }
                },
                new MenuFlyoutSeparator(),
                new MenuFlyoutItem
                {
                    Text = T("Измени", "Edit"),
                    Icon = new FontIcon { Glyph = "\uE70F" }
                }
            }
        };
        ((MenuFlyoutItem)menu.Items[2]).Click += async (_, _) => await EditResidentAsync();
        // EditResidentAsync gets no argument; selecting on Opening sets _selectedResident to this
        // card's resident before Edit can be clicked.
        menu.Opening += (_, _) => SelectResidentCard(card, resident);
        return menu;
    }

    /// <summary>
    /// Columns = floor((width + spacing) / (340 + spacing)), clamped to 1..5; adding one spacing
    /// covers n columns having n-1 gaps. E.g. width 1100, spacing 12: 1112 / 352 = 3.16, so 3
    /// columns.
    /// </summary>
    private void UpdateBuildingCardLayout(double availableWidth)
    {
        if (availableWidth <= 0) return;
        var spacing = _buildingCards.ColumnSpacing;
        var columns = Math.Clamp((int)Math.Floor((availableWidth + spacing) / (340 + spacing)), 1, 5);
        // Skips the rebuild when neither the column count nor the grid changed, which is the
        // common case on repeated size changes.
        if (_buildingColumnCount == columns && _buildingCards.ColumnDefinitions.Count == columns) return;
        _buildingColumnCount = columns;
        _buildingCards.ColumnDefinitions.Clear();
        for (var i = 0; i < columns; i++) _buildingCards.ColumnDefinitions.Add(new ColumnDefinition());
        _buildingCards.RowDefinitions.Clear();
        var rows = (int)Math.Ceiling(_buildingCards.Children.Count / (double)columns);
        for (var r = 0; r < rows; r++) _buildingCards.RowDefinitions.Add(new RowDefinition { Height = GridLength.Auto });
        // Children are re-placed in their existing order; any child that isn't a FrameworkElement
        // keeps its old cell.
        for (var index = 0; index < _buildingCards.Children.Count; index++)
        {
            if (_buildingCards.Children[index] is not FrameworkElement child) continue;
            Grid.SetColumn(child, index % columns);
            Grid.SetRow(child, index / columns);
        }
    }

    /// <summary>
    /// Same scheme as the building grid, with a 280 minimum card width and at most 4 columns. E.g.
    /// width 900, spacing 12: 912 / 292 = 3.12, so 3 columns.
    /// </summary>
    private void UpdateResidentCardLayout(double availableWidth)
    {
        if (availableWidth <= 0) return;
        var spacing = _residentCards.ColumnSpacing;
        var columns = Math.Clamp((int)Math.Floor((availableWidth + spacing) / (280 + spacing)), 1, 4);
        if (_residentColumnCount == columns && _residentCards.ColumnDefinitions.Count == columns) return;
        _residentColumnCount = columns;
        _residentCards.ColumnDefinitions.Clear();
        for (var i = 0; i < columns; i++) _residentCards.ColumnDefinitions.Add(new ColumnDefinition());
        _residentCards.RowDefinitions.Clear();
        // Rows are rebuilt because their count depends on the new column count.
        var rows = (int)Math.Ceiling(_residentCards.Children.Count / (double)columns);
        for (var r = 0; r < rows; r++) _residentCards.RowDefinitions.Add(new RowDefinition { Height = GridLength.Auto });
        for (var index = 0; index < _residentCards.Children.Count; index++)
        {
            if (_residentCards.Children[index] is not FrameworkElement child) continue;
            Grid.SetColumn(child, index % columns);
            Grid.SetRow(child, index / columns);
        }
    }

    /// <summary>
    /// Stacks a muted label over the amount, formatted N2 in the current culture and right-aligned;
    /// 1234.5 shows as "1,234.50" under en-US.
    /// </summary>
    private StackPanel FinancialAmount(string label, decimal amount)
    {
        var panel = new StackPanel { Spacing = 3 };
        panel.Children.Add(new TextBlock
        {
            Text = label,
            FontSize = 12,
            Foreground = ThemePalette.Brush(this, "VelriMexMutedTextBrush")
        });
        panel.Children.Add(new TextBlock
        {
            Text = amount.ToString("N2", CultureInfo.CurrentCulture),
            FontSize = 16,
            FontWeight = Microsoft.UI.Text.FontWeights.SemiBold,
            HorizontalAlignment = HorizontalAlignment.Stretch,
            TextAlignment = TextAlignment.Right
        });
        return panel;
    }

    /// <summary>
    /// Resets only a different previous card to the thin border, so reselecting the same card keeps
    /// its highlight.
    /// </summary>
    private void SelectResidentCard(Border card, Resident resident)
    {
        if (_selectedResidentCard is not null && !ReferenceEquals(_selectedResidentCard, card))
        {
            _selectedResidentCard.BorderBrush = ThemePalette.AccentBrush(0.42);
            _selectedResidentCard.BorderThickness = new Thickness(1);
        }
        _selectedResidentCard = card;
        _selectedResident = resident;
        card.BorderBrush = ThemePalette.AccentBrush(1);
        card.BorderThickness = new Thickness(2);
    }

    /// <summary>
    /// A null value becomes empty. A blank query or no match yields plain Text; otherwise the block
    /// is built from Runs that alternate plain and orange semibold segments.
    /// </summary>
    private TextBlock HighlightedText(string value, string query, double fontSize,
        Windows.UI.Text.FontWeight fontWeight, Brush? foreground = null)
    {
        var safeValue = value ?? string.Empty;
        var text = new TextBlock { FontSize = fontSize, FontWeight = fontWeight };
        if (foreground is not null) text.Foreground = foreground;
        if (string.IsNullOrWhiteSpace(query))
        {
            text.Text = safeValue;
            return text;
        }

        var matches = FindSearchMatches(safeValue, query);
        if (matches.Count == 0)
        {
            text.Text = safeValue;
            return text;
        }

        // The cursor marks the end of the last emitted segment; the matches arrive ascending and
        // non-overlapping, so each slice is valid.
        var cursor = 0;
        foreach (var match in matches)
        {
            if (match.Start > cursor)
            {
                text.Inlines.Add(new Microsoft.UI.Xaml.Documents.Run { Text = safeValue[cursor..match.Start] });
            }
            text.Inlines.Add(new Microsoft.UI.Xaml.Documents.Run
            {
                Text = safeValue.Substring(match.Start, match.Length),
                Foreground = new SolidColorBrush(Microsoft.UI.Colors.Orange),
                FontWeight = Microsoft.UI.Text.FontWeights.SemiBold
            });
            cursor = match.Start + match.Length;
        }
        if (cursor < safeValue.Length)
        {
            text.Inlines.Add(new Microsoft.UI.Xaml.Documents.Run { Text = safeValue[cursor..] });
        }
        return text;
    }

    internal static bool SearchMatches(string value, string query)
    {
        return FindSearchMatches(value ?? string.Empty, query).Count > 0;
    }

    /// <summary>
    /// Returns start and length pairs in the original text, found by matching transliterated forms.
    /// </summary>
    internal static List<(int Start, int Length)> FindSearchMatches(string text, string query)
    {
        var normalizedQuery = Transliterate(query);
        if (string.IsNullOrWhiteSpace(text) || string.IsNullOrWhiteSpace(normalizedQuery))
        {
            return [];
        }

        // sourceIndexes maps each normalized character back to its source index; multi-letter
        // outputs repeat the index, e.g. "ш" becomes "sh" and adds its index twice.
        var sourceIndexes = new List<int>();
        var normalizedText = new StringBuilder();
        for (var index = 0; index < text.Length; index++)
        {
            var normalized = TransliterateCharacter(text[index]);
            normalizedText.Append(normalized);
            for (var repeat = 0; repeat < normalized.Length; repeat++)
            {
                sourceIndexes.Add(index);
            }
        }

        var result = new List<(int Start, int Length)>();
        var searchIndex = 0;
        var haystack = normalizedText.ToString();
        while (searchIndex < haystack.Length)
        {
            // Both sides are lowercased and transliterated, so the ordinal search ignores case and
            // script: query "sh" finds "ш".
            var normalizedIndex = haystack.IndexOf(normalizedQuery, searchIndex, StringComparison.Ordinal);
            if (normalizedIndex < 0) break;
            // A hit inside a multi-letter expansion widens to the whole source character. E.g.
            // text "Шо" normalizes to "sho"; query "ho" hits at 1, giving start 0 and end
            // sourceIndexes[2] + 1 = 2, i.e. all of "Шо".
            var start = sourceIndexes[normalizedIndex];
            var end = sourceIndexes[normalizedIndex + normalizedQuery.Length - 1] + 1;
            // Widening can make a hit start inside the previous hit's source span; such hits are
            // dropped so HighlightedText receives non-overlapping ranges.
            if (result.Count == 0 || start >= result[^1].Start + result[^1].Length)
            {
                result.Add((start, end - start));
            }
            // The search resumes after the whole hit, so "aaa" searched for "aa" yields one match.
            searchIndex = normalizedIndex + normalizedQuery.Length;
        }
        return result;
    }

    /// <summary>
    /// Normalizes a whole string one character at a time, exactly as FindSearchMatches does for the
    /// text side.
    /// </summary>
    private static string Transliterate(string value)
    {
        var result = new StringBuilder();
        foreach (var source in value)
        {
            result.Append(TransliterateCharacter(source));
        }

        return result.ToString();
    }

    /// <summary>
    /// Lowercases invariantly, then maps Cyrillic letters and the Latin č, ć, š, ž to ASCII
    /// sequences; both ć and č become "ch", so one query finds either. Any other character is only
    /// lowercased.
    /// </summary>
    private static string TransliterateCharacter(char value) => char.ToLowerInvariant(value) switch
    {
        'а' => "a",
        'б' => "b",
        'в' => "v",
        'г' => "g",
        'д' => "d",
        'ѓ' => "gj",
        'е' => "e",
        'ж' => "zh",
        'з' => "z",
        'ѕ' => "dz",
        'и' => "i",
        'ј' => "j",
        'к' => "k",
        'л' => "l",
        'љ' => "lj",
        'м' => "m",
        'н' => "n",
        'њ' => "nj",
        'о' => "o",
        'п' => "p",
        'р' => "r",
        'с' => "s",
        'т' => "t",
        'ќ' => "kj",
        'у' => "u",
        'ф' => "f",
        'х' => "h",
        'ц' => "c",
        'ч' => "ch",
        'џ' => "dzh",
        'ш' => "sh",
        'č' => "ch",
        'ć' => "ch",
        'š' => "sh",
        'ž' => "zh",
        _ => char.ToLowerInvariant(value).ToString()
    };

    /// <summary>
    /// Same single-selection pattern as residents, tracking the building card and its object.
    /// </summary>
    private void SelectBuildingCard(Border card, Managed_Object building)
    {
        if (_selectedBuildingCard is not null && !ReferenceEquals(_selectedBuildingCard, card))
        {
            _selectedBuildingCard.BorderBrush = ThemePalette.AccentBrush(0.42);
            _selectedBuildingCard.BorderThickness = new Thickness(1);
        }
        _selectedBuildingCard = card;
        _selectedBuilding = building;
        card.BorderBrush = ThemePalette.AccentBrush(1);
        card.BorderThickness = new Thickness(2);
    }

    /// <summary>
    /// Overview cards keep only the selected Border; no record is stored with them.
    /// </summary>
    private void SelectOverviewCard(Border card)
    {
        if (_selectedOverviewCard is not null && !ReferenceEquals(_selectedOverviewCard, card))
        {
            _selectedOverviewCard.BorderBrush = ThemePalette.AccentBrush(0.42);
            _selectedOverviewCard.BorderThickness = new Thickness(1);
        }
        _selectedOverviewCard = card;
        card.BorderBrush = ThemePalette.AccentBrush(1);
        card.BorderThickness = new Thickness(2);
    }

    /// <summary>
    /// Does nothing without a ScaleTransform. Each 120 ms animation sets only To, so it starts from
    /// the current scale and a quick enter and exit reverses smoothly.
    /// </summary>
    private static void AnimateCard(Border card, double targetScale)
    {
        if (card.RenderTransform is not ScaleTransform transform) return;
        var duration = new Microsoft.UI.Xaml.Duration(TimeSpan.FromMilliseconds(120));
        var scaleX = new DoubleAnimation
        {
            To = targetScale,
            Duration = duration,
            EnableDependentAnimation = true
        };
        var scaleY = new DoubleAnimation
        {
            To = targetScale,
            Duration = duration,
            EnableDependentAnimation = true
        };
        Storyboard.SetTarget(scaleX, transform);
        Storyboard.SetTarget(scaleY, transform);
        Storyboard.SetTargetProperty(scaleX, nameof(ScaleTransform.ScaleX));
        Storyboard.SetTargetProperty(scaleY, nameof(ScaleTransform.ScaleY));
        var storyboard = new Storyboard();
        storyboard.Children.Add(scaleX);
        storyboard.Children.Add(scaleY);
        storyboard.Begin();
    }

    /// <summary>
    /// While busy, the indicator runs and the whole control is disabled, blocking input until
    /// SetBusy(false).
    /// </summary>
    private void SetBusy(bool value)
    {
        _busy.IsActive = value;
        IsEnabled = !value;
    }

    /// <summary>
    /// Error messages use the error brush; all others use the muted text brush.
    /// </summary>
    private void SetStatus(string message, bool error = false)
    {
        _status.Text = message;
        _status.Foreground = ThemePalette.Brush(this, error ? "VelriMexErrorBrush" : "VelriMexMutedTextBrush");
    }

    /// <summary>
    /// T and F hand both the mk and en texts to _localization, which chooses between them.
    /// </summary>
    private string T(string mk, string en) => _localization.Translate(mk, en);
    private string F(string mk, string en, params object[] arguments) => _localization.Format(mk, en, arguments);
    /// <summary>
    /// A missing or null field reads as 0.
    /// </summary>
    private static int Integer(JObject row, string name) => row.Value<int?>(name) ?? 0;
}
