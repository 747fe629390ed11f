/*
 * Lists building requirements with a count for each status and, for the selected requirement, the
 * buildings assigned to it, where each building can be started, completed or exempted.
 * RefreshAsync reads the requirement rows from the gateway and, when a requirement stays selected,
 * calls LoadBuildingsAsync, which caches that requirement's assignments and passes them through
 * ApplyBuildingFilter to build the visible rows. Clicking a count cell sets the status filter and
 * selects its requirement. A status change goes through ChangeStatusAsync and then a full refresh
 * that reselects the same requirement. The flags _isLoading, _isLoadingBuildings and
 * _suppressSelectionChanged stop loads from overlapping and stop selections made by the code from
 * starting more work.
 */
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Linq;
using System.Threading.Tasks;
using BrileTra.Infrastructure;
using BrileTra.Services;
using Microsoft.UI.Xaml;
using Microsoft.UI.Xaml.Controls;
using root;

namespace BrileTra.Views;

public sealed partial class BuildingRequirementsView : UserControl
{
    private readonly LocalizationService _localization;
    private readonly User_Connection _connection;
    private readonly RootGateway _gateway = new();
    private readonly ObservableCollection<RequirementRow> _rows = new();
    private readonly ObservableCollection<BuildingRow> _buildingRows = new();
    /// <summary>
    /// Holds every assignment of the current requirement, unfiltered, so a new filter can rebuild
    /// the rows without another gateway read.
    /// </summary>
    private List<Building_Requirement_Assignment_Out> _allAssignments = new();
    /// <summary>
    /// Holds the normalized status the building list is filtered by; null shows every building.
    /// </summary>
    private string? _activeStatusFilter;
    private bool _isLoading;
    /// <summary>
    /// Stays true during a building load or a status change, which blocks a second load and the
    /// advance and exempt buttons.
    /// </summary>
    private bool _isLoadingBuildings;
    /// <summary>
    /// Stays true while the code itself changes the requirement selection, so the selection handler
    /// neither resets the filter nor starts its own load.
    /// </summary>
    private bool _suppressSelectionChanged;

    public BuildingRequirementsView(LocalizationService localization, User_Connection connection)
    {
        _localization = localization;
        _connection = connection;
        InitializeComponent();
        RequirementsList.ItemsSource = _rows;
        BuildingsList.ItemsSource = _buildingRows;
        RefreshTexts();
        // Each Loaded event runs a refresh with no requirement to reselect.
        Loaded += async (_, _) => await RefreshAsync();
    }

    /// <summary>
    /// Applies the current language to every label, to the existing building rows and to the
    /// requirement count line.
    /// </summary>
    public void RefreshTexts()
    {
        RefreshButtonText.Text = T("Освежи", "Refresh");
        RequirementHeader.Text = T("Обврска", "Requirement");
        UnassignedHeader.Text = T("Нераспределени", "Unassigned");
        ExemptedHeader.Text = T("Ослободени", "Exempted");
        StartedHeader.Text = T("Почнати", "Started");
        CompletedHeader.Text = T("Завршени", "Completed");
        BuildingHeader.Text = T("Зграда", "Building");
        BuildingStatusHeader.Text = T("Статус", "Status");
        ActionsHeader.Text = T("Акции", "Actions");
        EmptyText.Text = T("Нема дефинирани обврски.", "No requirements have been defined.");
        BuildingsEmptyText.Text = T("Нема згради за избраната обврска.", "There are no buildings for the selected requirement.");
        RebuildBuildingLabels();
        UpdateStatus();
    }

    private string T(string mk, string en) => _localization.Translate(mk, en);

    /// <summary>
    /// Passes the selected requirement's ID so that the refresh can select it again.
    /// </summary>
    private async void RefreshButton_Click(object sender, RoutedEventArgs e) =>
        await RefreshAsync((RequirementsList.SelectedItem as RequirementRow)?.ID);

    private async Task RefreshAsync(int? selectedRequirementId = null)
    {
        // Returns at once if a refresh is already running, so a click during loading does nothing.
        if (_isLoading) return;
        _isLoading = true;
        RefreshButton.IsEnabled = false;
        BusyRing.IsActive = true;
        BusyRing.Visibility = Visibility.Visible;
        EmptyText.Visibility = Visibility.Collapsed;
        try
        {
            var data = await _gateway.ReadBuildingRequirementsAsync(_connection);
            // Clearing and refilling the list changes the selection, so the handler is muted to
            // keep it from clearing the filter or loading buildings for a passing selection.
            _suppressSelectionChanged = true;
            _rows.Clear();
            foreach (var item in data)
                _rows.Add(new RequirementRow(item.ID, item.Title ?? string.Empty, item.Unassigned_Count, item.Exempted_Count, item.Started_Count, item.Completed_Count));
            // The rows are new objects, so the old selection is found again by ID; if that ID is
            // gone, FirstOrDefault gives null and nothing is selected.
            RequirementsList.SelectedItem = selectedRequirementId is null ? null : _rows.FirstOrDefault(row => row.ID == selectedRequirementId.Value);
            _suppressSelectionChanged = false;
            EmptyText.Visibility = _rows.Count == 0 ? Visibility.Visible : Visibility.Collapsed;
            UpdateStatus();
            // Buildings load here because the selection handler was muted; the current status
            // filter stays applied.
            if (RequirementsList.SelectedItem is RequirementRow selected)
                await LoadBuildingsAsync(selected.ID);
            else
            {
                BuildingsPanel.Visibility = Visibility.Collapsed;
                _buildingRows.Clear();
            }
        }
        catch (Exception ex)
        {
            // Clears the flag again in case the failure came after it was set; otherwise later
            // user selections would be ignored.
            _suppressSelectionChanged = false;
            _rows.Clear();
            // The error replaces the empty-list text until RefreshTexts writes the normal wording
            // back.
            EmptyText.Text = ex.Message;
            EmptyText.Visibility = Visibility.Visible;
            StatusText.Text = T("Не успеа вчитувањето.", "Loading failed.");
        }
        finally
        {
            BusyRing.IsActive = false;
            BusyRing.Visibility = Visibility.Collapsed;
            RefreshButton.IsEnabled = true;
            _isLoading = false;
        }
    }

    /// <summary>
    /// A user selection clears the status filter, then loads that requirement's buildings or hides
    /// the panel when nothing is selected.
    /// </summary>
    private async void RequirementsList_SelectionChanged(object sender, SelectionChangedEventArgs e)
    {
        if (_suppressSelectionChanged) return;
        _activeStatusFilter = null;
        if (RequirementsList.SelectedItem is RequirementRow selected)
            await LoadBuildingsAsync(selected.ID);
        else
        {
            BuildingsPanel.Visibility = Visibility.Collapsed;
            _buildingRows.Clear();
        }
    }

    private async void RequirementCell_Click(object sender, RoutedEventArgs e)
    {
        if (sender is not Button { Tag: RequirementRow selected } button)
            return;

        // The button's Tag carries the requirement row and its CommandParameter the status; "all"
        // turns into null, which means no filter.
        _activeStatusFilter = button.CommandParameter as string;
        if (_activeStatusFilter == "all")
            _activeStatusFilter = null;

        // Selects the row with the handler muted, since the handler would clear the filter just
        // set.
        _suppressSelectionChanged = true;
        RequirementsList.SelectedItem = selected;
        _suppressSelectionChanged = false;

        // While a load is running, LoadBuildingsAsync would refuse a second one, so only the
        // cached assignments are filtered again.
        if (_isLoadingBuildings)
        {
            ApplyBuildingFilter();
            return;
        }

        await LoadBuildingsAsync(selected.ID);
    }

    private async Task LoadBuildingsAsync(int requirementId)
    {
        // A call made during a running load is dropped, not queued.
        if (_isLoadingBuildings) return;
        _isLoadingBuildings = true;
        BuildingsPanel.Visibility = Visibility.Visible;
        BuildingsBusyRing.IsActive = true;
        BuildingsBusyRing.Visibility = Visibility.Visible;
        BuildingsEmptyText.Visibility = Visibility.Collapsed;
        try
        {
            var data = await _gateway.ReadBuildingRequirementAssignmentsAsync(_connection, requirementId);
            // Stored as a list so that each later filter pass walks stored data.
            _allAssignments = data.ToList();
            ApplyBuildingFilter();
        }
        catch (Exception ex)
        {
            // Only the rows are cleared; _allAssignments keeps the data of the last successful
            // load.
            _buildingRows.Clear();
            BuildingsEmptyText.Text = ex.Message;
            BuildingsEmptyText.Visibility = Visibility.Visible;
            BuildingsStatusText.Text = T("Не успеа вчитувањето на зградите.", "Building loading failed.");
        }
        finally
        {
            BuildingsBusyRing.IsActive = false;
            BuildingsBusyRing.Visibility = Visibility.Collapsed;
            _isLoadingBuildings = false;
        }
    }

    /// <summary>
    /// Example: with filter "started" and statuses "Started", null and "completed", NormalizeStatus
    /// gives "started", "pending" and "completed", so only the first building is shown.
    /// </summary>
    private void ApplyBuildingFilter()
    {
        var filtered = string.IsNullOrWhiteSpace(_activeStatusFilter)
            ? _allAssignments
            : _allAssignments.Where(assignment => NormalizeStatus(assignment.Status) == _activeStatusFilter).ToList();

        _buildingRows.Clear();
        foreach (var assignment in filtered)
            _buildingRows.Add(CreateBuildingRow(assignment));

        BuildingsEmptyText.Text = string.IsNullOrWhiteSpace(_activeStatusFilter)
            ? T("Нема згради за избраната обврска.", "There are no buildings for the selected requirement.")
            : T("Нема згради со избраниот статус.", "There are no buildings with the selected status.");
        BuildingsEmptyText.Visibility = _buildingRows.Count == 0 ? Visibility.Visible : Visibility.Collapsed;
        // Shows the total count without a filter, or the filter's label and the filtered count,
        // such as "Started: 1".
        BuildingsStatusText.Text = string.IsNullOrWhiteSpace(_activeStatusFilter)
            ? _localization.Format("Вкупно згради: {0}", "Total buildings: {0}", _buildingRows.Count)
            : _localization.Format("{0}: {1}", "{0}: {1}", FilterLabel(_activeStatusFilter), _buildingRows.Count);
    }

    /// <summary>
    /// A null or blank status counts as "pending"; other statuses are lowercased, so "Completed"
    /// becomes "completed".
    /// </summary>
    private static string NormalizeStatus(string? status) =>
        string.IsNullOrWhiteSpace(status) ? "pending" : status.ToLowerInvariant();

    /// <summary>
    /// Every status other than the three listed, "pending" included, gets the Unassigned label.
    /// </summary>
    private string FilterLabel(string status) => status switch
    {
        "exempted" => T("Ослободени", "Exempted"),
        "started" => T("Почнати", "Started"),
        "completed" => T("Завршени", "Completed"),
        _ => T("Нераспределени", "Unassigned")
    };

    private async void AdvanceButton_Click(object sender, RoutedEventArgs e)
    {
        // Ignored while a building load or another status change is running.
        if (sender is Button { Tag: BuildingRow row } && !_isLoadingBuildings)
            await ChangeStatusAsync(row, exempt: false);
    }

    private async void ExemptButton_Click(object sender, RoutedEventArgs e)
    {
        // Ignored while a building load or another status change is running.
        if (sender is Button { Tag: BuildingRow row } && !_isLoadingBuildings)
            await ChangeStatusAsync(row, exempt: true);
    }

    /// <summary>
    /// Sets the busy flag without checking it, because both callers check it first; the list stays
    /// disabled until the gateway call ends.
    /// </summary>
    private async Task ChangeStatusAsync(BuildingRow row, bool exempt)
    {
        _isLoadingBuildings = true;
        BuildingsList.IsEnabled = false;
        var changed = false;
        try
        {
            if (exempt)
                await _gateway.ExemptBuildingRequirementAsync(_connection, row.RequirementID, row.ObjectID);
            else
                await _gateway.AdvanceBuildingRequirementAsync(_connection, row.RequirementID, row.ObjectID);
            changed = true;
        }
        catch (Exception ex)
        {
            // On failure the error shows in the building status line and no refresh runs, so the
            // rows stay as they were.
            BuildingsStatusText.Text = ex.Message;
        }
        finally
        {
            BuildingsList.IsEnabled = true;
            _isLoadingBuildings = false;
        }

        // Runs after the finally block has cleared _isLoadingBuildings; otherwise the
        // LoadBuildingsAsync call inside RefreshAsync would return at once.
        if (changed)
            await RefreshAsync(row.RequirementID);
    }

    private BuildingRow CreateBuildingRow(Building_Requirement_Assignment_Out assignment)
    {
        var status = NormalizeStatus(assignment.Status);
        // Joins only the non-blank parts; for example "X" and "12" give "X 12", and "X" with an
        // empty number gives "X".
        var address = string.Join(" ", new[]
        {
            assignment.Address,
            assignment.Number
        }.Where(value => !string.IsNullOrWhiteSpace(value)));

        // Pending and started buildings can advance; exempted ones cannot be exempted again, but
        // completed ones still can. The next step reads Start for pending and Complete otherwise.
        return new BuildingRow
        {
            RequirementID = assignment.Requirement_ID,
            ObjectID = assignment.Object_ID,
            BuildingName = assignment.Building_Name ?? string.Empty,
            AddressLine = address,
            RawStatus = status,
            StatusLabel = StatusLabel(status),
            CanAdvance = status == "pending" || status == "started",
            CanExempt = status != "exempted",
            NextLabel = status == "pending" ? T("Започни", "Start") : T("Заврши", "Complete"),
            ExemptLabel = T("Ослободи", "Exempt")
        };
    }

    /// <summary>
    /// A "pending" status or any unknown status shows as Not started.
    /// </summary>
    private string StatusLabel(string status) => status switch
    {
        "started" => T("Почната", "Started"),
        "completed" => T("Завршена", "Completed"),
        "exempted" => T("Ослободена", "Exempted"),
        _ => T("Непочната", "Not started")
    };

    /// <summary>
    /// BuildingRow raises no change notification, so the rows are removed and added back to make
    /// the list show the updated labels.
    /// </summary>
    private void RebuildBuildingLabels()
    {
        var rows = _buildingRows.ToList();
        _buildingRows.Clear();
        foreach (var row in rows)
        {
            row.StatusLabel = StatusLabel(row.RawStatus);
            row.NextLabel = row.RawStatus == "pending" ? T("Започни", "Start") : T("Заврши", "Complete");
            row.ExemptLabel = T("Ослободи", "Exempt");
            _buildingRows.Add(row);
        }
    }

    private void UpdateStatus()
    {
        StatusText.Text = _localization.Format("Вкупно обврски: {0}", "Total requirements: {0}", _rows.Count);
    }

    /// <summary>
    /// One requirement with its four status counts, which feed the list cells.
    /// </summary>
    private sealed record RequirementRow(int ID, string Title, int Unassigned, int Exempted, int Started, int Completed);

    /// <summary>
    /// The identity and the allowed actions are fixed when the row is made; the text labels can be
    /// set so that RebuildBuildingLabels can change their language.
    /// </summary>
    private sealed class BuildingRow
    {
        public int RequirementID { get; init; }
        public int ObjectID { get; init; }
        public string BuildingName { get; init; } = string.Empty;
        public string AddressLine { get; init; } = string.Empty;
        /// <summary>
        /// Holds the normalized status, which the labels are rebuilt from.
        /// </summary>
        public string RawStatus { get; init; } = string.Empty;
        public string StatusLabel { get; set; } = string.Empty;
        public bool CanAdvance { get; init; }
        public bool CanExempt { get; init; }
        public string NextLabel { get; set; } = string.Empty;
        public string ExemptLabel { get; set; } = string.Empty;
    }
}
