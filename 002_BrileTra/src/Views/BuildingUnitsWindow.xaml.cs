/*
 * Part of a WinUI window class that holds the state for a building's units, entrances and floors,
 * and lets code in the same assembly request a deficiency correction by storing its target and
 * then queuing it.
 */
using System;
using System.Net.Http;
using BrileTra.Models;
using BrileTra.Services;
using BrileTra.Controls;
using Microsoft.UI;
using Microsoft.UI.Xaml;
using Microsoft.UI.Xaml.Controls;
using Microsoft.UI.Xaml.Media;
using Microsoft.UI.Windowing;
using Microsoft.UI.Input;
using WinRT.Interop;
using root;
using TranslateX;
using Microsoft.UI.Xaml.Documents;
using Microsoft.UI.Xaml.Input;
using Newtonsoft.Json;
using Windows.Foundation;
using Grid = Microsoft.UI.Xaml.Controls.Grid;

namespace BrileTra.Views
{
    public sealed partial class BuildingUnitsWindow : Window
    {
        /// <summary>
        /// Holds only one correction target; each call to RequestDeficiencyCorrection replaces
        /// whatever was stored before.
        /// </summary>
        private BuildingCorrectionTarget _deficiencyCorrection;
        private string _editorCorrectionField;
        private DateTime? _holderBillingPeriod;
        /// <summary>
        /// These nullable holder values start as null until they are assigned.
        /// </summary>
        private int? _holderEntranceId;
        private int? _holderRequestedUnitId;
        private bool _holderCorrectionOpen;
        /// <summary>
        /// Readonly fields can be assigned only in a constructor or initializer, so the user,
        /// connection, building and services stay fixed for this window's lifetime.
        /// </summary>
        private readonly LocalizationService _localization;
        private readonly User _user;
        private readonly User_Connection _connection;
        private readonly Managed_Object _building;
        private readonly bool _isHosted;
        private readonly BuildingUnitRegistryService _service;
        private readonly BuildingEntranceService _entranceService;
        private readonly BuildingFloorService _floorService;
        private BuildingUnitRecord _selectedUnit;
        private bool _isUpdatingFilter;
        private bool _isUpdatingScope;
        private bool _isApplyingUnitFilter;
        /// <summary>
        /// Both scope ids start as null until they are assigned.
        /// </summary>
        private int? _scopeEntranceId;
        private int? _scopeFloorId;
        private int _correctionHighlightVersion;
        private bool _isBusy;
        private bool _isClosed;
        private BuildingFloorRecord _initialFloor;
        private int? _pendingUnitId;
        private string _readinessCorrection;

        /// <summary>
        /// Internal, so only code in the same assembly can call it. The target, including a null
        /// one, is stored without any check before the queue call.
        /// </summary>
        internal void RequestDeficiencyCorrection(BuildingCorrectionTarget target)
        {
            _deficiencyCorrection = target;
            QueueDeficiencyCorrection();
        }
    }
}
