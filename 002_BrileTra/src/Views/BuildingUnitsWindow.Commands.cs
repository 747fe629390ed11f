/*
 * Runs the unit, party and lease commands of the building units window, wires the filter and scope
 * controls, and builds the form controls used by the editors. Most command handlers first check
 * that a unit is selected and, where it matters, not archived. They then gather input through an
 * editor dialog or a confirmation and run the service calls inside ExecuteMutationAsync. That
 * method sets the busy state, reports any exception in the message bar, and reloads the registry
 * with the affected unit's ID so that unit can be selected again. Filter and scope handlers store
 * the chosen tag and reapply the unit filter, and the scope helpers match units to an entrance or
 * floor by ID or, failing that, by text. The layout helpers at the end build headers, grids and
 * inputs, and read decimal and option values back.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;
using BrileTra.Models;
using BrileTra.Services;
using Microsoft.UI.Xaml;
using Microsoft.UI.Xaml.Controls;
using Microsoft.UI.Xaml.Input;
using Windows.ApplicationModel.DataTransfer;

namespace BrileTra.Views;

public sealed partial class BuildingUnitsWindow
{
    /// <summary>
    /// Returns false only when validation fails. It returns true once ExecuteMutationAsync has been
    /// called, including when that call skipped the work because another mutation was running, or
    /// when it caught an exception and showed it.
    /// </summary>
    private async Task<bool> SaveDirectUnitEditAsync(BuildingUnitRecord updated)
    {
        if (string.IsNullOrWhiteSpace(updated.UnitNumber))
        {
            ShowError(T("Внесете број или ознака на елементот.", "Enter the unit number or label."));
            return false;
        }

        // Archived units and the unit itself are ignored, so the number of an archived unit can be
        // reused. Units clash only when the legal part kind, the entrance ID (two null IDs count
        // as equal) and the normalized number all match.
        if (_registry.Units.Any(existing =>
            !existing.IsArchived &&
            existing.ID != updated.ID &&
            existing.LegalPartKind == updated.LegalPartKind &&
            NormalizeUnitKey(existing.UnitNumber) == NormalizeUnitKey(updated.UnitNumber) &&
            existing.EntranceID == updated.EntranceID))
        {
            ShowError(T("Веќе постои активен елемент со истиот влез и број.", "An active unit with the same entrance and number already exists."));
            return false;
        }

        // The reload receives this ID so the saved unit is selected again.
        var unitId = updated.ID;
        await ExecuteMutationAsync(async () =>
        {
            await _service.UpdateUnitAsync(updated);
            await LoadRegistryAsync(unitId);
        });
        return true;
    }

    private async Task EditSelectedUnitAsync()
    {
        // Archived units are read-only here. A null result from the editor below means the dialog
        // was cancelled.
        if (_selectedUnit == null || _selectedUnit.IsArchived)
            return;

        var edited = await ShowUnitEditorAsync(_selectedUnit);
        if (edited == null)
            return;

        await ExecuteMutationAsync(async () =>
        {
            await _service.UpdateUnitAsync(edited);
            await LoadRegistryAsync(edited.ID);
        });
    }

    private async void ArchiveUnitButton_Click(object sender, RoutedEventArgs e)
    {
        // Because of short-circuiting, the confirmation is only shown when an active unit is
        // selected.
        if (_selectedUnit == null || _selectedUnit.IsArchived ||
            !await ConfirmAsync(T("Да се архивира посебниот дел? Сопствениците и договорите ќе останат во историјата.", "Archive this unit? Owners and agreements will remain in history.")))
        {
            return;
        }

        // The ID is read before the mutation so the reload can find the unit again after it has
        // been archived.
        var unitId = _selectedUnit.ID;
        await ExecuteMutationAsync(async () =>
        {
            await _service.ArchiveUnitAsync(_selectedUnit);
            await LoadRegistryAsync(unitId);
        });
    }
    private async void AddPartyButton_Click(object sender, RoutedEventArgs e)
    {
        if (_selectedUnit == null || _selectedUnit.IsArchived)
            return;

        await EditPartyAsync(null);
    }

    private async void AddTenantButton_Click(object sender, RoutedEventArgs e)
    {
        if (_selectedUnit == null || _selectedUnit.IsArchived)
            return;
        await AddLeaseFromTenantAsync();
    }

    /// <summary>
    /// Runs two dialogs in turn: pick a tenant, then edit the new lease (a null existing lease
    /// means create).
    /// </summary>
    private async Task AddLeaseFromTenantAsync()
    {
        if (_selectedUnit == null)
            return;

        var tenant = await SelectTenantForLeaseAsync(_selectedUnit);
        // _selectedUnit is checked again after each awaited dialog, because the selection field
        // can change while a dialog is open.
        if (tenant == null || _selectedUnit == null)
            return;

        var lease = await ShowLeaseEditorAsync(tenant, null);
        if (lease == null || _selectedUnit == null)
            return;

        var unitId = _selectedUnit.ID;
        await ExecuteMutationAsync(async () =>
        {
            // The tenant link is set on the lease just before saving, so the editor result does
            // not need to carry it.
            lease.TenantPartyID = tenant.ID;
            await _service.SaveLeaseAsync(_building.ID, lease);
            // Saving a lease also marks the unit as "rented". The extra unit update is sent only
            // when the status actually changes.
            if (_selectedUnit.UsageStatus != "rented")
            {
                _selectedUnit.UsageStatus = "rented";
                await _service.UpdateUnitAsync(_selectedUnit);
            }
            await LoadRegistryAsync(unitId);
        });
    }

    private async void EditPartyButton_Click(object sender, RoutedEventArgs e)
    {
        // Only buttons whose Tag is a party list item flagged CanChange act. Any other sender is
        // ignored.
        if (sender is not Button { Tag: BuildingUnitPartyListItem { CanChange: true } item })
            return;

        await EditPartyAsync(item.Record);
    }

    /// <summary>
    /// A null existing record means a new party is being added. Otherwise the given party record is
    /// edited.
    /// </summary>
    private async Task EditPartyAsync(BuildingUnitPartyRecord? existing)
    {
        if (_selectedUnit == null)
            return;

        // The role and invoice-holder flag are read before the dialog, because the comparisons
        // below need the values as they were before editing.
        var originalRole = existing?.Role;
        var wasInvoiceHolder = existing?.IsInvoiceHolder ?? false;
        var result = await ShowPartyEditorAsync(_selectedUnit, existing);
        if (result == null)
            return;

        var selectedUnitId = _selectedUnit.ID;
        await ExecuteMutationAsync(async () =>
        {
            if (existing == null)
            {
                // A new party is saved through ArchiveActiveRoleAsync and then passed to
                // InvoiceHolderTracker for the same unit.
                await _service.ArchiveActiveRoleAsync(result.Party, result.RightDescription, result.FromDate, selectedUnitId);
                await InvoiceHolderTracker.SaveSingleHolderAsync(_service, _building.ID, result.Party, selectedUnitId);
            }
            else if (originalRole == "nositel" && result.Party.Role != originalRole &&
                     await ConfirmHistoricalRoleChangeAsync())
            {
                // This branch runs only for a party whose role was "nositel", whose role changed,
                // and when the user confirms. That confirmation is awaited inside the mutation,
                // while the window is busy. If the user declines, the edit falls through to the
                // plain update below.
                await _service.EditHistoricalOwnerAsync(result.Party, result.RightDescription, result.FromDate, selectedUnitId);
                await InvoiceHolderTracker.SaveSingleHolderAsync(_service, _building.ID, result.Party, selectedUnitId);
                // After the historical edit, leases whose tenant links point to this party are
                // archived for the unit.
                await _service.ArchiveHistoricalLeasesWithTenantLinksAsync(selectedUnitId, result.Party.ID);
            }
            else
            {
                await _service.UpdatePartyAsync(result.Party, result.RightDescription, result.FromDate, selectedUnitId);
                // The single-holder save runs only when an active "nositel" party has just become
                // invoice holder. Example: a party that was already the holder before the edit
                // skips it.
                if (result.Party.Role == "nositel" && result.Party.IsActive && result.Party.IsInvoiceHolder && !wasInvoiceHolder)
                    await InvoiceHolderTracker.SaveSingleHolderAsync(_service, _building.ID, result.Party, selectedUnitId);
            }

            await LoadRegistryAsync(selectedUnitId);
        });
    }

    private async void ArchivePartyButton_Click(object sender, RoutedEventArgs e)
    {
        // Uses the same CanChange guard as editing, plus a confirmation that is shown only when a
        // unit is selected.
        if (sender is not Button { Tag: BuildingUnitPartyListItem { CanChange: true } item } || _selectedUnit == null ||
            !await ConfirmAsync(T("Да се затвори оваа улога и да остане во историјата?", "Close this role and keep it in history?")))
            return;

        var unitId = _selectedUnit.ID;
        await ExecuteMutationAsync(async () =>
        {
            await _service.ArchivePartyAsync(item.Record, unitId);
            await LoadRegistryAsync(unitId);
        });
    }

    private async void EditLeaseButton_Click(object sender, RoutedEventArgs e)
    {
        if (sender is not Button { Tag: BuildingUnitLeaseListItem { CanChange: true } item } || _selectedUnit == null)
            return;

        // The lease's tenant is looked up among the selected unit's parties by TenantPartyID. If
        // the tenant is not found, an error is shown and the editor is not opened.
        var tenant = _selectedUnit.Parties.FirstOrDefault(party => party.ID == item.Record.TenantPartyID);
        if (tenant == null)
        {
            ShowError(T("Закупецот поврзан со договорот не е пронајден.", "The tenant linked to this agreement was not found."));
            return;
        }

        var edited = await ShowLeaseEditorAsync(tenant, item.Record);
        if (edited == null)
            return;

        var unitId = _selectedUnit.ID;
        await ExecuteMutationAsync(async () =>
        {
            await _service.SaveLeaseAsync(_building.ID, edited);
            await LoadRegistryAsync(unitId);
        });
    }

    private async void ArchiveLeaseButton_Click(object sender, RoutedEventArgs e)
    {
        if (sender is not Button { Tag: BuildingUnitLeaseListItem { CanChange: true } item } || _selectedUnit == null ||
            !await ConfirmAsync(T("Да се архивира договорот за закуп?", "Archive this lease agreement?")))
            return;

        var unitId = _selectedUnit.ID;
        await ExecuteMutationAsync(async () =>
        {
            await _service.ArchiveLeaseAsync(item.Record);
            await LoadRegistryAsync(unitId);
        });
    }

    /// <summary>
    /// Mutations are not queued: a call made while _isBusy is set returns without running its
    /// action. A successful run closes the message bar so an earlier error disappears. Any
    /// exception, including one from the reload inside the action, is shown as an error. The busy
    /// state is cleared in finally in every case.
    /// </summary>
    private async Task ExecuteMutationAsync(Func<Task> action)
    {
        if (_isBusy)
            return;

        SetBusy(true);
        try
        {
            await action();
            MessageBar.IsOpen = false;
        }
        catch (Exception exception)
        {
            ShowError(exception.Message);
        }
        finally
        {
            SetBusy(false);
        }
    }

    /// <summary>
    /// Searching keeps the current selection by passing its ID, while filter and scope changes
    /// reapply the filter without one.
    /// </summary>
    private void SearchBox_TextChanged(object sender, TextChangedEventArgs e) =>
        ApplyUnitFilter(_selectedUnit?.ID);

    private void FilterBox_SelectionChanged(object sender, SelectionChangedEventArgs e)
    {
        // _isUpdatingFilter suppresses this handler while the box is being set from code. Only
        // items whose Tag is a string are accepted.
        if (_isUpdatingFilter || FilterBox.SelectedItem is not ComboBoxItem { Tag: string filter })
            return;

        _activeFilter = filter;
        ApplyUnitFilter();
    }

    private void ScopeBox_SelectionChanged(object sender, SelectionChangedEventArgs e)
    {
        if (_isUpdatingScope || ScopeBox.SelectedItem is not ComboBoxItem { Tag: string scope })
            return;

        _activeScope = scope;
        ApplyUnitFilter();
    }

    /// <summary>
    /// Returns false when no scope entrance is set. A unit with an EntranceID is compared by ID.
    /// Otherwise its Entrance text must equal the scope entrance's code or name, ignoring case
    /// under the current culture. Example: "b" matches code "B".
    /// </summary>
    private bool UnitIsInScopeEntrance(BuildingUnitRecord unit)
    {
        if (!_scopeEntranceId.HasValue)
            return false;

        if (unit.EntranceID.HasValue)
            return unit.EntranceID == _scopeEntranceId;

        var entrance = _entrances.FirstOrDefault(item => item.ID == _scopeEntranceId.Value);
        return entrance != null && (string.Equals(unit.Entrance, entrance.Code,
                   StringComparison.CurrentCultureIgnoreCase) ||
                                    string.Equals(unit.Entrance, entrance.Name,
                                        StringComparison.CurrentCultureIgnoreCase));
    }

    /// <summary>
    /// Returns false when no scope floor is set. A unit with a FloorID is compared by ID. Otherwise
    /// the unit must also pass the entrance check, so with no scope entrance it never matches. Its
    /// Floor text must then parse as an invariant integer equal to FloorNumber. Example: "3"
    /// matches floor 3, while "3a" or "" do not.
    /// </summary>
    private bool UnitIsOnScopeFloor(BuildingUnitRecord unit)
    {
        if (!_scopeFloorId.HasValue)
            return false;

        if (unit.FloorID.HasValue)
            return unit.FloorID == _scopeFloorId;
        var floor = _floors.FirstOrDefault(item => item.ID == _scopeFloorId.Value);
        return floor != null && UnitIsInScopeEntrance(unit) &&
               int.TryParse(unit.Floor, System.Globalization.NumberStyles.Integer,
                   System.Globalization.CultureInfo.InvariantCulture, out var floorNumber) &&
               floorNumber == floor.FloorNumber;
    }

    private void ShowHistoryToggle_Toggled(object sender, RoutedEventArgs e)
    {
        // The history toggle only rebuilds both lists; no data is reloaded.
        RefreshPartyList();
        RefreshLeaseList();
    }
    private async void RefreshButton_Click(object sender, RoutedEventArgs e) =>
        await LoadRegistryAsync();

    /// <summary>
    /// Besides setting _isBusy, which blocks ExecuteMutationAsync, this disables refresh, add, the
    /// unit list and hit testing in the details pane. That way no new command can start from the UI
    /// while work runs.
    /// </summary>
    private void SetBusy(bool busy)
    {
        _isBusy = busy;
        BusyRing.IsActive = busy;
        BusyRing.Visibility = busy ? Visibility.Visible : Visibility.Collapsed;
        RefreshButton.IsEnabled = !busy;
        AddElementButton.IsEnabled = !busy;
        UnitsList.IsEnabled = !busy;
        DetailsScrollViewer.IsHitTestVisible = !busy;
    }

    private void SetStatus(string message) => StatusText.Text = message;

    /// <summary>
    /// Errors appear both in the message bar and as a generic failure message in the status text.
    /// </summary>
    private void ShowError(string message)
    {
        MessageBar.Severity = Microsoft.UI.Xaml.Controls.InfoBarSeverity.Error;
        MessageBar.Message = message;
        MessageBar.IsOpen = true;
        SetStatus(T("Операцијата не успеа.", "The operation failed."));
    }

    /// <summary>
    /// This is an instance method because the error brush is resolved from WindowRoot's theme
    /// resources.
    /// </summary>
    private TextBlock ValidationText() => new()
    {
        Foreground = ThemePalette.Brush(WindowRoot, "VelriMexErrorBrush"),
        TextWrapping = TextWrapping.Wrap
    };

    private static TextBlock SectionText(string text) => new()
    {
        Text = text,
        FontSize = 16,
        FontWeight = Microsoft.UI.Text.FontWeights.SemiBold
    };

    private Border LegalBasisPanel(string title, string body) => new()
    {
        Padding = new Thickness(14, 12, 14, 12),
        Background = ThemePalette.Brush(WindowRoot, "VelriMexSurfaceRaisedBrush"),
        BorderBrush = ThemePalette.Brush(WindowRoot, "VelriMexAccentBrush"),
        BorderThickness = new Thickness(1),
        CornerRadius = new CornerRadius(9),
        Child = new StackPanel
        {
            Spacing = 5,
            Children =
            {
                new TextBlock { Text = title, FontWeight = Microsoft.UI.Text.FontWeights.SemiBold },
                new TextBlock { Text = body, TextWrapping = TextWrapping.Wrap, Foreground = ThemePalette.Brush(WindowRoot, "VelriMexMutedTextBrush") }
            }
        }
    };

    /// <summary>
    /// Moves each control's header into a separate label in row 0 and places the control in row 1
    /// at a fixed height of 32. This keeps the inputs aligned even when the labels wrap to
    /// different heights. Controls of other types, such as NumberBox, keep their own header and get
    /// an empty label.
    /// </summary>
    private static Grid ThreeColumnRow(FrameworkElement first, FrameworkElement second, FrameworkElement third)
    {
        var grid = new Grid { ColumnSpacing = 10, RowSpacing = 6 };
        grid.RowDefinitions.Add(new RowDefinition { Height = GridLength.Auto });
        grid.RowDefinitions.Add(new RowDefinition { Height = GridLength.Auto });
        var children = new[] { first, second, third };
        for (var index = 0; index < 3; index++)
        {
            grid.ColumnDefinitions.Add(new ColumnDefinition { Width = new GridLength(1, GridUnitType.Star) });
            // The header is read before the switch below clears it from the control.
            object? header = children[index] switch
            {
                TextBox { Header: object textHeader } textBox => textHeader,
                CalendarDatePicker { Header: object dateHeader } datePicker => dateHeader,
                ComboBox { Header: object comboHeader } comboBox => comboHeader,
                _ => null
            };
            switch (children[index])
            {
                case TextBox textBox: textBox.Header = null; break;
                case CalendarDatePicker datePicker: datePicker.Header = null; break;
                case ComboBox comboBox:
                    comboBox.Header = null;
                    // The padding and centering let the combo box content fit the fixed 32-pixel
                    // height set below.
                    comboBox.Padding = new Thickness(10, 4, 10, 4);
                    comboBox.VerticalContentAlignment = VerticalAlignment.Center;
                    break;
            }
            var label = new TextBlock
            {
                Text = header?.ToString() ?? "",
                TextWrapping = TextWrapping.Wrap,
                VerticalAlignment = VerticalAlignment.Bottom
            };
            Grid.SetColumn(label, index);
            grid.Children.Add(label);
            children[index].MinHeight = 32;
            children[index].Height = 32;
            children[index].VerticalAlignment = VerticalAlignment.Top;
            children[index].HorizontalAlignment = HorizontalAlignment.Stretch;
            Grid.SetRow(children[index], 1);
            Grid.SetColumn(children[index], index);
            grid.Children.Add(children[index]);
        }
        return grid;
    }

    /// <summary>
    /// Fills cells left to right, then top to bottom. Example: five elements give three rows, and
    /// the fifth goes to row 2, column 0.
    /// </summary>
    private static Grid TwoColumnGrid(params FrameworkElement[] elements)
    {
        var grid = new Grid { ColumnSpacing = 10, RowSpacing = 10 };
        grid.ColumnDefinitions.Add(new ColumnDefinition());
        grid.ColumnDefinitions.Add(new ColumnDefinition());
        var rows = (int)Math.Ceiling(elements.Length / 2d);
        for (var row = 0; row < rows; row++)
            grid.RowDefinitions.Add(new RowDefinition { Height = GridLength.Auto });

        for (var index = 0; index < elements.Length; index++)
        {
            Grid.SetColumn(elements[index], index % 2);
            Grid.SetRow(elements[index], index / 2);
            grid.Children.Add(elements[index]);
        }

        return grid;
    }

    /// <summary>
    /// A null value becomes NaN, which NumberBox shows as empty. DecimalValue turns NaN back into
    /// null.
    /// </summary>
    private static NumberBox DecimalBox(string header, decimal? value, double minimum, double maximum) => new()
    {
        Header = header,
        Value = value.HasValue ? (double)value.Value : double.NaN,
        Minimum = minimum,
        Maximum = maximum,
        SpinButtonPlacementMode = NumberBoxSpinButtonPlacementMode.Compact
    };

    private static CalendarDatePicker DateBox(string header, DateTime? date) => new()
    {
        Header = header,
        Date = date.HasValue ? new DateTimeOffset(date.Value) : null,
        HorizontalAlignment = HorizontalAlignment.Stretch
    };

    /// <summary>
    /// Selects the option whose code matches. If none matches it falls back to the first option,
    /// and an empty list leaves nothing selected.
    /// </summary>
    private static ComboBox OptionBox(string header, IReadOnlyList<RegistryOption> options, string selectedCode) => new()
    {
        Header = header,
        ItemsSource = options,
        DisplayMemberPath = nameof(RegistryOption.Label),
        HorizontalAlignment = HorizontalAlignment.Stretch,
        SelectedItem = options.FirstOrDefault(option => option.Code == selectedCode) ?? options.FirstOrDefault()
    };

    /// <summary>
    /// The fallback is returned when nothing is selected, such as for a combo box built from an
    /// empty list.
    /// </summary>
    private static string SelectedCode(ComboBox box, string fallback) =>
        box.SelectedItem is RegistryOption option ? option.Code : fallback;

    private static decimal? DecimalValue(NumberBox box) =>
        double.IsNaN(box.Value) ? null : (decimal)box.Value;
}
