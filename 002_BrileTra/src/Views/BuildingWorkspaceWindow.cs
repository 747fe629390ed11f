/*
 * Holds the state of a WinUI window declared as a partial class: fixed service and record
 * references, nullable selection ids and hosted child windows or views, and boolean flags.
 */
using BrileTra.Controls;
using BrileTra.Infrastructure;
using BrileTra.Models;
using BrileTra.Services;
using Microsoft.UI.Xaml;
using Microsoft.UI.Xaml.Controls;

namespace BrileTra.Views;

public sealed partial class BuildingWorkspaceWindow : Window
{
    private bool _openingBuildingDataCorrection = false;
    /// <summary>
    /// Readonly, so these references can only be assigned in a constructor or field initializer and
    /// stay fixed afterwards.
    /// </summary>
    private readonly LocalizationService _localization;
    private readonly RootGateway _gateway;
    private readonly root.User _user;
    private readonly root.User_Connection _connection;
    private readonly root.Managed_Object _building;
    private readonly BuildingEntranceService _entranceService;
    private readonly BuildingFloorService _floorService;
    private readonly BuildingUnitRegistryService _unitRegistryService;
    /// <summary>
    /// Null means no id is set, which stays distinct from every real id, including 0.
    /// </summary>
    private int? _selectedEntranceId;
    private int? _selectedFloorId;
    private int? _selectedElementId;
    private BuildingUnitDetailRecord? _selectedElementDetails;
    /// <summary>
    /// Each starts null and stays null until code elsewhere in the partial class assigns it.
    /// </summary>
    private BuildingUnitsWindow? _hostedRegistryWindow;
    private FrameworkElement? _hostedRegistryContent;
    private BuildingWindow? _hostedBuildingWindow;
    private BuildingBankAccountsWindow? _bankAccountsWindow;
    private FrameworkElement? _hostedBuildingContent;
    private root.Country_City_Data_Out? _buildingCatalog;
    /// <summary>
    /// These flags start false and are not readonly, so any part of the partial class may change
    /// them.
    /// </summary>
    private bool _suppressBuildingCountrySelection;
    private bool _buildingDetailsBusy;
    private bool _floorOperationInProgress;
    private bool _floorRefreshPending;
    private bool _registryRefreshPending;
    private bool _isUpdatingEntranceSelector;
    private bool _hasLoadedFloors;
    private bool _isClosed;
    private BuildingGovernanceView? _governanceView;
    private BuildingDeficienciesView? _deficienciesView;
    /// <summary>
    /// Both start null.
    /// </summary>
    private BuildingAuditResult? _initialAudit;
    private DateTime? _initialAuditCaptured;
}
