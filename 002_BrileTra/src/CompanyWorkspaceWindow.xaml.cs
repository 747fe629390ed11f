/*
 * Hosts one company workspace for a logged-in user and a database connection. It puts a
 * DashboardView into WorkspaceHost, and when the dashboard reports a billing entrance selection,
 * it fills the custom title bar's full-height command area with invoice-draft, allocation and
 * invoice-creation buttons. Profile and company settings open in their own windows while this
 * window hides, and their Closed handlers show it again. Language changes relabel the title bar
 * and the dashboard and are saved to the gateway or the credential store. Theme and caption colors
 * follow the system settings, and _isClosed stops deferred and async callbacks from touching the
 * window once it has closed.
 */
using BrileTra.Controls;
using BrileTra.Infrastructure;
using BrileTra.Services;
using BrileTra.Views;
using Microsoft.UI.Windowing;
using Microsoft.UI.Xaml;
using Microsoft.UI.Xaml.Controls;
using Microsoft.UI.Xaml.Media;
using System;
using System.IO;
using System.Linq;
using System.Threading.Tasks;
using TranslateX;
using Windows.UI.ViewManagement;

namespace BrileTra;

public sealed partial class CompanyWorkspaceWindow : Window
{
    private readonly LocalizationService _localization;
    private readonly RootGateway _gateway;
    /// <summary>
    /// Saves username, password and language after a language or profile change.
    /// </summary>
    private readonly CredentialStore _credentialStore = new();
    private readonly root.User _user;
    private readonly root.User_Connection _connection;
    /// <summary>
    /// Source of system colors and of ColorValuesChanged; it is kept in a field so the handler can
    /// be removed on close.
    /// </summary>
    private readonly UISettings _uiSettings = new();
    /// <summary>
    /// Its HighContrast flag selects theme resources instead of computed accent colors, both for
    /// the window theme and for the billing button.
    /// </summary>
    private readonly AccessibilitySettings _accessibilitySettings = new();
    /// <summary>
    /// The current dashboard; BuildDashboard replaces it and moves the event handlers to the new
    /// instance.
    /// </summary>
    private DashboardView? _dashboard;
    /// <summary>
    /// Non-null only while a profile window is open, so a second request activates that window
    /// instead of opening another.
    /// </summary>
    private UserProfileWindow? _profileWindow;
    /// <summary>
    /// Same single-instance rule as _profileWindow, for the company settings window.
    /// </summary>
    private CompanySettingsWindow? _settingsWindow;
    /// <summary>
    /// Set first in the Closed handler; async continuations and dispatcher callbacks check it
    /// before they touch UI.
    /// </summary>
    private bool _isClosed;

    public CompanyWorkspaceWindow(
        LocalizationService localization,
        RootGateway gateway,
        root.User user,
        root.User_Connection connection)
    {
        _localization = localization;
        _gateway = gateway;
        _user = user;
        _connection = connection;
        // Must come before any use of AppTitleBar, WindowRoot or WorkspaceHost, which the XAML
        // creates.
        InitializeComponent();

        ExtendsContentIntoTitleBar = true;
        // The custom title bar's drag region becomes the draggable caption area once content
        // extends into the title bar.
        SetTitleBar(AppTitleBar.DragRegion);
        AppTitleBar.LanguageChanged += AppTitleBar_LanguageChanged;
        AppTitleBar.LoggedUserRequested += AppTitleBar_LoggedUserRequested;
        // The first secondary title bar button shows an icon-font glyph and opens the company
        // settings window.
        AppTitleBar.FirstSecondaryButton.Content = new FontIcon
        {
            Glyph = "\uE713",
            FontSize = 15
        };
        AppTitleBar.FirstSecondaryButton.Click += SettingsButton_Click;

        var appIconPath = Path.Combine(AppContext.BaseDirectory, "Assets", "AppIcon.ico");
        // The icon is set only when the file exists in the output Assets folder; otherwise the
        // default icon stays.
        if (File.Exists(appIconPath))
        {
            AppWindow.SetIcon(appIconPath);
        }

        // Theme first, because it also colors the caption buttons and sets the inset; then the
        // title bar texts; the dashboard is built last, so the window's resources are ready.
        ApplySystemTheme();
        ApplyLanguage();
        BuildDashboard();
        AppWindow.Changed += AppWindow_Changed;
        _uiSettings.ColorValuesChanged += UISettings_ColorValuesChanged;
        Closed += CompanyWorkspaceWindow_Closed;
    }

    public void Maximize()
    {
        // Only an overlapped presenter can be maximized; with any other presenter the call does
        // nothing.
        if (AppWindow.Presenter is OverlappedPresenter presenter)
        {
            presenter.Maximize();
        }
    }

    public void RefreshSystemBackdrop()
    {
        if (_isClosed)
        {
            return;
        }

        // Clearing the backdrop first makes the next line install a newly created Mica backdrop
        // rather than keep the old one.
        SystemBackdrop = null;
        SystemBackdrop = new MicaBackdrop();
    }

    private void BuildDashboard()
    {
        // Detaches the old dashboard so it can no longer show or hide this window or rebuild the
        // billing band.
        if (_dashboard is not null)
        {
            _dashboard.ChildWindowVisibilityChanged -= Dashboard_ChildWindowVisibilityChanged;
            _dashboard.BillingEntranceSelectionChanged -= Dashboard_BillingEntranceSelectionChanged;
        }

        // The billing band belonged to the old dashboard's selection, so it is cleared until the
        // new one raises a selection.
        AppTitleBar.FullHeightCommandContent = null;

        _dashboard = new DashboardView(_localization, _connection, BuildDisplayName(_user), this);
        _dashboard.ChildWindowVisibilityChanged += Dashboard_ChildWindowVisibilityChanged;
        _dashboard.BillingEntranceSelectionChanged += Dashboard_BillingEntranceSelectionChanged;
        WorkspaceHost.Content = _dashboard;
    }

    /// <summary>
    /// Rebuilds the whole billing band on every selection change. Values such as status text,
    /// amounts and the allocation method are read once here, so the band shows the dashboard state
    /// at the moment it was built.
    /// </summary>
    private void Dashboard_BillingEntranceSelectionChanged(bool selected)
    {
        if (_isClosed)
        {
            return;
        }

        // Cleared first, so a deselection (selected false) leaves the title bar command area
        // empty.
        AppTitleBar.FullHeightCommandContent = null;
        if (!selected)
        {
            return;
        }

        var accent = _accessibilitySettings.HighContrast
            ? ThemePalette.Brush(WindowRoot, "VelriMexAccentBrush")
            : ThemePalette.AccentBrush(1.0);
        // Feeds the brightness test below: weights 299, 587 and 114 sum to 1000, so white
        // (255,255,255) gives 255000 > 160000 and black text, pure blue (0,0,255) gives 29070 and
        // white text.
        var accentColor = ((SolidColorBrush)accent).Color;
        // High Contrast uses the theme's own button text brush. Otherwise a
        // light accent needs dark text while a dark accent needs light text.
        var accentForeground = _accessibilitySettings.HighContrast
            ? ThemePalette.Brush(WindowRoot, "VelriMexPrimaryButtonTextBrush")
            : new SolidColorBrush((299 * accentColor.R + 587 * accentColor.G + 114 * accentColor.B) > 160000
                ? Microsoft.UI.Colors.Black
                : Microsoft.UI.Colors.White);
        // Two lines: a fixed title and the dashboard's status text, which is empty when there is
        // no dashboard.
        var content = new StackPanel { Spacing = 3, VerticalAlignment = VerticalAlignment.Center };
        content.Children.Add(new TextBlock
        {
            Text = _localization.Translate("Креирај фактури", "Create invoices"),
            FontSize = 14,
            FontWeight = Microsoft.UI.Text.FontWeights.SemiBold,
            Foreground = accentForeground,
            TextWrapping = TextWrapping.NoWrap
        });
        content.Children.Add(new TextBlock
        {
            Text = _dashboard?.BillingCreateStatusText ?? string.Empty,
            FontSize = 10.5,
            Foreground = accentForeground,
            TextWrapping = TextWrapping.NoWrap
        });

        // Height 64 matches the command panel; the left border separates it from the allocation
        // button.
        var actionButton = new Button
        {
            Style = AppTitleBar.FullHeightButtonStyle,
            Background = accent,
            Foreground = accentForeground,
            Width = 150,
            Height = 64,
            Padding = new Thickness(8, 0, 8, 0),
            VerticalAlignment = VerticalAlignment.Stretch,
            BorderThickness = new Thickness(1, 0, 0, 0),
            Content = content
        };
        // Enabled when either action is available; the click handler chooses between them.
        actionButton.IsEnabled = _dashboard?.CanCreateBillingInvoices == true || _dashboard?.CanResolveBillingDocuments == true;
        // Hover and pressed list brushes get the accent at 0.85 and 0.7 opacity, so these states
        // keep the accent color; High Contrast keeps the plain theme accent.
        actionButton.Resources["SystemControlHighlightListLowBrush"] = _accessibilitySettings.HighContrast
            ? accent : ThemePalette.AccentBrush(0.85);
        actionButton.Resources["SystemControlHighlightListMediumBrush"] = _accessibilitySettings.HighContrast
            ? accent : ThemePalette.AccentBrush(0.7);
        // A disabled button also stops taking hits, so pointer input reaches the Border behind it.
        actionButton.IsHitTestVisible = actionButton.IsEnabled;
        // The transparent background makes the Border hit-testable, so the tooltip still appears
        // over a disabled button.
        var tooltipHost = new Border
        {
            Width = 150,
            Height = 64,
            Background = new SolidColorBrush(Microsoft.UI.Colors.Transparent),
            Child = actionButton
        };
        ToolTipService.SetToolTip(
            tooltipHost,
            _dashboard?.BillingCreateToolTipText ?? string.Empty);
        // The button is disabled while the call runs, so one click cannot start a second run.
        actionButton.Click += async (_, _) =>
        {
            if (_dashboard is null)
            {
                return;
            }

            actionButton.IsEnabled = false;
            try
            {
                // Resolving takes priority: when both actions are possible, this click only
                // resolves documents, and creating invoices needs another click.
                if (_dashboard.CanResolveBillingDocuments)
                {
                    await _dashboard.ResolveBillingDocumentsAsync();
                    return;
                }

                var result = await _dashboard.CreateBillingInvoicesAsync();
                // A null result means there is nothing to report, so no dialog opens.
                if (_isClosed || result is null)
                {
                    return;
                }

                var dialog = new ContentDialog
                {
                    XamlRoot = WindowRoot.XamlRoot,
                    Title = _localization.Translate("Фактурирање", "Billing"),
                    Content = result,
                    CloseButtonText = _localization.Translate("Затвори", "Close")
                };
                await dialog.ShowAsync();
            }
            catch (Exception exception)
            {
                // Failures go to a dialog that can send the user to the screen where a missing
                // requirement is fixed.
                await ShowBillingCreationErrorAsync(exception);
            }
            finally
            {
                // Runs after every path, early returns included, and re-reads both flags because
                // the operation may have changed them.
                if (!_isClosed)
                {
                    actionButton.IsEnabled = _dashboard?.CanCreateBillingInvoices == true || _dashboard?.CanResolveBillingDocuments == true;
                }
            }
        };

        // No background is set, so this button keeps the style's default look instead of the
        // accent.
        var allocationButton = new Button
        {
            Style = AppTitleBar.FullHeightButtonStyle,
            Width = 120,
            Height = 64,
            Padding = new Thickness(8, 0, 8, 0),
            VerticalAlignment = VerticalAlignment.Stretch,
            BorderThickness = new Thickness(1, 0, 0, 0)
        };
        var allocationContent = new StackPanel { Spacing = 3, VerticalAlignment = VerticalAlignment.Center };
        allocationContent.Children.Add(new TextBlock
        {
            Text = _localization.Translate("Распоредување", "Allocation"),
            FontSize = 14,
            FontWeight = Microsoft.UI.Text.FontWeights.SemiBold,
            Foreground = ThemePalette.Brush(WindowRoot, "VelriMexTextBrush"),
            TextWrapping = TextWrapping.NoWrap
        });
        var allocationValue = new TextBlock
        {
            Text = _dashboard?.SelectedBillingAllocationMethod == "ownership_share" ? _localization.Translate("По удел", "By share") : _localization.Translate("Рамномерно", "Equally"),
            FontSize = 10.5,
            Foreground = ThemePalette.Brush(WindowRoot, "VelriMexMutedTextBrush"),
            TextWrapping = TextWrapping.NoWrap
        };
        allocationContent.Children.Add(allocationValue);
        allocationButton.Content = allocationContent;
        ToolTipService.SetToolTip(allocationButton, _localization.Translate("Распоредување", "Allocation") + "\n" + allocationValue.Text);

        // The entrance shown when the band was built is the one the choice is saved for.
        var selectedEntranceId = _dashboard?.SelectedBillingEntranceId;
        // A toggle item for each allocation key; its Tag holds the stored key that the check marks
        // are compared against.
        var allocationMenu = new MenuFlyout();
        var options = new[]
        {
            ("per_unit", _localization.Translate("Рамномерно", "Equally")),
            ("ownership_share", _localization.Translate("По удел", "By share"))
        };
        foreach (var option in options)
        {
            // If the current method matches neither key, no item starts checked.
            var item = new ToggleMenuFlyoutItem
            {
                Text = option.Item2,
                Tag = option.Item1,
                IsChecked = _dashboard?.SelectedBillingAllocationMethod == option.Item1
            };
            item.Click += async (_, _) =>
            {
                // Ignored when no entrance was selected at build time, or when the dashboard has
                // moved to another entrance since then, so the choice is never saved for an
                // entrance the band does not show.
                if (selectedEntranceId is not int entranceId
                    || _dashboard is null
                    || _dashboard.SelectedBillingEntranceId != entranceId)
                {
                    return;
                }

                // Disabled during the save so a second choice cannot overlap it.
                allocationButton.IsEnabled = false;
                try
                {
                    await _dashboard.SetBillingAllocationMethodAsync(entranceId, option.Item1);
                }
                catch (Exception exception)
                {
                    if (_isClosed)
                    {
                        return;
                    }

                    // A toggle item flips its own check mark when clicked, so after a failed save
                    // the marks are reset to the method the dashboard still holds.
                    foreach (var flyoutItem in allocationMenu.Items.OfType<ToggleMenuFlyoutItem>())
                    {
                        flyoutItem.IsChecked = Equals(flyoutItem.Tag, _dashboard.SelectedBillingAllocationMethod);
                    }

                    var dialog = new ContentDialog
                    {
                        XamlRoot = WindowRoot.XamlRoot,
                        Title = _localization.Translate("Изборот не е зачуван", "Selection was not saved"),
                        Content = _localization.Translate("Не може да се зачува стандардното распоредување за влезот во базата: ", "Could not save the entrance's default allocation in the database: ") + exception.Message,
                        CloseButtonText = _localization.Translate("Затвори", "Close")
                    };
                    await dialog.ShowAsync();
                    return;
                }
                finally
                {
                    // Runs after the error dialog closes too, so the button is always usable
                    // again.
                    allocationButton.IsEnabled = true;
                }

                // Checked again after the await, because the window may have closed or the
                // entrance changed while saving.
                if (_isClosed || _dashboard is null || _dashboard.SelectedBillingEntranceId != entranceId)
                {
                    return;
                }

                allocationValue.Text = option.Item2;
                // Makes the toggle items act as a single choice: only the saved key stays checked.
                foreach (var flyoutItem in allocationMenu.Items.OfType<ToggleMenuFlyoutItem>())
                {
                    flyoutItem.IsChecked = Equals(flyoutItem.Tag, option.Item1);
                }

                ToolTipService.SetToolTip(
                    allocationButton,
                    _localization.Translate("Распоредување", "Allocation") + "\n" + allocationValue.Text);
            };
            allocationMenu.Items.Add(item);
        }

        allocationButton.Flyout = allocationMenu;

        // Shows the per-unit invoice amount, or a dash when no dashboard or amount exists; no
        // click handler is attached.
        var contentButton = new Button
        {
            Style = AppTitleBar.FullHeightButtonStyle,
            Width = 150,
            Height = 64,
            Padding = new Thickness(8, 0, 8, 0),
            VerticalAlignment = VerticalAlignment.Stretch,
            BorderThickness = new Thickness(1, 0, 0, 0)
        };
        var invoiceDraftContent = new StackPanel { Spacing = 3, VerticalAlignment = VerticalAlignment.Center };
        invoiceDraftContent.Children.Add(new TextBlock
        {
            Text = _localization.Translate("Нацрт по фактура", "Invoice draft"),
            FontSize = 14,
            FontWeight = Microsoft.UI.Text.FontWeights.SemiBold,
            Foreground = ThemePalette.Brush(WindowRoot, "VelriMexTextBrush"),
            TextWrapping = TextWrapping.NoWrap
        });
        var invoiceDraftValue = new TextBlock
        {
            Text = _dashboard?.SelectedBillingInvoiceAmountText ?? "—",
            FontSize = 10.5,
            Foreground = ThemePalette.Brush(WindowRoot, "VelriMexMutedTextBrush"),
            TextWrapping = TextWrapping.NoWrap
        };
        invoiceDraftContent.Children.Add(invoiceDraftValue);
        contentButton.Content = invoiceDraftContent;
        ToolTipService.SetToolTip(
            contentButton,
            _localization.Translate("Поединечен износ од прикажаните стандардни и еднократни трошоци, според избраното распоредување.", "Individual amount from the displayed standard and one-off expenses, using the selected allocation.")
                + "\n" + invoiceDraftValue.Text);

        // Left to right: draft amount, allocation, create action.
        var commandPanel = new StackPanel
        {
            Orientation = Orientation.Horizontal,
            Height = 64
        };
        commandPanel.Children.Add(contentButton);
        commandPanel.Children.Add(allocationButton);
        commandPanel.Children.Add(tooltipHost);
        AppTitleBar.FullHeightCommandContent = commandPanel;
    }

    /// <summary>
    /// A visible child window hides this one; when the child goes away this window is shown and
    /// brought to the front.
    /// </summary>
    private void Dashboard_ChildWindowVisibilityChanged(bool childVisible)
    {
        if (_isClosed)
        {
            return;
        }

        if (childVisible)
        {
            AppWindow.Hide();
            return;
        }

        AppWindow.Show();
        Activate();
    }

    private void ApplyLanguage()
    {
        // Layout direction follows the chosen language's reading direction.
        WindowRoot.FlowDirection = _localization.IsRightToLeft ? FlowDirection.RightToLeft : FlowDirection.LeftToRight;
        AppTitleBar.SetLanguage(_localization.CurrentLanguage);
        // Re-read on every call, so a company name saved in settings appears here.
        AppTitleBar.Title = GetCompanyName(_connection);
        AppTitleBar.Subtitle = "VelriMex 2 • " + BuildDisplayName(_user);
        AppTitleBar.SetLoggedUser(_user, BuildDisplayName(_user), LocalizeUserRole(_user));
        ToolTipService.SetToolTip(AppTitleBar.FirstSecondaryButton, _localization.Translate("Подесувања на фирмата", "Company settings"));
    }

    /// <summary>
    /// Opens at most one settings window and hides this one until SettingsWindow_Closed shows it
    /// again.
    /// </summary>
    private void SettingsButton_Click(object sender, RoutedEventArgs e)
    {
        if (_settingsWindow is not null)
        {
            _settingsWindow.Activate();
            return;
        }

        _settingsWindow = new CompanySettingsWindow(_localization, _gateway, _user, _connection);
        _settingsWindow.CompanySaved += SettingsWindow_CompanySaved;
        _settingsWindow.Closed += SettingsWindow_Closed;
        AppWindow.Hide();
        _settingsWindow.Activate();
        _settingsWindow.Maximize();
    }

    /// <summary>
    /// The company name or texts may have changed, so the title bar and dashboard labels are
    /// refreshed.
    /// </summary>
    private void SettingsWindow_CompanySaved(object? sender, EventArgs e)
    {
        ApplyLanguage();
        _dashboard?.RefreshTexts();
    }

    private void SettingsWindow_Closed(object sender, WindowEventArgs args)
    {
        // Detaching and clearing the field lets the next click create a new settings window.
        if (_settingsWindow is not null)
        {
            _settingsWindow.CompanySaved -= SettingsWindow_CompanySaved;
            _settingsWindow.Closed -= SettingsWindow_Closed;
            _settingsWindow = null;
        }

        // The workspace is shown again only if it did not close while settings was open.
        if (!_isClosed)
        {
            AppWindow.Show();
            Activate();
        }
    }

    /// <summary>
    /// The UI switches language at once, before the server save; a failed save shows a message but
    /// does not switch the language back. Exceptions are caught here because an async void handler
    /// has no caller to observe them.
    /// </summary>
    private async void AppTitleBar_LanguageChanged(object? sender, LanguageX language)
    {
        _localization.SetLanguage(language);
        ApplyLanguage();
        _dashboard?.RefreshTexts();

        try
        {
            var result = await _gateway.UpdateUserAsync(_user, new root.Update_User_Data
            {
                Language_ID = GetLanguageId(language)
            });

            // A null result counts as failure; the server's message is used when present,
            // otherwise a fixed text.
            if (result?.Success != true)
            {
                await ShowMessageAsync(string.IsNullOrWhiteSpace(result?.Message)
                    ? _localization.Translate("Јазикот не е зачуван.", "The language was not saved.")
                    : result.Message);
                return;
            }

            // The local Language_ID and the stored credentials change only after the server
            // confirms the update.
            _user.Language_ID = GetLanguageId(language);
            _credentialStore.Save(_user.Username, _user.Password, language);
        }
        catch (Exception exception)
        {
            await ShowMessageAsync(exception.Message);
        }
    }

    private void AppTitleBar_LoggedUserRequested(object? sender, EventArgs e)
    {
        // Same single-instance and hide-while-open pattern as the settings window.
        if (_profileWindow is not null)
        {
            _profileWindow.Activate();
            return;
        }

        _profileWindow = new UserProfileWindow(_user, _localization.CurrentLanguage, _gateway);
        _profileWindow.ProfileSaved += ProfileWindow_ProfileSaved;
        _profileWindow.LanguageChanged += ProfileWindow_LanguageChanged;
        _profileWindow.Closed += ProfileWindow_Closed;
        AppWindow.Hide();
        _profileWindow.Activate();
    }

    private void ProfileWindow_ProfileSaved(object? sender, EventArgs e)
    {
        // Saves credentials from the current _user fields together with the active language.
        _credentialStore.Save(_user.Username, _user.Password, _localization.CurrentLanguage);
        ApplyLanguage();
        // A full rebuild rather than RefreshTexts, because the display name is passed to the
        // dashboard only at construction; this also clears the billing band.
        BuildDashboard();
    }

    /// <summary>
    /// Unlike the title bar path, this makes no gateway call and stores the language only in the
    /// credential store.
    /// </summary>
    private void ProfileWindow_LanguageChanged(object? sender, LanguageX language)
    {
        _localization.SetLanguage(language);
        _credentialStore.Save(_user.Username, _user.Password, language);
        ApplyLanguage();
        _dashboard?.RefreshTexts();
    }

    private void ProfileWindow_Closed(object sender, WindowEventArgs args)
    {
        if (_profileWindow is not null)
        {
            _profileWindow.ProfileSaved -= ProfileWindow_ProfileSaved;
            _profileWindow.LanguageChanged -= ProfileWindow_LanguageChanged;
            _profileWindow.Closed -= ProfileWindow_Closed;
            _profileWindow = null;
        }

        // Same rule as SettingsWindow_Closed: show the workspace only if it is still open.
        if (!_isClosed)
        {
            AppWindow.Show();
            Activate();
        }
    }

    private async Task ShowMessageAsync(string message)
    {
        if (_isClosed)
        {
            return;
        }

        // A WinUI 3 ContentDialog needs a XamlRoot, taken here from the window's root element.
        var dialog = new ContentDialog
        {
            XamlRoot = WindowRoot.XamlRoot,
            Title = "VelriMex 2",
            Content = message,
            CloseButtonText = _localization.Text("Close")
        };
        await dialog.ShowAsync();
    }

    /// <summary>
    /// Gets the error text from the dashboard, then lists each missing billing requirement as a
    /// link. Clicking a link records it and closes the dialog, and afterwards the matching
    /// correction screen opens for the requirement's building, code, period, entrance and unit.
    /// </summary>
    private async Task ShowBillingCreationErrorAsync(Exception exception)
    {
        if (_isClosed || _dashboard is null)
        {
            return;
        }

        var message = await _dashboard.BillingCreateErrorTextAsync(exception);
        // The error text is built asynchronously, so the window may have closed in the meantime.
        if (_isClosed)
        {
            return;
        }

        var missingRequirements = _dashboard.MissingBillingRequirements;
        var panel = new StackPanel { Spacing = 10 };
        panel.Children.Add(new TextBlock { Text = message, TextWrapping = TextWrapping.Wrap });

        // Declared before the links so their click handlers can capture the dialog; it is assigned
        // before any link can be clicked.
        ContentDialog? dialog = null;
        BrileTra.Views.BillingView.MissingRequirement? selected = null;
        var scrollViewer = new ScrollViewer
        {
            Content = panel,
            MaxHeight = 420,
            VerticalScrollBarVisibility = ScrollBarVisibility.Auto
        };
        dialog = new ContentDialog
        {
            XamlRoot = WindowRoot.XamlRoot,
            Title = _localization.Translate("Фактурите не се креирани", "Invoices were not created"),
            CloseButtonText = _localization.Translate("Затвори", "Close"),
            Content = scrollViewer
        };

        // With no missing requirements the dialog shows only the error message.
        if (missingRequirements.Count > 0)
        {
            panel.Children.Add(new TextBlock
            {
                Text = _localization.Translate("Недостасуваат следните услови. Кликнете за корекција:", "The following requirements are missing. Click to correct:"),
                TextWrapping = TextWrapping.Wrap,
                Margin = new Thickness(0, 6, 0, 0)
            });

            foreach (var issue in missingRequirements)
            {
                var button = new HyperlinkButton
                {
                    HorizontalAlignment = HorizontalAlignment.Stretch,
                    HorizontalContentAlignment = HorizontalAlignment.Left,
                    Content = new TextBlock { Text = $"• {issue.Label}", TextWrapping = TextWrapping.Wrap },
                    Padding = new Thickness(0, 4, 0, 4)
                };
                ToolTipService.SetToolTip(button, _localization.Translate("Отвори го местото за корекција", "Open the correction screen"));
                button.Click += (_, _) =>
                {
                    selected = issue;
                    // Hiding the dialog ends ShowAsync below, so only the requirement clicked last
                    // is opened.
                    dialog.Hide();
                };
                panel.Children.Add(button);
            }
        }

        await dialog.ShowAsync();
        // Closing with the Close button leaves selected null, and nothing more happens.
        if (_isClosed || selected is null)
        {
            return;
        }

        try
        {
            await HousingReadinessNavigation.OpenAsync(
                _localization,
                _gateway,
                _connection,
                selected.BuildingId,
                selected.Code,
                this,
                selected.BillingPeriod,
                selected.EntranceId,
                selected.UnitId);
        }
        catch (Exception correctionException)
        {
            // Errors from opening the correction screen get their own dialog, unless the window
            // has closed.
            if (_isClosed)
            {
                return;
            }

            var correctionError = new ContentDialog
            {
                XamlRoot = WindowRoot.XamlRoot,
                Title = _localization.Translate("Корекција", "Correction"),
                CloseButtonText = _localization.Translate("Затвори", "Close"),
                Content = correctionException.Message
            };
            await correctionError.ShowAsync();
        }
    }

    private void ApplySystemTheme()
    {
        if (_accessibilitySettings.HighContrast)
        {
            // High Contrast keeps the default theme so the system contrast colors apply.
            WindowRoot.RequestedTheme = ElementTheme.Default;
        }
        else
        {
            var background = _uiSettings.GetColorValue(UIColorType.Background);
            // The RGB sum of the system background picks the theme: white gives 765 and Light,
            // black gives 0 and Dark; the cut at 382 is about half of 765.
            WindowRoot.RequestedTheme = background.R + background.G + background.B > 382
                ? ElementTheme.Light
                : ElementTheme.Dark;
        }
        // Caption button colors depend on the system foreground, so they are set again after each
        // theme change.
        ConfigureSystemCaptionButtons();
    }

    private void ConfigureSystemCaptionButtons()
    {
        // Without title bar customization, both the colors and the caption inset update are
        // skipped.
        if (!AppWindowTitleBar.IsCustomizationSupported())
        {
            return;
        }

        var foreground = _uiSettings.GetColorValue(UIColorType.Foreground);
        var titleBar = AppWindow.TitleBar;
        // Transparent button backgrounds let the custom title bar show through; the alpha values
        // 155, 24 and 42 give faded inactive text and light hover and pressed tints of the
        // foreground.
        titleBar.ButtonBackgroundColor = Windows.UI.Color.FromArgb(0, 0, 0, 0);
        titleBar.ButtonInactiveBackgroundColor = Windows.UI.Color.FromArgb(0, 0, 0, 0);
        titleBar.ButtonForegroundColor = foreground;
        titleBar.ButtonInactiveForegroundColor = Windows.UI.Color.FromArgb(155, foreground.R, foreground.G, foreground.B);
        titleBar.ButtonHoverBackgroundColor = Windows.UI.Color.FromArgb(24, foreground.R, foreground.G, foreground.B);
        titleBar.ButtonPressedBackgroundColor = Windows.UI.Color.FromArgb(42, foreground.R, foreground.G, foreground.B);
        titleBar.ButtonHoverForegroundColor = foreground;
        titleBar.ButtonPressedForegroundColor = foreground;
        UpdateCaptionInset();
    }

    private void UpdateCaptionInset()
    {
        if (!_isClosed)
        {
            // RightInset is the width the system caption buttons take, so the custom title bar
            // keeps its content clear of them.
            AppTitleBar.UpdateCaptionInset(AppWindow.TitleBar.RightInset);
        }
    }

    private void AppWindow_Changed(Microsoft.UI.Windowing.AppWindow sender, Microsoft.UI.Windowing.AppWindowChangedEventArgs args)
    {
        if (!_isClosed)
        {
            // Size or presenter changes can move the caption buttons; the inset update is queued
            // on the window's dispatcher.
            DispatcherQueue.TryEnqueue(UpdateCaptionInset);
        }
    }

    private void UISettings_ColorValuesChanged(UISettings sender, object args)
    {
        if (!_isClosed)
        {
            // UISettings raises this event off the UI thread, so the theme update is queued back
            // onto the window's dispatcher.
            DispatcherQueue.TryEnqueue(ApplySystemTheme);
        }
    }

    private void CompanyWorkspaceWindow_Closed(object sender, WindowEventArgs args)
    {
        // Set before anything else so pending continuations and queued callbacks stop touching the
        // window.
        _isClosed = true;
        AppTitleBar.LanguageChanged -= AppTitleBar_LanguageChanged;
        AppTitleBar.LoggedUserRequested -= AppTitleBar_LoggedUserRequested;
        AppTitleBar.FirstSecondaryButton.Click -= SettingsButton_Click;
        if (_dashboard is not null)
        {
            _dashboard.ChildWindowVisibilityChanged -= Dashboard_ChildWindowVisibilityChanged;
            _dashboard.BillingEntranceSelectionChanged -= Dashboard_BillingEntranceSelectionChanged;
        }
        // Drops the billing band, whose handlers capture this window.
        AppTitleBar.FullHeightCommandContent = null;
        AppWindow.Changed -= AppWindow_Changed;
        _uiSettings.ColorValuesChanged -= UISettings_ColorValuesChanged;
    }

    /// <summary>
    /// Languages are numbered from 1 in SupportedLanguages order, so the third entry gives 3; an
    /// unknown language keeps the user's current ID, or 1 if none is set.
    /// </summary>
    private int GetLanguageId(LanguageX language)
    {
        for (var index = 0; index < _localization.SupportedLanguages.Count; index++)
        {
            if (_localization.SupportedLanguages[index].Value == language)
            {
                return index + 1;
            }
        }

        return _user.Language_ID ?? 1;
    }

    private string LocalizeUserRole(root.User user)
    {
        // Trimmed, so " operator " and "OPERATOR" both map to the localized Operator role; a
        // missing or blank type does too, and any other value is shown as it is.
        var rawType = user.Type?.Trim();
        if (string.IsNullOrWhiteSpace(rawType))
        {
            return _localization.Text("Operator");
        }

        if (rawType.Equals("operator", StringComparison.OrdinalIgnoreCase))
        {
            return _localization.Text("Operator");
        }

        return rawType;
    }

    private static string BuildDisplayName(root.User user)
    {
        // Trim removes the space left when a name or surname is empty; if both are empty, the
        // username is shown instead.
        var fullName = $"{user.Name} {user.Surname}".Trim();
        return string.IsNullOrWhiteSpace(fullName) ? user.Username : fullName;
    }

    /// <summary>
    /// Falls back from short name to database name, then to a fixed "VelriMex" title.
    /// </summary>
    private static string GetCompanyName(root.User_Connection connection)
    {
        // Whitespace-only values count as missing, the same as null.
        if (!string.IsNullOrWhiteSpace(connection.Short_Name))
        {
            return connection.Short_Name;
        }

        if (!string.IsNullOrWhiteSpace(connection.Database))
        {
            return connection.Database;
        }

        return "VelriMex";
    }
}
