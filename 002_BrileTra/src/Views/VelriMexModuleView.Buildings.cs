/*
 * Builds a flyout for editing a building's floor count and construction year, and opens or brings
 * forward per-building child windows. The flyout's save handler sends both values through
 * UpdateBuildingValueAsync one after the other and writes them into the two card text blocks only
 * when both calls report success. The three Open methods each keep at most one window per building
 * ID in a dictionary, activate an existing window instead of creating a second one, and drop the
 * entry when that window closes. Opening or closing a building or workspace window raises
 * BuildingWindowVisibilityChanged and refreshes the building list, and a workspace window also
 * receives the cached audit result when it is current.
 */
using BrileTra.Controls;
using BrileTra.Infrastructure;
using root;
using BrileTra.Models;
using BrileTra.Services;
using Microsoft.UI;
using Microsoft.UI.Xaml;
using Microsoft.UI.Xaml.Automation;
using Microsoft.UI.Xaml.Controls;
using Microsoft.UI.Xaml.Controls.Primitives;
using Microsoft.UI.Xaml.Input;
using Microsoft.UI.Xaml.Media;
using Microsoft.UI.Xaml.Media.Imaging;
using Microsoft.UI.Xaml.Shapes;
using Microsoft.UI.Text;
using Microsoft.UI.Windowing;
using Windows.Graphics;
using Windows.Foundation;
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;

namespace BrileTra.Views;

public sealed partial class VelriMexModuleView
{
    /// <summary>
    /// Returns the flyout without showing it. The two TextBlocks are the card fields that get the
    /// new values after a confirmed save, so they must be the ones showing this building's floors
    /// and year.
    /// </summary>
    private Flyout CreateBuildingContextPanel(
        Managed_Object building,
        TextBlock cardFloorsValue,
        TextBlock cardConstructionYearValue)
    {
        // The panel is created before the flyout so it can sit in the flyout's second grid row and
        // still be filled with the input rows and buttons after the flyout exists.
        var panel = new StackPanel
        {
            Padding = new Thickness(16),
            Spacing = 12
        };
        // The presenter style sets padding, corner radius and border to zero, so the inner
        // 360-wide Border supplies the visible frame and background.
        var flyout = new Flyout
        {
            FlyoutPresenterStyle = new Style(typeof(FlyoutPresenter))
            {
                Setters =
                {
                    new Setter(PaddingProperty, new Thickness(0)),
                    new Setter(CornerRadiusProperty, new CornerRadius(0)),
                    new Setter(BorderThicknessProperty, new Thickness(0)),
                    new Setter(BackgroundProperty, ThemePalette.Brush(this, "VelriMexSurfaceRaisedBrush"))
                }
            },
            Placement = FlyoutPlacementMode.RightEdgeAlignedTop,
            Content = new Border
            {
                Width = 360,
                MinHeight = 226,
                BorderBrush = ThemePalette.AccentBrush(1),
                BorderThickness = new Thickness(1),
                CornerRadius = new CornerRadius(0),
                Child = new Grid
                {
                    Background = ThemePalette.Brush(this, "VelriMexSurfaceRaisedBrush"),
                    RowDefinitions =
                    {
                        new RowDefinition { Height = GridLength.Auto },
                        new RowDefinition()
                    },
                    Children =
                    {
                        new Grid
                        {
                            // Header row: an icon in the auto-width column and the building name
                            // in the remaining column, trimmed with an ellipsis when it is too
                            // long.
                            Height = 48,
                            Padding = new Thickness(16, 0, 16, 0),
                            Background = ThemePalette.AccentBrush(0.18),
                            ColumnDefinitions =
                            {
                                new ColumnDefinition { Width = GridLength.Auto },
                                new ColumnDefinition()
                            },
                            Children =
                            {
                                new FontIcon
                                {
                                    Glyph = "\uE80F",
                                    FontSize = 17,
                                    Foreground = ThemePalette.Brush(this, "VelriMexAccentBrush"),
                                    VerticalAlignment = VerticalAlignment.Center
                                },
                                new TextBlock
                                {
                                    Text = building.Name,
                                    Margin = new Thickness(10, 0, 0, 0),
                                    FontSize = 15,
                                    FontWeight = FontWeights.SemiBold,
                                    Foreground = ThemePalette.Brush(this, "VelriMexTextBrush"),
                                    TextTrimming = TextTrimming.CharacterEllipsis,
                                    VerticalAlignment = VerticalAlignment.Center
                                }.WithGrid(column: 1)
                            }
                        },
                        panel.WithGrid(row: 1)
                    }
                }
            }
        };

        // A missing floor count shows as 1, and stored values are clamped into 1..200, so 250
        // shows as 200 and 0 shows as 1. With InvalidInputOverwritten, typed input outside the
        // range is replaced rather than kept.
        var floors = new NumberBox
        {
            Value = Math.Clamp(building.Floors ?? 1, 1, 200),
            Minimum = 1,
            Maximum = 200,
            SmallChange = 1,
            Height = 34,
            MinHeight = 34,
            SpinButtonPlacementMode = NumberBoxSpinButtonPlacementMode.Inline,
            ValidationMode = NumberBoxValidationMode.InvalidInputOverwritten
        };
        // A missing, zero or negative year becomes NaN, which leaves the box empty. The upper
        // bound is the current year at the moment the flyout is built.
        var constructionYear = new NumberBox
        {
            Value = building.Construction_Year is > 0 ? building.Construction_Year.Value : double.NaN,
            Minimum = 1000,
            Maximum = DateTime.Now.Year,
            SmallChange = 1,
            Height = 34,
            MinHeight = 34,
            SpinButtonPlacementMode = NumberBoxSpinButtonPlacementMode.Hidden,
            ValidationMode = NumberBoxValidationMode.InvalidInputOverwritten
        };
        // A small icon made of two 12×8 outlined rectangles. The first is offset 3 px right and
        // down. The second is drawn on top with the surface background, so it covers part of the
        // first.
        var numberPickerGlyph = new Grid
        {
            Width = 16,
            Height = 12,
            VerticalAlignment = VerticalAlignment.Center,
            Children =
            {
                new Border
                {
                    Width = 12,
                    Height = 8,
                    Margin = new Thickness(3, 3, 0, 0),
                    HorizontalAlignment = HorizontalAlignment.Left,
                    VerticalAlignment = VerticalAlignment.Top,
                    BorderBrush = ThemePalette.Brush(this, "VelriMexMutedTextBrush"),
                    BorderThickness = new Thickness(1),
                    CornerRadius = new CornerRadius(1)
                },
                new Border
                {
                    Width = 12,
                    Height = 8,
                    HorizontalAlignment = HorizontalAlignment.Left,
                    VerticalAlignment = VerticalAlignment.Top,
                    Background = ThemePalette.Brush(this, "VelriMexSurfaceRaisedBrush"),
                    BorderBrush = ThemePalette.Brush(this, "VelriMexMutedTextBrush"),
                    BorderThickness = new Thickness(1),
                    CornerRadius = new CornerRadius(1)
                }
            }
        };
        // Opens the bank accounts window for this building. The flyout stays as it is.
        var accountsButton = new Button
        {
            HorizontalAlignment = HorizontalAlignment.Stretch,
            HorizontalContentAlignment = HorizontalAlignment.Center,
            Content = new StackPanel
            {
                Orientation = Orientation.Horizontal,
                Spacing = 7,
                Children =
                {
                    numberPickerGlyph,
                    new TextBlock { Text = T("Жиро сметки", "Bank accounts") }
                }
            }
        };
        accountsButton.Click += (_, _) =>
        {
            OpenBuildingBankAccountsWindow(building);
        };

        // Label in the auto-width column, with the number box filling the rest of the row. The
        // year row below uses the same layout.
        panel.Children.Add(new Grid
        {
            ColumnSpacing = 10,
            ColumnDefinitions =
            {
                new ColumnDefinition { Width = GridLength.Auto },
                new ColumnDefinition()
            },
            Children =
            {
                new TextBlock { Text = T("Катови", "Floors"), VerticalAlignment = VerticalAlignment.Center },
                floors.WithGrid(column: 1)
            }
        });
        panel.Children.Add(new Grid
        {
            ColumnSpacing = 10,
            ColumnDefinitions =
            {
                new ColumnDefinition { Width = GridLength.Auto },
                new ColumnDefinition()
            },
            Children =
            {
                new TextBlock { Text = T("Година на градба", "Construction year"), VerticalAlignment = VerticalAlignment.Center },
                constructionYear.WithGrid(column: 1)
            }
        });
        var saveButton = new Button
        {
            Height = 36,
            MinHeight = 36,
            HorizontalAlignment = HorizontalAlignment.Stretch,
            HorizontalContentAlignment = HorizontalAlignment.Center,
            Content = new StackPanel
            {
                Orientation = Orientation.Horizontal,
                Spacing = 7,
                Children =
                {
                    new FontIcon { Glyph = "\uE74E", FontSize = 14 },
                    new TextBlock { Text = T("Сними", "Save") }
                }
            }
        };
        AutomationProperties.SetName(saveButton, T("Сними", "Save"));
        // Reads both boxes, saves, and updates the card only when the server confirms both values.
        saveButton.Click += async (_, _) =>
        {
            // An empty box (NaN) becomes null, which clears the stored floor count. Any other
            // value is rounded and kept at 1 or more, so 3.6 is sent as 4.
            double? floorsValue = Double.IsNaN(floors.Value) ? null : Math.Max(1, Math.Round(floors.Value));
            // An empty or non-positive year becomes null. Otherwise the value is rounded, so
            // 1987.4 is sent as 1987.
            double? yearValue = Double.IsNaN(constructionYear.Value) || constructionYear.Value <= 0
                ? null
                : Math.Round(constructionYear.Value);
            // Floors are saved first, then the year. The second call runs even when the first one
            // failed, so one field can be stored while the other is not; the check below reports
            // both together.
            var savedFloors = await UpdateBuildingValueAsync(building, "floors", floorsValue);
            var savedYear = await UpdateBuildingValueAsync(building, "construction_year", yearValue);
            if (!savedFloors.Success || !savedYear.Success)
            {
                // On failure the card and the flyout stay unchanged, so the entered values remain
                // and the user can press Save again.
                await ShowInfoAsync(T(
                    "Записът на промените не беше потвърден от сървъра. Проверете връзката и опитайте отново.",
                    "The changes were not confirmed by the server. Check the connection and try again."));
                return;
            }

            // The "0" format with the invariant culture prints a whole number without group
            // separators, so 1987 shows as 1987. A null value shows EmptyValue.
            cardFloorsValue.Text = floorsValue?.ToString("0", CultureInfo.InvariantCulture) ?? EmptyValue;
            cardConstructionYearValue.Text = yearValue?.ToString("0", CultureInfo.InvariantCulture) ?? EmptyValue;
            // The flyout is hidden only after both values are confirmed and the card is updated.
            flyout.Hide();
        };
        panel.Children.Add(saveButton);
        panel.Children.Add(accountsButton);
        return flyout;
    }

    /// <summary>
    /// Keeps at most one bank accounts window per building ID.
    /// </summary>
    private void OpenBuildingBankAccountsWindow(Managed_Object building)
    {
        // An already open window for this building is brought forward instead of opening a second
        // one.
        if (_buildingBankAccountWindows.TryGetValue(building.ID, out var existingWindow))
        {
            existingWindow.Activate();
            return;
        }

        var countWindow = new BuildingBankAccountsWindow(
            _localization,
            _gateway,
            _connection.User,
            _connection,
            building);
        // The window is registered before it is activated, so a repeated call finds it in the
        // dictionary.
        _buildingBankAccountWindows[building.ID] = countWindow;
        // The reported count is cached per building ID. The building list is rebuilt right away
        // only while the Buildings section is shown; otherwise the cached count is used the next
        // time the view is applied.
        countWindow.AccountCountChanged += (_, count) =>
        {
            _buildingBankAccountCounts[building.ID] = count;
            if (_section == "Buildings")
                ApplyBuildingView();
        };
        // Removing the entry on close lets the next call create a fresh window.
        countWindow.Closed += (_, _) => _buildingBankAccountWindows.Remove(building.ID);
        countWindow.Activate();
    }

    /// <summary>
    /// Returns the existing or the new window so the caller can use it directly.
    /// </summary>
    private BuildingWindow OpenBuildingWindow(Managed_Object building)
    {
        if (_buildingWindows.TryGetValue(building.ID, out var existingWindow))
        {
            // The visibility event is raised with true even when an existing window is reused.
            BuildingWindowVisibilityChanged?.Invoke(true);
            existingWindow.Activate();
            return existingWindow;
        }

        var buildingWindow = new BuildingWindow(_localization, _gateway, _connection.User, _connection, building, false);
        _buildingWindows[building.ID] = buildingWindow;
        // On close the entry is removed and the building view is reapplied whatever the current
        // section is; then the visibility event is raised with false.
        buildingWindow.Closed += (_, _) =>
        {
            _buildingWindows.Remove(building.ID);
            ApplyBuildingView();
            BuildingWindowVisibilityChanged?.Invoke(false);
        };
        BuildingWindowVisibilityChanged?.Invoke(true);
        buildingWindow.Activate();
        // Maximize is called after Activate, so the new window opens maximized.
        buildingWindow.Maximize();
        return buildingWindow;
    }

    /// <summary>
    /// Like OpenBuildingWindow, but for the workspace window, and it also passes in the cached
    /// audit result.
    /// </summary>
    private void OpenBuildingWorkspaceWindow(Managed_Object building)
    {
        if (_buildingWorkspaceWindows.TryGetValue(building.ID, out var existingWindow))
        {
            BuildingWindowVisibilityChanged?.Invoke(true);
            // When the audit is current and this building has a cached result, it is passed again
            // to the existing window before activation, so a reopened window shows the latest
            // audit.
            if (_buildingAuditCurrent && _buildingAudits.TryGetValue(building.ID, out var existingAudit))
                existingWindow.SetAuditResult(existingAudit, _buildingAuditCaptured);
            existingWindow.Activate();
            return;
        }

        // The workspace window gets its own LocalizationService. Its language is copied once here
        // from the current language.
        var childLocalization = new LocalizationService();
        childLocalization.SetLanguage(_localization.CurrentLanguage);
        var window = new BuildingWorkspaceWindow(childLocalization, _gateway, _connection.User, _connection, building);
        if (_buildingAuditCurrent && _buildingAudits.TryGetValue(building.ID, out var audit))
            window.SetAuditResult(audit, _buildingAuditCaptured);
        _buildingWorkspaceWindows[building.ID] = window;
        // On close the entry is removed. While the Buildings section is shown, a full RefreshAsync
        // runs; otherwise only the view is reapplied. The visibility event with false is raised
        // after that work finishes.
        window.Closed += async (_, _) =>
        {
            _buildingWorkspaceWindows.Remove(building.ID);
            if (_section == "Buildings")
                await RefreshAsync();
            else
                ApplyBuildingView();
            BuildingWindowVisibilityChanged?.Invoke(false);
        };
        // The visibility event with true is raised before the new window is activated and
        // maximized.
        BuildingWindowVisibilityChanged?.Invoke(true);
        window.Activate();
        window.Maximize();
    }

}
