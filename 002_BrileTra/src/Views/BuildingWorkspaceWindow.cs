using BrileTra.Controls;
using BrileTra.Infrastructure;
using BrileTra.Models;
using BrileTra.Services;
using Microsoft.UI.Xaml;
using Microsoft.UI.Xaml.Controls;
using WinUiBorder = Microsoft.UI.Xaml.Controls.Border;

namespace BrileTra.Views;

public sealed partial class BuildingWorkspaceWindow : Window
{
    /// <summary>
    /// Starts false and is the only field here given an explicit initializer; every other flag
    /// below also starts false by the language default.
    /// </summary>
    private bool _openingBuildingDataCorrection = false;
    private readonly LocalizationService _localization;
    /// <summary>
    /// The readonly fields from here through the unit registry service can only be assigned in a
    /// constructor, so they keep one user, connection, building and set of services for the whole
    /// life of the window.
    /// </summary>
    private readonly RootGateway _gateway;
    private readonly root.User _user;
    private readonly root.User_Connection _connection;
    private readonly root.Managed_Object _building;
    private readonly BuildingEntranceService _entranceService;
    private readonly BuildingFloorService _floorService;
    private readonly BuildingUnitRegistryService _unitRegistryService;
    /// <summary>
    /// A null value in any of these three ids means nothing is selected at that level. Zero is a
    /// real id value and not a "none" marker.
    /// </summary>
    private int? _selectedEntranceId;
    private int? _selectedFloorId;
    private int? _selectedElementId;
    /// <summary>
    /// Nullable and separate from the selected id, so it can be null even while an element id is
    /// set.
    /// </summary>
    private BuildingUnitDetailRecord? _selectedElementDetails;
    /// <summary>
    /// Each hosted window is kept next to the element it supplies. Both fields of a pair are
    /// nullable, so code that reads them has to handle either one being null on its own.
    /// </summary>
    private BuildingUnitsWindow? _hostedRegistryWindow;
    private FrameworkElement? _hostedRegistryContent;
    private BuildingWindow? _hostedBuildingWindow;
    private BuildingBankAccountsWindow? _bankAccountsWindow;
    private FrameworkElement? _hostedBuildingContent;
    /// <summary>
    /// Stays null until it is assigned.
    /// </summary>
    private root.Country_City_Data_Out? _buildingCatalog;
    /// <summary>
    /// The flags from here to the closed flag are plain fields with no locking. Reading and writing
    /// them is only consistent if it happens on the window's UI thread.
    /// </summary>
    private bool _suppressBuildingCountrySelection;
    private bool _buildingDetailsBusy;
    private bool _floorOperationInProgress;
    /// <summary>
    /// The two pending flags are separate from the busy flags, so one refresh can be recorded as
    /// wanted while another operation is still running.
    /// </summary>
    private bool _floorRefreshPending;
    private bool _registryRefreshPending;
    private bool _isUpdatingEntranceSelector;
    private bool _hasLoadedFloors;
    private bool _isClosed;
    /// <summary>
    /// Both views are nullable, so each stays null until it is assigned.
    /// </summary>
    private BuildingGovernanceView? _governanceView;
    private BuildingDeficienciesView? _deficienciesView;
    /// <summary>
    /// The audit result and the time it was captured are two separate nullable fields. Either can
    /// be null without the other.
    /// </summary>
    private BuildingAuditResult? _initialAudit;
    private DateTime? _initialAuditCaptured;

    /// <summary>
    /// None of the control fields below has an initializer, so each one is null until it is
    /// assigned. Using one before then throws a NullReferenceException.
    /// </summary>
    private Grid WindowRoot;
    private VelriMexTitleBar AppTitleBar;
    private NavigationView BuildingNavigation;
    private NavigationViewItem StructureNavigationItem;
    private NavigationViewItem StandardItemsNavigationItem;
    private NavigationViewItem DeficienciesNavigationItem;
    private NavigationViewItemHeader OperationsNavigationHeader;
    private NavigationViewItem ResidentsNavigationItem;
    private NavigationViewItem GovernanceNavigationItem;
    private NavigationViewItem InvoicesNavigationItem;
    private NavigationViewItem FundNavigationItem;
    private NavigationViewItemHeader IncomingDocumentsNavigationHeader;
    private NavigationViewItem SuppliersNavigationItem;
    private NavigationViewItem MaterialDocumentsNavigationItem;
    private NavigationViewItem ExpenseDocumentsNavigationItem;
    private NavigationViewItemHeader BuildingNavigationHeader;
    private NavigationViewItem BuildingDataNavigationItem;
    private Grid WorkspaceContent;
    private ContentPresenter HostedSectionContent;
    private ScrollViewer BuildingDetailsContent;
    private TextBlock BuildingDetailsStatusText;
    private Button SaveBuildingDetailsButton;
    private TextBlock SaveBuildingDetailsButtonText;
    private Button ManageFundAccountsButton;
    private TextBlock ManageFundAccountsButtonText;
    private TextBlock FundAccountsTitleText;
    private TextBlock FundAccountsLegalText;
    private TextBlock MutualRelationsContractNumberLabel;
    private TextBox MutualRelationsContractNumberBox;
    private TextBlock MutualRelationsContractDateLabel;
    private CalendarDatePicker MutualRelationsContractDateBox;
    private TextBlock MutualRelationsDocumentLabel;
    private TextBox MutualRelationsDocumentBox;
    private TextBlock ManagementModeLabel;
    private ComboBox ManagementModeBox;
    private TextBlock ManagementContractNumberLabel;
    private TextBox ManagementContractNumberBox;
    private TextBlock ManagementContractDateLabel;
    private CalendarDatePicker ManagementContractDateBox;
    private TextBlock ManagementContractEndDateLabel;
    private CalendarDatePicker ManagementContractEndDateBox;
    private TextBlock ManagerRegisterReferenceLabel;
    private TextBox ManagerRegisterReferenceBox;
    private TextBlock MunicipalRegisterStatusLabel;
    private ComboBox MunicipalRegisterStatusBox;
    private TextBlock MunicipalSubmissionDateLabel;
    private CalendarDatePicker MunicipalSubmissionDateBox;
    private TextBlock MunicipalRegisterReferenceLabel;
    private TextBox MunicipalRegisterReferenceBox;
    private TextBlock BuildingStructureConsistencyLabel;
    private TextBlock BuildingStructureConsistencyText;
    private TextBlock BuildingAddressLabel;
    private TextBox BuildingAddressBox;
    private TextBlock BuildingNumberLabel;
    private TextBox BuildingNumberBox;
    private TextBlock BuildingUsageTypeLabel;
    private ComboBox BuildingUsageTypeBox;
    private TextBlock BuildingFloorsLabel;
    private NumberBox BuildingFloorsBox;
    private TextBlock BuildingApartmentCountLabel;
    private TextBlock BuildingApartmentCountText;
    private TextBlock BuildingYearLabel;
    private NumberBox BuildingYearBox;
    private TextBlock BuildingLastRenovationYearLabel;
    private NumberBox BuildingLastRenovationYearBox;
    private TextBlock BuildingLastRenovationScopeLabel;
    private TextBox BuildingLastRenovationScopeBox;
    private TextBlock BuildingCountryLabel;
    private ComboBox BuildingCountryBox;
    private TextBlock BuildingCityLabel;
    private ComboBox BuildingCityBox;
    private TextBlock BuildingContactLabel;
    private TextBox BuildingContactBox;
    private TextBlock BuildingPhoneLabel;
    private TextBox BuildingPhoneBox;
    private TextBlock BuildingEmailLabel;
    private TextBox BuildingEmailBox;
    private TextBlock BuildingLegalBasisTitleText;
    private TextBlock BuildingLegalBasisText;
    private TextBlock BuildingDetailsTitleText;
    private TextBlock BuildingDetailsSubtitleText;
    private TextBlock RequiredFieldsLegend;
    /// <summary>
    /// This alias points to the WinUI Border type. It avoids a clash with any other type named
    /// Border in the imported namespaces.
    /// </summary>
    private WinUiBorder FloorStructurePanel;
    private WinUiBorder SelectionChecksPanel;
    private ContentPresenter MergedRegistryContent;
    private ScrollViewer SelectionDetailsScrollViewer;
    private WinUiBorder SelectionDetailsFooter;
    private Button SaveElementDetailsButton;
    private TextBlock SaveElementDetailsButtonText;
    private StackPanel SelectionDetailsContent;
    private TextBlock SelectionDetailsTitleText;
    private TextBlock SelectionDetailsSubtitleText;
    private ScrollViewer FloorDesignerScrollViewer;
    private Grid FloorDesignerCanvas;
    private StackPanel FloorDesignerStack;
    private Button AddAboveGroundFloorButton;
    private StackPanel AboveGroundFloorsPanel;
    private StackPanel BelowGroundFloorsPanel;
    private Button AddBelowGroundFloorButton;
    private TextBlock AddBelowGroundFloorButtonText;
    private TextBlock AddAboveGroundFloorButtonText;
    private TextBlock EntranceSelectorLabel;
    private ComboBox EntranceSelector;
    private Button AddEntranceButton;
    private Button EditEntranceButton;
    private Button ArchiveEntranceButton;
    private TextBlock ApartmentsTitleText;
}
