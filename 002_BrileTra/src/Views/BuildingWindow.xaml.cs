/*
 * Shows one building's residents, standard items, invoices and fund, either as its own window or
 * as sections hosted elsewhere, and wires each control to an action. Most actions go through
 * RunAsync, which blocks input on BuildingContent while the action runs and shows any exception as
 * a message. LoadDataAsync reads the building's tables and then calls LoadInvoicesAsync, which
 * chains into the ledger, selected-invoice items and fund loads. The unit registry opens as a
 * single BuildingUnitsWindow, which is reused until it closes.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Runtime.CompilerServices;
using System.Threading.Tasks;
using BrileTra.Models;
using BrileTra.Services;
using Microsoft.UI;
using Microsoft.UI.Input;
using Microsoft.UI.Windowing;
using Microsoft.UI.Text;
using Microsoft.UI.Xaml;
using Microsoft.UI.Xaml.Controls;
using Microsoft.UI.Xaml.Data;
using Microsoft.UI.Xaml.Input;
using Microsoft.UI.Xaml.Markup;
using Microsoft.UI.Xaml.Media;
using Microsoft.UI.Xaml.Media.Imaging;
using Newtonsoft.Json.Linq;
using WinRT.Interop;
using Windows.Storage.Pickers;
using root;

namespace BrileTra.Views;

public sealed partial class BuildingWindow : Window
{
    /// <summary>
    /// Does nothing unless hosted. Expects "Residents", "StandardItems", "Invoices" or "Fund"; any
    /// other value collapses every section and leaves only the empty first column.
    /// </summary>
    public void ShowHostedSection(string section)
    {
        if (!_isHosted)
        {
            return;
        }

        // ResidentsItemsSection holds both residents and standard items, split by the row heights
        // set below. Invoices also show beside residents.
        ResidentsItemsSection.Visibility = section == "Residents" || section == "StandardItems"
            ? Visibility.Visible
            : Visibility.Collapsed;
        InvoicesSection.Visibility = section == "Residents" || section == "Invoices"
            ? Visibility.Visible
            : Visibility.Collapsed;
        FundSection.Visibility = section == "Fund"
            ? Visibility.Visible
            : Visibility.Collapsed;
        ResidentsSection.Visibility = section == "Residents"
            ? Visibility.Visible
            : Visibility.Collapsed;
        StandardItemsSection.Visibility = section == "StandardItems"
            ? Visibility.Visible
            : Visibility.Collapsed;
        // For "Residents", row 0 takes the full star height and row 1 gets zero, so only the
        // residents list fills the shared grid; "StandardItems" does the reverse.
        ResidentsItemsSection.RowDefinitions[0].Height = section == "Residents"
            ? new GridLength(1, GridUnitType.Star)
            : new GridLength(0);
        ResidentsItemsSection.RowDefinitions[1].Height = section == "StandardItems"
            ? new GridLength(1, GridUnitType.Star)
            : new GridLength(0);
        // Every column is first reset to zero width and zero minimum, so only the columns set
        // below take space; column 0 always gets the star width.
        foreach (var column in BuildingContent.ColumnDefinitions)
        {
            column.MinWidth = 0;
            column.Width = new GridLength(0);
        }
        BuildingContent.ColumnSpacing = section == "Residents" ? 14 : 0;
        BuildingContent.ColumnDefinitions[0].Width = new GridLength(1, GridUnitType.Star);
        // In the residents layout, invoices sit in a second equal column showing only the invoice
        // list, with the items row at zero height.
        if (section == "Residents")
        {
            Grid.SetColumn(InvoicesSection, 1);
            BuildingContent.ColumnDefinitions[1].Width = new GridLength(1, GridUnitType.Star);
            InvoicesSection.RowDefinitions[0].Height = new GridLength(1, GridUnitType.Star);
            InvoicesSection.RowDefinitions[1].Height = new GridLength(0);
            InvoiceListPanel.Visibility = Visibility.Visible;
            InvoiceItemsPanel.Visibility = Visibility.Collapsed;
        }
        if (section == "Invoices") Grid.SetColumn(InvoicesSection, 0);
        if (section == "Fund") Grid.SetColumn(FundSection, 0);
        // The invoices-only layout splits the height 3:2 between the invoice list and its items.
        if (section == "Invoices")
        {
            InvoicesSection.RowDefinitions[0].Height = new GridLength(3, GridUnitType.Star);
            InvoicesSection.RowDefinitions[1].Height = new GridLength(2, GridUnitType.Star);
            InvoiceListPanel.Visibility = Visibility.Visible;
            InvoiceItemsPanel.Visibility = Visibility.Visible;
        }
    }

    /// <summary>
    /// Errors are shown through ShowMessageAsync by RunAsync instead of reaching the caller.
    /// </summary>
    public Task EditHostedBuildingAsync()
    {
        return RunAsync(EditBuildingAsync);
    }

    public void Maximize()
    {
        // Nothing happens when the window uses a presenter other than OverlappedPresenter.
        if (AppWindow.Presenter is OverlappedPresenter presenter)
        {
            presenter.Maximize();
        }
    }

    private void ConfigureActions()
    {
        AppTitleBar.FirstSecondaryButton.Click += async (_, _) => await RunAsync(EditBuildingAsync);
        AddItemButton.Click += async (_, _) => await RunAsync(AddItemAsync);
        EditItemButton.Click += async (_, _) => await RunAsync(EditItemAsync);
        RemoveItemButton.Click += async (_, _) => await RunAsync(RemoveItemAsync);
        ResidentsList.DoubleTapped += async (_, _) => await RunAsync(
            () => OpenUnitRegistryForResidentAsync(SelectedResident()));
        ItemsList.DoubleTapped += async (_, _) => await RunAsync(EditItemAsync);
        // Resident selection refilters invoices only while the invoice scope is per resident.
        ResidentsList.SelectionChanged += async (_, _) =>
        {
            if (_invoiceScope != InvoiceScopeResident)
            {
                return;
            }

            ApplyInvoiceFilter();
            await RunAsync(LoadSelectedInvoiceItemsAsync);
        };
        AddInvoiceButton.Click += async (_, _) => await RunAsync(OpenInvoicePreparationWindowAsync);
        PrintInvoiceButton.Click += async (_, _) => await RunAsync(PrintSelectedInvoiceAsync);
        DebtCertificateButton.Click += async (_, _) => await RunAsync(PrintDebtCertificateAsync);
        InvoiceFromDateButton.SelectedDateChanged += async (_, _) =>
            await RunAsync(ApplyInvoiceDateFilterAsync);
        InvoiceToDateButton.SelectedDateChanged += async (_, _) =>
            await RunAsync(ApplyInvoiceDateFilterAsync);
        DeleteInvoiceButton.Click += async (_, _) => await RunAsync(DeleteInvoiceAsync);
        // Registered for handled events too: the list items mark the right tap handled before
        // it bubbles to the list, and the post menu would then never open.
        InvoicesList.AddHandler(UIElement.RightTappedEvent, new RightTappedEventHandler(InvoicesList_RightTapped), true);
        // The invoice item editor opens directly, without RunAsync, so the input block and error
        // message do not apply.
        AddInvoiceItemButton.Click += (_, _) => OpenInvoiceItemEditor(false);
        EditInvoiceItemButton.Click += (_, _) => OpenInvoiceItemEditor(true);
        DeleteInvoiceItemButton.Click += async (_, _) => await RunAsync(DeleteInvoiceItemAsync);
        AddFundPayoutButton.Click += async (_, _) => await RunAsync(AddFundPayoutAsync);
        DeleteFundPayoutButton.Click += async (_, _) => await RunAsync(DeleteSelectedFundPayoutAsync);
        FundMovementsList.SelectionChanged += (_, _) => UpdateFundPayoutActions();
        InvoiceItemsList.DoubleTapped += (_, _) => OpenInvoiceItemEditor(true);
        // The selection is cached in _selectedInvoiceItem before the item buttons are refreshed.
        InvoiceItemsList.SelectionChanged += (_, _) =>
        {
            _selectedInvoiceItem = SelectedInvoiceItem();
            UpdateInvoiceItemActions();
        };
        // _suppressInvoiceSelection lets code change the invoice selection without reloading its
        // items.
        InvoicesList.SelectionChanged += async (_, _) =>
        {
            if (_suppressInvoiceSelection)
            {
                return;
            }

            await RunAsync(LoadSelectedInvoiceItemsAsync);
        };
    }

    private void ConfigureUnitRegistryAction()
    {
        // The button content is an icon beside _unitRegistryButtonText, placed in the title bar's
        // action area.
        _unitRegistryButton.Content = new StackPanel
        {
            Orientation = Orientation.Horizontal,
            Spacing = 7,
            Children =
            {
                new FontIcon { Glyph = "\uE80F", FontSize = 15 },
                _unitRegistryButtonText
            }
        };
        _unitRegistryButton.Click += UnitRegistryButton_Click;
        AppTitleBar.ActionContent = _unitRegistryButton;
    }

    private void UnitRegistryButton_Click(object sender, RoutedEventArgs e)
    {
        OpenUnitRegistry();
    }

    /// <summary>
    /// At most one registry window exists. If one is open, it only selects the unit and is brought
    /// forward. A new one gets its own LocalizationService set to this window's current language.
    /// </summary>
    private void OpenUnitRegistry(int? selectUnitId = null)
    {
        if (_buildingUnitsWindow is not null)
        {
            if (selectUnitId.HasValue)
            {
                _buildingUnitsWindow.SelectUnitById(selectUnitId.Value);
            }
            _buildingUnitsWindow.Activate();
            return;
        }

        var localization = new LocalizationService();
        localization.SetLanguage(_localization.CurrentLanguage);
        _buildingUnitsWindow = new BuildingUnitsWindow(
            localization,
            _gateway,
            _user,
            _connection,
            _building);
        _buildingUnitsWindow.Closed += BuildingUnitsWindow_Closed;
        if (selectUnitId.HasValue)
        {
            _buildingUnitsWindow.SelectUnitById(selectUnitId.Value);
        }
        _buildingUnitsWindow.Activate();
    }

    /// <summary>
    /// The unit is the first in the building's registry that has a party whose LegacyResidentID
    /// equals the resident's ID. A null resident, or no match, opens the registry with no unit
    /// selected.
    /// </summary>
    public async Task OpenUnitRegistryForResidentAsync(Resident resident)
    {
        int? unitId = null;
        if (resident is not null)
        {
            var units = await new BuildingUnitRegistryService(
                _gateway,
                _connection,
                _user).LoadAsync(_building.ID);
            unitId = units.Units.FirstOrDefault(unit =>
                unit.Parties.Any(party => party.LegacyResidentID == resident.ID))?.ID;
        }
        OpenUnitRegistry(unitId);
    }

    /// <summary>
    /// Unsubscribing and clearing the field makes the next OpenUnitRegistry call create a fresh
    /// window.
    /// </summary>
    private void BuildingUnitsWindow_Closed(object sender, WindowEventArgs args)
    {
        if (_buildingUnitsWindow is null)
        {
            return;
        }
        _buildingUnitsWindow.Closed -= BuildingUnitsWindow_Closed;
        _buildingUnitsWindow = null;
    }

    private void InvoicesList_RightTapped(object sender, RightTappedRoutedEventArgs args)
    {
        // Walks up the visual tree from the tapped element until it reaches the row container, or
        // runs out of parents.
        var source = args.OriginalSource as DependencyObject;
        while (source is not null && source is not ListViewItem)
        {
            source = VisualTreeHelper.GetParent(source);
        }
        // A tap on a row's empty area can report the list's scroll presenter as its source; the
        // row is then the container whose height band holds the tap.
        var container = source as ListViewItem ?? RowAt(args);
        // The event is marked handled on every path, including taps that hit no row.
        if (container is null)
        {
            args.Handled = true;
            return;
        }
        var index = InvoicesList.IndexFromContainer(container);
        // The row index is mapped to an invoice through _visibleInvoices, so it must fall inside
        // that list.
        if (index < 0 || index >= _visibleInvoices.Count)
        {
            args.Handled = true;
            return;
        }

        // The invoice and the list selection are set before the menu is built, so the post item's
        // enabled state and the post action both use the tapped row.
        _selectedInvoice = _visibleInvoices[index];
        InvoicesList.SelectedIndex = index;
        CreateInvoiceContextMenu().ShowAt(
            container,
            args.GetPosition(container));
        args.Handled = true;
    }

    private ListViewItem? RowAt(RightTappedRoutedEventArgs args)
    {
        // Rows without a realized container are skipped. For a row 40 pixels high, a tap 15 pixels
        // below its top gives Y = 15, which falls in 0 to 40, so that row is returned.
        for (var index = 0; index < _visibleInvoices.Count; index++)
        {
            if (InvoicesList.ContainerFromIndex(index) is not ListViewItem row) continue;
            var point = args.GetPosition(row);
            if (point.Y >= 0 && point.Y < row.ActualHeight) return row;
        }
        return null;
    }

    private MenuFlyout CreateInvoiceContextMenu()
    {
        // Posting is enabled only when an invoice is selected and it is neither paid nor
        // cancelled.
        var postItem = new MenuFlyoutItem
        {
            Text = T("Прокнижи фактура", "Post selected invoice"),
            Icon = new FontIcon { Glyph = "\uE8B7" },
            IsEnabled = _selectedInvoice is not null && !IsPaidInvoice(_selectedInvoice) && !IsCancelledInvoice(_selectedInvoice)
        };
        postItem.Click += async (_, _) => await RunAsync(PostSelectedInvoiceAsync);
        return new MenuFlyout
        {
            Items = { postItem }
        };
    }

    private async Task RunAsync(Func<Task> action)
    {
        try
        {
            // Hit testing is turned off while the action runs, so clicks cannot start overlapping
            // actions. The finally block turns it back on even after a failure.
            BuildingContent.IsHitTestVisible = false;
            await action();
        }
        catch (Exception exception)
        {
            // Any exception is reduced to its message and shown, and is not rethrown.
            await ShowMessageAsync(exception.Message);
        }
        finally
        {
            BuildingContent.IsHitTestVisible = true;
        }
    }

    private async Task LoadDataAsync()
    {
        // _hasLoadedData becomes true only after every read and render succeeds. If any read
        // throws, it stays false.
        _hasLoadedData = false;
        // Each filter interpolates the building's ID. Residents are ordered by house number, name,
        // surname and ID.
        var residents = await _gateway.ReadTableAsync<Resident>(_connection,
            "residents",
            $"object_id = {_building.ID}",
            "house_number, name, surname, id");
        _residents = residents.ToList();
        var maps = await _gateway.ReadRowsAsync(_connection,
            "common_invoice_items_map",
            $"object_id = {_building.ID}",
            "item_id, id");
        _itemMaps = maps.ToList();
        // The empty filter reads every standard item, not only those mapped to this building.
        var standardItems = await _gateway.ReadRowsAsync(_connection,
            "common_invoice_items",
            "",
            "name, id");
        _standardItems = standardItems.ToList();
        var entrances = await _gateway.ReadRowsAsync(_connection,
            "managed_object_entrances",
            $"object_id={_building.ID}",
            "sort_order,id");
        _expenseEntrances = entrances.ToList();
        // Residents and items render before invoices load, and LoadInvoicesAsync renders residents
        // again after the ledger loads.
        RenderResidents();
        RenderItems();
        await LoadInvoicesAsync();
        _hasLoadedData = true;
    }

    private async Task EditBuildingAsync()
    {
        var values = await VelriMexModuleView.ShowBuildingFieldsAsync(
            WindowRoot.XamlRoot,
            _localization,
            _gateway,
            _connection,
            _building,
            async (message, error) =>
            {
                // Only error messages that are not blank are shown; other callbacks are ignored.
                if (error && !string.IsNullOrWhiteSpace(message))
                {
                    await ShowMessageAsync(message);
                }
            });
        // A null result means nothing was saved, and the building stays unchanged.
        if (values == null) return;
        // The address is written to both the name and address columns. The in-memory building is
        // then updated to match, without reloading it, before ApplyLanguage runs.
        await _gateway.UpdateAsync(_connection,
            "managed_objects",
            _building.ID,
            new Dictionary<string, object?>
            {
                ["name"] = values.Address,
                ["address"] = values.Address,
                ["city"] = values.City,
                ["country"] = values.Country,
                ["floors"] = values.Floors,
                ["construction_year"] = values.ConstructionYear,
                ["contact_person"] = values.ContactPerson,
                ["phone"] = values.Phone,
                ["email"] = values.Email
            });
        _building.Name = values.Address;
        _building.Address = values.Address;
        _building.City = values.City;
        _building.Country = values.Country;
        _building.Floors = values.Floors;
        _building.Construction_Year = values.ConstructionYear;
        _building.Contact_Person = values.ContactPerson;
        _building.Phone = values.Phone;
        _building.Email = values.Email;
        ApplyLanguage();
    }

    private async Task LoadInvoicesAsync()
    {
        // The selected invoice's uid is remembered before reloading, or 0 when none is selected,
        // so the same invoice can be reselected.
        var selectedUid = _selectedInvoice is null ? 0 : Integer(_selectedInvoice, "uid");
        var source = await _gateway.ReadRowsAsync(_connection,
            "outgoing_invoices",
            $"subject_id = {_building.ID} and {ActiveRecordFilter}",
            "date desc, number desc");
        // All active invoices are kept, but only the first 1000 are used. Because they are ordered
        // by date and then number, descending, these are the newest ones.
        _allBuildingInvoices = source.ToList();
        _invoices = _allBuildingInvoices.Take(1000).ToList();
        // The ledger loads before residents are rendered again.
        await LoadBuildingLedgerAsync();
        RenderResidents();
        // Falls back to the newest invoice when the remembered uid is not among the first 1000, or
        // to null when the building has no invoices.
        _selectedInvoice = _invoices.FirstOrDefault(invoice => Integer(invoice, "uid") == selectedUid)
            ?? _invoices.FirstOrDefault();
        ApplyInvoiceFilter();
        // Filtering runs before the items load, so the items follow the invoice selection after
        // filtering.
        await LoadSelectedInvoiceItemsAsync();
        await LoadFundAsync();
    }
}
