using BrileTra.Controls;
using BrileTra.Models;
using Microsoft.UI;
using Microsoft.UI.Dispatching;
using Microsoft.UI.Windowing;
using Microsoft.UI.Xaml;
using Microsoft.UI.Xaml.Controls;
using root;
using System;
using System.Linq;
using TranslateX;
using Windows.Graphics;
using Windows.UI;
using Windows.UI.ViewManagement;
using WinRT;

namespace BrileTra.Views
{
    public sealed partial class BuildingUnitsWindow : Window, Microsoft.UI.Xaml.Markup.IComponentConnector
    {
        private void ConfigureSystemCaptionButtons()
        {
            if (!AppWindowTitleBar.IsCustomizationSupported())
                return;

            var uiType = UIColorType.Foreground;
            var foregroundColor = _uiSettings.GetColorValue(uiType);
            var titleBar = AppWindow.TitleBar;
            titleBar.ButtonBackgroundColor = Color.FromArgb(0, 0, 0, 0);
            titleBar.ButtonInactiveBackgroundColor = Color.FromArgb(0, 0, 0, 0);
            titleBar.ButtonForegroundColor = foregroundColor;
            titleBar.ButtonInactiveForegroundColor = Color.FromArgb(155, foregroundColor.R, foregroundColor.G, foregroundColor.B);
            titleBar.ButtonHoverBackgroundColor = Color.FromArgb(24, foregroundColor.R, foregroundColor.G, foregroundColor.B);
            titleBar.ButtonPressedBackgroundColor = Color.FromArgb(42, foregroundColor.R, foregroundColor.G, foregroundColor.B);
            titleBar.ButtonHoverForegroundColor = foregroundColor;
            titleBar.ButtonPressedForegroundColor = foregroundColor;
            UpdateCaptionInset();
        }

        private void UISettings_ColorValuesChanged(UISettings sender, object args)
        {
            DispatcherQueue.TryEnqueue(() =>
            {
                if (!_isClosed)
                {
                    ApplySystemTheme();
                }
            });
        }

        private void AppWindow_Changed(AppWindow sender, AppWindowChangedEventArgs args)
        {
            DispatcherQueue.TryEnqueue(UpdateCaptionInset);
        }

        private void UpdateCaptionInset()
        {
            if (!_isClosed)
            {
                AppTitleBar.UpdateCaptionInset(AppWindow.TitleBar.RightInset);
            }
        }

        private void CenterWindow()
        {
            var displayArea = DisplayArea.GetFromWindowId(AppWindow.Id, DisplayAreaFallback.Primary);
            if (displayArea is null)
            {
                return;
            }

            RectInt32 workArea = displayArea.WorkArea;
            int x = workArea.X + Math.Max(0, (workArea.Width - AppWindow.Size.Width) / 2);
            int y = workArea.Y + Math.Max(0, (workArea.Height - AppWindow.Size.Height) / 2);
            AppWindow.Move(new PointInt32(x, y));
        }

        private void BuildingUnitsWindow_Closed(object sender, WindowEventArgs args)
        {
            if (_isClosed)
            {
                return;
            }

            _isClosed = true;
            AppTitleBar.LanguageChanged -= AppTitleBar_LanguageChanged;
            AppWindow.Changed -= AppWindow_Changed;
            _uiSettings.ColorValuesChanged -= UISettings_ColorValuesChanged;
            Closed -= BuildingUnitsWindow_Closed;
        }

        private string LocalizeUserRole(User user)
        {
            var role = user.Type?.Trim();
            if (string.IsNullOrWhiteSpace(role) || role.Equals("operator", StringComparison.OrdinalIgnoreCase))
            {
                return _localization.Text("Operator");
            }

            return role;
        }

        private static string DisplayName(User user)
        {
            var name = (user.Name + " " + user.Surname).Trim();
            return string.IsNullOrWhiteSpace(name) ? user.Username ?? string.Empty : name;
        }

        [System.CodeDom.Compiler.GeneratedCodeAttribute("Microsoft.UI.Xaml.Markup.Compiler", " 3.0.0.2609")]
        [System.Diagnostics.DebuggerNonUserCodeAttribute()]
        public void InitializeComponent()
        {
            if (_contentLoaded)
                return;

            _contentLoaded = true;

            // Load the XAML resources
            global::System.Uri resourceLocator = new global::System.Uri("ms-appx:///Views/BuildingUnitsWindow.xaml");
            global::Microsoft.UI.Xaml.Application.LoadComponent(this, resourceLocator, global::Microsoft.UI.Xaml.Controls.Primitives.ComponentResourceLocation.Application);
        }

        [System.CodeDom.Compiler.GeneratedCodeAttribute("Microsoft.UI.Xaml.Markup.Compiler", " 3.0.0.2609")]
        [System.Diagnostics.DebuggerNonUserCodeAttribute()]
        public void Connect(int connectionId, object target)
        {
            switch (connectionId)
            {
                case 2:
                    WindowRoot = target.As<global::Microsoft.UI.Xaml.Controls.Grid>();
                    break;
                case 3:
                    AppTitleBar = target.As<global::BrileTra.Controls.VelriMexTitleBar>();
                    break;
                case 4:
                    RegistryLayoutGrid = target.As<global::Microsoft.UI.Xaml.Controls.Grid>();
                    break;
                case 5:
                    PageHeader = target.As<global::Microsoft.UI.Xaml.Controls.StackPanel>();
                    break;
                case 6:
                    RegistryCommandBar = target.As<global::Microsoft.UI.Xaml.Controls.Grid>();
                    break;
                case 7:
                    MessageBar = target.As<global::Microsoft.UI.Xaml.Controls.InfoBar>();
                    break;
                case 8:
                    RegistryBodyGrid = target.As<global::Microsoft.UI.Xaml.Controls.Grid>();
                    break;
                case 9:
                    StatusText = target.As<global::Microsoft.UI.Xaml.Controls.TextBlock>();
                    break;
                case 10:
                    StructureHost = target.As<global::Microsoft.UI.Xaml.Controls.ContentPresenter>();
                    break;
                case 11:
                    UnitsListPanel = target.As<global::Microsoft.UI.Xaml.Controls.Border>();
                    break;
                case 12:
                    RegistryDetailsPanel = target.As<global::Microsoft.UI.Xaml.Controls.Border>();
                    break;
                case 13:
                    EmptyDetailsPanel = target.As<global::Microsoft.UI.Xaml.Controls.StackPanel>();
                    break;
                case 14:
                    DetailsScrollViewer = target.As<global::Microsoft.UI.Xaml.Controls.ScrollViewer>();
                    break;
                case 15:
                    RegistryDetailsStack = target.As<global::Microsoft.UI.Xaml.Controls.StackPanel>();
                    break;
                case 16:
                    CompletenessItemsPanel = target.As<global::Microsoft.UI.Xaml.Controls.StackPanel>();
                    break;
                case 17:
                    CompletenessTitleText = target.As<global::Microsoft.UI.Xaml.Controls.TextBlock>();
                    break;
                case 18:
                    CompletenessSubtitleText = target.As<global::Microsoft.UI.Xaml.Controls.TextBlock>();
                    break;
                case 19:
                    LeasesList = target.As<global::Microsoft.UI.Xaml.Controls.ListView>();
                    break;
                case 20:
                    NoLeasesText = target.As<global::Microsoft.UI.Xaml.Controls.TextBlock>();
                    break;
                case 22:
                    ((global::Microsoft.UI.Xaml.Controls.Primitives.ButtonBase)(target.As<global::Microsoft.UI.Xaml.Controls.Button>())).Click += EditLeaseButton_Click;
                    break;
                case 23:
                    ((global::Microsoft.UI.Xaml.Controls.Primitives.ButtonBase)(target.As<global::Microsoft.UI.Xaml.Controls.Button>())).Click += ArchiveLeaseButton_Click;
                    break;
                case 24:
                    AddTenantButton = target.As<global::Microsoft.UI.Xaml.Controls.Button>();
                    ((global::Microsoft.UI.Xaml.Controls.Primitives.ButtonBase)AddTenantButton).Click += AddTenantButton_Click;
                    break;
                case 25:
                    AddTenantButtonText = target.As<global::Microsoft.UI.Xaml.Controls.TextBlock>();
                    break;
                case 26:
                    LeasesTitleText = target.As<global::Microsoft.UI.Xaml.Controls.TextBlock>();
                    break;
                case 27:
                    LeasesSubtitleText = target.As<global::Microsoft.UI.Xaml.Controls.TextBlock>();
                    break;
                case 28:
                    SetInvoiceHolderButton = target.As<global::Microsoft.UI.Xaml.Controls.Button>();
                    ((global::Microsoft.UI.Xaml.Controls.Primitives.ButtonBase)SetInvoiceHolderButton).Click += SetInvoiceHolderButton_Click;
                    break;
                case 29:
                    PartiesList = target.As<global::Microsoft.UI.Xaml.Controls.ListView>();
                    break;
                case 30:
                    NoPartiesText = target.As<global::Microsoft.UI.Xaml.Controls.TextBlock>();
                    break;
                case 32:
                    ((global::Microsoft.UI.Xaml.Controls.Primitives.ButtonBase)(target.As<global::Microsoft.UI.Xaml.Controls.Button>())).Click += EditPartyButton_Click;
                    break;
                case 33:
                    ((global::Microsoft.UI.Xaml.Controls.Primitives.ButtonBase)(target.As<global::Microsoft.UI.Xaml.Controls.Button>())).Click += ArchivePartyButton_Click;
                    break;
                case 34:
                    ShowHistoryToggle = target.As<global::Microsoft.UI.Xaml.Controls.ToggleSwitch>();
                    ShowHistoryToggle.Toggled += ShowHistoryToggle_Toggled;
                    break;
                case 35:
                    AddPartyButton = target.As<global::Microsoft.UI.Xaml.Controls.Button>();
                    ((global::Microsoft.UI.Xaml.Controls.Primitives.ButtonBase)AddPartyButton).Click += AddPartyButton_Click;
                    break;
                case 36:
                    AddPartyButtonText = target.As<global::Microsoft.UI.Xaml.Controls.TextBlock>();
                    break;
                case 37:
                    PartiesTitleText = target.As<global::Microsoft.UI.Xaml.Controls.TextBlock>();
                    break;
                case 38:
                    PartiesSubtitleText = target.As<global::Microsoft.UI.Xaml.Controls.TextBlock>();
                    break;
                case 39:
                    LegalDataTitleText = target.As<global::Microsoft.UI.Xaml.Controls.TextBlock>();
                    break;
                case 40:
                    UnitTypeLabelText = target.As<global::Microsoft.UI.Xaml.Controls.TextBlock>();
                    break;
                case 41:
                    ((global::Microsoft.UI.Xaml.Controls.Primitives.ButtonBase)(target.As<global::Microsoft.UI.Xaml.Controls.Button>())).Click += LegalValueButton_Click;
                    break;
                case 42:
                    LegalPartKindLabelText = target.As<global::Microsoft.UI.Xaml.Controls.TextBlock>();
                    break;
                case 43:
                    ((global::Microsoft.UI.Xaml.Controls.Primitives.ButtonBase)(target.As<global::Microsoft.UI.Xaml.Controls.Button>())).Click += LegalValueButton_Click;
                    break;
                case 44:
                    SubtypeLabelText = target.As<global::Microsoft.UI.Xaml.Controls.TextBlock>();
                    break;
                case 45:
                    ((global::Microsoft.UI.Xaml.Controls.Primitives.ButtonBase)(target.As<global::Microsoft.UI.Xaml.Controls.Button>())).Click += LegalValueButton_Click;
                    break;
                case 46:
                    UnitNumberLabelText = target.As<global::Microsoft.UI.Xaml.Controls.TextBlock>();
                    break;
                case 47:
                    ((global::Microsoft.UI.Xaml.Controls.Primitives.ButtonBase)(target.As<global::Microsoft.UI.Xaml.Controls.Button>())).Click += LegalValueButton_Click;
                    break;
                case 48:
                    EntranceLabelText = target.As<global::Microsoft.UI.Xaml.Controls.TextBlock>();
                    break;
                case 49:
                    ((global::Microsoft.UI.Xaml.Controls.Primitives.ButtonBase)(target.As<global::Microsoft.UI.Xaml.Controls.Button>())).Click += LegalValueButton_Click;
                    break;
                case 50:
                    FloorLabelText = target.As<global::Microsoft.UI.Xaml.Controls.TextBlock>();
                    break;
                case 51:
                    ((global::Microsoft.UI.Xaml.Controls.Primitives.ButtonBase)(target.As<global::Microsoft.UI.Xaml.Controls.Button>())).Click += LegalValueButton_Click;
                    break;
                case 52:
                    PositionLabelText = target.As<global::Microsoft.UI.Xaml.Controls.TextBlock>();
                    break;
                case 53:
                    ((global::Microsoft.UI.Xaml.Controls.Primitives.ButtonBase)(target.As<global::Microsoft.UI.Xaml.Controls.Button>())).Click += LegalValueButton_Click;
                    break;
                case 54:
                    AreaLabelText = target.As<global::Microsoft.UI.Xaml.Controls.TextBlock>();
                    break;
                case 55:
                    ((global::Microsoft.UI.Xaml.Controls.Primitives.ButtonBase)(target.As<global::Microsoft.UI.Xaml.Controls.Button>())).Click += LegalValueButton_Click;
                    break;
                case 56:
                    BuildingShareLabelText = target.As<global::Microsoft.UI.Xaml.Controls.TextBlock>();
                    break;
                case 57:
                    BuildingShareValueText = target.As<global::Microsoft.UI.Xaml.Controls.TextBlock>();
                    break;
                case 58:
                    TitleDeedLabelText = target.As<global::Microsoft.UI.Xaml.Controls.TextBlock>();
                    break;
                case 59:
                    ((global::Microsoft.UI.Xaml.Controls.Primitives.ButtonBase)(target.As<global::Microsoft.UI.Xaml.Controls.Button>())).Click += LegalValueButton_Click;
                    break;
                case 60:
                    UsageStatusLabelText = target.As<global::Microsoft.UI.Xaml.Controls.TextBlock>();
                    break;
                case 61:
                    UsageStatusButton = target.As<global::Microsoft.UI.Xaml.Controls.Button>();
                    ((global::Microsoft.UI.Xaml.Controls.Primitives.ButtonBase)UsageStatusButton).Click += LegalValueButton_Click;
                    break;
                case 62:
                    CadastralMunicipalityLabelText = target.As<global::Microsoft.UI.Xaml.Controls.TextBlock>();
                    break;
                case 63:
                    ((global::Microsoft.UI.Xaml.Controls.Primitives.ButtonBase)(target.As<global::Microsoft.UI.Xaml.Controls.Button>())).Click += LegalValueButton_Click;
                    break;
                case 64:
                    CadastralParcelLabelText = target.As<global::Microsoft.UI.Xaml.Controls.TextBlock>();
                    break;
                case 65:
                    ((global::Microsoft.UI.Xaml.Controls.Primitives.ButtonBase)(target.As<global::Microsoft.UI.Xaml.Controls.Button>())).Click += LegalValueButton_Click;
                    break;
                case 66:
                    UnitNoteLabelText = target.As<global::Microsoft.UI.Xaml.Controls.TextBlock>();
                    break;
                case 67:
                    ((global::Microsoft.UI.Xaml.Controls.Primitives.ButtonBase)(target.As<global::Microsoft.UI.Xaml.Controls.Button>())).Click += LegalValueButton_Click;
                    break;
                case 68:
                    ParentUnitLabelText = target.As<global::Microsoft.UI.Xaml.Controls.TextBlock>();
                    break;
                case 69:
                    ((global::Microsoft.UI.Xaml.Controls.Primitives.ButtonBase)(target.As<global::Microsoft.UI.Xaml.Controls.Button>())).Click += LegalValueButton_Click;
                    break;
                case 70:
                    BeneficiariesLabelText = target.As<global::Microsoft.UI.Xaml.Controls.TextBlock>();
                    break;
                case 71:
                    ((global::Microsoft.UI.Xaml.Controls.Primitives.ButtonBase)(target.As<global::Microsoft.UI.Xaml.Controls.Button>())).Click += LegalValueButton_Click;
                    break;
                case 72:
                    ComplianceStatusLabelText = target.As<global::Microsoft.UI.Xaml.Controls.TextBlock>();
                    break;
                case 73:
                    ((global::Microsoft.UI.Xaml.Controls.Primitives.ButtonBase)(target.As<global::Microsoft.UI.Xaml.Controls.Button>())).Click += LegalValueButton_Click;
                    break;
                case 74:
                    VerifiedTimeLabelText = target.As<global::Microsoft.UI.Xaml.Controls.TextBlock>();
                    break;
                case 75:
                    ((global::Microsoft.UI.Xaml.Controls.Primitives.ButtonBase)(target.As<global::Microsoft.UI.Xaml.Controls.Button>())).Click += LegalValueButton_Click;
                    break;
                case 76:
                    VerifiedByLabelText = target.As<global::Microsoft.UI.Xaml.Controls.TextBlock>();
                    break;
                case 77:
                    ((global::Microsoft.UI.Xaml.Controls.Primitives.ButtonBase)(target.As<global::Microsoft.UI.Xaml.Controls.Button>())).Click += LegalValueButton_Click;
                    break;
                case 78:
                    VerificationSourceLabelText = target.As<global::Microsoft.UI.Xaml.Controls.TextBlock>();
                    break;
                case 79:
                    ((global::Microsoft.UI.Xaml.Controls.Primitives.ButtonBase)(target.As<global::Microsoft.UI.Xaml.Controls.Button>())).Click += LegalValueButton_Click;
                    break;
                case 80:
                    VerificationSourceValueText = target.As<global::Microsoft.UI.Xaml.Controls.TextBlock>();
                    break;
                case 81:
                    VerifiedByValueText = target.As<global::Microsoft.UI.Xaml.Controls.TextBlock>();
                    break;
                case 82:
                    VerifiedTimeValueText = target.As<global::Microsoft.UI.Xaml.Controls.TextBlock>();
                    break;
                case 83:
                    ComplianceStatusValueText = target.As<global::Microsoft.UI.Xaml.Controls.TextBlock>();
                    break;
                case 84:
                    BeneficiariesValueText = target.As<global::Microsoft.UI.Xaml.Controls.TextBlock>();
                    break;
                case 85:
                    ParentUnitValueText = target.As<global::Microsoft.UI.Xaml.Controls.TextBlock>();
                    break;
                case 86:
                    UnitNoteValueText = target.As<global::Microsoft.UI.Xaml.Controls.TextBlock>();
                    break;
                case 87:
                    CadastralParcelValueText = target.As<global::Microsoft.UI.Xaml.Controls.TextBlock>();
                    break;
                case 88:
                    CadastralMunicipalityValueText = target.As<global::Microsoft.UI.Xaml.Controls.TextBlock>();
                    break;
                case 89:
                    UsageStatusValueText = target.As<global::Microsoft.UI.Xaml.Controls.TextBlock>();
                    break;
                case 90:
                    TitleDeedValueText = target.As<global::Microsoft.UI.Xaml.Controls.TextBlock>();
                    break;
                case 91:
                    AreaValueText = target.As<global::Microsoft.UI.Xaml.Controls.TextBlock>();
                    break;
                case 92:
                    PositionValueText = target.As<global::Microsoft.UI.Xaml.Controls.TextBlock>();
                    break;
                case 93:
                    FloorValueText = target.As<global::Microsoft.UI.Xaml.Controls.TextBlock>();
                    break;
                case 94:
                    EntranceValueText = target.As<global::Microsoft.UI.Xaml.Controls.TextBlock>();
                    break;
                case 95:
                    UnitNumberValueText = target.As<global::Microsoft.UI.Xaml.Controls.TextBlock>();
                    break;
                case 96:
                    SubtypeValueText = target.As<global::Microsoft.UI.Xaml.Controls.TextBlock>();
                    break;
                case 97:
                    LegalPartKindValueText = target.As<global::Microsoft.UI.Xaml.Controls.TextBlock>();
                    break;
                case 98:
                    UnitTypeValueText = target.As<global::Microsoft.UI.Xaml.Controls.TextBlock>();
                    break;
                case 99:
                    EditUnitButton = target.As<global::Microsoft.UI.Xaml.Controls.Button>();
                    ((global::Microsoft.UI.Xaml.Controls.Primitives.ButtonBase)EditUnitButton).Click += EditUnitButton_Click;
                    break;
                case 100:
                    ArchiveUnitButton = target.As<global::Microsoft.UI.Xaml.Controls.Button>();
                    ((global::Microsoft.UI.Xaml.Controls.Primitives.ButtonBase)ArchiveUnitButton).Click += ArchiveUnitButton_Click;
                    break;
                case 101:
                    ArchiveUnitButtonText = target.As<global::Microsoft.UI.Xaml.Controls.TextBlock>();
                    break;
                case 102:
                    EditUnitButtonText = target.As<global::Microsoft.UI.Xaml.Controls.TextBlock>();
                    break;
                case 103:
                    SelectedUnitTitleText = target.As<global::Microsoft.UI.Xaml.Controls.TextBlock>();
                    break;
                case 104:
                    SelectedUnitSubtitleText = target.As<global::Microsoft.UI.Xaml.Controls.TextBlock>();
                    break;
                case 105:
                    EmptyDetailsTitleText = target.As<global::Microsoft.UI.Xaml.Controls.TextBlock>();
                    break;
                case 106:
                    EmptyDetailsSubtitleText = target.As<global::Microsoft.UI.Xaml.Controls.TextBlock>();
                    break;
                case 107:
                    UnitsList = target.As<global::Microsoft.UI.Xaml.Controls.ListView>();
                    ((global::Microsoft.UI.Xaml.Controls.Primitives.Selector)UnitsList).SelectionChanged += UnitsList_SelectionChanged;
                    ((global::Microsoft.UI.Xaml.UIElement)UnitsList).DoubleTapped += UnitsList_DoubleTapped;
                    break;
                case 109:
                    UnitsListTitleText = target.As<global::Microsoft.UI.Xaml.Controls.TextBlock>();
                    break;
                case 110:
                    ScopeBox = target.As<global::Microsoft.UI.Xaml.Controls.ComboBox>();
                    ((global::Microsoft.UI.Xaml.Controls.Primitives.Selector)ScopeBox).SelectionChanged += ScopeBox_SelectionChanged;
                    break;
                case 111:
                    AddElementButton = target.As<global::Microsoft.UI.Xaml.Controls.Button>();
                    ((global::Microsoft.UI.Xaml.Controls.Primitives.ButtonBase)AddElementButton).Click += AddElementButton_Click;
                    break;
                case 112:
                    SearchBox = target.As<global::Microsoft.UI.Xaml.Controls.TextBox>();
                    SearchBox.TextChanged += SearchBox_TextChanged;
                    break;
                case 113:
                    FilterBox = target.As<global::Microsoft.UI.Xaml.Controls.ComboBox>();
                    ((global::Microsoft.UI.Xaml.Controls.Primitives.Selector)FilterBox).SelectionChanged += FilterBox_SelectionChanged;
                    break;
                case 114:
                    RefreshButton = target.As<global::Microsoft.UI.Xaml.Controls.Button>();
                    ((global::Microsoft.UI.Xaml.Controls.Primitives.ButtonBase)RefreshButton).Click += RefreshButton_Click;
                    break;
                case 115:
                    BusyRing = target.As<global::Microsoft.UI.Xaml.Controls.ProgressRing>();
                    break;
                case 116:
                    VisibleCountText = target.As<global::Microsoft.UI.Xaml.Controls.TextBlock>();
                    break;
                case 117:
                    RentedUnitsLabel = target.As<global::Microsoft.UI.Xaml.Controls.TextBlock>();
                    break;
                case 118:
                    RentedUnitsValue = target.As<global::Microsoft.UI.Xaml.Controls.TextBlock>();
                    break;
                case 119:
                    MissingOwnerLabel = target.As<global::Microsoft.UI.Xaml.Controls.TextBlock>();
                    break;
                case 120:
                    MissingOwnerValue = target.As<global::Microsoft.UI.Xaml.Controls.TextBlock>();
                    break;
                case 121:
                    CompleteUnitsLabel = target.As<global::Microsoft.UI.Xaml.Controls.TextBlock>();
                    break;
                case 122:
                    CompleteUnitsValue = target.As<global::Microsoft.UI.Xaml.Controls.TextBlock>();
                    break;
                case 123:
                    TotalUnitsLabel = target.As<global::Microsoft.UI.Xaml.Controls.TextBlock>();
                    break;
                case 124:
                    TotalUnitsValue = target.As<global::Microsoft.UI.Xaml.Controls.TextBlock>();
                    break;
                case 125:
                    PageTitleText = target.As<global::Microsoft.UI.Xaml.Controls.TextBlock>();
                    break;
                case 126:
                    PageSubtitleText = target.As<global::Microsoft.UI.Xaml.Controls.TextBlock>();
                    break;
                default:
                    break;
            }
            this._contentLoaded = true;
        }
        [System.CodeDom.Compiler.GeneratedCodeAttribute("Microsoft.UI.Xaml.Markup.Compiler", " 3.0.0.2609")]
        [System.Diagnostics.DebuggerNonUserCodeAttribute()]
        public Microsoft.UI.Xaml.Markup.IComponentConnector GetBindingConnector(int connectionId, object target)
        {
            return null;
        }

        private bool ShouldShowLease(BuildingUnitLeaseRecord lease)
        {
            return ShowHistoryToggle.IsOn || !lease.IsArchived;
        }
        private void ApplyFloorSelection(BuildingUnitRecord unit, string value)        {            unit.FloorID = int.TryParse(value, out var id) ? id : default(int?);            unit.Floor = _floors.FirstOrDefault(item => item.ID == unit.FloorID)?.FloorNumber.ToString(System.Globalization.CultureInfo.InvariantCulture) ?? string.Empty;        }
    }
}
