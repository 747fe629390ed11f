/*
 * Hosts one view at a time in ContentHost (the login view, the company selection or the support
 * tickets) and switches between them as the user signs in, picks a company or signs out.
 * AccountService holds the session and the company list, and the page reads Session.User to decide
 * what the title bar shows. The MainWindow reference arrives only on Loaded, so every window call
 * before then is skipped. Dialogs are built in code from CreateDialog, Form and StatusBlock, and
 * SubmitOnPrimary keeps them open until the submit succeeds. An open workspace window is tracked
 * in _workspaceWindow, and both ways of closing it clear the session's selected company.
 */
using BrileTra.Infrastructure;
using BrileTra.Models;
using BrileTra.Services;
using BrileTra.Views;
using root;
using TranslateX;

namespace BrileTra;

/// <summary>
/// The start page in MainWindow's frame: sign in (or register and confirm the e-mail code), then
/// the user's companies: open one in its workspace window, create a residential company, refresh
/// the connections, support tickets, sign out. The work itself is AccountService's; this page
/// shows it and follows the title bar's language menu.
/// </summary>
public sealed partial class MainPage : Page
{
    /// <summary>
    /// A single instance is shared by the account service, every view and every dialog, so one
    /// language switch reaches all of them.
    /// </summary>
    private readonly LocalizationService _localization = new();
    /// <summary>
    /// The same gateway is handed to AccountService and to each workspace window that is opened.
    /// </summary>
    private readonly RootGateway _gateway = new();
    private readonly AccountService _account;
    private readonly LoginView _loginView;
    /// <summary>
    /// Created on the first sign-in and kept across sign-outs, so its event handlers are attached
    /// only once.
    /// </summary>
    private CompanySelectionView? _companySelectionView;
    /// <summary>
    /// Set while the tickets view is open and reset when it closes or the user signs out;
    /// UpdateTitleBar compares it with ContentHost.Content to choose the title.
    /// </summary>
    private SupportTicketsView? _supportTicketsView;
    /// <summary>
    /// Null when no workspace is open; CloseWorkspace and WorkspaceWindow_Closed both reset it
    /// together with the session's company.
    /// </summary>
    private Window? _workspaceWindow;
    /// <summary>
    /// Null until MainPage_Loaded; every use goes through a null check, so calls made before
    /// loading change only the page itself.
    /// </summary>
    private MainWindow? _window;

    public MainPage()
    {
        // The account service is built before the views so the stored language is set before any
        // view reads its texts.
        _account = new AccountService(_localization, _gateway, new AppSession(), new CredentialStore());
        // The last language used on this computer, until a sign-in brings the profile's.
        if (_account.StoredCredentials is { } stored)
            _localization.SetLanguage(stored.Language);

        InitializeComponent();
        _loginView = new LoginView(_localization);
        _loginView.LoginRequested += LoginView_LoginRequested;
        _loginView.RegisterRequested += LoginView_RegisterRequested;
        Loaded += MainPage_Loaded;
        // At this point _window is still null, so the window sizing and title bar calls in
        // ShowLogin do nothing; MainPage_Loaded repeats them.
        ShowLogin();
    }

    public AccountService Account => _account;

    /// <summary>
    /// MainWindow creates this page in its constructor, before App keeps the window, so the window
    /// is taken once the page is loaded.
    /// </summary>
    private void MainPage_Loaded(object sender, RoutedEventArgs e)
    {
        // Unsubscribing on the first call keeps the window events from being attached twice if the
        // page is loaded again.
        Loaded -= MainPage_Loaded;
        // The result stays null if the application is not App or its MainWindow is not yet set.
        _window = (Application.Current as App)?.MainWindow;
        if (_window is not null)
        {
            _window.LanguageChanged += Window_LanguageChanged;
            _window.LoggedUserRequested += Window_LoggedUserRequested;
        }

        // Now that the window is known, this pushes the current language to it and rebuilds the
        // title bar.
        ApplyLanguage(_localization.CurrentLanguage);
        // The window is given the login size only while the login view is the page content.
        if (ContentHost.Content == _loginView)
            _window?.SetLoginWindowSize(true);
        // The task is not awaited, so loading is not held up by the network check.
        _ = CheckForUpdatesAsync();
    }

    /// <summary>
    /// A failed check (no network, no manifest) is not the user's concern, so nothing is shown;
    /// a newer version appears in the title bar.
    /// </summary>
    private async Task CheckForUpdatesAsync()
    {
        var result = await new UpdateCheckService().CheckAsync();
        if (result.Success)
            _window?.ShowAvailableUpdate(result);
    }

    private void ShowLogin()
    {
        // The login fields are refilled from the stored credentials every time the login view is
        // shown, including after a sign-out.
        if (_account.StoredCredentials is { } stored)
        {
            _loginView.Username = stored.Username;
            _loginView.Password = stored.Password;
        }

        ContentHost.Content = _loginView;
        _window?.SetLoginWindowSize(true);
        UpdateTitleBar();
    }

    private void ShowCompanySelection()
    {
        // The view is created lazily on the first call; later calls reuse it.
        if (_companySelectionView is null)
        {
            _companySelectionView = new CompanySelectionView(_localization);
            _companySelectionView.CompanySelected += CompanySelectionView_CompanySelected;
            _companySelectionView.CreateCompanyRequested += CompanySelectionView_CreateCompanyRequested;
            _companySelectionView.RefreshRequested += CompanySelectionView_RefreshRequested;
            _companySelectionView.SupportTicketsRequested += CompanySelectionView_SupportTicketsRequested;
            _companySelectionView.SignOutRequested += CompanySelectionView_SignOutRequested;
        }

        // Companies are set again on every show because a sign-in, refresh or company creation may
        // have changed Account.Companies.
        _companySelectionView.SetCompanies(_account.Companies);
        // A workspace can still be open when the user returns from the support tickets, so its
        // state is restored here.
        _companySelectionView.SetWorkspaceOpen(_workspaceWindow is not null);
        ContentHost.Content = _companySelectionView;
        _window?.SetLoginWindowSize(false);
        UpdateTitleBar();
        // The unread-replies marker is queried again on every show and is not awaited.
        _ = RefreshUnreadRepliesAsync();
    }

    private void UpdateTitleBar()
    {
        if (_window is null)
            return;

        // A null user means signed out, and the title bar then shows the login context.
        var user = _account.Session.User;
        if (user is null)
        {
            _window.SetTitleBarContext("VelriMex 2", _localization.Text("LoginTitle"));
            _window.SetLoggedUser(null, _localization.Text("NotSignedIn"), _localization.Text("SignInToViewRole"));
            return;
        }

        _window.SetTitleBarContext("VelriMex 2", _localization.Text(ContentHost.Content == _supportTicketsView && _supportTicketsView is not null
            ? "SupportTickets"
            : "CompanyOverview"));
        // Name "Ana" with an empty surname gives "Ana " trimmed to "Ana"; if both are empty the
        // username is shown instead.
        var fullName = $"{user.Name} {user.Surname}".Trim();
        // An empty or "operator" user type reads as the localised Operator, as in the workspace.
        var role = string.IsNullOrWhiteSpace(user.Type) || user.Type.Trim().Equals("operator", StringComparison.OrdinalIgnoreCase)
            ? _localization.Text("Operator")
            : user.Type.Trim();
        _window.SetLoggedUser(user, string.IsNullOrWhiteSpace(fullName) ? user.Username : fullName, role);
    }

    /// <summary>
    /// Switches this page, the window's title bar and the open views to the language; Arabic turns
    /// the page right to left.
    /// </summary>
    private void ApplyLanguage(LanguageX language)
    {
        // The window receives CurrentLanguage as read back from the localization service, not the
        // argument itself.
        _localization.SetLanguage(language);
        _window?.SetLanguage(_localization.CurrentLanguage);
        PageRoot.FlowDirection = _localization.IsRightToLeft ? FlowDirection.RightToLeft : FlowDirection.LeftToRight;
        _loginView.RefreshTexts();
        _companySelectionView?.RefreshTexts();
        _supportTicketsView?.RefreshTexts();
        UpdateTitleBar();
    }

    /// <summary>
    /// The page switches language first so the UI responds at once; saving to the profile follows,
    /// and only a failure is shown.
    /// </summary>
    private async void Window_LanguageChanged(object? sender, LanguageX language)
    {
        ApplyLanguage(language);
        var saved = await _account.SaveLanguageAsync(language);
        if (!saved.Success)
            ShowStatus(saved.Message, true);
    }

    /// <summary>
    /// Runs when the title bar's user area is clicked.
    /// </summary>
    private async void Window_LoggedUserRequested(object? sender, EventArgs e)
    {
        if (_account.Session.User is null)
        {
            // When nobody is signed in there is nothing to sign out of, so the username field gets
            // focus instead.
            _loginView.FocusUsername();
            return;
        }

        var dialog = CreateDialog(_localization.Text("SignOut"), new TextBlock
        {
            Text = _localization.Translate("Дали сакате да се одјавите?", "Do you want to sign out?"),
            TextWrapping = TextWrapping.Wrap
        }, _localization.Text("SignOut"));
        // Only the primary button signs out; cancelling or dismissing the dialog leaves the
        // session as it is.
        if (await dialog.ShowAsync() == ContentDialogResult.Primary)
            SignOut();
    }

    /// <summary>
    /// The status goes to the login view while it is shown, and to the company selection otherwise.
    /// </summary>
    private void ShowStatus(string message, bool isError)
    {
        if (ContentHost.Content == _loginView)
            _loginView.SetStatus(message, isError);
        else
            _companySelectionView?.SetStatus(message, isError);
    }

    private async void LoginView_LoginRequested(object? sender, EventArgs e)
    {
        // The view stays busy for the length of the call and is released before the result is
        // checked, so either outcome leaves it usable.
        _loginView.SetBusy(true);
        _loginView.SetStatus(_localization.Text("SigningIn"), false);
        var result = await _account.SignInAsync(_loginView.Username, _loginView.Password);
        _loginView.SetBusy(false);
        if (!result.Success)
        {
            _loginView.SetStatus(result.Message, true);
            return;
        }

        _loginView.SetStatus(string.Empty, false);
        _loginView.HidePassword();
        // The profile's language, taken by the sign-in, now applies to the window too.
        ApplyLanguage(_localization.CurrentLanguage);
        ShowCompanySelection();
    }

    private async void LoginView_RegisterRequested(object? sender, EventArgs e)
    {
        // Null means the user cancelled the registration dialog.
        var registration = await ShowRegistrationDialogAsync();
        if (registration is null)
            return;

        // A successful registration without a pending user needs no code confirmation, so its
        // message is shown as information.
        if (registration.PendingUser is null)
        {
            _loginView.SetStatus(registration.Message, false);
            return;
        }

        // After confirmation the login fields receive the new account's credentials so the user
        // can sign in straight away.
        if (await ShowConfirmationDialogAsync(registration))
        {
            _loginView.Username = registration.PendingUser.Username;
            _loginView.Password = registration.PendingUser.Password;
            _loginView.SetStatus(_localization.Text("AccountConfirmed"), false);
        }
    }

    /// <summary>
    /// The registration form; it stays open with the problem shown until the server accepts it or
    /// the user cancels (null).
    /// </summary>
    private async Task<RegistrationResult?> ShowRegistrationDialogAsync()
    {
        var name = new TextBox { Header = _localization.Text("Name") };
        var surname = new TextBox { Header = _localization.Text("Surname") };
        // The username is prefilled with whatever was typed on the login view.
        var username = new TextBox { Header = _localization.Text("Username"), Text = _loginView.Username };
        var email = new TextBox { Header = _localization.Text("Email"), InputScope = EmailInputScope() };
        var phone = new TextBox { Header = _localization.Text("Phone") };
        var password = new PasswordBox { Header = _localization.Text("Password") };
        var confirmPassword = new PasswordBox { Header = _localization.Text("ConfirmPassword") };
        var status = StatusBlock();
        var form = Form(name, surname, username, email, phone, password, confirmPassword, status);

        // Only a successful submit sets this value, so cancelling returns null.
        RegistrationResult? registered = null;
        var dialog = CreateDialog(_localization.Text("RegisterUser"), form, _localization.Text("Register"));
        // Failed submits keep the dialog open, so ShowAsync returns only after a success or a
        // cancel.
        SubmitOnPrimary(dialog, status, _localization.Text("Registering"), async () =>
        {
            var result = await _account.RegisterAsync(new RegistrationRequest(name.Text, surname.Text, username.Text,
                email.Text, phone.Text, password.Password, confirmPassword.Password));
            if (result.Success)
                registered = result;
            return (result.Success, result.Message);
        });

        await dialog.ShowAsync();
        return registered;
    }

    /// <summary>
    /// Asks for the code the server e-mailed; true once the account is confirmed.
    /// </summary>
    private async Task<bool> ShowConfirmationDialogAsync(RegistrationResult registration)
    {
        var code = new TextBox { Header = _localization.Text("Code") };
        var status = StatusBlock();
        var form = Form(new TextBlock { Text = registration.Message, TextWrapping = TextWrapping.Wrap }, code, status);

        var confirmed = false;
        var dialog = CreateDialog(_localization.Text("Confirmation"), form, _localization.Text("ConfirmAccount"));
        // No busy text is given, so the status appears only with a result.
        SubmitOnPrimary(dialog, status, null, async () =>
        {
            // The null-forgiving operator holds because the caller opens this dialog only when
            // PendingUser is not null.
            var result = await _account.ConfirmAsync(registration.PendingUser!, code.Text);
            // A failed attempt keeps the dialog open, so false on return means the user cancelled.
            confirmed = result.Success;
            return (result.Success, result.Message);
        });

        await dialog.ShowAsync();
        return confirmed;
    }

    private void CompanySelectionView_CompanySelected(object? sender, CompanySelectedEventArgs e)
    {
        // A selection that arrives after sign-out is ignored.
        var user = _account.Session.User;
        if (user is null)
            return;

        // Opening another company replaces the open workspace.
        CloseWorkspace();
        // The company is selected in the session before the window is built so the workspace can
        // read it; each failing path below clears it again.
        _account.Session.SelectCompany(e.Connection);
        // Starts false so that if no implementation sets it, the selection is undone and the user
        // is told.
        var opened = false;
        try
        {
            OpenCompanyWorkspace(user, e.Connection, ref opened);
        }
        catch (Exception exception)
        {
            // An exception from building the window undoes the selection and shows the exception
            // message.
            _account.Session.ClearCompany();
            _companySelectionView?.SetStatus(exception.Message, true);
            return;
        }

        // No exception and opened still false: the workspace did not open.
        if (!opened)
        {
            _account.Session.ClearCompany();
            _companySelectionView?.SetStatus(_localization.Translate(
                "Работната средина на фирмата не е дел од оваа верзија.",
                "The company workspace is not part of this build."), true);
            return;
        }

        // On success the status is cleared and the view is marked as having an open workspace.
        _companySelectionView?.SetWorkspaceOpen(true);
        _companySelectionView?.SetStatus(string.Empty, false);
    }

    /// <summary>
    /// Opens CompanyWorkspaceWindow for the connection and sets opened; it lives in
    /// MainPage.Workspace.cs, which builds together with the workspace window.
    /// </summary>
    partial void OpenCompanyWorkspace(User user, User_Connection connection, ref bool opened);

    private void WorkspaceWindow_Closed(object sender, WindowEventArgs args)
    {
        // Only the tracked window counts; CloseWorkspace resets _workspaceWindow before closing,
        // so its own close never passes this check.
        if (!ReferenceEquals(sender, _workspaceWindow))
            return;

        // Here sender equals _workspaceWindow, so the field is not null.
        _workspaceWindow.Closed -= WorkspaceWindow_Closed;
        _workspaceWindow = null;
        _account.Session.ClearCompany();
        _companySelectionView?.SetWorkspaceOpen(false);
        // The main window is brought forward after the workspace goes away.
        _window?.Activate();
    }

    private void CloseWorkspace()
    {
        if (_workspaceWindow is not { } window)
            return;

        // The handler is detached and the field reset before Close, so closing here does not also
        // run WorkspaceWindow_Closed and activate the main window.
        window.Closed -= WorkspaceWindow_Closed;
        _workspaceWindow = null;
        _account.Session.ClearCompany();
        window.Close();
        _companySelectionView?.SetWorkspaceOpen(false);
    }

    private async void CompanySelectionView_RefreshRequested(object? sender, EventArgs e)
    {
        // The handler does nothing while no selection view exists.
        if (_companySelectionView is not { } view)
            return;

        view.SetBusy(true);
        view.SetStatus(_localization.Text("RefreshingConnections"), false);
        var result = await _account.RefreshConnectionsAsync();
        // Busy is released first, and the companies are set again even after a failure; the error
        // flag follows result.Success.
        view.SetBusy(false);
        view.SetCompanies(_account.Companies);
        view.SetStatus(result.Message, !result.Success);
        // The title bar is rebuilt from the session once the refresh has finished.
        UpdateTitleBar();
    }

    private async void CompanySelectionView_CreateCompanyRequested(object? sender, EventArgs e)
    {
        var result = await ShowCompanyRegistrationDialogAsync();
        // Nothing is updated after a cancel or when no selection view exists.
        if (result is null || _companySelectionView is not { } view)
            return;

        view.SetCompanies(_account.Companies);
        view.SetStatus(result.Message, !result.Success);
    }

    /// <summary>
    /// The residential-company form, with the country and city catalogue from the server; null when
    /// cancelled.
    /// </summary>
    private async Task<AccountResult?> ShowCompanyRegistrationDialogAsync()
    {
        var shortName = new TextBox { Header = _localization.Text("ShortName") };
        var wholeName = new TextBox { Header = _localization.Text("WholeName") };
        var taxNumber = new TextBox { Header = _localization.Text("TaxNumber") };
        var pid = new TextBox { Header = _localization.Text("Pid") };
        // Both combo boxes stay disabled until the catalogue has loaded in the Opened handler.
        var country = new ComboBox { Header = _localization.Text("Country"), HorizontalAlignment = HorizontalAlignment.Stretch, IsEnabled = false };
        var city = new ComboBox { Header = _localization.Text("City"), HorizontalAlignment = HorizontalAlignment.Stretch, IsEnabled = false };
        var address = new TextBox { Header = _localization.Text("Address") };
        var number = new TextBox { Header = _localization.Text("Number") };
        var taxObligated = new CheckBox { Content = _localization.Text("TaxObligated") };
        var status = StatusBlock();
        // The message stands above the fields: the form is taller than the dialog shows.
        var form = Form(status, shortName, wholeName, taxNumber, pid, country, city, address, number, taxObligated);

        // Shared by the Opened and SelectionChanged handlers; while it is null, a country change
        // only empties the city list.
        Country_City_Data_Out? catalog = null;
        // The city list is rebuilt on each country change from the cities whose Country_ID
        // matches, sorted by Sort_Order and then by localised name.
        country.SelectionChanged += (_, _) =>
        {
            city.Items.Clear();
            // The list is cleared first, so no catalogue or no selected country leaves it empty.
            if (catalog is null || (country.SelectedItem as ComboBoxItem)?.Tag is not Root_Country selected)
                return;
            foreach (var item in (catalog.Cities ?? []).Where(item => item.Country_ID == selected.ID)
                         .OrderBy(item => item.Sort_Order).ThenBy(item => _localization.CityName(item)))
                city.Items.Add(new ComboBoxItem { Content = _localization.CityName(item), Tag = item });
        };

        AccountResult? created = null;
        var dialog = CreateDialog(_localization.Text("CompanyRegistration"), form, _localization.Text("CreateCompany"));
        // The catalogue loads when the dialog opens; on failure the combo boxes stay disabled and
        // the exception message is shown.
        dialog.Opened += async (_, _) =>
        {
            SetStatus(status, _localization.Text("LoadingCountries"), false);
            try
            {
                catalog = await _account.LoadCountryCatalogAsync();
                foreach (var item in (catalog.Countries ?? []).OrderBy(item => item.Sort_Order).ThenBy(item => _localization.CountryName(item)))
                    country.Items.Add(new ComboBoxItem { Content = _localization.CountryName(item), Tag = item });
                // North Macedonia first when the catalogue has it, as in the company settings.
                country.SelectedItem = country.Items.OfType<ComboBoxItem>().FirstOrDefault(item =>
                    item.Tag is Root_Country value && string.Equals(value.Code, "MK", StringComparison.OrdinalIgnoreCase))
                    ?? country.Items.OfType<ComboBoxItem>().FirstOrDefault();
                // The fields are enabled only after a successful load.
                country.IsEnabled = true;
                city.IsEnabled = true;
                SetStatus(status, string.Empty, false);
            }
            catch (Exception exception)
            {
                SetStatus(status, exception.Message, true);
            }
        };
        SubmitOnPrimary(dialog, status, _localization.Text("CompanyCreating"), async () =>
        {
            var result = await _account.CreateCompanyAsync(new CompanyRegistrationRequest(shortName.Text, wholeName.Text,
                taxNumber.Text, pid.Text, (country.SelectedItem as ComboBoxItem)?.Tag as Root_Country,
                (city.SelectedItem as ComboBoxItem)?.Tag as Root_City, address.Text, number.Text, taxObligated.IsChecked == true));
            if (result.Success)
                created = result;
            return (result.Success, result.Message);
        });

        await dialog.ShowAsync();
        return created;
    }

    private void CompanySelectionView_SupportTicketsRequested(object? sender, EventArgs e)
    {
        if (_account.Session.User is not { } user)
            return;

        // A new view and FeedbackService are built on each open, with the companies as they are at
        // that moment.
        _supportTicketsView = new SupportTicketsView(_localization, new FeedbackService(_localization, user, _account.Companies));
        // Closing the tickets returns to the company selection, which also checks the unread
        // replies again.
        _supportTicketsView.CloseRequested += (_, _) =>
        {
            _supportTicketsView = null;
            ShowCompanySelection();
        };
        ContentHost.Content = _supportTicketsView;
        UpdateTitleBar();
    }

    /// <summary>
    /// Marks the support button when support has answered; a failed check shows nothing.
    /// </summary>
    private async Task RefreshUnreadRepliesAsync()
    {
        // The check is skipped when nobody is signed in or no selection view exists.
        if (_account.Session.User is not { } user || _companySelectionView is not { } view)
            return;

        try
        {
            // Any exception from the check clears the marker instead of showing an error.
            view.SetHasUnreadReplies(await new FeedbackService(_localization, user, _account.Companies).HasUnreadRepliesAsync());
        }
        catch (Exception)
        {
            view.SetHasUnreadReplies(false);
        }
    }

    private void CompanySelectionView_SignOutRequested(object? sender, EventArgs e) => SignOut();

    private void SignOut()
    {
        // The workspace is closed before AccountService signs out, while the session still holds
        // the company being cleared.
        CloseWorkspace();
        _account.SignOut();
        _supportTicketsView = null;
        // The kept selection view is emptied so the next user does not see the previous user's
        // companies.
        _companySelectionView?.SetCompanies([]);
        _companySelectionView?.SetHasUnreadReplies(false);
        ShowLogin();
        _loginView.SetStatus(string.Empty, false);
        _loginView.FocusUsername();
    }

    /// <summary>
    /// WinUI's ContentDialog needs the page's XamlRoot; the theme and flow direction are copied so
    /// the dialog matches the page, and tall forms scroll within 560 pixels.
    /// </summary>
    private ContentDialog CreateDialog(string title, UIElement content, string primaryText) => new()
    {
        XamlRoot = XamlRoot,
        RequestedTheme = ActualTheme,
        FlowDirection = PageRoot.FlowDirection,
        Title = title,
        Content = new ScrollViewer { Content = content, MaxHeight = 560 },
        PrimaryButtonText = primaryText,
        CloseButtonText = _localization.Text("Cancel"),
        DefaultButton = ContentDialogButton.Primary
    };

    private static StackPanel Form(params UIElement[] children)
    {
        var panel = new StackPanel { Spacing = 10, Width = 340, Margin = new Thickness(0, 0, 16, 0) };
        foreach (var child in children)
            panel.Children.Add(child);
        return panel;
    }

    /// <summary>
    /// The status stays collapsed until SetStatus gives it text.
    /// </summary>
    private static TextBlock StatusBlock() => new() { TextWrapping = TextWrapping.Wrap, Visibility = Visibility.Collapsed };

    /// <summary>
    /// Runs the dialog's primary action; a failure or an error keeps the dialog open with its
    /// message.
    /// </summary>
    private void SubmitOnPrimary(ContentDialog dialog, TextBlock status, string? busyText, Func<Task<(bool Success, string Message)>> submit)
    {
        // The deferral keeps the dialog from closing while the async submit runs, and setting
        // Cancel to true keeps it open; disabling the primary button blocks a second submit
        // meanwhile.
        dialog.PrimaryButtonClick += async (_, args) =>
        {
            var deferral = args.GetDeferral();
            try
            {
                dialog.IsPrimaryButtonEnabled = false;
                if (busyText is not null)
                    SetStatus(status, busyText, false);
                // On success the dialog is allowed to close.
                var (success, message) = await submit();
                if (!success)
                {
                    SetStatus(status, message, true);
                    args.Cancel = true;
                }
            }
            catch (Exception exception)
            {
                SetStatus(status, exception.Message, true);
                args.Cancel = true;
            }
            finally
            {
                // The finally block runs on every path, so the button is re-enabled and the
                // deferral is always completed.
                dialog.IsPrimaryButtonEnabled = true;
                deferral.Complete();
            }
        };
    }

    private void SetStatus(TextBlock status, string message, bool isError)
    {
        status.Text = message;
        // An empty or whitespace message collapses the status block.
        status.Visibility = string.IsNullOrWhiteSpace(message) ? Visibility.Collapsed : Visibility.Visible;
        // The colour comes from the theme's error brush or its muted text brush.
        status.Foreground = ThemePalette.Brush(this, isError ? "VelriMexErrorBrush" : "VelriMexMutedTextBrush");
    }

    /// <summary>
    /// Asks the on-screen keyboard for its e-mail layout.
    /// </summary>
    private static Microsoft.UI.Xaml.Input.InputScope EmailInputScope()
    {
        var scope = new Microsoft.UI.Xaml.Input.InputScope();
        scope.Names.Add(new Microsoft.UI.Xaml.Input.InputScopeName(Microsoft.UI.Xaml.Input.InputScopeNameValue.EmailSmtpAddress));
        return scope;
    }
}
