/*
 * Handles this window's language, profile-window, theme and closing events, plus helpers that
 * build display text and invoice draft items. A language change from the title bar or the profile
 * window switches localization, saves the credentials with that language and reapplies the texts.
 * The profile window exists once at a time: it hides this window, and when it closes it unhooks
 * its handlers and shows this window again. System colour and contrast changes pick a light or
 * dark theme, restyle the caption buttons and pass their right inset to the title bar. Closing
 * sets _isClosed first, so queued callbacks that check the flag do nothing afterwards.
 */
using System.Net.Http.Json;
using BrileTra.Controls;
using BrileTra.Infrastructure;
using BrileTra.Models;
using Microsoft.UI;
using Microsoft.UI.Windowing;
using Microsoft.UI.Xaml;
using Microsoft.UI.Xaml.Media.Imaging;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using TranslateX;
using Windows.Foundation;
using Windows.Graphics;
using Windows.Storage.Streams;
using root;
using System.Collections;
using System.Collections.Concurrent;

namespace BrileTra.Views;

public sealed partial class BuildingWindow
{
    private async void AppTitleBar_LanguageChanged(object sender, LanguageX language)
    {
        // The UI switches language before the server call, so a failed or thrown update leaves the
        // new language on screen while Language_ID and the saved credentials stay unchanged.
        _localization.SetLanguage(language);
        ApplyLanguage();

        try
        {
            var result = await _gateway.UpdateUserAsync(_user, new Update_User_Data
            {
                Language_ID = GetLanguageId(language)
            });
            // A null result or one without Success counts as failure.
            if (result?.Success == true)
            {
                _user.Language_ID = GetLanguageId(language);
                _credentialStore.Save(_user.Username, _user.Password, language);
            }
        }
        catch
        {
        }
    }

    private void AppTitleBar_LoggedUserRequested(object sender, EventArgs e)
    {
        // Only one profile window is kept, so a second request brings the open one to the front.
        if (_profileWindow is not null)
        {
            _profileWindow.Activate();
            return;
        }

        _profileWindow = new UserProfileWindow(_user, _localization.CurrentLanguage, _gateway);
        _profileWindow.ProfileSaved += ProfileWindow_ProfileSaved;
        _profileWindow.LanguageChanged += ProfileWindow_LanguageChanged;
        _profileWindow.Closed += ProfileWindow_Closed;
        // This window stays hidden while the profile is open and is shown again in
        // ProfileWindow_Closed.
        AppWindow.Hide();
        _profileWindow.Activate();
    }

    private void ProfileWindow_ProfileSaved(object? sender, EventArgs e)
    {
        _credentialStore.Save(_user.Username, _user.Password, _localization.CurrentLanguage);
        ApplyLanguage();
    }

    private void ProfileWindow_LanguageChanged(object? sender, LanguageX language)
    {
        _localization.SetLanguage(language);
        _credentialStore.Save(_user.Username, _user.Password, language);
        ApplyLanguage();
    }

    private void ProfileWindow_Closed(object sender, WindowEventArgs args)
    {
        // Detaching the handlers and clearing the field lets the next request create a fresh
        // profile window.
        if (_profileWindow is not null)
        {
            _profileWindow.ProfileSaved -= ProfileWindow_ProfileSaved;
            _profileWindow.LanguageChanged -= ProfileWindow_LanguageChanged;
            _profileWindow.Closed -= ProfileWindow_Closed;
            _profileWindow = null;
        }

        // If this window closed while the profile was open, it must not be shown again.
        if (_isClosed)
        {
            return;
        }

        AppWindow.Show();
        Activate();
    }

    private void ApplySystemTheme()
    {
        // In high-contrast mode the theme is left to the system default.
        if (_accessibilitySettings.HighContrast)
        {
            WindowRoot.RequestedTheme = ElementTheme.Default;
        }
        else
        {
            Windows.UI.Color color = _uiSettings.GetColorValue(Windows.UI.ViewManagement.UIColorType.Background);
            // The channel sum ranges from 0 to 765, and a total above 382 counts as a bright
            // background. For example, white (765) gives Light and black (0) gives Dark.
            WindowRoot.RequestedTheme = color.R + color.G + color.B > 382 ? ElementTheme.Light : ElementTheme.Dark;
        }

        ConfigureSystemCaptionButtons();
    }

    private void ConfigureSystemCaptionButtons()
    {
        if (!AppWindowTitleBar.IsCustomizationSupported())
        {
            return;
        }

        Windows.UI.Color foreground = _uiSettings.GetColorValue(Windows.UI.ViewManagement.UIColorType.Foreground);
        var titleBar = AppWindow.TitleBar;
        // Button backgrounds are transparent. Hover, pressed and inactive states reuse the
        // foreground colour with alphas of 24, 42 and 155.
        titleBar.ButtonBackgroundColor = Windows.UI.Color.FromArgb(0, 0, 0, 0);
        titleBar.ButtonInactiveBackgroundColor = Windows.UI.Color.FromArgb(0, 0, 0, 0);
        titleBar.ButtonForegroundColor = foreground;
        titleBar.ButtonInactiveForegroundColor = Windows.UI.Color.FromArgb(155, foreground.R, foreground.G, foreground.B);
        titleBar.ButtonHoverBackgroundColor = Windows.UI.Color.FromArgb(24, foreground.R, foreground.G, foreground.B);
        titleBar.ButtonPressedBackgroundColor = Windows.UI.Color.FromArgb(42, foreground.R, foreground.G, foreground.B);
        titleBar.ButtonHoverForegroundColor = foreground;
        titleBar.ButtonPressedForegroundColor = foreground;
        // The inset is refreshed after restyling because the caption button area sets the title
        // bar's right padding.
        UpdateCaptionInset();
    }

    private void UpdateCaptionInset()
    {
        if (!_isClosed)
        {
            AppTitleBar.UpdateCaptionInset(AppWindow.TitleBar.RightInset);
        }
    }

    private void AppWindow_Changed(AppWindow sender, AppWindowChangedEventArgs args)
    {
        if (!_isClosed)
        {
            // The inset update is queued on this window's dispatcher so it runs on the UI thread.
            DispatcherQueue.TryEnqueue(UpdateCaptionInset);
        }
    }

    private void UISettings_ColorValuesChanged(Windows.UI.ViewManagement.UISettings sender, object args)
    {
        if (!_isClosed)
        {
            // ColorValuesChanged can be raised off the UI thread, so the theme is reapplied
            // through the dispatcher.
            DispatcherQueue.TryEnqueue(ApplySystemTheme);
        }
    }

    private void BuildingWindow_Closed(object sender, WindowEventArgs args)
    {
        // The flag is set before the child windows close, so their Closed handlers and any queued
        // updates see it.
        _isClosed = true;
        _invoiceItemEditorWindow?.Close();
        _invoicePrintWindow?.Close();
        _invoicePreparationWindow?.Close();
        _invoicePreparationParent = null;
        _buildingUnitsWindow?.Close();
        _unitRegistryButton.Click -= UnitRegistryButton_Click;
        AppTitleBar.LanguageChanged -= AppTitleBar_LanguageChanged;
        AppTitleBar.LoggedUserRequested -= AppTitleBar_LoggedUserRequested;
        AppWindow.Changed -= AppWindow_Changed;
        _uiSettings.ColorValuesChanged -= UISettings_ColorValuesChanged;
    }

    private int GetLanguageId(LanguageX language)
    {
        // A language's id is its 1-based position in SupportedLanguages, so the third entry gives
        // 3. An unlisted language falls back to the user's current id, or 1.
        for (int index = 0; index < _localization.SupportedLanguages.Count; index++)
        {
            if (_localization.SupportedLanguages[index].Value == language)
            {
                return index + 1;
            }
        }

        return _user.Language_ID ?? 1;
    }

    private string LocalizeUserRole(User user)
    {
        // A null or blank type, or "operator" in any casing, gives the localized Operator label.
        // Any other role is returned trimmed and untranslated.
        string role = user.Type?.Trim();
        if (string.IsNullOrWhiteSpace(role))
        {
            return _localization.Text("Operator");
        }

        return role.Equals("operator", StringComparison.OrdinalIgnoreCase)
            ? _localization.Text("Operator")
            : role;
    }

    private static string BuildDisplayName(User user)
    {
        // Null parts concatenate as empty, so a null Name with Surname "Ivanov" gives "Ivanov". If
        // both are blank, Username is used.
        string fullName = (user.Name + " " + user.Surname).Trim();
        return string.IsNullOrWhiteSpace(fullName) ? user.Username : fullName;
    }

    private static string GetCompanyName(User_Connection connection)
    {
        if (!string.IsNullOrWhiteSpace(connection.Short_Name))
        {
            return connection.Short_Name;
        }

        // Falls back from Short_Name to Database, then to a fixed default name.
        return string.IsNullOrWhiteSpace(connection.Database) ? "VelriMex" : connection.Database;
    }

    private static readonly IComparer<string> ApartmentNumberComparer = Comparer<string>.Create(CompareNaturalText);

    private InvoiceDraftItem CreateDraftItem(HousingExpenseMap map)
    {
        // The name comes from the catalog item first, then from the map, then from localized
        // fallback text. It is written back to the map so later uses see the resolved name.
        JObject item = FindItem(map.Item_ID);
        string name = Text(item, "name");
        if (string.IsNullOrWhiteSpace(name))
        {
            name = map.Name;
        }

        if (string.IsNullOrWhiteSpace(name))
        {
            name = T("Ставка", "Item");
        }

        map.Name = name;
        // Total and DefaultTotal both start at the map price, or 0 when no price is set, and
        // PerResident starts at 0.
        return new InvoiceDraftItem
        {
            Map = map,
            Name = name,
            Total = map.Price ?? 0,
            DefaultTotal = map.Price ?? 0,
            PerResident = 0,
            Tax = map.Tax,
            IsDocumented = Boolean(item, "is_documented")
        };
    }

    private sealed record FundChargeRow(int Uid, DateTime Date, int InvoiceNumber, string ResidentName, decimal Amount);

}
