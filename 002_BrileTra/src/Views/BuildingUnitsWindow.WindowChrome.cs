/*
 * Styles the window's system caption buttons from the system foreground colour, keeps the custom
 * title bar's right inset in step with the window, centres the window on its display's work area
 * and unhooks its event handlers once on close. Event callbacks queue their work on the dispatcher
 * and check _isClosed before touching the window. Small helpers format users, leases and floors.
 */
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
    public sealed partial class BuildingUnitsWindow : Window
    {
        private void ConfigureSystemCaptionButtons()
        {
            if (!AppWindowTitleBar.IsCustomizationSupported())
                return;

            var uiType = UIColorType.Foreground;
            var foregroundColor = _uiSettings.GetColorValue(uiType);
            var titleBar = AppWindow.TitleBar;
            // Backgrounds are fully transparent so the custom title bar shows through, and the
            // other states tint the foreground by alpha only: for a white foreground, hover
            // becomes (24, 255, 255, 255).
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
            // UISettings may raise this off the UI thread, and the window may close before the
            // queued work runs, hence the second check.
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
            DisplayArea? displayArea;
            try
            {
                displayArea = DisplayArea.GetFromWindowId(AppWindow.Id, DisplayAreaFallback.Primary);
            }
            catch (NotImplementedException)
            {
                // Uno's hosts have no display areas; the window stays where the system put it.
                return;
            }
            if (displayArea is null)
            {
                return;
            }

            RectInt32 workArea = displayArea.WorkArea;
            // Math.Max keeps the window's corner inside the work area when the window is larger
            // than it. Example: a 1920 wide area at X 0 and a 1480 wide window give x = 220, while
            // a 2000 wide window gives x = 0.
            int x = workArea.X + Math.Max(0, (workArea.Width - AppWindow.Size.Width) / 2);
            int y = workArea.Y + Math.Max(0, (workArea.Height - AppWindow.Size.Height) / 2);
            AppWindow.Move(new PointInt32(x, y));
        }

        private void BuildingUnitsWindow_Closed(object sender, WindowEventArgs args)
        {
            // The guard makes the unhooking run once, and removing this handler last stops later
            // Closed events from reaching it.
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
            // A blank, null or "operator" role in any letter case becomes the localized Operator
            // text, and any other role is returned trimmed as stored.
            var role = user.Type?.Trim();
            if (string.IsNullOrWhiteSpace(role) || role.Equals("operator", StringComparison.OrdinalIgnoreCase))
            {
                return _localization.Text("Operator");
            }

            return role;
        }

        private static string DisplayName(User user)
        {
            // With Name "Ana" and Surname null this gives "Ana", and with both blank it falls back
            // to Username or an empty string.
            var name = (user.Name + " " + user.Surname).Trim();
            return string.IsNullOrWhiteSpace(name) ? user.Username ?? string.Empty : name;
        }

        private bool ShouldShowLease(BuildingUnitLeaseRecord lease)
        {
            // Archived leases are listed only while the history toggle is on.
            return ShowHistoryToggle.IsOn || !lease.IsArchived;
        }
        /// <summary>
        /// A non-numeric value clears FloorID and Floor, and an id not found in _floors leaves
        /// Floor empty.
        /// </summary>
        private void ApplyFloorSelection(BuildingUnitRecord unit, string value)        {            unit.FloorID = int.TryParse(value, out var id) ? id : default(int?);            unit.Floor = _floors.FirstOrDefault(item => item.ID == unit.FloorID)?.FloorNumber.ToString(System.Globalization.CultureInfo.InvariantCulture) ?? string.Empty;        }
    }
}
