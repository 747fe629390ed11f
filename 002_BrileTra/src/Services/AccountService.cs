using System.Globalization;
using BrileTra.Infrastructure;
using BrileTra.Models;
using root;
using TranslateX;

namespace BrileTra.Services;

/// <summary>
/// Outcome of one step of the start page; Message is already in the interface language.
/// </summary>
public sealed record AccountResult(bool Success, string Message)
{
    public static AccountResult Ok(string message = "") => new(true, message);
    public static AccountResult Failed(string message) => new(false, message);
}

/// <summary>
/// What the registration form asks for.
/// </summary>
public sealed record RegistrationRequest(
    string Name,
    string Surname,
    string Username,
    string Email,
    string Phone,
    string Password,
    string ConfirmPassword);

/// <summary>
/// PendingUser carries the new account's id, username and password for the e-mail confirmation;
/// it is null when the server reports the account as confirmed already.
/// </summary>
public sealed record RegistrationResult(bool Success, string Message, User? PendingUser);

/// <summary>
/// What the residential-company form asks for; Country and City come from the server's catalogue.
/// </summary>
public sealed record CompanyRegistrationRequest(
    string ShortName,
    string WholeName,
    string TaxNumber,
    string Pid,
    Root_Country? Country,
    Root_City? City,
    string Address,
    string Number,
    bool TaxObligated);

/// <summary>
/// The start page's work without its controls: sign in, register and confirm a user, list, refresh
/// and create the user's companies, sign out. MainPage shows what this returns; tests drive the
/// same code against the stand-in command server.
/// </summary>
public sealed class AccountService
{
    private readonly LocalizationService _localization;
    private readonly RootGateway _gateway;
    private readonly CredentialStore _credentialStore;

    public AccountService(LocalizationService localization, RootGateway gateway, AppSession session, CredentialStore credentialStore)
    {
        _localization = localization;
        _gateway = gateway;
        Session = session;
        _credentialStore = credentialStore;
    }

    public AppSession Session { get; }

    /// <summary>
    /// The signed-in user's company connections, archived ones left out.
    /// </summary>
    public IReadOnlyList<User_Connection> Companies =>
        Session.Connections.Where(connection => connection.Archived != true).ToList();

    /// <summary>
    /// The last sign-in kept on this computer, for filling in the sign-in page.
    /// </summary>
    public StoredCredentials? StoredCredentials => _credentialStore.Load();

    /// <summary>
    /// Signs in, takes the user's language from the profile when it names one, and keeps the
    /// sign-in for the next start.
    /// </summary>
    public async Task<AccountResult> SignInAsync(string username, string password, CancellationToken cancellationToken = default)
    {
        username = (username ?? string.Empty).Trim();
        if (string.IsNullOrWhiteSpace(username))
            return AccountResult.Failed(_localization.Text("EnterUsername"));
        if (string.IsNullOrEmpty(password))
            return AccountResult.Failed(_localization.Text("EnterPassword"));

        try
        {
            var result = await _gateway.LoginAsync(username, password, cancellationToken);
            if (result is null)
                return AccountResult.Failed(_localization.Text("AuthenticationNoResult"));
            if (!result.Success || result.User is null)
                return AccountResult.Failed(string.IsNullOrWhiteSpace(result.Message) ? _localization.Text("AuthenticationFailed") : result.Message);

            Session.SetLogin(result, username, password);
            if (LanguageFromId(Session.User!.Language_ID) is { } language)
                _localization.SetLanguage(language);
            _credentialStore.Save(username, password, _localization.CurrentLanguage);
            return AccountResult.Ok();
        }
        catch (Exception exception)
        {
            return AccountResult.Failed(string.Format(CultureInfo.CurrentCulture, _localization.Text("AuthenticationError"), exception.Message));
        }
    }

    /// <summary>
    /// Null when the form is complete; otherwise the first problem found, in form order.
    /// </summary>
    public string? ValidateRegistration(RegistrationRequest request)
    {
        if (string.IsNullOrWhiteSpace(request.Name))
            return _localization.Text("EnterName");
        if (string.IsNullOrWhiteSpace(request.Surname))
            return _localization.Text("EnterSurname");
        if (string.IsNullOrWhiteSpace(request.Username))
            return _localization.Text("EnterUsername");
        if (!Main_Modul.IsValidEmail(request.Email.Trim()))
            return _localization.Text("InvalidEmail");
        // The same rule as the profile window: at least 8 characters with an upper-case letter, a
        // lower-case letter and a digit.
        var password = request.Password ?? string.Empty;
        if (password.Length < 8 || !password.Any(char.IsUpper) || !password.Any(char.IsLower) || !password.Any(char.IsDigit))
            return _localization.Text("PasswordRules");
        if (password != request.ConfirmPassword)
            return _localization.Text("PasswordsDoNotMatch");
        return null;
    }

    /// <summary>
    /// Registers the user in the current interface language. On success the server has sent a
    /// confirmation code to the e-mail address, unless it reports the account confirmed already.
    /// </summary>
    public async Task<RegistrationResult> RegisterAsync(RegistrationRequest request, CancellationToken cancellationToken = default)
    {
        if (ValidateRegistration(request) is { } problem)
            return new RegistrationResult(false, problem, null);

        var result = await _gateway.CreateUserAsync(request.Name.Trim(), request.Surname.Trim(), request.Username.Trim(), request.Password,
            request.Phone.Trim(), request.Email.Trim(), LanguageId(_localization.CurrentLanguage).ToString(CultureInfo.InvariantCulture), cancellationToken);
        if (result?.Success != true || result.New_User_Result is null)
            return new RegistrationResult(false, string.IsNullOrWhiteSpace(result?.Message) ? _localization.Text("AuthenticationNoResult") : result.Message, null);

        var created = result.New_User_Result;
        if (string.Equals(created.Code, "confirmed", StringComparison.OrdinalIgnoreCase))
            return new RegistrationResult(true, _localization.Text("AccountConfirmed"), null);

        var pendingUser = new User
        {
            ID = created.User_ID,
            Name = created.Name,
            Surname = created.Surname,
            Username = created.Username,
            Password = request.Password,
            EMail = created.Email
        };
        return new RegistrationResult(true, _localization.Text("RegisteredConfirm") + " " + created.Email, pendingUser);
    }

    /// <summary>
    /// Confirms the registered account with the code from the e-mail.
    /// </summary>
    public async Task<AccountResult> ConfirmAsync(User pendingUser, string code, CancellationToken cancellationToken = default)
    {
        if (pendingUser is null || pendingUser.ID <= 0)
            return AccountResult.Failed(_localization.Text("MissingConfirmationId"));
        if (string.IsNullOrWhiteSpace(code))
            return AccountResult.Failed(_localization.Text("InvalidCode"));

        var result = await _gateway.ConfirmUserAsync(pendingUser, code, cancellationToken);
        return result?.Success == true
            ? AccountResult.Ok(_localization.Text("AccountConfirmed"))
            : AccountResult.Failed(string.IsNullOrWhiteSpace(result?.Message) ? _localization.Text("InvalidCode") : result.Message);
    }

    /// <summary>
    /// Signs in again with the kept username and password, which brings the server's current list
    /// of company connections. The chosen company is dropped, as on every sign-in.
    /// </summary>
    public async Task<AccountResult> RefreshConnectionsAsync(CancellationToken cancellationToken = default)
    {
        var user = Session.User;
        if (user is null)
            return AccountResult.Failed(_localization.Text("RefreshFailed"));

        var result = await SignInAsync(user.Username, user.Password, cancellationToken);
        return result.Success ? result : AccountResult.Failed(_localization.Text("RefreshFailed") + " " + result.Message);
    }

    public Task<Country_City_Data_Out> LoadCountryCatalogAsync(CancellationToken cancellationToken = default) =>
        _gateway.LoadCountryCatalogAsync(Session.User ?? throw new InvalidOperationException(_localization.Text("NotSignedIn")),
            _localization.ServerLanguageCode, cancellationToken);

    /// <summary>
    /// Creates a residential company for the signed-in user, then refreshes the connections so the
    /// new company is listed.
    /// </summary>
    public async Task<AccountResult> CreateCompanyAsync(CompanyRegistrationRequest request, CancellationToken cancellationToken = default)
    {
        var user = Session.User;
        if (user is null)
            return AccountResult.Failed(_localization.Text("NotSignedIn"));
        if (string.IsNullOrWhiteSpace(request.ShortName))
            return AccountResult.Failed(_localization.Text("EnterShortName"));
        if (request.Country is null)
            return AccountResult.Failed(_localization.Text("SelectCountry"));
        if (request.City is null)
            return AccountResult.Failed(_localization.Text("SelectCity"));

        var result = await _gateway.RegisterResidentialCompanyAsync(user, new New_Company_Data_In
        {
            Short_Name = request.ShortName.Trim(),
            Whole_Name = string.IsNullOrWhiteSpace(request.WholeName) ? request.ShortName.Trim() : request.WholeName.Trim(),
            Tax_Number = request.TaxNumber.Trim(),
            PID = request.Pid.Trim(),
            Country = _localization.CountryName(request.Country),
            City = _localization.CityName(request.City),
            Address = request.Address.Trim(),
            Number = request.Number.Trim(),
            Tax_Obligated = request.TaxObligated
        }, cancellationToken);
        if (result?.Success != true)
            return AccountResult.Failed(string.IsNullOrWhiteSpace(result?.Message) ? _localization.Text("AuthenticationNoResult") : result.Message);

        var refresh = await RefreshConnectionsAsync(cancellationToken);
        return refresh.Success ? AccountResult.Ok(_localization.Text("CompanyCreated")) : refresh;
    }

    /// <summary>
    /// Keeps the new language for the next start and, when signed in, on the user's profile (as
    /// the workspace does). A failed profile save is returned, the language stays switched.
    /// </summary>
    public async Task<AccountResult> SaveLanguageAsync(LanguageX language, CancellationToken cancellationToken = default)
    {
        var user = Session.User;
        var stored = _credentialStore.Load();
        if (user is not null)
            _credentialStore.Save(user.Username, user.Password, language);
        else
            _credentialStore.Save(stored?.Username ?? string.Empty, stored?.Password ?? string.Empty, language);

        if (user is null)
            return AccountResult.Ok();

        var result = await _gateway.UpdateUserAsync(user, new Update_User_Data { Language_ID = LanguageId(language) }, cancellationToken);
        if (result?.Success != true)
            return AccountResult.Failed(string.IsNullOrWhiteSpace(result?.Message)
                ? _localization.Translate("Јазикот не е зачуван.", "The language was not saved.")
                : result.Message);
        user.Language_ID = LanguageId(language);
        return AccountResult.Ok();
    }

    /// <summary>
    /// Forgets the session and the kept password; the username and language stay for the next
    /// sign-in.
    /// </summary>
    public void SignOut()
    {
        if (Session.User is { } user)
            _credentialStore.Save(user.Username, string.Empty, _localization.CurrentLanguage);
        Session.Clear();
    }

    /// <summary>
    /// Language ids are 1-based positions in SupportedLanguages.
    /// </summary>
    public int LanguageId(LanguageX language)
    {
        for (var index = 0; index < _localization.SupportedLanguages.Count; index++)
            if (_localization.SupportedLanguages[index].Value == language)
                return index + 1;
        return 1;
    }

    public LanguageX? LanguageFromId(int? languageId) =>
        languageId is int id && id >= 1 && id <= _localization.SupportedLanguages.Count
            ? _localization.SupportedLanguages[id - 1].Value
            : null;
}
